/*
 * Bundles a DataCollection with SQL command text, paging settings and a total item count. The
 * two-argument constructor sets only Data and TotalItems, so SqlCommandText and Paging stay null
 * until assigned.
 */
using System;

namespace GalviNor.Core.Data
{
    public class DataCollectionResult
    {
        #region Properties

        private String sqlCommandText;
        private DataCollection dataCollection;
        private DbPaging paging;
        private int totalItems;
        public string SqlCommandText
        {
            get { return sqlCommandText; }
            set { sqlCommandText = value; }
        }
        public DataCollection Data
        {
            get { return dataCollection; }
            set { dataCollection = value; }
        }
        public DbPaging Paging
        {
            get { return paging; }
            set { paging = value; }
        }
        /// <summary>
        /// Kept as given; nothing here checks it against the number of rows in Data.
        /// </summary>
        public int TotalItems
        {
            get { return totalItems; }
            set { totalItems = value; }
        }
        #endregion

        public DataCollectionResult()
        { }

        public DataCollectionResult(DataCollection data, int totalItems)
        {
            this.Data = data;
            this.TotalItems = totalItems;
        }
    }
}
