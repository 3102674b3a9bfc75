using System.Text.Json;

namespace CyneVia.Api;

/// <summary>Hem a sheet edge; one record per edge. <see cref="EntityId"/>
/// names the sheet entity, <see cref="Edges"/> names the edges to hem,
/// <see cref="Length"/> is the hem length and <see cref="Gap"/> the hem gap.</summary>
public sealed record SheetHemParameters(
    string EntityId,
    SubobjectRef[] Edges,
    SheetRules Rules,
    double Length,
    double Gap);

/// <summary>Jog a single sheet edge by <see cref="Height"/> then walk
/// <see cref="Length"/> at <see cref="AngleDegrees"/>.</summary>
public sealed record SheetJogParameters(
    string EntityId,
    SubobjectRef Edge,
    SheetRules Rules,
    double Height,
    double Length,
    double AngleDegrees = 90.0);

/// <summary>Step record for <see cref="SheetContourParameters.Steps"/> --
/// <c>Length</c>, <c>AngleDegrees</c> and <c>Radius</c> of the step.</summary>
public sealed record SheetStep(double Length, double AngleDegrees, double Radius);

/// <summary>Trace a contour of steps along a sheet edge.</summary>
public sealed record SheetContourParameters(
    string EntityId,
    SubobjectRef Edge,
    SheetRules Rules,
    SheetStep[] Steps);

/// <summary>Cut relief notches at the given edges with the given
/// <c>Width</c> and <c>Depth</c>.</summary>
public sealed record SheetReliefParameters(
    string EntityId,
    SubobjectRef[] Edges,
    double Width,
    double Depth,
    bool Round  = false,
    bool Remove = false);

/// <summary>Rip a sheet along the given edges with <see cref="Gap"/>;
/// <see cref="Side"/> defaults to 2.</summary>
public sealed record SheetRipParameters(
    string EntityId,
    SubobjectRef[] Edges,
    double Gap,
    int Side  = 2);
