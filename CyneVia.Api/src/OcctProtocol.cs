/*
 * Immutable record types for capability discovery and for paged queries over an entity's topology
 * within a document.
 */
namespace CyneVia.Api;

public sealed record OperationSchema(OperationInfo Operation, System.Text.Json.JsonElement ParametersSchema);
public sealed record CapabilityInfo(int Major, int Minor, string CoordinateSystem, string LengthUnit, OperationInfo[] Operations, string[] Limitations)
{
    public LicenseCapabilities License { get; init; }
    public FileFormatInfo[] FileFormats { get; init; }
    public string[] InputMethods { get; init; }
}
/// <summary>
/// Unless set, Kind is "face", Offset is 0 and Limit is 128.
/// </summary>
public sealed record TopologyRequest(string DocumentId, long ExpectedRevision, string EntityId, string Kind = "face", int Offset = 0, int Limit = 128);
public sealed record SubobjectRef(string EntityId, long Revision, string Kind, int Index);
/// <summary>
/// Position, Normal and Length default to null, so an item may carry only its reference, geometry
/// type and bounds.
/// </summary>
public sealed record TopologyItem(SubobjectRef Reference, string GeometryType, Bounds3 Bounds, Point3 Position = null, Point3 Normal = null, double? Length = null);
public sealed record TopologyPage(DocumentInfo Document, TopologyItem[] Items, int Total, int Offset);
