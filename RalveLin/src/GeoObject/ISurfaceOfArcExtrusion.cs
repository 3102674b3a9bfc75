namespace RalveLin.GeoObject
{
    /// <summary>
    /// A surface made by moving a circular arc (e.g. a fillet): the radius of the arc and which
    /// parameter runs along the movement.
    /// </summary>
    public interface ISurfaceOfArcExtrusion
    {
        double Radius { get; }
        /// <summary>
        /// True if v runs in the direction of the movement (u along the arc), false if u does.
        /// </summary>
        bool ExtrusionDirectionIsV { get; }
    }
}
