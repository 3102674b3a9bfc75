using System;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// A circular arc: centre, radius, start angle and (signed) sweep.
    /// </summary>
    [Serializable]
    public class Arc2D : Circle2D
    {
        public Arc2D(GeoPoint2D center, double radius, Angle startAngle, SweepAngle sweepAngle)
            : base(center, radius, startAngle.Radian, sweepAngle.Radian)
        {
        }
        /// <summary>
        /// The arc from <paramref name="startPoint"/> to <paramref name="endPoint"/> about <paramref name="center"/>
        /// in the given sense (radius from the start point).
        /// </summary>
        public Arc2D(GeoPoint2D center, double radius, GeoPoint2D startPoint, GeoPoint2D endPoint, bool counterClockwise)
            : base(center, radius, 0.0, 0.0)
        {
            Angle a0 = new Angle(startPoint.x - center.x, startPoint.y - center.y);
            Angle a1 = new Angle(endPoint.x - center.x, endPoint.y - center.y);
            start = a0.Radian;
            sweep = new SweepAngle(a0, a1, counterClockwise).Radian;
            if (sweep == 0.0) sweep = counterClockwise ? 2.0 * Math.PI : -2.0 * Math.PI;
        }
        public double StartParameter
        {
            get { return start; }
            set
            {
                start = value;
                ClearTriangulation();
            }
        }
        public SweepAngle SweepAngle
        {
            get { return new SweepAngle(sweep); }
            set
            {
                sweep = value.Radian;
                ClearTriangulation();
            }
        }
        public override bool IsClosed => false;
        public override ICurve2D Clone()
        {
            return new Arc2D(center, radius, new Angle(start), new SweepAngle(sweep));
        }
        public override bool IsParameterOnCurve(double par)
        {
            double e = Length > 0 ? Precision.eps / Length : 1e-8;
            return par >= -e && par <= 1.0 + e;
        }
        /// <summary>
        /// The arc through three points (start, a point between, end); null if they are collinear.
        /// </summary>
        public static Arc2D From3Points(GeoPoint2D startPoint, GeoPoint2D midPoint, GeoPoint2D endPoint)
        {
            GeoVector2D b = midPoint - startPoint, c = endPoint - startPoint;
            double d = 2.0 * (b ^ c);
            if (Math.Abs(d) < 1e-14 * (b * b + c * c)) return null;
            double bb = b * b, cc = c * c;
            GeoPoint2D center = new GeoPoint2D(startPoint.x + (c.y * bb - b.y * cc) / d, startPoint.y + (b.x * cc - c.x * bb) / d);
            double r = center | startPoint;
            // the sense that passes the middle point: counterclockwise if start -> mid -> end turns left
            bool ccw = ((midPoint - startPoint) ^ (endPoint - midPoint)) > 0.0;
            return new Arc2D(center, r, startPoint, endPoint, ccw);
        }
    }
}
