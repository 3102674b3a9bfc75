namespace CyneVia.Api;

/// <summary>
/// Values that define a clothoid arc.
/// </summary>
/// <param name="First">First endpoint of the arc.</param>
/// <param name="Direction">Initial tangent direction at the first endpoint.</param>
/// <param name="Normal">Normal direction used to locate the arc center.</param>
/// <param name="Parameter">Clothoid parameter A.</param>
/// <param name="StartLength">Initial spiral length L before curvature reaches 1/R.</param>
/// <param name="EndLength">Final spiral length L after curvature reaches 1/R.</param>
/// <param name="Clockwise">True if the circular arc is clockwise from the first endpoint.</param>
/// <param name="ChordDirection">True if a finite final tangent is along the chord.</param>
/// <param name="EntityId">Optional persistent entity handle.</param>
public sealed record ClothoidParameters(
    Point3 First,
    Point3 Direction,
    Point3 Normal,
    double Parameter,
    double StartLength,
    double EndLength,
    bool Clockwise = false,
    bool ChordDirection = false,
    string? EntityId = null);
