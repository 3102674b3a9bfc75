/*
 * Refines a triangle mesh locally inside rectangular regions by repeatedly splitting edges at
 * their midpoints. Each pass marks every edge of any triangle that overlaps a region and whose
 * longest edge exceeds that region's size. It then adds one midpoint per marked edge and splits
 * each triangle according to how many of its edges were marked. Boundary segments are split at the
 * same midpoints. Passes stop when nothing is marked, or throw after 20 passes or when the mesh
 * grows past fixed limits.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin.Analysis;

public static class AnalysisMeshRefinement
{

public static (double[][] Input, int[][] Cells, AnalysisBoundary[] Boundary) Refine(
    double[][] input, int[][] cells, AnalysisBoundary[] boundary, IReadOnlyList<AnalysisRefinement2D>? regions)
{
    // With no regions the inputs are returned as they are, not copied.
    if (regions == null || regions.Count == 0) return (input, cells, boundary);
    if (regions.Count > 32) throw new ArgumentException("局所細分化の範囲は32個までです。");
    foreach (var r in regions) r.Validate();
    // The point list is copied because midpoints are appended to it; d2 reads this growing list,
    // so it also measures new points.
    var points = input.Select(p => (double[])p.Clone()).ToList();
    double d2(int a, int b) => Math.Pow(points[a][0] - points[b][0], 2) + Math.Pow(points[a][1] - points[b][1], 2);
    for (int step = 0; step < 20; step++)
    {
        var edges = new HashSet<(int, int)>();
        foreach (var t in cells)
        {
            if (t.Length != 3) throw new ArgumentException("局所細分化には三角形が必要です。");
            double longest = Math.Max(d2(t[0], t[1]), Math.Max(d2(t[1], t[2]), d2(t[2], t[0])));
            foreach (var r in regions)
            {
                // Squared lengths are compared. For example, Size 0.5 gives a limit of 0.25, so a
                // longest edge of 0.6 (0.36 squared) is split, while an edge exactly at Size is
                // kept because of the small tolerance.
                if (longest <= r.Size * r.Size * 1.000000000001) continue;
                // All three edges are marked, and the break stops once one region applies. A
                // neighbour sharing one of these edges then sees one or two marked edges.
                if (Intersects(t.Select(i => points[i]).ToArray(), r)) { for (int i = 0; i < 3; i++) edges.Add(Pair(t[i], t[(i + 1) % 3])); break; }
            }
        }
        if (edges.Count == 0) return (points.ToArray(), cells, boundary);
        if (cells.Length > 150_000 || points.Count + edges.Count > 180_000) throw new InvalidOperationException("局所細分化が大きすぎます。範囲を狭くするか局所メッシュ寸法を大きくしてください。");
        var mids = new Dictionary<(int, int), int>();
        // Midpoints average three coordinates, so every input point needs at least three
        // components.
        foreach (var pair in edges) { mids[pair] = points.Count; points.Add(Enumerable.Range(0, 3).Select(j => (points[pair.Item1][j] + points[pair.Item2][j]) / 2).ToArray()); }
        var result = new List<int[]>();
        foreach (var t in cells)
        {
            // For each side of the triangle, ids holds the midpoint index, or -1 if that side was
            // not marked.
            int[] ids = Enumerable.Range(0, 3).Select(j => mids.TryGetValue(Pair(t[j], t[(j + 1) % 3]), out int id) ? id : -1).ToArray();
            int count = ids.Count(i => i >= 0);
            if (count == 0) result.Add(t);
            else if (count == 3) { for (int j = 0; j < 3; j++) result.Add([t[j], ids[j], ids[(j + 2) % 3]]); result.Add(ids); }
            else if (count == 1) { int i = Array.FindIndex(ids, i => i >= 0); result.Add([t[i], ids[i], t[(i + 2) % 3]]); result.Add([ids[i], t[(i + 1) % 3], t[(i + 2) % 3]]); }
            else
            {
                // With two marked edges, i is the vertex where both meet. The corner triangle is
                // cut off, and the remaining quad is split along its shorter diagonal.
                int i = Enumerable.Range(0, 3).Single(i => ids[i] >= 0 && ids[(i + 2) % 3] >= 0), j = (i + 1) % 3, k = (i + 2) % 3;
                result.Add([t[i], ids[i], ids[k]]);
                if (d2(ids[i], t[k]) <= d2(t[j], ids[k])) { result.Add([ids[i], t[j], t[k]]); result.Add([ids[i], t[k], ids[k]]); } else { result.Add([ids[i], t[j], ids[k]]); result.Add([t[j], t[k], ids[k]]); }
            }
        }
        if (result.Count > 150_000) throw new InvalidOperationException("局所細分化後の三角形が15万個を超えました。局所メッシュ寸法を大きくしてください。");
        var bounds = new List<AnalysisBoundary>();
        foreach (var b in boundary)
        {
            // A boundary segment whose edge received a midpoint is replaced by two halves in the
            // same group, so it stays aligned with the split triangles.
            if (mids.TryGetValue(Pair(b.Nodes[0], b.Nodes[1]), out int mid))
            {
                bounds.Add(new AnalysisBoundary { Group = b.Group, Nodes = [b.Nodes[0], mid] });
                bounds.Add(new AnalysisBoundary { Group = b.Group, Nodes = [mid, b.Nodes[1]] });
            }
            else bounds.Add(b);
        }
        cells = result.ToArray(); boundary = bounds.ToArray();
    }
    // Reached only if marked edges remain after 20 passes.
    throw new InvalidOperationException("局所メッシュ寸法が小さすぎます。寸法を大きくしてください。");
}

/// <summary>
/// Separating-axis test between the triangle and the rectangle. It first compares bounding boxes,
/// then projects onto each triangle edge normal, where the rectangle's projected half-width is
/// |nx|·hx + |ny|·hy.
/// </summary>
static bool Intersects(double[][] p, AnalysisRefinement2D r)
{
    if (p.Max(v => v[0]) < r.MinX || p.Min(v => v[0]) > r.MaxX || p.Max(v => v[1]) < r.MinY || p.Min(v => v[1]) > r.MaxY) return false;
    double cx = r.MinX + (r.MaxX - r.MinX) / 2, cy = r.MinY + (r.MaxY - r.MinY) / 2, hx = (r.MaxX - r.MinX) / 2, hy = (r.MaxY - r.MinY) / 2;
    for (int i = 0; i < 3; i++) { var a = p[i]; var b = p[(i + 1) % 3]; double nx = -(b[1] - a[1]), ny = b[0] - a[0], limit = Math.Abs(nx) * hx + Math.Abs(ny) * hy; var values = p.Select(v => nx * (v[0] - cx) + ny * (v[1] - cy)); if (values.Min() > limit || values.Max() < -limit) return false; }
    return true;
}

/// <summary>
/// Orders the two indices so that an undirected edge has one key, whichever direction it is listed
/// in.
/// </summary>
internal static (int, int) Pair(int a, int b) => a < b ? (a, b) : (b, a);
}
