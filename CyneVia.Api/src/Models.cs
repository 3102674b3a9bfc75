/*
 * Immutable positional records that carry request data: fills built from a boundary and
 * appearance, appearance updates by entity id, helix and image-import inputs, and CAD input
 * prompts.
 */
namespace CyneVia.Api;

public sealed record FillDefinition(GeometryDefinition Boundary, FillAppearance Appearance, string? Layer = null);
public sealed record CreateFillsParameters(FillDefinition[] Fills);
public sealed record SetFillParameters(string[] EntityIds, FillAppearance Appearance);
/// <summary>
/// Unless given, a helix uses 48 segments per turn, is not clockwise and has no start direction.
/// </summary>
public sealed record HelixParameters(Point3 Center, Point3 Axis, double BaseRadius, double TopRadius, double Height, double Turns, int SegmentsPerTurn = 48, bool Clockwise = false, Point3? StartDirection = null);
public sealed record ImportImageParameters(string FilePath, Point3 Location, Point3 WidthAxis, Point3 HeightAxis);

/// <summary>
/// Kind is a plain string, and each of the three option sets defaults to null.
/// </summary>
public sealed record CadInputRequest(string DocumentId, long ExpectedRevision, string OperationId, string Kind, string Prompt, PointInputOptions? PointOptions = null, SelectionInputOptions? SelectionOptions = null, ValueInputOptions? ValueOptions = null, bool AllowNone = false);
