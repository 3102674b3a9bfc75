/*
 * A batch of text updates, each pairing an entity id with its new content.
 */
namespace CyneVia.Api;

public sealed record TextUpdate(string EntityId, string Content);

public sealed record UpdateTextParameters(TextUpdate[] Updates);
