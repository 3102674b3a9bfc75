namespace RalveLin.GeoObject
{
    /// <summary>
    /// Which point of a model edge an associative dimension anchor follows.
    /// </summary>
    public enum AssociativeAnchorMode
    {
        StartPoint,
        EndPoint,
        Parameter,
        Center,
        CenterLine,
        Silhouette
    }
}
