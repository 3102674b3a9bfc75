using System;
using System.Collections.Generic;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// Edges and vertices of a mesh (from the CAD model or derived from the mesh).
/// </summary>
public static class AnalysisMeshFeatures
{
    /// <summary>The key of an edge: its two node numbers, the smaller first.</summary>
    public static (int, int) Key(int first, int second) => first < second ? (first, second) : (second, first);

    /// <summary>Derives edges and vertices from the mesh when it has none.</summary>
    public static void Ensure(AnalysisMesh mesh)
    {
        throw new NotImplementedException();
    }

    public static AnalysisBoundary[] Edges(AnalysisMesh mesh) => mesh.EdgeBoundaries;

    public static int[] Vertices(AnalysisMesh mesh) => mesh.VertexNodes;

    /// <summary>For every edge of the surface elements, the middle node of the quadratic element.</summary>
    public static Dictionary<(int, int), int> SurfaceMidpoints(AnalysisMesh mesh)
    {
        throw new NotImplementedException();
    }
}
