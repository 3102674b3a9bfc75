namespace RalveLin.Attribute
{
    /// <summary>
    /// Something that owns the attribute lists (the project, the global settings).
    /// </summary>
    public interface IAttributeListContainer
    {
        LayerList LayerList { get; }
        ColorList ColorList { get; }
        LineWidthList LineWidthList { get; }
        LinePatternList LinePatternList { get; }
        HatchStyleList HatchStyleList { get; }
        DimensionStyleList DimensionStyleList { get; }
        StyleList StyleList { get; }
    }
}
