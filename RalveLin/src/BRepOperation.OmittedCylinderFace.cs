/*
 * Repairs an open shell left by a difference operation in two ways: it puts back cylindrical faces
 * of the first reference shell whose every edge matches an open edge, and it reroutes a two-edge
 * detour on a planar endpoint face onto a rebuilt cap curve and oblique curve. With fewer than
 * three open edges it only tries a two-edge fillet repair and otherwise just traces the edges.
 * With three or more it maps whole reference cylinders onto open edges, adds clones of them to a
 * rebuilt shell, sews that shell, and then runs the three-edge and two-edge endpoint repairs on
 * it. Orientation fixes follow, based on tangent-normal votes and pcurve residuals. The result is
 * accepted only if the open-edge count fell, and a fully closed shell must also pass strict
 * validation.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using Geom = RalveLin.GeoObject;
using RalveLin.GeoObject;
using MathNet.Numerics.LinearAlgebra.Complex;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns true with the new shell in repaired only when the number of open edges went
        /// down. On every false return, repaired holds openResult: it is set first and set again in
        /// the catch. Sewing and rerouting work on a shell built from openResult.Clone(), and the
        /// faces restored from the reference shell are clones too.
        /// </summary>
        private bool IxviToTryRestoreOmittedUnchangedCylinderFace(RalveLin.GeoObject.Shell openResult, out RalveLin.GeoObject.Shell repaired)
        {
            // Local helper that gives an existing edge a new 3D curve running from firstVertex to
            // secondVertex. It rebuilds the edge's pcurves on both of its faces and keeps the
            // forward flags the edge already had on each face. It returns false on null input,
            // when projection onto either face returns null, or when any exception is thrown. Both
            // callers pass a vertex created at capStart as one end, so the cap edge and the
            // oblique edge end up sharing that vertex.
            bool InstallSharedCurve(Edge boundary, RalveLin.GeoObject.ICurve curve, GeoPoint firstPoint, Vertex firstVertex, GeoPoint secondPoint, Vertex secondVertex)
            {
                // These nulls return false before the curve or the edge is touched. A missing face
                // further down dereferences null inside the try, and the catch turns that into
                // false as well.
                if (boundary == null || curve == null || firstVertex == null || secondVertex == null)
                {
                    return false;
                }
                try
                {
                    // Picks the curve direction by adding up the end-to-end distances for both
                    // ways of pairing the ends. Example: a curve that starts at secondPoint and
                    // ends at firstPoint gives a reversed sum near 0 and a forward sum of about
                    // twice the chord length, so the curve is reversed in place. When the two sums
                    // are equal, the curve keeps its direction.
                    double forwardDistance = (curve.StartPoint | firstPoint) + (curve.EndPoint | secondPoint);
                    double reversedDistance = (curve.StartPoint | secondPoint) + (curve.EndPoint | firstPoint);
                    if (reversedDistance < forwardDistance)
                        curve.Reverse();
                    // After the direction is chosen, the curve ends are snapped to the requested
                    // points. This makes the pcurves projected below start and end at the
                    // positions of the vertices set on the edge.
                    IxviToForceCurveEndPoints(curve, firstPoint, secondPoint);
                    RalveLin.GeoObject.Face primaryFace = boundary.PrimaryFace;
                    RalveLin.GeoObject.Face secondaryFace = boundary.SecondaryFace;
                    // The forward flags are read before anything changes. The new pcurves can then
                    // be turned like the old ones, and the same flags are passed back to
                    // SetPrimary and SetSecondary.
                    bool primaryForward = boundary.Forward(primaryFace);
                    bool secondaryForward = boundary.Forward(secondaryFace);
                    // The same 3D curve is projected onto each face's surface. If either
                    // projection returns null, the helper returns false and the edge keeps its old
                    // curve, vertices and pcurves.
                    Curve2D.ICurve2D primaryPCurve = primaryFace.Surface.GetProjectedCurve(curve, 0.0);
                    Curve2D.ICurve2D secondaryPCurve = secondaryFace.Surface.GetProjectedCurve(curve, 0.0);
                    if (primaryPCurve == null || secondaryPCurve == null)
                        return false;
                    try
                    {
                        // Shifts each pcurve into its face's periodic domain. Any failure is
                        // swallowed, so on a non-periodic surface, or when the shift fails, the
                        // raw projection is used.
                        SurfaceHelper.AdjustPeriodic(primaryFace.Surface, primaryFace.Domain, primaryPCurve);
                        SurfaceHelper.AdjustPeriodic(secondaryFace.Surface, secondaryFace.Domain, secondaryPCurve);
                    }
                    catch
                    {
                    }
                    // A projected pcurve follows the 3D curve direction. Where the edge is not
                    // forward on a face, that pcurve is reversed so it runs in the face's own
                    // boundary direction.
                    if (!primaryForward)
                        primaryPCurve.Reverse();
                    if (!secondaryForward)
                        secondaryPCurve.Reverse();
                    // The edge is changed only after both pcurves exist: first the curve, then the
                    // vertices, then the use on each face.
                    boundary.Curve3D = curve;
                    boundary.SetVertices(firstVertex, secondVertex);
                    boundary.SetPrimary(primaryFace, primaryPCurve, primaryForward);
                    boundary.SetSecondary(secondaryFace, secondaryPCurve, secondaryForward);
                    return true;
                }
                catch
                {
                    return false;
                }
            }

            // Any early false return therefore hands back the input shell unchanged.
            repaired = openResult;
            // Only difference operations are handled. The reference shell is ixvitoReferenceShell1
            // when it is set, and shell1 otherwise.
            if (operation != Operation.difference || openResult == null)
            {
                return false;
            }
            RalveLin.GeoObject.Shell referenceShell1 = ixvitoReferenceShell1 ?? shell1;
            if (referenceShell1 == null)
            {
                return false;
            }
            try
            {
                // The short path for fewer than three open edges never restores a cylinder. Only
                // the two-edge fillet helper can make it return true.
                Edge[] openEdges = openResult.OpenEdges;
                if (openEdges == null)
                {
                    return false;
                }
                if (openEdges.Length < 3)
                {
                    // Each open edge goes to the trace with its curve type, its end positions, the
                    // point at parameter 0.5, and the surface type and hash of its primary face.
                    // Every step tolerates nulls.
                    for (int openIndex = 0; openIndex < openEdges.Length; openIndex++)
                    {
                        Edge oe = openEdges[openIndex];
                        IxviToTraceBRepRepair("restore short-open[" + openIndex.ToString() + "] curve=" + (oe?.Curve3D?.GetType().Name ?? "null") + " p0=" + (oe?.Vertex1?.Position.ToString() ?? "null") + " p1=" + (oe?.Vertex2?.Position.ToString() ?? "null") + " mid=" + (oe?.Curve3D?.PointAt(0.5).ToString() ?? "null") + " face=" + (oe?.PrimaryFace?.Surface?.GetType().Name ?? "null") + " faceHash=" + (oe?.PrimaryFace?.GetHashCode().ToString() ?? "null"));
                    }
                    if (openEdges.Length == 2)
                    {
                        // The sewing tolerance scales with the shell: 2e-6 of the extent size, but
                        // never below Precision.eps * 1e3. Example: an extent of size 500 gives
                        // 1e-3, unless the eps floor is larger. The same formula sets
                        // sewValues.tolerance on the long path.
                        double sewTol = Math.Max(openResult.GetExtent(0.0).Size * 2e-6, Precision.eps * 1e3);
                        if (IxviToTryRepairTwoEdgeSegmentedFilletEndpoint(openResult, sewTol, out RalveLin.GeoObject.Shell repairedTwoEdge))
                        {
                            repaired = repairedTwoEdge;
                            return true;
                        }
                    }
                    // This second two-edge check needs all four vertices to exist. It runs only
                    // when the fillet repair above did not succeed.
                    if (openEdges.Length == 2
                        && openEdges[0]?.Vertex1 != null
                        && openEdges[0].Vertex2 != null
                        && openEdges[1]?.Vertex1 != null
                        && openEdges[1].Vertex2 != null)
                    {
                        // Finds the two endpoints farthest apart by checking all six pairs of the
                        // four endpoints. Because the test is a strict >, the first pair wins a
                        // tie. Example: edges (0,0,0)-(5,0,0) and (5,0,0)-(10,0,0) give endpointA
                        // (0,0,0), endpointB (10,0,0) and a span of 10.
                        List<GeoPoint> endpoints = new List<GeoPoint> { openEdges[0].Vertex1.Position, openEdges[0].Vertex2.Position, openEdges[1].Vertex1.Position, openEdges[1].Vertex2.Position };
                        GeoPoint endpointA = endpoints[0], endpointB = endpoints[0];
                        double endpointSpan = -1.0;
                        for (int i = 0; i < endpoints.Count; i++)
                        {
                            for (int j = i + 1; j < endpoints.Count; j++)
                            {
                                double span = endpoints[i] | endpoints[j];
                                if (span > endpointSpan)
                                {
                                    endpointSpan = span;
                                    endpointA = endpoints[i];
                                    endpointB = endpoints[j];
                                }
                            }
                        }
                        // Scans only cylinder and linear-extrusion faces for an edge whose ends
                        // match that farthest pair, in either order, within Precision.eps * 1e4.
                        // Each match is traced with its face types and hashes, and control then
                        // reaches the false return.
                        foreach (Geom.Face openingFace in openResult.Faces)
                        {
                            if (!(openingFace?.Surface is Geom.ICylinder) && !(openingFace?.Surface is Geom.SurfaceOfLinearExtrusion))
                                continue;
                            foreach (Edge rollingEdge in openingFace.AllEdges)
                            {
                                if (rollingEdge?.Vertex1 == null || rollingEdge.Vertex2 == null)
                                    continue;
                                bool direct = (rollingEdge.Vertex1.Position | endpointA) <= Precision.eps * 1e4 && (rollingEdge.Vertex2.Position | endpointB) <= Precision.eps * 1e4;
                                bool reversed = (rollingEdge.Vertex1.Position | endpointB) <= Precision.eps * 1e4 && (rollingEdge.Vertex2.Position | endpointA) <= Precision.eps * 1e4;
                                if (direct || reversed)
                                {
                                    IxviToTraceBRepRepair("restore short-open matching rolling edge curve="
                                        + (rollingEdge.Curve3D?.GetType().Name ?? "null")
                                        + " primary=" + (rollingEdge.PrimaryFace?.Surface?.GetType().Name ?? "null")
                                        + " primaryHash=" + (rollingEdge.PrimaryFace?.GetHashCode().ToString() ?? "null")
                                        + " secondary=" + (rollingEdge.SecondaryFace?.Surface?.GetType().Name ?? "null")
                                        + " secondaryHash=" + (rollingEdge.SecondaryFace?.GetHashCode().ToString() ?? "null"));
                                }
                            }
                        }
                    }
                    // The short path always ends here without a repaired shell.
                    return false;
                }

                // From here on there are at least three open edges.
                IxviToTraceBRepRepair("restore/segmented endpoint candidate open=" + openEdges.Length.ToString());

                // SewValues is declared without initialization, and only its tolerance field is
                // assigned, so it is a struct. It is passed by ref to the edge match check.
                BRepOperation.SewValues sewValues;
                sewValues.tolerance = Math.Max(openResult.GetExtent(0.0).Size * 2e-6, Precision.eps * 1e3);
                // repairedFaces collects the cloned reference faces to add. reorientedFaces holds
                // those whose reversal waits until after sewing. usedOpenEdges holds the open
                // edges already claimed by an accepted face, so no two restored faces share one.
                List<RalveLin.GeoObject.Face> repairedFaces = new List<RalveLin.GeoObject.Face>();
                HashSet<RalveLin.GeoObject.Face> reorientedFaces = new HashSet<RalveLin.GeoObject.Face>();
                HashSet<Edge> usedOpenEdges = new HashSet<Edge>();
                // A candidate must be a cylindrical face of the reference shell with at least
                // three edges. Each of its edges must map to a different open edge that no earlier
                // accepted face has claimed.
                foreach (Geom.Face referenceFace in referenceShell1.Faces)
                {
                    if (!(referenceFace?.Surface is Geom.ICylinder))
                        continue;
                    Edge[] referenceEdges = referenceFace.AllEdges;
                    if (referenceEdges == null || referenceEdges.Length < 3)
                        continue;

                    List<Edge> mapped = new List<Edge>();
                    bool completeFaceMap = true;
                    // Mapping is greedy: each reference edge takes the first unclaimed open edge
                    // that matches, in open-edge order. One reference edge without a match rejects
                    // the whole face. Because the choice is greedy, an earlier reference edge can
                    // take an open edge that a later one would have needed.
                    for (int referenceEdgeIndex = 0; referenceEdgeIndex < referenceEdges.Length; referenceEdgeIndex++)
                    {
                        Edge candidate = null;
                        for (int openIndex = 0; openIndex < openEdges.Length; openIndex++)
                        {
                            Edge openEdge = openEdges[openIndex];
                            if (!usedOpenEdges.Contains(openEdge)
                                && !mapped.Contains(openEdge)
                                && IxviToEdgesMatch(referenceEdges[referenceEdgeIndex], openEdge, ref sewValues))
                            {
                                candidate = openEdge;
                                break;
                            }
                        }
                        if (candidate == null)
                        {
                            completeFaceMap = false;
                            break;
                        }
                        mapped.Add(candidate);
                    }
                    if (!completeFaceMap)
                        continue;

                    // The restored face is a clone, so the reference shell's faces are not added
                    // themselves. When the clone is not a Face, the reference face is skipped.
                    RalveLin.GeoObject.Face restoredFace = referenceFace.Clone() as RalveLin.GeoObject.Face;
                    if (restoredFace == null)
                        continue;
                    // Orientation votes: at the midpoint (parameter 0.5) of each mapped edge,
                    // compare the restored face's unit normal with the unit normal of the face the
                    // open edge already has (primary, else secondary). A dot product of at least
                    // 0.98 (within about 11.5 degrees) counts as aligned, and at most -0.98 counts
                    // as opposed. Values in between, and exceptions, cast no vote.
                    int sameNormalMappedFaceEvidence = 0;
                    int oppositeNormalMappedFaceEvidence = 0;
                    for (int mappedEdgeIndex = 0; mappedEdgeIndex < mapped.Count; mappedEdgeIndex++)
                    {
                        Edge mappedEdge = mapped[mappedEdgeIndex];
                        RalveLin.GeoObject.Face adjacentFace = mappedEdge?.PrimaryFace ?? mappedEdge?.SecondaryFace;
                        if (mappedEdge?.Curve3D == null || adjacentFace?.Surface == null)
                            continue;
                        try
                        {
                            GeoPoint tangentPoint = mappedEdge.Curve3D.PointAt(0.5);
                            GeoVector repairedNormal = restoredFace.Surface
                                .GetNormal(restoredFace.Surface.PositionOf(tangentPoint)).Normalized;
                            GeoVector adjacentNormal = adjacentFace.Surface
                                .GetNormal(adjacentFace.Surface.PositionOf(tangentPoint)).Normalized;
                            double normalAlignment = repairedNormal * adjacentNormal;
                            if (normalAlignment >= 0.98)
                                sameNormalMappedFaceEvidence++;
                            else if (normalAlignment <= -0.98)
                                oppositeNormalMappedFaceEvidence++;
                        }
                        catch
                        {
                        }
                    }

                    // Reversal is deferred only on a clear verdict: at least two opposed votes and
                    // no aligned vote. Example: 3 opposed and 0 aligned defers it. 2 opposed and 1
                    // aligned does not, so the face is added as cloned.
                    bool deferReverseForCollinearCylinderProof =
                        oppositeNormalMappedFaceEvidence >= 2 && sameNormalMappedFaceEvidence == 0;

                    // A face whose periodic boundary pcurves cannot be normalized within the
                    // sewing tolerance is dropped. Its mapped open edges stay unclaimed, so a
                    // later reference face can still use them.
                    if (!restoredFace.IxviToNormalizePeriodicBoundaryPCurves(sewValues.tolerance,
                            out string cylinderBoundaryFailure))
                    {
                        IxviToTraceBRepRepair("omitted cylinder periodic boundary rejected: "
                            + cylinderBoundaryFailure);
                        continue;
                    }
                    repairedFaces.Add(restoredFace);
                    // Faces that need reversal are only recorded here. The matching face in the
                    // sewn shell is reversed after sewing.
                    if (deferReverseForCollinearCylinderProof)
                    {
                        reorientedFaces.Add(restoredFace);
                        IxviToTraceBRepRepair(
                            "deferred omitted concave cylinder reversal from tangent normal proof opposed="
                            + oppositeNormalMappedFaceEvidence.ToString());
                    }
                    // Open edges are claimed only after the face has been accepted.
                    foreach (Edge usedEdge in mapped)
                        usedOpenEdges.Add(usedEdge);
                }
                // With exactly three open edges and nothing restored, the method continues on a
                // plain clone, because the three-edge endpoint proof below needs no restored face.
                // Any other count with nothing restored fails at once.
                bool geometricEndDisproof =
                    repairedFaces.Count == 0 && openEdges.Length == 3;
                if (repairedFaces.Count == 0 && !geometricEndDisproof)
                    return false;

                RalveLin.GeoObject.Shell augmented;
                if (repairedFaces.Count > 0)
                {
                    // The face list is the faces of a clone of openResult followed by the restored
                    // faces. A new shell is then built from the whole list.
                    List<RalveLin.GeoObject.Face> allFaces = new List<RalveLin.GeoObject.Face>((openResult.Clone() as RalveLin.GeoObject.Shell).Faces);
                    allFaces.AddRange(repairedFaces);
                    augmented = RalveLin.GeoObject.Shell.MakeShell(allFaces.ToArray(), false);
                }
                else
                {
                    augmented = openResult.Clone() as RalveLin.GeoObject.Shell;
                }
                if (augmented == null)
                    return false;
                // Sewing runs in two passes: a plain connect of open edges, then tolerance-based
                // pairing of the edges that are still open.
                augmented.TryConnectOpenEdges();
                if (augmented.OpenEdges.Length != 0)
                {
                    TryConnectOpenEdgePairsWithTolerance(augmented, sewValues.tolerance, true, augmented.OpenEdges, true, false, false);
                }
                IxviToTraceBRepRepair("restore/segmented endpoint cloned open=" + augmented.OpenEdges.Length.ToString() + " omitted=" + repairedFaces.Count.ToString());
                // preservedAdapterProof is set only once a detour has been replaced on the planar
                // face, and it gates the cleanup block further down. repairedOpenEdges starts as
                // every open edge of the sewn shell, and sharedAdapter stays null unless the
                // three-edge proof succeeds.
                RalveLin.GeoObject.Face preservedAdapterProof = null;
                Edge[] repairedOpenEdges = augmented.OpenEdges;
                Edge sharedAdapter = null;
                // Three-edge case: look for two open edges on the same planar face whose ends
                // chain together, plus a third open edge on a cylinder or extrusion face that
                // spans the chain's free ends. On success, the pair becomes the two-edge input
                // below and the third edge is kept as sharedAdapter.
                if (repairedOpenEdges.Length == 3)
                {
                    for (int firstOpenIndex = 0; firstOpenIndex < repairedOpenEdges.Length && sharedAdapter == null; firstOpenIndex++)
                    {
                        for (int secondOpenIndex = firstOpenIndex + 1;
                            secondOpenIndex < repairedOpenEdges.Length && sharedAdapter == null;
                            secondOpenIndex++)
                        {
                            // secondaryOpenEdge holds the lower index of the pair and
                            // primaryOpenEdge the higher. Each edge's face is its primary face,
                            // falling back to its secondary. Both loops stop as soon as
                            // sharedAdapter is set.
                            Edge secondaryOpenEdge = repairedOpenEdges[firstOpenIndex];
                            Edge primaryOpenEdge = repairedOpenEdges[secondOpenIndex];
                            RalveLin.GeoObject.Face firstOpenFace = secondaryOpenEdge?.PrimaryFace ?? secondaryOpenEdge?.SecondaryFace;
                            RalveLin.GeoObject.Face secondOpenFace = primaryOpenEdge?.PrimaryFace ?? primaryOpenEdge?.SecondaryFace;
                            if (firstOpenFace == null || firstOpenFace != secondOpenFace
                                || !(firstOpenFace.Surface is Geom.PlaneSurface))
                            {
                                continue;
                            }

                            // The indices 0, 1 and 2 add up to 3, so this gives the index left out
                            // of the pair: (0,1) gives 2, (0,2) gives 1 and (1,2) gives 0.
                            int preservedIndex = 3 - firstOpenIndex - secondOpenIndex;
                            Edge preservedEdge = repairedOpenEdges[preservedIndex];
                            RalveLin.GeoObject.Face accepted = preservedEdge?.PrimaryFace
                                ?? preservedEdge?.SecondaryFace;
                            if (preservedEdge?.Curve3D == null || preservedEdge.Vertex1 == null
                                || preservedEdge.Vertex2 == null
                                || (!(accepted?.Surface is Geom.SurfaceOfLinearExtrusion)
                                    && !(accepted?.Surface is Geom.ICylinder)))
                            {
                                continue;
                            }

                            GeoPoint firstCandidateStart = secondaryOpenEdge.Vertex1.Position;
                            GeoPoint firstCandidateEnd = secondaryOpenEdge.Vertex2.Position;
                            GeoPoint secondCandidateStart = primaryOpenEdge.Vertex1.Position;
                            GeoPoint secondCandidateEnd = primaryOpenEdge.Vertex2.Position;
                            GeoPoint preservedTarget = GeoPoint.Origin;
                            GeoPoint preservedOther = GeoPoint.Origin;
                            // Finds which ends of the two edges meet within tolerance, trying the
                            // four pairings in a fixed order; the first hit wins. preservedTarget
                            // becomes the free end of the lower-index edge and preservedOther the
                            // free end of the other edge. Example: (0,0,0)-(1,0,0) and
                            // (1,0,0)-(1,1,0) match on the third test, giving target (0,0,0) and
                            // other (1,1,0).
                            bool chainEndpointsFound = false;
                            if ((firstCandidateStart | secondCandidateStart) <= sewValues.tolerance)
                            {
                                preservedTarget = firstCandidateEnd;
                                preservedOther = secondCandidateEnd;
                                chainEndpointsFound = true;
                            }
                            else if ((firstCandidateStart | secondCandidateEnd) <= sewValues.tolerance)
                            {
                                preservedTarget = firstCandidateEnd;
                                preservedOther = secondCandidateStart;
                                chainEndpointsFound = true;
                            }
                            else if ((firstCandidateEnd | secondCandidateStart) <= sewValues.tolerance)
                            {
                                preservedTarget = firstCandidateStart;
                                preservedOther = secondCandidateEnd;
                                chainEndpointsFound = true;
                            }
                            else if ((firstCandidateEnd | secondCandidateEnd) <= sewValues.tolerance)
                            {
                                preservedTarget = firstCandidateStart;
                                preservedOther = secondCandidateStart;
                                chainEndpointsFound = true;
                            }
                            if (!chainEndpointsFound)
                            {
                                continue;
                            }
                            // The third edge must run between exactly these two free ends, in
                            // either direction. Otherwise this pair is rejected and the search
                            // goes on.
                            bool forwardPair = (preservedEdge.Vertex1.Position | preservedTarget) <= sewValues.tolerance
                                && (preservedEdge.Vertex2.Position | preservedOther) <= sewValues.tolerance;
                            bool reversedPair = (preservedEdge.Vertex1.Position | preservedOther) <= sewValues.tolerance
                                && (preservedEdge.Vertex2.Position | preservedTarget) <= sewValues.tolerance;
                            if (!forwardPair && !reversedPair)
                            {
                                continue;
                            }

                            // The working array is cut down to the pair so that the two-edge
                            // branch runs. The third edge becomes the ready-made replacement
                            // boundary there.
                            repairedOpenEdges = new[] { secondaryOpenEdge, primaryOpenEdge };
                            sharedAdapter = preservedEdge;
                            IxviToTraceBRepRepair("direct segmented endpoint three-edge proof accepted");
                        }
                    }
                }
                // The two-edge detour repair needs both edges to share one primary face, and that
                // face must be planar.
                if (repairedOpenEdges.Length == 2)
                {
                    Edge firstEdge = repairedOpenEdges[0];
                    Edge secondEdge = repairedOpenEdges[1];
                    if (firstEdge?.PrimaryFace != null
                        && firstEdge.PrimaryFace == secondEdge?.PrimaryFace
                        && firstEdge.PrimaryFace.Surface is Geom.PlaneSurface)
                    {
                        RalveLin.GeoObject.Face planarEndpointFace = firstEdge.PrimaryFace;
                        // Three guards must all hold: each edge exists in the reference shell
                        // within tolerance, and a smooth cylindrical chain links the two edges.
                        // The chain search also gives the two boundary ends used below, and all
                        // three results are traced.
                        bool firstReferenceEdgePresent = IxviToEdgeExistsInShell(firstEdge, referenceShell1, sewValues.tolerance);
                        bool secondReferenceEdgePresent = IxviToEdgeExistsInShell(secondEdge, referenceShell1, sewValues.tolerance);
                        GeoPoint cylinderBoundaryEnd1 = GeoPoint.Origin, cylinderBoundaryEnd2 = GeoPoint.Origin;
                        bool endpointChainFound = IxviToFindSmoothCylindricalEndpointChain(firstEdge, secondEdge,
                            out cylinderBoundaryEnd1, out cylinderBoundaryEnd2, sewValues.tolerance);
                        IxviToTraceBRepRepair("endpoint detour guards reference0=" + firstReferenceEdgePresent
                            + " reference1=" + secondReferenceEdgePresent
                            + " chain=" + endpointChainFound);
                        if (firstReferenceEdgePresent && secondReferenceEdgePresent && endpointChainFound)
                        {
                            // The replacement edge is sharedAdapter when the three-edge proof
                            // found one. Otherwise it is the first edge of the sewn shell that is
                            // neither of the two, has a secondary face, spans cylinderBoundaryEnd1
                            // and cylinderBoundaryEnd2 in either order, and has a cylinder or
                            // extrusion face next to it. Every edge looked at is traced before it
                            // is filtered.
                            Edge replacementBoundaryEdge = sharedAdapter;
                            foreach (Edge candidateBoundaryEdge in augmented.Edges)
                            {
                                if (replacementBoundaryEdge != null)
                                    break;
                                IxviToTraceBRepRepair("endpoint face edge p0=" + (candidateBoundaryEdge?.Vertex1 == null ? "null" : candidateBoundaryEdge.Vertex1.Position.ToString())
                                    + " p1=" + (candidateBoundaryEdge?.Vertex2 == null ? "null" : candidateBoundaryEdge.Vertex2.Position.ToString())
                                    + " other=" + (candidateBoundaryEdge?.OtherFace(planarEndpointFace)?.Surface == null ? "null" : candidateBoundaryEdge.OtherFace(planarEndpointFace).Surface.GetType().Name));
                                if (candidateBoundaryEdge == firstEdge || candidateBoundaryEdge == secondEdge || candidateBoundaryEdge.SecondaryFace == null)
                                    continue;
                                bool sameEndpoints = (candidateBoundaryEdge.Vertex1.Position | cylinderBoundaryEnd1) <= sewValues.tolerance
                                    && (candidateBoundaryEdge.Vertex2.Position | cylinderBoundaryEnd2) <= sewValues.tolerance
                                    || (candidateBoundaryEdge.Vertex1.Position | cylinderBoundaryEnd2) <= sewValues.tolerance
                                    && (candidateBoundaryEdge.Vertex2.Position | cylinderBoundaryEnd1) <= sewValues.tolerance;
                                if (!sameEndpoints)
                                    continue;
                                // Picks the face next to the candidate: the face opposite the
                                // planar face when the candidate touches it, otherwise the primary
                                // face and then the secondary face, whichever first lies on a
                                // cylinder or extrusion.
                                RalveLin.GeoObject.Face adjacentFixedFace = null;
                                if (candidateBoundaryEdge.PrimaryFace == planarEndpointFace || candidateBoundaryEdge.SecondaryFace == planarEndpointFace)
                                {
                                    adjacentFixedFace = candidateBoundaryEdge.OtherFace(planarEndpointFace);
                                }
                                else if (candidateBoundaryEdge.PrimaryFace?.Surface is Geom.SurfaceOfLinearExtrusion
                                    || candidateBoundaryEdge.PrimaryFace?.Surface is Geom.ICylinder)
                                {
                                    adjacentFixedFace = candidateBoundaryEdge.PrimaryFace;
                                }
                                else if (candidateBoundaryEdge.SecondaryFace?.Surface is Geom.SurfaceOfLinearExtrusion
                                    || candidateBoundaryEdge.SecondaryFace?.Surface is Geom.ICylinder)
                                {
                                    adjacentFixedFace = candidateBoundaryEdge.SecondaryFace;
                                }
                                IxviToTraceBRepRepair("endpoint detour matching boundary adjacent="
                                    + (adjacentFixedFace?.Surface == null ? "null" : adjacentFixedFace.Surface.GetType().Name)
                                    + " primary=" + (candidateBoundaryEdge.PrimaryFace?.Surface == null ? "null" : candidateBoundaryEdge.PrimaryFace.Surface.GetType().Name)
                                    + " secondary=" + (candidateBoundaryEdge.SecondaryFace?.Surface == null ? "null" : candidateBoundaryEdge.SecondaryFace.Surface.GetType().Name)
                                    + " endpointIsPrimary=" + (candidateBoundaryEdge.PrimaryFace == planarEndpointFace)
                                    + " endpointIsSecondary=" + (candidateBoundaryEdge.SecondaryFace == planarEndpointFace));
                                if (!(adjacentFixedFace?.Surface is Geom.SurfaceOfLinearExtrusion)
                                    && !(adjacentFixedFace?.Surface is Geom.ICylinder))
                                    continue;
                                replacementBoundaryEdge = candidateBoundaryEdge;
                            }
                            if (replacementBoundaryEdge != null)
                            {
                                Edge[] detourChain = null;
                                bool reversedChain, chainFound;
                                // The planar face must have a boundary chain between the
                                // replacement edge's ends, found within ten times the sewing
                                // tolerance with the same count arguments as the later removal
                                // call. If no chain is found, the replacement is dropped.
                                chainFound = planarEndpointFace.IxviToFindBoundaryEdgeChain(
                                    replacementBoundaryEdge.Vertex1.Position, replacementBoundaryEdge.Vertex2.Position,
                                    sewValues.tolerance * 10, 2, 2, out detourChain, out reversedChain);
                                if (!chainFound)
                                {
                                    IxviToTraceBRepRepair("segmented endpoint replacement chain not found");
                                    replacementBoundaryEdge = null;
                                }
                                else if (replacementBoundaryEdge.SecondaryFace == null)
                                {
                                    try
                                    {
                                        Curve2D.ICurve2D replacementPCurve = planarEndpointFace.Surface.GetProjectedCurve(replacementBoundaryEdge.Curve3D, 0.0);
                                        if (replacementPCurve == null)
                                        {
                                            replacementBoundaryEdge = null;
                                        }
                                        else
                                        {
                                            try { SurfaceHelper.AdjustPeriodic(planarEndpointFace.Surface, planarEndpointFace.Domain, replacementPCurve); }
                                            catch { }
                                            // The projected pcurve is reversed when the chain is
                                            // not reversed, and reversedChain is passed as the
                                            // forward flag. The edge's use on the planar face thus
                                            // follows the chain direction found on that face.
                                            if (!reversedChain)
                                                replacementPCurve.Reverse();
                                            replacementBoundaryEdge.SetSecondary(planarEndpointFace, replacementPCurve, reversedChain);
                                            IxviToTraceBRepRepair("attached direct segmented replacement boundary to planar endpoint");
                                        }
                                    }
                                    catch
                                    {
                                        IxviToTraceBRepRepair("direct segmented replacement boundary attachment failed");
                                        replacementBoundaryEdge = null;
                                    }
                                }
                            }
                            if (replacementBoundaryEdge != null)
                            {
                                // The detour is rebuilt only when the replacement edge's other
                                // face is a linear extrusion and the endpoint face is a plane. In
                                // any other case installedDetour stays false and the replacement
                                // is dropped below.
                                RalveLin.GeoObject.Face replacementFace = replacementBoundaryEdge.OtherFace(planarEndpointFace);
                                bool installedDetour = false;
                                if (replacementFace?.Surface is Geom.SurfaceOfLinearExtrusion
                                    && planarEndpointFace.Surface is Geom.PlaneSurface detourEndPlane)
                                {
                                    // detourJoint is built from the closest pair of ends, one from
                                    // each open edge, which is where the two edges meet. The near
                                    // boundary end is the one closer to that joint; on a tie,
                                    // cylinderBoundaryEnd1 is taken as near.
                                    GeoPoint detourJoint = GeoPoint.Origin;
                                    GeoPoint[] firstEdgeEnds = new GeoPoint[] { firstEdge.Vertex1.Position, firstEdge.Vertex2.Position };
                                    GeoPoint[] secondEdgeEnds = new GeoPoint[] { secondEdge.Vertex1.Position, secondEdge.Vertex2.Position };
                                    double jointDistance = double.MaxValue;
                                    for (int firstEndIndex = 0; firstEndIndex < 2; firstEndIndex++)
                                    {
                                        for (int secondEndIndex = 0; secondEndIndex < 2; secondEndIndex++)
                                        {
                                            double distance = firstEdgeEnds[firstEndIndex] | secondEdgeEnds[secondEndIndex];
                                            if (distance < jointDistance)
                                            {
                                                jointDistance = distance;
                                                detourJoint = new GeoPoint(firstEdgeEnds[firstEndIndex], secondEdgeEnds[secondEndIndex]);
                                            }
                                        }
                                    }
                                    GeoPoint nearBoundaryEnd = (cylinderBoundaryEnd1 | detourJoint) <= (cylinderBoundaryEnd2 | detourJoint)
                                        ? cylinderBoundaryEnd1 : cylinderBoundaryEnd2;
                                    GeoPoint farBoundaryEnd = (cylinderBoundaryEnd1 | detourJoint) <= (cylinderBoundaryEnd2 | detourJoint)
                                        ? cylinderBoundaryEnd2 : cylinderBoundaryEnd1;
                                    Edge preservedEdge = null;
                                    GeoVector extrusionDirection = GeoVector.NullVector;
                                    double longestLine = 0.0;
                                    // The extrusion direction comes from the longest straight edge
                                    // of the replacement face, taken from Vertex1 to Vertex2 and
                                    // normalized. If the face has no line edge, the direction
                                    // stays a null vector, and no preserved edge can be chosen
                                    // below.
                                    foreach (Edge lineEdge in replacementFace.AllEdges)
                                    {
                                        if (!(lineEdge?.Curve3D is Geom.Line))
                                            continue;
                                        double length = lineEdge.Curve3D.Length;
                                        if (length > longestLine)
                                        {
                                            longestLine = length;
                                            extrusionDirection = lineEdge.Vertex2.Position - lineEdge.Vertex1.Position;
                                        }
                                    }
                                    if (!extrusionDirection.IsNullVector())
                                        extrusionDirection.Norm();
                                    double preservedDistance = double.MaxValue;
                                    // The preserved edge is an edge of the replacement face, other
                                    // than the replacement edge, with two faces, where the other
                                    // face is a plane whose normal lies along the extrusion
                                    // direction (absolute dot product of at least 0.999, within
                                    // about 2.6 degrees). Among those, the edge closest to the
                                    // joint or to the near boundary end wins.
                                    foreach (Edge candidate in replacementFace.AllEdges)
                                    {
                                        if (candidate == replacementBoundaryEdge
                                            || candidate?.Curve3D == null
                                            || candidate.PrimaryFace == null
                                            || candidate.SecondaryFace == null)
                                        {
                                            continue;
                                        }
                                        if (!(candidate.OtherFace(replacementFace)?.Surface is Geom.PlaneSurface candidatePlaneSurface)
                                            || extrusionDirection.IsNullVector())
                                        {
                                            continue;
                                        }
                                        GeoVector normal = candidatePlaneSurface.Plane.Normal;
                                        if (normal.IsNullVector())
                                            continue;
                                        normal.Norm();
                                        if (Math.Abs(normal * extrusionDirection) < 0.999)
                                            continue;
                                        double distance = Math.Min(
                                            candidate.Curve3D.DistanceTo(detourJoint),
                                            candidate.Curve3D.DistanceTo(nearBoundaryEnd));
                                        if (distance < preservedDistance)
                                        {
                                            preservedDistance = distance;
                                            preservedEdge = candidate;
                                        }
                                    }
                                    RalveLin.GeoObject.ICurve capCurve = null, obliqueCurve = null;
                                    GeoPoint capStart = GeoPoint.Origin, capEnd = GeoPoint.Origin;
                                    if (preservedEdge != null)
                                    {
                                        try
                                        {
                                            // The shared edge is canonicalized from its stored
                                            // pcurves first. Then its pcurve on the replacement
                                            // face is cloned and lifted back to 3D, so the cap
                                            // curve comes from that pcurve and not from the edge's
                                            // 3D curve.
                                            IxviToCanonicalizeSharedEdgeFromStoredPCurvesForIxviTo(preservedEdge,
                                                sewValues.tolerance, out string canonicalizationStatus);
                                            Curve2D.ICurve2D preservedPCurve = preservedEdge.Curve2D(replacementFace)?.Clone();
                                            RalveLin.GeoObject.ICurve preservedBoundary = preservedPCurve == null ? null
                                                : replacementFace.Surface.Make3dCurve(preservedPCurve);
                                            if (preservedBoundary != null)
                                            {
                                                GeoPoint preservedStart = preservedBoundary.StartPoint;
                                                GeoPoint preservedEnd = preservedBoundary.EndPoint;
                                                // capStart is the end of the lifted curve nearer the
                                                // near boundary end, and capEnd is the other end.
                                                // Both are fixed before any reversal, so they stay
                                                // geometric positions.
                                                bool startAtNear = (preservedStart | nearBoundaryEnd)
                                                    <= (preservedEnd | nearBoundaryEnd);
                                                capStart = startAtNear ? preservedStart : preservedEnd;
                                                capEnd = startAtNear ? preservedEnd : preservedStart;
                                                // The lifted curve follows the pcurve direction. It
                                                // is reversed when the edge is not forward on the
                                                // replacement face, which gives the edge's own
                                                // direction.
                                                if (!preservedEdge.Forward(replacementFace))
                                                    preservedBoundary.Reverse();
                                                capCurve = preservedBoundary;
                                            }

                                            try { replacementFace.Simplify(sewValues.tolerance); }
                                            catch { }
                                            // Builds a parameter window on the replacement surface
                                            // from capStart to farBoundaryEnd. The second point is
                                            // moved to the periodic copy nearest the first so the
                                            // window does not stretch over a whole period. Both u
                                            // and v are widened by a margin of 1e-5 on each side.
                                            GeoPoint2D firstPoint2d = replacementFace.Surface.PositionOf(capStart);
                                            GeoPoint2D secondPoint2d = replacementFace.Surface.PositionOf(farBoundaryEnd);
                                            secondPoint2d = IxviToAdjustPeriodicNear(
                                                replacementFace.Surface, firstPoint2d, secondPoint2d);
                                            double parameterMargin = 1e-5;
                                            // Intersects the replacement surface with the endpoint
                                            // plane inside that window. A null result counts as no
                                            // curves.
                                            IDualSurfaceCurve[] obliqueCurves = replacementFace.Surface.GetPlaneIntersection(
                                                detourEndPlane,
                                                Math.Min(firstPoint2d.x, secondPoint2d.x) - parameterMargin,
                                                Math.Max(firstPoint2d.x, secondPoint2d.x) + parameterMargin,
                                                Math.Min(firstPoint2d.y, secondPoint2d.y) - parameterMargin,
                                                Math.Max(firstPoint2d.y, secondPoint2d.y) + parameterMargin, sewValues.tolerance);
                                            double bestObliqueDistance = double.MaxValue;
                                            foreach (IDualSurfaceCurve intersection in obliqueCurves ?? Array.Empty<IDualSurfaceCurve>())
                                            {
                                                RalveLin.GeoObject.ICurve candidateCurve = intersection?.Curve3D?.Clone();
                                                if (candidateCurve == null)
                                                    continue;
                                                // Each intersection curve is cloned and trimmed
                                                // between capStart and the far end, using 1000 times
                                                // the sewing tolerance. Its score is the worse of
                                                // its two endpoint distances under the better
                                                // orientation, and it is flipped to run from
                                                // capStart to the far end. The lowest score wins.
                                                // Example: straight 0.3 and reversed 0.01 means the
                                                // curve is reversed and scores 0.01.
                                                RalveLin.GeoObject.ICurve trimmed = IxviToTrimCurveBetween(
                                                    candidateCurve, capStart, farBoundaryEnd, sewValues.tolerance * 1000.0);
                                                if (trimmed == null)
                                                    continue;
                                                double straightObliqueDistance = Math.Max(trimmed.StartPoint | capStart,
                                                    trimmed.EndPoint | farBoundaryEnd);
                                                double reversedObliqueDistance = Math.Max(trimmed.StartPoint | farBoundaryEnd,
                                                    trimmed.EndPoint | capStart);
                                                if (reversedObliqueDistance < straightObliqueDistance)
                                                    trimmed.Reverse();
                                                double obliqueDistance = Math.Min(straightObliqueDistance, reversedObliqueDistance);
                                                if (obliqueDistance < bestObliqueDistance)
                                                {
                                                    bestObliqueDistance = obliqueDistance;
                                                    obliqueCurve = trimmed;
                                                }
                                            }
                                        }
                                        catch (Exception rebuildFailure)
                                        {
                                            IxviToTraceBRepRepair("segmented endpoint curve rebuild failed " + rebuildFailure.GetType().Name + ": " + rebuildFailure.Message);
                                        }
                                    }
                                    // Installation needs both curves. An exception above leaves at
                                    // least one of them null, so this step is skipped.
                                    if (capCurve != null && obliqueCurve != null)
                                    {
                                        try { replacementFace.Simplify(sewValues.tolerance); }
                                        catch { }
                                        // preservedTarget is the vertex of the preserved edge
                                        // nearer capEnd, and replacementTarget is the vertex of
                                        // the replacement edge nearer the far end. The new vertex
                                        // at capStart is shared by both edges and joins the cap
                                        // curve to the oblique curve.
                                        Vertex preservedTarget = (preservedEdge.Vertex1.Position | capEnd) <= (preservedEdge.Vertex2.Position | capEnd)
                                            ? preservedEdge.Vertex1 : preservedEdge.Vertex2;
                                        Vertex replacementTarget = (replacementBoundaryEdge.Vertex1.Position | farBoundaryEnd) <= (replacementBoundaryEdge.Vertex2.Position | farBoundaryEnd)
                                            ? replacementBoundaryEdge.Vertex1 : replacementBoundaryEdge.Vertex2;
                                        Vertex capVertex = new Vertex(capStart);
                                        // The ends are passed in the cap curve's current
                                        // direction, so the helper's own direction test normally
                                        // leaves the curve as it is. The helper then snaps the
                                        // curve's ends to these points.
                                        bool capForward = (capCurve.StartPoint | capEnd) <= (capCurve.EndPoint | capEnd);
                                        bool installedCap = InstallSharedCurve(preservedEdge, capCurve,
                                            capForward ? capEnd : capStart,
                                            capForward ? preservedTarget : capVertex,
                                            capForward ? capStart : capEnd,
                                            capForward ? capVertex : preservedTarget);
                                        // When Vertex1 of the replacement edge is nearer the far
                                        // end, the edge runs from the far end to capStart. Passing
                                        // the ends in that order keeps the edge's vertex order.
                                        bool obliqueForward = (replacementBoundaryEdge.Vertex1.Position | farBoundaryEnd) <= (replacementBoundaryEdge.Vertex2.Position | farBoundaryEnd);
                                        bool installedOblique = InstallSharedCurve(replacementBoundaryEdge, obliqueCurve,
                                            obliqueForward ? farBoundaryEnd : capStart,
                                            obliqueForward ? replacementTarget : capVertex,
                                            obliqueForward ? capStart : farBoundaryEnd,
                                            obliqueForward ? capVertex : replacementTarget);
                                        // The detour counts as installed only when both edges took
                                        // their new curves.
                                        installedDetour = installedCap & installedOblique;
                                        IxviToTraceBRepRepair("segmented endpoint install cap=" + installedCap
                                            + " oblique=" + installedOblique + " capCurve="
                                            + capCurve.StartPoint + " -> " + capCurve.EndPoint
                                            + " obliqueCurve=" + obliqueCurve.StartPoint + " -> "
                                            + obliqueCurve.EndPoint);
                                    }
                                }
                                if (installedDetour)
                                {
                                    // Finds the two-edge chain between the cylinder boundary ends
                                    // on the planar face and puts the replacement edge in its
                                    // place. The && means replacement is tried only after the
                                    // chain is found.
                                    bool detourReplaced = planarEndpointFace.IxviToFindBoundaryEdgeChain(
                                            cylinderBoundaryEnd1, cylinderBoundaryEnd2,
                                            sewValues.tolerance * 10.0, 2, 2, out Edge[] detourBoundaryEdges, out bool removedReversed)
                                        && planarEndpointFace.IxviToReplaceBoundaryEdgeChain(detourBoundaryEdges, replacementBoundaryEdge);
                                    if (detourReplaced)
                                    {
                                        preservedAdapterProof = replacementFace;
                                        // Each removed edge is detached from the planar face and
                                        // from both of its vertices, so vertex-based lookups no
                                        // longer reach it. The replacement edge is then oriented
                                        // for the planar face, and the face's cached data is
                                        // cleared.
                                        foreach (Edge obsoleteDetourEdge in detourBoundaryEdges)
                                        {
                                            obsoleteDetourEdge.DisconnectFromFace(planarEndpointFace);
                                            obsoleteDetourEdge.Vertex1?.RemoveEdge(obsoleteDetourEdge);
                                            obsoleteDetourEdge.Vertex2?.RemoveEdge(obsoleteDetourEdge);
                                        }
                                        IxviToEnsureOrientedSharedEdge(replacementBoundaryEdge, planarEndpointFace);
                                        planarEndpointFace.InvalidateSecondaryData();
                                    }
                                }
                                else
                                {
                                    // Without an installed detour, the replacement edge is
                                    // dropped, so the trace below runs only when both curves were
                                    // installed.
                                    replacementBoundaryEdge = null;
                                }
                                if (replacementBoundaryEdge != null)
                                {
                                    IxviToTraceBRepRepair("removed obsolete two-edge segmented endpoint detour");
                                }
                            }
                        }
                    }
                }
                // After the topology changes, the edge cache is cleared, the vertices are
                // recomputed and outward orientation is asserted, in that order. The same steps
                // follow each later change.
                augmented.ClearEdgeCache();
                augmented.RecalcVertices();
                augmented.AssertOutwardOrientation();
                // This cleanup runs only after a detour was replaced. The replacement face's
                // periodic pcurves must normalize, or the whole repair is rejected. Then the face
                // and every face across its edges drop their cached data.
                if (preservedAdapterProof != null)
                {
                    if (!preservedAdapterProof.IxviToNormalizePeriodicBoundaryPCurves(
                            sewValues.tolerance, out string adapterBoundaryFailure))
                    {
                        IxviToTraceBRepRepair("segmented fillet periodic boundary rejected: "
                            + adapterBoundaryFailure);
                        return false;
                    }
                    preservedAdapterProof.InvalidateSecondaryData();
                    foreach (Edge adapterEdge in preservedAdapterProof.AllEdges)
                        adapterEdge?.OtherFace(preservedAdapterProof)?.InvalidateSecondaryData();
                    augmented.ClearEdgeCache();
                    augmented.RecalcVertices();

                    // Planar faces merge connected edges on the same surface. The collinear merge
                    // is then called again and again until it returns false.
                    foreach (RalveLin.GeoObject.Face outerFace in augmented.Faces)
                    {
                        if (outerFace?.Surface is Geom.PlaneSurface)
                        {
                            outerFace.CombineConnectedSameSurfaceEdges();
                            while (outerFace.IxviToCombineAdjacentCollinearPlanarEdges(
                                sewValues.tolerance * 10))
                            {
                            }
                        }
                    }
                    augmented.ClearEdgeCache();
                    augmented.RecalcVertices();
                    augmented.AssertOutwardOrientation();

                    // This block runs only in the case of three open edges with nothing restored.
                    // It checks inherited cylinder faces, other than the adapter face, whose
                    // geometry matches some cylinder of the reference shell.
                    if (geometricEndDisproof)
                    {
                        foreach (RalveLin.GeoObject.Face adapterFace in augmented.Faces)
                        {
                            if (adapterFace == null
                                || adapterFace == preservedAdapterProof
                                || !(adapterFace.Surface is Geom.ICylinder))
                            {
                                continue;
                            }
                            bool adapterCylinderMatchesReference = false;
                            foreach (RalveLin.GeoObject.Face referenceFace in referenceShell1.Faces)
                            {
                                if (!(referenceFace?.Surface is Geom.ICylinder))
                                    continue;
                                try
                                {
                                    if (adapterFace.Surface.SameGeometry(
                                        adapterFace.Domain, referenceFace.Surface,
                                        referenceFace.Domain, sewValues.tolerance,
                                        out var adapterSurfaceTransform))
                                    {
                                        adapterCylinderMatchesReference = true;
                                        break;
                                    }
                                }
                                catch
                                {
                                }
                            }
                            if (!adapterCylinderMatchesReference)
                                continue;
                            // Compares the boundary pcurve residual as stored with the residual
                            // after reprojection on a throwaway clone; if reprojection fails, the
                            // latter is infinity. The tolerance is the larger of 100 times the
                            // sewing tolerance and half the radius. Example: radius 4 and
                            // tolerance 2e-4 give 2. A stored residual of 3 with a reprojected
                            // residual of 0.2 (below 0.3) counts as a mismatch.
                            double preservedResidual = IxviToBoundaryPcurveResidual(adapterFace);
                            double reprojectedResidual = double.PositiveInfinity;
                            RalveLin.GeoObject.Face reprojectedCandidate = adapterFace.Clone() as RalveLin.GeoObject.Face;
                            if (reprojectedCandidate != null
                                && IxviToReprojectBoundaryPCurves(reprojectedCandidate, sewValues.tolerance))
                            {
                                reprojectedResidual = IxviToBoundaryPcurveResidual(reprojectedCandidate);
                            }
                            double residualRadius = Math.Abs(((Geom.ICylinder)adapterFace.Surface).Radius);
                            double residualTolerance = Math.Max(sewValues.tolerance * 100.0,
                                residualRadius * 0.5);
                            bool reprojectedResidualIsGeneratedMismatch =
                                double.IsFinite(preservedResidual)
                                && double.IsFinite(reprojectedResidual)
                                && preservedResidual > residualTolerance
                                && reprojectedResidual < preservedResidual * 0.1;

                            // Uses the same tangent-normal vote as for restored faces, over every
                            // edge of the adapter face against the face on its other side.
                            int alignedTangentProofs = 0, opposedTangentProofs = 0;
                            foreach (Edge adapterEdge in adapterFace.AllEdges)
                            {
                                RalveLin.GeoObject.Face adjacentFace = adapterEdge?.OtherFace(adapterFace);
                                if (adapterEdge?.Curve3D == null || adjacentFace?.Surface == null)
                                    continue;
                                try
                                {
                                    GeoPoint normalProofPoint = adapterEdge.Curve3D.PointAt(0.5);
                                    GeoVector cylinderNormal = adapterFace.Surface
                                        .GetNormal(adapterFace.Surface.PositionOf(normalProofPoint)).Normalized;
                                    GeoVector adjacentNormal = adjacentFace.Surface
                                        .GetNormal(adjacentFace.Surface.PositionOf(normalProofPoint)).Normalized;
                                    double normalDot = cylinderNormal * adjacentNormal;
                                    if (normalDot >= 0.98)
                                        alignedTangentProofs++;
                                    else if (normalDot <= -0.98)
                                        opposedTangentProofs++;
                                }
                                catch
                                {
                                }
                            }
                            IxviToTraceBRepRepair("direct inherited cylinder tangent proof aligned="
                                + alignedTangentProofs + " opposed=" + opposedTangentProofs
                                + " residual=" + preservedResidual.ToString("G17")
                                + " reprojectedResidual=" + reprojectedResidual.ToString("G17"));
                            // A residual mismatch takes priority: the real face's pcurves are
                            // reprojected and nothing is reversed. Otherwise, two or more opposed
                            // votes with no aligned vote reverse the surface normal, and the
                            // pcurves are normalized again. Any failure rejects the whole repair,
                            // and a success flags the shell's UserData.
                            bool trustedTangentProof = opposedTangentProofs >= 2 && alignedTangentProofs == 0;
                            if (trustedTangentProof || reprojectedResidualIsGeneratedMismatch)
                            {
                                if (reprojectedResidualIsGeneratedMismatch)
                                {
                                    if (!IxviToReprojectBoundaryPCurves(adapterFace, sewValues.tolerance))
                                    {
                                        IxviToTraceBRepRepair("direct inherited cylinder pcurve reprojection rejected");
                                        return false;
                                    }
                                }
                                else
                                {
                                    if (!adapterFace.IxviToReverseSurfaceNormalKeepingValidatedTopology(
                                        out string reverseStatus))
                                    {
                                        IxviToTraceBRepRepair(
                                            "direct inherited cylinder surface-normal correction rejected: "
                                            + reverseStatus);
                                        return false;
                                    }
                                    if (!adapterFace.IxviToNormalizePeriodicBoundaryPCurves(
                                            sewValues.tolerance, out string reversedBoundaryFailure))
                                    {
                                        IxviToTraceBRepRepair(
                                            "direct inherited reversed cylinder periodic boundary rejected: "
                                            + reversedBoundaryFailure);
                                        return false;
                                    }
                                }
                                augmented.UserData.Add("IxviTo.BRep.ExactSegmentedSheetMetalFillet.Oriented", true);
                                IxviToTraceBRepRepair(reprojectedResidualIsGeneratedMismatch
                                    ? "reprojected direct inherited concave cylinder from validated branch-fit proof"
                                    : "reversed direct inherited concave cylinder from validated tangent-normal proof");
                            }
                        }
                        augmented.ClearEdgeCache();
                        augmented.RecalcVertices();
                    }
                }
                // Deferred reversals: for each restored face that asked for reversal, the first
                // cylinder face of the sewn shell with the same geometry within tolerance is
                // reversed and its periodic pcurves normalized. A face with no such match is
                // skipped, and a failed reversal or normalization rejects the whole repair.
                foreach (RalveLin.GeoObject.Face repairedFace in reorientedFaces)
                {
                    RalveLin.GeoObject.Face oppositeFace = null;
                    foreach (RalveLin.GeoObject.Face candidateFace in augmented.Faces)
                    {
                        if (!(candidateFace?.Surface is Geom.ICylinder))
                            continue;
                        try
                        {
                            if (candidateFace.Surface.SameGeometry(candidateFace.Domain,
                                repairedFace.Surface, repairedFace.Domain, sewValues.tolerance, out var surfaceTransform))
                            {
                                oppositeFace = candidateFace;
                                break;
                            }
                        }
                        catch
                        {
                        }
                    }
                    if (oppositeFace == null)
                        continue;
                    if (!oppositeFace.IxviToReverseSurfaceNormalKeepingValidatedTopology(
                        out string reverseStatus))
                    {
                        IxviToTraceBRepRepair("sewn omitted cylinder surface-normal correction rejected: "
                            + reverseStatus);
                        return false;
                    }
                    if (!oppositeFace.IxviToNormalizePeriodicBoundaryPCurves(
                            sewValues.tolerance, out string reversedBoundaryFailure))
                    {
                        IxviToTraceBRepRepair("reversed sewn omitted cylinder periodic boundary rejected: "
                            + reversedBoundaryFailure);
                        return false;
                    }
                    augmented.UserData.Add("IxviTo.BRep.ExactSegmentedSheetMetalFillet.Oriented", true);
                    IxviToTraceBRepRepair("reversed sewn omitted concave cylinder from validated tangent-normal proof");
                }

                // The caches are refreshed once if any deferred face was recorded.
                if (reorientedFaces.Count > 0)
                {
                    augmented.ClearEdgeCache();
                    augmented.RecalcVertices();
                }
                // The edges still open are only traced. Whether they are acceptable is decided
                // next.
                if (augmented.OpenEdges.Length != 0)
                {
                    Edge[] stillOpen = augmented.OpenEdges;
                    for (int stillOpenIndex = 0; stillOpenIndex < stillOpen.Length; stillOpenIndex++)
                    {
                        Edge oe = stillOpen[stillOpenIndex];
                        IxviToTraceBRepRepair("restored cylinder remaining open[" + stillOpenIndex.ToString() + "] curve=" + (oe?.Curve3D == null ? "null" : oe.Curve3D.GetType().Name) + " p0=" + (oe?.Vertex1 == null ? "null" : oe.Vertex1.Position.ToString()) + " p1=" + (oe?.Vertex2 == null ? "null" : oe.Vertex2.Position.ToString()) + " mid=" + (oe?.Curve3D == null ? "null" : oe.Curve3D.PointAt(0.5).ToString()) + " face=" + (oe?.PrimaryFace?.Surface == null ? "null" : oe.PrimaryFace.Surface.GetType().Name));
                    }
                }
                // The result must have strictly fewer open edges than before. Example: 4 before
                // and 2 after goes on, while 3 before and 3 after returns false.
                if (augmented.OpenEdges.Length >= openEdges.Length)
                    return false;
                // A closed result must pass the consistency check and then strict validation, with
                // a tolerance of at least Precision.eps * 100, before it is flagged Validated. A
                // result that is still open but has fewer open edges is returned without this
                // check.
                if (augmented.OpenEdges.Length == 0)
                {
                    double validationTolerance = Math.Max(sewValues.tolerance, Precision.eps * 100.0);
                    string shellFailure = null;
                    bool facesAndOpenPlanarAdaptersValid = augmented.CheckConsistency()
                        && Geom.BRepDiagnostics.ValidateShellStrict(augmented, validationTolerance, out shellFailure);
                    if (!facesAndOpenPlanarAdaptersValid)
                    {
                        IxviToTraceBRepRepair("exact segmented endpoint strict validation rejected: " + shellFailure);
                        return false;
                    }
                    augmented.UserData.Add("IxviTo.BRep.ExactSegmentedSheetMetalFillet.Validated", true);
                }
                IxviToTraceBRepRepair("restored omitted unchanged cylinder faces=" + repairedFaces.Count.ToString()
                    + " openBefore=" + openEdges.Length.ToString()
                    + " openAfter=" + augmented.OpenEdges.Length.ToString());
                // Success hands out the sewn and possibly rerouted shell instead of the input.
                repaired = augmented;
                return true;
            }
            catch (Exception ex)
            {
                // Any exception along the long path is traced with its type and message. The input
                // shell is restored and false is returned.
                IxviToTraceBRepRepair("restore omitted unchanged cylinder failed " + ex.GetType().Name + ": " + ex.Message);
                repaired = openResult;
                return false;
            }
        }
    }
}
