/*
 * Finds where surfaces meet: whole intersection curves of two surfaces, one curve through given
 * points, and the common point of three surfaces. The internal Intersect first tries closed forms
 * for plane, cylinder and sphere pairs and clips those unbounded curves to both parameter
 * rectangles. Other pairs are traced by March, which gathers start points from seeds and a grid,
 * refines them with CommonPoint and follows each with Trace, a predictor-corrector walk along n1 ×
 * n2. The public overloads wrap this and add seed parameters, or pick and trim the best-fitting
 * curve. Periodic surfaces are handled by moving uv by whole periods through SurfaceHelper and
 * InBounds.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Intersections between surfaces.
    /// </summary>
    public static class Surfaces
    {
        /// <summary>
        /// The intersection curves of two surfaces within the given parameter bounds, with their 2D curves
        /// on both surfaces. <paramref name="seeds"/> are known points of the intersection (e.g. the ends).
        /// </summary>
        public static bool Intersect(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, List<GeoPoint> seeds,
            out ICurve[] curves3D, out ICurve2D[] curvesOnSurface1, out ICurve2D[] curvesOnSurface2,
            out double[,] parameters3D, out double[,] parametersOnSurface1, out double[,] parametersOnSurface2,
            out GeoPoint2D[] seedsOnSurface1, out GeoPoint2D[] seedsOnSurface2, double precision)
        {
            // The seeds also serve as start points for tracing; extremePositions is passed as
            // null.
            IDualSurfaceCurve[] dual = Intersect(surface1, bounds1, surface2, bounds2, seeds, null, precision);
            // m is the seed count, 0 for null seeds; the parameter tables are curves × seeds.
            int n = dual.Length, m = seeds == null ? 0 : seeds.Count;
            curves3D = new ICurve[n];
            curvesOnSurface1 = new ICurve2D[n];
            curvesOnSurface2 = new ICurve2D[n];
            parameters3D = new double[n, m];
            parametersOnSurface1 = new double[n, m];
            parametersOnSurface2 = new double[n, m];
            seedsOnSurface1 = new GeoPoint2D[m];
            seedsOnSurface2 = new GeoPoint2D[m];
            for (int j = 0; j < m; ++j)
            {
                seedsOnSurface1[j] = surface1.PositionOf(seeds[j]);
                seedsOnSurface2[j] = surface2.PositionOf(seeds[j]);
                // Seeds are moved by whole periods toward the bounds, so their uv fall in the same
                // period range as the bounds.
                if (!bounds1.IsEmpty()) SurfaceHelper.AdjustPeriodic(surface1, bounds1, ref seedsOnSurface1[j]);
                if (!bounds2.IsEmpty()) SurfaceHelper.AdjustPeriodic(surface2, bounds2, ref seedsOnSurface2[j]);
            }
            // A seed counts as on a curve within ten times the precision, but never less than
            // Precision.eps.
            double tol = Math.Max(10.0 * precision, Precision.eps);
            for (int i = 0; i < n; ++i)
            {
                curves3D[i] = dual[i].Curve3D;
                curvesOnSurface1[i] = dual[i].Curve2D1;
                curvesOnSurface2[i] = dual[i].Curve2D2;
                for (int j = 0; j < m; ++j)
                {
                    // double.MinValue: the seed is not on this curve
                    double pos = curves3D[i].PositionOf(seeds[j]);
                    // The position may overshoot 0..1 by 1e-6 for seeds at the curve ends, and the
                    // curve point at that position must also lie within tol of the seed.
                    bool on = pos >= -1e-6 && pos <= 1.0 + 1e-6 && (curves3D[i].PointAt(pos) | seeds[j]) <= tol;
                    parameters3D[i, j] = on ? pos : double.MinValue;
                    parametersOnSurface1[i, j] = on ? ParameterOnCurve2D(curvesOnSurface1[i], pos, seedsOnSurface1[j]) : double.MinValue;
                    parametersOnSurface2[i, j] = on ? ParameterOnCurve2D(curvesOnSurface2[i], pos, seedsOnSurface2[j]) : double.MinValue;
                }
            }
            // Reports success in every case, including when no curve is found (n = 0).
            return true;
        }
        /// <summary>
        /// The position on the 2D curve of a point at <paramref name="pos3D"/> of the 3D curve: the same for the projected curves
        /// (they share the 3D curve's parameter), else the position of the (u,v) point.
        /// </summary>
        private static double ParameterOnCurve2D(ICurve2D curve, double pos3D, GeoPoint2D uv)
        {
            if (curve == null) return double.MinValue;
            // Projected curves share the 3D curve's parameter, so the 3D position is reused; other
            // 2D curves are searched for the seed's uv.
            if (curve is ProjectedCurve || curve is InterpolatedDualSurfaceCurve.ProjectedCurve) return pos3D;
            return curve.PositionOf(uv);
        }
        /// <summary>
        /// The intersection curve of the two surfaces through the given points (e.g. from the first to the second point);
        /// null if there is none.
        /// </summary>
        public static ICurve Intersect(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, List<GeoPoint> points)
        {
            if (points == null || points.Count == 0) return null;
            // Precision.eps is used as the tracing precision.
            IDualSurfaceCurve[] dual = Intersect(surface1, bounds1, surface2, bounds2, points, null, Precision.eps);
            ICurve best = null;
            double bestError = double.MaxValue;
            foreach (IDualSurfaceCurve d in dual)
            {
                double error = 0.0;
                // A curve's error is the largest distance of any given point from its nearest
                // point on the curve; the curve with the smallest such error wins.
                foreach (GeoPoint p in points) error = Math.Max(error, d.Curve3D.PointAt(d.Curve3D.PositionOf(p)) | p);
                if (error < bestError)
                {
                    bestError = error;
                    best = d.Curve3D;
                }
            }
            // The best curve is rejected if some point lies farther than max(1000·eps, 1e-6) from
            // it.
            if (best == null || bestError > Math.Max(1e3 * Precision.eps, 1e-6)) return null;
            ICurve res = best.Clone();
            if (points.Count < 2) return res;
            // The curve is cut from the first to the last point; points in between only matter for
            // choosing the curve.
            double p1 = res.PositionOf(points[0]), p2 = res.PositionOf(points[points.Count - 1]);
            if (p1 > p2)
            {
                if (res.IsClosed && res is Ellipse) p2 += 1.0; // runs forward across the seam of the closed curve
                else
                {
                    // Reversing mirrors the positions, e.g. 0.7 and 0.2 become 0.3 and 0.8, so the
                    // ends are in increasing order.
                    res.Reverse();
                    p1 = 1.0 - p1;
                    p2 = 1.0 - p2;
                }
            }
            // Coinciding ends give null rather than a zero-length curve.
            if (Math.Abs(p2 - p1) < 1e-12) return null;
            res.Trim(p1, p2);
            return res;
        }
        /// <summary>
        /// The common point of three surfaces near <paramref name="point"/>, with its (u,v) on each surface.
        /// </summary>
        public static bool IntersectThreeSurfaces(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, ISurface surface3, BoundingRect bounds3,
            ref GeoPoint point, out GeoPoint2D uv1, out GeoPoint2D uv2, out GeoPoint2D uv3)
        {
            return NewtonIntersect(surface1, bounds1, surface2, bounds2, surface3, bounds3, ref point, out uv1, out uv2, out uv3);
        }
        /// <summary>
        /// Newton iteration for the common point of three surfaces, starting at <paramref name="point"/>.
        /// </summary>
        public static bool NewtonIntersect(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, ISurface surface3, BoundingRect bounds3,
            ref GeoPoint point, out GeoPoint2D uv1, out GeoPoint2D uv2, out GeoPoint2D uv3)
        {
            // Starting uv on each surface is the foot of the given point, moved into the period
            // range of its bounds where bounds are given.
            uv1 = surface1.PositionOf(point);
            uv2 = surface2.PositionOf(point);
            uv3 = surface3.PositionOf(point);
            if (!bounds1.IsEmpty()) SurfaceHelper.AdjustPeriodic(surface1, bounds1, ref uv1);
            if (!bounds2.IsEmpty()) SurfaceHelper.AdjustPeriodic(surface2, bounds2, ref uv2);
            if (!bounds3.IsEmpty()) SurfaceHelper.AdjustPeriodic(surface3, bounds3, ref uv3);
            // At most 32 Newton steps; success only when both gaps are below eps/1000, otherwise
            // false with point left as given.
            for (int k = 0; k < 32; ++k)
            {
                // S1 - S2 = 0 and S1 - S3 = 0: six equations in (u1,v1,u2,v2,u3,v3)
                surface1.DerivationAt(uv1, out GeoPoint p1, out GeoVector su1, out GeoVector sv1);
                surface2.DerivationAt(uv2, out GeoPoint p2, out GeoVector su2, out GeoVector sv2);
                surface3.DerivationAt(uv3, out GeoPoint p3, out GeoVector su3, out GeoVector sv3);
                GeoVector f1 = p1 - p2, f2 = p1 - p3;
                if (f1.Length < Precision.eps * 1e-3 && f2.Length < Precision.eps * 1e-3)
                {
                    point = p1;
                    return true;
                }
                // Jacobian: rows 0–2 hold the derivatives of S1−S2 over (u1,v1,u2,v2), rows 3–5
                // those of S1−S3 over (u1,v1,u3,v3).
                var a = MathNet.Numerics.LinearAlgebra.Matrix<double>.Build.Dense(6, 6);
                var b = MathNet.Numerics.LinearAlgebra.Vector<double>.Build.Dense(6);
                GeoVector[] columns = { su1, sv1, -su2, -sv2 };
                for (int col = 0; col < 4; ++col)
                {
                    a[0, col] = columns[col].x; a[1, col] = columns[col].y; a[2, col] = columns[col].z;
                }
                GeoVector[] columns3 = { su1, sv1, -su3, -sv3 };
                // Maps the four columns of the second block to matrix columns 0, 1, 4 and 5, since
                // surface 2's parameters do not appear in S1−S3.
                int[] target = { 0, 1, 4, 5 };
                for (int col = 0; col < 4; ++col)
                {
                    a[3, target[col]] = columns3[col].x; a[4, target[col]] = columns3[col].y; a[5, target[col]] = columns3[col].z;
                }
                // With −F on the right side, the solution is the full Newton update for all six
                // parameters, applied at once below.
                b[0] = -f1.x; b[1] = -f1.y; b[2] = -f1.z;
                b[3] = -f2.x; b[4] = -f2.y; b[5] = -f2.z;
                var lu = a.LU();
                // a singular system (two of the surfaces are parts of one, e.g. both halves of a cylinder): the shortest step
                var x = Math.Abs(lu.Determinant) < 1e-300 ? a.PseudoInverse() * b : lu.Solve(b);
                uv1 = new GeoPoint2D(uv1.x + x[0], uv1.y + x[1]);
                uv2 = new GeoPoint2D(uv2.x + x[2], uv2.y + x[3]);
                uv3 = new GeoPoint2D(uv3.x + x[4], uv3.y + x[5]);
            }
            return false;
        }
            /// <summary>
        /// The intersection curves of two surfaces within their bounds, with the 2D curves on both (Surface1 is <paramref name="surface1"/>):
        /// analytic for plane/plane, plane/cylinder, plane/sphere and cylinders with parallel axes, else traced numerically
        /// from start points (seeds, <paramref name="extremePositions"/> given as (u1,v1,u2,v2), and a grid on the first surface).
        /// </summary>
        internal static IDualSurfaceCurve[] Intersect(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, List<GeoPoint> seeds,
            List<Tuple<double, double, double, double>> extremePositions, double precision)
        {
            // Precision is raised to at least eps/1000, so the tracing tolerances derived from it
            // stay positive.
            precision = Math.Max(precision, Precision.eps * 1e-3);
            List<IDualSurfaceCurve> res = new List<IDualSurfaceCurve>();
            // Known pairs finish here with clipped closed-form curves; null means no closed form,
            // and the pair falls through to tracing.
            ICurve[] analytic = AnalyticIntersection(surface1, surface2);
            if (analytic != null)
            {
                foreach (ICurve curve in analytic)
                {
                    foreach (ICurve piece in ClipToBounds(curve, surface1, bounds1, surface2, bounds2))
                    {
                        // Each piece gets its 2D curve on both surfaces: the exact projection on a
                        // plane, otherwise a ProjectedCurve.
                        res.Add(new DualSurfaceCurve(piece, surface1, CurveOnSurface(piece, surface1, bounds1, precision), surface2, CurveOnSurface(piece, surface2, bounds2, precision)));
                    }
                }
                return res.ToArray();
            }
            List<GeoPoint> starts = new List<GeoPoint>();
            if (seeds != null) starts.AddRange(seeds);
            if (extremePositions != null)
            {
                // Each entry is read as (u1, v1) on surface1 and turned into a 3D start point.
                foreach (Tuple<double, double, double, double> e in extremePositions) starts.Add(surface1.PointAt(new GeoPoint2D(e.Item1, e.Item2)));
            }
            // When only the second surface has finite bounds, the roles are swapped so that the
            // start grid of March lies on that finite area; swapped makes March return the
            // surfaces in the caller's order.
            bool swap = IsOpen(bounds1) && !IsOpen(bounds2);
            List<InterpolatedDualSurfaceCurve> traced = swap ? March(surface2, bounds2, surface1, bounds1, starts, precision, true)
                : March(surface1, bounds1, surface2, bounds2, starts, precision, false);
            res.AddRange(traced);
            return res.ToArray();
        }
        /// <summary>
        /// Bounds that are empty, invalid or infinite give no finite search area.
        /// </summary>
        private static bool IsOpen(BoundingRect b) => b.IsEmpty() || b.IsInvalid() || b.IsInfinite;
        /// <summary>
        /// The 2D curve of a curve that lies on the surface: exact on a plane, else the projected curve kept within the bounds.
        /// </summary>
        private static ICurve2D CurveOnSurface(ICurve curve, ISurface surface, BoundingRect bounds, double precision)
        {
            if (surface is PlaneSurface) return surface.GetProjectedCurve(curve, precision);
            return new ProjectedCurve(curve, surface, true, IsOpen(bounds) ? BoundingRect.EmptyBoundingRect : bounds, precision);
        }
        /// <summary>
        /// True if <paramref name="uv"/> (moved by whole periods where the surface is periodic) lies within the bounds; open sides do not limit.
        /// </summary>
        internal static bool InBounds(ISurface surface, BoundingRect bounds, GeoPoint2D uv, double relTol = 1e-9)
        {
            // Empty or invalid bounds accept every point.
            if (bounds.IsEmpty() || bounds.IsInvalid()) return true;
            // The tolerance is relative to the width, with an infinite width counted as 1; e.g.
            // width 10 and relTol 1e-9 give 1e-8.
            double tu = relTol * Math.Max(1.0, double.IsInfinity(bounds.Width) ? 1.0 : bounds.Width);
            double tv = relTol * Math.Max(1.0, double.IsInfinity(bounds.Height) ? 1.0 : bounds.Height);
            return InRange(uv.x, bounds.Left, bounds.Right, tu, surface.IsUPeriodic ? surface.UPeriod : 0.0)
                && InRange(uv.y, bounds.Bottom, bounds.Top, tv, surface.IsVPeriodic ? surface.VPeriod : 0.0);
        }
        private static bool InRange(double x, double min, double max, double tol, double period)
        {
            // For a periodic direction with a finite lower end, a range covering a full period
            // accepts everything; otherwise x moves by whole periods into min − tol .. min − tol +
            // period, e.g. min 0, max 1, period 2π and x = 7 give 7 − 2π ≈ 0.717, which is inside.
            if (period > 0.0 && !double.IsInfinity(min))
            {
                if (max - min >= period - tol) return true;
                x -= Math.Floor((x - (min - tol)) / period) * period; // now min - tol <= x < min - tol + period
            }
            return x >= min - tol && x <= max + tol;
        }
        /// <summary>
        /// The intersection curves of the surface pairs with a closed form, unbounded (lines long enough for any finite bounds); null if the pair has none.
        /// </summary>
        private static ICurve[] AnalyticIntersection(ISurface s1, ISurface s2)
        {
            if (s1 is PlaneSurface p1 && s2 is PlaneSurface p2)
            {
                // Two planes meet in a line along n1 × n2; a cross product shorter than 1e-10 of
                // the normals' lengths counts as parallel.
                GeoVector dir = p1.Normal ^ p2.Normal;
                if (dir.Length < 1e-10 * p1.Normal.Length * p2.Normal.Length) return new ICurve[0]; // parallel (or the same) planes
                // the point on both planes nearest to p1.Location
                GeoVector n1 = p1.Normal.Normalized, n2 = p2.Normal.Normalized, d = dir.Normalized;
                double h1 = n1 * (p1.Location - GeoPoint.Origin), h2 = n2 * (p2.Location - GeoPoint.Origin);
                // Solves n1·X = h1, n2·X = h2 and d·X = 0 with the triple-product formula, so the
                // point found is the one on the line nearest the origin.
                GeoVector v = (h1 * (n2 ^ d) + h2 * (d ^ n1)) * (1.0 / (d * (n1 ^ n2)));
                // The line is 2·10⁴ long and is cut to the bounds afterwards.
                return new ICurve[] { LongLine(GeoPoint.Origin + v, d) };
            }
            if (s2 is PlaneSurface && !(s1 is PlaneSurface))
            {
                // A plane is always handled as the first surface; the curves found do not depend
                // on the order.
                ICurve[] swapped = AnalyticIntersection(s2, s1);
                return swapped;
            }
            if (s1 is PlaneSurface pl)
            {
                GeoVector n = pl.Normal.Normalized;
                if (s2 is CylindricalSurface cyl)
                {
                    GeoVector a = cyl.ZAxis;
                    double na = n * a;
                    if (Math.Abs(na) < 1e-10 * a.Length)
                    {
                        // plane parallel to the axis: lines along the axis where cos(u)·(n·X) + sin(u)·(n·Y) = n·(P - L)
                        double nx = n * cyl.XAxis, ny = n * cyl.YAxis, c = n * (pl.Location - cyl.Location), r = Math.Sqrt(nx * nx + ny * ny);
                        // No u solves the equation when |c| exceeds r, so the plane misses the
                        // cylinder.
                        if (Math.Abs(c) > r * (1 + 1e-12)) return new ICurve[0];
                        double phi = Math.Atan2(ny, nx), delta = Math.Acos(Math.Max(-1.0, Math.Min(1.0, c / r)));
                        List<ICurve> lines = new List<ICurve>();
                        // u = phi ± acos(c/r), which gives two lines, or one tangent line when
                        // delta is below 1e-8.
                        foreach (double u in delta < 1e-8 ? new double[] { phi } : new double[] { phi - delta, phi + delta })
                        {
                            lines.Add(LongLine(cyl.PointAt(new GeoPoint2D(u, 0.0)), a.Normalized));
                        }
                        return lines.ToArray();
                    }
                    // v(u) is linear in cos(u), sin(u): the points form an ellipse with conjugate semi-diameters
                    double v0 = n * (pl.Location - cyl.Location) / na;
                    // Solving n·(L + cos u·X + sin u·Y + v·a − P) = 0 for v gives v = v0 − cos
                    // u·(n·X)/na − sin u·(n·Y)/na, so the points are L + v0·a + cos u·ca + sin
                    // u·cb.
                    GeoVector ca = cyl.XAxis - ((n * cyl.XAxis) / na) * a, cb = cyl.YAxis - ((n * cyl.YAxis) / na) * a;
                    return new ICurve[] { EllipseFromConjugate(cyl.Location + v0 * a, ca, cb) };
                }
                if (s2 is SphericalSurface sph && sph.IsRealSphere)
                {
                    // RadiusX serves as the radius of a real sphere; d is the signed distance of
                    // the center from the plane.
                    double r = sph.RadiusX, d = n * (sph.Location - pl.Location);
                    if (Math.Abs(d) >= r) return new ICurve[0]; // apart or touching in a single point
                    // The circle radius comes from Pythagoras, e.g. r = 5 and d = 3 give 4, and
                    // the circle is centered at the foot of the sphere center on the plane.
                    double rc = Math.Sqrt(r * r - d * d);
                    // The axes follow the plane's x direction, so the circle's parameter starts
                    // there.
                    GeoVector dx = pl.DirectionX.Normalized, dy = (n ^ dx).Normalized;
                    Ellipse e = Ellipse.Construct();
                    e.SetEllipseCenterAxis(sph.Location - d * n, rc * dx, rc * dy);
                    return new ICurve[] { e };
                }
                // A plane with any other surface type has no closed form here.
                return null;
            }
            if (s1 is CylindricalSurface c1 && s2 is CylindricalSurface c2 && c1.IsRealCylinder && c2.IsRealCylinder && Precision.SameDirection(c1.ZAxis, c2.ZAxis, false))
            {
                // parallel axes: in the plane perpendicular to the axis the two circles meet in up to two points, each gives a line
                GeoVector a = c1.ZAxis.Normalized;
                GeoVector d = c2.Location - c1.Location;
                // Keeps only the part of the center offset that is perpendicular to the axis.
                d = d - (d * a) * a;
                double dist = d.Length, r1 = c1.Radius, r2 = c2.Radius;
                // No lines for coaxial, too distant or nested cross-section circles.
                if (dist < Precision.eps || dist > r1 + r2 || dist < Math.Abs(r1 - r2)) return new ICurve[0];
                // Circle–circle intersection: x along the center offset and y² the rest of r1²;
                // e.g. r1 = r2 = 5 and dist = 6 give x = 3 and y = 4, hence two lines.
                double x = (dist * dist + r1 * r1 - r2 * r2) / (2 * dist), y2 = r1 * r1 - x * x;
                GeoVector ex = d.Normalized, ey = a ^ ex;
                List<ICurve> lines = new List<ICurve>();
                double y = Math.Sqrt(Math.Max(0.0, y2));
                foreach (double sy in y < 1e-10 * r1 ? new double[] { 0.0 } : new double[] { -y, y })
                {
                    lines.Add(LongLine(c1.Location + x * ex + sy * ey, a));
                }
                return lines.ToArray();
            }
            return null;
        }
        /// <summary>
        /// The ellipse center + cos(t)·a + sin(t)·b with its principal axes (the parameter shifted so that the axes are perpendicular).
        /// </summary>
        private static Ellipse EllipseFromConjugate(GeoPoint center, GeoVector a, GeoVector b)
        {
            // t0 makes the shifted semi-diameters perpendicular; with a·b = 0 and |a| ≥ |b| it is
            // 0 and a, b are kept.
            double t0 = 0.5 * Math.Atan2(2.0 * (a * b), a * a - b * b);
            GeoVector major = Math.Cos(t0) * a + Math.Sin(t0) * b, minor = -Math.Sin(t0) * a + Math.Cos(t0) * b;
            // Keeps the rotation sense of the original a and b, so the ellipse runs the same way
            // round.
            if ((major ^ minor) * (a ^ b) < 0) minor = -minor;
            Ellipse e = Ellipse.Construct();
            e.SetEllipseCenterAxis(center, major, minor);
            return e;
        }
        /// <summary>
        /// A line through <paramref name="p"/> in the unit direction <paramref name="d"/>, 10⁴ to each side (ClipToBounds cuts it to the bounds).
        /// </summary>
        private static Line LongLine(GeoPoint p, GeoVector d)
        {
            return Line.MakeLine(p - 1e4 * d, p + 1e4 * d);
        }
        /// <summary>
        /// The pieces of <paramref name="curve"/> whose points lie within both bounds (sampled, the ends found by bisection).
        /// </summary>
        private static List<ICurve> ClipToBounds(ICurve curve, ISurface s1, BoundingRect b1, ISurface s2, BoundingRect b2)
        {
            List<ICurve> res = new List<ICurve>();
            // A parameter is inside when the curve point projects into both bounds, with a tight
            // relative tolerance of 1e-11.
            Func<double, bool> inside = t =>
            {
                GeoPoint p = curve.PointAt(t);
                return InBounds(s1, b1, s1.PositionOf(p), 1e-11) && InBounds(s2, b2, s2.PositionOf(p), 1e-11);
            };
            double lo = 0.0, hi = 1.0;
            if (curve is Line)
            {
                // narrow the long line to the part near the finite bounds first, so that sampling sees them
                double a = double.MaxValue, b = double.MinValue;
                foreach (var sb in new[] { Tuple.Create(s1, b1), Tuple.Create(s2, b2) })
                {
                    if (IsOpen(sb.Item2)) continue;
                    double sa = double.MaxValue, se = double.MinValue;
                    for (int i = 0; i <= 8; ++i) for (int j = 0; j <= 8; ++j)
                        {
                            // A 9×9 grid over each finite bounds rectangle is projected onto the
                            // line to find the parameter span it covers; the spans of both
                            // surfaces are intersected.
                            double t = curve.PositionOf(sb.Item1.PointAt(new GeoPoint2D(sb.Item2.Left + i * sb.Item2.Width / 8, sb.Item2.Bottom + j * sb.Item2.Height / 8)));
                            sa = Math.Min(sa, t);
                            se = Math.Max(se, t);
                        }
                    if (a == double.MaxValue) { a = sa; b = se; }
                    else { a = Math.Max(a, sa); b = Math.Min(b, se); }
                }
                if (a != double.MaxValue)
                {
                    // Disjoint spans mean there is no piece.
                    if (a > b) return res;
                    // Adds a margin of 5% plus 1e-9 on each side, clamped to the line's 0..1.
                    double m = 0.05 * (b - a) + 1e-9;
                    lo = Math.Max(0.0, a - m);
                    hi = Math.Min(1.0, b + m);
                }
            }
            // 129 samples over lo..hi; each run of inside samples becomes one piece whose ends are
            // refined by bisection against the neighbouring outside sample.
            const int n = 128;
            bool[] ins = new bool[n + 1];
            for (int i = 0; i <= n; ++i) ins[i] = inside(lo + i * (hi - lo) / n);
            List<double[]> runs = new List<double[]>();
            int k = 0;
            while (k <= n)
            {
                if (!ins[k]) { ++k; continue; }
                int s = k;
                while (k <= n && ins[k]) ++k;
                double from = lo + s * (hi - lo) / n, to = lo + (k - 1) * (hi - lo) / n;
                // A run that starts at sample 0 or ends at sample n keeps that sample position
                // without bisection.
                if (s > 0) from = Bisect(inside, lo + (s - 1) * (hi - lo) / n, from);
                if (k <= n) to = Bisect(inside, lo + k * (hi - lo) / n, to);
                runs.Add(new double[] { from, to });
            }
            if (runs.Count == 0) return res;
            // Applies only to a closed curve that is inside at both ends and has several runs; the
            // first run then starts at the last run's start minus 1, a negative parameter meaning
            // before the seam.
            if (curve.IsClosed && runs.Count > 1 && ins[0] && ins[n])
            {
                // the last run continues across the seam into the first one
                runs[0][0] = runs[runs.Count - 1][0] - 1.0;
                runs.RemoveAt(runs.Count - 1);
            }
            foreach (double[] r in runs)
            {
                // Runs shorter than 1e-9 in parameter are dropped.
                if (r[1] - r[0] < 1e-9) continue;
                // A run covering the full closed curve keeps the whole curve.
                if (r[0] <= 0.0 && r[1] >= 1.0 && curve.IsClosed) { res.Add(curve.Clone()); continue; }
                ICurve piece = curve.Clone();
                // A run starting before the seam is shifted by one period for trimming, e.g.
                // −0.2..0.3 becomes 0.8..1.3.
                if (r[0] < 0.0) piece.Trim(r[0] + 1.0, r[1] + 1.0);
                else piece.Trim(r[0], r[1]);
                res.Add(piece);
            }
            return res;
        }
        /// <summary>
        /// The border between <paramref name="outside"/> and <paramref name="inside"/> positions.
        /// </summary>
        private static double Bisect(Func<double, bool> isInside, double outside, double inside)
        {
            // 50 halvings shrink the interval to about 2⁻⁵⁰ of its length; the inside end is
            // returned.
            for (int i = 0; i < 50; ++i)
            {
                double m = 0.5 * (outside + inside);
                if (isInside(m)) inside = m;
                else outside = m;
            }
            return inside;
        }
        /// <summary>
        /// The point on both surfaces nearest to the start values: Newton with the least-norm step for S1(uv1) = S2(uv2).
        /// </summary>
        internal static bool CommonPoint(ISurface s1, ISurface s2, ref GeoPoint2D uv1, ref GeoPoint2D uv2, out GeoPoint point, double precision)
        {
            point = GeoPoint.Origin;
            for (int k = 0; k < 64; ++k)
            {
                s1.DerivationAt(uv1, out GeoPoint p1, out GeoVector su1, out GeoVector sv1);
                s2.DerivationAt(uv2, out GeoPoint p2, out GeoVector su2, out GeoVector sv2);
                GeoVector f = p1 - p2;
                // point is the midpoint of the two surface points; it is also set when the loop
                // ends without success.
                point = p1 + 0.5 * (p2 - p1);
                if (f.Length <= precision) return true;
                // The columns of the Jacobian of S1(uv1) − S2(uv2); the minimum-norm step solves
                // J·Δ = −f through the 3×3 matrix built below.
                GeoVector[] j = { su1, sv1, -su2, -sv2 };
                // (J·Jᵀ) y = -f, step = Jᵀ y
                double[,] m = new double[3, 4];
                double[] fr = { f.x, f.y, f.z };
                for (int r = 0; r < 3; ++r)
                {
                    for (int c = 0; c < 3; ++c)
                    {
                        double s = 0.0;
                        foreach (GeoVector col in j) s += Comp(col, r) * Comp(col, c);
                        m[r, c] = s;
                    }
                    m[r, 3] = -fr[r];
                }
                // A diagonal term of 1e-14 of the trace keeps J·Jᵀ solvable when both tangent
                // planes are parallel.
                double trace = m[0, 0] + m[1, 1] + m[2, 2];
                for (int r = 0; r < 3; ++r) m[r, r] += 1e-14 * trace;
                if (!Solve3(m, out double[] y)) return false;
                GeoVector yv = new GeoVector(y[0], y[1], y[2]);
                // Δ = Jᵀy: each parameter moves by its column dotted with y, and the columns of
                // surface 2 carry a minus sign, hence the subtraction.
                uv1 = new GeoPoint2D(uv1.x + su1 * yv, uv1.y + sv1 * yv);
                uv2 = new GeoPoint2D(uv2.x - su2 * yv, uv2.y - sv2 * yv);
                // A NaN step ends the search with failure.
                if (double.IsNaN(uv1.x) || double.IsNaN(uv2.x)) return false;
            }
            // Failure after 64 steps without reaching precision.
            return false;
        }
        private static double Comp(GeoVector v, int i) => i == 0 ? v.x : i == 1 ? v.y : v.z;
        /// <summary>
        /// Gaussian elimination with partial pivoting on the 3×4 augmented matrix, changing it in
        /// place; returns false when a pivot falls below 1e-300.
        /// </summary>
        private static bool Solve3(double[,] a, out double[] x)
        {
            x = new double[3];
            for (int c = 0; c < 3; ++c)
            {
                int pivot = c;
                for (int r = c + 1; r < 3; ++r) if (Math.Abs(a[r, c]) > Math.Abs(a[pivot, c])) pivot = r;
                if (Math.Abs(a[pivot, c]) < 1e-300) return false;
                for (int k = 0; k < 4; ++k) { double t = a[c, k]; a[c, k] = a[pivot, k]; a[pivot, k] = t; }
                for (int r = c + 1; r < 3; ++r)
                {
                    double f = a[r, c] / a[c, c];
                    for (int k = c; k < 4; ++k) a[r, k] -= f * a[c, k];
                }
            }
            for (int r = 2; r >= 0; --r)
            {
                double s = a[r, 3];
                for (int k = r + 1; k < 3; ++k) s -= a[r, k] * x[k];
                x[r] = s / a[r, r];
            }
            return true;
        }
        /// <summary>
        /// The (u,v) step on the surface that moves its point by <paramref name="move"/> (least squares).
        /// </summary>
        private static GeoPoint2D StepOnSurface(ISurface s, GeoPoint2D uv, GeoVector move)
        {
            // Solves the 2×2 normal equations [Su·Su Su·Sv; Su·Sv Sv·Sv]·Δ = [Su·m, Sv·m] by
            // Cramer's rule; a singular system leaves uv unchanged.
            s.DerivationAt(uv, out GeoPoint _, out GeoVector su, out GeoVector sv);
            double a11 = su * su, a12 = su * sv, a22 = sv * sv, b1 = su * move, b2 = sv * move;
            double det = a11 * a22 - a12 * a12;
            if (Math.Abs(det) < 1e-300) return uv;
            return new GeoPoint2D(uv.x + (b1 * a22 - b2 * a12) / det, uv.y + (a11 * b2 - a12 * b1) / det);
        }
        private static GeoVector Tangent(ISurface s1, ISurface s2, GeoPoint2D uv1, GeoPoint2D uv2)
        {
            // The tangent of the intersection is n1 × n2; tangent surfaces give the null vector,
            // which stops tracing.
            GeoVector t = s1.GetNormal(uv1) ^ s2.GetNormal(uv2);
            if (t.Length < 1e-12 * s1.GetNormal(uv1).Length * s2.GetNormal(uv2).Length) return GeoVector.NullVector;
            return t.Normalized;
        }
        /// <summary>
        /// The finite search area of a surface: the bounds, else its natural bounds with open sides at ±100.
        /// </summary>
        private static BoundingRect SearchBounds(ISurface s, BoundingRect b)
        {
            if (!IsOpen(b)) return b;
            s.GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax);
            Func<double, double, double> lim = (x, d) => double.IsInfinity(x) || Math.Abs(x) > 1e300 ? d : x;
            // Infinite or huge natural bounds are replaced by ±100, e.g. an unbounded v range is
            // searched on −100..100.
            return new BoundingRect(lim(umin, -100), lim(vmin, -100), lim(umax, 100), lim(vmax, 100));
        }
        /// <summary>
        /// Traces the intersection curves: start points on both surfaces, from each a march in both directions until the bounds
        /// are left or the curve closes; start points on a traced curve are skipped.
        /// </summary>
        private static List<InterpolatedDualSurfaceCurve> March(ISurface s1, BoundingRect b1, ISurface s2, BoundingRect b2, List<GeoPoint> seeds, double precision, bool swapped)
        {
            // The start grid lies on the first surface, within its search bounds.
            BoundingRect grid = SearchBounds(s1, b1);
            List<GeoPoint> p3 = new List<GeoPoint>();
            List<GeoPoint2D> q1 = new List<GeoPoint2D>(), q2 = new List<GeoPoint2D>();
            // Start points are refined to precision/1000, but to no less than eps/10⁴.
            double tol = Math.Max(precision * 1e-3, Precision.eps * 1e-4);
            Action<GeoPoint2D, GeoPoint2D> tryStart = (uv1, uv2) =>
            {
                // A start counts only when Newton converges and both uv lie within their bounds;
                // failed starts are dropped.
                if (!CommonPoint(s1, s2, ref uv1, ref uv2, out GeoPoint p, tol)) return;
                if (!InBounds(s1, b1, uv1) || !InBounds(s2, b2, uv2)) return;
                p3.Add(p);
                q1.Add(uv1);
                q2.Add(uv2);
            };
            foreach (GeoPoint seed in seeds)
            {
                GeoPoint2D uv1 = s1.PositionOf(seed), uv2 = s2.PositionOf(seed);
                if (!IsOpen(b1)) SurfaceHelper.AdjustPeriodic(s1, b1, ref uv1);
                if (!IsOpen(b2)) SurfaceHelper.AdjustPeriodic(s2, b2, ref uv2);
                tryStart(uv1, uv2);
            }
            // A 13×13 grid on the first surface, each point paired with its foot on the second
            // surface as a Newton start; the grid points also give the size of the area.
            const int n = 12;
            BoundingCube extent = BoundingCube.EmptyBoundingCube;
            for (int i = 0; i <= n; ++i)
            {
                for (int j = 0; j <= n; ++j)
                {
                    GeoPoint2D uv1 = new GeoPoint2D(grid.Left + i * grid.Width / n, grid.Bottom + j * grid.Height / n);
                    GeoPoint p = s1.PointAt(uv1);
                    extent.MinMax(p);
                    GeoPoint2D uv2 = s2.PositionOf(p);
                    if (!IsOpen(b2)) SurfaceHelper.AdjustPeriodic(s2, b2, ref uv2);
                    tryStart(uv1, uv2);
                }
            }
            double size = extent.Size;
            if (!(size > 0)) size = 1.0;
            // Steps are at most 1/40 and at least 10⁻⁷ of the grid extent's size, e.g. size 400
            // gives steps between 4e-5 and 10.
            double hmax = size / 40.0, hmin = size * 1e-7;
            List<InterpolatedDualSurfaceCurve> res = new List<InterpolatedDualSurfaceCurve>();
            List<List<GeoPoint>> done = new List<List<GeoPoint>>();
            for (int k = 0; k < p3.Count; ++k)
            {
                bool known = false;
                // A start within max(hmax/4, 100·precision) of an already traced polyline lies on
                // that curve and is skipped, so each curve is traced once.
                foreach (List<GeoPoint> poly in done) if (DistanceToPolyline(poly, p3[k]) < Math.Max(0.25 * hmax, 100 * precision)) known = true;
                if (known) continue;
                List<GeoPoint> pts = new List<GeoPoint>();
                List<GeoPoint2D> uvs1 = new List<GeoPoint2D>(), uvs2 = new List<GeoPoint2D>();
                // The forward trace comes first; if it does not close at the start, a backward
                // trace is joined in front of it: the reversed backward part, then the forward
                // part without its repeated start point.
                if (Trace(s1, b1, s2, b2, p3[k], q1[k], q2[k], 1.0, hmax, hmin, tol, pts, uvs1, uvs2))
                {
                    // closed loop
                }
                else
                {
                    List<GeoPoint> back = new List<GeoPoint>();
                    List<GeoPoint2D> buv1 = new List<GeoPoint2D>(), buv2 = new List<GeoPoint2D>();
                    Trace(s1, b1, s2, b2, p3[k], q1[k], q2[k], -1.0, hmax, hmin, tol, back, buv1, buv2);
                    back.Reverse(); buv1.Reverse(); buv2.Reverse();
                    back.AddRange(pts.Skip(1)); buv1.AddRange(uvs1.Skip(1)); buv2.AddRange(uvs2.Skip(1));
                    pts = back; uvs1 = buv1; uvs2 = buv2;
                }
                // Traced points are remembered even when the curve is dropped below, so later
                // starts on it are still skipped.
                done.Add(pts);
                // Drops single-point traces and traces whose end and middle both stay within
                // 10·precision of the start.
                if (pts.Count < 2 || (pts[0] | pts[pts.Count - 1]) + (pts[0] | pts[pts.Count / 2]) < 10 * precision) continue;
                // For swapped surfaces, the result lists the surfaces and uv lists in the caller's
                // order.
                if (swapped) res.Add(new InterpolatedDualSurfaceCurve(s2, b2, s1, b1, pts, uvs2, uvs1));
                else res.Add(new InterpolatedDualSurfaceCurve(s1, b1, s2, b2, pts, uvs1, uvs2));
            }
            return res;
        }
        /// <summary>
        /// The smallest distance to any vertex or to the interior of any segment.
        /// </summary>
        private static double DistanceToPolyline(List<GeoPoint> poly, GeoPoint p)
        {
            double d = double.MaxValue;
            for (int i = 0; i < poly.Count; ++i)
            {
                d = Math.Min(d, poly[i] | p);
                if (i == 0) continue;
                GeoVector s = poly[i] - poly[i - 1];
                double ss = s * s;
                if (ss == 0.0) continue;
                double t = ((p - poly[i - 1]) * s) / ss;
                if (t > 0 && t < 1) d = Math.Min(d, (poly[i - 1] + t * s) | p);
            }
            return d;
        }
        /// <summary>
        /// Marches from the start point in the direction <paramref name="sense"/>·(n1 × n2); true if the curve closed at the start.
        /// </summary>
        private static bool Trace(ISurface s1, BoundingRect b1, ISurface s2, BoundingRect b2, GeoPoint start, GeoPoint2D startUv1, GeoPoint2D startUv2, double sense,
            double hmax, double hmin, double tol, List<GeoPoint> pts, List<GeoPoint2D> uvs1, List<GeoPoint2D> uvs2)
        {
            pts.Add(start); uvs1.Add(startUv1); uvs2.Add(startUv2);
            GeoPoint cur = start;
            GeoPoint2D uv1 = startUv1, uv2 = startUv2;
            // The first direction is sense·(n1 × n2); every later tangent is flipped to agree with
            // the previous one, so the walk does not turn back.
            GeoVector last = sense * Tangent(s1, s2, uv1, uv2);
            if (last.IsNullVector()) return false;
            double h = hmax;
            double travelled = 0.0;
            // At most 20000 steps; running out ends the curve open.
            for (int step = 0; step < 20000; ++step)
            {
                GeoVector t = Tangent(s1, s2, uv1, uv2);
                if (t.IsNullVector()) return false;
                if (t * last < 0) t = -t;
                Func<double, Tuple<bool, GeoPoint, GeoPoint2D, GeoPoint2D>> advance = len =>
                {
                    // Predictor: step each surface's uv for the move len·t; TryRefineStation then
                    // pulls the predicted point onto both surfaces.
                    GeoPoint2D n1 = StepOnSurface(s1, uv1, len * t), n2 = StepOnSurface(s2, uv2, len * t);
                    bool ok = InterpolatedDualSurfaceCurve.TryRefineStation(s1, s2, cur + len * t, t, ref n1, ref n2, out GeoPoint np, tol);
                    return Tuple.Create(ok, np, n1, n2);
                };
                var r = advance(h);
                // A step is accepted when refinement succeeds, the point moved less than 2h, and
                // the new tangent is within about 0.15 rad (8.6°) of the old one up to sign;
                // otherwise h is halved, and the trace ends once h falls below hmin.
                bool good = r.Item1 && (r.Item2 | cur) < 2.0 * h;
                if (good)
                {
                    GeoVector nt = Tangent(s1, s2, r.Item3, r.Item4);
                    good = !nt.IsNullVector() && Math.Abs(nt * t) > Math.Cos(0.15);
                }
                if (!good)
                {
                    h *= 0.5;
                    if (h < hmin) return false;
                    continue;
                }
                // closing: the start lies within this step ahead
                GeoVector toStart = start - cur;
                // Closing needs more than three points, a travelled length over 2·hmax so the
                // start is not taken for closure right away, and the start within this step and
                // ahead along the tangent.
                if (pts.Count > 3 && travelled > 2 * hmax && toStart.Length <= h * 1.01 && toStart * t > 0)
                {
                    // The closing point repeats the start exactly, with its uv moved by whole
                    // periods next to the last uv, so the uv sequence has no period jump.
                    pts.Add(start); uvs1.Add(Near(s1, uv1, startUv1)); uvs2.Add(Near(s2, uv2, startUv2));
                    return true;
                }
                if (!InBounds(s1, b1, r.Item3) || !InBounds(s2, b2, r.Item4))
                {
                    // the border: bisect the step length
                    double lo = 0.0, hi = h;
                    Tuple<bool, GeoPoint, GeoPoint2D, GeoPoint2D> best = null;
                    for (int i = 0; i < 50; ++i)
                    {
                        double m = 0.5 * (lo + hi);
                        var rm = advance(m);
                        if (rm.Item1 && InBounds(s1, b1, rm.Item3) && InBounds(s2, b2, rm.Item4)) { lo = m; best = rm; }
                        else hi = m;
                    }
                    if (best != null && (best.Item2 | cur) > tol)
                    {
                        pts.Add(best.Item2); uvs1.Add(best.Item3); uvs2.Add(best.Item4);
                    }
                    return false;
                }
                travelled += r.Item2 | cur;
                cur = r.Item2;
                uv1 = r.Item3;
                uv2 = r.Item4;
                last = t;
                pts.Add(cur); uvs1.Add(uv1); uvs2.Add(uv2);
                // After each accepted step h grows by half, capped at hmax, e.g. 1, 1.5, 2.25 and
                // so on until hmax.
                h = Math.Min(hmax, 1.5 * h);
            }
            return false;
        }
        /// <summary>
        /// <paramref name="uv"/> moved by whole periods next to <paramref name="near"/>.
        /// </summary>
        private static GeoPoint2D Near(ISurface s, GeoPoint2D near, GeoPoint2D uv)
        {
            // The uv is shifted by whole periods toward near on each periodic direction.
            SurfaceHelper.AdjustPeriodicStartPoint(s, near, ref uv);
            return uv;
        }
    }
}
