/*
 * Tests SQL text generation from view, scalar and update arguments through SqlDataScripting and
 * BaseDataAccess, plus decimal formatting and the in-memory DataView. BuildViewArgs sets up a
 * grouped, filtered view used by both generators. The Where constant holds the WHERE clause both
 * must emit, so the two paths are checked against the same text. Every assertion compares
 * generated strings.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using GalviNor.Core.Data;
using GalviNor.Core.Data.Scripting;
using GalviNor.Core.DataAccess;
using Xunit;

namespace GalviNor.Core.Tests
{
    public class DataTests
    {
        /// <summary>
        /// Builds args with a GROUP BY column, a summed column aliased TotalBoxes and a column kept
        /// out of the SELECT. It adds two WHERE filter groups and one HAVING group on the sum.
        /// </summary>
        static GetDataViewArgs BuildViewArgs(string viewName)
        {
            var args = new GetDataViewArgs { ViewName = viewName };
            args.Columns.Add(new DbColumn { Name = "Farm", GroupingMode = ViewColumnGroupingMode.GroupBy });
            args.Columns.Add(new DbColumn { Name = "Boxes", GroupingMode = ViewColumnGroupingMode.Sum, Alias = "TotalBoxes" });
            args.Columns.Add(new DbColumn { Name = "Hidden", IncludeInSelectClause = false });

            // With two text values, the O'Hara name shows quoting: it must appear as 'O''Hara' in
            // the Where constant.
            var farms = new DbColumnFilter("Farm", LogicalOperators.And, BasicDataTypes.Text, ConditionTypes.In);
            farms.ConditionValues.AddRange(new object[] { "F1", "O'Hara" });
            var dates = new DbColumnFilter("Date", LogicalOperators.And, BasicDataTypes.Date, ConditionTypes.Between);
            dates.ConditionValues.AddRange(new object[] { "2024-01-01", "2024-01-31" });
            args.FilterGroups.Add(new DbColumnFilterGroup { Filters = { farms } });
            // IncludeNullValues adds "OR Boxes IS NULL" inside this filter's own parentheses.
            var boxes = new DbColumnFilter("Boxes", LogicalOperators.And, BasicDataTypes.Number, ConditionTypes.GreaterThan) { IncludeNullValues = true };
            boxes.ConditionValues.Add(5);
            // The group's Or is written before its parentheses. Inside the group, the boxes
            // filter's And joins it to the dates filter, while the first filter's operator is not
            // written.
            args.FilterGroups.Add(new DbColumnFilterGroup { LogicalOperator = LogicalOperators.Or, Filters = { dates, boxes } });

            // A filter with a grouping mode goes to HAVING and is written against SUM(Boxes).
            var total = new DbColumnFilter("Boxes", LogicalOperators.And, BasicDataTypes.Number, ConditionTypes.GreaterThan) { GroupingMode = ViewColumnGroupingMode.Sum };
            total.ConditionValues.Add(100);
            args.GroupingFilterGroups.Add(new DbColumnFilterGroup { Filters = { total } });
            return args;
        }

        /// <summary>
        /// The spacing and the mixed-case Or/And must match the generators' output character for
        /// character.
        /// </summary>
        const string Where = " WHERE (Farm IN ('F1','O''Hara')) Or (Date BETWEEN '2024-01-01' AND '2024-01-31' And (Boxes > 5 OR Boxes IS NULL))";

        [Fact]
        public void Script_DataView_FiltersGroupsSortsAndPages()
        {
            var scripting = new SqlDataScripting();
            var args = BuildViewArgs("Sales.vwOrders");
            args.Sorts.Add(new DbColumnSort("Farm", SortDirections.Descending));

            // Hidden is missing from the SELECT because IncludeInSelectClause is false.
            Assert.Equal("SELECT Farm,SUM(Boxes) AS TotalBoxes FROM [Sales].[vwOrders] " + Where + " GROUP BY Farm  HAVING (SUM(Boxes) > 100)  ORDER BY Farm DESC",
                scripting.Script(args));

            // Paging 20 per page on page 3 wraps the query in a ROW_NUMBER CTE and keeps rows
            // (3-1)*20+1 = 41 through 3*20 = 60.
            args.Paging = new DbPaging(20, 3);
            Assert.Equal("WITH Temp AS (SELECT ROW_NUMBER() OVER( ORDER BY Farm DESC) AS IndexId , Farm,SUM(Boxes) AS TotalBoxes FROM [Sales].[vwOrders] " + Where
                + " GROUP BY Farm  HAVING (SUM(Boxes) > 100) ) SELECT * FROM Temp WHERE IndexId BETWEEN 41 AND 60; ", scripting.Script(args));
        }

        [Fact]
        public void Script_DataView_SortsByFirstColumnWhenNoneGivenAndNeedsColumnsOtherwise()
        {
            var scripting = new SqlDataScripting();
            var args = new GetDataViewArgs { ViewName = "vwFarms", Columns = { new DbColumn { Name = "Code" } } };

            Assert.Equal("SELECT Code FROM [vwFarms]   ORDER BY Code ASC", scripting.Script(args));
            // With no columns there is no first column to sort by, so Script throws.
            Assert.Throws<Exception>(() => scripting.Script(new GetDataViewArgs { ViewName = "vwFarms" }));
        }

        [Fact]
        public void Script_DataScalar_AggregatesWithFilters()
        {
            // Setting Schema adds the [dbo] prefix. The scalar script separates its clauses with
            // CRLF line breaks.
            var scripting = new SqlDataScripting { Schema = "dbo" };
            var args = new GetDataScalarArgs("vwOrders", new DbColumn { Name = "OrderId", GroupingMode = ViewColumnGroupingMode.CountDistinct });
            var farm = new DbColumnFilter("Farm", LogicalOperators.And, BasicDataTypes.Text, ConditionTypes.EqualsTo);
            farm.ConditionValues.Add("F1");
            args.FilterGroups.Add(new DbColumnFilterGroup { Filters = { farm } });

            Assert.Equal("SELECT COUNT(DISTINCT OrderId) \r\nFROM [dbo].[vwOrders] \r\n WHERE (Farm = 'F1') \r\n", scripting.Script(args));
        }

        [Fact]
        public void BaseDataAccess_BuildsSqlWithoutDatabase()
        {
            var dataAccess = new BaseDataAccess("Data Source=127.0.0.1;Initial Catalog=Sales;Integrated Security=True");
            var args = BuildViewArgs("vwOrders");

            // Unlike the scripting, the data access requires explicit sorts.
            Assert.Throws<Exception>(() => dataAccess.BuildSqlCommandText(args));

            args.Sorts.Add(new DbColumnSort("Farm", SortDirections.Ascending));
            // An undotted view name gets the [dbo] schema here.
            Assert.Equal("SELECT Farm,SUM(Boxes) AS TotalBoxes FROM [dbo].[vwOrders] " + Where + " GROUP BY Farm  HAVING (SUM(Boxes) > 100)  ORDER BY Farm ASC",
                dataAccess.BuildSqlCommandText(args));
            Assert.StartsWith("SELECT COUNT(Boxes) \r\nFROM [dbo].[vwOrders]",
                dataAccess.BuildSqlCommandText(new GetDataScalarArgs("vwOrders", new DbColumn { Name = "Boxes", GroupingMode = ViewColumnGroupingMode.Count })));
            var dotted = new GetDataViewArgs { ViewName = "Sales.vwOrders", Columns = { new DbColumn { Name = "OrderId" } }, Sorts = { new DbColumnSort("OrderId", SortDirections.Ascending) } };
            // A dotted view name supplies its own schema instead.
            Assert.StartsWith("SELECT OrderId FROM [Sales].[vwOrders] ", dataAccess.BuildSqlCommandText(dotted));

            var update = new UpdateDataTableArgs { TableName = "tblOrders", Columns = { new DataTableUpdateColumn { Name = "Status", Value = "2" } } };
            // An update with no filter groups throws. With one filter added, that filter becomes
            // the WHERE clause of the UPDATE.
            Assert.Throws<Exception>(() => dataAccess.BuildSqlCommandText(update));
            update.FilterGroups.Add(new DbColumnFilterGroup { Filters = { new DbColumnFilter("OrderId", LogicalOperators.And, BasicDataTypes.Number, ConditionTypes.EqualsTo) { ConditionValues = { 9 } } } });
            Assert.Equal("UPDATE [dbo].[tblOrders] SET [Status] = '2'  WHERE (OrderId = 9);", dataAccess.BuildSqlCommandText(update));

            var badSort = new GetDataViewArgs { ViewName = "vwOrders", Columns = { new DbColumn { Name = "OrderId" } }, Sorts = { new DbColumnSort("OrderId; x", SortDirections.Ascending) } };
            // Names containing ";" or ")" are rejected with ArgumentException rather than written
            // into the SQL.
            Assert.Throws<ArgumentException>(() => dataAccess.BuildSqlCommandText(badSort));
            var badColumn = new GetDataViewArgs { ViewName = "vwOrders", Columns = { new DbColumn { Name = "OrderId) x" } }, Sorts = { new DbColumnSort("OrderId", SortDirections.Ascending) } };
            Assert.Throws<ArgumentException>(() => dataAccess.BuildSqlCommandText(badColumn));
        }

        /// <summary>
        /// Exposes the inherited ValueToSqlCommandText through a public method so the culture test
        /// can call it.
        /// </summary>
        class ValueScript : BaseDataAccess
        {
            public ValueScript() : base("Data Source=127.0.0.1") { }
            public string Text(object value) { return ValueToSqlCommandText(value); }
        }

        [Fact]
        public void ValueToSqlCommandText_WritesDecimalsWithAPointUnderACommaCulture()
        {
            // The thread culture is saved and restored in finally, so the comma-decimal culture
            // does not leak into later code on this thread.
            CultureInfo culture = Thread.CurrentThread.CurrentCulture;
            try
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-CO");
                // es-CO writes 2.5 with a comma as the decimal separator, yet the SQL text must
                // still use a point.
                Assert.Equal("2.5", new ValueScript().Text(2.5m));
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        [Fact]
        public void DataView_KeepsRowCellsInStepWithColumns()
        {
            var view = new DataView();
            var row = new DataViewRow();
            // The row joins before any column exists, so columns added later must still give it a
            // cell.
            view.Rows.Add(row);

            view.Columns.Add(new DataViewColumn { Name = "Farm" });
            // Inserting at index 0 still leaves the row's cell keys in the order Farm, Id, as the
            // assertion shows.
            view.Columns.Insert(0, new DataViewColumn { Name = "Id" });
            Assert.Equal(new[] { "Farm", "Id" }, new List<string>(row.Cells.Keys).ToArray());

            // Removing the column at index 1 (Farm) drops its cell from existing rows. A row added
            // afterwards gets a cell for each remaining column.
            view.Columns.RemoveAt(1);
            var second = new DataViewRow();
            view.Rows.Add(second);
            Assert.Equal(new[] { "Id" }, new List<string>(row.Cells.Keys).ToArray());
            Assert.True(second.Cells.ContainsKey("Id"));
        }

        [Fact]
        public void CustomDataTypeValue_KeepsNormalizedValue()
        {
            var value = new CustomDataTypeValue { DataType = new CustomDataType { Type = BasicDataTypes.Boolean } };

            // For the Boolean type, the assigned "TRUE" is read back normalized as "True".
            value.Value = "TRUE";

            Assert.Equal("True", value.Value);
        }
    }
}
