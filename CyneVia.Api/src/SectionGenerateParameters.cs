namespace CyneVia.Api;

/// <summary>
/// Values that identify a section plane and entities
/// to be cut through the plane.
/// </summary>
/// <param name="PlaneId">Handle of the live section plane.</param>
/// <param name="EntityIds">Entity handles participating in the cut.</param>
/// <param name="InsertionPoint">Point for section title or label text.</param>
public sealed record SectionGenerateParameters(
    string PlaneId,
    string[] EntityIds,
    Point3 InsertionPoint);
