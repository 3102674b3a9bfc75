/*
 * Stores a plane vector as two public doubles with the same algebra as GeoVector in 2D; ^ and Area
 * return the scalar z-component of the cross product rather than a vector. ToLeft and ToRight
 * rotate by a quarter turn, and Angle hands the components to the Angle type.
 */
using System;

namespace RalveLin
{
    /// <summary>
    /// A vector (direction and length) in a plane.
    /// </summary>
    [Serializable]
    public struct GeoVector2D : IEquatable<GeoVector2D>
    {
        public double x;
        public double y;

        public GeoVector2D(double x, double y)
        {
            this.x = x;
            this.y = y;
        }
        public static GeoVector2D XAxis => new GeoVector2D(1.0, 0.0);
        public static GeoVector2D YAxis => new GeoVector2D(0.0, 1.0);
        public static GeoVector2D NullVector => new GeoVector2D(0.0, 0.0);
        public double Length => Math.Sqrt(x * x + y * y);
        /// <summary>
        /// Direction of the vector, measured counterclockwise from the x-axis.
        /// </summary>
        public Angle Angle => new Angle(x, y);
        public GeoVector2D Normalized
        {
            get
            {
                double l = Length;
                // A null vector is returned unchanged, whereas Norm throws in that case.
                if (l == 0.0) return this;
                return new GeoVector2D(x / l, y / l);
            }
        }
        /// <summary>
        /// Ties count as not horizontal: (1,1) and (1,-1) both give false.
        /// </summary>
        public bool IsMoreHorizontal => Math.Abs(x) > Math.Abs(y);
        public bool IsValid => !double.IsNaN(x) && !double.IsNaN(y) && !double.IsInfinity(x) && !double.IsInfinity(y);
        public bool IsNullVector()
        {
            return x == 0.0 && y == 0.0;
        }
        public void Norm()
        {
            double l = Length;
            // Only an exact zero length throws; a tiny nonzero vector is still scaled to length 1.
            if (l == 0.0) throw new ArithmeticException("GeoVector2D.Norm: null vector");
            x /= l;
            y /= l;
        }
        /// <summary>
        /// The vector turned by 90 degrees clockwise.
        /// </summary>
        public GeoVector2D ToRight()
        {
            // For (1,0) this gives (0,-1), and ToLeft gives (0,1); both keep the length, and
            // ToRight followed by ToLeft restores the vector.
            return new GeoVector2D(y, -x);
        }
        /// <summary>
        /// The vector turned by 90 degrees counterclockwise.
        /// </summary>
        public GeoVector2D ToLeft()
        {
            return new GeoVector2D(-y, x);
        }
        /// <summary>
        /// The signed area of the parallelogram spanned by the two vectors (cross product).
        /// </summary>
        public static double Area(GeoVector2D v1, GeoVector2D v2)
        {
            // Positive when v2 lies counterclockwise of v1: for (2,0) and (0,3) it is 6, with the
            // operands swapped -6.
            return v1.x * v2.y - v1.y * v2.x;
        }
        /// <summary>
        /// Orientation of the turn from <paramref name="v1"/> to <paramref name="v2"/>: positive counterclockwise.
        /// </summary>
        public static double Orientation(GeoVector2D v1, GeoVector2D v2)
        {
            // Same formula as Area and ^: the turn from (1,0) to (0,1) gives 1, the reverse turn
            // -1, and 0 means the vectors are parallel or one is null.
            return v1.x * v2.y - v1.y * v2.x;
        }
        public static GeoVector2D operator +(GeoVector2D v1, GeoVector2D v2)
        {
            return new GeoVector2D(v1.x + v2.x, v1.y + v2.y);
        }
        public static GeoVector2D operator -(GeoVector2D v1, GeoVector2D v2)
        {
            return new GeoVector2D(v1.x - v2.x, v1.y - v2.y);
        }
        public static GeoVector2D operator -(GeoVector2D v)
        {
            return new GeoVector2D(-v.x, -v.y);
        }
        public static GeoVector2D operator *(double d, GeoVector2D v)
        {
            return new GeoVector2D(d * v.x, d * v.y);
        }
        public static GeoVector2D operator *(GeoVector2D v, double d)
        {
            return new GeoVector2D(d * v.x, d * v.y);
        }
        public static GeoVector2D operator /(GeoVector2D v, double d)
        {
            return new GeoVector2D(v.x / d, v.y / d);
        }
        /// <summary>
        /// Scalar (dot) product.
        /// </summary>
        public static double operator *(GeoVector2D v1, GeoVector2D v2)
        {
            // Zero for perpendicular vectors; for unit vectors it is the cosine of their angle,
            // while ^ gives the sine.
            return v1.x * v2.x + v1.y * v2.y;
        }
        /// <summary>
        /// Cross product (z-component of the 3D cross product).
        /// </summary>
        public static double operator ^(GeoVector2D v1, GeoVector2D v2)
        {
            return v1.x * v2.y - v1.y * v2.x;
        }
        public static bool operator ==(GeoVector2D v1, GeoVector2D v2)
        {
            // Exact comparison without tolerance; NaN components never compare equal.
            return v1.x == v2.x && v1.y == v2.y;
        }
        public static bool operator !=(GeoVector2D v1, GeoVector2D v2)
        {
            return !(v1 == v2);
        }
        public override bool Equals(object obj)
        {
            return obj is GeoVector2D v && this == v;
        }
        public bool Equals(GeoVector2D other)
        {
            return this == other;
        }
        public override int GetHashCode()
        {
            return x.GetHashCode() ^ (y.GetHashCode() * 397);
        }
        public override string ToString()
        {
            // Square brackets set vectors apart from points, which print in parentheses; the
            // invariant culture keeps the decimal point.
            return "[" + x.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + y.ToString(System.Globalization.CultureInfo.InvariantCulture) + "]";
        }
    }
}
