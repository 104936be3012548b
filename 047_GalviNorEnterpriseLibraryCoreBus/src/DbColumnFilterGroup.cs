/*
 * Groups column filters under one logical operator, And by default, and starts with an empty
 * filter list so filters can be added at once. Lists of these groups are the filter criteria
 * carried by the search, view and scalar argument classes.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Collections.Generic;

namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    public class DbColumnFilterGroup
    {
        private LogicalOperators logicalOperator = LogicalOperators.And;
        private List<DbColumnFilter> filters = new List<DbColumnFilter>();

        public DbColumnFilterGroup()
        {
        }

        public LogicalOperators LogicalOperator
        {
            get
            {
                return this.logicalOperator;
            }
            set
            {
                this.logicalOperator = value;
            }
        }



        public List<DbColumnFilter> Filters
        {
            get
            {
                return this.filters;
            }
            set
            {
                this.filters = value;
            }
        }
    }
}
