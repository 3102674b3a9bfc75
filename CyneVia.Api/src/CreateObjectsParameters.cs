/*
 * Immutable record that wraps an array of geometry definitions as one parameter object.
 */
namespace CyneVia.Api;

public sealed record CreateObjectsParameters(GeometryDefinition[] Objects);
