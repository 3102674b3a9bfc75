/*
 * Immutable data records: EntityDetail pairs an entity with its layer lock state, a geometry
 * status string and optional geometry definitions, while each request record carries a document
 * id, expected revision and operation id.
 */
namespace CyneVia.Api;

public sealed record EntityDetail(
    EntityInfo Entity,
    bool LayerLocked,
    string GeometryStatus,
    LineDefinition? Line = null,
    CircleDefinition? Circle = null,
    ArcDefinition? Arc = null,
    PolylineDefinition? Polyline = null);

public sealed record PolylineDefinition(
    Point3[] Vertices,
    bool Closed = false);

/// <summary>
/// The arc is fixed by its center, start point and plane normal, and its sweep is in degrees.
/// </summary>
public sealed record ArcDefinition(
    Point3 Center,
    Point3 Start,
    Point3 Normal,
    double SweepDegrees);

public sealed record CreateCurvesRequest(
    string DocumentId,
    long ExpectedRevision,
    string OperationId,
    PolylineDefinition[] Polylines,
    ArcDefinition[] Arcs,
    bool SelectCreated = true);

public sealed record EntityEditRequest(
    string DocumentId,
    long ExpectedRevision,
    string OperationId,
    string[] EntityIds);

/// <summary>
/// When omitted, Copy is false and SelectResult is true.
/// </summary>
public sealed record TranslateEntitiesRequest(
    string DocumentId,
    long ExpectedRevision,
    string OperationId,
    string[] EntityIds,
    Point3 Displacement,
    bool Copy = false,
    bool SelectResult = true);
