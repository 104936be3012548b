/*
 * Wraps a DataView together with a total item count and the paging settings that go with it. All
 * three are plain settable state with no checks or links between them.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;


namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    /// <summary>
    /// Encapsulates  a data view (dataview) and the statistical information about the paginalization
    /// </summary>
    public class DataViewResult
    {


        private DataView dataView;


        private DbPaging paging;


        private int totalItems;

        public DataViewResult()
        {
        }

        /// <summary>
        /// Leaves Paging null; a caller that needs it must set it separately.
        /// </summary>
        public DataViewResult(DataView dataView, int totalItems)
        {
            this.DataView = dataView;
            this.TotalItems = totalItems;
        }

        public DataView DataView
        {
            get { return this.dataView; }
            set { this.dataView = value; }
        }



        public DbPaging Paging
        {
            get { return this.paging; }
            set { this.paging = value; }
        }





        public int TotalItems
        {
            get { return this.totalItems; }
            set { this.totalItems = value; }
        }
    }

}
