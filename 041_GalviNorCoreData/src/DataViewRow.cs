/*
 * Wraps a cell dictionary keyed by column name with a string indexer. Reading an unknown column
 * throws KeyNotFoundException, while writing one adds a new cell even if no matching column
 * exists.
 */
using System.Collections.Generic;

namespace GalviNor.Core.Data
{
    public class DataViewRow
    {
        #region Properties        
        
        private Dictionary<string, object> cells = new Dictionary<string,object>();
        public Dictionary<string, object> Cells
        {
            get { return cells; }
        }

        public object this[string columnName]
        {
            get
            {
                return this.Cells[columnName];
            }
            set
            {
                this.Cells[columnName] = value;
            }
        }
        #endregion
    }
}
