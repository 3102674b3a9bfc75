/*
 * Tolerance checks shared by the kernel: lengths and points are compared against eps, and
 * directions against epsa through the sine or cosine of the angle between them. Both tolerances
 * are mutable statics, so changing one changes every comparison made afterwards.
 */
using System;

namespace RalveLin
{
    /// <summary>
    /// Global tolerances of the kernel: eps for lengths, epsa for angles, and the comparisons built on them.
    /// </summary>
    public static class Precision
    {
        /// <summary>
        /// Absolute, not relative: 1e-6 is the same margin for a drawing in metres as in
        /// millimetres.
        /// </summary>
        public static double eps = 1e-6;
        public static double epsa = 1e-6;

        public static bool IsEqual(double a, double b)
        {
            return Math.Abs(a - b) < eps;
        }
        public static bool IsEqual(GeoPoint a, GeoPoint b)
        {
            // Each axis is checked on its own, so points up to about eps·√3 apart in space still
            // count as equal.
            return Math.Abs(a.x - b.x) < eps && Math.Abs(a.y - b.y) < eps && Math.Abs(a.z - b.z) < eps;
        }
        public static bool IsEqual(GeoPoint2D a, GeoPoint2D b)
        {
            return Math.Abs(a.x - b.x) < eps && Math.Abs(a.y - b.y) < eps;
        }
        public static bool IsNullVector(GeoVector v)
        {
            return v.Length < eps;
        }
        /// <summary>
        /// True if the two directions are parallel (same direction, or opposite when <paramref name="allowOpposite"/>).
        /// </summary>
        public static bool SameDirection(GeoVector v1, GeoVector v2, bool allowOpposite = false)
        {
            double l1 = v1.Length, l2 = v2.Length;
            // Only an exactly zero length is refused here; a vector shorter than eps still gets a
            // direction.
            if (l1 == 0.0 || l2 == 0.0) return false;
            // Cross length over the product of the lengths is the sine of the angle. For (1,0,0)
            // and (-1,0,0), s is 0 and the dot product is -1, so the result is true only with
            // allowOpposite.
            double s = (v1 ^ v2).Length / (l1 * l2);
            if (s > epsa) return false;
            return allowOpposite || v1 * v2 > 0.0;
        }
        public static bool SameDirection(GeoVector2D v1, GeoVector2D v2, bool allowOpposite)
        {
            double l1 = v1.Length, l2 = v2.Length;
            if (l1 == 0.0 || l2 == 0.0) return false;
            // The 2D cross product, made absolute, gives the same sine as the 3D case.
            double s = Math.Abs(v1.x * v2.y - v1.y * v2.x) / (l1 * l2);
            if (s > epsa) return false;
            return allowOpposite || v1 * v2 > 0.0;
        }
        public static bool SameNotOppositeDirection(GeoVector v1, GeoVector v2)
        {
            return SameDirection(v1, v2, false);
        }
        public static bool IsPerpendicular(GeoVector v1, GeoVector v2, bool alsoNullVectors = false)
        {
            double l1 = v1.Length, l2 = v2.Length;
            if (l1 == 0.0 || l2 == 0.0) return alsoNullVectors;
            // The normalized dot product is the cosine of the angle, so a result near zero means
            // nearly 90°.
            return Math.Abs(v1 * v2) / (l1 * l2) < epsa;
        }
    }
}
