namespace RalveLin.GeoObject
{
    /// <summary>
    /// How a surface finish symbol is placed: on the surface or with a leader.
    /// </summary>
    public enum SurfaceFinishPlacementMode
    {
        Direct,
        Leader
    }
}
