// Stands in for Wintellect.PowerCollections.Pair<TFirst,TSecond> (the PowerCollections package is not
// served here): two values as one, convertible to and from KeyValuePair (so a dictionary can be
// enumerated as pairs).
using System;
using System.Collections.Generic;

namespace Wintellect.PowerCollections
{
    /// <summary>
    /// Holds two values; <see cref="Key"/> and <see cref="Value"/> name the same fields as <see cref="First"/> and <see cref="Second"/>.
    /// </summary>
    [Serializable]
    public struct Pair<TFirst, TSecond> : IEquatable<Pair<TFirst, TSecond>>
    {
        public TFirst First;
        public TSecond Second;

        public Pair(TFirst first, TSecond second)
        {
            First = first;
            Second = second;
        }
        public Pair(KeyValuePair<TFirst, TSecond> keyAndValue)
        {
            First = keyAndValue.Key;
            Second = keyAndValue.Value;
        }
        public TFirst Key
        {
            get { return First; }
        }
        public TSecond Value
        {
            get { return Second; }
        }
        public bool Equals(Pair<TFirst, TSecond> other)
        {
            return EqualityComparer<TFirst>.Default.Equals(First, other.First) && EqualityComparer<TSecond>.Default.Equals(Second, other.Second);
        }
        public override bool Equals(object obj)
        {
            return obj is Pair<TFirst, TSecond> other && Equals(other);
        }
        public override int GetHashCode()
        {
            int h1 = First == null ? 0 : EqualityComparer<TFirst>.Default.GetHashCode(First);
            int h2 = Second == null ? 0 : EqualityComparer<TSecond>.Default.GetHashCode(Second);
            return unchecked(h1 * 397 ^ h2);
        }
        public override string ToString()
        {
            return "First: " + (First == null ? "null" : First.ToString()) + ", Second: " + (Second == null ? "null" : Second.ToString());
        }
        public static bool operator ==(Pair<TFirst, TSecond> pair1, Pair<TFirst, TSecond> pair2)
        {
            return pair1.Equals(pair2);
        }
        public static bool operator !=(Pair<TFirst, TSecond> pair1, Pair<TFirst, TSecond> pair2)
        {
            return !pair1.Equals(pair2);
        }
        public static implicit operator Pair<TFirst, TSecond>(KeyValuePair<TFirst, TSecond> keyAndValue)
        {
            return new Pair<TFirst, TSecond>(keyAndValue);
        }
        public static implicit operator KeyValuePair<TFirst, TSecond>(Pair<TFirst, TSecond> pair)
        {
            return new KeyValuePair<TFirst, TSecond>(pair.First, pair.Second);
        }
    }
}
