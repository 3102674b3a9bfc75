using System;
using System.Collections.Generic;
using System.Linq;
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
    /// <remarks>
    /// A mesh edge is a feature edge where the two surface triangles that share it belong to different boundary
    /// groups (CAD faces); a feature vertex is an edge end where more than two feature edges meet or where the
    /// feature edges of different face pairs meet. Edge groups are numbered by the pair of faces, from 1.
    /// </remarks>
    public static void Ensure(AnalysisMesh mesh)
    {
        if (mesh.Dimension != 3 || mesh.FeaturesFromCad || mesh.EdgeBoundaries.Length > 0) return;
        var faces = new Dictionary<(int, int), List<(int Group, int Middle)>>();
        foreach (var b in mesh.Boundaries)
            for (int i = 0; i < 3; i++)
            {
                var key = Key(b.Nodes[i], b.Nodes[(i + 1) % 3]);
                if (!faces.TryGetValue(key, out var list)) faces.Add(key, list = new());
                list.Add((b.Group, b.Nodes[3 + i]));
            }
        var pairs = new Dictionary<(int, int), int>();
        var edges = new List<AnalysisBoundary>();
        var ends = new Dictionary<int, HashSet<int>>();
        foreach (var item in faces.OrderBy(f => f.Key))
        {
            var groups = item.Value.Select(v => v.Group).Distinct().OrderBy(g => g).ToArray();
            if (groups.Length < 2) continue;
            var pair = (groups[0], groups[1]);
            if (!pairs.TryGetValue(pair, out int group)) pairs.Add(pair, group = pairs.Count + 1);
            edges.Add(new AnalysisBoundary { Group = group, Nodes = new[] { item.Key.Item1, item.Key.Item2, item.Value[0].Middle } });
            foreach (int node in new[] { item.Key.Item1, item.Key.Item2 })
            {
                if (!ends.TryGetValue(node, out var set)) ends.Add(node, set = new());
                set.Add(group);
            }
        }
        var count = edges.SelectMany(e => e.Nodes.Take(2)).GroupBy(n => n).ToDictionary(g => g.Key, g => g.Count());
        mesh.EdgeBoundaries = edges.ToArray();
        mesh.VertexNodes = ends.Where(e => e.Value.Count > 1 || count[e.Key] != 2).Select(e => e.Key).OrderBy(i => i).ToArray();
    }

    public static AnalysisBoundary[] Edges(AnalysisMesh mesh) => mesh.EdgeBoundaries;

    public static int[] Vertices(AnalysisMesh mesh) => mesh.VertexNodes;

    /// <summary>For every edge of the surface elements, the middle node of the quadratic element.</summary>
    public static Dictionary<(int, int), int> SurfaceMidpoints(AnalysisMesh mesh)
    {
        // Surface triangles hold their corners in 0-2 and the middles of the edges 0-1, 1-2 and 2-0 in 3-5.
        var result = new Dictionary<(int, int), int>();
        foreach (var b in mesh.Boundaries)
            for (int i = 0; i < 3; i++) result[Key(b.Nodes[i], b.Nodes[(i + 1) % 3])] = b.Nodes[3 + i];
        return result;
    }
}
