/*
 * Describes one condition on a named column: the comparison to use, the values to compare against,
 * the column's basic type, whether null values also match, and the logical operator joining it
 * with other conditions. Filters are collected in DbColumnFilterGroup lists, which the query
 * argument classes carry.
 */
using System.Collections.Generic;

namespace GalviNor.Core.Data
{
    /// <summary>
    /// Represents a filter applied to a data table or view
    /// </summary>
    public class DbColumnFilter : IDbColumn
    {

        private string name;


        private LogicalOperators logicalOperator;

        private BasicDataTypes dataType;

        private ConditionTypes conditionType;

        private List<object> conditionValues;

        private bool includeNullValues;

        /// <summary>
        /// The default filter is an equality test joined with And. It starts with an empty value
        /// list, so values can be added without a null check. DataType keeps its default, Text.
        /// </summary>
        public DbColumnFilter()
        {
            this.LogicalOperator = LogicalOperators.And;
            this.ConditionValues = new List<object>();


            this.ConditionType = ConditionTypes.EqualsTo;

            this.IncludeNullValues = false;
        }

        /// <summary>
        /// Unlike the parameterless constructor this one also sets DataType. It still starts with
        /// an empty value list, so the values to compare against are added afterwards.
        /// </summary>
        public DbColumnFilter(string name, LogicalOperators logicalOperator, BasicDataTypes dataType, ConditionTypes conditionType)
        {
            this.Name = name;
            this.LogicalOperator = logicalOperator;
            this.ConditionValues = new List<object>();
            this.DataType = dataType;
            this.ConditionType = conditionType;

            this.IncludeNullValues = false;


        }

        public string Name
        {
            get { return name; }
            set { name = value; }
        }



        public LogicalOperators LogicalOperator
        {
            get { return logicalOperator; }
            set { logicalOperator = value; }
        }



        public BasicDataTypes DataType
        {
            get { return dataType; }
            set { dataType = value; }
        }



        public ConditionTypes ConditionType
        {
            get { return conditionType; }
            set { conditionType = value; }
        }


        public List<object> ConditionValues
        {
            get { return conditionValues; }
            set { conditionValues = value; }
        }





        public bool IncludeNullValues
        {
            get { return includeNullValues; }
            set { includeNullValues = value; }
        }

        /// <summary>
        /// Aggregate applied to the column when the filter goes into a HAVING clause; None by
        /// default.
        /// </summary>
        public ViewColumnGroupingMode GroupingMode { get; set; }
    }
}
