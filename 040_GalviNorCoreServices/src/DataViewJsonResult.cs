/*
 * Flattens a data view into a serializable shape of column names plus rows of cell strings for
 * JSON output. A caller creates the result and then calls one of the CompactDataViewForJson
 * overloads. Both overloads run CompactDV to fill the nested CompactDataView. One overload can
 * also set a total item count. The other upper-cases each cell and wraps each match of a search
 * value in bold tags.
 */
using System.Runtime.Serialization;

namespace GalviNor.Core.Services
{
    using System;
    using System.Collections.Generic;
    using System.Linq;


    [Serializable]
    [DataContract(Name = "DataViewJsonResult")]
    public class DataViewJsonResult
    {
        [DataMember(EmitDefaultValue = false)]
        public CompactDataView DataView { get; private set; }

        public DataViewJsonResult()
        {
            DataView = new CompactDataView();
        }

        /// <summary>
        /// A totalItems of -1 keeps the CompactDataView default of -1. Any value of zero or more,
        /// such as 250, replaces it after the rows are copied.
        /// </summary>
        public void CompactDataViewForJson(GalviNor.Core.Data.DataView dataView, int totalItems = -1)
        {
            CompactDV(dataView);
            if (totalItems > -1)
            {
                DataView.TotalItems = totalItems;
            }
        }

        /// <summary>
        /// val is the text to highlight; an empty string gives plain trimmed cells.
        /// </summary>
        public void CompactDataViewForJson(Data.DataView dataView, string val)
        {
            CompactDV(dataView, val);
        }

        private bool IsDataRowInList(List<Data.DataViewRow> dataRowList, Data.DataViewRow row)
        {
            var cellkeys = row.Cells.Keys.ToArray();

            foreach (var r in dataRowList)
            {
                for (var i = 0; i < cellkeys.Length; i++)
                {
                    if (r[cellkeys[i]] != row[cellkeys[i]])
                        return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Appends to this.DataView without clearing it, so a second call on the same result adds
        /// the columns and rows again. Column order follows dataView.Columns, and each row's values
        /// follow the enumeration order of its Cells.
        /// </summary>
        private void CompactDV(Data.DataView dataView, string valueToWrapInBold = "")
        {
            foreach (Data.DataViewColumn column in dataView.Columns)
            {
                this.DataView.Columns.Add(column.Name);
            }

            // True when a value to highlight was given.
            var isWrappInBoldEmpty = valueToWrapInBold != string.Empty;
            var wordToRemplace = valueToWrapInBold.ToUpper();
            var datarows = new List<Data.DataViewRow>();

            foreach (var row in dataView.Rows)
            {
                if (!IsDataRowInList(dataView.Rows.ToList(), row))
                {
                    datarows.Add(row);
                }
            }

            foreach (var row in dataView.Rows)
            {
                var values = new List<object>();

                foreach (var cell in row.Cells)
                {
                    if (isWrappInBoldEmpty)
                    {
                        // For example, the cell " Oslo Nord " searched with "nor" becomes "OSLO
                        // <b>NOR</b>D". The whole cell is upper-cased, so the original casing is
                        // lost.
                        var cellmodified = cell.Value.ToString().ToUpper().Trim();
                        values.Add(cellmodified.Replace(wordToRemplace, string.Format("<b>{0}</b>", wordToRemplace)));
                    }
                    else
                    {
                        var cellv = cell.Value.ToString();
                        if (cellv != null)
                            cellv = cellv.Trim();
                        values.Add(cellv);
                    }
                }

                // Rows are positional lists, matched to Columns only by index.
                DataView.Rows.Add(values);
            }
        }

        #region Nested type: CompactDataView

        /// <summary>
        /// Columns and Rows are matched by index rather than by key.
        /// </summary>
        [Serializable]
        [DataContract(Name = "CompactDataView")]
        public class CompactDataView
        {
            [DataMember(EmitDefaultValue = false)]
            public List<string> Columns;

            [DataMember(EmitDefaultValue = false)]
            public List<List<object>> Rows;

            [DataMember(EmitDefaultValue = false)]
            public int TotalItems;

            public CompactDataView()
            {
                this.Columns = new List<string>();
                this.Rows = new List<List<object>>();
                // -1 marks an unknown total. Because it is not the int default, EmitDefaultValue
                // does not drop it, so it is still serialized.
                this.TotalItems = -1;
            }
        }

        #endregion
    }
}
