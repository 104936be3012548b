/*
 * Applies the same column-to-row synchronisation as DataCollection, except that each row is a
 * DataViewRow. Entries are added to and removed from that row's Cells dictionary, which is keyed
 * by column name. Handlers subscribed in the constructor react to ItemsChanged on Columns and
 * Rows, so every row keeps one cell per column.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace GalviNor.Core.Data
{
    public class DataView
    {
        #region Fields
        private Collection<DataViewColumn> columns = new Collection<DataViewColumn>();
        private Collection<DataViewRow> rows = new Collection<DataViewRow>();

        #endregion Fields


        #region Constructor
        public DataView()
        {
            columns.ItemsChanged += new EventHandler<CollectionChangedEventArgs<DataViewColumn>>(columns_CollectionChanged);
            rows.ItemsChanged += new EventHandler<CollectionChangedEventArgs<DataViewRow>>(rows_CollectionChanged);
        }
        #endregion Constructor


        #region Properties
        public Collection<DataViewColumn> Columns
        {
            get { return columns; }
        }        
        public Collection<DataViewRow> Rows
        {
            get { return rows; }
        }  
        #endregion Properties


        #region Custom Overrided Methods
        private void columns_CollectionChanged(object sender, CollectionChangedEventArgs<DataViewColumn> e)
        {
            switch (e.Action)
            {
                // Insert and Add both give each new column a null cell in every existing row. A
                // row that already holds that name makes Dictionary.Add throw ArgumentException.
                case CollectionChangedAction.Insert:
                case CollectionChangedAction.Add:
                    foreach (DataViewRow row in rows)
                    {
                        foreach (DataViewColumn viewColumn in e.Items)                        
                            row.Cells.Add(viewColumn.Name, null);
                    }
                    
                    break;

                // Each removed column's cell is dropped from every row; names that are absent are
                // ignored.
                case CollectionChangedAction.Remove:
                    foreach (DataViewRow row in rows)
                    {
                        foreach (DataViewColumn viewColumn in e.Items)                        
                            row.Cells.Remove(viewColumn.Name);
                    }
                    break;
            }
        }
        private void rows_CollectionChanged(object sender, CollectionChangedEventArgs<DataViewRow> e)
        {            
            switch (e.Action)
            {
                // A new row gets a null cell for each current column, so with columns Id and Name,
                // row["Name"] reads null instead of throwing. Removed rows need no cleanup.
                case CollectionChangedAction.Insert:
                case CollectionChangedAction.Add:
                    foreach (DataViewRow row in e.Items)
                    {
                        foreach (DataViewColumn viewColumn in columns)                        
                            row.Cells.Add(viewColumn.Name, null);
                    }
                    break;                    
            }            
        }   
        #endregion Custom Overrided Methods
    }
}
