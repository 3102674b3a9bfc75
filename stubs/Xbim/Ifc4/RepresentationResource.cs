// Stands in for the Xbim.Ifc4 representation, presentation and material classes (not served here): contexts,
// shape representations, the surface styles and styled items that colour a product, and the material, with their
// IFC4 attributes in schema order.
namespace Xbim.Ifc4.RepresentationResource
{
    public abstract class IfcRepresentationContext : PersistEntity
    {
        [Optional] public string ContextIdentifier { get; set; }
        [Optional] public string ContextType { get; set; }
    }
    public class IfcGeometricRepresentationContext : IfcRepresentationContext, IIfcGeometricRepresentationContext
    {
        public long CoordinateSpaceDimension { get; set; }
        [Optional] public double? Precision { get; set; }
        public IfcPlacement WorldCoordinateSystem { get; set; }
        [Optional] public IfcDirection TrueNorth { get; set; }
    }
    public abstract class IfcRepresentationItem : PersistEntity { }
    public abstract class IfcRepresentation : PersistEntity
    {
        public IfcRepresentationContext ContextOfItems { get; set; }
        [Optional] public string RepresentationIdentifier { get; set; }
        [Optional] public string RepresentationType { get; set; }
        public ItemSet<IfcRepresentationItem> Items { get; set; } = new();
    }
    public abstract class IfcShapeModel : IfcRepresentation { }
    /// <summary>
    /// IFC4 declares where rules on the shape representation, among them that RepresentationType
    /// and RepresentationIdentifier are set; this empty stub implements no IWhereRules, so the
    /// validator passes a representation that lacks them.
    /// </summary>
    public class IfcShapeRepresentation : IfcShapeModel { }
    public class IfcProductRepresentation : PersistEntity
    {
        [Optional] public string Name { get; set; }
        [Optional] public string Description { get; set; }
        public ItemSet<IfcRepresentation> Representations { get; set; } = new();
    }
    public class IfcProductDefinitionShape : IfcProductRepresentation { }
}

namespace Xbim.Ifc4.PresentationAppearanceResource
{
    public abstract class IfcPresentationItem : PersistEntity { }
    public abstract class IfcColourSpecification : IfcPresentationItem { [Optional] public string Name { get; set; } }
    /// <summary>
    /// The IFC4 colour components and the shading's Transparency are normalised ratios that a type
    /// where rule keeps within 0 to 1; here they are plain doubles with no such rule.
    /// </summary>
    public class IfcColourRgb : IfcColourSpecification
    {
        public double Red { get; set; }
        public double Green { get; set; }
        public double Blue { get; set; }
    }
    public abstract class IfcPresentationStyle : PersistEntity { [Optional] public string Name { get; set; } }
    public class IfcSurfaceStyle : IfcPresentationStyle
    {
        public IfcSurfaceSide Side { get; set; }
        public ItemSet<IPersistEntity> Styles { get; set; } = new();
    }
    public class IfcSurfaceStyleShading : IfcPresentationItem
    {
        public IfcColourRgb SurfaceColour { get; set; }
        [Optional] public double? Transparency { get; set; }
    }
    public class IfcSurfaceStyleRendering : IfcSurfaceStyleShading
    {
        [Optional] public object DiffuseColour { get; set; }
        [Optional] public object TransmissionColour { get; set; }
        [Optional] public object DiffuseTransmissionColour { get; set; }
        [Optional] public object ReflectionColour { get; set; }
        [Optional] public object SpecularColour { get; set; }
        [Optional] public object SpecularHighlight { get; set; }
        public IfcReflectanceMethodEnum ReflectanceMethod { get; set; }
    }
    public class IfcPresentationStyleAssignment : PersistEntity { public ItemSet<IPersistEntity> Styles { get; set; } = new(); }
    public class IfcStyledItem : IfcRepresentationItem
    {
        [Optional] public IfcRepresentationItem Item { get; set; }
        public ItemSet<IPersistEntity> Styles { get; set; } = new();
        [Optional] public string Name { get; set; }
    }
}

namespace Xbim.Ifc4.MaterialResource
{
    public abstract class IfcMaterialDefinition : PersistEntity { }
    public class IfcMaterial : IfcMaterialDefinition
    {
        public string Name { get; set; }
        [Optional] public string Description { get; set; }
        [Optional] public string Category { get; set; }
    }
}
