using System;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// A curve in a plane (e.g. in the (u,v) parameter space of a surface or in a drawing plane).
    /// Positions are normalized: 0 is the start point, 1 the end point.
    /// </summary>
    public interface ICurve2D
    {
        GeoPoint2D StartPoint { get; set; }
        GeoPoint2D EndPoint { get; set; }
        GeoVector2D StartDirection { get; }
        GeoVector2D EndDirection { get; }
        GeoVector2D MiddleDirection { get; }
        /// <summary>
        /// The derivative at the position (not normalized).
        /// </summary>
        GeoVector2D DirectionAt(double Position);
        GeoPoint2D PointAt(double Position);
        /// <summary>
        /// The position of the point on the curve closest to <paramref name="p"/> (may be outside 0..1 for extendable curves).
        /// </summary>
        double PositionOf(GeoPoint2D p);
        double Length { get; }
        /// <summary>
        /// The signed area swept by the vector from the origin to the curve point (0.5 * integral of x dy - y dx);
        /// summed over a closed counterclockwise loop it gives the enclosed area.
        /// </summary>
        double GetArea();
        ICurve2D[] Split(double Position);
        double Distance(GeoPoint2D p);
        double MinDistance(ICurve2D Other);
        double MinDistance(GeoPoint2D p);
        ICurve2D Trim(double StartPos, double EndPos);
        /// <summary>
        /// The parallel (offset) curve at distance <paramref name="Dist"/>, positive to the left of the direction.
        /// </summary>
        ICurve2D Parallel(double Dist, bool approxSpline, double precision, double roundAngle);
        GeoPoint2DWithParameter[] Intersect(ICurve2D IntersectWith);
        GeoPoint2DWithParameter[] Intersect(GeoPoint2D StartPoint, GeoPoint2D EndPoint);
        GeoPoint2D[] PerpendicularFoot(GeoPoint2D FromHere);
        GeoPoint2D[] TangentPoints(GeoPoint2D FromHere, GeoPoint2D CloseTo);
        double[] GetInflectionPoints();
        void Reverse();
        ICurve2D Clone();
        ICurve2D CloneReverse(bool reverse);
        void Move(double x, double y);
        bool IsClosed { get; }
        bool IsParameterOnCurve(double par);
        ICurve2D GetModified(ModOp2D m);
        IGeoObject MakeGeoObject(Plane p);
        BoundingRect GetExtent();
        UserData UserData { get; }
        bool TryPointDeriv2At(double position, out GeoPoint2D point, out GeoVector2D deriv, out GeoVector2D deriv2);
    }
}
