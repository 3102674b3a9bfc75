/*
 * Immutable parameter records for opening a file by path and activating a view of a given kind.
 */
namespace CyneVia.Api;

public sealed record OpenDocumentParameters(string FilePath);

public sealed record ActivateViewParameters(
    string Kind,
    string? Name = null,
    bool ZoomToFit = false);
