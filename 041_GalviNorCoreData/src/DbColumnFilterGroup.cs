/*
 * Groups column filters under one logical operator. The constructor defaults the operator to And
 * and starts with an empty filter list, so callers can add filters straight away; Filters is null
 * only if a caller assigns null through the setter.
 */
using System.Collections.Generic;
using System.Linq.Expressions;

namespace GalviNor.Core.Data
{
    public class DbColumnFilterGroup
    {
        private LogicalOperators logicalOperator;
        public LogicalOperators LogicalOperator
        {
            get { return this.logicalOperator; }
            set { this.logicalOperator = value; }
        }

        private List<DbColumnFilter> filters;
        public System.Collections.Generic.List<DbColumnFilter> Filters
        {
            get { return this.filters; }
            set { this.filters = value; }
        }


        public DbColumnFilterGroup()
        {
            this.LogicalOperator = LogicalOperators.And;
            this.Filters = new List<DbColumnFilter>();
        }
    }
}
