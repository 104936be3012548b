using System;
using System.Collections.Generic;

namespace GalviNor.Core.Data
{
    /// <summary>
    /// A list that raises ItemsChanged with the items added, inserted or removed, so DataView and
    /// DataCollection keep their rows' cells in step with their columns.
    /// </summary>
    public class Collection<Type> : System.Collections.ObjectModel.Collection<Type>
    {
        public event EventHandler<CollectionChangedEventArgs<Type>> ItemsChanged;

        protected override void InsertItem(int index, Type item)
        {
            // Add appends at the end; any other position is an insert.
            CollectionChangedAction action = index == Count ? CollectionChangedAction.Add : CollectionChangedAction.Insert;
            base.InsertItem(index, item);
            OnItemsChanged(action, new List<Type> { item });
        }

        protected override void SetItem(int index, Type item)
        {
            Type oldItem = this[index];
            base.SetItem(index, item);
            OnItemsChanged(CollectionChangedAction.Remove, new List<Type> { oldItem });
            OnItemsChanged(CollectionChangedAction.Add, new List<Type> { item });
        }

        protected override void RemoveItem(int index)
        {
            Type item = this[index];
            base.RemoveItem(index);
            OnItemsChanged(CollectionChangedAction.Remove, new List<Type> { item });
        }

        protected override void ClearItems()
        {
            List<Type> items = new List<Type>(this);
            base.ClearItems();
            if (items.Count > 0)
                OnItemsChanged(CollectionChangedAction.Remove, items);
        }

        protected virtual void OnItemsChanged(CollectionChangedAction action, List<Type> items)
        {
            EventHandler<CollectionChangedEventArgs<Type>> handler = ItemsChanged;
            if (handler != null)
                handler(this, new CollectionChangedEventArgs<Type>(action, items));
        }
    }
}
