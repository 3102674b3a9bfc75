/*
 * Models a planar clothoid segment. The point at arc parameter s is the origin plus a·C(s/a) along
 * xAxis and a·S(s/a) along yAxis, where C and S are the integrals of cos(t²/2) and sin(t²/2) that
 * Evaluate computes by piecewise Gauss quadrature. Positions 0..1 map linearly onto
 * startLength..endLength. Derivatives, extents, tangent search and line approximation all follow
 * from the tangent angle h = (s/a)²/2. Geometry changes go through SetData, which validates,
 * raises the change notification and drops the cached polyline. The length, nearest-point and
 * perpendicular searches all work over the subintervals that GetBasePoints returns.
 */
#nullable enable
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;



namespace RalveLin.GeoObject
{
    /// <summary>
    /// Clothoid arc segment with affine frame and real-valued Fresnel parameterization.
    /// </summary>
    [Serializable()]
    public class Clothoid : GeneralCurve, ICurve, ISerializable, IJsonSerialize
    {
        /// <summary>
        /// Quadrature nodes, used in mirrored pairs mid ± half·node, so each subinterval gets
        /// sixteen sample points.
        /// </summary>
        private static readonly double[] Nodes = new double[]
        {
            0.0950125098376374,0.2816035507792589,0.4580167776572274,0.6178762444026438,
            0.7554044083550030,0.8656312023878318,0.9445750230732326,0.9894009349916499
        };
        /// <summary>
        /// Weights matching Nodes pairwise. They sum to one, so half·Σw·(f(t1)+f(t2)) integrates a
        /// constant exactly over an interval of width 2·half.
        /// </summary>
        private static readonly double[] Weights = new double[]
        {
            0.1894506104550685,0.1826034150449236,0.1691565193950025,0.1495959888165767,
            0.1246289712555339,0.0951585116824928,0.0622535239386479,0.0271524594117541
        };
        /// <summary>
        /// Upper bound on the phase (s/a)²/2. For a = 100 it limits s to about 100·√(256π) ≈ 2836,
        /// and it caps Evaluate at 512 quadrature pieces.
        /// </summary>
        private const double MaxPhase = 128 * Math.PI;

        /// <summary>
        /// Origin and the two frame axes form an affine frame. The axes need not be unit length or
        /// perpendicular, only non-parallel.
        /// </summary>
        private GeoPoint origin;
        private GeoVector xAxis = GeoVector.XAxis;
        private GeoVector yAxis = GeoVector.YAxis;
        /// <summary>
        /// Defaults give a valid curve: a = 100 over s from 0 to 100.
        /// </summary>
        private double parameter = 100.0;
        private double startLength;
        private double endLength = 100.0;
        /// <summary>
        /// Cached polyline from Approximate, valid only for displayPrecision. It is cleared by
        /// InvalidateSecondaryData and not serialized.
        /// </summary>
        [NonSerialized] private GeoPoint[]? displayPoints;
        [NonSerialized] private double displayPrecision;

        public Clothoid() { }
        public static Clothoid Construct() => new Clothoid();

        public GeoPoint Origin => origin;
        public GeoVector XAxis => xAxis;
        public GeoVector YAxis => yAxis;
        public double Parameter => parameter;
        public double StartLength => startLength;
        public double EndLength => endLength;
        /// <summary>
        /// True when the axes have equal length and are perpendicular to a relative 1e-10. The
        /// curve is then a scaled, rotated clothoid whose arc length is simply |Δs|·|xAxis|.
        /// </summary>
        public bool IsSimilarity => Math.Abs(xAxis.Length - yAxis.Length) < 1e-10 * Math.Max(xAxis.Length, yAxis.Length)
            && Math.Abs(xAxis * yAxis) < 1e-10 * xAxis.Length * yAxis.Length;
        public override string Description => UserInterface.StringTable.GetString("Clothoid.Object");

        private static void Validate(GeoPoint o, GeoVector x, GeoVector y, double a, double s0, double s1)
        {
            // Rejects non-finite or degenerate frames (zero or parallel axes), a ≤ 0, negative or
            // equal interval ends, and any interval whose larger end exceeds MaxPhase. Reversed
            // intervals (s0 > s1) are allowed.
            if (!double.IsFinite(o.x + o.y + o.z) || !double.IsFinite(x.Length + y.Length) || x.Length < 1e-12
                || y.Length < 1e-12 || (x ^ y).Length < 1e-12 * x.Length * y.Length || !double.IsFinite(a) || a <= 0.0
                || !double.IsFinite(s0 + s1) || s0 < 0.0 || s1 < 0.0 || s0 == s1
                || Math.Pow(Math.Max(s0, s1) / a, 2) / 2 > MaxPhase)
                throw new ArgumentException("Invalid clothoid parameter, interval or plane.");
        }

