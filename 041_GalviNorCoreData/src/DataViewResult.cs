/*
 * Bundles a DataView with SQL command text, paging settings and a total item count. The
 * two-argument constructor sets only DataView and TotalItems and leaves the other two null.
 */
using System;

namespace GalviNor.Core.Data
{
    public class DataViewResult
    {
        #region Properties

        private String sqlCommandText;
        private DataView dataView;
        private DbPaging paging;
        private int totalItems;
        public string SqlCommandText
        {
            get { return sqlCommandText; }
            set { sqlCommandText = value; }
        }
        public DataView DataView
        {
            get { return dataView; }
            set { dataView = value; }
        }
        public DbPaging Paging
        {
            get { return paging; }
            set { paging = value; }
        }
        /// <summary>
        /// Stored as given and not compared with DataView.Rows.Count.
        /// </summary>
        public int TotalItems
        {
            get { return totalItems; }
            set { totalItems = value; }
        }
        #endregion

        public DataViewResult()
        { }

        public DataViewResult(DataView dataView, int totalItems)
        {
            this.DataView = dataView;
            this.TotalItems = totalItems;
        }
    }
}
