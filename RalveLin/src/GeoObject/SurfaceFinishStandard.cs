namespace RalveLin.GeoObject
{
    /// <summary>
    /// The standard a surface finish symbol follows.
    /// </summary>
    public enum SurfaceFinishStandard
    {
        CurrentJis,
        Legacy
    }
}
