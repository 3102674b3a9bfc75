namespace RalveLin.GeoObject
{
    /// <summary>
    /// Per-object setting whether a curve takes part in the block overlap display (hidden by
    /// overlapping blocks); Default leaves it to the line pattern name rules.
    /// </summary>
    public enum BlockOverlapLineMode
    {
        Default,
        Include,
        Exclude
    }
}
