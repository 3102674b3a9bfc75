/*
 * Entity ids with optional layer, color, line pattern and line width settings, each defaulting to
 * null.
 */
namespace CyneVia.Api;

public sealed record SetAttributesParameters(
    string[] EntityIds,
    string? Layer = null,
    CadColor? Color = null,
    string? LinePattern = null,
    string? LineWidth = null);
