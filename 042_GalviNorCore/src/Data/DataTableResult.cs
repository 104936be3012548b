/*
 * Bundles a DataTable of rows with a total item count, paging settings and command text, all
 * settable after construction.
 */
using System.Data;

namespace GalviNor.Core.Data {
    public class DataTableResult {
        public DataTableResult() {}
        /// <summary>
        /// SqlCommandText and Paging stay null here.
        /// </summary>
        public DataTableResult(DataTable data, int totalItems) {
            this.Data = data;
            this.TotalItems = totalItems;
        }

        public string SqlCommandText { get; set; }

        public DataTable Data { get; set; }

        public DbPaging Paging { get; set; }

        public int TotalItems { get; set; }

    }
}
