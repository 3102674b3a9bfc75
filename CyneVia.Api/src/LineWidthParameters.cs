namespace CyneVia.Api;

/// <summary>
/// Values that define a line width row.
/// </summary>
/// <param name="Name">Width row id.</param>
/// <param name="Width">Width in drawing/plot units.</param>
/// <param name="MakeCurrent">True if the width should become current.</param>
/// <param name="Scale">Width scale basis: layout or geometry.</param>
public sealed record LineWidthParameters(
    string Name,
    double Width,
    bool MakeCurrent = false,
    string Scale = "layout");
