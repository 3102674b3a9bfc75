/*
 * Stores a 3D vector as three public doubles with the usual algebra: sum, difference, scaling, the
 * dot product on * and the cross product on ^. The three ways to reach unit length differ on a
 * null vector: Normalized returns it unchanged, NormIfNotNull leaves it, Norm throws.
 * ArbitraryNormals and GetAngle build on the cross and dot products, and the axis and null
 * constants give a fresh value on each access.
 */
using System;

namespace RalveLin
{
    /// <summary>
    /// A vector (direction and length) in 3D space.
    /// </summary>
    [Serializable]
    public struct GeoVector : IEquatable<GeoVector>
    {
        public double x;
        public double y;
        public double z;

        public GeoVector(double x, double y, double z)
        {
            this.x = x;
            this.y = y;
            this.z = z;
        }
        /// <summary>
        /// The mean of the two vectors (the bisector for vectors of equal length).
        /// </summary>
        public GeoVector(GeoVector v1, GeoVector v2)
        {
            x = (v1.x + v2.x) / 2.0;
            y = (v1.y + v2.y) / 2.0;
            z = (v1.z + v2.z) / 2.0;
        }
        public GeoVector(GeoVector2D v)
        {
            x = v.x;
            y = v.y;
            z = 0.0;
        }
        public static GeoVector XAxis => new GeoVector(1.0, 0.0, 0.0);
        public static GeoVector YAxis => new GeoVector(0.0, 1.0, 0.0);
        public static GeoVector ZAxis => new GeoVector(0.0, 0.0, 1.0);
        public static GeoVector NullVector => new GeoVector(0.0, 0.0, 0.0);
        public static GeoVector Invalid => new GeoVector(double.NaN, double.NaN, double.NaN);
        /// <summary>
        /// Index 0, 1 and 2 select x, y and z; any other index throws IndexOutOfRangeException, for
        /// reading and for writing.
        /// </summary>
        public double this[int i]
        {
            get
            {
                switch (i)
                {
                    case 0: return x;
                    case 1: return y;
                    case 2: return z;
                    default: throw new IndexOutOfRangeException();
                }
            }
            set
            {
                switch (i)
                {
                    case 0: x = value; break;
                    case 1: y = value; break;
                    case 2: z = value; break;
                    default: throw new IndexOutOfRangeException();
                }
            }
        }
        /// <summary>
        /// The length; setting it scales the vector to that length (a null vector stays null).
        /// </summary>
        public double Length
        {
            get { return Math.Sqrt(x * x + y * y + z * z); }
            set
            {
                double l = Math.Sqrt(x * x + y * y + z * z);
                if (l == 0.0) return;
                // A negative value also flips the direction: for (3,4,0) setting 10 gives (6,8,0)
                // and setting -5 gives (-3,-4,0).
                x *= value / l;
                y *= value / l;
                z *= value / l;
            }
        }
        /// <summary>
        /// Also false for infinite components, not only for NaN.
        /// </summary>
        public bool IsValid() => !double.IsNaN(x) && !double.IsNaN(y) && !double.IsNaN(z) && !double.IsInfinity(x) && !double.IsInfinity(y) && !double.IsInfinity(z);
        /// <summary>
        /// The vector scaled to length 1; a null vector stays as it is.
        /// </summary>
        public GeoVector Normalized
        {
            get
            {
                double l = Length;
                // Only an exact zero length is caught; a tiny nonzero vector is still scaled up to
                // length 1.
                if (l == 0.0) return this;
                return new GeoVector(x / l, y / l, z / l);
            }
        }
        public bool IsNullVector()
        {
            return x == 0.0 && y == 0.0 && z == 0.0;
        }
        /// <summary>
        /// Scales this vector to length 1; throws on a null vector.
        /// </summary>
        public void Norm()
        {
            double l = Length;
            // Use this where a null vector is an error, and NormIfNotNull where it can be ignored.
            if (l == 0.0) throw new ArithmeticException("GeoVector.Norm: null vector");
            x /= l;
            y /= l;
            z /= l;
        }
        public void NormIfNotNull()
        {
            double l = Length;
            if (l == 0.0) return;
            x /= l;
            y /= l;
            z /= l;
        }
        public void Reverse()
        {
            x = -x;
            y = -y;
            z = -z;
        }
        /// <summary>
        /// Two unit vectors perpendicular to this vector and to each other (right-handed with this vector).
        /// </summary>
        public void ArbitraryNormals(out GeoVector dirx, out GeoVector diry)
        {
            GeoVector n = Normalized;
            GeoVector h;
            // The helper axis is the one along which n has its smallest component, so h is far
            // from parallel to n and the cross product stays well conditioned. For n = (0,0,1): 0
            // < 0 fails, then 0 < 1 picks the y-axis.
            if (Math.Abs(n.x) < Math.Abs(n.y) && Math.Abs(n.x) < Math.Abs(n.z)) h = XAxis;
            else if (Math.Abs(n.y) < Math.Abs(n.z)) h = YAxis;
            else h = ZAxis;
            // Continuing the example, y ^ z gives dirx = (1,0,0) and z ^ x gives diry = (0,1,0),
            // so dirx, diry and n form a right-handed frame. For a null vector both results stay
            // null.
            dirx = (h ^ n).Normalized;
            diry = (n ^ dirx).Normalized;
        }
        /// <summary>
        /// Angle between the two vectors (0..pi).
        /// </summary>
        public static Angle GetAngle(GeoVector v1, GeoVector v2)
        {
            double l = v1.Length * v2.Length;
            // A null vector has no direction; the angle is then reported as 0 rather than NaN.
            if (l == 0.0) return new Angle(0.0);
            double c = (v1 * v2) / l;
            // Rounding can push the cosine of nearly parallel or opposite vectors slightly past
            // ±1, where Math.Acos would give NaN.
            if (c > 1.0) c = 1.0;
            if (c < -1.0) c = -1.0;
            return new Angle(Math.Acos(c));
        }
        public static GeoVector operator +(GeoVector v1, GeoVector v2)
        {
            return new GeoVector(v1.x + v2.x, v1.y + v2.y, v1.z + v2.z);
        }
        public static GeoVector operator -(GeoVector v1, GeoVector v2)
        {
            return new GeoVector(v1.x - v2.x, v1.y - v2.y, v1.z - v2.z);
        }
        public static GeoVector operator -(GeoVector v)
        {
            return new GeoVector(-v.x, -v.y, -v.z);
        }
        public static GeoVector operator *(double d, GeoVector v)
        {
            return new GeoVector(d * v.x, d * v.y, d * v.z);
        }
        public static GeoVector operator *(GeoVector v, double d)
        {
            return new GeoVector(d * v.x, d * v.y, d * v.z);
        }
        public static GeoVector operator /(GeoVector v, double d)
        {
            return new GeoVector(v.x / d, v.y / d, v.z / d);
        }
        /// <summary>
        /// Scalar (dot) product.
        /// </summary>
        public static double operator *(GeoVector v1, GeoVector v2)
        {
            // Zero for perpendicular vectors; for unit vectors it is the cosine of their angle.
            return v1.x * v2.x + v1.y * v2.y + v1.z * v2.z;
        }
        /// <summary>
        /// Cross product.
        /// </summary>
        public static GeoVector operator ^(GeoVector v1, GeoVector v2)
        {
            // Follows the right-hand rule: x ^ y = z, and swapping the operands reverses the
            // result.
            return new GeoVector(v1.y * v2.z - v1.z * v2.y, v1.z * v2.x - v1.x * v2.z, v1.x * v2.y - v1.y * v2.x);
        }
        public static bool operator ==(GeoVector v1, GeoVector v2)
        {
            // Exact comparison without tolerance; a vector with a NaN component never equals
            // itself.
            return v1.x == v2.x && v1.y == v2.y && v1.z == v2.z;
        }
        public static bool operator !=(GeoVector v1, GeoVector v2)
        {
            return !(v1 == v2);
        }
        public static explicit operator double[](GeoVector v)
        {
            // Each conversion allocates a new array, so changing it does not change the vector.
            return new double[] { v.x, v.y, v.z };
        }
        public override bool Equals(object obj)
        {
            return obj is GeoVector v && this == v;
        }
        public bool Equals(GeoVector other)
        {
            return this == other;
        }
        public override int GetHashCode()
        {
            return x.GetHashCode() ^ (y.GetHashCode() * 397) ^ (z.GetHashCode() * 7919);
        }
        public override string ToString()
        {
            return "[" + x.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + y.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + z.ToString(System.Globalization.CultureInfo.InvariantCulture) + "]";
        }
    }
}
