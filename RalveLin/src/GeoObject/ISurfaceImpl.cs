/*
 * Gives the default behaviour shared by surface classes. A subclass supplies PointAt, the two
 * partial derivatives, fixed-parameter curves, cloning, transformation and orientation reversal,
 * and the remaining members are derived from those by numeric search. PositionOf,
 * GetLineIntersection and the curve intersection sample a grid or the curve for seeds and refine
 * them with Newton steps built on DerivationAt, while GetTangentCurves contours the sign of
 * normal·direction over a grid. The area stored by SetBounds limits these searches; the natural
 * bounds are the fallback, cut to 0..1 where they are infinite. Surface–surface intersections are
 * handed to Surfaces.Intersect.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using RalveLin.UserInterface;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Common base of the surfaces: holds the used parameter area and gives the members that
    /// follow from PointAt, UDirection and VDirection.
    /// </summary>
    [Serializable]
    public abstract class ISurfaceImpl : ISurface
    {
        /// <summary>
        /// The part of the parameter space in use (set by SetBounds).
        /// </summary>
        public BoundingRect usedArea;

        /// <summary>
        /// Neither the serialization constructor nor GetObjectData handles any data at this level.
        /// </summary>
        protected ISurfaceImpl() { }
        protected ISurfaceImpl(SerializationInfo info, StreamingContext context) { }
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context) { }

        public abstract GeoPoint PointAt(GeoPoint2D uv);
        /// <summary>
        /// Foot point by sampling the used (or natural) parameter area and Gauss-Newton refinement.
        /// </summary>
        public virtual GeoPoint2D PositionOf(GeoPoint p)
        {
            // The search range is the used area when it is a finite, valid, non-empty rectangle,
            // else the natural bounds. An infinite direction is replaced by 0..1, so on an
            // unbounded surface without bounds the seed comes from that unit square and the Newton
            // steps must reach the point from there.
            double umin, umax, vmin, vmax;
            if (!usedArea.IsEmpty() && !usedArea.IsInfinite && !usedArea.IsInvalid())
            {
                umin = usedArea.Left; umax = usedArea.Right; vmin = usedArea.Bottom; vmax = usedArea.Top;
            }
            else
            {
                GetNaturalBounds(out umin, out umax, out vmin, out vmax);
                if (double.IsInfinity(umin) || double.IsInfinity(umax)) { umin = 0.0; umax = 1.0; }
                if (double.IsInfinity(vmin) || double.IsInfinity(vmax)) { vmin = 0.0; vmax = 1.0; }
            }
            // 9×9 = 81 samples, corners included; with umin=0 and umax=2 the u values are 0, 0.25,
            // …, 2. The nearest sample starts the refinement.
            const int n = 8;
            GeoPoint2D best = new GeoPoint2D(umin, vmin);
            double bestDist = double.MaxValue;
            for (int i = 0; i <= n; ++i)
            {
                for (int j = 0; j <= n; ++j)
                {
                    GeoPoint2D uv = new GeoPoint2D(umin + i * (umax - umin) / n, vmin + j * (vmax - vmin) / n);
                    double d = PointAt(uv) | p;
                    if (d < bestDist) { bestDist = d; best = uv; }
                }
            }
            // Gauss-Newton on |S(u,v)−p|²: the 2×2 normal equations [du·du du·dv; du·dv
            // dv·dv]·(su,sv) = (r·du, r·dv) are solved by Cramer's rule. A near-zero determinant
            // (parallel or vanishing derivatives, as at a pole) stops the loop; otherwise it ends
            // after 32 steps or once the step drops below 1e-14 relative to 1+|u|+|v|. The result
            // is not clamped to the search area and is a local minimum only.
            for (int k = 0; k < 32; ++k)
            {
                DerivationAt(best, out GeoPoint loc, out GeoVector du, out GeoVector dv);
                GeoVector r = p - loc;
                double a11 = du * du, a12 = du * dv, a22 = dv * dv, b1 = r * du, b2 = r * dv;
                double det = a11 * a22 - a12 * a12;
                if (Math.Abs(det) < 1e-300) break;
                double su = (b1 * a22 - b2 * a12) / det, sv = (a11 * b2 - a12 * b1) / det;
                best = new GeoPoint2D(best.x + su, best.y + sv);
                if (Math.Abs(su) + Math.Abs(sv) < 1e-14 * (1.0 + Math.Abs(best.x) + Math.Abs(best.y))) break;
            }
            return best;
        }
        public abstract GeoVector UDirection(GeoPoint2D uv);
        public abstract GeoVector VDirection(GeoPoint2D uv);
        public virtual GeoVector GetNormal(GeoPoint2D uv)
        {
            // Cross product of the derivatives, not normalized; its length is zero where the
            // surface degenerates, which GetTangentCurves guards against.
            return UDirection(uv) ^ VDirection(uv);
        }
        /// <summary>
        /// Evaluates the three members separately; PositionOf and NewtonSurfaceCurve call it once
        /// per iteration, so an override that computes all three together speeds them up.
        /// </summary>
        public virtual void DerivationAt(GeoPoint2D uv, out GeoPoint location, out GeoVector du, out GeoVector dv)
        {
            location = PointAt(uv);
            du = UDirection(uv);
            dv = VDirection(uv);
        }
        public abstract ICurve FixedU(double u, double vmin, double vmax);
        public abstract ICurve FixedV(double v, double umin, double umax);
        public virtual ICurve Make3dCurve(ICurve2D curve2d)
        {
            if (curve2d == null) return null;
            // a line of constant u or v is the surface's own curve there (a line or circle on a cylinder or cone)
            if ((this is CylindricalSurface || this is ConicalSurface) && curve2d is Curve2D.Line2D line)
            {
                // Exact equality only: a 2D line that is not exactly axis-parallel falls through
                // to a SurfaceCurve. The line's range is passed in its own order, so a line
                // running downward gives vmin > vmax.
                if (line.StartPoint.x == line.EndPoint.x) return FixedU(line.StartPoint.x, line.StartPoint.y, line.EndPoint.y);
                if (line.StartPoint.y == line.EndPoint.y) return FixedV(line.StartPoint.y, line.StartPoint.x, line.EndPoint.x);
            }
            return new SurfaceCurve(this, curve2d);
        }
        /// <summary>
        /// The 2D curve of a curve on this surface: the (u,v) of its points, kept in the used area.
        /// </summary>
        public virtual ICurve2D GetProjectedCurve(ICurve curve, double precision)
        {
            return new ProjectedCurve(curve, this, true, usedArea, precision);
        }
        public abstract ISurface Clone();
        public abstract void CopyData(ISurface copyFrom);
        public abstract void Modify(ModOp m);
        public virtual ISurface GetModified(ModOp m)
        {
            // Clone first so this surface stays unchanged.
            ISurface res = Clone();
            res.Modify(m);
            return res;
        }
        public abstract ModOp2D ReverseOrientation();
        public virtual ISurface GetOffsetSurface(double offset)
        {
            return new OffsetSurface(this, offset);
        }
        public virtual ISurface GetCanonicalForm(double precision, BoundingRect? bounds = null)
        {
            return null; // no simpler form known
        }
        public virtual bool SameGeometry(BoundingRect thisBounds, ISurface other, BoundingRect otherBounds, double precision, out ModOp2D firstToSecond)
        {
            // Only the identical object is recognized here; on false, firstToSecond holds just the
            // default value.
            if (ReferenceEquals(other, this))
            {
                firstToSecond = ModOp2D.Identity;
                return true;
            }
            firstToSecond = default;
            return false;
        }
        public virtual double GetDistance(GeoPoint p)
        {
            // Distance to the foot point that PositionOf returns; where that search ends in a
            // local minimum, this is the distance to that foot, not necessarily the smallest one.
            return p | PointAt(PositionOf(p));
        }
        public virtual GeoPoint2D[] PerpendicularFoot(GeoPoint fromHere)
        {
            // Exactly one foot point, the one PositionOf finds.
            return new GeoPoint2D[] { PositionOf(fromHere) };
        }
        /// <summary>
        /// The parameter area searched by the numeric methods: the used area, else the natural bounds (0..1 where infinite).
        /// </summary>
        private void SearchArea(out double umin, out double umax, out double vmin, out double vmax)
        {
            // Unlike the range choice in PositionOf, a rectangle whose width and height are both
            // zero is also passed over here.
            if (!usedArea.IsEmpty() && !usedArea.IsInfinite && !usedArea.IsInvalid() && usedArea.Width + usedArea.Height > 0.0) // none set: a zero rect
            {
                umin = usedArea.Left; umax = usedArea.Right; vmin = usedArea.Bottom; vmax = usedArea.Top;
                return;
            }
            GetNaturalBounds(out umin, out umax, out vmin, out vmax);
            if (double.IsInfinity(umin) || double.IsInfinity(umax)) { umin = 0.0; umax = 1.0; }
            if (double.IsInfinity(vmin) || double.IsInfinity(vmax)) { vmin = 0.0; vmax = 1.0; }
        }
        /// <summary>
        /// Newton iteration for S(u,v) = C(t) where C is a curve given by point and derivative functions.
        /// </summary>
        private bool NewtonSurfaceCurve(Func<double, GeoPoint> curvePoint, Func<double, GeoVector> curveDirection, ref GeoPoint2D uv, ref double t)
        {
            // Each step linearizes S(uv+(a,b)) ≈ loc + du·a + dv·b and C(t+c) ≈ C(t) + C'(t)·c and
            // sets them equal. The three unknowns come from triple products: a = f·(dv×dc)/det, b
            // = du·(f×dc)/det, c = du·(dv×f)/det. Success needs the gap to fall below
            // Precision.eps·1e-3 within 32 steps; a zero determinant, meaning the curve tangent
            // lies in the tangent plane, gives false.
            for (int k = 0; k < 32; ++k)
            {
                DerivationAt(uv, out GeoPoint loc, out GeoVector du, out GeoVector dv);
                GeoVector f = curvePoint(t) - loc;
                if (f.Length < Precision.eps * 1e-3) return true;
                GeoVector dc = -curveDirection(t);
                // solve du·a + dv·b + dc·c = f (Cramer's rule)
                double det = du * (dv ^ dc);
                if (Math.Abs(det) < 1e-300) return false;
                uv = new GeoPoint2D(uv.x + f * (dv ^ dc) / det, uv.y + du * (f ^ dc) / det);
                t += du * (dv ^ f) / det;
            }
            return false;
        }
        public virtual GeoPoint2D[] GetLineIntersection(GeoPoint startPoint, GeoVector direction)
        {
            SearchArea(out double umin, out double umax, out double vmin, out double vmax);
            List<GeoPoint2D> res = new List<GeoPoint2D>();
            const int n = 8;
            double dd = direction * direction;
            // A zero direction has no line to follow, and the projection below would divide by
            // zero.
            if (dd == 0.0) return res.ToArray();
            for (int i = 0; i <= n; ++i)
            {
                for (int j = 0; j <= n; ++j)
                {
                    GeoPoint2D uv = new GeoPoint2D(umin + i * (umax - umin) / n, vmin + j * (vmax - vmin) / n);
                    GeoPoint s = PointAt(uv);
                    // The seed t is the projection of the sample point onto the line, so Newton
                    // starts from the sample and its foot on the line.
                    double t = ((s - startPoint) * direction) / dd;
                    if (!NewtonSurfaceCurve(x => startPoint + x * direction, x => direction, ref uv, ref t)) continue;
                    // The line is unbounded: t is not checked, and only uv must lie in the search
                    // area, with 1e-9 slack.
                    if (uv.x < umin - 1e-9 || uv.x > umax + 1e-9 || uv.y < vmin - 1e-9 || uv.y > vmax + 1e-9) continue;
                    GeoPoint p = PointAt(uv);
                    bool known = false;
                    // Several seeds converge to the same hit; points closer than Precision.eps in
                    // 3D count once, keeping the first uv found.
                    foreach (GeoPoint2D q in res) if ((PointAt(q) | p) < Precision.eps) known = true;
                    if (!known) res.Add(uv);
                }
            }
            return res.ToArray();
        }
        /// <summary>
        /// The intersection curves with <paramref name="other"/> within the bounds; <paramref name="seeds"/> are known points of the intersection.
        /// </summary>
        public virtual IDualSurfaceCurve[] GetDualSurfaceCurves(BoundingRect thisBounds, ISurface other, BoundingRect otherBounds, List<GeoPoint> seeds, List<Tuple<double, double, double, double>> extremePositions)
        {
            // Seeds and extremePositions are passed on as given, with Precision.eps as the
            // tolerance.
            return Surfaces.Intersect(this, thisBounds, other, otherBounds, seeds, extremePositions, Precision.eps);
        }
        /// <summary>
        /// The intersection curves with the (unbounded) plane within the given parameter area of this surface; Surface1 is this surface.
        /// </summary>
        public virtual IDualSurfaceCurve[] GetPlaneIntersection(PlaneSurface pl, double umin, double umax, double vmin, double vmax, double precision)
        {
            // The plane gets an empty rectangle and no seeds; this surface is limited by the given
            // range.
            return Surfaces.Intersect(this, new BoundingRect(umin, vmin, umax, vmax), pl, BoundingRect.EmptyBoundingRect, null, null, precision);
        }
        public virtual void Intersect(ICurve curve, BoundingRect uvExtent, out GeoPoint[] ips, out GeoPoint2D[] uvOnFaces, out double[] uOnCurve3Ds)
        {
            // seeds at points of the curve, refined by Newton; only hits inside uvExtent (if given) and on the curve count
            List<GeoPoint> p3 = new List<GeoPoint>();
            List<GeoPoint2D> p2 = new List<GeoPoint2D>();
            List<double> pc = new List<double>();
            // 33 seeds at t = 0, 1/32, …, 1 over the curve's 0..1 parameter range, each starting
            // from PositionOf of its curve point.
            const int n = 32;
            for (int i = 0; i <= n; ++i)
            {
                double t = (double)i / n;
                GeoPoint2D uv = PositionOf(curve.PointAt(t));
                if (!NewtonSurfaceCurve(curve.PointAt, curve.DirectionAt, ref uv, ref t)) continue;
                // Newton may wander past the curve's ends; the 1e-9 slack keeps hits that land on
                // the end points.
                if (t < -1e-9 || t > 1 + 1e-9) continue;
                if (!uvExtent.IsEmpty() && !uvExtent.ContainsEps(uv, 1e-9)) continue;
                GeoPoint p = curve.PointAt(t);
                bool known = false;
                // Duplicates from neighbouring seeds are dropped by 3D distance; the three result
                // arrays stay parallel, with index k describing one hit.
                foreach (GeoPoint q in p3) if ((q | p) < Precision.eps) known = true;
                if (known) continue;
                p3.Add(p);
                p2.Add(uv);
                pc.Add(t);
            }
            ips = p3.ToArray();
            uvOnFaces = p2.ToArray();
            uOnCurve3Ds = pc.ToArray();
        }
        /// <summary>
        /// The intersection curves with <paramref name="other"/> within the bounds.
        /// </summary>
        public virtual ICurve[] Intersect(BoundingRect thisBounds, ISurface other, BoundingRect otherBounds)
        {
            IDualSurfaceCurve[] dual = Surfaces.Intersect(this, thisBounds, other, otherBounds, null, null, Precision.eps);
            ICurve[] res = new ICurve[dual.Length];
            // Only the 3D curves are kept; the parameter curves on both surfaces are dropped.
            for (int i = 0; i < dual.Length; ++i) res[i] = dual[i].Curve3D;
            return res;
        }
        /// <summary>
        /// The curves in (u,v) where the surface runs parallel to <paramref name="direction"/> (normal·direction = 0, the silhouette):
        /// the zero crossings on the edges of a 32×32 grid (found by bisection), joined cell by cell into polylines.
        /// </summary>
        public virtual ICurve2D[] GetTangentCurves(GeoVector direction, double umin, double umax, double vmin, double vmax)
        {
            const int n = 32;
            GeoVector d = direction.Normalized;
            // f is the cosine between the unit normal and the direction: zero on the silhouette
            // and of opposite sign on either side; a degenerate normal counts as 0.
            Func<double, double, double> f = (u, v) =>
            {
                GeoVector nn = GetNormal(new GeoPoint2D(u, v));
                double l = nn.Length;
                return l == 0.0 ? 0.0 : (nn * d) / l;
            };
            double du = (umax - umin) / n, dv = (vmax - vmin) / n;
            double[,] val = new double[n + 1, n + 1];
            // f at the 33×33 grid vertices; with umin=0 and umax=1 the step du is 1/32.
            for (int i = 0; i <= n; ++i) for (int j = 0; j <= n; ++j) val[i, j] = f(umin + i * du, vmin + j * dv);
            // the crossing on an edge; keys: 2·(i·(n+1)+j) for the edge in u from (i,j), +1 for the edge in v
            Dictionary<int, GeoPoint2D> crossing = new Dictionary<int, GeoPoint2D>();
            GeoPoint2D? Crossing(int i, int j, bool alongU)
            {
                // Each grid vertex (i,j) owns the edge to (i+1,j) and the edge to (i,j+1). For n =
                // 32, vertex (1,2) has index 1·33+2 = 35, so its keys are 70 and 71.
                int key = 2 * (i * (n + 1) + j) + (alongU ? 0 : 1);
                if (crossing.TryGetValue(key, out GeoPoint2D known)) return known;
                int i2 = alongU ? i + 1 : i, j2 = alongU ? j : j + 1;
                double f0 = val[i, j], f1 = val[i2, j2];
                // No sign change means no crossing. A value of exactly 0 counts as non-negative,
                // so an edge running from 0 to a positive value has none.
                if ((f0 < 0) == (f1 < 0)) return null;
                double lo = 0.0, hi = 1.0;
                // 40 bisection steps narrow the crossing to 2^-40 of the edge length. The point is
                // cached, so the neighbouring cell gets the very same point.
                for (int k = 0; k < 40; ++k)
                {
                    double m = (lo + hi) / 2;
                    double fm = f(umin + (i + (i2 - i) * m) * du, vmin + (j + (j2 - j) * m) * dv);
                    if ((fm < 0) == (f0 < 0)) lo = m; else hi = m;
                }
                double t = (lo + hi) / 2;
                GeoPoint2D res = new GeoPoint2D(umin + (i + (i2 - i) * t) * du, vmin + (j + (j2 - j) * t) * dv);
                crossing[key] = res;
                return res;
            }
            // segments between edge keys inside each cell
            Dictionary<int, List<int>> links = new Dictionary<int, List<int>>();
            void Link(int a, int b)
            {
                if (!links.TryGetValue(a, out List<int> la)) links[a] = la = new List<int>();
                if (!links.TryGetValue(b, out List<int> lb)) links[b] = lb = new List<int>();
                la.Add(b);
                lb.Add(a);
            }
            for (int i = 0; i < n; ++i)
            {
                for (int j = 0; j < n; ++j)
                {
                    // The four sides of cell (i,j) in the order bottom (u-edge at j), right
                    // (v-edge at i+1), top (u-edge at j+1), left (v-edge at i); keys and points
                    // line up by index.
                    int[] keys = { 2 * (i * (n + 1) + j), 2 * ((i + 1) * (n + 1) + j) + 1, 2 * (i * (n + 1) + j + 1), 2 * (i * (n + 1) + j) + 1 };
                    GeoPoint2D?[] pts = { Crossing(i, j, true), Crossing(i + 1, j, false), Crossing(i, j + 1, true), Crossing(i, j, false) };
                    List<int> found = new List<int>();
                    for (int e = 0; e < 4; ++e) if (pts[e].HasValue) found.Add(keys[e]);
                    // The sign flips an even number of times around a cell, so it has 0, 2 or 4
                    // crossings. Two are joined; with four, the first two and the last two in side
                    // order form separate segments.
                    if (found.Count >= 2) Link(found[0], found[1]);
                    if (found.Count == 4) Link(found[2], found[3]);
                }
            }
            List<ICurve2D> res2 = new List<ICurve2D>();
            HashSet<int> used = new HashSet<int>();
            // open chains start at keys with one link, closed ones anywhere
            foreach (bool openPass in new[] { true, false })
            {
                foreach (int startKey in new List<int>(links.Keys))
                {
                    // Open chains are taken first, from their ends (keys with a single link, such
                    // as crossings on the grid border), so they are never entered in the middle;
                    // the second pass then walks what is left, the closed loops.
                    if (used.Contains(startKey) || (openPass && links[startKey].Count != 1)) continue;
                    List<GeoPoint2D> chain = new List<GeoPoint2D>();
                    int cur = startKey, prev = -1;
                    while (cur >= 0 && !used.Contains(cur))
                    {
                        used.Add(cur);
                        chain.Add(crossing[cur]);
                        int next = -1;
                        // Walk on to a linked key that is neither the one just come from nor
                        // already used; the walk ends where none is left.
                        foreach (int k in links[cur]) if (k != prev && !used.Contains(k)) { next = k; break; }
                        // A closed loop gets its start point appended again so the polyline
                        // closes; the length check keeps a two-point back-and-forth from being
                        // closed.
                        if (next < 0 && !openPass && links[cur].Contains(startKey) && chain.Count > 2) chain.Add(crossing[startKey]);
                        prev = cur;
                        cur = next;
                    }
                    // A single isolated crossing gives no curve.
                    if (chain.Count >= 2) res2.Add(new Polyline2D(chain.ToArray()));
                }
            }
            return res2.ToArray();
        }
        public virtual void GetSafeParameterSteps(double umin, double umax, double vmin, double vmax, out double[] intu, out double[] intv)
        {
            // No interior steps, only the bounds themselves.
            intu = new double[] { umin, umax };
            intv = new double[] { vmin, vmax };
        }
        public virtual void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax)
        {
            // Unbounded in both directions; PositionOf and SearchArea replace infinite ranges by
            // 0..1.
            umin = vmin = double.NegativeInfinity;
            umax = vmax = double.PositiveInfinity;
        }
        public virtual void SetBounds(BoundingRect boundingRect)
        {
            // The stored range is later read by PositionOf, GetProjectedCurve and the numeric
            // searches.
            usedArea = boundingRect;
        }
        public virtual double[] GetUSingularities()
        {
            return new double[0];
        }
        public virtual double[] GetVSingularities()
        {
            return new double[0];
        }
        /// <summary>
        /// No periodicity by default; the zero periods have meaning only together with these flags.
        /// </summary>
        public virtual bool IsUPeriodic => false;
        public virtual bool IsVPeriodic => false;
        public virtual double UPeriod => 0.0;
        public virtual double VPeriod => 0.0;
        public virtual IPropertyEntry GetPropertyEntry(IFrame frame)
        {
            return null;
        }
    }
}
