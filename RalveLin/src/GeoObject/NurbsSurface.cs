/*
 * Represents a tensor-product B-spline surface, made rational by an optional weight grid, through
 * a pole grid, knot vectors stored with their repetitions, a degree and a periodic flag per
 * direction. The data constructors clone what they are given and expand distinct knots with
 * multiplicities through Flatten. The interpolating constructor computes averaged chord-length
 * parameters, interpolates every row in v through BSpline, and then interpolates the columns of
 * those row poles in u. Evaluation always goes through Basis, which finds the knot span and the
 * degree+1 non-zero basis values. PointAt and IsoCurve blend the poles with those values, using
 * the weights as homogeneous factors. ScaleKnots, Modify and ReverseOrientation change the stored
 * arrays in place, while the public getters hand out cloned arrays.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Tensor product (rational) B-spline surface. Poles[i,j]: i runs in u, j in v. The knot vectors
    /// are kept with their repetitions (UKnots, VKnots).
    /// </summary>
    [Serializable]
    public class NurbsSurface : ISurfaceImpl, ISerializable
    {
        /// <summary>
        /// Indexed [u, v]; the pole counts in both directions bound the span search in Basis.
        /// </summary>
        private GeoPoint[,] poles;
        /// <summary>
        /// Null means non-rational: PointAt and IsoCurve then use 1 for every weight.
        /// </summary>
        private double[,] weights;
        /// <summary>
        /// Flattened knots; the usable range is uKnots[uDegree]..uKnots[Length - uDegree - 1], e.g.
        /// degree 2 and {0,0,0,1,2,2,2} give 0..2.
        /// </summary>
        private double[] uKnots;
        private double[] vKnots;
        private int uDegree;
        private int vDegree;
        /// <summary>
        /// Only read by UPeriod/VPeriod, the periodic queries and the iso curves handed out by
        /// IsoCurve.
        /// </summary>
        private bool uPeriodic;
        private bool vPeriodic;

        /// <summary>
        /// Distinct knots with multiplicities are expanded first, e.g. knots {0, 1} with mults {3,
        /// 3} become {0,0,0,1,1,1}.
        /// </summary>
        public NurbsSurface(GeoPoint[,] poles, double[,] weights, double[] uKnots, double[] vKnots, int[] uMults, int[] vMults, int uDegree, int vDegree, bool uPeriodic, bool vPeriodic)
            : this(poles, weights, Flatten(uKnots, uMults), Flatten(vKnots, vMults), uDegree, vDegree, uPeriodic, vPeriodic)
        {
        }
        public NurbsSurface(GeoPoint[,] poles, double[,] weights, double[] uKnots, double[] vKnots, int uDegree, int vDegree, bool uPeriodic, bool vPeriodic)
        {
            // Clones keep later changes to the caller's arrays out of this surface; a null weight
            // grid stays null.
            this.poles = (GeoPoint[,])poles.Clone();
            this.weights = weights == null ? null : (double[,])weights.Clone();
            this.uKnots = (double[])uKnots.Clone();
            this.vKnots = (double[])vKnots.Clone();
            this.uDegree = uDegree;
            this.vDegree = vDegree;
            this.uPeriodic = uPeriodic;
            this.vPeriodic = vPeriodic;
        }
        /// <summary>
        /// Non-rational form: no weights are stored.
        /// </summary>
        public NurbsSurface(GeoPoint[,] poles, int uDegree, int vDegree, double[] uKnots, double[] vKnots, bool uPeriodic, bool vPeriodic)
            : this(poles, null, uKnots, vKnots, uDegree, vDegree, uPeriodic, vPeriodic)
        {
        }
        /// <summary>
        /// Surface interpolating the grid of points.
        /// </summary>
        public NurbsSurface(GeoPoint[,] throughPoints, int uDegree, int vDegree, bool uPeriodic, bool vPeriodic)
        {
            // With a closed direction, the grid gets one extra row (column) copied from the first
            // by the modulo, e.g. 4 rows with uPeriodic become 5 with row 4 equal to row 0.
            if (uPeriodic || vPeriodic)
            {
                // closed in that direction: the first row (column) is repeated at the end, the surface passes through it again
                int cu = throughPoints.GetLength(0) + (uPeriodic ? 1 : 0), cv = throughPoints.GetLength(1) + (vPeriodic ? 1 : 0);
                GeoPoint[,] closedGrid = new GeoPoint[cu, cv];
                for (int i = 0; i < cu; ++i)
                    for (int j = 0; j < cv; ++j) closedGrid[i, j] = throughPoints[i % throughPoints.GetLength(0), j % throughPoints.GetLength(1)];
                throughPoints = closedGrid;
            }
            // Counts taken after closing, so they include the repeated row or column.
            int nu = throughPoints.GetLength(0), nv = throughPoints.GetLength(1);
            double[] uPar = AverageChordParameters(throughPoints, true), vPar = AverageChordParameters(throughPoints, false);
            // interpolate the rows in v, then the columns of the resulting poles in u
            GeoPoint[][] rows = new GeoPoint[nu][];
            for (int i = 0; i < nu; ++i)
            {
                rows[i] = new GeoPoint[nv];
                for (int j = 0; j < nv; ++j) rows[i][j] = throughPoints[i, j];
            }
            // One shared parameter set vPar for all rows makes every row curve come out on the
            // same knots (vk, vm) and degree vd, so q[i][j] is a regular grid; failure throws
            // instead of leaving a half-built surface.
            if (!BSpline.InterpolateSharedNonPeriodicBasis(rows, vDegree, vPar, out GeoPoint[][] q, out double[] vk, out int[] vm, out int vd)) throw new ArgumentException("NurbsSurface: interpolation failed");
            // Transpose the row poles so that each column j can be interpolated along u with uPar.
            GeoPoint[][] columns = new GeoPoint[nv][];
            for (int j = 0; j < nv; ++j)
            {
                columns[j] = new GeoPoint[nu];
                for (int i = 0; i < nu; ++i) columns[j][i] = q[i][j];
            }
            if (!BSpline.InterpolateSharedNonPeriodicBasis(columns, uDegree, uPar, out GeoPoint[][] p, out double[] uk, out int[] um, out int ud)) throw new ArgumentException("NurbsSurface: interpolation failed");
            // p is indexed [column][row] and is turned back into the [u, v] layout.
            poles = new GeoPoint[nu, nv];
            for (int i = 0; i < nu; ++i)
                for (int j = 0; j < nv; ++j) poles[i, j] = p[j][i];
            uKnots = Flatten(uk, um);
            vKnots = Flatten(vk, vm);
            // The degrees reported by the interpolation are stored, not the requested ones.
            this.uDegree = ud;
            this.vDegree = vd;
        }
        /// <summary>
        /// Parameters 0..1 of the grid lines in u (alongU) or v: chord lengths averaged over all rows resp. columns.
        /// </summary>
        private static double[] AverageChordParameters(GeoPoint[,] points, bool alongU)
        {
            // n grid lines along the chosen direction, m lines across it; each of the m lines adds
            // its normalized cumulative chord lengths divided by m, so res is their average.
            int n = points.GetLength(alongU ? 0 : 1), m = points.GetLength(alongU ? 1 : 0);
            double[] res = new double[n];
            for (int k = 0; k < m; ++k)
            {
                double total = 0.0;
                double[] d = new double[n];
                for (int i = 1; i < n; ++i)
                {
                    // The | operator gives the distance between two points.
                    d[i] = alongU ? points[i, k] | points[i - 1, k] : points[k, i] | points[k, i - 1];
                    total += d[i];
                }
                double s = 0.0;
                for (int i = 1; i < n; ++i)
                {
                    // A line of zero total length counts as evenly spaced so that it does not
                    // divide by zero; e.g. n = 3 with chords 1 and 3 gives steps 0.25 and 1.0.
                    s += total > 0.0 ? d[i] / total : 1.0 / (n - 1);
                    res[i] += s / m;
                }
            }
            // res[0] stays 0, and the last value is set to exactly 1 so that rounding in the sums
            // cannot leave it slightly off.
            res[n - 1] = 1.0;
            return res;
        }
        /// <summary>
        /// Each knots[i] is repeated mults[i] times; mults needs at least as many entries as knots.
        /// </summary>
        private static double[] Flatten(double[] knots, int[] mults)
        {
            List<double> res = new List<double>();
            for (int i = 0; i < knots.Length; ++i)
                for (int j = 0; j < mults[i]; ++j) res.Add(knots[i]);
            return res.ToArray();
        }

        public GeoPoint[,] Poles => (GeoPoint[,])poles.Clone();
        public double[,] Weights => weights == null ? null : (double[,])weights.Clone();
        public double[] UKnots => (double[])uKnots.Clone();
        public double[] VKnots => (double[])vKnots.Clone();
        public int UDegree => uDegree;
        public int VDegree => vDegree;
        public override bool IsUPeriodic => uPeriodic;
        public override bool IsVPeriodic => vPeriodic;
        /// <summary>
        /// Length of the usable knot range when periodic, 0 otherwise.
        /// </summary>
        public override double UPeriod => uPeriodic ? uKnots[uKnots.Length - uDegree - 1] - uKnots[uDegree] : 0.0;
        public override double VPeriod => vPeriodic ? vKnots[vKnots.Length - vDegree - 1] - vKnots[vDegree] : 0.0;

        /// <summary>
        /// Maps the knots linearly onto [umin, umax] and [vmin, vmax].
        /// </summary>
        public void ScaleKnots(double umin, double umax, double vmin, double vmax)
        {
            // Maps the usable range of each knot vector linearly onto the target, e.g. degree 2
            // {0,0,0,1,2,2,2} onto 0..1 gives {0,0,0,0.5,1,1,1}; the end knots outside that range
            // move by the same linear map.
            Scale(uKnots, uDegree, umin, umax);
            Scale(vKnots, vDegree, vmin, vmax);
        }
        private static void Scale(double[] knots, int degree, double min, double max)
        {
            double k0 = knots[degree], k1 = knots[knots.Length - degree - 1];
            for (int i = 0; i < knots.Length; ++i) knots[i] = min + (knots[i] - k0) * (max - min) / (k1 - k0);
        }
        /// <summary>
        /// The usable range is the knot span between index degree and Length - degree - 1 of the
        /// flattened vector.
        /// </summary>
        public override void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax)
        {
            umin = uKnots[uDegree];
            umax = uKnots[uKnots.Length - uDegree - 1];
            vmin = vKnots[vDegree];
            vmax = vKnots[vKnots.Length - vDegree - 1];
        }
        /// <summary>
        /// Values of the degree+1 non vanishing basis functions at t, returns the first index.
        /// </summary>
        internal static int Basis(double[] knots, int degree, int count, double t, double[] n)
        {
            // The span search starts at degree and stops at count - 1, so t at or beyond the end
            // stays in the last span. For degree 2, count 4 and knots {0,0,0,1,2,2,2}, t = 1.5
            // gives span 3 and returns 1 (poles 1..3), while t = 0.5 gives span 2 and returns 0.
            int span = degree;
            while (span < count - 1 && t >= knots[span + 1]) ++span;
            double[] left = new double[degree + 1], right = new double[degree + 1];
            // Triangular recurrence: each degree j builds the j+1 values from the j values of the
            // previous degree, in place in n, which needs degree+1 entries.
            n[0] = 1.0;
            for (int j = 1; j <= degree; ++j)
            {
                left[j] = t - knots[span + 1 - j];
                right[j] = knots[span + j] - t;
                double saved = 0.0;
                for (int r = 0; r < j; ++r)
                {
                    double d = right[r + 1] + left[j - r];
                    // Repeated knots make the denominator zero; that term then contributes 0
                    // instead of dividing by zero.
                    double temp = d == 0.0 ? 0.0 : n[r] / d;
                    n[r] = saved + right[r + 1] * temp;
                    saved = left[j - r] * temp;
                }
                n[j] = saved;
            }
            return span - degree;
        }
        public override GeoPoint PointAt(GeoPoint2D uv)
        {
            int nu = poles.GetLength(0), nv = poles.GetLength(1);
            double[] bu = new double[uDegree + 1], bv = new double[vDegree + 1];
            // Only the degree+1 poles starting at iu (in u) and iv (in v) influence the point.
            int iu = Basis(uKnots, uDegree, nu, uv.x, bu), iv = Basis(vKnots, vDegree, nv, uv.y, bv);
            double x = 0, y = 0, z = 0, w = 0;
            for (int i = 0; i <= uDegree; ++i)
            {
                for (int j = 0; j <= vDegree; ++j)
                {
                    int pi = (iu + i) % nu, pj = (iv + j) % nv;
                    // Basis value times weight; the point is the weighted sum divided by the
                    // summed factors w, which for a non-rational surface is the sum of the basis
                    // values.
                    double f = bu[i] * bv[j] * (weights == null ? 1.0 : weights[pi, pj]);
                    GeoPoint p = poles[pi, pj];
                    x += f * p.x; y += f * p.y; z += f * p.z; w += f;
                }
            }
            return new GeoPoint(x / w, y / w, z / w);
        }
        public override GeoVector UDirection(GeoPoint2D uv)
        {
            // Central difference of PointAt with step 1e-6, so each call costs two surface
            // evaluations.
            const double h = 1e-6;
            return (1.0 / (2 * h)) * (PointAt(new GeoPoint2D(uv.x + h, uv.y)) - PointAt(new GeoPoint2D(uv.x - h, uv.y)));
        }
        public override GeoVector VDirection(GeoPoint2D uv)
        {
            const double h = 1e-6;
            return (1.0 / (2 * h)) * (PointAt(new GeoPoint2D(uv.x, uv.y + h)) - PointAt(new GeoPoint2D(uv.x, uv.y - h)));
        }
        /// <summary>
        /// The iso curve of the surface at the parameter value <paramref name="t"/> in u (uIso) or v: blending the
        /// rows of homogeneous poles with the basis functions at t gives the poles of the curve.
        /// </summary>
        private BSpline IsoCurve(double t, bool uIso)
        {
            // For uIso the u basis at t blends each column j of poles into one curve pole, giving
            // a curve along v; for v it is the other way round.
            int nu = poles.GetLength(0), nv = poles.GetLength(1);
            int deg = uIso ? uDegree : vDegree, count = uIso ? nu : nv, other = uIso ? nv : nu;
            double[] b = new double[deg + 1];
            int first = Basis(uIso ? uKnots : vKnots, deg, count, t, b);
            GeoPoint[] p = new GeoPoint[other];
            double[] w = new double[other];
            for (int j = 0; j < other; ++j)
            {
                double x = 0, y = 0, z = 0, ww = 0;
                for (int i = 0; i <= deg; ++i)
                {
                    int k = (first + i) % count;
                    GeoPoint q = uIso ? poles[k, j] : poles[j, k];
                    double f = b[i] * (weights == null ? 1.0 : (uIso ? weights[k, j] : weights[j, k]));
                    // Sums are homogeneous (weight times point); dividing by ww gives the
                    // Cartesian pole, and ww becomes its weight.
                    x += f * q.x; y += f * q.y; z += f * q.z; ww += f;
                }
                p[j] = new GeoPoint(x / ww, y / ww, z / ww);
                w[j] = ww;
            }
            // The flattened knots of the other direction are regrouped by exact equality, e.g.
            // {0,0,0,1,2,2,2} becomes knots {0,1,2} with mults {3,1,3}.
            double[] flat = uIso ? vKnots : uKnots;
            List<double> knots = new List<double>();
            List<int> mults = new List<int>();
            foreach (double k in flat)
            {
                if (knots.Count > 0 && knots[knots.Count - 1] == k) ++mults[mults.Count - 1];
                else { knots.Add(k); mults.Add(1); }
            }
            BSpline res = BSpline.Construct();
            // Weights are passed only when the surface is rational, so a non-rational surface
            // gives a non-rational curve.
            res.SetData(uIso ? vDegree : uDegree, p, weights == null ? null : w, knots.ToArray(), mults.ToArray(), uIso ? vPeriodic : uPeriodic);
            return res;
        }
        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            BSpline res = IsoCurve(u, true);
            // The surface parameter bounds are converted into curve positions before trimming the
            // iso curve.
            res.Trim(res.ParameterToPosition(vmin), res.ParameterToPosition(vmax));
            return res;
        }
        public override ICurve FixedV(double v, double umin, double umax)
        {
            BSpline res = IsoCurve(v, false);
            res.Trim(res.ParameterToPosition(umin), res.ParameterToPosition(umax));
            return res;
        }
        /// <summary>
        /// The constructor clones all arrays, so the copy shares no arrays with this surface.
        /// </summary>
        public override ISurface Clone() => new NurbsSurface(poles, weights, uKnots, vKnots, uDegree, vDegree, uPeriodic, vPeriodic);
        public override void CopyData(ISurface copyFrom)
        {
            // Any other surface type makes this cast throw InvalidCastException.
            NurbsSurface o = (NurbsSurface)copyFrom;
            poles = (GeoPoint[,])o.poles.Clone();
            weights = o.weights == null ? null : (double[,])o.weights.Clone();
            uKnots = (double[])o.uKnots.Clone();
            vKnots = (double[])o.vKnots.Clone();
            uDegree = o.uDegree;
            vDegree = o.vDegree;
            uPeriodic = o.uPeriodic;
            vPeriodic = o.vPeriodic;
        }
        public override void Modify(ModOp m)
        {
            // Only the poles are transformed; knots and weights stay as they are.
            for (int i = 0; i < poles.GetLength(0); ++i)
                for (int j = 0; j < poles.GetLength(1); ++j) poles[i, j] = m * poles[i, j];
        }
        public override ModOp2D ReverseOrientation()
        {
            // reverse the v direction: poles and knots mirrored, v -> vmin + vmax - v
            int nu = poles.GetLength(0), nv = poles.GetLength(1);
            GeoPoint[,] p = new GeoPoint[nu, nv];
            double[,] w = weights == null ? null : new double[nu, nv];
            for (int i = 0; i < nu; ++i)
            {
                for (int j = 0; j < nv; ++j)
                {
                    p[i, j] = poles[i, nv - 1 - j];
                    if (w != null) w[i, j] = weights[i, nv - 1 - j];
                }
            }
            // Knots are mirrored around their midpoint: k[i] = s - vKnots[Length-1-i], e.g.
            // {0,0,0,1,3,3,3} with s = 3 becomes {0,0,0,2,3,3,3}.
            double s = vKnots[0] + vKnots[vKnots.Length - 1];
            double[] k = new double[vKnots.Length];
            for (int i = 0; i < k.Length; ++i) k[i] = s - vKnots[vKnots.Length - 1 - i];
            poles = p;
            weights = w;
            vKnots = k;
            // The ModOp2D with rows (1, 0, 0) and (0, -1, s) maps an old (u, v) to (u, s - v).
            return new ModOp2D(1.0, 0.0, 0.0, 0.0, -1.0, s);
        }

        protected NurbsSurface(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            // Keys must match the names written in GetObjectData; Weights may come back null.
            poles = (GeoPoint[,])info.GetValue("Poles", typeof(GeoPoint[,]));
            weights = (double[,])info.GetValue("Weights", typeof(double[,]));
            uKnots = (double[])info.GetValue("UKnots", typeof(double[]));
            vKnots = (double[])info.GetValue("VKnots", typeof(double[]));
            uDegree = info.GetInt32("UDegree");
            vDegree = info.GetInt32("VDegree");
            uPeriodic = info.GetBoolean("UPeriodic");
            vPeriodic = info.GetBoolean("VPeriodic");
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Poles", poles);
            info.AddValue("Weights", weights);
            info.AddValue("UKnots", uKnots);
            info.AddValue("VKnots", vKnots);
            info.AddValue("UDegree", uDegree);
            info.AddValue("VDegree", vDegree);
            info.AddValue("UPeriodic", uPeriodic);
            info.AddValue("VPeriodic", vPeriodic);
        }
    }
}
