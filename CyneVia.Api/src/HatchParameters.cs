/*
 * Names a hatch by its profile id, with an optional style.
 */
namespace CyneVia.Api;

public sealed record HatchParameters(string ProfileId, string? Style = null);
