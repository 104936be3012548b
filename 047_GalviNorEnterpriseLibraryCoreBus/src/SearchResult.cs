using System;
using System.Collections.Generic;


namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    /// <summary>
    /// Encapsula genericamente el resultado de una busqueda de entidades a partir de los argumentos de busqueda (filtros, ordenamiento, Paginacion)
    /// </summary>
    public class SearchResult<Type>
    {


        private int totalItems;


        /// <summary>
        /// Starts empty, so Items is not null after the parameterless constructor.
        /// </summary>
        private List<Type> items = new List<Type>();

        public SearchResult()
        {

        }

        /// <summary>
        /// Keeps the given list rather than a copy. TotalItems can exceed Items.Count when only one
        /// page of the matches is returned.
        /// </summary>
        public SearchResult(List<Type> items, int totalItems)
        {
            this.items = items;
            this.totalItems = totalItems;
        }


        public List<Type> Items
        {
            get { return this.items; }
            set { this.items = value; }
        }



        /// <summary>
        /// Count of all matches across every page, not just the entries in Items.
        /// </summary>
        public int TotalItems
        {
            get { return this.totalItems; }
            set { this.totalItems = value; }
        }
    }
}
