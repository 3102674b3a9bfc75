namespace RalveLin.GeoObject
{
    /// <summary>
    /// The kind of an associative dimension.
    /// </summary>
    public enum AssociativeDimensionKind
    {
        Linear,
        Circular,
        Angular
    }
}
