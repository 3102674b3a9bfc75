/*
 * Static helpers that check an AnalysisCondition against a mesh and turn it into the items it
 * selects. A condition can name nodes, 3D vertices, 3D feature edges, or boundary groups,
 * optionally narrowed to particular boundary indices. Faces does the checking and throws
 * ArgumentException with a user-facing message; Nodes, ValidateKind and the comparison and label
 * helpers build on it. Range finds the boundary indices between two picked nodes of one 2D group.
 */
using System;
using System.Collections.Generic;
using ACadSharp.Entities;
using System.Linq;

namespace RalveLin.Analysis;

public static class AnalysisSelection
{
    /// <summary>Creates a safe deep copy of the condition, including all index arrays.</summary>
    public static AnalysisCondition Copy(AnalysisCondition c) => new()
    { Group = c.Group, Node = c.Node, BoundaryIndices = c.BoundaryIndices?.ToArray() ?? [], Target = c.Target, Groups = c.Groups?.ToArray() ?? [], NodeIds = c.NodeIds?.ToArray() ?? [], Kind = c.Kind, ForceDisplayUnit = c.ForceDisplayUnit, X = c.X, Y = c.Y, Z = c.Z };
    /// <summary>
    /// Node -1 means no single node is set; any Node of 0 or more makes the condition a point
    /// selection whatever Target says.
    /// </summary>
    public static bool IsPoint(AnalysisCondition c) => c.Node >= 0 || c.Target == "vertex" || c.Target == "node";
    public static bool IsEdge(AnalysisCondition c) => c.Target == "edge";
    /// <summary>
    /// Groups, when non-empty, replaces Group; the result is distinct and sorted so comparisons
    /// ignore order, e.g. Groups [3,1,3] gives [1,3].
    /// </summary>
    public static int[] GroupIds(AnalysisCondition c) => (c.Groups?.Length > 0 ? c.Groups : [c.Group]).Distinct().OrderBy(i => i).ToArray();
    public static int[] Nodes(AnalysisMesh mesh, AnalysisCondition c)
    {
        // Faces runs first even for point selections, because it is what throws on an invalid
        // condition.
        var faces = Faces(mesh, c); return IsPoint(c) ? (c.Node >= 0 ? [c.Node] : c.NodeIds).Distinct().ToArray() : faces.SelectMany(b => b.Nodes).Distinct().ToArray();
    }
    public static bool SameTarget(AnalysisCondition a, AnalysisCondition b)
        => a != null && b != null && a.Target == b.Target && a.Node == b.Node && GroupIds(a).SequenceEqual(GroupIds(b)) && (a.NodeIds ?? []).OrderBy(i => i).SequenceEqual((b.NodeIds ?? []).OrderBy(i => i)) && (a.BoundaryIndices ?? []).OrderBy(i => i).SequenceEqual((b.BoundaryIndices ?? []).OrderBy(i => i));
    public static string Label(AnalysisCondition c)
    {
        // Shows at most six values; with eight it lists six and appends the total count 8.
        string Numbers(IEnumerable<int> input) { var v = input.ToArray(); return string.Join(", ", v.Take(6)) + (v.Length > 6 ? $" …（{v.Length}件）" : ""); }
        // Node numbers are shown 1-based (index 0 is shown as 1), while group numbers on the next
        // line are shown as stored.
        if (IsPoint(c)) return (c.Target == "vertex" ? "頂点（節点 " : "節点 ") + Numbers((c.Node >= 0 ? [c.Node] : c.NodeIds).Select(i => i + 1)) + (c.Target == "vertex" ? "）" : "");
        return (IsEdge(c) ? "稜線 " : "境界 ") + Numbers(GroupIds(c)) + ((c.BoundaryIndices?.Length ?? 0) > 0 ? " の一部" : "");
    }
    public static void ValidateKind(AnalysisMesh mesh, AnalysisCondition c, bool heat)
    {
        // Called only to validate the selection, so target errors are raised before kind errors.
        var faces = Faces(mesh, c);
        // && binds tighter than ||, so each kind is paired with its own target rule: for heat,
        // temperature fits any target and the other three only boundary faces; structurally,
        // totalforce excludes plain nodes, force needs exactly one node, lineforce needs an edge
        // and traction a boundary. Any other Kind throws.
        if (heat ? c.Kind == "temperature" || (c.Kind == "flux" || c.Kind == "convection" || c.Kind == "insulated") && !IsPoint(c) && !IsEdge(c)
            : c.Kind == "fixed" || c.Kind == "displacement" || c.Kind == "totalforce" && (!IsPoint(c) || c.Target == "vertex") || (c.Kind == "force" && IsPoint(c) && Nodes(mesh, c).Length == 1) || c.Kind == "lineforce" && IsEdge(c) || c.Kind == "traction" && !IsPoint(c) && !IsEdge(c)) return;
        throw new ArgumentException(heat ? "熱流束・放熱・断熱は面（2Dでは辺）に設定してください。稜線・頂点には温度指定を使えます。" : "集中荷重は1頂点・1節点、線荷重は3D稜線、分布荷重は面（2Dでは辺）に設定してください。");
    }
    public static AnalysisBoundary[] Faces(AnalysisMesh mesh, AnalysisCondition condition)
    {
        if (condition.Target != "boundary" && condition.Target != "edge" && condition.Target != "vertex" && condition.Target != "node") throw new ArgumentException("選択対象の種類が不正です。");
        if (condition.Node < -1 || condition.Node >= mesh.Points.Length) throw new ArgumentException("指定した節点がメッシュにありません。");
        if (condition.Target == "edge" && condition.Node >= 0) throw new ArgumentException("稜線と節点を同時には指定できません。");
        var selected = condition.BoundaryIndices ?? [];
        if (IsPoint(condition))
        {
            var vertexNodes = condition.Node >= 0 ? new[] { condition.Node } : condition.NodeIds ?? [];
            if (selected.Length > 0 || condition.Groups?.Length > 0 || condition.Node >= 0 && condition.NodeIds?.Length > 0) throw new ArgumentException("節点と辺範囲を同時には指定できません。");
            if (vertexNodes.Length == 0 || vertexNodes.Distinct().Count() != vertexNodes.Length || vertexNodes.Any(i => i < 0 || i >= mesh.Points.Length)) throw new ArgumentException("指定した節点がメッシュにありません。");
            if (condition.Target == "vertex" && (mesh.Dimension != 3 || vertexNodes.Except(AnalysisMeshFeatures.Vertices(mesh)).Any())) throw new ArgumentException("指定した頂点がメッシュにありません。");
            // Point selections resolve to no boundaries; Nodes then reads the node ids directly.
            return [];
        }
        if (condition.NodeIds?.Length > 0) throw new ArgumentException("面・稜線と節点を同時には指定できません。");
        if (IsEdge(condition))
        {
            if (mesh.Dimension != 3) throw new ArgumentException("稜線選択は3Dで使用します。");
            // Ensure is called before Edges is read below.
            AnalysisMeshFeatures.Ensure(mesh);
        }
        // For edges, BoundaryIndices and groups refer to the feature edge list rather than
        // mesh.Boundaries.
        var boundaries = IsEdge(condition) ? AnalysisMeshFeatures.Edges(mesh) : mesh.Boundaries;
        var groups = GroupIds(condition).ToHashSet();
        // Explicit indices must be distinct, in range and inside a selected group; they are
        // returned in the order given.
        if (selected.Length > 0) return selected.Distinct().Count() != selected.Length || selected.Any(i => i < 0 || i >= boundaries.Length || !groups.Contains(boundaries[i].Group))
            ? throw new ArgumentException("指定した辺範囲がメッシュにありません。選択し直してください。") : selected.Select(i => boundaries[i]).ToArray();
        var result = boundaries.Where(b => groups.Contains(b.Group)).ToArray();
        // Every requested group must match at least one item, e.g. groups {1,4} with only group 1
        // present throws.
        return result.Length == 0 || groups.Except(result.Select(b => b.Group)).Any() ? throw new ArgumentException("指定した面・稜線がメッシュにありません。") : result;
    }
    public static int[] Range(AnalysisMesh mesh, int group, int start, int end)
    {
        if (mesh.Dimension != 2 || start == end) throw new ArgumentException("同じ辺上の異なる2点を選択してください。");
        var adjacency = new Dictionary<int, List<(int to, int edge, double length)>>();
        // Undirected adjacency over the group's two-node segments, weighted by Euclidean length
        // across all point coordinates.
        for (var i = 0; i < mesh.Boundaries.Length; i++) { var b = mesh.Boundaries[i]; if (b.Group != group) continue; var (a, c) = (b.Nodes[0], b.Nodes[1]); var length = Math.Sqrt(mesh.Points[a].Zip(mesh.Points[c], (x, y) => (x - y) * (x - y)).Sum()); (adjacency.TryGetValue(a, out var va) ? va : adjacency[a] = []).Add((c, i, length)); (adjacency.TryGetValue(c, out var vc) ? vc : adjacency[c] = []).Add((a, i, length)); }
        // 枝が3本以上ある節点があれば範囲を一つに決められない。
        if (!adjacency.ContainsKey(start) || !adjacency.ContainsKey(end) || adjacency.Values.Any(v => v.Count > 2)) throw new ArgumentException("分岐のない同じ辺の範囲を選択してください。");
        var distance = new Dictionary<int, double> { [start] = 0 };
        var previous = new Dictionary<int, (int node, int edge)>();
        var queue = new PriorityQueue<int, double>();
        queue.Enqueue(start, 0);
        // Dijkstra's algorithm with lazy deletion: outdated queue entries are skipped by comparing
        // with the recorded distance. With no branches the group is a chain or loop, so on a loop
        // the shorter way round wins, e.g. length 2 one way against 3 the other.
        while (queue.TryDequeue(out var node, out var dist))
        {
            if (dist != distance[node]) continue;
            if (node == end) break;
            foreach (var (to, edge, length) in adjacency[node])
            {
                if (distance.TryGetValue(to, out var current) && dist + length >= current) continue;
                distance[to] = dist + length;
                previous[to] = (node, edge);
                queue.Enqueue(to, dist + length);
            }
        }
        if (!previous.ContainsKey(end)) throw new ArgumentException("2点の間に連続した辺がありません。");
        var result = new List<int>();
        // Walks back from end to start, then reverses so the result runs start to end; the values
        // index mesh.Boundaries, the list Faces uses for boundary targets.
        for (var n = end; n != start;) { var (p, edge) = previous[n]; result.Add(edge); n = p; }
        result.Reverse();
        return [.. result];
    }
}
