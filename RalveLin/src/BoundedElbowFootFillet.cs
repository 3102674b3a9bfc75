/*
 * Builds a rolling-ball fillet of a given radius where the outer wall of a toroidal elbow meets a
 * flat flange face that contains the torus axis. It also recognizes such a fillet and removes or
 * resizes it. TryCreate checks the selected rim circles and calls Build. Build runs PrepareRim to
 * split the flange perimeter at the ball's flange contact rail, then AddBlend for each rim arc to
 * make the fillet patch and the shortened tube face, then rebuilds the flange and side walls from
 * the boundaries these steps left in shared fields. Every rebuilt face goes through AddFaces,
 * which chains Boundary curves into loops, and the new faces plus clones of all others are sewn
 * into a new shell. TryEdit reverses this: Describe and Contour find the fillet faces, Restore
 * rebuilds tube, walls and flange without it, and Build may then apply a new radius.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin;

// Bounded foot fillet between a primitive torus and the plane meeting it.
internal sealed class BoundedElbowFootFillet {
    /// <summary>
    /// Full turn in radians; angles around the rim center are compared modulo this.
    /// </summary>
    const double Tau = 2 * Math.PI;
    /// <summary>
    /// Largest distance at which two points count as the same when matching geometry and chaining
    /// curves, and the largest allowed gap between a computed boundary and its trace on a surface.
    /// </summary>
    const double JoinTolerance = 1e-6;
    /// <summary>
    /// One cross section of the fillet: the ball's arc from the tube contact p (v = 0) to the
    /// flange contact q (v = 1), stored as a rational quadratic Bézier with middle control point m
    /// and middle weight; center is the ball center.
    /// </summary>
    internal struct Section {
        internal GeoPoint center, p, m, q;
        internal double weight;
        /// <summary>
        /// Evaluates the rational quadratic relative to p with Bernstein weights (1-v)²,
        /// 2v(1-v)·weight and v²; at v = 0 the quotient is zero, giving p, and at v = 1 it is q -
        /// p, giving q.
        /// </summary>
        internal GeoPoint At(double v)
            => p + (2 * v * (1 - v) * weight * (m - p) + v * v * (q - p)) / ((1 - v) * (1 - v) + 2 * v * (1 - v) * weight + v * v);
    }
    /// <summary>
    /// flange is the planar face holding the rim, and ring is the closed hole loop of circular
    /// edges where it meets the tube faces.
    /// </summary>
    readonly GeoObject.Face flange;
    readonly Edge[] ring;
    /// <summary>
    /// origin is the torus center, foot the rim circle center, and x, y, up an orthonormal frame: x
    /// from origin to foot, up against the flange normal, y along the torus axis. bend, tube and
    /// radius are the major, minor and ball radii.
    /// </summary>
    readonly GeoPoint origin, foot;
    readonly GeoVector x, y, up;
    readonly double bend, tube, radius;

    /// <summary>
    /// Every failed geometric precondition becomes an InvalidOperationException, which TryCreate
    /// and TryEdit catch.
    /// </summary>
    static void Require(bool ok, string reason) {
        if (!ok) throw new InvalidOperationException(reason);
    }

    /// <summary>
    /// Fillets the whole hole loop that contains the selected rim circles; any rejection or caught
    /// exception gives false with result left null.
    /// </summary>
    internal static bool TryCreate(GeoObject.Shell source, Edge[] selected, double radius, out GeoObject.Shell result) {
        result = null;
        // Rejects zero, negative, NaN or infinite radii, an empty selection, and any edge that is
        // not a circle shared by a toroidal and a planar face.
        if (!(radius > Precision.eps) || !double.IsFinite(radius) || selected == null || selected.Length == 0
            || selected.Any(e => !(e?.Curve3D is Ellipse { IsCircle: true } && e.Faces.Any(f => f.Surface is ToroidalSurface) && e.Faces.Any(f => f.Surface is PlaneSurface)))) return false;
        try {
            // Single throws, and the throw is caught below, if the first edge borders more than
            // one plane.
            var flange = selected[0].Faces.Single(f => f.Surface is PlaneSurface);
            // The rim is the first flange hole loop containing every selected edge, so selecting
            // one arc fillets the entire loop.
            Edge[] ring = Enumerable.Range(0, flange.HoleCount).Select(flange.HoleEdges).FirstOrDefault(
                h => selected.All(e => h.Contains(e)));
            // A one-edge loop is refused; the constructor also needs the arcs to total a full turn
            // with each arc on its own tube face.
            if (ring == null || ring.Length < 2) return false;
            var operation = new BoundedElbowFootFillet(flange, ring, radius);
            result = operation.Build(source);
            // Build returns null when no flange wall clips the fillet, so that case reports false.
            return result != null;
        } catch (Exception ex) when (ex is not OutOfMemoryException and not OperationCanceledException) {
            // Setting the trace environment variable to "1" writes the exception to standard
            // error; out-of-memory and cancellation are not caught.
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1") Console.Error.WriteLine("[Clipped elbow foot] " + ex);
            return false;
        }
    }

    /// <summary>
    /// Angular interval [lo, hi] around the rim center where the side face wall cuts the fillet off
    /// before it reaches the flange.
    /// </summary>
    sealed class Span {
        internal GeoObject.Face wall;
        internal double lo, hi;
        /// <summary>
        /// Moves a by whole turns to the copy nearest the interval midpoint before comparing; with
        /// [6.0, 6.5], a = 0.1 becomes 0.1 + Tau ≈ 6.38 and is covered.
        /// </summary>
        internal bool Covers(double a) {
            double center = Near(a, (lo + hi) / 2);
            return center >= lo && center <= hi;
        }
    }

    /// <summary>
    /// One piece of a face boundary: a 3D curve, optionally the trimmed range [a, b] of an existing
    /// edge, and optionally an exact parameter curve on a blend surface. Local chooses how its 2D
    /// trace on a given surface is obtained.
    /// </summary>
    internal sealed class Boundary {
        /// <summary>
        /// stations is the number of cubic spans used when the trace has to be fitted from samples.
        /// </summary>
        internal Boundary(ICurve cv, int stations = 12) { this.cv = cv; this.stations = stations; }
        internal ICurve cv;
        internal Edge original;
        double a,b;
        readonly int stations;
        internal GeoObject.ISurface blend;
        internal Curve2D.ICurve2D blendPC;
        /// <summary>
        /// Copies the edge curve and trims it only when part of it is kept; the edge is kept so its
        /// stored parameter curve can be reused.
        /// </summary>
        internal static Boundary Original(Edge e, double a = 0, double b = 1) {
            ICurve c = e.Curve3D.Clone();
            if (a > 0 || b < 1) c.Trim(a, b);
            return new Boundary(c) { original = e, a = a, b = b };
        }
        /// <summary>
        /// Order of preference: the stored parameter curve when s is the blend surface, then the
        /// edge's own curve on face (reversed to the face's sense and trimmed), then a plane
        /// projection, and last a cubic fit through PositionOf samples.
        /// </summary>
        internal ICurve2D Local(ISurface s, GeoObject.Face face) {
            if (s == blend) return blendPC.Clone();
            if (original != null) {
                ICurve2D pc = original.Curve2D(face).Clone();
                if (!original.Forward(face)) pc.Reverse();
                return a == 0 && b == 1 ? pc : pc.Trim(a, b);
            }
            if (s is PlaneSurface) return s.GetProjectedCurve(cv, 0);
            BoundingRect bounds = face.Domain;
            // Each sample is shifted by whole periods into the face domain, so a trace on a
            // periodic surface does not jump across its seam.
            GeoPoint2D project(double t) {
                GeoPoint2D p = s.PositionOf(cv.PointAt(t));
                SurfaceHelper.AdjustPeriodic(s, bounds, ref p);
                return p;
            }
            // Lines are traced from their two projected endpoints only; other curves are fitted
            // with stations spans.
            return cv is Line ? new Line2D(project(0), project(1)) :
                BoundedElbowFootFillet.PCurve(project, stations);
        }
    }

    /// <summary>
    /// A 3D curve paired with its parameter curve on the face being built; Reverse keeps both
    /// running the same way.
    /// </summary>
    sealed class Segment {
        internal ICurve cv;
        internal ICurve2D pc;
        internal void Reverse() {
            cv.Reverse();
            pc.Reverse();
        }
    }

    /// <summary>
    /// An existing fillet face found by Describe, with the tube face across tubeRail, the flange
    /// cap, the rim center and the ball radius.
    /// </summary>
    sealed class Band {
        internal GeoObject.Face face, tubeFace, cap;
        internal Edge tubeRail;
        internal GeoPoint center;
        internal double radius;
    }

    /// <summary>
    /// Fillet surface over the angles start to start + sweep, mapped to u in [0, 1]; v runs along
    /// each section from tube to flange.
    /// </summary>
    GeoObject.NurbsSurface Surface(double start, double sweep, int n)
        => MakeSurface(t => Meridian(start + t * sweep), n);

    /// <summary>
    /// Clipping spans filled by PrepareRim and read by AddBlend to decide where the fillet ends on
    /// a wall.
    /// </summary>
    readonly List<Span> clipped = [];
    /// <summary>
    /// Bare instance for SingleRegion and Restore, which use only AddFaces and the shared lists.
    /// </summary>
    BoundedElbowFootFillet() {
    }
    /// <summary>
    /// Reads the frame from the first rim arc and its torus, then checks the layout the
    /// construction relies on.
    /// </summary>
    BoundedElbowFootFillet(GeoObject.Face flange, Edge[] ring, double radius) {
        this.flange = flange; this.ring = ring; this.radius = radius;
        var torus = (ToroidalSurface)ring[0].OtherFace(flange).Surface;
        foot = ((Ellipse) ring[0].Curve3D).Center; origin = torus.Location; bend = torus.MajorRadius; tube = torus.MinorRadius;
        var plane = (PlaneSurface)flange.Surface;
        // up points against the flange normal, so the ball center at -radius·up lies on the
        // flange's normal side.
        up = -plane.Normal.Normalized; x = (foot - origin).Normalized; y = up ^ x;
        // Requires the flange plane to contain the torus axis and the rim to be the tube section
        // there. bend - tube - radius > radius keeps r in Meridian above radius, so its square
        // root stays real; e.g. bend 50, tube 10, radius 5 gives r ≥ 35 > 5.
        Require(Math.Abs((foot | origin) - bend) < JoinTolerance && Math.Abs(up * x) < 1e-8 && Math.Abs(y * torus.Axis.Normalized) > 0.99999999
            && bend - tube - radius > radius, "Unsupported bend geometry");
        foreach (var edge in ring) {
            var wall = edge.OtherFace(flange);
            // Each rim arc must be a circle of radius tube about the foot, and its other face a
            // torus matching the first.
            Require(edge.Curve3D is Ellipse { IsCircle: true } e && (e.Center | foot) < JoinTolerance && Math.Abs(e.MajorRadius - tube) < JoinTolerance
                && wall?.Surface is ToroidalSurface t && (t.Location | origin) < JoinTolerance && Math.Abs(t.MinorRadius - tube) < JoinTolerance
                && Math.Abs(t.MajorRadius - bend) < JoinTolerance, "Inconsistent tube rim");
            // The tube face normal at the arc midpoint must point away from the foot, so the
            // fillet sits on the outside of the pipe.
            GeoPoint side = edge.Curve3D.PointAt(0.5);
            Require(wall.Surface.GetNormal(wall.Surface.PositionOf(side)).Normalized * (side - foot).Normalized > 0.99999, "Not an external tube wall");
        }
        // The arc sweeps must total one turn, and no two arcs may share a tube face.
        Require(Math.Abs(ring.Sum(e => Math.Abs(((Ellipse) e.Curve3D).SweepParameter)) - Tau) < 1e-7
            && ring.Select(e => e.OtherFace(flange)).Distinct().Count() == ring.Length, "Incomplete tube rim");
    }
    /// <summary>
    /// Section at a polar angle around the foot: the ball center lies radius off the flange and
    /// tube + radius from the tube's center circle.
    /// </summary>
    Section Meridian(double angle) {
        // r is the ball center's distance from the torus axis, e.g. bend + tube + radius at angle
        // 0; its in-plane part along x is distance = sqrt(r² - radius²), since the center is
        // radius off the plane.
        double c = Math.Cos(angle), s = Math.Sin(angle), r = bend + (tube + radius) * c;
        double distance = Math.Sqrt(r * r - radius * radius);
        GeoPoint center = origin + distance * x + (tube + radius) * s * y - radius * up;
        // radial is the unit vector from the ball center toward the tube's center circle, so p
        // lies on the tube; q = center + radius·up lies on the flange.
        GeoVector radial = -(c / r) * (distance * x - radius * up) - s * y;
        double dot = radial * up;
        // m is where the arc tangents at p and q meet, radius/(1 + cos θ) along radial + up, and
        // weight = cos(θ/2) with cos θ = dot; together they make the quadratic an exact circular
        // arc.
        return new Section { center = center, p = center + radius * radial, q = center + radius * up,
            m = center + (radius / (1 + dot)) * (radial + up), weight = Math.Sqrt((1 + dot) / 2) };
    }

    /// <summary>
    /// Signed function whose zero set in the flange plane is the ball's flange contact rail: an
    /// in-plane point is lifted radius off the plane, and its distance to the tube minus tube +
    /// radius is returned, negative on the tube side. Points behind the torus axis (d ≤ 0) get
    /// their distance from the foot.
    /// </summary>
    double RailDistance(GeoPoint p) {
        double d = (p - origin) * x, h = (p - foot) * y;
        if (d <= 0) return (p - foot).Length;
        double r = Math.Sqrt(d * d + radius * radius) - bend;
        return Math.Sqrt(r * r + h * h) - tube - radius;
    }
    /// <summary>
    /// Adds the whole number of turns that brings a closest to reference; e.g. Near(0.1, 6.2)
    /// returns 0.1 + Tau.
    /// </summary>
    static double Near(double a, double reference) => a + Tau * Math.Round((reference - a) / Tau);
    /// <summary>
    /// Polar angle of p around the foot in the x, y plane, as given by Atan2.
    /// </summary>
    double Angle(GeoPoint p) => Math.Atan2((p - foot) * y, (p - foot) * x);
    (double angle, double v) Inverse(GeoPoint p) {
        double angle = Angle(p), v = 0.75;
        for (int i = 0; i < 24; i++) {
            Section s = Meridian(angle); GeoPoint q = s.At(v); GeoVector res = p - q;
            double a = res * x, b = res * y; if (a * a + b * b < 1e-20) break;
            // Partial derivatives come from central differences with step 1e-5; only x and y
            // components enter the 2x2 system, solved by Cramer's rule.
            GeoVector ta = (Meridian(angle + 1e-5).At(v) - Meridian(angle - 1e-5).At(v)) / 2e-5;
            GeoVector tv = (s.At(v + 1e-5) - s.At(v - 1e-5)) / 2e-5;
            double a1 = ta * x, a2 = ta * y, b1 = tv * x, b2 = tv * y, j = a1 * b2 - a2 * b1;
            Require(Math.Abs(j) > 1e-12, "Degenerate projected meridian");
            angle += (a * b2 - b * b1) / j; v += (a1 * b - a2 * a) / j;
        }
        GeoVector check = Meridian(angle).At(v) - p;
        // After at most 24 steps the in-plane residual must be under 1e-7 and v inside [0, 1]
        // within 1e-8; v is then clamped.
        Require(Math.Abs(check * x) + Math.Abs(check * y) < 1e-7 && v >= -1e-8 && v <= 1 + 1e-8, "Outline outside fillet section");
        return (angle, Math.Clamp(v, 0, 1));
    }

    /// <summary>
    /// Bisection on [a, b]: an endpoint with |fn| below 1e-11 is returned as is, otherwise the end
    /// signs must differ, and 48 halvings shrink the interval by a factor of 2^48.
    /// </summary>
    static double Zero(Func<double, double> fn, double a, double b) {
        double fa = fn(a), fb = fn(b);
        if (Math.Abs(fa) < 1e-11) return a;
        if (Math.Abs(fb) < 1e-11) return b;
        Require(fa < 0 != fb < 0, "Unbracketed contact");
        for (int i = 0; i < 48; i++) {
            double m = (a + b) / 2;
            if (fn(m) < 0 == fa < 0) a = m; else b = m;
        }
        return (a + b) / 2;
    }

    /// <summary>
    /// Splits every flange perimeter edge where it crosses the contact rail. Parts outside the rail
    /// stay in underside; parts inside make the adjacent side face a clipping wall and record its
    /// angular span.
    /// </summary>
    void PrepareRim() {
        foreach (Edge edge in flange.OutlineEdges) {
            ICurve cv = edge.Curve3D;
            Require(cv is Line || cv is Ellipse, "Unsupported perimeter");
            // Clip the polygonal flange perimeter at the tube rail.
            List<double> breaks = [0, 1];
            // 96 equal steps detect sign changes of RailDistance, each refined by Zero; roots
            // within 1e-10 of an end are dropped because the ends are already breaks.
            double previous = RailDistance(cv.StartPoint);
            for (int i = 1; i <= 96; i++) {
                double t = i / 96.0, d = RailDistance(cv.PointAt(t));
                if (d < 0 != previous < 0) {
                    double root = Zero(u => RailDistance(cv.PointAt(u)), (i - 1) / 96.0, t);
                    if (root > 1e-10 && root < 1 - 1e-10) breaks.Add(root);
                }
                previous = d;
            }
            breaks.Sort();
            List<Boundary> wall = null;
            for (int i = 1; i < breaks.Count; i++) {
                double a = breaks[i - 1], b = breaks[i];
                if (b - a < 1e-10) continue;
                // A piece whose midpoint is on or outside the rail stays part of the flange
                // outline.
                if (RailDistance(cv.PointAt((a + b) / 2)) >= 0) { underside.Add(Boundary.Original(edge, a, b)); continue; }
                GeoObject.Face w = edge.OtherFace(flange);
                // A clipping wall must stand square to the flange, either a plane containing up or
                // a true cylinder along up, which is what Stop measures against.
                Require(w != null && (w.Surface is PlaneSurface planar && Math.Abs(planar.Normal.Normalized * up) < 1e-8
                    || w.Surface is CylindricalSurface cylinder && cylinder.IsRealCylinder && Math.Abs(cylinder.Axis.Normalized * up) > 0.99999999), "Inclined or unsupported flange wall");
                // The wall's other edges are copied once, on the first clipped piece of this edge.
                if (wall == null) {
                    wall = [.. w.OutlineEdges.Where(e => e != edge).Select(e => Boundary.Original(e))];
                    walls.Add(w, wall);
                }
                // The piece's end angles are found over the fillet; the second is shifted to
                // within half a turn of the first, and the span is stored low to high.
                var ta = Inverse(cv.PointAt(a)); var tb = Inverse(cv.PointAt(b));
                double v = Near(tb.angle, ta.angle);
                clipped.Add(new Span { wall = w, lo = Math.Min(ta.angle, v), hi = Math.Max(ta.angle, v) });
                // At a perimeter corner inside the rail, the wall gains a straight segment from
                // the corner to the fillet point over it, unless the two coincide.
                foreach (var (t, q) in new[] { (a, ta), (b, tb) }) if (t == 0 || t == 1) {
                    GeoPoint p = cv.PointAt(t), m = Meridian(q.angle).At(q.v);
                    if ((m | p) > JoinTolerance) wall.Add(new Boundary(Line.TwoPoints(p, m)));
                }
            }
            // The parts of this edge outside the rail also bound the wall.
            wall?.AddRange(underside.Where(c => c.original == edge));
        }
    }

    /// <summary>
    /// Uniform knots 0, 1/n, …, 1; with end multiplicity 4 and inner multiplicity 3, a cubic on
    /// them is a chain of n Bézier pieces joined with position continuity only.
    /// </summary>
    static double[] KnotValues(int n) => [.. Enumerable.Range(0, n + 1).Select(i => i / (double)n)];
    static int[] Multiplicities(int n) => [.. Enumerable.Range(0, n + 1).Select(i => i == 0 || i == n ? 4 : 3)];
    /// <summary>
    /// For each of n spans, samples f at 0, 1/3, 2/3 and 1 of the span and solves for the cubic
    /// Bézier controls through those four values; the result holds 3n + 1 controls of dim
    /// coordinates, neighbouring spans sharing an end control.
    /// </summary>
    static double[] Controls(Func<double, double[]> f, int n, int dim) {
        double[] r = new double[(3 * n + 1) * dim];
        for (int i = 0; i < n; i++) {
            double[] a = f(i / (double)n), b = f((i + 1.0 / 3) / n), c = f((i + 2.0 / 3) / n), d = f((i + 1.0) / n);
            for (int j = 0; j < dim; j++) {
                int o = 3 * i * dim + j;
                // The inner controls solve B(1/3) = b and B(2/3) = c for a cubic from a to d; e.g.
                // samples 0, 1, 2, 3 on a straight run give inner controls 1 and 2.
                r[o] = a[j]; r[o + dim] = (-5 * a[j] + 18 * b[j] - 9 * c[j] + 2 * d[j]) / 6; r[o + 2 * dim] = (2 * a[j] - 9 * b[j] + 18 * c[j] - 5 * d[j]) / 6; r[o + 3 * dim] = d[j];
            }
        }
        return r;
    }
    /// <summary>
    /// Surface cubic in u (n Bézier spans along the angle) and rational quadratic in v (the section
    /// arc). Each of the three rows p, m, q is fitted in homogeneous form (x·w, y·w, z·w, w) and
    /// divided back, so the middle row's weights follow the angle.
    /// </summary>
    internal static NurbsSurface MakeSurface(Func<double, Section> meridian, int n) {
        GeoPoint[,] pole = new GeoPoint[3 * n + 1, 3]; double[,] weight = new double[3 * n + 1, 3];
        for (int c = 0; c < 3; c++) {
            double[] v = Controls(t => {
                Section s = meridian(t);
                GeoPoint p = c == 0 ? s.p : c == 1 ? s.m : s.q; double w = c == 1 ? s.weight : 1;
                return [p.x * w, p.y * w, p.z * w, w]; }, n, 4);
            for (int j = 0; j <= 3 * n; j++) {
                int i = 4 * j; double w = v[i + 3];
                weight[j, c] = w; pole[j, c] = new GeoPoint(v[i] / w, v[i + 1] / w, v[i + 2] / w);
            }
        }
        return new NurbsSurface(pole, weight, KnotValues(n), [0, 1], Multiplicities(n), [3, 3], 3, 2, false, false);
    }
    /// <summary>
    /// Same fitting for a 3D curve as a non-periodic cubic BSpline, with the knot layout
    /// MakeSurface uses for the same n.
    /// </summary>
    internal static ICurve Spline(Func<double, GeoPoint> fn, int n) {
        double[] k = Controls(t => { GeoPoint p = fn(t); return [p.x, p.y, p.z]; }, n, 3);
        GeoPoint[] q = new GeoPoint[3 * n + 1];
        for (int i = 0; i < q.Length; i++) q[i] = new GeoPoint(k[3 * i], k[3 * i + 1], k[3 * i + 2]);
        BSpline c = BSpline.Construct();
        Require(c.SetData(3, q, null, KnotValues(n), Multiplicities(n), false), "Invalid rail");
        return c;
    }
    /// <summary>
    /// 2D counterpart, used for parameter curves on the fillet surface and for sampled traces on
    /// other surfaces.
    /// </summary>
    internal static ICurve2D PCurve(Func<double, GeoPoint2D> fn, int n) {
        double[] k = Controls(t => { GeoPoint2D p = fn(t); return [p.x, p.y]; }, n, 2);
        GeoPoint2D[] q = new GeoPoint2D[3 * n + 1];
        for (int i = 0; i < q.Length; i++) q[i] = new GeoPoint2D(k[2 * i], k[2 * i + 1]);
        return new BSpline2D(q, null, KnotValues(n), Multiplicities(n), 3, false, 0, 1);
    }
    /// <summary>
    /// Arc parameter where a section meets the wall: 1 when there is no wall or when the flange
    /// contact is already on it; otherwise a bisection root of the signed distance to the wall
    /// plane or cylinder, which must change sign along the arc.
    /// </summary>
    double Stop(Section section, GeoObject.Face wall) {
        if (wall == null) return 1;
        double Value(double v) {
            GeoPoint p = section.At(v);
            if (wall.Surface is PlaneSurface s) return (p - s.Plane.Location) * s.Normal.Normalized;
            // For a cylinder, the offset r minus its axial part is radial, and its length minus
            // RadiusX is the distance to the wall.
            CylindricalSurface c = (CylindricalSurface)wall.Surface; GeoVector r = p - c.Location, a = c.Axis.Normalized;
            return (r - a * r * a).Length - c.RadiusX;
        }
        return Math.Abs(Value(1)) < 1e-8 ? 1 : Zero(Value, 0, 1);
    }
    /// <summary>
    /// Builds the fillet patch over one rim arc, shortens that arc's tube face to the new tube
    /// contact curve, and hands each flange-side contact piece to planeRail or to its wall.
    /// PrepareRim must already have filled clipped and walls.
    /// </summary>
    void AddBlend(Edge root) {
        GeoObject.Face face = root.OtherFace(flange); Require(face.HoleCount == 0, "Perforated elbow surface");
        // The turning direction is read from the arc midpoint, so sweep follows the edge's own
        // running sense whichever way it circles the foot.
        Ellipse rail = (Ellipse)root.Curve3D; double start = Angle(rail.StartPoint), end = Near(Angle(rail.PointAt(0.5)), start);
        double sweep = Math.CopySign(Math.Abs(rail.SweepParameter), end - start);
        // About one span per 0.032 rad, more for large parts and never fewer than 4; a half turn
        // with bend + tube + radius ≤ 100 gives ceil(π/0.032) = 99, and with 1600 the factor
        // 16^0.25 = 2 gives 197.
        int Divisions(double angle) => Math.Max(4, (int)Math.Ceiling(Math.Abs(angle) / 0.032 * Math.Max(1, Math.Pow((bend + tube + radius) / 100, 0.25))));
        // The clipping span at fraction u of this arc, or null; more than one match throws.
        GeoObject.Face Wall(double u) => clipped.SingleOrDefault(s => s.Covers(start + u * sweep))?.wall;
        int division = Divisions(sweep);
        NurbsSurface image = Surface(start, sweep, division);
        // R is the tube contact curve (v = 0 of the fillet), and it replaces the rim arc on the
        // tube face.
        Boundary R = new(Spline(t => Meridian(start + t * sweep).p, division), division) { blend = image, blendPC = new Line2D(new(0,0),new(1,0)) };
        // Every inner sample of R must lie inside the tube face, so the ball never needs tube
        // surface this face lacks.
        for (int i = 1; i < division; i++) { GeoPoint2D q = face.Surface.PositionOf(R.cv.PointAt(i / (double)division)); Require(face.Contains(ref q, true), "Fillet runs past the available length of the elbow"); }
        List<Boundary> A = [R], B = [R];
        // Edges not touching the rim arc are kept whole. A seam edge with exactly one end on the
        // arc must lead to another rim tube face, and it is cut back to the tube contact point of
        // the section through that end.
        foreach (var edge in face.OutlineEdges.Where(e => e != root)) {
            var region = edge.Curve3D;
            bool r = (region.StartPoint | rail.StartPoint) < JoinTolerance || (region.StartPoint | rail.EndPoint) < JoinTolerance;
            bool remote = (region.EndPoint | rail.StartPoint) < JoinTolerance || (region.EndPoint | rail.EndPoint) < JoinTolerance;
            if (!r && !remote) { B.Add(Boundary.Original(edge)); continue; }
            Require(r != remote && ring.Any(e => e.OtherFace(flange) == edge.OtherFace(face)), "Unsupported elbow seam");
            GeoPoint contact = Meridian(Angle(r ? region.StartPoint : region.EndPoint)).p;
            double cut = region.PositionOf(contact);
            Require(cut > 0 && cut < 1 && (contact | region.PointAt(cut)) < JoinTolerance, "Contact beyond elbow seam");
            B.Add(Boundary.Original(edge, r ? cut : 0, remote ? cut : 1));
        }
        AddFaces(face.Surface, face, B);
        // Span ends inside this arc split the flange-side contact into pieces of constant
        // clipping. Each angle is moved near the arc midpoint and mapped to [0, 1], and near
        // duplicates within 1e-9 are dropped; e.g. start 0, sweep π, end -4.0 gives -4 + Tau ≈
        // 2.283, so v ≈ 0.727.
        var cuts = new List<double> { 0, 1 };
        foreach (Span item in clipped) foreach (double a in new[] { item.lo, item.hi }) {
            double v = (Near(a, start + sweep / 2) - start) / sweep;
            if (v is > 1e-9 and < 1 - 1e-9 && !cuts.Any(b => Math.Abs(b - v) < 1e-9)) cuts.Add(v);
        }
        cuts.Sort();
        for (int c = 1; c < cuts.Count; c++) {
            double a = cuts[c - 1], b = cuts[c];
            // On each piece the contact runs along v = Stop(…) in fillet parameters, which is the
            // flange contact v = 1 when no wall covers the piece.
            GeoObject.Face wall = Wall((a + b) / 2); int divisions = Divisions((b - a) * sweep); Boundary bound;
            GeoPoint2D Param(double t) {
                double u = a + (b - a) * t;
                return new GeoPoint2D(u, Stop(Meridian(start + u * sweep), wall));
            }
            GeoPoint Contact(double t) {
                GeoPoint2D uv = Param(t);
                return Meridian(start + uv.x * sweep).At(uv.y);
            }
            // Checks both the 3D spline and the fillet surface along the parameter curve against
            // the exact contact within 2.5e-7, at three points per span. The span count doubles
            // while it is below 512, e.g. 99, 198, 396, 792, and a failure at 792 throws.
            while (true) {
                bound = new(Spline(Contact, divisions), divisions) { blend = image };
                bound.blendPC = wall != null ? PCurve(Param, divisions) : new Line2D(Param(0), Param(1));
                bool valid = true;
                for (int i = 0; valid && i < divisions; i++) foreach (double t in new[] { 0.15, 0.5, 0.85 }) {
                    double s = (i + t) / divisions;
                    GeoPoint q = Contact(s);
                    valid = (q | bound.cv.PointAt(s)) < 2.5e-7 && (q | image.PointAt(bound.blendPC.PointAt(s))) < 2.5e-7;
                    if (!valid) break;
                }
                if (valid) break; Require(divisions < 512, "Cannot approximate clipped contact within tolerance"); divisions *= 2;
            }
            // The piece bounds the fillet and also the face it ends on: the flange through
            // planeRail, or the wall's boundary list.
            A.Add(bound); (wall == null ? planeRail : walls[wall]).Add(bound);
        }
        // The arc's two end sections close the patch, each running from the tube to where Stop
        // ends it under the wall of the first or last piece.
        foreach (int u in new[] { 0, 1 }) {
            Section section = Meridian(start + u * sweep);
            GeoObject.Face wall = Wall(u == 0 ? cuts[1] / 2 : (cuts[^2] + 1) / 2);
            double v = Stop(section, wall);
            Line2D p = new(new(u, 0), new(u, v));
            Boundary bound = new(image.FixedU(u, 0, v)) { blend = image, blendPC = p};
            A.Add(bound);
        }
        // The patch takes the flange's attributes; its normal is then turned toward the ball
        // center, tested at u = 0.5, v = 0.25.
        var underFace = AddFaces(image, flange, A).Single();
        GeoPoint2D test = new(0.5, 0.25);
        if (image.GetNormal(test) * (Meridian(start + sweep * 0.5).center - image.PointAt(test)) < 0)
            underFace.ReverseOrientation();
    }
    /// <summary>
    /// Makes one face from loops AddFaces would return as separate faces: the largest in area
    /// becomes the outer face, and every other loop is turned clockwise and added as its hole.
    /// </summary>
    internal static GeoObject.Face SingleRegion(ISurface support, GeoObject.Face attributes, List<Boundary> bounds) {
        BoundedElbowFootFillet f = new();
        var faces = f.AddFaces(support, attributes, bounds);
        if (faces.Count == 1) return faces[0];
        GeoObject.Face outer = faces.OrderByDescending(static f => f.Area.Area).First();
        List<List<BoundedElbowFootFillet.Segment>> holes = [];
        foreach (GeoObject.Face region in faces.Where(f => f != outer))
            holes.Add(HoleOrientation([.. region.OutlineEdges.Select(e => {
                ICurve p = e.Curve3D.Clone();
                if (!e.Forward(region)) p.Reverse();
                return new BoundedElbowFootFillet.Segment { cv = p, pc = e.Curve2D(region).Clone() };
            })]));
        return f.AddFaces(support, outer, [.. outer.OutlineEdges.Select(e => BoundedElbowFootFillet.Boundary.Original(e))], null, holes).Single();
    }
    /// <summary>
    /// Turns boundary pieces into faces on support. Each piece gets its trace from Boundary.Local,
    /// pieces are chained into closed loops, each loop becomes its own face with copied attributes,
    /// and hole loops go to the loop that contains them. Each face is also added to constructed for
    /// sewing.
    /// </summary>
    List<GeoObject.Face> AddFaces(ISurface support, GeoObject.Face attributes, List<Boundary> bounds, List<Edge[]> holes = null, List<List<BoundedElbowFootFillet.Segment>> additionalHoles = null) {
        List<Segment> segments = [];
        foreach (Boundary bound in bounds) {
            Curve2D.ICurve2D pc = bound.Local(support, attributes);
            // Computed boundaries, unlike existing edge pieces, are checked at 65 samples so their
            // trace on support reproduces the 3D curve within JoinTolerance.
            if (bound.original == null) for (int i = 0; i <= 64; i++) {
                double t = i / 64.0, gap = support.PointAt(pc.PointAt(t)) | bound.cv.PointAt(t);
                if (gap > JoinTolerance || !double.IsFinite(gap))
                    throw new InvalidOperationException($"Boundary leaves {support.GetType().Name}: {pc.StartPoint} -> {pc.EndPoint}, t={t:R}, gap={gap:R}");
            }
            segments.Add(new() { cv = bound.cv.Clone(), pc = pc });
        }
        List<GeoObject.Face> results = [];
        // Existing hole edges are turned to follow the face's sense; their parameter curves are
        // used as stored.
        List<List<Segment>> pendingHoles = (holes ?? new List<Edge[]>()).Select(h => h.Select(e => {
            ICurve cv = e.Curve3D.Clone(); if (!e.Forward(attributes)) cv.Reverse();
            return new Segment { cv = cv, pc = e.Curve2D(attributes).Clone() };
        }).ToList()).ToList();
        if (additionalHoles != null) pendingHoles.AddRange(additionalHoles);
        // Greedy chaining: start from the first remaining piece and keep appending a piece that
        // shares the current end, flipped when joined by its end, until the loop returns to its
        // start; a dangling end throws.
        while (segments.Count > 0) {
            List<Segment> boundary = [segments[0]];
            segments.RemoveAt(0);
            GeoPoint start = boundary[0].cv.StartPoint, last = boundary[0].cv.EndPoint;
            while ((start | last) > JoinTolerance) {
                int next = segments.FindIndex(s => (s.cv.StartPoint | last) < JoinTolerance || (s.cv.EndPoint | last) < JoinTolerance);
                Require(next >= 0, $"Unclosed {support.GetType().Name} at {last}");
                Segment take = segments[next]; segments.RemoveAt(next);
                if ((take.cv.EndPoint | last) < JoinTolerance) take.Reverse();
                boundary.Add(take); last = take.cv.EndPoint;
            }
            // Every chained loop is made counterclockwise in parameter space, so chained loops are
            // always outer boundaries and holes come only from the hole lists.
            if (Border.SignedArea([.. boundary.Select(s => s.pc)]) < 0) {
                boundary.Reverse(); foreach (var s in boundary) s.Reverse();
            }
            List<List<Segment>> contours = [boundary];
            // A hole goes to the first loop whose parameter region contains the start of its first
            // piece.
            if (pendingHoles.Count > 0) {
                Border candidate = new([.. boundary.Select(s => s.pc.Clone())]);
                foreach (var hole in pendingHoles.ToArray())
                    if (candidate.GetPosition(hole[0].pc.StartPoint) == Border.Position.Inside) { contours.Add(hole); pendingHoles.Remove(hole); }
            }
            ISurface plane = support.Clone();
            GeoObject.Face face = GeoObject.Face.Construct();
            // Each new edge refers only to the new face on both sides; neighbours are connected
            // when the collected faces are sewn in Build or Restore.
            Edge[][] edges = [.. contours.Select(l => l.Select(s => new Edge(face, s.cv, face, s.pc, true)).ToArray())];
            face.Set(plane, edges, false);
            face.CopyAttributes(attributes);
            results.Add(face);
            constructed.Add(face);
        }
        // Every hole must have been placed inside some loop.
        Require(pendingHoles.Count == 0, "Hole crossed the fillet footprint");
        return results;
    }
    /// <summary>
    /// Order matters: PrepareRim fills clipped, walls and underside; AddBlend needs those and fills
    /// planeRail; only then are the flange and walls rebuilt. With no clipping it returns null
    /// unless allowFullContact, which the edit path passes.
    /// </summary>
    GeoObject.Shell Build(GeoObject.Shell source, bool allowFullContact = false) {
        PrepareRim(); if (clipped.Count == 0 && !allowFullContact) return null;
        // Flange holes other than the rim stay holes, but each edge must lie outside the contact
        // rail at all 65 samples.
        List<Edge[]> holes = Enumerable.Range(0, flange.HoleCount).Select(flange.HoleEdges)
            .Where(h => !h.Contains(ring[0])).ToList();
        Require(holes.SelectMany(h => h).All(e => Enumerable.Range(0, 65).All(i
            => RailDistance(e.Curve3D.PointAt(i / 64.0)) > JoinTolerance)),
            "Another opening intersects the contact rail");
        foreach (Edge edge in ring) AddBlend(edge);
        List<List<Segment>> flangeHole = [];
        // Without clipping, the flange contact curves form a closed loop around the rim and become
        // one flange hole; otherwise they join the perimeter pieces in the outline.
        if (clipped.Count == 0) flangeHole.Add(PlanarHole(flange.Surface, planeRail.Select(r => r.cv)));
        else underside.AddRange(planeRail);
        AddFaces(flange.Surface, flange, underside, holes, flangeHole);
        // Each clipping wall is rebuilt from its collected boundaries and keeps its own holes.
        foreach (var item in walls) AddFaces(item.Key.Surface, item.Key, item.Value, [.. Enumerable.Range(0, item.Key.HoleCount).Select(item.Key.HoleEdges)]);
        // The flange, clipping walls and rim tube faces are replaced; all other faces are cloned,
        // everything is sewn, and the shell must have no open edges and pass strict validation.
        HashSet<GeoObject.Face> replaced = [.. walls.Keys, flange];
        foreach (Edge edge in ring) replaced.Add(edge.OtherFace(flange));
        constructed.AddRange(source.Faces.Where(f => !replaced.Contains(f)).Select(f => (GeoObject.Face)f.Clone()));
        GeoObject.Shell result = Shell.SewFacesTopology(constructed.ToArray(), Precision.eps);
        Require(result != null && result.OpenEdgesExceptPoles.Length == 0, "Open bounded fillet");
        Require(BRepDiagnostics.ValidateShellStrict(result, Precision.eps, out string reason), reason);
        result.CopyAttributes(source); return result;
    }

    /// <summary>
    /// Recognizes an existing fillet face: a NURBS face with one edge on a torus and one on a plane
    /// that contains the torus axis, whose ball radius is estimated along that rail and confirmed
    /// at six interior points.
    /// </summary>
    static Band Describe(GeoObject.Face face) {
        if (face?.Surface is not NurbsSurface surface) return null;
        foreach (Edge rail in face.OutlineEdges) {
            GeoObject.Face tubeFace = rail.OtherFace(face);
            if (tubeFace?.Surface is not ToroidalSurface torus) continue;
            foreach (Edge capEdge in face.OutlineEdges) {
                GeoObject.Face cap = capEdge.OtherFace(face);
                if (cap?.Surface is not PlaneSurface plane) continue;
                GeoVector up = -plane.Normal.Normalized;
                if (Math.Abs(up * torus.Axis.Normalized) > 1e-7) continue;
                if (Math.Abs(plane.Plane.Distance(torus.Location)) > JoinTolerance) continue;
                // For a tube point at height h along up with tube normal n, the ball touching tube
                // and flange has r = -h/(1 + n·up), from requiring the center pt + r·n to lie at
                // height -r.
                double Offset(GeoPoint pt) => -((pt - plane.Plane.Location) * up) / (1 + torus.GetNormal(torus.PositionOf(pt)).Normalized * up);
                GeoPoint mid = rail.Curve3D.PointAt(0.5);
                double atStart = Offset(rail.Curve3D.StartPoint), atEnd = Offset(rail.Curve3D.EndPoint), r = (atStart + atEnd) / 2;
                // The estimate must agree at both rail ends within JoinTolerance and at the rail
                // middle within 0.1%.
                if (!double.IsFinite(r) || r <= Precision.eps || Math.Abs(atStart - atEnd) > JoinTolerance || Math.Abs(Offset(mid) - r) > r * 0.001) continue;
                // At the flange edge the face normal must equal the flange normal, so the face
                // meets the flange tangentially and with the same sense.
                if (surface.GetNormal(capEdge.Curve2D(face).PointAt(0.5)).Normalized * -up < 0.99999) continue;
                // The rim center lies on the torus center circle, in the in-plane direction on the
                // rail's side.
                GeoVector axis = torus.Axis.Normalized, radial = (axis ^ up).Normalized;
                if ((mid - torus.Location) * radial < 0) radial = -radial;
                bool fits = true;
                BoundingRect domain = face.Domain;
                // At six interior samples, the point moved r along the face normal must lie at
                // height -r from the plane and at MinorRadius + r from the tube's center circle,
                // within the larger of 5e-6 and 0.15% of r.
                foreach (double su in new[] { 0.17, 0.5, 0.83 })
                    foreach (double sv in new[] { 0.23, 0.68 }) {
                        GeoPoint2D uv = new(domain.Left + su * domain.Width, domain.Bottom + sv * domain.Height);
                        GeoPoint center = surface.PointAt(uv) + r * surface.GetNormal(uv).Normalized;
                        GeoVector d = center - torus.Location;
                        double h = d * axis, w = (d - h * axis).Length - torus.MajorRadius;
                        double tolerance = Math.Max(5e-6, r * 0.0015);
                        if (Math.Abs((center - plane.Plane.Location) * up + r) > tolerance || Math.Abs(Math.Sqrt(w * w + h * h) - torus.MinorRadius - r) > tolerance) fits = false;
                    }
                if (fits) return new Band { face = face, tubeFace = tubeFace, tubeRail = rail, cap = cap, center = torus.Location + torus.MajorRadius * radial, radius = r };
            }
        }
        return null;
    }

    /// <summary>
    /// Gives the ball radius of a recognized fillet face; an exception during recognition counts as
    /// not recognized.
    /// </summary>
    internal static bool TryRadius(GeoObject.Face face, out double radius) {
        radius = 0;
        if (face?.Surface is not NurbsSurface) return false;
        try {
            Band band = Describe(face);
            if (band == null) return false;
            radius = band.radius;
            return true;
        } catch (Exception ex) when (ex is not OutOfMemoryException and not OperationCanceledException) {
            return false;
        }
    }

    /// <summary>
    /// Breadth-first walk over neighbouring NURBS faces that keeps those with the same rim center
    /// and radius as first; each face is examined once, even when rejected.
    /// </summary>
    static List<Band> Contour(Band first) {
        List<Band> bands = [first];
        HashSet<GeoObject.Face> seen = [first.face];
        for (int i = 0; i < bands.Count; i++)
            foreach (Edge edge in bands[i].face.OutlineEdges) {
                GeoObject.Face next = edge.OtherFace(bands[i].face);
                if (next?.Surface is NurbsSurface && seen.Add(next)) {
                    Band band = Describe(next);
                    if (band != null && (band.center | first.center) < JoinTolerance && Math.Abs(band.radius - first.radius) < JoinTolerance) bands.Add(band);
                }
            }
        return bands;
    }

    /// <summary>
    /// Collects every fillet face on the same rim as face.
    /// </summary>
    internal static bool TryConnected(GeoObject.Face face, out HashSet<GeoObject.Face> connected) {
        connected = null;
        if (!TryRadius(face, out _)) return false;
        connected = Contour(Describe(face)).Select(b => b.face).ToHashSet();
        return true;
    }

    /// <summary>
    /// Removes a recognized fillet and either returns the restored shell or refillets it with
    /// newRadius; all selected faces must belong to one fillet. Once a recognizable face is found
    /// the method returns true, and a failure inside leaves result null, so callers must test
    /// result.
    /// </summary>
    internal static bool TryEdit(GeoObject.Shell source, IEnumerable<GeoObject.Face> selection, double? newRadius, out GeoObject.Shell result) {
        result = null;
        GeoObject.Face[] selected = selection.ToArray();
        GeoObject.Face first = selected.FirstOrDefault(f => TryRadius(f, out _));
        if (first == null) return false;
        try {
            List<Band> bands = Contour(Describe(first));
            Require(selected.All(f => bands.Any(b => b.face == f)), "Mixed fillet selection");
            GeoObject.Shell restored = new BoundedElbowFootFillet().Restore(source, bands, out GeoObject.Face cap, out Edge[] rim);
            result = newRadius.HasValue ? new BoundedElbowFootFillet(cap, rim, newRadius.Value).Build(restored, true) : restored;
        } catch (Exception ex) when (ex is not OutOfMemoryException and not OperationCanceledException) {
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1") Console.Error.WriteLine("[Edit elbow foot] " + ex);
        }
        return true;
    }

    /// <summary>
    /// Chains curves from remaining into one closed loop starting with its first curve, removing
    /// each used curve and reversing curves in place so each continues from the last end; traces
    /// are plane projections.
    /// </summary>
    static List<Segment> PlanarLoop(ISurface plane, List<ICurve> remaining) {
        Require(remaining.Count > 0, "Missing inner boundary");
        List<Segment> loop = [];
        ICurve curve = remaining[0];
        remaining.RemoveAt(0);
        while (true) {
            loop.Add(new Segment { cv = curve, pc = plane.GetProjectedCurve(curve, 0) });
            if ((loop[0].cv.StartPoint | curve.EndPoint) < JoinTolerance) break;
            int next = remaining.FindIndex(e => (e.StartPoint | curve.EndPoint) < JoinTolerance || (e.EndPoint | curve.EndPoint) < JoinTolerance);
            Require(next >= 0, "Disconnected inner boundary");
            GeoPoint end = curve.EndPoint;
            curve = remaining[next];
            remaining.RemoveAt(next);
            if ((curve.StartPoint | end) >= JoinTolerance) curve.Reverse();
        }
        Require((loop[0].cv.StartPoint | loop[^1].cv.EndPoint) < JoinTolerance, "Incomplete inner boundary");
        return loop;
    }

    /// <summary>
    /// Turns a loop clockwise in parameter space (non-positive signed area), the sense used here
    /// for hole loops.
    /// </summary>
    static List<Segment> HoleOrientation(List<Segment> loop) {
        if (Border.SignedArea([.. loop.Select(s => s.pc)]) > 0) {
            loop.Reverse();
            foreach (Segment s in loop) s.Reverse();
        }
        return loop;
    }

    /// <summary>
    /// Builds exactly one clockwise hole loop from cloned curves; leftover curves mean more than
    /// one loop and throw.
    /// </summary>
    static List<Segment> PlanarHole(ISurface plane, IEnumerable<ICurve> edges) {
        List<ICurve> remaining = edges.Select(e => e.Clone()).ToList();
        List<Segment> loop = PlanarLoop(plane, remaining);
        Require(remaining.Count == 0, "Multiple inner boundaries");
        return HoleOrientation(loop);
    }

    /// <summary>
    /// Parameters of p on the face's surface, moved by whole periods into the face's domain.
    /// </summary>
    static GeoPoint2D Local(GeoObject.Face face, GeoPoint p) {
        GeoPoint2D uv = face.Surface.PositionOf(p);
        SurfaceHelper.AdjustPeriodic(face.Surface, face.Domain, ref uv);
        return uv;
    }

    /// <summary>
    /// Extends a fillet band's tube face back to the flange plane: the rail becomes the tube
    /// section arc in that plane, and seam edges ending on the rail become constant-v arcs reaching
    /// that section. Returns the arc, which later forms the flange hole.
    /// </summary>
    ICurve RestoreTube(Band band) {
        GeoObject.Face tubeFace = band.tubeFace;
        ToroidalSurface torus = (ToroidalSurface)tubeFace.Surface;
        GeoVector radial = (band.center - torus.Location).Normalized;
        // u is the torus parameter of the tube section through the rim center, read from a point
        // MinorRadius away from it along radial.
        double u = Local(tubeFace, band.center + torus.MinorRadius * radial).x;
        ICurve rail = band.tubeRail.Curve3D;
        ICurve2D railPC = band.tubeRail.Curve2D(tubeFace);
        double v0 = railPC.StartPoint.y, v1 = railPC.EndPoint.y;
        // The rail must span part of the tube circle in v, neither nothing nor a full turn, so the
        // section arc from v0 to v1 is defined.
        Require(Math.Abs(v1 - v0) > 1e-7 && Math.Abs(v1 - v0) < Tau - 1e-7, "Unsupported periodic tube seam");
        ICurve seam = torus.FixedU(u, v0, v1);
        List<Boundary> bounds = [new Boundary(seam)];
        foreach (Edge edge in tubeFace.OutlineEdges.Where(e => e != band.tubeRail)) {
            ICurve cv = edge.Curve3D;
            bool atStart = (cv.StartPoint | rail.StartPoint) < JoinTolerance || (cv.StartPoint | rail.EndPoint) < JoinTolerance;
            bool atEnd = (cv.EndPoint | rail.StartPoint) < JoinTolerance || (cv.EndPoint | rail.EndPoint) < JoinTolerance;
            if (!atStart && !atEnd) bounds.Add(Boundary.Original(edge));
            else {
                ICurve2D pc = edge.Curve2D(tubeFace);
                // Such a seam must touch the rail at exactly one end, be a circle and keep v
                // constant; it is rebuilt from its far end to the copy of u nearest that end.
                Require(atStart != atEnd && cv is Ellipse && Math.Abs(pc.StartPoint.y - pc.EndPoint.y) < 1e-7, "No longitudinal elbow seam at blend end");
                GeoPoint2D far = Local(tubeFace, atStart ? cv.EndPoint : cv.StartPoint);
                ICurve part = torus.FixedV(pc.StartPoint.y, far.x, Near(u, far.x));
                bounds.Add(new Boundary(part) { blend = torus, blendPC = new Line2D(new GeoPoint2D(far.x, pc.StartPoint.y), new GeoPoint2D(Near(u, far.x), pc.StartPoint.y)) });
            }
        }
        bounds[0].blend = torus;
        bounds[0].blendPC = new Line2D(new GeoPoint2D(u, v0), new GeoPoint2D(u, v1));
        AddFaces(torus, tubeFace, bounds, [.. Enumerable.Range(0, tubeFace.HoleCount).Select(tubeFace.HoleEdges)]);
        return seam;
    }

    /// <summary>
    /// Cuts a side face at the flange plane: crossing edges keep their part on the up side, edges
    /// above are kept, those below are dropped, and the two crossing points are joined by a line or
    /// an arc of the upright cylinder. Returns that joining curve for the flange outline.
    /// </summary>
    ICurve RestoreWall(GeoObject.Face wall, PlaneSurface plane) {
        GeoVector up = -plane.Normal.Normalized;
        double Height(GeoPoint p) => (p - plane.Plane.Location) * up;
        List<Boundary> bounds = [];
        List<GeoPoint> crossing = [];
        foreach (Edge edge in wall.OutlineEdges) {
            ICurve cv = edge.Curve3D;
            double h0 = Height(cv.StartPoint), h1 = Height(cv.EndPoint);
            Boundary bound;
            if (Math.Min(h0, h1) < -JoinTolerance && Math.Max(h0, h1) > JoinTolerance) {
                Require(cv is Line, "Unsupported crossing at the wall");
                // Linear interpolation of heights along the line; e.g. h0 = -2, h1 = 6 gives t =
                // 0.25, keeping [0.25, 1].
                double t = h0 / (h0 - h1);
                bound = Boundary.Original(edge, h0 < 0 ? t : 0, h1 < 0 ? t : 1);
            } else if (Height(cv.PointAt(0.5)) > JoinTolerance) bound = Boundary.Original(edge);
            else continue;
            bounds.Add(bound);
            foreach (GeoPoint p in new[] { bound.cv.StartPoint, bound.cv.EndPoint })
                if (Math.Abs(Height(p)) < JoinTolerance && !crossing.Any(q => (q | p) < JoinTolerance)) crossing.Add(p);
        }
        // Exactly two distinct points on the plane are needed to place the cut.
        Require(crossing.Count == 2, "Ambiguous flange wall intersection");
        ICurve cut;
        if (wall.Surface is CylindricalSurface cylinder && Math.Abs(cylinder.Axis.Normalized * up) > 0.99999999) {
            GeoPoint2D a = Local(wall, crossing[0]), b = Local(wall, crossing[1]);
            // The cylinder arc runs at the first point's v from the smaller u to the larger.
            cut = cylinder.FixedV(a.y, Math.Min(a.x, b.x), Math.Max(a.x, b.x));
        } else {
            Require(wall.Surface is PlaneSurface side && Math.Abs(side.Normal.Normalized * up) < 1e-8, "Unsupported flange wall");
            cut = Line.TwoPoints(crossing[0], crossing[1]);
        }
        bounds.Add(new Boundary(cut));
        AddFaces(wall.Surface, wall, bounds, [.. Enumerable.Range(0, wall.HoleCount).Select(wall.HoleEdges)]);
        return cut;
    }

    /// <summary>
    /// Removes a fillet. Each tube face is rebuilt up to the flange and the side faces are cut at
    /// the flange plane. All coplanar flange faces reachable from the fillet merge into one cap
    /// whose holes include the loop of tube section arcs, and this is sewn with clones of the other
    /// faces. Returns the shell and outputs the cap and its rim circles for Build.
    /// </summary>
    GeoObject.Shell Restore(GeoObject.Shell source, List<Band> bands, out GeoObject.Face restoredCap, out Edge[] rim) {
        HashSet<GeoObject.Face> blend = bands.Select(b => b.face).ToHashSet();
        HashSet<GeoObject.Face> tubes = bands.Select(b => b.tubeFace).ToHashSet();
        Band first = bands[0];
        PlaneSurface plane = (PlaneSurface)first.cap.Surface;
        HashSet<GeoObject.Face> caps = [], sides = [];
        bool Coplanar(PlaneSurface surface) => plane.Normal.Normalized * surface.Normal.Normalized > 0.99999999
            && Math.Abs(plane.Plane.Distance(surface.Plane.Location)) < JoinTolerance;
        // Neighbours of the fillet faces split into caps (planes coplanar with the first cap) and
        // sides (everything else except fillet and tube faces).
        foreach (Band band in bands)
            foreach (Edge edge in band.face.OutlineEdges) {
                GeoObject.Face other = edge.OtherFace(band.face);
                if (blend.Contains(other) || tubes.Contains(other)) continue;
                if (other?.Surface is PlaneSurface flat && Coplanar(flat)) caps.Add(other);
                else sides.Add(other);
            }
        Require(tubes.Count == bands.Count && caps.Count != 0, "Incomplete pipe foot");
        List<ICurve> seams = bands.Select(RestoreTube).ToList();
        // Caps grow through coplanar neighbours, so flange parts not touching the fillet are
        // merged too.
        Queue<GeoObject.Face> pending = new(caps);
        while (pending.Count > 0) {
            GeoObject.Face cap = pending.Dequeue();
            foreach (GeoObject.Face next in cap.Edges.Select(e => e.OtherFace(cap)))
                if (next?.Surface is PlaneSurface flat && Coplanar(flat) && caps.Add(next)) pending.Enqueue(next);
        }
        List<ICurve> outline = sides.Select(s => RestoreWall(s, plane)).ToList();
        // The new cap outline is the wall cuts plus cap edges that face neither fillet, sides nor
        // other caps. Loops are chained until no curve is left; the largest in area becomes the
        // outer loop and the rest become holes.
        foreach (GeoObject.Face cap in caps)
            outline.AddRange(cap.Edges.Where(e => !blend.Contains(e.OtherFace(cap)) && !sides.Contains(e.OtherFace(cap)) && !caps.Contains(e.OtherFace(cap)))
                .Select(e => e.Curve3D.Clone()));
        List<List<Segment>> loops = [];
        while (outline.Count != 0) loops.Add(PlanarLoop(plane, outline));
        List<Segment> outer = loops.OrderByDescending(l => Math.Abs(Border.SignedArea([.. l.Select(s => s.pc)]))).First();
        loops.Remove(outer);
        List<Boundary> bounds = outer.Select(s => new Boundary(s.cv)).ToList();
        List<List<Segment>> holes = loops.Select(HoleOrientation).ToList();
        holes.Add(PlanarHole(plane, seams));
        restoredCap = AddFaces(plane, first.cap, bounds, null, holes).Single();
        HashSet<GeoObject.Face> replaced = [.. blend];
        replaced.UnionWith(tubes);
        replaced.UnionWith(caps);
        replaced.UnionWith(sides);
        constructed.AddRange(source.Faces.Where(f => !replaced.Contains(f)).Select(f => (GeoObject.Face)f.Clone()));
        GeoObject.Shell result = Shell.SewFacesTopology(constructed.ToArray(), Precision.eps);
        Require(result != null && result.OpenEdgesExceptPoles.Length == 0, "Restored shell has open edges");
        Require(BRepDiagnostics.ValidateShellStrict(result, Precision.eps, out string reason), reason);
        result.CopyAttributes(source);
        GeoObject.Face capFace = restoredCap;
        // The rim is read from the sewn cap: circular edges against toroidal faces centered at the
        // rim center, one per band.
        rim = capFace.Edges.Where(e => e.OtherFace(capFace)?.Surface is ToroidalSurface
            && e.Curve3D is Ellipse { IsCircle: true } circle && (circle.Center | first.center) < JoinTolerance).ToArray();
        Require(rim.Length == bands.Count, "Incomplete restored contact circle");
        return result;
    }

    /// <summary>
    /// Wall face mapped to the boundaries of its rebuilt version, filled by PrepareRim and
    /// AddBlend.
    /// </summary>
    readonly Dictionary<GeoObject.Face, List<Boundary>> walls = [];
    /// <summary>
    /// Flange outline pieces: perimeter parts outside the rail, joined by planeRail when the fillet
    /// is clipped.
    /// </summary>
    readonly List<Boundary> underside = [];
    /// <summary>
    /// Flange-side fillet contact pieces that end on no wall.
    /// </summary>
    readonly List<Boundary> planeRail = [];
    /// <summary>
    /// Every face built so far plus clones of untouched faces; these are sewn into the result
    /// shell.
    /// </summary>
    readonly List<GeoObject.Face> constructed = [];
}
