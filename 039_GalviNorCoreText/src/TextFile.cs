/*
 * Turns configured sections and columns into delimited or fixed-width text, and parses such text
 * back into a DataSet. To write, TextFile hands itself to each TextFileSection, which takes rows
 * from its own or the file's ItemsSource and has each TextFileColumn format one value, either a
 * literal or one read from a property path or DataRow column. A DataTableCollection source takes a
 * separate header, detail and total route that spans the first three sections. To read, the whole
 * file is loaded as one string, and each section keeps the lines its identifier columns match,
 * cuts fields by position and converts them into one DataTable. Every section shares the file's
 * Type and Delimiter.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Text;
using System.Reflection;
using System.Xml.Serialization;
using System.Data;
using System.Linq;
using System.IO;

namespace GalviNor.Core.Text
{
    /// <summary>
    /// Root of a layout that XmlSerializer can load: the settings are attributes and the sections
    /// are elements, but the data source must be set in code.
    /// </summary>
    [Serializable]
    [XmlRoot]
    public class TextFile
    {
        /// <summary>
        /// Appended after every written record and header line, whatever the Type.
        /// </summary>
        public const string EndLine = "\r\n";
        public const string CarriageReturn = "\r";
        public const string NewLine = "\n";

        /// <summary>
        /// Defaults to comma-delimited with no sections and IsSectionsRecursive false.
        /// </summary>
        public TextFile()
        {
            Sections = new List<TextFileSection>();
            Type = TextFileType.Delimited;
            Delimiter = ",";
            FileExtension = "csv";
        }

        /// <summary>
        /// Fallback rows for any section whose own ItemsSource is null. It is XmlIgnore, so it must
        /// be assigned after the layout is deserialized.
        /// </summary>
        [XmlIgnore]
        public IEnumerable ItemsSource { get; set; }

        [XmlAttribute]
        public string FileExtension { get; set; }

        /// <summary>
        /// Written after each value when Type is Delimited. Null or empty means values are joined
        /// with no separator. Reading never uses it, because parsing is always positional.
        /// </summary>
        [XmlAttribute]
        public string Delimiter { get; set; }

        /// <summary>
        /// When writing, only Delimited changes the output, by adding delimiters. Reading does not
        /// check it.
        /// </summary>
        [XmlAttribute]
        public TextFileType Type { get; set; }

        /// <summary>
        /// When true, only the first section is built, and with a DataTableCollection source it
        /// reaches into the second and third sections for detail and total rows.
        /// </summary>
        [XmlAttribute]
        public bool IsSectionsRecursive { get; set; }

        [XmlArrayItem(ElementName = "Section")]
        public List<TextFileSection> Sections { get; set; }

        /// <summary>
        /// Joins the section outputs in list order, and null Sections gives an empty string. With
        /// IsSectionsRecursive set and an empty list, Sections[0] throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public string BuildTextFile()
        {
            StringBuilder builder = new StringBuilder("");

            if (this.Sections != null)
            {
                if (this.IsSectionsRecursive)
                {
                    // The first section drives any nested header, detail and total output itself,
                    // so the rest are not looped here.
                    TextFileSection section = this.Sections[0];
                    builder.Append(section.BuildTextFileSection(this));
                }
                else
                {
                    foreach (TextFileSection section in this.Sections)
                    {
                        builder.Append(section.BuildTextFileSection(this));
                    }
                }
            }

            return builder.ToString();
        }

        /// <summary>
        /// Same text as BuildTextFile, encoded as ASCII, so any character above 127 becomes '?' in
        /// the bytes.
        /// </summary>
        public byte[] BuldTextFile()
        {
            StringBuilder builder = new StringBuilder("");

            if (this.Sections != null)
            {
                if (this.IsSectionsRecursive)
                {
                    TextFileSection section = this.Sections[0];
                    builder.Append(section.BuildTextFileSection(this));
                }
                else
                {
                    foreach (TextFileSection section in this.Sections)
                    {
                        builder.Append(section.BuildTextFileSection(this));
                    }
                }
            }
            return System.Text.Encoding.ASCII.GetBytes(builder.ToString());
        }

        /// <summary>
        /// Builds only the first section whose Name equals SectionName, compared case-sensitively.
        /// This happens only when IsSectionsRecursive is true; otherwise, or with null Sections,
        /// the result is an empty array. When no name matches, ToList()[0] throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public byte[] BuldTextFile(string SectionName)
        {
            StringBuilder builder = new StringBuilder("");

            if (this.Sections != null)
            {
                if (this.IsSectionsRecursive)
                {
                    TextFileSection section = this.Sections.Where(ls => ls.Name == SectionName).ToList()[0];
                    builder.Append(section.BuildTextFileSection(this));
                }          
            }
            return System.Text.Encoding.ASCII.GetBytes(builder.ToString());
        }


        /// <summary>
        /// Builds the text before opening the file, so a build that throws leaves any existing file
        /// untouched. StreamWriter(filePath) overwrites the file and writes UTF-8. The text written
        /// is also returned.
        /// </summary>
        public string BuildTextFile(string filePath)
        {
            System.IO.StreamWriter member = null;
            string buffer = null;
            try
            {
                buffer = this.BuildTextFile();
                member = new System.IO.StreamWriter(filePath);
                member.Write(buffer);
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            finally
            {
                // member is still null if the StreamWriter constructor failed, so nothing is
                // closed in that case.
                if (member != null)
                {
                    member.Close();
                    member.Dispose();
                    member = null;
                }
            }
            return buffer;
        }

        /// <summary>
        /// Each section scans the whole content on its own, so a line matching the identifiers of
        /// several sections appears in several tables. Each table is named after its section's
        /// Name, and adding two tables with the same non-empty name to the DataSet throws
        /// DuplicateNameException.
        /// </summary>
        public DataSet ReadTextFile(string filePath)
        {
            DataSet resultSet = new DataSet();

            StringBuilder builder = new StringBuilder("");
            builder.Append(this.ReadFileContent(filePath));

            if (this.Sections != null)
                foreach (TextFileSection section in this.Sections.ToList())
                {
                    resultSet.Tables.Add(section.ReadTextFileSection(this, builder.ToString()));
                }
            
            return resultSet;
        }

        protected string ReadFileContent(string filePath)
        {
            // StreamReader reads UTF-8 by default. The text is later re-encoded as UTF-8 for
            // reading, so every character is kept as read.
            StreamReader streamReader = new StreamReader(filePath);
            StringBuilder buffer = new StringBuilder("");
            try
            {
                buffer.Append(streamReader.ReadToEnd());
            }
            catch(System.Exception ex)
            {
                throw ex;
            }
            finally
            {
                streamReader.Dispose();
            }

            return buffer.ToString();
        }

        /// <summary>
        /// Maps a runtime value to a column type: every integral and floating type, decimal
        /// included, gives Number. Null and any type not listed give null, and Decimal is never
        /// returned.
        /// </summary>
        public static TextFileColumnDataType? GetTextFileColumnDataType(object value)
        {
            TextFileColumnDataType? valueProcented = null;

            if (value is string || value is char || value is char[])
                valueProcented = TextFileColumnDataType.Text;
            else if (value is byte || value is sbyte || value is short || value is ushort || value is int || value is uint || value is long || value is ulong || value is float || value is double || value is decimal)
                valueProcented = TextFileColumnDataType.Number;
            else if (value is bool)
                valueProcented = TextFileColumnDataType.Boolean;
            else if (value is DateTime)
                valueProcented = TextFileColumnDataType.Date;

            return valueProcented;
        }
    }

    /// <summary>
    /// Only Delimited is tested anywhere. Any other value writes without separators.
    /// </summary>
    [Serializable]
    public enum TextFileType
    {
        Delimited,
        FixedWidth
    }

    /// <summary>
    /// Serves three roles: a write column (Binding, Value, Format, WithSpaces, Length), a read
    /// column (StartIndex, Length, DateType, Scale, IsNullable, IsRecordIdentifier), and an entry
    /// in a section's IdentifierColumns list.
    /// </summary>
    [Serializable]
    public class TextFileColumn
    {
        /// <summary>
        /// Defaults to an unbound Text column.
        /// </summary>
        public TextFileColumn()
        {
            this.DateType = TextFileColumnDataType.Text;
            this.Binding = false;
        }

        /// <summary>
        /// Sets the DataColumn type and the conversion used when reading. Writing ignores it.
        /// </summary>
        [XmlAttribute]
        public TextFileColumnDataType DateType { get; set; }

        [XmlAttribute]
        public string HeaderName { get; set; }

        /// <summary>
        /// True makes Value a property path or a DataRow column name read from each item. False
        /// writes Value itself as a literal.
        /// </summary>
        [XmlAttribute]
        public bool Binding { get; set; }

        /// <summary>
        /// When reading, a non-empty Value turns the column into a constant that every row gets
        /// instead of text from the line. In an identifier entry it is the text to match, and a
        /// leading '!' marks a match that excludes the line.
        /// </summary>
        [XmlAttribute]
        public string Value { get; set; }

        [XmlAttribute]
        public string DefaultValue { get; set; }

        /// <summary>
        /// 1-based position of the field in a line. StartIndex 1 means the first character.
        /// </summary>
        [XmlAttribute]
        public int StartIndex { get; set; }

        /// <summary>
        /// Field width when reading. When writing it is the width to pad to; longer values are not
        /// cut.
        /// </summary>
        [XmlAttribute]
        public int Length { get; set; }

        /// <summary>
        /// A format string used only for DateTime and int values. Other types ignore it.
        /// </summary>
        [XmlAttribute]
        public string Format { get; set; }

        /// <summary>
        /// Columns marked this way together form a uniqueness key when reading. A line whose key
        /// values equal an already added row is dropped.
        /// </summary>
        [XmlAttribute]
        public bool IsRecordIdentifier { get; set; }

        [XmlAttribute]
        public string IdentifierValues { get; set; }

        /// <summary>
        /// Makes a blank Text field read as DBNull instead of the blank string.
        /// </summary>
        [XmlAttribute]
        public bool IsNullable { get; set; }

        /// <summary>
        /// Implied decimal places for Decimal columns when reading, such as "12345" with Scale "2"
        /// giving 123.45.
        /// </summary>
        [XmlAttribute]
        public string Scale { get; set; }

        /// <summary>
        /// Name of the int column that links the header, detail and total tables. It is read only
        /// from the header section's first column.
        /// </summary>
        [XmlAttribute]
        public string RowKey { get; set; }


        /// <summary>
        /// Pads values shorter than Length with spaces when writing, and turns an empty value into
        /// Length spaces.
        /// </summary>
        [XmlAttribute]
        public bool WithSpaces { get; set; }

        /// <summary>
        /// Column supplies the padding width, and the callers pass the same instance as this.
        /// Values longer than Column.Length are returned untouched, and short values stay short
        /// unless WithSpaces is set.
        /// </summary>
        public string FormatColumnValue(object item, TextFileColumn Column)
        {
            string value = "";
            object data = null;

            if (this.Binding)
                data = this.GetItemValue(item, this.Value);
            else
                data = this.Value;

            // With no Format, a null value becomes an empty string. A DBNull from a DataRow also
            // prints as empty.
            if (string.IsNullOrEmpty(this.Format))
            {
                if (data == null)
                    data = string.Empty;

                value = data.ToString();
            }
            else
            {
                value = this.ApplyFormatText(data);
            }

            // An empty value with WithSpaces and Length 5 becomes five spaces. Without WithSpaces
            // it stays empty, so fixed-width output shifts.
            if (string.IsNullOrEmpty(value))
            {
                if (this.WithSpaces)
                {
                    value = value.PadLeft(Column.Length,' ');
                }
                    return value;
            }
            // Pads on the right, so "AB" with Length 5 becomes "AB   ", which is left-aligned.
            if (value.Length < Column.Length)
            {
                if (this.WithSpaces)
                {
                    value = value.PadRight(Column.Length, ' ');
                }
                    return value;
            }
            else
                return value;
        }

        /// <summary>
        /// A DataRow is read by its column name, and the indexer throws ArgumentException if no
        /// column has that name. Any other item is walked by a dotted path such as
        /// "Order.Customer.Name". Once a step yields null, every later step yields null too. An
        /// empty path gives null.
        /// </summary>
        private object GetItemValue(object item, string propertyFullName)
        {
            object propertyValue = null;

            if (!string.IsNullOrEmpty(propertyFullName))
            {
                if (item is DataRow)
                {
                    propertyValue = ((DataRow)item)[propertyFullName];
                }
                else
                {

                    string[] properties = propertyFullName.Split('.');

                    foreach (string property in properties)
                    {
                        item = this.GetPropertyValue(item, property);
                    }
                    propertyValue = item;
                }
            }

            return propertyValue;
        }

        /// <summary>
        /// Looks up a public property by its exact, case-sensitive name. A missing property gives
        /// null rather than an exception.
        /// </summary>
        private object GetPropertyValue(object entity, string propertyName)
        {
            object propertyValue = null;

            if (!string.IsNullOrEmpty(propertyName))
            {
                if (entity == null)
                    return null;

                Type entityType = entity.GetType();

                PropertyInfo propertyInfo = entityType.GetProperty(propertyName);

                if (propertyInfo != null)
                    propertyValue = propertyInfo.GetValue(entity, null);
            }

            return propertyValue;
        }

        /// <summary>
        /// Format is applied only to DateTime and int. For example, int 42 with "D6" gives
        /// "000042", while a long or decimal ignores Format and uses ToString. Null gives "".
        /// </summary>
        private string ApplyFormatText(object value)
        {
            string data = "";
            if (value is DateTime)
                data = ((DateTime)value).ToString(this.Format);
            else if (value is int)
                data = ((int)value).ToString(this.Format);
            else if (value != null)
                data = value.ToString();

            return data;
        }
    }

    /// <summary>
    /// One block of records, for writing from a data source or for reading the lines its identifier
    /// columns match.
    /// </summary>
    [Serializable]
    public class TextFileSection
    {
        /// <summary>
        /// IdentifierColumns is left null, and reading with it null matches no line, so such a
        /// section reads an empty table.
        /// </summary>
        public TextFileSection()
        {
            this.IncludeColumnSequenceNumber = false;
            this.IncludeColumnNames = false;
            this.IncludeFinalDelimiter = false;

            this.Columns = new List<TextFileColumn>();
        }

        /// <summary>
        /// Overrides TextFile.ItemsSource for this section only.
        /// </summary>
        [XmlIgnore]
        public IEnumerable ItemsSource { get; set; }

        [XmlAttribute]
        public string Name { get; set; }

        /// <summary>
        /// Positional tests that pick which lines belong to this section when reading. They are
        /// separate from the columns marked IsRecordIdentifier.
        /// </summary>
        [XmlArrayItem(ElementName = "IdentifierColumn")]
        public List<TextFileColumn> IdentifierColumns { get; set; }

        /// <summary>
        /// Writes a first line of 1-based column numbers, such as "1,2,3".
        /// </summary>
        [XmlAttribute]
        public bool IncludeColumnSequenceNumber { get; set; }

        [XmlAttribute]
        public bool IncludeColumnNames { get; set; }

        [XmlArrayItem(ElementName = "Column")]
        public List<TextFileColumn> Columns { get; set; }

        /// <summary>
        /// When false, the trailing delimiter after the last value of each line is removed.
        /// </summary>
        [XmlAttribute]
        public bool IncludeFinalDelimiter { get; set; }

        /// <summary>
        /// Writes, in this order, the optional numbers line, the optional names line and then the
        /// data lines, each ending with EndLine. It throws when neither this section nor the file
        /// has an ItemsSource.
        /// </summary>
        internal string BuildTextFileSection(TextFile textFile)
        {
            StringBuilder builder = new StringBuilder("");

            IEnumerable itemsSource = null;

            if (this.ItemsSource == null)
                itemsSource = textFile.ItemsSource;
            else
                itemsSource = this.ItemsSource;

            if (itemsSource == null)
            {
                throw new Exception("ItemsSource property must be defined at TextFileSection or TextFile level.");
            }
            string columnHeader = "";
            // With 3 columns and ",", the line builds as "1,2,3," and the trim below gives
            // "1,2,3". TrimEnd removes every trailing character that appears in the delimiter, not
            // just one whole delimiter.
            if (this.IncludeColumnSequenceNumber)
            {
                int counter = 1;
                foreach (TextFileColumn column in this.Columns)
                {
                    columnHeader += counter.ToString();

                    if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                        columnHeader += textFile.Delimiter;

                    counter++;
                }

                if (!this.IncludeFinalDelimiter)
                {
                    if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                        columnHeader = columnHeader.TrimEnd(textFile.Delimiter.ToCharArray());
                }
                builder.Append(columnHeader + TextFile.EndLine);
            }
            columnHeader = "";
            // Same shape as the numbers line, but uses each HeaderName. A null HeaderName adds
            // nothing.
            if (this.IncludeColumnNames)
            {
                foreach (TextFileColumn column in this.Columns)
                {
                    columnHeader += column.HeaderName;

                    if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                        columnHeader += textFile.Delimiter;
                }

                if (!this.IncludeFinalDelimiter)
                {
                    if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                        columnHeader = columnHeader.TrimEnd(textFile.Delimiter.ToCharArray());
                }

                builder.Append(columnHeader + TextFile.EndLine);
            }

            // Only the exact DataTableCollection type, such as DataSet.Tables, takes the table
            // route. Every other enumerable is written one item per line.
            Type typeItems = itemsSource.GetType();

            if (typeItems == typeof(DataTableCollection))
            {
                var items = ((DataTableCollection)itemsSource);

                // Two or more tables produce header, detail and total output, one table produces
                // plain rows, and zero tables produce nothing. The table output already ends with
                // EndLine, so the extra one adds a blank line.
                if (items.Count > 1)
                {
                    builder.Append(this.WriteTableHeader(items[0], textFile, ((DataTableCollection)itemsSource)) + TextFile.EndLine);   
                }
                else
                {
                    if (items.Count == 1)
                    {
                        builder.Append(this.WriteTableData(items[0], textFile) + TextFile.EndLine);
                    }
                }
            }
            else {

                // Each item gives one line, and a null item makes GetType throw
                // NullReferenceException.
                foreach (object item in itemsSource)
                {
                    Type itemType = item.GetType();

                    string itemValue = "";

                    if (this.Columns != null)
                    {
                        foreach (TextFileColumn column in this.Columns)
                        {
                            string value = column.FormatColumnValue(item, column);
                            if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                            {
                                // The check runs after padding. Values are never quoted, so any
                                // value containing the delimiter stops the whole build.
                                if (value.Contains(textFile.Delimiter))
                                    throw new System.Exception("Column Value cannot contain delimiter char. Delimiter: " +
                                                               textFile.Delimiter + " Column:" + column.Value + " Value:" +
                                                               value.ToString());
                                value = value + textFile.Delimiter;
                            }

                            itemValue += value;
                        }

                        // Removes exactly one delimiter, so an empty last field keeps its
                        // separator: values "a", "b", "" give "a,b,,", which becomes "a,b,".
                        if (!this.IncludeFinalDelimiter)
                        {
                            if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                                if (itemValue.EndsWith(textFile.Delimiter)) itemValue = itemValue.Substring(0, itemValue.Length - textFile.Delimiter.Length);
                        }

                        builder.Append(itemValue + TextFile.EndLine);
                    }
                }
            }

            return builder.ToString();
        }

        /// <summary>
        /// Re-reads the whole buffer as lines and returns a table shaped by
        /// BuildDataTableStructure. Positions are 1-based, and only lines matched by
        /// IdentifierColumns become rows.
        /// </summary>
        internal DataTable ReadTextFileSection(TextFile textFile, string buffer)
        {
            MemoryStream stream = new MemoryStream(Encoding.UTF8.GetBytes(buffer));
            StreamReader streamReader = new StreamReader(stream);

            DataTable resultTable = this.BuildDataTableStructure();

            DataRow member;
            StringBuilder filter = new StringBuilder("");
            bool isIdentifierMatch = false;
            string line;

            // The uniqueness key comes from Columns marked IsRecordIdentifier, not from
            // IdentifierColumns.
            var identifiersColumns = this.Columns.Where(item => item.IsRecordIdentifier).ToList();

            line = streamReader.ReadLine();
            while (line != null)
            {
                // Lines that are empty or only whitespace are skipped and never matched.
                if (!string.IsNullOrWhiteSpace(line))
                {
                    isIdentifierMatch = false;
                    if (this.IdentifierColumns != null)
                    {
                        //Positivos
                        foreach (TextFileColumn identifierColumn in this.IdentifierColumns)
                        {
                            // Checks the length before Substring so short lines cannot throw. For
                            // example, StartIndex 1, Length 2 and Value "H1" match lines starting
                            // with "H1". Negated entries also take part here with their '!'
                            // removed.
                            if (line.Length >= identifierColumn.StartIndex - 1 + identifierColumn.Length && line.Substring(identifierColumn.StartIndex - 1, identifierColumn.Length) == identifierColumn.Value.Replace("!", ""))
                            {
                                isIdentifierMatch = true;
                                break;
                            }
                        }
                        //Negativos
                        foreach (TextFileColumn identifierColumn in this.IdentifierColumns)
                        {
                            // After both loops, a line is kept only if it matches some entry
                            // without '!' and no entry with '!'. A line matching only a negated
                            // entry is set true above and then cleared here.
                            if (identifierColumn.Value.StartsWith("!"))
                            {
                                if (line.Length >= identifierColumn.StartIndex - 1 + identifierColumn.Length && line.Substring(identifierColumn.StartIndex - 1, identifierColumn.Length) == identifierColumn.Value.Replace("!", ""))
                                {
                                    isIdentifierMatch = false;
                                    break;
                                }
                            }
                        }

                    }

                    if (isIdentifierMatch)
                    {
                        filter.Clear();

                        member = resultTable.NewRow();

                        foreach (TextFileColumn column in this.Columns)
                        {
                            var valueSearch = 0;

                            // A configured Value fills the field with that constant for every row,
                            // ignoring the line.
                            if (!string.IsNullOrEmpty(column.Value))
                            {
                                member[column.HeaderName] = this.SetColumnType(column.Value, column);
                            }
                            else
                            {
                                // The field lies wholly inside the line. Text keeps its padding
                                // spaces, such as "AB   ".
                                if (line.Length >= (column.StartIndex - 1 + column.Length))
                                {
                                    member[column.HeaderName] =
                                   this.SetColumnType(line.Substring(column.StartIndex - 1, column.Length), column);
                                }
                                else
                                {
                                    // For a short line, the field takes whatever remains. For
                                    // example, a 10-character line with StartIndex 8 and Length 5
                                    // needs 12 characters, so valueSearch is 10 - 7 = 3 and
                                    // characters 8 to 10 are used.
                                    if (line.Length > column.StartIndex - 1)
                                    {
                                        valueSearch = line.Length - (column.StartIndex - 1);
                                        member[column.HeaderName] = this.SetColumnType(line.Substring(column.StartIndex - 1, (valueSearch)), column);
                                    }
                                    else
                                    {
                                        // A field that starts past the end of the line is read as
                                        // blank, which gives DBNull or "" below.
                                        member[column.HeaderName] = this.SetColumnType("", column);
                                    }
                                }
                            }
                        }

                        //Identificar los registros unicos
                        if (identifiersColumns != null && identifiersColumns.Count > 0)
                        {
                            // Builds a DataTable.Select expression such as Code='A''1' AND
                            // Branch='02', doubling single quotes so values cannot end the string
                            // literal early.
                            foreach (TextFileColumn column in identifiersColumns)
                            {
                                
                                filter.Append(column.HeaderName);
                                filter.Append("='");
                                filter.Append(member[column.HeaderName].ToString().Replace("'", "''"));

                                if (identifiersColumns.IndexOf(column) < identifiersColumns.Count - 1)
                                    filter.Append("' AND ");
                                else
                                filter.Append("'"); 
                            }
                            // The first line with a given key wins, and later lines with the same
                            // key values are dropped.
                            if (resultTable.Select(filter.ToString()).Length == 0)
                                resultTable.Rows.Add(member);
                        }
                        else
                        {
                            resultTable.Rows.Add(member);
                        }
                    }
                }
                line = streamReader.ReadLine();
            }

            return resultTable;
        }

        /// <summary>
        /// Maps DateType to a CLR type. Number becomes Int32, so a field like "12.5" fails
        /// conversion. Convert.ChangeType uses the current culture for dates and numbers, and
        /// Boolean accepts only "True" or "False" in any case. A failed conversion returns the raw
        /// string from the catch.
        /// </summary>
        protected object SetColumnType(string value, TextFileColumn column)
        {
            string typeColumn = "";

            if (column.DateType == TextFileColumnDataType.Text)
                typeColumn = "System.String";
            else if (column.DateType == TextFileColumnDataType.Date)
                typeColumn = "System.DateTime";
            else if (column.DateType == TextFileColumnDataType.Boolean)
                typeColumn = "System.Boolean";
            else if (column.DateType == TextFileColumnDataType.Number)
                typeColumn = "System.Int32";
            else if (column.DateType == TextFileColumnDataType.Decimal)
                typeColumn = "System.Decimal";

            
            // Blank or whitespace input becomes DBNull for nullable and non-text columns. Otherwise the string
            // itself is returned unchanged.
            if (!string.IsNullOrWhiteSpace(value))
            {
                if (!string.IsNullOrWhiteSpace(typeColumn))
                {
                    object resultValue;
                    
                    try
                    {
                        resultValue = Convert.ChangeType(value, Type.GetType(typeColumn));

                        // Shifts the decimal point by Scale places and rounds: "12345" with Scale
                        // "2" gives 12345 / 100 = 123.45, and "123.45" gives 1.2345, which rounds
                        // to 1.23. A non-numeric Scale throws inside the try, so the raw string is
                        // kept.
                        if (column.DateType == TextFileColumnDataType.Decimal && !string.IsNullOrWhiteSpace(column.Scale))
                        {
                            column.Scale = string.IsNullOrWhiteSpace(column.Scale) ? "2" : column.Scale;
                            decimal tempValue = Convert.ToDecimal(resultValue);
                            tempValue = tempValue / Convert.ToDecimal(Math.Pow(10, double.Parse(column.Scale)));
                            tempValue = Math.Round(tempValue, int.Parse(column.Scale));
                            resultValue = tempValue;
                        }
                       
                    }
                    catch
                    {
                        resultValue = value;
                    }

                    return resultValue;
                }
                else
                {
                    return value;
                }
            }
            else {
                // A non-nullable Text column keeps the blank text as read, spaces included.
                if (column.IsNullable || column.DateType != TextFileColumnDataType.Text)
                    return DBNull.Value;
                else
                    return value;
            }
        }

        /// <summary>
        /// Creates one column per configured column, named HeaderName and typed by DateType. Two
        /// columns with the same HeaderName make Columns.Add throw DuplicateNameException. The
        /// table takes the section's Name.
        /// </summary>
        protected DataTable BuildDataTableStructure()
        {
            var result = new DataTable(this.Name);

            foreach (TextFileColumn column in this.Columns)
            {
                var newColumn = new System.Data.DataColumn();
                newColumn.ColumnName = column.HeaderName;
                
                string typeColumn="";
                
                if (column.DateType == TextFileColumnDataType.Text)
                    typeColumn = "System.String";
                else if (column.DateType == TextFileColumnDataType.Date)
                    typeColumn = "System.DateTime";
                else if (column.DateType == TextFileColumnDataType.Boolean)
                    typeColumn = "System.Boolean";
                else if (column.DateType == TextFileColumnDataType.Number)
                    typeColumn = "System.Int32";
                else if (column.DateType == TextFileColumnDataType.Decimal)
                    typeColumn = "System.Decimal";
                
                newColumn.DataType = System.Type.GetType(typeColumn);  
                
                result.Columns.Add(newColumn);
            }

            return result;
        }

        /// <summary>
        /// Source[0] holds the header rows, Source[1] the detail rows and Source[2], if present,
        /// the total rows. Each header line uses this section's columns, followed by its detail
        /// lines formatted by Sections[1] and its totals by Sections[2]. RowKey must name an int
        /// column in every table used, because Field&lt;int&gt; throws on other types or null.
        /// </summary>
        protected string WriteTableHeader(DataTable dtHeader, TextFile textFile, DataTableCollection Source)
        {
            var builder = new StringBuilder("");

            foreach (DataRow row in dtHeader.Rows)
            {
                // The key column name is taken from the first configured column on every header
                // row.
                var rowKey = this.Columns[0].RowKey;
                var rowKeyValue = row.Field<int>(rowKey);

                Type itemType = row.GetType();

                string itemValue = "";

                

                if (this.Columns != null)
                {
                    foreach (TextFileColumn column in this.Columns)
                    {
                        var value = column.FormatColumnValue(row, column);
                        if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                        {
                            if (value.Contains(textFile.Delimiter))
                                throw new System.Exception("Column Value cannot contain delimiter char. Delimiter: " +
                                                           textFile.Delimiter + " Column:" + column.Value + " Value:" +
                                                           value.ToString());
                            value = value + textFile.Delimiter;
                        }
                        itemValue += value;
                    }

                    // Unlike the item path, this always strips one trailing delimiter, whatever
                    // IncludeFinalDelimiter says.
                    if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                        if (itemValue.EndsWith(textFile.Delimiter)) itemValue = itemValue.Substring(0, itemValue.Length - textFile.Delimiter.Length);

                    builder.Append(itemValue + TextFile.EndLine);

                    var strDtDetail=  string.Empty;

                    var dtDetail = new DataTable("dtDetail");
                    // Selects the detail rows whose key equals the header's, keeping their order
                    // in Source[1]. CopyToDataTable runs only when some match, because it throws
                    // on an empty sequence.
                    var Detail = Source[1].AsEnumerable().Where(rowsd => rowsd.Field<int>(rowKey) == rowKeyValue);
                    if (Detail.Count() > 0)
                    { 
                        dtDetail = Detail.CopyToDataTable(); 
                        strDtDetail = this.WriteTableDetail(dtDetail, textFile);
                        builder.Append(strDtDetail);
                    }

                    var strdtTotal = string.Empty;
                    var dtTotal = new DataTable("dtTotal");
                    // Totals are optional: with only two tables, nothing is written after the
                    // details.
                    var Total = Source.Count > 2 ? Source[2].AsEnumerable().Where(rowst => rowst.Field<int>(rowKey) == rowKeyValue) : Enumerable.Empty<DataRow>();
                    if (Total.Count() > 0)
                    {
                        dtTotal = Total.CopyToDataTable(); 
                        strdtTotal = this.WriteTableTotal(dtTotal, textFile);
                        builder.Append(strdtTotal);
                    }
                }
            }

            return builder.ToString();
        }

        /// <summary>
        /// Formats each detail row with the second section's columns, not this section's, so the
        /// layout needs at least two sections.
        /// </summary>
        protected string WriteTableDetail(DataTable dtDetail, TextFile textFile)
        {
            var builder = new StringBuilder("");

            foreach (DataRow row in dtDetail.Rows)
            {
                Type itemType = row.GetType();

                string itemValue = "";

                

                if (textFile.Sections[1].Columns != null)
                {
                    foreach (TextFileColumn column in textFile.Sections[1].Columns)
                    {

                        var value = column.FormatColumnValue(row, column);
                        if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                        {
                            if (value.Contains(textFile.Delimiter))
                                throw new System.Exception("Column Value cannot contain delimiter char. Delimiter: " +
                                                           textFile.Delimiter + " Column:" + column.Value + " Value:" +
                                                           value.ToString());
                            value = value + textFile.Delimiter;
                        }

                        itemValue += value;
                    }

                    if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                        if (itemValue.EndsWith(textFile.Delimiter)) itemValue = itemValue.Substring(0, itemValue.Length - textFile.Delimiter.Length);

                    builder.Append(itemValue + TextFile.EndLine);
                }
            }
            return builder.ToString();
        }

        /// <summary>
        /// Formats each total row with the third section's columns. Here row is typed as object,
        /// but GetItemValue still sees a DataRow at run time and reads it by column name.
        /// </summary>
        protected string WriteTableTotal(DataTable dtTotal, TextFile textFile)
        {
            var builder = new StringBuilder("");

            foreach ( var row in dtTotal.Rows)
            {
                Type itemType = row.GetType();
                string itemValue = "";
                if (textFile.Sections[2].Columns != null)
                {
                    foreach (TextFileColumn column in textFile.Sections[2].Columns)
                    {
                        var value = column.FormatColumnValue(row, column);
                        if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                        {
                            if (value.Contains(textFile.Delimiter))
                                throw new System.Exception("Column Value cannot contain delimiter char. Delimiter: " +
                                                           textFile.Delimiter + " Column:" + column.Value + " Value:" +
                                                           value.ToString());
                            value = value + textFile.Delimiter;
                        }
                        itemValue += value;
                    }

                    if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                        if (itemValue.EndsWith(textFile.Delimiter)) itemValue = itemValue.Substring(0, itemValue.Length - textFile.Delimiter.Length);

                    builder.Append(itemValue + TextFile.EndLine);
                }
            }
            return builder.ToString();
        }

        /// <summary>
        /// Single-table output: each row is one line built from this section's columns.
        /// </summary>
        protected string WriteTableData(DataTable dtData, TextFile textFile)
        {
            var builder = new StringBuilder("");

            foreach (DataRow row in dtData.Rows)
            {
                Type itemType = row.GetType();

                string itemValue = "";
                if (this.Columns != null)
                {
                    foreach (TextFileColumn column in this.Columns)
                    {
                        var value = column.FormatColumnValue(row, column);
                        if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                        {
                            if (value.Contains(textFile.Delimiter))
                                throw new System.Exception("Column Value cannot contain delimiter char. Delimiter: " +
                                                           textFile.Delimiter + " Column:" + column.Value + " Value:" +
                                                           value.ToString());
                            value = value + textFile.Delimiter;
                        }
                        itemValue += value;
                    }

                    if (textFile.Type == TextFileType.Delimited && !string.IsNullOrEmpty(textFile.Delimiter))
                        if (itemValue.EndsWith(textFile.Delimiter)) itemValue = itemValue.Substring(0, itemValue.Length - textFile.Delimiter.Length);

                    builder.Append(itemValue + TextFile.EndLine);
                }
            }

            return builder.ToString();
        }
    }

    /// <summary>
    /// Number reads as Int32, Decimal reads as Decimal with optional Scale, and Date reads as
    /// DateTime.
    /// </summary>
    [Serializable]
    public enum TextFileColumnDataType
    {
        Text,
        Number,
        Boolean,
        Date,
        Decimal
    }
}
