namespace CyneVia.Api;

/// <summary>
/// Names the top-level objects to read, at the revision the caller expects the document to be at.
/// </summary>
public sealed record EntityDetailsRequest(
    string DocumentId,
    long ExpectedRevision,
    string[] EntityIds);
