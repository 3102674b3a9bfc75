namespace CyneVia.Api;

/// <summary>
/// Values that define a live section.
/// </summary>
/// <param name="Origin">Plane origin.</param>
/// <param name="Normal">Normal direction to the cut.</param>
/// <param name="XDirection">Preferred horizontal direction for generated section objects.</param>
/// <param name="Width">Width of the section window.</param>
/// <param name="Height">Height of the section window.</param>
/// <param name="Live">True if the plane should remain live for geometry changes.</param>
/// <param name="Flipped">True if the view direction is reversed.</param>
/// <param name="Active">True if the plane should be included in the view cut.</param>
/// <param name="EntityId">Optional persistent section plane entity handle.</param>
public sealed record SectionPlaneParameters(
    Point3 Origin,
    Point3 Normal,
    Point3 XDirection,
    double Width = 100,
    double Height = 75,
    bool Live = false,
    bool Flipped = false,
    bool Active = true,
    string? EntityId = null);
