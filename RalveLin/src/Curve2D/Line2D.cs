/*
 * Stores a segment as two points and maps positions linearly between them, so position t gives
 * start + t·(end − start) and the derivative is the same difference vector for every t.
 * Projection, signed distance, splitting and trimming all reuse that linear map, and positions
 * outside 0..1 run onto the extension. Every member that changes a stored point then calls
 * ClearTriangulation. Intersection is solved in closed form against another Line2D. For circles
 * and ellipses it is delegated to them with the two parameters swapped back, and for all other
 * curves it is left to the base implementation.
 */
using System;
using System.Collections.Generic;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// A straight line segment in the plane. Position 0 is the start point, 1 the end point; positions outside
    /// 0..1 lie on the extension.
    /// </summary>
    [Serializable]
    public class Line2D : GeneralCurve2D
    {
        private GeoPoint2D startPoint;
        private GeoPoint2D endPoint;

        public Line2D(GeoPoint2D startPoint, GeoPoint2D endPoint)
        {
            this.startPoint = startPoint;
            this.endPoint = endPoint;
        }
        public override GeoPoint2D StartPoint
        {
            get { return startPoint; }
            set
            {
                startPoint = value;
                ClearTriangulation();
            }
        }
        public override GeoPoint2D EndPoint
        {
            get { return endPoint; }
            set
            {
                endPoint = value;
                ClearTriangulation();
            }
        }
        protected override int InitialSampleCount => 1;
        public override GeoPoint2D PointAt(double Position)
        {
            return startPoint + Position * (endPoint - startPoint);
        }
        public override GeoVector2D DirectionAt(double Position)
        {
            return endPoint - startPoint;
        }
        public override GeoVector2D StartDirection => endPoint - startPoint;
        public override GeoVector2D EndDirection => endPoint - startPoint;
        public override GeoVector2D MiddleDirection => endPoint - startPoint;
        public override double Length => startPoint | endPoint;
        public override bool IsClosed => false;
        /// <summary>
        /// The position of the foot of the perpendicular on the (extended) line.
        /// </summary>
        public override double PositionOf(GeoPoint2D p)
        {
            GeoVector2D d = endPoint - startPoint;
            double l2 = d * d;
            // A degenerate segment has no direction, so every point maps to position 0 instead of
            // dividing by zero.
            if (l2 == 0.0) return 0.0;
            // The projection of p − start onto d is divided by |d|², so the result is in segment
            // units: for start (0,0), end (4,0) and p (1,3) it gives (1·4 + 3·0)/16 = 0.25.
            return ((p - startPoint) * d) / l2;
        }
        /// <summary>
        /// The signed distance of the point from the (extended) line, positive on the left side.
        /// </summary>
        public override double Distance(GeoPoint2D p)
        {
            GeoVector2D d = endPoint - startPoint;
            double l = d.Length;
            // With start and end equal there is no line, so the plain distance to that single
            // point is returned.
            if (l == 0.0) return p | startPoint;
            // The cross product of the direction with p − start is a parallelogram area, and
            // dividing by the base length leaves its height: with start (0,0), end (4,0) and p
            // (1,3) it is (4·3 − 0·1)/4 = 3, positive above this rightward segment.
            return (d ^ (p - startPoint)) / l;
        }
        /// <summary>
        /// The distance of the point from the segment.
        /// </summary>
        public override double MinDistance(GeoPoint2D p)
        {
            // Unlike Distance, this does not use the extended line and carries no sign.
            return DistToSegment(p, startPoint, endPoint);
        }
        public override ICurve2D Clone()
        {
            return new Line2D(startPoint, endPoint);
        }
        public override void Copy(ICurve2D toCopyFrom)
        {
            startPoint = toCopyFrom.StartPoint;
            endPoint = toCopyFrom.EndPoint;
            ClearTriangulation();
        }
        public override void Reverse()
        {
            // After the swap, position t gives the point the old line had at 1 − t.
            GeoPoint2D t = startPoint;
            startPoint = endPoint;
            endPoint = t;
            ClearTriangulation();
        }
        public override ICurve2D GetModified(ModOp2D m)
        {
            return new Line2D(m * startPoint, m * endPoint);
        }
        public override void Move(double x, double y)
        {
            GeoVector2D d = new GeoVector2D(x, y);
            startPoint = startPoint + d;
            endPoint = endPoint + d;
            ClearTriangulation();
        }
        public override ICurve2D Trim(double StartPos, double EndPos)
        {
            // Both positions go through the linear map, so values outside 0..1 lengthen the line,
            // StartPos > EndPos gives a reversed line and equal positions give a line of zero
            // length.
            return new Line2D(PointAt(StartPos), PointAt(EndPos));
        }
        public override ICurve2D[] Split(double Position)
        {
            // A position at or beyond either end would leave one piece empty, so the whole line
            // comes back as a single clone.
            if (Position <= 0.0 || Position >= 1.0) return new ICurve2D[] { Clone() };
            GeoPoint2D m = PointAt(Position);
            return new ICurve2D[] { new Line2D(startPoint, m), new Line2D(m, endPoint) };
        }
        public override BoundingRect GetExtent()
        {
            return new BoundingRect(startPoint, endPoint);
        }
        public override double GetArea()
        {
            // Half the cross product of the two endpoint vectors is the signed area of the
            // triangle origin–start–end: for (1,0) to (0,1) it is 0.5·(1·1 − 0·0) = 0.5. Summed
            // over a closed chain, these triangles give the area of the loop.
            return 0.5 * (startPoint.x * endPoint.y - startPoint.y * endPoint.x);
        }
        public override ICurve2D Parallel(double Dist, bool approxSpline, double precision, double roundAngle)
        {
            // The unit direction is turned left and scaled by Dist, and both endpoints move by the
            // same vector, so the copy keeps its direction and length.
            GeoVector2D d = (endPoint - startPoint).Normalized.ToLeft();
            return new Line2D(startPoint + Dist * d, endPoint + Dist * d);
        }
        public override GeoPoint2D[] PerpendicularFoot(GeoPoint2D FromHere)
        {
            // The foot is taken on the extended line, so it may lie outside the segment; exactly
            // one point is returned.
            return new GeoPoint2D[] { PointAt(PositionOf(FromHere)) };
        }
        public override GeoPoint2D[] TangentPoints(GeoPoint2D FromHere, GeoPoint2D CloseTo)
        {
            // A straight segment has no tangent points, so the result is always empty.
            return new GeoPoint2D[0];
        }
        public override double[] GetInflectionPoints()
        {
            return new double[0];
        }
        public override bool TryPointDeriv2At(double position, out GeoPoint2D point, out GeoVector2D deriv, out GeoVector2D deriv2)
        {
            point = PointAt(position);
            deriv = endPoint - startPoint;
            // The second derivative of a linear map is zero, so this evaluation always succeeds.
            deriv2 = GeoVector2D.NullVector;
            return true;
        }
        public override GeoPoint2DWithParameter[] Intersect(ICurve2D IntersectWith)
        {
            if (IntersectWith is Line2D l)
            {
                // Both lines are treated as infinite here, so the returned positions may lie
                // outside 0..1; parallel lines give no point.
                if (IntersectLines(startPoint, endPoint, l.startPoint, l.endPoint, out double a, out double b))
                {
                    return new GeoPoint2DWithParameter[] { new GeoPoint2DWithParameter(PointAt(a), a, b) };
                }
                return new GeoPoint2DWithParameter[0];
            }
            if (IntersectWith is Circle2D || IntersectWith is Ellipse2D)
            {
                // Circles and ellipses report their own position first, so each result is rebuilt
                // with par1 and par2 swapped to put this line's position first.
                GeoPoint2DWithParameter[] res = IntersectWith.Intersect(this);
                for (int i = 0; i < res.Length; i++) res[i] = new GeoPoint2DWithParameter(res[i].p, res[i].par2, res[i].par1);
                return res;
            }
            return base.Intersect(IntersectWith);
        }
        /// <summary>
        /// Intersection of the two infinite lines through the segments; <paramref name="par1"/>, <paramref name="par2"/>
        /// are the positions on them. False for parallel lines.
        /// </summary>
        internal static bool IntersectLines(GeoPoint2D s1, GeoPoint2D e1, GeoPoint2D s2, GeoPoint2D e2, out double par1, out double par2)
        {
            GeoVector2D d1 = e1 - s1, d2 = e2 - s2;
            // The cross product of the two directions is the determinant of the 2×2 system s1 +
            // par1·d1 = s2 + par2·d2.
            double det = d1 ^ d2;
            // The test is relative to both lengths, so it rejects directions whose angle has a
            // sine of at most 1e-14 at any scale; the exact zero check also catches zero-length
            // directions.
            if (Math.Abs(det) <= 1e-14 * d1.Length * d2.Length || det == 0.0)
            {
                par1 = par2 = double.NaN;
                return false;
            }
            GeoVector2D r = s2 - s1;
            // By Cramer's rule, crossing the system with d2 and then with d1 isolates each
            // parameter. For s1 (0,0), e1 (2,0), s2 (1,−1) and e2 (1,1) the determinant is 4 and r
            // is (1,−1), so both parameters are 2/4 = 0.5, the point (1,0).
            par1 = (r ^ d2) / det;
            par2 = (r ^ d1) / det;
            return true;
        }
        /// <summary>
        /// Intersection of two segments (positions within 0..1 on both).
        /// </summary>
        internal static bool SegmentIntersection(GeoPoint2D s1, GeoPoint2D e1, GeoPoint2D s2, GeoPoint2D e2, out double par1, out double par2)
        {
            if (!IntersectLines(s1, e1, s2, e2, out par1, out par2)) return false;
            // The small margin lets a crossing exactly at an endpoint survive rounding, so
            // segments that touch end to end still intersect.
            const double e = 1e-10;
            return par1 >= -e && par1 <= 1.0 + e && par2 >= -e && par2 <= 1.0 + e;
        }
        public override IGeoObject MakeGeoObject(Plane p)
        {
            Line res = Line.Construct();
            // Each 2D endpoint is mapped into the plane, giving a 3D line with matching endpoints.
            res.StartPoint = p.ToGlobal(startPoint);
            res.EndPoint = p.ToGlobal(endPoint);
            return res;
        }
    }
}
