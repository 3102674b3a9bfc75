/*
 * Immutable positional records with value equality, grouping clothoid inputs and document save and
 * export requests; any optional member left out takes the default declared in its record's
 * constructor.
 */
namespace CyneVia.Api;

public sealed record ClothoidBasicParameters(Point3 Entry, Point3 Intersection, Point3 Exit, Point3 Normal, double Parameter, double Radius);
public sealed record ClothoidStationParameters(string EntityId, double Start, double Left, double Right, Point3 Normal, double? Interval = null, bool Tangent = false);

public sealed record SaveDocumentRequest(string DocumentId, long ExpectedRevision, string OperationId, string FilePath, string Format, bool Overwrite = false, int TimeoutSeconds = 300);
/// <summary>
/// EntityIds, BasePoint and Ifc stay null unless supplied, while TimeoutSeconds falls back to 300.
/// </summary>
public sealed record ExportDocumentRequest(string DocumentId, long ExpectedRevision, string OperationId, string FilePath, string Format, bool Overwrite = false, string[]? EntityIds = null, Point3? BasePoint = null, IfcFileOptions? Ifc = null, int TimeoutSeconds = 300);
public sealed record IfcFileOptions(string Output = "ifc4Advanced", string? Name = null);
