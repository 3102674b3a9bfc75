namespace RalveLin.GeoObject
{
    /// <summary>
    /// The basic shape of a surface finish symbol. <see cref="RemovalRequired"/> is the name the
    /// forms use for <see cref="MaterialRemovalRequired"/>.
    /// </summary>
    public enum SurfaceFinishSymbolType
    {
        Basic,
        MaterialRemovalRequired,
        RemovalProhibited,
        RemovalRequired = MaterialRemovalRequired
    }
}