        public void SetData(GeoPoint o, GeoVector x, GeoVector y, double a, double s0, double s1)
        {
            // Validation runs before the Changing scope, so bad input throws ArgumentException
            // without raising a change notification or touching any field.
            Validate(o, x, y, a, s0, s1);
            using (new IGeoObjectImpl.Changing(this)) { origin = o; xAxis = x; yAxis = y; parameter = a; startLength = s0; endLength = s1; InvalidateSecondaryData(); }
        }
        /// <summary>
        /// Also drops the cached display polyline, so Approximate rebuilds it for the new geometry.
        /// </summary>
        protected override void InvalidateSecondaryData() { base.InvalidateSecondaryData(); displayPoints = null; }

        public static GeoPoint2D Evaluate(double a, double s)
        {
            // Negative s is accepted here and gives the point-symmetric branch, although instances
            // only pass s ≥ 0.
            if (!double.IsFinite(a) || a <= 0.0 || !double.IsFinite(s) || 0.5 * (s / a) * (s / a) > MaxPhase) throw new ArgumentException("Clothoid evaluation outside supported range.");
            // The number of pieces grows with the phase, one per π/4. Example: a = 100, s = 300
            // gives u = 3 and u²/2 = 4.5, so n = ceil(5.73) = 6. With s = 100, n = 1.
            double u = s / a, u2 = u * u / 2.0; int n = Math.Max(1, (int)Math.Ceiling(u2 / (Math.PI / 4))); double x = 0.0, y = 0.0;
            for (int i = 0; i < n; ++i) { double lo = u * i / n, hi = u * (i + 1) / n, mid = (lo + hi) / 2, half = (hi - lo) / 2;
                // For negative u, half is negative, which flips the sign of both sums as the odd
                // integrals require.
                for (int j = 0; j < Nodes.Length; ++j) { double t1 = mid - half * Nodes[j], t2 = mid + half * Nodes[j]; x += half * Weights[j] * (Math.Cos(t1 * t1 / 2) + Math.Cos(t2 * t2 / 2)); y += half * Weights[j] * (Math.Sin(t1 * t1 / 2) + Math.Sin(t2 * t2 / 2)); } }
            return new GeoPoint2D(a * x, a * y);
        }

        /// <summary>
        /// The result is in frame coordinates, and each component scales its axis, so
        /// non-orthogonal axes shear the curve.
        /// </summary>
        public override GeoPoint PointAt(double position) { var p = Evaluate(parameter, startLength + position * (endLength - startLength)); return origin + p.x * xAxis + p.y * yAxis; }
        public override GeoVector DirectionAt(double position)
        {
            // The derivative with respect to position is the unit tangent (cos h, sin h) times
            // ds/dposition = endLength − startLength. It points backwards when the interval is
            // reversed.
            double s = startLength + position * (endLength - startLength), h = 0.5 * (s / parameter) * (s / parameter);
            return (endLength - startLength) * (Math.Cos(h) * xAxis + Math.Sin(h) * yAxis);
        }
        public override bool TryPointDeriv2At(double position, out GeoPoint point, out GeoVector deriv, out GeoVector deriv2)
        {
            double ds = endLength - startLength, u = startLength + position * ds, h = 0.5 * (u / parameter) * (u / parameter);
            // Differentiating (cos h, sin h) gives dh/ds = s/a². The chain rule contributes ds
            // once more, giving ds²·s/a²·(−sin h, cos h). It always returns true.
            point = PointAt(position); deriv = DirectionAt(position); deriv2 = ds * ds * u / parameter / parameter * (-Math.Sin(h) * xAxis + Math.Cos(h) * yAxis);
            return true;
        }
        /// <summary>
        /// Radius is |d1|³ / |d1×d2|, which is infinite where the curvature vanishes, as at s = 0.
        /// With unit perpendicular axes it reduces to a²/s. For example, a = 100 and s = 50 give
        /// 200.
        /// </summary>
        public double RadiusAt(double position) { TryPointDeriv2At(position, out _, out var d1, out var d2); double c = (d1 ^ d2).Length; return c < 1e-30 ? double.PositiveInfinity : Math.Pow(d1.Length, 3) / c; }

