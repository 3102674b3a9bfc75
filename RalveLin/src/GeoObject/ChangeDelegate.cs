namespace RalveLin.GeoObject
{
    /// <summary>
    /// Called before (WillChangeEvent) or after (DidChangeEvent) a GeoObject changes.
    /// </summary>
    public delegate void ChangeDelegate(IGeoObject sender, GeoObjectChange change);
}
