/*
 * Immutable positional record grouping entity ids, a center, an axis, a degree step and a count.
 */
namespace CyneVia.Api;

public sealed record CircularArrayParameters(
    string[] EntityIds,
    Point3 Center,
    Point3 Axis,
    double StepDegrees,
    int Count
);