        public override PlanarState GetPlanarState() => PlanarState.Planar;
        public override Plane GetPlane() { return new Plane(origin, xAxis, yAxis); }
        public override bool IsInPlane(Plane p) { return Math.Abs(p.Distance(origin)) < Precision.eps && Math.Abs(p.Normal * xAxis) < Precision.eps * xAxis.Length && Math.Abs(p.Normal * yAxis) < Precision.eps * yAxis.Length; }
        protected override double[] GetBasePoints()
        {
            // The tangent angle equals the phase, so frac is the total turning between the ends.
            // Example: a = 100, s 0..300 gives 4.5 rad.
            double frac = Math.Abs(endLength * endLength - startLength * startLength) / (2 * parameter * parameter);
            // About one subinterval per π/12 of turning, and never fewer than 8. The example above
            // gives ceil(17.19) = 18 subintervals and 19 positions.
            int n = Math.Max(8, (int)Math.Ceiling(frac / (Math.PI / 12)));
            return [.. Enumerable.Range(0, n + 1).Select(i => (double)i / n)];
        }
        /// <summary>
        /// Arc length from position 0 to `to`, integrating |DirectionAt| over as many equal pieces
        /// as GetBasePoints has intervals, with sixteen Gauss points each. It works for any frame,
        /// including distorted ones.
        /// </summary>
        private double IntegrateSpeed(double to)
        {
            int n = GetBasePoints().Length - 1; double sum = 0;
            for (int i = 0; i < n; ++i) { double mid = to * (i + .5) / n, h = to / (2 * n); for (int j = 0; j < Nodes.Length; ++j) sum += h * Weights[j] * (DirectionAt(mid - h * Nodes[j]).Length + DirectionAt(mid + h * Nodes[j]).Length); }
            return sum;
        }
        /// <summary>
        /// The exact formula is used for similarity frames and numerical integration otherwise.
        /// </summary>
        public override double Length => IsSimilarity ? Math.Abs(endLength - startLength) * xAxis.Length : IntegrateSpeed(1.0);
        /// <summary>
        /// The similarity branch is linear and does not clamp. The general branch clamps to 0..1
        /// and inverts IntegrateSpeed by 48 bisection steps, reaching about 4e-15 in position.
        /// </summary>
        public override double PositionAtLength(double distance)
        {
            if (IsSimilarity) return distance / Length;
            if (distance <= 0) return 0; if (distance >= Length) return 1; double lo = 0, hi = 1;
            for (int i = 0; i < 48; ++i) { double m = (lo + hi) / 2; if (IntegrateSpeed(m) < distance) lo = m; else hi = m; }
            return (lo + hi) / 2;
        }
        public override double PositionToParameter(double position) => startLength + position * (endLength - startLength);
        /// <summary>
        /// Divides by the interval width, which Validate keeps nonzero.
        /// </summary>
        public override double ParameterToPosition(double s) => (s - startLength) / (endLength - startLength);

