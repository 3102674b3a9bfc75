/*
 * Merges pairs of triangles that share an interior edge into quadrilaterals, choosing the
 * best-shaped pairs first. Parents records which triangles use each edge. It then scores each
 * shared edge by the quad's corner angles and edge ratio, and by those of the four sub-quads made
 * from edge midpoints and the center. Candidates are sorted by that score and taken greedily while
 * both of their triangles are still free.
 */
namespace RalveLin.Analysis;

/// <summary>Builds quadratic serendipity layouts from compatible triangle pairs.</summary>
internal static class AnalysisQuadPairing
{
    /// <summary>
    /// Quality compares absolute cosines, so every corner must lie between 85 and 95 degrees.
    /// </summary>
    private const double MaximumCornerCosine = 0.08715574274765817; // cos(85 degrees)
    /// <summary>
    /// The longest quad edge may be at most 1.5 times the shortest.
    /// </summary>
    private const double MaximumEdgeRatio = 1.5;

    /// <summary>
    /// Ordering the pair gives one key per undirected edge, whatever the triangle's winding.
    /// </summary>
    private static (int, int) Edge(int a, int b) => a < b ? (a, b) : (b, a);

    internal static int[][] Parents(double[][] points, int[][] triangles, AnalysisBoundary[] boundary)
    {
        // Second stays -1 while only one triangle uses the edge.
        var uses = new Dictionary<(int, int), (int First, int Second)>();
        // Only the first two nodes of each boundary entry form the edge. Such edges are never used
        // as a diagonal, even when two triangles share them.
        var blockedBoundaries = new HashSet<(int, int)>(
            boundary.Select(b => Edge(b.Nodes[0], b.Nodes[1])));
        for (var index = 0; index < triangles.Length; ++index)
            for (var corner = 0; corner < 3; ++corner)
            {
                var key = Edge(triangles[index][corner], triangles[index][(corner + 1) % 3]);
                if (!uses.TryGetValue(key, out var use)) uses.Add(key, (index, -1));
                else if (use.Second >= 0) throw new ArgumentException("同じ辺に3個以上の三角形が接続しています。");
                else uses[key] = (use.First, index);
            }

        var candidates = new List<Candidate>();
        foreach (var use in uses)
        {
            var (opposite, shared) = use.Value;
            if (shared < 0 || blockedBoundaries.Contains(use.Key)) continue;
            (int a, int b) = use.Key;
            // These are the apexes opposite the shared edge. Equal apexes mean both triangles have
            // the same three nodes.
            int first = triangles[opposite].First(i => i != a && i != b);
            int second = triangles[shared].First(i => i != a && i != b);
            if (first == second) throw new ArgumentException("重複する三角形が含まれています。");
            // Alternating apex and edge end makes the shared edge a–b the quad's diagonal.
            var quad = new[] { first, a, second, b };
            // Cross uses only x and y. Reversing the order makes the quad counterclockwise in that
            // plane, which Quality requires at every corner.
            if (Cross(points[quad[0]], points[quad[1]], points[quad[2]]) < 0) Array.Reverse(quad);
            var corners = quad.Select(i => points[i]).ToArray();
            double cosine, ratio;
            if (!Quality(corners, out cosine, out ratio)) continue;
            // Each sub-quad runs corner, following edge midpoint, center, preceding edge midpoint,
            // which keeps counterclockwise order. A single failing sub-quad rejects the pair.
            var edges = Enumerable.Range(0, 4).Select(i => Average(corners[i], corners[(i + 1) % 4])).ToArray();
            var center = Average(Average(corners[0], corners[1]), Average(corners[2], corners[3]));
            bool valid = true;
            for (var corner = 0; corner < 4 && valid; ++corner)
            {
                var child = new[] { corners[corner], edges[corner], center, edges[(corner + 3) % 4] };
                double childCosine, childRatio;
                valid = Quality(child, out childCosine, out childRatio);
                cosine = Math.Max(cosine, childCosine);
                ratio = Math.Max(ratio, childRatio);
            }
            // Lower rank is better. For example, a worst cosine of 0.05 and a ratio of 1.2 give
            // 0.05 + 0.2 × 0.01 = 0.052.
            if (valid) candidates.Add(new Candidate(opposite, shared, quad, cosine + (ratio - 1.0) * 0.01));
        }

        // Equal ranks fall back to the triangle indices, so the order does not depend on
        // dictionary enumeration.
        candidates.Sort((a, b) => a.Rank == b.Rank ?
            a.First == b.First ? a.Second.CompareTo(b.Second) : a.First.CompareTo(b.First) :
            a.Rank.CompareTo(b.Rank));
        var used = new bool[triangles.Length];
        var parents = new Dictionary<int, int[]>();
        foreach (var candidate in candidates)
        {
            if (used[candidate.First] || used[candidate.Second]) continue;
            used[candidate.First] = used[candidate.Second] = true;
            // Keying the quad by the smaller index places it where that triangle stood in the
            // input.
            parents.Add(Math.Min(candidate.First, candidate.Second), candidate.Quad);
        }

        // Preserve the input order while expanding paired triangles.
        var connectivity = new List<int[]>(triangles.Length - parents.Count);
        // The larger triangle of each pair is dropped, because it is marked used and has no quad
        // keyed to it.
        for (var index = 0; index < triangles.Length; ++index)
            if (parents.TryGetValue(index, out var quad)) connectivity.Add(quad);
            else if (!used[index]) connectivity.Add(triangles[index]);
        return connectivity.ToArray();
    }

