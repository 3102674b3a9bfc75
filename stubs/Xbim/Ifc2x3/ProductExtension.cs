// Stands in for the Xbim.Ifc2x3 product classes (not served here): products, spatial structure, the building element
// proxy, flow controller and valve occurrences and types named by the component catalogue, and the distribution port, with their
// IFC2x3 attributes in schema order.
namespace Xbim.Ifc2x3.ProductExtension
{
    public abstract class IfcProduct : IfcObject
    {
        [Optional] public IfcObjectPlacement ObjectPlacement { get; set; }
        [Optional] public IfcProductRepresentation Representation { get; set; }
    }
    public abstract class IfcSpatialStructureElement : IfcProduct
    {
        [Optional] public string LongName { get; set; }
        public IfcElementCompositionEnum CompositionType { get; set; }
    }
    public class IfcBuilding : IfcSpatialStructureElement
    {
        [Optional] public double? ElevationOfRefHeight { get; set; }
        [Optional] public double? ElevationOfTerrain { get; set; }
        [Optional] public object BuildingAddress { get; set; }
    }
    public class IfcBuildingStorey : IfcSpatialStructureElement { [Optional] public double? Elevation { get; set; } }
    public abstract class IfcElement : IfcProduct { [Optional] public string Tag { get; set; } }
    public abstract class IfcBuildingElement : IfcElement { }
    public class IfcBuildingElementProxy : IfcBuildingElement { [Optional] public IfcElementCompositionEnum? CompositionType { get; set; } }
    public class IfcDistributionElement : IfcElement { }
    public class IfcDistributionFlowElement : IfcDistributionElement { }
    public class IfcFlowController : IfcDistributionFlowElement { }
    public abstract class IfcPort : IfcProduct { }
    public class IfcDistributionPort : IfcPort, IIfcDistributionPort
    {
        [Optional] public IfcFlowDirectionEnum? FlowDirection { get; set; }
    }
    public abstract class IfcElementType : IfcTypeProduct { [Optional] public string ElementType { get; set; } }
    public abstract class IfcBuildingElementType : IfcElementType { }
    public class IfcBuildingElementProxyType : IfcBuildingElementType { public IfcBuildingElementProxyTypeEnum PredefinedType { get; set; } }
    /// <summary>IFC2x3 has only these two proxy type values.</summary>
    public enum IfcBuildingElementProxyTypeEnum { USERDEFINED, NOTDEFINED }
    public class IfcDistributionElementType : IfcElementType { }
    public class IfcDistributionFlowElementType : IfcDistributionElementType { }
    public class IfcFlowControllerType : IfcDistributionFlowElementType { }
    public class IfcValveType : IfcFlowControllerType { public IfcValveTypeEnum PredefinedType { get; set; } }
}
