// Stands in for the Xbim.Ifc4 geometry, topology and solid model classes (not served here): points, directions,
// placements, the curves and surfaces of an advanced B-rep (lines, conics, B-splines, elementary surfaces), the
// faces, loops, edges and shells, and the faceted and advanced B-rep solids, with their IFC4 attributes in schema
// order.
namespace Xbim.Ifc4.GeometryResource
{
    /// <summary>
    /// No class in these namespaces implements IWhereRules, so the validator's where clause pass
    /// reports nothing for them, although IFC4 gives where rules to several, such as
    /// IfcAdvancedFace and IfcBSplineCurveWithKnots.
    /// </summary>
    public abstract class IfcGeometricRepresentationItem : IfcRepresentationItem { }
    public abstract class IfcPoint : IfcGeometricRepresentationItem { }
    public class IfcCartesianPoint : IfcPoint { public ItemSet<double> Coordinates { get; set; } = new(); }
    public class IfcDirection : IfcGeometricRepresentationItem { public ItemSet<double> DirectionRatios { get; set; } = new(); }
    public class IfcVector : IfcGeometricRepresentationItem
    {
        public IfcDirection Orientation { get; set; }
        public double Magnitude { get; set; }
    }
    public abstract class IfcPlacement : IfcGeometricRepresentationItem { public IfcCartesianPoint Location { get; set; } }
    public class IfcAxis1Placement : IfcPlacement { [Optional] public IfcDirection Axis { get; set; } }
    public class IfcAxis2Placement2D : IfcPlacement { [Optional] public IfcDirection RefDirection { get; set; } }
    public class IfcAxis2Placement3D : IfcPlacement
    {
        [Optional] public IfcDirection Axis { get; set; }
        [Optional] public IfcDirection RefDirection { get; set; }
    }
    public abstract class IfcCurve : IfcGeometricRepresentationItem { }
    public class IfcLine : IfcCurve
    {
        public IfcCartesianPoint Pnt { get; set; }
        public IfcVector Dir { get; set; }
    }
    /// <summary>
    /// Position takes any IfcPlacement in this stub, including IfcAxis1Placement, where IFC4 limits
    /// it to the IfcAxis2Placement select.
    /// </summary>
    public abstract class IfcConic : IfcCurve { public IfcPlacement Position { get; set; } }
    public class IfcCircle : IfcConic { public double Radius { get; set; } }
    public class IfcEllipse : IfcConic
    {
        public double SemiAxis1 { get; set; }
        public double SemiAxis2 { get; set; }
    }
    public abstract class IfcBoundedCurve : IfcCurve { }
    public class IfcPolyline : IfcBoundedCurve { public ItemSet<IfcCartesianPoint> Points { get; set; } = new(); }
    public abstract class IfcBSplineCurve : IfcBoundedCurve
    {
        public long Degree { get; set; }
        public ItemSet<IfcCartesianPoint> ControlPointsList { get; set; } = new();
        public IfcBSplineCurveForm CurveForm { get; set; }
        public bool? ClosedCurve { get; set; }
        public bool? SelfIntersect { get; set; }
    }
    public class IfcBSplineCurveWithKnots : IfcBSplineCurve
    {
        public ItemSet<long> KnotMultiplicities { get; set; } = new();
        public ItemSet<double> Knots { get; set; } = new();
        public IfcKnotType KnotSpec { get; set; }
    }
    public class IfcRationalBSplineCurveWithKnots : IfcBSplineCurveWithKnots { public ItemSet<double> WeightsData { get; set; } = new(); }
    public abstract class IfcSurface : IfcGeometricRepresentationItem { }
    public abstract class IfcElementarySurface : IfcSurface { public IfcAxis2Placement3D Position { get; set; } }
    public class IfcPlane : IfcElementarySurface { }
    public class IfcCylindricalSurface : IfcElementarySurface { public double Radius { get; set; } }
    public class IfcSphericalSurface : IfcElementarySurface { public double Radius { get; set; } }
    public class IfcToroidalSurface : IfcElementarySurface
    {
        public double MajorRadius { get; set; }
        public double MinorRadius { get; set; }
    }
    public abstract class IfcBoundedSurface : IfcSurface { }
    public abstract class IfcBSplineSurface : IfcBoundedSurface
    {
        public long UDegree { get; set; }
        public long VDegree { get; set; }
        public ItemSet<ItemSet<IfcCartesianPoint>> ControlPointsList { get; set; } = new();
        public IfcBSplineSurfaceForm SurfaceForm { get; set; }
        public bool? UClosed { get; set; }
        public bool? VClosed { get; set; }
        public bool? SelfIntersect { get; set; }
    }
    public class IfcBSplineSurfaceWithKnots : IfcBSplineSurface
    {
        public ItemSet<long> UMultiplicities { get; set; } = new();
        public ItemSet<long> VMultiplicities { get; set; } = new();
        public ItemSet<double> UKnots { get; set; } = new();
        public ItemSet<double> VKnots { get; set; } = new();
        public IfcKnotType KnotSpec { get; set; }
    }
    public class IfcRationalBSplineSurfaceWithKnots : IfcBSplineSurfaceWithKnots { public ItemSet<ItemSet<double>> WeightsData { get; set; } = new(); }
}

