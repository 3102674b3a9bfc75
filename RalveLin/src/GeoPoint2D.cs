/*
 * Mirrors GeoPoint in the plane: two public doubles with midpoint, interpolation and centroid
 * constructors, vector arithmetic with GeoVector2D, distance and exact equality. Area gives the
 * signed area of a polygon, and PointF converts to the System.Drawing type for painting.
 */
using System;

namespace RalveLin
{
    /// <summary>
    /// A point in a plane (2D), e.g. in the (u,v) parameter space of a surface.
    /// </summary>
    [Serializable]
    public struct GeoPoint2D : IEquatable<GeoPoint2D>
    {
        public double x;
        public double y;

        public GeoPoint2D(double x, double y)
        {
            this.x = x;
            this.y = y;
        }
        /// <summary>
        /// The middle point of the two points.
        /// </summary>
        public GeoPoint2D(GeoPoint2D p1, GeoPoint2D p2)
        {
            x = (p1.x + p2.x) / 2.0;
            y = (p1.y + p2.y) / 2.0;
        }
        /// <summary>
        /// The point at <paramref name="t"/> on the way from <paramref name="p1"/> (t = 0) to <paramref name="p2"/> (t = 1).
        /// </summary>
        public GeoPoint2D(GeoPoint2D p1, GeoPoint2D p2, double t)
        {
            x = p1.x + t * (p2.x - p1.x);
            y = p1.y + t * (p2.y - p1.y);
        }
        /// <summary>
        /// The centre of gravity of the points.
        /// </summary>
        public GeoPoint2D(params GeoPoint2D[] p)
        {
            x = y = 0.0;
            // A null or empty array leaves the origin instead of dividing by zero.
            if (p == null || p.Length == 0) return;
            for (int i = 0; i < p.Length; i++)
            {
                x += p[i].x;
                y += p[i].y;
            }
            x /= p.Length;
            y /= p.Length;
        }
        public static GeoPoint2D Origin => new GeoPoint2D(0.0, 0.0);
        public static GeoPoint2D Invalid => new GeoPoint2D(double.NaN, double.NaN);
        public bool IsValid => !double.IsNaN(x) && !double.IsNaN(y) && !double.IsInfinity(x) && !double.IsInfinity(y);
        /// <summary>
        /// Unlike IsValid, this ignores infinite coordinates: (∞, 0) is neither NaN nor valid.
        /// </summary>
        public bool IsNan => double.IsNaN(x) || double.IsNaN(y);
        /// <summary>
        /// Casting to float keeps only about seven significant digits, so large or very precise
        /// coordinates are rounded.
        /// </summary>
        public System.Drawing.PointF PointF => new System.Drawing.PointF((float)x, (float)y);
        public System.Drawing.PointF ToPointF()
        {
            return PointF;
        }
        public double Distance(GeoPoint2D p)
        {
            return Math.Sqrt((x - p.x) * (x - p.x) + (y - p.y) * (y - p.y));
        }
        /// <summary>
        /// Signed area of the closed polygon (positive when counterclockwise).
        /// </summary>
        public static double Area(GeoPoint2D[] p)
        {
            // Fewer than three points enclose no area, and a null array counts as empty.
            if (p == null || p.Length < 3) return 0.0;
            double a = 0.0;
            for (int i = 0; i < p.Length; i++)
            {
                // The modulo closes the polygon by pairing the last point with the first.
                int j = (i + 1) % p.Length;
                // Each term is a cross product of vectors from the first point, which keeps the
                // numbers small for polygons far from the origin. For the square (0,0), (1,0),
                // (1,1), (0,1) the terms are 0, 1, 1, 0, so the result is 2 / 2 = 1; listing the
                // corners clockwise gives -1.
                a += (p[i].x - p[0].x) * (p[j].y - p[0].y) - (p[j].x - p[0].x) * (p[i].y - p[0].y);
            }
            return a / 2.0;
        }
        public static GeoPoint2D operator +(GeoPoint2D p, GeoVector2D v)
        {
            return new GeoPoint2D(p.x + v.x, p.y + v.y);
        }
        public static GeoPoint2D operator -(GeoPoint2D p, GeoVector2D v)
        {
            return new GeoPoint2D(p.x - v.x, p.y - v.y);
        }
        public static GeoVector2D operator -(GeoPoint2D p1, GeoPoint2D p2)
        {
            return new GeoVector2D(p1.x - p2.x, p1.y - p2.y);
        }
        /// <summary>
        /// Distance of the two points.
        /// </summary>
        public static double operator |(GeoPoint2D p1, GeoPoint2D p2)
        {
            return p1.Distance(p2);
        }
        public static bool operator ==(GeoPoint2D p1, GeoPoint2D p2)
        {
            // Exact comparison without tolerance; points with a NaN coordinate never compare
            // equal, not even Invalid to itself.
            return p1.x == p2.x && p1.y == p2.y;
        }
        public static bool operator !=(GeoPoint2D p1, GeoPoint2D p2)
        {
            return !(p1 == p2);
        }
        public override bool Equals(object obj)
        {
            return obj is GeoPoint2D p && this == p;
        }
        public bool Equals(GeoPoint2D other)
        {
            return this == other;
        }
        public override int GetHashCode()
        {
            return x.GetHashCode() ^ (y.GetHashCode() * 397);
        }
        public override string ToString()
        {
            return "(" + x.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + y.ToString(System.Globalization.CultureInfo.InvariantCulture) + ")";
        }
    }
}
