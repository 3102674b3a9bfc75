using System;
using System.Collections.Generic;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// A full ellipse: P(t) = Center + cos(a)*MajorAxis + sin(a)*MinorAxis with a = 2*pi*t. The two axis vectors are
    /// conjugate diameters (perpendicular for an ellipse made from its axes); any affine map keeps this form.
    /// Also the base of <see cref="EllipseArc2D"/>.
    /// </summary>
    [Serializable]
    public class Ellipse2D : GeneralCurve2D
    {
        protected GeoPoint2D center;
        protected GeoVector2D majorAxis;
        protected GeoVector2D minorAxis;
        protected double start;
        protected double sweep;

        public Ellipse2D(GeoPoint2D center, GeoVector2D majorAxis, GeoVector2D minorAxis)
        {
            this.center = center;
            this.majorAxis = majorAxis;
            this.minorAxis = minorAxis;
            start = 0.0;
            sweep = 2.0 * Math.PI;
        }
        protected Ellipse2D(GeoPoint2D center, GeoVector2D majorAxis, GeoVector2D minorAxis, double start, double sweep)
        {
            this.center = center;
            this.majorAxis = majorAxis;
            this.minorAxis = minorAxis;
            this.start = start;
            this.sweep = sweep;
        }
        public GeoPoint2D Center => center;
        public GeoVector2D MajorAxis => majorAxis;
        public GeoVector2D MinorAxis => minorAxis;
        protected override int InitialSampleCount => Math.Max(4, (int)Math.Ceiling(Math.Abs(sweep) / (Math.PI / 8)));
        public override GeoPoint2D PointAt(double Position)
        {
            double a = start + Position * sweep;
            return center + Math.Cos(a) * majorAxis + Math.Sin(a) * minorAxis;
        }
        public override GeoVector2D DirectionAt(double Position)
        {
            double a = start + Position * sweep;
            return sweep * (-Math.Sin(a) * majorAxis + Math.Cos(a) * minorAxis);
        }
        public override bool IsClosed => Math.Abs(Math.Abs(sweep) - 2.0 * Math.PI) < 1e-10;
        public override ICurve2D Clone()
        {
            return new Ellipse2D(center, majorAxis, minorAxis, start, sweep);
        }
        public override void Copy(ICurve2D toCopyFrom)
        {
            Ellipse2D e = (Ellipse2D)toCopyFrom;
            center = e.center;
            majorAxis = e.majorAxis;
            minorAxis = e.minorAxis;
            start = e.start;
            sweep = e.sweep;
            ClearTriangulation();
        }
        public override void Reverse()
        {
            start = start + sweep;
            sweep = -sweep;
            ClearTriangulation();
        }
        public override void Move(double x, double y)
        {
            center = new GeoPoint2D(center.x + x, center.y + y);
            ClearTriangulation();
        }
        public override ICurve2D GetModified(ModOp2D m)
        {
            return new EllipseArc2D(m * center, m * majorAxis, m * minorAxis, start, sweep, this.GetType() == typeof(Ellipse2D));
        }
        public override ICurve2D Trim(double StartPos, double EndPos)
        {
            if (StartPos == EndPos) return null;
            return new EllipseArc2D(center, majorAxis, minorAxis, start + StartPos * sweep, (EndPos - StartPos) * sweep, false);
        }
        /// <summary>
        /// Exact intersection with a line (the points on both curves, as the general method gives them), the general
        /// method otherwise.
        /// </summary>
        public override GeoPoint2DWithParameter[] Intersect(ICurve2D IntersectWith)
        {
            if (!(IntersectWith is Line2D l)) return base.Intersect(IntersectWith);
            // the line's normal distance of P(a): cos a·(M^D) + sin a·(N^D) + (C-S)^D = 0
            GeoVector2D d = l.EndPoint - l.StartPoint;
            double ca = majorAxis ^ d, sa = minorAxis ^ d, k = (center - l.StartPoint) ^ d, r = Math.Sqrt(ca * ca + sa * sa);
            List<GeoPoint2DWithParameter> res = new List<GeoPoint2DWithParameter>();
            if (r == 0.0 || d * d == 0.0 || Math.Abs(k) - r > Precision.eps * d.Length) return res.ToArray(); // a tangent within eps touches
            double phi = Math.Atan2(sa, ca), delta = Math.Acos(Math.Max(-1.0, Math.Min(1.0, -k / r)));
            foreach (double a in delta == 0.0 ? new double[] { phi } : new double[] { phi - delta, phi + delta })
            {
                // the position on this arc nearest to 0..1 among the turns of the angle
                double period = 2.0 * Math.PI / Math.Abs(sweep), t = (a - start) / sweep;
                t -= Math.Floor(t / period) * period;
                if (t > 1.0 && period - t < t - 1.0) t -= period;
                GeoPoint2D q = PointAt(t);
                double s = ((q - l.StartPoint) * d) / (d * d);
                if (t >= -1e-9 && t <= 1.0 + 1e-9 && s >= -1e-9 && s <= 1.0 + 1e-9) res.Add(new GeoPoint2DWithParameter(q, t, s));
            }
            return res.ToArray();
        }
        public override double GetArea()
        {
            // 0.5 * integral (x dy - y dx) with x = c + cos a * A + sin a * B
            double a0 = start, a1 = start + sweep;
            double ab = majorAxis ^ minorAxis;
            double cA = new GeoVector2D(center.x, center.y) ^ majorAxis, cB = new GeoVector2D(center.x, center.y) ^ minorAxis;
            // d/da P = -sin a A + cos a B; P x P' = c x (-sin A + cos B) + (cos A + sin B) x (-sin A + cos B) = -sin cA + cos cB + ab
            double integral = ab * sweep + cA * (Math.Cos(a1) - Math.Cos(a0)) + cB * (Math.Sin(a1) - Math.Sin(a0));
            return 0.5 * integral;
        }
        /// <summary>
        /// A circle (equal, perpendicular axes) has the concentric one as its exact parallel: left of a counterclockwise one is
        /// towards the centre. Other ellipses are offset point by point.
        /// </summary>
        public override ICurve2D Parallel(double Dist, bool approxSpline, double precision, double roundAngle)
        {
            double r = majorAxis.Length;
            if (Math.Abs(r - minorAxis.Length) > Precision.eps || Math.Abs(majorAxis * minorAxis) > Precision.eps * r) return base.Parallel(Dist, approxSpline, precision, roundAngle);
            double nr = (majorAxis ^ minorAxis) * sweep > 0 ? r - Dist : r + Dist;
            if (nr <= 0.0) return null;
            Ellipse2D res = (Ellipse2D)Clone();
            res.majorAxis = (nr / r) * majorAxis;
            res.minorAxis = (nr / r) * minorAxis;
            return res;
        }
        public override IGeoObject MakeGeoObject(Plane p)
        {
            Ellipse res = Ellipse.Construct();
            GeoPoint c = p.ToGlobal(center);
            if (IsClosed && start == 0.0 && sweep > 0) res.SetEllipseCenterAxis(c, p.ToGlobal(majorAxis), p.ToGlobal(minorAxis));
            else res.SetEllipseArcCenterAxis(c, p.ToGlobal(majorAxis), p.ToGlobal(minorAxis), start, sweep);
            return res;
        }
    }
}