namespace Xbim.Ifc4.GeometricConstraintResource
{
    public abstract class IfcObjectPlacement : PersistEntity { }
    public class IfcLocalPlacement : IfcObjectPlacement
    {
        [Optional] public IfcObjectPlacement PlacementRelTo { get; set; }
        /// <summary>
        /// RelativePlacement takes any IfcPlacement in this stub, including IfcAxis1Placement,
        /// where IFC4 limits it to the IfcAxis2Placement select of 2D and 3D placements.
        /// </summary>
        public IfcPlacement RelativePlacement { get; set; }
    }
}

namespace Xbim.Ifc4.TopologyResource
{
    public abstract class IfcTopologicalRepresentationItem : IfcRepresentationItem { }
    public abstract class IfcVertex : IfcTopologicalRepresentationItem { }
    public class IfcVertexPoint : IfcVertex { public IfcPoint VertexGeometry { get; set; } }
    public class IfcEdge : IfcTopologicalRepresentationItem
    {
        public IfcVertex EdgeStart { get; set; }
        public IfcVertex EdgeEnd { get; set; }
    }
    public class IfcEdgeCurve : IfcEdge
    {
        public IfcCurve EdgeGeometry { get; set; }
        public bool SameSense { get; set; }
    }
    /// <summary>Start and end come from the edge element and its orientation.</summary>
    [Derived("EdgeStart", "EdgeEnd")]
    public class IfcOrientedEdge : IfcEdge
    {
        /// <summary>
        /// EdgeStart and EdgeEnd stay plain stored properties in this stub and are not worked out
        /// from EdgeElement and Orientation as IFC4 derives them; the Derived mark only keeps the
        /// validator from reporting them unset.
        /// </summary>
        public IfcEdge EdgeElement { get; set; }
        public bool Orientation { get; set; }
    }
    public abstract class IfcLoop : IfcTopologicalRepresentationItem { }
    public class IfcEdgeLoop : IfcLoop { public ItemSet<IfcOrientedEdge> EdgeList { get; set; } = new(); }
    public class IfcPolyLoop : IfcLoop { public ItemSet<IfcCartesianPoint> Polygon { get; set; } = new(); }
    public class IfcFaceBound : IfcTopologicalRepresentationItem
    {
        public IfcLoop Bound { get; set; }
        public bool Orientation { get; set; }
    }
    public class IfcFaceOuterBound : IfcFaceBound { }
    public class IfcFace : IfcTopologicalRepresentationItem { public ItemSet<IfcFaceBound> Bounds { get; set; } = new(); }
    public class IfcFaceSurface : IfcFace
    {
        public IfcSurface FaceSurface { get; set; }
        public bool SameSense { get; set; }
    }
    public class IfcAdvancedFace : IfcFaceSurface { }
    public class IfcConnectedFaceSet : IfcTopologicalRepresentationItem { public ItemSet<IfcFace> CfsFaces { get; set; } = new(); }
    public class IfcClosedShell : IfcConnectedFaceSet { }
}

namespace Xbim.Ifc4.GeometricModelResource
{
    public abstract class IfcSolidModel : IfcGeometricRepresentationItem { }
    public abstract class IfcManifoldSolidBrep : IfcSolidModel, IIfcManifoldSolidBrep { public IfcClosedShell Outer { get; set; } }
    public class IfcFacetedBrep : IfcManifoldSolidBrep { }
    public class IfcFacetedBrepWithVoids : IfcFacetedBrep { public ItemSet<IfcClosedShell> Voids { get; set; } = new(); }
    public class IfcAdvancedBrep : IfcManifoldSolidBrep { }
    public class IfcAdvancedBrepWithVoids : IfcAdvancedBrep { public ItemSet<IfcClosedShell> Voids { get; set; } = new(); }
}
