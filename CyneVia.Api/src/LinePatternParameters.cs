namespace CyneVia.Api;

/// <summary>
/// Values that define a custom line pattern row.
/// </summary>
/// <param name="Name">Pattern row id.</param>
/// <param name="Pattern">Alternating dash and gap lengths.</param>
/// <param name="MakeCurrent">True if the pattern should become current.</param>
/// <param name="Scale">Pattern scale basis: layout or geometry.</param>
public sealed record LinePatternParameters(
    string Name,
    double[] Pattern,
    bool MakeCurrent = false,
    string Scale = "layout");
