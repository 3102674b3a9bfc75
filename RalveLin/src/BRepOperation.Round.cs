/*
 * Supports rounding edges of shells. One path rounds a single convex straight edge between two
 * planar faces: it checks that the fillet fits inside both faces, builds a closed wedge solid
 * around the edge and subtracts it from the shell. Other methods order a set of edges into one
 * tangent-continuous chain and return it as a Path; they try clustering curve endpoints first and
 * fall back to shared topological vertices. Further helpers reverse a path, close a loop from
 * loose curves, sweep a line-arc-line pocket profile along a path, and compute frames and sample
 * points for segments of such a path. The pocket dimensions returned by
 * TryGetPocketFilletDimensions are used the same way by both the wedge-by-difference path and the
 * sweep helper.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin;

public partial class BRepOperation
{
    /// <summary>
    /// Every unsupported case returns null rather than throwing. The edge must be straight, lie
    /// between two planar faces and be convex, and all four tangent-line endpoints must fall inside
    /// the faces. Only then is the closed wedge built and subtracted.
    /// </summary>
    private static Shell? TryRoundConvexPlanePlaneEdgeByDifference(Shell toRound, Edge edge, double radius)
    {
        // A radius at or below Precision.eps is treated as no rounding.
        if (toRound == null || edge == null || radius <= Precision.eps) return null;
        if (!TryGetRoundableStraightEdgeLine(edge, out Line? line)) return null;
        if (edge.PrimaryFace?.Surface is not PlaneSurface || edge.SecondaryFace?.Surface is not PlaneSurface) return null;

        GeoPoint p0 = edge.Vertex1.Position;
        GeoPoint p1 = edge.Vertex2.Position;
        // The unit edge direction is needed by the inward-direction query; a zero-length edge is
        // rejected before Norm is called.
        GeoVector edgeDir = p1 - p0;
        if (edgeDir.IsNullVector()) return null;
        edgeDir.Norm();
        GeoPoint mid = MidPoint(p0, p1);

        // Inward directions are sampled at the edge midpoint, one per face, so each points across
        // its face away from the edge.
        if (!TryGetInwardDirectionOnFace(edge.PrimaryFace, edge, mid, edgeDir, out GeoVector primaryDir) ||
            !TryGetInwardDirectionOnFace(edge.SecondaryFace, edge, mid, edgeDir, out GeoVector secondaryDir))
            return null;

        // Concave edges are rejected here because subtracting a wedge can only remove material.
        if (IsConcavePlanePlaneEdge(toRound, mid, primaryDir, radius, secondaryDir, radius)) return null;

        // As the sweep helper uses them, inset is the distance of each tangent line from the edge
        // along its face, and corner scales the sum of the two directions to place the arc center.
        if (!TryGetPocketFilletDimensions(primaryDir, secondaryDir, radius, out double inset, out double corner))
            return null;

        try
        {
            // A tangent line ends where it meets the face's edge at the vertex, which is not square to
            // the edge on a face with a slanted corner (a trapezoid, a triangle).
            GeoPoint TangentEnd(Face face, Vertex vertex, GeoVector inward)
            {
                // Takes the first other edge of the face that touches this vertex; that side
                // decides where the tangent line stops.
                Edge side = face.AllEdges.FirstOrDefault(e => e != edge && (e.Vertex1 == vertex || e.Vertex2 == vertex));
                // A straight side is followed away from the vertex; for a curved or missing side
                // the inward direction is used, which gives the square offset.
                GeoVector along = side?.Curve3D is Line ? (side.Vertex1 == vertex ? side.Vertex2 : side.Vertex1).Position - vertex.Position : inward;
                along.Norm();
                // Moves along the side until the offset across the face equals inset. Example: if
                // the side meets the inward direction at 60 degrees, along*inward is 0.5, so the
                // point lies 2*inset along the side and inset deep. A side nearly parallel to the
                // edge, with a dot of 1e-6 or less, would put the point far away, so the square
                // offset is used instead.
                return along * inward > 1e-6 ? vertex.Position + (inset / (along * inward)) * along : vertex.Position + inset * inward;
            }
            GeoPoint primaryStart = TangentEnd(edge.PrimaryFace, edge.Vertex1, primaryDir);
            GeoPoint primaryEnd = TangentEnd(edge.PrimaryFace, edge.Vertex2, primaryDir);
            GeoPoint secondaryStart = TangentEnd(edge.SecondaryFace, edge.Vertex1, secondaryDir);
            GeoPoint secondaryEnd = TangentEnd(edge.SecondaryFace, edge.Vertex2, secondaryDir);
            // If any tangent end falls outside its face, the fillet would run off the face, so the
            // edge is not rounded this way.
            if (!(edge.PrimaryFace.Area.Contains(edge.PrimaryFace.Surface.PositionOf(primaryStart), true) &&
                edge.PrimaryFace.Area.Contains(edge.PrimaryFace.Surface.PositionOf(primaryEnd), true) &&
                edge.SecondaryFace.Area.Contains(edge.SecondaryFace.Surface.PositionOf(secondaryStart), true) &&
                edge.SecondaryFace.Area.Contains(edge.SecondaryFace.Surface.PositionOf(secondaryEnd), true))) return null;
        }
        catch (Exception) { return null; }

        // The wedge spans the full edge from p0 to p1. It must be a closed shell, with no open
        // edges, before it can be used in the boolean difference.
        Shell wedge = MakeConvexPlanePlaneFilletCutWedgeShell(p0, p1, primaryDir, secondaryDir, radius);
        if (wedge == null) return null;
        if (wedge.OpenEdges.Length != 0) return null;
        Shell result = DifferenceConvexFilletCutWedge(toRound, wedge, edge.PrimaryFace, edge.SecondaryFace);
        return result;
    }

    /// <summary>
    /// Produces the edges in chain order and a Path of oriented copies of their curves. The
    /// geometric endpoint-clustering variant is tried first; if it fails, edges are linked through
    /// shared Vertex objects. A chain needs at least two edges, no branch points, exactly two ends
    /// or none, and tangent joints.
    /// </summary>
    private static bool TryOrderSmoothEdgeChain(Edge[] edges, out List<Edge> orderedEdges, out Path path)
    {
        orderedEdges = new List<Edge>();
        path = null;
        if (edges == null || edges.Length < 2) return false;

        // The join tolerance starts at Precision.eps*1000. Each edge can raise it to 1e-5 of its
        // length, capped at 1e-4. Example: a length of 5 gives 5e-5; a length of 50 gives 5e-4,
        // capped to 1e-4. Edges whose length is not finite, or that throw, are skipped.
        double tolerance = Precision.eps * 1000.0;
        for (int i = 0; i < edges.Length; i++)
        {
            try
            {
                if (edges[i]?.Curve3D != null)
                {
                    double l = edges[i].Curve3D.Length;
                    if (!double.IsNaN(l) && !double.IsInfinity(l)) tolerance = Math.Max(tolerance, Math.Min(1e-4, Math.Abs(l) * 1e-5));
                }
            }
            catch { }
        }

        // The outputs are reset afterwards because the geometric attempt may have filled them
        // partially before failing.
        if (TryOrderSmoothEdgeChainByGeometryForIxviTo(edges, tolerance, out orderedEdges, out path)) return true;
        orderedEdges = new List<Edge>();
        path = null;

        // Maps each vertex to its incident edges. An edge whose two vertices are the same object
        // is added twice to one list.
        Dictionary<Vertex, List<Edge>> vertices = new Dictionary<Vertex, List<Edge>>();
        for (int i = 0; i < edges.Length; i++)
        {
            Edge e = edges[i];
            // A single incomplete edge aborts the whole chain.
            if (e == null || e.Curve3D == null || e.Vertex1 == null || e.Vertex2 == null) return false;
            if (!vertices.TryGetValue(e.Vertex1, out List<Edge> l1)) vertices[e.Vertex1] = l1 = new List<Edge>();
            l1.Add(e);
            if (!vertices.TryGetValue(e.Vertex2, out List<Edge> l2)) vertices[e.Vertex2] = l2 = new List<Edge>();
            l2.Add(e);
        }

        List<Vertex> endVertices = new List<Vertex>();
        foreach (KeyValuePair<Vertex, List<Edge>> kv in vertices)
        {
            // One incident edge marks a chain end; three or more mean a branch, which cannot be a
            // single chain.
            if (kv.Value.Count == 1) endVertices.Add(kv.Key);
            else if (kv.Value.Count != 2) return false;
        }

        // No ends means a closed loop; an open chain must have exactly two ends.
        bool closed = endVertices.Count == 0;
        if (!closed && endVertices.Count != 2) return false;

        Edge firstEdge = null;
        Vertex start;
        if (closed)
        {
            // A closed loop starts at the first edge lying between two planes, or at edges[0],
            // beginning at its Vertex1. That edge is forced as the first step below.
            firstEdge = edges.FirstOrDefault(edge => edge.PrimaryFace?.Surface is PlaneSurface && edge.SecondaryFace?.Surface is PlaneSurface) ?? edges[0];
            start = firstEdge.Vertex1;
        }
        else
        {
            // Prefer an end vertex whose edge lies between two planar faces; among the
            // admissible end vertices the start is chosen deterministically by position.
            List<Vertex> eligibleEndVertices = new List<Vertex>();
            for (int i = 0; i < endVertices.Count; i++)
            {
                // An end vertex has exactly one incident edge, so index 0 is that edge.
                Edge e = vertices[endVertices[i]][0];
                if (e.PrimaryFace?.Surface is PlaneSurface && e.SecondaryFace?.Surface is PlaneSurface)
                    eligibleEndVertices.Add(endVertices[i]);
            }
            if (eligibleEndVertices.Count == 0) eligibleEndVertices.AddRange(endVertices);
            start = eligibleEndVertices[0];
            // Among the eligible ends, the smallest position in x, then y, then z order wins. This
            // makes the result independent of input order.
            for (int i = 1; i < eligibleEndVertices.Count; i++)
                if (CompareGeoPointForIxviToDeterministic(eligibleEndVertices[i].Position, start.Position) < 0) start = eligibleEndVertices[i];
        }
        Vertex first = start;
        HashSet<Edge> remaining = new HashSet<Edge>(edges);
        List<ICurve> curves = new List<ICurve>();

        while (remaining.Count > 0)
        {
            Edge next = null;
            // The forced first edge of a closed loop is taken once, without consulting the
            // adjacency lists.
            if (firstEdge != null)
            {
                next = firstEdge;
                firstEdge = null;
            }
            else
            {
                // Every vertex has at most two edges and one has already been used, so at most one
                // unused candidate remains.
                List<Edge> candidates = vertices[start];
                for (int i = 0; i < candidates.Count; i++)
                {
                    if (remaining.Contains(candidates[i]))
                    {
                        next = candidates[i];
                        break;
                    }
                }
            }
            if (next == null) return false;

            ICurve curve = next.Curve3D.Clone();
            // The | operator is a point distance. If the curve does not start at the current
            // vertex but ends there, it is reversed. If neither end is within tolerance, the
            // geometry contradicts the topology and the chain is rejected.
            double d1 = curve.StartPoint | start.Position;
            double d2 = curve.EndPoint | start.Position;
            if (d1 > tolerance)
            {
                if (d2 > tolerance) return false;
                curve.Reverse();
            }
            // Endpoints are snapped to the vertex positions so consecutive curves meet exactly;
            // curves that refuse the setter keep their own points.
            try { curve.StartPoint = start.Position; } catch { }
            // The far vertex of this edge becomes the start of the next step.
            Vertex end = ReferenceEquals(next.Vertex1, start) ? next.Vertex2 : next.Vertex1;
            double d3 = curve.EndPoint | end.Position;
            if (d3 > tolerance) return false;
            try { curve.EndPoint = end.Position; } catch { }

            if (curves.Count > 0)
            {
                GeoVector d = curves[curves.Count - 1].EndDirection;
                GeoVector n = curve.StartDirection;
                if (d.IsNullVector() || n.IsNullVector()) return false;
                d.Norm();
                n.Norm();
                // Joints must be tangent: a dot of at least 0.985 between unit directions allows a
                // kink of about 10 degrees.
                if (d * n < 0.985) return false;
            }

            orderedEdges.Add(next);
            curves.Add(curve);
            remaining.Remove(next);
            start = end;
        }

        if (closed)
        {
            // A closed walk must end at its first vertex, and the closing joint must meet the same
            // 0.985 tangency rule.
            if (!ReferenceEquals(start, first) || curves.Count < 2) return false;
            GeoVector last = curves[curves.Count - 1].EndDirection;
            GeoVector firstDir = curves[0].StartDirection;
            if (last.IsNullVector() || firstDir.IsNullVector()) return false;
            last.Norm();
            firstDir.Norm();
            if (last * firstDir < 0.985) return false;
        }

        // Path.Set may reject the curves; a loop must also report IsClosed.
        Path result = Path.Construct();
        if (!result.Set(curves.ToArray())) return false;
        if (closed && !result.IsClosed) return false;
        path = result;
        return true;
    }

    /// <summary>
    /// Orders the edges by clustering the end points of their curves instead of relying on
    /// shared vertices.  Exact rational circles and lines can differ in raw 3D vertices by
    /// more than the ordinary loop tolerance; the chain is accepted when it has either no or
    /// exactly two terminal endpoint clusters and the curves join tangentially.
    /// </summary>
    private static bool TryOrderSmoothEdgeChainByGeometryForIxviTo(Edge[] edges, double baseTolerance, out List<Edge> orderedEdges, out Path path)
    {
        orderedEdges = new List<Edge>();
        path = null;
        if (edges == null || edges.Length < 2) return false;
        // Tracing to standard error is switched on when IXVITO_TRACE_ROUND_EDGES is "1" or "true"
        // in any case. Errors reading the variable leave it off.
        bool trace = false;
        try
        {
            string? s = Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES");
            trace = s == "1" || string.Equals(s, "true", StringComparison.OrdinalIgnoreCase);
        }
        catch { }

        // This tolerance is looser than the vertex-based one: each edge can raise it to 5e-4 of
        // its length, capped at 1e-2. Example: a length of 10 gives 5e-3; a length of 40 gives
        // 2e-2, capped to 1e-2.
        double tolerance = Math.Max(baseTolerance, Precision.eps * 1000.0);
        for (int i = 0; i < edges.Length; i++)
        {
            try
            {
                if (edges[i]?.Curve3D != null)
                {
                    double length = edges[i].Curve3D.Length;
                    if (!double.IsNaN(length) && !double.IsInfinity(length)) tolerance = Math.Max(tolerance, Math.Min(1e-2, Math.Abs(length) * 5e-4));
                }
            }
            catch { }
        }

        List<IxviToChainEndpointCluster> clusters = new List<IxviToChainEndpointCluster>();

        void TraceGeometryChain(string message)
        {
            if (!trace) return;
            try { Console.Error.WriteLine("[RoundEdges geom-chain] " + message); } catch { }
        }

        // Returns the nearest cluster if its Point lies within tolerance, otherwise appends an
        // empty cluster. Matching is greedy, so the order in which endpoints arrive can affect
        // grouping.
        int FindOrCreateCluster(GeoPoint point)
        {
            int best = -1;
            double bestDistance = double.MaxValue;
            for (int i = 0; i < clusters.Count; i++)
            {
                double d = clusters[i].Point | point;
                if (d < bestDistance)
                {
                    bestDistance = d;
                    best = i;
                }
            }
            if (best >= 0 && bestDistance <= tolerance) return best;
            clusters.Add(new IxviToChainEndpointCluster());
            return clusters.Count - 1;
        }

        Dictionary<Edge, IxviToChainEndpoint[]> edgeEndpoints = new Dictionary<Edge, IxviToChainEndpoint[]>();
        for (int i = 0; i < edges.Length; i++)
        {
            Edge e = edges[i];
            if (e == null || e.Curve3D == null) return false;
            // Each edge adds a start endpoint and an end endpoint. Each endpoint records its
            // cluster, so the walk can move from one endpoint to the opposite end of the same
            // edge.
            IxviToChainEndpoint s = new IxviToChainEndpoint { Edge = e, IsStart = true, Point = e.Curve3D.StartPoint };
            IxviToChainEndpoint t = new IxviToChainEndpoint { Edge = e, IsStart = false, Point = e.Curve3D.EndPoint };
            s.ClusterIndex = FindOrCreateCluster(s.Point);
            clusters[s.ClusterIndex].Add(s);
            t.ClusterIndex = FindOrCreateCluster(t.Point);
            clusters[t.ClusterIndex].Add(t);
            edgeEndpoints[e] = new[] { s, t };
        }

        List<int> endClusters = new List<int>();
        for (int i = 0; i < clusters.Count; i++)
        {
            // A cluster with one endpoint is a chain end and one with two is a joint. Any other
            // count, such as a branch or overlapping ends, rejects the chain.
            int degree = clusters[i].Endpoints.Count;
            if (degree == 1) endClusters.Add(i);
            else if (degree != 2)
            {
                TraceGeometryChain("reject cluster degree=" + degree.ToString(System.Globalization.CultureInfo.InvariantCulture) + " cluster=" + i.ToString(System.Globalization.CultureInfo.InvariantCulture) + " tolerance=" + tolerance.ToString("G17", System.Globalization.CultureInfo.InvariantCulture));
                return false;
            }
        }

        bool closed = endClusters.Count == 0;
        if (!closed && endClusters.Count != 2)
        {
            TraceGeometryChain("reject endClusters=" + endClusters.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) + " clusters=" + clusters.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) + " tolerance=" + tolerance.ToString("G17", System.Globalization.CultureInfo.InvariantCulture));
            return false;
        }

        Edge firstEdge = null;
        int startClusterIndex;
        if (closed)
        {
            firstEdge = edges.FirstOrDefault(edge => edge.PrimaryFace?.Surface is PlaneSurface && edge.SecondaryFace?.Surface is PlaneSurface) ?? edges[0];
            // A closed loop starts at the cluster holding the start point of the chosen first
            // edge.
            startClusterIndex = edgeEndpoints[firstEdge][0].ClusterIndex;
        }
        else
        {
            // Prefer an end cluster whose edge lies between two planar faces; otherwise the
            // start is chosen deterministically by position.
            startClusterIndex = endClusters[0];
            // The first end cluster whose edge lies between two planes becomes the start.
            for (int i = 0; i < endClusters.Count; i++)
            {
                IxviToChainEndpoint ep = clusters[endClusters[i]].Endpoints[0];
                if (ep.Edge.PrimaryFace?.Surface is PlaneSurface && ep.Edge.SecondaryFace?.Surface is PlaneSurface)
                {
                    startClusterIndex = endClusters[i];
                    break;
                }
            }
            // A lexicographically smaller end cluster replaces the start only when the current
            // start's edge is not plane-plane, so the planar preference outranks position. If
            // neither end is plane-plane, the smaller position wins.
            for (int i = 0; i < endClusters.Count; i++)
            {
                GeoPoint pi = clusters[endClusters[i]].Point;
                GeoPoint psi = clusters[startClusterIndex].Point;
                if (CompareGeoPointForIxviToDeterministic(pi, psi) < 0)
                {
                    IxviToChainEndpoint ep = clusters[startClusterIndex].Endpoints[0];
                    if (!(ep.Edge.PrimaryFace?.Surface is PlaneSurface && ep.Edge.SecondaryFace?.Surface is PlaneSurface))
                    {
                        startClusterIndex = endClusters[i];
                    }
                }
            }
        }

        int firstClusterIndex = startClusterIndex;
        HashSet<Edge> remaining = new HashSet<Edge>(edges);
        List<ICurve> curves = new List<ICurve>();

        while (remaining.Count > 0)
        {
            IxviToChainEndpoint nextEndpoint = null;
            double nextDot = double.NegativeInfinity;
            // Among unused edges at the current cluster, the one whose oriented curve continues
            // most smoothly is taken. On the first step every candidate scores 1.0, and in a
            // closed loop only the forced first edge is allowed.
            for (int i = 0; i < clusters[startClusterIndex].Endpoints.Count; i++)
            {
                IxviToChainEndpoint ep = clusters[startClusterIndex].Endpoints[i];
                if (!remaining.Contains(ep.Edge)) continue;
                if (firstEdge != null && !ReferenceEquals(ep.Edge, firstEdge)) continue;
                ICurve candidate = ep.Edge.Curve3D.Clone();
                // An endpoint that is a curve's end point means the edge is walked backwards, so
                // the candidate is reversed before its start direction is measured.
                if (!ep.IsStart) candidate.Reverse();
                double dot = 1.0;
                if (curves.Count > 0)
                {
                    GeoVector pd = curves[curves.Count - 1].EndDirection;
                    GeoVector nd = candidate.StartDirection;
                    // A candidate with a zero tangent cannot be judged and is skipped.
                    if (pd.IsNullVector() || nd.IsNullVector()) continue;
                    pd.Norm();
                    nd.Norm();
                    dot = pd * nd;
                }
                if (dot > nextDot)
                {
                    nextDot = dot;
                    nextEndpoint = ep;
                }
            }
            firstEdge = null;
            if (nextEndpoint == null)
            {
                TraceGeometryChain("reject no connected edge cluster=" + startClusterIndex.ToString(System.Globalization.CultureInfo.InvariantCulture) + " unused=" + remaining.Count.ToString(System.Globalization.CultureInfo.InvariantCulture));
                return false;
            }
            // Joints here accept a dot down to 0.95, a kink of about 18 degrees, which is looser
            // than the vertex-based walk.
            if (curves.Count > 0 && nextDot < 0.95)
            {
                TraceGeometryChain("reject tangent dot=" + nextDot.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) + " edge=" + nextEndpoint.Edge.Curve3D.GetType().Name);
                return false;
            }

            IxviToChainEndpoint[] endpoints = edgeEndpoints[nextEndpoint.Edge];
            // The edge's other endpoint gives the cluster where the next step starts.
            IxviToChainEndpoint other = ReferenceEquals(endpoints[0], nextEndpoint) ? endpoints[1] : endpoints[0];
            int endClusterIndex = other.ClusterIndex;
            ICurve curve = nextEndpoint.Edge.Curve3D.Clone();
            if (!nextEndpoint.IsStart) curve.Reverse();
            // Ends are snapped to the cluster points so that adjacent curves share identical
            // points for Path.Set.
            try { curve.StartPoint = clusters[startClusterIndex].Point; } catch { }
            try { curve.EndPoint = clusters[endClusterIndex].Point; } catch { }

            orderedEdges.Add(nextEndpoint.Edge);
            curves.Add(curve);
            remaining.Remove(nextEndpoint.Edge);
            startClusterIndex = endClusterIndex;
        }

        if (closed)
        {
            // A closed walk must return to its first cluster with at least two curves, and the
            // closing joint must also reach 0.95.
            if (startClusterIndex != firstClusterIndex || curves.Count < 2) return false;
            GeoVector last = curves[curves.Count - 1].EndDirection;
            GeoVector firstDir = curves[0].StartDirection;
            if (last.IsNullVector() || firstDir.IsNullVector()) return false;
            last.Norm();
            firstDir.Norm();
            double closedDot = last * firstDir;
            if (closedDot < 0.95)
            {
                TraceGeometryChain("reject closed tangent dot=" + closedDot.ToString("G17", System.Globalization.CultureInfo.InvariantCulture));
                return false;
            }
        }

        Path result = Path.Construct();
        if (!result.Set(curves.ToArray()))
        {
            TraceGeometryChain("reject path set failed curves=" + curves.Count.ToString(System.Globalization.CultureInfo.InvariantCulture));
            return false;
        }
        if (closed && !result.IsClosed)
        {
            TraceGeometryChain("reject closed path not closed");
            return false;
        }
        path = result;
        TraceGeometryChain("ok edges=" + orderedEdges.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) + " closed=" + closed.ToString() + " tolerance=" + tolerance.ToString("G17", System.Globalization.CultureInfo.InvariantCulture));
        return true;
    }

    /// <summary>
    /// Compares x, then y, then z. Coordinates within Precision.eps*1000 of each other count as
    /// equal and pass the decision to the next axis. Example: (0,2,0) against (0,1,9) ties on x and
    /// returns 1 on y. If all three are within tolerance, the result is 0.
    /// </summary>
    private static int CompareGeoPointForIxviToDeterministic(GeoPoint a, GeoPoint b)
    {
        double tol = Precision.eps * 1000.0;
        if (a.x < b.x - tol) return -1;
        if (a.x > b.x + tol) return 1;
        if (a.y < b.y - tol) return -1;
        if (a.y > b.y + tol) return 1;
        if (a.z < b.z - tol) return -1;
        if (a.z > b.z + tol) return 1;
        return 0;
    }

    /// <summary>
    /// Builds a path running from the source's end to its start: curves are taken last to first,
    /// and each clone is reversed. A null curve or clone yields false.
    /// </summary>
    private static bool TryMakeReversedPathForIxviTo(Path source, out Path reversed)
    {
        reversed = null;
        if (source == null) return false;
        ICurve[] curves = source.Curves;
        if (curves == null || curves.Length == 0) return false;
        List<ICurve> clones = new List<ICurve>();
        for (int i = curves.Length - 1; i >= 0; i--)
        {
            ICurve c = curves[i];
            if (c == null) return false;
            ICurve clone = c.Clone();
            if (clone == null) return false;
            clone.Reverse();
            clones.Add(clone);
        }
        Path result = Path.Construct();
        if (!result.Set(clones.ToArray())) return false;
        reversed = result;
        return true;
    }

    /// <summary>
    /// Chains unordered curves into a closed Path by matching endpoints and reversing curves where
    /// needed. At least three non-null curves are required, and the last end must meet the first
    /// start.
    /// </summary>
    private static bool TryMakeClosedPathFromCurvesForIxviTo(List<ICurve> sourceCurves, double precision, out Path path)
    {
        path = null;
        if (sourceCurves == null || sourceCurves.Count < 3) return false;
        // The matching distance is never below Precision.eps*1000, even for a smaller precision
        // argument.
        double tol = Math.Max(precision, Precision.eps * 1000.0);

        bool SamePoint(GeoPoint a, GeoPoint b)
        {
            try
            {
                GeoVector diff = a - b;
                return diff.Length <= tol;
            }
            catch { return false; }
        }

        List<ICurve> pending = new List<ICurve>();
        for (int i = 0; i < sourceCurves.Count; i++)
        {
            // Null entries are dropped, and the count of three is checked again afterwards.
            ICurve clone = sourceCurves[i]?.Clone();
            if (clone != null) pending.Add(clone);
        }
        if (pending.Count < 3) return false;

        List<ICurve> ordered = new List<ICurve>();
        // The first curve keeps its direction and fixes the orientation of the loop.
        ordered.Add(pending[0]);
        pending.RemoveAt(0);
        while (pending.Count > 0)
        {
            GeoPoint currentEnd = ordered[ordered.Count - 1].EndPoint;
            int found = -1;
            bool reverse = false;
            // The first pending curve that touches the current end wins. A start match is
            // preferred over an end match; an end match means the curve must be reversed.
            for (int i = 0; i < pending.Count; i++)
            {
                ICurve c = pending[i];
                if (SamePoint(currentEnd, c.StartPoint)) { found = i; reverse = false; break; }
                if (SamePoint(currentEnd, c.EndPoint)) { found = i; reverse = true; break; }
            }
            if (found < 0) return false;
            ICurve next = pending[found];
            pending.RemoveAt(found);
            if (reverse) next.Reverse();
            ordered.Add(next);
        }
        // Closure is checked with the same tolerance before Path.Set and IsClosed are checked
        // again.
        if (!SamePoint(ordered[ordered.Count - 1].EndPoint, ordered[0].StartPoint)) return false;
        Path result = Path.Construct();
        if (!result.Set(ordered.ToArray())) return false;
        if (!result.IsClosed) return false;
        path = result;
        return true;
    }
    #region Sweep-frame helpers

    /// <summary>
    /// Builds the pocket fillet wedge by sweeping a closed planar profile, made of two lines
    /// and a circular arc around the corner, along the supplied path.
    /// </summary>
    private static Shell MakePocketFilletAddWedgeShellAlongPath(
        Path path,
        GeoVector primaryVoidDirection,
        GeoVector secondaryVoidDirection,
        double radius)
    {
        // The path must have at least two curves; the profile is built at its start point.
        if (path == null || path.CurveCount < 2) return null;
        try
        {
            GeoPoint p0 = path.StartPoint;
            if (primaryVoidDirection.IsNullVector() || secondaryVoidDirection.IsNullVector()) return null;
            primaryVoidDirection.Norm();
            secondaryVoidDirection.Norm();
            if (!TryGetPocketFilletDimensions(primaryVoidDirection, secondaryVoidDirection, radius, out double inset, out double corner))
                return null;

            // The tangent points lie inset along each void direction from the path start. The arc
            // center lies corner times the sum of the directions, matching the wedge-by-difference
            // method.
            GeoPoint primaryPoint = p0 + inset * primaryVoidDirection;
            GeoPoint secondaryPoint = p0 + inset * secondaryVoidDirection;
            GeoPoint arcCenter = p0 + corner * (primaryVoidDirection + secondaryVoidDirection);
            GeoVector a = primaryPoint - arcCenter;
            GeoVector b = secondaryPoint - arcCenter;
            if (a.IsNullVector() || b.IsNullVector()) return null;
            // The two radius vectors must span a plane; parallel vectors are rejected.
            GeoVector normal = a ^ b;
            if (normal.IsNullVector()) return null;
            normal.Norm();
            // planeDir lies in the arc plane at right angles to a, on the side of b, so an arc
            // starting along a runs toward the second tangent point.
            GeoVector planeDir = normal ^ a;
            if (planeDir.IsNullVector()) return null;
            planeDir.Norm();

            // The dot is clamped to [-1, 1] so rounding cannot make Acos return NaN. The angle
            // must be strictly between 0 and pi for a usable arc.
            double angle = Math.Acos(Math.Max(-1.0, Math.Min(1.0, a.Normalized * b.Normalized)));
            if (angle <= Precision.eps || angle >= Math.PI) return null;

            Plane arcPlane = new Plane(arcCenter, a, planeDir);
            Ellipse roundDome = Ellipse.Construct();
            roundDome.SetArcPlaneCenterRadiusAngles(arcPlane, arcCenter, radius, 0.0, angle);

            // Close the two-dimensional profile through a point slightly outside the corner.
            double gap = Math.Max(radius * 0.01, Precision.eps * 1000.0);
            // The profile closes behind the corner. Example: radius 2 gives a gap of 0.02 back
            // along both void directions; a tiny radius falls back to Precision.eps*1000.
            GeoPoint outside = p0 - gap * primaryVoidDirection - gap * secondaryVoidDirection;
            ICurve[] profile = new ICurve[]
            {
                Line.TwoPoints(outside, primaryPoint),
                roundDome,
                Line.TwoPoints(secondaryPoint, outside)
            };

            // The profile plane is spanned by the two void directions at the path start. Each 3D
            // curve is projected into it, and any projection failure aborts.
            PlaneSurface profileSurface = new PlaneSurface(new Plane(p0, primaryVoidDirection, secondaryVoidDirection));
            ICurve2D[] profile2D = new ICurve2D[profile.Length];
            for (int j = 0; j < profile.Length; j++)
            {
                profile2D[j] = profileSurface.GetProjectedCurve(profile[j], 0.0);
                if (profile2D[j] == null) return null;
            }
            // The border is assembled from the unordered 2D pieces, and the face is built on the
            // profile plane.
            Border profileBorder = Border.FromUnorientedList(profile2D, true);
            Face profileFace = Face.MakeFace(profileSurface, new SimpleShape(profileBorder));
            if (profileFace == null) return null;

            // The sweep must give a solid with exactly one shell. That shell's vertices are
            // recalculated and its orientation made outward, ignoring failures.
            Solid solid = Make3D.MakePipe(profileFace, path, null) as Solid;
            if (solid == null || solid.Shells == null || solid.Shells.Length != 1) return null;
            Shell sweep = solid.Shells[0];
            try { sweep.RecalcVertices(); } catch { }
            try { sweep.AssertOutwardOrientation(); } catch { }
            return sweep;
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// Movement from the start to the end of a segment: a translation for same-direction
    /// segments, otherwise a fit between the segment's own start and end frames.
    /// </summary>
    private static bool TryGetPocketFilletSegmentMovement(ICurve alongPart, out ModOp movement)
    {
        // The frame is tangent, normal and normal cross tangent, fitted from the start point to
        // the end point. When the end tangents are parallel or opposite, for example on a
        // semicircle, a cross b is null. A planar curve then uses its plane normal, and a
        // nonplanar one fails.
        movement = ModOp.Identity;
        if (alongPart == null) return false;
        GeoVector a = alongPart.StartDirection;
        GeoVector b = alongPart.EndDirection;
        if (a.IsNullVector() || b.IsNullVector()) return false;
        a.Norm();
        b.Norm();
        if (Precision.SameNotOppositeDirection(a, b))
        {
            movement = ModOp.Translate(alongPart.EndPoint - alongPart.StartPoint);
            return true;
        }
        GeoVector n = a ^ b;
        if (Precision.IsNullVector(n) && alongPart.GetPlanarState() == PlanarState.Planar) n = alongPart.GetPlane().Normal;
        if (n.IsNullVector()) return false;
        n.Norm();
        movement = ModOp.Fit(
            alongPart.StartPoint,
            new[] { a, n, n ^ a },
            alongPart.EndPoint,
            new[] { b, n, n ^ b });
        return true;
    }

    /// <summary>
    /// Returns the same frame normal as the movement method: a cross b from the end tangents, or
    /// the plane normal of a planar curve when these are parallel.
    /// </summary>
    private static bool TryGetPocketFilletSegmentFrameNormal(ICurve alongPart, out GeoVector normal)
    {
        normal = GeoVector.NullVector;
        if (alongPart == null) return false;
        GeoVector a = alongPart.StartDirection;
        GeoVector b = alongPart.EndDirection;
        if (a.IsNullVector() || b.IsNullVector()) return false;
        a.Norm();
        b.Norm();
        normal = a ^ b;
        if (normal.IsNullVector() && alongPart.GetPlanarState() == PlanarState.Planar) normal = alongPart.GetPlane().Normal;
        if (normal.IsNullVector()) return false;
        normal.Norm();
        return true;
    }

    /// <summary>
    /// Like the start-to-end movement, but targets the point and direction at the given parameter.
    /// The normal still comes from the whole segment's start and end tangents, so every sampled
    /// frame shares one normal.
    /// </summary>
    private static bool TryGetPocketFilletSegmentMovementAt(ICurve alongPart, double position, out ModOp movement)
    {
        movement = ModOp.Identity;
        if (alongPart == null) return false;
        GeoVector a = alongPart.StartDirection;
        GeoVector b = alongPart.DirectionAt(position);
        if (a.IsNullVector() || b.IsNullVector()) return false;
        a.Norm();
        b.Norm();
        GeoPoint p = alongPart.PointAt(position);
        if (Precision.SameNotOppositeDirection(a, b))
        {
            movement = ModOp.Translate(p - alongPart.StartPoint);
            return true;
        }
        if (!TryGetPocketFilletSegmentFrameNormal(alongPart, out GeoVector n)) return false;
        movement = ModOp.Fit(alongPart.StartPoint, new[] { a, n, n ^ a }, p, new[] { b, n, n ^ b });
        return true;
    }

    /// <summary>
    /// Lines need only their two ends. Otherwise step = max(1.5*radius, length/14) and count =
    /// ceil(length/step)+1, clamped to 4..24. Example: length 10, radius 1 gives step 1.5 and 7+1 =
    /// 8 samples. A segment of zero length, or one whose length throws, gives 0.
    /// </summary>
    private static int PocketFilletSweepSampleCount(ICurve alongPart, double radius)
    {
        if (alongPart == null) return 0;
        if (alongPart is Line) return 2;
        double length = 0.0;
        try { length = alongPart.Length; } catch { }
        if (length <= Precision.eps) return 0;
        double step = Math.Max(radius * 1.5, length / 14.0);
        int count = (int)Math.Ceiling(length / step) + 1;
        return Math.Max(4, Math.Min(count, 24));
    }

    /// <summary>
    /// Returns a line when every interior point lies within Precision.eps*1000 of the chord.
    /// Otherwise it tries an interpolating B-spline of degree up to 3 and falls back to a polyline.
    /// Coincident first and last points return null.
    /// </summary>
    private static ICurve MakePocketFilletSampledCurveForIxviTo(GeoPoint[] points)
    {
        if (points == null || points.Length < 2) return null;

        Line exact = Line.Construct();
        exact.SetTwoPoints(points[0], points[points.Length - 1]);
        GeoVector end = points[points.Length - 1] - points[0];
        double length2 = end * end;
        if (length2 <= Precision.eps * Precision.eps) return null;
        double maxCollinearError = 0.0;
        for (int i = 1; i < points.Length - 1; i++)
        {
            try
            {
                GeoVector d = points[i] - points[0];
                // Projects the point onto the chord: the parameter is the dot product over the
                // squared chord length, and the distance to the projection is the collinear error.
                double parameter = (d * end) / length2;
                GeoPoint projected = points[0] + parameter * end;
                maxCollinearError = Math.Max(maxCollinearError, projected | points[i]);
            }
            catch { maxCollinearError = double.MaxValue; break; }
        }
        if (maxCollinearError <= Precision.eps * 1000.0) return exact;
        BSpline interpolated = BSpline.Construct();
        int degree = Math.Min(3, points.Length - 1);
        if (interpolated.ThroughPoints(points, degree, false, null)) return interpolated;
        Polyline fallback = Polyline.Construct();
        fallback.SetPoints(points, false);
        return fallback;
    }

    #endregion
}
