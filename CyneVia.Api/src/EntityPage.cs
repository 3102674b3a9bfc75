namespace CyneVia.Api;

/// <summary>
/// Entities holds one page of the drawing's top-level objects, starting at Offset out of Total.
/// </summary>
public sealed record EntityPage(
    DocumentInfo Document,
    EntityInfo[] Entities,
    int Total,
    int Offset);
