using GalviNor.Core.BusinessEntities;

namespace GalviNor.Core.Data
{
    /// <summary>
    /// Page position and size for a query. The parameterless constructor leaves both at 0, and
    /// nothing here checks the range or says whether pages start at 0 or 1.
    /// </summary>
    public class DbPaging
    {
        #region Properties

        private int itemsPerPage;
        private int currentPage;

        /// <summary>
        /// Gets or sets the amount of items per page value.
        /// </summary>
        public int ItemsPerPage
        {
            get { return itemsPerPage; }
            set { itemsPerPage = value; }
        }

        /// <summary>
        /// Gets or sets the current page value.
        /// </summary>
        public int CurrentPage
        {
            get { return currentPage; }
            set { currentPage = value; }
        }
        #endregion

        #region Constructors

        public DbPaging()
        { }
        public DbPaging(int itemsPerPage, int currentPage)
        {
            this.ItemsPerPage = itemsPerPage;
            this.CurrentPage = currentPage;
        }
        #endregion
    }
}