        /// <summary>
        /// Swapping the interval ends keeps the point set but runs it backwards. Position 0 becomes
        /// the old end point.
        /// </summary>
        public override void Reverse() => SetData(origin, xAxis, yAxis, parameter, endLength, startLength);
        /// <summary>
        /// Positions are mapped to arc parameters and re-validated. Equal positions or ones giving
        /// negative s throw ArgumentException, and from &gt; to yields a reversed piece.
        /// </summary>
        public override void Trim(double from, double to)
        {
            double s0 = PositionToParameter(from), s1 = PositionToParameter(to);
            SetData(origin, xAxis, yAxis, parameter, s0, s1);
        }
        public override ICurve[] Split(double position)
        {
            // A split at or beyond an end returns one unchanged copy instead of a zero-length
            // piece.
            if (position <= 0 || position >= 1) return [(Clothoid)Clone()];
            var a = (Clothoid)Clone(); var b = (Clothoid)Clone(); a.Trim(0, position); b.Trim(position, 1); return [a, b];
        }
        public override ICurve[] Split(double a, double b)
        {
            // Keeps only the cut points inside 0..1, removing duplicates and sorting them.
            // Example: a = 0.25, b = 0.75 gives pieces 0–0.25, 0.25–0.75 and 0.75–1. Giving a = b
            // = 0.5 yields two pieces.
            double[] p = [.. new[] { 0.0, a, b, 1.0 }.Where(v => v >= 0 && v <= 1).Distinct().OrderBy(v => v)];
            var result = new List<ICurve>();
            for (int i = 1; i < p.Length; ++i) { var c = (Clothoid)Clone(); c.Trim(p[i - 1], p[i]); result.Add(c); }
            return result.ToArray();
        }
        /// <summary>
        /// Copies fields directly, bypassing SetData. There is no validation or change
        /// notification, and the copy starts with no cached polyline.
        /// </summary>
        public override IGeoObject Clone() { var r = new Clothoid { origin = origin, xAxis = xAxis, yAxis = yAxis, parameter = parameter, startLength = startLength, endLength = endLength }; r.CopyAttributes(this); return r; }
        public override void CopyGeometry(IGeoObject from) { var o = (Clothoid)from; SetData(o.origin, o.xAxis, o.yAxis, o.parameter, o.startLength, o.endLength); }
        /// <summary>
        /// For a similarity the axes are normalised and their length k moves into a, s0 and s1.
        /// Since k·a·C(ks/(ka)) = k·a·C(s/a) the curve is unchanged and the MaxPhase ratio is
        /// preserved. Example: scaling unit axes by 2 turns a = 100, s 0..100 into a = 200, s
        /// 0..200. Any other map keeps the arc parameters and stores the distorted axes.
        /// </summary>
        public override void Modify(ModOp m)
        {
            var x = m * xAxis; var y = m * yAxis; double s = x.Length;
            if (Math.Abs(s - y.Length) < 1e-10 * s && Math.Abs(x * y) < 1e-10 * s * y.Length)
                SetData(m * origin, x / s, y / s, parameter * s, startLength * s, endLength * s);
            else SetData(m * origin, x, y, parameter, startLength, endLength);
        }
        /// <summary>
        /// Compares 17 evenly spaced positions, so orientation matters, and only another clothoid
        /// can match.
        /// </summary>
        public override bool SameGeometry(ICurve other, double precision)
        {
            if (other is not Clothoid c) return false;
            return Enumerable.Range(0, 17).All(i => (PointAt(i / 16.0) | c.PointAt(i / 16.0)) <= precision);
        }
        /// <summary>
        /// Positions where (P(t) − point)·P'(t) = 0, the feet of perpendiculars. Sign changes are
        /// searched per base subinterval.
        /// </summary>
        public double[] PerpendicularPositions(GeoPoint point)
        {
            double Offset(double t) => (PointAt(t) - point) * DirectionAt(t);
            var roots = new List<double>();
            // Accepts roots with a 1e-10 tolerance beyond the ends and clamps them. A candidate
            // within 1e-8 of an existing root is ignored.
            void AddRoot(double t) { if (t >= -1e-10 && t <= 1 + 1e-10 && !roots.Any(r => Math.Abs(r - t) < 1e-8)) roots.Add(Math.Clamp(t, 0, 1)); }
            double[] b = GetBasePoints();
            for (int i = 1; i < b.Length; ++i)
            {
                double lo = b[i - 1], hi = b[i], fl = Offset(lo), fh = Offset(hi);
                // Exact zeros at a left bound are taken directly, because a product with a zero
                // value would not count as a sign change.
                if (Math.Abs(fl) < 1e-12 * Length) AddRoot(lo);
                if (fl * fh < 0)
                {
                    // Bisection keeps the half whose end values still differ in sign (or touch
                    // zero). After 48 halvings the bracket is far below the 1e-8 duplicate
                    // threshold.
                    for (int k = 0; k < 48; ++k) { double m = (lo + hi) / 2, fm = Offset(m); if (fl * fm <= 0) hi = m; else { lo = m; fl = fm; } }
                    AddRoot((lo + hi) / 2);
                }
            }
            // The loop only tests left bounds, so the far end is checked separately.
            if (Math.Abs(Offset(1)) < 1e-12 * Length) AddRoot(1);
            return [.. roots.OrderBy(t => t)];
        }
        public override double PositionOf(GeoPoint point) => Closest(point, null);
        public override double PositionOf(GeoPoint point, Plane projection) => Closest(point, projection);
        /// <summary>
        /// Returns the position of the smallest squared distance. With a plane, it measures only
        /// the in-plane part of the offset.
        /// </summary>
        private double Closest(GeoPoint point, Plane? projection)
        {
            double D(double t) { var v = PointAt(t) - point; if (projection.HasValue) { var q = projection.Value.Project(v); return q.x * q.x + q.y * q.y; } return v * v; }
            double[] b = GetBasePoints(); double best = 0, bestD = D(0);
            // 2 − φ. The two probes sit at 38.2 % and 61.8 % of the bracket, and each step keeps
            // 61.8 % of it. After 38 steps about 1e-8 of the interval remains.
            const double invPhi = 0.3819660112501051;
            for (int i = 1; i < b.Length; ++i)
            {
                double lo = b[i - 1], hi = b[i];
                for (int k = 0; k < 38; ++k) { double m1 = lo + (hi - lo) * invPhi, m2 = hi - (hi - lo) * invPhi; if (D(m1) < D(m2)) hi = m2; else lo = m1; }
                // The start position seeds the search. Each subinterval then offers its right end
                // and its golden-section minimum.
                foreach (double t in new[] { b[i], (lo + hi) / 2 }) { double d = D(t); if (d < bestD) { bestD = d; best = t; } }
            }
            return best;
        }
        /// <summary>
        /// Positions where x·cos h + y·sin h = 0, meaning the s-derivative of a coordinate
        /// combination with axis weights x, y vanishes.
        /// </summary>
        private IEnumerable<double> DerivativeZeros(double x, double y)
        {
            double a0 = .5 * Math.Pow(Math.Min(startLength, endLength) / parameter, 2), a1 = .5 * Math.Pow(Math.Max(startLength, endLength) / parameter, 2);
            if (Math.Abs(x) + Math.Abs(y) < 1e-30) yield break;
            // With h = atan2(−x, y), cos h = y/r and sin h = −x/r, so the expression is zero.
            // Further zeros repeat every π.
            double angle = Math.Atan2(-x, y);
            // k starts at the first multiple reaching the phase at the smaller end. Example: x =
            // 1, y = 0, a = 100, s 0..300: the angle is −π/2, so h = π/2 gives s = 100·√π ≈ 177.2
            // at position 0.591, and h = 3π/2 > 4.5 stops.
            for (int k = (int)Math.Ceiling((a0 - angle) / Math.PI); angle + k * Math.PI <= a1 + 1e-12; ++k)
            {
                double a = angle + k * Math.PI; if (a < 0) continue;
                // The phase is inverted back to s = a·√(2h) and then to a position.
                double t = ParameterToPosition(parameter * Math.Sqrt(2 * a));
                if (t >= 0 && t <= 1) yield return t;
            }
        }
        public override BoundingCube GetBoundingCube()
        {
            var c = BoundingCube.EmptyBoundingCube; c.MinMax(StartPoint); c.MinMax(EndPoint);
            // Besides the end points, only the interior extrema of each world coordinate can widen
            // the box. These are the zeros of that coordinate's derivative.
            foreach (double t in DerivativeZeros(xAxis.x, yAxis.x).Concat(DerivativeZeros(xAxis.y, yAxis.y)).Concat(DerivativeZeros(xAxis.z, yAxis.z))) c.MinMax(PointAt(t));
            return c;
        }
        BoundingCube ICurve.GetExtent() => GetBoundingCube();
        public override double[] TangentPosition(GeoVector direction)
        {
            var n = GetPlane().Normal; if (Math.Abs(n * direction) > 1e-8 * direction.Length) return Array.Empty<double>();
            // The tangent is parallel to the direction when cos h·(xAxis×d) + sin h·(yAxis×d)
            // vanishes along the normal. Stepping by π also yields opposite tangents.
            var vx = xAxis ^ direction; var vy = yAxis ^ direction;
            return [.. DerivativeZeros(vx * n, vy * n)];
        }
        public override ICurve Approximate(bool linesOnly, double maxError)
        {
            if (!linesOnly) return base.Approximate(false, maxError);
            // A non-positive or non-finite tolerance is replaced by 1e-5 of the length, but never
            // less than 1e-7.
            if (!double.IsFinite(maxError) || maxError <= 0.0) maxError = Math.Max(1e-7, Length * 1e-5);
            // The cache is reused only for an identical tolerance.
            if (displayPoints == null || displayPrecision != maxError)
            {
                var points = new List<GeoPoint> { StartPoint };
                void Subdivide(double lo, double hi, int depth)
                {
                    double s0 = PositionToParameter(lo), s1 = PositionToParameter(hi), h = Math.Abs(s1 - s0);
                    // An upper bound for curvature on the piece is max|s|/a². It is scaled by the
                    // summed axis lengths to allow for frame stretching.
                    double curvature = Math.Max(Math.Abs(s0), Math.Abs(s1)) / parameter / parameter * (xAxis.Length + yAxis.Length);
                    // The sagitta κ·h²/8 bounds the chord error. Example: a = 100, unit axes, s
                    // 0..100 gives 0.02·10000/8 = 25, so the piece is split. Left halves recurse
                    // first, so points are appended in curve order.
                    if (curvature * h * h / 8.0 <= maxError) { points.Add(PointAt(hi)); return; }
                    // The throw leaves the previous cache untouched.
                    if (depth >= 24 || points.Count > 200000) throw new InvalidOperationException("Clothoid approximation exceeds precision limit.");
                    double m = (lo + hi) / 2; Subdivide(lo, m, depth + 1); Subdivide(m, hi, depth + 1);
                }
                Subdivide(0, 1, 0);
                displayPoints = points.ToArray(); displayPrecision = maxError;
            }
            // The polyline receives a copy so it cannot alter the cached points.
            var l = Polyline.Construct(); l.SetPoints((GeoPoint[])displayPoints.Clone(), false); l.CopyAttributes(this); return l;
        }
        public override void FindSnapPoint(SnapPointFinder spf)
        {
            if (!spf.Accept(this)) return;
            if (spf.SnapToObjectSnapPoint) { spf.Check(StartPoint, this, SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint); spf.Check(EndPoint, this, SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint); }
            // The centre snap uses the midpoint by arc length, not by parameter.
            if (spf.SnapToObjectCenter) spf.Check(PointAt(PositionAtLength(Length / 2)), this, SnapPointFinder.DidSnapModes.DidSnapToObjectCenter);
            if (spf.SnapToObjectPoint) spf.Check(PointAt(PositionOf(spf.SourcePoint3D, spf.Projection.ProjectionPlane)), this, SnapPointFinder.DidSnapModes.DidSnapToObjectPoint);
            if (spf.SnapToDropPoint && spf.BasePointValid) foreach (double t in PerpendicularPositions(spf.BasePoint)) spf.Check(PointAt(t), this, SnapPointFinder.DidSnapModes.DidSnapToDropPoint);
        }

