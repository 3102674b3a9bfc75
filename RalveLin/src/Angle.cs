using System;

namespace RalveLin
{
    /// <summary>
    /// A direction angle in radians, normalized to [0, 2*pi); a full turn (+-2*pi, such as the 360° of a revolution or a
    /// circular array) stays 2*pi. Converts implicitly to and from double.
    /// </summary>
    [Serializable]
    public partial struct Angle
    {
        private double a;

        public Angle(double radian)
        {
            a = FullTurnOrNormalized(radian);
        }
        /// <summary>
        /// The direction of the vector (x, y).
        /// </summary>
        public Angle(double x, double y)
        {
            a = Normalize(Math.Atan2(y, x));
        }
        public Angle(GeoVector2D v)
        {
            a = Normalize(Math.Atan2(v.y, v.x));
        }
        /// <summary>
        /// <summary>
        /// The (unsigned) angle between the two vectors, 0..pi.
        /// </summary>
        public Angle(GeoVector v1, GeoVector v2)
        {
            a = GeoVector.GetAngle(v1, v2).Radian;
        }
        public static Angle A0 => new Angle(0.0);
        public static Angle A45 => new Angle(Math.PI / 4.0);
        public double Radian
        {
            get { return a; }
            set { a = FullTurnOrNormalized(value); }
        }
        public double Degree
        {
            get { return a * 180.0 / Math.PI; }
            set { a = FullTurnOrNormalized(value * Math.PI / 180.0); }
        }
        public static Angle FromDegree(double degree)
        {
            return new Angle(degree * Math.PI / 180.0);
        }
        /// <summary>
        /// The angle normalized to [0, 2*pi).
        /// </summary>
        public static double Normalize(double radian)
        {
            if (double.IsNaN(radian) || double.IsInfinity(radian)) return radian;
            double r = radian % (2.0 * Math.PI);
            if (r < 0.0) r += 2.0 * Math.PI;
            if (r >= 2.0 * Math.PI) r = 0.0;
            return r;
        }
        private static double FullTurnOrNormalized(double radian)
        {
            return Math.Abs(Math.Abs(radian) - 2.0 * Math.PI) < 1e-12 ? 2.0 * Math.PI : Normalize(radian);
        }
        public static implicit operator double(Angle a)
        {
            return a.a;
        }
        public static implicit operator Angle(double d)
        {
            return new Angle(d);
        }
        public override string ToString()
        {
            return Degree.ToString(System.Globalization.CultureInfo.InvariantCulture) + "°";
        }
    }
}
