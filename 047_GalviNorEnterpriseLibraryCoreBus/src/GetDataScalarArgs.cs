using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Collections.Generic;


namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    /// <summary>
    /// Encapsulates generic arguments to return a single value from a database.
    /// </summary>
    public class GetDataScalarArgs
    {

        /// <summary>
        /// View that will be interrogated on the database
        /// </summary>
        private string viewName;


        /// <summary>
        /// Column to be returned as a single value
        /// </summary>
        private DbColumn column;


        /// <summary>
        /// Filter criterias to be applied to the view when it is queried.
        /// </summary>
        private List<DbColumnFilterGroup> filterGroups;

        /// <summary>
        /// Required name of the view to query. It is null until set.
        /// </summary>
        public string ViewName
        {
            get { return this.viewName; }
            set { this.viewName = value; }
        }




        /// <summary>
        /// Column whose single value is returned. Its GroupingMode can be set to an aggregate, for
        /// example Count.
        /// </summary>
        public DbColumn Column
        {
            get { return this.column; }
            set { this.column = value; }
        }







        /// <summary>
        /// Null until set. Groups are held in list order, each with its own LogicalOperator.
        /// </summary>
        public List<DbColumnFilterGroup> FilterGroups
        {
            get { return filterGroups; }
            set { filterGroups = value; }
        }
    }
}
