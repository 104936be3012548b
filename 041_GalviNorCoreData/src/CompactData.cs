/*
 * Stores tabular data compactly as one shared list of column names plus rows that are plain value
 * lists, matched to columns by position rather than by key. GetValue turns a column name into that
 * position and reads the slot.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace GalviNor.Core.Data
{
    public class CompactData
    {
        #region Properties

        private List<string> columns;
        /// <summary>
        /// Each inner list is expected to hold its values in the same order as Columns; nothing
        /// here enforces equal lengths.
        /// </summary>
        private List<List<object>> rows;
        public List<string> Columns
        {
            get { return columns; }
            set { columns = value; }
        }
        public List<List<object>> Rows
        {
            get { return rows; }
            set { rows = value; }
        }
        #endregion

        public CompactData()
        {
            this.Columns = new List<string>();
            this.Rows = new List<List<object>>();
        }


        public object GetValue(string columnName, int rowIndex)
        {
            object result = null;
            if (columnName == null)
                throw new ArgumentNullException("columnName arg cannot be null value.");

            if (rowIndex < 0)
                throw new IndexOutOfRangeException("rowIndex must be greater than or equal to 0.");

            if (this.Columns == null || this.Columns.Count == 0)
                throw new Exception("Columns list is empty.");

            if (this.Rows == null || this.Rows.Count == 0)
                throw new Exception("Rows list is empty.");

            if (rowIndex > (this.Rows.Count - 1))
                throw new IndexOutOfRangeException("rowIndex must be lesser than " + (this.Rows.Count - 1) + ".");

            if (!this.Columns.Contains(columnName))
                throw new Exception("columnName: " + columnName + " does not exist.");

            // With Columns ["Id","Name"] and row 1 [7,"Ann"], GetValue("Name", 1) finds index 1
            // and returns "Ann". Duplicate names resolve to the first match, and a row shorter
            // than Columns throws ArgumentOutOfRangeException on the next line.
            int columnIndex = this.Columns.IndexOf(columnName);
            result = this.Rows[rowIndex][columnIndex];

            return result;
        }
    }
}
