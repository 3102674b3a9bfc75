/*
 * The shared object base samples any curve through this contract. It walks PointAt over positions
 * 0 to 1, split at the quarters and the save positions, and halves each interval while the middle
 * point strays from the chord.
 */
using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A 3D curve with a position parameter running from 0 (start point) to 1 (end point).
    /// </summary>
    public interface ICurve : IGeoObject
    {
        GeoPoint StartPoint { get; set; }
        GeoPoint EndPoint { get; set; }
        GeoVector StartDirection { get; }
        GeoVector EndDirection { get; }
        GeoPoint PointAt(double position);
        GeoVector DirectionAt(double position);
        bool TryPointDeriv2At(double position, out GeoPoint point, out GeoVector deriv, out GeoVector deriv2);
        double PositionOf(GeoPoint p);
        double PositionOf(GeoPoint p, double prefer);
        double PositionOf(GeoPoint p, Plane pl);
        double PositionAtLength(double length);
        double ParameterToPosition(double parameter);
        double PositionToParameter(double position);
        /// <summary>
        /// When Length is at most Precision.eps, the base samples only the start point, so hit
        /// tests and painting treat the curve as one point.
        /// </summary>
        double Length { get; }
        double EndParameter { get; }
        double DistanceTo(GeoPoint p);
        void Reverse();
        ICurve[] Split(double position);
        ICurve[] Split(double position1, double position2);
        void Trim(double startPos, double endPos);
        ICurve Clone();
        ICurve CloneModified(ModOp m);
        void Modify(ModOp m);
        bool IsClosed { get; }
        bool IsSingular { get; }
        bool IsComposed { get; }
        ICurve[] SubCurves { get; }
        PlanarState GetPlanarState();
        Plane GetPlane();
        bool IsInPlane(Plane p);
        ICurve2D GetProjectedCurve(Plane p);
        BoundingCube GetExtent();
        double[] TangentPosition(GeoVector direction);
        /// <summary>
        /// Only positions strictly between 0 and 1 are used as sampling boundaries, and null counts
        /// as none.
        /// </summary>
        double[] GetSavePositions();
        double[] GetPlaneIntersection(Plane plane);
        ICurve Approximate(bool linesOnly, double maxError);
        bool SameGeometry(ICurve other, double precision);
        bool Extend(double atStart, double atEnd);
    }
}
