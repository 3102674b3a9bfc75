using System;
using System.Collections.Generic;

namespace RalveLin.Actions
{
    /// <summary>
    /// Constructions with 2D curves for the draft line action.
    /// </summary>
    public static class Curves2D
    {
        /// <summary>The lines tangent to both curves, as pairs of points (on the first, on the second),
        /// sorted by their nearness to the pick points.</summary>
        /// <remarks>A tangent line touches curve1 at s and curve2 at t where the connection of both points is parallel
        /// to both tangents. These (s, t) are found by Newton's method from a grid of start values; closed curves
        /// wrap around, open curves must keep their parameters within 0..1.</remarks>
        public static GeoPoint2D[] TangentLines(ICurve2D curve1, ICurve2D curve2, GeoPoint2D pick1, GeoPoint2D pick2)
        {
            if (curve1 == null || curve2 == null) return new GeoPoint2D[0];
            const int seeds = 12;
            double tolerance = Math.Max(curve1.Length, curve2.Length) * 1e-9 + Precision.eps;
            List<(GeoPoint2D first, GeoPoint2D second)> found = new List<(GeoPoint2D, GeoPoint2D)>();
            for (int i = 0; i <= seeds; i++)
            {
                for (int j = 0; j <= seeds; j++)
                {
                    if (!Solve(curve1, curve2, (double)i / seeds, (double)j / seeds, out double s, out double t)) continue;
                    GeoPoint2D a = curve1.PointAt(s), b = curve2.PointAt(t);
                    if ((a | b) < tolerance) continue;
                    if (found.Exists(f => (f.first | a) < tolerance * 100 && (f.second | b) < tolerance * 100)) continue;
                    found.Add((a, b));
                }
            }
            found.Sort((x, y) => ((x.first | pick1) + (x.second | pick2)).CompareTo((y.first | pick1) + (y.second | pick2)));
            List<GeoPoint2D> res = new List<GeoPoint2D>();
            foreach ((GeoPoint2D first, GeoPoint2D second) in found)
            {
                res.Add(first);
                res.Add(second);
            }
            return res.ToArray();
        }

        /// <summary>f(s, t) = (T1(s) x d, T2(t) x d) with d = P2(t) - P1(s), both zero on a common tangent.</summary>
        private static bool Evaluate(ICurve2D c1, ICurve2D c2, double s, double t, out double f1, out double f2)
        {
            GeoVector2D d = c2.PointAt(t) - c1.PointAt(s);
            GeoVector2D t1 = c1.DirectionAt(s), t2 = c2.DirectionAt(t);
            double l1 = t1.Length, l2 = t2.Length, ld = d.Length;
            f1 = f2 = 0.0;
            if (l1 == 0.0 || l2 == 0.0 || ld == 0.0) return false;
            f1 = (t1.x * d.y - t1.y * d.x) / (l1 * ld);
            f2 = (t2.x * d.y - t2.y * d.x) / (l2 * ld);
            return true;
        }

        private static bool Solve(ICurve2D c1, ICurve2D c2, double s, double t, out double sRes, out double tRes)
        {
            sRes = s;
            tRes = t;
            const double h = 1e-7;
            for (int k = 0; k < 40; k++)
            {
                if (!Evaluate(c1, c2, s, t, out double f1, out double f2)) return false;
                if (Math.Abs(f1) < 1e-12 && Math.Abs(f2) < 1e-12) break;
                if (!Evaluate(c1, c2, s + h, t, out double f1s, out double f2s) || !Evaluate(c1, c2, s, t + h, out double f1t, out double f2t)) return false;
                double a = (f1s - f1) / h, b = (f1t - f1) / h, c = (f2s - f2) / h, d = (f2t - f2) / h;
                double det = a * d - b * c;
                if (Math.Abs(det) < 1e-15) return false;
                s -= (f1 * d - b * f2) / det;
                t -= (a * f2 - c * f1) / det;
                if (!Within(c1, ref s) || !Within(c2, ref t)) return false;
            }
            if (!Evaluate(c1, c2, s, t, out double r1, out double r2) || Math.Abs(r1) > 1e-9 || Math.Abs(r2) > 1e-9) return false;
            sRes = s;
            tRes = t;
            return true;
        }

        /// <summary>Wraps the parameter of a closed curve into 0..1; false if the parameter leaves an open curve.</summary>
        private static bool Within(ICurve2D curve, ref double position)
        {
            if (double.IsNaN(position) || double.IsInfinity(position)) return false;
            if (curve.IsClosed)
            {
                position -= Math.Floor(position);
                return true;
            }
            return position >= -1e-9 && position <= 1.0 + 1e-9;
        }
    }
}
