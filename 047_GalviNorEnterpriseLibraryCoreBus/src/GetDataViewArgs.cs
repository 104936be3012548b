/*
 * Bundles everything needed to fetch a DataView from a named database view: the columns to return,
 * filter groups, sort order and paging. Every list and the paging start as null, so a caller must
 * create each one it uses before adding to it.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Collections.Generic;


namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    /// <summary>
    /// Encapsulates generic arguments to return a data View (<seealso cref="DataView"/> ) from a database.
    /// </summary>
    public class GetDataViewArgs
    {
        private string viewName;


        private List<DbColumn> columns;


        private List<DbColumnFilterGroup> filterGroups;


        private List<DbColumnSort> sorts;


        private DbPaging paging;


        public string ViewName
        {
            get { return this.viewName; }
            set { this.viewName = value; }
        }






        /// <summary>
        /// Each DbColumn carries an alias, a select flag and a grouping mode, so this list also
        /// describes any grouping of the view.
        /// </summary>
        public List<DbColumn> Columns
        {
            get { return this.columns; }
            set { this.columns = value; }
        }







        public List<DbColumnFilterGroup> FilterGroups
        {
            get { return this.filterGroups; }
            set { this.filterGroups = value; }
        }








        public List<DbColumnSort> Sorts
        {
            get { return this.sorts; }
            set { this.sorts = value; }
        }






        public DbPaging Paging
        {
            get { return this.paging; }
            set { this.paging = value; }
        }
    }
}
