// Stands in for the Xbim.Ifc4 product classes (not served here): products, spatial structure, the building element
// proxy and valve occurrences and types named by the component catalogue, and the distribution port, with their
// IFC4 attributes in schema order.
namespace Xbim.Ifc4.ProductExtension
{
    public abstract class IfcProduct : IfcObject
    {
        [Optional] public IfcObjectPlacement ObjectPlacement { get; set; }
        [Optional] public IfcProductRepresentation Representation { get; set; }
    }
    public abstract class IfcSpatialElement : IfcProduct { [Optional] public string LongName { get; set; } }
    public abstract class IfcSpatialStructureElement : IfcSpatialElement { [Optional] public IfcElementCompositionEnum? CompositionType { get; set; } }
    public class IfcBuilding : IfcSpatialStructureElement
    {
        [Optional] public double? ElevationOfRefHeight { get; set; }
        [Optional] public double? ElevationOfTerrain { get; set; }
        [Optional] public object BuildingAddress { get; set; }
    }
    public class IfcBuildingStorey : IfcSpatialStructureElement { [Optional] public double? Elevation { get; set; } }
    public abstract class IfcElement : IfcProduct { [Optional] public string Tag { get; set; } }
    public abstract class IfcBuildingElement : IfcElement { }
    /// <summary>
    /// IFC4 gives the proxy a where rule that its Name is set, and the proxy, valve and their types
    /// rules on a USERDEFINED predefined type; these stubs implement no IWhereRules, so the
    /// validator reports none of them.
    /// </summary>
    public class IfcBuildingElementProxy : IfcBuildingElement { [Optional] public IfcBuildingElementProxyTypeEnum? PredefinedType { get; set; } }
    public class IfcDistributionElement : IfcElement { }
    public class IfcDistributionFlowElement : IfcDistributionElement { }
    public class IfcFlowController : IfcDistributionFlowElement { }
    public class IfcValve : IfcFlowController { [Optional] public IfcValveTypeEnum? PredefinedType { get; set; } }
    public abstract class IfcPort : IfcProduct { }
    public class IfcDistributionPort : IfcPort, IIfcDistributionPort
    {
        [Optional] public IfcFlowDirectionEnum? FlowDirection { get; set; }
        [Optional] public IfcDistributionPortTypeEnum? PredefinedType { get; set; }
        [Optional] public IfcDistributionSystemEnum? SystemType { get; set; }
    }
    public abstract class IfcElementType : IfcTypeProduct { [Optional] public string ElementType { get; set; } }
    public abstract class IfcBuildingElementType : IfcElementType { }
    public class IfcBuildingElementProxyType : IfcBuildingElementType { public IfcBuildingElementProxyTypeEnum PredefinedType { get; set; } }
    public class IfcDistributionElementType : IfcElementType { }
    public class IfcDistributionFlowElementType : IfcDistributionElementType { }
    public class IfcFlowControllerType : IfcDistributionFlowElementType { }
    public class IfcValveType : IfcFlowControllerType { public IfcValveTypeEnum PredefinedType { get; set; } }
}
