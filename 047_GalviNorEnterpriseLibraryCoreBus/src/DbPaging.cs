/*
 * Holds the page size and the page number to fetch for a data view.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;


namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    /// <summary>
    /// Specifies the Paging instructions to be applied to a data View
    /// </summary>
    public class DbPaging
    {


        /// <summary>
        /// Zero by default, so the parameterless constructor leaves the page size unset.
        /// </summary>
        private int itemsPerPage = 0;


        /// <summary>
        /// Starts at 1, the first page.
        /// </summary>
        private int currentPage = 1;

        public DbPaging()
        {
        }

        /// <summary>
        /// Stores both values as given, without checking for zero or negative numbers.
        /// </summary>
        public DbPaging(int itemsPerPage, int currentPage)
        {
            this.itemsPerPage = itemsPerPage;
            this.currentPage = currentPage;
        }

        public int ItemsPerPage
        {
            get { return itemsPerPage; }
            set { itemsPerPage = value; }
        }






        public int CurrentPage
        {
            get { return currentPage; }
            set { currentPage = value; }
        }
    }
}
