/*
 * Stores a planar B-spline as poles, optional weights, distinct knot values with multiplicities
 * and a degree, and uses only the knot interval startParam..endParam, onto which positions 0..1
 * map linearly. The interpolating constructors get the poles by solving one linear system on a
 * clamped knot vector built from the parameters. Evaluation first runs Prepare, which expands the
 * knots and, for periodic curves, wraps knots and poles; the result is cached in non-serialized
 * fields. FindSpan and BasisAt then give the basis values that Evaluate combines with weights into
 * a point and a derivative. Copy, Reverse and Move reset flatKnots so the cache is rebuilt, and
 * also call ClearTriangulation.
 */
using System;
using System.Collections.Generic;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// A (rational) B-spline curve in the plane. Knots are given as distinct values with multiplicities; the curve is used
    /// between StartParam and EndParam (knot values), which ICurve2D positions 0..1 map onto linearly.
    /// </summary>
    [Serializable]
    public class BSpline2D : GeneralCurve2D
    {
        /// <summary>
        /// Control points; constructors and Copy store their own copy, so later changes to the
        /// caller's array don't reach the curve.
        /// </summary>
        private GeoPoint2D[] poles;
        /// <summary>
        /// One weight per pole, or null for a non-rational spline, which evaluation treats as all
        /// weights being 1.
        /// </summary>
        private double[] weights;
        /// <summary>
        /// Distinct knot values in order; knots[i] appears multiplicities[i] times in the expanded
        /// knot vector that Prepare builds.
        /// </summary>
        private double[] knots;
        private int[] multiplicities;
        private int degree;
        /// <summary>
        /// When set, Prepare extends knots and poles periodically so that the curve closes on
        /// itself.
        /// </summary>
        private bool periodic;
        /// <summary>
        /// The knot interval in use: with 2..6, position 0.25 evaluates at knot value 3.
        /// </summary>
        private double startParam;
        private double endParam;
        // expanded (flat) knot vector and the poles/weights used for evaluation (periodic curves wrapped)
        [NonSerialized]
        private double[] flatKnots;
        [NonSerialized]
        private GeoPoint2D[] evalPoles;
        [NonSerialized]
        private double[] evalWeights;

        /// <summary>
        /// Every array is cloned, so the new curve shares no storage with the caller or with
        /// another curve passed in through Clone.
        /// </summary>
        public BSpline2D(GeoPoint2D[] poles, double[] weights, double[] knots, int[] multiplicities, int degree, bool periodic, double startParam, double endParam)
        {
            this.poles = (GeoPoint2D[])poles.Clone();
            this.weights = weights == null ? null : (double[])weights.Clone();
            this.knots = (double[])knots.Clone();
            this.multiplicities = (int[])multiplicities.Clone();
            this.degree = degree;
            this.periodic = periodic;
            this.startParam = startParam;
            this.endParam = endParam;
        }
        /// <summary>
        /// Non-periodic spline used over its full knot range, from the first knot to the last.
        /// </summary>
        public BSpline2D(GeoPoint2D[] poles, double[] weights, double[] knots, int[] multiplicities, int degree)
            : this(poles, weights, knots, multiplicities, degree, false, knots[0], knots[knots.Length - 1])
        {
        }
        /// <summary>
        /// Same as above, with the periodic flag chosen by the caller.
        /// </summary>
        public BSpline2D(GeoPoint2D[] poles, double[] weights, double[] knots, int[] multiplicities, int degree, bool periodic)
            : this(poles, weights, knots, multiplicities, degree, periodic, knots[0], knots[knots.Length - 1])
        {
        }
        /// <summary>
        /// The spline of the given degree through the points, parameterized by chord length. A periodic spline is closed
        /// (the first point is repeated at the end if needed).
        /// </summary>
        public BSpline2D(GeoPoint2D[] throughPoints, int degree, bool periodic)
        {
            // Copied into a list so that a closing point can be appended without touching the
            // caller's array.
            List<GeoPoint2D> pts = new List<GeoPoint2D>(throughPoints);
            // The closing point is added only when the ends differ, so input that is already
            // closed gets no duplicate. The result is still stored as non-periodic, because
            // Interpolate clears the flag.
            if (periodic && (pts[0] | pts[pts.Count - 1]) > 0.0) pts.Add(pts[0]);
            double[] pars = new double[pts.Count];
            // Cumulative chord length: the points (0,0), (3,4), (3,10) give 0, 5, 11.
            for (int i = 1; i < pts.Count; i++) pars[i] = pars[i - 1] + (pts[i] | pts[i - 1]);
            double total = pars[pars.Length - 1];
            // Scaled to 0..1, so the example becomes 0, 5/11, 1. If all points coincide the total
            // is 0, and uniform values i/(n-1) take its place.
            for (int i = 1; i < pars.Length; i++) pars[i] = total > 0 ? pars[i] / total : (double)i / (pars.Length - 1);
            Interpolate(pts.ToArray(), pars, degree);
        }
        /// <summary>
        /// The spline of the given degree that passes through points[i] at the knot value parameters[i].
        /// </summary>
        public BSpline2D(GeoPoint2D[] points, double[] parameters, int degree)
        {
            Interpolate(points, parameters, degree);
        }
        /// <summary>
        /// Global interpolation: builds a clamped knot vector, fills the collocation matrix, solves
        /// it for x and y using one LU factorisation, then compacts the knot vector into distinct
        /// values with multiplicities. The parameters should be ascending, because the span search
        /// relies on sorted knots.
        /// </summary>
        private void Interpolate(GeoPoint2D[] points, double[] parameters, int degree)
        {
            int n = points.Length;
            // Below two points no curve exists, and the degree cap that follows would be zero or
            // negative.
            if (n < 2) throw new ArgumentException("BSpline2D: at least two points are needed");
            // n poles support at most degree n-1, so two points with degree 3 give a straight line
            // of degree 1.
            int p = Math.Min(degree, n - 1);
            // knot vector by averaging the parameters (clamped)
            double[] flat = new double[n + p + 1];
            // The end parameters are each repeated p+1 times, which makes the curve start exactly
            // at the first point and end at the last.
            for (int i = 0; i <= p; i++)
            {
                flat[i] = parameters[0];
                flat[n + i] = parameters[n - 1];
            }
            // Inner knots are averages of p consecutive parameters. For p=2 and parameters 0, .3,
            // .6, 1, the single inner knot is (.3+.6)/2 = .45, giving 0,0,0,.45,1,1,1.
            for (int j = 1; j < n - p; j++)
            {
                double s = 0.0;
                for (int i = j; i < j + p; i++) s += parameters[i];
                flat[j + p] = s / p;
            }
            // Row i holds the p+1 non-zero basis values at parameters[i], placed in the columns of
            // the poles they weight, so that row times poles equals points[i].
            var a = MathNet.Numerics.LinearAlgebra.Matrix<double>.Build.Dense(n, n);
            for (int i = 0; i < n; i++)
            {
                double[] nb = BasisFunctions(flat, p, n, parameters[i], out int span);
                // span - p is the first pole that influences the curve at this parameter.
                for (int k = 0; k <= p; k++) a[i, span - p + k] = nb[k];
            }
            var bx = MathNet.Numerics.LinearAlgebra.Vector<double>.Build.Dense(n);
            var by = MathNet.Numerics.LinearAlgebra.Vector<double>.Build.Dense(n);
            for (int i = 0; i < n; i++)
            {
                bx[i] = points[i].x;
                by[i] = points[i].y;
            }
            var lu = a.LU();
            var x = lu.Solve(bx);
            var y = lu.Solve(by);
            poles = new GeoPoint2D[n];
            for (int i = 0; i < n; i++) poles[i] = new GeoPoint2D(x[i], y[i]);
            // An interpolated curve has no weights and is not periodic.
            weights = null;
            this.degree = p;
            periodic = false;
            // distinct knots with multiplicities
            List<double> kn = new List<double>();
            List<int> mu = new List<int>();
            // Equal consecutive values are merged: 0,0,0,.45,1,1,1 becomes knots 0,.45,1 with
            // multiplicities 3,1,3. Exact comparison works here because the repeated end knots are
            // copies of the same value.
            foreach (double k in flat)
            {
                if (kn.Count > 0 && k == kn[kn.Count - 1]) mu[mu.Count - 1]++;
                else
                {
                    kn.Add(k);
                    mu.Add(1);
                }
            }
            knots = kn.ToArray();
            multiplicities = mu.ToArray();
            // The whole interpolated range is used, so position 0 is the first point and position
            // 1 the last.
            startParam = parameters[0];
            endParam = parameters[n - 1];
        }
        /// <summary>
        /// The accessors return copies, so outside edits can't change the poles without the
        /// evaluation cache being reset.
        /// </summary>
        public GeoPoint2D[] Poles => (GeoPoint2D[])poles.Clone();
        public double[] Weights => weights == null ? null : (double[])weights.Clone();
        public double[] Knots => (double[])knots.Clone();
        public double StartParam => startParam;
        public double EndParam => endParam;

        /// <summary>
        /// Builds the evaluation data once. A non-null flatKnots marks it as done, so the check on
        /// that single field guards all three cached arrays.
        /// </summary>
        private void Prepare()
        {
            if (flatKnots != null) return;
            List<double> flat = new List<double>();
            // Expansion by multiplicity: knots 0,1,2 with multiplicities 3,1,3 give 0,0,0,1,2,2,2.
            for (int i = 0; i < knots.Length; i++)
                for (int j = 0; j < multiplicities[i]; j++) flat.Add(knots[i]);
            List<GeoPoint2D> ep = new List<GeoPoint2D>(poles);
            List<double> ew = weights == null ? null : new List<double>(weights);
            if (periodic)
            {
                // one period of flat knots (without the closing knot), extended periodically on both sides,
                // and the first poles repeated at the end
                double period = knots[knots.Length - 1] - knots[0];
                List<double> pk = new List<double>();
                // The last knot is left out, since it marks the start of the next period.
                for (int i = 0; i < knots.Length - 1; i++)
                    for (int j = 0; j < multiplicities[i]; j++) pk.Add(knots[i]);
                int L = pk.Count;
                // Evaluation uses poles.Length+degree poles, so it needs that count plus degree+1
                // knots.
                int count = poles.Length + 2 * degree + 1;
                flat = new List<double>();
                for (int j = 0; j < count; j++)
                {
                    // q counts from the period start and is negative for the degree knots before
                    // it; f is the number of whole periods to shift. With period 4, pk 0,1,2,3 and
                    // degree 2, q=-2 gives f=-1 and pk[2]-4 = -2, while q=5 gives f=1 and pk[1]+4
                    // = 5.
                    int q = j - degree;
                    int f = (int)Math.Floor((double)q / L);
                    flat.Add(pk[q - f * L] + f * period);
                }
                // The first degree poles and weights are appended again, so the last spans reuse
                // the starting poles and the curve joins up. The modulo keeps the index valid even
                // when there are fewer poles than the degree.
                for (int i = 0; i < degree; i++)
                {
                    ep.Add(poles[i % poles.Length]);
                    if (ew != null) ew.Add(weights[i % poles.Length]);
                }
            }
            flatKnots = flat.ToArray();
            evalPoles = ep.ToArray();
            evalWeights = ew == null ? null : ew.ToArray();
        }
        /// <summary>
        /// The p+1 non-zero basis functions at u and the knot span index.
        /// </summary>
        private static double[] BasisFunctions(double[] U, int p, int nPoles, double u, out int span)
        {
            span = FindSpan(U, p, nPoles, u);
            return BasisAt(U, p, span, u);
        }
        /// <summary>
        /// Builds the degree-0 to degree-p basis values in place, one degree at a time; left and
        /// right hold the distances from u to the neighbouring knots. A zero denominator, caused by
        /// repeated knots, contributes 0 instead of a division.
        /// </summary>
        private static double[] BasisAt(double[] U, int p, int span, double u)
        {
            double[] N = new double[p + 1];
            double[] left = new double[p + 1], right = new double[p + 1];
            N[0] = 1.0;
            for (int j = 1; j <= p; j++)
            {
                left[j] = u - U[span + 1 - j];
                right[j] = U[span + j] - u;
                double saved = 0.0;
                for (int r = 0; r < j; r++)
                {
                    double den = right[r + 1] + left[j - r];
                    double temp = den == 0.0 ? 0.0 : N[r] / den;
                    N[r] = saved + right[r + 1] * temp;
                    saved = left[j - r] * temp;
                }
                N[j] = saved;
            }
            return N;
        }
        /// <summary>
        /// Binary search for the i with U[i] &lt;= u &lt; U[i+1], kept between p and nPoles-1 so
        /// that the p+1 basis indices stay inside the poles. With U = 0,0,0,.45,1,1,1, p=2 and 4
        /// poles: u=.2 gives 2, and u=1 hits the first test and gives 3, so the end value falls
        /// into the last span instead of past it.
        /// </summary>
        private static int FindSpan(double[] U, int p, int nPoles, double u)
        {
            int n = nPoles - 1;
            if (u >= U[n + 1]) return n;
            if (u <= U[p]) return p;
            int low = p, high = n + 1, mid = (low + high) / 2;
            while (u < U[mid] || u >= U[mid + 1])
            {
                if (u < U[mid]) high = mid;
                else low = mid;
                mid = (low + high) / 2;
            }
            return mid;
        }
        /// <summary>
        /// Point and first derivative (with respect to the knot parameter) at knot value u.
        /// </summary>
        private void Evaluate(double u, out GeoPoint2D point, out GeoVector2D deriv)
        {
            Prepare();
            int p = degree;
            int n = evalPoles.Length;
            double[] N = BasisFunctions(flatKnots, p, n, u, out int span);
            double[] dN = new double[p + 1];
            // A degree-0 spline is piecewise constant, so every dN stays zero.
            if (p > 0)
            {
                // The degree p-1 values are computed in the same span as the degree p values,
                // which is what the derivative formula needs.
                double[] Nm = BasisAt(flatKnots, p - 1, span, u);
                // derivative of N(i,p) from N(i,p-1) and N(i+1,p-1)
                for (int k = 0; k <= p; k++)
                {
                    int i = span - p + k;
                    double a = 0.0, b = 0.0;
                    // N(i,p-1) has index k-1 in Nm, N(i+1,p-1) index k
                    double ni = (k - 1 >= 0 && k - 1 <= p - 1) ? Nm[k - 1] : 0.0;
                    double ni1 = (k <= p - 1) ? Nm[k] : 0.0;
                    // N'(i,p) = p/(U[i+p]-U[i])·N(i,p-1) - p/(U[i+p+1]-U[i+1])·N(i+1,p-1). A
                    // zero-length interval from repeated knots drops its term.
                    double d1 = flatKnots[i + p] - flatKnots[i];
                    double d2 = flatKnots[i + p + 1] - flatKnots[i + 1];
                    if (d1 != 0.0) a = p / d1 * ni;
                    if (d2 != 0.0) b = p / d2 * ni1;
                    dN[k] = a - b;
                }
            }
            double x = 0, y = 0, w = 0, dx = 0, dy = 0, dw = 0;
            for (int k = 0; k <= p; k++)
            {
                int i = span - p + k;
                double wi = evalWeights == null ? 1.0 : evalWeights[i];
                x += N[k] * wi * evalPoles[i].x;
                y += N[k] * wi * evalPoles[i].y;
                w += N[k] * wi;
                dx += dN[k] * wi * evalPoles[i].x;
                dy += dN[k] * wi * evalPoles[i].y;
                dw += dN[k] * wi;
            }
            point = new GeoPoint2D(x / w, y / w);
            deriv = new GeoVector2D((dx * w - x * dw) / (w * w), (dy * w - y * dw) / (w * w));
        }
        /// <summary>
        /// Maps the position linearly to a knot value: with range 2..6, position 0.5 evaluates at
        /// 4.
        /// </summary>
        public override GeoPoint2D PointAt(double Position)
        {
            Evaluate(startParam + Position * (endParam - startParam), out GeoPoint2D p, out GeoVector2D _);
            return p;
        }
        public override GeoVector2D DirectionAt(double Position)
        {
            Evaluate(startParam + Position * (endParam - startParam), out GeoPoint2D _, out GeoVector2D d);
            // Chain rule: d/dPosition = (endParam-startParam)·d/du, so with range 2..6 the knot
            // derivative is scaled by 4.
            return (endParam - startParam) * d;
        }
        /// <summary>
        /// About two samples per pole and degree, kept between 8 and 256: 10 poles of degree 3 give
        /// 60.
        /// </summary>
        protected override int InitialSampleCount => Math.Max(8, Math.Min(256, 2 * poles.Length * Math.Max(1, degree)));
        /// <summary>
        /// Knot values as positions: knot 4 in range 2..6 gives 0.5. Knots outside the used range
        /// map outside 0..1.
        /// </summary>
        protected override IEnumerable<double> PieceBreaks => Array.ConvertAll(knots, k => (k - startParam) / (endParam - startParam));
        public override ICurve2D Clone()
        {
            return new BSpline2D(poles, weights, knots, multiplicities, degree, periodic, startParam, endParam);
        }
        /// <summary>
        /// The cast requires a BSpline2D source. The cache is reset so that evaluation uses the
        /// copied data.
        /// </summary>
        public override void Copy(ICurve2D toCopyFrom)
        {
            BSpline2D b = (BSpline2D)toCopyFrom;
            poles = (GeoPoint2D[])b.poles.Clone();
            weights = b.weights == null ? null : (double[])b.weights.Clone();
            knots = (double[])b.knots.Clone();
            multiplicities = (int[])b.multiplicities.Clone();
            degree = b.degree;
            periodic = b.periodic;
            startParam = b.startParam;
            endParam = b.endParam;
            flatKnots = null;
            ClearTriangulation();
        }
        /// <summary>
        /// Reverses poles, weights and knots (a knot k becomes first + last - k).
        /// </summary>
        public override void Reverse()
        {
            Array.Reverse(poles);
            if (weights != null) Array.Reverse(weights);
            double k0 = knots[0], k1 = knots[knots.Length - 1];
            double[] nk = new double[knots.Length];
            for (int i = 0; i < knots.Length; i++) nk[i] = k0 + k1 - knots[knots.Length - 1 - i];
            knots = nk;
            Array.Reverse(multiplicities);
            double s = k0 + k1 - endParam, e = k0 + k1 - startParam;
            startParam = s;
            endParam = e;
            flatKnots = null;
            ClearTriangulation();
        }
        /// <summary>
        /// A spline point is a weighted average of its poles, so for an affine map it is enough to
        /// map the poles, keeping weights and knots. This curve stays unchanged.
        /// </summary>
        public override ICurve2D GetModified(ModOp2D m)
        {
            GeoPoint2D[] np = new GeoPoint2D[poles.Length];
            for (int i = 0; i < poles.Length; i++) np[i] = m * poles[i];
            return new BSpline2D(np, weights, knots, multiplicities, degree, periodic, startParam, endParam);
        }
        /// <summary>
        /// evalPoles is a separate copy, so flatKnots must be reset before evaluation sees the
        /// shift.
        /// </summary>
        public override void Move(double x, double y)
        {
            for (int i = 0; i < poles.Length; i++) poles[i] = new GeoPoint2D(poles[i].x + x, poles[i].y + y);
            flatKnots = null;
            ClearTriangulation();
        }
        /// <summary>
        /// The same spline used on a part of its parameter range.
        /// </summary>
        public override ICurve2D Trim(double StartPos, double EndPos)
        {
            if (StartPos == EndPos) return null;
            double s = startParam + StartPos * (endParam - startParam);
            double e = startParam + EndPos * (endParam - startParam);
            BSpline2D res = new BSpline2D(poles, weights, knots, multiplicities, degree, periodic, Math.Min(s, e), Math.Max(s, e));
            if (s > e) res.Reverse();
            return res;
        }
        /// <summary>
        /// The spline restricted to the knot values <paramref name="from"/>..<paramref name="to"/> with positions 0..1.
        /// </summary>
        public bool TryGetNormalizedIntegrationSpan(double from, double to, out BSpline2D segment)
        {
            segment = null;
            if (!(to > from) || double.IsNaN(from) || double.IsNaN(to)) return false;
            segment = new BSpline2D(poles, weights, knots, multiplicities, degree, periodic, from, to);
            return true;
        }
        public override IGeoObject MakeGeoObject(Plane p)
        {
            // Each pole is lifted into 3D through the plane; degree, weights, knots,
            // multiplicities and range are passed on as they are.
            GeoPoint[] p3 = new GeoPoint[poles.Length];
            for (int i = 0; i < poles.Length; i++) p3[i] = p.ToGlobal(poles[i]);
            BSpline res = BSpline.Construct();
            res.SetData(degree, p3, weights, knots, multiplicities, periodic, startParam, endParam);
            return res;
        }
    }
}
