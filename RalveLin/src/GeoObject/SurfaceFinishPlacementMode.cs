namespace RalveLin.GeoObject
{
    /// <summary>
    /// How a surface finish symbol is placed: with a leader or on the surface (the order of the dialog's list).
    /// </summary>
    public enum SurfaceFinishPlacementMode
    {
        Leader,
        Direct
    }
}
