namespace RalveLin.GeoObject
{
    /// <summary>
    /// The characteristic of a geometric tolerance (feature control frame), in the order of ISO 1101:
    /// form, orientation, location and run-out tolerances.
    /// </summary>
    public enum GeometricCharacteristic
    {
        Straightness,
        Flatness,
        Circularity,
        Cylindricity,
        ProfileOfLine,
        ProfileOfSurface,
        Angularity,
        Perpendicularity,
        Parallelism,
        Position,
        Concentricity,
        Symmetry,
        CircularRunout,
        TotalRunout
    }
}
