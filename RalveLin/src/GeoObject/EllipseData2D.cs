namespace RalveLin.GeoObject
{
    /// <summary>
    /// The projection of an ellipse into a plane: an ellipse, or a line when the plane is seen
    /// edge-on to the ellipse.
    /// </summary>
    public class EllipseData2D
    {
        /// <summary>The ellipse projects to a line segment.</summary>
        public bool isLine;
    }
}