        public override UserInterface.IPropertyEntry? GetShowProperties(IFrame frame) => new ClothoidProperties(this, frame);
        /// <summary>
        /// The property entries of the attributes (layer, colour, line width, line pattern) of this clothoid.
        /// </summary>
        internal UserInterface.IPropertyEntry[] GetAttributeProperties(IFrame frame)
        {
            // With no frame or project, it returns no entries. Otherwise it offers line width and
            // line pattern selectors whose change events write back to this clothoid.
            Project project = frame?.Project;
            if (project == null) return new UserInterface.IPropertyEntry[0];
            var width = new Advanced.LineWidthSelectionProperty("Clothoid.LineWidth", project.LineWidthList, LineWidth);
            width.LineWidthChangedEvent += selected => LineWidth = selected;
            var pattern = new Advanced.LinePatternSelectionProperty("Clothoid.LinePattern", project.LinePatternList, LinePattern);
            pattern.LinePatternChangedEvent += selected => LinePattern = selected;
            return new UserInterface.IPropertyEntry[] { width, pattern };
        }
        /// <summary>
        /// A group entry listing the origin, the three editable lengths, a read-only total length
        /// and the attribute entries.
        /// </summary>
        private sealed class ClothoidProperties : UserInterface.PropertyEntryImpl
        {
            private readonly UserInterface.IPropertyEntry[] entries;
            public ClothoidProperties(Clothoid c, IFrame frame) : base(frame)
            {
                resourceIdInternal = "Clothoid.Object"; var props = new List<UserInterface.IPropertyEntry>();
                var p = new UserInterface.GeoPointProperty(frame, "Clothoid.Origin") { OnGetValue = () => c.Origin, OnSetValue = v => c.SetData(v, c.XAxis, c.YAxis, c.Parameter, c.StartLength, c.EndLength) };
                props.Add(p);
                void add(string id, Func<double> get, Action<double>? set)
                {
                    var d = new UserInterface.LengthProperty(frame, id) { OnGetValue = () => get(), ReadOnly = set == null, DeferUpdate = true, PersistentDeferUpdate = true };
                    // Edits go through SetData. An invalid value is discarded, and Refresh shows
                    // the stored values again.
                    if (set != null) d.OnSetValue = v => { try { set(v); } catch (ArgumentException) { } Refresh(); };
                    props.Add(d);
                }
                add("Clothoid.Parameter", () => c.Parameter, v => c.SetData(c.Origin, c.XAxis, c.YAxis, v, c.StartLength, c.EndLength));
                add("Clothoid.StartLength", () => c.StartLength, v => c.SetData(c.Origin, c.XAxis, c.YAxis, c.Parameter, v, c.EndLength));
                add("Clothoid.EndLength", () => c.EndLength, v => c.SetData(c.Origin, c.XAxis, c.YAxis, c.Parameter, c.StartLength, v));
                add("Clothoid.Length", () => c.Length, null);
                // The attribute entries follow the geometry entries.
                entries = Concat(props.ToArray(), c.GetAttributeProperties(frame));
            }
            public override UserInterface.PropertyEntryType Flags => UserInterface.PropertyEntryType.GroupTitle | UserInterface.PropertyEntryType.HasSubEntries;
            public override UserInterface.IPropertyEntry[] SubItems => entries;
        }

