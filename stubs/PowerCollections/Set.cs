// Stands in for Wintellect.PowerCollections.Set<T> (the PowerCollections package is not served here):
// an unordered set on System.Collections.Generic.HashSet<T>, with the set operations the callers use.
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Wintellect.PowerCollections
{
    /// <summary>
    /// A set of distinct items (unordered), compared by an equality comparer.
    /// </summary>
    [Serializable]
    public class Set<T> : HashSet<T>, ICloneable
    {
        public Set()
        {
        }
        public Set(IEqualityComparer<T> equalityComparer)
            : base(equalityComparer)
        {
        }
        public Set(IEnumerable<T> collection)
            : base(collection)
        {
        }
        public Set(IEnumerable<T> collection, IEqualityComparer<T> equalityComparer)
            : base(collection, equalityComparer)
        {
        }
        protected Set(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
        /// <summary>
        /// True if the set has no items.
        /// </summary>
        public bool IsEmpty()
        {
            return Count == 0;
        }
        /// <summary>
        /// True if every item of the collection is in this set.
        /// </summary>
        public bool ContainsAll(IEnumerable<T> collection)
        {
            foreach (T item in collection)
            {
                if (!Contains(item)) return false;
            }
            return true;
        }
        /// <summary>
        /// Adds all items of the collection.
        /// </summary>
        public void AddMany(IEnumerable<T> collection)
        {
            UnionWith(collection);
        }
        /// <summary>
        /// Removes all items of the collection and returns how many were removed.
        /// </summary>
        public int RemoveMany(IEnumerable<T> collection)
        {
            int res = 0;
            foreach (T item in collection)
            {
                if (Remove(item)) ++res;
            }
            return res;
        }
        /// <summary>
        /// A shallow copy with the same comparer.
        /// </summary>
        public Set<T> Clone()
        {
            return new Set<T>(this, Comparer);
        }
        object ICloneable.Clone()
        {
            return Clone();
        }
        /// <summary>
        /// The items as an array.
        /// </summary>
        public T[] ToArray()
        {
            T[] res = new T[Count];
            CopyTo(res);
            return res;
        }
        /// <summary>
        /// A new set with the items of this set and of <paramref name="otherSet"/>.
        /// </summary>
        public Set<T> Union(Set<T> otherSet)
        {
            Set<T> res = Clone();
            res.UnionWith(otherSet);
            return res;
        }
        /// <summary>
        /// A new set with the items that are in this set and in <paramref name="otherSet"/>.
        /// </summary>
        public Set<T> Intersection(Set<T> otherSet)
        {
            Set<T> res = Clone();
            res.IntersectWith(otherSet);
            return res;
        }
        /// <summary>
        /// A new set with the items of this set that are not in <paramref name="otherSet"/>.
        /// </summary>
        public Set<T> Difference(Set<T> otherSet)
        {
            Set<T> res = Clone();
            res.ExceptWith(otherSet);
            return res;
        }
        /// <summary>
        /// A new set with the items that are in exactly one of the two sets.
        /// </summary>
        public Set<T> SymmetricDifference(Set<T> otherSet)
        {
            Set<T> res = Clone();
            res.SymmetricExceptWith(otherSet);
            return res;
        }
        /// <summary>
        /// Removes the items of <paramref name="otherSet"/> from this set.
        /// </summary>
        public void DifferenceWith(Set<T> otherSet)
        {
            ExceptWith(otherSet);
        }
        /// <summary>
        /// True if both sets have no item in common.
        /// </summary>
        public bool IsDisjointFrom(Set<T> otherSet)
        {
            return !Overlaps(otherSet);
        }
        /// <summary>
        /// True if both sets hold the same items.
        /// </summary>
        public bool IsEqualTo(Set<T> otherSet)
        {
            return SetEquals(otherSet);
        }
    }
}
