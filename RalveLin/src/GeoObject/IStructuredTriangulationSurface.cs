namespace RalveLin.GeoObject
{
    /// <summary>
    /// A surface that gives its own evaluator for the structured (grid) triangulation of its faces.
    /// </summary>
    public interface IStructuredTriangulationSurface
    {
        IStructuredTriangulationEvaluator CreateStructuredTriangulationEvaluator();
    }
}
