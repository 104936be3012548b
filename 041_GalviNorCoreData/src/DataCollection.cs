/*
 * Keeps a table of dictionary rows in step with its column list. Each row is a dictionary keyed by
 * column name. Change events on either collection add or drop keys so that every row has one entry
 * per column. The handlers are wired in the constructor, so only changes made through these two
 * collections are synchronised.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace GalviNor.Core.Data
{
    public class DataCollection
    {
        #region Fields
        private Collection<DataViewColumn> columns = new Collection<DataViewColumn>();
        private Collection<Dictionary<string, object>> rows = new Collection<Dictionary<string, object>>();

        #endregion Fields


        #region Constructor
        public DataCollection()
        {
            // Subscribing here means the handlers are in place before any caller can reach Columns
            // or Rows.
            columns.ItemsChanged += new EventHandler<CollectionChangedEventArgs<DataViewColumn>>(columns_CollectionChanged);
            rows.ItemsChanged += new EventHandler<CollectionChangedEventArgs<Dictionary<string, object>>>(rows_CollectionChanged);
        }
        #endregion Constructor


        #region Properties
        public Collection<DataViewColumn> Columns
        {
            get { return columns; }
        }        
        public Collection<Dictionary<string, object>> Rows
        {
            get { return rows; }
        }  
        #endregion Properties


        #region Custom Overrided Methods
        private void columns_CollectionChanged(object sender, CollectionChangedEventArgs<DataViewColumn> e)
        {
            switch (e.Action)
            {
                // Insert is handled like Add: each new column name gets a null entry in every
                // existing row. If a row already has that key, Dictionary.Add throws
                // ArgumentException.
                case CollectionChangedAction.Insert:
                case CollectionChangedAction.Add:
                    foreach (Dictionary<string, object> row in rows)
                    {
                        foreach (DataViewColumn viewColumn in e.Items)                        
                            row.Add(viewColumn.Name, null);
                    }

                    break;

                // Removing a column drops its key from every row; Dictionary.Remove ignores keys
                // that are absent.
                case CollectionChangedAction.Remove:
                    foreach (Dictionary<string, object> row in rows)
                    {
                        foreach (DataViewColumn viewColumn in e.Items)                        
                            row.Remove(viewColumn.Name);
                    }
                    break;
            }
        }
        private void rows_CollectionChanged(object sender, CollectionChangedEventArgs<Dictionary<string, object>> e)
        {            
            switch (e.Action)
            {
                // A new row gets a null entry for each current column. With columns Id and Name,
                // an empty dictionary becomes {Id: null, Name: null}. A row that already holds one
                // of those keys throws ArgumentException, and removed rows need no work.
                case CollectionChangedAction.Insert:
                case CollectionChangedAction.Add:
                    foreach (Dictionary<string, object> row in e.Items)
                    {
                        foreach (DataViewColumn viewColumn in columns)                        
                            row.Add(viewColumn.Name, null);
                    }
                    break;                    
            }            
        }   
        #endregion Custom Overrided Methods
    }
}
