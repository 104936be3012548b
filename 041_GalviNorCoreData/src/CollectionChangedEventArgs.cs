/*
 * Carries the payload of a collection change event: which action happened and the list of items it
 * affected. The DataCollection and DataView handlers read both to keep row entries in step with
 * columns.
 */
using System;
using System.Collections.Generic;

namespace GalviNor.Core.Data
{
    public class CollectionChangedEventArgs<Type> : EventArgs
    {
        private CollectionChangedAction action;
        private List<Type> items;


        public CollectionChangedEventArgs(CollectionChangedAction action, List<Type> items)
        {
            Action = action;
            Items = items;
        }


        public CollectionChangedAction Action
        {
            get { return action; }
            set { action = value; }
        }
        public List<Type> Items
        {
            get { return items; }
            set { items = value; }
        }
    }
}
