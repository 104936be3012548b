/*
 * Carries filter groups, column sorts and paging for an entity search, without naming a view or
 * columns as GetDataViewArgs does. All three start as null and no defaults are supplied, so
 * callers create the ones they need.
 */
using System.Collections.Generic;

namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    /// <summary>
    ///  Encapsula genericamente los filtros, ordenamiento y Paginacion para una busqueda de entidades
    /// </summary>
    public class SearchArgs
    {

        private List<DbColumnFilterGroup> filterGroups;

        private List<DbColumnSort> columnSorts;

        private DbPaging paging;

        public List<DbColumnFilterGroup> FilterGroups
        {
            get { return this.filterGroups; }
            set { this.filterGroups = value; }
        }






        public List<DbColumnSort> ColumnSorts
        {
            get { return this.columnSorts; }
            set { this.columnSorts = value; }
        }





        public DbPaging Paging
        {
            get { return this.paging; }
            set { this.paging = value; }
        }
    }
}
