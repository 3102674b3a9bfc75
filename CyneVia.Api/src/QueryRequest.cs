/*
 * Carries a query on one document's entities, with the revision the caller expects the document to
 * be at.
 */
namespace CyneVia.Api;

public sealed record QueryRequest(
    string DocumentId,
    long ExpectedRevision,
    string Kind,
    string[] EntityIds);
