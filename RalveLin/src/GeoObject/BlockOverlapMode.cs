namespace RalveLin.GeoObject
{
    /// <summary>
    /// How a block reference treats what lies below it: nothing, hide it, or show it as hidden lines.
    /// </summary>
    public enum BlockOverlapMode
    {
        None,
        Hide,
        HiddenLines
    }
}
