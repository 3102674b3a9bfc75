/*
 * Immutable text record with content, a location, two direction vectors and a height, with Font
 * defaulting to "Arial".
 */
namespace CyneVia.Api;

public sealed record TextDefinition(
    string Content,
    Point3 Location,
    Point3 XDirection,
    Point3 YDirection,
    double Height,
    string Font = "Arial"
);
