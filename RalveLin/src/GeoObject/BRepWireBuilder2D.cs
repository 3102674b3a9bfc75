/*
 * Turns a face's edges into closed loops in the face's UV parameter space, and sorts finished
 * loops into one outer boundary with holes. Edge pcurve ends are merged into shared nodes using a
 * period-aware UV distance plus a 3D vertex check, and each remaining edge becomes a segment
 * between two nodes. A backtracking walk from every unused segment tries continuations in
 * turn-angle order until it returns to its start node, then checks the joins and the non-adjacent
 * crossings before the loop is kept. The local-split entry points first cut every edge where its
 * pcurve crosses another pcurve, build new edges from the pieces, and pass those edges to the
 * plain builder. Problems go into a BRepFaceLoopValidationReport as errors or warnings, and two
 * environment variables add diagnostic warnings.
 */
using RalveLin.Curve2D;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Stateless helper: every call builds its own node, segment and split lists, so calls share no
    /// data.
    /// </summary>
    internal static class BRepWireBuilder2D
    {
        /// <summary>
        /// Strict mode: an edge that cannot join a closed loop is recorded as an error, so the
        /// result then follows report.IsValid. Loops found before or after such an edge still stay
        /// in the loops list.
        /// </summary>
        internal static bool TryBuildFaceLoops(Face face,
                                               IEnumerable<Edge> sourceEdges,
                                               double precision,
                                               out List<BRepWire2DLoop> loops,
                                               out BRepFaceLoopValidationReport report)
        {
            return TryBuildFaceLoopsCore(face, sourceEdges, precision, false, false, out loops, out report);
        }

        /// <summary>
        /// Tolerant mode: an edge that cannot close is only a warning, and the call returns true as
        /// soon as at least one loop was found (see the check after the search).
        /// </summary>
        internal static bool TryBuildFaceLoopsAllowingHangingEdges(Face face,
                                                                  IEnumerable<Edge> sourceEdges,
                                                                  double precision,
                                                                  out List<BRepWire2DLoop> loops,
                                                                  out BRepFaceLoopValidationReport report)
        {
            return TryBuildFaceLoopsCore(face, sourceEdges, precision, true, false, out loops, out report);
        }

        /// <summary>
        /// Tolerant mode that first peels away segments with a dangling end, so the search only
        /// sees edges that could take part in a cycle.
        /// </summary>
        internal static bool TryBuildFaceLoopsPruned(Face face,
                                                    IEnumerable<Edge> sourceEdges,
                                                    double precision,
                                                    out List<BRepWire2DLoop> loops,
                                                    out BRepFaceLoopValidationReport report)
        {
            return TryBuildFaceLoopsCore(face, sourceEdges, precision, true, true, out loops, out report);
        }

        /// <summary>
        /// Shared body of the three entry points. It reads the edges into nodes and segments, stops
        /// if any edge was unusable, optionally prunes, then searches loops from each unused
        /// segment in list order. allowHangingEdges decides whether an unclosable segment is a
        /// warning or an error, and pruneHangingEdges enables the degree-based peeling.
        /// </summary>
        private static bool TryBuildFaceLoopsCore(Face face,
                                                  IEnumerable<Edge> sourceEdges,
                                                  double precision,
                                                  bool allowHangingEdges,
                                                  bool pruneHangingEdges,
                                                  out List<BRepWire2DLoop> loops,
                                                  out BRepFaceLoopValidationReport report)
        {
            // Both out values are assigned before any early return, so callers always get a
            // non-null list and report, even on failure.
            loops = new List<BRepWire2DLoop>();
            report = new BRepFaceLoopValidationReport();
            // A NaN, infinite, zero or negative precision becomes Precision.eps; any other value
            // is raised to at least Precision.eps.
            precision = NormalizePrecision(precision);
            if (face == null)
            {
                report.Error("face is null");
                return false;
            }
            if (sourceEdges == null)
            {
                report.Error("edge list is null");
                return false;
            }

            // Node merging uses a tighter UV tolerance than the loop-join checks: the smaller of
            // precision and a cutoff scaled to the face's UV extent.
            double nodePrecision = NodeMergePrecision(face, precision);

            List<Node> nodes = new List<Node>();
            List<Segment> segments = new List<Segment>();
            // sourceIndex counts every enumerated edge, including rejected ones, so the index in
            // each message matches the edge's position in the caller's sequence.
            int sourceIndex = 0;

            // Each bad edge records an error and the loop continues, so one pass reports all
            // unusable edges. The call then fails as a whole once the loop is done.
            foreach (Edge edge in sourceEdges)
            {
                if (edge == null)
                {
                    report.Error("edge[" + sourceIndex.ToString(CultureInfo.InvariantCulture) + "] is null");
                    ++sourceIndex;
                    continue;
                }
                ICurve2D curve = null;
                try
                {
                    curve = edge.Curve2D(face);
                }
                catch (Exception ex)
                {
                    report.Error("edge[" + sourceIndex.ToString(CultureInfo.InvariantCulture) + "] Curve2D threw " + ex.GetType().Name + ": " + ex.Message);
                    ++sourceIndex;
                    continue;
                }
                if (curve == null)
                {
                    report.Error("edge[" + sourceIndex.ToString(CultureInfo.InvariantCulture) + "] has no pcurve on this face");
                    ++sourceIndex;
                    continue;
                }
                Vertex startVertex = null;
                Vertex endVertex = null;
                // If either vertex lookup throws, the exception is swallowed and the missing
                // vertex stays null, so that end merges into a node by UV distance alone.
                try
                {
                    startVertex = edge.StartVertex(face);
                    endVertex = edge.EndVertex(face);
                }
                catch
                {
                }

                // An edge without a 3D curve whose pcurve is a zero-length UV
                // line lies on a surface pole (e.g. a cone apex).  It cannot
                // form part of a face-local wire, so it is skipped.
                if (edge.Curve3D == null
                    && curve is Line2D
                    && double.IsFinite(curve.StartPoint.x) && double.IsFinite(curve.StartPoint.y)
                    && curve.StartPoint.x == curve.EndPoint.x
                    && curve.StartPoint.y == curve.EndPoint.y
                    && startVertex != null && endVertex != null
                    && (startVertex.Position | endVertex.Position) == 0.0)
                {
                    // The test uses exact equality: it matches only a pcurve with bit-identical UV
                    // ends and two vertices at zero 3D distance. Such an edge is dropped without
                    // any error or warning, and only the index advances.
                    ++sourceIndex;
                    continue;
                }
                // Both ends go through the same node list, so a closed edge or two edges meeting
                // at a shared point end up with the same node index.
                int startNode = FindOrAddNode(face, nodes, curve.StartPoint, startVertex, nodePrecision, precision);
                int endNode = FindOrAddNode(face, nodes, curve.EndPoint, endVertex, nodePrecision, precision);
                // The segment's Index is its position in segments, which keeps it aligned with the
                // used array and the local-used arrays of the search.
                segments.Add(new Segment(segments.Count, sourceIndex, edge, curve, startNode, endNode));
                ++sourceIndex;
            }

            // Any error from the reading pass aborts before pruning or loop search, even in the
            // tolerant modes.
            if (report.ErrorCount > 0)
            {
                return false;
            }
            // Reached when every edge was a skipped pole edge, or the sequence was empty.
            if (segments.Count == 0)
            {
                report.Error("edge list is empty");
                return false;
            }

            // used marks segments that are already part of a loop, have been pruned, or were
            // reported as unclosable. Marked segments are never offered as candidates again.
            bool[] used = new bool[segments.Count];

            if (pruneHangingEdges)
            {
                // Pruning writes into used directly, so pruned segments are excluded from the
                // search below exactly like segments already consumed by a loop.
                int pruned = PruneHangingSegments(segments, used);
                if (pruned > 0)
                {
                    report.Warning("pruned hanging edges before loop search: " + pruned.ToString(CultureInfo.InvariantCulture));
                }

                bool hasUsableEdge = false;
                for (int i = 0; i < used.Length; ++i)
                {
                    if (!used[i])
                    {
                        hasUsableEdge = true;
                        break;
                    }
                }

                // Pruning away everything is an error even in pruned mode, because no loop could
                // be found afterwards.
                if (!hasUsableEdge)
                {
                    report.Error("all edges were pruned as hanging");
                    return false;
                }
            }

            // Segments are tried in input order. Each attempt starts at a segment that no earlier
            // loop consumed, so the loops found depend on the edge order.
            for (int i = 0; i < segments.Count; ++i)
            {
                if (used[i])
                {
                    continue;
                }
                List<OrientedSegment> loop;
                string reason;
                // The forward attempt starts at the segment's start node. The reversed attempt
                // starts at its end node and so explores the other side of the edge, where the
                // turn ordering picks different neighbours.
                bool found = TryFindClosedLoop(face, segments, used, i, false, precision, out loop, out reason);
                if (!found)
                {
                    found = TryFindClosedLoop(face, segments, used, i, true, precision, out loop, out reason);
                }
                if (!found)
                {
                    // reason comes from the reversed attempt, because the second call overwrites
                    // it.
                    string message = "edge[" + segments[i].DisplayIndex.ToString(CultureInfo.InvariantCulture) + "] is hanging or cannot form a closed face-local wire: " + reason;
                    if (TraceWireBuilderDetailsEnabled())
                    {
                        // Adds node indices, UV ends and 3D points only when the trace variable is
                        // set, so normal messages stay short.
                        message += " " + SegmentNodeDetails(face, segments[i], nodePrecision);
                    }
                    if (allowHangingEdges)
                    {
                        report.Warning(message);
                    }
                    else
                    {
                        report.Error(message);
                    }
                    // Marking the failed segment as used stops later searches from routing through
                    // it.
                    used[i] = true;
                    continue;
                }
                // AddLoop stores oriented copies of the curves, so the segments' own curves keep
                // their original direction.
                AddLoop(loop, loops);
                for (int j = 0; j < loop.Count; ++j)
                {
                    // Every segment of an accepted loop is consumed, so each edge belongs to at
                    // most one loop.
                    used[loop[j].Segment.Index] = true;
                }
            }
            // In the tolerant modes one found loop is enough for success. Otherwise the result is
            // report.IsValid, which also covers strict mode with hanging-edge errors.
            if (allowHangingEdges && loops.Count > 0)
            {
                return true;
            }

            return report.IsValid;
        }

        /// <summary>
        /// Reads IXVITO_TRACE_WIRE_BUILDER; the value "1" or "true" in any letter case enables the
        /// extra node details.
        /// </summary>
        private static bool TraceWireBuilderDetailsEnabled()
        {
            string value = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_WIRE_BUILDER");
            return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Builds a one-line diagnostic with node indices, node precision, curve type, both UV
        /// ends, and the matching 3D surface points. The 3D parts stay "err" when the surface is
        /// missing or PointAt throws.
        /// </summary>
        private static string SegmentNodeDetails(Face face, Segment segment, double nodePrecision)
        {
            if (segment == null || segment.Curve == null)
            {
                return "segment=null";
            }
            string sUv = FormatPoint(segment.Curve.StartPoint);
            string eUv = FormatPoint(segment.Curve.EndPoint);
            string s3 = "s3d=err";
            string e3 = "e3d=err";
            try
            {
                if (face?.Surface != null)
                {
                    GeoPoint sp = face.Surface.PointAt(segment.Curve.StartPoint);
                    GeoPoint ep = face.Surface.PointAt(segment.Curve.EndPoint);
                    s3 = "s3d=(" + sp.x.ToString("G17", CultureInfo.InvariantCulture) + "," + sp.y.ToString("G17", CultureInfo.InvariantCulture) + "," + sp.z.ToString("G17", CultureInfo.InvariantCulture) + ")";
                    e3 = "e3d=(" + ep.x.ToString("G17", CultureInfo.InvariantCulture) + "," + ep.y.ToString("G17", CultureInfo.InvariantCulture) + "," + ep.z.ToString("G17", CultureInfo.InvariantCulture) + ")";
                }
            }
            catch
            {
            }
            return "nodes=" + segment.StartNode.ToString(CultureInfo.InvariantCulture)
                + "->" + segment.EndNode.ToString(CultureInfo.InvariantCulture)
                + " nodePrecision=" + nodePrecision.ToString("G17", CultureInfo.InvariantCulture)
                + " curve=" + ((segment.Curve.GetType().Name == null) ? "null" : segment.Curve.GetType().Name)
                + " uv0=" + sUv + " uv1=" + eUv + " " + s3 + " " + e3;
        }

        /// <summary>
        /// Uses "G17" with the invariant culture, so the printed coordinates can be read back to
        /// the same doubles whatever the locale.
        /// </summary>
        private static string FormatPoint(GeoPoint2D point)
        {
            return "(" + point.x.ToString("G17", CultureInfo.InvariantCulture)
                 + "," + point.y.ToString("G17", CultureInfo.InvariantCulture) + ")";
        }

        /// <summary>
        /// Repeatedly removes segments with an end of degree at most one, until a pass changes
        /// nothing. For example, a triangle A-B, B-C, C-A with a tail C-D gives degrees A2, B2, C3,
        /// D1: C-D is pruned, the next pass finds C at 2 and stops, and the method returns 1. A
        /// single closed segment adds two to its own node, so it survives. Each changing pass marks
        /// at least one more segment, so the loop ends.
        /// </summary>
        private static int PruneHangingSegments(List<Segment> segments, bool[] used)
        {
            if (segments == null || used == null)
            {
                return 0;
            }
            int pruned = 0;
            bool changed;
            do
            {
                changed = false;
                // Degrees are rebuilt from the still-unused segments on every pass. A segment left
                // dangling by this pass's removals is caught on the next pass.
                Dictionary<int, int> degrees = new Dictionary<int, int>();
                for (int i = 0; i < segments.Count; ++i)
                {
                    if (used[i])
                    {
                        continue;
                    }
                    Segment segment = segments[i];
                    if (!degrees.ContainsKey(segment.StartNode))
                    {
                        degrees[segment.StartNode] = 0;
                    }
                    if (!degrees.ContainsKey(segment.EndNode))
                    {
                        degrees[segment.EndNode] = 0;
                    }
                    ++degrees[segment.StartNode];
                    ++degrees[segment.EndNode];
                }

                for (int i = 0; i < segments.Count; ++i)
                {
                    if (used[i])
                    {
                        continue;
                    }
                    Segment segment = segments[i];
                    int startDegree = degrees.TryGetValue(segment.StartNode, out int sd) ? sd : 0;
                    int endDegree = degrees.TryGetValue(segment.EndNode, out int ed) ? ed : 0;
                    // A segment goes if either end is a dead end; a segment between two dead ends
                    // counts once.
                    if (startDegree <= 1 || endDegree <= 1)
                    {
                        used[i] = true;
                        ++pruned;
                        changed = true;
                    }
                }
            }
            while (changed);
            return pruned;
        }

        /// <summary>
        /// Split-then-build without pruning: the split edges are built strictly first, and the
        /// tolerant build is used only if that fails.
        /// </summary>
        internal static bool TryBuildFaceLoopsWithLocalSplits(Face face,
                                                              IEnumerable<Edge> sourceEdges,
                                                              double precision,
                                                              out List<BRepWire2DLoop> loops,
                                                              out BRepFaceLoopValidationReport report)
        {
            return TryBuildFaceLoopsWithLocalSplitsCore(face, sourceEdges, precision, false, out loops, out report);
        }

        /// <summary>
        /// Split-then-build where the split edges go through the pruned, hanging-tolerant builder.
        /// </summary>
        internal static bool TryBuildFaceLoopsWithLocalSplitsPruned(Face face,
                                                                    IEnumerable<Edge> sourceEdges,
                                                                    double precision,
                                                                    out List<BRepWire2DLoop> loops,
                                                                    out BRepFaceLoopValidationReport report)
        {
            return TryBuildFaceLoopsWithLocalSplitsCore(face, sourceEdges, precision, true, out loops, out report);
        }

        /// <summary>
        /// Collects the pcurve of every source edge, gathers split parameters at mutual crossings,
        /// trims each pcurve into pieces with new 3D edges, and runs the normal loop builder on
        /// those pieces. Problems in the split stage are warnings per piece; only an empty result
        /// or a failed build is an error.
        /// </summary>
        private static bool TryBuildFaceLoopsWithLocalSplitsCore(Face face,
                                                                 IEnumerable<Edge> sourceEdges,
                                                                 double precision,
                                                                 bool pruneHangingEdges,
                                                                 out List<BRepWire2DLoop> loops,
                                                                 out BRepFaceLoopValidationReport report)
        {
            loops = new List<BRepWire2DLoop>();
            report = new BRepFaceLoopValidationReport();
            precision = NormalizePrecision(precision);
            // Unlike the plain builder, the surface itself is required here, because the split
            // pieces are evaluated and lifted through it.
            if (face?.Surface == null)
            {
                report.Error("face or surface is null");
                return false;
            }
            if (sourceEdges == null)
            {
                report.Error("edge list is null");
                return false;
            }

            List<SplitSource> sources = new List<SplitSource>();
            int sourceIndex = 0;
            foreach (Edge edge in sourceEdges)
            {
                if (edge == null)
                {
                    report.Error("edge[" + sourceIndex.ToString(CultureInfo.InvariantCulture) + "] is null");
                    ++sourceIndex;
                    continue;
                }
                ICurve2D curve = null;
                try
                {
                    // When Curve2D throws, curve stays null, so the same edge also gets the "no
                    // pcurve" error below before it is skipped.
                    curve = edge.Curve2D(face)?.Clone();
                }
                catch (Exception ex)
                {
                    report.Error("edge[" + sourceIndex.ToString(CultureInfo.InvariantCulture) + "] Curve2D threw " + ex.GetType().Name + ": " + ex.Message);
                }
                if (curve == null)
                {
                    report.Error("edge[" + sourceIndex.ToString(CultureInfo.InvariantCulture) + "] has no pcurve on this face");
                    ++sourceIndex;
                    continue;
                }
                sources.Add(new SplitSource(edge, curve, sourceIndex));
                ++sourceIndex;
            }

            if (report.ErrorCount > 0)
            {
                return false;
            }
            if (sources.Count == 0)
            {
                report.Error("edge list is empty");
                return false;
            }

            bool trace = TraceWireBuilderSplits();
            // Tolerance in the pcurves' normalized [0, 1] parameter. It is used both to merge
            // split parameters and to accept intersection parameters slightly outside the ends.
            double parameterTolerance = 1e-7;
            // Every source keeps its own end parameters.
            for (int s = 0; s < sources.Count; ++s)
            {
                AddDistinctParameter(sources[s].Parameters, 0.0, parameterTolerance);
                AddDistinctParameter(sources[s].Parameters, 1.0, parameterTolerance);
            }

            // Every unordered pair is intersected once (j > i). Each crossing adds a parameter to
            // both curves of the pair.
            for (int i = 0; i < sources.Count; ++i)
            {
                for (int j = i + 1; j < sources.Count; ++j)
                {
                    GeoPoint2DWithParameter[] intersections = IntersectCurvesForLocalSplit(
                        face,
                        sources[i].Curve,
                        sources[j].Curve,
                        precision,
                        parameterTolerance,
                        trace,
                        report,
                        sources[i].DisplayIndex,
                        sources[j].DisplayIndex);
                    if (intersections == null)
                    {
                        continue;
                    }
                    for (int k = 0; k < intersections.Length; ++k)
                    {
                        double par1 = intersections[k].par1;
                        double par2 = intersections[k].par2;
                        // Intersections beyond either curve's ends are ignored. This can happen
                        // when the analytic intersector treats a curve as unbounded.
                        if (!IsUnitParameter(par1, parameterTolerance) || !IsUnitParameter(par2, parameterTolerance))
                        {
                            continue;
                        }
                        GeoPoint2D a;
                        GeoPoint2D b;
                        try
                        {
                            // Both curves are re-evaluated at the clamped parameters, and the hit
                            // is kept only if the two points agree within max(10 x precision,
                            // 1e-7) in the periodic UV metric.
                            a = sources[i].Curve.PointAt(Clamp01(par1));
                            b = sources[j].Curve.PointAt(Clamp01(par2));
                        }
                        catch
                        {
                            continue;
                        }
                        if (UvDistance(face, a, b) > Math.Max(precision * 10.0, parameterTolerance))
                        {
                            continue;
                        }
                        // A crossing at an existing end, such as 0.99999995 near 1.0, is absorbed
                        // by the tolerance and adds no new split.
                        AddDistinctParameter(sources[i].Parameters, par1, parameterTolerance);
                        AddDistinctParameter(sources[j].Parameters, par2, parameterTolerance);
                    }
                }
            }

            List<Edge> splitEdges = new List<Edge>();
            for (int si = 0; si < sources.Count; ++si)
            {
                SplitSource source = sources[si];
                // Sorting turns the collected parameters into consecutive intervals. For example,
                // [0, 1, 0.4] becomes [0, 0.4, 1], which gives the pieces 0-0.4 and 0.4-1.
                source.Parameters.Sort();
                for (int pi = 0; pi < source.Parameters.Count - 1; ++pi)
                {
                    double from = Clamp01(source.Parameters[pi]);
                    double to = Clamp01(source.Parameters[pi + 1]);
                    // Intervals no longer than the parameter tolerance are dropped, so nearly
                    // coincident split points do not create slivers.
                    if (to - from <= parameterTolerance)
                    {
                        continue;
                    }
                    // Without an interior split point the original edge is kept.
                    if (from <= parameterTolerance && to >= 1.0 - parameterTolerance && source.Parameters.Count == 2)
                    {
                        splitEdges.Add(source.Edge);
                        continue;
                    }
                    Edge piece;
                    string reason;
                    // Success with a null piece means the interval was degenerate in UV or 3D; it
                    // is dropped without a message.
                    if (TryCreateSplitEdgeOnFace(face, source, from, to, precision, out piece, out reason))
                    {
                        if (piece != null)
                        {
                            splitEdges.Add(piece);
                            if (trace)
                            {
                                ICurve2D pieceCurve = null;
                                try { pieceCurve = piece.Curve2D(face); } catch { }
                                report.Warning("split edge[" + source.DisplayIndex.ToString(CultureInfo.InvariantCulture) + "] "
                                    + from.ToString("G17", CultureInfo.InvariantCulture) + "->" + to.ToString("G17", CultureInfo.InvariantCulture)
                                    + " curve=" + ((piece.Curve3D != null) ? piece.Curve3D.GetType().Name : "null")
                                    + " pcurve=" + ((pieceCurve != null) ? pieceCurve.GetType().Name : "null")
                                    + " start=" + FormatPoint(pieceCurve?.StartPoint) + " end=" + FormatPoint(pieceCurve?.EndPoint));
                            }
                        }
                        continue;
                    }
                    // A failed piece is only a warning, so the other pieces of the edge are still
                    // used. The missing piece shows up later as an open wire in the loop search.
                    report.Warning("edge[" + source.DisplayIndex.ToString(CultureInfo.InvariantCulture) + "] split "
                        + from.ToString("G17", CultureInfo.InvariantCulture) + "->" + to.ToString("G17", CultureInfo.InvariantCulture)
                        + " skipped: " + reason);
                }
            }

            if (splitEdges.Count == 0)
            {
                report.Error("local split produced no usable edges");
                return false;
            }

            if (trace)
            {
                // Dumps the node graph of the split edges as warnings, built with the same node
                // merging the builder will use.
                TraceSplitGraph(face, splitEdges, precision, report);
            }

            // Operator precedence groups this as prune ? Pruned : (Strict || AllowingHanging). So
            // without pruning the tolerant build runs only after a strict failure, and it
            // overwrites loops and buildReport.
            bool built = pruneHangingEdges
                ? TryBuildFaceLoopsPruned(face, splitEdges, precision, out loops, out BRepFaceLoopValidationReport buildReport)
                : TryBuildFaceLoops(face, splitEdges, precision, out loops, out buildReport)
                    || TryBuildFaceLoopsAllowingHangingEdges(face, splitEdges, precision, out loops, out buildReport);
            if (!built)
            {
                // The inner report's text is folded into a single error, so callers see one
                // failure entry for the build stage.
                report.Error("split wire build failed: " + buildReport.ToString());
                return false;
            }
            // Warnings from the inner build, such as hanging split pieces, are passed on as one
            // warning.
            if (buildReport.WarningCount > 0)
            {
                report.Warning("split wire build discarded hanging edges: " + buildReport.ToString());
            }
            return report.IsValid;
        }

        /// <summary>
        /// Returns crossings between two pcurves with parameters on each curve, or null when a
        /// curve is null, the analytic intersector throws, or sampling finds nothing. The caller
        /// filters the parameter range.
        /// </summary>
        private static GeoPoint2DWithParameter[] IntersectCurvesForLocalSplit(Face face,
                                                                              ICurve2D first,
                                                                              ICurve2D second,
                                                                              double precision,
                                                                              double parameterTolerance,
                                                                              bool trace,
                                                                              BRepFaceLoopValidationReport report,
                                                                              int firstIndex,
                                                                              int secondIndex)
        {
            if (first == null || second == null)
            {
                return null;
            }

            // Lines, conics and polylines use the analytic 2D intersector;
            // all other pcurves use a sampled intersection.
            if (CanUseDirectCurveIntersect(first) && CanUseDirectCurveIntersect(second))
            {
                try
                {
                    return first.Intersect(second);
                }
                catch
                {
                    return null;
                }
            }

            // The sampled path only ever yields hits inside [0, 1], since chord parameters are
            // clamped.
            GeoPoint2DWithParameter[] sampled = SampleCurveIntersections(first, second, precision, parameterTolerance);
            if (trace && sampled != null && sampled.Length > 0 && report != null)
            {
                report.Warning("sampled local split edge[" + firstIndex.ToString(CultureInfo.InvariantCulture)
                    + "] edge[" + secondIndex.ToString(CultureInfo.InvariantCulture)
                    + "] count=" + sampled.Length.ToString(CultureInfo.InvariantCulture)
                    + " curves=" + first.GetType().Name + "/" + second.GetType().Name);
            }
            return sampled;
        }

        /// <summary>
        /// True only for Line2D, Circle2D, Ellipse2D and Polyline2D; other curve types go through
        /// chord sampling.
        /// </summary>
        private static bool CanUseDirectCurveIntersect(ICurve2D curve)
        {
            return curve is Line2D || curve is Circle2D || curve is Ellipse2D || curve is Polyline2D;
        }

        /// <summary>
        /// Approximates each curve by 32 chords and intersects every chord pair, 1024 tests. A hit
        /// on chord i at local fraction ta maps to (i + ta) / 32; for example, chord 5 at 0.5 gives
        /// 0.171875. Parameters are exact only where the curve is linear in its parameter. A
        /// crossing at a shared chord end is found from both neighbouring chords and then merged by
        /// the duplicate check.
        /// </summary>
        private static GeoPoint2DWithParameter[] SampleCurveIntersections(ICurve2D first,
                                                                          ICurve2D second,
                                                                          double precision,
                                                                          double parameterTolerance)
        {
            const int segmentSamples = 32;
            List<GeoPoint2DWithParameter> intersections = new List<GeoPoint2DWithParameter>();
            GeoPoint2D[] a = SampleCurve(first, segmentSamples);
            GeoPoint2D[] b = SampleCurve(second, segmentSamples);
            if (a == null || b == null)
            {
                return null;
            }

            // The point tolerance is at least 1e-7, so it stays usable even when precision is near
            // Precision.eps.
            double pointTolerance = Math.Max(precision * 10.0, 1e-7);
            for (int i = 0; i < segmentSamples; ++i)
            {
                GeoPoint2D a0 = a[i];
                GeoPoint2D a1 = a[i + 1];
                for (int j = 0; j < segmentSamples; ++j)
                {
                    GeoPoint2D b0 = b[j];
                    GeoPoint2D b1 = b[j + 1];
                    if (!TrySegmentIntersection(a0, a1, b0, b1, pointTolerance,
                                                out double ta, out double tb, out GeoPoint2D p))
                    {
                        continue;
                    }
                    double par1 = Clamp01((i + ta) / (double)segmentSamples);
                    double par2 = Clamp01((j + tb) / (double)segmentSamples);
                    AddSampledIntersection(intersections, p, par1, par2, parameterTolerance, pointTolerance);
                    // Collection stops at 64 distinct hits, so heavily overlapping curves cannot
                    // produce an unbounded list.
                    if (intersections.Count >= 64)
                    {
                        return intersections.ToArray();
                    }
                }
            }
            return (intersections.Count > 0) ? intersections.ToArray() : null;
        }

        /// <summary>
        /// Returns samples + 1 points at evenly spaced parameters from 0 to 1. If any evaluation
        /// throws, all of them are discarded and null is returned.
        /// </summary>
        private static GeoPoint2D[] SampleCurve(ICurve2D curve, int samples)
        {
            if (curve == null || samples < 1)
            {
                return null;
            }
            GeoPoint2D[] points = new GeoPoint2D[samples + 1];
            try
            {
                for (int i = 0; i <= samples; ++i)
                {
                    points[i] = curve.PointAt(i / (double)samples);
                }
            }
            catch
            {
                return null;
            }
            return points;
        }

        /// <summary>
        /// Solves a0 + ta·(a1 - a0) = b0 + tb·(b1 - b0) by Cramer's rule, where denom is the 2D
        /// cross product of the directions. For example, a from (0,0) to (2,0) and b from (1,-1) to
        /// (1,1) give denom 4 and ta = tb = 0.5, at (1,0). A 1e-9 slack accepts hits just past an
        /// end before clamping.
        /// </summary>
        private static bool TrySegmentIntersection(GeoPoint2D a0,
                                                   GeoPoint2D a1,
                                                   GeoPoint2D b0,
                                                   GeoPoint2D b1,
                                                   double tolerance,
                                                   out double ta,
                                                   out double tb,
                                                   out GeoPoint2D point)
        {
            ta = 0.0;
            tb = 0.0;
            point = GeoPoint2D.Origin;

            double adx = a1.x - a0.x;
            double ady = a1.y - a0.y;
            double bdx = b1.x - b0.x;
            double bdy = b1.y - b0.y;
            double denom = adx * bdy - ady * bdx;
            double wx = b0.x - a0.x;
            double wy = b0.y - a0.y;
            if (Math.Abs(denom) > 1e-14)
            {
                ta = (wx * bdy - wy * bdx) / denom;
                tb = (wx * ady - wy * adx) / denom;
                if (ta < -1e-9 || ta > 1.0 + 1e-9 || tb < -1e-9 || tb > 1.0 + 1e-9)
                {
                    return false;
                }
                ta = Clamp01(ta);
                tb = Clamp01(tb);
                point = new GeoPoint2D(a0.x + adx * ta, a0.y + ady * ta);
                return true;
            }

            // Parallel or degenerate chords fall back to endpoint tests in a fixed order, and the
            // first endpoint within tolerance of the other chord wins. A collinear overlap
            // therefore yields a single point, not a range.
            if (TryEndpointOnSegment(a0, b0, b1, tolerance, out tb))
            {
                ta = 0.0;
                point = a0;
                return true;
            }
            if (TryEndpointOnSegment(a1, b0, b1, tolerance, out tb))
            {
                ta = 1.0;
                point = a1;
                return true;
            }
            if (TryEndpointOnSegment(b0, a0, a1, tolerance, out ta))
            {
                tb = 0.0;
                point = b0;
                return true;
            }
            if (TryEndpointOnSegment(b1, a0, a1, tolerance, out ta))
            {
                tb = 1.0;
                point = b1;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Projects the point onto the segment and accepts it if the projection, clamped to the
        /// segment, is within tolerance. A segment whose squared length is at most Precision.eps is
        /// treated as its start point, with parameter 0.
        /// </summary>
        private static bool TryEndpointOnSegment(GeoPoint2D point,
                                                 GeoPoint2D s0,
                                                 GeoPoint2D s1,
                                                 double tolerance,
                                                 out double parameter)
        {
            parameter = 0.0;
            double dx = s1.x - s0.x;
            double dy = s1.y - s0.y;
            double denom = dx * dx + dy * dy;
            if (denom <= Precision.eps)
            {
                return (point | s0) <= tolerance;
            }
            parameter = ((point.x - s0.x) * dx + (point.y - s0.y) * dy) / denom;
            if (parameter < -1e-9 || parameter > 1.0 + 1e-9)
            {
                return false;
            }
            parameter = Clamp01(parameter);
            GeoPoint2D projected = new GeoPoint2D(s0.x + dx * parameter, s0.y + dy * parameter);
            return (projected | point) <= tolerance;
        }

        /// <summary>
        /// Skips a new hit if any stored hit matches it in both parameters within
        /// parameterTolerance, or lies within pointTolerance in UV. The second test merges the same
        /// crossing reached through different chords.
        /// </summary>
        private static void AddSampledIntersection(List<GeoPoint2DWithParameter> intersections,
                                                   GeoPoint2D point,
                                                   double par1,
                                                   double par2,
                                                   double parameterTolerance,
                                                   double pointTolerance)
        {
            for (int i = 0; i < intersections.Count; ++i)
            {
                if (Math.Abs(intersections[i].par1 - par1) <= parameterTolerance
                    && Math.Abs(intersections[i].par2 - par2) <= parameterTolerance)
                {
                    return;
                }
                if ((intersections[i].p | point) <= pointTolerance)
                {
                    return;
                }
            }
            intersections.Add(new GeoPoint2DWithParameter(point, par1, par2));
        }

        /// <summary>
        /// Rebuilds the node graph of the split edges in a separate node list and reports each
        /// edge's nodes, curve types and UV ends, then each node's degree. It is diagnostics only
        /// and never affects the build. Nodes of degree 1 mark dangling ends.
        /// </summary>
        private static void TraceSplitGraph(Face face,
                                            List<Edge> edges,
                                            double precision,
                                            BRepFaceLoopValidationReport report)
        {
            if (face == null || edges == null || report == null)
            {
                return;
            }
            double nodePrecision = NodeMergePrecision(face, precision);
            List<Node> traceNodes = new List<Node>();
            List<Tuple<int, int>> traceEdges = new List<Tuple<int, int>>();
            for (int ei = 0; ei < edges.Count; ++ei)
            {
                ICurve2D curve = null;
                try { curve = edges[ei]?.Curve2D(face); } catch { }
                if (curve == null)
                {
                    report.Warning("split graph edge[" + ei.ToString(CultureInfo.InvariantCulture) + "] pcurve=null");
                    continue;
                }
                Vertex startVertex = null;
                Vertex endVertex = null;
                try { startVertex = edges[ei]?.StartVertex(face); endVertex = edges[ei]?.EndVertex(face); } catch { }
                int startNode = FindOrAddNode(face, traceNodes, curve.StartPoint, startVertex, nodePrecision, precision);
                int endNode = FindOrAddNode(face, traceNodes, curve.EndPoint, endVertex, nodePrecision, precision);
                traceEdges.Add(Tuple.Create(startNode, endNode));
                report.Warning("split graph edge[" + ei.ToString(CultureInfo.InvariantCulture) + "] nodes="
                    + startNode.ToString(CultureInfo.InvariantCulture) + "->" + endNode.ToString(CultureInfo.InvariantCulture)
                    + " curve=" + ((edges[ei]?.Curve3D?.GetType().Name) ?? "null")
                    + " pcurve=" + ((curve?.GetType().Name) ?? "null")
                    + " start=" + FormatPoint(curve.StartPoint) + " end=" + FormatPoint(curve.EndPoint));
            }
            int[] degree = new int[traceNodes.Count];
            for (int i = 0; i < traceEdges.Count; ++i)
            {
                degree[traceEdges[i].Item1]++;
                degree[traceEdges[i].Item2]++;
            }
            for (int i = 0; i < traceNodes.Count; ++i)
            {
                report.Warning("split graph node[" + i.ToString(CultureInfo.InvariantCulture) + "] degree="
                    + degree[i].ToString(CultureInfo.InvariantCulture) + " uv=" + FormatPoint(traceNodes[i].Point));
            }
        }

        /// <summary>
        /// Reads IXVITO_TRACE_WIREBUILDER, a different variable from the one used for node details.
        /// Any exception while reading it counts as tracing off.
        /// </summary>
        private static bool TraceWireBuilderSplits()
        {
            try
            {
                string value = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_WIREBUILDER");
                return string.Equals(value, "1", StringComparison.OrdinalIgnoreCase)
                    || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Nullable overload used by the split trace; it prints "null" for a missing point and
        /// omits the parentheses.
        /// </summary>
        private static string FormatPoint(GeoPoint2D? point)
        {
            if (!point.HasValue)
            {
                return "null";
            }
            GeoPoint2D value = point.Value;
            return value.x.ToString("G17", CultureInfo.InvariantCulture)
                + "," + value.y.ToString("G17", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Classification is by area alone. Loops at or below their area tolerance are dropped, the
        /// largest remaining loop becomes the outer boundary, and all others become its holes in
        /// one region. Containment and orientation are not tested. For example, areas 10, 4 and 4
        /// give one outer loop and two holes.
        /// </summary>
        internal static bool TryClassifySimpleRegions(IReadOnlyList<BRepWire2DLoop> loops,
                                                      double precision,
                                                      out List<BRepFaceRegion2D> regions,
                                                      out BRepFaceLoopValidationReport report,
                                                      Face face = null)
        {
            regions = new List<BRepFaceRegion2D>();
            report = new BRepFaceLoopValidationReport();
            precision = NormalizePrecision(precision);

            if (loops == null || loops.Count == 0)
            {
                report.Error("no loops to classify");
                return false;
            }

            // Each loop gets its own tolerance. A loop whose tolerance is positive infinity can
            // never pass and counts as degenerate.
            List<BRepWire2DLoop> nonDegenerate = loops
                .Where((loop) => loop != null && loop.AbsoluteArea > ParametricAreaTolerance(face, loop, precision))
                .OrderByDescending((loop) => loop.AbsoluteArea)
                .ToList();

            if (nonDegenerate.Count == 0)
            {
                report.Error("all loops are degenerate");
                return false;
            }

            BRepWire2DLoop outer = nonDegenerate[0];
            List<BRepWire2DLoop> holes = new List<BRepWire2DLoop>();
            for (int i = 1; i < nonDegenerate.Count; ++i)
            {
                // After the descending sort this only fires on a tie with the largest area, such
                // as two loops of area 10, since neither can be chosen as outer.
                if (nonDegenerate[i].AbsoluteArea >= outer.AbsoluteArea)
                {
                    report.Error("loop area ordering is invalid");
                    return false;
                }
                holes.Add(nonDegenerate[i]);
            }

            regions.Add(new BRepFaceRegion2D(outer, holes));
            return true;
        }

        /// <summary>
        /// Converts precision² into a UV-area threshold by dividing it by the smallest finite
        /// length of UDirection(uv) ^ VDirection(uv) over the loop's sample points. For example,
        /// precision 0.01 and a smallest value of 4 give 1e-4 / 4 = 2.5e-5. Samples at singular
        /// parameter values, on pole lines or at pole vertices are skipped. Without a surface the
        /// threshold is precision².
        /// </summary>
        private static double ParametricAreaTolerance(Face face, BRepWire2DLoop loop, double precision)
        {
            if (face?.Surface == null)
            {
                return precision * precision;
            }
            bool AtSingularity(double value, double[] singularities)
            {
                if (singularities == null) return false;
                foreach (double singular in singularities)
                {
                    // A parameter counts as singular within a relative tolerance of 1e-14 x max(1,
                    // |singular value|).
                    if (Math.Abs(value - singular) <= 1e-14 * Math.Max(1.0, Math.Abs(singular)))
                    {
                        return true;
                    }
                }
                return false;
            }
            // Despite its name, this holds the minimum found so far; double.MaxValue means no
            // usable sample yet.
            double maxWeightedNormSquared = double.MaxValue;
            double[] uSingular = face.Surface.GetUSingularities();
            double[] vSingular = face.Surface.GetVSingularities();
            List<BoundingRect> topologicalPoles = new List<BoundingRect>();
            // True when uv lies on a recorded pole line: within a relative 1e-14 of a zero-width
            // extent's u value and inside its v range, or the same with u and v swapped for a
            // zero-height extent.
            bool AtTopologicalPole(GeoPoint2D uv)
            {
                foreach (BoundingRect pole in topologicalPoles)
                {
                    double tolerance = 1e-14 * Math.Max(1.0, Math.Max(Math.Abs(uv.x), Math.Abs(uv.y)));
                    if (pole.Width == 0.0 && Math.Abs(uv.x - pole.Left) <= tolerance
                        && uv.y >= pole.Bottom - tolerance && uv.y <= pole.Top + tolerance)
                    {
                        return true;
                    }
                    if (pole.Height == 0.0 && Math.Abs(uv.y - pole.Bottom) <= tolerance
                        && uv.x >= pole.Left - tolerance && uv.x <= pole.Right + tolerance)
                    {
                        return true;
                    }
                }
                return false;
            }
            // Edges without a 3D curve that start and end at the same vertex
            // are pole edges; their UV line extents are excluded from sampling.
            foreach (Edge edge in face.AllEdges)
            {
                // A pole edge here has no 3D curve and the same Vertex object at both ends. Only
                // Line2D pcurves contribute an extent.
                if (edge.Curve3D == null && edge.Vertex1 != null && ReferenceEquals(edge.Vertex1, edge.Vertex2))
                {
                    ICurve2D pcurve = edge.Curve2D(face);
                    if (pcurve is Line2D)
                    {
                        topologicalPoles.Add(pcurve.GetExtent());
                    }
                }
            }
            // Pole vertices use the same edge test but keep any pcurve type.
            HashSet<Vertex> poleVertices = new HashSet<Vertex>(
                face.AllEdges.Where((edge) => edge.Curve3D == null && edge.Vertex1 != null && ReferenceEquals(edge.Vertex1, edge.Vertex2))
                    .Select((edge) => edge.Vertex1));
            for (int index = 0; index < loop.Curves.Length; ++index)
            {
                ICurve2D curve = loop.Curves[index];
                Edge sourceEdge = loop.Edges[index];
                // Pole edges inside the loop contribute no samples at all. loop.Edges and
                // loop.Curves are index-aligned by AddLoop.
                if (sourceEdge.Curve3D == null && ReferenceEquals(sourceEdge.Vertex1, sourceEdge.Vertex2))
                {
                    continue;
                }
                // Each remaining curve is sampled at its start, middle and end.
                double[] parameters = { 0.0, 0.5, 1.0 };
                foreach (double parameter in parameters)
                {
                    GeoPoint2D uv = curve.PointAt(parameter);
                    // Endpoints lying on a pole vertex are not sampled.
                    if (parameter != 0.5 && poleVertices.Count > 0)
                    {
                        GeoPoint ep = face.Surface.PointAt(uv);
                        if ((poleVertices.Contains(sourceEdge.Vertex1) && (ep | sourceEdge.Vertex1.Position) <= precision)
                            || (poleVertices.Contains(sourceEdge.Vertex2) && (ep | sourceEdge.Vertex2.Position) <= precision))
                        {
                            continue;
                        }
                    }
                    if (!AtSingularity(uv.x, uSingular) && !AtSingularity(uv.y, vSingular)
                        && !AtTopologicalPole(uv))
                    {
                        double weightedNormSquared = (face.Surface.UDirection(uv) ^ face.Surface.VDirection(uv)).Length;
                        // Infinite, NaN or near-zero values are ignored, so a collapsed sample
                        // cannot drive the divisor to zero.
                        if (double.IsFinite(weightedNormSquared) && weightedNormSquared > 1e-20)
                        {
                            maxWeightedNormSquared = Math.Min(maxWeightedNormSquared, weightedNormSquared);
                        }
                    }
                }
            }
            // With no usable sample the tolerance is positive infinity, which makes the loop
            // degenerate for the caller.
            if (!(maxWeightedNormSquared < double.MaxValue))
            {
                return double.PositiveInfinity;
            }
            return precision * precision / maxWeightedNormSquared;
        }

        /// <summary>
        /// Starts one search with the given segment in the given direction. The start node is
        /// seeded as visited, and a fresh localUsed array tracks the segments on the current path.
        /// The step guard is max(3n, n + 1), so 15 for n = 5.
        /// </summary>
        private static bool TryFindClosedLoop(Face face,
                                              List<Segment> segments,
                                              bool[] globallyUsed,
                                              int startSegmentIndex,
                                              bool startReversed,
                                              double precision,
                                              out List<OrientedSegment> loop,
                                              out string reason)
        {
            loop = new List<OrientedSegment>();
            reason = null;
            bool[] localUsed = new bool[segments.Count];
            OrientedSegment initial = new OrientedSegment(segments[startSegmentIndex], startReversed);
            int startNode = initial.StartNode;
            int currentNode = initial.EndNode;
            loop.Add(initial);
            localUsed[initial.Segment.Index] = true;

            HashSet<int> visitedNodes = new HashSet<int>();
            visitedNodes.Add(startNode);
            int maxSteps = Math.Max(segments.Count * 3, segments.Count + 1);
            return TryFindClosedLoopFrom(face, segments, globallyUsed, localUsed, loop, visitedNodes, startNode, currentNode, precision, maxSteps, out reason);
        }

        /// <summary>
        /// Depth-first search with backtracking. It closes when the walk reaches startNode, rejects
        /// revisits of intermediate nodes, and otherwise tries each candidate continuation in
        /// turn-angle order. loop, locallyUsed and visitedNodes are shared across the recursion,
        /// and every frame undoes its own changes before it returns.
        /// </summary>
        private static bool TryFindClosedLoopFrom(Face face,
                                                  List<Segment> segments,
                                                  bool[] globallyUsed,
                                                  bool[] locallyUsed,
                                                  List<OrientedSegment> loop,
                                                  HashSet<int> visitedNodes,
                                                  int startNode,
                                                  int currentNode,
                                                  double precision,
                                                  int maxSteps,
                                                  out string reason)
        {
            reason = null;
            if (loop.Count > maxSteps)
            {
                reason = "wire exceeded step guard";
                return false;
            }
            if (currentNode == startNode)
            {
                // A bridge edge is not a closed wire; require either another
                // segment or a real UV closure.  This prevents a connected
                // branch edge from being promoted to a degenerate loop.
                if (loop.Count > 1 || IsSingleSegmentActuallyClosed(face, loop[0], precision))
                {
                    // Once closure is reached, the geometry check decides the result: a loop that
                    // fails validation is not extended further through the start node.
                    return ValidateLoopGeometry(face, loop, precision, out reason);
                }
            }
            // Revisiting an intermediate node is refused, so accepted loops never pass through the
            // same node twice.
            if (visitedNodes.Contains(currentNode) && currentNode != startNode)
            {
                reason = "wire returns to an already visited intermediate node";
                return false;
            }

            // Only a frame that added currentNode removes it again, so the seeded startNode stays
            // visited for the whole search.
            bool addedCurrent = false;
            if (currentNode != startNode)
            {
                visitedNodes.Add(currentNode);
                addedCurrent = true;
            }

            // Candidates come from segments that are neither globally used nor already on this
            // path, in every orientation that leaves currentNode.
            List<OrientedSegment> candidates = CollectCandidates(segments, globallyUsed, locallyUsed, currentNode);
            if (candidates.Count == 0)
            {
                if (addedCurrent)
                {
                    visitedNodes.Remove(currentNode);
                }
                reason = "open wire at node " + currentNode.ToString(CultureInfo.InvariantCulture);
                return false;
            }

            // Try all local continuations, ordered by the left-way turn angle,
            // and backtrack when a continuation cannot close.
            List<OrientedSegment> ordered = OrderCandidatesByLeftWay(loop[loop.Count - 1], candidates);
            string lastReason = null;
            for (int i = 0; i < ordered.Count; ++i)
            {
                OrientedSegment candidate = ordered[i];
                loop.Add(candidate);
                locallyUsed[candidate.Segment.Index] = true;
                if (TryFindClosedLoopFrom(face, segments, globallyUsed, locallyUsed, loop, visitedNodes,
                                          startNode, candidate.EndNode, precision, maxSteps, out reason))
                {
                    if (addedCurrent)
                    {
                        visitedNodes.Remove(currentNode);
                    }
                    // On success the path stays in loop for the caller; only this frame's visited
                    // node is removed.
                    return true;
                }
                lastReason = reason;
                locallyUsed[candidate.Segment.Index] = false;
                loop.RemoveAt(loop.Count - 1);
            }
            if (addedCurrent)
            {
                visitedNodes.Remove(currentNode);
            }
            reason = lastReason ?? "branch could not choose a usable continuation";
            return false;
        }

        /// <summary>
        /// Closure test for a one-segment loop. Its tolerance is max(1000 x Precision.eps, 1e-4 x
        /// precision), far tighter than node merging; for example, precision 0.01 gives 1e-6 unless
        /// the eps term is larger. Ends merged into one node but farther apart than this do not
        /// close a loop on their own.
        /// </summary>
        private static bool IsSingleSegmentActuallyClosed(Face face,
                                                          OrientedSegment segment,
                                                          double precision)
        {
            ICurve2D curve = segment.OrientedCurve();
            if (curve == null)
            {
                return false;
            }
            double tolerance = Math.Max(Precision.eps * 1000.0, precision * 0.0001);
            return UvDistance(face, curve.StartPoint, curve.EndPoint) <= tolerance;
        }

        /// <summary>
        /// Scans all segments, so each step is linear in the segment count.
        /// </summary>
        private static List<OrientedSegment> CollectCandidates(List<Segment> segments,
                                                               bool[] globallyUsed,
                                                               bool[] locallyUsed,
                                                               int node)
        {
            List<OrientedSegment> candidates = new List<OrientedSegment>();
            for (int i = 0; i < segments.Count; ++i)
            {
                if (globallyUsed[i] || locallyUsed[i])
                {
                    continue;
                }
                Segment segment = segments[i];
                if (segment.StartNode == node)
                {
                    candidates.Add(new OrientedSegment(segment, false));
                }
                // A segment whose two ends are both this node is offered twice, once in each
                // orientation.
                if (segment.EndNode == node)
                {
                    candidates.Add(new OrientedSegment(segment, true));
                }
            }
            return candidates;
        }

        private static OrientedSegment ChooseLeftWay(OrientedSegment previous, List<OrientedSegment> candidates)
        {
            GeoVector2D incoming = previous.EndDirection;
            if (incoming.Length <= Precision.eps)
            {
                return candidates[0];
            }
            double best = 2.0 * Math.PI;
            OrientedSegment bestCandidate = candidates[0];
            for (int i = 0; i < candidates.Count; ++i)
            {
                GeoVector2D outgoing = candidates[i].StartDirection;
                if (outgoing.Length <= Precision.eps)
                {
                    continue;
                }
                double angle = SignedAngle(incoming, outgoing);
                if (angle < -Math.PI + 1e-4)
                {
                    angle = Math.PI;
                }
                if (angle < best)
                {
                    best = angle;
                    bestCandidate = candidates[i];
                }
            }
            return bestCandidate;
        }

        /// <summary>
        /// Sorts candidates by SignedAngle from the incoming end direction to each candidate's
        /// start direction, smallest first. An angle below -π + 1e-4, a near reversal, is raised to
        /// π so it is tried last. If the incoming direction is zero-length, the original order is
        /// kept.
        /// </summary>
        private static List<OrientedSegment> OrderCandidatesByLeftWay(OrientedSegment previous, List<OrientedSegment> candidates)
        {
            if (candidates == null || candidates.Count <= 1)
            {
                return candidates ?? new List<OrientedSegment>();
            }
            GeoVector2D incoming = previous.EndDirection;
            if (incoming.Length <= Precision.eps)
            {
                return new List<OrientedSegment>(candidates);
            }

            List<KeyValuePair<double, OrientedSegment>> scored = new List<KeyValuePair<double, OrientedSegment>>();
            for (int i = 0; i < candidates.Count; ++i)
            {
                GeoVector2D outgoing = candidates[i].StartDirection;
                // A candidate with a zero-length start direction is scored 2π plus a tiny index
                // offset, so it goes after all others and keeps its relative order.
                double angle = 2.0 * Math.PI + i * 1e-9;
                if (outgoing.Length > Precision.eps)
                {
                    angle = SignedAngle(incoming, outgoing);
                    if (angle < -Math.PI + 1e-4)
                    {
                        angle = Math.PI;
                    }
                }
                scored.Add(new KeyValuePair<double, OrientedSegment>(angle, candidates[i]));
            }
            scored.Sort((a, b) => a.Key.CompareTo(b.Key));
            List<OrientedSegment> ordered = new List<OrientedSegment>(scored.Count);
            for (int i = 0; i < scored.Count; ++i)
            {
                ordered.Add(scored[i].Value);
            }
            return ordered;
        }

        /// <summary>
        /// Accepts a candidate loop only if every join, including the last curve back to the first,
        /// is within precision in periodic UV distance, and no two non-adjacent curves cross.
        /// </summary>
        private static bool ValidateLoopGeometry(Face face,
                                                 List<OrientedSegment> loop,
                                                 double precision,
                                                 out string reason)
        {
            reason = null;
            if (loop == null || loop.Count == 0)
            {
                reason = "loop is empty";
                return false;
            }
            for (int i = 0; i < loop.Count; ++i)
            {
                ICurve2D current = loop[i].OrientedCurve();
                // The modulo index pairs the last curve with the first, so the closing join is
                // checked too.
                ICurve2D next = loop[(i + 1) % loop.Count].OrientedCurve();
                if (current == null || next == null)
                {
                    reason = "loop contains a null pcurve";
                    return false;
                }
                double gap = UvDistance(face, current.EndPoint, next.StartPoint);
                if (gap > precision)
                {
                    reason = "uv join gap=" + gap.ToString("G17", CultureInfo.InvariantCulture);
                    return false;
                }
            }
            if (HasLoopSelfIntersection(face, loop, precision, out string selfIntersectionReason))
            {
                reason = selfIntersectionReason;
                return false;
            }
            return true;
        }

        /// <summary>
        /// Looks for a crossing between any two non-adjacent curves of the loop. Loops of fewer
        /// than four curves are skipped, because in them every pair is adjacent. A hit counts only
        /// if both parameters are in range and the refined points agree within the tolerance in UV
        /// and, when a surface exists, in 3D. A null oriented curve ends the check with no crossing
        /// reported.
        /// </summary>
        private static bool HasLoopSelfIntersection(Face face,
                                                   List<OrientedSegment> loop,
                                                   double precision,
                                                   out string reason)
        {
            reason = null;
            if (loop == null || loop.Count < 4)
            {
                return false;
            }

            ICurve2D[] curves = new ICurve2D[loop.Count];
            for (int i = 0; i < loop.Count; ++i)
            {
                curves[i] = loop[i].OrientedCurve();
                if (curves[i] == null)
                {
                    return false;
                }
            }

            double uvTolerance = Math.Max(precision, Precision.eps * 1000.0);
            for (int i = 0; i < curves.Length; ++i)
            {
                for (int j = i + 1; j < curves.Length; ++j)
                {
                    // Neighbouring curves always meet at their shared end, so testing them would
                    // flag every loop.
                    if (j == i + 1)
                    {
                        continue;
                    }
                    // The first and last curves are neighbours through the closing join.
                    if (i == 0 && j == curves.Length - 1)
                    {
                        continue;
                    }

                    GeoPoint2DWithParameter[] intersections = IntersectCurvesForLocalSplit(
                        face,
                        curves[i],
                        curves[j],
                        precision,
                        1e-7,
                        false,
                        null,
                        loop[i].Segment.DisplayIndex,
                        loop[j].Segment.DisplayIndex);
                    if (intersections == null || intersections.Length == 0)
                    {
                        continue;
                    }
                    for (int k = 0; k < intersections.Length; ++k)
                    {
                        if (!IsUnitParameter(intersections[k].par1, 1e-7) || !IsUnitParameter(intersections[k].par2, 1e-7))
                        {
                            continue;
                        }
                        double par1 = Clamp01(intersections[k].par1);
                        double par2 = Clamp01(intersections[k].par2);
                        GeoPoint2D p1;
                        GeoPoint2D p2;
                        try
                        {
                            if (!CanUseDirectCurveIntersect(curves[i]) || !CanUseDirectCurveIntersect(curves[j]))
                            {
                                // Sampled parameters come from chords, so they are refined on the
                                // real curves before the distance tests. Analytic results are used
                                // as they are.
                                RefineSampledCrossing(curves[i], curves[j], ref par1, ref par2);
                            }
                            p1 = curves[i].PointAt(par1);
                            p2 = curves[j].PointAt(par2);
                        }
                        catch
                        {
                            continue;
                        }
                        if (UvDistance(face, p1, p2) > uvTolerance)
                        {
                            continue;
                        }
                        // UV agreement alone is not enough; the two points must also coincide on
                        // the surface, within the same numeric tolerance.
                        if (face?.Surface != null
                            && (face.Surface.PointAt(p1) | face.Surface.PointAt(p2)) > uvTolerance)
                        {
                            continue;
                        }
                        reason = "wire self-intersection edge[" + loop[i].Segment.DisplayIndex.ToString(CultureInfo.InvariantCulture)
                            + "] edge[" + loop[j].Segment.DisplayIndex.ToString(CultureInfo.InvariantCulture)
                            + "] p=" + FormatPoint(p1);
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Newton refinement of first(u) = second(v) on [0, 1]. Each iteration solves du·Δu - dv·Δv
        /// = b - a, with derivatives from central differences at step 1e-6, then halves the step
        /// from 1 down to 1/128 until the distance shrinks. It stops after 16 iterations, when the
        /// points meet within 1e-12, when the tangents are nearly parallel, or when no step helps.
        /// </summary>
        private static void RefineSampledCrossing(ICurve2D first,
                                                  ICurve2D second,
                                                  ref double u,
                                                  ref double v)
        {
            for (int iteration = 0; iteration < 16; ++iteration)
            {
                GeoPoint2D a = first.PointAt(u);
                GeoPoint2D b = second.PointAt(v);
                GeoVector2D d = b - a;
                if (d.Length <= 1e-12)
                {
                    return;
                }
                const double h = 1e-6;
                // Near 0 or 1 the stencil becomes one-sided, and the divisor below uses the actual
                // width u1 - u0.
                double u0 = Math.Max(0.0, u - h), u1 = Math.Min(1.0, u + h);
                double v0 = Math.Max(0.0, v - h), v1 = Math.Min(1.0, v + h);
                GeoVector2D du = (1.0 / (u1 - u0)) * (first.PointAt(u1) - first.PointAt(u0));
                GeoVector2D dv = (1.0 / (v1 - v0)) * (second.PointAt(v1) - second.PointAt(v0));
                double det = du.x * dv.y - du.y * dv.x;
                if (Math.Abs(det) <= 1e-12 * du.Length * dv.Length)
                {
                    return;
                }
                double du3 = (d.x * dv.y - d.y * dv.x) / det;
                double dv3 = (d.x * du.y - d.y * du.x) / det;
                bool improved = false;
                for (double step = 1.0; step >= 1.0 / 128.0; step *= 0.5)
                {
                    double nu = u + step * du3;
                    double nv = v + step * dv3;
                    if (nu < 0.0 || nu > 1.0 || nv < 0.0 || nv > 1.0)
                    {
                        continue;
                    }
                    // A step is taken only if it shortens the gap and stays inside [0, 1], so u
                    // and v never leave their curves' ranges.
                    if ((first.PointAt(nu) | second.PointAt(nv)) < d.Length)
                    {
                        u = nu;
                        v = nv;
                        improved = true;
                        break;
                    }
                }
                if (!improved)
                {
                    return;
                }
            }
        }

        /// <summary>
        /// Stores the edges, the oriented curves and the reversal flags as parallel arrays in
        /// traversal order. Each curve comes from OrientedCurve, so its direction matches the walk.
        /// </summary>
        private static void AddLoop(List<OrientedSegment> loop, List<BRepWire2DLoop> loops)
        {
            Edge[] edges = new Edge[loop.Count];
            ICurve2D[] curves = new ICurve2D[loop.Count];
            bool[] reversed = new bool[loop.Count];
            for (int i = 0; i < loop.Count; ++i)
            {
                edges[i] = loop[i].Segment.Edge;
                curves[i] = loop[i].OrientedCurve();
                reversed[i] = loop[i].Reversed;
            }
            loops.Add(new BRepWire2DLoop(edges, curves, reversed));
        }

        /// <summary>
        /// Returns the first node within uvPrecision in periodic UV distance, so u = 0 and u =
        /// period on a periodic surface meet. A match is refused when both sides carry different
        /// vertices farther apart in 3D than the geometric precision. Otherwise a new node is
        /// appended, and its Index equals its list position.
        /// </summary>
        private static int FindOrAddNode(Face face,
                                         List<Node> nodes,
                                         GeoPoint2D point,
                                         Vertex vertex,
                                         double uvPrecision,
                                         double geometricPrecision)
        {
            for (int i = 0; i < nodes.Count; ++i)
            {
                if (UvDistance(face, nodes[i].Point, point) > uvPrecision)
                {
                    continue;
                }
                if (nodes[i].Vertex != null && vertex != null && !ReferenceEquals(nodes[i].Vertex, vertex))
                {
                    double nodePrecision = NormalizePrecision(geometricPrecision);
                    if ((nodes[i].Vertex.Position | vertex.Position) > nodePrecision)
                    {
                        continue;
                    }
                }
                // A node created from an end without a vertex adopts the first vertex that later
                // merges into it.
                if (nodes[i].Vertex == null && vertex != null)
                {
                    nodes[i].Vertex = vertex;
                }
                return nodes[i].Index;
            }
            Node created = new Node(nodes.Count, point, vertex);
            nodes.Add(created);
            return created.Index;
        }

        /// <summary>
        /// Returns min(precision, cutoff), where the cutoff is max(1000 x Precision.eps, 1e-5 x
        /// uvSize) clamped to [1e-7, 5e-4]. uvSize is the face extent's Size, at least 1, or 1 when
        /// the extent is empty or throws. For example, size 100 gives 1e-3, clamped to 5e-4, when
        /// the eps term is smaller.
        /// </summary>
        private static double NodeMergePrecision(Face face, double precision)
        {
            double uvSize = 1.0;
            try
            {
                BoundingRect extent = face?.Area?.GetExtent() ?? BoundingRect.EmptyBoundingRect;
                if (!extent.IsEmpty())
                {
                    uvSize = Math.Max(extent.Size, 1.0);
                }
            }
            catch
            {
                uvSize = 1.0;
            }
            // Face-local UV intersections have a round-off that scales with the
            // parameter domain.  Keep the cutoff relative but bounded so a large
            // face cannot swallow a genuinely small branch.
            double twinCutoff = Math.Max(Precision.eps * 1000.0, uvSize * 1.0e-5);
            twinCutoff = Math.Max(Math.Min(twinCutoff, 5.0e-4), 1.0e-7);
            return Math.Min(precision, twinCutoff);
        }

        /// <summary>
        /// Makes one edge for the interval [from, to] of the source pcurve. It returns true with a
        /// null piece when the interval collapses in UV or 3D, false with a reason when the trim,
        /// the 3D curve or the on-face check fails, and otherwise true with a new edge and two new
        /// vertices.
        /// </summary>
        private static bool TryCreateSplitEdgeOnFace(Face face,
                                                     SplitSource source,
                                                     double from,
                                                     double to,
                                                     double precision,
                                                     out Edge piece,
                                                     out string reason)
        {
            piece = null;
            reason = null;
            if (face?.Surface == null || source?.Edge == null || source.Curve == null)
            {
                reason = "missing split source";
                return false;
            }

            try
            {
                ICurve2D clipped = source.Curve.Trim(from, to);
                if (clipped == null)
                {
                    reason = "could not trim pcurve";
                    return false;
                }
                GeoPoint2D uv0 = clipped.StartPoint;
                GeoPoint2D uv1 = clipped.EndPoint;
                // A collapse at or below max(0.1 x precision, Precision.eps) counts as success
                // without a piece, so the caller drops it silently.
                if (UvDistance(face, uv0, uv1) <= Math.Max(precision * 0.1, Precision.eps))
                {
                    return true;
                }
                GeoPoint p0 = face.Surface.PointAt(uv0);
                GeoPoint p1 = face.Surface.PointAt(uv1);
                // Also catches intervals that are distinct in UV but map to one 3D point, as near
                // a pole.
                if ((p0 | p1) <= Math.Max(precision * 0.1, Precision.eps))
                {
                    return true;
                }

                // Prefer a curve lifted from the trimmed pcurve; otherwise fall
                // back to the trimmed source 3D curve.
                ICurve curve3D = BuildSplitCurve3D(face, clipped, source.Edge.Curve3D, p0, p1, precision);
                if (curve3D == null)
                {
                    reason = "could not create 3d curve";
                    return false;
                }
                // Whichever 3D curve was produced, including a straight-line fallback, must follow
                // the surface at the three test points, or the piece is rejected.
                if (!IsCurveOnFace(face, curve3D, clipped, precision, out double gap))
                {
                    reason = "surface/3d gap=" + gap.ToString("R");
                    return false;
                }

                // Each piece gets its own new vertices; adjacent pieces still join in the loop
                // builder because FindOrAddNode merges nearby ends.
                Vertex v0 = new Vertex(p0);
                Vertex v1 = new Vertex(p1);
                try
                {
                    // Failures while recording the UV position are ignored; the vertex then only
                    // has its 3D position.
                    v0.AddPositionOnFace(face, uv0);
                }
                catch
                {
                }
                try
                {
                    v1.AddPositionOnFace(face, uv1);
                }
                catch
                {
                }
                // The new edge links to the face with the trimmed pcurve and the chosen 3D curve,
                // and SetVertices gives it the two new end vertices.
                piece = new Edge(null, curve3D, face, clipped, true);
                piece.SetVertices(v0, v1);
                return true;
            }
            catch (Exception ex)
            {
                reason = ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Tries, in order: a SurfaceCurve built from the surface and the pcurve, if it passes the
        /// on-face check; a straight line when there is no source 3D curve; the source curve
        /// trimmed between the projected end points; the source curve with its end points
        /// reassigned; and a straight line if that last step throws.
        /// </summary>
        private static ICurve BuildSplitCurve3D(Face face,
                                                ICurve2D curve2D,
                                                ICurve sourceCurve,
                                                GeoPoint startPoint,
                                                GeoPoint endPoint,
                                                double precision)
        {
            if (face?.Surface != null && curve2D != null)
            {
                try
                {
                    ICurve candidate = new SurfaceCurve(face.Surface, curve2D.Clone());
                    if (candidate != null && IsCurveOnFace(face, candidate, curve2D, precision, out _))
                    {
                        return candidate;
                    }
                }
                catch
                {
                }
            }

            if (sourceCurve == null)
            {
                return Line.TwoPoints(startPoint, endPoint);
            }

            try
            {
                ICurve clipped = sourceCurve.Clone();
                // Both end points are projected onto the source curve and clamped. If they land on
                // nearly the same parameter, the trimming is skipped and the end-point
                // reassignment below is used.
                double a = Clamp01(clipped.PositionOf(startPoint));
                double b = Clamp01(clipped.PositionOf(endPoint));
                if (Math.Abs(a - b) > 1e-10)
                {
                    clipped.Trim(Math.Min(a, b), Math.Max(a, b));
                    // Compares the summed end distances of both orientations. For example, a
                    // trimmed curve running from endPoint to startPoint scores near 0 when
                    // reversed, so it is reversed to match the piece.
                    double direct = (clipped.StartPoint | startPoint) + (clipped.EndPoint | endPoint);
                    double reversed = (clipped.StartPoint | endPoint) + (clipped.EndPoint | startPoint);
                    if (reversed < direct)
                    {
                        clipped.Reverse();
                    }
                    return clipped;
                }
            }
            catch
            {
            }

            // Last resort: the source curve's end points are moved to the piece ends.
            try
            {
                ICurve clone = sourceCurve.Clone();
                clone.StartPoint = startPoint;
                clone.EndPoint = endPoint;
                return clone;
            }
            catch
            {
                return Line.TwoPoints(startPoint, endPoint);
            }
        }

        /// <summary>
        /// Checks at the parameters 0, 0.5 and 1 that the 3D curve matches the surface image of the
        /// pcurve, within max(100 x precision, 1e-6). Both curves are taken at the same parameter,
        /// so they must share direction and parametrization. maxGap is the largest gap up to the
        /// first failing sample, or infinity for missing inputs.
        /// </summary>
        private static bool IsCurveOnFace(Face face,
                                          ICurve curve3D,
                                          ICurve2D curve2D,
                                          double precision,
                                          out double maxGap)
        {
            maxGap = 0.0;
            if (face?.Surface == null || curve3D == null || curve2D == null)
            {
                maxGap = double.PositiveInfinity;
                return false;
            }
            double tolerance = Math.Max(precision * 100.0, 1e-6);
            double[] parameters = { 0.0, 0.5, 1.0 };
            for (int i = 0; i < parameters.Length; ++i)
            {
                GeoPoint onSurface = face.Surface.PointAt(curve2D.PointAt(parameters[i]));
                GeoPoint onCurve = curve3D.PointAt(parameters[i]);
                double gap = onSurface | onCurve;
                if (gap > maxGap)
                {
                    maxGap = gap;
                }
                if (gap > tolerance)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Ignores NaN, infinite and out-of-range values, clamps the rest, and skips any value
        /// within tolerance of one already present. For example, with tolerance 1e-7 the value
        /// 1.00000005 becomes 1.0 and is dropped as a duplicate.
        /// </summary>
        private static void AddDistinctParameter(List<double> parameters, double parameter, double tolerance)
        {
            if (parameters == null || !IsUnitParameter(parameter, tolerance))
            {
                return;
            }
            parameter = Clamp01(parameter);
            for (int i = 0; i < parameters.Count; ++i)
            {
                if (Math.Abs(parameters[i] - parameter) <= tolerance)
                {
                    return;
                }
            }
            parameters.Add(parameter);
        }

        /// <summary>
        /// Accepts finite values in [-tolerance, 1 + tolerance], so tiny overshoots from
        /// intersectors still count.
        /// </summary>
        private static bool IsUnitParameter(double parameter, double tolerance)
        {
            return !double.IsNaN(parameter) && !double.IsInfinity(parameter)
                   && parameter >= -tolerance && parameter <= 1.0 + tolerance;
        }

        private static double Clamp01(double parameter)
        {
            if (parameter < 0.0)
            {
                return 0.0;
            }
            if (parameter > 1.0)
            {
                return 1.0;
            }
            return parameter;
        }

        /// <summary>
        /// Math.Atan2 of GeoVector2D.Orientation and the dot product gives an angle in [-π, π].
        /// Only the ordering of these values matters to the caller.
        /// </summary>
        private static double SignedAngle(GeoVector2D from, GeoVector2D to)
        {
            double cross = GeoVector2D.Orientation(from, to);
            double dot = from * to;
            return Math.Atan2(cross, dot);
        }

        /// <summary>
        /// Distance in UV, taken as the smallest of the plain distance and the distances to second
        /// shifted by -period, 0 and +period in each periodic direction, up to nine combinations.
        /// For example, with u-period 2π, u values 0.01 and 6.27 with equal v are about 0.0232
        /// apart rather than 6.26.
        /// </summary>
        private static double UvDistance(Face face, GeoPoint2D first, GeoPoint2D second)
        {
            double best = first | second;
            if (face == null || face.Surface == null)
            {
                return best;
            }

            double[] uOffsets = GetPeriodicOffsets(face.Surface.IsUPeriodic, face.Surface.UPeriod);
            double[] vOffsets = GetPeriodicOffsets(face.Surface.IsVPeriodic, face.Surface.VPeriod);
            for (int iu = 0; iu < uOffsets.Length; ++iu)
            {
                for (int iv = 0; iv < vOffsets.Length; ++iv)
                {
                    GeoPoint2D shifted = new GeoPoint2D(second.x + uOffsets[iu], second.y + vOffsets[iv]);
                    double distance = first | shifted;
                    if (distance < best)
                    {
                        best = distance;
                    }
                }
            }
            return best;
        }

        /// <summary>
        /// A non-periodic direction, or one with a period at most Precision.eps, contributes only
        /// the zero shift.
        /// </summary>
        private static double[] GetPeriodicOffsets(bool periodic, double period)
        {
            if (!periodic || period <= Precision.eps)
            {
                return new double[] { 0.0 };
            }
            return new double[] { -period, 0.0, period };
        }

        /// <summary>
        /// Ensures every tolerance derived from precision is finite and positive.
        /// </summary>
        private static double NormalizePrecision(double precision)
        {
            if (double.IsNaN(precision) || double.IsInfinity(precision) || precision <= 0.0)
            {
                return Precision.eps;
            }
            return Math.Max(precision, Precision.eps);
        }

        /// <summary>
        /// A merged pcurve end point. Point is the UV location of the end that created the node,
        /// and Vertex may be filled in later by a merging end.
        /// </summary>
        private sealed class Node
        {
            internal readonly int Index;
            internal GeoPoint2D Point;
            internal Vertex Vertex;

            internal Node(int index, GeoPoint2D point, Vertex vertex)
            {
                Index = index;
                Point = point;
                Vertex = vertex;
            }
        }

        /// <summary>
        /// One source edge in the loop graph. Index is its slot in the segment list and the used
        /// arrays, DisplayIndex is its position in the caller's edge sequence for messages, and
        /// StartNode and EndNode follow the pcurve's own direction.
        /// </summary>
        private sealed class Segment
        {
            internal readonly int Index;
            internal readonly int DisplayIndex;
            internal readonly Edge Edge;
            internal readonly ICurve2D Curve;
            internal readonly int StartNode;
            internal readonly int EndNode;

            internal Segment(int index, int displayIndex, Edge edge, ICurve2D curve, int startNode, int endNode)
            {
                Index = index;
                DisplayIndex = displayIndex;
                Edge = edge;
                Curve = curve;
                StartNode = startNode;
                EndNode = endNode;
            }
        }

        /// <summary>
        /// A segment together with its traversal direction. Reversing swaps the nodes and uses the
        /// negated opposite-end tangent, because a backward walk leaves from the curve's end.
        /// </summary>
        private readonly struct OrientedSegment
        {
            internal readonly Segment Segment;
            internal readonly bool Reversed;

            internal OrientedSegment(Segment segment, bool reversed)
            {
                Segment = segment;
                Reversed = reversed;
            }

            internal int StartNode => Reversed ? Segment.EndNode : Segment.StartNode;
            internal int EndNode => Reversed ? Segment.StartNode : Segment.EndNode;
            internal GeoVector2D StartDirection => Segment.Curve == null ? GeoVector2D.NullVector : (Reversed ? -Segment.Curve.EndDirection : Segment.Curve.StartDirection);
            internal GeoVector2D EndDirection => Segment.Curve == null ? GeoVector2D.NullVector : (Reversed ? -Segment.Curve.StartDirection : Segment.Curve.EndDirection);

            /// <summary>
            /// Reverse is applied to the value returned by Clone(), not to Segment.Curve. A null
            /// curve gives null, which the validation steps treat as failure.
            /// </summary>
            internal ICurve2D OrientedCurve()
            {
                if (Segment.Curve == null)
                {
                    return null;
                }
                ICurve2D curve = Segment.Curve.Clone();
                if (Reversed)
                {
                    curve.Reverse();
                }
                return curve;
            }
        }

        /// <summary>
        /// One source edge during splitting, with its pcurve and the parameters where it is to be
        /// cut.
        /// </summary>
        private sealed class SplitSource
        {
            internal readonly Edge Edge;
            internal readonly ICurve2D Curve;
            internal readonly int DisplayIndex;
            /// <summary>
            /// Starts empty; the caller adds 0 and 1, then interior crossings, and sorts the list
            /// before trimming.
            /// </summary>
            internal readonly List<double> Parameters = new List<double>();

            internal SplitSource(Edge edge, ICurve2D curve, int displayIndex)
            {
                Edge = edge;
                Curve = curve;
                DisplayIndex = displayIndex;
            }
        }
    }
}
