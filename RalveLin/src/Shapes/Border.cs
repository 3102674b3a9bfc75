using System;
using System.Collections.Generic;
using System.Threading;

namespace RalveLin.Shapes
{
    /// <summary>
    /// A chain of connected 2D curves, usually closed: the outline or a hole of a <see cref="SimpleShape"/>.
    /// A closed border of a shape's outline runs counterclockwise.
    /// </summary>
    [Serializable]
    public class Border
    {
        /// <summary>
        /// Where a point lies relative to a border.
        /// </summary>
        public enum Position
        {
            Inside,
            Outside,
            OnCurve,
            OpenBorder
        }

        private static int idCounter;
        private ICurve2D[] segments;
        private int id;

        private Border()
        {
            id = Interlocked.Increment(ref idCounter);
        }
        /// <summary>
        /// The border of the given segments in their order and direction.
        /// </summary>
        public Border(ICurve2D[] segments) : this()
        {
            this.segments = (ICurve2D[])segments.Clone();
        }
        /// <summary>
        /// The border of the segments in their order and direction. With <paramref name="forceConnected"/> the ends of
        /// neighbouring segments are snapped together (and the last to the first one if they nearly meet); with
        /// <paramref name="counterClockwise"/> a closed clockwise border is reversed.
        /// </summary>
        public Border(ICurve2D[] segments, bool forceConnected, bool counterClockwise) : this()
        {
            this.segments = new ICurve2D[segments.Length];
            for (int i = 0; i < segments.Length; i++) this.segments[i] = segments[i].Clone();
            if (forceConnected) Connect();
            if (counterClockwise && IsClosed && SignedArea(this.segments) < 0.0) Reverse();
        }
        /// <summary>
        /// An open border of one curve.
        /// </summary>
        public Border(ICurve2D curve) : this(new ICurve2D[] { curve })
        {
        }
        /// <summary>
        /// The polygon through the points (closed if the last point equals the first).
        /// </summary>
        public Border(params GeoPoint2D[] points) : this()
        {
            List<ICurve2D> l = new List<ICurve2D>();
            for (int i = 1; i < points.Length; i++)
            {
                if ((points[i - 1] | points[i]) > 0.0) l.Add(new Line2D(points[i - 1], points[i]));
            }
            segments = l.ToArray();
        }
        /// <summary>
        /// The border of the segments brought into a chain (order and direction); <paramref name="wasModified"/> tells
        /// whether segments had to be reordered, reversed or joined.
        /// </summary>
        public Border(out bool wasModified, ICurve2D[] segments) : this()
        {
            this.segments = Chain(segments, Precision.eps, out wasModified);
        }
        private void Connect()
        {
            for (int i = 1; i < segments.Length; i++)
            {
                if (segments[i - 1].EndPoint != segments[i].StartPoint)
                {
                    GeoPoint2D m = new GeoPoint2D(segments[i - 1].EndPoint, segments[i].StartPoint);
                    segments[i - 1].EndPoint = m;
                    segments[i].StartPoint = m;
                }
            }
            if (segments.Length > 1)
            {
                ICurve2D first = segments[0], last = segments[segments.Length - 1];
                double gap = first.StartPoint | last.EndPoint;
                double size = Extent.Size;
                if (gap > 0.0 && gap < Math.Max(Precision.eps * 100, size * 1e-6))
                {
                    GeoPoint2D m = new GeoPoint2D(first.StartPoint, last.EndPoint);
                    first.StartPoint = m;
                    last.EndPoint = m;
                }
            }
        }
        public int Id => id;
        public int Count => segments.Length;
        public ICurve2D this[int index] => segments[index];
        public ICurve2D[] Segments => segments;
        public bool IsEmpty => segments == null || segments.Length == 0;
        public bool IsClosed => segments.Length > 0 && (segments[0].StartPoint | segments[segments.Length - 1].EndPoint) < Precision.eps;
        public GeoPoint2D StartPoint => segments[0].StartPoint;
        /// <summary>
        /// The enclosed area (not signed).
        /// </summary>
        public double Area => Math.Abs(SignedArea(segments));
        public double Length
        {
            get
            {
                double l = 0.0;
                foreach (ICurve2D c in segments) l += c.Length;
                return l;
            }
        }
        public BoundingRect Extent
        {
            get
            {
                BoundingRect res = BoundingRect.EmptyBoundingRect;
                foreach (ICurve2D c in segments) res.MinMax(c.GetExtent());
                return res;
            }
        }
        /// <summary>
        /// The start points of the segments.
        /// </summary>
        public GeoPoint2D[] Vertices
        {
            get
            {
                GeoPoint2D[] res = new GeoPoint2D[segments.Length];
                for (int i = 0; i < res.Length; i++) res[i] = segments[i].StartPoint;
                return res;
            }
        }
        public bool IsCounterClockwise => SignedArea(segments) > 0.0;
        /// <summary>
        /// The signed area of the closed chain of curves (positive counterclockwise).
        /// </summary>
        public static double SignedArea(ICurve2D[] curves)
        {
            double a = 0.0;
            foreach (ICurve2D c in curves) a += c.GetArea();
            return a;
        }
        public static bool CounterClockwise(ICurve2D[] curves)
        {
            return SignedArea(curves) > 0.0;
        }
        /// <summary>
        /// The exact area of a closed loop of lines and circular arcs; false if another curve kind is part of it.
        /// </summary>
        public static bool TryGetExactLineArcArea(ICurve2D[] curves, out double area)
        {
            area = 0.0;
            foreach (ICurve2D c in curves)
            {
                if (!(c is Line2D) && !(c is Circle2D)) return false;
                area += c.GetArea();
            }
            return true;
        }
        public Border Clone()
        {
            ICurve2D[] c = new ICurve2D[segments.Length];
            for (int i = 0; i < c.Length; i++) c[i] = segments[i].Clone();
            return new Border(c);
        }
        public ICurve2D[] GetClonedSegments()
        {
            ICurve2D[] c = new ICurve2D[segments.Length];
            for (int i = 0; i < c.Length; i++) c[i] = segments[i].Clone();
            return c;
        }
        public Border CloneReverse(bool reverse)
        {
            Border res = Clone();
            if (reverse) res.Reverse();
            return res;
        }
        public void Reverse()
        {
            Array.Reverse(segments);
            foreach (ICurve2D c in segments) c.Reverse();
        }
        public Border GetModified(ModOp2D m)
        {
            ICurve2D[] c = new ICurve2D[segments.Length];
            for (int i = 0; i < c.Length; i++) c[i] = segments[i].GetModified(m);
            Border res = new Border(c);
            if (m.Determinant < 0.0) res.Reverse();
            return res;
        }
        /// <summary>
        /// The border projected from one plane into another (through 3D).
        /// </summary>
        public Border Project(Plane fromPlane, Plane toPlane)
        {
            ModOp2D m = ProjectionModOp(fromPlane, toPlane);
            ICurve2D[] c = new ICurve2D[segments.Length];
            for (int i = 0; i < c.Length; i++) c[i] = segments[i].GetModified(m);
            return new Border(c);
        }
        internal static ModOp2D ProjectionModOp(Plane fromPlane, Plane toPlane)
        {
            GeoPoint2D o = toPlane.Project(fromPlane.ToGlobal(GeoPoint2D.Origin));
            GeoPoint2D x = toPlane.Project(fromPlane.ToGlobal(new GeoPoint2D(1.0, 0.0)));
            GeoPoint2D y = toPlane.Project(fromPlane.ToGlobal(new GeoPoint2D(0.0, 1.0)));
            return new ModOp2D(x - o, y - o, o);
        }
        /// <summary>
        /// A curve that shows <paramref name="curve"/> modified by <paramref name="m"/> without changing or copying it.
        /// </summary>
        public static ICurve2D GetIndependentlyModifiedCurve(ICurve2D curve, ModOp2D m)
        {
            return new TransformedCurve2D(curve, m);
        }
        public Path2D AsPath()
        {
            return new Path2D(GetClonedSegments());
        }
        /// <summary>
        /// The border as a 3D path in the plane.
        /// </summary>
        public Path MakePath(Plane plane)
        {
            List<ICurve> curves = new List<ICurve>();
            foreach (ICurve2D c in segments)
            {
                if (c.MakeGeoObject(plane) is ICurve c3) curves.Add(c3);
            }
            Path res = Path.Construct();
            res.Set(curves.ToArray());
            return res;
        }
        public static Border MakeRectangle(double left, double right, double bottom, double top)
        {
            return MakePolygon(new GeoPoint2D(left, bottom), new GeoPoint2D(right, bottom), new GeoPoint2D(right, top), new GeoPoint2D(left, top));
        }
        public static Border MakeRectangle(BoundingRect rect)
        {
            return MakeRectangle(rect.Left, rect.Right, rect.Bottom, rect.Top);
        }
        /// <summary>
        /// The closed polygon through the points (the closing segment is added).
        /// </summary>
        public static Border MakePolygon(params GeoPoint2D[] points)
        {
            List<ICurve2D> l = new List<ICurve2D>();
            for (int i = 0; i < points.Length; i++)
            {
                GeoPoint2D a = points[i], b = points[(i + 1) % points.Length];
                if ((a | b) > 0.0) l.Add(new Line2D(a, b));
            }
            return new Border(l.ToArray());
        }
        /// <summary>
        /// A counterclockwise full circle.
        /// </summary>
        public static Border MakeCircle(GeoPoint2D center, double radius)
        {
            return new Border(new ICurve2D[] { new Circle2D(center, radius) });
        }
        public static Border FromOrientedList(ICurve2D[] curves)
        {
            return new Border(curves);
        }
        /// <summary>
        /// The border of curves given in loop order and direction; with <paramref name="forceConnected"/> small gaps are closed.
        /// </summary>
        public static Border FromOrientedList(ICurve2D[] curves, bool forceConnected)
        {
            return new Border(curves, forceConnected, false);
        }
        /// <summary>
        /// The border of curves in any order and direction, chained by their end points; null if they don't form one chain.
        /// </summary>
        public static Border FromUnorientedList(ICurve2D[] curves, bool forceConnected)
        {
            ICurve2D[] chain = Chain(curves, forceConnected ? Precision.eps * 100 : Precision.eps, out bool _);
            if (chain.Length != curves.Length) return null;
            return forceConnected ? new Border(chain, true, false) : new Border(chain);
        }
        private static ICurve2D[] Chain(ICurve2D[] curves, double eps, out bool modified)
        {
            modified = false;
            List<ICurve2D> rest = new List<ICurve2D>();
            foreach (ICurve2D c in curves) if (c != null) rest.Add(c.Clone());
            if (rest.Count == 0) return new ICurve2D[0];
            List<ICurve2D> res = new List<ICurve2D> { rest[0] };
            rest.RemoveAt(0);
            bool found = true;
            while (rest.Count > 0 && found)
            {
                found = false;
                GeoPoint2D end = res[res.Count - 1].EndPoint;
                int best = -1;
                bool rev = false;
                double bestDist = eps;
                for (int i = 0; i < rest.Count; i++)
                {
                    double ds = end | rest[i].StartPoint, de = end | rest[i].EndPoint;
                    if (ds < bestDist)
                    {
                        bestDist = ds;
                        best = i;
                        rev = false;
                    }
                    if (de < bestDist)
                    {
                        bestDist = de;
                        best = i;
                        rev = true;
                    }
                }
                if (best >= 0)
                {
                    if (best != 0) modified = true;
                    ICurve2D c = rest[best];
                    if (rev)
                    {
                        c.Reverse();
                        modified = true;
                    }
                    res.Add(c);
                    rest.RemoveAt(best);
                    found = true;
                }
                else
                {
                    // try to extend at the start of the chain
                    GeoPoint2D start = res[0].StartPoint;
                    for (int i = 0; i < rest.Count; i++)
                    {
                        if ((start | rest[i].EndPoint) < eps)
                        {
                            res.Insert(0, rest[i]);
                            rest.RemoveAt(i);
                            modified = found = true;
                            break;
                        }
                        if ((start | rest[i].StartPoint) < eps)
                        {
                            rest[i].Reverse();
                            res.Insert(0, rest[i]);
                            rest.RemoveAt(i);
                            modified = found = true;
                            break;
                        }
                    }
                }
            }
            if (rest.Count > 0) modified = true;
            return res.ToArray();
        }
        /// <summary>
        /// The closed borders that can be formed of the curves (3D curves are projected into <paramref name="plane"/>).
        /// </summary>
        public static Border[] ClosedBordersFromList(IEnumerable<IGeoObject> curves, Plane plane, double precision)
        {
            List<ICurve2D> c2d = new List<ICurve2D>();
            foreach (IGeoObject go in curves)
            {
                if (go is ICurve c && c.GetProjectedCurve(plane) is ICurve2D p) c2d.Add(p);
            }
            List<Border> res = new List<Border>();
            while (c2d.Count > 0)
            {
                ICurve2D[] chain = Chain(c2d.ToArray(), Math.Max(precision, Precision.eps), out bool _);
                // remove the chained curves from the list (Chain works on clones: match by count from the start element)
                List<ICurve2D> remaining = new List<ICurve2D>();
                foreach (ICurve2D c in c2d)
                {
                    bool used = false;
                    foreach (ICurve2D k in chain)
                    {
                        if (((k.StartPoint | c.StartPoint) < precision && (k.EndPoint | c.EndPoint) < precision) ||
                            ((k.StartPoint | c.EndPoint) < precision && (k.EndPoint | c.StartPoint) < precision))
                        {
                            used = true;
                            break;
                        }
                    }
                    if (!used) remaining.Add(c);
                }
                if (remaining.Count == c2d.Count) break;
                c2d = remaining;
                if ((chain[0].StartPoint | chain[chain.Length - 1].EndPoint) < Math.Max(precision, Precision.eps))
                {
                    Border b = new Border(chain, true, true);
                    res.Add(b);
                }
            }
            return res.ToArray();
        }
        /// <summary>
        /// Position of the point: on the border (within <paramref name="precision"/>), inside, outside, or OpenBorder for an open border.
        /// </summary>
        public Position GetPosition(GeoPoint2D p, double precision)
        {
            if (GetMinDistance(p) <= precision) return Position.OnCurve;
            if (!IsClosed) return Position.OpenBorder;
            return CrossingCount(p) % 2 == 1 ? Position.Inside : Position.Outside;
        }
        public Position GetPosition(GeoPoint2D p)
        {
            return GetPosition(p, Precision.eps);
        }
        private int CrossingCount(GeoPoint2D p)
        {
            BoundingRect ext = Extent;
            double far = 2.0 * (ext.Size + (p | ext.GetCenter())) + 1.0;
            // a direction that is unlikely to pass exactly through a vertex
            GeoVector2D dir = new GeoVector2D(Math.Cos(0.1234567), Math.Sin(0.1234567));
            Line2D ray = new Line2D(p, p + far * dir);
            int count = 0;
            foreach (ICurve2D c in segments)
            {
                foreach (GeoPoint2DWithParameter ip in c.Intersect(ray))
                {
                    if (ip.par1 >= 0.0 && ip.par1 < 1.0 && ip.par2 > 0.0 && ip.par2 <= 1.0) count++;
                }
            }
            return count;
        }
        public double GetMinDistance(GeoPoint2D p)
        {
            double res = double.MaxValue;
            foreach (ICurve2D c in segments) res = Math.Min(res, c.MinDistance(p));
            return res;
        }
        /// <summary>
        /// A point inside the closed border (in the middle of the first inner interval of a horizontal line through the centre).
        /// </summary>
        public GeoPoint2D SomeInnerPoint
        {
            get
            {
                BoundingRect ext = Extent;
                for (int k = 1; k < 8; k++)
                {
                    double y = ext.Bottom + ext.Height * (k % 2 == 1 ? 0.5 + 0.37 / k : 0.5 - 0.37 / k);
                    Line2D l = new Line2D(new GeoPoint2D(ext.Left - 1.0, y), new GeoPoint2D(ext.Right + 1.0, y));
                    List<double> xs = new List<double>();
                    foreach (ICurve2D c in segments)
                        foreach (GeoPoint2DWithParameter ip in c.Intersect(l))
                            if (ip.par1 >= 0.0 && ip.par1 <= 1.0 && ip.par2 >= 0.0 && ip.par2 <= 1.0) xs.Add(ip.p.x);
                    xs.Sort();
                    for (int i = 1; i < xs.Count; i++)
                    {
                        if (xs[i] - xs[i - 1] <= Precision.eps) continue;
                        GeoPoint2D m = new GeoPoint2D((xs[i] + xs[i - 1]) / 2.0, y);
                        if (GetPosition(m) == Position.Inside) return m;
                    }
                }
                return ext.GetCenter();
            }
        }
        /// <summary>
        /// The positions on <paramref name="curve"/> where it crosses this border, sorted.
        /// </summary>
        internal double[] GetIntersectionParameters(ICurve2D curve)
        {
            List<double> res = new List<double>();
            foreach (ICurve2D c in segments)
            {
                foreach (GeoPoint2DWithParameter ip in curve.Intersect(c))
                {
                    if (ip.par1 >= -1e-10 && ip.par1 <= 1.0 + 1e-10 && ip.par2 >= -1e-10 && ip.par2 <= 1.0 + 1e-10) res.Add(Math.Max(0.0, Math.Min(1.0, ip.par1)));
                }
            }
            res.Sort();
            return res.ToArray();
        }
        /// <summary>
        /// The parts of <paramref name="curve"/> inside (<paramref name="returnInsideParts"/>) or outside this border as
        /// interleaved start and end positions on the curve.
        /// </summary>
        public double[] Clip(ICurve2D curve, bool returnInsideParts)
        {
            List<double> pars = new List<double> { 0.0 };
            pars.AddRange(GetIntersectionParameters(curve));
            pars.Add(1.0);
            List<double> res = new List<double>();
            for (int i = 1; i < pars.Count; i++)
            {
                if (pars[i] - pars[i - 1] < 1e-10) continue;
                Position pos = GetPosition(curve.PointAt((pars[i] + pars[i - 1]) / 2.0));
                bool take = returnInsideParts ? (pos == Position.Inside || pos == Position.OnCurve) : pos == Position.Outside;
                if (!take) continue;
                if (res.Count > 0 && res[res.Count - 1] == pars[i - 1]) res[res.Count - 1] = pars[i];
                else
                {
                    res.Add(pars[i - 1]);
                    res.Add(pars[i]);
                }
            }
            return res.ToArray();
        }
        /// <summary>
        /// The points where this border and <paramref name="other"/> meet (within <paramref name="precision"/>);
        /// par1 and par2 are positions on the borders (segment index + position on the segment).
        /// </summary>
        public GeoPoint2DWithParameter[] GetIntersectionPoints(Border other, double precision)
        {
            List<GeoPoint2DWithParameter> res = new List<GeoPoint2DWithParameter>();
            for (int i = 0; i < segments.Length; i++)
            {
                for (int j = 0; j < other.segments.Length; j++)
                {
                    foreach (GeoPoint2DWithParameter ip in segments[i].Intersect(other.segments[j]))
                    {
                        if (ip.par1 < -1e-10 || ip.par1 > 1.0 + 1e-10 || ip.par2 < -1e-10 || ip.par2 > 1.0 + 1e-10) continue;
                        bool dupl = false;
                        foreach (GeoPoint2DWithParameter r in res) if ((r.p | ip.p) < precision) dupl = true;
                        if (!dupl) res.Add(new GeoPoint2DWithParameter(ip.p, i + ip.par1, j + ip.par2));
                    }
                }
            }
            return res.ToArray();
        }
        /// <summary>
        /// The points where <paramref name="curve"/> meets this border; par1 is the position on the border (segment index +
        /// position on the segment), par2 the position on the curve.
        /// </summary>
        public GeoPoint2DWithParameter[] GetIntersectionPoints(ICurve2D curve, double precision)
        {
            return GetIntersectionPoints(new Border(curve), precision);
        }
        /// <summary>
        /// Crossings of the border with itself (other than the joints of neighbouring segments), as triples:
        /// position on the border (segment index + position), the other position, 0.
        /// </summary>
        public double[] GetSelfIntersection(double precision)
        {
            List<double> res = new List<double>();
            int n = segments.Length;
            for (int i = 0; i < n; i++)
            {
                for (int j = i + 1; j < n; j++)
                {
                    bool neighbours = j == i + 1 || (i == 0 && j == n - 1 && IsClosed);
                    foreach (GeoPoint2DWithParameter ip in segments[i].Intersect(segments[j]))
                    {
                        if (ip.par1 < -1e-10 || ip.par1 > 1.0 + 1e-10 || ip.par2 < -1e-10 || ip.par2 > 1.0 + 1e-10) continue;
                        if (neighbours)
                        {
                            // the common joint doesn't count
                            if (j == i + 1 && (ip.p | segments[i].EndPoint) < precision) continue;
                            if (i == 0 && j == n - 1 && (ip.p | segments[0].StartPoint) < precision) continue;
                        }
                        res.Add(i + ip.par1);
                        res.Add(j + ip.par2);
                        res.Add(0.0);
                    }
                }
            }
            return res.ToArray();
        }
        /// <summary>
        /// Removes pairs of neighbouring segments that run back on each other (dead ends).
        /// </summary>
        public void ReduceDeadEnd(double precision)
        {
            List<ICurve2D> l = new List<ICurve2D>(segments);
            bool changed = true;
            while (changed && l.Count > 2)
            {
                changed = false;
                for (int i = 0; i < l.Count; i++)
                {
                    ICurve2D a = l[i], b = l[(i + 1) % l.Count];
                    if ((a.StartPoint | b.EndPoint) < precision && (a.PointAt(0.5) | b.PointAt(0.5)) < precision)
                    {
                        int j = (i + 1) % l.Count;
                        l.RemoveAt(Math.Max(i, j));
                        l.RemoveAt(Math.Min(i, j));
                        changed = true;
                        break;
                    }
                }
            }
            segments = l.ToArray();
        }
        /// <summary>
        /// The borders at distance <paramref name="dist"/> (positive to the left of the direction).
        /// </summary>
        public Border[] GetParallel(double dist, bool approxSpline, double precision, double roundAngle)
        {
            if (!IsClosed)
            {
                // an open border: the parallels of the segments joined by arcs about the inner vertices
                List<ICurve2D> l = new List<ICurve2D>();
                for (int i = 0; i < segments.Length; i++)
                {
                    ICurve2D o = segments[i].Parallel(dist, approxSpline, precision, roundAngle);
                    if (o == null) continue;
                    if (l.Count > 0 && (l[l.Count - 1].EndPoint | o.StartPoint) > Math.Max(precision, Precision.eps))
                    {
                        GeoPoint2D v = segments[i].StartPoint;
                        GeoVector2D r1 = l[l.Count - 1].EndPoint - v, r2 = o.StartPoint - v;
                        l.Add(new Arc2D(v, Math.Abs(dist), new Angle(r1.x, r1.y), new SweepAngle(Math.Atan2(r1 ^ r2, r1 * r2))));
                    }
                    l.Add(o);
                }
                return l.Count == 0 ? new Border[0] : new Border[] { new Border(l.ToArray()) };
            }
            bool ccw = IsCounterClockwise;
            // the region on the left of the border shrinks by dist
            Border b = ccw ? Clone() : CloneReverse(true);
            CompoundShape r = new SimpleShape(b).Shrink(ccw ? dist : -dist);
            List<Border> res = new List<Border>();
            foreach (SimpleShape s in r.SimpleShapes)
            {
                res.Add(ccw ? s.Outline : s.Outline.CloneReverse(true));
                foreach (Border h in s.Holes) res.Add(ccw ? h : h.CloneReverse(true));
            }
            return res.ToArray();
        }
    }
}
