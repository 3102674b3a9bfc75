// Stands in for CSMath.XYZ (part of the ACadSharp package, not served here): a 3D point or vector of a
// DXF document; and CSMath.XY, the 2D point.
using System;

namespace CSMath
{
    /// <summary>
    /// Three coordinates (a point or a vector).
    /// </summary>
    public struct XYZ : IEquatable<XYZ>
    {
        public double X;
        public double Y;
        public double Z;

        public XYZ(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }
        /// <summary>
        /// The length of the vector.
        /// </summary>
        public double GetLength()
        {
            return Math.Sqrt(X * X + Y * Y + Z * Z);
        }
        public static XYZ operator +(XYZ a, XYZ b)
        {
            return new XYZ(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        }
        public static XYZ operator -(XYZ a, XYZ b)
        {
            return new XYZ(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        }
        public bool Equals(XYZ other)
        {
            return X == other.X && Y == other.Y && Z == other.Z;
        }
        public override bool Equals(object obj)
        {
            return obj is XYZ other && Equals(other);
        }
        public override int GetHashCode()
        {
            return X.GetHashCode() ^ (Y.GetHashCode() << 7) ^ (Z.GetHashCode() << 13);
        }
        public override string ToString()
        {
            return X.ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + Y.ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + Z.ToString(System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}

namespace CSMath
{
    /// <summary>
    /// Two coordinates (a 2D point of a polyline vertex).
    /// </summary>
    public struct XY
    {
        public double X;
        public double Y;

        public XY(double x, double y)
        {
            X = x;
            Y = y;
        }
    }
}
