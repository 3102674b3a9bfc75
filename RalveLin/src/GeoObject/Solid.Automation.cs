using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Boolean operations of solids as the automation calls them: a union of many solids, the difference and the common
    /// part with another solid, and an intersection that tells why it failed.
    /// </summary>
    public partial class Solid
    {
        /// <summary>The union of all solids (joined one after the other); null if they do not give one solid.</summary>
        public static Solid Unite(IEnumerable<Solid> solids)
        {
            Solid result = null;
            foreach (Solid s in solids)
            {
                if (s == null) return null;
                if (result == null) { result = s; continue; }
                result = Unite(result, s);
                if (result == null) return null;
            }
            return result;
        }

        /// <summary>The parts of this solid outside <paramref name="other"/>; a copy of this solid if they do not touch.</summary>
        public Solid[] Subtract(Solid other)
        {
            if (BoundingCube.Disjoint(GetExtent(), other.GetExtent())) return new Solid[] { (Solid)Clone() };
            return Subtract(this, other) ?? new Solid[0];
        }

        /// <summary>The parts common to this solid and <paramref name="other"/> (none if they do not touch).</summary>
        public Solid[] Intersect(Solid other)
        {
            if (BoundingCube.Disjoint(GetExtent(), other.GetExtent())) return new Solid[0];
            return Intersect(this, other) ?? new Solid[0];
        }

        /// <summary>
        /// The parts common to both solids; an empty array when their extents do not meet. When the operation itself
        /// fails, <paramref name="failure"/> gets the reason and the result is null.
        /// </summary>
        public static Solid[] Intersect(Solid first, Solid second, ref string failure)
        {
            if (first == null || second == null) { failure = "A solid is missing."; return null; }
            if (BoundingCube.Disjoint(first.GetExtent(), second.GetExtent())) return new Solid[0];
            try
            {
                Solid[] res = Intersect(first, second);
                if (res == null) failure = "The boolean operation gave no valid shells.";
                return res;
            }
            catch (Exception ex) when (!(ex is OutOfMemoryException))
            {
                failure = ex.Message;
                return null;
            }
        }
    }
}
