/*
 * Enumerates the export output choices, one per member.
 */
namespace CyneVia.Ifc;

public enum IfcOutput
{
    ExportableIfc4Advanced,
    ExportableIfc4Faceted,
    ExportableIfc2x3Faceted,
}
