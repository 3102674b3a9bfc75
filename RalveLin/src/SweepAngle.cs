using System;

namespace RalveLin
{
    /// <summary>
    /// A signed rotation angle in radians in [-2*pi, 2*pi]: positive counterclockwise. Converts implicitly to and from double.
    /// </summary>
    [Serializable]
    public struct SweepAngle
    {
        private double a;

        public SweepAngle(double radian)
        {
            if (radian > 2.0 * Math.PI) radian = 2.0 * Math.PI;
            if (radian < -2.0 * Math.PI) radian = -2.0 * Math.PI;
            a = radian;
        }
        /// <summary>
        /// The sweep from angle <paramref name="from"/> to angle <paramref name="to"/> in the given sense.
        /// </summary>
        public SweepAngle(Angle from, Angle to, bool counterClockwise)
        {
            double d = to.Radian - from.Radian;
            if (counterClockwise)
            {
                if (d < 0.0) d += 2.0 * Math.PI;
            }
            else
            {
                if (d > 0.0) d -= 2.0 * Math.PI;
            }
            a = d;
        }
        public static SweepAngle Opposite => new SweepAngle(Math.PI);
        public double Radian
        {
            get { return a; }
            set { a = value; }
        }
        public double Degree
        {
            get { return a * 180.0 / Math.PI; }
            set { a = value * Math.PI / 180.0; }
        }
        public static SweepAngle Deg(double degree)
        {
            return new SweepAngle(degree * Math.PI / 180.0);
        }
        public static implicit operator double(SweepAngle s)
        {
            return s.a;
        }
        public static implicit operator SweepAngle(double d)
        {
            return new SweepAngle(d);
        }
        public override string ToString()
        {
            return Degree.ToString(System.Globalization.CultureInfo.InvariantCulture) + "°";
        }
    }
}
