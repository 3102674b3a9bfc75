/*
 * Cuts the boundary loop of one face and the section edges lying on it into pieces at their paves,
 * the recorded meeting points that tie a boundary edge parameter, a section parameter and a UV
 * point on the face together. TryBuildHistoryBatchSplitCandidateEdges drives the work: it gathers
 * paves, splits each boundary edge at the parameters they map to, then hands the section edges to
 * TryBuildHistoryBatchSectionPiecesOnFace, which trims, snaps and validates section pieces. The
 * candidate list is then refined in place: coincident sections are merged, section endpoints are
 * fused onto nearby boundary endpoints, and replaced removed-boundary pieces are dropped. Several
 * steps change edges and vertices directly through SetPrimary, SetSecondary, Vertex.Position and
 * AddPositionOnFace, so a section edge passed in may come back altered.
 */
using RalveLin.Attribute;
using RalveLin.Curve2D;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Produces the edge set for one face: boundary edges kept whole or as pieces, plus section
        /// edges or their pieces. Returns false with a reason on missing inputs, a boundary edge
        /// without a pcurve, or a failed boundary piece; otherwise it returns true only when at
        /// least one candidate edge exists. effectiveSectionEdges reports the section edges as they
        /// finally appear in candidateEdges.
        /// </summary>
        private static bool TryBuildHistoryBatchSplitCandidateEdges(
            Face face,
            Edge[] sourceLoop,
            HashSet<Edge> removeSet,
            List<Edge> sectionEdges,
            IReadOnlyList<IxviToRawOffsetFaceTrimItem> items,
            double tolerance,
            out List<Edge> candidateEdges,
            out List<Edge> effectiveSectionEdges,
            out string reason)
        {
            // Outputs are assigned first so every early return leaves empty lists rather than
            // null.
            candidateEdges = new List<Edge>();
            effectiveSectionEdges = new List<Edge>();
            reason = null;
            if (face?.Surface == null || sourceLoop == null || sectionEdges == null)
            {
                reason = "missing split candidate inputs";
                return false;
            }

            // Paves come from two sources, the explicit trim items and each section edge's two
            // endpoints (parameters 0.0 and 1.0); the boundary edges are then split at all of
            // them.
            List<BRepSectionBoundaryPave> paves = new List<BRepSectionBoundaryPave>();
            AddHistoryBatchFaceTrimItemPaves(face, sourceLoop, items, tolerance, paves);
            for (int i = 0; i < sectionEdges.Count; i++)
            {
                AddHistoryBatchSectionEndpointPave(face, sourceLoop, sectionEdges[i], 0.0, tolerance, paves);
                AddHistoryBatchSectionEndpointPave(face, sourceLoop, sectionEdges[i], 1.0, tolerance, paves);
            }

            bool hadSplitBoundaryEdge = false;
            for (int b = 0; b < sourceLoop.Length; b++)
            {
                Edge sourceEdge = sourceLoop[b];
                if (sourceEdge == null)
                    continue;

                // Boundary edges listed in removeSet take part only when they carry paves; see the
                // checks after the pave loop.
                bool removed = removeSet != null && removeSet.Contains(sourceEdge);
                ICurve2D sourcePcurve = null;
                // An exception from the pcurve lookup is swallowed and treated like a missing
                // pcurve, which aborts the whole build.
                try { sourcePcurve = sourceEdge.Curve2D(face); } catch { }
                if (sourcePcurve == null)
                {
                    reason = "boundary edge has no pcurve";
                    return false;
                }
                // When canonicalization succeeds its pcurve replaces the stored one, and all later
                // parameter mapping and splitting for this edge use it.
                if (TryCanonicalizeHistoryBatchSourcePcurve(face, sourceEdge, sourcePcurve, tolerance, out ICurve2D canonicalSourcePcurve))
                    sourcePcurve = canonicalSourcePcurve;

                // The edge's own ends are always split parameters, so any pave strictly inside
                // adds an interior cut. For example paves mapping to 0.3 and 0.7 give {0, 1, 0.3,
                // 0.7}, sorted later to {0, 0.3, 0.7, 1} and three pieces.
                List<double> parameters = new List<double> { 0.0, 1.0 };
                int paveCount = 0;
                // The trace list is only allocated when candidate tracing is on; otherwise it
                // stays null and the string building below is skipped.
                List<string> paveTrace = TraceHistoryBatchCandidatesEnabled() ? new List<string>() : null;
                for (int p = 0; p < paves.Count; p++)
                {
                    BRepSectionBoundaryPave pave = paves[p];
                    // Paves are matched to this boundary edge by reference, not by geometry.
                    if (!ReferenceEquals(pave?.BoundaryEdge, sourceEdge))
                        continue;

                    paveCount++;
                    // The pave's stored boundary parameter is re-derived against the pcurve in use
                    // here, which may be the canonicalized one.
                    double parameter = HistoryBatchBoundaryParameterFromPave(face, sourceEdge, sourcePcurve, pave, tolerance);
                    AddDistinctParameter(parameters, parameter, 1e-7);
                    if (paveTrace != null)
                        paveTrace.Add("s=" + Clamp01(pave.SectionParameter).ToString("R") + " b=" + parameter.ToString("R") + " uv=" + pave.FacePoint.x.ToString("R") + "," + pave.FacePoint.y.ToString("R"));
                }

                // Taken together with the two checks below, a removed edge continues only when
                // paveCount is above zero: with no paves it is skipped at the first check if the
                // flag is off and at the second if it is on.
                bool forceSplitRemovedEdge = removed && (UseHistoryBatchRemovedBoundaryPieces() || paveCount > 0);
                if (removed && !forceSplitRemovedEdge)
                    continue;
                if (forceSplitRemovedEdge && paveCount < 1)
                    continue;

                // Paves arrive in list order, so sorting is needed before consecutive entries can
                // be read as intervals.
                parameters.Sort();
                if (paveTrace != null)
                {
                    TraceThick("GetRawOffset history batch source edge[" + b + "] removed=" + removed.ToString() +
                        " keepRemovedPieces=" + forceSplitRemovedEdge.ToString() +
                        " paves=" + paveCount.ToString() +
                        " curve=" + (sourceEdge.Curve3D?.GetType().Name ?? "null") + " pcurve=" + sourcePcurve.GetType().Name +
                        " start=" + sourcePcurve.StartPoint.x.ToString("R") + "," + sourcePcurve.StartPoint.y.ToString("R") +
                        " end=" + sourcePcurve.EndPoint.x.ToString("R") + "," + sourcePcurve.EndPoint.y.ToString("R") +
                        " params=" + string.Join(";", parameters.ConvertAll(p => p.ToString("R"))) +
                        " paveParams=" + string.Join("|", paveTrace));
                }

                // Two parameters means only the ends 0 and 1, so no pave cut the edge; a kept edge
                // enters the candidates whole, and a removed one is dropped.
                if (parameters.Count <= 2)
                {
                    if (!removed && !candidateEdges.Contains(sourceEdge))
                        candidateEdges.Add(sourceEdge);
                    continue;
                }

                // Set once any edge is split; it only controls the summary trace at the end.
                hadSplitBoundaryEdge = true;
                for (int i = 0; i < parameters.Count - 1; i++)
                {
                    double a = parameters[i];
                    double next = parameters[i + 1];
                    // Intervals of 1e-7 or less are skipped so near-coincident parameters yield no
                    // sliver pieces.
                    if (next - a <= 1e-7)
                        continue;
                    // For a removed edge, only intervals with a pave confirmed at one end or the
                    // other are rebuilt as pieces; an interval with no pave at either end is left
                    // out.
                    if (forceSplitRemovedEdge
                        && !HistoryBatchHasPaveAtParameter(face, sourceEdge, sourcePcurve, paves, a, 1e-7)
                        && !HistoryBatchHasPaveAtParameter(face, sourceEdge, sourcePcurve, paves, next, 1e-7))
                    {
                        continue;
                    }

                    // A failed piece ends the whole build and passes on the piece's reason; a
                    // successful call may still give a null piece, which is ignored.
                    if (!TryCreateHistoryBatchBoundaryPiece(face, sourceEdge, sourcePcurve, a, next, paves, tolerance, out Edge piece, out reason))
                        return false;
                    if (piece != null && !candidateEdges.Contains(piece))
                        candidateEdges.Add(piece);
                }
            }

            // candidateEdges already holds the boundary pieces here, so the section split checks
            // section pieces against the split boundary rather than the raw loop.
            if (!TryBuildHistoryBatchSectionPiecesOnFace(face, sourceLoop, candidateEdges, sectionEdges, items, tolerance, out effectiveSectionEdges, out string sectionSplitReason))
            {
                TraceThick("GetRawOffset history batch section split fallback: " + sectionSplitReason);
                // On failure the input section edges are used unchanged, so a section split
                // problem is traced but does not fail the face.
                effectiveSectionEdges = new List<Edge>(sectionEdges);
            }
            if (effectiveSectionEdges.Count == 0)
                effectiveSectionEdges = new List<Edge>(sectionEdges);
            // Each section is mapped to the edge that will represent it in the loop, and the
            // mapped list replaces effectiveSectionEdges.
            List<Edge> loopSectionEdges = new List<Edge>();
            for (int s = 0; s < effectiveSectionEdges.Count; s++)
            {
                Edge sourceSection = effectiveSectionEdges[s];
                if (sourceSection == null)
                    continue;

                // When an existing candidate is reported coincident with the section, that
                // candidate stands in for it, so the same curve is not added to the loop twice.
                Edge loopSection = FindCoincidentHistoryBatchCandidateEdge(
                    face,
                    candidateEdges,
                    sourceSection,
                    tolerance) ?? sourceSection;
                // Only a section with no coincident candidate is added to candidateEdges;
                // loopSectionEdges drops repeats when two sections map to the same candidate.
                if (loopSection == sourceSection && !candidateEdges.Contains(sourceSection))
                    candidateEdges.Add(sourceSection);
                if (!loopSectionEdges.Contains(loopSection))
                    loopSectionEdges.Add(loopSection);
            }

            effectiveSectionEdges = loopSectionEdges;
            // Fusing runs after effectiveSectionEdges holds the loop edges, because it only moves
            // sections that are themselves in candidateEdges.
            int fusedEndpoints = FuseHistoryBatchSectionEndpointsToCandidateNodes(
                face,
                candidateEdges,
                effectiveSectionEdges,
                tolerance);
            if (fusedEndpoints > 0)
                TraceThick("GetRawOffset history batch fused section endpoints to boundary nodes=" + fusedEndpoints.ToString() + " face=" + (face.Surface?.GetType().Name ?? "null"));

            // Called with the final section list and endpoint positions; the returned count is
            // only used for tracing.
            int removedReplacedPieces = RemoveHistoryBatchReplacedRemovedBoundaryPieces(
                face,
                candidateEdges,
                effectiveSectionEdges,
                sourceLoop,
                removeSet,
                tolerance);
            if (removedReplacedPieces > 0)
                TraceThick("GetRawOffset history batch removed boundary pieces replaced by section=" + removedReplacedPieces.ToString() + " face=" + (face.Surface?.GetType().Name ?? "null"));

            if (hadSplitBoundaryEdge)
                TraceThick("GetRawOffset history batch split boundary candidates=" + candidateEdges.Count.ToString() +
                    " paves=" + paves.Count.ToString() +
                    " sections=" + effectiveSectionEdges.Count.ToString());
            return candidateEdges.Count > 0;
        }

        /// <summary>
        /// Moves section endpoints that lie near, but not on, a boundary candidate endpoint onto
        /// that endpoint, in UV and in 3D, and returns how many endpoints moved. Only sections
        /// found in both sectionEdges and candidateEdges are touched; a section whose pcurve cannot
        /// be read is skipped.
        /// </summary>
        private static int FuseHistoryBatchSectionEndpointsToCandidateNodes(
            Face face,
            List<Edge> candidateEdges,
            IReadOnlyList<Edge> sectionEdges,
            double tolerance)
        {
            if (face?.Surface == null || candidateEdges == null || sectionEdges == null || sectionEdges.Count == 0)
                return 0;

            // Snap distance is 20 times the larger of two derived tolerances, then clamped to
            // [1e-5, 1e-3]. For example a product of 2e-4 is kept, 1e-7 is raised to 1e-5 and 0.01
            // is lowered to 1e-3.
            double snapTol = Math.Max(BoundaryPaveFusionTolerance(tolerance) * 20.0, PcurveSurfaceConsistencyTolerance(tolerance) * 20.0);
            snapTol = Math.Min(Math.Max(snapTol, 1e-5), 1e-3);
            int fused = 0;
            for (int i = 0; i < sectionEdges.Count; i++)
            {
                Edge section = sectionEdges[i];
                if (section == null || !candidateEdges.Contains(section))
                    continue;

                ICurve2D sourcePcurve = null;
                // Endpoints are edited on the result of Clone; the edge only sees the change once
                // that curve is installed through SetPrimary or SetSecondary below.
                try { sourcePcurve = section.Curve2D(face)?.Clone(); } catch { }
                if (sourcePcurve == null)
                    continue;

                bool changed = false;
                // The search excludes the section itself and every other section, so ends are
                // fused only to boundary edge endpoints.
                if (TryFindHistoryBatchCandidateBoundaryEndpoint(
                    face,
                    candidateEdges,
                    sectionEdges,
                    section,
                    sourcePcurve.StartPoint,
                    snapTol,
                    out GeoPoint2D snappedStartUv,
                    out GeoPoint snappedStartPoint,
                    out double startDistance))
                {
                    // Endpoints already within Precision.eps in UV are left alone and not counted,
                    // so a repeated run does not report the same fusion again.
                    if (UvDistanceOnFace(face, sourcePcurve.StartPoint, snappedStartUv) > Precision.eps)
                    {
                        sourcePcurve.StartPoint = snappedStartUv;
                        Vertex startVertex = section.StartVertex(face);
                        if (startVertex != null)
                        {
                            // The vertex is moved as well, so its 3D position and its UV on this
                            // face agree with the new pcurve end.
                            startVertex.Position = snappedStartPoint;
                            try { startVertex.AddPositionOnFace(face, snappedStartUv); } catch { }
                        }
                        fused++;
                        changed = true;
                        TraceThick("GetRawOffset history batch fused section start distance=" + startDistance.ToString("R"));
                    }
                }

                if (TryFindHistoryBatchCandidateBoundaryEndpoint(
                    face,
                    candidateEdges,
                    sectionEdges,
                    section,
                    sourcePcurve.EndPoint,
                    snapTol,
                    out GeoPoint2D snappedEndUv,
                    out GeoPoint snappedEndPoint,
                    out double endDistance))
                {
                    if (UvDistanceOnFace(face, sourcePcurve.EndPoint, snappedEndUv) > Precision.eps)
                    {
                        sourcePcurve.EndPoint = snappedEndUv;
                        Vertex endVertex = section.EndVertex(face);
                        if (endVertex != null)
                        {
                            endVertex.Position = snappedEndPoint;
                            try { endVertex.AddPositionOnFace(face, snappedEndUv); } catch { }
                        }
                        fused++;
                        changed = true;
                        TraceThick("GetRawOffset history batch fused section end distance=" + endDistance.ToString("R"));
                    }
                }

                // Nothing is rewritten for a section when neither end moved.
                if (!changed)
                    continue;

                bool forward = section.Forward(face);
                // The pcurve is written into whichever slot of the edge belongs to this face,
                // keeping the edge's current orientation; if the face is neither primary nor
                // secondary, the moved vertices stay but the pcurve change is dropped.
                if (ReferenceEquals(section.PrimaryFace, face))
                    section.SetPrimary(face, sourcePcurve, forward);
                else if (ReferenceEquals(section.SecondaryFace, face))
                    section.SetSecondary(face, sourcePcurve, forward);
                else
                    continue;

                // The 3D curve is rebuilt from the stored pcurves first; only if that fails is it
                // replaced by a surface curve over the moved pcurve on this face.
                if (!TryRebuildExistingSectionPieceFromStoredPCurves(section, tolerance, "GetRawOffset history batch fused section"))
                {
                    try { section.Curve3D = new SurfaceCurve(face.Surface, sourcePcurve.Clone()); } catch { }
                }
                // Called last, after both the pcurve and the 3D curve are in their final form.
                TrySynchronizeEdge3DEndpointsToVertices(section, tolerance, "GetRawOffset history batch fused section", face);
            }
            return fused;
        }

        /// <summary>
        /// Finds the boundary endpoint closest to uv among candidate edges that are not sections,
        /// testing the start and end of each boundary pcurve. The best match and its distance are
        /// carried through the ref arguments of TryConsiderHistoryBatchBoundarySnapCandidate;
        /// success means bestDistance was lowered from infinity, so some endpoint passed that
        /// helper's limits.
        /// </summary>
        private static bool TryFindHistoryBatchCandidateBoundaryEndpoint(
            Face face,
            IReadOnlyList<Edge> candidateEdges,
            IReadOnlyList<Edge> sectionEdges,
            Edge section,
            GeoPoint2D uv,
            double snapLimit,
            out GeoPoint2D snappedUv,
            out GeoPoint snappedPoint,
            out double bestDistance)
        {
            // Defaults mean no snap: the input uv, the origin and an infinite distance.
            snappedUv = uv;
            snappedPoint = GeoPoint.Origin;
            bestDistance = double.PositiveInfinity;
            if (face?.Surface == null || candidateEdges == null)
                return false;

            for (int i = 0; i < candidateEdges.Count; i++)
            {
                Edge boundary = candidateEdges[i];
                if (boundary == null || ReferenceEquals(boundary, section))
                    continue;
                // Sections are skipped by list membership as well as the current section by
                // reference.
                if (sectionEdges != null && sectionEdges.Contains(boundary))
                    continue;

                ICurve2D boundaryCurve = null;
                try { boundaryCurve = boundary.Curve2D(face); } catch { }
                if (boundaryCurve == null)
                    continue;

                // The same snapLimit is passed for all three limit arguments.
                TryConsiderHistoryBatchBoundarySnapCandidate(
                    face,
                    uv,
                    boundaryCurve.StartPoint,
                    snapLimit,
                    snapLimit,
                    snapLimit,
                    ref snappedUv,
                    ref snappedPoint,
                    ref bestDistance);
                TryConsiderHistoryBatchBoundarySnapCandidate(
                    face,
                    uv,
                    boundaryCurve.EndPoint,
                    snapLimit,
                    snapLimit,
                    snapLimit,
                    ref snappedUv,
                    ref snappedPoint,
                    ref bestDistance);
            }
            return bestDistance < double.PositiveInfinity;
        }

        /// <summary>
        /// Chooses a parameter in [0, 1] on the boundary pcurve for a pave by comparing three
        /// estimates and keeping whichever lands closest in UV to the pave's face point: the pave's
        /// stored boundary parameter, a closest-point search and PositionOf. With a null curve or
        /// pave the clamped stored value, 0 for a null pave, is returned unchecked.
        /// </summary>
        private static double HistoryBatchBoundaryParameterFromPave(
            Face face,
            Edge edge,
            ICurve2D boundaryCurve,
            BRepSectionBoundaryPave pave,
            double tolerance)
        {
            double parameter = Clamp01(pave?.BoundaryParameter ?? 0.0);
            double bestDistance = double.PositiveInfinity;
            if (boundaryCurve == null || pave == null)
                return parameter;

            // If evaluating the stored parameter throws, bestDistance stays infinite, so any later
            // estimate wins.
            try
            {
                GeoPoint2D startValidation = boundaryCurve.PointAt(parameter);
                bestDistance = UvDistanceOnFace(face, startValidation, pave.FacePoint);
            }
            catch
            {
            }

            // The closest-point estimate replaces the stored one only when strictly closer; for
            // example a stored 0.5 lying 0.02 away loses to 0.48 lying 0.001 away.
            if (BRepSectionPaveBuilder.TryCurve2DClosestParameter(boundaryCurve, pave.FacePoint, out double closestParameter, out double closestDistance)
                && closestDistance < bestDistance)
            {
                parameter = Clamp01(closestParameter);
                bestDistance = closestDistance;
            }

            try
            {
                double rayParameter = boundaryCurve.PositionOf(pave.FacePoint);
                // Only PositionOf results within 1e-7 of [0, 1] are considered, and they are
                // clamped before evaluation.
                if (rayParameter >= -1e-7 && rayParameter <= 1.0000001)
                {
                    rayParameter = Clamp01(rayParameter);
                    GeoPoint2D rayPoint = boundaryCurve.PointAt(rayParameter);
                    double rayDistance = UvDistanceOnFace(face, rayPoint, pave.FacePoint);
                    // This is the last estimate, so bestDistance is not updated.
                    if (rayDistance < bestDistance)
                        parameter = rayParameter;
                }
            }
            catch
            {
            }

            return Clamp01(parameter);
        }

        /// <summary>
        /// Appends the usable paves on this face from every trim item to paves, skipping
        /// near-duplicates.
        /// </summary>
        private static void AddHistoryBatchFaceTrimItemPaves(
            Face face,
            Edge[] sourceLoop,
            IReadOnlyList<IxviToRawOffsetFaceTrimItem> items,
            double tolerance,
            List<BRepSectionBoundaryPave> paves)
        {
            if (face == null || sourceLoop == null || items == null || paves == null)
                return;

            for (int i = 0; i < items.Count; i++)
            {
                BRepSectionEdgeCandidate section = items[i]?.Section;
                // Each section contributes the pave list that belongs to this face; sections on
                // other faces contribute nothing.
                IReadOnlyList<BRepSectionBoundaryPave> facePaves = HistoryBatchPavesForFace(section, face);
                if (facePaves == null)
                    continue;

                for (int p = 0; p < facePaves.Count; p++)
                {
                    BRepSectionBoundaryPave pave = facePaves[p];
                    // IsUsableBoundaryPave also receives the source loop, so paves are filtered
                    // against both this face and its loop.
                    if (!IsUsableBoundaryPave(pave, face, sourceLoop))
                        continue;
                    AddHistoryBatchDistinctPave(paves, pave, tolerance);
                }
            }
        }

        /// <summary>
        /// Returns the boundary paves a section has on face, chosen by which of its two faces is
        /// this one by reference; an empty array when neither matches or an input is null.
        /// </summary>
        private static IReadOnlyList<BRepSectionBoundaryPave> HistoryBatchPavesForFace(BRepSectionEdgeCandidate section, Face face)
        {
            if (section == null || face == null)
                return Array.Empty<BRepSectionBoundaryPave>();
            if (ReferenceEquals(section.FirstFace, face))
                return section.FirstBoundaryPaves;
            if (ReferenceEquals(section.SecondFace, face))
                return section.SecondBoundaryPaves;
            return Array.Empty<BRepSectionBoundaryPave>();
        }

        private static void AddHistoryBatchDistinctPave(List<BRepSectionBoundaryPave> paves, BRepSectionBoundaryPave pave, double tolerance)
        {
            if (paves == null || pave == null)
                return;
            // Face-point tolerance is ten times the virtual node tolerance, never below 1e-7.
            double sameTol = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 10.0, 1e-7);
            for (int i = 0; i < paves.Count; i++)
            {
                BRepSectionBoundaryPave existing = paves[i];
                // Paves on different boundary edges are never treated as duplicates.
                if (!ReferenceEquals(existing?.BoundaryEdge, pave.BoundaryEdge))
                    continue;
                // A duplicate must match on all three: section parameter and boundary parameter
                // each within 1e-7, and face points within sameTol, measured with the | distance
                // operator.
                if (Math.Abs(existing.SectionParameter - pave.SectionParameter) <= 1e-7 &&
                    Math.Abs(existing.BoundaryParameter - pave.BoundaryParameter) <= 1e-7 &&
                    (existing.FacePoint | pave.FacePoint) <= sameTol)
                {
                    return;
                }
            }
            paves.Add(pave);
        }

        /// <summary>
        /// Splits each section edge at the section parameters of its paves on this face and keeps
        /// the pieces that survive snapping and validation. A section with no surviving piece is
        /// kept whole if it passes the trim check. Returns false when no section yields anything,
        /// so the caller falls back to the input sections.
        /// </summary>
        private static bool TryBuildHistoryBatchSectionPiecesOnFace(
            Face face,
            Edge[] sourceLoop,
            IReadOnlyList<Edge> boundaryCandidates,
            List<Edge> sectionEdges,
            IReadOnlyList<IxviToRawOffsetFaceTrimItem> items,
            double tolerance,
            out List<Edge> pieces,
            out string reason)
        {
            pieces = new List<Edge>();
            reason = null;
            if (face?.Surface == null || sectionEdges == null)
            {
                reason = "missing section split inputs";
                return false;
            }

            // seen skips a section listed twice, so its pieces are not produced again.
            HashSet<Edge> seen = new HashSet<Edge>();
            for (int e = 0; e < sectionEdges.Count; e++)
            {
                Edge section = sectionEdges[e];
                if (section?.Curve3D == null || seen.Contains(section))
                    continue;
                seen.Add(section);

                // Ends 0 and 1 are always present, so any interior pave parameter yields at least
                // two pieces before validation.
                List<double> parameters = new List<double> { 0.0, 1.0 };
                AddHistoryBatchSectionPaveParameters(face, section, items, sourceLoop, tolerance, parameters);
                parameters.Sort();
                // Sorting and then removing close neighbours leaves increasing parameters more
                // than 1e-7 apart.
                RemoveCloseParameters(parameters, 1e-7);

                // Comparing against this count later tells whether this section produced any
                // piece.
                int beforePieceCount = pieces.Count;
                if (parameters.Count > 2)
                {
                    for (int i = 0; i < parameters.Count - 1; i++)
                    {
                        double a = parameters[i];
                        double b = parameters[i + 1];
                        if (b - a <= 1e-7)
                            continue;
                        if (!TryCreateHistoryBatchSectionPiece(section, a, b, tolerance, out Edge piece, out string pieceReason))
                        {
                            TraceThick("GetRawOffset history batch section piece skipped: " + pieceReason);
                            continue;
                        }
                        if (piece == null)
                            continue;

                        // boundaryCandidates is preferred over the raw loop for the snap and trim
                        // checks.
                        IReadOnlyList<Edge> useBoundarySet = boundaryCandidates ?? sourceLoop;
                        // Explicit paves recorded for this section are applied first; the generic
                        // snap to boundary endpoints then runs on the result.
                        if (TrySnapHistoryBatchSectionPieceToBoundaryPaves(
                            face,
                            section,
                            piece,
                            a,
                            b,
                            items,
                            sourceLoop,
                            tolerance,
                            out int explicitSnaps))
                        {
                            TraceThick("GetRawOffset history batch snapped section piece endpoints to explicit paves count=" + explicitSnaps.ToString() + " face=" + (face.Surface?.GetType().Name ?? "null"));
                        }
                        if (TrySnapHistoryBatchSectionPieceToSourceBoundary(face, piece, useBoundarySet, tolerance, out int snaps))
                            TraceThick("GetRawOffset history batch snapped section piece endpoints to boundary paves count=" + snaps.ToString() + " face=" + (face.Surface?.GetType().Name ?? "null"));
                        // Validation follows both snaps, so it judges the piece's final endpoints.
                        if (!HistoryBatchSectionPieceHasUsableGeometry(face, piece, tolerance, out string geometryReason))
                        {
                            TraceThick("GetRawOffset history batch section piece geometry skipped: " + geometryReason + " face=" + (face.Surface?.GetType().Name ?? "null"));
                            continue;
                        }
                        if (!HistoryBatchSectionPieceUsableForTrim(face, piece, useBoundarySet, tolerance, out string rejectionReason))
                        {
                            TraceThick("GetRawOffset history batch section piece outside trim support skipped: " + rejectionReason + " face=" + (face.Surface?.GetType().Name ?? "null"));
                            continue;
                        }
                        if (!pieces.Contains(piece))
                            pieces.Add(piece);
                    }
                }

                // Reached when the section had no interior pave parameters or every piece was
                // rejected; the unsplit section is then tried whole.
                if (pieces.Count == beforePieceCount)
                {
                    IReadOnlyList<Edge> useBoundarySet = boundaryCandidates ?? sourceLoop;
                    // The whole section must pass the same trim check as a piece; if it fails, the
                    // section is dropped for this face.
                    if (HistoryBatchSectionPieceUsableForTrim(face, section, useBoundarySet, tolerance, out string rejectionReason) && !pieces.Contains(section))
                    {
                        pieces.Add(section);
                    }
                    else
                    {
                        TraceThick("GetRawOffset history batch section outside trim support skipped: " + rejectionReason + " face=" + (face.Surface?.GetType().Name ?? "null"));
                    }
                }
            }

            if (pieces.Count == 0)
            {
                reason = "no section pieces inside face";
                return false;
            }
            // A differing count is only traced, not treated as failure.
            if (pieces.Count != sectionEdges.Count)
            {
                TraceThick("GetRawOffset history batch split section edges input=" + sectionEdges.Count.ToString() +
                    " output=" + pieces.Count.ToString() + " face=" + (face.Surface?.GetType().Name ?? "null"));
            }
            return true;
        }

        /// <summary>
        /// Accepts a piece only when its 3D curve is longer than a small length, its pcurve ends
        /// are apart in UV, and the 3D curve and pcurve agree on the face per
        /// HistoryBatchBridgeCurveOnFace; otherwise reason names the failed test.
        /// </summary>
        private static bool HistoryBatchSectionPieceHasUsableGeometry(
            Face face,
            Edge piece,
            double tolerance,
            out string reason)
        {
            reason = null;
            if (face?.Surface == null || piece?.Curve3D == null)
            {
                reason = "missing face or section curve";
                return false;
            }

            // Length floor: with tolerance 1e-3 the first term is 1e-5, and the larger of that and
            // 1000 times Precision.eps applies.
            double minLength = Math.Max(tolerance * 0.01, Precision.eps * 1000.0);
            try
            {
                if (piece.Curve3D.Length <= minLength)
                {
                    reason = "3d section piece collapsed length=" + piece.Curve3D.Length.ToString("R");
                    return false;
                }
            }
            catch (Exception ex)
            {
                reason = "3d section length exception=" + ex.GetType().Name + ": " + ex.Message;
                return false;
            }

            ICurve2D pcurve = null;
            try { pcurve = piece.Curve2D(face); } catch { }
            if (pcurve == null)
            {
                reason = "missing section pcurve";
                return false;
            }

            try
            {
                // A pcurve whose ends nearly coincide is rejected, which also rejects a closed
                // pcurve whose start equals its end.
                double uvGap = UvDistanceOnFace(face, pcurve.StartPoint, pcurve.EndPoint);
                double minUvGap = Math.Max(VirtualBoundaryNodeTolerance(tolerance), 1e-7);
                if (uvGap <= minUvGap)
                {
                    reason = "pcurve section piece collapsed uvGap=" + uvGap.ToString("R");
                    return false;
                }
            }
            catch (Exception ex)
            {
                reason = "pcurve endpoint exception=" + ex.GetType().Name + ": " + ex.Message;
                return false;
            }

            // faceGap is reported in the reason only when this agreement test fails.
            if (!HistoryBatchBridgeCurveOnFace(face, piece.Curve3D, pcurve, tolerance, out double faceGap))
            {
                reason = "section pcurve/3d mismatch maxGap=" + faceGap.ToString("R");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Moves the ends of a section piece onto paves recorded for its source section. from and
        /// to are the piece's bounds as parameters on the source section; a pave whose clamped
        /// section parameter lies within 1e-6 of from competes for the start, and within 1e-6 of to
        /// for the end. Returns true when at least one end moved and the pcurve was installed on
        /// the edge.
        /// </summary>
        private static bool TrySnapHistoryBatchSectionPieceToBoundaryPaves(
            Face face,
            Edge sourceSection,
            Edge piece,
            double from,
            double to,
            IReadOnlyList<IxviToRawOffsetFaceTrimItem> items,
            Edge[] sourceLoop,
            double tolerance,
            out int snapped)
        {
            snapped = 0;
            if (face?.Surface == null || sourceSection == null || piece == null || items == null)
                return false;

            ICurve2D pieceCurve = null;
            try { pieceCurve = piece.Curve2D(face)?.Clone(); } catch { }
            if (pieceCurve == null)
                return false;

            bool pieceChanged = false;
            // Pave matches use 1e-6, looser than the 1e-7 used when splitting.
            double parameterTolerance = 1e-6;
            BRepSectionBoundaryPave bestStart = null;
            BRepSectionBoundaryPave bestEnd = null;
            double bestStartScore = double.PositiveInfinity;
            double bestEndScore = double.PositiveInfinity;
            for (int i = 0; i < items.Count; i++)
            {
                IxviToRawOffsetFaceTrimItem item = items[i];
                // Only trim items for the source section are consulted, since the piece's bounds
                // are parameters on that section.
                if (!ReferenceEquals(item?.SectionEdge, sourceSection))
                    continue;
                IReadOnlyList<BRepSectionBoundaryPave> paves = HistoryBatchPavesForFace(item.Section, face);
                if (paves == null)
                    continue;
                for (int p = 0; p < paves.Count; p++)
                {
                    BRepSectionBoundaryPave pave = paves[p];
                    if (!IsUsableBoundaryPave(pave, face, sourceLoop))
                        continue;
                    double sectionParameter = Clamp01(pave.SectionParameter);
                    if (Math.Abs(sectionParameter - from) <= parameterTolerance)
                    {
                        // The lowest score wins; on a tie the first pave seen is kept because the
                        // comparison is strict.
                        double score = HistoryBatchSectionPaveSnapScore(face, piece, pieceCurve.StartPoint, pave, true);
                        if (score < bestStartScore)
                        {
                            bestStartScore = score;
                            bestStart = pave;
                        }
                    }
                    if (Math.Abs(sectionParameter - to) <= parameterTolerance)
                    {
                        double score = HistoryBatchSectionPaveSnapScore(face, piece, pieceCurve.EndPoint, pave, false);
                        if (score < bestEndScore)
                        {
                            bestEndScore = score;
                            bestEnd = pave;
                        }
                    }
                }

            }

            if (bestStart != null && TrySnapHistoryBatchSectionPieceEndpointToPave(face, piece, pieceCurve, bestStart, true))
            {
                pieceChanged = true;
                snapped++;
            }
            if (bestEnd != null && TrySnapHistoryBatchSectionPieceEndpointToPave(face, piece, pieceCurve, bestEnd, false))
            {
                pieceChanged = true;
                snapped++;
            }

            if (!pieceChanged)
                return false;

            // The edited pcurve goes into the slot for this face; if the face is on neither side,
            // false is returned and the pcurve change is discarded, though moved vertices keep
            // their new positions.
            bool forward = piece.Forward(face);
            if (ReferenceEquals(piece.PrimaryFace, face))
                piece.SetPrimary(face, pieceCurve, forward);
            else if (ReferenceEquals(piece.SecondaryFace, face))
                piece.SetSecondary(face, pieceCurve, forward);
            else
                return false;

            // Unlike the fusion path, no surface-curve fallback follows if this rebuild fails.
            TryRebuildExistingSectionPieceFromStoredPCurves(piece, tolerance, "GetRawOffset history batch explicit pave section");
            TrySynchronizeEdge3DEndpointsToVertices(piece, tolerance, "GetRawOffset history batch explicit pave section", face);
            return snapped > 0;
        }

        /// <summary>
        /// Scores how well a pave fits a piece end as the UV distance to the pave's face point plus
        /// the 3D distance from the piece's matching 3D end to the surface point there; for example
        /// 0.002 in UV and 0.01 in space give 0.012. If the 3D part throws, the UV distance alone
        /// is returned.
        /// </summary>
        private static double HistoryBatchSectionPaveSnapScore(
            Face face,
            Edge piece,
            GeoPoint2D endpointUv,
            BRepSectionBoundaryPave pave,
            bool start)
        {
            if (face?.Surface == null || piece == null || pave == null)
                return double.PositiveInfinity;

            double score = UvDistanceOnFace(face, endpointUv, pave.FacePoint);
            try
            {
                GeoPoint endpointPoint = start ? piece.Curve3D.StartPoint : piece.Curve3D.EndPoint;
                GeoPoint pavePoint = face.Surface.PointAt(pave.FacePoint);
                score += endpointPoint | pavePoint;
            }
            catch
            {
            }
            return score;
        }

        /// <summary>
        /// Moves one end of curve to the pave's face point and the matching vertex to the surface
        /// point there. Returns false when that end is already within Precision.eps of the pave or
        /// an exception occurs, true after a move; the caller must still install curve on the edge.
        /// </summary>
        private static bool TrySnapHistoryBatchSectionPieceEndpointToPave(
            Face face,
            Edge piece,
            ICurve2D curve,
            BRepSectionBoundaryPave pave,
            bool start)
        {
            if (face?.Surface == null || piece == null || curve == null || pave == null)
                return false;

            try
            {
                GeoPoint2D uv = pave.FacePoint;
                // The surface point is evaluated before any change, so a throw here leaves curve
                // and vertex untouched.
                GeoPoint point = face.Surface.PointAt(uv);
                if (start)
                {
                    if ((curve.StartPoint | uv) <= Precision.eps)
                        return false;
                    curve.StartPoint = uv;
                    Vertex startVertex = piece.StartVertex(face);
                    if (startVertex != null)
                    {
                        startVertex.Position = point;
                        try { startVertex.AddPositionOnFace(face, uv); } catch { }
                    }
                }
                else
                {
                    if ((curve.EndPoint | uv) <= Precision.eps)
                        return false;
                    curve.EndPoint = uv;
                    Vertex endVertex = piece.EndVertex(face);
                    if (endVertex != null)
                    {
                        endVertex.Position = point;
                        try { endVertex.AddPositionOnFace(face, uv); } catch { }
                    }
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Adds the clamped section parameter of every usable pave recorded for section on this
        /// face to parameters, passing 1e-7 to AddDistinctParameter.
        /// </summary>
        private static void AddHistoryBatchSectionPaveParameters(
            Face face,
            Edge section,
            IReadOnlyList<IxviToRawOffsetFaceTrimItem> items,
            Edge[] sourceLoop,
            double tolerance,
            List<double> parameters)
        {
            if (face == null || section == null || items == null || parameters == null)
                return;

            for (int i = 0; i < items.Count; i++)
            {
                IxviToRawOffsetFaceTrimItem item = items[i];
                if (!ReferenceEquals(item?.SectionEdge, section))
                    continue;
                IReadOnlyList<BRepSectionBoundaryPave> facePaves = HistoryBatchPavesForFace(item.Section, face);
                if (facePaves == null)
                    continue;
                for (int p = 0; p < facePaves.Count; p++)
                {
                    BRepSectionBoundaryPave pave = facePaves[p];
                    if (!IsUsableBoundaryPave(pave, face, sourceLoop))
                        continue;
                    AddDistinctParameter(parameters, Clamp01(pave.SectionParameter), 1e-7);
                }
            }
        }

        /// <summary>
        /// Removes any entry within tolerance of the entry before it, walking backwards so removals
        /// do not shift indices still to be checked, and expects a sorted list. A chain collapses
        /// to its first value: {0.5, 0.50000008, 0.50000016} with 1e-7 drops index 2 (gap 8e-8),
        /// then index 1, leaving 0.5.
        /// </summary>
        private static void RemoveCloseParameters(List<double> parameters, double tolerance)
        {
            if (parameters == null || parameters.Count < 2)
                return;
            for (int i = parameters.Count - 1; i > 0; i--)
            {
                if (Math.Abs(parameters[i] - parameters[i - 1]) <= tolerance)
                    parameters.RemoveAt(i);
            }
        }

        /// <summary>
        /// Builds a new edge for the part of section between parameters from and to, with a 3D
        /// curve, a pcurve on the primary face and, when present, on the secondary face, and new
        /// vertices at both ends. Returns true with a null piece when the part is too short, false
        /// with a reason when a pcurve is missing, the pcurves cannot be reconciled, or an
        /// exception occurs.
        /// </summary>
        private static bool TryCreateHistoryBatchSectionPiece(
            Edge section,
            double from,
            double to,
            double tolerance,
            out Edge piece,
            out string reason)
        {
            piece = null;
            reason = null;
            if (section?.Curve3D == null || section.PrimaryFace == null)
            {
                reason = "missing section edge data";
                return false;
            }

            Face faceA = section.PrimaryFace;
            Face faceB = section.SecondaryFace;
            try
            {
                ICurve curve = null;
                ICurve2D pcurveA = null;
                ICurve2D pcurveB = null;
                // With two faces a joint trim of curve and both pcurves is tried first; any output
                // it leaves null is filled below.
                if (faceB != null)
                    TryTrimDualSectionWithPCurves(section, faceA, faceB, from, to, out curve, out pcurveA, out pcurveB);

                if (curve == null)
                {
                    // Fallback: trim a clone by the ordered bounds, then reverse when from is
                    // greater than to so the piece runs from from toward to. For from 0.7 and to
                    // 0.2 it trims [0.2, 0.7] and reverses.
                    curve = section.Curve3D.Clone();
                    curve.Trim(Math.Min(from, to), Math.Max(from, to));
                    if (from > to)
                        curve.Reverse();
                }

                // A too-short piece is not an error: true with a null piece lets callers skip it.
                if (curve == null || curve.Length <= Math.Max(tolerance * 0.01, Precision.eps))
                    return true;

                // Each pcurve falls back in order: joint trim result, trimmed stored pcurve, then
                // projection of the 3D piece onto the face.
                pcurveA = pcurveA ?? TryTrimSectionPcurveOnFace(section, faceA, from, to, curve, tolerance);
                pcurveA = pcurveA ?? ProjectSectionCurveOnFace(faceA, curve, tolerance);
                if (pcurveA == null)
                {
                    reason = "missing first pcurve on section piece";
                    return false;
                }

                if (faceB != null)
                {
                    pcurveB = pcurveB ?? TryTrimSectionPcurveOnFace(section, faceB, from, to, curve, tolerance);
                    pcurveB = pcurveB ?? ProjectSectionCurveOnFace(faceB, curve, tolerance);
                    if (pcurveB == null)
                    {
                        reason = "missing second pcurve on section piece";
                        return false;
                    }
                }

                if (faceB != null)
                {
                    // The endpoint gap between the 3D piece and its two pcurves is measured before
                    // rebuilding, for tracing and for deciding whether a failed rebuild can be
                    // accepted.
                    double endpointGapBeforeRebuild = MaxSectionPcurveEndpointGapToCurve(
                        curve,
                        faceA,
                        pcurveA,
                        faceB,
                        pcurveB);
                    // A successful rebuild from the two pcurves replaces curve and both pcurves;
                    // when it fails, the piece is kept only if the gap is within
                    // PcurveVertexSyncTolerance.
                    if (TryRebuildHistoryBatchSectionFromPCurves(
                        faceA,
                        faceB,
                        pcurveA,
                        pcurveB,
                        tolerance,
                        out ICurve rebuiltCurve,
                        out ICurve2D rebuiltPcurveA,
                        out ICurve2D rebuiltPcurveB,
                        out string rebuildReason))
                    {
                        curve = rebuiltCurve;
                        pcurveA = rebuiltPcurveA;
                        pcurveB = rebuiltPcurveB;
                        TraceThick("GetRawOffset history batch rebuilt section piece from face pcurves endpointGapBefore=" + endpointGapBeforeRebuild.ToString("R"));
                    }
                    else if (endpointGapBeforeRebuild > PcurveVertexSyncTolerance(tolerance))
                    {
                        reason = "section piece endpoint/pcurve gap=" + endpointGapBeforeRebuild.ToString("R") + " rebuild failed: " + rebuildReason;
                        return false;
                    }
                }

                // Vertices are created new from the final curve ends and given their UV on each
                // face, so the piece shares no vertex object with the source section.
                Vertex v1 = new Vertex(curve.StartPoint);
                Vertex v2 = new Vertex(curve.EndPoint);
                try { v1.AddPositionOnFace(faceA, pcurveA.StartPoint); } catch { }
                try { v2.AddPositionOnFace(faceA, pcurveA.EndPoint); } catch { }
                if (faceB != null)
                {
                    try { v1.AddPositionOnFace(faceB, pcurveB.StartPoint); } catch { }
                    try { v2.AddPositionOnFace(faceB, pcurveB.EndPoint); } catch { }
                }

                // Both pcurves are installed with forward set to true.
                piece = new Edge(null, curve);
                piece.SetVertices(v1, v2);
                piece.SetPrimary(faceA, pcurveA, true);
                if (faceB != null)
                    piece.SetSecondary(faceB, pcurveB, true);
                return true;
            }
            catch (Exception ex)
            {
                reason = "section piece exception=" + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }
    }
}
