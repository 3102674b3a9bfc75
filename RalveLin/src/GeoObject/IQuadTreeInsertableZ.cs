namespace RalveLin.GeoObject
{
    /// <summary>
    /// A QuadTree entry with a depth: GetZPosition gives the z value at a 2D point (higher is in front).
    /// </summary>
    public interface IQuadTreeInsertableZ : IQuadTreeInsertable
    {
        double GetZPosition(GeoPoint2D p);
    }
}
