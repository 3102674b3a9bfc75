/*
 * Joins loose wire ends on a curved face by adding straight UV bridge edges to a caller-owned
 * candidate edge list, which these methods change in place. TryAddHistoryBatchFaceBridgeEdges
 * collects the start and end of each candidate pcurve and gives each one a degree, the count of
 * other ends within wireTolerance in UV; degree zero marks a dangling end. Interior bridging runs
 * first: it splits a non-section candidate at the point nearest a dangling section end and bridges
 * to that split point. Only if that adds nothing are dangling ends paired with each other.
 * Failures come back as reason strings and TraceThick messages.
 */
using RalveLin;
using RalveLin.Curve2D;
using System;
using System.Collections.Generic;
namespace RalveLin.GeoObject
{
    public partial class Shell : IGeoObjectImpl
    {
        /// <summary>
        /// Prefers the vertex positions seen from this face and falls back to the 3D curve ends; on
        /// any failure both outputs stay at the origin and false is returned.
        /// </summary>
        static bool TryGetHistoryBatchOrientedEdgeModelEndpoints(Face face, Edge edge, bool reversed, out GeoPoint start, out GeoPoint end)
        {
            start = GeoPoint.Origin;
            end = GeoPoint.Origin;
            if (edge == null) return false;
            try
            {
                Vertex v0 = null, v1 = null;
                // Each vertex lookup is guarded on its own, so a throw leaves that vertex null and
                // sends control to the curve fallback instead of out of the method.
                try { v0 = edge.StartVertex(face); } catch { }
                try { v1 = edge.EndVertex(face); } catch { }
                GeoPoint p0, p1;
                // Both vertices are required; with only one, both points come from the curve, so
                // start and end never mix sources.
                if (v0 != null && v1 != null)
                {
                    p0 = v0.Position;
                    p1 = v1.Position;
                }
                else if (edge.Curve3D != null)
                {
                    p0 = edge.Curve3D.StartPoint;
                    p1 = edge.Curve3D.EndPoint;
                }
                else return false;

                // Reversal only swaps the pair: with p0 = A and p1 = B, reversed gives start = B
                // and end = A.
                if (reversed)
                {
                    start = p1;
                    end = p0;
                }
                else
                {
                    start = p0;
                    end = p1;
                }
                return true;
            }
            catch { return false; }
        }
        /// <summary>
        /// Returns true when at least one bridge was appended to candidateEdges, with added holding
        /// the count; on false, reason says which stage stopped. Bridges added by the interior pass
        /// also count in added.
        /// </summary>
        static bool TryAddHistoryBatchFaceBridgeEdges(Face face, List<Edge> candidateEdges, IReadOnlyList<Edge> sectionEdges, double wireTolerance, double modelTolerance, out int added, out string reason)
        {
            added = 0;
            reason = null;
            if (face?.Surface == null || candidateEdges == null || sectionEdges == null || sectionEdges.Count == 0)
            {
                reason = "missing bridge inputs";
                return false;
            }
            // Planar faces are refused before any endpoint work; the interior pass repeats this
            // check on its own.
            if (face.Surface is PlaneSurface)
            {
                reason = "face-local bridge is disabled for planar faces";
                return false;
            }
            List<IxviToHistoryBatchWireEndpoint> endpoints = CollectHistoryBatchWireEndpoints(face, candidateEdges, wireTolerance);
            if (endpoints.Count < 2)
            {
                reason = "not enough endpoints";
                return false;
            }
            // Degree counts every other endpoint object within wireTolerance, including the other
            // end of the same edge when that edge closes on itself; three edge ends meeting at one
            // UV point each get degree 2.
            for (int i = 0; i < endpoints.Count; ++i)
                endpoints[i].Degree = CountHistoryBatchEndpointDegree(face, endpoints, endpoints[i], wireTolerance);
            List<IxviToHistoryBatchWireEndpoint> danglingSectionEndpoints = new List<IxviToHistoryBatchWireEndpoint>();
            // This list keeps every degree-zero end, whether or not its edge is a section edge;
            // the section filter comes later.
            for (int i = 0; i < endpoints.Count; ++i)
            {
                IxviToHistoryBatchWireEndpoint endpoint = endpoints[i];
                if (endpoint != null && endpoint.Degree == 0)
                    danglingSectionEndpoints.Add(endpoint);
            }
            // A successful interior pass ends the method at once, so the pairwise pass below runs
            // only when no interior bridge was added.
            if (TryAddHistoryBatchInteriorBridgeEdges(face, candidateEdges, sectionEdges, danglingSectionEndpoints, wireTolerance, modelTolerance, out int interiorAdded, out string interiorReason) && interiorAdded > 0)
            {
                added += interiorAdded;
                TraceThick("GetRawOffset history batch added section-boundary interior bridges=" + interiorAdded.ToString() + " face=" + (face.Surface?.GetType().Name ?? "null"));
                return true;
            }
            if (!string.IsNullOrEmpty(interiorReason))
                TraceThick("GetRawOffset history batch interior bridge skipped: " + interiorReason);
            // A single dangling end has nothing left to pair with.
            if (danglingSectionEndpoints.Count < 2)
            {
                reason = "no dangling section endpoint pairs";
                return false;
            }
            double maxBridgeUvDistance = HistoryBatchMaxBridgeUvDistance(face, wireTolerance);
            // Pairing is greedy in list order; the flags stop any endpoint from taking part in two
            // bridges.
            bool[] paired = new bool[danglingSectionEndpoints.Count];
            for (int i = 0; i < danglingSectionEndpoints.Count; ++i)
            {
                if (paired[i]) continue;
                IxviToHistoryBatchWireEndpoint first = danglingSectionEndpoints[i];
                bool firstSection = IsHistoryBatchSectionEdge(face, first.Edge, sectionEdges, modelTolerance);
                int bestIndex = -1;
                double bestDistance = double.PositiveInfinity;
                double secondBestDistance = double.PositiveInfinity;
                for (int j = 0; j < danglingSectionEndpoints.Count; ++j)
                {
                    if (i == j || paired[j]) continue;
                    IxviToHistoryBatchWireEndpoint second = danglingSectionEndpoints[j];
                    // Two ends of the same edge are never joined, so an open edge is not closed
                    // onto itself.
                    if (second == null || ReferenceEquals(second.Edge, first.Edge)) continue;
                    bool secondSection = IsHistoryBatchSectionEdge(face, second.Edge, sectionEdges, modelTolerance);
                    // At least one of the two ends must lie on a section edge; two dangling ends
                    // of other edges are never bridged.
                    if (!firstSection && !secondSection) continue;
                    // Pairs that some candidate already joins are skipped, and that includes
                    // bridges appended earlier in this loop.
                    if (HistoryBatchHasCandidateEdgeBetween(face, candidateEdges, first.Uv, second.Uv, wireTolerance)) continue;
                    double uvDistance = UvDistanceOnFace(face, first.Uv, second.Uv);
                    // Keeps the nearest and second-nearest unpaired partner, so the ambiguity test
                    // below can compare them.
                    if (uvDistance < bestDistance)
                    {
                        secondBestDistance = bestDistance;
                        bestDistance = uvDistance;
                        bestIndex = j;
                    }
                    else if (uvDistance < secondBestDistance)
                    {
                        secondBestDistance = uvDistance;
                    }
                }
                // No partner, or a nearest partner beyond the UV limit, leaves this end unpaired
                // without any trace message.
                if (bestIndex < 0 || bestDistance > maxBridgeUvDistance) continue;
                // The best partner must be clearly nearer than the runner-up: with a second best
                // of 1.0, a best of 0.9 is rejected (0.9 > 0.85) while 0.8 is accepted. With a
                // single partner there is no runner-up and the test is skipped.
                if (secondBestDistance < double.PositiveInfinity && bestDistance > secondBestDistance * 0.85) continue;
                // A rejected bridge leaves both ends unpaired, so either can still be matched from
                // a later i.
                if (TryCreateHistoryBatchFaceBridgeEdge(face, first, danglingSectionEndpoints[bestIndex], wireTolerance, modelTolerance, out Edge bridge, out string bridgeReason))
                {
                    candidateEdges.Add(bridge);
                    paired[i] = true;
                    paired[bestIndex] = true;
                    added++;
                }
                else
                    TraceThick("GetRawOffset history batch bridge edge rejected: " + bridgeReason);
            }
            if (added == 0)
            {
                reason = "no safe bridge pair found";
                return false;
            }
            return true;
        }
        /// <summary>
        /// Runs up to maxPasses passes and adds at most one bridge per pass: the best dangling
        /// section end across all candidates, linked to an interior point of a non-section
        /// candidate that is split there first. Returns true if any pass added a bridge; reason is
        /// set only when none was added.
        /// </summary>
        static bool TryAddHistoryBatchInteriorBridgeEdges(Face face, List<Edge> candidateEdges, IReadOnlyList<Edge> sectionEdges, IReadOnlyList<IxviToHistoryBatchWireEndpoint> initialDangling, double wireTolerance, double modelTolerance, out int added, out string reason)
        {
            added = 0;
            reason = null;
            if (face?.Surface == null || candidateEdges == null || sectionEdges == null || sectionEdges.Count == 0)
            {
                reason = "missing interior bridge inputs";
                return false;
            }
            if (face.Surface is PlaneSurface)
            {
                reason = "interior bridge is disabled for planar faces";
                return false;
            }
            double maxUvDistance = HistoryBatchMaxInteriorBridgeUvDistance(face, wireTolerance);
            double maxModelDistance = HistoryBatchMaxInteriorBridgeModelDistance(face, modelTolerance);
            // The pass limit is twice the section edge count, clamped to 2..8: one section edge
            // allows 2 passes, three allow 6, five or more allow 8.
            int maxPasses = Math.Max(2, Math.Min(8, sectionEdges.Count * 2));
            for (int pass = 0; pass < maxPasses; ++pass)
            {
                List<IxviToHistoryBatchWireEndpoint> endpoints;
                // On the first pass the caller's dangling list is copied, and its degrees are
                // taken as already computed. Later passes must recollect, because each earlier
                // pass split an edge and appended a bridge.
                if (pass == 0 && initialDangling != null)
                    endpoints = new List<IxviToHistoryBatchWireEndpoint>(initialDangling);
                else
                    endpoints = CollectHistoryBatchWireEndpoints(face, candidateEdges, wireTolerance);
                if (pass != 0)
                {
                    for (int i = 0; i < endpoints.Count; ++i)
                        endpoints[i].Degree = CountHistoryBatchEndpointDegree(face, endpoints, endpoints[i], wireTolerance);
                }

                IxviToHistoryBatchWireEndpoint bestFirst = null;
                Edge bestTarget = null;
                ICurve2D bestTargetCurve = null;
                double bestParameter = 0.0;
                GeoPoint2D bestTargetUv = GeoPoint2D.Origin;
                double bestScore = double.PositiveInfinity;
                double bestUvDistance = double.PositiveInfinity;
                double bestModelDistance = double.PositiveInfinity;
                for (int i = 0; i < endpoints.Count; ++i)
                {
                    IxviToHistoryBatchWireEndpoint first = endpoints[i];
                    // Only dangling ends on section edges may start an interior bridge.
                    if (first == null || first.Degree != 0) continue;
                    if (!IsHistoryBatchSectionEdge(face, first.Edge, sectionEdges, modelTolerance)) continue;
                    if (!TryFindHistoryBatchInteriorBridgeTarget(face, candidateEdges, sectionEdges, first, wireTolerance, modelTolerance, maxUvDistance, maxModelDistance,
                            out Edge target, out ICurve2D targetCurve, out double parameter, out GeoPoint2D targetUv, out double uvDistance, out double modelDistance))
                        continue;
                    // Model distance is scaled into UV units before it is added: with maxUv 0.12,
                    // maxModel 4, uv 0.05 and model 2, score = 0.05 + 0.5 × 0.12 = 0.11.
                    double score = uvDistance + modelDistance / Math.Max(maxModelDistance, Precision.eps) * maxUvDistance;
                    if (score >= bestScore) continue;
                    bestFirst = first;
                    bestTarget = target;
                    bestTargetCurve = targetCurve;
                    bestParameter = parameter;
                    bestTargetUv = targetUv;
                    bestScore = score;
                    bestUvDistance = uvDistance;
                    bestModelDistance = modelDistance;
                }

                // A pass that finds no target ends the loop early; the result then reflects only
                // earlier passes.
                if (bestFirst == null || bestTarget == null || bestTargetCurve == null)
                {
                    if (added == 0)
                        reason = "no section endpoint near a boundary interior";
                    return added > 0;
                }
                // The target is split before the bridge is built, so the bridge end lands on the
                // shared end of the two new pieces. If the bridge then fails, the split stays in
                // the list.
                if (!TrySplitHistoryBatchCandidateEdgeAtParameter(face, candidateEdges, bestTarget, bestTargetCurve, bestParameter, bestTargetUv, modelTolerance, out string splitReason))
                {
                    if (added == 0)
                        reason = "boundary split failed: " + splitReason;
                    return added > 0;
                }
                // The new endpoint sits at the split UV, and its model point is evaluated on the
                // surface rather than taken from the edge.
                IxviToHistoryBatchWireEndpoint targetEndpoint = new IxviToHistoryBatchWireEndpoint
                {
                    Edge = bestTarget,
                    Uv = bestTargetUv,
                    Point = face.Surface.PointAt(bestTargetUv),
                    IsStart = false,
                    Degree = 0
                };
                if (!TryCreateHistoryBatchFaceBridgeEdge(face, bestFirst, targetEndpoint, wireTolerance, modelTolerance, out Edge bridge, out string bridgeReason))
                {
                    if (added == 0)
                        reason = "interior bridge failed: " + bridgeReason;
                    return added > 0;
                }
                // On the next pass, the recollected endpoints put both split pieces and this
                // bridge end at the same UV point, so the bridged section end no longer has degree
                // zero.
                candidateEdges.Add(bridge);
                added++;
                TraceThick("GetRawOffset history batch section-boundary bridge uv=" + bestUvDistance.ToString("R") + " model=" + bestModelDistance.ToString("R") + " parameter=" + bestParameter.ToString("R") + " face=" + (face.Surface?.GetType().Name ?? "null"));
            }
            reason = added > 0 ? null : "interior bridge pass limit reached without additions";
            return added > 0;
        }
        /// <summary>
        /// Projects the endpoint's UV onto the pcurve of each other non-section candidate and keeps
        /// the lowest-scoring interior foot point within both distance caps. Ties keep the earlier
        /// candidate because only a strictly lower score replaces the best.
        /// </summary>
        static bool TryFindHistoryBatchInteriorBridgeTarget(Face face, IReadOnlyList<Edge> candidateEdges, IReadOnlyList<Edge> sectionEdges, IxviToHistoryBatchWireEndpoint endpoint, double wireTolerance, double modelTolerance, double maxUvDistance, double maxModelDistance, out Edge bestTarget, out ICurve2D bestTargetCurve, out double bestParameter, out GeoPoint2D bestTargetUv, out double bestUvDistance, out double bestModelDistance)
        {
            bestTarget = null;
            bestTargetCurve = null;
            bestParameter = 0.0;
            bestTargetUv = GeoPoint2D.Origin;
            bestUvDistance = double.PositiveInfinity;
            bestModelDistance = double.PositiveInfinity;
            if (face?.Surface == null || candidateEdges == null || endpoint == null) return false;

            for (int i = 0; i < candidateEdges.Count; ++i)
            {
                Edge target = candidateEdges[i];
                if (target == null || ReferenceEquals(target, endpoint.Edge)) continue;
                if (IsHistoryBatchSectionEdge(face, target, sectionEdges, modelTolerance)) continue;
                ICurve2D targetCurve = null;
                try { targetCurve = target.Curve2D(face); } catch { }
                if (targetCurve == null) continue;
                try
                {
                    double parameter = targetCurve.PositionOf(endpoint.Uv);
                    // Feet within 1e-6 of either parameter end are dropped, so a split always
                    // yields two pieces of nonzero parameter length.
                    if (double.IsNaN(parameter) || double.IsInfinity(parameter) || parameter <= 1.0e-6 || parameter >= 1.0 - 1.0e-6) continue;
                    parameter = Clamp01(parameter);
                    GeoPoint2D targetUv = targetCurve.PointAt(parameter);
                    if (HistoryBatchHasCandidateEdgeBetween(face, candidateEdges, endpoint.Uv, targetUv, wireTolerance)) continue;
                    double uvDistance = UvDistanceOnFace(face, endpoint.Uv, targetUv);
                    // A foot within wireTolerance means the end already touches that edge; a foot
                    // beyond the UV cap is too far to bridge.
                    if (uvDistance <= wireTolerance || uvDistance > maxUvDistance) continue;
                    GeoPoint targetPoint = face.Surface.PointAt(targetUv);
                    double modelDistance = targetPoint | endpoint.Point;
                    if (modelDistance > maxModelDistance) continue;
                    double score = uvDistance + modelDistance / Math.Max(maxModelDistance, Precision.eps) * maxUvDistance;
                    // The current best score is rebuilt from the stored distances; the infinities
                    // set at the start make it infinite, so the first valid target always wins.
                    double bestScore = bestUvDistance + bestModelDistance / Math.Max(maxModelDistance, Precision.eps) * maxUvDistance;
                    if (score >= bestScore) continue;
                    bestTarget = target;
                    bestTargetCurve = targetCurve;
                    bestParameter = parameter;
                    bestTargetUv = targetUv;
                    bestUvDistance = uvDistance;
                    bestModelDistance = modelDistance;
                }
                catch { }
            }
            return bestTarget != null;
        }
        /// <summary>
        /// Replaces target in candidateEdges with its two pieces at the same index, so list order
        /// is kept. If either piece cannot be made, false is returned and the list is untouched.
        /// </summary>
        static bool TrySplitHistoryBatchCandidateEdgeAtParameter(Face face, List<Edge> candidateEdges, Edge target, ICurve2D targetCurve, double parameter, GeoPoint2D targetUv, double tolerance, out string reason)
        {
            reason = null;
            if (face?.Surface == null || candidateEdges == null || target == null || targetCurve == null)
            {
                reason = "missing split inputs";
                return false;
            }
            parameter = Clamp01(parameter);
            // The parameter is checked again here so a split always has two parts of nonzero
            // length.
            if (parameter <= 1.0e-6 || parameter >= 1.0 - 1.0e-6)
            {
                reason = "split parameter is not interior";
                return false;
            }
            int oldIndex = candidateEdges.IndexOf(target);
            // The target must be in the list by identity or equality; a stale reference left by an
            // earlier split fails here.
            if (oldIndex < 0)
            {
                reason = "target edge is not a candidate";
                return false;
            }
            // A single pave at the split point is shared by both pieces, so their common end is
            // built from the same data.
            List<BRepSectionBoundaryPave> splitPaves = new List<BRepSectionBoundaryPave>
            {
                new BRepSectionBoundaryPave(face, target, 0.0, parameter, targetUv)
            };
            if (!TryCreateHistoryBatchBoundaryPiece(face, target, targetCurve, 0.0, parameter, splitPaves, tolerance, out Edge firstPiece, out reason))
                return false;
            if (!TryCreateHistoryBatchBoundaryPiece(face, target, targetCurve, parameter, 1.0, splitPaves, tolerance, out Edge secondPiece, out reason))
                return false;

            // Removal happens only after both pieces were built, so a failure above leaves
            // candidateEdges as it was.
            candidateEdges.RemoveAt(oldIndex);
            int insertAt = oldIndex;
            // Pieces may come back null and are skipped; with both present and target at index 3,
            // the first piece goes to 3 and the second to 4.
            if (firstPiece != null) candidateEdges.Insert(insertAt++, firstPiece);
            if (secondPiece != null) candidateEdges.Insert(insertAt++, secondPiece);
            if (firstPiece == null && secondPiece == null)
            {
                reason = "split produced no candidate pieces";
                return false;
            }
            return true;
        }
        /// <summary>
        /// Sets the UV cap for interior bridges at 12% of the larger UV extent side, and at least
        /// 20 × tolerance: a 2 × 0.5 extent with tolerance 0.01 gives max(0.2, 0.24) = 0.24.
        /// </summary>
        static double HistoryBatchMaxInteriorBridgeUvDistance(Face face, double tolerance)
        {
            double diagonal = 1.0;
            try
            {
                BoundingRect extent = face.Area.GetExtent();
                diagonal = Math.Max(extent.Width, extent.Height);
                if (diagonal <= Precision.eps)
                    diagonal = Math.Sqrt(extent.Width * extent.Width + extent.Height * extent.Height);
            }
            catch { }
            // A degenerate, failed or non-finite extent falls back to a unit diagonal.
            if (diagonal <= Precision.eps || double.IsNaN(diagonal) || double.IsInfinity(diagonal)) diagonal = 1.0;
            return Math.Max(tolerance * 20.0, diagonal * 0.12);
        }
        /// <summary>
        /// Sets the model cap at 4% of the largest distance between surface points at the four UV
        /// extent corners, and at least 100 × tolerance: a spread of 50 with tolerance 0.001 gives
        /// max(0.1, 2.0) = 2.0.
        /// </summary>
        static double HistoryBatchMaxInteriorBridgeModelDistance(Face face, double tolerance)
        {
            double diagonal = 1.0;
            try
            {
                BoundingRect extent = face.Area.GetExtent();
                GeoPoint[] samples = new GeoPoint[]
                {
                    face.Surface.PointAt(new GeoPoint2D(extent.Left, extent.Bottom)),
                    face.Surface.PointAt(new GeoPoint2D(extent.Right, extent.Bottom)),
                    face.Surface.PointAt(new GeoPoint2D(extent.Right, extent.Top)),
                    face.Surface.PointAt(new GeoPoint2D(extent.Left, extent.Top))
                };
                diagonal = 0.0;
                for (int i = 0; i < samples.Length; ++i)
                {
                    for (int j = i + 1; j < samples.Length; ++j)
                        diagonal = Math.Max(diagonal, samples[i] | samples[j]);
                }
            }
            catch { }
            if (diagonal <= Precision.eps || double.IsNaN(diagonal) || double.IsInfinity(diagonal)) diagonal = 1.0;
            double toleranceScale = Math.Abs(tolerance);
            // A zero or non-finite tolerance is replaced by 1000 × eps, which makes the floor
            // 100000 × eps.
            if (toleranceScale <= Precision.eps || double.IsNaN(toleranceScale) || double.IsInfinity(toleranceScale))
                toleranceScale = Precision.eps * 1000.0;
            return Math.Max(toleranceScale * 100.0, diagonal * 0.04);
        }
        /// <summary>
        /// Yields two endpoints per candidate that has a pcurve on this face, start then end, in
        /// candidate order; edges without a pcurve are left out with no message.
        /// </summary>
        static List<IxviToHistoryBatchWireEndpoint> CollectHistoryBatchWireEndpoints(Face face, IReadOnlyList<Edge> candidateEdges, double tolerance)
        {
            List<IxviToHistoryBatchWireEndpoint> endpoints = new List<IxviToHistoryBatchWireEndpoint>();
            if (face == null || candidateEdges == null) return endpoints;
            for (int i = 0; i < candidateEdges.Count; ++i)
            {
                Edge edge = candidateEdges[i];
                if (edge == null) continue;
                ICurve2D curve2D = null;
                try { curve2D = edge.Curve2D(face); } catch { }
                if (curve2D == null) continue;
                AddHistoryBatchWireEndpoint(face, endpoints, edge, curve2D.StartPoint, true, tolerance);
                AddHistoryBatchWireEndpoint(face, endpoints, edge, curve2D.EndPoint, false, tolerance);
            }
            return endpoints;
        }
        /// <summary>
        /// An endpoint whose surface point cannot be evaluated is left out silently, so an edge can
        /// contribute only one end.
        /// </summary>
        static void AddHistoryBatchWireEndpoint(Face face, List<IxviToHistoryBatchWireEndpoint> endpoints, Edge edge, GeoPoint2D uv, bool isStart, double tolerance)
        {
            if (endpoints == null || face?.Surface == null || edge == null) return;
            try
            {
                GeoPoint point = face.Surface.PointAt(uv);
                endpoints.Add(new IxviToHistoryBatchWireEndpoint
                {
                    Edge = edge,
                    Uv = uv,
                    Point = point,
                    IsStart = isStart
                });
            }
            catch { }
        }
        /// <summary>
        /// Counts other endpoint objects, not edges, within tolerance in UV; target itself is
        /// skipped by reference.
        /// </summary>
        static int CountHistoryBatchEndpointDegree(Face face, IReadOnlyList<IxviToHistoryBatchWireEndpoint> endpoints, IxviToHistoryBatchWireEndpoint target, double tolerance)
        {
            if (endpoints == null || target == null) return 0;
            int degree = 0;
            for (int i = 0; i < endpoints.Count; ++i)
            {
                IxviToHistoryBatchWireEndpoint other = endpoints[i];
                if (other == null || ReferenceEquals(other, target)) continue;
                if (UvDistanceOnFace(face, other.Uv, target.Uv) <= tolerance)
                    ++degree;
            }
            return degree;
        }
        /// <summary>
        /// The pairing cap is 45% of the larger UV extent side, much wider than the 12% interior
        /// cap: a 2 × 0.5 extent gives 0.9.
        /// </summary>
        static double HistoryBatchMaxBridgeUvDistance(Face face, double tolerance)
        {
            double diagonal = 1.0;
            try
            {
                BoundingRect extent = face.Area.GetExtent();
                diagonal = Math.Max(extent.Width, extent.Height);
                if (diagonal <= Precision.eps)
                    diagonal = Math.Sqrt(extent.Width * extent.Width + extent.Height * extent.Height);
            }
            catch { }
            if (diagonal <= Precision.eps || double.IsNaN(diagonal) || double.IsInfinity(diagonal)) diagonal = 1.0;
            return Math.Max(tolerance * 20.0, diagonal * 0.45);
        }
        /// <summary>
        /// Treats two UV points as joined when some candidate pcurve runs between them in either
        /// direction, with its two end errors summing to at most 2 × tolerance: with tolerance
        /// 0.01, errors of 0.012 and 0.005 (0.017) count as joined.
        /// </summary>
        static bool HistoryBatchHasCandidateEdgeBetween(Face face, IReadOnlyList<Edge> candidateEdges, GeoPoint2D first, GeoPoint2D second, double tolerance)
        {
            if (candidateEdges == null) return false;
            for (int i = 0; i < candidateEdges.Count; ++i)
            {
                Edge edge = candidateEdges[i];
                if (edge == null) continue;
                ICurve2D curve2D = null;
                try { curve2D = edge.Curve2D(face); } catch { }
                if (curve2D == null) continue;
                double direct = UvDistanceOnFace(face, curve2D.StartPoint, first) + UvDistanceOnFace(face, curve2D.EndPoint, second);
                double swapped = UvDistanceOnFace(face, curve2D.StartPoint, second) + UvDistanceOnFace(face, curve2D.EndPoint, first);
                if (Math.Min(direct, swapped) <= tolerance * 2.0)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Builds a bridge whose pcurve is a straight UV line and whose 3D curve is that line
        /// lifted onto the face surface. The ends are snapped to the endpoint model points, the
        /// result is checked against the surface, and new vertices are made. The edge is only
        /// returned; callers add it to their list.
        /// </summary>
        static bool TryCreateHistoryBatchFaceBridgeEdge(Face face, IxviToHistoryBatchWireEndpoint first, IxviToHistoryBatchWireEndpoint second, double wireTolerance, double modelTolerance, out Edge bridge, out string reason)
        {
            bridge = null;
            reason = null;
            if (face?.Surface == null || first == null || second == null)
            {
                reason = "missing bridge endpoint";
                return false;
            }
            // Endpoints already within wireTolerance would give a degenerate bridge.
            if (UvDistanceOnFace(face, first.Uv, second.Uv) <= wireTolerance)
            {
                reason = "bridge endpoints already coincide";
                return false;
            }
            try
            {
                ICurve2D curve2D = new Line2D(first.Uv, second.Uv);
                ICurve curve3D = new SurfaceCurve(face.Surface, curve2D.Clone());
                if (curve3D == null)
                {
                    reason = "could not create bridge curve";
                    return false;
                }
                // Snapping may throw and is ignored; the surface check below decides whether the
                // curve is still usable.
                try { curve3D.StartPoint = first.Point; } catch { }
                try { curve3D.EndPoint = second.Point; } catch { }
                // The check runs after snapping, because moving the ends can pull the 3D curve
                // away from the lifted pcurve.
                if (!HistoryBatchBridgeCurveOnFace(face, curve3D, curve2D, modelTolerance, out double maxGap))
                {
                    reason = "bridge surface gap=" + maxGap.ToString("R");
                    return false;
                }
                Vertex v0 = new Vertex(first.Point);
                Vertex v1 = new Vertex(second.Point);
                // UV positions are recorded on the vertices for this face, so later lookups on the
                // face need no projection.
                try { v0.AddPositionOnFace(face, first.Uv); } catch { }
                try { v1.AddPositionOnFace(face, second.Uv); } catch { }
                bridge = new Edge(null, curve3D, face, curve2D, true);
                bridge.SetVertices(v0, v1);
                return true;
            }
            catch (Exception ex)
            {
                reason = "bridge exception=" + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Compares surface(pcurve(t)) with curve3D(t) at t = 0, 0.5 and 1 against max(10 ×
        /// PcurveSurfaceConsistencyTolerance, 1e-5). maxGap holds the largest gap seen before any
        /// failure, or infinity after a throw.
        /// </summary>
        static bool HistoryBatchBridgeCurveOnFace(Face face, ICurve curve3D, ICurve2D curve2D, double tolerance, out double maxGap)
        {
            maxGap = double.PositiveInfinity;
            if (face?.Surface == null || curve3D == null || curve2D == null) return false;
            double limit = Math.Max(PcurveSurfaceConsistencyTolerance(tolerance) * 10.0, 1.0e-5);
            maxGap = 0.0;
            double[] parameters = { 0.0, 0.5, 1.0 };
            for (int i = 0; i < parameters.Length; ++i)
            {
                try
                {
                    GeoPoint surfacePoint = face.Surface.PointAt(curve2D.PointAt(parameters[i]));
                    GeoPoint curvePoint = curve3D.PointAt(parameters[i]);
                    double distance = surfacePoint | curvePoint;
                    if (distance > maxGap) maxGap = distance;
                    if (distance > limit) return false;
                }
                catch
                {
                    maxGap = double.PositiveInfinity;
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Applies only to pcurves on a SurfaceOfLinearExtrusion. It asks the extrusion for an iso
        /// pcurve between the same UV ends and installs it on whichever side of the edge uses this
        /// face. True is returned once a candidate exists, even if installing it threw.
        /// </summary>
        static bool TryCanonicalizeHistoryBatchSourcePcurve(Face face, Edge edge, ICurve2D source2D, double tolerance, out ICurve2D canonical)
        {
            canonical = null;
            SurfaceOfLinearExtrusion extrusion = face?.Surface as SurfaceOfLinearExtrusion;
            if (extrusion == null || edge?.Curve3D == null || source2D == null) return false;
            // Line2D pcurves are left as they are and report false.
            if (source2D is Line2D) return false;
            GeoPoint2D startUv, endUv;
            try
            {
                startUv = source2D.StartPoint;
                endUv = source2D.EndPoint;
            }
            catch { return false; }
            ICurve2D candidate = extrusion.IxviToTryMakeCanonicalIsoPcurve(edge.Curve3D, startUv, endUv, PcurveVertexSyncTolerance(tolerance));
            if (candidate == null) return false;
            canonical = candidate;
            try
            {
                // The existing orientation flag is reused so that replacing the pcurve does not
                // flip the edge on this face.
                bool forward = edge.Forward(face);
                // If the face is neither primary nor secondary, the canonical curve is returned
                // but not installed.
                if (ReferenceEquals(edge.PrimaryFace, face))
                    edge.SetPrimary(face, canonical, forward);
                else if (ReferenceEquals(edge.SecondaryFace, face))
                    edge.SetSecondary(face, canonical, forward);
            }
            catch { }
            TraceThick("GetRawOffset history batch source pcurve canonicalized face=" + (face.Surface?.GetType().Name ?? "null") +
                " curve=" + (edge.Curve3D?.GetType().Name ?? "null") +
                " old=" + source2D.GetType().Name +
                " start=" + canonical.StartPoint.x.ToString("R") + "," + canonical.StartPoint.y.ToString("R") +
                " end=" + canonical.EndPoint.x.ToString("R") + "," + canonical.EndPoint.y.ToString("R"));
            return true;
        }
    }
}
