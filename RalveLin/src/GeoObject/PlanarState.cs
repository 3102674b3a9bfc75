namespace RalveLin.GeoObject
{
    /// <summary>
    /// Whether a curve lies in a plane: in exactly one (Planar), in none (NonPlanar), or in many (UnderDetermined, e.g. a line).
    /// </summary>
    public enum PlanarState
    {
        Planar,
        NonPlanar,
        UnderDetermined
    }
}
