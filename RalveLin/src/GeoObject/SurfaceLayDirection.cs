namespace RalveLin.GeoObject
{
    /// <summary>
    /// Direction of the lay (tool marks) in a surface finish symbol.
    /// </summary>
    public enum SurfaceLayDirection
    {
        None,
        Parallel,
        Perpendicular,
        Crossed,
        Multidirectional,
        Circular,
        Radial,
        Particulate
    }
}
