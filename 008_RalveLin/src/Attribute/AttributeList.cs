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

        [field: NonSerialized]
        public event EventHandler DidModifyEvent;

        public int Count => items.Count;

        public T this[int index] => items[index];

        /// <summary>
        /// The current entry; while none was set, the first entry.
        /// </summary>
        public T Current
        {
            get => current != null && items.Contains(current) ? current : (items.Count > 0 ? items[0] : null);
            set
            {
                if (value != null && !items.Contains(value)) items.Add(value);
                current = value;
                OnDidModify();
            }
        }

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
            items.Add(item);
            OnDidModify();
        }

        public void Remove(T item)
        {
            if (!items.Remove(item)) return;
            if (ReferenceEquals(current, item)) current = null;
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
