using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// Turns a linear mesh from the mesher into the quadratic mesh the solver uses.
/// </summary>
public static partial class AnalysisMeshConversion
{
    /// <summary>
    /// 2D only: triangles (paired into quadrilaterals first when <paramref name="pairRectangles"/> is set) are split
    /// into quadrilaterals through their edge midpoints and centre, and every quadrilateral gets its 8 serendipity
    /// nodes; each 2-node boundary segment becomes two 3-node edges (end, end, middle).
    /// </summary>
    public static AnalysisMesh Convert(int dimension, double[][] points, int[][] elements, AnalysisBoundary[] boundaries, bool pairRectangles)
    {
        if (dimension != 2) throw new ArgumentException("メッシュの次元が不正です。");
        var list = points.Select(p => new[] { p[0], p[1], p.Length > 2 ? p[2] : 0 }).ToList();
        var cells = pairRectangles ? AnalysisQuadPairing.Parents(list.ToArray(), elements, boundaries) : elements;
        var mids = new Dictionary<(int, int), int>();
        int Add(double[] p) { list.Add(p); return list.Count - 1; }
        // Shared edges get one midpoint node, keyed by the sorted node pair.
        int Mid(int a, int b)
        {
            var key = a < b ? (a, b) : (b, a);
            if (!mids.TryGetValue(key, out int m)) mids.Add(key, m = Add(new[] { (list[a][0] + list[b][0]) / 2, (list[a][1] + list[b][1]) / 2, (list[a][2] + list[b][2]) / 2 }));
            return m;
        }
        var quads = new List<int[]>();
        foreach (var source in cells)
        {
            var cell = (int[])source.Clone();
            double area = 0;
            for (int i = 0; i < cell.Length; i++) { var a = list[cell[i]]; var b = list[cell[(i + 1) % cell.Length]]; area += a[0] * b[1] - b[0] * a[1]; }
            if (!double.IsFinite(area) || area == 0) throw new ArgumentException("面積0の要素が含まれています。");
            if (area < 0) Array.Reverse(cell);
            int n = cell.Length;
            var edge = Enumerable.Range(0, n).Select(i => Mid(cell[i], cell[(i + 1) % n])).ToArray();
            int center = Add(new[] { cell.Average(i => list[i][0]), cell.Average(i => list[i][1]), cell.Average(i => list[i][2]) });
            for (int i = 0; i < n; i++) quads.Add(new[] { cell[i], edge[i], center, edge[(i + n - 1) % n] });
        }
        // Corners 0-3 counter-clockwise, then the middles of the edges 0-1, 1-2, 2-3 and 3-0.
        var result = quads.Select(q => q.Concat(Enumerable.Range(0, 4).Select(i => Mid(q[i], q[(i + 1) % 4]))).ToArray()).ToArray();
        var edges = new List<AnalysisBoundary>();
        foreach (var b in boundaries)
        {
            int a = b.Nodes[0], c = b.Nodes[1], m = Mid(a, c);
            edges.Add(new AnalysisBoundary { Group = b.Group, Body = b.Body, Nodes = new[] { a, m, Mid(a, m) } });
            edges.Add(new AnalysisBoundary { Group = b.Group, Body = b.Body, Nodes = new[] { m, c, Mid(m, c) } });
        }
        var mesh = new AnalysisMesh { Dimension = 2, Points = list.ToArray(), Elements = result, Boundaries = edges.ToArray(), TrianglePairCount = cells.Count(c => c.Length == 4) };
        mesh.Validate();
        return mesh;
    }
}
