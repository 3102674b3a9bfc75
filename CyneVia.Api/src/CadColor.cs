/*
 * A color given as a mode string plus an optional RGB string that defaults to null.
 */
namespace CyneVia.Api;

public sealed record CadColor(string Mode, string? Rgb = null);