    /// <summary>
    /// A unit square passes with cosine 0 and ratio 1. The ratio stays infinite whenever the check
    /// fails early.
    /// </summary>
    private static bool Quality(double[][] q, out double maximumCosine, out double edgeRatio)
    {
        maximumCosine = 0;
        edgeRatio = double.PositiveInfinity;
        double shortest = double.PositiveInfinity, longest = 0.0;
        for (var corner = 0; corner < 4; ++corner)
        {
            var a = q[corner];
            var b = q[(corner + 1) % 4];
            var c = q[(corner + 2) % 4];
            double abx = b[0] - a[0], aby = b[1] - a[1];
            double bcx = c[0] - b[0], bcy = c[1] - b[1];
            double ab = Math.Sqrt(abx * abx + aby * aby);
            double bc = Math.Sqrt(bcx * bcx + bcy * bcy);
            // The negated comparisons also reject NaN lengths and clockwise or collinear turns.
            if (!(ab > 0) || !(bc > 0) || !(abx * bcy - aby * bcx > 0)) return false;
            double cosine = Math.Abs((abx * bcx + aby * bcy) / (ab * bc));
            if (!double.IsFinite(cosine) || cosine > MaximumCornerCosine + 1e-12) return false;
            maximumCosine = Math.Max(maximumCosine, cosine);
            shortest = Math.Min(shortest, ab);
            longest = Math.Max(longest, ab);
        }
        edgeRatio = longest / shortest;
        return double.IsFinite(edgeRatio) && edgeRatio <= MaximumEdgeRatio + 1e-12;
    }

    private readonly record struct Candidate(int First, int Second, int[] Quad, double Rank);

    /// <summary>
    /// The midpoint keeps z, although angle checks use only x and y.
    /// </summary>
    private static double[] Average(double[] a, double[] b) =>
        new[] { a[0] + (b[0] - a[0]) * 0.5, a[1] + (b[1] - a[1]) * 0.5, a[2] + (b[2] - a[2]) * 0.5 };

    /// <summary>
    /// This is the z component of (b−a)×(c−a), and it is positive for a counterclockwise turn.
    /// </summary>
    private static double Cross(double[] a, double[] b, double[] c) =>
        (b[0] - a[0]) * (c[1] - a[1]) - (b[1] - a[1]) * (c[0] - a[0]);
}
