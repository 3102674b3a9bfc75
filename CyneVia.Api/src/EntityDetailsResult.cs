namespace CyneVia.Api;

/// <summary>
/// One detail per requested object, in request order.
/// </summary>
public sealed record EntityDetailsResult(
    DocumentInfo Document,
    EntityDetail[] Entities);
