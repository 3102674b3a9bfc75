/*
 * Declares the contract every parametric surface meets: points, derivatives and normals at (u,v),
 * the way back from a 3D point to (u,v), turning curves between parameter space and 3D, copying
 * and transforming, intersecting with lines, curves, planes and other surfaces, and reporting
 * bounds, singularities and periodicity. ISurfaceImpl gives default implementations for most of
 * it.
 */
using System;
using System.Collections.Generic;
using RalveLin.UserInterface;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A parametric surface: (u,v) in its parameter space maps to a point in 3D.
    /// </summary>
    public interface ISurface
    {
        GeoPoint PointAt(GeoPoint2D uv);
        /// <summary>
        /// Maps a 3D point back into parameter space; ImportStep uses it to turn sampled edge
        /// points into (u,v).
        /// </summary>
        GeoPoint2D PositionOf(GeoPoint p);
        GeoVector UDirection(GeoPoint2D uv);
        GeoVector VDirection(GeoPoint2D uv);
        GeoVector GetNormal(GeoPoint2D uv);
        void DerivationAt(GeoPoint2D uv, out GeoPoint location, out GeoVector du, out GeoVector dv);
        ICurve FixedU(double u, double vmin, double vmax);
        ICurve FixedV(double v, double umin, double umax);
        ICurve Make3dCurve(ICurve2D curve2d);
        ICurve2D GetProjectedCurve(ICurve curve, double precision);
        ISurface Clone();
        void CopyData(ISurface copyFrom);
        void Modify(ModOp m);
        ISurface GetModified(ModOp m);
        /// <summary>
        /// ImportStep calls it on a clone to turn the surface's normal over; the returned ModOp2D
        /// is a transformation of the parameter space.
        /// </summary>
        ModOp2D ReverseOrientation();
        ISurface GetOffsetSurface(double offset);
        ISurface GetCanonicalForm(double precision, BoundingRect? bounds = null);
        bool SameGeometry(BoundingRect thisBounds, ISurface other, BoundingRect otherBounds, double precision, out ModOp2D firstToSecond);
        double GetDistance(GeoPoint p);
        GeoPoint2D[] PerpendicularFoot(GeoPoint fromHere);
        GeoPoint2D[] GetLineIntersection(GeoPoint startPoint, GeoVector direction);
        IDualSurfaceCurve[] GetDualSurfaceCurves(BoundingRect thisBounds, ISurface other, BoundingRect otherBounds, List<GeoPoint> seeds, List<Tuple<double, double, double, double>> extremePositions);
        IDualSurfaceCurve[] GetPlaneIntersection(PlaneSurface pl, double umin, double umax, double vmin, double vmax, double precision);
        void Intersect(ICurve curve, BoundingRect uvExtent, out GeoPoint[] ips, out GeoPoint2D[] uvOnFaces, out double[] uOnCurve3Ds);
        ICurve[] Intersect(BoundingRect thisBounds, ISurface other, BoundingRect otherBounds);
        ICurve2D[] GetTangentCurves(GeoVector direction, double umin, double umax, double vmin, double vmax);
        void GetSafeParameterSteps(double umin, double umax, double vmin, double vmax, out double[] intu, out double[] intv);
        void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax);
        void SetBounds(BoundingRect boundingRect);
        double[] GetUSingularities();
        double[] GetVSingularities();
        /// <summary>
        /// When a flag is set, the matching period is the shift in u or v that gives the same
        /// point; ImportStep adds whole multiples of it to keep parameter curves continuous.
        /// </summary>
        bool IsUPeriodic { get; }
        bool IsVPeriodic { get; }
        double UPeriod { get; }
        double VPeriod { get; }
        IPropertyEntry GetPropertyEntry(IFrame frame);
    }
}
