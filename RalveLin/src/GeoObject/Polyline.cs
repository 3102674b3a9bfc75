/*
 * Stores a vertex array and a closed flag and derives every segment from them. Vertex wraps
 * indices, so the last segment of a closed polyline returns to vertex 0. Segment maps a position
 * in 0..1 to a segment index plus a local parameter, and PointAt, DirectionAt and Trim go through
 * that mapping. Position is therefore proportional to the segment count, not to arc length. Edits
 * go through SetPoints or SetPoint inside a Changing scope, and SetPoints copies the incoming
 * array.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A polygon of straight segments through its vertices, open or closed. Each segment takes the
    /// same share of the position range 0..1.
    /// </summary>
    [Serializable]
    public class Polyline : GeneralCurve, ICurve, ISerializable
    {
        private GeoPoint[] vertices = new GeoPoint[0];
        private bool closed;

        protected Polyline() { }
        public static Polyline Construct() => new Polyline();
        public static Polyline FromPoints(GeoPoint[] points, bool closed)
        {
            Polyline res = Construct();
            res.SetPoints(points, closed);
            return res;
        }

        public void SetPoints(GeoPoint[] points, bool closed)
        {
            using (new Changing(this))
            {
                // Because of the copy, later changes to the caller's array do not reach the
                // polyline.
                vertices = (GeoPoint[])points.Clone();
                this.closed = closed;
            }
        }
        /// <summary>
        /// Like SetPoints, but refuses (returns false) fewer than two points or two equal consecutive points.
        /// </summary>
        public bool TrySetPoints(GeoPoint[] points, bool closed)
        {
            if (points == null || points.Length < 2) return false;
            // Only consecutive pairs are checked, so a closed polyline whose last vertex equals
            // its first is still accepted.
            for (int i = 1; i < points.Length; ++i) if ((points[i - 1] | points[i]) < Precision.eps) return false;
            SetPoints(points, closed);
            return true;
        }
        public int PointCount => vertices.Length;
        /// <summary>
        /// Returns a copy; SetPoint is the way to change a vertex.
        /// </summary>
        public GeoPoint[] Vertices => (GeoPoint[])vertices.Clone();
        public GeoPoint GetPoint(int index) => vertices[index];
        public void SetPoint(int index, GeoPoint p)
        {
            using (new Changing(this))
            {
                vertices[index] = p;
            }
        }
        public override bool IsClosed => closed;
        /// <summary>
        /// The first vertex (for a closed polyline also where it ends).
        /// </summary>
        public override GeoPoint StartPoint
        {
            get => vertices[0];
            set => SetPoint(0, value);
        }
        /// <summary>
        /// The last vertex of an open polyline; a closed one ends at its first vertex.
        /// </summary>
        public override GeoPoint EndPoint
        {
            get => closed ? vertices[0] : vertices[vertices.Length - 1];
            set => SetPoint(closed ? 0 : vertices.Length - 1, value);
        }
        /// <summary>
        /// An open polyline with n vertices has n-1 segments; a closed one has n, including the one
        /// back to vertex 0.
        /// </summary>
        private int SegmentCount => closed ? vertices.Length : vertices.Length - 1;
        private GeoPoint Vertex(int i) => vertices[i % vertices.Length];
        /// <summary>
        /// A polyline is made of its segments (<see cref="SubCurves"/>).
        /// </summary>
        public override bool IsComposed => true;

        protected override double[] GetBasePoints()
        {
            // At least one interval, so a polyline with fewer than two vertices still yields 0 and
            // 1. Otherwise the base points are the vertex positions i/n.
            int n = Math.Max(1, SegmentCount);
            double[] res = new double[n + 1];
            for (int i = 0; i <= n; ++i) res[i] = (double)i / n;
            return res;
        }
        private int Segment(double position, out double local)
        {
            int n = SegmentCount;
            // Clamping keeps position 1 on the last segment. With 3 segments, position 0.5 gives
            // 1.5, so segment 1 with local 0.5; position 1 gives segment 2 with local 1. Positions
            // outside 0..1 give local values outside 0..1, which extend the first or last segment.
            int i = Math.Max(0, Math.Min(n - 1, (int)Math.Floor(position * n)));
            local = position * n - i;
            return i;
        }
        public override GeoPoint PointAt(double position)
        {
            // With no segment (no vertex, or one vertex when open) the curve is a single point, or
            // the origin when there is no vertex.
            if (SegmentCount < 1) return vertices.Length > 0 ? vertices[0] : GeoPoint.Origin;
            int i = Segment(position, out double t);
            return Vertex(i) + t * (Vertex(i + 1) - Vertex(i));
        }
        public override GeoVector DirectionAt(double position)
        {
            if (SegmentCount < 1) return GeoVector.NullVector;
            int i = Segment(position, out double _);
            // Derivative with respect to position: a segment spans 1/n of the range, so its vector
            // is scaled by n.
            return SegmentCount * (Vertex(i + 1) - Vertex(i));
        }
        public override double Length
        {
            get
            {
                double l = 0.0;
                for (int i = 0; i < SegmentCount; ++i) l += Vertex(i) | Vertex(i + 1);
                return l;
            }
        }
        public override double PositionOf(GeoPoint p)
        {
            double best = 0.0, bestDist = double.MaxValue;
            int n = SegmentCount;
            for (int i = 0; i < n; ++i)
            {
                GeoVector dir = Vertex(i + 1) - Vertex(i);
                double l2 = dir * dir;
                // Nearest point on each segment, clamped to its ends; a zero-length segment uses
                // its start vertex.
                double t = l2 == 0.0 ? 0.0 : Math.Max(0.0, Math.Min(1.0, ((p - Vertex(i)) * dir) / l2));
                double d = p | (Vertex(i) + t * dir);
                // The strict comparison keeps the earlier segment on a tie, such as at a shared
                // vertex.
                if (d < bestDist) { bestDist = d; best = (i + t) / n; }
            }
            return best;
        }
        public override void Reverse()
        {
            GeoPoint[] v = Vertices;
            Array.Reverse(v);
            if (closed && v.Length > 0)
            {
                // keep the start vertex
                GeoPoint last = v[v.Length - 1];
                // Reversing [A,B,C,D] gives [D,C,B,A]. Shifting right by one and moving the last
                // element to the front gives [A,D,C,B], the same loop run backwards from A.
                Array.Copy(v, 0, v, 1, v.Length - 1);
                v[0] = last;
            }
            SetPoints(v, closed);
        }
        public override void Trim(double startPos, double endPos)
        {
            int i0 = Segment(startPos, out double _), i1 = Segment(endPos, out double _);
            List<GeoPoint> v = new List<GeoPoint> { PointAt(startPos) };
            // Keeps the vertices that lie strictly inside the range, while the two ends are
            // interpolated on their segments. For example, 3 segments trimmed from 0.2 to 0.8 give
            // segments 0 and 2, so the result is PointAt(0.2), vertex 1, vertex 2, PointAt(0.8).
            for (int i = i0 + 1; i <= i1; ++i) v.Add(Vertex(i));
            v.Add(PointAt(endPos));
            // The result is open even when a closed polyline is trimmed.
            SetPoints(v.ToArray(), false);
        }
        public override ICurve[] Split(double position)
        {
            // A position at or beyond either end returns one copy instead of two pieces.
            if (position <= 0.0 || position >= 1.0) return new ICurve[] { (ICurve)Clone() };
            Polyline p1 = (Polyline)Clone(), p2 = (Polyline)Clone();
            p1.Trim(0.0, position);
            p2.Trim(position, 1.0);
            return new ICurve[] { p1, p2 };
        }
        /// <summary>
        /// The snap points of a curve and every vertex.
        /// </summary>
        public override void FindSnapPoint(SnapPointFinder spf)
        {
            base.FindSnapPoint(spf);
            if (!spf.Accept(this) || !spf.SnapToObjectSnapPoint) return;
            foreach (GeoPoint v in vertices) spf.Check(v, this, SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint);
        }
        public override IGeoObject Clone()
        {
            Polyline res = Construct();
            res.vertices = (GeoPoint[])vertices.Clone();
            res.closed = closed;
            res.CopyAttributes(this);
            return res;
        }
        /// <summary>
        /// The segments as lines: segment i runs from vertex i to vertex i + 1 (a closed polyline's last one back to vertex 0).
        /// </summary>
        public override ICurve[] SubCurves
        {
            get
            {
                ICurve[] res = new ICurve[SegmentCount];
                for (int i = 0; i < res.Length; ++i) res[i] = Line.TwoPoints(Vertex(i), Vertex(i + 1));
                return res;
            }
        }
        /// <summary>
        /// The segments as lines with the attributes of the polyline.
        /// </summary>
        public override GeoObjectList Decompose()
        {
            GeoObjectList res = new GeoObjectList();
            foreach (ICurve segment in SubCurves)
            {
                ((IGeoObject)segment).CopyAttributes(this);
                res.Add((IGeoObject)segment);
            }
            return res;
        }
        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            Polyline o = (Polyline)toCopyFrom;
            SetPoints(o.vertices, o.closed);
        }
        public override void Modify(ModOp m)
        {
            GeoPoint[] v = new GeoPoint[vertices.Length];
            for (int i = 0; i < v.Length; ++i) v[i] = m * vertices[i];
            SetPoints(v, closed);
        }
        public override BoundingCube GetBoundingCube()
        {
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            foreach (GeoPoint p in vertices) res.MinMax(p);
            return res;
        }
        public override ICurve2D GetProjectedCurve(Plane p)
        {
            // A closed polyline repeats vertex 0 at the end, because Vertex wraps the index, so
            // the 2D polyline is closed by its points.
            GeoPoint2D[] p2d = new GeoPoint2D[closed ? vertices.Length + 1 : vertices.Length];
            for (int i = 0; i < p2d.Length; ++i) p2d[i] = p.Project(Vertex(i));
            return new Polyline2D(p2d);
        }
        public override ICurve Approximate(bool linesOnly, double maxError)
        {
            // Already made only of lines, so a copy meets any error bound.
            return (ICurve)Clone();
        }

        protected Polyline(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            // These key names must match those written in GetObjectData.
            vertices = (GeoPoint[])info.GetValue("Vertices", typeof(GeoPoint[]));
            closed = info.GetBoolean("Closed");
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Vertices", vertices);
            info.AddValue("Closed", closed);
        }
    }
}
