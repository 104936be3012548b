using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Collections.Generic;

namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    /// <summary>
    /// Encapsulates generic arguments to update data in a database.
    /// </summary>
    public class UpdateDataTableArgs
    {


        /// <summary>
        /// Name of the table that will be updated on the database
        /// </summary>
        private string tableName;


        /// <summary>
        /// Columns and new values of those columns that will be updated
        /// </summary>
        private List<DataTableUpdateColumn> columns;


        /// <summary>
        /// Filter criterias to be applied to the table when it is updated.
        /// </summary>
        private List<DbColumnFilterGroup> filterGroups;

        public string TableName
        {
            get { return this.tableName; }
            set { this.tableName = value; }
        }




        public List<DataTableUpdateColumn> Columns
        {
            get { return this.columns; }
            set { this.columns = value; }
        }










        /// <summary>
        /// Null until set. Groups are held in list order.
        /// </summary>
        public List<DbColumnFilterGroup> FilterGroups
        {
            get { return filterGroups; }
            set { filterGroups = value; }
        }
    }
}
