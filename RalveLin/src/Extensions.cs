using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    /// <summary>
    /// Small collection helpers called as static methods (not as extension methods, so that they do not
    /// compete with System.Linq).
    /// </summary>
    public static class Extensions
    {
        /// <summary>
        /// The items of the collection as an array.
        /// </summary>
        public static T[] ToArray<T>(IEnumerable<T> collection)
        {
            return collection.ToArray();
        }
        /// <summary>
        /// The items of the first collection followed by the items of the second.
        /// </summary>
        public static IEnumerable<T> Combine<T>(IEnumerable<T> first, IEnumerable<T> second)
        {
            return first.Concat(second);
        }
    }
}
