using System.Collections.Generic;

namespace GalviNor.Core.Data
{
    /// <summary>
    /// Represents the arguments used to read a scalar value from a view
    /// </summary>
    public class GetDataScalarArgs
    {
        #region Members

        /// <summary>
        /// All three start null; both constructors then assign them.
        /// </summary>
        private string _viewName = null;
        private DbColumn _column = null;
        private List<DbColumnFilterGroup> _filters = null;

        #endregion

        #region .ctor

        /// <summary>
        /// Creates a new instance of the GetDataScalarArgs class
        /// </summary>
        public GetDataScalarArgs()
        {
            ViewName = null;
            Column = null;
            // FilterGroups starts as an empty list, never null, so callers can add groups at once;
            // only the setter can make it null.
            FilterGroups = new List<DbColumnFilterGroup>();
        }

        /// <summary>
        /// Creates a new instance of the GetDataScalarArgs class
        /// </summary>
        public GetDataScalarArgs(string viewName, DbColumn column)
        {
            // Neither argument is checked, so a null view name or column is kept until the query
            // is built.
            ViewName = viewName;
            Column = column;
            FilterGroups = new List<DbColumnFilterGroup>();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Get or set as a string the view name
        /// </summary>
        public string ViewName
        {
            get { return _viewName; }
            set { _viewName = value; }
        }

        /// <summary>
        /// Get or set the data of the column to be returned
        /// </summary>
        public DbColumn Column
        {
            get { return _column; }
            set { _column = value; }
        }

        /// <summary>
        /// Get or set the data of the filters of the view
        /// </summary>
        public List<DbColumnFilterGroup> FilterGroups 
        {
            get { return _filters; }
            set { _filters = value; }
        }

        #endregion

    }
}
