/*
 * Bundles a CompactData table with SQL command text, paging settings and a total item count. The
 * two-argument constructor sets only Data and TotalItems, so SqlCommandText and Paging stay null
 * until assigned.
 */
using System;

namespace GalviNor.Core.Data
{
    public class CompactDataResult
    {
        #region Properties

        private String sqlCommandText;
        private CompactData compactData;
        private DbPaging paging;
        private Int32 totalItems;
        public string SqlCommandText
        {
            get { return sqlCommandText; }
            set { sqlCommandText = value; }
        }
        public CompactData Data
        {
            get { return compactData; }
            set { compactData = value; }
        }
        public DbPaging Paging
        {
            get { return paging; }
            set { paging = value; }
        }
        /// <summary>
        /// Stored as given; nothing here compares it with Data.Rows.Count.
        /// </summary>
        public int TotalItems
        {
            get { return totalItems; }
            set { totalItems = value; }
        }
        #endregion

        public CompactDataResult()
        { }

        public CompactDataResult(CompactData data, int totalItems)
        {
            this.Data = data;
            this.TotalItems = totalItems;
        }
    }
}
