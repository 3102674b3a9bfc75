namespace RalveLin
{
    /// <summary>
    /// An object that can be kept in an OctTree: it has a spatial extent and can tell whether it
    /// touches a cube or a pick area.
    /// </summary>
    public interface IOctTreeInsertable
    {
        BoundingCube GetExtent(double precision);
        bool HitTest(ref BoundingCube cube, double precision);
        bool HitTest(Projection.PickArea area, bool onlyInside);
        /// <summary>
        /// The parameter along the ray (fromHere + t*direction) where the ray meets the object
        /// (double.MaxValue if it doesn't).
        /// </summary>
        double Position(GeoPoint fromHere, GeoVector direction, double precision);
    }
}
