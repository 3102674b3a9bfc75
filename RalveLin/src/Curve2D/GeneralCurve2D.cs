/*
 * Samples a curve that is known only by PointAt and DirectionAt into a polyline, splitting each of
 * a fixed number of even steps in two until chord sag and turn angle are small, and caches that
 * polyline in two parallel arrays. Length, extent, nearest positions, intersections, zero finding,
 * offsets and area all start from those cached samples and then refine on the curve itself by
 * Newton steps, bisection or Gauss quadrature. MakeTriangulation builds the cache lazily and
 * ClearTriangulation drops it, so any member that changes the geometry must clear it or later
 * results go stale. Intersection matches segments of both polylines, refines each crossing on both
 * curves, drops duplicates, adds end points that touch the other curve and sorts by position on
 * the first curve.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// Base class of 2D curves that are only known by PointAt and DirectionAt. The curve is sampled once
    /// (the "triangulation": a polyline that follows the curve closely) and the general members (length,
    /// extent, positions, intersections, feet, tangents, area) are computed on it and refined on the curve itself.
    /// Positions run from 0 (start) to 1 (end).
    /// </summary>
    [Serializable]
    public abstract class GeneralCurve2D : ICurve2D, ISerializable
    {
        /// <summary>
        /// Ascending positions from 0 to 1, one per entry of triangulationPoints; both stay null
        /// until the first member that needs the samples runs.
        /// </summary>
        private double[] triangulationParameters;
        private GeoPoint2D[] triangulationPoints;
        /// <summary>
        /// Created on first access of UserData and kept for the life of the object.
        /// </summary>
        private UserData userData;

        protected GeneralCurve2D()
        {
        }
        protected GeneralCurve2D(SerializationInfo info, StreamingContext context)
        {
        }
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
        {
        }

        public abstract GeoPoint2D PointAt(double Position);
        public abstract GeoVector2D DirectionAt(double Position);
        public abstract ICurve2D Clone();
        public abstract void Copy(ICurve2D toCopyFrom);
        public abstract void Reverse();
        public abstract ICurve2D GetModified(ModOp2D m);

        /// <summary>
        /// Forgets the sampled polyline (after the curve has changed).
        /// </summary>
        protected void ClearTriangulation()
        {
            // Both arrays are nulled together; MakeTriangulation tests only the points array to
            // decide whether to rebuild.
            triangulationParameters = null;
            triangulationPoints = null;
        }
        /// <summary>
        /// The sampled polyline: points and their positions (first 0, last 1).
        /// </summary>
        public void GetTriangulationPoints(out GeoPoint2D[] points, out double[] parameters)
        {
            // The out arrays are the cached arrays themselves, so a caller that writes into them
            // changes what every later length, extent or intersection sees.
            MakeTriangulation();
            points = triangulationPoints;
            parameters = triangulationParameters;
        }
        /// <summary>
        /// Number of even coarse steps before refinement; Ellipse2D raises it to one step per 22.5
        /// degrees of sweep, with at least 4.
        /// </summary>
        protected virtual int InitialSampleCount => 16;
        private void MakeTriangulation()
        {
            if (triangulationPoints != null) return;
            int n = InitialSampleCount;
            List<double> pars = new List<double>();
            List<GeoPoint2D> pts = new List<GeoPoint2D>();
            BoundingRect ext = BoundingRect.EmptyBoundingRect;
            GeoPoint2D[] coarse = new GeoPoint2D[n + 1];
            for (int i = 0; i <= n; i++)
            {
                coarse[i] = PointAt((double)i / n);
                ext.MinMax(coarse[i]);
            }
            // The tolerance scales with the coarse extent: a curve spanning 200 units gets tol
            // 0.02, while a curve that collapses to a point gets the 1e-12 floor instead of 0.
            double size = ext.IsEmpty() ? 0.0 : Math.Max(ext.Width, ext.Height);
            double tol = Math.Max(size * 1e-4, 1e-12);
            pars.Add(0.0);
            pts.Add(coarse[0]);
            // Each Refine call appends only the end of its interval, so with position 0 added
            // first the lists stay ascending and hold no shared end twice.
            for (int i = 0; i < n; i++)
            {
                Refine((double)i / n, coarse[i], (double)(i + 1) / n, coarse[i + 1], tol, 0, pars, pts);
            }
            triangulationParameters = pars.ToArray();
            triangulationPoints = pts.ToArray();
        }
        /// <summary>
        /// Splits [t0,t1] at its midpoint while the midpoint lies farther than tol from the chord,
        /// is invalid, or the end tangents differ by more than 10 degrees; the left half recurses
        /// first, so points arrive in order. Depth is capped at 12, so one coarse step yields at
        /// most 4096 segments.
        /// </summary>
        private void Refine(double t0, GeoPoint2D p0, double t1, GeoPoint2D p1, double tol, int depth, List<double> pars, List<GeoPoint2D> pts)
        {
            double tm = (t0 + t1) / 2.0;
            GeoPoint2D pm = PointAt(tm);
            if (depth < 12)
            {
                double dev = DistToSegment(pm, p0, p1);
                bool bad = dev > tol || !pm.IsValid;
                if (!bad)
                {
                    GeoVector2D d0 = DirectionAt(t0), d1 = DirectionAt(t1);
                    double l = d0.Length * d1.Length;
                    // cos(pi/18) is about 0.985; a zero direction at either end skips the angle
                    // test rather than dividing by zero.
                    if (l > 0.0 && (d0 * d1) / l < Math.Cos(Math.PI / 18.0)) bad = true;
                }
                if (bad)
                {
                    Refine(t0, p0, tm, pm, tol, depth + 1, pars, pts);
                    Refine(tm, pm, t1, p1, tol, depth + 1, pars, pts);
                    return;
                }
            }
            pars.Add(t1);
            pts.Add(p1);
        }
        /// <summary>
        /// Distance to the closest point of segment ab, clamped to its ends; a segment of zero
        /// length gives the distance to a.
        /// </summary>
        internal static double DistToSegment(GeoPoint2D p, GeoPoint2D a, GeoPoint2D b)
        {
            GeoVector2D ab = b - a;
            double l2 = ab * ab;
            if (l2 == 0.0) return p | a;
            double t = ((p - a) * ab) / l2;
            if (t < 0.0) t = 0.0;
            if (t > 1.0) t = 1.0;
            return p | (a + t * ab);
        }

        public virtual GeoPoint2D StartPoint
        {
            get { return PointAt(0.0); }
            // Moves this end and keeps the other end fixed, by rotating and scaling the whole
            // curve about the fixed end.
            set { ChangeEndpoint(true, value); }
        }
        public virtual GeoPoint2D EndPoint
        {
            get { return PointAt(1.0); }
            set { ChangeEndpoint(false, value); }
        }
        /// <summary>
        /// Moves one end point to <paramref name="p"/> by an affine map that keeps the other end point
        /// (rotation and scaling about it).
        /// </summary>
        private void ChangeEndpoint(bool start, GeoPoint2D p)
        {
            GeoPoint2D fix = start ? EndPoint : StartPoint;
            GeoPoint2D old = start ? StartPoint : EndPoint;
            // When both ends coincide, as on a closed curve, no map about the fixed end can move
            // the other one, so the curve is translated instead.
            if ((old | fix) == 0.0)
            {
                Move(p.x - old.x, p.y - old.y);
                return;
            }
            ModOp2D m = ModOp2D.Fit(new GeoPoint2D[] { fix, old }, new GeoPoint2D[] { fix, p }, true);
            // Copy replaces this curve's data with the mapped curve; the cache is cleared
            // afterwards because the samples no longer fit.
            Copy(GetModified(m));
            ClearTriangulation();
        }
        public virtual GeoVector2D StartDirection => DirectionAt(0.0);
        public virtual GeoVector2D EndDirection => DirectionAt(1.0);
        public virtual GeoVector2D MiddleDirection => DirectionAt(0.5);
        public virtual double Length
        {
            get
            {
                // Sum of chord lengths, so on a bent curve it is slightly shorter than the true
                // arc length.
                MakeTriangulation();
                double l = 0.0;
                for (int i = 1; i < triangulationPoints.Length; i++) l += triangulationPoints[i] | triangulationPoints[i - 1];
                return l;
            }
        }
        public virtual bool IsClosed => (StartPoint | EndPoint) < Precision.eps;
        public virtual bool IsParameterOnCurve(double par)
        {
            // Converts the distance eps into a position tolerance: for a length of 1000 it is
            // eps/1000. A curve of length 0 uses 1e-8.
            double e = Length > 0 ? Precision.eps / Length : 1e-8;
            return par >= -e && par <= 1.0 + e;
        }
        public virtual UserData UserData
        {
            get
            {
                if (userData == null) userData = new UserData();
                return userData;
            }
        }
        public virtual BoundingRect GetExtent()
        {
            // Extent of the sample points only, so a bulge between two samples can reach slightly
            // beyond it.
            MakeTriangulation();
            BoundingRect res = BoundingRect.EmptyBoundingRect;
            for (int i = 0; i < triangulationPoints.Length; i++) res.MinMax(triangulationPoints[i]);
            return res;
        }
        public virtual double PositionOf(GeoPoint2D p)
        {
            MakeTriangulation();
            double best = double.MaxValue, bestPar = 0.0;
            // Projects p onto every segment and keeps the closest one; the segment fraction is
            // then mapped linearly onto its two sample positions.
            for (int i = 1; i < triangulationPoints.Length; i++)
            {
                GeoPoint2D a = triangulationPoints[i - 1], b = triangulationPoints[i];
                GeoVector2D ab = b - a;
                double l2 = ab * ab;
                double t = l2 == 0.0 ? 0.0 : Math.Max(0.0, Math.Min(1.0, ((p - a) * ab) / l2));
                double d = p | (a + t * ab);
                if (d < best)
                {
                    best = d;
                    bestPar = triangulationParameters[i - 1] + t * (triangulationParameters[i] - triangulationParameters[i - 1]);
                }
            }
            // The polyline foot is only a start value; Newton on the curve itself moves it to the
            // true foot.
            return RefineFoot(p, bestPar);
        }
        /// <summary>
        /// Newton iteration for the foot of the perpendicular from <paramref name="p"/>, starting at <paramref name="par"/>.
        /// </summary>
        protected double RefineFoot(GeoPoint2D p, double par)
        {
            // Each step moves t by the projection of p - P(t) onto the tangent, divided by
            // |P'(t)|², and clamps it to [0,1]. It stops after 20 steps, on a zero tangent or
            // invalid point, or once the step is below 1e-14.
            double t = par;
            for (int i = 0; i < 20; i++)
            {
                GeoPoint2D c = PointAt(t);
                GeoVector2D d = DirectionAt(t);
                double dd = d * d;
                if (dd == 0.0 || !c.IsValid) break;
                double dt = ((p - c) * d) / dd;
                double nt = Math.Max(0.0, Math.Min(1.0, t + dt));
                // A step that moves the point away from p is refused and the previous t kept, so
                // the result is never farther than the start value.
                if ((PointAt(nt) | p) > (c | p) + 1e-15) break;
                if (Math.Abs(nt - t) < 1e-14)
                {
                    t = nt;
                    break;
                }
                t = nt;
            }
            return t;
        }
        public virtual double Distance(GeoPoint2D p)
        {
            return p | PointAt(PositionOf(p));
        }
        public virtual double MinDistance(GeoPoint2D p)
        {
            return Distance(p);
        }
        public virtual double MinDistance(ICurve2D Other)
        {
            // Curves that intersect are at distance 0. Otherwise the least distance from this
            // curve's samples to Other and from Other's two end points to this curve is taken,
            // both sampled and not refined between samples.
            if (Intersect(Other).Length > 0) return 0.0;
            MakeTriangulation();
            double res = double.MaxValue;
            for (int i = 0; i < triangulationPoints.Length; i++) res = Math.Min(res, Other.Distance(triangulationPoints[i]));
            res = Math.Min(res, Distance(Other.StartPoint));
            res = Math.Min(res, Distance(Other.EndPoint));
            return res;
        }
        public virtual ICurve2D Trim(double StartPos, double EndPos)
        {
            // Equal positions give no curve. Otherwise the interval keeps this object itself, so
            // later changes to this curve show through it; EndPos below StartPos gives a reversed
            // piece.
            if (StartPos == EndPos) return null;
            return new Curve2DInterval(this, StartPos, EndPos);
        }
        public virtual ICurve2D[] Split(double Position)
        {
            // A position at or beyond either end returns a single clone instead of two pieces.
            if (Position <= 0.0 || Position >= 1.0) return new ICurve2D[] { Clone() };
            return new ICurve2D[] { Trim(0.0, Position), Trim(Position, 1.0) };
        }
        public virtual void Move(double x, double y)
        {
            // Translation goes through GetModified and Copy, so it is correct only for subclasses
            // whose Copy accepts what their GetModified returns.
            Copy(GetModified(ModOp2D.Translate(x, y)));
            ClearTriangulation();
        }
        public virtual ICurve2D CloneReverse(bool reverse)
        {
            ICurve2D res = Clone();
            if (reverse) res.Reverse();
            return res;
        }
        /// <summary>
        /// Positions where the curve is smooth only piecewise (the knots of a spline).
        /// </summary>
        protected virtual IEnumerable<double> PieceBreaks => new double[0];
        /// <summary>
        /// Signed area 0.5·∫(x·y' − y·x') dt, positive for a counterclockwise closed curve. For the
        /// unit circle x = cos 2πt, y = sin 2πt the integrand is 2π, so the area is π.
        /// </summary>
        public virtual double GetArea()
        {
            MakeTriangulation();
            // Gauss-Legendre (3 points) on every interval of the sampled polyline of 0.5*(x*y' - y*x'), split also where
            // the curve is not smooth (Gauss points across a knot of a spline through uneven points miss its changes of speed)
            SortedSet<double> breaks = new SortedSet<double>(triangulationParameters);
            // Breaks are added only strictly inside (0,1); the set drops a break that equals a
            // sample position.
            foreach (double b in PieceBreaks) if (b > 0.0 && b < 1.0) breaks.Add(b);
            double[] pars = new double[breaks.Count];
            breaks.CopyTo(pars);
            // Three-point Gauss-Legendre nodes and weights on [-1,1]; h maps them onto each
            // interval, and the rule is exact for integrands up to degree 5 there.
            double[] gx = { -Math.Sqrt(0.6), 0.0, Math.Sqrt(0.6) };
            double[] gw = { 5.0 / 9.0, 8.0 / 9.0, 5.0 / 9.0 };
            double a = 0.0;
            for (int i = 1; i < pars.Length; i++)
            {
                double t0 = pars[i - 1], t1 = pars[i];
                double h = (t1 - t0) / 2.0, m = (t1 + t0) / 2.0;
                for (int k = 0; k < 3; k++)
                {
                    double t = m + h * gx[k];
                    GeoPoint2D p = PointAt(t);
                    GeoVector2D d = DirectionAt(t);
                    a += gw[k] * h * 0.5 * (p.x * d.y - p.y * d.x);
                }
            }
            return a;
        }
        public virtual GeoPoint2DWithParameter[] Intersect(ICurve2D IntersectWith)
        {
            return IntersectCurves(this, IntersectWith);
        }
        public virtual GeoPoint2DWithParameter[] Intersect(GeoPoint2D StartPoint, GeoPoint2D EndPoint)
        {
            return Intersect(new Line2D(StartPoint, EndPoint));
        }
        /// <summary>
        /// Intersection of two curves by their sampled polylines, each crossing refined by Newton iteration on both curves.
        /// </summary>
        internal static GeoPoint2DWithParameter[] IntersectCurves(ICurve2D c1, ICurve2D c2)
        {
            GetSamples(c1, out GeoPoint2D[] p1, out double[] t1);
            GetSamples(c2, out GeoPoint2D[] p2, out double[] t2);
            List<GeoPoint2DWithParameter> res = new List<GeoPoint2DWithParameter>();
            // The whole extent of the second polyline, widened by eps, lets a segment of the first
            // curve that lies outside it be skipped.
            BoundingRect e2 = new BoundingRect(p2);
            e2.Inflate(Precision.eps);
            for (int i = 1; i < p1.Length; i++)
            {
                BoundingRect s1 = new BoundingRect(p1[i - 1], p1[i]);
                s1.Inflate(Precision.eps);
                if (!s1.Interferes(e2)) continue;
                for (int j = 1; j < p2.Length; j++)
                {
                    bool beyond = false;
                    GeoPoint2D end = GeoPoint2D.Origin; ICurve2D other = null;
                    if (!Line2D.SegmentIntersection(p1[i - 1], p1[i], p2[j - 1], p2[j], out double a, out double b))
                    {
                        // a curve ending just across the other one crosses it within the sag of its polyline, where the
                        // segments' lines meet just beyond the first or last segment: refined too, kept if really crossing
                        if (!Line2D.IntersectLines(p1[i - 1], p1[i], p2[j - 1], p2[j], out a, out b) || a < (i == 1 ? -0.5 : 0.0) || a > (i == p1.Length - 1 ? 1.5 : 1.0)
                            || b < (j == 1 ? -0.5 : 0.0) || b > (j == p2.Length - 1 ? 1.5 : 1.0)) continue;
                        beyond = true;
                        // the end it lies beyond: where that end touches the other curve within eps, AddTouching below takes it
                        (end, other) = a < 0.0 ? (c1.StartPoint, c2) : a > 1.0 ? (c1.EndPoint, c2) : b < 0.0 ? (c2.StartPoint, c1) : (c2.EndPoint, c1);
                        a = Math.Max(0.0, Math.Min(1.0, a));
                        b = Math.Max(0.0, Math.Min(1.0, b));
                    }
                    // The segment fraction becomes a curve position by linear interpolation
                    // between the two sample positions.
                    double u = t1[i - 1] + a * (t1[i] - t1[i - 1]);
                    double v = t2[j - 1] + b * (t2[j] - t2[j - 1]);
                    NewtonIntersection(c1, c2, ref u, ref v);
                    GeoPoint2D ip = c1.PointAt(u);
                    // A crossing from extended lines is kept only if Newton ends inside both
                    // position ranges with the two points within eps. It is also dropped when it
                    // lies away from the end while that end itself touches the other curve, since
                    // AddTouching then records the contact exactly at the end.
                    if (beyond && (u < 0.0 || u > 1.0 || v < 0.0 || v > 1.0 || (ip | c2.PointAt(v)) > Precision.eps || ((ip | end) >= Precision.eps && other.PositionOf(end) is double oe && oe >= -1e-8 && oe <= 1.0 + 1e-8 && (other.PointAt(oe) | end) < Precision.eps))) continue;
                    bool dupl = false;
                    for (int k = 0; k < res.Count; k++)
                    {
                        // Crossings within eps of one already found are duplicates; the first one
                        // found is kept.
                        if ((res[k].p | ip) < Precision.eps)
                        {
                            dupl = true;
                            break;
                        }
                    }
                    if (!dupl) res.Add(new GeoPoint2DWithParameter(ip, u, v));
                }
            }
            // end points touching the other curve (tangential contacts the polyline test may miss)
            AddTouching(c1, c2, c1.StartPoint, true, 0.0, res);
            AddTouching(c1, c2, c1.EndPoint, true, 1.0, res);
            AddTouching(c1, c2, c2.StartPoint, false, 0.0, res);
            AddTouching(c1, c2, c2.EndPoint, false, 1.0, res);
            // Sorted by position on c1; par2 then follows no order.
            res.Sort((x, y) => x.par1.CompareTo(y.par1));
            return res.ToArray();
        }
        private static void AddTouching(ICurve2D c1, ICurve2D c2, GeoPoint2D p, bool onFirst, double par, List<GeoPoint2DWithParameter> res)
        {
            for (int k = 0; k < res.Count; k++) if ((res[k].p | p) < Precision.eps) return;
            ICurve2D other = onFirst ? c2 : c1;
            double op = other.PositionOf(p);
            // Accepts the foot position only within 1e-8 of the range [0,1] of the other curve.
            if (op < -1e-8 || op > 1.0 + 1e-8) return;
            if ((other.PointAt(op) | p) >= Precision.eps) return;
            if (onFirst) res.Add(new GeoPoint2DWithParameter(p, par, op));
            else res.Add(new GeoPoint2DWithParameter(p, op, par));
        }
        internal static void GetSamples(ICurve2D c, out GeoPoint2D[] pts, out double[] pars)
        {
            if (c is GeneralCurve2D g)
            {
                g.GetTriangulationPoints(out pts, out pars);
                return;
            }
            // A curve that is not a GeneralCurve2D is sampled at 65 evenly spaced positions.
            int n = 64;
            pts = new GeoPoint2D[n + 1];
            pars = new double[n + 1];
            for (int i = 0; i <= n; i++)
            {
                pars[i] = (double)i / n;
                pts[i] = c.PointAt(pars[i]);
            }
        }
        /// <summary>
        /// Solves P1(u) = P2(v) by Newton steps: da·du − db·dv = P2(v) − P1(u), by Cramer's rule.
        /// It stops on a gap below 1e-13, near-parallel tangents, a step over 0.5 or a step that
        /// widens the gap, keeping the last accepted u and v, which are not clamped to [0,1].
        /// </summary>
        private static void NewtonIntersection(ICurve2D c1, ICurve2D c2, ref double u, ref double v)
        {
            for (int i = 0; i < 20; i++)
            {
                GeoPoint2D a = c1.PointAt(u), b = c2.PointAt(v);
                GeoVector2D r = b - a;
                if (r.Length < 1e-13) return;
                GeoVector2D da = c1.DirectionAt(u), db = c2.DirectionAt(v);
                // a + da*du = b + db*dv
                double det = da.x * (-db.y) - da.y * (-db.x);
                if (Math.Abs(det) < 1e-20) return;
                double du = (r.x * (-db.y) - r.y * (-db.x)) / det;
                double dv = (da.x * r.y - da.y * r.x) / det;
                double nu = u + du, nv = v + dv;
                if (Math.Abs(du) > 0.5 || Math.Abs(dv) > 0.5) return;
                if ((c1.PointAt(nu) | c2.PointAt(nv)) > r.Length) return;
                u = nu;
                v = nv;
            }
        }
        /// <summary>
        /// Zeros of (P − p)·P' are every position where the line to p is normal to the curve,
        /// including the farthest points as well as the nearest.
        /// </summary>
        public virtual GeoPoint2D[] PerpendicularFoot(GeoPoint2D FromHere)
        {
            // zeros of f(t) = (P(t) - p) * P'(t)
            return ZerosOf(t => (PointAt(t) - FromHere) * DirectionAt(t)).ConvertAll(t => PointAt(t)).ToArray();
        }
        public virtual GeoPoint2D[] TangentPoints(GeoPoint2D FromHere, GeoPoint2D CloseTo)
        {
            // zeros of f(t) = (P(t) - p) x P'(t)
            List<GeoPoint2D> res = ZerosOf(t => (PointAt(t) - FromHere) ^ DirectionAt(t)).ConvertAll(t => PointAt(t));
            // Points where the curve passes through FromHere make the cross product zero without
            // being tangent points, so they are removed.
            res.RemoveAll(q => (q | FromHere) < Precision.eps);
            res.Sort((a, b) => (a | CloseTo).CompareTo(b | CloseTo));
            return res.ToArray();
        }
        public virtual double[] GetInflectionPoints()
        {
            // The second derivative is a central difference of DirectionAt with step h, clamped to
            // [0,1] so the ends use one-sided differences.
            const double h = 1e-6;
            return ZerosOf(t =>
            {
                GeoVector2D d = DirectionAt(t);
                GeoVector2D d2 = (DirectionAt(Math.Min(1.0, t + h)) - DirectionAt(Math.Max(0.0, t - h))) / (Math.Min(1.0, t + h) - Math.Max(0.0, t - h));
                return d ^ d2;
            }, true).ToArray(); // a straight piece (curvature 0 throughout) has none
        }
        /// <summary>
        /// The positions in [0,1] where <paramref name="f"/> changes its sign (sampled on the triangulation, refined by bisection);
        /// samples where it is 0 are zeros too, unless <paramref name="signChangesOnly"/>.
        /// </summary>
        protected List<double> ZerosOf(Func<double, double> f, bool signChangesOnly = false)
        {
            // Samples are the triangulation positions plus each interval's midpoint, so n+1
            // positions give 2n+1 samples.
            MakeTriangulation();
            List<double> res = new List<double>();
            List<double> pars = new List<double>();
            for (int i = 0; i < triangulationParameters.Length; i++)
            {
                pars.Add(triangulationParameters[i]);
                if (i > 0) pars.Add((triangulationParameters[i] + triangulationParameters[i - 1]) / 2.0);
            }
            // Midpoints are appended after the position they follow, out of order, so the list
            // must be sorted before it is scanned.
            pars.Sort();
            double prevT = pars[0], prevF = f(prevT);
            if (prevF == 0.0 && !signChangesOnly) res.Add(prevT);
            for (int i = 1; i < pars.Count; i++)
            {
                double t = pars[i], ft = f(t);
                // A zero sample is skipped without updating prevF, so the bracket runs from the
                // last nonzero sample across it to the next one.
                if (ft == 0.0 && signChangesOnly) continue; // the next sample of the other sign brackets it
                if (ft == 0.0)
                {
                    res.Add(t);
                }
                else if (prevF != 0.0 && Math.Sign(ft) != Math.Sign(prevF))
                {
                    double a = prevT, b = t, fa = prevF;
                    // Sixty halvings shrink the bracket by 2^-60, below the resolution of a double
                    // in [0,1].
                    for (int k = 0; k < 60; k++)
                    {
                        double m = (a + b) / 2.0, fm = f(m);
                        if (fm == 0.0)
                        {
                            a = b = m;
                            break;
                        }
                        if (Math.Sign(fm) == Math.Sign(fa))
                        {
                            a = m;
                            fa = fm;
                        }
                        else b = m;
                    }
                    res.Add((a + b) / 2.0);
                }
                prevT = t;
                prevF = ft;
            }
            return res;
        }
        /// <summary>
        /// Offsets each sample by Dist along the left normal of its direction, so a positive Dist
        /// lies to the left in the running direction; samples with a zero direction are left out.
        /// </summary>
        public virtual ICurve2D Parallel(double Dist, bool approxSpline, double precision, double roundAngle)
        {
            MakeTriangulation();
            List<GeoPoint2D> pts = new List<GeoPoint2D>();
            List<double> pars = new List<double>();
            for (int i = 0; i < triangulationParameters.Length; i++)
            {
                double t = triangulationParameters[i];
                GeoVector2D d = DirectionAt(t);
                if (d.IsNullVector()) continue;
                pts.Add(PointAt(t) + Dist * d.Normalized.ToLeft());
                pars.Add(t);
            }
            // Fewer than two usable samples give no curve; with more than three a cubic BSpline
            // through the points at their positions is made when asked.
            if (pts.Count < 2) return null;
            if (approxSpline && pts.Count > 3) return new BSpline2D(pts.ToArray(), pars.ToArray(), 3);
            return Polyline2D.MakePolyline2D(pts.ToArray());
        }
        public virtual IGeoObject MakeGeoObject(Plane p)
        {
            MakeTriangulation();
            // Each sample is mapped from the plane's 2D coordinates to 3D to give a polyline of
            // the same points.
            GeoPoint[] pts = new GeoPoint[triangulationPoints.Length];
            for (int i = 0; i < pts.Length; i++) pts[i] = p.ToGlobal(triangulationPoints[i]);
            Polyline res = Polyline.Construct();
            res.SetPoints(pts, false);
            return res;
        }
        public virtual bool TryPointDeriv2At(double position, out GeoPoint2D point, out GeoVector2D deriv, out GeoVector2D deriv2)
        {
            // Approximates the second derivative by a central difference of DirectionAt at
            // position ± h; the result is true only when the point and first derivative are both
            // valid.
            const double h = 1e-6;
            point = PointAt(position);
            deriv = DirectionAt(position);
            double a = position - h, b = position + h;
            deriv2 = (DirectionAt(b) - DirectionAt(a)) / (b - a);
            return point.IsValid && deriv.IsValid;
        }
    }
}
