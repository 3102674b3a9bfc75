/*
 * Represents a circle or circular arc in the plane by centre, radius, start angle and signed sweep
 * in radians, where position t corresponds to the angle start + t·sweep and a negative sweep runs
 * clockwise. Points, directions, extent, area and position lookups all go through this angle
 * mapping. Every setter and mutator calls ClearTriangulation so that the base class rebuilds its
 * cached approximation. Lines and circles are intersected in closed form, other curves through the
 * general method. Partial results come back as Arc2D, and a map that isn't a similarity gives an
 * EllipseArc2D.
 */
using System;
using System.Collections.Generic;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// A full circle in the plane, counterclockwise, starting at angle 0 (the point Center + (Radius, 0)).
    /// Also the base of <see cref="Arc2D"/>, which restricts it to a start angle and a sweep.
    /// </summary>
    [Serializable]
    public class Circle2D : GeneralCurve2D
    {
        protected GeoPoint2D center;
        protected double radius;
        /// <summary>
        /// Start angle in radians. No code here normalises it, so it may lie outside 0..2π.
        /// </summary>
        protected double start;
        /// <summary>
        /// Signed sweep: positive runs counterclockwise, and ±2π makes a full circle.
        /// </summary>
        protected double sweep;

        public Circle2D(GeoPoint2D center, double radius)
        {
            this.center = center;
            this.radius = radius;
            start = 0.0;
            sweep = 2.0 * Math.PI;
        }
        /// <summary>
        /// Lets Arc2D, and closed circles produced by GetModified, start at any angle and run in
        /// either direction.
        /// </summary>
        protected Circle2D(GeoPoint2D center, double radius, double start, double sweep)
        {
            this.center = center;
            this.radius = radius;
            this.start = start;
            this.sweep = sweep;
        }
        public GeoPoint2D Center
        {
            get { return center; }
            set
            {
                center = value;
                ClearTriangulation();
            }
        }
        public double Radius
        {
            get { return radius; }
            set
            {
                radius = value;
                ClearTriangulation();
            }
        }
        /// <summary>
        /// One sample per π/8 of sweep, and at least 4: a full circle gives 16, while a 30° arc
        /// gives 2, which is raised to 4.
        /// </summary>
        protected override int InitialSampleCount => Math.Max(4, (int)Math.Ceiling(Math.Abs(sweep) / (Math.PI / 8)));
        protected double AngleAt(double Position)
        {
            return start + Position * sweep;
        }
        public override GeoPoint2D PointAt(double Position)
        {
            double a = AngleAt(Position);
            return new GeoPoint2D(center.x + radius * Math.Cos(a), center.y + radius * Math.Sin(a));
        }
        /// <summary>
        /// The derivative with respect to position, so its length is radius·|sweep|, the arc
        /// length, and it points in the direction of travel.
        /// </summary>
        public override GeoVector2D DirectionAt(double Position)
        {
            double a = AngleAt(Position);
            return new GeoVector2D(-radius * sweep * Math.Sin(a), radius * sweep * Math.Cos(a));
        }
        public override double Length => Math.Abs(sweep) * radius;
        /// <summary>
        /// Closed when |sweep| is within 1e-10 of 2π, whatever the start angle.
        /// </summary>
        public override bool IsClosed => Math.Abs(Math.Abs(sweep) - 2.0 * Math.PI) < 1e-10;
        /// <summary>
        /// The position of the point's direction from the centre; angles outside the arc give positions outside 0..1
        /// on the nearer side.
        /// </summary>
        public override double PositionOf(GeoPoint2D p)
        {
            if (p == center) return 0.0;
            double a = Math.Atan2(p.y - center.y, p.x - center.x);
            double d = a - start;
            if (sweep > 0)
            {
                d = Angle.Normalize(d);
                double pos = d / sweep;
                // On a closed circle, a position past 1 is folded back to 0, which is the same
                // point as the start.
                if (pos > 1.0 && IsClosed) pos = 0.0;
                if (pos > 1.0)
                {
                    // closer to the start over the negative side?
                    double back = (2.0 * Math.PI - d) / sweep;
                    if (back < pos - 1.0) return -back;
                }
                return pos;
            }
            else
            {
                // For a clockwise arc the angle is measured the other way round, so the
                // counterclockwise logic applies with -sweep.
                d = Angle.Normalize(-d);
                double pos = d / -sweep;
                if (pos > 1.0 && IsClosed) pos = 0.0;
                if (pos > 1.0)
                {
                    double back = (2.0 * Math.PI - d) / -sweep;
                    if (back < pos - 1.0) return -back;
                }
                return pos;
            }
        }
        /// <summary>
        /// Inside the arc's angular range the distance is radial: the unit circle at the origin and
        /// the point (3,0) give 2. Outside that range the nearer end point is the closest point.
        /// </summary>
        public override double Distance(GeoPoint2D p)
        {
            double pos = PositionOf(p);
            if (pos >= 0.0 && pos <= 1.0) return Math.Abs((p | center) - radius);
            return Math.Min(p | StartPoint, p | EndPoint);
        }
        public override ICurve2D Clone()
        {
            return new Circle2D(center, radius, start, sweep);
        }
        public override void Copy(ICurve2D toCopyFrom)
        {
            Circle2D c = (Circle2D)toCopyFrom;
            center = c.center;
            radius = c.radius;
            start = c.start;
            sweep = c.sweep;
            ClearTriangulation();
        }
        /// <summary>
        /// Starts at the old end and runs back: start 0, sweep π/2 becomes start π/2, sweep -π/2,
        /// tracing the same points in opposite order.
        /// </summary>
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
        /// <summary>
        /// A similarity map gives a circle (arc) again, any other affine map an ellipse (arc).
        /// </summary>
        public override ICurve2D GetModified(ModOp2D m)
        {
            GeoVector2D ax = m * new GeoVector2D(radius, 0.0), ay = m * new GeoVector2D(0.0, radius);
            if (Math.Abs(ax.Length - ay.Length) < 1e-12 * (ax.Length + ay.Length) && Math.Abs(ax * ay) < 1e-12 * ax.Length * ay.Length)
            {
                double r = ax.Length;
                double rot = Math.Atan2(ax.y, ax.x);
                bool mirrored = m.Determinant < 0;
                double ns = mirrored ? rot - start : rot + start;
                double nsw = mirrored ? -sweep : sweep;
                // An Arc2D, or any circle that isn't closed, stays an arc. Only a full Circle2D
                // stays a Circle2D, which can now have a non-zero start angle.
                if (this is Arc2D || !IsClosed) return new Arc2D(m * center, r, new Angle(ns), new SweepAngle(nsw));
                Circle2D c = new Circle2D(m * center, r, ns, nsw);
                return c;
            }
            // The image axes span the ellipse, and the closed flag is set only for a full
            // Circle2D.
            return new EllipseArc2D(m * center, ax, ay, start, sweep, !(this is Arc2D) && IsClosed);
        }
        /// <summary>
        /// Always returns an Arc2D. Positions 0.25..0.75 of a full circle give start π/2 and sweep
        /// π, and reversed positions give a negative sweep.
        /// </summary>
        public override ICurve2D Trim(double StartPos, double EndPos)
        {
            if (StartPos == EndPos) return null;
            return new Arc2D(center, radius, new Angle(AngleAt(StartPos)), new SweepAngle((EndPos - StartPos) * sweep));
        }
        /// <summary>
        /// A position at or beyond either end returns one copy; any other position gives two arcs
        /// that meet there.
        /// </summary>
        public override ICurve2D[] Split(double Position)
        {
            if (Position <= 0.0 || Position >= 1.0) return new ICurve2D[] { Clone() };
            return new ICurve2D[] { Trim(0.0, Position), Trim(Position, 1.0) };
        }
        /// <summary>
        /// Adds the axis extremes, at multiples of π/2, that lie strictly inside the arc; k from -8
        /// to 8 covers angles from -4π to 4π. With start π/4 and sweep π, π/2 and π are at
        /// positions 0.25 and 0.75, so the top and left points are added.
        /// </summary>
        public override BoundingRect GetExtent()
        {
            BoundingRect res = new BoundingRect(StartPoint, EndPoint);
            // the axis points that lie on the arc
            for (int k = -8; k <= 8; k++)
            {
                double a = k * Math.PI / 2.0;
                double pos = (a - start) / sweep;
                if (pos > 0.0 && pos < 1.0) res.MinMax(PointAt(pos));
            }
            return res;
        }
        /// <summary>
        /// Half the line integral of x dy - y dx along the arc. A full counterclockwise circle
        /// gives πr² wherever its centre is, because the sine and cosine terms cancel; a clockwise
        /// one gives -πr².
        /// </summary>
        public override double GetArea()
        {
            double a0 = start, a1 = start + sweep;
            return 0.5 * (radius * radius * sweep + center.x * radius * (Math.Sin(a1) - Math.Sin(a0)) - center.y * radius * (Math.Cos(a1) - Math.Cos(a0)));
        }
        /// <summary>
        /// The concentric arc: left of a counterclockwise arc is towards the centre.
        /// </summary>
        public override ICurve2D Parallel(double Dist, bool approxSpline, double precision, double roundAngle)
        {
            double r = sweep > 0 ? radius - Dist : radius + Dist;
            if (r <= 0.0) return null;
            ICurve2D res = Clone();
            ((Circle2D)res).radius = r;
            return res;
        }
        /// <summary>
        /// Feet lie on the line through the centre and FromHere, and each is kept only if its
        /// position is within 1e-10 of 0..1. The centre gives no direction, so it has no foot.
        /// </summary>
        public override GeoPoint2D[] PerpendicularFoot(GeoPoint2D FromHere)
        {
            if (FromHere == center) return new GeoPoint2D[0];
            GeoVector2D d = (FromHere - center).Normalized;
            List<GeoPoint2D> res = new List<GeoPoint2D>();
            foreach (GeoPoint2D p in new GeoPoint2D[] { center + radius * d, center - radius * d })
            {
                double pos = PositionOf(p);
                if (pos >= -1e-10 && pos <= 1.0 + 1e-10) res.Add(p);
            }
            return res.ToArray();
        }
        /// <summary>
        /// The touch points lie at b ± acos(r/dist) around the centre. For r=1 and FromHere at
        /// distance 2 on the +x axis, acos(0.5) = π/3, giving points at ±60°. Points inside or on
        /// the circle give none, and the results are sorted nearest to CloseTo first.
        /// </summary>
        public override GeoPoint2D[] TangentPoints(GeoPoint2D FromHere, GeoPoint2D CloseTo)
        {
            double dist = FromHere | center;
            if (dist <= radius) return new GeoPoint2D[0];
            double b = Math.Atan2(FromHere.y - center.y, FromHere.x - center.x);
            double a = Math.Acos(radius / dist);
            List<GeoPoint2D> res = new List<GeoPoint2D>();
            foreach (double ang in new double[] { b + a, b - a })
            {
                GeoPoint2D p = new GeoPoint2D(center.x + radius * Math.Cos(ang), center.y + radius * Math.Sin(ang));
                double pos = PositionOf(p);
                if (pos >= -1e-10 && pos <= 1.0 + 1e-10) res.Add(p);
            }
            res.Sort((p1, p2) => (p1 | CloseTo).CompareTo(p2 | CloseTo));
            return res.ToArray();
        }
        /// <summary>
        /// A circle's curvature never changes sign.
        /// </summary>
        public override double[] GetInflectionPoints()
        {
            return new double[0];
        }
        /// <summary>
        /// The second derivative points to the centre and has length radius·sweep².
        /// </summary>
        public override bool TryPointDeriv2At(double position, out GeoPoint2D point, out GeoVector2D deriv, out GeoVector2D deriv2)
        {
            double a = AngleAt(position);
            point = PointAt(position);
            deriv = DirectionAt(position);
            deriv2 = new GeoVector2D(-radius * sweep * sweep * Math.Cos(a), -radius * sweep * sweep * Math.Sin(a));
            return true;
        }
        /// <summary>
        /// Exact intersection with lines and circles (also on the extension of a line and on the full circle:
        /// positions outside 0..1 are returned), the general method otherwise.
        /// </summary>
        public override GeoPoint2DWithParameter[] Intersect(ICurve2D IntersectWith)
        {
            List<GeoPoint2DWithParameter> res = new List<GeoPoint2DWithParameter>();
            if (IntersectWith is Line2D l)
            {
                GeoVector2D d = l.EndPoint - l.StartPoint;
                GeoVector2D f = l.StartPoint - center;
                double a = d * d, b = 2 * (f * d), c = f * f - radius * radius;
                double disc = b * b - 4 * a * c;
                // A line with equal end points has no direction, so no intersection is reported.
                if (a == 0.0) return res.ToArray();
                // With no real root, the closest approach t0 still counts as a touch if it lies
                // within Precision.eps of the circle, which covers tangents lost to rounding.
                if (disc < 0.0)
                {
                    // tangent within eps
                    double t0 = -b / (2 * a);
                    GeoPoint2D q = l.PointAt(t0);
                    if (Math.Abs((q | center) - radius) < Precision.eps) res.Add(new GeoPoint2DWithParameter(q, PositionOf(q), t0));
                    return res.ToArray();
                }
                double sq = Math.Sqrt(disc);
                foreach (double t in disc == 0.0 ? new double[] { -b / (2 * a) } : new double[] { (-b - sq) / (2 * a), (-b + sq) / (2 * a) })
                {
                    GeoPoint2D q = l.PointAt(t);
                    res.Add(new GeoPoint2DWithParameter(q, PositionOf(q), t));
                }
                return res.ToArray();
            }
            // a is the distance from this centre to the chord midpoint m, and h is half the chord
            // length: radii 5 and 5 with centres 8 apart give a=4 and h=3.
            if (IntersectWith is Circle2D o)
            {
                double dd = center | o.center;
                // Concentric circles, identical ones included, return nothing, as do circles too
                // far apart or nested inside each other; Precision.eps gives slack for touching.
                if (dd == 0.0 || dd > radius + o.radius + Precision.eps || dd < Math.Abs(radius - o.radius) - Precision.eps) return res.ToArray();
                double a = (radius * radius - o.radius * o.radius + dd * dd) / (2 * dd);
                double h2 = radius * radius - a * a;
                // A negative h² from rounding on touching circles becomes a single touch point.
                double h = h2 > 0 ? Math.Sqrt(h2) : 0.0;
                GeoVector2D u = (o.center - center) / dd;
                GeoPoint2D m = center + a * u;
                foreach (GeoPoint2D q in h == 0.0 ? new GeoPoint2D[] { m } : new GeoPoint2D[] { m + h * u.ToLeft(), m - h * u.ToLeft() })
                {
                    res.Add(new GeoPoint2DWithParameter(q, PositionOf(q), o.PositionOf(q)));
                }
                return res.ToArray();
            }
            return base.Intersect(IntersectWith);
        }
        /// <summary>
        /// The plane is moved to the lifted centre but keeps p's axes, so the angles keep their
        /// meaning. Only a full counterclockwise Circle2D starting at angle 0 becomes a 3D circle;
        /// everything else becomes an arc with the same start and sweep.
        /// </summary>
        public override IGeoObject MakeGeoObject(Plane p)
        {
            Ellipse res = Ellipse.Construct();
            Plane pln = new Plane(p.ToGlobal(center), p.DirectionX, p.DirectionY);
            if (IsClosed && !(this is Arc2D) && sweep > 0 && start == 0.0) res.SetCirclePlaneCenterRadius(pln, p.ToGlobal(center), radius);
            else res.SetArcPlaneCenterRadiusAngles(pln, p.ToGlobal(center), radius, start, sweep);
            return res;
        }
    }
}
