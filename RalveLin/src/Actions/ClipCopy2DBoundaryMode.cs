namespace RalveLin.Actions
{
    /// <summary>
    /// The shape of the boundary that clips a 2D copy.
    /// </summary>
    public enum ClipCopy2DBoundaryMode
    {
        Rectangle,
        Circle,
        Polygon
    }
}
