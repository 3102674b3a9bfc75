using System;
using System.Collections;
using System.Collections.Generic;

namespace RalveLin.Attribute
{
    /// <summary>
    /// The common part of the project's attribute lists: named entries in order, a current entry
    /// and a change event.
    /// </summary>
    [Serializable]
    public abstract class AttributeList<T> : IAttributeList, IEnumerable<T> where T : class, INamedAttribute
    {
        protected readonly List<T> items = new List<T>();
        private T current;
        [NonSerialized]
        private UndoRedoSystem undo;

        [field: NonSerialized]
        public event EventHandler DidModifyEvent;

        public int Count => items.Count;

        /// <summary>
        /// The undo system of the project that holds the list: its additions, removals and current entry, and the
        /// changes of its layers, are noted there.
        /// </summary>
        public UndoRedoSystem Undo
        {
            get => undo;
            set
            {
                undo = value;
                foreach (T item in items) if (item is Layer layer) { layer.ChangingEvent -= NoteChange; layer.ChangingEvent += NoteChange; }
            }
        }

        private void NoteChange(ReversibleChange change) => undo?.AddUndoStep(change);

        public T this[int index] => items[index];

        /// <summary>
        /// The current entry; while none was set, the first entry.
        /// </summary>
        public T Current
        {
            get => current != null && items.Contains(current) ? current : (items.Count > 0 ? items[0] : null);
            set
            {
                using (undo?.UndoFrame)
                {
                    OnCurrentChanging();
                    undo?.AddUndoStep(new ReversibleChange(this, nameof(Current), current));
                    if (value != null && !items.Contains(value)) Add(value);
                    current = value;
                }
                OnDidModify();
                OnCurrentChanged();
            }
        }

        /// <summary>Called before the current entry is set, within the undo step of that change.</summary>
        protected virtual void OnCurrentChanging() { }

        /// <summary>Called after the current entry was set (also by its undo and redo).</summary>
        protected virtual void OnCurrentChanged() { }

        public int CurrentIndex
        {
            get => items.IndexOf(Current);
            set => Current = value >= 0 && value < items.Count ? items[value] : null;
        }

        /// <summary>The entry with this name (ordinal comparison), or null.</summary>
        public T Find(string name) => items.Find(item => string.Equals(item.Name, name, StringComparison.Ordinal));

        public int FindIndex(T item) => items.IndexOf(item);

        public int IndexOf(string name) => items.FindIndex(item => string.Equals(item.Name, name, StringComparison.Ordinal));

        public void Add(T item)
        {
            if (item == null || items.Contains(item)) return;
            Insert(items.Count, item);
        }

        internal void Insert(int index, T item)
        {
            undo?.AddUndoStep(new ReversibleChange(this, nameof(Remove), item));
            items.Insert(index, item);
            if (item is Layer layer) layer.ChangingEvent += NoteChange;
            OnDidModify();
        }

        public void Remove(T item)
        {
            int index = items.IndexOf(item);
            if (index < 0) return;
            // the current entry is noted first, so that an undo puts the entry back before it makes it current again
            if (ReferenceEquals(current, item)) Current = null;
            undo?.AddUndoStep(new ReversibleChange(this, nameof(Insert), index, item));
            items.RemoveAt(index);
            if (item is Layer layer) layer.ChangingEvent -= NoteChange;
            OnDidModify();
        }

        public void RemoveAt(int index) => Remove(items[index]);

        INamedAttribute IAttributeList.Item(int index) => items[index];

        INamedAttribute IAttributeList.Current => Current;

        public IEnumerator<T> GetEnumerator() => items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();

        protected void OnDidModify() => DidModifyEvent?.Invoke(this, EventArgs.Empty);
    }
}
