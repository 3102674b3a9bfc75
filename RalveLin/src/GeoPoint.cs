/*
 * Stores a 3D point as three public doubles and defines its arithmetic with GeoVector: point plus
 * or minus vector gives a point, and point minus point gives a vector. The constructors build
 * midpoints, centroids and interpolated points, and Project moves a point onto an ICurve through
 * that curve's PositionOf and PointAt. NaN coordinates mark an invalid point.
 */
using System;

namespace RalveLin
{
    /// <summary>
    /// A point in 3D space.
    /// </summary>
    [Serializable]
    public struct GeoPoint : IEquatable<GeoPoint>
    {
        public double x;
        public double y;
        public double z;

        public GeoPoint(double x, double y, double z)
        {
            this.x = x;
            this.y = y;
            this.z = z;
        }
        public GeoPoint(GeoPoint2D p)
        {
            x = p.x;
            y = p.y;
            z = 0.0;
        }
        public GeoPoint(GeoPoint2D p, double z)
        {
            x = p.x;
            y = p.y;
            this.z = z;
        }
        /// <summary>
        /// The middle point of the two points.
        /// </summary>
        public GeoPoint(GeoPoint p1, GeoPoint p2)
        {
            x = (p1.x + p2.x) / 2.0;
            y = (p1.y + p2.y) / 2.0;
            z = (p1.z + p2.z) / 2.0;
        }
        /// <summary>
        /// The centre of gravity of the points.
        /// </summary>
        public GeoPoint(params GeoPoint[] p)
        {
            // A null or empty array leaves the origin; for (0,0,0), (2,0,0), (1,3,0) the sums
            // (3,3,0) divided by 3 give (1,1,0).
            x = y = z = 0.0;
            if (p == null || p.Length == 0) return;
            for (int i = 0; i < p.Length; i++)
            {
                x += p[i].x;
                y += p[i].y;
                z += p[i].z;
            }
            x /= p.Length;
            y /= p.Length;
            z /= p.Length;
        }
        /// <summary>
        /// The point at <paramref name="t"/> on the way from <paramref name="p1"/> (t = 0) to <paramref name="p2"/> (t = 1).
        /// </summary>
        public GeoPoint(GeoPoint p1, GeoPoint p2, double t)
        {
            // t is not clamped: t = 2 with p1 = (0,0,0) and p2 = (1,0,0) gives (2,0,0), and t =
            // 0.5 gives the midpoint.
            x = p1.x + t * (p2.x - p1.x);
            y = p1.y + t * (p2.y - p1.y);
            z = p1.z + t * (p2.z - p1.z);
        }
        public static GeoPoint Origin => new GeoPoint(0.0, 0.0, 0.0);
        public static GeoPoint Invalid => new GeoPoint(double.NaN, double.NaN, double.NaN);
        /// <summary>
        /// Infinity also counts as invalid, so this is stricter than only testing for NaN.
        /// </summary>
        public bool IsValid => !double.IsNaN(x) && !double.IsNaN(y) && !double.IsNaN(z) && !double.IsInfinity(x) && !double.IsInfinity(y) && !double.IsInfinity(z);
        public double Distance(GeoPoint p)
        {
            return Math.Sqrt((x - p.x) * (x - p.x) + (y - p.y) * (y - p.y) + (z - p.z) * (z - p.z));
        }
        /// <summary>
        /// Moves this point to its foot on the curve; with <paramref name="clip"/> the foot stays between the curve's ends.
        /// </summary>
        public void Project(RalveLin.GeoObject.ICurve curve, bool clip)
        {
            double par = curve.PositionOf(this);
            // Clamping takes the curve's parameter to run from 0 at its start to 1 at its end; a
            // foot at 1.3 becomes the end point.
            if (clip) par = Math.Max(0.0, Math.Min(1.0, par));
            // Assigning to this changes the variable the method was called on; called on a copy,
            // such as a property's result, the change is lost.
            this = curve.PointAt(par);
        }
        public static GeoPoint operator +(GeoPoint p, GeoVector v)
        {
            return new GeoPoint(p.x + v.x, p.y + v.y, p.z + v.z);
        }
        public static GeoPoint operator -(GeoPoint p, GeoVector v)
        {
            return new GeoPoint(p.x - v.x, p.y - v.y, p.z - v.z);
        }
        public static GeoVector operator -(GeoPoint p1, GeoPoint p2)
        {
            return new GeoVector(p1.x - p2.x, p1.y - p2.y, p1.z - p2.z);
        }
        /// <summary>
        /// Distance of the two points.
        /// </summary>
        public static double operator |(GeoPoint p1, GeoPoint p2)
        {
            // For (0,0,0) and (3,4,0) this gives 5.
            return p1.Distance(p2);
        }
        public static bool operator ==(GeoPoint p1, GeoPoint p2)
        {
            // Compares exactly, without tolerance; since NaN is unequal to everything, Invalid
            // never equals itself, so test with IsValid instead.
            return p1.x == p2.x && p1.y == p2.y && p1.z == p2.z;
        }
        public static bool operator !=(GeoPoint p1, GeoPoint p2)
        {
            return !(p1 == p2);
        }
        public override bool Equals(object obj)
        {
            return obj is GeoPoint p && this == p;
        }
        public bool Equals(GeoPoint other)
        {
            return this == other;
        }
        public override int GetHashCode()
        {
            return x.GetHashCode() ^ (y.GetHashCode() * 397) ^ (z.GetHashCode() * 7919);
        }
        public override string ToString()
        {
            // The invariant culture keeps the decimal point independent of the locale, e.g. "(1.5,
            // 2, 0)".
            return "(" + x.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + y.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + z.ToString(System.Globalization.CultureInfo.InvariantCulture) + ")";
        }
    }
}
