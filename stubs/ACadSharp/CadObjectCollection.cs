// Stands in for the owned object collections of ACadSharp (ACadSharp is not served here): a list that
// makes its owner the owner of every added object.
using System.Collections;
using System.Collections.Generic;

namespace ACadSharp
{
    /// <summary>
    /// The objects owned by one object (e.g. the entities of a block record), in insertion order.
    /// </summary>
    public class CadObjectCollection<T> : IEnumerable<T> where T : CadObject
    {
        private readonly List<T> items = new List<T>();

        public CadObjectCollection(CadObject owner)
        {
            Owner = owner;
        }
        public CadObject Owner { get; }
        public int Count
        {
            get { return items.Count; }
        }
        public void Add(T item)
        {
            item.Owner = Owner;
            items.Add(item);
            Owner.Document?.Register(item);
        }
        public IEnumerator<T> GetEnumerator()
        {
            return items.GetEnumerator();
        }
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
