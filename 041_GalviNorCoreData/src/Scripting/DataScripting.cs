/*
 * Builds SQL SELECT text from request objects: a column list with aggregates, WHERE and HAVING
 * filter groups, ORDER BY, and optional ROW_NUMBER paging. Script for view arguments drives the
 * work: it calls SelectScript, which renders each column through ColumnScript, then
 * ColumnSortsScript, and ColumnFiltersScripts, which renders each filter through
 * ColumnFilterScript, and joins the pieces. Identifier quoting comes from the protected delimiter
 * properties set in the constructors, which subclasses replace. NormalizedColumn chooses between
 * quoting column names through NormalizeObject and passing raw names after checking them against
 * an identifier pattern in sqlIdentifier. Filter values are written into the text as literals,
 * with single quotes doubled.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace GalviNor.Core.Data.Scripting
{
    public abstract class DataScripting : IDataScripting
    {
        /// <summary>
        /// Default schema, used whenever a Script call gets a blank schema argument.
        /// </summary>
        private string _schema;
        private string _objectStart;
        private string _objectEnd;
        private string _objectSpliter;
        private string _sentenceEnd;
        private string _scriptEnter;
        /// <summary>
        /// When true, column and sort names are split and quoted; when false they are emitted as
        /// given after the sqlIdentifier pattern check.
        /// </summary>
        private bool _normalizedColumn;

        /// <summary>
        /// Sets bracket delimiters and no schema; NormalizedColumn is not assigned here and stays
        /// at its default false.
        /// </summary>
        public DataScripting()
        {
            Schema = null;
            ObjectStart = "[";
            ObjectEnd = "]";
            ObjectSpliter = ".";
            SentenceEnd = ";";
            ScriptEnter = "GO";
        }

        public DataScripting(string schema)
        {
            Schema = schema;
            ObjectStart = "[";
            ObjectEnd = "]";
            ObjectSpliter = ".";
            SentenceEnd = ";";
            ScriptEnter = "GO";
            NormalizedColumn = false;
        }

        public DataScripting(string schema, string objectStart, string objectEnd, string objectSpliter, string sentenceEnd, string scriptEnter, bool normalizedColumn)
        {
            Schema = schema;
            ObjectStart = objectStart;
            ObjectEnd = objectEnd;
            ObjectSpliter = objectSpliter;
            SentenceEnd = sentenceEnd;
            ScriptEnter = scriptEnter;
            NormalizedColumn = normalizedColumn;
        }

        public string Schema
        {
            get { return _schema; }
            set { _schema = value; }
        }

        protected string ObjectStart
        {
            get { return _objectStart; }
            set { _objectStart = value; }
        }

        protected string ObjectEnd
        {
            get { return _objectEnd; }
            set { _objectEnd = value; }
        }

        protected string ObjectSpliter
        {
            get { return _objectSpliter; }
            set { _objectSpliter = value; }
        }

        protected string SentenceEnd
        {
            get { return _sentenceEnd; }
            set { _sentenceEnd = value; }
        }

        protected string ScriptEnter
        {
            get { return _scriptEnter; }
            set { _scriptEnter = value; }
        }

        protected bool NormalizedColumn
        {
            get { return _normalizedColumn; }
            set { _normalizedColumn = value; }
        }

        /// <summary>
        /// Trims whitespace, then removes every leading character found in ObjectStart and every
        /// trailing character found in ObjectEnd, so "[[Orders]]" becomes "Orders". A null part
        /// name throws when Trim is called.
        /// </summary>
        protected string removeObjectPartDelimiters(string objectPartName)
        {
            string result = null;

            result = objectPartName.Trim();
            result = result.TrimStart(ObjectStart.ToCharArray());
            result = result.TrimEnd(ObjectEnd.ToCharArray());

            return result;
        }

        /// <summary>
        /// Strips any existing delimiters, doubles each ObjectEnd inside the name and wraps the
        /// result, so with brackets "a]b" becomes "[a]]b]" and an already quoted "[Orders]" stays
        /// "[Orders]".
        /// </summary>
        protected string setObjectPartDelimiters(string objectPartName)
        {
            string result = null;

            result = ObjectStart + removeObjectPartDelimiters(objectPartName).Replace(ObjectEnd, ObjectEnd + ObjectEnd) + ObjectEnd;

            return result;
        }

        /// <summary>
        /// Doubles single quotes, so "O'Brien" becomes "O''Brien"; callers add the surrounding
        /// quotes, and null gives empty text.
        /// </summary>
        protected string escapeLiteral(object value)
        {
            if (value == null)
                return "";

            return value.ToString().Replace("'", "''");
        }

        /// <summary>
        /// Emits a value bare when its invariant-culture text parses as a decimal, otherwise quoted
        /// and escaped. Examples: 3.5 gives 3.5, "1e3" gives 1e3 because NumberStyles.Float allows
        /// exponents, true gives 'True', and a Text value "007" is emitted unquoted as 007. Null
        /// gives empty text.
        /// </summary>
        private string valueLiteral(object value)
        {
            if (value == null)
                return "";

            string text = System.Convert.ToString(value, CultureInfo.InvariantCulture);
            decimal number;

            if (decimal.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
                return text;

            return "'" + escapeLiteral(value) + "'";
        }

        /// <summary>
        /// Accepts a trimmed name made of one or more dot-separated parts, each a word character
        /// followed by word characters or @, # and $, or any bracketed text without a closing
        /// bracket. "dbo.[Order Date]" passes and "a;b" fails. It throws ArgumentException on null
        /// or a mismatch and returns the name untrimmed.
        /// </summary>
        private string sqlIdentifier(string name)
        {
            if (name == null || !System.Text.RegularExpressions.Regex.IsMatch(name.Trim(), @"^(\w[\w@#$]*|\[[^\]]+\])(\.(\w[\w@#$]*|\[[^\]]+\]))*\z"))
                throw new ArgumentException("'" + name + "' is not a column, view or table name.");

            return name;
        }

        /// <summary>
        /// Splits on any character of ObjectSpliter; empty pieces are kept.
        /// </summary>
        public string[] SplitObjectParts(string objectFullName)
        {
            string[] result = null;

            result = objectFullName.Split(ObjectSpliter.ToCharArray());

            return result;
        }

        public string NormalizeObject(string objectName)
        {
            return NormalizeObject(null, objectName);
        }

        /// <summary>
        /// Quotes each separator-delimited part of the name and prefixes the quoted schema when it
        /// is not blank, so with brackets ("dbo", "Sales.Orders") gives "[dbo].[Sales].[Orders]".
        /// The final TrimEnd removes the separator appended after the last part.
        /// </summary>
        public string NormalizeObject(string schema, string objectName)
        {
            string result = "";

            string[] objectParts = objectName.Split(ObjectSpliter.ToCharArray());

            if (!string.IsNullOrWhiteSpace(schema))
                result = setObjectPartDelimiters(schema) + ObjectSpliter;

            foreach (string objectPart in objectParts)
                result = result + setObjectPartDelimiters(objectPart) + ObjectSpliter;

            return result.TrimEnd(ObjectSpliter.ToCharArray());
        }

        public string Script(GetDataViewArgs dataViewArgs)
        {
            return Script(Schema, dataViewArgs);
        }

        /// <summary>
        /// A blank schema argument falls back to the Schema property.
        /// </summary>
        public string Script(string schema, GetDataViewArgs dataViewArgs)
        {
            if (string.IsNullOrWhiteSpace(schema))
                schema = Schema;

            // When no sort is given, the first column is sorted ascending. This writes a new list
            // into the caller's dataViewArgs.Sorts and does not check whether that column is in
            // the select list. With neither sorts nor columns it throws.
            if (dataViewArgs.Sorts == null || dataViewArgs.Sorts.Count <= 0)
            {
                if (dataViewArgs.Columns == null || dataViewArgs.Columns.Count <= 0)
                    throw new Exception("GetDataViewArgs.Sorts require at least one sort column.");

                dataViewArgs.Sorts = new List<DbColumnSort>();
                dataViewArgs.Sorts.Add(new DbColumnSort() { Name = dataViewArgs.Columns[0].Name, SortDirection = SortDirections.Ascending });
            }

            StringBuilder result = new StringBuilder();

            string selectScript;
            string groupingScript;

            selectScript = "";
            groupingScript = "";

            // SelectScript gives "*" for a null or empty column list, but empty text when every
            // column is excluded from the select clause, in which case this method returns an
            // empty string.
            this.SelectScript(dataViewArgs.Columns, out selectScript, out groupingScript);

            if (selectScript != "")
            {
                string sortsScript = ColumnSortsScript(dataViewArgs.Sorts);
                string filtersScript = ColumnFiltersScripts(dataViewArgs.FilterGroups, FilterClause.WHERE);
                string havingsScript = ColumnFiltersScripts(dataViewArgs.GroupingFilterGroups, FilterClause.HAVING);

                // Paging is off when Paging is null or when either ItemsPerPage or CurrentPage is
                // zero or negative, and the plain SELECT is built.
                if (dataViewArgs.Paging == null || dataViewArgs.Paging.ItemsPerPage <= 0 || dataViewArgs.Paging.CurrentPage <= 0)
                { 
                    result.AppendFormat("SELECT {0} ", selectScript);
                    result.AppendFormat("FROM {0} ", NormalizeObject(schema, dataViewArgs.ViewName));
                    // filtersScript is empty or begins with " WHERE (", so it can be appended
                    // directly after the FROM clause.
                    result.AppendFormat("{0} ", filtersScript);

                    if (groupingScript != "")
                    {
                        result.AppendFormat("GROUP BY {0} ", groupingScript.TrimEnd(','));
                        // HAVING text is written only when the select list holds GroupBy columns.
                        result.AppendFormat("{0} ", havingsScript);
                    }

                    // sortsScript is empty or starts with " ORDER BY ".
                    result.Append(sortsScript);
                }
                else
                {
                    // Rows are numbered from 1, so page 3 with 20 items per page gives startIndex
                    // 41 and endIndex 60.
                    int startIndex = (((dataViewArgs.Paging.CurrentPage - 1) * dataViewArgs.Paging.ItemsPerPage) + 1);
                    int endIndex = (startIndex + dataViewArgs.Paging.ItemsPerPage) - 1;

                    // The ORDER BY text is placed inside OVER() so that the row numbers follow the
                    // requested sort. The numbered rows are kept in a common table expression
                    // named Temp.
                    result.AppendFormat("WITH Temp AS (SELECT ROW_NUMBER() OVER({0}) AS IndexId , {1} ", sortsScript, selectScript);
                    result.AppendFormat("FROM {0} ", NormalizeObject(schema, dataViewArgs.ViewName));
                    result.AppendFormat("{0} ", filtersScript);

                    if (groupingScript.ToString() != "")
                    {
                        result.AppendFormat("GROUP BY {0} ", groupingScript);
                        result.AppendFormat("{0} ", havingsScript);
                    }

                    result.Append(") ");
                    result.Append("SELECT * FROM Temp ");
                    // BETWEEN is inclusive, so one page returns at most ItemsPerPage rows.
                    result.AppendFormat("WHERE IndexId BETWEEN {0} AND {1}; ", startIndex.ToString(), endIndex.ToString());
                }
            }

            return result.ToString();
        }

        public string Script(GetDataScalarArgs dataScalarArgs)
        {
            return Script(Schema, dataScalarArgs);
        }

        /// <summary>
        /// Builds a single-column SELECT with an optional WHERE and GROUP BY, one clause per
        /// CRLF-terminated line, without ORDER BY or HAVING.
        /// </summary>
        public string Script(string schema, GetDataScalarArgs dataScalarArgs)
        {
            if (string.IsNullOrWhiteSpace(schema))
                schema = Schema;

            string result = "";
            string selectScript = "";
            string groupingScript = "";
            List<DbColumn> columns = null;

            columns = new List<DbColumn>();
            // The single column goes through the same SelectScript path as a view, so a column
            // with IncludeInSelectClause false produces an empty result.
            columns.Add(dataScalarArgs.Column);

            SelectScript(columns, out selectScript, out groupingScript);

            if (selectScript != "")
            {
                string filtersScript = ColumnFiltersScripts(dataScalarArgs.FilterGroups, FilterClause.WHERE);

                result = "SELECT " + selectScript + " \r\n";
                result = result + "FROM " + NormalizeObject(schema, dataScalarArgs.ViewName) + " \r\n";
                result = result + filtersScript + " \r\n";

                if (groupingScript != "")
                    result = result + "GROUP BY " + groupingScript + " \r\n";
            }

            return result;
        }

        /// <summary>
        /// When columns are not normalized, the raw name is checked first and ArgumentException is
        /// thrown before any text is built; the output still uses the name as given. With
        /// NormalizedColumn true, Sum on "Total" gives SUM("Total") for double-quote delimiters.
        /// </summary>
        public string ColumnScript(IDbColumn column)
        {
            string result = "";

            if (!NormalizedColumn)
                sqlIdentifier(column.Name);

            switch (column.GroupingMode)
            {
                case ViewColumnGroupingMode.GroupBy:
                    if (NormalizedColumn)
                        result = NormalizeObject(column.Name);
                    else
                        result = column.Name;
                    break;

                case ViewColumnGroupingMode.Sum:
                    if (NormalizedColumn)
                        result = "SUM(" + NormalizeObject(column.Name) + ")";
                    else
                        result = "SUM(" + column.Name + ")";
                    break;

                case ViewColumnGroupingMode.Min:
                    if (NormalizedColumn)
                        result = "MIN(" + NormalizeObject(column.Name) + ")";
                    else
                        result = "MIN(" + column.Name + ")";
                    break;

                case ViewColumnGroupingMode.Max:
                    if (NormalizedColumn)
                        result = "MAX(" + NormalizeObject(column.Name) + ")";
                    else
                        result = "MAX(" + column.Name + ")";
                    break;

                case ViewColumnGroupingMode.Count:
                    if (NormalizedColumn)
                        result = "COUNT(" + NormalizeObject(column.Name) + ")";
                    else
                        result = "COUNT(" + column.Name + ")";
                    break;

                case ViewColumnGroupingMode.CountBig:
                    if (NormalizedColumn)
                        result = "COUNT_BIG(" + NormalizeObject(column.Name) + ")";
                    else
                        result = "COUNT_BIG(" + column.Name + ")";
                    break;
                    
                case ViewColumnGroupingMode.MinDistinct:
                    if (NormalizedColumn)
                        result = "MIN(DISTINCT " + NormalizeObject(column.Name) + ")";
                    else
                        result = "MIN(DISTINCT " + column.Name + ")";
                    break;

                case ViewColumnGroupingMode.MaxDistinct:
                    if (NormalizedColumn)
                        result = "MAX(DISTINCT " + NormalizeObject(column.Name) + ")";
                    else
                        result = "MAX(DISTINCT " + column.Name + ")";
                    break;

                case ViewColumnGroupingMode.CountDistinct:
                    if (NormalizedColumn)
                        result = "COUNT(DISTINCT " + NormalizeObject(column.Name) + ")";
                    else
                        result = "COUNT(DISTINCT " + column.Name + ")";
                    break;

                case ViewColumnGroupingMode.CountBigDistinct:
                    if (NormalizedColumn)
                        result = "COUNT_BIG(DISTINCT " + NormalizeObject(column.Name) + ")";
                    else
                        result = "COUNT_BIG(DISTINCT " + column.Name + ")";
                    break;

                // None, Expression and any other mode without its own case fall through here and
                // emit the name like a plain column.
                default:
                    if (NormalizedColumn)
                        result = NormalizeObject(column.Name);
                    else
                        result = column.Name;
                    break;
            }

            return result;
        }

        /// <summary>
        /// Builds a comma-separated select list and, in parallel, a GROUP BY list from the GroupBy
        /// columns. For Region as GroupBy and Amount as Sum with alias Total, it gives selectScript
        /// "Region,SUM(Amount) AS Total" and groupingScript "Region".
        /// </summary>
        public void SelectScript(List<DbColumn> columns, out string selectScript, out string groupingScript)
        {
            selectScript = "";
            groupingScript = "";

            if (columns == null || columns.Count == 0)
            {
                selectScript = "*";
                groupingScript = "";
            }
            else
            { 
                foreach (DbColumn column in columns)
                {
                    // Columns excluded from the select clause are skipped entirely, including from
                    // GROUP BY.
                    if (column.IncludeInSelectClause)
                    { 
                        if (column.GroupingMode == ViewColumnGroupingMode.GroupBy)
                        {
                            if (NormalizedColumn)
                                groupingScript = groupingScript + NormalizeObject(column.Name) + ",";
                            else
                                groupingScript = groupingScript + column.Name + ",";
                        }

                        selectScript = selectScript + ColumnScript(column);

                        if (!string.IsNullOrWhiteSpace(column.Alias))
                            selectScript = selectScript + " AS " + sqlIdentifier(column.Alias);

                        selectScript = selectScript + ",";
                    }
                }
            }
            
            // Removes the comma left after the last entry; lists that are already empty stay
            // empty.
            selectScript = selectScript.TrimEnd(',');
            groupingScript = groupingScript.TrimEnd(',');
        }

        /// <summary>
        /// A filter is passed to ColumnScript as a column, so its GroupingMode applies: a Sum
        /// filter renders as SUM(x) &gt; 5, which is the form HAVING needs.
        /// </summary>
        public string ColumnFilterScript(DbColumnFilter columnFilter)
        {
            string result = "";

            switch (columnFilter.ConditionType)
            {
                case ConditionTypes.EqualsTo:
                    result += ColumnScript(columnFilter);

                    // Text and Date values are always quoted here; other types go through
                    // valueLiteral, which quotes only values that don't parse as numbers.
                    if (columnFilter.DataType == BasicDataTypes.Text || columnFilter.DataType == BasicDataTypes.Date)
                        result = result + " = '" + escapeLiteral(columnFilter.ConditionValues[0]) + "'";
                    else
                        result = result + " = " + valueLiteral(columnFilter.ConditionValues[0]);
                    break;

                case ConditionTypes.DifferentTo:
                    result += ColumnScript(columnFilter);

                    if (columnFilter.DataType == BasicDataTypes.Text || columnFilter.DataType == BasicDataTypes.Date)
                        result = result + " <> '" + escapeLiteral(columnFilter.ConditionValues[0]) + "'";
                    else
                        result = result + " <> " + valueLiteral(columnFilter.ConditionValues[0]);
                    break;

                // A Text column is matched as it is. A Date is rebuilt as month/day/year text from
                // MONTH, DAY and YEAR, without zero padding. Any other type is converted to
                // VARCHAR(MAX). The value is wrapped in % on both sides, so the filter matches any
                // substring.
                case ConditionTypes.Like:
                    if (columnFilter.DataType == BasicDataTypes.Text)
                        result += ColumnScript(columnFilter);
                    else if (columnFilter.DataType == BasicDataTypes.Date)
                        result = result + "CONVERT(nvarchar(2), MONTH(" + ColumnScript(columnFilter) + ")) + '/' + CONVERT(nvarchar(2), DAY(" + ColumnScript(columnFilter) + ")) + '/'  + CONVERT(nvarchar(4), YEAR(" + ColumnScript(columnFilter) + "))";
                    else
                        result = result + "CONVERT(VARCHAR(MAX)," + ColumnScript(columnFilter) + ")";

                    result = result + " LIKE '%" + escapeLiteral(columnFilter.ConditionValues[0]) + "%'";
                    break;

                case ConditionTypes.NotLike:
                    if (columnFilter.DataType == BasicDataTypes.Text)
                        result += ColumnScript(columnFilter);
                    else if (columnFilter.DataType == BasicDataTypes.Date)
                        result = result + "CONVERT(nvarchar(2), MONTH(" + ColumnScript(columnFilter) + ")) + '/' + CONVERT(nvarchar(2), DAY(" + ColumnScript(columnFilter) + ")) + '/'  + CONVERT(nvarchar(4), YEAR(" + ColumnScript(columnFilter) + "))";
                    else
                        result = result + "CONVERT(VARCHAR(MAX)," + ColumnScript(columnFilter) + ")";

                    result = result + " NOT LIKE '%" + escapeLiteral(columnFilter.ConditionValues[0]) + "%'";
                    break;

                // Each condition value becomes one list entry, and the comma after the last one is
                // trimmed before the closing parenthesis.
                case ConditionTypes.In:
                    result += ColumnScript(columnFilter);
                    result += " IN (";

                    if (columnFilter.DataType == BasicDataTypes.Text || columnFilter.DataType == BasicDataTypes.Date)
                        foreach (object conditionValue in columnFilter.ConditionValues)
                            result = result + "'" + escapeLiteral(conditionValue) + "',";
                    else
                        foreach (object conditionValue in columnFilter.ConditionValues)
                            result = result + valueLiteral(conditionValue) + ",";

                    result = result.TrimEnd(',');
                    result += ")";
                    break;

                case ConditionTypes.NotIn:
                    result += ColumnScript(columnFilter);
                    result += " NOT IN (";

                    if (columnFilter.DataType == BasicDataTypes.Text || columnFilter.DataType == BasicDataTypes.Date)
                        foreach (object conditionValue in columnFilter.ConditionValues)
                            result = result + "'" + escapeLiteral(conditionValue) + "',";
                    else
                        foreach (object conditionValue in columnFilter.ConditionValues)
                            result = result + valueLiteral(conditionValue) + ",";

                    result = result.TrimEnd(',');
                    result += ")";
                    break;

                // Only Date bounds are always quoted; Text and other bounds go through
                // valueLiteral.
                case ConditionTypes.Between:
                    result += ColumnScript(columnFilter);

                    if (columnFilter.DataType == BasicDataTypes.Date)
                        result = result + " BETWEEN '" + escapeLiteral(columnFilter.ConditionValues[0]) + "' AND '" + escapeLiteral(columnFilter.ConditionValues[1]) + "'";
                    else
                        result = result + " BETWEEN " + valueLiteral(columnFilter.ConditionValues[0]) + " AND " + valueLiteral(columnFilter.ConditionValues[1]);
                    break;

                case ConditionTypes.NotBetween:
                    result += ColumnScript(columnFilter);

                    if (columnFilter.DataType == BasicDataTypes.Date)
                        result = result + " NOT BETWEEN '" + escapeLiteral(columnFilter.ConditionValues[0]) + "' AND '" + escapeLiteral(columnFilter.ConditionValues[1]) + "'";
                    else
                        result = result + " NOT BETWEEN " + valueLiteral(columnFilter.ConditionValues[0]) + " AND " + valueLiteral(columnFilter.ConditionValues[1]);
                    break;

                // The range comparisons always quote Date values only, so a Text value is written
                // bare when it parses as a number.
                case ConditionTypes.GreaterThan:
                    result += ColumnScript(columnFilter);

                    if (columnFilter.DataType == BasicDataTypes.Date)
                        result = result + " > '" + escapeLiteral(columnFilter.ConditionValues[0]) + "'";
                    else
                        result = result + " > " + valueLiteral(columnFilter.ConditionValues[0]);
                    break;

                case ConditionTypes.GreaterThanOrEqualsTo:
                    result += ColumnScript(columnFilter);

                    if (columnFilter.DataType == BasicDataTypes.Date)
                        result = result + " >= '" + escapeLiteral(columnFilter.ConditionValues[0]) + "'";
                    else
                        result = result + " >= " + valueLiteral(columnFilter.ConditionValues[0]);
                    break;

                case ConditionTypes.LessThan:
                    result += ColumnScript(columnFilter);

                    if(columnFilter.DataType == BasicDataTypes.Date)
                        result = result + " < '" + escapeLiteral(columnFilter.ConditionValues[0]) + "'";
                    else
                        result = result + " < " + valueLiteral(columnFilter.ConditionValues[0]);
                    break;

                case ConditionTypes.LessThanOrEqualsTo:
                    result += ColumnScript(columnFilter);

                    if (columnFilter.DataType == BasicDataTypes.Date)
                        result = result + " <= '" + escapeLiteral(columnFilter.ConditionValues[0]) + "'";
                    else
                        result = result + " <= " + valueLiteral(columnFilter.ConditionValues[0]);
                    break;

                // IsNull and IsNotNull read no condition values.
                case ConditionTypes.IsNull:
                    result += ColumnScript(columnFilter);
                    result += " IS NULL";
                    break;

                case ConditionTypes.IsNotNull:
                    result += ColumnScript(columnFilter);
                    result += " IS NOT NULL";
                    break;
            }

            // The added OR is wrapped in parentheses together with the condition so it does not
            // bind to neighbouring AND filters, for example "(x = 5 OR x IS NULL)".
            if (columnFilter.IncludeNullValues)
                result = "(" + result + " OR " + ColumnScript(columnFilter) + " IS NULL)";

            return result;
        }

        /// <summary>
        /// Joins filter groups into one clause. The first group that has filters opens with the
        /// clause keyword, and each later one opens with its own LogicalOperator. Inside a group,
        /// filters are joined by each filter's own operator, and the first filter's operator is
        /// ignored. Groups [{a=1, Or b=2}, And {c&gt;3}] give " WHERE (a = 1 Or b = 2) And (c &gt;
        /// 3)". Null or filterless groups give empty text.
        /// </summary>
        public string ColumnFiltersScripts(List<DbColumnFilterGroup> columnFilterGroups, FilterClause filterClause)
        {
            string result = "";

            if (columnFilterGroups != null)
                foreach (DbColumnFilterGroup columnFilterGroup in columnFilterGroups)
                {
                    if (columnFilterGroup.Filters != null && columnFilterGroup.Filters.Count > 0)
                    {
                        // The first group's LogicalOperator is never written, because the keyword
                        // takes its place.
                        if (result == "")
                            result = result + " " + filterClause.ToString() + " (";
                        else
                            result = result + " " + columnFilterGroup.LogicalOperator.ToString() + " (";

                        int index = 0;

                        foreach (DbColumnFilter columnFilter in columnFilterGroup.Filters)
                        {
                            if (index > 0)
                                result = result + " " + columnFilter.LogicalOperator.ToString() + " ";

                            result += ColumnFilterScript(columnFilter);

                            index++;
                        }

                        result += ")";
                    }
                }

            return result;
        }

        /// <summary>
        /// Builds " ORDER BY " followed by the comma-joined sort entries, skipping None. Name
        /// Ascending and Date Descending give " ORDER BY Name ASC,Date DESC". With no usable sorts
        /// the result is empty.
        /// </summary>
        public string ColumnSortsScript(List<DbColumnSort> columnSorts)
        {
            string result = "";

            if (columnSorts != null)
                foreach (DbColumnSort columnSort in columnSorts)
                {
                    if (columnSort.SortDirection != SortDirections.None)
                    {
                        if (result == "")
                            result += " ORDER BY ";

                        // Normalized names are quoted; otherwise the name must pass sqlIdentifier
                        // or ArgumentException is thrown.
                        if (NormalizedColumn)
                            result += NormalizeObject(columnSort.Name);
                        else
                            result += sqlIdentifier(columnSort.Name);

                        switch (columnSort.SortDirection)
                        {
                            case SortDirections.Ascending:
                                result += " ASC,";
                                break;

                            case SortDirections.Descending:
                                result += " DESC,";
                                break;
                        }
                    }
                }

            // Removes the comma left after the last ASC or DESC.
            result = result.TrimEnd(',');

            if (result != "")
                result = result.Trim(",".ToCharArray());

            return result;
        }
    }
}
