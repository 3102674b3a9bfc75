/*
 * Immutable record with one optional slot per geometry kind, each defaulting to null, so a caller
 * fills in only the slots it uses.
 */
namespace CyneVia.Api;

public sealed record GeometryDefinition(
    LineDefinition? Line = null,
    CircleDefinition? Circle = null,
    ArcDefinition? Arc = null,
    PolylineDefinition? Polyline = null,
    EllipseDefinition? Ellipse = null,
    SplineDefinition? Spline = null,
    TextDefinition? Text = null,
    Point3? Point = null
);
