namespace RalveLin.SheetMetal;

/// <summary>One closed edit region captured from a developed sheet.</summary>
public sealed class SheetMetalRegion
{
    /// <summary>
    /// Marks a region that lies on a bend instead of a flat panel.
    /// </summary>
    public bool Curved { get; set; }
    /// <summary>
    /// Index into the part's bends; -1 means no bend.
    /// </summary>
    public int Bend { get; set; } = -1;
    public System.Collections.Generic.List<string> Geometry { get; set; } = new();
}
