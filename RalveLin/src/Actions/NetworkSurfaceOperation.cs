using System;
using System.Collections.Generic;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    /// <summary>
    /// A surface through two families of curves (a network of sections): a Gordon surface with
    /// linear blending. The curves of the first family run in u and follow each other in v, the
    /// curves of the second family run in v and follow each other in u; every curve of one family
    /// must cross every curve of the other. The blended surface is sampled and interpolated by a
    /// NURBS surface, which becomes the one face of the shell.
    /// </summary>
    public static class NetworkSurfaceOperation
    {
        private const int SamplesPerSpan = 4;

        public static bool TryCreate(IList<ICurve> firstDirection, IList<ICurve> secondDirection, Project project, out Shell shell, out string error)
        {
            shell = null;
            error = null;
            int m = firstDirection?.Count ?? 0, n = secondDirection?.Count ?? 0;
            if (m < 2 || n < 2)
            {
                error = StringTable.GetString("Constr.NetworkSurface.Error.NeedTwo");
                return false;
            }
            // the crossing of first curve i and second curve j, as parameters on both curves
            double[,] s = new double[m, n], t = new double[m, n];
            GeoPoint[,] crossing = new GeoPoint[m, n];
            BoundingCube extent = BoundingCube.EmptyBoundingCube;
            foreach (ICurve c in firstDirection) extent.MinMax(c.GetExtent());
            double tolerance = Math.Max(Precision.eps, extent.IsEmpty ? 0.0 : 1e-4 * extent.Size);
            for (int i = 0; i < m; i++)
            {
                for (int j = 0; j < n; j++)
                {
                    if (!TryCross(firstDirection[i], secondDirection[j], (double)j / (n - 1), (double)i / (m - 1), tolerance, out s[i, j], out t[i, j]))
                    {
                        error = StringTable.GetString("Constr.NetworkSurface.Error.Invalid");
                        return false;
                    }
                    crossing[i, j] = firstDirection[i].PointAt(s[i, j]);
                }
            }
            int nu = SamplesPerSpan * (n - 1) + 1, nv = SamplesPerSpan * (m - 1) + 1;
            GeoPoint[,] grid = new GeoPoint[nu, nv];
            for (int a = 0; a < nu; a++)
            {
                double u = (double)a / (nu - 1);
                for (int b = 0; b < nv; b++)
                {
                    double v = (double)b / (nv - 1);
                    grid[a, b] = Blend(firstDirection, secondDirection, s, t, crossing, u, v);
                }
            }
            try
            {
                NurbsSurface surface = new NurbsSurface(grid, Math.Min(3, nu - 1), Math.Min(3, nv - 1), false, false);
                surface.GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax);
                Face face = Face.MakeFace(surface, new BoundingRect(umin, vmin, umax, vmax));
                shell = Shell.MakeShell(new[] { face });
                project?.SetDefaults(shell);
                return true;
            }
            catch (Exception ex) when (ex is ArgumentException || ex is ApplicationException || ex is InvalidOperationException)
            {
                error = ex.Message;
                return false;
            }
        }

        /// <summary>The crossing of two curves found by alternating projections from the given start parameters.</summary>
        private static bool TryCross(ICurve first, ICurve second, double s0, double t0, double tolerance, out double s, out double t)
        {
            s = first.PositionOf(second.PointAt(t0));
            t = second.PositionOf(first.PointAt(s0));
            for (int k = 0; k < 50; k++)
            {
                t = second.PositionOf(first.PointAt(s));
                s = first.PositionOf(second.PointAt(t));
                if ((first.PointAt(s) | second.PointAt(t)) < tolerance) break;
            }
            return double.IsFinite(s) && double.IsFinite(t) && (first.PointAt(s) | second.PointAt(t)) < tolerance;
        }

        /// <summary>The Gordon surface point at (u, v): the curves of both families, each reparametrized so that it passes
        /// its crossings at the grid values, blended linearly between neighbours, minus the blend of the crossings.</summary>
        private static GeoPoint Blend(IList<ICurve> first, IList<ICurve> second, double[,] s, double[,] t, GeoPoint[,] crossing, double u, double v)
        {
            int m = first.Count, n = second.Count;
            Span(u, n, out int j0, out double fu);
            Span(v, m, out int i0, out double fv);
            GeoVector sum = GeoVector.NullVector;
            // first family, at v between curves i0 and i0 + 1
            for (int k = 0; k < 2; k++)
            {
                int i = i0 + k;
                double weight = k == 0 ? 1 - fv : fv;
                double si = s[i, j0] + fu * (s[i, j0 + 1] - s[i, j0]);
                sum = sum + weight * (first[i].PointAt(si) - GeoPoint.Origin);
            }
            // second family, at u between curves j0 and j0 + 1
            for (int k = 0; k < 2; k++)
            {
                int j = j0 + k;
                double weight = k == 0 ? 1 - fu : fu;
                double tj = t[i0, j] + fv * (t[i0 + 1, j] - t[i0, j]);
                sum = sum + weight * (second[j].PointAt(tj) - GeoPoint.Origin);
            }
            // the crossings, blended in both directions
            for (int a = 0; a < 2; a++)
            {
                for (int b = 0; b < 2; b++)
                {
                    double weight = (a == 0 ? 1 - fv : fv) * (b == 0 ? 1 - fu : fu);
                    sum = sum - weight * (crossing[i0 + a, j0 + b] - GeoPoint.Origin);
                }
            }
            return GeoPoint.Origin + sum;
        }

        /// <summary>The span of <paramref name="count"/> - 1 equal spans on 0..1 that holds <paramref name="x"/>, and the position in it.</summary>
        private static void Span(double x, int count, out int index, out double fraction)
        {
            double scaled = x * (count - 1);
            index = Math.Min(count - 2, Math.Max(0, (int)Math.Floor(scaled)));
            fraction = scaled - index;
        }
    }
}
