namespace CyneVia.Api;

/// <summary>
/// Pages through the top-level objects in drawing order; ExpectedRevision pins the document
/// revision, so every page of one listing must carry the same value.
/// </summary>
public sealed record EntityQuery(
    string DocumentId,
    long ExpectedRevision,
    int Offset = 0,
    int Limit = 256);
