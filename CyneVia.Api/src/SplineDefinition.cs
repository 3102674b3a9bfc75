/*
 * Immutable spline record over through points, with Degree defaulting to 3 and Closed to false.
 */
namespace CyneVia.Api;

public sealed record SplineDefinition(
    Point3[] ThroughPoints,
    int Degree = 3,
    bool Closed = false
);
