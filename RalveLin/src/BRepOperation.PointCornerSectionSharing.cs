/*
 * Makes neighbouring faces of a fillet corner bound the same Edge object instead of two coincident
 * copies. Each sharing method locates the matching edge on each face, either by sampling a curve
 * or by comparing endpoints. It decides relative direction by comparing vertex distances in the
 * straight and crossed pairings, then calls ReplaceEdgeKnownDirection so one face takes the
 * other's edge. The methods then update rail markings, the stripe data's section edge and pcurve
 * slots, and the tangentialIntersectionEdges map. gcr only records a point in
 * rollingSetbackPoints. The bool methods return false with a reason string, and some changes made
 * before a failing step remain in place.
 */
using System;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class FilletStripesState
        {
            /// <summary>
            /// Two strategies, chosen by b.rebuildLensRailsByArcLength. When that flag is false,
            /// the stripe face drops its own section edge and takes the lens edge already on
            /// b.pointCornerFace. When it is true, stripeEdge survives with the synchronized curve
            /// and pcurve, the point-corner face takes it, and the old lens edge is deleted.
            /// Returns true only after the share is committed.
            /// </summary>
            internal bool gcn(RalveLin.GeoObject.ICurve synchronizedSectionCurve, Edge stripeEdge, bool stripeSameAsSection, RalveLin.Curve2D.ICurve2D synchronizedStripePCurve, RalveLin.GeoObject.Face stripeFace, IxviToFilletStripeData stripeData, out string shareReason, ref CommonCornerScope a, ref PointCornerScope b)
            {
                // Each true return leaves shareReason null, so callers can read a non-null value
                // as a failure cause.
                shareReason = null;
                if (!b.rebuildLensRailsByArcLength)
                {
                    bool stripeSameAsLens;
                    double sectionDeviation;
                    // Finds the edge of the point-corner face that lies along the synchronized
                    // section curve and reports how far it deviates from that curve.
                    Edge lensSectionEdge = IxviToFindEdgeOnCurve(
                        b.pointCornerFace,
                        synchronizedSectionCurve,
                        out stripeSameAsLens,
                        out sectionDeviation);
                    // Starts from the caller's edge and orientation flag; both are replaced below
                    // with measured values.
                    Edge actualSectionEdge = stripeEdge;
                    bool actualSameAsSection = stripeSameAsSection;
                    double actualSectionDeviation = double.MaxValue;
                    // When the stripe edge has a 3D curve, it is measured directly instead of
                    // searched for. The `|` distances are taken at nine parameters from 0 to 1 in
                    // steps of 0.125, once in the same direction and once reversed.
                    if (actualSectionEdge?.Curve3D != null)
                    {
                        double startDeviation = 0.0;
                        double endDeviation = 0.0;
                        foreach (double parameter in new[]
                                 {
                                     0.0,
                                     0.125,
                                     0.25,
                                     0.375,
                                     0.5,
                                     0.625,
                                     0.75,
                                     0.875,
                                     1.0
                                 })
                        {
                            // Both sweeps compare against the same section point. The start sweep
                            // reads the edge at the same parameter, and the end sweep reads it at
                            // 1 - parameter.
                            GeoPoint sectionPoint = synchronizedSectionCurve.PointAt(parameter);
                            startDeviation = Math.Max(
                                startDeviation,
                                actualSectionEdge.Curve3D.PointAt(parameter) | sectionPoint);
                            endDeviation = Math.Max(
                                endDeviation,
                                actualSectionEdge.Curve3D.PointAt(1.0 - parameter) | sectionPoint);
                        }
                        // The better sweep gives the deviation and the direction. If the edge runs
                        // against the section, its far end sits near the section start, so
                        // endDeviation is smaller and actualSameAsSection becomes false. Ties
                        // count as same direction.
                        actualSectionDeviation = Math.Min(startDeviation, endDeviation);
                        actualSameAsSection = startDeviation <= endDeviation;
                    }
                    else
                    {
                        // When there is no stripe edge curve to measure, the stripe face is
                        // searched for an edge along the section curve, the same way the lens edge
                        // was found.
                        actualSectionEdge = IxviToFindEdgeOnCurve(
                            stripeFace,
                            synchronizedSectionCurve,
                            out actualSameAsSection,
                            out actualSectionDeviation);
                    }
                    // The tolerance is the largest of 20 × cornerTolerance, 1000 × Precision.eps
                    // and 1e-6 × |radius|. With cornerTolerance 1e-5 and radius 500, these give
                    // 2e-4 and 5e-4, so the tolerance is 5e-4 unless the eps term is larger.
                    double lensSectionTolerance = Math.Max(
                        a.cornerTolerance * 20.0,
                        Math.Max(Precision.eps * 1000.0, Math.Abs(radius) * 1.0e-6));
                    // Both edges must exist and lie within tolerance of the section curve. The
                    // reason string carries both residuals in G17 so the exact values can be
                    // compared.
                    if (lensSectionEdge == null ||
                        actualSectionEdge == null ||
                        sectionDeviation > lensSectionTolerance ||
                        actualSectionDeviation > lensSectionTolerance)
                    {
                        shareReason = "lens section boundary not found residual=" +
                                      sectionDeviation.ToString("G17") + "/" +
                                      actualSectionDeviation.ToString("G17");
                        return false;
                    }
                    // Both edges need a 2D curve on their own face before the replacement is
                    // attempted.
                    if (actualSectionEdge.Curve2D(stripeFace) == null ||
                        lensSectionEdge.Curve2D(b.pointCornerFace) == null)
                    {
                        shareReason = "lens section pcurve missing";
                        return false;
                    }
                    // Relative direction comes from endpoints. Forward means pairing Vertex1 with
                    // Vertex1 and Vertex2 with Vertex2 gives a worst distance no larger than the
                    // crossed pairing, so a tie is treated as forward.
                    double actualToLensError = Math.Max(
                        lensSectionEdge.Vertex1.Position | actualSectionEdge.Vertex1.Position,
                        lensSectionEdge.Vertex2.Position | actualSectionEdge.Vertex2.Position);
                    double actualToLensReverseError = Math.Max(
                        lensSectionEdge.Vertex1.Position | actualSectionEdge.Vertex2.Position,
                        lensSectionEdge.Vertex2.Position | actualSectionEdge.Vertex1.Position);
                    bool actualToLensForward = actualToLensError <= actualToLensReverseError;
                    // The stripe face swaps its own section edge for the lens edge, so after
                    // success the lens edge bounds both the stripe face and the point-corner face.
                    if (!stripeFace.ReplaceEdgeKnownDirection(
                            actualSectionEdge,
                            lensSectionEdge,
                            actualToLensForward,
                            true,
                            lensSectionTolerance,
                            false,
                            null,
                            true))
                    {
                        shareReason = "existing lens section edge sharing failed";
                        return false;
                    }

                    // The lens curve is now a committed shared boundary, so its calculation-rail
                    // and construction-only-rail markings are removed.
                    IxviToUnmarkCalculationRail(lensSectionEdge.Curve3D);
                    IxviToUnmarkConstructionOnlyRail(lensSectionEdge.Curve3D);
                    // Either section slot may still hold the replaced stripe edge. Each slot is
                    // redirected independently to the lens edge, and its pcurve is re-read from
                    // that edge on the stripe face.
                    if (stripeData != null)
                    {
                        if (Object.ReferenceEquals(stripeData.SectionEdge1, actualSectionEdge))
                        {
                            stripeData.SectionEdge1 = lensSectionEdge;
                            stripeData.SectionPCurve1 = lensSectionEdge.Curve2D(stripeFace);
                        }
                        if (Object.ReferenceEquals(stripeData.SectionEdge2, actualSectionEdge))
                        {
                            stripeData.SectionEdge2 = lensSectionEdge;
                            stripeData.SectionPCurve2 = lensSectionEdge.Curve2D(stripeFace);
                        }
                    }
                    IxviToTrace(
                        "mixed curved lens section shared residual=" +
                        sectionDeviation.ToString("G17") + "/" +
                        actualSectionDeviation.ToString("G17"));
                    return true;
                }

                // Arc-length branch: here the lens edge on the point-corner face is the one that
                // gets replaced, and stripeEdge is kept.
                Edge sectionEdge = IxviToFindEdgeOnCurve(
                    b.pointCornerFace,
                    synchronizedSectionCurve,
                    out bool sameAsSection,
                    out double sectionError);
                double tolerance = Math.Max(
                    a.cornerTolerance * 20.0,
                    Math.Max(Precision.eps * 1000.0, Math.Abs(radius) * 1.0e-6));
                // This branch does not search the stripe face. It relies on the caller's
                // stripeEdge and synchronized pcurve, so both must be supplied.
                if (sectionEdge == null || stripeEdge == null || synchronizedStripePCurve == null || sectionError > tolerance)
                {
                    shareReason = "lens section boundary not found residual=" +
                                  sectionError.ToString("G17");
                    return false;
                }
                // Both existing pcurves are required; the optional trace below also reads them.
                if (stripeEdge.Curve2D(stripeFace) == null ||
                    sectionEdge.Curve2D(b.pointCornerFace) == null)
                {
                    shareReason = "lens section pcurve missing";
                    return false;
                }

                // The Reverse calls and edge assignments below act on these Clone results. A null
                // from either clone stops the share before any edge is changed.
                RalveLin.GeoObject.ICurve sharedCurve = synchronizedSectionCurve.Clone();
                RalveLin.Curve2D.ICurve2D sharedPCurve = synchronizedStripePCurve.Clone();
                if (sharedCurve == null || sharedPCurve == null)
                {
                    shareReason = "synchronized lens section clone failed";
                    return false;
                }

                // Orientation diagnostics are written only when this environment variable is
                // exactly "1"; otherwise the branch has no effect.
                if (Environment.GetEnvironmentVariable(
                        "IXVITO_TRACE_POINT_CORNER_LENS") == "1")
                {
                    RalveLin.Curve2D.ICurve2D oldPCurve =
                        stripeEdge.Curve2D(stripeFace);
                    RalveLin.Curve2D.ICurve2D lensPCurve =
                        sectionEdge.Curve2D(b.pointCornerFace);
                    IxviToTrace(
                        "lens share orientation stripeSame=" +
                        stripeSameAsSection +
                        " lensSame=" + sameAsSection +
                        " sameOnLens=" + (stripeSameAsSection == sameAsSection) +
                        " oldStripe=" + oldPCurve.StartPoint +
                        " -> " + oldPCurve.EndPoint +
                        " replacement=" + sharedPCurve.StartPoint +
                        " -> " + sharedPCurve.EndPoint +
                        " lens=" + lensPCurve.StartPoint +
                        " -> " + lensPCurve.EndPoint);
                }
                // True when the stripe edge and the lens edge have the same direction flag
                // relative to the section curve. The value becomes the direction argument of the
                // point-corner replacement below.
                bool sharesInOppositeOrientations = stripeSameAsSection == sameAsSection;
                // The lens edge's pcurve on the point-corner face is cloned so the point-corner
                // face keeps its own parameter-space boundary after it switches to stripeEdge.
                RalveLin.Curve2D.ICurve2D sharedBoundaryPCurve =
                    sectionEdge.Curve2D(b.pointCornerFace)?.Clone();
                if (sharedBoundaryPCurve == null)
                {
                    shareReason = "synchronized lens corner pcurve missing";
                    return false;
                }

                // The synchronized curves follow the section's direction. When stripeEdge runs
                // against the section, the 3D curve and the stripe pcurve are both reversed so
                // they match stripeEdge.
                if (!stripeSameAsSection)
                {
                    sharedCurve.Reverse();
                    sharedPCurve.Reverse();
                }
                // The point-corner pcurve is reversed when the two direction flags differ. For
                // example, stripeSame true with lensSame false gives sharesInOppositeOrientations
                // false, so it is flipped.
                if (!sharesInOppositeOrientations)
                    sharedBoundaryPCurve.Reverse();

                // The new 3D curve is installed first. The stripe face's orientation is then read
                // and reused when the stripe pcurve is set on whichever side, primary or
                // secondary, the stripe face occupies.
                stripeEdge.Curve3D = sharedCurve;
                bool stripeFaceOrientation = stripeEdge.Forward(stripeFace);
                if (Object.ReferenceEquals(stripeEdge.PrimaryFace, stripeFace))
                    stripeEdge.SetPrimary(stripeFace, sharedPCurve, stripeFaceOrientation);
                else if (Object.ReferenceEquals(stripeEdge.SecondaryFace, stripeFace))
                    stripeEdge.SetSecondary(stripeFace, sharedPCurve, stripeFaceOrientation);
                else
                {
                    shareReason = "synchronized stripe edge lost its owner face";
                    return false;
                }

                // The point-corner face drops the lens edge and adopts stripeEdge, using the
                // prepared boundary pcurve, so stripeEdge becomes the single shared section edge.
                if (!b.pointCornerFace.ReplaceEdgeKnownDirection(
                        sectionEdge,
                        stripeEdge,
                        sharesInOppositeOrientations,
                        true,
                        tolerance,
                        true,
                        sharedBoundaryPCurve,
                        true))
                {
                    shareReason = "existing lens section edge sharing failed";
                    return false;
                }

                // The displaced lens edge is deleted. The check then confirms it is no longer
                // present, passing both faces and a label for this step; if it is still there, the
                // share is reported as failed.
                IxviToDeleteCalculationEdge(sectionEdge);
                if (!IxviToAssertCalculationEdgeDeleted(
                        sectionEdge,
                        stripeEdge,
                        new[] { b.pointCornerFace, stripeFace },
                        "mixed-curved-lens-section-committed"))
                {
                    shareReason = "synchronized lens calculation edge survived deletion";
                    return false;
                }
                IxviToUnmarkCalculationRail(stripeEdge.Curve3D);
                IxviToUnmarkConstructionOnlyRail(stripeEdge.Curve3D);
                // The slots already point at stripeEdge when they match. They are reassigned so
                // their pcurves pick up the new 2D curve installed by SetPrimary or SetSecondary.
                if (stripeData != null)
                {
                    if (Object.ReferenceEquals(stripeData.SectionEdge1, stripeEdge))
                    {
                        stripeData.SectionEdge1 = stripeEdge;
                        stripeData.SectionPCurve1 = stripeEdge.Curve2D(stripeFace);
                    }
                    if (Object.ReferenceEquals(stripeData.SectionEdge2, stripeEdge))
                    {
                        stripeData.SectionEdge2 = stripeEdge;
                        stripeData.SectionPCurve2 = stripeEdge.Curve2D(stripeFace);
                    }
                }
                IxviToTrace(
                    "mixed curved lens section shared residual=" +
                    sectionError.ToString("G17"));
                return true;

            }
            /// <summary>
            /// Shares one boundary of a patch face with b.curvedWallSupport. It finds the patch
            /// edge between the two points and obtains a shared edge from
            /// IxviToReplaceEdgeLikePointCorner. It then substitutes that edge into the patch face
            /// and records the (support, patch) pair for it. On any failure, sharedBoundary is
            /// returned as null.
            /// </summary>
            internal bool gco(RalveLin.GeoObject.Face patchFace, RalveLin.GeoObject.ICurve authoritativeBoundary, GeoPoint startPoint, GeoPoint endPoint, out Edge sharedBoundary, out string shareReason, ref CommonCornerScope a, ref CurvedWallScope b)
            {
                sharedBoundary = null;
                shareReason = null;
                if (patchFace == null || authoritativeBoundary == null)
                {
                    shareReason = "physical support boundary input missing";
                    return false;
                }
                Edge requestedBoundary = IxviToFindPatchBoundaryEdge(
                    patchFace,
                    startPoint,
                    endPoint,
                    ref a);
                if (requestedBoundary == null)
                {
                    shareReason = "physical patch boundary not found";
                    return false;
                }
                // This flag is set from IxviToIsConstructionOnlyRail. When it is true, the
                // authoritative curve is not offered to the helper as a replacement, and it is
                // deleted after a successful share.
                bool authoritativeIsCalculationRail =
                    IxviToIsConstructionOnlyRail(authoritativeBoundary);
                // The patch edge itself must already be a real boundary; a construction-only rail
                // here ends the share.
                if (IxviToIsConstructionOnlyRail(requestedBoundary.Curve3D))
                {
                    shareReason = "trimmed patch boundary is still a calculation rail";
                    return false;
                }
                RalveLin.GeoObject.ICurve replacementCurve = authoritativeIsCalculationRail
                    ? null
                    : authoritativeBoundary;
                if (!IxviToReplaceEdgeLikePointCorner(
                        requestedBoundary,
                        patchFace,
                        b.curvedWallSupport,
                        null,
                        a.cornerTolerance,
                        out sharedBoundary,
                        out shareReason,
                        true,
                        replacementCurve))
                {
                    return false;
                }
                // The share is rejected if the resulting edge carries the authoritative curve
                // object itself, or a curve still marked construction-only.
                if (Object.ReferenceEquals(sharedBoundary.Curve3D, authoritativeBoundary) ||
                    IxviToIsConstructionOnlyRail(sharedBoundary.Curve3D))
                {
                    shareReason = "construction rail reached official support boundary";
                    sharedBoundary = null;
                    return false;
                }
                // Direction comes from summed endpoint distances. If requested runs P→Q and
                // sharedBoundary runs Q→P, direct is about 2·|PQ| and swapped is about 0, so the
                // replacement is made reversed.
                double direct =
                    (requestedBoundary.Vertex1.Position | sharedBoundary.Vertex1.Position) +
                    (requestedBoundary.Vertex2.Position | sharedBoundary.Vertex2.Position);
                double swapped =
                    (requestedBoundary.Vertex1.Position | sharedBoundary.Vertex2.Position) +
                    (requestedBoundary.Vertex2.Position | sharedBoundary.Vertex1.Position);
                // The patch face uses a looser tolerance than the helper call: 20 ×
                // cornerTolerance.
                if (!patchFace.ReplaceEdgeKnownDirection(
                        requestedBoundary,
                        sharedBoundary,
                        direct <= swapped,
                        true,
                        a.cornerTolerance * 20.0,
                        true,
                        null,
                        true))
                {
                    shareReason = "physical support boundary replacement failed";
                    sharedBoundary = null;
                    return false;
                }
                // The shared edge is recorded with the support face first and the patch face
                // second.
                tangentialIntersectionEdges[sharedBoundary] =
                    new Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(
                        b.curvedWallSupport,
                        patchFace);
                // The curve is labelled as a mixed shared physical boundary and cleared of both
                // rail markings, because it is now a final edge.
                IxviToSetRailOrigin(
                    sharedBoundary.Curve3D,
                    "mixed-shared-physical");
                IxviToUnmarkConstructionOnlyRail(sharedBoundary.Curve3D);
                IxviToUnmarkCalculationRail(sharedBoundary.Curve3D);
                RalveLin.GeoObject.IGeoObject sharedBoundaryObject =
                    sharedBoundary.Curve3D as RalveLin.GeoObject.IGeoObject;
                // The physical-junction flag is stored only when the curve is an IGeoObject and so
                // has UserData.
                if (sharedBoundaryObject != null)
                {
                    sharedBoundaryObject.UserData[
                        IxviToPhysicalCurvedJunctionRailKey] = true;
                }
                // The construction-only authoritative curve is deleted only at this point, after
                // the patch face has committed the shared edge.
                if (authoritativeIsCalculationRail)
                    IxviToDeleteReplacedCalculationCurve(
                        authoritativeBoundary,
                        "mixed-physical-support-boundary-committed");
                return true;
            }
            /// <summary>
            /// Collapsed-wall case. The section edge on c.collapsedWallFace and the best-matching
            /// section edge on the stripe face are both replaced by one edge built by
            /// IxviToReplaceEdgeLikePointCorner. The stripe data slots that held the old stripe
            /// edge are then redirected to it.
            /// </summary>
            internal bool gcp(RalveLin.GeoObject.Face stripeFace, IxviToFilletStripeData stripeData, RalveLin.GeoObject.ICurve sectionCurve, GeoPoint startPoint, GeoPoint endPoint, out Edge sharedSectionEdge, out string shareReason, ref CommonCornerScope a, ref CollapsedWallToleranceScope b, ref CollapsedWallScope c)
            {
                sharedSectionEdge = null;
                shareReason = null;
                if (stripeFace == null || stripeData == null || sectionCurve == null)
                {
                    shareReason = "rebuilt stripe data missing";
                    return false;
                }
                Edge requestedSectionEdge = IxviToFindCollapsedWallSectionEdge(
                    startPoint,
                    endPoint,
                    sectionCurve,
                    ref a,
                    ref c);
                // The MaxValue starts mean the first candidate within the endpoint tolerance
                // always becomes the current best.
                Edge actualSectionEdge = null;
                double actualSectionError = double.MaxValue;
                double actualSectionCurveError = double.MaxValue;
                foreach (Edge candidate in stripeFace.AllEdges)
                {
                    // Edges without a 3D curve or without both vertices cannot be measured and are
                    // skipped.
                    if (candidate?.Curve3D == null ||
                        candidate.Vertex1 == null ||
                        candidate.Vertex2 == null)
                    {
                        continue;
                    }
                    // The endpoint error is the worst endpoint distance, taken in the better of
                    // the two pairings. If Vertex1 is 0.001 from endPoint and Vertex2 is 0.002
                    // from startPoint, reverse is 0.002, so a far-off direct pairing still yields
                    // error 0.002 with candidateReversed true.
                    double direct =
                        Math.Max(
                            candidate.Vertex1.Position | startPoint,
                            candidate.Vertex2.Position | endPoint);
                    double reverse =
                        Math.Max(
                            candidate.Vertex1.Position | endPoint,
                            candidate.Vertex2.Position | startPoint);
                    double endpointError = Math.Min(direct, reverse);
                    if (endpointError > b.collapsedWallTolerance) continue;
                    bool candidateReversed = reverse < direct;
                    double curveError = 0.0;
                    foreach (double parameter in new[]
                             {
                                 0.0,
                                 0.125,
                                 0.25,
                                 0.375,
                                 0.5,
                                 0.625,
                                 0.75,
                                 0.875,
                                 1.0
                             })
                    {
                        // Reversed candidates are sampled backwards, so each sample compares the
                        // same physical location on the candidate and on sectionCurve.
                        double candidateParameter = candidateReversed
                            ? 1.0 - parameter
                            : parameter;
                        curveError = Math.Max(
                            curveError,
                            candidate.Curve3D.PointAt(candidateParameter) |
                            sectionCurve.PointAt(parameter));
                    }
                    // The lowest worst-case curve deviation wins, and endpoint error breaks exact
                    // ties. Because both comparisons are strict, the earlier edge in AllEdges is
                    // kept when both values are equal.
                    if (curveError < actualSectionCurveError ||
                        (curveError == actualSectionCurveError &&
                         endpointError < actualSectionError))
                    {
                        actualSectionError = endpointError;
                        actualSectionCurveError = curveError;
                        actualSectionEdge = candidate;
                    }
                }
                // When no candidate qualified, the reported error is double.MaxValue.
                if (requestedSectionEdge == null ||
                    actualSectionEdge == null ||
                    actualSectionError > b.collapsedWallTolerance)
                {
                    shareReason = "section boundary not found error=" +
                                  actualSectionError.ToString("G17");
                    return false;
                }
                // The stripe edge's existing pcurve is cloned and handed to the helper as the
                // stripe face's 2D boundary for the new edge.
                RalveLin.Curve2D.ICurve2D sectionPCurve =
                    actualSectionEdge.Curve2D(stripeFace)?.Clone();
                if (sectionPCurve == null)
                {
                    shareReason = "stripe section pcurve missing";
                    return false;
                }
                IxviToTrace(
                    "mixed curved collapsed-wall selected section curve residual=" +
                    actualSectionCurveError.ToString("G17"));
                // The helper builds sharedEdge from the collapsed-wall edge, with sectionCurve as
                // its 3D curve. On failure, the helper's own reason is passed out unchanged.
                if (!IxviToReplaceEdgeLikePointCorner(
                        requestedSectionEdge,
                        c.collapsedWallFace,
                        stripeFace,
                        sectionPCurve,
                        a.cornerTolerance,
                        out Edge sharedEdge,
                        out shareReason,
                        true,
                        sectionCurve))
                {
                    return false;
                }
                // Each face is replaced with its own direction test, compared against the edge
                // that face is losing, because the two old edges need not run the same way.
                double terminalDirect =
                    (requestedSectionEdge.Vertex1.Position | sharedEdge.Vertex1.Position) +
                    (requestedSectionEdge.Vertex2.Position | sharedEdge.Vertex2.Position);
                double terminalSwapped =
                    (requestedSectionEdge.Vertex1.Position | sharedEdge.Vertex2.Position) +
                    (requestedSectionEdge.Vertex2.Position | sharedEdge.Vertex1.Position);
                if (!c.collapsedWallFace.ReplaceEdgeKnownDirection(
                        requestedSectionEdge,
                        sharedEdge,
                        terminalDirect <= terminalSwapped,
                        true,
                        b.collapsedWallTolerance,
                        true,
                        null,
                        true))
                {
                    shareReason = "terminal section replacement failed";
                    return false;
                }
                double stripeDirect =
                    (actualSectionEdge.Vertex1.Position | sharedEdge.Vertex1.Position) +
                    (actualSectionEdge.Vertex2.Position | sharedEdge.Vertex2.Position);
                double stripeSwapped =
                    (actualSectionEdge.Vertex1.Position | sharedEdge.Vertex2.Position) +
                    (actualSectionEdge.Vertex2.Position | sharedEdge.Vertex1.Position);
                if (!stripeFace.ReplaceEdgeKnownDirection(
                        actualSectionEdge,
                        sharedEdge,
                        stripeDirect <= stripeSwapped,
                        true,
                        b.collapsedWallTolerance,
                        true,
                        null,
                        true))
                {
                    shareReason = "stripe section replacement failed";
                    return false;
                }
                // stripeData was checked non-null at entry, so the slots are updated without a
                // further check. Each matching slot takes sharedEdge and its pcurve on the stripe
                // face.
                if (Object.ReferenceEquals(stripeData.SectionEdge1, actualSectionEdge))
                {
                    stripeData.SectionEdge1 = sharedEdge;
                    stripeData.SectionPCurve1 = sharedEdge.Curve2D(stripeFace);
                }
                if (Object.ReferenceEquals(stripeData.SectionEdge2, actualSectionEdge))
                {
                    stripeData.SectionEdge2 = sharedEdge;
                    stripeData.SectionPCurve2 = sharedEdge.Curve2D(stripeFace);
                }
                // The trace records whether both faces now list the same edge instance, with hash
                // codes for the new and old stripe edges.
                IxviToTrace(
                    "mixed curved collapsed-wall shared section exact=" +
                    sharedEdge.GetHashCode() +
                    " terminalHas=" + Enumerable.Contains(
                        c.collapsedWallFace.AllEdges,
                        sharedEdge) +
                    " stripeHas=" + Enumerable.Contains(
                        stripeFace.AllEdges,
                        sharedEdge) +
                    " oldStripe=" + actualSectionEdge.GetHashCode());
                // The out edge is set only on full success; every earlier return leaves it null.
                sharedSectionEdge = sharedEdge;
                return true;
            }
            /// <summary>
            /// Shares the setback face's boundary between wallStart and wallEnd with the wall face,
            /// using wallPCurve on the wall. A missing edge or a helper rejection is traced with
            /// origin. A failed replacement in the setback face returns false without a trace.
            /// </summary>
            internal bool gcq(RalveLin.GeoObject.Face wall, GeoPoint wallStart, GeoPoint wallEnd, RalveLin.Curve2D.ICurve2D wallPCurve, string origin, ref CommonCornerScope a, ref SetbackFaceScope b)
            {
                Edge requested = IxviToFindSetbackBoundaryEdge(
                    b.setbackFace,
                    wallStart,
                    wallEnd,
                    ref a);
                string rejection = null;
                // When no edge is found the helper is never called, so rejection stays null and
                // the trace prints "not found".
                if (requested == null ||
                    !IxviToReplaceEdgeLikePointCorner(
                        requested,
                        b.setbackFace,
                        wall,
                        wallPCurve,
                        a.cornerTolerance,
                        out Edge shared,
                        out rejection,
                        false,
                        null))
                {
                    IxviToTrace(
                        "mixed planar setback wall boundary rejected " +
                        origin + ": " + (rejection ?? "not found"));
                    return false;
                }
                // Same summed-endpoint direction test as in gco: forward when the straight pairing
                // is no farther than the crossed one.
                double direct =
                    (requested.Vertex1.Position | shared.Vertex1.Position) +
                    (requested.Vertex2.Position | shared.Vertex2.Position);
                double swapped =
                    (requested.Vertex1.Position | shared.Vertex2.Position) +
                    (requested.Vertex2.Position | shared.Vertex1.Position);
                if (!b.setbackFace.ReplaceEdgeKnownDirection(
                        requested,
                        shared,
                        direct <= swapped,
                        true,
                        a.cornerTolerance * 20.0,
                        true,
                        null,
                        true))
                {
                    return false;
                }
                // After the replacement succeeds, the curve is marked as a physical
                // curved-junction rail under origin. The edge is then recorded with the wall first
                // and the setback face second.
                IxviToMarkPhysicalCurvedJunctionRail(
                    shared.Curve3D,
                    origin);
                tangentialIntersectionEdges[shared] =
                    new Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(
                        wall,
                        b.setbackFace);
                return true;
            }
            /// <summary>
            /// Records, for the wall and the source edge's end away from the joint, the end of the
            /// stripe's tangent rail on that wall that lies farthest from jointPole. Null inputs, a
            /// wall that is neither support, a rail without a curve, or a source edge not touching
            /// a.jointVertex leave rollingSetbackPoints unchanged.
            /// </summary>
            internal void gcr(RalveLin.GeoObject.Face wall, Edge source, IxviToFilletStripeData stripe, GeoPoint jointPole, ref CommonCornerScope a)
            {
                if (wall == null || source == null || stripe == null)
                {
                    return;
                }
                // Support1 is tested first, so if both supports are this wall, the rail on
                // Support1 is used.
                Edge tangentRail =
                    Object.ReferenceEquals(stripe.Support1, wall)
                        ? stripe.TangentRailOnSupport1
                        : Object.ReferenceEquals(stripe.Support2, wall)
                            ? stripe.TangentRailOnSupport2
                            : null;
                if (tangentRail?.Curve3D == null)
                {
                    return;
                }
                // The key vertex is source's other end, found by reference comparison with
                // a.jointVertex.
                Vertex endpoint =
                    Object.ReferenceEquals(source.Vertex1, a.jointVertex)
                        ? source.Vertex2
                        : Object.ReferenceEquals(source.Vertex2, a.jointVertex)
                            ? source.Vertex1
                            : null;
                if (endpoint == null)
                {
                    return;
                }
                GeoPoint start = tangentRail.Curve3D.StartPoint;
                GeoPoint end = tangentRail.Curve3D.EndPoint;
                // Picks the rail end with the larger distance to jointPole, preferring start on a
                // tie. With start 3 and end 7 from the pole, end is stored.
                GeoPoint farPoint =
                    (start | jointPole) >= (end | jointPole)
                        ? start
                        : end;
                rollingSetbackPoints[(wall, endpoint)] = farPoint;
            }
        }
    }
}
