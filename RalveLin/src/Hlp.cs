using System;
using System.Collections.Generic;

namespace RalveLin
{
    /// <summary>
    /// Small search helpers.
    /// </summary>
    public static class Hlp
    {
        /// <summary>
        /// The item with the smallest value of <paramref name="distance"/>; the default value if there is none.
        /// </summary>
        public static T GetClosest<T>(IEnumerable<T> items, Func<T, double> distance)
        {
            T res = default(T);
            if (items == null) return res;
            double best = double.MaxValue;
            foreach (T item in items)
            {
                double d = distance(item);
                if (d < best)
                {
                    best = d;
                    res = item;
                }
            }
            return res;
        }
    }
}
