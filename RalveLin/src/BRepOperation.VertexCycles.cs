/*
 * Finds closed, oriented edge cycles on a face from a loose set of edges, and uses such loops to
 * build or re-home faces during a boolean operation. Cycles come from a depth-first backtracking
 * search, either over the edges' own vertices or over a point graph whose nodes merge vertex
 * positions within a tolerance. Each search grows one shared IxviToOrientedEdgeCycle, whose Edges
 * list is the path and whose ReverseOnFace set flags edges walked against their curve on the face,
 * and undoes it on backtrack. A found cycle can be turned to positive signed area in parameter
 * space with IxviToTryOrientCyclePositive, and its flags are then written to the edges by
 * IxviToApplyCycleOrientation. Other helpers move or clone edges onto a new face, build and check
 * cap faces from loops, decide whether a difference tool keeps its outer region, and collect
 * vertices.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;
using System.Linq;
using Wintellect.PowerCollections;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Orients an edge by geometry: the 2D curve's start and end are mapped onto the face's
        /// surface and compared with fromVertex. The start is checked first, so when both ends
        /// match fromVertex the edge counts as not reversed. Returns false when the curve can't be
        /// obtained, evaluation throws, or neither end matches.
        /// </summary>
        private static bool IxviToTryOrientEdgeFromFaceCurve(Edge edge, Face face, Vertex fromVertex, double precision, out bool reverseOnFace, out Vertex toVertex)
        {
            // Set before any return, so every failure leaves reverseOnFace false and toVertex
            // null.
            reverseOnFace = false;
            toVertex = null;

            if (edge == null || face == null || face.Surface == null || fromVertex == null)
            {
                return false;
            }

            ICurve2D curve = null;
            // An exception from Curve2D is swallowed and handled like a missing curve.
            try
            {
                curve = edge.Curve2D(face);
            }
            catch
            {
            }

            if (curve == null)
            {
                return false;
            }

            try
            {
                // Both ends are evaluated up front, so a failing PointAt on either end makes the
                // whole check fail through the catch below.
                GeoPoint curveStart = face.Surface.PointAt(curve.StartPoint);
                GeoPoint curveEnd = face.Surface.PointAt(curve.EndPoint);

                if (IxviToSameVertexAndPoint(fromVertex, curveStart, precision))
                {
                    reverseOnFace = false;
                    // The far vertex is looked up among the edge's own vertices at the curve's end
                    // point.
                    toVertex = IxviToFindEdgeVertexAtPoint(edge, curveEnd, precision);
                    // If the start matched but no vertex lies at the curve end, this returns false
                    // without trying the end-match branch.
                    return toVertex != null;
                }

                if (IxviToSameVertexAndPoint(fromVertex, curveEnd, precision))
                {
                    reverseOnFace = true;
                    toVertex = IxviToFindEdgeVertexAtPoint(edge, curveStart, precision);
                    return toVertex != null;
                }
            }
            catch
            {
            }

            // Reached on an exception or when fromVertex matches neither curve end.
            return false;
        }

        /// <summary>
        /// Orients an edge by topology first: the edge's start and end vertices on this face are
        /// compared with fromVertex, start before end. It falls back to the curve-based check when
        /// either vertex is missing or neither one matches.
        /// </summary>
        private static bool IxviToTryOrientEdgeFromVertex(Edge edge, Face face, Vertex fromVertex, double precision, out bool reverseOnFace, out Vertex toVertex)
        {
            reverseOnFace = false;
            toVertex = null;

            if (edge == null || face == null || fromVertex == null)
            {
                return false;
            }

            Vertex edgeStart = edge.StartVertex(face);
            Vertex edgeEnd = edge.EndVertex(face);

            if (edgeStart == null || edgeEnd == null)
            {
                return IxviToTryOrientEdgeFromFaceCurve(edge, face, fromVertex, precision, out reverseOnFace, out toVertex);
            }

            // A match at the start means the edge is walked as stored and leads to its end vertex.
            if (IxviToSameVertexOnFace(edgeStart, fromVertex, face, precision))
            {
                reverseOnFace = false;
                toVertex = edgeEnd;
                return true;
            }

            // A match at the end means the walk runs against the edge on this face, so
            // reverseOnFace is true and the walk continues from the start vertex.
            if (IxviToSameVertexOnFace(edgeEnd, fromVertex, face, precision))
            {
                reverseOnFace = true;
                toVertex = edgeStart;
                return true;
            }

            return IxviToTryOrientEdgeFromFaceCurve(edge, face, fromVertex, precision, out reverseOnFace, out toVertex);
        }

        /// <summary>
        /// Extends the path in cycle from currentVertex, depth first, until it returns to
        /// startVertex. remaining and cycle are changed in place; on false they are back to their
        /// state on entry, and on true they hold the closing path, with its edges removed from
        /// remaining.
        /// </summary>
        private static bool IxviToSearchSimpleVertexCycle(
            Face face,
            Vertex startVertex,
            Vertex currentVertex,
            HashSet<Edge> remaining,
            IxviToOrientedEdgeCycle cycle,
            double precision)
        {
            // The count must exceed one, so the lone seed edge never closes the cycle by itself
            // even when its two ends coincide.
            if (cycle.Edges.Count > 1 && IxviToSameVertexOnFace(currentVertex, startVertex, face, precision))
            {
                return true;
            }

            // Nothing is left to extend a path that is still open.
            if (remaining.Count == 0)
            {
                return false;
            }

            // Candidates are gathered before any change to remaining, because changing a HashSet
            // while enumerating it with foreach throws.
            List<Tuple<Edge, bool, Vertex>> candidates = new List<Tuple<Edge, bool, Vertex>>();

            foreach (Edge edge in remaining)
            {
                bool reverseOnFace;
                Vertex toVertex;

                if (IxviToTryOrientEdgeFromVertex(edge, face, currentVertex, precision, out reverseOnFace, out toVertex))
                {
                    candidates.Add(Tuple.Create(edge, reverseOnFace, toVertex));
                }
            }

            // Candidates are tried in ascending hash-code order of their edge, so which cycle is
            // found first depends on that order and not on HashSet enumeration order.
            candidates.Sort(delegate(Tuple<Edge, bool, Vertex> left, Tuple<Edge, bool, Vertex> right)
            {
                return left.Item1.GetHashCode().CompareTo(right.Item1.GetHashCode());
            });

            for (int i = 0; i < candidates.Count; i++)
            {
                Edge edge = candidates[i].Item1;
                bool reverseOnFace = candidates[i].Item2;
                Vertex toVertex = candidates[i].Item3;

                // The edge is taken out of remaining before recursing, so one path can never use
                // the same edge twice.
                remaining.Remove(edge);
                cycle.Edges.Add(edge);

                if (reverseOnFace)
                {
                    cycle.ReverseOnFace.Add(edge);
                }

                // The recursion depth is at most the number of edges, which
                // IxviToTryBuildSimpleVertexCycles limits to 256.
                bool found = IxviToSearchSimpleVertexCycle(face, startVertex, toVertex, remaining, cycle, precision);

                if (found)
                {
                    return true;
                }

                // The undo runs in reverse: the flag, then the edge, which is still the last entry
                // in Edges, then its return to remaining.
                if (reverseOnFace)
                {
                    cycle.ReverseOnFace.Remove(edge);
                }

                cycle.Edges.RemoveAt(cycle.Edges.Count - 1);
                remaining.Add(edge);
            }

            // Every candidate from this vertex was tried and undone.
            return false;
        }

        /// <summary>
        /// Seeds a cycle with startEdge in one direction and searches for a closing path. With
        /// reverseStart the walk begins at the edge's end vertex on the face and continues from its
        /// start vertex. The search works on a copy of sourceEdges, so the caller's set is not
        /// changed, and cycle is set only on success.
        /// </summary>
        private static bool IxviToTryBuildSimpleVertexCycle(
            Face face,
            Edge startEdge,
            bool reverseStart,
            HashSet<Edge> sourceEdges,
            double precision,
            out IxviToOrientedEdgeCycle cycle)
        {
            cycle = null;

            // startEdge must belong to sourceEdges; otherwise the copy below would not stand for
            // the edges still unused.
            if (face == null || startEdge == null || sourceEdges == null || !sourceEdges.Contains(startEdge))
            {
                return false;
            }

            Vertex startVertex = reverseStart ? startEdge.EndVertex(face) : startEdge.StartVertex(face);
            Vertex currentVertex = reverseStart ? startEdge.StartVertex(face) : startEdge.EndVertex(face);

            if (startVertex == null || currentVertex == null)
            {
                return false;
            }

            // Works on a copy, so a failed search leaves the caller's set untouched, whatever
            // state the recursion leaves this copy in.
            HashSet<Edge> remaining = new HashSet<Edge>(sourceEdges);
            remaining.Remove(startEdge);

            IxviToOrientedEdgeCycle orientedCycle = new IxviToOrientedEdgeCycle();
            orientedCycle.Edges.Add(startEdge);

            if (reverseStart)
            {
                // The seed's direction is recorded exactly as a searched edge's would be, so the
                // orientation code handles every edge in the cycle the same way.
                orientedCycle.ReverseOnFace.Add(startEdge);
            }

            if (!IxviToSearchSimpleVertexCycle(face, startVertex, currentVertex, remaining, orientedCycle, precision))
            {
                return false;
            }

            cycle = orientedCycle;
            return true;
        }

        /// <summary>
        /// Splits edgesToUse into disjoint closed cycles, greedily. Each round tries every
        /// remaining edge in ascending hash order, forward and then reversed, takes the first cycle
        /// found and removes its edges. A chosen cycle is never revisited. A round that finds
        /// nothing returns false, unless allowOpenRemainder is set and at least one cycle exists;
        /// then the leftover edges are simply left out.
        /// </summary>
        private static bool IxviToTryBuildSimpleVertexCycles(
            Set<Edge> edgesToUse,
            Face face,
            double precision,
            out List<IxviToOrientedEdgeCycle> cycles,
            bool allowOpenRemainder = false)
        {
            // cycles is never null, and on a false return it can still hold the cycles found
            // before the failing round.
            cycles = new List<IxviToOrientedEdgeCycle>();

            if (edgesToUse == null || edgesToUse.Count == 0 || face == null)
            {
                return false;
            }

            // More than 256 edges are refused before any search, which bounds the exhaustive
            // search and its recursion depth.
            if (edgesToUse.Count > 256)
            {
                return false;
            }

            HashSet<Edge> remaining = new HashSet<Edge>(edgesToUse);

            while (remaining.Count > 0)
            {
                bool found = false;
                // A snapshot array lets remaining be changed inside the loop.
                Edge[] starts = remaining.ToArray();

                Array.Sort(starts, delegate(Edge left, Edge right)
                {
                    return left.GetHashCode().CompareTo(right.GetHashCode());
                });

                for (int index = 0; index < starts.Length && !found; index++)
                {
                    // Direction 0 walks the start edge as stored; direction 1 walks it reversed.
                    for (int direction = 0; direction < 2 && !found; direction++)
                    {
                        IxviToOrientedEdgeCycle cycle;

                        // The helper copies remaining, so a failed attempt leaves it as it was.
                        if (IxviToTryBuildSimpleVertexCycle(face, starts[index], direction != 0, remaining, precision, out cycle))
                        {
                            foreach (Edge edge in cycle.Edges)
                            {
                                remaining.Remove(edge);
                            }

                            cycles.Add(cycle);
                            found = true;
                        }
                    }
                }

                if (!found)
                {
                    // With allowOpenRemainder, the cycles found so far are returned as success and
                    // the unclosed edges are dropped.
                    if (allowOpenRemainder && cycles.Count > 0)
                    {
                        return true;
                    }

                    return false;
                }
            }

            // The loop ends only once every edge has been used, and the input was non-empty, so
            // cycles holds at least one cycle here.
            return cycles.Count > 0;
        }

        /// <summary>
        /// Two points count as equal when the | operator on GeoPoint, used here as their distance,
        /// is at most precision; an exception counts as not equal.
        /// </summary>
        private static bool IxviToSamePoint(GeoPoint first, GeoPoint second, double precision)
        {
            try
            {
                return (first | second) <= precision;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Decides whether walking the edge from fromPoint to toPoint runs along its 2D curve on
        /// the face (false) or against it (true). Both curve ends must match, in one pairing or the
        /// other; the vertex check below is the fallback. Example: the curve maps from A to B;
        /// from=B and to=A match the second pairing, so reverseOnFace is true.
        /// </summary>
        private static bool IxviToTryGetFaceCurveReverseForPoints(
            Edge edge,
            Face face,
            GeoPoint fromPoint,
            GeoPoint toPoint,
            double precision,
            out bool reverseOnFace)
        {
            reverseOnFace = false;

            if (edge == null || face == null || face.Surface == null)
            {
                return false;
            }

            try
            {
                ICurve2D curve = edge.Curve2D(face);

                if (curve != null)
                {
                    GeoPoint curveStart = face.Surface.PointAt(curve.StartPoint);
                    GeoPoint curveEnd = face.Surface.PointAt(curve.EndPoint);

                    // The forward pairing is tested first, so if fromPoint and toPoint coincide
                    // within precision the result is not reversed.
                    if (IxviToSamePoint(curveStart, fromPoint, precision) && IxviToSamePoint(curveEnd, toPoint, precision))
                    {
                        reverseOnFace = false;
                        return true;
                    }

                    if (IxviToSamePoint(curveStart, toPoint, precision) && IxviToSamePoint(curveEnd, fromPoint, precision))
                    {
                        reverseOnFace = true;
                        return true;
                    }
                }
            }
            catch
            {
            }

            // Runs when the curve is missing, evaluation threw, or neither pairing matched.
            try
            {
                Vertex edgeStart = edge.StartVertex(face);
                Vertex edgeEnd = edge.EndVertex(face);

                if (edgeStart != null && edgeEnd != null)
                {
                    if (IxviToSameVertexAndPoint(edgeStart, fromPoint, precision) && IxviToSameVertexAndPoint(edgeEnd, toPoint, precision))
                    {
                        reverseOnFace = false;
                        return true;
                    }

                    if (IxviToSameVertexAndPoint(edgeStart, toPoint, precision) && IxviToSameVertexAndPoint(edgeEnd, fromPoint, precision))
                    {
                        reverseOnFace = true;
                        return true;
                    }
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Same backtracking as the vertex search, but over integer node ids from the point graph.
        /// Each graph edge can be walked from either node, using the reverse flag computed for that
        /// direction. Edges are tried in graphEdges order with no sorting. remaining and cycle are
        /// restored on failure, as in IxviToSearchSimpleVertexCycle.
        /// </summary>
        private static bool IxviToSearchPointGraphCycle(int startNode, int currentNode, List<IxviToPointGraphEdge> graphEdges, HashSet<Edge> remaining, IxviToOrientedEdgeCycle cycle)
        {
            // Two or more edges are needed to close, so the seed edge alone never counts as a
            // cycle.
            if (cycle.Edges.Count >= 2 && currentNode == startNode)
            {
                return true;
            }

            if (remaining.Count == 0)
            {
                return false;
            }

            for (int index = 0; index < graphEdges.Count; index++)
            {
                IxviToPointGraphEdge graphEdge = graphEdges[index];

                // Edges already on the path, or used by an earlier cycle, are skipped.
                if (graphEdge == null || !remaining.Contains(graphEdge.Edge))
                {
                    continue;
                }

                bool usable = false;
                bool reverse = false;
                int nextNode = -1;

                // Node1 is tested first; building the graph rejects edges with Node1 equal to
                // Node2, so only one branch can match.
                if (graphEdge.Node1 == currentNode)
                {
                    usable = true;
                    reverse = graphEdge.ReverseNode1ToNode2;
                    nextNode = graphEdge.Node2;
                }
                else if (graphEdge.Node2 == currentNode)
                {
                    usable = true;
                    reverse = graphEdge.ReverseNode2ToNode1;
                    nextNode = graphEdge.Node1;
                }

                if (!usable || nextNode < 0)
                {
                    continue;
                }

                // Removed before recursing, so the edge can't be used again on the same path.
                remaining.Remove(graphEdge.Edge);
                cycle.Edges.Add(graphEdge.Edge);

                if (reverse)
                {
                    cycle.ReverseOnFace.Add(graphEdge.Edge);
                }

                if (IxviToSearchPointGraphCycle(startNode, nextNode, graphEdges, remaining, cycle))
                {
                    return true;
                }

                if (reverse)
                {
                    cycle.ReverseOnFace.Remove(graphEdge.Edge);
                }

                // The edge just added is still the last entry, so removing the last entry undoes
                // it.
                cycle.Edges.RemoveAt(cycle.Edges.Count - 1);
                remaining.Add(graphEdge.Edge);
            }

            return false;
        }

        /// <summary>
        /// Builds cycles from positions rather than Vertex identity. Each edge's two vertex
        /// positions are merged into nodes within precision, so edges that end at distinct but
        /// coincident vertices still join. Every edge must have both vertices, map to two different
        /// nodes and be orientable both ways; one failure fails the whole call. Cycles are then
        /// taken greedily, as in IxviToTryBuildSimpleVertexCycles, but with no edge-count limit.
        /// </summary>
        private static bool IxviToTryBuildPointGraphCycles(
            Set<Edge> edgesToUse,
            Face face,
            double precision,
            out List<IxviToOrientedEdgeCycle> cycles,
            bool allowOpenRemainder = false)
        {
            cycles = new List<IxviToOrientedEdgeCycle>();

            if (IxviToTraceBRepOperationEnabled)
            {
                IxviToTraceBRepOperation("PointGraph enter face=" + IxviToDescribeBRepFace(face) + " edges=" + (edgesToUse == null ? "<null>" : edgesToUse.Count.ToString()) + " precision=" + precision.ToString("G9"));
            }

            if (edgesToUse == null || edgesToUse.Count == 0 || face == null)
            {
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("PointGraph failed: invalid input");
                }

                return false;
            }

            // GetNode scans the nodes linearly and returns the first one within precision, else
            // appends a new node. Only stored node positions are compared. Example with precision
            // 0.1 on one axis: a node at 0, then 0.08 joins node 0, then 0.15 becomes a new node
            // even though it is within 0.07 of the point at 0.08.
            List<GeoPoint> nodes = new List<GeoPoint>();
            int GetNode(GeoPoint point)
            {
                for (int index = 0; index < nodes.Count; index++)
                {
                    if (IxviToSamePoint(nodes[index], point, precision))
                    {
                        return index;
                    }
                }

                nodes.Add(point);
                return nodes.Count - 1;
            }

            List<IxviToPointGraphEdge> graphEdges = new List<IxviToPointGraphEdge>();

            foreach (Edge edge in edgesToUse)
            {
                // The search needs both end positions, so one edge without them fails the whole
                // call.
                if (edge == null || edge.Vertex1 == null || edge.Vertex2 == null)
                {
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("PointGraph failed: missing edge vertex face=" + IxviToDescribeBRepFace(face));
                    }

                    return false;
                }

                GeoPoint point1 = edge.Vertex1.Position;
                GeoPoint point2 = edge.Vertex2.Position;
                int node1 = GetNode(point1);
                int node2 = GetNode(point2);

                // An edge whose ends fall in the same node would be a loop on a single node, and
                // it fails the whole call.
                if (node1 == node2)
                {
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("PointGraph failed: collapsed edge " + IxviToDescribeBRepEdge(edge, face));
                    }

                    return false;
                }

                bool reverse1To2;
                bool reverse2To1;

                // Orientation is worked out for both walking directions up front, so the search
                // only reads stored flags.
                if (!IxviToTryGetFaceCurveReverseForPoints(edge, face, point1, point2, precision, out reverse1To2))
                {
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("PointGraph failed: cannot orient 1->2 " + IxviToDescribeBRepEdge(edge, face));
                    }

                    return false;
                }

                if (!IxviToTryGetFaceCurveReverseForPoints(edge, face, point2, point1, precision, out reverse2To1))
                {
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("PointGraph failed: cannot orient 2->1 " + IxviToDescribeBRepEdge(edge, face));
                    }

                    return false;
                }

                graphEdges.Add(new IxviToPointGraphEdge
                {
                    Edge = edge,
                    Node1 = node1,
                    Node2 = node2,
                    ReverseNode1ToNode2 = reverse1To2,
                    ReverseNode2ToNode1 = reverse2To1
                });
            }

            if (IxviToTraceBRepOperationEnabled)
            {
                IxviToTraceBRepOperation("PointGraph built face=" + IxviToDescribeBRepFace(face) + " nodes=" + nodes.Count.ToString() + " graphEdges=" + graphEdges.Count.ToString());
            }

            // remaining starts with exactly the graph's edges, because every input edge was added
            // to graphEdges or the method already returned.
            HashSet<Edge> remaining = new HashSet<Edge>(edgesToUse);

            while (remaining.Count > 0)
            {
                bool found = false;

                // Each round scans graphEdges from the start, in the order of edgesToUse, and
                // takes the first edge that opens a cycle in either direction.
                foreach (IxviToPointGraphEdge graphEdge in graphEdges)
                {
                    if (graphEdge == null || !remaining.Contains(graphEdge.Edge))
                    {
                        continue;
                    }

                    // The !found check stops the second direction once the first one has produced
                    // a cycle.
                    for (int direction = 0; direction < 2 && !found; direction++)
                    {
                        int startNode = direction == 0 ? graphEdge.Node1 : graphEdge.Node2;
                        int nextNode = direction == 0 ? graphEdge.Node2 : graphEdge.Node1;
                        bool reverse = direction == 0 ? graphEdge.ReverseNode1ToNode2 : graphEdge.ReverseNode2ToNode1;
                        // A fresh cycle per direction means a failed attempt leaves nothing behind
                        // to clean up in it.
                        IxviToOrientedEdgeCycle cycle = new IxviToOrientedEdgeCycle();

                        cycle.Edges.Add(graphEdge.Edge);

                        if (reverse)
                        {
                            cycle.ReverseOnFace.Add(graphEdge.Edge);
                        }

                        // The seed is taken out before searching so the path can't reuse it; on
                        // failure it is put back along with its flag.
                        remaining.Remove(graphEdge.Edge);

                        if (IxviToSearchPointGraphCycle(startNode, nextNode, graphEdges, remaining, cycle))
                        {
                            cycles.Add(cycle);
                            found = true;
                        }
                        else
                        {
                            if (reverse)
                            {
                                cycle.ReverseOnFace.Remove(graphEdge.Edge);
                            }

                            remaining.Add(graphEdge.Edge);
                        }
                    }

                    if (found)
                    {
                        // Leaving the scan starts a new round over the remaining edges.
                        break;
                    }
                }

                if (!found)
                {
                    if (allowOpenRemainder && cycles.Count > 0)
                    {
                        if (IxviToTraceBRepOperationEnabled)
                        {
                            IxviToTraceBRepOperation("PointGraph partial exit face=" + IxviToDescribeBRepFace(face) + " cycles=" + cycles.Count.ToString() + " openRemainder=" + remaining.Count.ToString());
                        }

                        return true;
                    }

                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("PointGraph failed: no cycle face=" + IxviToDescribeBRepFace(face) + " nodes=" + nodes.Count.ToString() + " graphEdges=" + graphEdges.Count.ToString() + " remaining=" + remaining.Count.ToString());

                        // Dumps every graph edge with its node pair to the trace, to show why no
                        // cycle closed.
                        for (int graphIndex = 0; graphIndex < graphEdges.Count; graphIndex++)
                        {
                            IxviToPointGraphEdge graphEdge = graphEdges[graphIndex];

                            if (graphEdge != null && graphEdge.Edge != null)
                            {
                                string curveType = graphEdge.Edge.Curve3D == null ? "<null>" : graphEdge.Edge.Curve3D.GetType().Name;
                                IxviToTraceBRepOperation("PointGraph edge[" + graphIndex.ToString() + "] " + graphEdge.Node1.ToString() + "-" + graphEdge.Node2.ToString() + " hash=" + graphEdge.Edge.GetHashCode().ToString() + " intersection=" + IxviToIsIntersectionEdge(graphEdge.Edge).ToString() + " curve=" + curveType);
                            }
                        }
                    }

                    return false;
                }
            }

            // Reached only after every edge was used; the input was non-empty, so at least one
            // cycle exists.
            bool success = cycles.Count > 0;

            if (IxviToTraceBRepOperationEnabled)
            {
                IxviToTraceBRepOperation("PointGraph exit face=" + IxviToDescribeBRepFace(face) + " success=" + success.ToString() + " cycles=" + cycles.Count.ToString());
            }

            return success;
        }

        /// <summary>
        /// Returns each cycle edge's 2D curve on the face, in cycle order, as a clone, reversed
        /// where the edge is flagged. The edge's own curve is left unchanged. Returns null if any
        /// edge has no curve on the face.
        /// </summary>
        private static ICurve2D[] IxviToGetOrientedCurve2Ds(Face face, IxviToOrientedEdgeCycle cycle)
        {
            if (face == null || cycle == null || cycle.Edges.Count == 0)
            {
                return null;
            }

            ICurve2D[] curves = new ICurve2D[cycle.Edges.Count];

            for (int i = 0; i < cycle.Edges.Count; i++)
            {
                ICurve2D curve = cycle.Edges[i].Curve2D(face);

                if (curve == null)
                {
                    return null;
                }

                curves[i] = curve.Clone();

                if (cycle.ReverseOnFace.Contains(cycle.Edges[i]))
                {
                    curves[i].Reverse();
                }
            }

            return curves;
        }

        /// <summary>
        /// Makes a cycle run with positive signed area in parameter space. If the first area is
        /// negative, it reverses the edge order, flips every flag and measures again. If that
        /// fails, the cycle's original order and flags are put back. Zero, tiny, NaN or infinite
        /// areas are refused. area holds the last value computed, even on failure.
        /// </summary>
        private static bool IxviToTryOrientCyclePositive(Face face, IxviToOrientedEdgeCycle cycle, out double area)
        {
            area = 0.0;

            ICurve2D[] curves = IxviToGetOrientedCurve2Ds(face, cycle);

            if (curves == null || curves.Length == 0 || Array.IndexOf(curves, null) >= 0)
            {
                return false;
            }

            area = Border.SignedArea(curves);

            if (double.IsNaN(area) || double.IsInfinity(area) || System.Math.Abs(area) < Precision.eps)
            {
                return false;
            }

            if (area > 0.0)
            {
                return true;
            }

            // Copies are taken so a failed reversal can restore the cycle exactly.
            List<Edge> originalEdges = new List<Edge>(cycle.Edges);
            HashSet<Edge> originalReverse = new HashSet<Edge>(cycle.ReverseOnFace);

            // Reversing the walk means reversing the order and flipping every flag. Example: [a,
            // b, c] with b flagged becomes [c, b, a] with c and a flagged.
            cycle.Edges.Reverse();

            HashSet<Edge> reversedFlags = new HashSet<Edge>();

            foreach (Edge edge in cycle.Edges)
            {
                if (!originalReverse.Contains(edge))
                {
                    reversedFlags.Add(edge);
                }
            }

            // ReverseOnFace is swapped for a new set rather than changed in place, so an old
            // reference to the set keeps its previous contents.
            cycle.ReverseOnFace = reversedFlags;
            curves = IxviToGetOrientedCurve2Ds(face, cycle);

            if (curves == null || curves.Length == 0 || Array.IndexOf(curves, null) >= 0)
            {
                cycle.Edges.Clear();
                cycle.Edges.AddRange(originalEdges);
                cycle.ReverseOnFace = originalReverse;
                return false;
            }

            area = Border.SignedArea(curves);

            // A negative area here means the reversed walk still winds the wrong way, so the
            // original cycle is restored.
            if (double.IsNaN(area) || double.IsInfinity(area) || System.Math.Abs(area) < Precision.eps || area < 0.0)
            {
                cycle.Edges.Clear();
                cycle.Edges.AddRange(originalEdges);
                cycle.ReverseOnFace = originalReverse;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Writes the cycle's orientation into the model by calling Reverse(face) on each flagged
        /// edge. Unflagged edges are not touched, and the cycle's edge order is not written
        /// anywhere here.
        /// </summary>
        private static void IxviToApplyCycleOrientation(Face face, IxviToOrientedEdgeCycle cycle)
        {
            if (face == null || cycle == null || cycle.ReverseOnFace == null)
            {
                return;
            }

            foreach (Edge edge in cycle.ReverseOnFace)
            {
                edge.Reverse(face);
            }
        }

        /// <summary>
        /// Moves the edge's use of sourceFace over to replacementFace. It takes the source 2D
        /// curve, cloned and reversed if reverseOnSourceFace, or else projects the 3D curve onto
        /// the source surface. The curve is in the source surface's parameter space, so it fits
        /// only if the replacement face uses that same space. The edge's sense on the source face
        /// is flipped when reverseOnSourceFace is set.
        /// </summary>
        private static bool IxviToTryAttachEdgeToReplacementFace(Edge edge, Face sourceFace, Face replacementFace, bool reverseOnSourceFace)
        {
            if (edge == null || sourceFace == null || sourceFace.Surface == null || replacementFace == null)
            {
                return false;
            }

            ICurve2D curve = null;

            try
            {
                curve = edge.Curve2D(sourceFace);

                if (curve != null)
                {
                    curve = curve.Clone();

                    if (reverseOnSourceFace)
                    {
                        curve.Reverse();
                    }
                }
            }
            catch
            {
                curve = null;
            }

            // If Forward throws, the edge is taken as running forward.
            bool sourceForward = true;

            try
            {
                sourceForward = edge.Forward(sourceFace);
            }
            catch
            {
                sourceForward = true;
            }

            // Example: an edge running forward on the source face and walked reversed gets forward
            // = false on the replacement face.
            bool replacementForward = reverseOnSourceFace ? !sourceForward : sourceForward;

            if (curve == null)
            {
                try
                {
                    // Unlike the cloned-curve path, whose reversal follows reverseOnSourceFace,
                    // the projected curve is reversed according to replacementForward.
                    curve = sourceFace.Surface.GetProjectedCurve(edge.Curve3D, Precision.eps);

                    if (curve != null && !replacementForward)
                    {
                        curve.Reverse();
                    }
                }
                catch
                {
                    curve = null;
                }
            }

            if (curve == null)
            {
                return false;
            }

            // The slot that held sourceFace is replaced; otherwise the first empty slot is used.
            // If both slots hold other faces, the call fails and changes nothing.
            if (object.ReferenceEquals(edge.PrimaryFace, sourceFace))
            {
                edge.SetPrimary(replacementFace, curve, replacementForward);
            }
            else if (object.ReferenceEquals(edge.SecondaryFace, sourceFace))
            {
                edge.SetSecondary(replacementFace, curve, replacementForward);
            }
            else if (edge.PrimaryFace == null)
            {
                edge.SetPrimary(replacementFace, curve, replacementForward);
            }
            else if (edge.SecondaryFace == null)
            {
                edge.SetSecondary(replacementFace, curve, replacementForward);
            }
            else
            {
                return false;
            }

            // Owner is updated only after a slot has been assigned.
            edge.Owner = replacementFace;
            return true;
        }

        /// <summary>
        /// Works out the curve and direction as IxviToTryAttachEdgeToReplacementFace does, but
        /// leaves the original edge alone. It makes a copy with CloneWithVertices and gives the
        /// copy replacementFace as its primary face; the copy's secondary slot is not set here.
        /// </summary>
        private static bool IxviToTryCloneEdgeForReplacementFace(Edge edge, Face sourceFace, Face replacementFace, bool reverseOnSourceFace, out Edge replacementEdge)
        {
            replacementEdge = null;

            if (edge == null || sourceFace == null || sourceFace.Surface == null || replacementFace == null)
            {
                return false;
            }

            ICurve2D curve = null;

            try
            {
                curve = edge.Curve2D(sourceFace);

                if (curve != null)
                {
                    curve = curve.Clone();

                    if (reverseOnSourceFace)
                    {
                        curve.Reverse();
                    }
                }
            }
            catch
            {
                curve = null;
            }

            bool sourceForward = true;

            try
            {
                sourceForward = edge.Forward(sourceFace);
            }
            catch
            {
                sourceForward = true;
            }

            bool replacementForward = reverseOnSourceFace ? !sourceForward : sourceForward;

            if (curve == null)
            {
                try
                {
                    curve = sourceFace.Surface.GetProjectedCurve(edge.Curve3D, Precision.eps);

                    if (curve != null && !replacementForward)
                    {
                        curve.Reverse();
                    }
                }
                catch
                {
                    curve = null;
                }
            }

            if (curve == null)
            {
                return false;
            }

            Edge clonedEdge = edge.CloneWithVertices();
            clonedEdge.SetPrimary(replacementFace, curve, replacementForward);
            clonedEdge.Owner = replacementFace;
            replacementEdge = clonedEdge;
            return true;
        }

        /// <summary>
        /// Accepts a face only if its Area is non-null, with a finite absolute area above
        /// Precision.eps and an extent that can be computed. A cloned copy with reversed
        /// orientation must also yield an Area whose extent can be computed. Any exception gives
        /// false.
        /// </summary>
        private static bool IxviToTryValidateUnionBoundaryCapFace(Face candidate)
        {
            if (candidate == null)
            {
                return false;
            }

            try
            {
                SimpleShape area = candidate.Area;

                if (area == null)
                {
                    return false;
                }

                double areaEstimate = System.Math.Abs(area.Area);

                if (double.IsNaN(areaEstimate) || double.IsInfinity(areaEstimate) || areaEstimate <= Precision.eps)
                {
                    return false;
                }

                // The extent value is discarded; the call only checks that it succeeds.
                area.GetExtent();
                Face reversedCandidate = candidate.Clone() as Face;

                if (reversedCandidate == null)
                {
                    return false;
                }

                reversedCandidate.ReverseOrientation();
                SimpleShape reversedArea = reversedCandidate.Area;

                if (reversedArea == null)
                {
                    return false;
                }

                reversedArea.GetExtent();
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Builds a new face on a clone of the source surface, whose only outline is made of cloned
        /// copies of the loop's edges. With reverseHoleLoop the loop is read back to front and each
        /// curve is reversed, so it winds the other way. Example: [e0, e1, e2] becomes the outline
        /// [e2', e1', e0'].
        /// </summary>
        private static bool IxviToTryMakeUnionBoundaryCapFaceCore(Face sourceFace, Edge[] loop, bool reverseHoleLoop, out Face capFace)
        {
            capFace = null;

            if (sourceFace == null || sourceFace.Surface == null || loop == null || loop.Length < 2)
            {
                return false;
            }

            Face candidate = Face.Construct();
            Edge[] capEdges = new Edge[loop.Length];

            for (int i = 0; i < loop.Length; i++)
            {
                Edge sourceLoopEdge = reverseHoleLoop ? loop[loop.Length - 1 - i] : loop[i];
                Edge capEdge;

                // If any edge can't be cloned, the edges already attached to the candidate are
                // disconnected before returning.
                if (!IxviToTryCloneEdgeForReplacementFace(sourceLoopEdge, sourceFace, candidate, reverseHoleLoop, out capEdge))
                {
                    try
                    {
                        candidate.DisconnectAllEdges();
                    }
                    catch
                    {
                    }

                    return false;
                }

                capEdges[i] = capEdge;
            }

            try
            {
                // The outline is capEdges, and the empty jagged array means the face has no holes.
                candidate.Set(sourceFace.Surface.Clone(), capEdges, new Edge[0][], false, true);
                IxviToNormalizeResultFaceLoops(candidate, capEdges, new Edge[0][]);

                if (!IxviToTryValidateUnionBoundaryCapFace(candidate))
                {
                    return false;
                }
            }
            catch
            {
                try
                {
                    candidate.DisconnectAllEdges();
                }
                catch
                {
                }

                return false;
            }

            // Attributes are copied and the face is marked only once the candidate has passed
            // validation.
            candidate.CopyAttributes(sourceFace);
            IxviToMarkBRepFaceImage(candidate, sourceFace);
            IxviToMarkUnionBoundaryComplementFace(candidate);
            capFace = candidate;
            return true;
        }

        /// <summary>
        /// Tries the reversed loop first and falls back to the loop as given; capFace comes from
        /// whichever call succeeded.
        /// </summary>
        private static bool IxviToTryMakeUnionBoundaryCapFace(Face sourceFace, Edge[] loop, out Face capFace)
        {
            if (IxviToTryMakeUnionBoundaryCapFaceCore(sourceFace, loop, true, out capFace))
            {
                return true;
            }

            return IxviToTryMakeUnionBoundaryCapFaceCore(sourceFace, loop, false, out capFace);
        }

        /// <summary>
        /// Decides whether a planar face with interior loops keeps its outer region as a difference
        /// tool. All its outline edges must still be unused, and a reference shell must be set.
        /// Every loop must have a negative key, carry 2D curves and lie inside the outline. Each
        /// loop's face must classify Outside against the reference shell. After the loops are cut
        /// away, exactly one region must remain and classify Inside. Anything else, including an
        /// exception inside the try, gives false.
        /// </summary>
        private bool IxviToShouldKeepDifferenceToolOuterRegion(
            Face sourceFace,
            LoopCollection negativeLoops,
            Set<Edge> remainingSourceEdges)
        {
            if (!(sourceFace != null
                && sourceFace.Surface is PlaneSurface
                && negativeLoops != null
                && negativeLoops.Count > 0
                && ixvitoReferenceShell1 != null
                && remainingSourceEdges.ContainsAll(sourceFace.OutlineEdges)))
            {
                return false;
            }

            try
            {
                CompoundShape outerArea = new CompoundShape(new SimpleShape[] { sourceFace.Area.Clone() });
                // The tolerance for the area difference is the instance precision, but never below
                // Precision.eps.
                double operationPrecision = System.Math.Max(Precision.eps, precision);

                foreach (KeyValuePair<double, Wintellect.PowerCollections.Pair<List<Edge>, ICurve2D[]>> holeLoop in negativeLoops)
                {
                    // A loop with a key of zero or more, no curves, or a place outside the outline
                    // rejects the whole region rather than being skipped.
                    if (holeLoop.Key >= 0
                        || holeLoop.Value.Second == null
                        || !IxviToLoopIsInsideOrientedLoop(
                            sourceFace.Get2DCurves(new List<Edge>(sourceFace.OutlineEdges)),
                            System.Math.Abs(sourceFace.Area.Outline.Area),
                            holeLoop.Value.Second))
                    {
                        return false;
                    }

                    // Reversing the list and each cloned curve flips the loop's winding. Example:
                    // [c0, c1, c2] becomes [c2', c1', c0'].
                    ICurve2D[] holeCurves = Extensions.ToArray(holeLoop.Value.Second
                        .Reverse()
                        .Select(delegate(ICurve2D curve)
                        {
                            ICurve2D clone = curve.Clone();
                            clone.Reverse();
                            return clone;
                        }));

                    Border holeBorder = Border.FromOrientedList(holeCurves);

                    if (holeBorder == null)
                    {
                        return false;
                    }

                    SimpleShape holeShape = new SimpleShape(holeBorder);
                    Face holeFaceCandidate = Face.MakeFace(sourceFace.Surface.Clone(), holeShape);

                    if (holeFaceCandidate == null)
                    {
                        return false;
                    }

                    string holeStateDetail;
                    IxviToBRepFaceSide holeState = IxviToClassifyFaceAgainstShell(
                        holeFaceCandidate,
                        ixvitoReferenceShell1,
                        out holeStateDetail);

                    // Any result other than Outside, including an undecided one, means the outer
                    // region is not kept.
                    if (holeState != IxviToBRepFaceSide.Outside)
                    {
                        return false;
                    }

                    // Each loop is cut out in turn; an empty remainder means nothing is left to
                    // keep.
                    outerArea = CompoundShape.Difference(outerArea, new CompoundShape(new SimpleShape[] { holeShape }), operationPrecision);

                    if (outerArea == null || outerArea.Empty)
                    {
                        return false;
                    }
                }

                SimpleShape[] outerShapes = outerArea.SimpleShapes;

                // A remainder split into several pieces, or none, is not kept.
                if (outerShapes.Length != 1)
                {
                    return false;
                }

                Face outerFaceCandidate = Face.MakeFace(sourceFace.Surface.Clone(), outerShapes[0]);

                if (outerFaceCandidate == null)
                {
                    return false;
                }

                string outerStateDetail;
                IxviToBRepFaceSide outerState = IxviToClassifyFaceAgainstShell(
                    outerFaceCandidate,
                    ixvitoReferenceShell1,
                    out outerStateDetail);

                if (outerState != IxviToBRepFaceSide.Inside)
                {
                    return false;
                }

                IxviToTraceBRepOperation(
                    "Result difference tool keeps outer region face="
                    + IxviToDescribeBRepFace(sourceFace)
                    + " area=" + outerShapes[0].Area.ToString("G17")
                    + " interiorLoops=" + negativeLoops.Count.ToString()
                    + " detail=" + outerStateDetail);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Builds a face from a negative loop, always read back to front with each curve reversed,
        /// on a clone of the source surface. It is validated like a cap face, and its edges are
        /// disconnected on every failure after cloning begins. It is marked as an image of the
        /// source face but not as a union-boundary complement face.
        /// </summary>
        private static bool IxviToTryMakeDifferenceToolInteriorFace(Face sourceFace, IList<Edge> negativeLoop, out Face interiorFace)
        {
            interiorFace = null;

            if (sourceFace == null || sourceFace.Surface == null || negativeLoop == null || negativeLoop.Count < 2)
            {
                return false;
            }

            Face candidate = Face.Construct();
            Edge[] capEdges = new Edge[negativeLoop.Count];

            for (int i = 0; i < negativeLoop.Count; i++)
            {
                Edge sourceLoopEdge = negativeLoop[negativeLoop.Count - 1 - i];
                Edge capEdge;

                if (!IxviToTryCloneEdgeForReplacementFace(sourceLoopEdge, sourceFace, candidate, true, out capEdge))
                {
                    try
                    {
                        candidate.DisconnectAllEdges();
                    }
                    catch
                    {
                    }

                    return false;
                }

                capEdges[i] = capEdge;
            }

            try
            {
                candidate.Set(sourceFace.Surface.Clone(), capEdges, new Edge[0][], false, true);
                IxviToNormalizeResultFaceLoops(candidate, capEdges, new Edge[0][]);

                if (!IxviToTryValidateUnionBoundaryCapFace(candidate))
                {
                    try
                    {
                        candidate.DisconnectAllEdges();
                    }
                    catch
                    {
                    }

                    return false;
                }
            }
            catch
            {
                try
                {
                    candidate.DisconnectAllEdges();
                }
                catch
                {
                }

                return false;
            }

            candidate.CopyAttributes(sourceFace);
            IxviToMarkBRepFaceImage(candidate, sourceFace);
            interiorFace = candidate;
            return true;
        }

        /// <summary>
        /// Null set or vertex is ignored; adding a vertex that is already in the set has no effect.
        /// </summary>
        private static void IxviToCollectVertex(Set<Vertex> vertices, Vertex vertex)
        {
            if (vertices == null || vertex == null)
            {
                return;
            }

            vertices.Add(vertex);
        }

        /// <summary>
        /// An exception while reading the vertices is swallowed; if Vertex1 throws, Vertex2 is not
        /// collected.
        /// </summary>
        private static void IxviToCollectEdgeVertices(Set<Vertex> vertices, Edge edge)
        {
            if (vertices == null || edge == null)
            {
                return;
            }

            try
            {
                IxviToCollectVertex(vertices, edge.Vertex1);
                IxviToCollectVertex(vertices, edge.Vertex2);
            }
            catch
            {
            }
        }
    }
}
