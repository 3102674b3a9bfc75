/*
 * Rounds an open chain of edges that all border one planar face by rebuilding only the faces next
 * to the chain, and then finalises plane-linear local fillets by rebuilding interpolated shared
 * edges from their stored pcurves. The main method checks the chain and tries an overrun strip
 * variant. Otherwise it collects adaptive sections, and every later step reads them: replacement
 * boundary curves on the common and neighbour faces, analytic strip faces, endpoint cuts and
 * queued split requests. Its two local functions capture those shared locals, so they only make
 * sense once the sections exist. The assembled faces are sewn and repaired in stages while open
 * edges remain. The result is accepted only when the shell is closed, consistent and passes strict
 * face-loop validation, and each rejection returns through ExistingChainTrace with a reason
 * string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns the rounded shell on success; each rejection returns whatever ExistingChainTrace
        /// yields for its reason text, so callers must treat that value as failure. Faces away from
        /// the chain are added as clones that share cloned edges and vertices. The common face and
        /// every neighbour in facesToReplace are left out of that copy and come back in rebuilt
        /// form.
        /// </summary>
        private static Shell TryRoundExistingFilletPlanarBoundaryChainLocally(
            Shell toRound,
            Edge[] edges,
            double radius
        )
        {
            // Tracing is off unless the environment variable asks for it; if reading the variable
            // throws, the empty catch leaves tracing off instead of failing the rounding.
            bool traceExistingChain = false;
            try
            {
                string flag = Environment.GetEnvironmentVariable(
                    "IXVITO_TRACE_FILLET_EXISTING_CHAIN"
                );
                // An unset variable gives null, which matches neither test, so tracing stays off;
                // "1", "true" or "TRUE" turn it on, while "yes" or " true" with a leading space do
                // not.
                traceExistingChain =
                    flag == "1"
                    || string.Equals(flag, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
            }

            // At least two edges are needed, because a single edge is not a chain. A radius at or
            // below eps is rejected before any geometry is built.
            if (toRound == null || edges == null || edges.Length < 2 || radius <= Precision.eps)
                return ExistingChainTrace("invalid input", traceExistingChain);
            // Ordering lays the edges end to end into orderedEdges and chainPath. The later
            // per-edge loops follow orderedEdges, while the face checks below still scan the
            // caller's edges array in its given order.
            if (
                !TryOrderSmoothEdgeChain(
                    edges,
                    out List<Edge> orderedEdges,
                    out Path chainPath
                )
            )
                return ExistingChainTrace(
                    "smooth edge ordering failed",
                    traceExistingChain
                );
            // Only open chains are handled here. A closed path has no start and end sections to
            // cut and cap.
            if (chainPath == null || chainPath.IsClosed)
                return ExistingChainTrace(
                    "path closed or null",
                    traceExistingChain
                );

            // Every chain edge must border one shared planar face; that face is the commonFace
            // used for all rebuilding, cutting and replacement below.
            if (
                !TryGetCommonPlanarFace(
                    edges,
                    out Face commonFace,
                    out PlaneSurface commonPlane
                )
            )
                return ExistingChainTrace(
                    "common planar face failed",
                    traceExistingChain
                );

            // Planar neighbours are allowed, but at least one neighbour must be cylindrical or
            // swept. Any other surface kind rejects the whole chain.
            bool hasCurvedOrSweptSide = false;
            // Each edge's neighbour across the common face decides support. Example: a chain whose
            // neighbours are one plane and one cylinder passes, while a chain with only planar
            // neighbours fails at the check after the loop.
            for (int i = 0; i < edges.Length; i++)
            {
                // A null entry in edges gives a null neighbour through the null-conditional call,
                // and it is rejected here in the same way as a missing face.
                Face otherFace = edges[i]?.OtherFace(commonFace);
                if (otherFace == null)
                    return ExistingChainTrace(
                        "other face missing",
                        traceExistingChain
                    );
                // A planar neighbour is accepted but does not set the flag, so it can never on its
                // own make the chain supported.
                if (otherFace.Surface is PlaneSurface)
                    continue;
                if (
                    otherFace.Surface is ICylinder
                    || otherFace.Surface is GeneralSweptCurve
                    || otherFace.Surface is SurfaceOfLinearExtrusion
                    || otherFace.Surface is RuledSurface
                )
                    hasCurvedOrSweptSide = true;
                else
                    return ExistingChainTrace(
                        "other face is not supported",
                        traceExistingChain
                    );
            }

            // Reached with the flag still false only when every neighbour was planar.
            if (!hasCurvedOrSweptSide)
                return ExistingChainTrace(
                    "no supported curved/swept side face",
                    traceExistingChain
                );

            // The overrun strip variant is tried first, and its result wins when it is not null.
            // The adaptive-section path below is the fallback.
            Shell overrunStripFilletShell = TryRoundExistingFilletPlanarBoundaryOverrunChainLocally(
                toRound,
                commonFace,
                orderedEdges,
                chainPath,
                radius,
                traceExistingChain
            );
            // A null result is not a failure here; it only means the overrun variant declined, and
            // the adaptive path takes over with the same ordered edges, path and radius.
            if (overrunStripFilletShell != null)
                return overrunStripFilletShell;

            // A successful collection fills sections in chain order and sectionsByEdge with the
            // same sections grouped per edge. Everything after this reads sections[0] and
            // sections[sections.Count - 1] without a count check, so it relies on success yielding
            // at least one section.
            if (
                !TryCollectExistingFilletAdaptiveSectionsForIxviTo(
                    toRound,
                    commonFace,
                    orderedEdges,
                    chainPath,
                    radius,
                    out List<IxviToAdaptiveFilletSection> sections,
                    out Dictionary<Edge, List<IxviToAdaptiveFilletSection>> sectionsByEdge,
                    true,
                    traceExistingChain
                )
            )
            {
                return ExistingChainTrace(
                    "adaptive sections failed",
                    traceExistingChain
                );
            }

            // The move tolerance scales with the radius but has a floor of eps*1000. Example: with
            // radius 2 it is max(2e-6, eps*1000).
            double localMoveTolerance = Math.Max(
                radius * 1.0e-6,
                Precision.eps * 1000.0
            );
            // Joint canonicalization changes sectionsByEdge in place. It must run before the
            // endpoint adjustments and the curve building that read these sections.
            CanonicalizeExistingFilletChainJointsForIxviTo(
                commonFace,
                orderedEdges,
                sectionsByEdge,
                radius,
                localMoveTolerance,
                traceExistingChain
            );

            // Filled by the endpoint local function with the planar termination face found for
            // each chain end, and later handed to the endpoint cuts through the chain context.
            Dictionary<
                IxviToAdaptiveFilletSection,
                Face
            > planarEndpointFaces = new Dictionary<
                IxviToAdaptiveFilletSection,
                Face
            >();
            // Only sections[0] and the last section are treated as chain endpoints. Inner joints
            // are left to the canonicalization step.
            if (
                !TryUseCurrentPlanarBasePointForExistingFilletEndpoint(
                        sections[0],
                        "start",
                        radius,
                        localMoveTolerance,
                        "IxviTo ExistingFilletAdaptiveLocal",
                        traceExistingChain,
                        planarEndpointFaces
                    )
            )
            {
                return ExistingChainTrace(
                    "start planar endpoint adjustment failed",
                    traceExistingChain
                );
            }
            // The end adjustment runs after the start one. If sections holds a single section,
            // both calls receive the same object, and the second call works on the section the
            // first one already adjusted.
            if (
                !TryUseCurrentPlanarBasePointForExistingFilletEndpoint(
                        sections[sections.Count - 1],
                        "end",
                        radius,
                        localMoveTolerance,
                        "IxviTo ExistingFilletAdaptiveLocal",
                        traceExistingChain,
                        planarEndpointFaces
                    )
            )
            {
                return ExistingChainTrace(
                    "end planar endpoint adjustment failed",
                    traceExistingChain
                );
            }

            List<int> jointSectionIndices =
                ExistingFilletChainJointSectionIndicesForIxviTo(
                    orderedEdges,
                    sectionsByEdge
                );
            // Diagnostic only. Each joint between neighbouring edges is reported by comparing the
            // last section of one edge with the first section of the next, and any exception is
            // swallowed so tracing never changes the result.
            if (traceExistingChain)
            {
                try
                {
                    // There are Count - 1 joints; with three ordered edges the loop reports joints
                    // 0 and 1.
                    for (int ji = 0; ji < orderedEdges.Count - 1; ji++)
                    {
                        Edge jEdge = orderedEdges[ji];
                        Edge jNextEdge = orderedEdges[ji + 1];
                        // A joint is skipped silently when either edge has no section list or an
                        // empty one.
                        if (
                            sectionsByEdge.TryGetValue(
                                jEdge,
                                out List<IxviToAdaptiveFilletSection> jSections
                            )
                            && sectionsByEdge.TryGetValue(
                                jNextEdge,
                                out List<IxviToAdaptiveFilletSection> jNextSections
                            )
                            && jSections.Count > 0
                            && jNextSections.Count > 0
                        )
                        {
                            IxviToAdaptiveFilletSection jEnd =
                                jSections[jSections.Count - 1];
                            IxviToAdaptiveFilletSection jStart = jNextSections[0];
                            // The gaps are distances between the two sections' corner, common
                            // tangent and other tangent points. G17 prints the doubles with
                            // round-trip precision, so tiny mismatches at a joint stay visible.
                            Console.Error.WriteLine(
                                "[RoundEdges existing-chain] joint["
                                    + ji.ToString()
                                    + "] cornerGap="
                                    + (jEnd.Corner | jStart.Corner).ToString("G17")
                                    + " commonGap="
                                    + (jEnd.CommonTangent
                                        | jStart.CommonTangent).ToString(
                                            "G17"
                                        )
                                    + " otherGap="
                                    + (jEnd.OtherTangent
                                        | jStart.OtherTangent).ToString(
                                            "G17"
                                        )
                                    + " firstOther="
                                    + (
                                        jEnd.OtherFace
                                            ?.Surface
                                            ?.GetType()
                                            .Name
                                        ?? "<null>"
                                    )
                                    + " secondOther="
                                    + (
                                        jStart.OtherFace
                                            ?.Surface
                                            ?.GetType()
                                            .Name
                                        ?? "<null>"
                                    )
                            );
                        }
                    }
                }
                catch
                {
                }
            }

            // Holds one replacement 2D curve per chain edge on the common face; all of them go
            // into a single rebuild of that face.
            Dictionary<Edge, ICurve2D> commonBoundaryCurves = new Dictionary<
                Edge,
                ICurve2D
            >();
            // Keyed first by neighbour face and then by edge. A neighbour touched by several chain
            // edges therefore gathers all its replacement curves before it is rebuilt.
            Dictionary<
                Face,
                Dictionary<Edge, ICurve2D>
            > otherBoundaryCurves = new Dictionary<
                Face,
                Dictionary<Edge, ICurve2D>
            >();
            // Every face listed here is left out when original faces are cloned into the result.
            // It comes back only through the rebuilt lists or the strip construction.
            HashSet<Face> facesToReplace = new HashSet<Face>();
            facesToReplace.Add(commonFace);
            // Endpoint cuts and extensions are keyed by the face they change. They are filled
            // through the chain context during the endpoint cuts and applied to the original face
            // areas during assembly.
            Dictionary<
                Face,
                List<SimpleShape>
            > endpointCuts = new Dictionary<Face, List<SimpleShape>>();
            Dictionary<
                Face,
                List<SimpleShape>
            > endpointExtensions = new Dictionary<Face, List<SimpleShape>>();
            // Passed to the endpoint cut through the chain context and read during assembly: exact
            // endpoint faces take the place of originals, and cap faces are appended after the
            // strips.
            Dictionary<Face, Face> exactCurvedEndpointFaces =
                new Dictionary<Face, Face>();
            List<Face> endpointCapFaces = new List<Face>();
            // Passed to every face rebuild and to the endpoint cut context, and applied in one
            // pass only after both endpoint cuts have succeeded.
            List<IxviToFaceBoundarySplitRequest> boundarySplitRequests =
                new List<IxviToFaceBoundarySplitRequest>();
            // The connector distance starts at 1.05*radius and is then raised to cover the widest
            // endpoint section. Example: with radius 2 and an endpoint corner 2.3 from its common
            // tangent point, it becomes 2.3 plus 100 move tolerances.
            double transitionConnectorDistance = Math.Max(
                radius * 1.05,
                localMoveTolerance * 1000.0
            );
            // Only the two chain ends widen the connector distance; inner sections never affect
            // it.
            foreach (
                IxviToAdaptiveFilletSection endpointSection in new[]
                {
                    sections[0],
                    sections[sections.Count - 1],
                }
            )
            {
                // The larger of the corner's distances to its two tangent points is used, so the
                // connector covers whichever side of the end section is wider.
                transitionConnectorDistance = Math.Max(
                    transitionConnectorDistance,
                    Math.Max(
                        endpointSection.Corner | endpointSection.CommonTangent,
                        endpointSection.Corner | endpointSection.OtherTangent
                    )
                        + localMoveTolerance * 100.0
                );
            }
            // Each edge needs at least two sections, so that a boundary curve can be drawn through
            // the tangent points on both faces.
            for (int ei = 0; ei < orderedEdges.Count; ei++)
            {
                // A null ordered edge, or one that the section collection left out of
                // sectionsByEdge, stops the rounding.
                Edge edge = orderedEdges[ei];
                if (
                    edge == null
                    || !sectionsByEdge.TryGetValue(
                        edge,
                        out List<IxviToAdaptiveFilletSection> edgeSections
                    )
                )
                    return ExistingChainTrace(
                        "missing edge sections",
                        traceExistingChain
                    );
                if (edgeSections.Count < 2)
                    return ExistingChainTrace(
                        "too few edge sections",
                        traceExistingChain
                    );

                // The common curve is drawn through each section's common tangent point in section
                // order, mapped onto the common face.
                ICurve2D commonCurve = MakeSectionCurve2DOnFaceForIxviTo(
                    commonFace,
                    edgeSections,
                    s => s.CommonTangent
                );
                if (commonCurve == null)
                    return ExistingChainTrace(
                        "common replacement curve failed",
                        traceExistingChain
                    );
                // The indexer overwrites instead of throwing, so an edge that appears twice in
                // orderedEdges keeps only its last curve.
                commonBoundaryCurves[edge] = commonCurve;

                // The other face is taken from the first section only. Every section of one edge
                // is assumed to lie on the same neighbour face.
                Face otherFace = edgeSections[0].OtherFace;
                if (otherFace == null)
                    return ExistingChainTrace(
                        "section other face missing",
                        traceExistingChain
                    );
                // Built the same way as the common curve, but through the other tangent points and
                // on the neighbour face.
                ICurve2D otherCurve = MakeSectionCurve2DOnFaceForIxviTo(
                    otherFace,
                    edgeSections,
                    s => s.OtherTangent
                );
                if (otherCurve == null)
                    return ExistingChainTrace(
                        "other replacement curve failed",
                        traceExistingChain
                    );
                // Several chain edges can share one neighbour face. Their replacement curves are
                // grouped so that the face is rebuilt once with all of them.
                if (!otherBoundaryCurves.TryGetValue(otherFace, out Dictionary<Edge, ICurve2D> fc))
                {
                    fc = new Dictionary<Edge, ICurve2D>();
                    otherBoundaryCurves[otherFace] = fc;
                }
                fc[edge] = otherCurve;
                // HashSet.Add ignores a neighbour that is already listed, so a shared neighbour is
                // still counted as one face to replace.
                facesToReplace.Add(otherFace);
            }

            // All common-face curves go into one rebuild. Trim transitions between replaced and
            // kept boundary parts use the connector distance computed above, and the rebuild may
            // queue requests in boundarySplitRequests.
            Face rebuiltCommonFace = MakeFaceReplacingBoundaryCurves2DTrimTransitionsForIxviTo(
                commonFace,
                commonBoundaryCurves,
                localMoveTolerance,
                "IxviTo ExistingFilletLocal common",
                transitionConnectorDistance,
                boundarySplitRequests
            );
            if (rebuiltCommonFace == null)
                return ExistingChainTrace(
                    "common replacement face failed",
                    traceExistingChain
                );
            // The rebuilt common face comes first, and neighbours rebuilt on the trim path follow.
            // The same list is also passed into the endpoint cut context.
            List<Face> rebuiltReplacementFaces =
                new List<Face>();
            rebuiltReplacementFaces.Add(rebuiltCommonFace);

            Dictionary<Face, Face> rebuiltOtherFaces =
                new Dictionary<Face, Face>();
            Dictionary<Face, Face> consumedSupportClones =
                new Dictionary<Face, Face>();
            Dictionary<Edge, Edge> consumedSupportCloneEdges =
                new Dictionary<Edge, Edge>();
            Dictionary<Vertex, Vertex> consumedSupportCloneVertices =
                new Dictionary<Vertex, Vertex>();
            // Each neighbour face is rebuilt once with all its edge curves. The analytic
            // strip-or-mountain replacement is tried first, and the trim rebuild is the fallback.
            foreach (
                KeyValuePair<
                    Face,
                    Dictionary<Edge, ICurve2D>
                > entry in otherBoundaryCurves
            )
            {
                Face analyticReplacementFace = null;
                // When an analytic replacement succeeds, the face is stored only in
                // rebuiltOtherFaces and not in rebuiltReplacementFaces. Result faces therefore
                // come only from the trim path or from what the strip construction does with this
                // map.
                if (
                    TryMakeExistingFilletStripOrMountainFaceFromAnalyticSharedBoundaries(
                        entry.Key,
                        entry.Value,
                        out analyticReplacementFace
                    )
                )
                {
                    rebuiltOtherFaces[entry.Key] =
                        analyticReplacementFace;
                    continue;
                }

                // Fallback rebuild. It is the same call as for the common face, apart from the
                // face, its curves and the diagnostic label.
                Face rebuiltOtherFace = MakeFaceReplacingBoundaryCurves2DTrimTransitionsForIxviTo(
                    entry.Key,
                    entry.Value,
                    localMoveTolerance,
                    "IxviTo ExistingFilletLocal other",
                    transitionConnectorDistance,
                    boundarySplitRequests
                );
                // A neighbour that cannot be rebuilt rejects the whole rounding, and the face
                // summary is appended to the reason.
                if (rebuiltOtherFace == null)
                {
                    return ExistingChainTrace(
                        "other replacement face failed: "
                            + IxviToFaceBrief(entry.Key),
                        traceExistingChain
                    );
                }
                rebuiltReplacementFaces.Add(rebuiltOtherFace);
                // rebuiltOtherFaces maps each original neighbour to its replacement whichever path
                // built it, and the strip construction reads it in that form.
                rebuiltOtherFaces[entry.Key] = rebuiltOtherFace;
            }

            // These are assigned only through the strip construction's out parameters. The top
            // curve is used for the chain start and the bottom curve for the chain end, as the cut
            // calls below pair them.
            ICurve topEndpointCurve;
            ICurve bottomEndpointCurve;
            List<Face> stripFaces;

            // The strips are built against the rebuilt faces so that they share boundaries with
            // them. The strip construction also yields the two end curves used for the endpoint
            // cuts below.
            stripFaces = MakeExistingFilletAnalyticStripeFacesWithSharedBoundariesForIxviTo(
                sectionsByEdge,
                orderedEdges,
                rebuiltCommonFace,
                rebuiltOtherFaces,
                radius,
                localMoveTolerance,
                "IxviTo ExistingFilletAnalyticLocal",
                out topEndpointCurve,
                out bottomEndpointCurve,
                traceExistingChain,
                true
            );
            // A null or empty strip list means there is no fillet surface, so nothing is
            // assembled.
            if (stripFaces == null || stripFaces.Count == 0)
                return ExistingChainTrace(
                    "exact analytic stripe fillet construction failed",
                    traceExistingChain
                );

            // The endpoint cuts need the strip end curves, so they can only run after the strips
            // are built.
            if (
                !TryCutEdgeEndpointWithTrimTransitionsForIxviTo(
                    sections[0],
                    topEndpointCurve,
                    localMoveTolerance,
                    endpointCuts,
                    endpointExtensions
                )
            )
                return ExistingChainTrace(
                    "start endpoint cut failed",
                    traceExistingChain
                );
            if (
                !TryCutEdgeEndpointWithTrimTransitionsForIxviTo(
                    sections[sections.Count - 1],
                    bottomEndpointCurve,
                    localMoveTolerance,
                    endpointCuts,
                    endpointExtensions
                )
            )
                return ExistingChainTrace(
                    "end endpoint cut failed",
                    traceExistingChain
                );
            // Split requests collected while rebuilding faces are applied only after all the
            // replacements exist.
            ApplyFaceBoundarySplitRequestsForIxviTo(
                boundarySplitRequests,
                localMoveTolerance,
                "IxviTo ExistingFilletLocal",
                traceExistingChain
            );

            // Shared by every clone call below, so two kept faces that met at an edge still meet
            // at one cloned edge and its cloned vertices.
            List<Face> resultFaces = new List<Face>();
            Dictionary<Edge, Edge> clonedEdges =
                new Dictionary<Edge, Edge>();
            Dictionary<Vertex, Vertex> clonedVertices =
                new Dictionary<Vertex, Vertex>();
            // Faces are visited in the input shell's order. Each one is swapped for an exact
            // endpoint face, rebuilt from its cut area, skipped for rebuilt insertion later, or
            // cloned.
            foreach (Face face in toRound.Faces)
            {
                if (face == null)
                    continue;

                // Faces in this map are swapped for their exact endpoint versions. No entries are
                // added to it in the code shown, so this branch does not fire.
                if (exactCurvedEndpointFaces.TryGetValue(face, out Face exactEndpointFace))
                {
                    resultFaces.Add(exactEndpointFace);
                    continue;
                }

                // A face can have cuts, extensions or both, and both lists are looked up before
                // its area is touched.
                bool hasCut = endpointCuts.TryGetValue(
                    face,
                    out List<SimpleShape> faceCuts
                );
                bool hasExtension = endpointExtensions.TryGetValue(
                    face,
                    out List<SimpleShape> faceExtensions
                );
                if (hasCut || hasExtension)
                {
                    // Cuts are subtracted before extensions are united, so an extension can add
                    // back area that a cut removed. A null result from either boolean operation
                    // rejects the whole rounding.
                    CompoundShape remaining = new CompoundShape(
                        new[] { (SimpleShape)face.Area.Clone() }
                    );
                    if (hasCut)
                    {
                        for (int ci = 0; ci < faceCuts.Count; ci++)
                        {
                            // Each difference works on the result of the previous one, so cuts
                            // accumulate; if both chain ends cut the same face, both take effect.
                            remaining = CompoundShape.Difference(
                                remaining,
                                new CompoundShape(
                                    new[] { faceCuts[ci] }
                                ),
                                localMoveTolerance
                            );
                            if (remaining == null)
                                return ExistingChainTrace(
                                    "endpoint remaining face difference failed",
                                    traceExistingChain
                                );
                        }
                    }
                    if (hasExtension)
                    {
                        for (int ei = 0; ei < faceExtensions.Count; ei++)
                        {
                            // Unions follow the same pattern and widen the area that is left after
                            // all cuts.
                            remaining = CompoundShape.Union(
                                remaining,
                                new CompoundShape(
                                    new[] { faceExtensions[ei] }
                                ),
                                localMoveTolerance
                            );
                            if (remaining == null)
                                return ExistingChainTrace(
                                    "endpoint planar face union failed",
                                    traceExistingChain
                                );
                        }
                    }
                    // One cut face can split into several simple shapes, and each becomes its own
                    // face. A fully removed face adds nothing.
                    if (!remaining.Empty)
                    {
                        // Each piece becomes a face through MakeRemainingFaceAfterCutForIxviTo,
                        // and a null piece is dropped without failing the rounding.
                        for (
                            int i = 0;
                            i < remaining.SimpleShapes.Length;
                            i++
                        )
                        {
                            Face remainingFace =
                                MakeRemainingFaceAfterCutForIxviTo(
                                    face,
                                    remaining.SimpleShapes[i]
                                );
                            if (remainingFace != null)
                                resultFaces.Add(remainingFace);
                        }
                    }
                    // The face is finished here whatever the boolean result, so it never reaches
                    // the replace or clone checks below.
                    continue;
                }

                // Replaced faces are skipped here and added afterwards in rebuilt form. Faces that
                // also had endpoint cuts were already handled above.
                if (facesToReplace.Contains(face))
                    continue;

                // The shared edge and vertex maps make neighbouring cloned faces keep sharing
                // topology instead of getting duplicates.
                Face outFace = face.Clone(clonedEdges, clonedVertices);
                // A null clone is dropped without failing the rounding.
                if (outFace != null)
                    resultFaces.Add(outFace);
            }
            // The faces are ordered as kept, cut and cloned faces in input order, then rebuilt
            // replacements, then strip faces, then caps, and sewing receives them in that order.
            resultFaces.AddRange(
                rebuiltReplacementFaces
            );
            resultFaces.AddRange(
                stripFaces
            );
            resultFaces.AddRange(
                endpointCapFaces
            );

            // Shared-topology dump before sewing, for comparison with the post-sew dump below.
            if (traceExistingChain)
                Console.Error.WriteLine(
                    "[RoundEdges existing-chain] topology pre-sew "
                        + IxviToExactSharedTopologyInfo(resultFaces)
                );
            // The sewing tolerance is ten times looser than the move tolerance, with a floor of
            // eps*10000.
            double sewTol = Math.Max(
                radius * 1.0e-5,
                Precision.eps * 10000.0
            );
            // Sewing gets no explicit tolerance here; sewTol is used only by the repair stages
            // below.
            Shell rounded = SewChamferFacesForIxviTo(
                resultFaces,
                "IxviTo ExistingFilletAdaptiveLocal",
                true
            );
            if (traceExistingChain
                && rounded != null)
                Console.Error.WriteLine(
                    "[RoundEdges existing-chain] topology post-sew "
                        + IxviToExactSharedTopologyInfo(rounded.Faces)
                );
            // MakeShell is the fallback when sewing fails, and its exceptions are read as failure.
            if (rounded == null)
            {
                try
                {
                    // The fallback builds a shell straight from the face array, and any exception
                    // it throws is treated the same as a null result.
                    rounded = Shell.MakeShell(
                        resultFaces.ToArray(),
                        true
                    );
                }
                catch
                {
                    rounded = null;
                }
            }
            // Both sewing and the fallback failed, so there is no shell to repair.
            if (rounded == null)
                return ExistingChainTrace(
                    "sewing produced null",
                    traceExistingChain
                );
            // The repairs run in order from strict to looser. Each stage runs only while open
            // edges are left, and the edge cache is cleared after each one so that OpenEdges is
            // computed again.
            try
            {
                // First repair stage, run only while open edges remain. Every stage that ran
                // clears the edge cache before the next OpenEdges read, so each condition sees the
                // current count.
                if (rounded.OpenEdges.Length > 0)
                {
                    TrySplitOpenEdgesAtInteriorVertices(
                        rounded,
                        sewTol,
                        true
                    );
                    rounded.ClearEdgeCache();
                }
                if (rounded.OpenEdges.Length > 0)
                {
                    // Pair connection runs at sewTol and is followed by vertex normalisation at
                    // the same tolerance, so the joined edges and their vertices agree before the
                    // next count.
                    TryConnectOpenEdgePairsWithTolerance(
                        rounded,
                        sewTol,
                        true,
                        null,
                        true,
                        false,
                        false
                    );
                    NormalizeFaceVerticesByPosition(
                        rounded.Faces,
                        sewTol
                    );
                    rounded.ClearEdgeCache();
                }
                if (rounded.OpenEdges.Length > 0)
                {
                    // Degenerate gaps are closed within max(100*sewTol, 0.001*radius). Example:
                    // with radius 2 and a small sewTol that is 0.002.
                    double localGap = Math.Max(
                        sewTol * 100.0,
                        radius * 0.001
                    );
                    // Uses the wider local gap, which is at least 0.001*radius, so it can close
                    // gaps the sewTol stages left.
                    TryCloseDegenerateOpenEdgesForIxviTo(
                        rounded,
                        localGap,
                        "IxviTo ExistingFilletAdaptiveLocal"
                    );
                    rounded.ClearEdgeCache();
                }
                if (rounded.OpenEdges.Length > 0)
                {
                    double strictGap = Math.Max(
                        sewTol * 100.0,
                        radius * 0.0001
                    );
                    // Best-pair joining tries the strict gap first and then relaxes up to
                    // 0.005*radius, which is 0.01 for radius 2.
                    double relaxedGap = Math.Max(
                        strictGap,
                        radius * 0.005
                    );
                    // The strict and relaxed gaps are passed together, and the range between them
                    // is the widest tolerance used by any repair stage here.
                    TryConnectBestOpenEdgePairsWithTolerance(
                        rounded,
                        strictGap,
                        relaxedGap,
                        "IxviTo ExistingFilletAdaptiveLocal",
                        false
                    );
                    rounded.ClearEdgeCache();
                }
                // Endpoint matching is used only when exactly one pair of open edges is left.
                if (rounded.OpenEdges.Length == 2)
                {
                    double endpointMatchGap = Math.Max(
                        sewTol * 100.0,
                        radius * 0.001
                    );
                    // Runs only with exactly two open edges, so a shell left with four or more
                    // open edges skips this stage.
                    TryShareTwoEndpointMatchedOpenEdgesForIxviTo(
                        rounded,
                        endpointMatchGap,
                        "IxviTo ExistingFilletAdaptiveLocal"
                    );
                    rounded.ClearEdgeCache();
                }
                if (rounded.OpenEdges.Length > 0)
                {
                    // The number of added fill faces decides whether the extra sewing pass runs.
                    int cornerTransitionFaceCount =
                        TryAddExistingFilletCornerTransitionFillFacesForIxviTo(
                            rounded,
                            radius,
                            localMoveTolerance,
                            "IxviTo ExistingFilletAdaptiveLocal",
                            traceExistingChain
                        );
                    // Fill faces add new open boundaries, so they are sewn and vertices normalised
                    // again only when any were added.
                    if (cornerTransitionFaceCount > 0)
                    {
                        rounded.ClearEdgeCache();
                        TryConnectOpenEdgePairsWithTolerance(
                            rounded,
                            sewTol,
                            true,
                            null,
                            true,
                            false,
                            false
                        );
                        NormalizeFaceVerticesByPosition(
                            rounded.Faces,
                            sewTol
                        );
                        rounded.ClearEdgeCache();
                    }
                }
                try
                {
                    // RecalcVertices and the orientation check each run in their own try, so a
                    // failure in one does not skip the other. The outer catch means an exception
                    // in any repair stage leaves the shell as it stands and falls through to the
                    // open-edge check.
                    rounded.RecalcVertices();
                }
                catch
                {
                }
                try
                {
                    rounded.AssertOutwardOrientation();
                }
                catch
                {
                }
            }
            catch
            {
            }
            // If counting open edges throws, the count stays at int.MaxValue. The shell is then
            // rejected and reported as having an unknown count.
            int openCount = int.MaxValue;
            try
            {
                // The count is read again after all the repairs, so it reflects every stage that
                // ran.
                openCount = rounded.OpenEdges.Length;
            }
            catch
            {
            }
            // The shell must have zero open edges and also report itself closed; either failure
            // rejects it.
            if (openCount != 0 || !rounded.IsClosed)
            {
                if (traceExistingChain)
                {
                    try
                    {
                        // At most the first 16 open edges are printed, which keeps the trace
                        // bounded for badly broken shells.
                        Edge[] openEdges = rounded.OpenEdges;
                        for (
                            int oi = 0;
                            oi < Math.Min(openEdges.Length, 16);
                            oi++
                        )
                        {
                            Edge edge = openEdges[oi];
                            ICurve c3 = edge?.Curve3D;
                            Console.Error.WriteLine(
                                "[RoundEdges existing-chain] open["
                                    + oi.ToString()
                                    + "] "
                                    + (c3 == null ? "<no3d>" : c3.GetType().Name)
                                    + " start="
                                    + (
                                        c3 == null
                                            ? "<null>"
                                            : c3.StartPoint.ToString()
                                    )
                                    + " end="
                                    + (
                                        c3 == null
                                            ? "<null>"
                                            : c3.EndPoint.ToString()
                                    )
                                    + " primary="
                                    + (
                                        edge?.PrimaryFace?.Surface == null
                                            ? "<null>"
                                            : edge.PrimaryFace.Surface.GetType().Name
                                    )
                                    + " secondary="
                                    + (
                                        edge?.SecondaryFace?.Surface == null
                                            ? "<null>"
                                            : edge.SecondaryFace.Surface.GetType().Name
                                    )
                                    + " v1="
                                    + (
                                        edge?.Vertex1 == null
                                            ? "<null>"
                                            : edge.Vertex1.Position.ToString()
                                    )
                                    + " v2="
                                    + (
                                        edge?.Vertex2 == null
                                            ? "<null>"
                                            : edge.Vertex2.Position.ToString()
                                    )
                            );
                        }
                    }
                    catch
                    {
                    }
                }
                // The reason carries the open count, or "unknown" when counting threw, along with
                // the closed flag.
                return ExistingChainTrace(
                    "open="
                        + (
                            openCount == int.MaxValue
                                ? "unknown"
                                : openCount.ToString()
                        )
                        + " closed="
                        + rounded.IsClosed.ToString(),
                    traceExistingChain
                );
            }
            // A closed but inconsistent shell gets one rebuild attempt, and the rebuilt shell
            // replaces it before the strict check.
            if (!rounded.CheckConsistency())
            {
                // Only a shell that already passed the closure check reaches this point, and a
                // rebuilt shell goes straight on to strict validation.
                Shell rebuiltClosedShell = TryRebuildClosedShellForIxviTo(
                    rounded,
                    true
                );
                if (rebuiltClosedShell != null)
                    rounded = rebuiltClosedShell;
                else
                {
                    // The inconsistent faces are reported whether or not tracing is on, and then
                    // the rounding is rejected.
                    TraceInconsistentFacesForIxviTo(
                        rounded,
                        "[RoundEdges] existing fillet local"
                    );
                    return ExistingChainTrace(
                        "inconsistent",
                        traceExistingChain
                    );
                }
            }
            try
            {
                // Per-face diagnostics before the strict check. For each failing face, every
                // edge's 3D end points are printed next to its pcurve ends and midpoint mapped
                // through the surface, which shows where a loop gap comes from.
                if (traceExistingChain)
                {
                    try
                    {
                        Face[] faces = rounded.Faces;
                        for (int fi = 0; fi < faces.Length; fi++)
                        {
                            Face face = faces[fi];
                            bool localOk = BRepFaceLoopValidator.ValidateFace(
                                face,
                                localMoveTolerance,
                                out BRepFaceLoopValidationReport localReport
                            );
                            Console.Error.WriteLine(
                                "[RoundEdges existing-chain] pre-strict face["
                                    + fi.ToString()
                                    + "] "
                                    + IxviToFaceBrief(face)
                                    + " ok="
                                    + localOk.ToString()
                                    + " "
                                    + localReport.ToString().Replace(
                                        Environment.NewLine,
                                        " | "
                                    )
                            );
                            if (!localOk)
                            {
                                foreach (Edge traceEdge in face.AllEdges)
                                {
                                    if (traceEdge.Curve3D != null)
                                    {
                                        // If an edge has no pcurve on this face, GetType on null
                                        // throws, and the enclosing catch ends the diagnostic
                                        // without changing the result.
                                        ICurve2D traceCurve2D =
                                            traceEdge.Curve2D(face);
                                        Console.Error.WriteLine(
                                            "[face-gap] "
                                            + traceEdge.Curve3D.GetType().Name
                                            + " pc="
                                            + traceCurve2D.GetType().Name
                                            + " curve="
                                            + traceEdge.Curve3D.StartPoint.ToString()
                                            + " / "
                                            + traceEdge.Curve3D.EndPoint.ToString()
                                            + " pcurve="
                                            + face.Surface.PointAt(
                                                traceCurve2D.StartPoint
                                            ).ToString()
                                            + " / "
                                            + face.Surface.PointAt(
                                                traceCurve2D.EndPoint
                                            ).ToString()
                                            + " mid="
                                            + face.Surface.PointAt(
                                                traceCurve2D.PointAt(0.5)
                                            ).ToString()
                                        );
                                    }
                                }
                            }
                        }
                    }
                    catch
                    {
                    }
                }
                // Strict face-loop validation is the final gate. A failure or an exception here
                // rejects the result even though the shell is closed.
                if (
                    !BRepFaceLoopValidator.ValidateShell(
                        rounded,
                        localMoveTolerance,
                        out BRepFaceLoopValidationReport faceLoopReport
                    )
                )
                {
                    if (traceExistingChain)
                    {
                        try
                        {
                            Console.Error.WriteLine(
                                "[RoundEdges existing-chain] strict reject "
                                    + faceLoopReport.ToString().Replace(
                                        Environment.NewLine,
                                        " | "
                                    )
                            );
                        }
                        catch
                        {
                        }
                    }
                    return ExistingChainTrace(
                        "strict face-loop invalid",
                        traceExistingChain
                    );
                }
            }
            catch
            {
                return ExistingChainTrace(
                    "strict face-loop validation failed",
                    traceExistingChain
                );
            }
            // The adaptive path reaches this point only after the closure, consistency and strict
            // face-loop gates.
            return rounded;

            // The endpoint section is moved to where the fillet ends on a planar termination
            // face (unchanged when it already lies there); that face is recorded for the end cuts.
            bool TryUseCurrentPlanarBasePointForExistingFilletEndpoint(
                IxviToAdaptiveFilletSection endpointSection,
                string label,
                double filletRadius,
                double precision,
                string diagnosticLabel,
                bool trace,
                Dictionary<IxviToAdaptiveFilletSection, Face> endpointFaces
            )
            {
                // Fails when the section has no edge, when its edge has no section list, or when
                // the planar adjustment declines; the adjustment's second out value is discarded.
                if (
                    endpointSection?.Edge == null
                    || !sectionsByEdge.TryGetValue(
                        endpointSection.Edge,
                        out List<IxviToAdaptiveFilletSection> edgeSections
                    )
                    || !TryAdjustExistingFilletEndpointToPlanarTerminationForIxviTo(
                        toRound,
                        commonFace,
                        edgeSections,
                        endpointSection,
                        filletRadius,
                        precision,
                        trace,
                        diagnosticLabel + " " + label,
                        out Face endpointFace,
                        out _
                    )
                )
                    return false;
                // A successful adjustment may still return no face. Then nothing is recorded and
                // the call still counts as success.
                if (endpointFace != null)
                    endpointFaces[endpointSection] = endpointFace;
                return true;
            }

            // The face at the chain end loses (or, for a planar termination, gains) the region
            // bounded by the strip's end curve; the cut goes through the context of this rebuild.
            bool TryCutEdgeEndpointWithTrimTransitionsForIxviTo(
                IxviToAdaptiveFilletSection endpointSection,
                ICurve boundaryCurve,
                double precision,
                Dictionary<Face, List<SimpleShape>> cuts,
                Dictionary<Face, List<SimpleShape>> extensions
            )
            {
                // A fresh context is built on each call, but its collection fields refer to the
                // same dictionaries and lists as the enclosing locals. Anything the cut adds
                // therefore lands in what the assembly reads.
                ExistingFilletChainContext context = new ExistingFilletChainContext
                {
                    toRound = toRound,
                    commonFace = commonFace,
                    radius = radius,
                    localPrecision = precision,
                    traceExistingChain = traceExistingChain,
                    sectionsByEdge = sectionsByEdge,
                    planarEndpointFaces = planarEndpointFaces,
                    facesToReplace = facesToReplace,
                    endpointCuts = cuts,
                    endpointExtensions = extensions,
                    exactCurvedEndpointFaces = exactCurvedEndpointFaces,
                    endpointCapFaces = endpointCapFaces,
                    boundarySplitRequests = boundarySplitRequests,
                    rebuiltReplacementFaces = rebuiltReplacementFaces,
                    transitionConnectorDistance = transitionConnectorDistance,
                };
                // The label comes from a reference comparison with sections[0], and any other
                // section is labelled as the end.
                return TryApplyExistingFilletEndpointCutForIxviTo(
                    endpointSection,
                    boundaryCurve,
                    endpointSection == sections[0] ? "start" : "end",
                    ref context
                );
            }
        }

        /// <summary>
        /// Checks whether the candidate's axis-aligned bounding box lies within the source's box on
        /// every axis. Example: with tolerance 0.01 and a source Xmax of 10, a candidate Xmax of
        /// 10.005 still passes, because the slack is at least 0.01.
        /// </summary>
        private static bool IsCandidateExtentInsideSourceForIxviTo(
            Shell source,
            Shell candidate,
            double tolerance
        )
        {
            // A missing shell on either side counts as not inside.
            if (source == null || candidate == null)
                return false;
            try
            {
                BoundingCube sourceExtent = source.GetExtent(0.0);
                BoundingCube candidateExtent = candidate.GetExtent(0.0);
                double slack = Math.Max(
                    tolerance,
                    Precision.eps * 1000.0
                );
                // Each axis is compared with a slack of at least eps*1000. This lets a candidate
                // that touches the source box within rounding still count as inside.
                return candidateExtent.Xmin >= sourceExtent.Xmin - slack
                    && candidateExtent.Xmax <= sourceExtent.Xmax + slack
                    && candidateExtent.Ymin >= sourceExtent.Ymin - slack
                    && candidateExtent.Ymax <= sourceExtent.Ymax + slack
                    && candidateExtent.Zmin >= sourceExtent.Zmin - slack
                    && candidateExtent.Zmax <= sourceExtent.Zmax + slack;
            }
            catch
            {
                // Any exception while computing extents is also read as not inside.
                return false;
            }
        }

        /// <summary>
        /// Post-processes a finished shell. Eligible shared edges are rebuilt in place from their
        /// stored pcurves, and the shell is strictly revalidated only if any edge changed. It
        /// returns the same shell object or null when it rejects it.
        /// </summary>
        private static Shell IxviToFinalizePlaneLinearLocalFilletForIxviTo(
            Shell shell,
            double tolerance,
            string context,
            bool trace
        )
        {
            if (shell == null)
                return null;

            // Stays 0 when canonicalization throws before returning, but that case returns early
            // anyway.
            int canonicalCount = 0;
            try
            {
                // includeBSplineEdges is true here, so B-spline edges are rebuilt along with
                // interpolated dual-surface curves.
                canonicalCount = IxviToCanonicalizeInterpolatedSharedEdgesFromStoredPCurvesForIxviTo(
                    shell,
                    tolerance,
                    true,
                    context,
                    trace
                );
            }
            catch (Exception ex)
            {
                if (trace)
                    Console.Error.WriteLine(
                        "[RoundEdges plane-linear] "
                            + context
                            + " canonicalization exception "
                            + ex.GetType().Name
                            + ": "
                            + ex.Message
                    );
                // Any exception in canonicalization rejects the whole shell, not just the edge.
                // Per-edge exceptions are already caught inside the loop, so this only catches
                // failures outside it.
                return null;
            }

            // Strict validation runs only when at least one edge was changed. An unchanged shell
            // is returned as it is, without being checked again.
            if (canonicalCount > 0)
            {
                try
                {
                    // The edge cache is cleared and the vertices recomputed so that the strict
                    // check sees the edited edges. Each call has its own try, so one failing does
                    // not stop the other.
                    shell.ClearEdgeCache();
                }
                catch
                {
                }
                try
                {
                    shell.RecalcVertices();
                }
                catch
                {
                }
                string diagnostic;
                // The validation tolerance has a floor of eps*100, which is lower than the
                // eps*1000 floor used by the edge rebuild.
                if (
                    !BRepDiagnostics.ValidateShellStrict(
                        shell,
                        Math.Max(
                            tolerance,
                            Precision.eps * 100.0
                        ),
                        out diagnostic
                    )
                )
                {
                    if (trace)
                        Console.Error.WriteLine(
                            "[RoundEdges plane-linear] "
                                + context
                                + " canonicalized shell rejected "
                                + diagnostic
                        );
                    // The edges were already changed in place. Returning null only tells the
                    // caller not to use this shell.
                    return null;
                }
                if (trace)
                    Console.Error.WriteLine(
                        "[RoundEdges plane-linear] "
                            + context
                            + " canonicalized interpolated edges="
                            + canonicalCount.ToString()
                    );
            }

            // An unchanged shell, or a changed one that passed strict validation, is returned as
            // the same object.
            return shell;
        }

        /// <summary>
        /// Walks every face's edges, rebuilds each eligible shared edge once, and returns how many
        /// edges ended with a different Curve3D object. A face or edge that fails is skipped and
        /// never stops the walk.
        /// </summary>
        private static int IxviToCanonicalizeInterpolatedSharedEdgesFromStoredPCurvesForIxviTo(
            Shell shell,
            double tolerance,
            bool includeBSplineEdges,
            string context,
            bool trace
        )
        {
            // A null shell, or one with no face array, changes nothing.
            if (shell?.Faces == null)
                return 0;

            int changed = 0;
            // Tracks edges across all faces, since a shared edge is reached once from each of its
            // two faces.
            HashSet<Edge> seen = new HashSet<Edge>();
            Face[] faces = shell.Faces;
            for (int fi = 0; fi < faces.Length; fi++)
            {
                Edge[] faceEdges = null;
                try
                {
                    // If AllEdges throws, that face's edges are skipped, and its shared edges can
                    // still be reached from the neighbouring face.
                    faceEdges = faces[fi]?.AllEdges;
                }
                catch
                {
                }
                if (faceEdges == null)
                    continue;

                for (int ei = 0; ei < faceEdges.Length; ei++)
                {
                    Edge edge = faceEdges[ei];
                    // An edge shared by two faces appears in both face loops. The seen set makes
                    // sure each edge is rebuilt once.
                    if (edge == null || !seen.Add(edge))
                        continue;
                    // Only edges with both faces present are rebuilt, because the canonical curve
                    // is made from the two stored pcurves together.
                    if (
                        edge.PrimaryFace == null
                        || edge.SecondaryFace == null
                    )
                        continue;
                    if (
                        !IxviToShouldCanonicalizePlaneLinearLocalEdge(
                            edge,
                            includeBSplineEdges
                        )
                    )
                        continue;

                    // Kept to detect a change after the rebuild. It is never null here, because
                    // the eligibility check requires a Curve3D.
                    ICurve before = edge.Curve3D;
                    try
                    {
                        string reason;
                        if (
                            !IxviToCanonicalizeSharedEdgeFromStoredPCurvesForIxviTo(
                                edge,
                                tolerance,
                                out reason
                            )
                        )
                        {
                            if (trace)
                                Console.Error.WriteLine(
                                    "[RoundEdges plane-linear] "
                                        + context
                                        + " canonicalize edge skipped "
                                        + reason
                                );
                            continue;
                        }
                    }
                    catch (Exception ex)
                    {
                        if (trace)
                            Console.Error.WriteLine(
                                "[RoundEdges plane-linear] "
                                    + context
                                    + " canonicalize edge failed "
                                    + ex.GetType().Name
                                    + ": "
                                    + ex.Message
                            );
                        // An exception during one edge's rebuild is traced and that edge is left
                        // uncounted.
                        continue;
                    }

                    // Success is counted by reference change of Curve3D, not by the return value
                    // alone. A rebuild that leaves the same curve object in place does not count.
                    if (!ReferenceEquals(before, edge.Curve3D))
                    {
                        changed++;
                        if (trace)
                            Console.Error.WriteLine(
                                "[RoundEdges plane-linear] "
                                    + context
                                    + " canonicalized edge "
                                    + before.GetType().Name
                                    + " -> "
                                    + (
                                        edge.Curve3D == null
                                            ? "null"
                                            : edge.Curve3D.GetType().Name
                                    )
                            );
                    }
                }
            }

            // The count covers only edges whose 3D curve object changed.
            return changed;
        }

        /// <summary>
        /// Eligibility test: interpolated dual-surface curves always qualify, and B-splines qualify
        /// only when the flag is set. An edge without a 3D curve, or with any other curve type, is
        /// left alone.
        /// </summary>
        private static bool IxviToShouldCanonicalizePlaneLinearLocalEdge(
            Edge edge,
            bool includeBSplineEdges
        )
        {
            if (edge?.Curve3D == null)
                return false;
            if (edge.Curve3D is InterpolatedDualSurfaceCurve)
                return true;
            if (includeBSplineEdges && edge.Curve3D is BSpline)
                return true;
            return false;
        }

        /// <summary>
        /// Rebuilds one shared edge. It reads both stored pcurves, turns them to the edge's
        /// direction, asks BRepOffsetTrim for a canonical 3D curve with matching pcurves, orients
        /// that result to the edge's vertices, and stores the curves back in each face's loop
        /// direction. reason stays null on success and is set on every failure path, either here or
        /// by the rebuild helper.
        /// </summary>
        private static bool IxviToCanonicalizeSharedEdgeFromStoredPCurvesForIxviTo(
            Edge edge,
            double tolerance,
            out string reason
        )
        {
            reason = null;
            if (
                edge?.PrimaryFace?.Surface == null
                || edge.SecondaryFace?.Surface == null
            )
            {
                reason = "missing edge faces";
                return false;
            }

            // These defaults are used only if the reads below succeed, since any read failure
            // returns early.
            ICurve2D primaryPc = null;
            ICurve2D secondaryPc = null;
            bool primaryForward = true;
            bool secondaryForward = true;
            try
            {
                // Curve2D or Forward may throw; the exception is turned into a reason instead of
                // escaping. The clones are what the reversals below act on.
                primaryPc = edge.Curve2D(edge.PrimaryFace)?.Clone();
                secondaryPc = edge.Curve2D(edge.SecondaryFace)?.Clone();
                primaryForward = edge.Forward(edge.PrimaryFace);
                secondaryForward = edge.Forward(edge.SecondaryFace);
            }
            catch (Exception ex)
            {
                reason = "pcurve read failed "
                    + ex.GetType().Name
                    + ": "
                    + ex.Message;
                return false;
            }
            // Both pcurves are needed, because the canonical curve is built from the pair.
            if (primaryPc == null || secondaryPc == null)
            {
                reason = "missing stored pcurve";
                return false;
            }
            // The stored pcurves are turned to run with the edge's own direction before the
            // rebuild, so both describe the same path from Vertex1 to Vertex2 whatever each face's
            // loop orientation is.
            if (!primaryForward)
                primaryPc.Reverse();
            if (!secondaryForward)
                secondaryPc.Reverse();

            // The working tolerance is never below 1e-7 or eps*1000, even if the caller passes
            // zero or a negative value.
            double localTolerance = Math.Max(
                Math.Max(Math.Abs(tolerance), Precision.eps * 1000.0),
                1.0e-7
            );
            // The rebuild receives both faces with their edge-direction pcurves and a true flag.
            // On failure its own reason is passed out unchanged.
            if (
                !BRepOffsetTrim.TryBuildCanonicalCurveFromStoredPCurves(
                    edge.PrimaryFace,
                    primaryPc,
                    edge.SecondaryFace,
                    secondaryPc,
                    localTolerance,
                    true,
                    out ICurve canonical3D,
                    out ICurve2D canonicalPrimaryPc,
                    out ICurve2D canonicalSecondaryPc,
                    out reason
                )
            )
            {
                return false;
            }
            // A reported success with any null output is still treated as failure, before anything
            // on the edge is touched.
            if (
                canonical3D == null
                || canonicalPrimaryPc == null
                || canonicalSecondaryPc == null
            )
            {
                reason = "canonical rebuild returned null";
                return false;
            }

            // The direction check needs both vertices; without them the rebuilt curves are kept as
            // returned.
            if (edge.Vertex1 != null && edge.Vertex2 != null)
            {
                // The rebuilt curve may come back running the other way. The distance sums from
                // its ends to the vertices decide this. Example: start 0.001 from Vertex1 and end
                // 0.002 from Vertex2 gives a direct score of 0.003, so no flip is made unless the
                // crossed pairing is lower by more than eps.
                double directScore = (canonical3D.StartPoint
                        | edge.Vertex1.Position)
                    + (canonical3D.EndPoint | edge.Vertex2.Position);
                // Example of a flip: on an edge 10 long, a curve that starts on Vertex2 and ends
                // on Vertex1 gives a direct score of about 20 and a reversed score of about 0, so
                // all three curves are reversed.
                double reversedScore = (canonical3D.StartPoint
                        | edge.Vertex2.Position)
                    + (canonical3D.EndPoint | edge.Vertex1.Position);
                // The eps margin keeps a symmetric or closed edge, where both scores are equal, in
                // its current direction. The 3D curve and both pcurves flip together so they stay
                // parameterised alike.
                if (reversedScore + Precision.eps < directScore)
                {
                    canonical3D.Reverse();
                    canonicalPrimaryPc.Reverse();
                    canonicalSecondaryPc.Reverse();
                }
            }

            // The 3D curve is set before the pcurve clones are checked. If a clone comes back
            // null, the edge keeps the new 3D curve with its old pcurves while the method reports
            // failure.
            edge.Curve3D = canonical3D;
            // The canonical pcurves are cloned before being reversed back to loop direction, so
            // the edge-direction versions are not reused for storage.
            ICurve2D storedPrimaryPc = canonicalPrimaryPc.Clone();
            ICurve2D storedSecondaryPc = canonicalSecondaryPc.Clone();
            if (storedPrimaryPc == null || storedSecondaryPc == null)
            {
                reason = "canonical pcurve clone failed";
                return false;
            }
            // The rebuilt pcurves follow the edge direction, so they are turned back to each
            // face's loop direction before storing. The same forward flags are then passed to
            // SetPrimary and SetSecondary, which keeps each face's loop orientation unchanged.
            if (!primaryForward)
                storedPrimaryPc.Reverse();
            if (!secondaryForward)
                storedSecondaryPc.Reverse();
            // The faces stay the same. Only the pcurve and the forward flag are stored again, with
            // the flag matching the one read at the start.
            edge.SetPrimary(
                edge.PrimaryFace,
                storedPrimaryPc,
                primaryForward
            );
            edge.SetSecondary(
                edge.SecondaryFace,
                storedSecondaryPc,
                secondaryForward
            );
            // Success means the edge now holds the canonical 3D curve and both canonical pcurves.
            // The caller still checks that the Curve3D reference changed before counting it.
            return true;
        }
    }
}
