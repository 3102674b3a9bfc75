/*
 * Builds a fillet face for an existing chain of edges and rebuilds faces whose boundary pcurves
 * are replaced, so that the new faces share boundary edges with their rebuilt neighbours. The
 * chain builder takes the surface of a template fillet face and attaches the neighbours' boundary
 * edges to a new face. It then closes the loop with two arc cap edges, reorients and validates the
 * face, and reports every failure as a null result. The other methods handle pcurves. They clone
 * and orient boundary pcurves against tangent segments and splice replacement pcurves into a face
 * outline, bridging gaps with straight UV segments. They also locate a 3D point as a normalized
 * parameter on a boundary pcurve by endpoint tests, inverse projection and a coarse-plus-ternary
 * search.
 */
using System;
using System.Collections.Generic;
using RalveLin.Shapes;
using RalveLin.Curve2D;

namespace RalveLin
{
    public partial class BRepOperation
    {
        /// <summary>
        /// Returns the fillet face bounded by the chain's common-side edges, an end cap arc, the
        /// other-side edges in reverse and a start cap arc, or null on any failure. On success the
        /// two out curves are the 3D curves of the start and end cap edges. The sections list must
        /// hold every section of the chain in order. Consecutive ordered edges share their joint
        /// section, so each edge's sections in sectionsByEdge must cover a contiguous slice of it.
        /// </summary>
        private static RalveLin.GeoObject.Face MakeExistingFilletAdaptiveSmoothFaceWithSharedBoundariesForIxviTo(
            System.Collections.Generic.List<IxviToAdaptiveFilletSection> sections,
            System.Collections.Generic.Dictionary<Edge, System.Collections.Generic.List<IxviToAdaptiveFilletSection>> sectionsByEdge,
            System.Collections.Generic.List<Edge> orderedEdges,
            RalveLin.GeoObject.Face rebuiltCommon,
            System.Collections.Generic.Dictionary<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face> rebuiltOtherFaces,
            int arcPointCount,
            double radius,
            double precision,
            string diagnosticName,
            out RalveLin.GeoObject.ICurve startSectionCurve,
            out RalveLin.GeoObject.ICurve endSectionCurve,
            bool trace)
        {
            // The out curves stay null on every rejection path and are only assigned just before
            // the face is returned.
            startSectionCurve = null;
            endSectionCurve = null;

            // An empty orderedEdges list is rejected here, because the later code indexes the
            // first and last chain edges unconditionally.
            if (sections == null || sectionsByEdge == null || orderedEdges == null || rebuiltCommon == null || rebuiltOtherFaces == null || orderedEdges.Count == 0)
            {
                return RejectShared("invalid input");
            }

            RalveLin.GeoObject.Face SmoothFace = null;
            // Local rejection helper that every failure path returns through. It writes the reason
            // to standard error only when trace is set, swallows any error from the write, and
            // always yields null.
            RalveLin.GeoObject.Face RejectShared(string reason)
            {
                if (trace)
                {
                    try { System.Console.Error.WriteLine("[RoundEdges existing-chain] shared chain fillet rejected: " + reason); } catch { }
                }
                return null;
            }

            RalveLin.GeoObject.ICurve templateStartCurve;
            RalveLin.GeoObject.ICurve templateEndCurve;
            // The template face is used only for its surface, which becomes the surface of the
            // result; the template's own cap curves are not used further.
            SmoothFace = MakeExistingFilletAdaptiveSmoothFaceForIxviTo(sections, arcPointCount, diagnosticName + " template", out templateStartCurve, out templateEndCurve, 1, -1);
            if (SmoothFace == null || SmoothFace.Surface == null)
            {
                return RejectShared("template face failed");
            }

            try
            {
                // The empty target face exists before any edge is attached, so shared edges can be
                // given pcurves on it before its outline is set further down.
                RalveLin.GeoObject.Face targetFace = RalveLin.GeoObject.Face.Construct();
                targetFace.Surface = SmoothFace.Surface;

                System.Collections.Generic.List<Edge> chainCommonEdges = new System.Collections.Generic.List<Edge>();
                System.Collections.Generic.List<Edge> chainOtherEdges = new System.Collections.Generic.List<Edge>();
                System.Collections.Generic.List<RalveLin.GeoObject.Face> chainOtherFaces = new System.Collections.Generic.List<RalveLin.GeoObject.Face>();

                System.Collections.Generic.List<GeoPoint2D> commonUV;
                // Each entry of commonUV is the UV of sections[i].CommonTangent on the template
                // surface, so the list is indexed by global section index and can be sliced per
                // edge.
                if (!TryBuildSectionUvListOnSurfaceForIxviTo(SmoothFace.Surface, sections, delegate(IxviToAdaptiveFilletSection section) { return section.CommonTangent; }, out commonUV))
                {
                    return RejectShared("common uv chain failed");
                }

                System.Collections.Generic.List<GeoPoint2D> otherUV;
                // otherUV is built the same way from each section's OtherTangent point and uses
                // the same global indexing as commonUV.
                if (!TryBuildSectionUvListOnSurfaceForIxviTo(SmoothFace.Surface, sections, delegate(IxviToAdaptiveFilletSection section) { return section.OtherTangent; }, out otherUV))
                {
                    return RejectShared("other uv chain failed");
                }

                // The endpoint-matching tolerance is at least 0.02 and grows with radius and
                // precision. For example, precision 1e-6 and radius 5 give max(0.01, max(0.1,
                // 0.02)) = 0.1.
                double boundaryPointTol = System.Math.Max(precision * 10000.0, System.Math.Max(radius * 0.02, 0.02));
                // Global index of the first section of the current edge, advanced after each edge
                // to that edge's last section.
                int sectionOffset = 0;

                for (int edgeIndex = 0; edgeIndex < orderedEdges.Count; edgeIndex++)
                {
                    Edge OriginalEdge = orderedEdges[edgeIndex];
                    System.Collections.Generic.List<IxviToAdaptiveFilletSection> localSections;
                    // At least two sections per edge are required so that the UV slice spans a
                    // range and the first and last sections are distinct endpoints.
                    if (OriginalEdge == null || !sectionsByEdge.TryGetValue(OriginalEdge, out localSections) || localSections == null || localSections.Count < 2)
                    {
                        return RejectShared("missing sections for edge " + edgeIndex.ToString());
                    }

                    IxviToAdaptiveFilletSection firstSection = localSections[0];
                    IxviToAdaptiveFilletSection lastSection = localSections[localSections.Count - 1];
                    // Consecutive edges overlap by one section. For example, an edge with 5
                    // sections starting at offset 0 covers global indices 0..4, and the next edge
                    // with 4 sections then covers 4..7.
                    int endGlobalIndex = sectionOffset + localSections.Count - 1;
                    if (endGlobalIndex >= sections.Count)
                    {
                        return RejectShared("global section index overflow edge " + edgeIndex.ToString());
                    }

                    // The common-side pcurve for this edge is built from the commonUV slice from
                    // sectionOffset to endGlobalIndex, running from the edge's first section to
                    // its last.
                    RalveLin.Curve2D.ICurve2D commonCurveSource = MakeCurve2DFromUvRangeForIxviTo(commonUV, sectionOffset, endGlobalIndex);
                    if (commonCurveSource == null)
                    {
                        return RejectShared("common pcurve failed edge " + edgeIndex.ToString());
                    }

                    // The existing boundary edge of the rebuilt common face is found by its 3D end
                    // positions, which must match the first and last common tangent points within
                    // boundaryPointTol.
                    Edge oldCommonEdge = FindFaceBoundaryEdgeByEndpointsForIxviTo(rebuiltCommon, firstSection.CommonTangent, lastSection.CommonTangent, boundaryPointTol);
                    if (oldCommonEdge == null)
                    {
                        return RejectShared("common edge not found edge " + edgeIndex.ToString());
                    }

                    // The found edge is attached to the target face with the new pcurve instead of
                    // being copied, so the common face and the fillet face share it; the endpoints
                    // are given in chain order, first to last.
                    if (!AttachSharedFilletBoundaryEdgeForIxviTo(
                            oldCommonEdge,
                            rebuiltCommon,
                            targetFace,
                            commonCurveSource,
                            firstSection.CommonTangent,
                            lastSection.CommonTangent,
                            precision,
                            trace,
                            "common[" + edgeIndex.ToString() + "]"))
                    {
                        return RejectShared("common attach failed edge " + edgeIndex.ToString());
                    }
                    chainCommonEdges.Add(oldCommonEdge);

                    // The neighbouring face for the whole edge is taken from the first section's
                    // OtherFace and mapped to its rebuilt counterpart.
                    RalveLin.GeoObject.Face oldOtherFace = firstSection.OtherFace;
                    RalveLin.GeoObject.Face rebuiltOtherFace;
                    if (oldOtherFace == null || !rebuiltOtherFaces.TryGetValue(oldOtherFace, out rebuiltOtherFace) || rebuiltOtherFace == null)
                    {
                        return RejectShared("rebuilt other face not found edge " + edgeIndex.ToString());
                    }

                    RalveLin.Curve2D.ICurve2D sharedOtherCurveSource = MakeCurve2DFromUvRangeForIxviTo(otherUV, sectionOffset, endGlobalIndex);
                    if (sharedOtherCurveSource == null)
                    {
                        return RejectShared("other pcurve failed edge " + edgeIndex.ToString());
                    }
                    // The other side is traversed backwards in the fillet outline, so a reversed
                    // clone of its pcurve is attached. The unreversed source is left as built.
                    RalveLin.Curve2D.ICurve2D sharedOtherCurveSourceReversed = sharedOtherCurveSource.Clone();
                    if (sharedOtherCurveSourceReversed == null)
                    {
                        return RejectShared("other reverse pcurve failed edge " + edgeIndex.ToString());
                    }
                    sharedOtherCurveSourceReversed.Reverse();

                    Edge oldOtherEdge = FindFaceBoundaryEdgeByEndpointsForIxviTo(rebuiltOtherFace, firstSection.OtherTangent, lastSection.OtherTangent, boundaryPointTol);
                    if (oldOtherEdge == null)
                    {
                        return RejectShared("other edge not found edge " + edgeIndex.ToString());
                    }

                    // The endpoints here are passed last then first, matching the reversed pcurve.
                    if (!AttachSharedFilletBoundaryEdgeForIxviTo(
                            oldOtherEdge,
                            rebuiltOtherFace,
                            targetFace,
                            sharedOtherCurveSourceReversed,
                            lastSection.OtherTangent,
                            firstSection.OtherTangent,
                            precision,
                            trace,
                            "other[" + edgeIndex.ToString() + "]"))
                    {
                        return RejectShared("other attach failed edge " + edgeIndex.ToString());
                    }
                    chainOtherEdges.Add(oldOtherEdge);
                    chainOtherFaces.Add(rebuiltOtherFace);
                    // Setting the offset to the end index, not one past it, makes the next edge
                    // start on the joint section shared with this one.
                    sectionOffset = endGlobalIndex;
                }

                // Each loop iteration adds one entry to each list or returns, so this check guards
                // the later index-based pairing of other edges with their faces.
                if (chainCommonEdges.Count == 0 || chainOtherEdges.Count != chainCommonEdges.Count || chainOtherFaces.Count != chainOtherEdges.Count)
                {
                    return RejectShared("edge counts mismatch");
                }

                IxviToAdaptiveFilletSection startSection = sections[0];
                IxviToAdaptiveFilletSection endSection = sections[sections.Count - 1];
                // The end cap arc runs across the last section from the common side to the other
                // side, and the start cap runs across the first section from the other side back
                // to the common side, which closes the loop.
                RalveLin.Curve2D.ICurve2D endArcPCurve = MakeSectionArcCurve2DOnSurfaceForIxviTo(SmoothFace.Surface, endSection, true);
                RalveLin.Curve2D.ICurve2D startArcPCurve = MakeSectionArcCurve2DOnSurfaceForIxviTo(SmoothFace.Surface, startSection, false);
                if (endArcPCurve == null || startArcPCurve == null)
                {
                    return RejectShared("cap pcurve failed");
                }
                try
                {
                    // The arc ends are snapped to the exact UV points used by the adjacent chain
                    // pcurves. Any exception while doing so rejects the face.
                    IxviToForceCurveEndPoints(endArcPCurve, commonUV[commonUV.Count - 1], otherUV[otherUV.Count - 1]);
                    IxviToForceCurveEndPoints(startArcPCurve, otherUV[0], commonUV[0]);
                }
                catch
                {
                    return RejectShared("cap endpoint sync failed");
                }

                // Because the other-side edges run backwards, the end cap ends at the start vertex
                // of the last other edge and the start cap begins at the end vertex of the first
                // other edge.
                Vertex endCapStart = chainCommonEdges[chainCommonEdges.Count - 1].EndVertex(targetFace);
                Vertex endCapEnd = chainOtherEdges[chainOtherEdges.Count - 1].StartVertex(targetFace);
                Vertex startCapStart = chainCommonEdges[0].StartVertex(targetFace);
                Vertex startCapEnd = chainOtherEdges[0].EndVertex(targetFace);
                if (endCapStart == null || endCapEnd == null || startCapStart == null || startCapEnd == null)
                {
                    return RejectShared("cap vertex failed");
                }

                // The start cap is built from startCapEnd to startCapStart, so its direction
                // follows the loop from the other side back to the common side.
                Edge endCapEdge = MakeFilletFaceEdgeFromPCurveForIxviTo(targetFace, SmoothFace.Surface, endArcPCurve, endCapStart, endCapEnd);
                Edge startCapEdge = MakeFilletFaceEdgeFromPCurveForIxviTo(targetFace, SmoothFace.Surface, startArcPCurve, startCapEnd, startCapStart);
                if (endCapEdge == null || startCapEdge == null || endCapEdge.Curve3D == null || startCapEdge.Curve3D == null)
                {
                    return RejectShared("cap edge failed");
                }

                // The outline is common edges in order, end cap, other edges in reverse, then
                // start cap. For two chain edges that is c0, c1, endCap, o1, o0, startCap, six
                // edges in all.
                System.Collections.Generic.List<Edge> chainOutline = new System.Collections.Generic.List<Edge>();
                chainOutline.AddRange(chainCommonEdges);
                chainOutline.Add(endCapEdge);
                for (int i = chainOtherEdges.Count - 1; i >= 0; i--)
                {
                    chainOutline.Add(chainOtherEdges[i]);
                }
                chainOutline.Add(startCapEdge);

                // Near-coincident vertices along the outline, within the same endpoint tolerance,
                // are merged before the loop is closed.
                MergeCloseFilletOutlineVerticesForIxviTo(targetFace, chainOutline, boundaryPointTol, trace);

                // Each outline edge's start and end vertex on the target face is recorded now,
                // before Set and canonicalization can change edge directions, so the orientation
                // can be restored afterwards.
                System.Collections.Generic.List<Vertex> desiredStarts = new System.Collections.Generic.List<Vertex>(chainOutline.Count);
                System.Collections.Generic.List<Vertex> desiredEnds = new System.Collections.Generic.List<Vertex>(chainOutline.Count);
                for (int i = 0; i < chainOutline.Count; i++)
                {
                    Vertex stVertex = null;
                    Vertex endVertex = null;
                    try { stVertex = chainOutline[i].StartVertex(targetFace); } catch { }
                    try { endVertex = chainOutline[i].EndVertex(targetFace); } catch { }
                    if (stVertex == null || endVertex == null)
                    {
                        return RejectShared("outline desired vertex failed " + i.ToString());
                    }
                    desiredStarts.Add(stVertex);
                    desiredEnds.Add(endVertex);
                }

                // The target face receives the template surface and the closed outline, with no
                // holes.
                targetFace.Set(SmoothFace.Surface, chainOutline.ToArray(), null, false, true);
                for (int i = 0; i < chainCommonEdges.Count; i++)
                {
                    // Each shared common edge is canonicalized between the rebuilt common face and
                    // the fillet face, and any failure rejects the whole face.
                    if (!CanonicalizeSharedFilletBoundaryEdgeForIxviTo(
                            chainCommonEdges[i],
                            rebuiltCommon,
                            targetFace,
                            precision,
                            trace,
                            "common[" + i.ToString() + "]"))
                    {
                        return RejectShared("common canonical failed edge " + i.ToString());
                    }
                }
                for (int i = 0; i < chainOtherEdges.Count; i++)
                {
                    // Other edges are paired by index with chainOtherFaces, which is filled in the
                    // same order as chainOtherEdges.
                    if (!CanonicalizeSharedFilletBoundaryEdgeForIxviTo(
                            chainOtherEdges[i],
                            chainOtherFaces[i],
                            targetFace,
                            precision,
                            trace,
                            "other[" + i.ToString() + "]"))
                    {
                        return RejectShared("other canonical failed edge " + i.ToString());
                    }
                }

                // These pcurves are read after canonicalization because it may have changed them,
                // and the cap edges are synced to their current ends.
                RalveLin.Curve2D.ICurve2D endCommonPC = chainCommonEdges[chainCommonEdges.Count - 1].Curve2D(targetFace);
                RalveLin.Curve2D.ICurve2D endOtherPC = chainOtherEdges[chainOtherEdges.Count - 1].Curve2D(targetFace);
                RalveLin.Curve2D.ICurve2D startOtherPC = chainOtherEdges[0].Curve2D(targetFace);
                RalveLin.Curve2D.ICurve2D startCommonPC = chainCommonEdges[0].Curve2D(targetFace);
                if (endCommonPC == null || endOtherPC == null || startOtherPC == null || startCommonPC == null)
                {
                    return RejectShared("cap adjacent pcurve missing");
                }

                // The end cap must run from the end of the last common pcurve to the start of the
                // last other pcurve.
                if (!SyncFilletCapEdgeToPCurveEndsForIxviTo(endCapEdge, targetFace, endCommonPC.EndPoint, endOtherPC.StartPoint))
                {
                    return RejectShared("end cap sync failed");
                }
                // The start cap must run from the end of the first other pcurve to the start of
                // the first common pcurve.
                if (!SyncFilletCapEdgeToPCurveEndsForIxviTo(startCapEdge, targetFace, startOtherPC.EndPoint, startCommonPC.StartPoint))
                {
                    return RejectShared("start cap sync failed");
                }

                // Restore the fillet side's own face direction after any
                // shared canonicalization that may have kept the Edge object.
                for (int i = 0; i < chainOutline.Count; i++)
                {
                    // Each outline edge is put back to the start and end vertices recorded before
                    // Set, so the loop keeps its intended traversal on the fillet face.
                    if (!SetEdgePCurveInFaceDirectionForIxviTo(chainOutline[i], targetFace, desiredStarts[i], desiredEnds[i]))
                    {
                        return RejectShared("outline face direction sync failed " + i.ToString());
                    }
                }

                // After alignment the outline is re-read from the face, so the trace and the count
                // reported at the end use the order the face stores.
                AlignPCurvesToStoredFaceOutlineForIxviTo(targetFace, chainOutline, trace, "shared chain fillet face");
                chainOutline = new System.Collections.Generic.List<Edge>(targetFace.OutlineEdges);
                if (trace)
                {
                    try
                    {
                        // Diagnostic pass over consecutive outline edges, wrapping the last edge
                        // back to the first. It logs 3D vertex gaps, raw and orientation-aware UV
                        // gaps, the curve and surface types, an orientation value and the face's
                        // own next-edge index.
                        for (int i = 0; i < chainOutline.Count; i++)
                        {
                            int next = (i + 1) % chainOutline.Count;
                            Vertex endVertex = chainOutline[i].EndVertex(targetFace);
                            Vertex nextStartVertex = chainOutline[next].StartVertex(targetFace);
                            double vertexGap = double.PositiveInfinity;
                            if (endVertex != null && nextStartVertex != null)
                            {
                                vertexGap = endVertex.Position | nextStartVertex.Position;
                            }

                            RalveLin.Curve2D.ICurve2D endPC = chainOutline[i].Curve2D(targetFace);
                            RalveLin.Curve2D.ICurve2D nextPC = chainOutline[next].Curve2D(targetFace);
                            double uvGap = double.PositiveInfinity;
                            double orientedUvGap = double.PositiveInfinity;
                            if (endPC != null && nextPC != null)
                            {
                                uvGap = endPC.EndPoint | nextPC.StartPoint;
                                bool endForward = true;
                                bool nextForward = true;
                                try { endForward = chainOutline[i].Forward(targetFace); } catch { }
                                try { nextForward = chainOutline[next].Forward(targetFace); } catch { }
                                GeoPoint2D endUV = endForward ? endPC.EndPoint : endPC.StartPoint;
                                // The oriented gap uses each edge's Forward flag on the target
                                // face to pick which pcurve end meets the next edge. If Forward
                                // throws, the edge counts as forward.
                                GeoPoint2D nextUV = nextForward ? nextPC.StartPoint : nextPC.EndPoint;
                                orientedUvGap = endUV | nextUV;
                            }

                            // orientDiag stays NaN when there is no pcurve, the surface
                            // derivatives give a near-zero normal, or a call throws. Otherwise it
                            // is the surface normal dotted with the cross product of the mapped
                            // right-hand and start directions of the pcurve.
                            double orientDiag = System.Double.NaN;
                            if (endPC != null)
                            {
                                try
                                {
                                    GeoPoint surfacePoint;
                                    GeoVector surfaceU;
                                    GeoVector surfaceV;
                                    SmoothFace.Surface.DerivationAt(endPC.StartPoint, out surfacePoint, out surfaceU, out surfaceV);
                                    GeoVector surfaceNormal = surfaceU ^ surfaceV;
                                    if (surfaceNormal.Length > Precision.eps)
                                    {
                                        ModOp toPlane = new ModOp(surfaceU, surfaceV, surfaceNormal, surfacePoint);
                                        GeoVector uvDirection = toPlane * new GeoVector(endPC.StartDirection);
                                        GeoVector uvRightDirection = toPlane * new GeoVector(endPC.StartDirection.ToRight());
                                        orientDiag = surfaceNormal * (uvRightDirection ^ uvDirection);
                                    }
                                }
                                catch { }
                            }

                            // nextByFace is -2 if never set, -3 if GetNextEdge throws, and -1 if
                            // the face's next edge is not in the outline list.
                            int nextByFace = -2;
                            try
                            {
                                Edge faceNext = targetFace.GetNextEdge(chainOutline[i]);
                                nextByFace = chainOutline.IndexOf(faceNext);
                            }
                            catch
                            {
                                nextByFace = -3;
                            }

                            System.Console.Error.WriteLine(
                                "[RoundEdges existing-chain] shared outline gap[" + i.ToString() + "->" + next.ToString() + "]" +
                                " vertex=" + vertexGap.ToString("G17") +
                                " uv=" + uvGap.ToString("G17") +
                                " orientedUv=" + orientedUvGap.ToString("G17") +
                                " edge=" + (chainOutline[i].Curve3D == null ? "<null>" : chainOutline[i].Curve3D.GetType().Name) +
                                " next=" + (chainOutline[next].Curve3D == null ? "<null>" : chainOutline[next].Curve3D.GetType().Name) +
                                " primary=" + ((chainOutline[i].PrimaryFace == null || chainOutline[i].PrimaryFace.Surface == null) ? "<null>" : chainOutline[i].PrimaryFace.Surface.GetType().Name) +
                                " secondary=" + ((chainOutline[i].SecondaryFace == null || chainOutline[i].SecondaryFace.Surface == null) ? "<null>" : chainOutline[i].SecondaryFace.Surface.GetType().Name) +
                                " orientD=" + orientDiag.ToString("G17") +
                                " nextByFace=" + nextByFace.ToString());
                        }
                    }
                    catch { }
                }

                // The reason is captured before CheckConsistency and again after it in the trace,
                // so any change made by that call shows in the log.
                string consistencyReason = DiagnoseFaceConsistencyForIxviTo(targetFace);
                bool consistencyOk = targetFace.CheckConsistency();

                if (trace)
                {
                    try { System.Console.Error.WriteLine("[RoundEdges existing-chain] shared chain consistency before reverse=" + consistencyOk.ToString() + " reasonBeforeCall=" + consistencyReason + " reason=" + DiagnoseFaceConsistencyForIxviTo(targetFace)); } catch { }
                }
                // An inconsistent face gets one retry with reversed orientation and is rejected if
                // it is still inconsistent.
                if (!consistencyOk)
                {
                    targetFace.ReverseOrientation();
                    consistencyOk = targetFace.CheckConsistency();
                    if (trace)
                    {
                        try { System.Console.Error.WriteLine("[RoundEdges existing-chain] shared chain consistency after reverse=" + consistencyOk.ToString() + " reason=" + DiagnoseFaceConsistencyForIxviTo(targetFace)); } catch { }
                    }
                    if (!consistencyOk)
                    {
                        return RejectShared("face consistency failed");
                    }
                }

                try
                {
                    RalveLin.GeoObject.BRepFaceLoopValidationReport sharedChainValidation;
                    // Strict loop validation uses the larger of the caller's precision and a
                    // hundred times Precision.eps. A failure or an exception in validation rejects
                    // the face.
                    bool sharedChainValid = RalveLin.GeoObject.BRepFaceLoopValidator.ValidateFace(
                        targetFace,
                        System.Math.Max(precision, RalveLin.Precision.eps * 100.0),
                        out sharedChainValidation);
                    if (trace)
                    {
                        System.Console.Error.WriteLine("[RoundEdges existing-chain] shared chain strict face=" + sharedChainValid.ToString() + " " + sharedChainValidation.ToString().Replace(System.Environment.NewLine, " | "));
                    }
                    if (!sharedChainValid)
                    {
                        return RejectShared("strict face validation failed");
                    }
                }
                catch (System.Exception sharedChainValidationEx)
                {
                    if (trace)
                    {
                        System.Console.Error.WriteLine("[RoundEdges existing-chain] shared chain strict face exception " + sharedChainValidationEx.GetType().Name + ": " + sharedChainValidationEx.Message);
                    }
                    return RejectShared("strict face validation exception");
                }

                // The fillet face takes its attributes from the rebuilt common face, and a failure
                // here does not reject the face.
                try { targetFace.CopyAttributes(rebuiltCommon); } catch { }

                // The returned section curves are the 3D curves of the cap edges, which were
                // checked non-null when the caps were built.
                startSectionCurve = startCapEdge.Curve3D;
                endSectionCurve = endCapEdge.Curve3D;

                if (trace)
                {
                    try { System.Console.Error.WriteLine("[RoundEdges existing-chain] shared chain fillet face edges=" + chainOutline.Count.ToString() + " common=" + chainCommonEdges.Count.ToString() + " other=" + chainOtherEdges.Count.ToString()); } catch { }
                }
                return targetFace;
            }
            catch (System.Exception ex)
            {
                // Any unexpected exception in the build is logged in full when tracing and then
                // turned into an ordinary null rejection.
                if (trace)
                {
                    try { System.Console.Error.WriteLine("[RoundEdges existing-chain] shared-boundary exception detail: " + ex.ToString()); } catch { }
                }
                return RejectShared("exception " + ex.GetType().Name + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Returns an independent pcurve for the segment's edge on the face, oriented to run from
        /// the segment's start point to its end point, or null. The edge's stored pcurve is cloned
        /// first. If that is missing or throws, the edge's 3D curve is projected onto the surface
        /// and the projection is traced.
        /// </summary>
        private static RalveLin.Curve2D.ICurve2D CloneBoundaryCurve2DForSegmentForIxviTo(RalveLin.GeoObject.Face face, IxviToGeneralTangentSegment segment)
        {
            if (face == null || face.Surface == null || segment == null || segment.Edge == null)
            {
                return null;
            }

            RalveLin.Curve2D.ICurve2D source = null;
            try
            {
                source = segment.Edge.Curve2D(face);
                source = source == null ? null : source.Clone();
            }
            catch
            {
                source = null;
            }

            if (source == null)
            {
                try
                {
                    source = face.Surface.GetProjectedCurve(segment.Edge.Curve3D, 0.0);
                    IxviToTraceFillet("[BRepFillet] clone boundary projected pcurve surface=" + face.Surface.GetType().Name + " pcurve=" + (source == null ? "null" : source.GetType().Name) + " curve3d=" + segment.Edge.Curve3D.GetType().Name);
                }
                catch
                {
                    source = null;
                }
            }

            if (source == null)
            {
                return null;
            }

            // Orientation compares the summed 3D distances of the pcurve ends to the segment ends,
            // direct versus swapped. For example, direct errors 0.01 + 0.01 = 0.02 against swapped
            // errors 10 + 10 = 20 keep the curve as it is. A failure in this test leaves the curve
            // unreversed.
            try
            {
                GeoPoint directStart = face.Surface.PointAt(source.StartPoint);
                GeoPoint directEnd = face.Surface.PointAt(source.EndPoint);
                double directScore = ((directStart | segment.StartPoint) + (directEnd | segment.EndPoint));
                double reversedScore = ((directEnd | segment.StartPoint) + (directStart | segment.EndPoint));
                if (reversedScore < directScore)
                {
                    source.Reverse();
                }
            }
            catch
            {
            }

            return source;
        }

        /// <summary>
        /// Reverses the given curve in place when its ends, mapped to 3D on the face, match the
        /// segment ends better in swapped order, using the same sum-of-distances test as the clone
        /// method. Null input or an exception leaves it untouched.
        /// </summary>
        private static void OrientReplacementCurve2DForSegmentForIxviTo(RalveLin.GeoObject.Face face, IxviToGeneralTangentSegment segment, RalveLin.Curve2D.ICurve2D curve)
        {
            if (face == null || face.Surface == null || segment == null || curve == null)
            {
                return;
            }

            try
            {
                GeoPoint directStart = face.Surface.PointAt(curve.StartPoint);
                GeoPoint directEnd = face.Surface.PointAt(curve.EndPoint);
                double directScore = ((directStart | segment.StartPoint) + (directEnd | segment.EndPoint));
                double reversedScore = ((directEnd | segment.StartPoint) + (directStart | segment.EndPoint));
                if (reversedScore < directScore)
                {
                    curve.Reverse();
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Treats two UV points as the same boundary point when they are within 1000 times
        /// Precision.eps in parameter space, or else when their 3D surface points are that close.
        /// The 3D test also covers distinct UV points that map to one 3D point. It returns false on
        /// a null face or an exception.
        /// </summary>
        private static bool SameSurfacePoint2DForIxviTo(RalveLin.GeoObject.Face face, GeoPoint2D a, GeoPoint2D b)
        {
            try
            {
                if ((a | b) <= RalveLin.Precision.eps * 1000.0)
                {
                    return true;
                }
                if (face != null && face.Surface != null)
                {
                    GeoPoint pa = face.Surface.PointAt(a);
                    GeoPoint pb = face.Surface.PointAt(b);
                    return (pa | pb) <= RalveLin.Precision.eps * 1000.0;
                }
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Rebuilds a face whose outline loop has some edges' pcurves replaced, and returns the
        /// consistent new face or null on any failure. The loop is reordered as segments, and
        /// replacement or cloned original pcurves are chained with straight UV bridges over gaps. A
        /// face is made on a cloned surface and its outline edges are moved to the final face.
        /// Holes are copied from the source face's pcurves.
        /// </summary>
        private static RalveLin.GeoObject.Face MakeFaceReplacingBoundaryCurves2DForIxviTo(
            RalveLin.GeoObject.Face sourceFace,
            System.Collections.Generic.Dictionary<Edge, RalveLin.Curve2D.ICurve2D> replacements,
            string diagnosticName)
        {
            if (sourceFace == null || sourceFace.Surface == null || replacements == null || replacements.Count == 0)
            {
                return null;
            }

            try
            {
                bool traceExistingChain = false;
                try
                {
                    // Tracing is enabled only when this environment variable is "1" or "true" in
                    // any case. Any error reading it leaves tracing off.
                    string traceValue = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_CHAIN");
                    traceExistingChain = traceValue == "1" || string.Equals(traceValue, "true", System.StringComparison.OrdinalIgnoreCase);
                }
                catch
                {
                }

                void TraceBoundary(string message)
                {
                    if (!traceExistingChain)
                    {
                        return;
                    }
                    try
                    {
                        System.Console.Error.WriteLine("[RoundEdges existing-chain] " + diagnosticName + " " + message);
                    }
                    catch
                    {
                    }
                }

                System.Collections.Generic.List<Edge> replacedEdges = new System.Collections.Generic.List<Edge>(replacements.Keys);
                System.Collections.Generic.List<IxviToGeneralTangentSegment> originalSegments;
                System.Collections.Generic.HashSet<Edge> replacedEdgeSet;
                // The outline loop that contains all replaced edges is ordered into tangent
                // segments, and the set of those edges found in the loop is returned with it. If
                // ordering fails, no face is built.
                if (!TryOrderFaceBoundaryLoopContainingEdgesForIxviTo(sourceFace, replacedEdges.ToArray(), out originalSegments, out replacedEdgeSet))
                {
                    return null;
                }

                System.Collections.Generic.List<RalveLin.Curve2D.ICurve2D> chainCurves = new System.Collections.Generic.List<RalveLin.Curve2D.ICurve2D>();
                RalveLin.Curve2D.ICurve2D previousBoundary = null;
                RalveLin.Curve2D.ICurve2D firstBoundary = null;
                for (int si = 0; si < originalSegments.Count; si++)
                {
                    IxviToGeneralTangentSegment segment = originalSegments[si];
                    if (segment == null || segment.Edge == null)
                    {
                        return null;
                    }

                    RalveLin.Curve2D.ICurve2D boundary = null;
                    RalveLin.Curve2D.ICurve2D replacement;
                    // An edge is replaced only if it is both in the loop's replaced set and in the
                    // dictionary. The replacement is cloned so the caller's curve is not reversed
                    // or shifted by the orientation step.
                    if (replacedEdgeSet.Contains(segment.Edge) && replacements.TryGetValue(segment.Edge, out replacement))
                    {
                        boundary = replacement.Clone();
                        OrientReplacementCurve2DForSegmentForIxviTo(sourceFace, segment, boundary);
                    }
                    else
                    {
                        boundary = CloneBoundaryCurve2DForSegmentForIxviTo(sourceFace, segment);
                    }

                    if (boundary == null)
                    {
                        return null;
                    }

                    if (previousBoundary != null)
                    {
                        // The next curve is first shifted by a period so it starts near the
                        // previous end on periodic surfaces. A Line2D bridge is inserted only when
                        // the ends still differ on the surface.
                        try { RalveLin.GeoObject.SurfaceHelper.AdjustPeriodicStartPoint(sourceFace.Surface, previousBoundary.EndPoint, boundary); } catch { }
                        if (!SameSurfacePoint2DForIxviTo(sourceFace, previousBoundary.EndPoint, boundary.StartPoint))
                        {
                            chainCurves.Add(new RalveLin.Curve2D.Line2D(previousBoundary.EndPoint, boundary.StartPoint));
                        }
                    }

                    chainCurves.Add(boundary);
                    if (firstBoundary == null)
                    {
                        firstBoundary = boundary;
                    }
                    previousBoundary = boundary;
                }

                // The loop is closed the same way between the last curve and the first, so the
                // chain is a closed oriented list.
                if (previousBoundary != null && firstBoundary != null)
                {
                    try { RalveLin.GeoObject.SurfaceHelper.AdjustPeriodicStartPoint(sourceFace.Surface, previousBoundary.EndPoint, firstBoundary); } catch { }
                    if (!SameSurfacePoint2DForIxviTo(sourceFace, previousBoundary.EndPoint, firstBoundary.StartPoint))
                    {
                        chainCurves.Add(new RalveLin.Curve2D.Line2D(previousBoundary.EndPoint, firstBoundary.StartPoint));
                    }
                }

                // Fewer than three curves cannot bound a face here, so such a chain yields null.
                if (chainCurves.Count < 3)
                {
                    return null;
                }

                RalveLin.Shapes.Border shape = RalveLin.Shapes.Border.FromOrientedList(chainCurves.ToArray());
                if (shape == null)
                {
                    return null;
                }

                // The face is made on a clone of the source surface, and the same clone is later
                // used for the hole edges and for Set.
                RalveLin.GeoObject.ISurface surface = sourceFace.Surface.Clone();
                RalveLin.GeoObject.Face replacement2 = RalveLin.GeoObject.Face.MakeFace(surface, new RalveLin.Shapes.SimpleShape(shape));
                if (replacement2 == null)
                {
                    return null;
                }

                // Create the final face first and attach every boundary edge
                // to it, so that each edge carries a pcurve on the final surface.
                RalveLin.GeoObject.Face targetFace = RalveLin.GeoObject.Face.Construct();
                // Each outline edge of the temporary face is moved to the final face with
                // ReplaceFace instead of being rebuilt.
                Edge[] outlineEdges = replacement2.OutlineEdges;
                for (int ei = 0; ei < outlineEdges.Length; ei++)
                {
                    outlineEdges[ei].ReplaceFace(replacement2, targetFace);
                }

                // Hole edges are rebuilt with Edge.MakeEdge from clones of the source face's hole
                // pcurves on the cloned surface. A missing hole pcurve is traced and gives null.
                Edge[][] holeEdges = new Edge[sourceFace.HoleCount][];
                for (int hi = 0; hi < holeEdges.Length; hi++)
                {
                    Edge[] hole = sourceFace.HoleEdges(hi);
                    holeEdges[hi] = new Edge[hole.Length];
                    for (int ei = 0; ei < hole.Length; ei++)
                    {
                        RalveLin.Curve2D.ICurve2D holeBoundary = hole[ei].Curve2D(sourceFace);
                        if (holeBoundary == null)
                        {
                            TraceBoundary("hole pcurve missing index=" + hi.ToString() + "/" + ei.ToString());
                            return null;
                        }
                        holeEdges[hi][ei] = Edge.MakeEdge(targetFace, surface, holeBoundary.Clone());
                        if (holeEdges[hi][ei] == null)
                        {
                            return null;
                        }
                    }
                }

                targetFace.Set(surface, outlineEdges, holeEdges, false, true);
                targetFace.CopyAttributes(sourceFace);
                replacement2 = targetFace;

                if (replacement2 == null)
                {
                    return null;
                }

                // A face that fails the consistency check gets one retry with reversed
                // orientation, and null is returned if that also fails.
                if (!replacement2.CheckConsistency())
                {
                    replacement2.ReverseOrientation();
                    if (!replacement2.CheckConsistency())
                    {
                        return null;
                    }
                }

                return replacement2;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Finds the UV of a 3D point on the face by surface inversion, shifted by a period toward
        /// near. It succeeds only if the surface point at that UV is within max(100 × precision,
        /// 1000 × Precision.eps) of the point; for precision 1e-6 the first term is 1e-4. On a null
        /// surface or an exception it returns false with uv at the origin.
        /// </summary>
        private static bool TryProjectPointOnFaceNearForIxviTo(RalveLin.GeoObject.Face face, GeoPoint point, GeoPoint2D near, double precision, out GeoPoint2D uv)
        {
            uv = GeoPoint2D.Origin;
            if (face == null || face.Surface == null)
            {
                return false;
            }

            try
            {
                uv = face.Surface.PositionOf(point);
                uv = IxviToAdjustPeriodicNear(face.Surface, near, uv);
                double error = face.Surface.PointAt(uv) | point;
                double tol = System.Math.Max(precision * 100.0, RalveLin.Precision.eps * 1000.0);
                return error <= tol;
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Finds the normalized 0..1 parameter on a boundary pcurve whose surface point is closest
        /// in 3D to the given point, preferring positions near preferredPosition on ties. The best
        /// position, UV and distance are written out even when the result is false because the
        /// distance exceeds the acceptance limit.
        /// </summary>
        private static bool TryFindBoundaryCurvePositionByFacePointForIxviTo(
            RalveLin.GeoObject.Face face,
            RalveLin.Curve2D.ICurve2D curve,
            GeoPoint point,
            GeoPoint2D near,
            double preferredPosition,
            double precision,
            string diagnosticName,
            out double position,
            out GeoPoint2D pointOnCurve,
            out double bestDistance)
        {
            position = preferredPosition;
            pointOnCurve = GeoPoint2D.Origin;
            bestDistance = double.MaxValue;
            if (face == null || face.Surface == null || curve == null)
            {
                return false;
            }

            double bestPosition = preferredPosition;
            GeoPoint2D bestPointOnCurve = GeoPoint2D.Origin;
            double bestDistanceLocal = double.MaxValue;
            // The preferred position is clamped to 0..1, while the early-return default for
            // position keeps the raw preferredPosition.
            double preferred = IxviToClamp(preferredPosition, 0.0, 1.0);
            // Distances within this tolerance of the current best count as ties, and a tie is
            // settled toward the preferred position.
            double tieTolerance = System.Math.Max(precision * 10.0, RalveLin.Precision.eps * 1000.0);

            // An end of the pcurve that already lies on the point is taken
            // directly, starting with the end nearer to the preferred position.
            double exactTol = System.Math.Max(1.0e-10, System.Math.Min(precision, 1.0e-8));
            // exactTol lies between 1e-10 and 1e-8; with precision 1e-6 it is 1e-8. With preferred
            // at most 0.5, the start end is tested first.
            double[] endpointCandidates = preferred <= 0.5 ? new double[] { 0.0, 1.0 } : new double[] { 1.0, 0.0 };
            for (int ec = 0; ec < endpointCandidates.Length; ec++)
            {
                GeoPoint2D candidateUV = curve.PointAt(endpointCandidates[ec]);
                double endpointError = face.Surface.PointAt(candidateUV) | point;
                if (endpointError <= exactTol)
                {
                    position = endpointCandidates[ec];
                    pointOnCurve = candidateUV;
                    bestDistance = endpointError;
                    return true;
                }
            }

            // Probe the pcurve by its own parameter and measure the distance
            // of the surface point in 3D.
            {
                // Local probe that clamps the candidate, measures the 3D distance of its surface
                // point from the target, and returns that distance. It updates the shared best
                // only on a strict improvement beyond tieTolerance, or on a tie that lies nearer
                // the preferred position.
                void TraceCurveCandidate(double candidate, out double distance)
                {
                    candidate = IxviToClampFilletParameter(candidate, 0.0, 1.0);
                    GeoPoint2D probeUV = curve.PointAt(candidate);
                    double d = face.Surface.PointAt(probeUV) | point;
                    distance = d;
                    if (d < bestDistanceLocal - tieTolerance)
                    {
                        bestDistanceLocal = d;
                        bestPosition = candidate;
                        bestPointOnCurve = probeUV;
                    }
                    else if (System.Math.Abs(d - bestDistanceLocal) <= tieTolerance)
                    {
                        double currentDelta = System.Math.Abs(candidate - preferred);
                        double bestDelta = System.Math.Abs(bestPosition - preferred);
                        if (currentDelta < bestDelta)
                        {
                            bestDistanceLocal = d;
                            bestPosition = candidate;
                            bestPointOnCurve = probeUV;
                        }
                    }
                }

                double probeDistance;
                // Seeding with both ends and the preferred position gives the later searches a
                // baseline best.
                TraceCurveCandidate(0.0, out probeDistance);
                TraceCurveCandidate(1.0, out probeDistance);
                TraceCurveCandidate(preferred, out probeDistance);

                // Try the surface inverse of the point first.
                GeoPoint2D near2DForCurve = GeoPoint2D.Origin;
                bool near2DForCurveKnown = false;
                try
                {
                    near2DForCurve = face.Surface.PositionOf(point);
                    near2DForCurve = IxviToAdjustPeriodicNear(face.Surface, near, near2DForCurve);
                    near2DForCurveKnown = true;

                    // The surface inverse of the point, shifted near the given UV, is mapped back
                    // to a pcurve parameter. NaN or infinite parameters are not probed.
                    double inversePosition = curve.PositionOf(near2DForCurve);
                    if (!double.IsNaN(inversePosition) && !double.IsInfinity(inversePosition))
                    {
                        TraceCurveCandidate(inversePosition, out probeDistance);
                    }
                }
                catch
                {
                    near2DForCurveKnown = false;
                }

                // Also try the perpendicular feet of the inverse point on the pcurve.
                if (near2DForCurveKnown)
                {
                    try
                    {
                        // Each perpendicular foot of the inverse UV on the pcurve is probed as a
                        // further candidate. An exception here skips the feet and leaves the
                        // sampling below.
                        GeoPoint2D[] foot = curve.PerpendicularFoot(near2DForCurve);
                        if (foot != null)
                        {
                            for (int fi = 0; fi < foot.Length; fi++)
                            {
                                double footPosition = curve.PositionOf(foot[fi]);
                                if (!double.IsNaN(footPosition) && !double.IsInfinity(footPosition))
                                {
                                    TraceCurveCandidate(footPosition, out probeDistance);
                                }
                            }
                        }
                    }
                    catch
                    {
                        // Use the PositionOf probes below.
                    }
                }

                // The coarse pass probes 65 evenly spaced parameters, 0, 1/64, …, 1.
                // coarseBestPosition follows only strict improvements found in this pass and
                // otherwise keeps the best from the earlier probes.
                double coarseBestPosition = bestPosition;
                const int coarseSteps = 64;
                for (int i = 0; i <= coarseSteps; i++)
                {
                    double current = ((double)i) / ((double)coarseSteps);
                    double before = bestDistanceLocal;
                    TraceCurveCandidate(current, out probeDistance);
                    if (bestDistanceLocal < before - tieTolerance)
                    {
                        coarseBestPosition = bestPosition;
                    }
                }

                // A ternary search runs on a window of ±1/64 around the coarse best, clamped to
                // 0..1. Each pass keeps two thirds of the window, so 32 passes narrow a full 2/64
                // window to about 7e-8, well above the 1e-12 stop. Every probe also goes through
                // the tracked best.
                double refineRadius = 1.0 / ((double)coarseSteps);
                double refineStart = IxviToClamp(coarseBestPosition - refineRadius, 0.0, 1.0);
                double refineEnd = IxviToClamp(coarseBestPosition + refineRadius, 0.0, 1.0);
                for (int pass = 0; pass < 32 && refineEnd - refineStart > 0.000000000001; pass++)
                {
                    double one = refineStart + ((refineEnd - refineStart) / 3.0);
                    double two = refineEnd - ((refineEnd - refineStart) / 3.0);

                    double oneDistance;
                    TraceCurveCandidate(one, out oneDistance);

                    double twoDistance;
                    TraceCurveCandidate(two, out twoDistance);

                    if (oneDistance <= twoDistance)
                    {
                        refineEnd = two;
                    }
                    else
                    {
                        refineStart = one;
                    }
                }
                // The centre of the final window is probed once more before the result is read.
                TraceCurveCandidate((refineStart + refineEnd) * 0.5, out probeDistance);
            }

            // The acceptance limit is 5000 × precision capped at 0.02, but never below 1000 ×
            // Precision.eps. For precision 1e-6 it is 0.005.
            double acceptance = System.Math.Max(System.Math.Min(precision * 5000.0, 0.02), Precision.eps * 1000.0);
            position = bestPosition;
            pointOnCurve = bestPointOnCurve;
            bestDistance = bestDistanceLocal;
            if (bestDistanceLocal > acceptance)
            {
                try
                {
                    string traceValue = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_CHAIN");
                    if (traceValue == "1" || string.Equals(traceValue, "true", System.StringComparison.OrdinalIgnoreCase))
                    {
                        System.Console.Error.WriteLine("[RoundEdges existing-chain] " + diagnosticName + " boundary trim point not on pcurve distance=" + bestDistanceLocal.ToString("G17") + " acceptance=" + acceptance.ToString("G17") + " curve=" + curve.GetType().Name + " face=" + IxviToFaceBrief(face) + " preferred=" + preferred.ToString("G17") + " bestPosition=" + bestPosition.ToString("G17"));
                    }
                }
                catch
                {
                }
                return false;
            }

            return true;
        }

        /// <summary>
        /// Short form of the trim that discards the start-moved and end-moved flags and passes 0.0
        /// for the fuller overload's extra argument.
        /// </summary>
        private static RalveLin.Curve2D.ICurve2D TrimBoundaryCurve2DAtFilletTransitionForIxviTo(
            RalveLin.GeoObject.Face face,
            RalveLin.Curve2D.ICurve2D sourceCurve,
            bool trimStart,
            GeoPoint newStart,
            bool trimEnd,
            GeoPoint newEnd,
            double precision,
            string diagnosticName)
        {
            bool startMoved;
            bool endMoved;
            return TrimBoundaryCurve2DAtFilletTransitionForIxviTo(face, sourceCurve, trimStart, newStart, trimEnd, newEnd, precision, diagnosticName, 0.0, out startMoved, out endMoved);
        }
    }
}
