namespace RalveLin.GeoObject
{
    /// <summary>
    /// A surface that needs a finer display triangulation than the view's precision asks for.
    /// </summary>
    internal interface IDisplayTriangulationPrecision
    {
        double MinimumDisplayTriangulationPrecision { get; }
    }
}
