namespace RalveLin.Attribute
{
    /// <summary>
    /// The kinds of definitions PURGE lists; the listing is sorted in this order.
    /// </summary>
    public enum PurgeItemKind
    {
        Block,
        Layer,
        Color,
        LinePattern,
        LineWidth,
        HatchStyle,
        DimensionStyle,
        Style
    }
}
