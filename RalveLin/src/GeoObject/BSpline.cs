/*
 * Stores a B-spline as degree, poles, optional weights, distinct knots with multiplicities, a
 * periodic flag and a used parameter range startParam..endParam, and maps positions 0..1 linearly
 * onto that range. SetData checks and copies the arrays, then drops the cached flat knot vector.
 * The endpoint setters, Reverse, Modify, CopyGeometry and the trimming helpers all store their
 * results through SetData. PointAt evaluates by de Boor on homogeneous coordinates over the lazily
 * built flat knots. Trim and Split insert the cut knot with Boehm's algorithm and keep one side's
 * poles, and ThroughPoints solves a dense collocation system with MathNet's LU decomposition.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A (rational) B-spline curve given by degree, poles, optional weights, knots and their multiplicities.
    /// The position 0..1 runs over the valid knot range.
    /// </summary>
    [Serializable]
    public class BSpline : GeneralCurve, ICurve, ISerializable
    {
        private int degree;
        private GeoPoint[] poles = new GeoPoint[0];
        /// <summary>
        /// Null means a non-rational curve: PointAt and the split code then take every weight as 1.
        /// </summary>
        private double[] weights;
        private double[] knots = new double[0];
        private int[] multiplicities = new int[0];
        /// <summary>
        /// When set, PointAt wraps pole indices modulo the pole count, and SetData skips the check
        /// of pole count against knot count.
        /// </summary>
        private bool periodic;
        /// <summary>
        /// startParam and endParam are knot values, not positions: position 0 is startParam and
        /// position 1 is endParam.
        /// </summary>
        private double startParam;
        private double endParam;
        /// <summary>
        /// Each knot repeated by its multiplicity; null after InvalidateSecondaryData and rebuilt
        /// on first use by FlatKnots.
        /// </summary>
        [NonSerialized] private double[] flatKnots;

        protected BSpline() { }
        /// <summary>
        /// The spline has no usable geometry until SetData or ThroughPoints is called.
        /// </summary>
        public static BSpline Construct() => new BSpline();

        public int Degree => degree;
        /// <summary>
        /// The array getters return copies, so editing a returned array leaves the curve unchanged;
        /// changes must go back through SetData.
        /// </summary>
        public GeoPoint[] Poles => (GeoPoint[])poles.Clone();
        public double[] Weights => weights == null ? null : (double[])weights.Clone();
        public double[] Knots => (double[])knots.Clone();
        public int[] Multiplicities => (int[])multiplicities.Clone();
        public int PoleCount => poles.Length;
        public bool HasWeights => weights != null;
        public override bool IsClosed => periodic || base.IsClosed;
        /// <summary>
        /// A clamped spline starts at its first pole: setting the start point moves that pole; otherwise the curve is trimmed
        /// (or extended) to the point.
        /// </summary>
        public override GeoPoint StartPoint
        {
            get => PointAt(0.0);
            set
            {
                // The pole is moved only when the start is clamped: not periodic, not trimmed
                // (startParam equals the knot at index degree), and a first knot of multiplicity
                // degree+1, so the curve passes through poles[0]; any other case goes to the base
                // class.
                if (periodic || startParam != KnotStart || multiplicities[0] != degree + 1) { base.StartPoint = value; return; }
                GeoPoint[] p = Poles;
                p[0] = value;
                SetData(degree, p, weights, knots, multiplicities, false, startParam, endParam);
            }
        }
        /// <summary>
        /// Like StartPoint with the last pole.
        /// </summary>
        public override GeoPoint EndPoint
        {
            get => PointAt(1.0);
            set
            {
                // Same test at the end: untrimmed end and a last knot of multiplicity degree+1.
                if (periodic || endParam != KnotEnd || multiplicities[multiplicities.Length - 1] != degree + 1) { base.EndPoint = value; return; }
                GeoPoint[] p = Poles;
                p[p.Length - 1] = value;
                SetData(degree, p, weights, knots, multiplicities, false, startParam, endParam);
            }
        }

        public bool SetData(int degree, GeoPoint[] poles, double[] weights, double[] knots, int[] multiplicities, bool periodic)
        {
            // Example: degree 2, knots {0,1,2}, multiplicities {3,1,3} give flat knots
            // [0,0,0,1,2,2,2]; 7 >= 6, so the range is flat[2]=0 to flat[4]=2, and four poles are
            // needed.
            if (knots == null || multiplicities == null || knots.Length != multiplicities.Length || knots.Length == 0 || degree < 1) return false;
            // the whole knot range: from the knot at index degree to the one at index count - degree - 1 of the flat knots
            List<double> flat = new List<double>();
            for (int i = 0; i < knots.Length; ++i)
                for (int j = 0; j < multiplicities[i]; ++j) flat.Add(knots[i]);
            if (flat.Count < 2 * degree + 2) return false;
            return SetData(degree, poles, weights, knots, multiplicities, periodic, flat[degree], flat[flat.Count - degree - 1]);
        }
        /// <summary>
        /// Like SetData, but the curve runs only from <paramref name="startParam"/> to <paramref name="endParam"/> (knot values).
        /// </summary>
        public bool SetData(int degree, GeoPoint[] poles, double[] weights, double[] knots, int[] multiplicities, bool periodic, double startParam, double endParam)
        {
            // The given range is not checked against the knots here.
            if (poles == null || knots == null || multiplicities == null || knots.Length != multiplicities.Length || degree < 1) return false;
            int sum = 0;
            foreach (int m in multiplicities) sum += m;
            // Non-periodic: four cubic poles need eight flat knots, for example {0,1} with
            // multiplicities {4,4}.
            if (!periodic && sum != poles.Length + degree + 1) return false;
            if (weights != null && weights.Length != poles.Length) return false;
            using (new Changing(this))
            {
                this.degree = degree;
                // Every array is copied, so the caller may reuse its own arrays afterwards.
                this.poles = (GeoPoint[])poles.Clone();
                this.weights = weights == null ? null : (double[])weights.Clone();
                this.knots = (double[])knots.Clone();
                this.multiplicities = (int[])multiplicities.Clone();
                this.periodic = periodic;
                this.startParam = startParam;
                this.endParam = endParam;
                // Knots or multiplicities may have changed, so the flat knot cache must not
                // survive.
                InvalidateSecondaryData();
            }
            return true;
        }
        public void GetData(out int degree, out GeoPoint[] poles, out double[] weights, out double[] knots, out int[] multiplicities)
        {
            degree = this.degree;
            poles = Poles;
            weights = Weights;
            knots = Knots;
            multiplicities = Multiplicities;
        }
        /// <summary>
        /// Interpolating spline through the points (at the given parameters if not null).
        /// </summary>
        public bool ThroughPoints(GeoPoint[] points, int degree, bool closed, double[] parameters = null)
        {
            if (points == null || points.Length < 2) return false;
            List<GeoPoint> pts = new List<GeoPoint>(points);
            // a closed curve ends where it starts (the seam is not made smooth)
            if (closed && (pts[0] | pts[pts.Count - 1]) > Precision.eps) pts.Add(pts[0]);
            // Given parameters are used only if their count matches the points after closing.
            // Otherwise chord lengths: (0,0,0),(3,0,0),(3,4,0) give 0, 3, 7 and after division 0,
            // 3/7, 1.
            if (parameters == null || parameters.Length != pts.Count)
            {
                // chord length parameters in 0..1
                parameters = new double[pts.Count];
                for (int i = 1; i < pts.Count; ++i) parameters[i] = parameters[i - 1] + (pts[i] | pts[i - 1]);
                double total = parameters[parameters.Length - 1];
                // Zero total length means all points coincide; no interpolation is possible.
                if (total <= 0.0) return false;
                for (int i = 1; i < parameters.Length; ++i) parameters[i] /= total;
            }
            // The degree may come back lower: three points with degree 3 give degree 2.
            if (!InterpolateSharedNonPeriodicBasis(new GeoPoint[][] { pts.ToArray() }, degree, parameters, out GeoPoint[][] p, out double[] k, out int[] m, out int d)) return false;
            // Stored as non-periodic even when closed is true.
            return SetData(d, p[0], null, k, m, false);
        }
        /// <summary>
        /// Cubic spline through the points with the given tangent directions there (Hermite): one Bezier piece per
        /// interval, the tangents scaled by the chord length, chord length parametrisation (so the spline is C1).
        /// </summary>
        public bool ThroughPoints(GeoPoint[] points, GeoVector[] directions, int degree, bool closed)
        {
            // Only cubic splines are built, with one direction per point.
            if (points == null || directions == null || points.Length < 2 || points.Length != directions.Length || degree != 3) return false;
            List<GeoPoint> pts = new List<GeoPoint>(points);
            List<GeoVector> dirs = new List<GeoVector>(directions);
            if (closed && (pts[0] | pts[pts.Count - 1]) > Precision.eps)
            {
                pts.Add(pts[0]);
                dirs.Add(dirs[0]);
            }
            int n = pts.Count;
            // One Bezier piece per interval: its start point plus two inner poles, and the last
            // point closes it, so 3 points give 7 poles.
            GeoPoint[] p = new GeoPoint[3 * (n - 1) + 1];
            double[] k = new double[n];
            int[] m = new int[n];
            double total = 0.0;
            for (int i = 1; i < n; ++i) total += pts[i] | pts[i - 1];
            if (total <= 0.0) return false;
            double s = 0.0;
            for (int i = 0; i < n; ++i)
            {
                p[3 * i] = pts[i];
                if (i < n - 1)
                {
                    double l = pts[i + 1] | pts[i];
                    // The inner poles sit a third of the chord along each unit direction. With
                    // knot spans proportional to chord length, the derivative at both sides of a
                    // joint is total times the unit direction, which keeps the joint C1.
                    p[3 * i + 1] = pts[i] + (l / 3.0) * dirs[i].Normalized;
                    p[3 * i + 2] = pts[i + 1] - (l / 3.0) * dirs[i + 1].Normalized;
                }
                if (i > 0) s += pts[i] | pts[i - 1];
                // Knots are the cumulative chord length over total, so they run from 0 to 1.
                k[i] = s / total;
                // End knots have multiplicity 4 (degree+1, clamped) and inner knots 3, so the
                // curve passes through every point. The sum 3n+2 matches 3(n-1)+1 poles plus 4.
                m[i] = (i == 0 || i == n - 1) ? 4 : 3;
            }
            return SetData(3, p, null, k, m, false);
        }
        /// <summary>
        /// Interpolates each row of points with the same (non periodic) knot vector and the given parameters.
        /// </summary>
        public static bool InterpolateSharedNonPeriodicBasis(GeoPoint[][] rows, int degree, double[] parameters, out GeoPoint[][] poles, out double[] knots, out int[] multiplicities, out int resultDegree)
        {
            poles = null;
            knots = null;
            multiplicities = null;
            resultDegree = 0;
            int n = parameters.Length;
            if (n < 2 || degree < 1) return false;
            // Parameters must strictly increase; the negated comparison also rejects NaN.
            for (int i = 1; i < n; ++i) if (!(parameters[i] > parameters[i - 1])) return false;
            // The degree is capped at n-1, because n points cannot carry a higher degree.
            int p = Math.Min(degree, n - 1);
            // clamped knot vector by averaging the parameters
            double[] flat = new double[n + p + 1];
            for (int i = 0; i <= p; ++i)
            {
                flat[i] = parameters[0];
                flat[n + i] = parameters[n - 1];
            }
            // Inner knots are means of p consecutive parameters. For n=4, p=2 and parameters 0,
            // 0.2, 0.6, 1, flat[3] is (0.2+0.6)/2 = 0.4, giving [0,0,0,0.4,1,1,1].
            for (int j = 1; j < n - p; ++j)
            {
                double s = 0.0;
                for (int i = j; i < j + p; ++i) s += parameters[i];
                flat[j + p] = s / p;
            }
            var a = MathNet.Numerics.LinearAlgebra.Matrix<double>.Build.Dense(n, n);
            double[] nb = new double[p + 1];
            for (int i = 0; i < n; ++i)
            {
                // Row i of the collocation matrix holds the p+1 nonzero basis values at
                // parameters[i], starting at the column index Basis returns.
                int first = NurbsSurface.Basis(flat, p, n, parameters[i], nb);
                for (int k = 0; k <= p; ++k) a[i, first + k] = nb[k];
            }
            var lu = a.LU();
            // A near zero determinant means a singular system, and the interpolation fails.
            if (Math.Abs(lu.Determinant) < 1e-300) return false;
            poles = new GeoPoint[rows.Length][];
            // The one LU factorisation is reused for each row and each coordinate.
            for (int r = 0; r < rows.Length; ++r)
            {
                // Every row must have exactly one point per parameter.
                if (rows[r] == null || rows[r].Length != n) return false;
                var bx = MathNet.Numerics.LinearAlgebra.Vector<double>.Build.Dense(n);
                var by = MathNet.Numerics.LinearAlgebra.Vector<double>.Build.Dense(n);
                var bz = MathNet.Numerics.LinearAlgebra.Vector<double>.Build.Dense(n);
                for (int i = 0; i < n; ++i)
                {
                    bx[i] = rows[r][i].x;
                    by[i] = rows[r][i].y;
                    bz[i] = rows[r][i].z;
                }
                var x = lu.Solve(bx);
                var y = lu.Solve(by);
                var z = lu.Solve(bz);
                poles[r] = new GeoPoint[n];
                for (int i = 0; i < n; ++i) poles[r][i] = new GeoPoint(x[i], y[i], z[i]);
            }
            List<double> kn = new List<double>();
            List<int> mu = new List<int>();
            // The flat vector is compressed into distinct knots and multiplicities, using exact
            // equality.
            foreach (double k in flat)
            {
                if (kn.Count > 0 && k == kn[kn.Count - 1]) ++mu[mu.Count - 1];
                else { kn.Add(k); mu.Add(1); }
            }
            knots = kn.ToArray();
            multiplicities = mu.ToArray();
            resultDegree = p;
            return true;
        }

        /// <summary>
        /// A simpler curve (a line) with the same points within <paramref name="precision"/>; false if there is none.
        /// </summary>
        public bool GetSimpleCurve(double precision, out ICurve simpleCurve)
        {
            simpleCurve = null;
            // Needs two or more poles and distinct end poles, so a curve that ends at its start
            // never becomes a line.
            if (poles.Length < 2) return false;
            Line l = Line.MakeLine(poles[0], poles[poles.Length - 1]);
            GeoVector dir = l.EndPoint - l.StartPoint;
            if (dir.IsNullVector()) return false;
            // the curve lies in the convex hull of the poles: all poles on the line means the curve is on it
            foreach (GeoPoint p in poles)
            {
                GeoVector d = p - l.StartPoint;
                // The pole's distance from the line is what remains after subtracting its
                // projection onto dir.
                if ((d - ((d * dir) / (dir * dir)) * dir).Length > precision) return false;
            }
            // the line must also be run through monotonically
            double last = -1.0;
            // 17 samples at positions 0, 1/16 .. 1. A backward step smaller than precision,
            // converted to line position by dividing by the line length, is tolerated.
            for (int i = 0; i <= 16; ++i)
            {
                double pos = l.PositionOf(PointAt(i / 16.0));
                if (pos < last - precision / dir.Length) return false;
                last = pos;
            }
            // The line takes over this curve's attributes.
            l.CopyAttributes(this);
            simpleCurve = l;
            return true;
        }
        protected override void InvalidateSecondaryData()
        {
            base.InvalidateSecondaryData();
            flatKnots = null;
        }
        private double[] FlatKnots
        {
            get
            {
                if (flatKnots == null)
                {
                    List<double> fk = new List<double>();
                    for (int i = 0; i < knots.Length; ++i)
                        for (int j = 0; j < multiplicities[i]; ++j) fk.Add(knots[i]);
                    flatKnots = fk.ToArray();
                }
                return flatKnots;
            }
        }
        private double StartParam => startParam;
        private double EndParam => endParam;
        /// <summary>
        /// KnotStart and KnotEnd bound the full valid knot range, independent of any trim held in
        /// startParam and endParam.
        /// </summary>
        private double KnotStart => FlatKnots[degree];
        private double KnotEnd => FlatKnots[FlatKnots.Length - degree - 1];
        /// <summary>
        /// Example: a range of 2..6 maps position 0.25 to parameter 3.
        /// </summary>
        public override double PositionToParameter(double position) => StartParam + position * (EndParam - StartParam);
        public override double ParameterToPosition(double parameter) => (parameter - StartParam) / (EndParam - StartParam);
        protected override double[] GetBasePoints()
        {
            // Knot values that fall inside the range, as positions, with 0 and 1 added if missing.
            // Knots {0,1,2} over the range 0..2 give 0, 0.5 and 1.
            List<double> res = new List<double>();
            foreach (double k in knots)
            {
                double p = ParameterToPosition(k);
                if (p >= 0.0 && p <= 1.0) res.Add(p);
            }
            if (res.Count == 0 || res[0] > 0.0) res.Insert(0, 0.0);
            if (res[res.Count - 1] < 1.0) res.Add(1.0);
            return res.ToArray();
        }
        /// <summary>
        /// De Boor evaluation in homogeneous coordinates.
        /// </summary>
        public override GeoPoint PointAt(double position)
        {
            double[] fk = FlatKnots;
            double u = PositionToParameter(position);
            int n = poles.Length;
            int span = degree;
            int lastSpan = periodic ? fk.Length - degree - 2 : n - 1; // a periodic spline has a span for every flat knot interval of its range
            while (span < lastSpan && u >= fk[span + 1]) ++span;
            double[] x = new double[degree + 1], y = new double[degree + 1], z = new double[degree + 1], w = new double[degree + 1];
            for (int j = 0; j <= degree; ++j)
            {
                // For a non-periodic curve the index never exceeds n-1, so the modulo only wraps
                // periodic splines.
                int i = (span - degree + j) % n;
                double wi = weights == null ? 1.0 : weights[i];
                x[j] = poles[i].x * wi; y[j] = poles[i].y * wi; z[j] = poles[i].z * wi; w[j] = wi;
            }
            for (int r = 1; r <= degree; ++r)
            {
                // j runs downward so that x[j-1] still holds the previous level when x[j] is
                // blended. A zero-length knot interval gives a = 0.
                for (int j = degree; j >= r; --j)
                {
                    int i = span - degree + j;
                    double d = fk[i + degree - r + 1] - fk[i];
                    double a = d == 0.0 ? 0.0 : (u - fk[i]) / d;
                    x[j] = (1 - a) * x[j - 1] + a * x[j];
                    y[j] = (1 - a) * y[j - 1] + a * y[j];
                    z[j] = (1 - a) * z[j - 1] + a * z[j];
                    w[j] = (1 - a) * w[j - 1] + a * w[j];
                }
            }
            // Dividing by the blended weight turns the homogeneous result back into a point.
            return new GeoPoint(x[degree] / w[degree], y[degree] / w[degree], z[degree] / w[degree]);
        }
        public override GeoVector DirectionAt(double position)
        {
            const double h = 1e-6;
            // Central difference clamped to 0..1, so it is one-sided at the ends. The result is
            // per unit of position and is not normalised.
            double p0 = Math.Max(0.0, position - h), p1 = Math.Min(1.0, position + h);
            return (1.0 / (p1 - p0)) * (PointAt(p1) - PointAt(p0));
        }
        public override void Reverse()
        {
            GeoPoint[] p = Poles;
            Array.Reverse(p);
            double[] w = Weights;
            if (w != null) Array.Reverse(w);
            double[] k = new double[knots.Length];
            int[] m = Multiplicities;
            Array.Reverse(m);
            // Knots are mirrored as s minus the opposite knot: {0,1,3} with s=3 become {0,2,3}.
            // The range [a,b] becomes [s-b, s-a], so old position p is new position 1-p.
            double s = knots[0] + knots[knots.Length - 1];
            for (int i = 0; i < knots.Length; ++i) k[i] = s - knots[knots.Length - 1 - i];
            SetData(degree, p, w, k, m, periodic, s - endParam, s - startParam);
        }
        /// <summary>
        /// Splits the (non periodic) spline at the knot value <paramref name="u"/> by knot insertion (Boehm) up to
        /// multiplicity degree; gives the flat knots and homogeneous poles of both parts.
        /// </summary>
        private void SplitAtParameter(double u, out double[] leftKnots, out double[][] leftPoles, out double[] rightKnots, out double[][] rightPoles)
        {
            if (periodic)
            {
                // the same curve as an open spline: the poles repeated cyclically, one per flat knot interval
                int count = FlatKnots.Length - degree - 1;
                GeoPoint[] open = new GeoPoint[count];
                double[] ow = weights == null ? null : new double[count];
                for (int i = 0; i < count; ++i)
                {
                    open[i] = poles[i % poles.Length];
                    if (ow != null) ow[i] = weights[i % poles.Length];
                }
                BSpline unwrapped = Construct();
                if (!unwrapped.SetData(degree, open, ow, knots, multiplicities, false, startParam, endParam)) throw new InvalidOperationException("periodic spline without enough knots");
                unwrapped.SplitAtParameter(u, out leftKnots, out leftPoles, out rightKnots, out rightPoles);
                return;
            }
            List<double> knotList = new List<double>(FlatKnots);
            List<double[]> pw = new List<double[]>();
            for (int i = 0; i < poles.Length; ++i)
            {
                double w = weights == null ? 1.0 : weights[i];
                pw.Add(new double[] { poles[i].x * w, poles[i].y * w, poles[i].z * w, w });
            }
            int s = 0;
            // s is the multiplicity u already has; knots are inserted until it reaches degree,
            // where a pole lies on the curve at u.
            foreach (double k in knotList) if (k == u) ++s;
            for (int ins = s; ins < degree; ++ins)
            {
                int n = pw.Count;
                int k = degree;
                while (k < n - 1 && u >= knotList[k + 1]) ++k;
                List<double[]> q = new List<double[]>();
                // Boehm insertion adds one pole: poles up to k-degree stay, poles from k+1 shift
                // up by one, and those between are blended with a = (u - t_i)/(t_{i+degree} -
                // t_i).
                for (int i = 0; i <= n; ++i)
                {
                    if (i <= k - degree) q.Add(pw[i]);
                    else if (i >= k + 1) q.Add(pw[i - 1]);
                    else
                    {
                        double a = (u - knotList[i]) / (knotList[i + degree] - knotList[i]);
                        double[] r = new double[4];
                        for (int c = 0; c < 4; ++c) r[c] = a * pw[i][c] + (1 - a) * pw[i - 1][c];
                        q.Add(r);
                    }
                }
                knotList.Insert(k + 1, u);
                pw = q;
            }
            // The left knots end with u at multiplicity degree+1 and the right knots start with it
            // likewise, so both parts are clamped at the cut.
            int last = knotList.LastIndexOf(u), first = knotList.IndexOf(u);
            List<double> lk = knotList.GetRange(0, last + 1);
            lk.Add(u);
            List<double> rk = new List<double> { u };
            rk.AddRange(knotList.GetRange(first, knotList.Count - first));
            // Pole counts follow from the knot counts. The two sets share the pole at u: degree 1
            // split at 0.5 gives poles 0,1 on the left and 1,2 on the right.
            int leftCount = lk.Count - degree - 1, rightCount = rk.Count - degree - 1;
            leftKnots = lk.ToArray();
            rightKnots = rk.ToArray();
            leftPoles = pw.GetRange(0, leftCount).ToArray();
            rightPoles = pw.GetRange(pw.Count - rightCount, rightCount).ToArray();
        }
        /// <summary>
        /// Sets the geometry from flat knots and homogeneous poles.
        /// </summary>
        private void SetFromHomogeneous(double[] flat, double[][] pw)
        {
            List<double> k = new List<double>();
            List<int> m = new List<int>();
            foreach (double v in flat)
            {
                // Flat knots are merged back into distinct values with multiplicities.
                if (k.Count > 0 && k[k.Count - 1] == v) ++m[m.Count - 1];
                else { k.Add(v); m.Add(1); }
            }
            GeoPoint[] p = new GeoPoint[pw.Length];
            // Weights are kept only if the curve was rational before.
            double[] w = weights == null ? null : new double[pw.Length];
            for (int i = 0; i < pw.Length; ++i)
            {
                p[i] = new GeoPoint(pw[i][0] / pw[i][3], pw[i][1] / pw[i][3], pw[i][2] / pw[i][3]);
                if (w != null) w[i] = pw[i][3];
            }
            // Stored as non-periodic, with the range reset to the full new knot range.
            SetData(degree, p, w, k.ToArray(), m.ToArray(), false);
        }
        public override void Trim(double startPos, double endPos)
        {
            if (startPos > endPos)
            {
                // A reversed interval is trimmed in order and then reversed, so the result runs
                // from startPos to endPos.
                Trim(endPos, startPos);
                Reverse();
                return;
            }
            // Both parameters are taken from the original range before any split. Splitting keeps
            // knot values, so u0 stays valid after the first cut resets the range.
            double u0 = PositionToParameter(startPos), u1 = PositionToParameter(endPos);
            // Cut at the end only if it lies inside the knot range.
            if (u1 < KnotEnd)
            {
                SplitAtParameter(u1, out double[] lk, out double[][] lp, out double[] _, out double[][] _);
                SetFromHomogeneous(lk, lp);
            }
            if (u0 > KnotStart)
            {
                // The start cut works on the curve already cut at u1.
                SplitAtParameter(u0, out double[] _, out double[][] _, out double[] rk, out double[][] rp);
                SetFromHomogeneous(rk, rp);
            }
        }
        public override ICurve[] Split(double position)
        {
            // A position at or outside the ends gives one clone instead of two parts.
            if (position <= 0.0 || position >= 1.0) return new ICurve[] { (ICurve)Clone() };
            BSpline b1 = (BSpline)Clone(), b2 = (BSpline)Clone();
            b1.Trim(0.0, position);
            b2.Trim(position, 1.0);
            return new ICurve[] { b1, b2 };
        }
        public override IGeoObject Clone()
        {
            BSpline res = Construct();
            // Fields are set directly; the flat knot cache stays null and is rebuilt on first use.
            res.degree = degree;
            res.poles = (GeoPoint[])poles.Clone();
            res.weights = weights == null ? null : (double[])weights.Clone();
            res.knots = (double[])knots.Clone();
            res.multiplicities = (int[])multiplicities.Clone();
            res.periodic = periodic;
            res.startParam = startParam;
            res.endParam = endParam;
            res.CopyAttributes(this);
            return res;
        }
        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            BSpline o = (BSpline)toCopyFrom;
            // Through SetData, so the arrays of the source are copied, not shared.
            SetData(o.degree, o.poles, o.weights, o.knots, o.multiplicities, o.periodic, o.startParam, o.endParam);
        }
        public override void Modify(ModOp m)
        {
            // Only the poles are transformed, with weights and knots kept: a B-spline moves with
            // its poles under the affine ModOp.
            GeoPoint[] p = new GeoPoint[poles.Length];
            for (int i = 0; i < p.Length; ++i) p[i] = m * poles[i];
            SetData(degree, p, weights, knots, multiplicities, periodic, startParam, endParam);
        }
        public override ICurve2D GetProjectedCurve(Plane p)
        {
            // a parallel projection is affine: project the poles
            GeoPoint2D[] p2d = new GeoPoint2D[poles.Length];
            for (int i = 0; i < poles.Length; ++i) p2d[i] = p.Project(poles[i]);
            return new BSpline2D(p2d, weights, knots, multiplicities, degree, periodic, StartParam, EndParam);
        }
        public override BoundingCube GetBoundingCube()
        {
            // the curve lies in the convex hull of its poles
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            // The box covers all poles, so it can be larger than the curve, and larger still than
            // a trimmed range of it.
            foreach (GeoPoint p in poles) res.MinMax(p);
            return res;
        }

        /// <summary>
        /// flatKnots is not stored; it is rebuilt from knots and multiplicities on first use.
        /// </summary>
        protected BSpline(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            degree = info.GetInt32("Degree");
            poles = (GeoPoint[])info.GetValue("Poles", typeof(GeoPoint[]));
            weights = (double[])info.GetValue("Weights", typeof(double[]));
            knots = (double[])info.GetValue("Knots", typeof(double[]));
            multiplicities = (int[])info.GetValue("Multiplicities", typeof(int[]));
            periodic = info.GetBoolean("Periodic");
            startParam = info.GetDouble("StartParam");
            endParam = info.GetDouble("EndParam");
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            // The key names must match those read by the serialization constructor.
            info.AddValue("Degree", degree);
            info.AddValue("Poles", poles);
            info.AddValue("Weights", weights);
            info.AddValue("Knots", knots);
            info.AddValue("Multiplicities", multiplicities);
            info.AddValue("Periodic", periodic);
            info.AddValue("StartParam", startParam);
            info.AddValue("EndParam", endParam);
        }
    }
}
