namespace RalveLin
{
    /// <summary>
    /// An object that can be kept in a QuadTree: a 2D extent and a hit test with a rectangle.
    /// </summary>
    public interface IQuadTreeInsertable
    {
        BoundingRect GetExtent();
        bool HitTest(ref BoundingRect rect, bool includeControlPoints);
        /// <summary>
        /// The object this entry stands for (e.g. the GeoObject of a projected curve).
        /// </summary>
        object ReferencedObject { get; }
    }
}
