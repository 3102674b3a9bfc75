/*
 * Immutable records that describe points, bounds, entities, documents and selections, where a
 * selection pairs its document with an entity array plus Total and Offset counts.
 */
namespace CyneVia.Api;

public sealed record Point3(double X, double Y, double Z);

public sealed record Bounds3(Point3 Minimum, Point3 Maximum);

public sealed record EntityInfo(string Id, string Kind, string Layer, Bounds3 Bounds);

/// <summary>
/// LengthUnit defaults to "mm" and CoordinateSystem to "WCS" when omitted.
/// </summary>
public sealed record DocumentInfo(
    string Id,
    string FileName,
    long Revision,
    int ObjectCount,
    bool CanUndo,
    bool CanRedo,
    string LengthUnit = "mm",
    string CoordinateSystem = "WCS");

public sealed record SelectionInfo(
    DocumentInfo Document,
    EntityInfo[] Entities,
    int Total,
    int Offset);
