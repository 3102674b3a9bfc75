/*
 * Keeps an array of vertices and treats each consecutive pair as one segment, with every segment
 * taking an equal share of the position range regardless of its length. Locate turns a position
 * into a segment index and a local fraction; evaluation and projection work per segment and then
 * map back through (i + t)/n. A chain counts as closed when its first and last vertices coincide
 * within Precision.eps. Parallel uses this to join the last offset segment to the first, and
 * MakeGeoObject uses it to drop the repeated vertex. MakePolyline2D removes consecutive duplicates
 * and builds the results of Trim and Parallel.
 */
using System;
using System.Collections.Generic;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// A chain of straight segments through the vertices. Segment i covers the positions i/n .. (i+1)/n (n segments).
    /// </summary>
    [Serializable]
    public class Polyline2D : GeneralCurve2D
    {
        private GeoPoint2D[] vertex;

        public Polyline2D(GeoPoint2D[] vertex)
        {
            // The array is copied, so later changes to the caller's array do not reach this
            // polyline.
            this.vertex = (GeoPoint2D[])vertex.Clone();
        }
        /// <summary>
        /// The polyline through the points without consecutive duplicates; null if fewer than two distinct points remain.
        /// </summary>
        public static Polyline2D MakePolyline2D(GeoPoint2D[] points)
        {
            List<GeoPoint2D> pts = new List<GeoPoint2D>();
            foreach (GeoPoint2D p in points)
            {
                // Each point is compared only with the last one kept, so (0,0), (0,0), (1,0) gives
                // two vertices, while a return to an earlier, non-adjacent point is kept.
                if (pts.Count == 0 || (pts[pts.Count - 1] | p) > Precision.eps) pts.Add(p);
            }
            if (pts.Count < 2) return null;
            return new Polyline2D(pts.ToArray());
        }
        private int Segments => vertex.Length - 1;
        private void Locate(double Position, out int seg, out double t)
        {
            // With three vertices (two segments), position 0.75 gives s = 1.5, segment 1 and t =
            // 0.5. Position 1 is clamped to the last segment with t = 1, and positions outside
            // 0..1 extrapolate the first or last segment.
            double s = Position * Segments;
            seg = (int)Math.Floor(s);
            if (seg < 0) seg = 0;
            if (seg >= Segments) seg = Segments - 1;
            t = s - seg;
        }
        public override GeoPoint2D PointAt(double Position)
        {
            Locate(Position, out int seg, out double t);
            return vertex[seg] + t * (vertex[seg + 1] - vertex[seg]);
        }
        public override GeoVector2D DirectionAt(double Position)
        {
            Locate(Position, out int seg, out double _);
            // The segment vector is scaled by the segment count, the chain rule for the
            // equal-share parametrization; at an interior vertex the following segment's direction
            // is used.
            return Segments * (vertex[seg + 1] - vertex[seg]);
        }
        public override GeoPoint2D StartPoint
        {
            get { return vertex[0]; }
            set
            {
                vertex[0] = value;
                ClearTriangulation();
            }
        }
        public override GeoPoint2D EndPoint
        {
            get { return vertex[vertex.Length - 1]; }
            set
            {
                vertex[vertex.Length - 1] = value;
                ClearTriangulation();
            }
        }
        protected override int InitialSampleCount => Segments;
        public override double Length
        {
            get
            {
                double l = 0.0;
                for (int i = 1; i < vertex.Length; i++) l += vertex[i] | vertex[i - 1];
                return l;
            }
        }
        public override double PositionOf(GeoPoint2D p)
        {
            double best = double.MaxValue, res = 0.0;
            for (int i = 0; i < Segments; i++)
            {
                GeoVector2D d = vertex[i + 1] - vertex[i];
                double l2 = d * d;
                // The projection is clamped to each segment, and a zero-length segment is measured
                // from its vertex.
                double t = l2 == 0.0 ? 0.0 : Math.Max(0.0, Math.Min(1.0, ((p - vertex[i]) * d) / l2));
                double dist = p | (vertex[i] + t * d);
                if (dist < best)
                {
                    best = dist;
                    // t on segment i of n maps back to (i + t)/n; on ties the earlier segment is
                    // kept.
                    res = (i + t) / Segments;
                }
            }
            return res;
        }
        public override BoundingRect GetExtent()
        {
            return new BoundingRect(vertex);
        }
        public override double GetArea()
        {
            double a = 0.0;
            // This is the shoelace sum: for the closed unit square (0,0), (1,0), (1,1), (0,1),
            // (0,0) the terms are 0, 0.5, 0.5 and 0, giving 1, positive for counterclockwise
            // order.
            for (int i = 1; i < vertex.Length; i++) a += 0.5 * (vertex[i - 1].x * vertex[i].y - vertex[i - 1].y * vertex[i].x);
            return a;
        }
        /// <summary>
        /// The segments as lines.
        /// </summary>
        public ICurve2D[] GetSubCurves()
        {
            ICurve2D[] res = new ICurve2D[Segments];
            for (int i = 0; i < Segments; i++) res[i] = new Line2D(vertex[i], vertex[i + 1]);
            return res;
        }
        public override ICurve2D Clone()
        {
            return new Polyline2D(vertex);
        }
        public override void Copy(ICurve2D toCopyFrom)
        {
            // The other vertex array is copied, so the two polylines do not share it; a source
            // that is not a Polyline2D fails the cast.
            vertex = (GeoPoint2D[])((Polyline2D)toCopyFrom).vertex.Clone();
            ClearTriangulation();
        }
        public override void Reverse()
        {
            // Reversing the vertices maps each position p to 1 − p.
            Array.Reverse(vertex);
            ClearTriangulation();
        }
        public override ICurve2D GetModified(ModOp2D m)
        {
            GeoPoint2D[] v = new GeoPoint2D[vertex.Length];
            for (int i = 0; i < v.Length; i++) v[i] = m * vertex[i];
            return new Polyline2D(v);
        }
        public override void Move(double x, double y)
        {
            for (int i = 0; i < vertex.Length; i++) vertex[i] = new GeoPoint2D(vertex[i].x + x, vertex[i].y + y);
            ClearTriangulation();
        }
        public override ICurve2D Trim(double StartPos, double EndPos)
        {
            if (StartPos == EndPos) return null;
            bool rev = StartPos > EndPos;
            double a = Math.Min(StartPos, EndPos), b = Math.Max(StartPos, EndPos);
            // For vertices (0,0), (1,0), (2,0) and positions 0.25..0.75, the points are (0.5,0),
            // the vertex (1,0) at position 0.5, and (1.5,0).
            List<GeoPoint2D> pts = new List<GeoPoint2D> { PointAt(a) };
            for (int i = 1; i < vertex.Length - 1; i++)
            {
                double pos = (double)i / Segments;
                // Only vertices strictly inside the range are kept, so a bound landing exactly on
                // a vertex does not add that point twice.
                if (pos > a && pos < b) pts.Add(vertex[i]);
            }
            pts.Add(PointAt(b));
            Polyline2D res = MakePolyline2D(pts.ToArray());
            // If fewer than two distinct points remain, a line between the two nearly coincident
            // bounds is returned instead of null.
            if (res == null) return new Line2D(pts[0], pts[pts.Count - 1]);
            if (rev) res.Reverse();
            return res;
        }
        /// <summary>
        /// The parallel polyline: each segment moved by <paramref name="Dist"/> to its left, neighbouring segments
        /// meeting where their carriers cross (sharp corners, also between the last and first segment of a closed one).
        /// </summary>
        public override ICurve2D Parallel(double Dist, bool approxSpline, double precision, double roundAngle)
        {
            List<Line2D> moved = new List<Line2D>();
            for (int i = 0; i + 1 < vertex.Length; i++)
            {
                GeoVector2D d = vertex[i + 1] - vertex[i];
                // Zero-length segments have no direction and are skipped, so their neighbours meet
                // directly.
                if (d.Length <= Precision.eps) continue;
                GeoVector2D n = Dist * d.Normalized.ToLeft();
                moved.Add(new Line2D(vertex[i] + n, vertex[i + 1] + n));
            }
            if (moved.Count == 0) return null;
            // Closed needs at least three offset segments and a first vertex that matches the
            // last.
            bool closed = moved.Count > 2 && (vertex[0] | vertex[vertex.Length - 1]) <= Precision.eps;
            // In a closed chain the start is the crossing of the last and first offset segments,
            // so the first and last points coincide again; an open chain keeps the free ends of
            // its outer segments.
            List<GeoPoint2D> points = new List<GeoPoint2D> { closed ? Corner(moved[moved.Count - 1], moved[0]) : moved[0].StartPoint };
            // Each inner vertex is replaced by the crossing of the two offset segments around it,
            // which lengthens them at outer corners and shortens them at inner ones.
            for (int i = 0; i + 1 < moved.Count; i++) points.Add(Corner(moved[i], moved[i + 1]));
            points.Add(closed ? points[0] : moved[moved.Count - 1].EndPoint);
            // Duplicates from collapsed corners are removed, and the result is null if fewer than
            // two distinct points remain.
            return MakePolyline2D(points.ToArray());
        }
        /// <summary>Where the carriers of two consecutive segments cross; the end of the first for parallel ones.</summary>
        private static GeoPoint2D Corner(Line2D first, Line2D second)
        {
            if (Geometry.IntersectLL(first.StartPoint, first.EndPoint, second.StartPoint, second.EndPoint, out GeoPoint2D ip)) return ip;
            // Parallel carriers have no single crossing, so the end of the first offset segment is
            // taken; for collinear neighbours running the same way, this is also where the second
            // one starts.
            return first.EndPoint;
        }
        public override IGeoObject MakeGeoObject(Plane p)
        {
            // a closed chain repeats its first vertex at its end (as Polyline.GetProjectedCurve gives it)
            bool closed = vertex.Length > 3 && (vertex[0] | vertex[vertex.Length - 1]) <= Precision.eps;
            // The repeated last vertex of a closed chain is dropped and the closing is passed as a
            // flag instead, so the 3D polyline has no duplicate point.
            GeoPoint[] pts = new GeoPoint[closed ? vertex.Length - 1 : vertex.Length];
            for (int i = 0; i < pts.Length; i++) pts[i] = p.ToGlobal(vertex[i]);
            Polyline res = Polyline.Construct();
            res.SetPoints(pts, closed);
            return res;
        }
    }
}
