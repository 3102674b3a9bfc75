/*
 * Immutable ellipse record whose start and sweep angles default to 0 and 360 degrees.
 */
namespace CyneVia.Api;

public sealed record EllipseDefinition(
    Point3 Center,
    Point3 MajorAxis,
    Point3 MinorAxis,
    double StartDegrees = 0,
    double SweepDegrees = 360
);
