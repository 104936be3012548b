/*
 * Holds a tabular result as columns and rows, and keeps each row's cell dictionary keyed by the
 * current column names. Change events on both collections fill in missing cells with null when
 * columns or rows are added, and drop a column's cell from every row when that column is removed.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Collections.Generic;

namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    /// <summary>
    /// Represents a data view (returned within a <seealso cref="DataViewResult"/>) that has columns and rows
    /// </summary>
    public class DataView
    {

        private Collection<DataViewColumn> columns = new Collection<DataViewColumn>();

        private Collection<DataViewRow> rows = new Collection<DataViewRow>();

        public DataView()
        {
            // Subscribing in the constructor means every change made through Columns or Rows
            // passes through the handlers below.
            columns.ItemsChanged += new EventHandler<CollectionChangedEventArgs<DataViewColumn>>(columns_CollectionChanged);

            rows.ItemsChanged += new EventHandler<CollectionChangedEventArgs<DataViewRow>>(rows_CollectionChanged);
        }

        public Collection<DataViewColumn> Columns
        {
            get
            {
                return columns;
            }
        }




        public Collection<DataViewRow> Rows
        {
            get
            {
                return rows;
            }
        }

        /// <summary>
        /// Example: with rows R1 and R2 already present, adding a column named "Total" gives each
        /// of them a "Total" cell set to null. Modified is handled the same way as Add, and
        /// Dictionary.Add throws if a row already has a cell with that name or if the name is null.
        /// </summary>
        void columns_CollectionChanged(object sender, CollectionChangedEventArgs<DataViewColumn> e)
        {
            if (e.Action == CollectionChangedAction.Add || e.Action == CollectionChangedAction.Modified)
            {
                foreach (DataViewRow row in this.rows)
                {
                    foreach (DataViewColumn column in e.Items)
                    {
                        row.Cells.Add(column.Name, null);
                    }
                }
            }
            else if (e.Action == CollectionChangedAction.Remove)
            {
                foreach (DataViewRow row in this.rows)
                {
                    foreach (DataViewColumn column in e.Items)
                    {
                        row.Cells.Remove(column.Name);
                    }
                }
            }
        }

        /// <summary>
        /// A new row gets a null cell for each existing column. Only Add and Modified are handled,
        /// so removing a row changes nothing else.
        /// </summary>
        void rows_CollectionChanged(object sender, CollectionChangedEventArgs<DataViewRow> e)
        {
            if (e.Action == CollectionChangedAction.Add || e.Action == CollectionChangedAction.Modified)
            {
                foreach (DataViewRow row in e.Items)
                {
                    foreach (DataViewColumn column in this.columns)
                    {
                        row.Cells.Add(column.Name, null);
                    }
                }
            }
        }
    }
}
