// Stands in for the Xbim.Ifc2x3 geometry, topology and solid model classes (not served here): points, directions,
// placements, the polygon faces, loops and shells of a faceted B-rep and the faceted B-rep solids, with their IFC2x3
// attributes in schema order (IFC2x3 has no advanced B-rep).
namespace Xbim.Ifc2x3.GeometryResource
{
    /// <summary>
    /// No class here implements IWhereRules, so the validator's where clause pass finds nothing on
    /// them, although the IFC2x3 schema gives some of them where rules, such as IfcFace.
    /// </summary>
    public abstract class IfcGeometricRepresentationItem : IfcRepresentationItem { }
    public abstract class IfcPoint : IfcGeometricRepresentationItem { }
    public class IfcCartesianPoint : IfcPoint { public ItemSet<double> Coordinates { get; set; } = new(); }
    public class IfcDirection : IfcGeometricRepresentationItem { public ItemSet<double> DirectionRatios { get; set; } = new(); }
    public abstract class IfcPlacement : IfcGeometricRepresentationItem { public IfcCartesianPoint Location { get; set; } }
    public class IfcAxis2Placement2D : IfcPlacement { [Optional] public IfcDirection RefDirection { get; set; } }
    public class IfcAxis2Placement3D : IfcPlacement
    {
        [Optional] public IfcDirection Axis { get; set; }
        [Optional] public IfcDirection RefDirection { get; set; }
    }
}

namespace Xbim.Ifc2x3.GeometricConstraintResource
{
    public abstract class IfcObjectPlacement : PersistEntity { }
    public class IfcLocalPlacement : IfcObjectPlacement
    {
        [Optional] public IfcObjectPlacement PlacementRelTo { get; set; }
        /// <summary>
        /// RelativePlacement takes any IfcPlacement in this stub, where IFC2x3 limits it to the
        /// IfcAxis2Placement select of 2D and 3D placements.
        /// </summary>
        public IfcPlacement RelativePlacement { get; set; }
    }
}

namespace Xbim.Ifc2x3.TopologyResource
{
    public abstract class IfcTopologicalRepresentationItem : IfcRepresentationItem { }
    public abstract class IfcLoop : IfcTopologicalRepresentationItem { }
    public class IfcPolyLoop : IfcLoop { public ItemSet<IfcCartesianPoint> Polygon { get; set; } = new(); }
    public class IfcFaceBound : IfcTopologicalRepresentationItem
    {
        public IfcLoop Bound { get; set; }
        public bool Orientation { get; set; }
    }
    public class IfcFaceOuterBound : IfcFaceBound { }
    public class IfcFace : IfcTopologicalRepresentationItem { public ItemSet<IfcFaceBound> Bounds { get; set; } = new(); }
    public class IfcConnectedFaceSet : IfcTopologicalRepresentationItem { public ItemSet<IfcFace> CfsFaces { get; set; } = new(); }
    public class IfcClosedShell : IfcConnectedFaceSet { }
}

namespace Xbim.Ifc2x3.GeometricModelResource
{
    public abstract class IfcSolidModel : IfcGeometricRepresentationItem { }
    public abstract class IfcManifoldSolidBrep : IfcSolidModel, IIfcManifoldSolidBrep { public IfcClosedShell Outer { get; set; } }
    public class IfcFacetedBrep : IfcManifoldSolidBrep { }
    public class IfcFacetedBrepWithVoids : IfcFacetedBrep { public ItemSet<IfcClosedShell> Voids { get; set; } = new(); }
}
