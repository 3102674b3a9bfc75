namespace CyneVia.Ifc;

/// <summary>
/// Model export formats on offer; two IFC4 choices and one IFC2x3 choice.
/// </summary>
public enum IfcOutput
{
    Ifc4Advanced,
    Ifc4Faceted,
    Ifc2x3Faceted,
}