        /// <summary>
        /// reads from file
        /// </summary>
        /// <param name="info"></param>
        /// <param name="context"></param>
        protected Clothoid(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            origin = (GeoPoint)info.GetValue("Origin", typeof(GeoPoint))!;
            xAxis = (GeoVector)info.GetValue("XAxis", typeof(GeoVector))!;
            yAxis = (GeoVector)info.GetValue("YAxis", typeof(GeoVector))!;
            parameter = info.GetDouble("Parameter");
            startLength = info.GetDouble("StartLength");
            endLength = info.GetDouble("EndLength");
            // Stored data goes through the same checks as SetData, so an invalid file throws
            // ArgumentException. The display cache starts empty.
            Validate(origin, xAxis, yAxis, parameter, startLength, endLength);
        }

        /// <summary>
        /// writes to file
        /// </summary>
        /// <param name="info"></param>
        /// <param name="context"></param>
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // Keys must match those read by the serialization constructor.
            base.GetObjectData(info, context);
            info.AddValue("Origin", origin);
            info.AddValue("XAxis", xAxis);
            info.AddValue("YAxis", yAxis);
            info.AddValue("Parameter", parameter);
            info.AddValue("StartLength", startLength);
            info.AddValue("EndLength", endLength);
        }

        /// <summary>
        /// creates Json for cut, copy, paste and undo resp. redo
        /// </summary>
        /// <param name="data"></param>
        public override void GetObjectData(IJsonWriteData data)
        {
            base.GetObjectData(data);
            data.AddProperty("Origin", origin);
            data.AddProperty("XAxis", xAxis);
            data.AddProperty("YAxis", yAxis);
            data.AddProperty("Parameter", parameter);
            data.AddProperty("StartLength", startLength);
            data.AddProperty("EndLength", endLength);
            // Unlike the binary form, the JSON form also carries colour, line width and pattern.
            data.AddProperty("ColorDef", ColorDef);
            data.AddProperty("LineWidth", LineWidth);
            data.AddProperty("LinePattern", LinePattern);
        }

        /// <summary>
        /// Reads Json for cut, copy, paste and undo resp. redo
        /// </summary>
        /// <param name="data"></param>
        public override void SetObjectData(IJsonReadData data)
        {
            base.SetObjectData(data);
            origin = data.GetProperty<GeoPoint>("Origin");
            xAxis = data.GetProperty<GeoVector>("XAxis");
            yAxis = data.GetProperty<GeoVector>("YAxis");
            parameter = data.GetProperty<double>("Parameter");
            startLength = data.GetProperty<double>("StartLength");
            endLength = data.GetProperty<double>("EndLength");
            // Attributes absent from the JSON fall back to defaults.
            ColorDef = data.GetPropertyOrDefault<Attribute.ColorDef>("ColorDef");
            LineWidth = data.GetPropertyOrDefault<Attribute.LineWidth>("LineWidth");
            LinePattern = data.GetPropertyOrDefault<Attribute.LinePattern>("LinePattern");
            // Fields were assigned directly, so validation checks the full set here and the cache
            // is cleared afterwards.
            Validate(origin, xAxis, yAxis, parameter, startLength, endLength);
            InvalidateSecondaryData();
        }
    }
}
