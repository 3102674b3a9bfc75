using System;
using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Relations between 3D curves: common plane, intersection, equality and overlapping.
    /// </summary>
    public static class Curves
    {
        /// <summary>
        /// The plane that contains all the curves; false if there is none (or the curves are all on one line).
        /// </summary>
        public static bool GetCommonPlane(IEnumerable<ICurve> curves, out Plane plane)
        {
            List<GeoPoint> points = new List<GeoPoint>();
            foreach (ICurve c in curves)
            {
                if (c.GetPlanarState() == PlanarState.NonPlanar)
                {
                    plane = default;
                    return false;
                }
                for (int i = 0; i <= 4; ++i) points.Add(c.PointAt(i / 4.0));
            }
            plane = default;
            if (points.Count < 3) return false;
            plane = Plane.FromPoints(points.ToArray(), out double maxDistance, out bool isLinear);
            return !isLinear && maxDistance < Precision.eps;
        }
        public static bool GetCommonPlane(ICurve first, ICurve second, out Plane plane)
        {
            return GetCommonPlane(new ICurve[] { first, second }, out plane);
        }
        /// <summary>
        /// The plane that contains the point and the curve; false if there is none (or it is not determined).
        /// </summary>
        public static bool GetCommonPlane(GeoPoint point, ICurve curve, out Plane plane)
        {
            plane = default;
            if (curve.GetPlanarState() == PlanarState.NonPlanar) return false;
            List<GeoPoint> points = new List<GeoPoint> { point };
            for (int i = 0; i <= 4; ++i) points.Add(curve.PointAt(i / 4.0));
            plane = Plane.FromPoints(points.ToArray(), out double maxDistance, out bool isLinear);
            return !isLinear && maxDistance < Precision.eps;
        }
        /// <summary>
        /// The points where the two curves meet, with their positions on each curve.
        /// </summary>
        public static int Intersect(ICurve curve1, ICurve curve2, out double[] positionsOnCurve1, out double[] positionsOnCurve2, out GeoPoint[] points)
        {
            List<double> pos1 = new List<double>(), pos2 = new List<double>();
            List<GeoPoint> pnts = new List<GeoPoint>();
            if (GetCommonPlane(new ICurve[] { curve1, curve2 }, out Plane plane))
            {
                // in a common plane: intersect the projections, which keep the positions of the curves
                foreach (GeoPoint2DWithParameter ip in curve1.GetProjectedCurve(plane).Intersect(curve2.GetProjectedCurve(plane)))
                {
                    if (ip.par1 < -1e-10 || ip.par1 > 1 + 1e-10 || ip.par2 < -1e-10 || ip.par2 > 1 + 1e-10) continue;
                    pos1.Add(ip.par1);
                    pos2.Add(ip.par2);
                    pnts.Add(curve1.PointAt(ip.par1));
                }
            }
            else
            {
                // in space: closest sample pairs, refined by minimizing the distance (Gauss-Newton on both positions)
                const int n = 64;
                for (int i = 0; i < n; ++i)
                {
                    for (int j = 0; j < n; ++j)
                    {
                        double u = (i + 0.5) / n, v = (j + 0.5) / n;
                        if ((curve1.PointAt(u) | curve2.PointAt(v)) > 2.0 * (curve1.Length + curve2.Length) / n) continue;
                        for (int k = 0; k < 32; ++k)
                        {
                            GeoVector d1 = curve1.DirectionAt(u), d2 = curve2.DirectionAt(v);
                            GeoVector r = curve2.PointAt(v) - curve1.PointAt(u);
                            double a11 = d1 * d1, a12 = -(d1 * d2), a22 = d2 * d2, b1 = r * d1, b2 = -(r * d2);
                            double det = a11 * a22 - a12 * a12;
                            if (Math.Abs(det) < 1e-300) break;
                            u += (b1 * a22 - b2 * a12) / det;
                            v += (a11 * b2 - a12 * b1) / det;
                        }
                        if (u < -1e-10 || u > 1 + 1e-10 || v < -1e-10 || v > 1 + 1e-10) continue;
                        GeoPoint p = curve1.PointAt(u);
                        if ((p | curve2.PointAt(v)) > Precision.eps) continue;
                        bool known = false;
                        foreach (GeoPoint q in pnts) if ((q | p) < Precision.eps) known = true;
                        if (known) continue;
                        pos1.Add(u);
                        pos2.Add(v);
                        pnts.Add(p);
                    }
                }
            }
            positionsOnCurve1 = pos1.ToArray();
            positionsOnCurve2 = pos2.ToArray();
            points = pnts.ToArray();
            return points.Length;
        }
        /// <summary>
        /// True if both curves cover the same points within <paramref name="precision"/>; <paramref name="reverse"/> tells
        /// whether they run in opposite directions.
        /// </summary>
        public static bool SameGeometry(ICurve curve1, ICurve curve2, double precision, out bool reverse)
        {
            reverse = false;
            if ((curve1.StartPoint | curve2.StartPoint) < precision && (curve1.EndPoint | curve2.EndPoint) < precision) reverse = false;
            else if ((curve1.StartPoint | curve2.EndPoint) < precision && (curve1.EndPoint | curve2.StartPoint) < precision) reverse = true;
            else return false;
            for (int i = 1; i < 16; ++i)
            {
                if (curve2.DistanceTo(curve1.PointAt(i / 16.0)) > precision) return false;
                if (curve1.DistanceTo(curve2.PointAt(i / 16.0)) > precision) return false;
            }
            return true;
        }
        /// <summary>
        /// True if the curves share a piece: from1..to1 on the first curve, from2..to2 on the second.
        /// </summary>
        public static bool Overlapping(ICurve curve1, ICurve curve2, double precision, out double from1, out double to1, out double from2, out double to2)
        {
            from1 = to1 = from2 = to2 = 0.0;
            // the common piece is bounded by end points of the curves that lie on the other curve
            List<double> on1 = new List<double>();
            foreach (GeoPoint p in new GeoPoint[] { curve2.StartPoint, curve2.EndPoint })
            {
                if (curve1.DistanceTo(p) <= precision) on1.Add(Math.Max(0.0, Math.Min(1.0, curve1.PositionOf(p))));
            }
            if (curve2.DistanceTo(curve1.StartPoint) <= precision) on1.Add(0.0);
            if (curve2.DistanceTo(curve1.EndPoint) <= precision) on1.Add(1.0);
            if (on1.Count < 2) return false;
            on1.Sort();
            from1 = on1[0];
            to1 = on1[on1.Count - 1];
            if (to1 - from1 < 1e-12) return false;
            for (int i = 1; i < 8; ++i)
            {
                if (curve2.DistanceTo(curve1.PointAt(from1 + i * (to1 - from1) / 8)) > precision) return false;
            }
            from2 = curve2.PositionOf(curve1.PointAt(from1));
            to2 = curve2.PositionOf(curve1.PointAt(to1));
            return true;
        }
        /// <summary>
        /// One curve made of two curves that continue each other (e.g. two collinear lines meeting at an end); null if they can't be combined.
        /// </summary>
        public static ICurve Combine(ICurve curve1, ICurve curve2, double precision)
        {
            if (curve1 is Line l1 && curve2 is Line l2)
            {
                GeoPoint s, e;
                if ((l1.EndPoint | l2.StartPoint) < precision) { s = l1.StartPoint; e = l2.EndPoint; }
                else if ((l2.EndPoint | l1.StartPoint) < precision) { s = l2.StartPoint; e = l1.EndPoint; }
                else if ((l1.EndPoint | l2.EndPoint) < precision) { s = l1.StartPoint; e = l2.StartPoint; }
                else if ((l1.StartPoint | l2.StartPoint) < precision) { s = l1.EndPoint; e = l2.EndPoint; }
                else return null;
                Line res = Line.MakeLine(s, e);
                if (res.DistanceTo(l1.PointAt(0.5)) > precision || res.DistanceTo(l2.PointAt(0.5)) > precision) return null; // not collinear
                res.CopyAttributes(l1);
                return res;
            }
            if (curve1 is Ellipse e1 && curve2 is Ellipse e2)
            {
                // two arcs of the same ellipse, one continuing the other: one arc with both sweeps
                Ellipse a = (Ellipse)e1.Clone(), b = (Ellipse)e2.Clone();
                if ((a.EndPoint | b.StartPoint) < precision) { }
                else if ((a.EndPoint | b.EndPoint) < precision) b.Reverse();
                else if ((a.StartPoint | b.EndPoint) < precision) { Ellipse t = a; a = b; b = t; }
                else if ((a.StartPoint | b.StartPoint) < precision) a.Reverse();
                else return null;
                if ((a.Center | b.Center) > precision || Math.Abs(a.MajorRadius - b.MajorRadius) > precision || Math.Abs(a.MinorRadius - b.MinorRadius) > precision) return null;
                Ellipse full = Ellipse.Construct();
                full.SetEllipseCenterAxis(a.Center, a.MajorAxis, a.MinorAxis);
                for (int i = 0; i <= 8; ++i) if (full.DistanceTo(b.PointAt(i / 8.0)) > precision) return null;
                if ((a.DirectionAt(1.0) * b.DirectionAt(0.0)) <= 0.0) return null; // turning back
                double sweep = Math.Abs(a.SweepParameter) + Math.Abs(b.SweepParameter);
                if (sweep > 2.0 * Math.PI + 1e-9) return null;
                a.Trim(0.0, sweep / Math.Abs(a.SweepParameter));
                a.CopyAttributes(e1);
                return a;
            }
            // other curves: a path of the two
            Path path = Path.FromSegments(new ICurve[] { curve1, curve2 }, true);
            if (path == null) return null;
            path.CopyAttributes(curve1);
            return path;
        }
        /// <summary>
        /// True if every point of <paramref name="curve"/> lies on <paramref name="other"/> within <paramref name="precision"/>.
        /// </summary>
        public static bool IsOnCurve3D(this ICurve curve, ICurve other, double precision)
        {
            for (int i = 0; i <= 16; ++i)
            {
                if (other.DistanceTo(curve.PointAt(i / 16.0)) > precision) return false;
            }
            return true;
        }
    }
}
