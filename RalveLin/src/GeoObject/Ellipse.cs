/*
 * Models an ellipse, a circle or an arc of either in 3D as a center plus two axis vectors and an
 * angle range. It offers setters that build that form from planes, radii, angles or three points.
 * Every geometry change funnels through SetData. Curve queries map a 0..1 position linearly onto
 * the angle t = StartParameter + position·SweepParameter, so most methods evaluate the cos/sin
 * formula directly. The same parametric form drives the exact rational B-spline conversion, plane
 * and tangent solving, bounding boxes, 2D projection and serialization.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Ellipse, circle or an arc of them: center + cos(t)·MajorAxis + sin(t)·MinorAxis with
    /// t from StartParameter to StartParameter + SweepParameter.
    /// </summary>
    [Serializable]
    public class Ellipse : GeneralCurve, ICurve, ISerializable
    {
        /// <summary>
        /// The axes need not be perpendicular or of equal length, and their cross product fixes the
        /// orientation. A negative sweepParameter runs the arc clockwise about that normal.
        /// </summary>
        private GeoPoint center;
        private GeoVector majorAxis = GeoVector.XAxis;
        private GeoVector minorAxis = GeoVector.YAxis;
        private double startParameter;
        /// <summary>
        /// The defaults describe a full unit circle in the XY plane around the default center.
        /// </summary>
        private double sweepParameter = 2.0 * Math.PI;

        protected Ellipse() { }
        public static Ellipse Construct() => new Ellipse();

        /// <summary>
        /// Every geometry change is routed through here so it sits inside a Changing scope and
        /// cached secondary data is invalidated. Property setters pass the unchanged values back
        /// in, so a setter alters only one field. Clone is the only place that writes these fields
        /// without this path.
        /// </summary>
        private void SetData(GeoPoint center, GeoVector majorAxis, GeoVector minorAxis, double startParameter, double sweepParameter)
        {
            using (new Changing(this))
            {
                this.center = center;
                this.majorAxis = majorAxis;
                this.minorAxis = minorAxis;
                this.startParameter = startParameter;
                this.sweepParameter = sweepParameter;
                InvalidateSecondaryData();
            }
        }
        public void SetEllipseCenterAxis(GeoPoint center, GeoVector majorAxis, GeoVector minorAxis)
        {
            SetData(center, majorAxis, minorAxis, 0.0, 2.0 * Math.PI);
        }
        public void SetEllipseArcCenterAxis(GeoPoint center, GeoVector majorAxis, GeoVector minorAxis, double startParameter, double sweepParameter)
        {
            SetData(center, majorAxis, minorAxis, startParameter, sweepParameter);
        }
        public void SetCirclePlaneCenterRadius(Plane plane, GeoPoint center, double radius)
        {
            // Circles scale the plane's unit X and Y directions by the radius, so angle 0 lies on
            // the plane's X direction.
            SetData(center, radius * plane.DirectionX.Normalized, radius * plane.DirectionY.Normalized, 0.0, 2.0 * Math.PI);
        }
        public void SetArcPlaneCenterRadiusAngles(Plane plane, GeoPoint center, double radius, double startAngle, double sweepAngle)
        {
            SetData(center, radius * plane.DirectionX.Normalized, radius * plane.DirectionY.Normalized, startAngle, sweepAngle);
        }
        /// <summary>
        /// Circular arc in <paramref name="plane"/> around center (2D in the plane) from startPoint to endPoint,
        /// counterclockwise (seen from the plane's normal) or clockwise.
        /// </summary>
        public void SetArcPlaneCenterStartEndPoint(Plane plane, GeoPoint2D center, GeoPoint2D startPoint, GeoPoint2D endPoint, Plane arcPlane, bool counterClock)
        {
            // Only the start point sets the radius; the end point contributes just its angle. The
            // angles are measured in the plane's 2D coordinates, which match the axes built from
            // DirectionX and DirectionY.
            double radius = center | startPoint;
            double a1 = Math.Atan2(startPoint.y - center.y, startPoint.x - center.x);
            double a2 = Math.Atan2(endPoint.y - center.y, endPoint.x - center.x);
            double sweep = a2 - a1;
            // The loops force a counterclockwise sweep into (0, 2π] and a clockwise one into [-2π,
            // 0). For example, a1 = π/2 and a2 = 0 give -π/2, which becomes 3π/2 counterclockwise.
            // Equal start and end angles yield a full turn.
            if (counterClock) { while (sweep <= 0.0) sweep += 2.0 * Math.PI; }
            else { while (sweep >= 0.0) sweep -= 2.0 * Math.PI; }
            SetData(plane.ToGlobal(center), radius * plane.DirectionX.Normalized, radius * plane.DirectionY.Normalized, a1, sweep);
        }
        /// <summary>
        /// Computes the circumcenter of the three points projected into the plane, with q1 moved to
        /// the origin. It returns false with c = q1 when the projections are collinear, because the
        /// doubled triangle area d is then zero.
        /// </summary>
        private static bool CircleCenter(GeoPoint p1, GeoPoint p2, GeoPoint p3, Plane plane, out GeoPoint2D c, out GeoPoint2D q1, out GeoPoint2D q2, out GeoPoint2D q3)
        {
            q1 = plane.Project(p1); q2 = plane.Project(p2); q3 = plane.Project(p3);
            double ax = q2.x - q1.x, ay = q2.y - q1.y, bx = q3.x - q1.x, by = q3.y - q1.y;
            double d = 2.0 * (ax * by - ay * bx);
            c = q1;
            if (Math.Abs(d) < 1e-300) return false;
            double a2 = ax * ax + ay * ay, b2 = bx * bx + by * by;
            // This is the standard circumcenter formula: with B = (ax, ay) and C = (bx, by)
            // relative to q1, the center is ((by·|B|² − ay·|C|²)/d, (ax·|C|² − bx·|B|²)/d) added
            // to q1.
            c = new GeoPoint2D(q1.x + (by * a2 - ay * b2) / d, q1.y + (ax * b2 - bx * a2) / d);
            return true;
        }
        public bool SetCircle3Points(GeoPoint p1, GeoPoint p2, GeoPoint p3, Plane plane)
        {
            if (!CircleCenter(p1, p2, p3, plane, out GeoPoint2D c, out GeoPoint2D q1, out _, out _)) return false;
            SetCirclePlaneCenterRadius(plane, plane.ToGlobal(c), c | q1);
            return true;
        }
        public bool SetArc3Points(GeoPoint p1, GeoPoint p2, GeoPoint p3, Plane plane)
        {
            if (!CircleCenter(p1, p2, p3, plane, out GeoPoint2D c, out GeoPoint2D q1, out GeoPoint2D q2, out GeoPoint2D q3)) return false;
            // counterclockwise if the triangle start, middle, end is counterclockwise
            bool ccw = (q2.x - q1.x) * (q3.y - q1.y) - (q2.y - q1.y) * (q3.x - q1.x) > 0.0;
            // Points on a circle listed in counterclockwise order are met in that order when
            // walking counterclockwise from q1. So the arc from q1 to q3 in that direction passes
            // through q2.
            SetArcPlaneCenterStartEndPoint(plane, c, q1, q3, plane, ccw);
            return true;
        }

        public GeoPoint Center
        {
            get => center;
            set => SetData(value, majorAxis, minorAxis, startParameter, sweepParameter);
        }
        public GeoVector MajorAxis => majorAxis;
        public GeoVector MinorAxis => minorAxis;
        public double MajorRadius => majorAxis.Length;
        public double MinorRadius => minorAxis.Length;
        public double Radius
        {
            get => majorAxis.Length;
            // Both axes get the given length while keeping their directions, so for nonzero axes
            // the result satisfies IsCircle.
            set => SetData(center, value * majorAxis.Normalized, value * minorAxis.Normalized, startParameter, sweepParameter);
        }
        public double StartParameter
        {
            get => startParameter;
            set => SetData(center, majorAxis, minorAxis, value, sweepParameter);
        }
        public double SweepParameter
        {
            get => sweepParameter;
            set => SetData(center, majorAxis, minorAxis, startParameter, value);
        }
        public GeoVector Normal => (majorAxis ^ minorAxis).Normalized;
        public Plane Plane => new Plane(center, majorAxis, minorAxis);
        /// <summary>
        /// Decided by the axis lengths alone, within Precision.eps.
        /// </summary>
        public bool IsCircle => Math.Abs(majorAxis.Length - minorAxis.Length) < Precision.eps;
        /// <summary>
        /// Any sweep whose magnitude differs from 2π by more than 1e-10 counts as an arc, including
        /// one longer than a full turn.
        /// </summary>
        public bool IsArc => Math.Abs(Math.Abs(sweepParameter) - 2.0 * Math.PI) > 1e-10;
        public override bool IsClosed => !IsArc;
        public override bool IsSingular => majorAxis.Length < Precision.eps || minorAxis.Length < Precision.eps || Math.Abs(sweepParameter) < 1e-12;

        protected override double[] GetBasePoints()
        {
            // Uses one segment per eighth of a turn and at least two: a full ellipse gets 8
            // segments, i.e. 9 evenly spaced positions.
            int n = Math.Max(2, (int)Math.Ceiling(Math.Abs(sweepParameter) / (Math.PI / 4)));
            double[] res = new double[n + 1];
            for (int i = 0; i <= n; ++i) res[i] = (double)i / n;
            return res;
        }
        public override GeoPoint PointAt(double position)
        {
            double t = startParameter + position * sweepParameter;
            return center + Math.Cos(t) * majorAxis + Math.Sin(t) * minorAxis;
        }
        public override GeoVector DirectionAt(double position)
        {
            double t = startParameter + position * sweepParameter;
            // This is the derivative with respect to position, not the angle, hence the sweep
            // factor by the chain rule. It points backwards along the angle for a negative sweep.
            return sweepParameter * (-Math.Sin(t) * majorAxis + Math.Cos(t) * minorAxis);
        }
        public override bool TryPointDeriv2At(double position, out GeoPoint point, out GeoVector deriv, out GeoVector deriv2)
        {
            double t = startParameter + position * sweepParameter;
            point = PointAt(position);
            deriv = DirectionAt(position);
            // The second derivative picks up sweep² for the same reason.
            deriv2 = (sweepParameter * sweepParameter) * (-Math.Cos(t) * majorAxis - Math.Sin(t) * minorAxis);
            return true;
        }
        /// <summary>
        /// Only for circles is the length closed-form (|sweep|·r); a general ellipse falls back to
        /// the inherited computation.
        /// </summary>
        public override double Length => IsCircle ? Math.Abs(sweepParameter) * majorAxis.Length : base.Length;
        public override double PositionAtLength(double length) => IsCircle ? length / Length : base.PositionAtLength(length);
        public override double PositionToParameter(double position) => startParameter + position * sweepParameter;
        public override double ParameterToPosition(double parameter) => (parameter - startParameter) / sweepParameter;
        /// <summary>
        /// The angle parameter t of the point (projected into the ellipse's plane).
        /// </summary>
        public double ParameterOf(GeoPoint p)
        {
            // solve v = x·MajorAxis + y·MinorAxis + w·normal (the axes need not be perpendicular)
            GeoVector v = p - center;
            // The cross product serves as the normal. Cramer's rule then isolates x and y, because
            // B·(B×n) and n·(B×n) vanish, which removes the other two terms. Any out-of-plane
            // component w drops out.
            GeoVector n = majorAxis ^ minorAxis;
            double det = majorAxis * (minorAxis ^ n);
            double x = v * (minorAxis ^ n) / det;
            double y = majorAxis * (v ^ n) / det;
            return Math.Atan2(y, x);
        }
        public override double PositionOf(GeoPoint p)
        {
            // t is measured from the start and flipped for clockwise arcs, so increasing t always
            // runs along the arc.
            double t = ParameterOf(p) - startParameter;
            // bring t into the range of the arc, or to the nearer end if outside
            double sign = Math.Sign(sweepParameter);
            t = sign * t;
            while (t < 0) t += 2.0 * Math.PI;
            while (t >= 2.0 * Math.PI) t -= 2.0 * Math.PI;
            double sw = Math.Abs(sweepParameter);
            // A point beyond the end is mapped to a negative position when it is angularly closer
            // to the start. For example, with sweep π/2 and t = 7π/4, the end is 5π/4 away but the
            // start only π/4, so t becomes -π/4 and the position is -0.5. Full ellipses always
            // yield a value in [0, 1).
            if (t > sw && IsArc && t - sw > 2.0 * Math.PI - t) t -= 2.0 * Math.PI;
            return t / sw;
        }
        public override double PositionOf(GeoPoint p, Plane pl)
        {
            return base.PositionOf(p, pl);
        }
        public override double DistanceTo(GeoPoint p)
        {
            double pos = PositionOf(p);
            // Positions outside [0, 1] can only come from arcs; the nearer endpoint is used then.
            if (pos < 0.0 || pos > 1.0) return Math.Min(p | StartPoint, p | EndPoint);
            return p | PointAt(pos);
        }
        public override void Reverse()
        {
            // The arc now starts at the old end and sweeps back by the same amount, covering the
            // same point set.
            SetData(center, majorAxis, minorAxis, startParameter + sweepParameter, -sweepParameter);
        }
        public override void Trim(double startPos, double endPos)
        {
            // Both positions refer to the current arc. Trim(0.25, 0.75) on start 0 and sweep π
            // gives start π/4 and sweep π/2; endPos < startPos reverses the direction.
            SetData(center, majorAxis, minorAxis, startParameter + startPos * sweepParameter, (endPos - startPos) * sweepParameter);
        }
        public override ICurve[] Split(double position)
        {
            // A split position outside (0, 1) yields a single copy instead of two pieces.
            if (position <= 0.0 || position >= 1.0) return new ICurve[] { (ICurve)Clone() };
            Ellipse e1 = (Ellipse)Clone(), e2 = (Ellipse)Clone();
            e1.Trim(0.0, position);
            e2.Trim(position, 1.0);
            return new ICurve[] { e1, e2 };
        }
        /// <summary>
        /// Lengthens an arc along its ellipse (the lengths taken at the major radius, exact for a circle), never to a full turn.
        /// </summary>
        public override bool Extend(double atStart, double atEnd)
        {
            if (!IsArc) return false;
            // Lengths turn into angles by dividing by the major radius, and the sign makes the
            // extension follow the arc's direction.
            double s = atStart / MajorRadius, e = atEnd / MajorRadius, sign = Math.Sign(sweepParameter);
            // Both extensions are scaled down together so the new sweep stays 1e-6 short of a full
            // turn. For example, with sweep 3π/2 and s = e = π/2, room is about 0.5, so each end
            // grows by roughly π/4.
            double room = Math.Min(1.0, (2.0 * Math.PI - Math.Abs(sweepParameter) - 1e-6) / (s + e));
            s *= room;
            e *= room;
            SetData(center, majorAxis, minorAxis, startParameter - sign * s, sweepParameter + sign * (s + e));
            return true;
        }
        /// <summary>
        /// The snap points of a curve and the center.
        /// </summary>
        public override void FindSnapPoint(SnapPointFinder spf)
        {
            base.FindSnapPoint(spf);
            if (spf.Accept(this) && spf.SnapToObjectCenter) spf.Check(center, this, SnapPointFinder.DidSnapModes.DidSnapCenter);
        }
        public override IGeoObject Clone()
        {
            // Copies the fields directly rather than through SetData, so no change notification is
            // raised for the fresh object.
            Ellipse res = Construct();
            res.center = center;
            res.majorAxis = majorAxis;
            res.minorAxis = minorAxis;
            res.startParameter = startParameter;
            res.sweepParameter = sweepParameter;
            res.CopyAttributes(this);
            return res;
        }
        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            // The cast throws InvalidCastException when the source is not an Ellipse.
            Ellipse o = (Ellipse)toCopyFrom;
            SetData(o.center, o.majorAxis, o.minorAxis, o.startParameter, o.sweepParameter);
        }
        public override void Modify(ModOp m)
        {
            // a reflection reverses the orientation of the axes' plane, the point set stays the same
            SetData(m * center, m * majorAxis, m * minorAxis, startParameter, sweepParameter);
        }
        public override BoundingCube GetBoundingCube()
        {
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            // The endpoints bound an arc that may not reach any extreme point.
            res.MinMax(StartPoint);
            res.MinMax(EndPoint);
            // extreme coordinates where the derivative of x, y or z vanishes: tan t = b/a
            double[] ma = { majorAxis.x, majorAxis.y, majorAxis.z }, mi = { minorAxis.x, minorAxis.y, minorAxis.z };
            for (int i = 0; i < 3; ++i)
            {
                // Coordinate i is c + A_i·cos t + B_i·sin t, which is extreme where t = atan2(B_i,
                // A_i) + kπ. Shifts k from -4 to 4 catch every such angle an arc of up to a few
                // turns can contain, and the position filter keeps only those on the arc.
                double t0 = Math.Atan2(mi[i], ma[i]);
                for (int k = -4; k <= 4; ++k)
                {
                    double pos = ParameterToPosition(t0 + k * Math.PI);
                    if (pos >= 0.0 && pos <= 1.0) res.MinMax(PointAt(pos));
                }
            }
            return res;
        }
        public override PlanarState GetPlanarState() => PlanarState.Planar;
        public override Plane GetPlane() => Plane;
        public override bool IsInPlane(Plane p)
        {
            // All three tests must pass within Precision.eps: the center lies on the plane and
            // both axes are perpendicular to its normal.
            return Math.Abs(p.Distance(center)) < Precision.eps && Math.Abs(p.Normal * majorAxis) < Precision.eps && Math.Abs(p.Normal * minorAxis) < Precision.eps;
        }
        /// <summary>
        /// Points where the ellipse (arc) crosses the plane.
        /// </summary>
        public GeoPoint[] PlaneIntersection(Plane plane)
        {
            // distance(t) = c + a·cos t + b·sin t
            GeoVector n = plane.Normal;
            double a = n * majorAxis, b = n * minorAxis, c = plane.Distance(center);
            // The signed distance equals c + r·cos(t − phi), so the crossings satisfy cos(t − phi)
            // = −c/r. There are none when the ellipse plane is parallel (r ≈ 0) or lies too far
            // away (|c| > r).
            double r = Math.Sqrt(a * a + b * b);
            List<GeoPoint> res = new List<GeoPoint>();
            if (r < 1e-300 || Math.Abs(c) > r) return res.ToArray();
            // Clamping keeps Acos defined when rounding pushes −c/r slightly past ±1.
            double phi = Math.Atan2(b, a), delta = Math.Acos(Math.Max(-1.0, Math.Min(1.0, -c / r)));
            foreach (double t in new double[] { phi + delta, phi - delta })
            {
                for (int k = -2; k <= 2; ++k)
                {
                    double pos = ParameterToPosition(t + 2.0 * k * Math.PI);
                    // Shifts by whole turns bring each root into the arc's range, and a 1e-10
                    // tolerance keeps roots that fall exactly on an endpoint.
                    if (pos >= -1e-10 && pos <= 1.0 + 1e-10)
                    {
                        GeoPoint p = PointAt(pos);
                        bool known = false;
                        // When the plane only touches the ellipse, delta is 0 and both roots give
                        // the same point; this check keeps just one copy.
                        foreach (GeoPoint q in res) if ((q | p) < Precision.eps) known = true;
                        if (!known) res.Add(p);
                    }
                }
            }
            return res.ToArray();
        }
        public override double[] GetPlaneIntersection(Plane plane)
        {
            GeoPoint[] pnts = PlaneIntersection(plane);
            double[] res = new double[pnts.Length];
            for (int i = 0; i < pnts.Length; ++i) res[i] = PositionOf(pnts[i]);
            return res;
        }
        public override double[] TangentPosition(GeoVector direction)
        {
            // tangent -sin t·A + cos t·B parallel to direction: component along direction's normal in the plane vanishes
            GeoVector nd = Normal ^ direction;
            // nd lies in the ellipse plane, perpendicular to direction, so a tangent parallel to
            // direction has no nd component. That gives a·sin t + b·cos t = 0, i.e. tan t = −b/a,
            // with a solution every π.
            double a = -(nd * majorAxis), b = nd * minorAxis; // -sin t·(A·nd) + cos t·(B·nd) = 0
            List<double> res = new List<double>();
            double t0 = Math.Atan2(b, -a);
            for (int k = -4; k <= 4; ++k)
            {
                double pos = ParameterToPosition(t0 + k * Math.PI);
                if (pos >= 0.0 && pos <= 1.0) res.Add(pos);
            }
            // Roots are gathered in order of k, which need not be position order for a clockwise
            // sweep, hence the sort.
            res.Sort();
            return res.ToArray();
        }
        public override ICurve2D GetProjectedCurve(Plane p)
        {
            // a parallel projection is affine: the axes project to conjugate semi-diameters, the parameter stays
            GeoVector2D a = p.Project(majorAxis), b = p.Project(minorAxis);
            // A zero 2D cross product of the projected axes, relative to their length, means the
            // ellipse is seen edge-on.
            if (Math.Abs(a ^ b) < Precision.eps * Math.Max(a.Length, b.Length)) return base.GetProjectedCurve(p); // seen edge-on: degenerates to a segment, traced point by point
            // A projected ellipse keeps the same parameter range, so the 2D arc reuses the start
            // and sweep unchanged.
            return new EllipseArc2D(p.Project(center), a, b, startParameter, sweepParameter, !IsArc);
        }
        public EllipseData2D CalculateProjectionData(Plane plane)
        {
            // seen edge-on, the projected axes are parallel and the ellipse is a line segment
            GeoVector2D a = plane.Project(majorAxis), b = plane.Project(minorAxis);
            // Only the edge-on flag is filled in, using the same test as GetProjectedCurve.
            return new EllipseData2D { isLine = Math.Abs(a ^ b) < Precision.eps * Math.Max(a.Length, b.Length) };
        }
        /// <summary>
        /// The exact rational quadratic spline of the ellipse (arc): one piece per quarter at most.
        /// </summary>
        public BSpline ToBSpline()
        {
            // Uses one piece per quarter turn or less; subtracting 1e-10 keeps a sweep of exactly
            // π/2 from getting a second piece through rounding.
            int k = Math.Max(1, (int)Math.Ceiling(Math.Abs(sweepParameter) / (Math.PI / 2) - 1e-10));
            // Each piece is a degree-2 rational Bézier. Its middle weight is cos(delta/2), and its
            // middle pole sits at the mid-angle pushed out by 1/w, which is where the end tangents
            // meet. A full ellipse gets k = 4, delta = π/2, w ≈ 0.7071 and 9 poles.
            double delta = sweepParameter / k, w = Math.Cos(delta / 2);
            GeoPoint[] poles = new GeoPoint[2 * k + 1];
            double[] weights = new double[2 * k + 1];
            double[] knots = new double[k + 1];
            int[] mults = new int[k + 1];
            for (int i = 0; i <= k; ++i)
            {
                double a = startParameter + i * delta;
                poles[2 * i] = center + Math.Cos(a) * majorAxis + Math.Sin(a) * minorAxis;
                weights[2 * i] = 1.0;
                if (i < k)
                {
                    double m = a + delta / 2;
                    poles[2 * i + 1] = center + (1.0 / w) * (Math.Cos(m) * majorAxis + Math.Sin(m) * minorAxis);
                    weights[2 * i + 1] = w;
                }
                knots[i] = (double)i / k;
                // End knots triple and inner knots double, so the multiplicities sum to 2k+4, the
                // pole count plus degree plus one. Every piece boundary is interpolated.
                mults[i] = (i == 0 || i == k) ? 3 : 2;
            }
            BSpline res = BSpline.Construct();
            res.SetData(2, poles, weights, knots, mults, false);
            res.CopyAttributes(this);
            return res;
        }
        public override bool SameGeometry(ICurve other, double precision)
        {
            if (!(other is Ellipse e)) return false;
            // The centers are compared first as a quick rejection before the inherited check.
            if ((center | e.center) > precision) return false;
            return base.SameGeometry(other, precision);
        }

        protected Ellipse(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            // The keys read here must match the ones written in GetObjectData.
            center = (GeoPoint)info.GetValue("Center", typeof(GeoPoint));
            majorAxis = (GeoVector)info.GetValue("MajorAxis", typeof(GeoVector));
            minorAxis = (GeoVector)info.GetValue("MinorAxis", typeof(GeoVector));
            startParameter = info.GetDouble("StartParameter");
            sweepParameter = info.GetDouble("SweepParameter");
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Center", center);
            info.AddValue("MajorAxis", majorAxis);
            info.AddValue("MinorAxis", minorAxis);
            info.AddValue("StartParameter", startParameter);
            info.AddValue("SweepParameter", sweepParameter);
        }
    }
}
