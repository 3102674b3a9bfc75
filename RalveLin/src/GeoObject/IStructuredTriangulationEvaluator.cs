namespace RalveLin.GeoObject
{
    /// <summary>
    /// Evaluates a surface for the structured triangulation: points, display normals and the deviation
    /// of a straight segment from the surface.
    /// </summary>
    public interface IStructuredTriangulationEvaluator
    {
        GeoPoint PointAt(GeoPoint2D uv);
        GeoVector NormalAt(GeoPoint2D uv);
        /// <summary>
        /// The greatest distance between the segment startPoint..endPoint and the surface curve from startUv to endUv,
        /// with the (u,v) where it occurs.
        /// </summary>
        double MaxDist(GeoPoint2D startUv, GeoPoint startPoint, GeoPoint2D endUv, GeoPoint endPoint, out GeoPoint2D maxPoint);
    }
}
