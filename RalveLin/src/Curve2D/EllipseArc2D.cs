using System;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// A part of an ellipse: P(t) = Center + cos(a)*MajorAxis + sin(a)*MinorAxis with a = start + t*sweep.
    /// </summary>
    [Serializable]
    public class EllipseArc2D : Ellipse2D
    {
        private readonly bool full;

        internal EllipseArc2D(GeoPoint2D center, GeoVector2D majorAxis, GeoVector2D minorAxis, double start, double sweep, bool full)
            : base(center, majorAxis, minorAxis, start, sweep)
        {
            this.full = full;
        }
        /// <summary>
        /// The arc of the ellipse from <paramref name="startPoint"/> to <paramref name="endPoint"/>, counterclockwise
        /// (in the plane) or clockwise.
        /// </summary>
        public static EllipseArc2D Create(GeoPoint2D center, GeoVector2D majorAxis, GeoVector2D minorAxis, GeoPoint2D startPoint, GeoPoint2D endPoint, bool counterClock)
        {
            double a0 = ParameterOf(center, majorAxis, minorAxis, startPoint);
            double a1 = ParameterOf(center, majorAxis, minorAxis, endPoint);
            // parametric sense equals plane sense when the axes are right-handed
            bool ccw = (majorAxis ^ minorAxis) > 0 ? counterClock : !counterClock;
            double sw = a1 - a0;
            if (ccw)
            {
                while (sw <= 0.0) sw += 2.0 * Math.PI;
            }
            else
            {
                while (sw >= 0.0) sw -= 2.0 * Math.PI;
            }
            return new EllipseArc2D(center, majorAxis, minorAxis, a0, sw, false);
        }
        private static double ParameterOf(GeoPoint2D center, GeoVector2D a, GeoVector2D b, GeoPoint2D p)
        {
            GeoVector2D d = p - center;
            double det = a ^ b;
            double c = (d ^ b) / det, s = (a ^ d) / det;
            return Math.Atan2(s, c);
        }
        public double Sweep => sweep;
        public override bool IsClosed => full;
        public override ICurve2D Clone()
        {
            return new EllipseArc2D(center, majorAxis, minorAxis, start, sweep, full);
        }
        public override ICurve2D GetModified(ModOp2D m)
        {
            return new EllipseArc2D(m * center, m * majorAxis, m * minorAxis, start, sweep, full);
        }
    }
}
