using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Collections.Generic;

namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    /// <summary>
    /// One row of a DataView. Its cells are keyed by column name.
    /// </summary>
    public class DataViewRow
    {

        /// <summary>
        /// representa las celdas de la fila. Se expone mediante una propiedad publica de solo lectura (la variable verdadera es privada).
        /// </summary>
        private Dictionary<string, object> cells = new Dictionary<string, object>();

        /// <summary>
        /// There is no setter, so the dictionary cannot be replaced, but its contents can still
        /// change. DataView adds and removes keys here as columns change.
        /// </summary>
        public Dictionary<string, object> Cells
        {
            get
            {
                return this.cells;
            }
        }


        /// <summary>
        /// Reading a column name that has no cell throws KeyNotFoundException. Writing one adds the
        /// cell.
        /// </summary>
        public object this[string columnName]
        {
            get
            {
                return this.cells[columnName];
            }
            set
            {
                this.cells[columnName] = value;
            }
        }
    }
}
