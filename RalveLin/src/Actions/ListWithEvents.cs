/*
 * Raises ItemAddedEvent or ItemRemovedEvent after the list has changed, through the Collection<T>
 * hooks that Add, Insert, Remove, the indexer and Clear use.
 */
using System.Collections.ObjectModel;

namespace RalveLin.Actions
{
    /// <summary>
    /// A list that tells when an item is added or removed.
    /// </summary>
    public class ListWithEvents<T> : Collection<T>
    {
        public delegate void ItemDelegate(ListWithEvents<T> sender, T item);

        public event ItemDelegate ItemAddedEvent;
        public event ItemDelegate ItemRemovedEvent;

        protected override void InsertItem(int index, T item)
        {
            base.InsertItem(index, item);
            ItemAddedEvent?.Invoke(this, item);
        }

        protected override void RemoveItem(int index)
        {
            // Read before removal, since afterwards the index holds another item or is out of
            // range.
            T item = this[index];
            base.RemoveItem(index);
            ItemRemovedEvent?.Invoke(this, item);
        }

        protected override void SetItem(int index, T item)
        {
            T old = this[index];
            base.SetItem(index, item);
            // The old item is reported as removed before the new one is reported as added.
            ItemRemovedEvent?.Invoke(this, old);
            ItemAddedEvent?.Invoke(this, item);
        }

        protected override void ClearItems()
        {
            // Copied first so that each item can be reported after the list is empty.
            T[] old = new T[Count];
            CopyTo(old, 0);
            base.ClearItems();
            foreach (T item in old) ItemRemovedEvent?.Invoke(this, item);
        }

        public T[] ToArray()
        {
            T[] res = new T[Count];
            CopyTo(res, 0);
            return res;
        }
    }
}
