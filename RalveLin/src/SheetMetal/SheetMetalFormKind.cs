namespace RalveLin.SheetMetal
{
    /// <summary>
    /// The kinds of formed features in a sheet-metal part.
    /// </summary>
    public enum SheetMetalFormKind
    {
        Dimple,
        Louver,
        Bridge,
        BeadHemispherical,
        Emboss,
        EmbossedText,
        FormedTab,
        RectangularDraw
    }
}
