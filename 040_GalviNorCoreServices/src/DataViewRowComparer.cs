/*
 * Supplies row equality and hashing for hashed collections. Rows match when each of the first
 * row's cells equals the second row's cell under the same key. The hash comes from the trimmed
 * cell text.
 */
using System.Collections.Generic;
using System.Linq;
using GalviNor.Core.Data;

namespace GalviNor.Core.Services
{
    public class DataViewRowComparer : IEqualityComparer<DataViewRow>
    {
        #region IEqualityComparer<DataViewRow> Members

        public bool Equals(DataViewRow x, DataViewRow y)
        {
            // Only x's keys are checked, so any further cells in y are not compared.
            foreach (var kv in x.Cells)
            {
                var key = kv.Key;


                if (!Equals(kv.Value, y.Cells[key]))
                    return false;
            }

            return true;
        }

        public int GetHashCode(DataViewRow a)
        {
            var keys = a.Cells.Keys.ToArray();
            var resultStr = "";

            for (var i = 0; i < keys.Length; i++)
            {
                // Cells " a" and "b " concatenate to "ab".
                resultStr += a[keys[i]].ToString().Trim();
            }

            return resultStr.GetHashCode();
        }

        #endregion
    }
}
