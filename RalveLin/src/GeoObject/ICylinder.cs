namespace RalveLin.GeoObject
{
    /// <summary>
    /// A surface that is a circular cylinder (possibly in another parametrisation).
    /// </summary>
    public interface ICylinder
    {
        Axis Axis { get; }
        double Radius { get; }
        /// <summary>
        /// True if the surface normal points away from the axis.
        /// </summary>
        bool OutwardOriented { get; }
    }
}
