/*
 * Builds boundary pave records and replacement face loops for a batch of section edges that trim
 * faces. A pave links a parameter on a section edge to a point on a face boundary edge. The
 * endpoint helpers add paves for the ends of an open edge or the ends of a section, reject matches
 * that are too far in both uv and model space, and skip near-duplicates. Section candidates can be
 * cloned with their own pcurves and have their paves remapped onto a sub-range.
 * TryBuildHistoryBatchFaceTrim collects the open and section edges of one face and checks they lie
 * on one loop. It then tries wire building, bridge edges and a greedy ordered walk until a loop is
 * selected, and records the face's old and new outline and holes.
 */
using RalveLin.Attribute;
using RalveLin.Curve2D;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// <para xml:lang="ja">シェル(閉じた面の集合)を表します</para>
    /// <para xml:lang="en">Represents a shell(a closed set of faces)</para>
    /// </summary>
    public partial class Shell:IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Adds up to two paves, one at the start and one at the end of the open edge's pcurve on
        /// this face, with fallback boundary parameters 0 and 1. Nothing is added when an input is
        /// missing or the open edge has no pcurve on the face.
        /// </summary>
        private static void AddHistoryBatchOpenEdgeEndpointPaves(List<BRepSectionBoundaryPave> paves, Face face, Edge openEdge, Edge section, double tolerance)
        {
            if (paves == null || face?.Surface == null || openEdge == null || section?.Curve3D == null) return;
            ICurve2D openCurve;
            // A throwing pcurve lookup is treated like a missing pcurve, so the caller's batch
            // carries on without these paves.
            try { openCurve = openEdge.Curve2D(face); }
            catch { return; }
            if (openCurve == null) return;
            AddHistoryBatchOpenEdgeEndpointPave(paves, face, openEdge, openCurve, section, openCurve.StartPoint, 0.0, tolerance);
            AddHistoryBatchOpenEdgeEndpointPave(paves, face, openEdge, openCurve, section, openCurve.EndPoint, 1.0, tolerance);
        }

        /// <summary>
        /// Projects boundaryPoint, an open-edge endpoint in the face's uv space, onto the section's
        /// pcurve and records a pave when the projected point is close enough. Any exception inside
        /// the body drops this single pave silently and leaves the list unchanged.
        /// </summary>
        private static void AddHistoryBatchOpenEdgeEndpointPave(List<BRepSectionBoundaryPave> paves, Face face, Edge openEdge, ICurve2D boundaryCurve, Edge section, GeoPoint2D boundaryPoint, double fallbackBoundaryParameter, double tolerance)
        {
            try
            {
                ICurve2D sectionCurve = null;
                try { sectionCurve = section.Curve2D(face); }
                catch { }
                if (sectionCurve == null) return;

                GeoPoint boundaryModel = face.Surface.PointAt(boundaryPoint);
                double sectionParameter = double.NaN;
                // PositionOf is tried first. If IsValidUnitParameter rejects its result, the
                // closest-parameter search is used instead; its distance output is ignored because
                // the distance is re-measured below.
                try { sectionParameter = sectionCurve.PositionOf(boundaryPoint); }
                catch { sectionParameter = double.NaN; }
                if (!IsValidUnitParameter(sectionParameter) &&
                    BRepSectionPaveBuilder.TryCurve2DClosestParameter(sectionCurve, boundaryPoint, out double projected, out double ignored))
                    sectionParameter = projected;
                if (!IsValidUnitParameter(sectionParameter))
                {
                    TraceThick("GetRawOffset history batch endpoint pave rejected: pcurve parameter invalid face=" + (face.Surface?.GetType().Name ?? "null"));
                    return;
                }

                // The clamped parameter is both stored in the pave and used for the distance
                // checks, so the acceptance test refers to the same point that is recorded.
                sectionParameter = Clamp01(sectionParameter);
                GeoPoint2D sectionPoint = sectionCurve.PointAt(sectionParameter);
                double uvDistance = UvDistanceOnFace(face, sectionPoint, boundaryPoint);
                GeoPoint sectionModel = face.Surface.PointAt(sectionPoint);
                double modelDistance = sectionModel | boundaryModel;
                // The limits are maxUv = max(10 × VirtualBoundaryNodeTolerance(tolerance), 1e-6)
                // and maxModel = max(PcurveSurfaceConsistencyTolerance(tolerance), 3 × tolerance).
                // For tolerance 0.01, maxModel is at least 0.03.
                double maxUv = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 10.0, 1e-6);
                double maxModel = Math.Max(PcurveSurfaceConsistencyTolerance(tolerance), tolerance * 3.0);
                // Rejection needs both distances over their limits, so passing either test is
                // enough. For example, with tolerance 0.01, a uv gap far above maxUv is still
                // accepted when the model gap is 0.02.
                if (uvDistance > maxUv && modelDistance > maxModel)
                {
                    TraceThick("GetRawOffset history batch endpoint pave rejected pcurveDistance=" + uvDistance.ToString("R") + " modelDistance=" + modelDistance.ToString("R") + " maxUv=" + maxUv.ToString("R") + " maxModel=" + maxModel.ToString("R") + " face=" + (face.Surface?.GetType().Name ?? "null"));
                    return;
                }

                // The boundary parameter defaults to 0 for the start endpoint or 1 for the end
                // endpoint. It is refined from PositionOf on the boundary curve only when that
                // value is valid, and the refined value is clamped.
                double boundaryParameter = fallbackBoundaryParameter;
                try
                {
                    double boundaryPosition = boundaryCurve.PositionOf(boundaryPoint);
                    if (IsValidUnitParameter(boundaryPosition))
                        boundaryParameter = Clamp01(boundaryPosition);
                }
                catch { }

                // A pave counts as a duplicate when it has the same boundary edge by reference and
                // a section parameter within 1e-7. The boundary parameter is not compared, so the
                // first pave added wins.
                for (int i = 0; i < paves.Count; i++)
                {
                    BRepSectionBoundaryPave existing = paves[i];
                    if (ReferenceEquals(existing.BoundaryEdge, openEdge) && Math.Abs(existing.SectionParameter - sectionParameter) <= 1e-7)
                        return;
                }

                paves.Add(new BRepSectionBoundaryPave(face, openEdge, sectionParameter, boundaryParameter, boundaryPoint));
                TraceThick("GetRawOffset history batch endpoint pave added section=" + sectionParameter.ToString("R") + " boundary=" + boundaryParameter.ToString("R") + " face=" + (face.Surface?.GetType().Name ?? "null"));
            }
            catch
            {
            }
        }

        /// <summary>
        /// Adds paves for the section's start (parameter 0) and end (parameter 1). Each end is
        /// matched to the nearest boundary edge of the face rather than to a given open edge.
        /// </summary>
        private static void AddHistoryBatchSectionEndpointBoundaryPaves(List<BRepSectionBoundaryPave> paves, Face face, Edge section, double tolerance)
        {
            AddHistoryBatchSectionEndpointBoundaryPave(paves, face, section, 0.0, tolerance);
            AddHistoryBatchSectionEndpointBoundaryPave(paves, face, section, 1.0, tolerance);
        }

        /// <summary>
        /// Evaluates the section pcurve at sectionParameter and searches the pcurves of all edges
        /// in face.AllEdges for the closest point. The smallest uv distance wins, with model
        /// distance breaking near-ties. A pave is added only when the winner passes the same
        /// uv-or-model limits as the open-edge endpoint case.
        /// </summary>
        private static void AddHistoryBatchSectionEndpointBoundaryPave(List<BRepSectionBoundaryPave> paves, Face face, Edge section, double sectionParameter, double tolerance)
        {
            if (paves == null || face?.Surface == null || section?.Curve3D == null) return;
            try
            {
                ICurve2D sectionCurve = null;
                try { sectionCurve = section.Curve2D(face); }
                catch { }
                if (sectionCurve == null) return;

                GeoPoint2D queryPoint = sectionCurve.PointAt(sectionParameter);
                Edge[] candidates = face.AllEdges;
                if (candidates == null) return;

                Edge best = null;
                GeoPoint2D bestBoundaryPoint = queryPoint;
                double bestBoundaryParameter = 0.0;
                double bestDistance = double.PositiveInfinity;
                double bestModelDistance = double.PositiveInfinity;

                // Edges without a pcurve on this face, or whose projection throws, are skipped one
                // by one so that they do not end the search.
                for (int ci = 0; ci < candidates.Length; ci++)
                {
                    Edge edge = candidates[ci];
                    if (edge == null) continue;
                    ICurve2D edgeCurve = null;
                    try { edgeCurve = edge.Curve2D(face); }
                    catch { }
                    if (edgeCurve == null) continue;
                    try
                    {
                        if (!BRepSectionPaveBuilder.TryCurve2DClosestParameter(edgeCurve, queryPoint, out double boundaryParameter, out double uvDistance))
                            continue;
                        boundaryParameter = Clamp01(boundaryParameter);
                        GeoPoint2D boundaryPoint = edgeCurve.PointAt(boundaryParameter);
                        // The uv distance from TryCurve2DClosestParameter is replaced by
                        // UvDistanceOnFace measured at the clamped parameter, so all candidates
                        // are compared at points that actually lie on their curves.
                        uvDistance = UvDistanceOnFace(face, boundaryPoint, queryPoint);
                        GeoPoint queryModel = face.Surface.PointAt(queryPoint);
                        GeoPoint boundaryModel = face.Surface.PointAt(boundaryPoint);
                        double modelDistance = queryModel | boundaryModel;
                        // A candidate replaces the current best when its uv distance is strictly
                        // smaller. When the two uv distances differ by at most Precision.eps, the
                        // candidate wins only with a smaller model distance. For example, two
                        // edges both 0.0 away in uv are decided by their model gaps.
                        if (uvDistance < bestDistance ||
                            Math.Abs(uvDistance - bestDistance) <= Precision.eps && modelDistance < bestModelDistance)
                        {
                            bestDistance = uvDistance;
                            bestModelDistance = modelDistance;
                            best = edge;
                            bestBoundaryPoint = boundaryPoint;
                            bestBoundaryParameter = boundaryParameter;
                        }
                    }
                    catch { }
                }

                double maxUv = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 10.0, 1e-6);
                double maxModel = Math.Max(PcurveSurfaceConsistencyTolerance(tolerance), tolerance * 3.0);
                // best stays null when no edge yielded a projection. Otherwise the match is
                // rejected only when both distances exceed their limits.
                if (best == null ||
                    bestDistance > maxUv && bestModelDistance > maxModel)
                {
                    TraceThick("GetRawOffset history batch section endpoint boundary pave rejected distance=" + bestDistance.ToString("R") + " max=" + maxUv.ToString("R") + " modelDistance=" + bestModelDistance.ToString("R") + " maxModel=" + maxModel.ToString("R") + " section=" + sectionParameter.ToString("R") + " face=" + (face.Surface?.GetType().Name ?? "null"));
                    return;
                }

                // Duplicates are detected by the same boundary edge and a section parameter within
                // 1e-7; an existing pave suppresses the new one.
                for (int i = 0; i < paves.Count; i++)
                {
                    BRepSectionBoundaryPave existing = paves[i];
                    if (ReferenceEquals(existing.BoundaryEdge, best) && Math.Abs(existing.SectionParameter - sectionParameter) <= 1e-7)
                        return;
                }

                paves.Add(new BRepSectionBoundaryPave(face, best, sectionParameter, bestBoundaryParameter, bestBoundaryPoint));
                TraceThick("GetRawOffset history batch section endpoint boundary pave added section=" + sectionParameter.ToString("R") + " boundary=" + bestBoundaryParameter.ToString("R") + " distance=" + bestDistance.ToString("R") + " modelDistance=" + bestModelDistance.ToString("R") + " face=" + (face.Surface?.GetType().Name ?? "null"));
            }
            catch
            {
            }
        }

        /// <summary>
        /// Builds a new ownerless Edge on a Clone of the source 3D curve, with new vertices at the
        /// curve's ends. Both face pcurves are cloned and attached with the source's per-face
        /// Forward orientation. Returns null when either pcurve is missing or any step throws. The
        /// two pave lists are passed to the new candidate as the same references.
        /// </summary>
        private static BRepSectionEdgeCandidate CloneHistoryBatchSectionCandidate(BRepSectionEdgeCandidate source)
        {
            if (source?.Edge?.Curve3D == null || source.FirstFace == null || source.SecondFace == null) return null;
            try
            {
                ICurve curve = source.Edge.Curve3D.Clone();
                Edge section = new Edge((IGeoObject)null, curve);
                section.SetVertices(new Vertex(curve.StartPoint), new Vertex(curve.EndPoint));
                ICurve2D first = source.Edge.Curve2D(source.FirstFace)?.Clone();
                ICurve2D second = source.Edge.Curve2D(source.SecondFace)?.Clone();
                if (first == null || second == null) return null;
                // Both cloned pcurves are rebound to the new 3D curve before they are attached as
                // primary and secondary on the section edge.
                RebindProjectedPcurveToCurve(first, curve);
                RebindProjectedPcurveToCurve(second, curve);
                section.SetPrimary(source.FirstFace, first, source.Edge.Forward(source.FirstFace));
                section.SetSecondary(source.SecondFace, second, source.Edge.Forward(source.SecondFace));
                return new BRepSectionEdgeCandidate(
                    source.FirstFace,
                    source.SecondFace,
                    section,
                    source.MaxSurfaceGap,
                    source.FirstBoundaryPaves,
                    source.SecondBoundaryPaves);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Restricts the candidate's paves to the span between the averaged start and end section
        /// parameters of the two faces' split paves, then adds the split paves themselves at 0 and
        /// 1. The candidate is returned unchanged when any input is null, either average is
        /// invalid, or the span is at most 1e-10. The new candidate keeps the original Edge.
        /// </summary>
        private static BRepSectionEdgeCandidate RemapHistoryBatchSectionCandidatePaves(BRepSectionEdgeCandidate candidate, IxviToBoundarySplitPaves firstPaves, IxviToBoundarySplitPaves secondPaves)
        {
            if (candidate == null || firstPaves == null || secondPaves == null) return candidate;
            // Example: start paves at 0.18 and 0.22 average to 0.2, and end paves at 0.58 and 0.62
            // average to 0.6, so the kept range is 0.2 to 0.6.
            double start = AverageSectionParameter(firstPaves.StartPave, secondPaves.StartPave);
            double end = AverageSectionParameter(firstPaves.EndPave, secondPaves.EndPave);
            if (!IsValidUnitParameter(start) || !IsValidUnitParameter(end) || Math.Abs(end - start) <= 1e-10) return candidate;
            var first = RemapHistoryBatchBoundaryPaves(candidate.FirstBoundaryPaves, start, end);
            var second = RemapHistoryBatchBoundaryPaves(candidate.SecondBoundaryPaves, start, end);
            AddHistoryBatchEndpointPave(first as List<BRepSectionBoundaryPave>, firstPaves.StartPave, 0.0);
            AddHistoryBatchEndpointPave(first as List<BRepSectionBoundaryPave>, firstPaves.EndPave, 1.0);
            AddHistoryBatchEndpointPave(second as List<BRepSectionBoundaryPave>, secondPaves.StartPave, 0.0);
            AddHistoryBatchEndpointPave(second as List<BRepSectionBoundaryPave>, secondPaves.EndPave, 1.0);
            return new BRepSectionEdgeCandidate(candidate.FirstFace, candidate.SecondFace, candidate.Edge, candidate.MaxSurfaceGap, first, second);
        }

        /// <summary>
        /// Maps each section parameter into the new range with local = (p − start) / (end − start).
        /// For start 0.2 and end 0.6, a pave at 0.4 maps to 0.5, and a pave at 0.7 maps to 1.25 and
        /// is dropped. If end is below start, the span is negative and the direction reverses.
        /// </summary>
        private static List<BRepSectionBoundaryPave> RemapHistoryBatchBoundaryPaves(IReadOnlyList<BRepSectionBoundaryPave> paves, double startParameter, double endParameter)
        {
            List<BRepSectionBoundaryPave> result = new List<BRepSectionBoundaryPave>();
            if (paves == null) return result;
            double span = endParameter - startParameter;
            const double outsideTolerance = 1e-7;
            for (int i = 0; i < paves.Count; i++)
            {
                var pave = paves[i];
                if (pave == null) continue;
                double local = (pave.SectionParameter - startParameter) / span;
                // Paves up to 1e-7 outside the range are kept and clamped, so values produced by
                // rounding at the ends are not lost.
                if (local < -outsideTolerance || local > 1.0 + outsideTolerance) continue;
                // Only the section parameter changes; the face, boundary edge, boundary parameter
                // and face point are carried over unchanged.
                result.Add(new BRepSectionBoundaryPave(pave.Face, pave.BoundaryEdge, Clamp01(local), pave.BoundaryParameter, pave.FacePoint));
            }
            return result;
        }

        /// <summary>
        /// Adds the split pave at the given section parameter unless a pave already has the same
        /// boundary edge and matches both the section and boundary parameters within 1e-7. This is
        /// stricter than the other duplicate checks, which ignore the boundary parameter.
        /// </summary>
        private static void AddHistoryBatchEndpointPave(List<BRepSectionBoundaryPave> paves, BRepSectionBoundaryPave source, double sectionParameter)
        {
            if (paves == null || source == null) return;
            for (int i = 0; i < paves.Count; i++)
            {
                var existing = paves[i];
                if (ReferenceEquals(existing?.BoundaryEdge, source.BoundaryEdge) &&
                    Math.Abs(existing.SectionParameter - sectionParameter) <= 1e-7 &&
                    Math.Abs(existing.BoundaryParameter - source.BoundaryParameter) <= 1e-7)
                    return;
            }
            paves.Add(new BRepSectionBoundaryPave(source.Face, source.BoundaryEdge, Clamp01(sectionParameter), source.BoundaryParameter, source.FacePoint));
        }

        /// <summary>
        /// Scores how well the section's two 3D end points touch the two edges: for each end, the
        /// distance to the nearer of first and second, summed. Lower is better. For example, a
        /// start point lying on first (0) and an end point 0.01 from second give 0.01. The score is
        /// infinity when the section has no curve or evaluation throws.
        /// </summary>
        private static double SectionEndpointScore(Edge section, Edge first, Edge second)
        {
            if (section?.Curve3D == null) return double.PositiveInfinity;
            double score = 0.0;
            try
            {
                GeoPoint s = section.Curve3D.StartPoint;
                GeoPoint e = section.Curve3D.EndPoint;
                score += Math.Min(CurveEndpointDistance(first, s), CurveEndpointDistance(second, s));
                score += Math.Min(CurveEndpointDistance(first, e), CurveEndpointDistance(second, e));
            }
            catch
            {
                return double.PositiveInfinity;
            }
            return score;
        }

        /// <summary>
        /// Takes the smallest of the distances to the curve's start, its end and the curve itself
        /// via DistanceTo. Each is in its own try, so one failing measurement does not discard the
        /// others. The result is infinity when none succeeds.
        /// </summary>
        private static double CurveEndpointDistance(Edge edge, GeoPoint point)
        {
            if (edge?.Curve3D == null) return double.PositiveInfinity;
            double best = double.PositiveInfinity;
            try { best = Math.Min(best, edge.Curve3D.StartPoint | point); } catch { }
            try { best = Math.Min(best, edge.Curve3D.EndPoint | point); } catch { }
            try { best = Math.Min(best, edge.Curve3D.DistanceTo(point)); } catch { }
            return best;
        }

        private static bool EdgeHasPCurveOnFace(Edge edge, Face face)
        {
            if (edge == null || face == null) return false;
            try { return edge.Curve2D(face) != null; }
            catch { return false; }
        }

        /// <summary>
        /// Groups trim items by face and creates each face's list on first use. A pair of open edge
        /// and section edge already present by reference is not added again, and the duplicate's
        /// Section candidate is not stored.
        /// </summary>
        private static void AddHistoryBatchFaceItem(Dictionary<Face, List<IxviToRawOffsetFaceTrimItem>> byFace, Face face, Edge openEdge, Edge sectionEdge, BRepSectionEdgeCandidate section)
        {
            if (byFace == null || face == null || openEdge == null || sectionEdge == null) return;
            List<IxviToRawOffsetFaceTrimItem> list;
            if (!byFace.TryGetValue(face, out list))
            {
                list = new List<IxviToRawOffsetFaceTrimItem>();
                byFace[face] = list;
            }
            for (int i = 0; i < list.Count; i++)
            {
                if (ReferenceEquals(list[i].OpenEdge, openEdge) && ReferenceEquals(list[i].SectionEdge, sectionEdge)) return;
            }
            list.Add(new IxviToRawOffsetFaceTrimItem { OpenEdge = openEdge, SectionEdge = sectionEdge, Section = section });
        }

        /// <summary>
        /// On success, trim holds the face's old outline and holes plus new ones in which the
        /// selected loop replaces the loop that held the open edges. On failure, reason names the
        /// first stage that failed. The stages are: collect the edges, check they share one loop,
        /// build candidate edges, build and select a wire loop through several fallbacks, then
        /// reject loops that grew too much.
        /// </summary>
        private static bool TryBuildHistoryBatchFaceTrim(Face face, List<IxviToRawOffsetFaceTrimItem> items, double tolerance, out IxviToRawOffsetFaceTrim trim, out string reason)
        {
            trim = null;
            reason = null;
            if (face == null || items == null || items.Count == 0)
            {
                reason = "missing face trim inputs";
                return false;
            }

            List<Edge> openEdges = new List<Edge>();
            List<Edge> sectionEdges = new List<Edge>();
            // Collects distinct open and section edges in first-seen order, skipping items that
            // lack either edge.
            for (int i = 0; i < items.Count; i++)
            {
                if (items[i]?.OpenEdge == null || items[i].SectionEdge == null) continue;
                if (!openEdges.Contains(items[i].OpenEdge)) openEdges.Add(items[i].OpenEdge);
                if (!sectionEdges.Contains(items[i].SectionEdge)) sectionEdges.Add(items[i].SectionEdge);
            }
            if (openEdges.Count == 0 || sectionEdges.Count == 0)
            {
                reason = "face trim has no open or section edges";
                return false;
            }

            bool isOuter;
            int holeIndex;
            Edge[] oldLoop;
            // The loop holding the first open edge is the one to be replaced. Every other open
            // edge must be on that same loop, matched by outer flag, hole index and
            // SameFaceLoopEdges, because only one loop per face is rewritten.
            if (!TryGetLoopContainingEdge(face, openEdges[0], out isOuter, out holeIndex, out oldLoop))
            {
                reason = "first open edge is not on a face boundary loop";
                return false;
            }
            for (int i = 1; i < openEdges.Count; i++)
            {
                bool otherIsOuter;
                int otherHoleIndex;
                Edge[] otherLoop;
                if (!TryGetLoopContainingEdge(face, openEdges[i], out otherIsOuter, out otherHoleIndex, out otherLoop) ||
                    otherIsOuter != isOuter || otherHoleIndex != holeIndex || !SameFaceLoopEdges(otherLoop, oldLoop))
                {
                    reason = "open edges span multiple loops on one face";
                    return false;
                }
            }
            RepairFaceLoopPCurvesBeforeFinalize(face, oldLoop, tolerance, "GetRawOffset history batch source", false);

            HashSet<Edge> openSet = new HashSet<Edge>(openEdges);
            double wireTolerance = HistoryBatchWireTolerance(face, tolerance);
            List<Edge> candidateEdges;
            List<Edge> classificationSectionEdges;
            string splitCandidateReason;
            // When the split-candidate builder fails, the fallback candidate set is the old loop
            // without the open edges, plus all section edges, with duplicates removed.
            // Classification then uses the plain section edges.
            if (!TryBuildHistoryBatchSplitCandidateEdges(face, oldLoop, openSet, sectionEdges, items, tolerance, out candidateEdges, out classificationSectionEdges, out splitCandidateReason))
            {
                TraceThick("GetRawOffset history batch split candidate fallback: " + splitCandidateReason);
                candidateEdges = new List<Edge>();
                for (int i = 0; i < oldLoop.Length; i++)
                {
                    Edge old = oldLoop[i];
                    if (old == null || openSet.Contains(old)) continue;
                    if (!candidateEdges.Contains(old)) candidateEdges.Add(old);
                }
                for (int i = 0; i < sectionEdges.Count; i++)
                {
                    if (!candidateEdges.Contains(sectionEdges[i])) candidateEdges.Add(sectionEdges[i]);
                }
                classificationSectionEdges = sectionEdges;
            }
            // At least two candidate edges are required, matching the two-edge minimum enforced on
            // every selected loop below.
            if (candidateEdges.Count < 2)
            {
                reason = "batch candidate edge set is too small";
                return false;
            }
            // Section edges are moved to the front of the candidate list before any wire building.
            candidateEdges = OrderHistoryBatchCandidateEdgesForSection(candidateEdges, classificationSectionEdges);
            bool addedBridges = false;
            bool bridgeFallbackEnabled = UseHistoryBatchFaceBridgeFallback();
            int addedBridgeCount = 0;
            string bridgeFailureReason = null;

            List<BRepWire2DLoop> wireLoops;
            BRepFaceLoopValidationReport report;
            // The pruned builder is tried first, then the variant with local splits. Only when
            // both fail are bridge edges tried, if enabled and at least one is added, followed by
            // a rebuild.
            if (!BRepWireBuilder2D.TryBuildFaceLoopsPruned(face, candidateEdges, wireTolerance, out wireLoops, out report) &&
                !BRepWireBuilder2D.TryBuildFaceLoopsWithLocalSplitsPruned(face, candidateEdges, wireTolerance, out wireLoops, out report))
            {
                if (bridgeFallbackEnabled &&
                    TryAddHistoryBatchFaceBridgeEdges(face, candidateEdges, classificationSectionEdges, wireTolerance, tolerance, out addedBridgeCount, out bridgeFailureReason) &&
                    addedBridgeCount > 0)
                {
                    addedBridges = true;
                    TraceThick("GetRawOffset history batch added face-local section bridges=" + addedBridgeCount + " face=" + (face.Surface?.GetType().Name ?? "null"));
                }
                else
                {
                    TraceThick("GetRawOffset history batch bridge retry skipped: " + (bridgeFallbackEnabled ? bridgeFailureReason : "bridge fallback disabled"));
                }

                // If no bridges were added, the rebuild is skipped by short-circuit and the method
                // fails with the last builder report.
                if (!addedBridges ||
                    (!BRepWireBuilder2D.TryBuildFaceLoopsPruned(face, candidateEdges, wireTolerance, out wireLoops, out report) &&
                     !BRepWireBuilder2D.TryBuildFaceLoopsWithLocalSplitsPruned(face, candidateEdges, wireTolerance, out wireLoops, out report)))
                {
                    if (TraceHistoryBatchCandidatesEnabled())
                        TraceHistoryBatchCandidateEdges(face, candidateEdges, classificationSectionEdges, oldLoop, openSet, wireTolerance, "GetRawOffset history batch rejected");
                    reason = "batch wire builder rejected candidate edges: " + report;
                    return false;
                }
            }
            if (TraceHistoryBatchCandidatesEnabled())
            {
                TraceHistoryBatchCandidateEdges(face, candidateEdges, classificationSectionEdges, oldLoop, openSet, wireTolerance, "GetRawOffset history batch classified");
                TraceHistoryBatchLoops(face, wireLoops, classificationSectionEdges, wireTolerance, "GetRawOffset history batch classified");
            }

            // From the built loops, one that contains a section edge is selected, given the old
            // loop and the open edges.
            BRepWire2DLoop selected = SelectWireLoopContainingAnySection(face, wireLoops, classificationSectionEdges, oldLoop, openSet, wireTolerance);
            // If no usable loop was selected, the local-split builder is rerun and selection
            // repeated. This happens even when the first build had already succeeded with the
            // plain pruned builder.
            if (selected == null || selected.Edges == null || selected.Edges.Length < 2)
            {
                List<BRepWire2DLoop> retryWireLoops;
                BRepFaceLoopValidationReport retryReport;
                if (BRepWireBuilder2D.TryBuildFaceLoopsWithLocalSplitsPruned(face, candidateEdges, wireTolerance, out retryWireLoops, out retryReport))
                {
                    wireLoops = retryWireLoops;
                    report = retryReport;
                    selected = SelectWireLoopContainingAnySection(face, wireLoops, classificationSectionEdges, oldLoop, openSet, wireTolerance);
                    TraceThick("GetRawOffset history batch retried with face-local split loops=" + (wireLoops?.Count ?? 0) + " face=" + (face.Surface?.GetType().Name ?? "null"));
                }
                else
                {
                    TraceThick("GetRawOffset history batch face-local split retry failed: " + retryReport + " face=" + (face.Surface?.GetType().Name ?? "null"));
                }
            }
            // The next fallback is a greedy edge walk that starts from a section edge.
            if (selected == null || selected.Edges == null || selected.Edges.Length < 2)
            {
                BRepWire2DLoop ordered;
                if (TryBuildOrderedHistoryBatchLoop(face, candidateEdges, classificationSectionEdges, wireTolerance, tolerance, out ordered))
                {
                    selected = ordered;
                    TraceThick("GetRawOffset history batch selected ordered loop edges=" + selected.Edges.Length + " area=" + selected.AbsoluteArea.ToString("R") + " face=" + (face.Surface?.GetType().Name ?? "null"));
                }
            }
            // The last fallback tries bridge edges, but only if none were added earlier.
            // addedBridgeCount is reset so that the trace reflects this attempt alone.
            if (selected == null || selected.Edges == null || selected.Edges.Length < 2)
            {
                addedBridgeCount = 0;
                if (bridgeFallbackEnabled &&
                    !addedBridges &&
                    TryAddHistoryBatchFaceBridgeEdges(face, candidateEdges, classificationSectionEdges, wireTolerance, tolerance, out addedBridgeCount, out bridgeFailureReason) &&
                    addedBridgeCount > 0)
                {
                    TraceThick("GetRawOffset history batch added face-local section bridges after loop select=" + addedBridgeCount + " face=" + (face.Surface?.GetType().Name ?? "null"));
                    if (BRepWireBuilder2D.TryBuildFaceLoopsPruned(face, candidateEdges, wireTolerance, out wireLoops, out report) ||
                        BRepWireBuilder2D.TryBuildFaceLoopsWithLocalSplitsPruned(face, candidateEdges, wireTolerance, out wireLoops, out report))
                    {
                        selected = SelectWireLoopContainingAnySection(face, wireLoops, classificationSectionEdges, oldLoop, openSet, wireTolerance);
                    }
                }
                else if (!addedBridges)
                {
                    TraceThick("GetRawOffset history batch bridge retry skipped after loop select: " + (bridgeFallbackEnabled ? bridgeFailureReason : "bridge fallback disabled"));
                }

                if (selected == null || selected.Edges == null || selected.Edges.Length < 2)
                {
                    TraceThick("GetRawOffset history batch wire tolerance=" + wireTolerance.ToString("R"));
                    TraceThick("GetRawOffset history batch wire report: " + report);
                    TraceHistoryBatchCandidateEdges(face, candidateEdges, classificationSectionEdges, oldLoop, openSet, wireTolerance, "GetRawOffset history batch");
                    TraceHistoryBatchLoops(face, wireLoops, classificationSectionEdges, wireTolerance, "GetRawOffset history batch");
                    reason = "batch wire builder produced no usable loop";
                    return false;
                }
            }
            // Rejects a loop whose area exceeds 1.2 × the old area plus 100 × wireTolerance². For
            // example, with oldArea 10 and wireTolerance 0.001 the limit is 12.0001, so 12.5 is
            // rejected. The check is skipped when the old area is at most wireTolerance².
            double oldArea = LoopAreaOnFace(face, oldLoop);
            TraceHistoryBatchSelectedLoopCsv(face, selected, classificationSectionEdges, oldLoop, openSet, wireTolerance);
            TraceHistoryBatchSelectedLoop(face, selected, classificationSectionEdges, wireTolerance, "GetRawOffset history batch selected");
            if (oldArea > wireTolerance * wireTolerance && selected.AbsoluteArea > oldArea * 1.2 + wireTolerance * wireTolerance * 100.0)
            {
                reason = "batch loop grew unexpectedly oldArea=" + oldArea.ToString("R") + " newArea=" + selected.AbsoluteArea.ToString("R");
                return false;
            }

            Edge[] oldOutline = face.OutlineEdges;
            Edge[][] oldHoles = CloneHoleEdges(face);
            // The selected edge array is cloned, so the trim does not hold the wire loop's own
            // array.
            Edge[] newLoop = selected.Edges.Clone() as Edge[];
            Edge[] newOutline = isOuter ? newLoop : oldOutline;
            // NewHoles comes from its own CloneHoleEdges call rather than reusing oldHoles, and
            // only the affected slot is replaced when the open edges were on a hole.
            Edge[][] newHoles = CloneHoleEdges(face);
            if (!isOuter)
            {
                if (holeIndex < 0 || holeIndex >= newHoles.Length)
                {
                    reason = "invalid hole index";
                    return false;
                }
                newHoles[holeIndex] = newLoop;
            }

            trim = new IxviToRawOffsetFaceTrim
            {
                Face = face,
                OldOutline = oldOutline,
                OldHoles = oldHoles,
                NewOutline = newOutline,
                NewHoles = newHoles,
                WireLoop = selected
            };
            return true;
        }

        /// <summary>
        /// The wire tolerance is half the model tolerance, raised to at least Precision.eps × 1000
        /// and 1e-7, and capped at 0.005. For example, 0.02 gives 0.01, which is capped to 0.005. A
        /// zero, NaN or infinite input is first replaced by Precision.eps × 1000.
        /// </summary>
        private static double HistoryBatchWireTolerance(Face face, double modelTolerance)
        {
            double measured = Math.Abs(modelTolerance);
            if (measured <= Precision.eps || double.IsNaN(measured) || double.IsInfinity(measured))
                measured = Precision.eps * 1000.0;
            double tol = Math.Max(Precision.eps * 1000.0, measured * 0.5);
            return Math.Min(Math.Max(tol, 1e-7), 0.005);
        }

        /// <summary>
        /// Puts section edges that appear among the candidates first, in section order, then the
        /// remaining candidates in their original order. The result has no duplicates and no nulls.
        /// The input list is returned as is when there are no section edges.
        /// </summary>
        private static List<Edge> OrderHistoryBatchCandidateEdgesForSection(List<Edge> candidateEdges, IReadOnlyList<Edge> sectionEdges)
        {
            if (candidateEdges == null || sectionEdges == null || sectionEdges.Count == 0)
                return candidateEdges;

            List<Edge> ordered = new List<Edge>(candidateEdges.Count);
            for (int si = 0; si < sectionEdges.Count; si++)
            {
                Edge section = sectionEdges[si];
                if (section == null) continue;
                if (!candidateEdges.Contains(section)) continue;
                if (!ordered.Contains(section)) ordered.Add(section);
            }
            for (int i = 0; i < candidateEdges.Count; i++)
            {
                Edge edge = candidateEdges[i];
                if (edge == null || ordered.Contains(edge)) continue;
                ordered.Add(edge);
            }
            return ordered;
        }

        /// <summary>
        /// Tries each candidate accepted by IsHistoryBatchSectionEdge as the starting edge, first
        /// forward and then reversed. The first walk that closes a loop is returned.
        /// </summary>
        private static bool TryBuildOrderedHistoryBatchLoop(Face face, IReadOnlyList<Edge> candidateEdges, IReadOnlyList<Edge> sectionEdges, double tolerance, double modelTolerance, out BRepWire2DLoop loop)
        {
            loop = null;
            if (face == null || candidateEdges == null || candidateEdges.Count < 2 || sectionEdges == null || sectionEdges.Count == 0)
                return false;

            for (int si = 0; si < candidateEdges.Count; si++)
            {
                Edge start = candidateEdges[si];
                if (!IsHistoryBatchSectionEdge(face, start, sectionEdges, tolerance)) continue;
                if (TryBuildOrderedHistoryBatchLoopFrom(face, candidateEdges, start, false, tolerance, modelTolerance, out loop))
                    return true;
                if (TryBuildOrderedHistoryBatchLoopFrom(face, candidateEdges, start, true, tolerance, modelTolerance, out loop))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Greedy walk in uv space. Starting from the oriented start edge, it repeatedly appends
        /// the unused candidate whose oriented start is nearest the current end, and closes once
        /// the end returns to the start. The step count is bounded, so a walk that never closes
        /// fails instead of looping.
        /// </summary>
        private static bool TryBuildOrderedHistoryBatchLoopFrom(Face face, IReadOnlyList<Edge> candidateEdges, Edge startEdge, bool reverseStart, double tolerance, double modelTolerance, out BRepWire2DLoop loop)
        {
            loop = null;
            ICurve2D startCurve = OrientedCurve2D(face, startEdge, reverseStart);
            if (startCurve == null) return false;

            List<IxviToHistoryBatchOrientedEdge> ordered = new List<IxviToHistoryBatchOrientedEdge>();
            HashSet<Edge> used = new HashSet<Edge>();
            ordered.Add(new IxviToHistoryBatchOrientedEdge { Edge = startEdge, Curve = startCurve, Reversed = reverseStart });
            used.Add(startEdge);
            GeoPoint2D start = startCurve.StartPoint;
            GeoPoint2D end = startCurve.EndPoint;
            GeoPoint startModel;
            GeoPoint endModel;
            if (!TryGetHistoryBatchOrientedEdgeModelEndpoints(face, startEdge, reverseStart, out startModel, out endModel))
            {
                startModel = HistoryBatchEndpointModelPoint(face, start);
                endModel = HistoryBatchEndpointModelPoint(face, end);
            }
            // maxGap is the closing tolerance: max(1e-7, tolerance × 1e-4). For tolerance 0.001
            // this is 1e-7, and for 0.005 it is 5e-7.
            double maxGap = Math.Max(1e-7, tolerance * 0.0001);
            double maxModelGap = Math.Max(PcurveSurfaceConsistencyTolerance(modelTolerance) * 20.0, modelTolerance * 10.0);
            // The step limit is the candidate count plus 2, at least 4. Closure is checked at the
            // start of each step, so a loop completed by the last appended edge is detected on the
            // next step.
            int maxSteps = Math.Max(candidateEdges.Count + 2, 4);
            for (int step = 0; step < maxSteps; step++)
            {
                // A closed loop is accepted only with at least two edges and an absolute area
                // above tolerance², so a degenerate back-and-forth pair fails.
                if (ordered.Count >= 2 && (end | start) <= maxGap)
                {
                    loop = MakeHistoryBatchOrderedLoop(ordered);
                    return loop != null && loop.Edges.Length >= 2 && loop.AbsoluteArea > tolerance * tolerance;
                }

                Edge bestEdge = null;
                bool bestReversed = false;
                ICurve2D bestCurve = null;
                GeoPoint bestEndModel = GeoPoint.Origin;
                double best = double.PositiveInfinity;
                // Each unused candidate is tried in both orientations. Because comparisons use
                // strict <, earlier candidates and the forward orientation win exact ties.
                for (int i = 0; i < candidateEdges.Count; i++)
                {
                    Edge candidate = candidateEdges[i];
                    if (candidate == null || used.Contains(candidate)) continue;
                    ICurve2D forward = OrientedCurve2D(face, candidate, false);
                    if (forward != null)
                    {
                        double d = end | forward.StartPoint;
                        GeoPoint candStart;
                        GeoPoint candEnd;
                        if (!TryGetHistoryBatchOrientedEdgeModelEndpoints(face, candidate, false, out candStart, out candEnd))
                        {
                            candStart = HistoryBatchEndpointModelPoint(face, forward.StartPoint);
                            candEnd = HistoryBatchEndpointModelPoint(face, forward.EndPoint);
                        }
                        if (d < best)
                        {
                            best = d;
                            bestEdge = candidate;
                            bestReversed = false;
                            bestCurve = forward;
                            bestEndModel = candEnd;
                        }
                    }
                    ICurve2D reversed = OrientedCurve2D(face, candidate, true);
                    if (reversed != null)
                    {
                        double d = end | reversed.StartPoint;
                        GeoPoint candStart;
                        GeoPoint candEnd;
                        if (!TryGetHistoryBatchOrientedEdgeModelEndpoints(face, candidate, true, out candStart, out candEnd))
                        {
                            candStart = HistoryBatchEndpointModelPoint(face, reversed.StartPoint);
                            candEnd = HistoryBatchEndpointModelPoint(face, reversed.EndPoint);
                        }
                        if (d < best)
                        {
                            best = d;
                            bestEdge = candidate;
                            bestReversed = true;
                            bestCurve = reversed;
                            bestEndModel = candEnd;
                        }
                    }
                }

                // The walk fails as soon as no unused candidate starts within tolerance of the
                // current end.
                if (bestEdge == null || bestCurve == null || best > tolerance)
                    return false;

                ordered.Add(new IxviToHistoryBatchOrientedEdge { Edge = bestEdge, Curve = bestCurve, Reversed = bestReversed });
                used.Add(bestEdge);
                end = bestCurve.EndPoint;
                endModel = bestEndModel;
            }
            return false;
        }

        /// <summary>
        /// Returns a Clone of the edge's pcurve on the face, reversed if requested. The method
        /// checks that the copy's endpoints match the source's within 1e-7 (swapped for a reversal)
        /// and returns null on a mismatch or any exception, so callers can rely on the endpoints
        /// they read.
        /// </summary>
        private static ICurve2D OrientedCurve2D(Face face, Edge edge, bool reversed)
        {
            if (face == null || edge == null) return null;
            try
            {
                ICurve2D source = edge.Curve2D(face);
                if (source == null) return null;
                GeoPoint2D sourceStart = source.StartPoint;
                GeoPoint2D sourceEnd = source.EndPoint;
                ICurve2D result = source.Clone();
                if (result == null) return null;
                if (reversed)
                {
                    result.Reverse();
                    if ((result.StartPoint | sourceEnd) > 1e-7 || (result.EndPoint | sourceStart) > 1e-7)
                    {
                        TraceThick("ICurve2D.Reverse invariant violation curve=" + result.GetType().Name + " startGap=" + (result.StartPoint | sourceEnd).ToString("R") + " endGap=" + (result.EndPoint | sourceStart).ToString("R"));
                        return null;
                    }
                }
                else if ((result.StartPoint | sourceStart) > 1e-7 || (result.EndPoint | sourceEnd) > 1e-7)
                {
                    TraceThick("ICurve2D.Clone invariant violation curve=" + result.GetType().Name + " startGap=" + (result.StartPoint | sourceStart).ToString("R") + " endGap=" + (result.EndPoint | sourceEnd).ToString("R"));
                    return null;
                }
                return result;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Packs the ordered edges, curves and reversal flags into parallel arrays for a wire loop.
        /// Returns null when fewer than two edges are given or any edge or curve is null.
        /// </summary>
        private static BRepWire2DLoop MakeHistoryBatchOrderedLoop(List<IxviToHistoryBatchOrientedEdge> ordered)
        {
            if (ordered == null || ordered.Count < 2) return null;
            Edge[] edges = new Edge[ordered.Count];
            ICurve2D[] curves = new ICurve2D[ordered.Count];
            bool[] reversed = new bool[ordered.Count];
            for (int i = 0; i < ordered.Count; i++)
            {
                edges[i] = ordered[i].Edge;
                curves[i] = ordered[i].Curve;
                reversed[i] = ordered[i].Reversed;
                if (edges[i] == null || curves[i] == null) return null;
            }
            return new BRepWire2DLoop(edges, curves, reversed);
        }

        /// <summary>
        /// Measures the 3D distance between two uv points on the face's surface. It falls back to
        /// the uv distance when there is no surface and returns infinity when evaluation throws.
        /// </summary>
        private static double HistoryBatchEndpointModelDistance(Face face, GeoPoint2D first, GeoPoint2D second)
        {
            if (face?.Surface == null) return first | second;
            try
            {
                GeoPoint p0 = face.Surface.PointAt(first);
                GeoPoint p1 = face.Surface.PointAt(second);
                return p0 | p1;
            }
            catch
            {
                return double.PositiveInfinity;
            }
        }

        /// <summary>
        /// Evaluates a uv point on the surface, returning GeoPoint.Origin when the surface is
        /// missing or evaluation throws.
        /// </summary>
        private static GeoPoint HistoryBatchEndpointModelPoint(Face face, GeoPoint2D uv)
        {
            if (face?.Surface == null) return GeoPoint.Origin;
            try { return face.Surface.PointAt(uv); }
            catch { return GeoPoint.Origin; }
        }
    }
}
