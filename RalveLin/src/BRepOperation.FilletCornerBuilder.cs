/*
 * Builds the face or faces that close a fillet corner where two fillet stripes, running along two
 * source edges, meet at a joint vertex on a shared common face. Both stripe sections are validated
 * first. The stripes may then be rebuilt at a self-overlap point or at their own ends. The gap
 * between the poles then picks the route: a setback path with several mixed-wall, point-corner,
 * miter and shaved variants, or a rolling-ball corner traced along an offset/sphere intersection.
 * Results leave through the out faces and shared builder fields such as the pending stripe pairs,
 * rollingSetbackPoints and tangentialIntersectionEdges, and every success calls
 * commitEdgeFaceMutations before returning.
 */
using RalveLin.Curve2D;
using RalveLin.Shapes;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Diagnostics.Tracing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Xml.XPath;
using System.Drawing;
using RalveLin.GeoObject;
using MathNet.Numerics.Integration;
using MathNet.Numerics.LinearAlgebra.Complex;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class FilletCornerBuilder
        {
            /// <summary>
            /// Returns true when the corner is settled. cornerFace and additionalCornerFace then
            /// hold up to two new faces, or both stay null when the stripes were made to meet
            /// directly. Returns false when any check fails, and no false return leaves a face in
            /// either out parameter. The stripe faces, sections and centres are value parameters
            /// that later branches overwrite after each accepted rebuild, so code below a rebuild
            /// always works on the rebuilt geometry. allowNonCircularSetback lets the mixed-wall
            /// routes run when no wall joint point was found on the topology.
            /// </summary>
            internal bool TryCreateRollingBallCornerTrimFace(RalveLin.GeoObject.Face commonFace,
                Edge firstSourceEdge,
                Edge secondSourceEdge,
                RalveLin.GeoObject.Face firstStripeFace,
                RalveLin.GeoObject.Face secondStripeFace,
                Vertex jointVertex,
                RalveLin.GeoObject.ICurve firstSection,
                RalveLin.GeoObject.ICurve secondSection,
                GeoPoint firstCenter,
                GeoPoint secondCenter,
                out RalveLin.GeoObject.Face cornerFace,
                out RalveLin.GeoObject.Face additionalCornerFace,
                bool allowNonCircularSetback = false)
            {
                // Both out faces start null. Every early return below therefore hands back
                // nothing, and only success branches assign them.
                cornerFace = null;
                additionalCornerFace = null;
                // Only the common face, its surface and the two sections are tested here. The
                // source edges are dereferenced a few lines below without a check, so callers must
                // pass non-null edges. jointVertex is tested for null only once the setback path
                // is chosen.
                if (commonFace?.Surface == null || firstSection == null || secondSection == null)
                {
                    return false;
                }

                // These builder fields carry the original and the rebuilt stripe pairs out of this
                // call. They are cleared first so a rebuild from a previous corner cannot be
                // mistaken for one made here. Later branches test them for null to learn whether a
                // rebuild has already happened in this call, for example the rail-bounding check
                // and the mixed-wall passes.
                pendingFirstOriginalStripe = null;
                pendingSecondOriginalStripe = null;
                pendingFirstRebuiltStripe = null;
                pendingSecondRebuiltStripe = null;
                // Set only when the overlap rebuild finds non-line main rails on both sides with a
                // tangency of at least 0.999. When set, it keeps the exact plane/cylinder route
                // from being chosen on the setback path, so the standard setback handles the
                // corner instead.
                bool allowStandardSetbackForMixedSupport = false;
                // Reset for every corner. This method itself never sets it to true again.
                overlapTruncationCommitted = false;
                // The tolerance scales with |radius| but never drops below 1000·eps. With radius
                // 10 it is 1e-4; for tiny radii the floor keeps later comparisons from going below
                // floating noise. Most thresholds below are multiples (10×, 20×, 40×) of this
                // value.
                double cornerTolerance = Math.Max(Math.Abs(radius) * 1e-5, Precision.eps * 1000.0);

                // Each section is checked with TryCreateCornerSectionCircle, which also returns
                // two endpoints. As used below, the raw point is the end compared with the common
                // surface and the pole is the end placed on the neighbouring wall. The || stops at
                // the first failure, so the second section is not examined when the first fails.
                // The same helper is reused later to validate every rebuilt section.
                if (!TryCreateCornerSectionCircle(firstSection,
                        firstCenter,
                        out GeoPoint firstRaw,
                        out GeoPoint firstPole,
                        cornerTolerance,
                        jointVertex,
                        commonFace) ||
                    !TryCreateCornerSectionCircle(secondSection,
                        secondCenter,
                        out GeoPoint secondRaw,
                        out GeoPoint secondPole,
                        cornerTolerance,
                        jointVertex,
                        commonFace))
                {
                    // A failed check on either original section ends the corner at once. No
                    // overlap search or rebuild is attempted.
                    TraceFilletStructure("rolling corner rejected: section contacts invalid");
                    return false;
                }

                // supportPole and otherPole are aliases of the two poles. They are reassigned
                // together with the poles after each accepted rebuild, so poleGap always measures
                // the current pair. For poles at (0,0,0) and (0,0.003,0) the gap is 0.003, the
                // distance given by the | operator on points.
                GeoPoint supportPole = firstPole;
                GeoPoint otherPole = secondPole;
                double poleGap = supportPole | otherPole;
                // G17 prints all seventeen significant digits, so traced doubles can be compared
                // without rounding loss. The same format is used in every trace of this method.
                TraceFilletStructure("rolling corner pole gap=" + poleGap.ToString("G17"));

                // Each neighbour is the face across the source edge from the common face. If the
                // common face is the primary face the secondary face is taken. In every other case
                // the primary face is used, including when neither side of the edge is the common
                // face.
                RalveLin.GeoObject.Face firstNeighbor = firstSourceEdge.PrimaryFace == commonFace ? firstSourceEdge.SecondaryFace : firstSourceEdge.PrimaryFace;
                RalveLin.GeoObject.Face secondNeighbor = secondSourceEdge.PrimaryFace == commonFace ? secondSourceEdge.SecondaryFace : secondSourceEdge.PrimaryFace;
                // True when one neighbour wall is a PlaneSurface and the other implements
                // ICylinder, in either order. The value is reported in the setback trace. The
                // routing further down makes its own ICylinder and PlaneSurface tests at each
                // branch.
                bool mixedPlanarCylinderWalls = firstNeighbor?.Surface != null &&
                    secondNeighbor?.Surface != null &&
                    ((firstNeighbor.Surface is RalveLin.GeoObject.PlaneSurface &&
                      secondNeighbor.Surface is RalveLin.GeoObject.ICylinder) ||
                     (firstNeighbor.Surface is RalveLin.GeoObject.ICylinder &&
                      secondNeighbor.Surface is RalveLin.GeoObject.PlaneSurface));

                // The overlap and bounding logic needs a recorded stripe for both source edges.
                // When either lookup fails, this whole block is skipped and the corner goes
                // straight to the pole-gap decision with the original sections, centres, raws and
                // poles.
                if (filletStripes.TryGetValue(firstSourceEdge, out IxviToFilletStripeData firstIxvitoRecord) &&
                    filletStripes.TryGetValue(secondSourceEdge, out IxviToFilletStripeData secondIxvitoRecord))
                {
                    // The rail taken is the tangent rail on whichever support of the stripe equals
                    // the common face. If neither support is the common face the result is null.
                    // Then the pcurve lookups, the main rails and the later bounding condition all
                    // fall away for that stripe.
                    Edge firstCommonRail = firstIxvitoRecord.Support1 == commonFace
                        ? firstIxvitoRecord.TangentRailOnSupport1
                        : firstIxvitoRecord.Support2 == commonFace
                            ? firstIxvitoRecord.TangentRailOnSupport2
                            : null;
                    Edge secondCommonRail = secondIxvitoRecord.Support1 == commonFace
                        ? secondIxvitoRecord.TangentRailOnSupport1
                        : secondIxvitoRecord.Support2 == commonFace
                            ? secondIxvitoRecord.TangentRailOnSupport2
                            : null;
                    // Null-conditional access keeps a missing rail from throwing. Both pcurves
                    // must exist before the diagnostic intersection below is attempted.
                    RalveLin.Curve2D.ICurve2D firstCommonCurve = firstCommonRail?.Curve2D(commonFace);
                    RalveLin.Curve2D.ICurve2D secondCommonCurve = secondCommonRail?.Curve2D(commonFace);
                    if (firstCommonCurve != null && secondCommonCurve != null)
                    {
                        // This try block only writes the common-rail intersections to the trace.
                        // Nothing it computes is read later, and an exception from Intersect is
                        // caught and reported rather than aborting the corner.
                        try
                        {
                            RalveLin.Curve2D.GeoPoint2DWithParameter[] commonRailIntersections =
                                firstCommonCurve.Intersect(secondCommonCurve);
                            TraceFilletStructure("rolling corner common rails types=" + firstCommonCurve.GetType().Name + "/" + secondCommonCurve.GetType().Name +
                                " 3d=" + (firstCommonRail?.Curve3D?.GetType().Name ?? "null") + "/" + (secondCommonRail?.Curve3D?.GetType().Name ?? "null") +
                                " stripeSurfaces=" + (firstIxvitoRecord.StripeFace?.Surface?.GetType().Name ?? "null") + "/" + (secondIxvitoRecord.StripeFace?.Surface?.GetType().Name ?? "null") +
                                " first=" + firstCommonCurve.StartPoint.ToString() + "->" + firstCommonCurve.EndPoint.ToString() +
                                " second=" + secondCommonCurve.StartPoint.ToString() + "->" + secondCommonCurve.EndPoint.ToString() +
                                " intersections=" + (commonRailIntersections?.Length.ToString() ?? "null"));
                            if (commonRailIntersections != null)
                            {
                                for (int railIndex = 0; railIndex < commonRailIntersections.Length; ++railIndex)
                                {
                                    RalveLin.Curve2D.GeoPoint2DWithParameter item = commonRailIntersections[railIndex];
                                    TraceFilletStructure("rolling corner common rail intersection[" + railIndex.ToString() + "]=" +
                                        item.p.ToString() + " parameters=" + item.par1.ToString("G17") + "/" + item.par2.ToString("G17"));
                                }
                            }
                        }
                        catch (Exception railIntersectionException)
                        {
                            TraceFilletStructure("rolling corner common rail intersection exception " + railIntersectionException.GetType().Name + ": " + railIntersectionException.Message);
                        }
                    }
                    // IxviToFilletMainRail turns each common rail into a 2D curve on the common
                    // face. These curves feed the overlap search. Their type, Line2D or not, later
                    // decides the shallow-curved test in this branch and whether the rail-bounding
                    // branch applies.
                    RalveLin.Curve2D.ICurve2D firstMainRail = IxviToFilletMainRail(firstCommonRail, commonFace);
                    RalveLin.Curve2D.ICurve2D secondMainRail = IxviToFilletMainRail(secondCommonRail, commonFace);
                    // The overlap search widens to 4·|r| for the mixed convex/concave planar
                    // perimeter case and to 1.25·|r| otherwise, but is never narrower than 100
                    // corner tolerances.
                    double overlapSearchTolerance = Math.Max(Math.Abs(radius) * (mixedConvexConcavePlanarPerimeterCandidate ? 4.0 : 1.25), cornerTolerance * 100.0);
                    // IxviToTryFindSelfOverlapBoundary receives both stripe records, rails, raw
                    // points and main rails together with the search tolerance. On success it
                    // returns the overlap point in uv and in 3D plus a finiteness flag. On failure
                    // only overlapFailure is traced, and no stripe is rebuilt from an overlap.
                    if (IxviToTryFindSelfOverlapBoundary(commonFace,
                            firstIxvitoRecord,
                            firstCommonRail,
                            firstRaw,
                            firstMainRail,
                            secondIxvitoRecord,
                            secondCommonRail,
                            secondRaw,
                            secondMainRail,
                            overlapSearchTolerance,
                            out GeoPoint2D overlapUv,
                            out GeoPoint overlapPoint,
                            out bool overlapIsFinite,
                            out string overlapFailure))
                    {
                        // Each extension is the distance from the overlap point back to that
                        // stripe's current common-face point. With raws at (0,0,0) and (2,0,0) and
                        // the overlap at (1,0,0), both extensions are 1. With radius 2 outside the
                        // mixed case the search tolerance is 2.5, so the overlap still counts as
                        // local even when the intersection was not flagged finite, because 1 ≤
                        // 2.5.
                        double firstExtension = overlapPoint | firstRaw;
                        double secondExtension = overlapPoint | secondRaw;
                        // These flags report whether each stripe already carries a section
                        // matching the given one within cornerTolerance. They only change the
                        // outcome when both extensions are at or below cornerTolerance.
                        bool firstRecordedEnds = IxviToStripeHasRecordedContactSection(firstIxvitoRecord,
                            firstSection,
                            cornerTolerance);
                        bool secondRecordedEnds = IxviToStripeHasRecordedContactSection(secondIxvitoRecord,
                            secondSection,
                            cornerTolerance);
                        // An overlap counts as local only when both extensions are finite. In
                        // addition, either the intersection is finite or both extensions stay
                        // within the search tolerance. Finally, either some real extension exists
                        // or one stripe lacks a recorded contact section, so an overlap already
                        // sitting on both recorded ends is not rebuilt again.
                        bool localOverlap = double.IsFinite(firstExtension) &&
                            double.IsFinite(secondExtension) &&
                            (overlapIsFinite ||
                                (firstExtension <= overlapSearchTolerance && secondExtension <= overlapSearchTolerance)) &&
                            (Math.Max(firstExtension, secondExtension) > cornerTolerance || !firstRecordedEnds || !secondRecordedEnds);
                        TraceFilletStructure("rolling corner OCCT overlap candidate uv=" + overlapUv.ToString() +
                            " point=" + overlapPoint.ToString() + " extension=" + firstExtension.ToString("G17") + "/" + secondExtension.ToString("G17") +
                            " local=" + localOverlap.ToString() + " recordedEnds=" + firstRecordedEnds.ToString() + "/" + secondRecordedEnds.ToString());
                        // The rebuild outputs get neutral defaults. The failure strings start as
                        // "not-run" so the rejection trace can tell a rebuild that was skipped
                        // from one that failed.
                        IxviToFilletStripeData rebuiltFirstIxvito = null;
                        IxviToFilletStripeData rebuiltSecondIxvito = null;
                        RalveLin.GeoObject.ICurve rebuiltFirstSection = null;
                        RalveLin.GeoObject.ICurve rebuiltSecondSection = null;
                        GeoPoint rebuiltFirstCenter = GeoPoint.Origin;
                        GeoPoint rebuiltSecondCenter = GeoPoint.Origin;
                        string firstRebuildFailure = "not-run";
                        string secondRebuildFailure = "not-run";
                        // The independent anchors stay null unless the mixed planar perimeter
                        // branch below fills one pair. Both pairs are passed to the rebuild calls
                        // as their optional anchor arguments, and the HasValue tests after the
                        // rebuild decide whether the circle test is replaced.
                        GeoPoint? independentFirstAnchor = null;
                        GeoPoint? independentFirstWallPoint = null;
                        GeoPoint? independentSecondAnchor = null;
                        GeoPoint? independentSecondWallPoint = null;
                        // This branch runs only for a local overlap on the mixed convex/concave
                        // planar perimeter, when an inward endpoint edge is known and both source
                        // edges yield a boundary tangent. At most one of the two stripes receives
                        // an independent anchor.
                        if (localOverlap && mixedConvexConcavePlanarPerimeterCandidate &&
                            mixedConvexConcaveInwardEndpointEdge != null &&
                            IxviToTryGetSourceBoundaryTangent(firstSourceEdge, out GeoVector mixedFirstSourceDirection) &&
                            IxviToTryGetSourceBoundaryTangent(secondSourceEdge, out GeoVector mixedSecondSourceDirection))
                        {
                            // The cosine is clamped to [-1, 1] before Acos, because rounding in
                            // the dot product of unit tangents can step just outside that range
                            // and Acos would return NaN.
                            double mixedOpeningCosine = Math.Max(-1.0, Math.Min(1.0, mixedFirstSourceDirection * mixedSecondSourceDirection));
                            // Acos returns the opening angle in radians within [0, π]. Two
                            // perpendicular tangents give π/2, and nearly parallel ones give an
                            // angle near 0, for which tan(θ/2) is near zero and the extension
                            // fails the cornerTolerance test.
                            double mixedOpeningAngle = Math.Acos(mixedOpeningCosine);
                            // r·tan(θ/2) is the tangent length from the corner of an opening θ to
                            // the ball contact. With r = 2 and θ = 90° it is 2·tan 45° = 2. The
                            // candidate is rejected unless it exceeds cornerTolerance and stays
                            // within 4r.
                            double mixedLocalExtension = Math.Abs(radius) * Math.Tan(mixedOpeningAngle * 0.5);
                            bool mixedExtensionUsable = double.IsFinite(mixedLocalExtension) &&
                                mixedLocalExtension > cornerTolerance &&
                                mixedLocalExtension <= Math.Abs(radius) * 4.0;
                            // The independent anchor goes to the first stripe unless the first
                            // source edge is the inward endpoint edge. Only then is the second
                            // stripe considered, and only if it is not the inward edge either. An
                            // unusable extension leaves both stripes without independent anchors.
                            if (mixedExtensionUsable && firstSourceEdge != mixedConvexConcaveInwardEndpointEdge)
                            {
                                // The wall point starts at the first pole and moves along the
                                // first source tangent by the local extension. With the pole at
                                // (0,0,0), direction (1,0,0) and an extension of 2, it lands at
                                // (2,0,0).
                                GeoPoint firstWallPoint = firstPole + mixedLocalExtension * mixedFirstSourceDirection;
                                // IxviToConstructOverlapAnchor combines the overlap point and this
                                // wall point into the anchor pair later handed to the first
                                // rebuild. Its outputs are nullable, and the HasValue tests after
                                // the rebuild decide whether that pair was produced.
                                IxviToConstructOverlapAnchor(firstIxvitoRecord,
                                    overlapPoint,
                                    firstWallPoint,
                                    out independentFirstAnchor,
                                    out independentFirstWallPoint);
                                TraceFilletStructure("mixed planar perimeter independent first stripe angle=" + mixedOpeningAngle.ToString("G17") +
                                    " near=" + mixedLocalExtension.ToString("G17") + " wall=" + firstWallPoint.ToString());
                            }
                            else if (mixedExtensionUsable && secondSourceEdge != mixedConvexConcaveInwardEndpointEdge)
                            {
                                // The same construction for the second stripe starts at the second
                                // pole and moves along the second source tangent by the same
                                // extension.
                                GeoPoint secondWallPoint = secondPole + mixedLocalExtension * mixedSecondSourceDirection;
                                IxviToConstructOverlapAnchor(secondIxvitoRecord,
                                    overlapPoint,
                                    secondWallPoint,
                                    out independentSecondAnchor,
                                    out independentSecondWallPoint);
                                TraceFilletStructure("mixed planar perimeter independent second stripe angle=" + mixedOpeningAngle.ToString("G17") +
                                    " near=" + mixedLocalExtension.ToString("G17") + " wall=" + secondWallPoint.ToString());
                            }
                        }
                        // Both stripes are rebuilt to end at the overlap point, each through its
                        // own source edge, record, section, raw point and common rail. The final
                        // argument, which carries an extra wall face in the mixed-wall passes, is
                        // null here.
                        bool firstRebuilt = localOverlap && IxviToBuildFilletStripePairAtCornerAnchor(commonFace,
                            firstSourceEdge,
                            firstIxvitoRecord,
                            firstSection,
                            firstRaw,
                            overlapPoint,
                            firstCommonRail,
                            out rebuiltFirstIxvito,
                            out rebuiltFirstSection,
                            out rebuiltFirstCenter,
                            out firstRebuildFailure,
                            independentFirstAnchor,
                            independentFirstWallPoint,
                            null);
                        // The second stripe is rebuilt only if the first succeeded. The
                        // short-circuit leaves secondRebuildFailure as "not-run" when the first
                        // rebuild fails.
                        bool secondRebuilt = firstRebuilt && IxviToBuildFilletStripePairAtCornerAnchor(commonFace,
                            secondSourceEdge,
                            secondIxvitoRecord,
                            secondSection,
                            secondRaw,
                            overlapPoint,
                            secondCommonRail,
                            out rebuiltSecondIxvito,
                            out rebuiltSecondSection,
                            out rebuiltSecondCenter,
                            out secondRebuildFailure,
                            independentSecondAnchor,
                            independentSecondWallPoint,
                            null);
                        // The rebuilt sections are validated by the same circle test as the
                        // originals, and the test also yields their new raw points and poles.
                        // Those values are only adopted if the shared-overlap test below passes.
                        // Otherwise every local keeps its original value.
                        if (firstRebuilt && secondRebuilt)
                        {
                            bool firstSectionValid = TryCreateCornerSectionCircle(rebuiltFirstSection,
                                rebuiltFirstCenter,
                                out GeoPoint rebuiltFirstRaw,
                                out GeoPoint rebuiltFirstPole,
                                cornerTolerance,
                                jointVertex,
                                commonFace);
                            bool secondSectionValid = TryCreateCornerSectionCircle(rebuiltSecondSection,
                                rebuiltSecondCenter,
                                out GeoPoint rebuiltSecondRaw,
                                out GeoPoint rebuiltSecondPole,
                                cornerTolerance,
                                jointVertex,
                                commonFace);
                            // For independently anchored stripes the circle test is replaced. Only
                            // the common-side point has to lie on the common surface within 10
                            // tolerances, because these sections need not be circular arcs about
                            // the joint.
                            if (independentFirstAnchor.HasValue && independentFirstWallPoint.HasValue)
                            {
                                firstSectionValid = commonFace.Surface.GetDistance(rebuiltFirstRaw) <= cornerTolerance * 10.0;
                            }
                            if (independentSecondAnchor.HasValue && independentSecondWallPoint.HasValue)
                            {
                                secondSectionValid = commonFace.Surface.GetDistance(rebuiltSecondRaw) <= cornerTolerance * 10.0;
                            }
                            // sharedBoundaryError is the gap between the two rebuilt common-face
                            // points. commonAnchorError measures the first rebuilt raw point
                            // against the overlap point, and wallAnchorError measures the second
                            // rebuilt raw point against the same overlap point.
                            double sharedBoundaryError = rebuiltFirstRaw | rebuiltSecondRaw;
                            double commonAnchorError = rebuiltFirstRaw | overlapPoint;
                            double wallAnchorError = rebuiltSecondRaw | overlapPoint;
                            double rebuiltSectionTolerance = cornerTolerance * 10.0;
                            // Both rebuilt sections must meet each other and the overlap point
                            // within 10 corner tolerances. Every distance is checked for
                            // finiteness first, because a NaN would otherwise pass the <=
                            // comparisons as false without notice.
                            bool sharedOverlapValid = firstSectionValid &&
                                secondSectionValid &&
                                double.IsFinite(sharedBoundaryError) &&
                                double.IsFinite(commonAnchorError) &&
                                double.IsFinite(wallAnchorError) &&
                                sharedBoundaryError <= rebuiltSectionTolerance &&
                                commonAnchorError <= rebuiltSectionTolerance &&
                                wallAnchorError <= rebuiltSectionTolerance;
                            TraceFilletStructure("rolling corner OCCT overlap rebuilt shared=" + sharedOverlapValid.ToString() +
                                " commonGap=" + sharedBoundaryError.ToString("G17") +
                                " anchorGap=" + commonAnchorError.ToString("G17") + "/" + wallAnchorError.ToString("G17") +
                                " tolerance=" + rebuiltSectionTolerance.ToString("G17"));
                            // From here on the rebuilt stripes replace the originals for every
                            // later branch. Sections, centres, raw points and poles are
                            // overwritten together so they stay consistent.
                            if (sharedOverlapValid)
                            {
                                // The original records are stored beside the rebuilt ones, so
                                // whatever reads these fields after the call has both members of
                                // each pair. pendingFirstRebuiltStripe becoming non-null also
                                // stops the rail-bounding branch below from running.
                                pendingFirstOriginalStripe = firstIxvitoRecord;
                                pendingSecondOriginalStripe = secondIxvitoRecord;
                                pendingFirstRebuiltStripe = rebuiltFirstIxvito;
                                pendingSecondRebuiltStripe = rebuiltSecondIxvito;
                                firstStripeFace = rebuiltFirstIxvito.StripeFace;
                                secondStripeFace = rebuiltSecondIxvito.StripeFace;
                                firstSection = rebuiltFirstSection;
                                secondSection = rebuiltSecondSection;
                                firstCenter = rebuiltFirstCenter;
                                secondCenter = rebuiltSecondCenter;
                                firstRaw = rebuiltFirstRaw;
                                secondRaw = rebuiltSecondRaw;
                                firstPole = rebuiltFirstPole;
                                secondPole = rebuiltSecondPole;
                                supportPole = firstPole;
                                otherPole = secondPole;
                                poleGap = supportPole | otherPole;
                                // The direction leaving the joint is taken from the source edge.
                                // The end tangent is negated when the joint is Vertex2, so both
                                // vectors point away from the shared vertex.
                                GeoVector overlapFirstPcurveDirection = firstSourceEdge.Vertex1 == jointVertex
                                    ? firstSourceEdge.Curve3D.StartDirection
                                    : -firstSourceEdge.Curve3D.EndDirection;
                                GeoVector overlapSecondPcurveDirection = secondSourceEdge.Vertex1 == jointVertex
                                    ? secondSourceEdge.Curve3D.StartDirection
                                    : -secondSourceEdge.Curve3D.EndDirection;
                                // The tangency stays 0 when either source edge gives a null
                                // direction. That also makes curvedOnBothSides false, because 0 is
                                // below the 0.999 bound.
                                bool overlapPcurveTangenceAvailable = false;
                                double overlapPcurveTangency = 0.0;
                                if (!overlapFirstPcurveDirection.IsNullVector() && !overlapSecondPcurveDirection.IsNullVector())
                                {
                                    // Norm scales each direction to unit length in place, so the
                                    // dot product below is the cosine of the angle between the two
                                    // edges at the joint.
                                    overlapFirstPcurveDirection.Norm();
                                    overlapSecondPcurveDirection.Norm();
                                    overlapPcurveTangency = Math.Abs(overlapFirstPcurveDirection * overlapSecondPcurveDirection);
                                    // A dot product of at least 0.9999999 means the source edges
                                    // leave the joint nearly collinear (within about 0.026°). Abs
                                    // treats opposite directions as tangent too.
                                    overlapPcurveTangenceAvailable = overlapPcurveTangency >= 0.9999999;
                                }
                                // Both main rails being non-line pcurves, with a looser tangency
                                // of 0.999, marks a shallow curved joint. The same flag later lets
                                // the standard setback handle mixed support walls.
                                bool curvedOnBothSides = !(firstMainRail is RalveLin.Curve2D.Line2D) &&
                                    !(secondMainRail is RalveLin.Curve2D.Line2D) &&
                                    overlapPcurveTangency >= 0.999;
                                allowStandardSetbackForMixedSupport = curvedOnBothSides;
                                // When the rebuilt stripes already meet at one pole and one common
                                // point and the joint is tangent, no junction face is needed. The
                                // mutations are committed and true is returned with both out faces
                                // null.
                                if ((overlapPcurveTangenceAvailable || curvedOnBothSides) &&
                                    poleGap <= rebuiltSectionTolerance &&
                                    sharedBoundaryError <= rebuiltSectionTolerance)
                                {
                                    commitEdgeFaceMutations();
                                    TraceFilletStructure("rolling corner overlap committed without a junction face tangent=" + overlapPcurveTangenceAvailable.ToString() +
                                        " shallowCurved=" + curvedOnBothSides.ToString());
                                    return true;
                                }
                            }
                        }
                        else if (localOverlap)
                        {
                            // Reached when the overlap was local but one rebuild failed. The
                            // original sections remain in force and the corner continues with
                            // them. A successful pair of rebuilds whose shared test fails also
                            // keeps the originals, but without this trace.
                            TraceFilletStructure("rolling corner OCCT overlap rebuild rejected first=" + (firstRebuildFailure ?? "not-run") +
                                " second=" + (secondRebuildFailure ?? "not-run"));
                        }
                    }
                    else
                    {
                        // A failed overlap search does not end the corner. The code goes on to the
                        // bounding check and the pole-gap decision with the unmodified stripes.
                        TraceFilletStructure("rolling corner OCCT overlap intersection rejected: " + (overlapFailure ?? "unknown"));
                    }

                    // This bounding runs only when no overlap rebuild happened and the common face
                    // is planar. The vertex must have more than two edges, each selected vertex
                    // used exactly twice, the poles coincident within 10 tolerances, and both
                    // common rails carrying 3D curves.
                    if (pendingFirstRebuiltStripe == null &&
                        pendingSecondRebuiltStripe == null &&
                        edges.Length > 2 &&
                        selectedVertexUseCount.All(item => item.Value == 2) &&
                        commonFace.Surface is RalveLin.GeoObject.PlaneSurface &&
                        poleGap <= cornerTolerance * 10.0 &&
                        firstCommonRail?.Curve3D != null &&
                        secondCommonRail?.Curve3D != null)
                    {
                        // The main rails are fetched again for the planar common face. If either
                        // is a straight Line2D there is nothing to bound, and only the "not
                        // applicable" trace is written.
                        var commonFirstCurve = IxviToFilletMainRail(firstCommonRail, commonFace);
                        var commonSecondCurve = IxviToFilletMainRail(secondCommonRail, commonFace);
                        // Set only when the bounded rebuild is adopted. Otherwise the trace below
                        // records that bounding did not apply, and the sections stay as they are.
                        bool overrunsBounded = false;
                        if (commonFirstCurve != null && commonSecondCurve != null &&
                            !(commonFirstCurve is RalveLin.Curve2D.Line2D) &&
                            !(commonSecondCurve is RalveLin.Curve2D.Line2D))
                        {
                            // Each stripe is rebuilt anchored at its own current raw point. The
                            // accepted result must leave raws and poles within 10 tolerances of
                            // where they were, so the trim only bounds the rail overruns without
                            // moving the corner.
                            if (IxviToBuildFilletStripePairAtCornerAnchor(commonFace,
                                    firstSourceEdge,
                                    firstIxvitoRecord,
                                    firstSection,
                                    firstRaw,
                                    firstRaw,
                                    firstCommonRail,
                                    out IxviToFilletStripeData boundedFirstStripe,
                                    out RalveLin.GeoObject.ICurve boundedFirstSection,
                                    out GeoPoint boundedFirstCenter,
                                    out string boundedFirstFailure,
                                    null,
                                    null,
                                    null) &&
                                IxviToBuildFilletStripePairAtCornerAnchor(commonFace,
                                    secondSourceEdge,
                                    secondIxvitoRecord,
                                    secondSection,
                                    secondRaw,
                                    secondRaw,
                                    secondCommonRail,
                                    out IxviToFilletStripeData boundedSecondStripe,
                                    out RalveLin.GeoObject.ICurve boundedSecondSection,
                                    out GeoPoint boundedSecondCenter,
                                    out string boundedSecondFailure,
                                    null,
                                    null,
                                    null) &&
                                TryCreateCornerSectionCircle(boundedFirstSection,
                                    boundedFirstCenter,
                                    out GeoPoint boundedFirstRaw,
                                    out GeoPoint boundedFirstPole,
                                    cornerTolerance,
                                    jointVertex,
                                    commonFace) &&
                                TryCreateCornerSectionCircle(boundedSecondSection,
                                    boundedSecondCenter,
                                    out GeoPoint boundedSecondRaw,
                                    out GeoPoint boundedSecondPole,
                                    cornerTolerance,
                                    jointVertex,
                                    commonFace) &&
                                System.Math.Max(boundedFirstRaw | firstRaw, boundedSecondRaw | secondRaw) <= cornerTolerance * 10.0 &&
                                System.Math.Max(boundedFirstPole | firstPole, boundedSecondPole | secondPole) <= cornerTolerance * 10.0)
                            {
                                // The bounded stripes are adopted exactly as an overlap rebuild
                                // would be. The pending fields and every local section, centre,
                                // raw and pole now refer to them, and the poles are moved by at
                                // most 10 tolerances because of the checks just above.
                                pendingFirstOriginalStripe = firstIxvitoRecord;
                                pendingSecondOriginalStripe = secondIxvitoRecord;
                                pendingFirstRebuiltStripe = boundedFirstStripe;
                                pendingSecondRebuiltStripe = boundedSecondStripe;
                                firstStripeFace = boundedFirstStripe.StripeFace;
                                secondStripeFace = boundedSecondStripe.StripeFace;
                                firstSection = boundedFirstSection;
                                secondSection = boundedSecondSection;
                                firstCenter = boundedFirstCenter;
                                secondCenter = boundedSecondCenter;
                                firstRaw = boundedFirstRaw;
                                secondRaw = boundedSecondRaw;
                                firstPole = boundedFirstPole;
                                secondPole = boundedSecondPole;
                                supportPole = firstPole;
                                otherPole = secondPole;
                                poleGap = supportPole | otherPole;
                                overrunsBounded = true;
                                TraceFilletStructure("rolling corner curved-rail overruns bounded at authoritative sections");
                            }
                        }
                        if (!overrunsBounded)
                        {
                            TraceFilletStructure("rolling corner curved-rail overrun bounding not applicable");
                        }
                    }
                }
                // The scale is the largest of |r|, the centre gap, the common gap and the pole
                // gap. The joint tolerance is 1e-9 of that scale with a 5·eps floor. A pole gap
                // above it takes the setback path; otherwise the poles coincide and a rolling-ball
                // corner is built.
                double geometryScale = Math.Max(Math.Abs(radius),
                    Math.Max(firstCenter | secondCenter, Math.Max(firstRaw | secondRaw, poleGap)));
                double tangentJointTolerance = Math.Max(Precision.eps * 5.0, geometryScale * 1e-9);
                // Example: radius 5, centre gap 8, common gap 3 and pole gap 0.002 give a scale of
                // 8 and a threshold of 8e-9, provided that exceeds the 5·eps floor. A pole gap of
                // 0.002 is far above it, so the setback path is taken. A pole gap of 1e-10 would
                // lead to the rolling-ball corner instead.
                bool hasShallowSetback = poleGap > tangentJointTolerance;
                double commonGap = firstRaw | secondRaw;
                TraceFilletStructure("rolling corner setback route poleGap=" + poleGap.ToString("G17") +
                    " strictThreshold=" + tangentJointTolerance.ToString("G17") + " commonGap=" + commonGap.ToString("G17") +
                    " mixedPlanarCylinder=" + mixedPlanarCylinderWalls.ToString() +
                    " required=" + hasShallowSetback.ToString());

                // Everything inside this block builds a setback, a corner bounded by the two
                // separate poles instead of one shared point. Every path in the block returns, so
                // the rolling-ball code after it runs only when the poles coincide within
                // tangentJointTolerance.
                if (hasShallowSetback)
                {
                    // A setback needs both neighbour walls and the joint vertex. Without any of
                    // them the corner is refused before any geometry is built.
                    if (firstNeighbor == null || secondNeighbor == null || jointVertex == null)
                    {
                        return false;
                    }
                    TraceFilletStructure("setback walls=" + (firstNeighbor.Surface == null ? "null" : firstNeighbor.Surface.GetType().Name) +
                        "/" + (secondNeighbor.Surface == null ? "null" : secondNeighbor.Surface.GetType().Name) +
                        " sourceVertex=" + jointVertex.Position.ToString() + " firstPole=" + firstPole.ToString() + " secondPole=" + secondPole.ToString());
                    // The joint seed starts at the vertex position. The topology search below may
                    // move wallJointPoint but never changes this seed. The diagnostic
                    // intersections and the miter fallback later use the seed itself.
                    GeoPoint wallJointSeed = jointVertex.Position;
                    // This whole block only traces offset-surface intersections when the variable
                    // is "1". It assigns nothing used later, and its exceptions are swallowed into
                    // the trace.
                    if (Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_SETBACK_OFFSETS") == "1")
                    {
                        try
                        {
                            // Normals at the vertex on both walls are traced first. Then each wall
                            // is offset by the signed distance of its centre along the wall normal
                            // at its pole.
                            GeoPoint2D vertexFirstUv = firstNeighbor.Surface.PositionOf(jointVertex.Position);
                            GeoPoint2D vertexSecondUv = secondNeighbor.Surface.PositionOf(jointVertex.Position);
                            GeoVector vertexFirstNormal = firstNeighbor.Surface.GetNormal(vertexFirstUv);
                            GeoVector vertexSecondNormal = secondNeighbor.Surface.GetNormal(vertexSecondUv);
                            TraceFilletStructure("setback wall vertex normals first=" + vertexFirstNormal.ToString() +
                                " uv=" + vertexFirstUv.ToString() + " second=" + vertexSecondNormal.ToString() +
                                " uv=" + vertexSecondUv.ToString());
                            GeoPoint2D firstUv = firstNeighbor.Surface.PositionOf(firstPole);
                            GeoPoint2D secondUv = secondNeighbor.Surface.PositionOf(secondPole);
                            GeoVector firstNormal = firstNeighbor.Surface.GetNormal(firstUv);
                            GeoVector secondNormal = secondNeighbor.Surface.GetNormal(secondUv);
                            firstNormal.NormIfNotNull();
                            secondNormal.NormIfNotNull();
                            // The offset is the centre-to-pole vector projected onto the unit
                            // normal. A centre 2 units above the pole along the normal gives +2,
                            // and one below gives -2.
                            double firstOffset = (firstCenter - firstPole) * firstNormal;
                            double secondOffset = (secondCenter - secondPole) * secondNormal;
                            RalveLin.GeoObject.ISurface firstDiagnosticSurface = firstNeighbor.Surface.GetOffsetSurface(firstOffset);
                            RalveLin.GeoObject.ISurface secondDiagnosticSurface = secondNeighbor.Surface.GetOffsetSurface(secondOffset);
                            if (firstDiagnosticSurface != null && secondDiagnosticSurface != null)
                            {
                                BoundingRect firstDiagnosticDomain = firstNeighbor.Domain;
                                BoundingRect secondDiagnosticDomain = secondNeighbor.Domain;
                                // Each diagnostic domain is widened by 4·|r| so the intersection
                                // can reach past the walls' own uv extents. The intersection seeds
                                // are the centre midpoint and the joint seed.
                                firstDiagnosticDomain.Inflate(Math.Abs(radius) * 4.0);
                                secondDiagnosticDomain.Inflate(Math.Abs(radius) * 4.0);
                                RalveLin.GeoObject.ICurve diagnosticIntersection =
                                    RalveLin.GeoObject.Surfaces.Intersect(firstDiagnosticSurface,
                                    firstDiagnosticDomain,
                                    secondDiagnosticSurface,
                                    secondDiagnosticDomain,
                                    new List<GeoPoint> { new GeoPoint(firstCenter, secondCenter), wallJointSeed });
                                TraceFilletStructure("setback wall offsets first=" + firstOffset.ToString("G17") +
                                    " second=" + secondOffset.ToString("G17") +
                                    " intersection=" + (diagnosticIntersection == null
                                        ? "null"
                                        : diagnosticIntersection.GetType().Name + " start=" + diagnosticIntersection.StartPoint.ToString() +
                                            " mid=" + diagnosticIntersection.PointAt(0.5).ToString() +
                                            " end=" + diagnosticIntersection.EndPoint.ToString()));
                            }
                            // The four sign combinations try both sides of each wall at distance
                            // |r|, with domains widened by 8·|r|. Each result is only traced, and
                            // a null offset surface skips that combination.
                            foreach (double firstSign in new double[] { -1.0, 1.0 })
                            {
                                foreach (double secondSign in new double[] { -1.0, 1.0 })
                                {
                                    RalveLin.GeoObject.ISurface offsetFirst =
                                        firstNeighbor.Surface.GetOffsetSurface(firstSign * Math.Abs(radius));
                                    RalveLin.GeoObject.ISurface offsetSecond =
                                        secondNeighbor.Surface.GetOffsetSurface(secondSign * Math.Abs(radius));
                                    if (offsetFirst == null || offsetSecond == null)
                                    {
                                        continue;
                                    }
                                    BoundingRect offsetFirstDomain = firstNeighbor.Domain;
                                    BoundingRect offsetSecondDomain = secondNeighbor.Domain;
                                    offsetFirstDomain.Inflate(Math.Abs(radius) * 8.0);
                                    offsetSecondDomain.Inflate(Math.Abs(radius) * 8.0);
                                    RalveLin.GeoObject.ICurve offsetIntersection =
                                        RalveLin.GeoObject.Surfaces.Intersect(offsetFirst,
                                        offsetFirstDomain,
                                        offsetSecond,
                                        offsetSecondDomain,
                                        new List<GeoPoint> { new GeoPoint(firstCenter, secondCenter), wallJointSeed });
                                    TraceFilletStructure("setback diagnostic wall offsets signs=" + firstSign.ToString("G17") +
                                        "/" + secondSign.ToString("G17") +
                                        " result=" + (offsetIntersection == null
                                            ? "null"
                                            : offsetIntersection.GetType().Name +
                                                " start=" + offsetIntersection.StartPoint.ToString() +
                                                " mid=" + offsetIntersection.PointAt(0.5).ToString() +
                                                " end=" + offsetIntersection.EndPoint.ToString()));
                                    // The cross-section plane passes through the joint seed and is
                                    // spanned by the global X and Y axes. Contacts of each offset
                                    // surface with it are projected into the plane, and their 2D
                                    // crossings are traced.
                                    RalveLin.GeoObject.PlaneSurface crossSectionPlane =
                                        new RalveLin.GeoObject.PlaneSurface(new Plane(wallJointSeed,
                                        GeoVector.XAxis,
                                        GeoVector.YAxis));
                                    IDualSurfaceCurve[] firstCrossSectionContacts =
                                        offsetFirst.GetPlaneIntersection(crossSectionPlane,
                                        offsetFirstDomain.Left,
                                        offsetFirstDomain.Right,
                                        offsetFirstDomain.Bottom,
                                        offsetFirstDomain.Top,
                                        cornerTolerance);
                                    IDualSurfaceCurve[] secondCrossSectionContacts =
                                        offsetSecond.GetPlaneIntersection(crossSectionPlane,
                                        offsetSecondDomain.Left,
                                        offsetSecondDomain.Right,
                                        offsetSecondDomain.Bottom,
                                        offsetSecondDomain.Top,
                                        cornerTolerance);
                                    if (firstCrossSectionContacts != null && secondCrossSectionContacts != null)
                                    {
                                        foreach (IDualSurfaceCurve firstContact in firstCrossSectionContacts)
                                        {
                                            RalveLin.Curve2D.ICurve2D firstProjected =
                                                crossSectionPlane.GetProjectedCurve(firstContact.Curve3D, cornerTolerance);
                                            if (firstProjected == null)
                                            {
                                                continue;
                                            }
                                            foreach (IDualSurfaceCurve secondContact in secondCrossSectionContacts)
                                            {
                                                RalveLin.Curve2D.ICurve2D secondProjected =
                                                    crossSectionPlane.GetProjectedCurve(secondContact.Curve3D, cornerTolerance);
                                                if (secondProjected == null)
                                                {
                                                    continue;
                                                }
                                                RalveLin.Curve2D.GeoPoint2DWithParameter[] crossHits =
                                                    firstProjected.Intersect(secondProjected);
                                                if (crossHits == null || crossHits.Length == 0)
                                                {
                                                    continue;
                                                }
                                                foreach (RalveLin.Curve2D.GeoPoint2DWithParameter hit in crossHits)
                                                {
                                                    TraceFilletStructure("setback diagnostic cross-section signs=" +
                                                        firstSign.ToString("G17") + "/" + secondSign.ToString("G17") +
                                                        " point=" + crossSectionPlane.PointAt(hit.p).ToString() +
                                                        " parameters=" + hit.par1.ToString("G17") + "/" + hit.par2.ToString("G17"));
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception diagnosticException)
                        {
                            TraceFilletStructure("setback wall offset intersection unavailable " + diagnosticException.GetType().Name + ": " + diagnosticException.Message);
                        }
                    }
                    // wallJointPoint may be moved onto a joint edge below. The flag records
                    // whether that happened, and it later decides rail replacement, setback-point
                    // recording and whether the non-circular mixed route may run.
                    GeoPoint wallJointPoint = wallJointSeed;
                    bool hasTopologyWallJointPoint = false;
                    // wallJointTopologyEdge is a builder field. It is reset here so an edge found
                    // for an earlier corner is never reused, and it stays null if no edge at this
                    // vertex touches both walls.
                    wallJointTopologyEdge = null;
                    // This looks for an edge at the joint vertex bounded by both neighbour walls.
                    // The first such edge wins, and edges without a 3D curve are skipped.
                    foreach (Edge candidateJointEdge in jointVertex.Edges)
                    {
                        if (candidateJointEdge?.Curve3D == null)
                        {
                            continue;
                        }
                        // An edge qualifies when one of its two faces is the first neighbour and
                        // one is the second, such as the edge along which the two walls meet.
                        bool usesFirstWall = candidateJointEdge.PrimaryFace == firstNeighbor ||
                            candidateJointEdge.SecondaryFace == firstNeighbor;
                        bool usesSecondWall = candidateJointEdge.PrimaryFace == secondNeighbor ||
                            candidateJointEdge.SecondaryFace == secondNeighbor;
                        if (!usesFirstWall || !usesSecondWall)
                        {
                            continue;
                        }
                        wallJointTopologyEdge = candidateJointEdge;
                        break;
                    }
                    if (wallJointTopologyEdge != null)
                    {
                        // The pole midpoint is projected onto the joint edge to find a candidate
                        // joint point on the wall/wall edge between the two poles.
                        GeoPoint poleMidpoint = new GeoPoint(firstPole, secondPole);
                        double parameter = wallJointTopologyEdge.Curve3D.PositionOf(poleMidpoint);
                        // The parameter is clamped to [0, 1] so the projected point stays on the
                        // edge even when the pole midpoint projects beyond an end.
                        parameter = Math.Max(0.0, Math.Min(1.0, parameter));
                        GeoPoint projectedJointPoint = wallJointTopologyEdge.Curve3D.PointAt(parameter);
                        // Three distances feed the acceptance test: edge point to vertex, vertex
                        // to pole midpoint, and edge point to pole midpoint.
                        double vertexDistance = projectedJointPoint | wallJointSeed;
                        double poleMidpointDistance = wallJointSeed | poleMidpoint;
                        double projectedMidpointDistance = projectedJointPoint | poleMidpoint;
                        // The projected point replaces the vertex only when all of the following
                        // hold. It must lie more than 20 tolerances from the vertex, within
                        // 2.5·|r| of it, and closer to the pole midpoint than the vertex is.
                        // Otherwise the joint seed stays at the vertex position.
                        hasTopologyWallJointPoint =
                            vertexDistance > cornerTolerance * 20.0 &&
                            vertexDistance <= Math.Abs(radius) * 2.5 &&
                            projectedMidpointDistance + cornerTolerance < poleMidpointDistance;
                        // Example with radius 2 and cornerTolerance 2e-5: the allowed vertex
                        // distance is above 4e-4 and at most 5. An edge point 1.2 from the vertex
                        // is accepted if it lies nearer the pole midpoint than the vertex does by
                        // more than 2e-5.
                        if (hasTopologyWallJointPoint)
                        {
                            wallJointPoint = projectedJointPoint;
                        }
                        TraceFilletStructure("setback wall joint candidate parameter=" + parameter.ToString("G17") +
                            " vertexAtStart=" + (wallJointTopologyEdge.Vertex1 == jointVertex).ToString() +
                            " vertexAtEnd=" + (wallJointTopologyEdge.Vertex2 == jointVertex).ToString() +
                            " vertexDistance=" + vertexDistance.ToString("G17") +
                            " poleDistance=" + projectedMidpointDistance.ToString("G17") +
                            " accepted=" + hasTopologyWallJointPoint.ToString() +
                            " edgeLength=" + wallJointTopologyEdge.Curve3D.Length.ToString("G17"));
                    }
                    // The first wall boundary runs in the first wall's uv from the first pole to
                    // the joint point. The second runs in the second wall's uv from the joint
                    // point to the second pole, so together they go pole, joint, pole. The joint
                    // uvs come from IxviToFindWallJointUv here, but from plain PositionOf when
                    // these curves are rebuilt later.
                    GeoPoint2D firstWallUv = firstNeighbor.Surface.PositionOf(firstPole);
                    GeoPoint2D wallJointUv = IxviToFindWallJointUv(firstNeighbor, wallJointPoint);
                    GeoPoint2D secondWallJointUv = IxviToFindWallJointUv(secondNeighbor, wallJointPoint);
                    GeoPoint2D secondWallPoleUv = secondNeighbor.Surface.PositionOf(secondPole);
                    // Each boundary is a straight uv line lifted onto its wall surface. It is
                    // therefore only straight in 3D where the wall's uv maps linearly, as on a
                    // plane.
                    RalveLin.GeoObject.ICurve firstWallBoundarySection =
                        new RalveLin.GeoObject.SurfaceCurve(firstNeighbor.Surface,
                        new RalveLin.Curve2D.Line2D(firstWallUv, wallJointUv));
                    RalveLin.GeoObject.ICurve secondWallBoundarySection =
                        new RalveLin.GeoObject.SurfaceCurve(secondNeighbor.Surface,
                        new RalveLin.Curve2D.Line2D(secondWallJointUv, secondWallPoleUv));
                    if (firstWallBoundarySection == null || secondWallBoundarySection == null)
                    {
                        return false;
                    }
                    // Each wall boundary must start and end at the points it was built from. A
                    // residual above 20 tolerances means PositionOf/PointAt did not round-trip,
                    // and the corner is abandoned.
                    double wallBoundaryResidual = Math.Max(Math.Max(firstWallBoundarySection.StartPoint | firstPole,
                            firstWallBoundarySection.EndPoint | wallJointPoint),
                        Math.Max(secondWallBoundarySection.StartPoint | wallJointPoint,
                            secondWallBoundarySection.EndPoint | secondPole));
                    TraceFilletStructure("setback corner wall boundary residual=" + wallBoundaryResidual.ToString("G17"));
                    // A residual over 20 tolerances, 4e-4 for radius 2, ends the corner here,
                    // before any rebuild of the mixed walls is tried.
                    if (wallBoundaryResidual > cornerTolerance * 20.0)
                    {
                        return false;
                    }
                    try
                    {
                        // The cut-plane residual is trace-only. Sampling 17 points on each wall
                        // boundary shows how far the boundaries leave the plane through the two
                        // poles and the joint point.
                        Plane implicitCutPlane = new Plane(firstPole, wallJointPoint - firstPole, secondPole - firstPole);
                        double implicitCutResidual = 0.0;
                        for (int sample = 0; sample <= 16; ++sample)
                        {
                            double parameter = sample / 16.0;
                            implicitCutResidual = Math.Max(implicitCutResidual,
                                Math.Abs(implicitCutPlane.Distance(
                                    firstWallBoundarySection.PointAt(parameter))));
                            implicitCutResidual = Math.Max(implicitCutResidual,
                                Math.Abs(implicitCutPlane.Distance(
                                    secondWallBoundarySection.PointAt(parameter))));
                        }
                        TraceFilletStructure("setback corner cut plane residual=" + implicitCutResidual.ToString("G17") +
                            " curves=" + firstWallBoundarySection.GetType().Name + "/" + secondWallBoundarySection.GetType().Name);
                    }
                    catch (Exception implicitCutException)
                    {
                        TraceFilletStructure("setback corner cut plane unavailable " + implicitCutException.GetType().Name);
                    }

                    // The curved mixed-wall rebuild applies only when exactly one neighbour wall
                    // is a cylinder and a joint edge was found. The planar-wall stripe is
                    // re-anchored where its tangent rail crosses the joint edge.
                    if (IxviToUseCurvedMixedWallFillet)
                    {
                        // The != between the two ICylinder tests acts as an exclusive or, so
                        // exactly one wall must be a cylinder. A cylinder paired with a wall that
                        // is not a PlaneSurface also passes, but then mixedPlanarWallFace is null
                        // and this block changes nothing.
                        if (wallJointTopologyEdge?.Curve3D != null &&
                            (firstNeighbor.Surface is RalveLin.GeoObject.ICylinder) !=
                                (secondNeighbor.Surface is RalveLin.GeoObject.ICylinder))
                        {
                            RalveLin.GeoObject.Face mixedPlanarWallFace =
                                firstNeighbor.Surface is RalveLin.GeoObject.PlaneSurface ? firstNeighbor :
                                secondNeighbor.Surface is RalveLin.GeoObject.PlaneSurface ? secondNeighbor : null;
                            RalveLin.GeoObject.Face mixedCurvedWallFace =
                                firstNeighbor.Surface is RalveLin.GeoObject.ICylinder ? firstNeighbor :
                                secondNeighbor.Surface is RalveLin.GeoObject.ICylinder ? secondNeighbor : null;
                            // The planar wall's source edge is the first source edge when the
                            // planar wall is the first neighbour, and the second otherwise.
                            // mixedBuildingFirst then tells which side's locals a successful
                            // rebuild replaces.
                            Edge mixedPlanarWallSourceEdge = mixedPlanarWallFace == firstNeighbor
                                ? firstSourceEdge
                                : secondSourceEdge;
                            bool mixedBuildingFirst = mixedPlanarWallSourceEdge == firstSourceEdge;
                            // An earlier rebuild for this side is preferred. Only if none exists
                            // is the recorded stripe from filletStripes used, and a missing record
                            // leaves the stripe null and skips the pass.
                            IxviToFilletStripeData mixedPlanarWallRebuiltStripe = mixedBuildingFirst
                                ? pendingFirstRebuiltStripe
                                : pendingSecondRebuiltStripe;
                            if (mixedPlanarWallRebuiltStripe == null)
                            {
                                filletStripes.TryGetValue(mixedPlanarWallSourceEdge, out mixedPlanarWallRebuiltStripe);
                            }
                            if (mixedPlanarWallFace != null &&
                                mixedCurvedWallFace != null &&
                                mixedPlanarWallRebuiltStripe != null)
                            {
                                // The rail taken lies on the planar wall and is found by matching
                                // that wall against the stripe's two supports. It is null if
                                // neither support is that wall, and then no crossing can be found.
                                Edge mixedPlanarWallTangentRail =
                                    mixedPlanarWallRebuiltStripe.Support1 == mixedPlanarWallFace
                                    ? mixedPlanarWallRebuiltStripe.TangentRailOnSupport1
                                    : mixedPlanarWallRebuiltStripe.Support2 == mixedPlanarWallFace
                                        ? mixedPlanarWallRebuiltStripe.TangentRailOnSupport2
                                        : null;
                                // The stripe rail and the wall joint edge are both taken as curves
                                // on the planar wall, so their 2D intersection gives the station
                                // where the rail crosses the joint edge.
                                RalveLin.Curve2D.ICurve2D mixedPlanarWallCurve =
                                    IxviToFilletMainRail(mixedPlanarWallTangentRail, mixedPlanarWallFace);
                                RalveLin.Curve2D.ICurve2D mixedWallJointCurve =
                                    IxviToFilletMainRail(wallJointTopologyEdge, mixedPlanarWallFace);
                                bool mixedWallAccepted = false;
                                GeoPoint mixedWallPoint = GeoPoint.Origin;
                                string mixedWallFailure = null;
                                // Candidate stations are measured from this side's current pole. A
                                // crossing farther than |r|/2 from it is rejected, which is 1.0
                                // for radius 2.
                                GeoPoint mixedPlanarSectionPointFrom =
                                    mixedBuildingFirst ? firstPole : secondPole;
                                RalveLin.Curve2D.GeoPoint2DWithParameter[] mixedWallHits = null;
                                try
                                {
                                    // If the rail pcurve is missing, mixedWallHits stays null and
                                    // the failure message below lists the pcurve types and a null
                                    // candidate count.
                                    mixedWallHits = mixedPlanarWallCurve != null
                                        ? mixedPlanarWallCurve.Intersect(mixedWallJointCurve)
                                        : null;
                                }
                                catch (Exception mixedWallHitException)
                                {
                                    mixedWallFailure = "analytic pcurve intersection failed " +
                                        mixedWallHitException.GetType().Name + ": " + mixedWallHitException.Message;
                                }
                                // The score starts at MaxValue, so the first accepted crossing
                                // always wins. Later crossings replace it only with a strictly
                                // smaller score, so ties keep the earlier one.
                                double mixedWallScore = double.MaxValue;
                                if (mixedWallHits != null)
                                {
                                    foreach (RalveLin.Curve2D.GeoPoint2DWithParameter mixedWallHit in mixedWallHits)
                                    {
                                        GeoPoint candidate = mixedPlanarWallFace.Surface.PointAt(mixedWallHit.p);
                                        double candidateExtension = candidate | mixedPlanarSectionPointFrom;
                                        double candidatePlanarResidual = mixedPlanarWallRebuiltStripe.StripeFace.Surface.GetDistance(candidate);
                                        double candidateCurvedResidual = mixedCurvedWallFace.Surface.GetDistance(candidate);
                                        // A crossing is accepted only within |r|/2 of the planar
                                        // pole and within 10 tolerances of both the stripe surface
                                        // and the curved wall. Among accepted crossings the
                                        // smallest sum of extension and residuals wins.
                                        bool candidateAccepted = double.IsFinite(candidateExtension) &&
                                            double.IsFinite(candidatePlanarResidual) &&
                                            double.IsFinite(candidateCurvedResidual) &&
                                            candidateExtension <= Math.Abs(radius) * 0.5 &&
                                            candidatePlanarResidual <= cornerTolerance * 10.0 &&
                                            candidateCurvedResidual <= cornerTolerance * 10.0;
                                        TraceFilletStructure("mixed curved wall OCCT wall station candidate uv=" +
                                            mixedWallHit.p.ToString() + " parameters=" + mixedWallHit.par1.ToString("G17") +
                                            "/" + mixedWallHit.par2.ToString("G17") + " residuals=" +
                                            candidatePlanarResidual.ToString("G17") + "/" + candidateCurvedResidual.ToString("G17") +
                                            " extension=" + candidateExtension.ToString("G17") + " accepted=" + candidateAccepted.ToString());
                                        if (candidateAccepted)
                                        {
                                            // Example: an extension of 0.4 with residuals 1e-6 and
                                            // 2e-6 scores 0.400003. It beats a crossing with
                                            // extension 0.45, even if that crossing's residuals
                                            // are zero.
                                            double candidateScore = candidateExtension + candidatePlanarResidual + candidateCurvedResidual;
                                            if (candidateScore < mixedWallScore)
                                            {
                                                mixedWallScore = candidateScore;
                                                mixedWallPoint = candidate;
                                                mixedWallAccepted = true;
                                            }
                                        }
                                    }
                                }
                                // A failure string from a caught exception is kept. Otherwise,
                                // when no candidate passed, the message records both pcurve types
                                // and the number of candidates.
                                if (!mixedWallAccepted && mixedWallFailure == null)
                                {
                                    mixedWallFailure = "no exact analytic pcurve candidate passed residual checks types=" +
                                        (mixedPlanarWallCurve?.GetType().Name ?? "null") + "/" + (mixedWallJointCurve?.GetType().Name ?? "null") +
                                        " candidateCount=" + (mixedWallHits?.Length.ToString() ?? "null");
                                }
                                else if (mixedWallAccepted)
                                {
                                    TraceFilletStructure("mixed curved wall OCCT wall station selected point=" + mixedWallPoint.ToString() +
                                        " score=" + mixedWallScore.ToString("G17"));
                                }
                                if (mixedWallAccepted)
                                {
                                    RalveLin.GeoObject.ICurve mixedPlanarSection = mixedBuildingFirst
                                        ? firstSection
                                        : secondSection;
                                    GeoPoint mixedPlanarSectionPoint = mixedBuildingFirst ? firstRaw : secondRaw;
                                    // Whether the rail belongs to Support1 decides which anchor is
                                    // the planar point and which is the support point. The builder
                                    // expects them in support order.
                                    bool mixedSelectedIsTangent = mixedPlanarWallTangentRail == mixedPlanarWallRebuiltStripe.TangentRailOnSupport1;
                                    GeoPoint mixedPlanarPoint = mixedSelectedIsTangent ? mixedWallPoint : mixedPlanarSectionPoint;
                                    GeoPoint mixedSupportPoint = mixedSelectedIsTangent ? mixedPlanarSectionPoint : mixedWallPoint;
                                    // The rebuild keeps this side's current section and common
                                    // point and re-anchors the stripe at the chosen wall station.
                                    // The anchors are passed in support order, and the curved wall
                                    // face goes in as the extra argument.
                                    bool mixedRebuildAccepted = IxviToBuildFilletStripePairAtCornerAnchor(commonFace,
                                        mixedPlanarWallSourceEdge,
                                        mixedPlanarWallRebuiltStripe,
                                        mixedPlanarSection,
                                        mixedPlanarSectionPoint,
                                        mixedWallPoint,
                                        mixedPlanarWallTangentRail,
                                        out IxviToFilletStripeData mixedRebuiltStripe,
                                        out RalveLin.GeoObject.ICurve mixedRebuiltSection,
                                        out GeoPoint mixedRebuiltCenter,
                                        out string mixedRebuildFailure,
                                        mixedPlanarPoint,
                                        mixedSupportPoint,
                                        mixedCurvedWallFace);
                                    // The validated points default to the origin. The circle test
                                    // fills them first, and they are overwritten when the
                                    // exact-rail test passes, so the exact-rail pairing wins when
                                    // both succeed. mixedRebuiltEndpointsKnown guards their use.
                                    GeoPoint mixedRebuiltPlanarValidated = GeoPoint.Origin;
                                    GeoPoint mixedRebuiltSupportValidated = GeoPoint.Origin;
                                    bool mixedRebuiltSectionAccepted = mixedRebuiltSection != null &&
                                        TryCreateCornerSectionCircle(mixedRebuiltSection,
                                            mixedRebuiltCenter,
                                            out mixedRebuiltPlanarValidated,
                                            out mixedRebuiltSupportValidated,
                                            cornerTolerance,
                                            jointVertex,
                                            commonFace);
                                    // The exact-rail errors start at MaxValue, so a null rebuilt
                                    // section fails this test, and its failure then shows in the
                                    // trace at MaxValue.
                                    double mixedExactRailEndpointError = double.MaxValue;
                                    double mixedExactRailSupportError = double.MaxValue;
                                    bool mixedExactRailAccepted = false;
                                    if (mixedRebuiltSection != null)
                                    {
                                        GeoPoint mixedRebuiltStart = mixedRebuiltSection.StartPoint;
                                        GeoPoint mixedRebuiltEnd = mixedRebuiltSection.EndPoint;
                                        // Start/end of the rebuilt section are matched to the
                                        // planar/support targets by whichever pairing has the
                                        // smaller summed distance, so a reversed section is still
                                        // accepted.
                                        double targetPermutationError =
                                            (mixedRebuiltStart | mixedPlanarPoint) + (mixedRebuiltEnd | mixedSupportPoint);
                                        double swappedPermutationError =
                                            (mixedRebuiltStart | mixedSupportPoint) + (mixedRebuiltEnd | mixedPlanarPoint);
                                        GeoPoint mixedRebuiltPlanarPole = targetPermutationError <= swappedPermutationError
                                            ? mixedRebuiltStart
                                            : mixedRebuiltEnd;
                                        GeoPoint mixedRebuiltSupportPole = targetPermutationError <= swappedPermutationError
                                            ? mixedRebuiltEnd
                                            : mixedRebuiltStart;
                                        mixedExactRailEndpointError = Math.Max(
                                            mixedRebuiltPlanarPole | mixedPlanarPoint,
                                            mixedRebuiltSupportPole | mixedSupportPoint);
                                        // The planar-paired end is measured against Support1's
                                        // surface and the support-paired end against Support2's.
                                        // The larger of the two must be within 10 tolerances.
                                        mixedExactRailSupportError = Math.Max(
                                            mixedPlanarWallRebuiltStripe.Support1.Surface.GetDistance(mixedRebuiltPlanarPole),
                                            mixedPlanarWallRebuiltStripe.Support2.Surface.GetDistance(mixedRebuiltSupportPole));
                                        mixedExactRailAccepted = double.IsFinite(mixedExactRailEndpointError) &&
                                            double.IsFinite(mixedExactRailSupportError) &&
                                            mixedExactRailEndpointError <= cornerTolerance * 20.0 &&
                                            mixedExactRailSupportError <= cornerTolerance * 10.0;
                                        if (mixedExactRailAccepted)
                                        {
                                            // Each validated point is the rebuilt end nearer its
                                            // target: the planar one nearer the old common-side
                                            // point, the support one nearer the wall station. Both
                                            // can pick the same end if one end is nearer to both
                                            // targets.
                                            mixedRebuiltPlanarValidated = (mixedRebuiltPlanarPole | mixedPlanarSectionPoint) <= (mixedRebuiltSupportPole | mixedPlanarSectionPoint)
                                                ? mixedRebuiltPlanarPole
                                                : mixedRebuiltSupportPole;
                                            mixedRebuiltSupportValidated = (mixedRebuiltPlanarPole | mixedWallPoint) <= (mixedRebuiltSupportPole | mixedWallPoint)
                                                ? mixedRebuiltPlanarPole
                                                : mixedRebuiltSupportPole;
                                        }
                                    }
                                    // The rebuilt endpoints are trusted if either the
                                    // circular-section test or the exact-rail test passed. Without
                                    // that, the endpoint error stays at MaxValue and the rebuild
                                    // is rejected.
                                    bool mixedRebuiltEndpointsKnown = mixedRebuiltSectionAccepted || mixedExactRailAccepted;
                                    // The endpoint error is the smallest distance from the wall
                                    // station to the validated support point or to either section
                                    // end. It passes whenever some end of the rebuilt section sits
                                    // on the station within 20 tolerances.
                                    double mixedRebuiltEndpointError = mixedRebuiltEndpointsKnown
                                        ? Math.Min(mixedRebuiltSupportValidated | mixedWallPoint,
                                            Math.Min(mixedRebuiltSection.StartPoint | mixedWallPoint, mixedRebuiltSection.EndPoint | mixedWallPoint))
                                        : double.MaxValue;
                                    // The validated planar point must lie on the common surface
                                    // and the validated support point on the planar wall, each
                                    // within 10 tolerances.
                                    double mixedRebuiltCommonSurfaceError = commonFace.Surface.GetDistance(mixedRebuiltPlanarValidated);
                                    double mixedRebuiltWallSurfaceError = mixedPlanarWallFace.Surface.GetDistance(mixedRebuiltSupportValidated);
                                    bool mixedRebuiltEndpointAccepted = mixedRebuildAccepted &&
                                        mixedRebuiltEndpointsKnown &&
                                        mixedRebuiltSection != null &&
                                        double.IsFinite(mixedRebuiltEndpointError) &&
                                        double.IsFinite(mixedRebuiltCommonSurfaceError) &&
                                        double.IsFinite(mixedRebuiltWallSurfaceError) &&
                                        mixedRebuiltEndpointError <= cornerTolerance * 20.0 &&
                                        mixedRebuiltCommonSurfaceError <= cornerTolerance * 10.0 &&
                                        mixedRebuiltWallSurfaceError <= cornerTolerance * 10.0;
                                    TraceFilletStructure("mixed curved wall OCCT rebuilt section validation endpoint=" +
                                        mixedRebuiltEndpointError.ToString("G17") +
                                        " commonSupport=" + mixedRebuiltCommonSurfaceError.ToString("G17") +
                                        " wallSupport=" + mixedRebuiltWallSurfaceError.ToString("G17") +
                                        " exactRailEndpoint=" + mixedExactRailEndpointError.ToString("G17") +
                                        " exactRailSupport=" + mixedExactRailSupportError.ToString("G17") +
                                        " circular=" + mixedRebuiltSectionAccepted.ToString() +
                                        " accepted=" + mixedRebuiltEndpointAccepted.ToString());
                                    // On acceptance this side's locals are replaced. On rejection
                                    // the whole corner is refused, rather than continuing with the
                                    // stripe that was not rebuilt.
                                    if (mixedRebuiltEndpointAccepted)
                                    {
                                        // Recorded originals are required here. A rebuilt stripe
                                        // without its original could not be swapped in later, so
                                        // the corner fails instead.
                                        if (!filletStripes.TryGetValue(firstSourceEdge, out IxviToFilletStripeData originalContactStripe) ||
                                            !filletStripes.TryGetValue(secondSourceEdge, out IxviToFilletStripeData originalOtherStripe))
                                        {
                                            return false;
                                        }
                                        // An original is stored only if none was stored by an
                                        // earlier rebuild in this call, so the first original kept
                                        // for each side survives every later rebuild.
                                        if (pendingFirstOriginalStripe == null)
                                        {
                                            pendingFirstOriginalStripe = originalContactStripe;
                                        }
                                        if (pendingSecondOriginalStripe == null)
                                        {
                                            pendingSecondOriginalStripe = originalOtherStripe;
                                        }
                                        // Only the side that was rebuilt gets the new stripe. The
                                        // other side keeps an earlier rebuild if there was one,
                                        // else its original.
                                        pendingFirstRebuiltStripe = mixedBuildingFirst
                                            ? mixedRebuiltStripe
                                            : (pendingFirstRebuiltStripe ?? originalContactStripe);
                                        pendingSecondRebuiltStripe = mixedBuildingFirst
                                            ? (pendingSecondRebuiltStripe ?? originalOtherStripe)
                                            : mixedRebuiltStripe;
                                        // The rebuilt raw point becomes the validated common-face
                                        // end and the pole becomes the validated wall end. The
                                        // other side's locals are left unchanged.
                                        if (mixedBuildingFirst)
                                        {
                                            firstStripeFace = mixedRebuiltStripe.StripeFace;
                                            firstSection = mixedRebuiltSection;
                                            firstCenter = mixedRebuiltCenter;
                                            firstRaw = mixedRebuiltPlanarValidated;
                                            firstPole = mixedRebuiltSupportValidated;
                                        }
                                        else
                                        {
                                            secondStripeFace = mixedRebuiltStripe.StripeFace;
                                            secondSection = mixedRebuiltSection;
                                            secondCenter = mixedRebuiltCenter;
                                            secondRaw = mixedRebuiltPlanarValidated;
                                            secondPole = mixedRebuiltSupportValidated;
                                        }
                                        TraceFilletStructure("mixed curved wall OCCT planar stripe rebuilt source=" + mixedPlanarWallSourceEdge.GetHashCode().ToString() +
                                            " common=" + mixedRebuiltPlanarValidated.ToString() + " pole=" + mixedRebuiltSupportValidated.ToString());
                                    }
                                    else
                                    {
                                        TraceFilletStructure("mixed curved wall OCCT planar stripe rebuild rejected: " + (mixedRebuildFailure ?? "section validation failed"));
                                        return false;
                                    }
                                }
                                else
                                {
                                    // Without a wall station nothing is rebuilt. The corner
                                    // continues with the current stripes rather than failing.
                                    TraceFilletStructure("mixed curved wall OCCT wall station unavailable: " + (mixedWallFailure ?? "unknown"));
                                }
                            }
                        }
                    }

                    // This second pass re-anchors the curved-wall stripe against the now-fixed
                    // planar side. The first candidate is the other side's pole, taken only when
                    // it lies on the stripe, the curved wall and the joint edge within one
                    // tolerance (score 0).
                    if (IxviToUseCurvedMixedWallFillet)
                    {
                        // The same exactly-one-cylinder test as in the pass above. This pass works
                        // on the stripe whose neighbour wall is the cylinder.
                        if (wallJointTopologyEdge?.Curve3D != null &&
                            (firstNeighbor.Surface is RalveLin.GeoObject.ICylinder) !=
                                (secondNeighbor.Surface is RalveLin.GeoObject.ICylinder))
                        {
                            RalveLin.GeoObject.Face inheritedMixedCurvedWall =
                                firstNeighbor.Surface is RalveLin.GeoObject.ICylinder ? firstNeighbor :
                                secondNeighbor.Surface is RalveLin.GeoObject.ICylinder ? secondNeighbor : null;
                            RalveLin.GeoObject.Face inheritedMixedPlanarWall =
                                firstNeighbor.Surface is RalveLin.GeoObject.PlaneSurface ? firstNeighbor :
                                secondNeighbor.Surface is RalveLin.GeoObject.PlaneSurface ? secondNeighbor : null;
                            // inheritedFirstContact is true when the cylinder wall is the first
                            // neighbour. It then selects the first side's source edge, stripe,
                            // pole, raw and section throughout this pass.
                            bool inheritedFirstContact = inheritedMixedCurvedWall == firstNeighbor;
                            Edge inheritedContactEdge = inheritedFirstContact
                                ? firstSourceEdge
                                : secondSourceEdge;
                            // A pending rebuild for that side is preferred, otherwise the recorded
                            // stripe. With neither, the rail below is null and the pass ends with
                            // only the "unavailable" trace.
                            IxviToFilletStripeData inheritedRebuiltStripe = inheritedFirstContact
                                ? pendingFirstRebuiltStripe
                                : pendingSecondRebuiltStripe;
                            if (inheritedRebuiltStripe == null)
                            {
                                filletStripes.TryGetValue(inheritedContactEdge, out inheritedRebuiltStripe);
                            }
                            Edge inheritedRail = inheritedRebuiltStripe == null ? null :
                                (inheritedRebuiltStripe.Support1 == inheritedMixedCurvedWall
                                    ? inheritedRebuiltStripe.TangentRailOnSupport1
                                    : inheritedRebuiltStripe.Support2 == inheritedMixedCurvedWall
                                        ? inheritedRebuiltStripe.TangentRailOnSupport2
                                        : null);
                            // The rail curve on the cylinder is the edge's own pcurve, cloned,
                            // when it has one. Otherwise the 3D rail is projected onto the
                            // cylinder within cornerTolerance. The joint edge's curve on the
                            // cylinder is obtained the same way.
                            RalveLin.Curve2D.ICurve2D inheritedRailPCurve = inheritedRail?.Curve2D(inheritedMixedCurvedWall)?.Clone() ??
                                inheritedMixedCurvedWall?.Surface.GetProjectedCurve(inheritedRail?.Curve3D, cornerTolerance);
                            RalveLin.Curve2D.ICurve2D inheritedJointPCurve = wallJointTopologyEdge
                                .Curve2D(inheritedMixedCurvedWall)?.Clone() ??
                                inheritedMixedCurvedWall?.Surface.GetProjectedCurve(wallJointTopologyEdge.Curve3D, cornerTolerance);
                            // The rebuild keeps this side's common point and section. The wall
                            // start point is this side's current pole, and extensions of crossing
                            // candidates are measured from it.
                            GeoPoint inheritedWallStartPoint = inheritedFirstContact ? firstPole : secondPole;
                            GeoPoint inheritedCommonPoint = inheritedFirstContact ? firstRaw : secondRaw;
                            RalveLin.GeoObject.ICurve inheritedCommonSection = inheritedFirstContact
                                ? firstSection
                                : secondSection;
                            bool alreadyExactInheritedStation = false;
                            GeoPoint inheritedExactStation = GeoPoint.Origin;
                            double inheritedExactScore = double.MaxValue;
                            // The first candidate station is the other side's current pole, tested
                            // against the stripe surface, the cylinder and the joint edge.
                            GeoPoint inheritedCommonFrom = inheritedFirstContact ? secondPole : firstPole;
                            RalveLin.Curve2D.GeoPoint2DWithParameter[] inheritedContactCrossings = null;
                            try
                            {
                                // Missing surfaces give MaxValue residuals, so the candidate is
                                // rejected instead of throwing.
                                double inheritedPlanarResidual = inheritedRebuiltStripe?.StripeFace?.Surface?.GetDistance(inheritedCommonFrom) ?? double.MaxValue;
                                double inheritedCurvedResidual = inheritedMixedCurvedWall?.Surface?.GetDistance(inheritedCommonFrom) ?? double.MaxValue;
                                // The joint residual is the 3D distance from that pole to the
                                // joint edge's curve. An exception anywhere here is traced and
                                // leaves the station unset.
                                double inheritedJointResidual = wallJointTopologyEdge.Curve3D.DistanceTo(inheritedCommonFrom);
                                bool inheritedCommonAccepted =
                                    double.IsFinite(inheritedPlanarResidual) &&
                                    double.IsFinite(inheritedCurvedResidual) &&
                                    double.IsFinite(inheritedJointResidual) &&
                                    inheritedPlanarResidual <= cornerTolerance &&
                                    inheritedCurvedResidual <= cornerTolerance &&
                                    inheritedJointResidual <= cornerTolerance;
                                TraceFilletStructure("mixed curved wall coordinated planar anchor point=" + inheritedCommonFrom.ToString() +
                                    " residuals=" + inheritedPlanarResidual.ToString("G17") + "/" +
                                    inheritedCurvedResidual.ToString("G17") + "/" + inheritedJointResidual.ToString("G17") +
                                    " accepted=" + inheritedCommonAccepted.ToString());
                                // A score of 0 cannot be beaten, and the crossing search below is
                                // skipped.
                                if (inheritedCommonAccepted)
                                {
                                    inheritedExactStation = inheritedCommonFrom;
                                    alreadyExactInheritedStation = true;
                                    inheritedExactScore = 0.0;
                                }
                            }
                            catch (Exception inheritedCommonException)
                            {
                                TraceFilletStructure("mixed curved wall coordinated planar anchor failed " +
                                    inheritedCommonException.GetType().Name + ": " + inheritedCommonException.Message);
                            }
                            try
                            {
                                // Crossings of the rail and joint curves on the cylinder are
                                // searched only when the other pole failed. An exception leaves
                                // the crossings null.
                                if (!alreadyExactInheritedStation)
                                {
                                    inheritedContactCrossings = inheritedRailPCurve != null
                                        ? inheritedRailPCurve.Intersect(inheritedJointPCurve)
                                        : null;
                                }
                            }
                            catch (Exception inheritedIntersectionException)
                            {
                                TraceFilletStructure("mixed curved wall coordinated contact intersection failed " +
                                    inheritedIntersectionException.GetType().Name + ": " + inheritedIntersectionException.Message);
                            }
                            if (inheritedContactCrossings != null && inheritedRebuiltStripe != null)
                            {
                                foreach (RalveLin.Curve2D.GeoPoint2DWithParameter crossing in inheritedContactCrossings)
                                {
                                    // Each crossing's uv is lifted onto the cylinder. The
                                    // extension is the candidate's distance from this side's pole.
                                    GeoPoint inheritedCandidate = inheritedMixedCurvedWall.Surface.PointAt(crossing.p);
                                    double extension = inheritedCandidate | inheritedWallStartPoint;
                                    double planarResidual = inheritedRebuiltStripe.StripeFace.Surface.GetDistance(inheritedCandidate);
                                    double jointResidual = wallJointTopologyEdge.Curve3D.DistanceTo(inheritedCandidate);
                                    GeoPoint2D candidateUv = crossing.p;
                                    // A crossing inside both pcurves' parameter ranges and inside
                                    // the curved face may exceed the |r|/2 extension limit. Any
                                    // other crossing must stay within it.
                                    bool insideIntersectedEdges = crossing.par1 >= 0.0 &&
                                        crossing.par1 <= 1.0 &&
                                        crossing.par2 >= 0.0 &&
                                        crossing.par2 <= 1.0 &&
                                        inheritedMixedCurvedWall.Contains(ref candidateUv, true);
                                    // Example with radius 2: a crossing 1.5 from the pole exceeds
                                    // the 1.0 limit. It passes only if both curve parameters lie
                                    // in [0, 1] and its uv lies inside the cylinder face.
                                    bool candidateAccepted = double.IsFinite(extension) &&
                                        double.IsFinite(planarResidual) &&
                                        double.IsFinite(jointResidual) &&
                                        (extension <= Math.Abs(radius) * 0.5 || insideIntersectedEdges) &&
                                        planarResidual <= cornerTolerance * 10.0 &&
                                        jointResidual <= cornerTolerance * 10.0;
                                    TraceFilletStructure("mixed curved wall coordinated contact candidate point=" +
                                        inheritedCandidate.ToString() + " extension=" + extension.ToString("G17") +
                                        " residuals=" + planarResidual.ToString("G17") + "/" + jointResidual.ToString("G17") +
                                        " accepted=" + candidateAccepted.ToString() +
                                        " parameters=" + crossing.par1.ToString("R") + "/" + crossing.par2.ToString("R") +
                                        " bounded=" + insideIntersectedEdges.ToString());
                                    if (candidateAccepted)
                                    {
                                        // Scores add the extension and both residuals, as in the
                                        // planar pass. A crossing must beat MaxValue, or a
                                        // previously kept crossing, strictly.
                                        double candidateScore = extension + planarResidual + jointResidual;
                                        if (candidateScore < inheritedExactScore)
                                        {
                                            inheritedExactScore = candidateScore;
                                            inheritedExactStation = inheritedCandidate;
                                            alreadyExactInheritedStation = true;
                                        }
                                    }
                                }
                            }
                            // Without a station, a stripe or a rail nothing is rebuilt, and the
                            // corner goes on with the current geometry.
                            if (!(alreadyExactInheritedStation && inheritedRebuiltStripe != null && inheritedRail != null))
                            {
                                TraceFilletStructure("mixed curved wall coordinated contact unavailable source=" +
                                    (inheritedContactEdge?.GetHashCode().ToString() ?? "null"));
                            }
                            else
                            {
                                // Whether the rail belongs to Support1 decides the anchor order,
                                // as in the planar pass. For a Support1 rail the station is the
                                // first anchor and the common point the second.
                                bool inheritedTangentIsFirst = inheritedRail == inheritedRebuiltStripe.TangentRailOnSupport1;
                                GeoPoint inheritedContactPoint = inheritedTangentIsFirst ? inheritedExactStation : inheritedCommonPoint;
                                GeoPoint inheritedSupportPoint = inheritedTangentIsFirst ? inheritedCommonPoint : inheritedExactStation;
                                // The extra face passed here is the planar wall. The planar pass
                                // passed the curved wall in that slot.
                                bool inheritedRebuilt = IxviToBuildFilletStripePairAtCornerAnchor(commonFace,
                                    inheritedContactEdge,
                                    inheritedRebuiltStripe,
                                    inheritedCommonSection,
                                    inheritedCommonPoint,
                                    inheritedExactStation,
                                    inheritedRail,
                                    out IxviToFilletStripeData inheritedFinalStripe,
                                    out RalveLin.GeoObject.ICurve inheritedFinalSection,
                                    out GeoPoint inheritedFinalPoleCenter,
                                    out string inheritedFailure,
                                    inheritedContactPoint,
                                    inheritedSupportPoint,
                                    inheritedMixedPlanarWall);
                                // A failed rebuild or a missing rebuilt section refuses the
                                // corner.
                                if (!inheritedRebuilt || inheritedFinalSection == null)
                                {
                                    TraceFilletStructure("mixed curved wall coordinated stripe rebuild rejected: " + (inheritedFailure ?? "section validation failed"));
                                    return false;
                                }
                                // The circle test supplies the rebuilt common and wall ends. For a
                                // rolling-ball stripe on a NURBS common face its verdict is
                                // replaced by the exact checks below.
                                bool inheritedSectionAccepted = TryCreateCornerSectionCircle(inheritedFinalSection,
                                    inheritedFinalPoleCenter,
                                    out GeoPoint inheritedRebuiltCommon,
                                    out GeoPoint inheritedRebuiltWall,
                                    cornerTolerance,
                                    jointVertex,
                                    commonFace);
                                // When a rolling-ball stripe meets a NURBS common face, the circle
                                // test is replaced by exact checks. Both endpoints and 33 samples
                                // along the section must lie within Precision.eps of the stripe.
                                if (inheritedFinalStripe.StripeFace.Surface is RollingBallFilletSurface &&
                                    commonFace.Surface is RalveLin.GeoObject.NurbsSurface)
                                {
                                    inheritedSectionAccepted = (inheritedRebuiltCommon | inheritedCommonPoint) <= Precision.eps &&
                                        (inheritedRebuiltWall | inheritedExactStation) <= Precision.eps;
                                    for (int sectionSample = 0; inheritedSectionAccepted && sectionSample <= 32; ++sectionSample)
                                    {
                                        inheritedSectionAccepted = inheritedFinalStripe.StripeFace.Surface.GetDistance(
                                            inheritedFinalSection.PointAt(sectionSample / 32.0)) <= Precision.eps;
                                    }
                                }
                                // A rejected section maps to MaxValue. The single test below
                                // therefore covers both a failed section and a wall end lying more
                                // than 10 tolerances from the station.
                                double inheritedWallResidual = inheritedSectionAccepted
                                    ? inheritedRebuiltWall | inheritedExactStation
                                    : double.MaxValue;
                                if (!double.IsFinite(inheritedWallResidual) || inheritedWallResidual > cornerTolerance * 10.0)
                                {
                                    TraceFilletStructure("mixed curved wall coordinated section residual=" + inheritedWallResidual.ToString("G17"));
                                    return false;
                                }
                                // Both source edges must still have recorded stripes, so the
                                // originals can be stored if none was stored yet.
                                if (!filletStripes.TryGetValue(firstSourceEdge, out IxviToFilletStripeData originalFirst) ||
                                    !filletStripes.TryGetValue(secondSourceEdge, out IxviToFilletStripeData originalSecond))
                                {
                                    return false;
                                }
                                if (pendingFirstOriginalStripe == null)
                                {
                                    pendingFirstOriginalStripe = originalFirst;
                                }
                                if (pendingSecondOriginalStripe == null)
                                {
                                    pendingSecondOriginalStripe = originalSecond;
                                }
                                // Only the cylinder side's pending rebuild and locals change. The
                                // other side keeps whatever the planar pass or an earlier rebuild
                                // left.
                                if (inheritedFirstContact)
                                {
                                    pendingFirstRebuiltStripe = inheritedFinalStripe;
                                    firstStripeFace = inheritedFinalStripe.StripeFace;
                                    firstSection = inheritedFinalSection;
                                    firstCenter = inheritedFinalPoleCenter;
                                    firstRaw = inheritedRebuiltCommon;
                                    firstPole = inheritedRebuiltWall;
                                }
                                else
                                {
                                    pendingSecondRebuiltStripe = inheritedFinalStripe;
                                    secondStripeFace = inheritedFinalStripe.StripeFace;
                                    secondSection = inheritedFinalSection;
                                    secondCenter = inheritedFinalPoleCenter;
                                    secondRaw = inheritedRebuiltCommon;
                                    secondPole = inheritedRebuiltWall;
                                }
                                TraceFilletStructure("mixed curved wall coordinated stripe rebuilt source=" + inheritedContactEdge.GetHashCode().ToString() +
                                    " common=" + inheritedRebuiltCommon.ToString() + " pole=" + inheritedRebuiltWall.ToString());
                            }
                        }
                    }

                    // The poles may have moved in the rebuilds above, so the wall uv points are
                    // recomputed and made periodic-consistent. Each joint uv is adjusted relative
                    // to its neighbouring pole uv, so the Line2D does not cross a seam.
                    firstWallUv = firstNeighbor.Surface.PositionOf(firstPole);
                    // The joint uvs are recomputed here with PositionOf, not
                    // IxviToFindWallJointUv. The first pole uv likewise comes from the possibly
                    // moved pole.
                    wallJointUv = firstNeighbor.Surface.PositionOf(wallJointPoint);
                    secondWallJointUv = secondNeighbor.Surface.PositionOf(wallJointPoint);
                    secondWallPoleUv = secondNeighbor.Surface.PositionOf(secondPole);
                    try
                    {
                        // The first pole uv is adjusted into the first wall's area extent, and
                        // then the joint uv into the period nearest that pole uv. The second wall
                        // uses the joint uv as its reference in the same way. An exception skips
                        // the remaining adjustments.
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(firstNeighbor.Surface,
                            firstNeighbor.Area.GetExtent(), ref firstWallUv);
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(firstNeighbor.Surface,
                            new BoundingRect(new GeoPoint2D[] { firstWallUv }), ref wallJointUv);
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(secondNeighbor.Surface,
                            secondNeighbor.Area.GetExtent(), ref secondWallJointUv);
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(secondNeighbor.Surface,
                            new BoundingRect(new GeoPoint2D[] { secondWallJointUv }), ref secondWallPoleUv);
                    }
                    catch { }
                    // The wall boundaries are rebuilt from the adjusted uvs, replacing the copies
                    // made before the mixed passes.
                    firstWallBoundarySection =
                        new RalveLin.GeoObject.SurfaceCurve(firstNeighbor.Surface,
                        new RalveLin.Curve2D.Line2D(firstWallUv, wallJointUv));
                    secondWallBoundarySection =
                        new RalveLin.GeoObject.SurfaceCurve(secondNeighbor.Surface,
                        new RalveLin.Curve2D.Line2D(secondWallJointUv, secondWallPoleUv));
                    // The same four end checks as before, now against the final poles and joint
                    // point.
                    double finalWallResidual = Math.Max(Math.Max(firstWallBoundarySection.StartPoint | firstPole,
                            firstWallBoundarySection.EndPoint | wallJointPoint),
                        Math.Max(secondWallBoundarySection.StartPoint | wallJointPoint,
                            secondWallBoundarySection.EndPoint | secondPole));
                    TraceFilletStructure("mixed curved wall final wall boundary residual=" + finalWallResidual.ToString("G17"));
                    // This final check is stricter than the first (one tolerance instead of 20),
                    // because these boundaries become real topology.
                    if (!double.IsFinite(finalWallResidual) || finalWallResidual > cornerTolerance)
                    {
                        return false;
                    }
                    // Both sections are cloned and oriented to start at their common-face point.
                    // Every Coons and ruled surface below relies on that shared start.
                    RalveLin.GeoObject.ICurve oriented1 = firstSection.Clone();
                    if ((oriented1.StartPoint | firstRaw) > (oriented1.EndPoint | firstRaw))
                    {
                        oriented1.Reverse();
                    }
                    RalveLin.GeoObject.ICurve oriented2 = secondSection.Clone();
                    if ((oriented2.StartPoint | secondRaw) > (oriented2.EndPoint | secondRaw))
                    {
                        oriented2.Reverse();
                    }
                    // uv2 is adjusted into the period nearest uv1, so the chord does not wrap
                    // around a seam.
                    GeoPoint2D uv1 = commonFace.Surface.PositionOf(firstRaw);
                    GeoPoint2D uv2 = commonFace.Surface.PositionOf(secondRaw);
                    var commonBounds = commonFace.Area.GetExtent();
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(commonFace.Surface, commonBounds, ref uv1);
                    var commonBounds2d = new BoundingRect(new GeoPoint2D[] { uv1 });
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(commonFace.Surface, commonBounds2d, ref uv2);
                    // commonChord is a builder field, not a local, so the uv chord between the
                    // raws remains on the builder after this call.
                    commonChord = uv2 - uv1;
                    // The common side's 3D length decides whether it has collapsed. With radius 2
                    // the collapse tolerance is 20·2e-5 = 4e-4, unless |r|·eps is larger.
                    double commonLengthMixed = firstRaw | secondRaw;
                    // A common side no longer than 20 tolerances counts as collapsed. A straight
                    // line between the two raws then stands in for the junction curve, and no
                    // pcurve is built.
                    double collapsedCommonTolerance = Math.Max(cornerTolerance * 20.0, Math.Abs(radius) * Precision.eps);
                    bool collapsedCommonBoundary = commonLengthMixed <= collapsedCommonTolerance;
                    TraceFilletStructure("mixed curved common boundary length=" + commonLengthMixed.ToString("G17") +
                        " collapsedTolerance=" + collapsedCommonTolerance.ToString("G17") +
                        " collapsed=" + collapsedCommonBoundary.ToString());
                    // commonPCurve stays null for a collapsed side. The later branches that share
                    // a common edge either skip it on collapse or test for null.
                    RalveLin.Curve2D.ICurve2D commonPCurve = null;
                    RalveLin.GeoObject.ICurve commonJunction;
                    if (collapsedCommonBoundary)
                    {
                        // A straight Line between the raws stands in for the junction. Its length
                        // is at most the collapse tolerance by construction.
                        RalveLin.GeoObject.Line sharedPoleBoundary = RalveLin.GeoObject.Line.Construct();
                        sharedPoleBoundary.SetTwoPoints(firstRaw, secondRaw);
                        commonJunction = sharedPoleBoundary;
                    }
                    else
                    {
                        // A null uv chord on a side that has not collapsed means both raws map to
                        // the same uv, and no Bezier can be built between them.
                        if (commonChord.IsNullVector())
                        {
                            return false;
                        }
                        GeoVector2D firstChordTangent;
                        GeoVector2D secondChordTangent;
                        // IxviToTryGetChordTangent2D gives each stripe's direction at its raw
                        // point in the common face's uv. Failure on either side refuses the
                        // corner.
                        if (!IxviToTryGetChordTangent2D(firstSourceEdge,
                                firstStripeFace,
                                firstRaw,
                                out firstChordTangent) ||
                            !IxviToTryGetChordTangent2D(secondSourceEdge,
                                secondStripeFace,
                                secondRaw,
                                out secondChordTangent))
                        {
                            return false;
                        }
                        firstChordTangent.Norm();
                        secondChordTangent.Norm();
                        // This is a cubic Bezier in uv with handles a third of the chord long
                        // along each stripe's tangent. With a chord of length 3, each inner
                        // control point lies 1 unit from its end. The junction then leaves each
                        // raw tangent to the stripe rail.
                        double controlLength = commonChord.Length / 3.0;
                        // Knots 0 and 1 with multiplicity 4 and degree 3 make a single cubic
                        // segment without weights, non-periodic, with parameters running from 0 to
                        // 1.
                        commonPCurve = new RalveLin.Curve2D.BSpline2D(
                            new GeoPoint2D[] { uv1, uv1 + controlLength * firstChordTangent, uv2 - controlLength * secondChordTangent, uv2 },
                            null,
                            new double[] { 0.0, 1.0 },
                            new int[] { 4, 4 },
                            3,
                            false,
                            0.0,
                            1.0);
                        // The junction is this 2D curve lifted onto the common surface, so it lies
                        // on the common face and its ends are the two raws.
                        commonJunction = new RalveLin.GeoObject.SurfaceCurve(commonFace.Surface, commonPCurve);
                    }
                    if (commonJunction == null)
                    {
                        return false;
                    }

                    // In the planar perimeter case with a collapsed common side, exactly one
                    // source edge owns the point corner. Equal ownership (neither or both being
                    // the inward edge) is rejected.
                    if (mixedConvexConcavePlanarPerimeterCandidate &&
                        firstNeighbor.Surface is RalveLin.GeoObject.PlaneSurface &&
                        secondNeighbor.Surface is RalveLin.GeoObject.PlaneSurface &&
                        collapsedCommonBoundary)
                    {
                        bool firstPointOwner = firstSourceEdge != mixedConvexConcaveInwardEndpointEdge;
                        bool secondPointOwner = secondSourceEdge != mixedConvexConcaveInwardEndpointEdge;
                        if (firstPointOwner == secondPointOwner)
                        {
                            return false;
                        }
                        // These tangents come from IxviToTryGetSourceEndpointNeighborhoodTangent,
                        // unlike the boundary tangents used in the overlap branch. Failure on
                        // either edge refuses the corner.
                        if (!IxviToTryGetSourceEndpointNeighborhoodTangent(firstSourceEdge,
                                out GeoVector pointFirstSourceDirection) ||
                            !IxviToTryGetSourceEndpointNeighborhoodTangent(secondSourceEdge,
                                out GeoVector pointSecondSourceDirection))
                        {
                            return false;
                        }

                        // Inward data belong to the owner side and outward data to the other side.
                        // The common hint is the midpoint of the two raws, which lie within the
                        // collapse tolerance of each other.
                        GeoVector mixedInwardDirection = firstPointOwner ? pointFirstSourceDirection : pointSecondSourceDirection;
                        GeoVector mixedOutwardDirection = firstPointOwner ? pointSecondSourceDirection : pointFirstSourceDirection;
                        GeoPoint mixedInwardPole = firstPointOwner ? firstPole : secondPole;
                        GeoPoint mixedOutwardPole = firstPointOwner ? secondPole : firstPole;
                        GeoPoint mixedCommonHint = new GeoPoint(firstRaw, secondRaw);

                        // Each normal is the vector from the point IxviToPointOnCurve returns for
                        // a pole to the pole itself. Its length serves as that side's radius and
                        // must exceed cornerTolerance.
                        GeoVector mixedFirstNormal = mixedInwardPole - IxviToPointOnCurve(mixedInwardPole);
                        GeoVector mixedSecondNormal = mixedOutwardPole - IxviToPointOnCurve(mixedOutwardPole);
                        double mixedInwardRadius = mixedFirstNormal.Length;
                        double mixedOutwardRadius = mixedSecondNormal.Length;
                        // The cosine is clamped as above so that Acos never yields NaN for nearly
                        // parallel or antiparallel tangents.
                        double mixedOpeningCosine = Math.Max(-1.0, Math.Min(1.0, mixedInwardDirection * mixedOutwardDirection));
                        double mixedOpeningAngle = Math.Acos(mixedOpeningCosine);
                        // sin θ near zero means the source tangents are nearly parallel or
                        // opposite. That case is refused together with degenerate radii.
                        double mixedSinOpening = Math.Sin(mixedOpeningAngle);
                        if (mixedInwardRadius <= cornerTolerance ||
                            mixedOutwardRadius <= cornerTolerance ||
                            mixedSinOpening <= Precision.eps)
                        {
                            return false;
                        }

                        // The section ellipse is centred one normal past the common hint. Its
                        // quarter arc from -π/2 to 0 runs from the common point to the inward
                        // pole.
                        GeoPoint mixedSectionCenter = mixedCommonHint + mixedFirstNormal;
                        // The section ellipse's major axis points from its centre to the inward
                        // pole and its minor axis from the common hint to the centre. Its point at
                        // -π/2 is the centre minus the minor axis, the hint, and at 0 it is the
                        // centre plus the major axis, the inward pole.
                        GeoVector mixedEllipseMajor = mixedInwardPole - mixedSectionCenter;
                        GeoVector mixedEllipseMinor = mixedSectionCenter - mixedCommonHint;
                        if (mixedEllipseMajor.IsNullVector() || mixedEllipseMinor.IsNullVector())
                        {
                            return false;
                        }
                        RalveLin.GeoObject.Ellipse mixedSectionEllipse = RalveLin.GeoObject.Ellipse.Construct();
                        mixedSectionEllipse.SetEllipseCenterAxis(mixedSectionCenter, mixedEllipseMajor, mixedEllipseMinor);
                        mixedSectionEllipse.StartParameter = -Math.PI / 2.0;
                        mixedSectionEllipse.SweepParameter = Math.PI / 2.0;

                        // The wall ellipse centre sits two normals behind the outward pole, so its
                        // minor axis (pole minus centre) is twice the outward normal.
                        GeoPoint mixedWallCenter = mixedOutwardPole - 2.0 * mixedSecondNormal;
                        // The major axis grows as the opening closes: 2r/sin θ. With r = 1 and θ =
                        // 90° it is 2, and with θ = 30° it is 4. sin θ was checked above
                        // Precision.eps, so the division is bounded.
                        double mixedWallMajorLength = 2.0 * Math.Abs(radius) / mixedSinOpening;
                        // The wall ellipse's major axis runs against the outward tangent with
                        // length 2r/sin θ. At parameter π/2 its point is the centre plus the minor
                        // axis, the outward pole, so that is where its arc ends.
                        GeoVector mixedWallMajor = -mixedWallMajorLength * mixedOutwardDirection;
                        GeoVector mixedWallMinor = mixedOutwardPole - mixedWallCenter;
                        // The wall ellipse starts where its parameter's cosine equals cos²(θ/2).
                        // For a 90° opening, cos(45°)² = 0.5, so the start parameter is acos(0.5)
                        // = π/3 and the sweep runs to π/2, covering π/6.
                        double mixedWallStartParameter = Math.Acos(Math.Max(-1.0, Math.Min(1.0, Math.Pow(Math.Cos(mixedOpeningAngle * 0.5), 2.0))));
                        // The arc runs from the cos²(θ/2) parameter to π/2 and ends at the outward
                        // pole.
                        RalveLin.GeoObject.Ellipse mixedWallEllipse = RalveLin.GeoObject.Ellipse.Construct();
                        mixedWallEllipse.SetEllipseCenterAxis(mixedWallCenter, mixedWallMajor, mixedWallMinor);
                        mixedWallEllipse.StartParameter = mixedWallStartParameter;
                        mixedWallEllipse.SweepParameter = Math.PI / 2.0 - mixedWallStartParameter;

                        // mixedCircleCenter is the wall ellipse's start point. Both wall curves
                        // meet there, and it is recorded as the setback point of both walls.
                        GeoPoint mixedCircleCenter = mixedWallEllipse.StartPoint;
                        GeoVector mixedCurvedEllipseTangent = mixedFirstNormal;
                        // Norm makes the normal a unit vector before it is mixed with the inward
                        // tangent, so both terms weigh the same in the start tangent of the cubic.
                        mixedCurvedEllipseTangent.Norm();
                        GeoVector mixedCircleTangent = -mixedInwardDirection - mixedCurvedEllipseTangent;
                        mixedCircleTangent.NormIfNotNull();
                        GeoVector mixedCircleInwardEnd = -mixedCurvedEllipseTangent;

                        // This cubic runs from the inward pole to the wall ellipse start. It is
                        // tangent to the bisector of the inward tangent and the curved-ellipse
                        // tangent at the pole, and leaves along the negated normal.
                        RalveLin.GeoObject.BSpline mixedNonCircularParabola = RalveLin.GeoObject.BSpline.Construct();
                        // ThroughPoints with two points, two tangents and degree 3 gives a single
                        // cubic. A false result refuses the corner.
                        if (!mixedNonCircularParabola.ThroughPoints(new GeoPoint[] { mixedInwardPole, mixedCircleCenter },
                                new GeoVector[] { mixedCircleTangent, mixedCircleInwardEnd },
                                3,
                                false))
                        {
                            return false;
                        }

                        RalveLin.GeoObject.ICurve mixedStandardInwardSection;
                        RalveLin.GeoObject.ICurve mixedStandardOutwardSection;
                        RalveLin.GeoObject.ICurve mixedPointWallBoundary;
                        RalveLin.GeoObject.ICurve mixedPointPoleBoundary;
                        // The four Coons sides are assigned by owner. The owner side uses the
                        // ellipse section, and the wall/pole boundaries swap with the wall ellipse
                        // reversed, so the loop stays consistently oriented.
                        if (firstPointOwner)
                        {
                            // With the first side as owner, the Coons sides are the section
                            // ellipse, the cubic, the reversed wall ellipse and the second
                            // stripe's oriented section.
                            mixedStandardInwardSection = (RalveLin.GeoObject.ICurve)mixedSectionEllipse.Clone();
                            mixedPointWallBoundary = (RalveLin.GeoObject.ICurve)mixedNonCircularParabola.Clone();
                            mixedPointPoleBoundary = (RalveLin.GeoObject.ICurve)mixedWallEllipse.Clone();
                            mixedPointPoleBoundary.Reverse();
                            mixedStandardOutwardSection = oriented2.Clone();
                        }
                        else
                        {
                            // With the second side as owner, the sides are the first stripe's
                            // oriented section, the reversed wall ellipse, the cubic and the
                            // section ellipse.
                            mixedStandardInwardSection = oriented1.Clone();
                            mixedPointWallBoundary = (RalveLin.GeoObject.ICurve)mixedWallEllipse.Clone();
                            mixedPointWallBoundary.Reverse();
                            mixedPointPoleBoundary =
                                (RalveLin.GeoObject.ICurve)mixedNonCircularParabola.Clone();
                            mixedStandardOutwardSection =
                                (RalveLin.GeoObject.ICurve)mixedSectionEllipse.Clone();
                        }

                        // The four curves are used in this order as Coons sides over the unit
                        // square. A null from Face.MakeFace refuses the corner.
                        RalveLin.GeoObject.Face mixedPointCornerFace = RalveLin.GeoObject.Face.MakeFace(
                            new CoonsBoundarySurface(mixedStandardInwardSection,
                                mixedPointWallBoundary,
                                mixedPointPoleBoundary,
                                mixedStandardOutwardSection),
                            new RalveLin.Shapes.SimpleShape(
                            RalveLin.Shapes.Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                        if (mixedPointCornerFace == null)
                        {
                            return false;
                        }
                        // The corner face copies the first stripe face's attributes, whichever
                        // side owns the corner.
                        mixedPointCornerFace.CopyAttributes(firstStripeFace);

                        IxviToFilletStripeData mixedPointStripe = firstPointOwner
                            ? pendingFirstRebuiltStripe
                            : pendingSecondRebuiltStripe;
                        RalveLin.GeoObject.Face mixedPointStripeFace = firstPointOwner ? firstStripeFace : secondStripeFace;
                        // The owner's stripe section is rebound to the section ellipse between the
                        // common hint and the inward pole, for the corner face's pcurve. Failure
                        // refuses the corner.
                        if (!IxviToRebindFilletStripeSectionForCornerPcurve(mixedPointStripeFace,
                                mixedPointStripe,
                                mixedSectionEllipse,
                                mixedCommonHint,
                                mixedInwardPole,
                                mixedPointCornerFace))
                        {
                            return false;
                        }

                        // Each wall gets the cubic if it is the owner's wall and the wall ellipse
                        // otherwise. Because ownership is exclusive, each curve goes to exactly
                        // one wall.
                        RalveLin.GeoObject.ICurve mixedFirstWallBoundary = firstPointOwner
                            ? (RalveLin.GeoObject.ICurve)mixedNonCircularParabola
                            : mixedWallEllipse;
                        RalveLin.GeoObject.ICurve mixedSecondWallBoundary = secondPointOwner
                            ? (RalveLin.GeoObject.ICurve)mixedNonCircularParabola
                            : mixedWallEllipse;
                        // The projections use tolerance 0.0. Both walls are planar here, so exact
                        // projection is expected; null rejects the corner.
                        RalveLin.Curve2D.ICurve2D mixedFirstWallPCurve = firstNeighbor.Surface.GetProjectedCurve(mixedFirstWallBoundary, 0.0);
                        RalveLin.Curve2D.ICurve2D mixedSecondWallPCurve = secondNeighbor.Surface.GetProjectedCurve(mixedSecondWallBoundary, 0.0);
                        if (mixedFirstWallPCurve == null || mixedSecondWallPCurve == null)
                        {
                            return false;
                        }
                        // The first wall boundary runs from firstPole to the shared corner point
                        // and the second from that point to secondPole. Each is attached with its
                        // own pcurve and label, and either failure refuses the corner.
                        if (!IxviToAttachPlanarPerimeterWallBoundary(firstNeighbor,
                                firstPole,
                                mixedCircleCenter,
                                mixedFirstWallPCurve,
                                "mixed-planar-four-boundary-first-wall",
                                mixedPointCornerFace) ||
                            !IxviToAttachPlanarPerimeterWallBoundary(secondNeighbor,
                                mixedCircleCenter,
                                secondPole,
                                mixedSecondWallPCurve,
                                "mixed-planar-four-boundary-second-wall",
                                mixedPointCornerFace))
                        {
                            return false;
                        }
                        // Both walls record the same setback point for this vertex. Later trimming
                        // of the wall faces reads these entries.
                        rollingSetbackPoints[(firstNeighbor, jointVertex)] = mixedCircleCenter;
                        rollingSetbackPoints[(secondNeighbor, jointVertex)] = mixedCircleCenter;
                        // Ownership tracking prefers the pending rebuilt stripes and falls back to
                        // the recorded ones, for each wall with its own pole.
                        IxviToFilletStripeData firstPointCornerStripe = pendingFirstRebuiltStripe;
                        IxviToFilletStripeData secondPointCornerStripe = pendingSecondRebuiltStripe;
                        if (firstPointCornerStripe == null)
                        {
                            filletStripes.TryGetValue(firstSourceEdge, out firstPointCornerStripe);
                        }
                        if (secondPointCornerStripe == null)
                        {
                            filletStripes.TryGetValue(secondSourceEdge, out secondPointCornerStripe);
                        }
                        IxviToTrackPlanarPerimeterCornerBoundary(firstNeighbor, firstSourceEdge, firstPointCornerStripe, firstPole);
                        IxviToTrackPlanarPerimeterCornerBoundary(secondNeighbor, secondSourceEdge, secondPointCornerStripe, secondPole);
                        // This route produces exactly one face. additionalCornerFace stays null.
                        cornerFace = mixedPointCornerFace;
                        additionalCornerFace = null;
                        TraceFilletStructure("mixed planar four-boundary transition created poles=" +
                            firstPole.ToString() + "/" + mixedCircleCenter.ToString() + "/" + secondPole.ToString() +
                            " common=" + firstRaw.ToString());
                        commitEdgeFaceMutations();
                        return true;
                    }

                    // An exact mixed route needs one cylinder and one plane as walls. It is
                    // skipped when the overlap branch found curved rails on both sides, because
                    // those use the standard setback.
                    bool exactMixedCandidate =
                        (firstNeighbor.Surface is RalveLin.GeoObject.ICylinder) != (secondNeighbor.Surface is RalveLin.GeoObject.ICylinder) &&
                        (firstNeighbor.Surface is RalveLin.GeoObject.PlaneSurface || secondNeighbor.Surface is RalveLin.GeoObject.PlaneSurface) &&
                        !allowStandardSetbackForMixedSupport;
                    TraceFilletStructure("mixed curved wall route collapsedCommonBoundary=" + collapsedCommonBoundary.ToString() +
                        " allowNonCircularSetback=" + allowNonCircularSetback.ToString() +
                        " hasWallSetbackPoint=" + hasTopologyWallJointPoint.ToString() +
                        " walls=" + (firstNeighbor.Surface?.GetType().Name ?? "null") + "/" + (secondNeighbor.Surface?.GetType().Name ?? "null") +
                        " exactCandidate=" + exactMixedCandidate.ToString());

                    // The mixed routes run when non-circular setbacks are allowed and no topology
                    // joint point was found, or for an exact plane/cylinder pair. Any path inside
                    // that does not return falls through to the miter fallback at the end of this
                    // block, which itself always returns.
                    if ((allowNonCircularSetback && !hasTopologyWallJointPoint) || exactMixedCandidate)
                    {
                        if (IxviToUseCurvedMixedWallFillet)
                        {
                            if (wallJointTopologyEdge?.Curve3D != null)
                            {
                                // The wall implementing ICylinder is the curved support. If
                                // neither does, it is null and the curved route below is skipped.
                                RalveLin.GeoObject.Face curvedWallSupport =
                                    firstNeighbor.Surface is RalveLin.GeoObject.ICylinder ? firstNeighbor :
                                    secondNeighbor.Surface is RalveLin.GeoObject.ICylinder ? secondNeighbor : null;
                                Edge curvedWallSourceEdge = curvedWallSupport == firstNeighbor ? firstSourceEdge : secondSourceEdge;
                                IxviToFilletStripeData curvedWallStripe = null;
                                // Without a recorded stripe for the cylinder's source edge the
                                // support is cleared. The dependent rail and pcurves then become
                                // null and the curved route is skipped.
                                if (curvedWallSupport == null || !filletStripes.TryGetValue(curvedWallSourceEdge, out curvedWallStripe))
                                {
                                    curvedWallSupport = null;
                                }
                                TraceFilletStructure("mixed curved wall candidate support=" + (curvedWallSupport?.Surface?.GetType().Name ?? "null") +
                                    " source=" + (curvedWallSourceEdge?.GetHashCode().ToString() ?? "null"));
                                // The rail on the curved support is chosen by matching the
                                // stripe's supports, and it is null when neither matches.
                                Edge curvedWallRail = curvedWallSupport == null ? null :
                                    curvedWallStripe.Support1 == curvedWallSupport ? curvedWallStripe.TangentRailOnSupport1 :
                                    curvedWallStripe.Support2 == curvedWallSupport ? curvedWallStripe.TangentRailOnSupport2 : null;
                                // Curves on the support come from the edges when present and
                                // otherwise from projecting the 3D curves. The null-conditional
                                // chain makes every missing piece end in null, which the check
                                // below catches.
                                RalveLin.Curve2D.ICurve2D curvedRailPCurve = curvedWallRail?.Curve2D(curvedWallSupport)?.Clone() ??
                                    curvedWallSupport?.Surface.GetProjectedCurve(curvedWallRail?.Curve3D, cornerTolerance);
                                RalveLin.Curve2D.ICurve2D curvedJointPCurve = wallJointTopologyEdge.Curve2D(curvedWallSupport)?.Clone() ??
                                    curvedWallSupport?.Surface.GetProjectedCurve(wallJointTopologyEdge.Curve3D, cornerTolerance);
                                if (curvedWallSupport != null && curvedRailPCurve != null && curvedJointPCurve != null)
                                {
                                    // IxviToCheckCurvedWallSection checks each oriented section
                                    // against its stripe face and pole on the curved support.
                                    // Either failure refuses the corner rather than falling back
                                    // to the miter.
                                    bool firstCurvedSectionValid = IxviToCheckCurvedWallSection(firstStripeFace, oriented1, firstPole, "first", curvedWallSupport);
                                    bool secondCurvedSectionValid = IxviToCheckCurvedWallSection(secondStripeFace, oriented2, secondPole, "second", curvedWallSupport);
                                    TraceFilletStructure("mixed curved wall OCCT section pair=" + firstCurvedSectionValid.ToString() + "/" + secondCurvedSectionValid.ToString());
                                    if (!firstCurvedSectionValid || !secondCurvedSectionValid)
                                    {
                                        return false;
                                    }
                                    TraceFilletStructure("mixed curved wall pcurves ready rail=" + curvedRailPCurve.GetType().FullName +
                                        " joint=" + curvedJointPCurve.GetType().Name +
                                        " rail endpoints=" + curvedRailPCurve.StartPoint.ToString() + "->" + curvedRailPCurve.EndPoint.ToString() +
                                        " joint endpoints=" + curvedJointPCurve.StartPoint.ToString() + "->" + curvedJointPCurve.EndPoint.ToString() +
                                        " rail3d=" + (curvedWallRail.Curve3D?.GetType().Name ?? "null"));
                                    ProjectedCurve projectedRail = curvedRailPCurve as ProjectedCurve;
                                    if (projectedRail != null)
                                    {
                                        RalveLin.GeoObject.ICurve trimmedRail = projectedRail.Curve3DFromParams;
                                        RalveLin.GeoObject.ICurve fullRail = projectedRail.Curve3D;
                                        TraceFilletStructure("mixed curved wall projected rail trimmed=" + trimmedRail.GetType().Name +
                                            " length=" + trimmedRail.Length.ToString("G17") +
                                            " full=" + fullRail.GetType().Name +
                                            " length=" + fullRail.Length.ToString("G17") +
                                            " trimmed endpoints=" + trimmedRail.StartPoint.ToString() + "->" + trimmedRail.EndPoint.ToString() +
                                            " full endpoints=" + fullRail.StartPoint.ToString() + "->" + fullRail.EndPoint.ToString() +
                                            " positions=" + fullRail.PositionOf(trimmedRail.StartPoint).ToString("G17") +
                                            "/" + fullRail.PositionOf(trimmedRail.EndPoint).ToString("G17"));
                                    }
                                    InterpolatedDualSurfaceCurve.ProjectedCurve interpolatedRail = curvedRailPCurve as InterpolatedDualSurfaceCurve.ProjectedCurve;
                                    if (interpolatedRail != null)
                                    {
                                        InterpolatedDualSurfaceCurve interpolatedRail3d = interpolatedRail.Curve3D;
                                        TraceFilletStructure("mixed curved wall interpolated rail surfaces=" + interpolatedRail3d.Surface1.GetType().Name +
                                            "/" + interpolatedRail3d.Surface2.GetType().Name +
                                            " onSurface1=" + interpolatedRail.IsOnSurface1.ToString() +
                                            " basePoints=" + interpolatedRail3d.BasePoints.Length.ToString() +
                                            " endpoints=" + interpolatedRail3d.StartPoint.ToString() + "->" + interpolatedRail3d.EndPoint.ToString());
                                        // The stripe/joint and rail/joint intersections and the
                                        // support-start projection below are trace-only
                                        // diagnostics, and their exceptions never stop the build.
                                        try
                                        {
                                            RalveLin.GeoObject.Face curvedStripeFace = curvedWallStripe.StripeFace;
                                            curvedStripeFace.Surface.Intersect(wallJointTopologyEdge.Curve3D,
                                                curvedStripeFace.Domain,
                                                out GeoPoint[] stripeJointHits,
                                                out GeoPoint2D[] stripeJointUvs,
                                                out double[] stripeJointParameters);
                                            TraceFilletStructure("mixed curved wall stripe/joint hits=" + (stripeJointHits?.Length.ToString() ?? "null"));
                                            if (stripeJointHits != null)
                                            {
                                                for (int hitIndex = 0; hitIndex < stripeJointHits.Length; ++hitIndex)
                                                {
                                                    GeoPoint stripeJointHit = stripeJointHits[hitIndex];
                                                    TraceFilletStructure("mixed curved wall stripe/joint hit[" + hitIndex.ToString() + "] point=" + stripeJointHit.ToString() +
                                                        " parameter=" + (stripeJointParameters != null && hitIndex < stripeJointParameters.Length ? stripeJointParameters[hitIndex].ToString("G17") : "-") +
                                                        " rail distances=" + (stripeJointHit | interpolatedRail3d.StartPoint).ToString("G17") +
                                                        "/" + (stripeJointHit | interpolatedRail3d.EndPoint).ToString("G17"));
                                                }
                                            }
                                        }
                                        catch (Exception stripeJointException)
                                        {
                                            TraceFilletStructure("mixed curved wall stripe/joint exception " + stripeJointException.GetType().Name + ": " + stripeJointException.Message);
                                        }
                                    }
                                    try
                                    {
                                        RalveLin.Curve2D.GeoPoint2DWithParameter[] terminationCandidates = curvedRailPCurve.Intersect(curvedJointPCurve);
                                        TraceFilletStructure("mixed curved wall exact termination candidates=" + (terminationCandidates?.Length.ToString() ?? "null"));
                                        if (terminationCandidates != null)
                                        {
                                            for (int terminationIndex = 0; terminationIndex < terminationCandidates.Length; ++terminationIndex)
                                            {
                                                RalveLin.Curve2D.GeoPoint2DWithParameter termination = terminationCandidates[terminationIndex];
                                                GeoPoint terminationPoint = curvedWallSupport.Surface.PointAt(termination.p);
                                                TraceFilletStructure("mixed curved wall exact termination[" + terminationIndex.ToString() + "] uv=" + termination.p.ToString() +
                                                    " parameters=" + termination.par1.ToString("G17") + "/" + termination.par2.ToString("G17") +
                                                    " point=" + terminationPoint.ToString() +
                                                    " pole distances=" + (terminationPoint | firstPole).ToString("G17") + "/" + (terminationPoint | secondPole).ToString("G17"));
                                            }
                                        }
                                    }
                                    catch (Exception terminationException)
                                    {
                                        TraceFilletStructure("mixed curved wall exact termination exception " + terminationException.GetType().Name + ": " + terminationException.Message);
                                    }
                                    // The poles' uvs on the curved support become the start and
                                    // end of the wall spline.
                                    GeoPoint2D curvedStartUv = curvedWallSupport.Surface.PositionOf(firstPole);
                                    GeoPoint2D curvedEndUv = curvedWallSupport.Surface.PositionOf(secondPole);
                                    try
                                    {
                                        double supportStartParameter = curvedJointPCurve.PositionOf(curvedStartUv);
                                        GeoPoint2D supportStartUv = curvedJointPCurve.PointAt(supportStartParameter);
                                        GeoPoint supportStartPoint = curvedWallSupport.Surface.PointAt(supportStartUv);
                                        TraceFilletStructure("mixed curved wall exact support start uv=" + supportStartUv.ToString() +
                                            " parameter=" + supportStartParameter.ToString("G17") +
                                            " point=" + supportStartPoint.ToString() +
                                            " poleDistance=" + (supportStartPoint | firstPole).ToString("G17") +
                                            " stripeResidual=" + firstStripeFace.Surface.GetDistance(supportStartPoint).ToString("G17") +
                                            " firstSectionResidual=" + firstSection.DistanceTo(supportStartPoint).ToString("G17"));
                                    }
                                    catch (Exception supportStartException)
                                    {
                                        TraceFilletStructure("mixed curved wall exact support start exception " + supportStartException.GetType().Name + ": " + supportStartException.Message);
                                    }
                                    TraceFilletStructure("mixed curved wall uv raw=" + curvedStartUv.ToString() + "->" + curvedEndUv.ToString());
                                    if (curvedWallSupport.Surface.IsUPeriodic &&
                                        double.IsFinite(curvedWallSupport.Surface.UPeriod) &&
                                        curvedWallSupport.Surface.UPeriod > Precision.eps)
                                    {
                                        // The end uv is shifted by whole periods to the copy
                                        // nearest the start. For example, start u = 0.1 and end u
                                        // = 6.2 with period 2π give end u ≈ -0.083, so the spline
                                        // takes the short way.
                                        curvedEndUv.x += Math.Round((curvedStartUv.x - curvedEndUv.x) / curvedWallSupport.Surface.UPeriod) * curvedWallSupport.Surface.UPeriod;
                                    }
                                    // The same whole-period shift is applied in v when the support
                                    // is v-periodic.
                                    if (curvedWallSupport.Surface.IsVPeriodic &&
                                        double.IsFinite(curvedWallSupport.Surface.VPeriod) &&
                                        curvedWallSupport.Surface.VPeriod > Precision.eps)
                                    {
                                        curvedEndUv.y += Math.Round((curvedStartUv.y - curvedEndUv.y) / curvedWallSupport.Surface.VPeriod) * curvedWallSupport.Surface.VPeriod;
                                    }
                                    // The rail curve belongs to the end at the curved wall's own
                                    // pole and the joint curve to the other end. If the cylinder
                                    // is the first neighbour, the spline leaves along the rail and
                                    // arrives along the joint edge; otherwise it is the other way
                                    // round.
                                    RalveLin.Curve2D.ICurve2D curvedStartPCurve = curvedWallSupport == firstNeighbor ? curvedRailPCurve : curvedJointPCurve;
                                    RalveLin.Curve2D.ICurve2D curvedEndPCurve = curvedWallSupport == secondNeighbor ? curvedRailPCurve : curvedJointPCurve;
                                    GeoVector2D curvedChord = curvedEndUv - curvedStartUv;
                                    // IxviToCurvedWallPCurveDirection gives each curve's direction
                                    // at the given uv. Its sign is fixed against the chord just
                                    // below.
                                    GeoVector2D curvedStartDirection = IxviToCurvedWallPCurveDirection(curvedStartPCurve, curvedStartUv, curvedWallSupport);
                                    GeoVector2D curvedEndDirection = IxviToCurvedWallPCurveDirection(curvedEndPCurve, curvedEndUv, curvedWallSupport);
                                    TraceFilletStructure("mixed curved wall directions raw=" + curvedStartDirection.ToString() + "/" + curvedEndDirection.ToString() +
                                        " chord=" + curvedChord.ToString() +
                                        " numeric=(" + curvedStartDirection.x.ToString("G17") + "," + curvedStartDirection.y.ToString("G17") +
                                        ")/(" + curvedEndDirection.x.ToString("G17") + "," + curvedEndDirection.y.ToString("G17") + ")");
                                    // Each tangent is flipped to point along the chord from start
                                    // to end. Cubic handles pointing backwards would make the
                                    // spline loop.
                                    if (curvedStartDirection * curvedChord < 0.0)
                                    {
                                        curvedStartDirection = -curvedStartDirection;
                                    }
                                    if (curvedEndDirection * curvedChord < 0.0)
                                    {
                                        curvedEndDirection = -curvedEndDirection;
                                    }
                                    // IxviToNormalizeCurvedWallDirection then rescales each
                                    // direction at its uv. A null result on either end skips the
                                    // spline and leads to the miter fallback.
                                    curvedStartDirection = IxviToNormalizeCurvedWallDirection(curvedStartUv, curvedStartDirection, curvedWallSupport);
                                    curvedEndDirection = IxviToNormalizeCurvedWallDirection(curvedEndUv, curvedEndDirection, curvedWallSupport);
                                    TraceFilletStructure("mixed curved wall directions unit=" + curvedStartDirection.ToString() + "/" + curvedEndDirection.ToString() +
                                        " numeric=(" + curvedStartDirection.x.ToString("G17") + "," + curvedStartDirection.y.ToString("G17") +
                                        ")/(" + curvedEndDirection.x.ToString("G17") + "," + curvedEndDirection.y.ToString("G17") +
                                        ") null=" + curvedStartDirection.IsNullVector().ToString() + "/" + curvedEndDirection.IsNullVector().ToString());
                                    if (!curvedStartDirection.IsNullVector() && !curvedEndDirection.IsNullVector())
                                    {
                                        double curvedPoleSpan = firstPole | secondPole;
                                        // The rail end gets a long handle (half the pole span) and
                                        // the joint end a short one (a sixth). With a span of 6
                                        // these are 3 and 1.
                                        double railHandle = curvedPoleSpan * 0.5;
                                        double jointHandle = curvedPoleSpan / 6.0;
                                        // Handle lengths follow which end carries the rail curve,
                                        // so the rail end always gets the long handle.
                                        double startHandle = curvedStartPCurve == curvedRailPCurve ? railHandle : jointHandle;
                                        double endHandle = curvedEndPCurve == curvedRailPCurve ? railHandle : jointHandle;
                                        TraceFilletStructure("mixed curved wall handles start=" + startHandle.ToString("G17") +
                                            " end=" + endHandle.ToString("G17") +
                                            " startDir=(" + curvedStartDirection.x.ToString("G17") + "," + curvedStartDirection.y.ToString("G17") +
                                            ") endDir=(" + curvedEndDirection.x.ToString("G17") + "," + curvedEndDirection.y.ToString("G17") + ")");
                                        // A single cubic Bezier in the support's uv from pole to
                                        // pole, with knots 0 and 1 of multiplicity 4, like the
                                        // common junction curve.
                                        RalveLin.Curve2D.ICurve2D curvedWallPCurve = new RalveLin.Curve2D.BSpline2D(
                                            new GeoPoint2D[] { curvedStartUv, curvedStartUv + startHandle * curvedStartDirection, curvedEndUv - endHandle * curvedEndDirection, curvedEndUv },
                                            null,
                                            new double[] { 0.0, 1.0 },
                                            new int[] { 4, 4 },
                                            3,
                                            false,
                                            0.0,
                                            1.0);
                                        TraceFilletStructure("mixed curved wall spline built controls=" +
                                            (curvedStartUv + startHandle * curvedStartDirection).ToString() + "/" +
                                            (curvedEndUv - endHandle * curvedEndDirection).ToString());
                                        // The boundary uses a clone of the spline.
                                        // curvedWallPCurve itself is kept for the support rail and
                                        // the wall-edge sharing below.
                                        RalveLin.GeoObject.ICurve curvedWallBoundary =
                                            new RalveLin.GeoObject.SurfaceCurve(curvedWallSupport.Surface, curvedWallPCurve.Clone());
                                        TraceFilletStructure("mixed curved wall surface curve built");
                                        // A collapsed common side leads to the point-corner
                                        // routes, and all of them return. Otherwise the code goes
                                        // on to the collapsed-wall test and the Coons transition.
                                        if (collapsedCommonBoundary)
                                        {
                                            // A collapsed common side makes this a point corner.
                                            // Candidates are tried in order: analytic direct
                                            // share, ruled lens, and finally a two-face split.
                                            bool supportAtFirst = curvedStartPCurve == curvedRailPCurve;
                                            // A second surface curve is built on the spline itself
                                            // and marked construction-only. An exception while
                                            // building it leaves it null, which refuses the
                                            // corner.
                                            RalveLin.GeoObject.ICurve supportRail = null;
                                            try
                                            {
                                                supportRail = new RalveLin.GeoObject.SurfaceCurve(curvedWallSupport.Surface, curvedWallPCurve);
                                                IxviToMarkConstructionOnlyRail(supportRail);
                                            }
                                            catch
                                            {
                                                supportRail = null;
                                            }
                                            if (supportRail == null)
                                            {
                                                TraceFilletStructure("mixed curved support construction rail missing");
                                                return false;
                                            }
                                            // The support rail is reversed if that brings its ends
                                            // closer to the poles. The summed end error must stay
                                            // within 40 tolerances.
                                            double supportRailResidual = (supportRail.StartPoint | firstPole) + (supportRail.EndPoint | secondPole);
                                            double reversedSupportRailResidual = (supportRail.StartPoint | secondPole) + (supportRail.EndPoint | firstPole);
                                            if (reversedSupportRailResidual < supportRailResidual)
                                            {
                                                supportRail.Reverse();
                                                supportRailResidual = reversedSupportRailResidual;
                                            }
                                            if (!double.IsFinite(supportRailResidual) || supportRailResidual > cornerTolerance * 40.0)
                                            {
                                                TraceFilletStructure("mixed curved support construction rail endpoints rejected residual=" + supportRailResidual.ToString("G17"));
                                                return false;
                                            }
                                            // These are working copies: the wall from the support
                                            // rail, the diagonal from the second section and the
                                            // left side from the first. Each is then reversed if
                                            // needed to start at its pole.
                                            RalveLin.GeoObject.ICurve pointWall = supportRail.Clone();
                                            RalveLin.GeoObject.ICurve pointDiagonal = oriented2.Clone();
                                            RalveLin.GeoObject.ICurve pointLeft = oriented1.Clone();
                                            if (pointWall == null || pointDiagonal == null || pointLeft == null)
                                            {
                                                return false;
                                            }
                                            IxviToMarkConstructionOnlyRail(pointWall);
                                            if ((pointWall.StartPoint | firstPole) > (pointWall.EndPoint | firstPole))
                                            {
                                                pointWall.Reverse();
                                            }
                                            if ((pointDiagonal.StartPoint | secondPole) > (pointDiagonal.EndPoint | secondPole))
                                            {
                                                pointDiagonal.Reverse();
                                            }
                                            if ((pointLeft.StartPoint | firstPole) > (pointLeft.EndPoint | firstPole))
                                            {
                                                pointLeft.Reverse();
                                            }
                                            // The three curves must close a triangle: wall from
                                            // first to second pole, both sections from their
                                            // poles, and the sections' far ends meeting.
                                            double pointCornerResidual = Math.Max(Math.Max(pointWall.StartPoint | firstPole, pointWall.EndPoint | secondPole),
                                                Math.Max(pointDiagonal.StartPoint | secondPole,
                                                    Math.Max(pointLeft.StartPoint | firstPole, pointDiagonal.EndPoint | pointLeft.EndPoint)));
                                            // Closure is checked against collapsedCommonTolerance.
                                            // Failure skips the direct share and the lens and goes
                                            // to the split fallback.
                                            if (double.IsFinite(pointCornerResidual) && pointCornerResidual <= collapsedCommonTolerance)
                                            {
                                                // wallSpan and commonSpan measure the gap between
                                                // the poles and between the sections' far ends. The
                                                // spreads from IxviToCurveSpread are only traced.
                                                double wallSpan = firstPole | secondPole;
                                                double commonSpan = pointDiagonal.EndPoint | pointLeft.EndPoint;
                                                double wallSpread = IxviToCurveSpread(pointWall);
                                                double leftSpread = IxviToCurveSpread(pointLeft);
                                                double diagonalSpread = IxviToCurveSpread(pointDiagonal);
                                                TraceFilletStructure("mixed curved point-corner route metrics wall=" + pointWall.GetType().Name +
                                                    " length=" + pointWall.Length.ToString("G17") +
                                                    " spread=" + wallSpread.ToString("G17") +
                                                    " endpoints=" + wallSpan.ToString("G17") +
                                                    " left=" + pointLeft.GetType().Name +
                                                    " length=" + pointLeft.Length.ToString("G17") +
                                                    " spread=" + leftSpread.ToString("G17") +
                                                    " diagonal=" + pointDiagonal.GetType().Name +
                                                    " length=" + pointDiagonal.Length.ToString("G17") +
                                                    " spread=" + diagonalSpread.ToString("G17"));
                                                // The lens applies when both the wall span and the
                                                // common span have collapsed. The corner is then
                                                // just the sliver between the two stripe sections.
                                                bool lensCollapsed = double.IsFinite(wallSpan) &&
                                                    double.IsFinite(commonSpan) &&
                                                    wallSpan <= collapsedCommonTolerance &&
                                                    commonSpan <= collapsedCommonTolerance;
                                                // A torus stripe meeting a rolling-ball stripe is
                                                // first tried as a shared section. Both stripes are
                                                // rebuilt at one exact torus iso-curve so no corner
                                                // face is needed, and true is returned with both out
                                                // faces null.
                                                if (lensCollapsed &&
                                                    pendingFirstRebuiltStripe?.StripeFace?.Surface != null &&
                                                    pendingSecondRebuiltStripe?.StripeFace?.Surface != null &&
                                                    ((pendingFirstRebuiltStripe.StripeFace.Surface is RalveLin.GeoObject.ToroidalSurface &&
                                                      pendingSecondRebuiltStripe.StripeFace.Surface is RollingBallFilletSurface) ||
                                                     (pendingSecondRebuiltStripe.StripeFace.Surface is RalveLin.GeoObject.ToroidalSurface &&
                                                      pendingFirstRebuiltStripe.StripeFace.Surface is RollingBallFilletSurface)))
                                                {
                                                    // The torus stripe's own section is the left copy
                                                    // when the first stripe is the torus and the
                                                    // diagonal copy otherwise.
                                                    bool firstIsTorus = pendingFirstRebuiltStripe.StripeFace.Surface is RalveLin.GeoObject.ToroidalSurface;
                                                    IxviToFilletStripeData torusStripe = firstIsTorus ? pendingFirstRebuiltStripe : pendingSecondRebuiltStripe;
                                                    RalveLin.GeoObject.ICurve torusSection = firstIsTorus ? pointLeft : pointDiagonal;
                                                    RalveLin.GeoObject.ICurve firstDirectSection = pointLeft;
                                                    RalveLin.GeoObject.ICurve secondDirectSection = pointDiagonal;
                                                    RalveLin.GeoObject.ToroidalSurface torusSurface = (RalveLin.GeoObject.ToroidalSurface)torusStripe.StripeFace.Surface;
                                                    bool directShareDone = false;
                                                    string directShareFailure = null;
                                                    try
                                                    {
                                                        // IxviToFindRecordedStripeSection finds each
                                                        // stripe's recorded section edge for a working
                                                        // section and reports its residual. Both must exist
                                                        // and stay within the direct tolerance.
                                                        Edge firstRecordedSection = IxviToFindRecordedStripeSection(pendingFirstRebuiltStripe,
                                                            pendingFirstRebuiltStripe.StripeFace,
                                                            firstDirectSection,
                                                            out _,
                                                            out double firstRecordedResidual,
                                                            out _);
                                                        Edge secondRecordedSection = IxviToFindRecordedStripeSection(pendingSecondRebuiltStripe,
                                                            pendingSecondRebuiltStripe.StripeFace,
                                                            secondDirectSection,
                                                            out _,
                                                            out double secondRecordedResidual,
                                                            out _);
                                                        // The direct-share tolerance is 20 corner tolerances
                                                        // or |r|·1e-5, whichever is larger. With radius 2
                                                        // that is 4e-4.
                                                        double directSectionTolerance = Math.Max(cornerTolerance * 20.0, Math.Abs(radius) * 1e-5);
                                                        if (firstRecordedSection == null || secondRecordedSection == null ||
                                                            firstRecordedResidual > directSectionTolerance ||
                                                            secondRecordedResidual > directSectionTolerance)
                                                        {
                                                            directShareFailure = "recorded stripe sections missing";
                                                        }
                                                        else
                                                        {
                                                            // The torus section is projected into the torus's uv
                                                            // with tolerance 0. A missing projection ends the
                                                            // direct share.
                                                            RalveLin.Curve2D.ICurve2D torusSectionPCurve = torusSurface.GetProjectedCurve(torusSection, 0.0);
                                                            if (torusSectionPCurve == null)
                                                            {
                                                                directShareFailure = "torus section projection missing";
                                                            }
                                                            else
                                                            {
                                                                GeoPoint torusSectionStart = torusSection.StartPoint;
                                                                GeoPoint torusSectionEnd = torusSection.EndPoint;
                                                                // Whichever section end lies closer to the common
                                                                // surface is taken as the common end. The other end
                                                                // fixes the iso-parameter.
                                                                bool startOnCommon = Math.Abs(commonFace.Surface.GetDistance(torusSectionStart)) <=
                                                                    Math.Abs(commonFace.Surface.GetDistance(torusSectionEnd));
                                                                GeoPoint torusOuterPoint = startOnCommon ? torusSectionEnd : torusSectionStart;
                                                                // The outer end's uv is moved into the period of the
                                                                // section curve's extent before one of its
                                                                // coordinates fixes the iso line. An exception keeps
                                                                // the unadjusted uv.
                                                                GeoPoint2D torusOuterUv = torusSurface.PositionOf(torusOuterPoint);
                                                                try
                                                                {
                                                                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(torusSurface, torusSectionPCurve.GetExtent(), ref torusOuterUv);
                                                                }
                                                                catch
                                                                {
                                                                }
                                                                // The iso direction is whichever uv coordinate
                                                                // changes more along the section pcurve. The other
                                                                // coordinate is held at the outer point's value.
                                                                bool sectionAlongV = Math.Abs(torusSectionPCurve.EndPoint.x - torusSectionPCurve.StartPoint.x) <=
                                                                    Math.Abs(torusSectionPCurve.EndPoint.y - torusSectionPCurve.StartPoint.y);
                                                                // Example: a section curve from (0.5, 1.0) to (0.52,
                                                                // 2.0) changes more in v. The iso line then keeps u
                                                                // at the outer point's u and runs v from 1.0 to 2.0.
                                                                double fixedParameter = sectionAlongV ? torusOuterUv.x : torusOuterUv.y;
                                                                double isoStart = sectionAlongV ? torusSectionPCurve.StartPoint.y : torusSectionPCurve.StartPoint.x;
                                                                double isoEnd = sectionAlongV ? torusSectionPCurve.EndPoint.y : torusSectionPCurve.EndPoint.x;
                                                                RalveLin.Curve2D.ICurve2D isoPCurve = sectionAlongV
                                                                    ? new RalveLin.Curve2D.Line2D(new GeoPoint2D(fixedParameter, isoStart), new GeoPoint2D(fixedParameter, isoEnd))
                                                                    : new RalveLin.Curve2D.Line2D(new GeoPoint2D(isoStart, fixedParameter), new GeoPoint2D(isoEnd, fixedParameter));
                                                                // Make3dCurve lifts the iso line onto the torus,
                                                                // giving the exact section to be shared by both
                                                                // stripes. A null result ends the direct share.
                                                                RalveLin.GeoObject.ICurve exactSection = torusSurface.Make3dCurve(isoPCurve);
                                                                if (exactSection == null)
                                                                {
                                                                    directShareFailure = "exact torus isoparameter missing";
                                                                }
                                                                else
                                                                {
                                                                    GeoPoint exactStart = exactSection.StartPoint;
                                                                    GeoPoint exactEnd = exactSection.EndPoint;
                                                                    // The exact section's ends are again split by
                                                                    // distance to the common surface into a common point
                                                                    // and a pole point.
                                                                    bool exactStartOnCommon = Math.Abs(commonFace.Surface.GetDistance(exactStart)) <=
                                                                        Math.Abs(commonFace.Surface.GetDistance(exactEnd));
                                                                    GeoPoint exactCommonPoint = exactStartOnCommon ? exactStart : exactEnd;
                                                                    GeoPoint exactPolePoint = exactStartOnCommon ? exactEnd : exactStart;
                                                                    string firstExactFailure = null;
                                                                    string secondExactFailure = null;
                                                                    // Both stripes are rebuilt to end at the exact
                                                                    // common and pole points, each at its own recorded
                                                                    // section. The && skips the second rebuild when the
                                                                    // first fails.
                                                                    if (IxviToRebuildStripeAtExactSection(firstSourceEdge,
                                                                            pendingFirstRebuiltStripe,
                                                                            firstRecordedSection,
                                                                            out IxviToFilletStripeData firstExactStripe,
                                                                            out RalveLin.GeoObject.ICurve firstExactSection,
                                                                            out firstExactFailure,
                                                                            exactCommonPoint,
                                                                            exactPolePoint) &&
                                                                        IxviToRebuildStripeAtExactSection(secondSourceEdge,
                                                                            pendingSecondRebuiltStripe,
                                                                            secondRecordedSection,
                                                                            out IxviToFilletStripeData secondExactStripe,
                                                                            out RalveLin.GeoObject.ICurve secondExactSection,
                                                                            out secondExactFailure,
                                                                            exactCommonPoint,
                                                                            exactPolePoint))
                                                                    {
                                                                        // Any stripe whose face is a
                                                                        // RollingBallFilletSurface is rebuilt once more at
                                                                        // the exact section. The second is skipped if the
                                                                        // first fails, and the last failure text is kept.
                                                                        bool rollingRebuilt = true;
                                                                        string rollingFailure = null;
                                                                        if (firstExactStripe.StripeFace.Surface is RollingBallFilletSurface)
                                                                        {
                                                                            rollingRebuilt = IxviToRebuildRollingStripeAtSection(firstExactStripe, exactSection, out firstExactStripe, out rollingFailure, directSectionTolerance);
                                                                        }
                                                                        if (rollingRebuilt && secondExactStripe.StripeFace.Surface is RollingBallFilletSurface)
                                                                        {
                                                                            rollingRebuilt = IxviToRebuildRollingStripeAtSection(secondExactStripe, exactSection, out secondExactStripe, out rollingFailure, directSectionTolerance);
                                                                        }
                                                                        if (!rollingRebuilt)
                                                                        {
                                                                            directShareFailure = "exact rolling Coons rebuild failed " + (rollingFailure ?? "unknown reason");
                                                                        }
                                                                        else
                                                                        {
                                                                            // After these rebuilds each stripe must again hold a
                                                                            // recorded section matching the exact one.
                                                                            Edge firstSharedSection = IxviToFindRecordedStripeSection(firstExactStripe,
                                                                                firstExactStripe.StripeFace,
                                                                                exactSection,
                                                                                out _,
                                                                                out double firstSharedResidual,
                                                                                out _);
                                                                            Edge secondSharedSection = IxviToFindRecordedStripeSection(secondExactStripe,
                                                                                secondExactStripe.StripeFace,
                                                                                exactSection,
                                                                                out _,
                                                                                out double secondSharedResidual,
                                                                                out _);
                                                                            // The share tolerance is the direct tolerance or
                                                                            // twice the worse residual, whichever is larger.
                                                                            // Residuals 1e-4 and 3e-4 with radius 2 give
                                                                            // max(4e-4, 6e-4) = 6e-4.
                                                                            double shareTolerance = Math.Max(directSectionTolerance, Math.Max(firstSharedResidual, secondSharedResidual) * 2.0);
                                                                            string shareFailure = null;
                                                                            Edge exactSharedEdge = null;
                                                                            // The residual checks still use
                                                                            // directSectionTolerance. Only
                                                                            // IxviToSharePreparedExactBoundary receives the
                                                                            // looser shareTolerance.
                                                                            if (firstSharedSection != null &&
                                                                                secondSharedSection != null &&
                                                                                firstSharedResidual <= directSectionTolerance &&
                                                                                secondSharedResidual <= directSectionTolerance &&
                                                                                IxviToSharePreparedExactBoundary(firstExactStripe.StripeFace,
                                                                                    firstSharedSection,
                                                                                    secondExactStripe.StripeFace,
                                                                                    secondSharedSection,
                                                                                    exactSection,
                                                                                    shareTolerance,
                                                                                    out exactSharedEdge,
                                                                                    out shareFailure))
                                                                            {
                                                                                // The shared edge is assigned to both stripes, the
                                                                                // pending fields switch to the exact stripes, and
                                                                                // the three working curves are retired, because no
                                                                                // corner face uses them.
                                                                                IxviToAssignSharedSectionEdge(firstExactStripe, firstSharedSection, exactSharedEdge);
                                                                                IxviToAssignSharedSectionEdge(secondExactStripe, secondSharedSection, exactSharedEdge);
                                                                                pendingFirstRebuiltStripe = firstExactStripe;
                                                                                pendingSecondRebuiltStripe = secondExactStripe;
                                                                                IxviToRetireConstructionRail(pointWall, "analytic-direct-stripe-share");
                                                                                IxviToRetireConstructionRail(pointLeft, "analytic-direct-stripe-share");
                                                                                IxviToRetireConstructionRail(pointDiagonal, "analytic-direct-stripe-share");
                                                                                commitEdgeFaceMutations();
                                                                                cornerFace = null;
                                                                                additionalCornerFace = null;
                                                                                directShareDone = true;
                                                                                TraceFilletStructure("mixed curved analytic direct stripe share " + exactSection.StartPoint.ToString() +
                                                                                    " -> " + exactSection.EndPoint.ToString() +
                                                                                    " residuals=" + firstSharedResidual.ToString("G17") + "/" + secondSharedResidual.ToString("G17"));
                                                                            }
                                                                            else
                                                                            {
                                                                                directShareFailure = "exact boundary sharing failed " + (shareFailure ??
                                                                                    ("section mismatch firstEdge=" + (firstSharedSection != null).ToString() +
                                                                                    " secondEdge=" + (secondSharedSection != null).ToString() +
                                                                                    " residuals=" + firstSharedResidual.ToString("G17") + "/" + secondSharedResidual.ToString("G17") +
                                                                                    " tolerance=" + directSectionTolerance.ToString("G17")));
                                                                            }
                                                                        }
                                                                    }
                                                                    else
                                                                    {
                                                                        directShareFailure = "exact stripe rebuild failed " + (firstExactFailure ?? "first") + "/" + (secondExactFailure ?? "second");
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                    catch (Exception directShareException)
                                                    {
                                                        directShareFailure = directShareException.GetType().Name + ": " + directShareException.Message;
                                                    }
                                                    // Success returns true without a corner face. A
                                                    // failure of any step above, including an exception,
                                                    // only traces a reason, and the lens route is tried
                                                    // next.
                                                    if (directShareDone)
                                                    {
                                                        return true;
                                                    }
                                                    TraceFilletStructure("mixed curved analytic direct stripe share rejected: " + (directShareFailure ?? "unknown reason"));
                                                }
                                                RalveLin.GeoObject.Face pointCornerFace = null;
                                                // When the environment variable is "1", lens rails
                                                // are rebuilt by arc length for
                                                // same-parameterisation. Otherwise the stripes'
                                                // recorded section edges are reused.
                                                bool rebuildLensRailsByArcLength = string.Equals(
                                                    Environment.GetEnvironmentVariable("IXVITO_FILLET_REBUILD_LENS_RAILS_BY_ARCLENGTH"),
                                                    "1",
                                                    StringComparison.Ordinal);
                                                // The lens sections and curves start empty. The
                                                // reversed flags default to true and are overwritten
                                                // by whichever finder runs.
                                                Edge firstLensSection = null;
                                                Edge secondLensSection = null;
                                                bool firstLensReversed = true;
                                                bool secondLensReversed = true;
                                                RalveLin.Curve2D.ICurve2D firstLensPCurve = null;
                                                RalveLin.Curve2D.ICurve2D secondLensPCurve = null;
                                                // The default lens route reuses the stripes'
                                                // recorded sections near the left and diagonal
                                                // copies. Any mismatch refuses the corner outright
                                                // instead of trying the split.
                                                if (lensCollapsed && !rebuildLensRailsByArcLength)
                                                {
                                                    firstLensSection = IxviToFindRecordedStripeSection(pendingFirstRebuiltStripe,
                                                        firstStripeFace,
                                                        pointLeft,
                                                        out firstLensReversed,
                                                        out double firstLensResidual,
                                                        out firstLensPCurve);
                                                    secondLensSection = IxviToFindRecordedStripeSection(pendingSecondRebuiltStripe,
                                                        secondStripeFace,
                                                        pointDiagonal,
                                                        out secondLensReversed,
                                                        out double secondLensResidual,
                                                        out secondLensPCurve);
                                                    // The lens tolerance is the largest of 20
                                                    // tolerances, eps·1000 and |r|·1e-6. With radius 2
                                                    // the first term, 4e-4, dominates.
                                                    double lensTolerance = Math.Max(cornerTolerance * 20.0, Math.Max(Precision.eps * 1000.0, Math.Abs(radius) * 1e-6));
                                                    if (firstLensSection == null || secondLensSection == null ||
                                                        firstLensPCurve == null || secondLensPCurve == null ||
                                                        firstLensResidual > lensTolerance || secondLensResidual > lensTolerance)
                                                    {
                                                        TraceFilletStructure("mixed curved lens recorded sections rejected residual=" +
                                                            firstLensResidual.ToString("G17") + "/" + secondLensResidual.ToString("G17"));
                                                        return false;
                                                    }
                                                    TraceFilletStructure("mixed curved lens recorded sections residual=" +
                                                        firstLensResidual.ToString("G17") + "/" + secondLensResidual.ToString("G17"));
                                                }
                                                if (lensCollapsed && rebuildLensRailsByArcLength)
                                                {
                                                    // The arc-length route finds sections with
                                                    // IxviToFindStripeSectionByArcLength and prepares
                                                    // same-parameter rails for them. Those rails then
                                                    // replace the left and diagonal curves used for the
                                                    // ruled face.
                                                    firstLensSection = IxviToFindStripeSectionByArcLength(firstStripeFace, pointLeft, out firstLensReversed, out double firstArcResidual);
                                                    secondLensSection = IxviToFindStripeSectionByArcLength(secondStripeFace, pointDiagonal, out secondLensReversed, out double secondArcResidual);
                                                    double arcLensTolerance = Math.Max(cornerTolerance * 20.0, Math.Max(Precision.eps * 1000.0, Math.Abs(radius) * 1e-6));
                                                    if (firstLensSection == null || secondLensSection == null ||
                                                        firstArcResidual > arcLensTolerance || secondArcResidual > arcLensTolerance ||
                                                        !IxviToPrepareSameParameterLensRail(firstLensSection, firstStripeFace, firstLensReversed, out RalveLin.GeoObject.ICurve firstArcRail, out firstLensPCurve) ||
                                                        !IxviToPrepareSameParameterLensRail(secondLensSection, secondStripeFace, secondLensReversed, out RalveLin.GeoObject.ICurve secondArcRail, out secondLensPCurve))
                                                    {
                                                        TraceFilletStructure("mixed curved lens SameParameter setup rejected residual=" +
                                                            firstArcResidual.ToString("G17") + "/" + secondArcResidual.ToString("G17"));
                                                        return false;
                                                    }
                                                    pointLeft = firstArcRail;
                                                    pointDiagonal = secondArcRail;
                                                    // Trace-only comparison of raw-parameter against
                                                    // arc-length stations on both rails, written to
                                                    // stderr.
                                                    if (string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_POINT_CORNER_LENS"), "1", StringComparison.Ordinal))
                                                    {
                                                        // The trace builds a 33-station polyline length
                                                        // table on each rail for IxviToPointAtArcLength.
                                                        // Nothing in it changes the rails.
                                                        GeoPoint[] leftStations = new GeoPoint[33];
                                                        GeoPoint[] diagonalStations = new GeoPoint[33];
                                                        double[] leftLengths = new double[33];
                                                        double[] diagonalLengths = new double[33];
                                                        leftStations[0] = pointLeft.PointAt(0.0);
                                                        diagonalStations[0] = pointDiagonal.PointAt(0.0);
                                                        for (int station = 1; station <= 32; ++station)
                                                        {
                                                            double stationParameter = station / 32.0;
                                                            leftStations[station] = pointLeft.PointAt(stationParameter);
                                                            diagonalStations[station] = pointDiagonal.PointAt(stationParameter);
                                                            leftLengths[station] = leftLengths[station - 1] + (leftStations[station - 1] | leftStations[station]);
                                                            diagonalLengths[station] = diagonalLengths[station - 1] + (diagonalStations[station - 1] | diagonalStations[station]);
                                                        }
                                                        for (int probe = 0; probe <= 8; ++probe)
                                                        {
                                                            double probeParameter = probe / 8.0;
                                                            GeoPoint leftRawPoint = pointLeft.PointAt(probeParameter);
                                                            GeoPoint diagonalRawPoint = pointDiagonal.PointAt(probeParameter);
                                                            GeoPoint leftArcPoint = IxviToPointAtArcLength(pointLeft, leftStations, leftLengths, probeParameter);
                                                            GeoPoint diagonalArcPoint = IxviToPointAtArcLength(pointDiagonal, diagonalStations, diagonalLengths, probeParameter);
                                                            Console.Error.WriteLine("mixed point-corner lens station=" + probeParameter.ToString("G17") +
                                                                " rawRail=" + (leftRawPoint | diagonalRawPoint).ToString("G17") +
                                                                " arcRail=" + (leftArcPoint | diagonalArcPoint).ToString("G17") +
                                                                " leftRawArcDelta=" + (leftRawPoint | leftArcPoint).ToString("G17") +
                                                                " diagonalRawArcDelta=" + (diagonalRawPoint | diagonalArcPoint).ToString("G17"));
                                                        }
                                                    }
                                                    // The ruled surface spans the two rails over the
                                                    // unit square.
                                                    RuledSurface arcLensSurface = new RuledSurface(pointLeft, pointDiagonal);
                                                    pointCornerFace = RalveLin.GeoObject.Face.MakeFace(arcLensSurface,
                                                        new RalveLin.Shapes.SimpleShape(
                                                        RalveLin.Shapes.Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                                                }
                                                // On the default route the ruled face uses the
                                                // working copies directly. The two flags exclude
                                                // each other, so only one of the two face
                                                // constructions runs.
                                                if (lensCollapsed && !rebuildLensRailsByArcLength)
                                                {
                                                    RuledSurface lensSurface = new RuledSurface(pointLeft, pointDiagonal);
                                                    pointCornerFace = RalveLin.GeoObject.Face.MakeFace(lensSurface,
                                                        new RalveLin.Shapes.SimpleShape(
                                                        RalveLin.Shapes.Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                                                }
                                                // If no lens face exists, because the spans did not
                                                // both collapse or MakeFace failed, the split
                                                // fallback below runs.
                                                if (lensCollapsed && pointCornerFace != null)
                                                {
                                                    string firstLensFailure = null;
                                                    string secondLensFailure = null;
                                                    // Each lens side is shared with its stripe face and
                                                    // pending stripe, using the section, orientation and
                                                    // curve found above. The || skips the second share
                                                    // when the first fails.
                                                    if (!IxviToShareLensSection(pointLeft,
                                                            firstLensSection,
                                                            firstLensReversed,
                                                            firstLensPCurve,
                                                            firstStripeFace,
                                                            pendingFirstRebuiltStripe,
                                                            out firstLensFailure,
                                                            pointCornerFace,
                                                            rebuildLensRailsByArcLength) ||
                                                        !IxviToShareLensSection(pointDiagonal,
                                                            secondLensSection,
                                                            secondLensReversed,
                                                            secondLensPCurve,
                                                            secondStripeFace,
                                                            pendingSecondRebuiltStripe,
                                                            out secondLensFailure,
                                                            pointCornerFace,
                                                            rebuildLensRailsByArcLength))
                                                    {
                                                        TraceFilletStructure("mixed curved lens section sharing rejected first=" + (firstLensFailure ?? "not-run") +
                                                            " second=" + (secondLensFailure ?? "not-run"));
                                                        return false;
                                                    }
                                                    pointCornerFace.CopyAttributes(firstStripeFace);
                                                    // The setback point recorded for the curved wall is
                                                    // the pole of the other side.
                                                    GeoPoint lensSetbackPoint = curvedWallSupport == firstNeighbor ? secondPole : firstPole;
                                                    rollingSetbackPoints[(curvedWallSupport, jointVertex)] = lensSetbackPoint;
                                                    cornerFace = pointCornerFace;
                                                    additionalCornerFace = null;
                                                    TraceFilletStructure("mixed curved point-corner " + (lensCollapsed ? "ruled lens" : "triangle") +
                                                        " created residual=" + pointCornerResidual.ToString("G17") +
                                                        " wallSpan=" + wallSpan.ToString("G17") +
                                                        " commonSpan=" + commonSpan.ToString("G17"));
                                                    commitEdgeFaceMutations();
                                                    return true;
                                                }
                                            }
                                            // Reached when closure failed, the spans had not both
                                            // collapsed, or no lens face was made. This route
                                            // splits the corner into a four-sided main face and a
                                            // triangular pole face joined by a miter line.
                                            TraceFilletStructure("mixed curved point-corner triangle rejected residual=" + pointCornerResidual.ToString("G17") + "; using split fallback");
                                            // The support section is the one belonging to the
                                            // stripe on the curved wall's side, and the other
                                            // section is the opposite one.
                                            RalveLin.GeoObject.ICurve supportSection = supportAtFirst ? oriented1.Clone() : oriented2.Clone();
                                            RalveLin.GeoObject.ICurve otherSection = supportAtFirst ? oriented2.Clone() : oriented1.Clone();
                                            RalveLin.GeoObject.ICurve wallRail = supportRail.Clone();
                                            if (wallRail == null)
                                            {
                                                return false;
                                            }
                                            IxviToMarkConstructionOnlyRail(wallRail);
                                            GeoPoint splitSupportPole = supportAtFirst ? firstPole : secondPole;
                                            GeoPoint splitOtherPole = supportAtFirst ? secondPole : firstPole;
                                            // The wall rail is made to start at the support pole.
                                            // Both sections are made to start at firstRaw, which
                                            // on a collapsed common side lies within tolerance of
                                            // secondRaw.
                                            if ((wallRail.StartPoint | splitSupportPole) > (wallRail.EndPoint | splitSupportPole))
                                            {
                                                wallRail.Reverse();
                                            }
                                            if ((supportSection.StartPoint | firstRaw) > (supportSection.EndPoint | firstRaw))
                                            {
                                                supportSection.Reverse();
                                            }
                                            if ((otherSection.StartPoint | firstRaw) > (otherSection.EndPoint | firstRaw))
                                            {
                                                otherSection.Reverse();
                                            }
                                            TraceFilletStructure("mixed curved split inputs supportAtFirst=" + supportAtFirst.ToString() +
                                                " supportPole=" + splitSupportPole.ToString() +
                                                " otherPole=" + splitOtherPole.ToString() +
                                                " supportSection=" + supportSection.GetType().Name + ":" + supportSection.StartPoint.ToString() + "->" + supportSection.EndPoint.ToString() +
                                                " otherSection=" + otherSection.GetType().Name + ":" + otherSection.StartPoint.ToString() + "->" + otherSection.EndPoint.ToString() +
                                                " wall=" + wallRail.GetType().Name + ":" + wallRail.StartPoint.ToString() + "->" + wallRail.EndPoint.ToString());
                                            // The split point lies at min(1.5·|r|, 55% of the
                                            // shorter of wall rail and other section) along both
                                            // curves, so the two pieces of each curve stay
                                            // proportionate.
                                            double splitLength = Math.Min(Math.Abs(radius) * 1.5, Math.Min(wallRail.Length, otherSection.Length) * 0.55);
                                            // Example: radius 2, wall rail length 5 and other
                                            // section length 3 give min(3, 1.65) = 1.65 along each
                                            // curve.
                                            double wallSplitParameter = IxviToParameterAtLength(wallRail, splitLength);
                                            double sectionSplitParameter = IxviToParameterAtLength(otherSection, splitLength);
                                            // Heads run from each curve's start to the split and
                                            // tails from the split to its end. Any null piece
                                            // refuses the corner.
                                            RalveLin.GeoObject.ICurve wallHead = IxviToTrimCurve(wallRail, 0.0, wallSplitParameter);
                                            RalveLin.GeoObject.ICurve wallTail = IxviToTrimCurve(wallRail, wallSplitParameter, 1.0);
                                            RalveLin.GeoObject.ICurve sectionHead = IxviToTrimCurve(otherSection, 0.0, sectionSplitParameter);
                                            RalveLin.GeoObject.ICurve sectionTail = IxviToTrimCurve(otherSection, sectionSplitParameter, 1.0);
                                            if (supportSection == null || wallHead == null || wallTail == null || sectionHead == null || sectionTail == null)
                                            {
                                                return false;
                                            }
                                            // Each head's end is the miter point on its curve, and
                                            // each tail is reversed if needed to start there.
                                            GeoPoint wallMiterPoint = wallHead.EndPoint;
                                            GeoPoint sectionMiterPoint = sectionHead.EndPoint;
                                            if ((wallTail.StartPoint | wallMiterPoint) > (wallTail.EndPoint | wallMiterPoint))
                                            {
                                                wallTail.Reverse();
                                            }
                                            if ((sectionTail.StartPoint | sectionMiterPoint) > (sectionTail.EndPoint | sectionMiterPoint))
                                            {
                                                sectionTail.Reverse();
                                            }
                                            // Both tails must end at the other pole within 20
                                            // tolerances, otherwise the triangle would not close.
                                            if ((wallTail.EndPoint | splitOtherPole) > cornerTolerance * 20.0 ||
                                                (sectionTail.EndPoint | splitOtherPole) > cornerTolerance * 20.0)
                                            {
                                                return false;
                                            }
                                            IxviToMarkConstructionOnlyRail(wallHead);
                                            IxviToMarkConstructionOnlyRail(wallTail);
                                            TraceFilletStructure("mixed curved split pieces wallHead=" + wallHead.StartPoint.ToString() + "->" + wallHead.EndPoint.ToString() +
                                                " wallTail=" + wallTail.StartPoint.ToString() + "->" + wallTail.EndPoint.ToString() +
                                                " sectionHead=" + sectionHead.StartPoint.ToString() + "->" + sectionHead.EndPoint.ToString() +
                                                " sectionTail=" + sectionTail.StartPoint.ToString() + "->" + sectionTail.EndPoint.ToString() +
                                                " incidence support-wall=" + (supportSection.EndPoint | wallHead.StartPoint).ToString("G17") +
                                                " wall-miter=" + (wallHead.EndPoint | wallMiterPoint).ToString("G17") +
                                                " miter-section=" + (sectionHead.EndPoint | sectionMiterPoint).ToString("G17") +
                                                " section-support=" + (sectionHead.StartPoint | supportSection.StartPoint).ToString("G17") +
                                                " tails-pole=" + (wallTail.EndPoint | splitOtherPole).ToString("G17") +
                                                "/" + (sectionTail.EndPoint | splitOtherPole).ToString("G17") +
                                                " tail-common=" + (wallTail.EndPoint | sectionTail.EndPoint).ToString("G17"));
                                            // The miter line joins the two split points. A miter
                                            // no longer than one tolerance refuses the corner.
                                            RalveLin.GeoObject.Line splitMiterLine = RalveLin.GeoObject.Line.Construct();
                                            splitMiterLine.SetTwoPoints(sectionMiterPoint, wallMiterPoint);
                                            if (splitMiterLine.Length <= cornerTolerance)
                                            {
                                                return false;
                                            }
                                            RalveLin.GeoObject.ICurve officialMainWall = wallHead.Clone();
                                            RalveLin.GeoObject.ICurve officialPoleWall = wallTail.Clone();
                                            if (officialMainWall == null || officialPoleWall == null)
                                            {
                                                return false;
                                            }
                                            // Copies of the split pieces become the official wall
                                            // rails. The construction-only originals are retired
                                            // before the faces are built, and any face still using
                                            // a construction curve is rejected below.
                                            IxviToUnmarkConstructionOnlyRail(officialMainWall);
                                            IxviToUnmarkConstructionOnlyRail(officialPoleWall);
                                            IxviToSetRailOrigin(officialMainWall, "mixed-official-main-wall");
                                            IxviToSetRailOrigin(officialPoleWall, "mixed-official-pole-wall");
                                            IxviToRetireConstructionRail(wallHead, "mixed-main-wall-officialized-before-face");
                                            IxviToRetireConstructionRail(wallTail, "mixed-pole-wall-officialized-before-face");
                                            IxviToRetireConstructionRail(wallRail, "mixed-unsplit-support-consumed-before-face");
                                            IxviToRetireConstructionRail(pointWall, "mixed-point-corner-helper-consumed-before-face");
                                            IxviToRetireConstructionRail(supportRail, "mixed-original-support-consumed-before-face");
                                            // The main face's sides are the support section, the
                                            // official main wall, the miter line and the section
                                            // head, over the unit square.
                                            CoonsBoundarySurface mainSurface = new CoonsBoundarySurface(supportSection, officialMainWall, splitMiterLine, sectionHead);
                                            RalveLin.GeoObject.Face mainFace = RalveLin.GeoObject.Face.MakeFace(mainSurface,
                                                new RalveLin.Shapes.SimpleShape(
                                                RalveLin.Shapes.Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                                            // The miter is cloned for the pole face and turned to
                                            // start at the wall split point.
                                            RalveLin.GeoObject.ICurve poleMiter = splitMiterLine.Clone() as RalveLin.GeoObject.ICurve;
                                            if (poleMiter == null)
                                            {
                                                return false;
                                            }
                                            if ((poleMiter.StartPoint | wallMiterPoint) > (poleMiter.EndPoint | wallMiterPoint))
                                            {
                                                poleMiter.Reverse();
                                            }
                                            // The triangular pole face is bounded by the miter,
                                            // the section tail and the official pole wall. The
                                            // main surface, the other stripe's surface and the
                                            // curved support are passed with them, and its domain
                                            // is the triangle (0,0), (1,0), (0,1).
                                            TriangularBoundarySurface poleSurface = new TriangularBoundarySurface(poleMiter,
                                                sectionTail,
                                                officialPoleWall,
                                                mainSurface,
                                                (supportAtFirst ? secondStripeFace : firstStripeFace).Surface,
                                                curvedWallSupport.Surface);
                                            RalveLin.GeoObject.Face poleFace = RalveLin.GeoObject.Face.MakeFace(poleSurface,
                                                new RalveLin.Shapes.SimpleShape(
                                                RalveLin.Shapes.Border.MakePolygon(new GeoPoint2D[] { new GeoPoint2D(0.0, 0.0), new GeoPoint2D(1.0, 0.0), new GeoPoint2D(0.0, 1.0) })));
                                            if (mainFace == null || poleFace == null)
                                            {
                                                return false;
                                            }
                                            bool mainUsesConstruction = IxviToFaceUsesConstructionBoundary(mainFace, out RalveLin.GeoObject.ICurve mainConstruction);
                                            bool poleUsesConstruction = IxviToFaceUsesConstructionBoundary(poleFace, out RalveLin.GeoObject.ICurve poleConstruction);
                                            if (mainUsesConstruction || poleUsesConstruction)
                                            {
                                                TraceFilletStructure("mixed corner rejected before topology: construction boundary reached Face main=" +
                                                    (mainConstruction?.GetType().Name ?? "none") + " pole=" + (poleConstruction?.GetType().Name ?? "none"));
                                                return false;
                                            }
                                            // Both split faces copy the first stripe face's
                                            // attributes.
                                            mainFace.CopyAttributes(firstStripeFace);
                                            poleFace.CopyAttributes(firstStripeFace);
                                            // IxviToFindMiterEdge locates the edge between the two
                                            // miter points on each face. Both must exist before
                                            // the faces can share it.
                                            Edge mainMiterEdge = IxviToFindMiterEdge(mainFace, sectionMiterPoint, wallMiterPoint);
                                            Edge poleMiterEdge = IxviToFindMiterEdge(poleFace, sectionMiterPoint, wallMiterPoint);
                                            if (mainMiterEdge == null || poleMiterEdge == null)
                                            {
                                                return false;
                                            }
                                            // The pole face's miter edge is replaced by the main
                                            // face's, matched in the vertex pairing with the
                                            // smaller total distance. The two faces then share one
                                            // edge.
                                            double miterDirect = (poleMiterEdge.Vertex1.Position | mainMiterEdge.Vertex1.Position) +
                                                (poleMiterEdge.Vertex2.Position | mainMiterEdge.Vertex2.Position);
                                            double miterSwapped = (poleMiterEdge.Vertex1.Position | mainMiterEdge.Vertex2.Position) +
                                                (poleMiterEdge.Vertex2.Position | mainMiterEdge.Vertex1.Position);
                                            if (!poleFace.ReplaceEdgeKnownDirection(poleMiterEdge,
                                                    mainMiterEdge,
                                                    miterDirect <= miterSwapped,
                                                    true,
                                                    cornerTolerance * 20.0,
                                                    false,
                                                    null,
                                                    true))
                                            {
                                                return false;
                                            }
                                            string mainWallFailure = null;
                                            string poleWallFailure = null;
                                            // Each face's wall piece is attached to the curved
                                            // support between its end points. The main face runs
                                            // from the support pole to the wall miter point, and
                                            // the pole face from there to the other pole.
                                            if (!IxviToAttachCurvedWallBoundary(mainFace, officialMainWall, splitSupportPole, wallMiterPoint, out _, out mainWallFailure, curvedWallSupport) ||
                                                !IxviToAttachCurvedWallBoundary(poleFace, officialPoleWall, wallMiterPoint, splitOtherPole, out _, out poleWallFailure, curvedWallSupport))
                                            {
                                                TraceFilletStructure("mixed curved split physical wall rejected main=" + (mainWallFailure ?? "ok") +
                                                    " pole=" + (poleWallFailure ?? "ok"));
                                                return false;
                                            }
                                            // As on the lens route, the setback point stored for
                                            // the curved wall is the other side's pole.
                                            GeoPoint splitSetbackPoint = curvedWallSupport == firstNeighbor ? secondPole : firstPole;
                                            rollingSetbackPoints[(curvedWallSupport, jointVertex)] = splitSetbackPoint;
                                            // Within the mixed routes this is the only one that
                                            // fills both out faces.
                                            cornerFace = mainFace;
                                            additionalCornerFace = poleFace;
                                            TraceFilletStructure("mixed curved split transition created support=" + splitSupportPole.ToString() +
                                                " other=" + splitOtherPole.ToString() +
                                                " wallSplit=" + wallSplitParameter.ToString("G17") +
                                                " sectionSplit=" + sectionSplitParameter.ToString("G17"));
                                            commitEdgeFaceMutations();
                                            return true;
                                        }
                                        // A common side that did not collapse can still have
                                        // collapsed poles. A collapsed wall side then yields a
                                        // triangle made of the common junction and both sections.
                                        double curvedWallSpan = firstPole | secondPole;
                                        double collapsedWallTolerance = Math.Max(cornerTolerance * 20.0, Math.Abs(radius) * Precision.eps);
                                        bool collapsedWall = curvedWallSpan <= collapsedWallTolerance;
                                        TraceFilletStructure("mixed curved wall boundary length=" + curvedWallSpan.ToString("G17") +
                                            " collapsedTolerance=" + collapsedWallTolerance.ToString("G17") +
                                            " collapsed=" + collapsedWall.ToString());
                                        if (collapsedWall)
                                        {
                                            RalveLin.GeoObject.ICurve triangleCommon = commonJunction.Clone();
                                            RalveLin.GeoObject.ICurve triangleSecond = oriented2.Clone();
                                            RalveLin.GeoObject.ICurve triangleFirst = oriented1.Clone();
                                            if (triangleCommon == null || triangleSecond == null || triangleFirst == null)
                                            {
                                                return false;
                                            }
                                            // All three curves are oriented from the raw points:
                                            // the junction from firstRaw, and each section from
                                            // its own raw.
                                            if ((triangleCommon.StartPoint | firstRaw) > (triangleCommon.EndPoint | firstRaw))
                                            {
                                                triangleCommon.Reverse();
                                            }
                                            if ((triangleSecond.StartPoint | secondRaw) > (triangleSecond.EndPoint | secondRaw))
                                            {
                                                triangleSecond.Reverse();
                                            }
                                            if ((triangleFirst.StartPoint | firstRaw) > (triangleFirst.EndPoint | firstRaw))
                                            {
                                                triangleFirst.Reverse();
                                            }
                                            // Closure requires the junction to run from firstRaw
                                            // to secondRaw and the sections' far ends to meet, all
                                            // within collapsedWallTolerance.
                                            double triangleResidual = Math.Max(Math.Max(triangleCommon.StartPoint | firstRaw, triangleCommon.EndPoint | secondRaw),
                                                Math.Max(triangleSecond.StartPoint | secondRaw,
                                                    Math.Max(triangleFirst.StartPoint | firstRaw, triangleSecond.EndPoint | triangleFirst.EndPoint)));
                                            if (!double.IsFinite(triangleResidual) || triangleResidual > collapsedWallTolerance)
                                            {
                                                TraceFilletStructure("mixed curved collapsed-wall triangle rejected residual=" + triangleResidual.ToString("G17"));
                                                return false;
                                            }
                                            // The triangle's sides are the junction, the second
                                            // section and the first section, each given with its
                                            // adjacent surface: common, second stripe, first
                                            // stripe.
                                            TriangularBoundarySurface triangleSurface = new TriangularBoundarySurface(triangleCommon,
                                                triangleSecond,
                                                triangleFirst,
                                                commonFace.Surface,
                                                secondStripeFace.Surface,
                                                firstStripeFace.Surface);
                                            RalveLin.GeoObject.Face collapsedWallFace = RalveLin.GeoObject.Face.MakeFace(triangleSurface,
                                                new RalveLin.Shapes.SimpleShape(
                                                RalveLin.Shapes.Border.MakePolygon(new GeoPoint2D[] { new GeoPoint2D(0.0, 0.0), new GeoPoint2D(1.0, 0.0), new GeoPoint2D(0.0, 1.0) })));
                                            if (collapsedWallFace == null)
                                            {
                                                return false;
                                            }
                                            collapsedWallFace.CopyAttributes(firstStripeFace);
                                            // The provisional common edge is the one between the
                                            // raws. Sharing it with the common face needs the
                                            // Bezier curve, which exists here because the common
                                            // side did not collapse.
                                            Edge provisionalCommonEdge = IxviToFindCollapsedWallEdge(firstRaw, secondRaw, null, collapsedWallFace);
                                            string collapsedCommonFailure = null;
                                            Edge sharedCommonEdge = null;
                                            if (provisionalCommonEdge == null ||
                                                commonPCurve == null ||
                                                !IxviToFilletReplaceEdgeToBoundary(provisionalCommonEdge,
                                                    collapsedWallFace,
                                                    commonFace,
                                                    commonPCurve,
                                                    cornerTolerance,
                                                    out sharedCommonEdge,
                                                    out collapsedCommonFailure,
                                                    false,
                                                    null))
                                            {
                                                TraceFilletStructure("mixed curved collapsed-wall common boundary rejected: " + (collapsedCommonFailure ?? "not found"));
                                                return false;
                                            }
                                            // The orientation is chosen by comparing direct and
                                            // swapped vertex pairings, as in every
                                            // ReplaceEdgeKnownDirection call here.
                                            double collapsedDirect = (provisionalCommonEdge.Vertex1.Position | sharedCommonEdge.Vertex1.Position) +
                                                (provisionalCommonEdge.Vertex2.Position | sharedCommonEdge.Vertex2.Position);
                                            double collapsedSwapped = (provisionalCommonEdge.Vertex1.Position | sharedCommonEdge.Vertex2.Position) +
                                                (provisionalCommonEdge.Vertex2.Position | sharedCommonEdge.Vertex1.Position);
                                            if (!collapsedWallFace.ReplaceEdgeKnownDirection(provisionalCommonEdge,
                                                    sharedCommonEdge,
                                                    collapsedDirect <= collapsedSwapped,
                                                    true,
                                                    cornerTolerance * 20.0,
                                                    true,
                                                    null,
                                                    true))
                                            {
                                                return false;
                                            }
                                            // The common-face pcurve is stored reversed. The edge
                                            // is used in the opposite sense on the common face
                                            // than on the corner face.
                                            RalveLin.Curve2D.ICurve2D reversedCommonPCurve = sharedCommonEdge.Curve2D(commonFace)?.Clone();
                                            if (reversedCommonPCurve == null)
                                            {
                                                return false;
                                            }
                                            reversedCommonPCurve.Reverse();
                                            if (sharedCommonEdge.PrimaryFace == commonFace)
                                            {
                                                sharedCommonEdge.SetPrimary(commonFace, reversedCommonPCurve, false);
                                            }
                                            else if (sharedCommonEdge.SecondaryFace == commonFace)
                                            {
                                                sharedCommonEdge.SetSecondary(commonFace, reversedCommonPCurve, false);
                                            }
                                            else
                                            {
                                                return false;
                                            }
                                            // tangentialIntersectionEdges maps each shared edge to
                                            // the pair of faces it joins. Every successful edge
                                            // share in this method adds such an entry.
                                            tangentialIntersectionEdges[sharedCommonEdge] =
                                                new Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(commonFace, collapsedWallFace);
                                            // Exact section sharing needs the rebuilt stripes to
                                            // be the same faces as the current stripe faces.
                                            if (pendingFirstRebuiltStripe == null ||
                                                pendingSecondRebuiltStripe == null ||
                                                pendingFirstRebuiltStripe.StripeFace != firstStripeFace ||
                                                pendingSecondRebuiltStripe.StripeFace != secondStripeFace)
                                            {
                                                TraceFilletStructure("mixed curved collapsed-wall exact section sharing rejected: rebuilt stripes unavailable");
                                                return false;
                                            }
                                            string firstCollapsedFailure = null;
                                            string secondCollapsedFailure = null;
                                            Edge firstCollapsedBoundary = null;
                                            Edge secondCollapsedBoundary = null;
                                            // The first section is shared before the second. A
                                            // failure of the first leaves the second unrun, with a
                                            // null failure text that is traced as "ok".
                                            bool firstCollapsedShared = IxviToShareCollapsedWallSection(firstStripeFace,
                                                pendingFirstRebuiltStripe,
                                                firstSection,
                                                firstRaw,
                                                firstPole,
                                                out firstCollapsedBoundary,
                                                out firstCollapsedFailure,
                                                collapsedWallTolerance,
                                                collapsedWallFace);
                                            bool secondCollapsedShared = firstCollapsedShared && IxviToShareCollapsedWallSection(secondStripeFace,
                                                pendingSecondRebuiltStripe,
                                                secondSection,
                                                secondRaw,
                                                secondPole,
                                                out secondCollapsedBoundary,
                                                out secondCollapsedFailure,
                                                collapsedWallTolerance,
                                                collapsedWallFace);
                                            if (!firstCollapsedShared || !secondCollapsedShared)
                                            {
                                                TraceFilletStructure("mixed curved collapsed-wall exact section sharing rejected first=" + (firstCollapsedFailure ?? "ok") +
                                                    " second=" + (secondCollapsedFailure ?? "ok"));
                                                return false;
                                            }
                                            TraceFilletStructure("mixed curved collapsed-wall all three boundaries shared exactly");
                                            GeoPoint collapsedSetbackPoint = curvedWallSupport == firstNeighbor ? secondPole : firstPole;
                                            rollingSetbackPoints[(curvedWallSupport, jointVertex)] = collapsedSetbackPoint;
                                            cornerFace = collapsedWallFace;
                                            additionalCornerFace = null;
                                            TraceFilletStructure("mixed curved collapsed-wall triangle created common=" + firstRaw.ToString() + "->" + secondRaw.ToString() +
                                                " poleResidual=" + curvedWallSpan.ToString("G17"));
                                            commitEdgeFaceMutations();
                                            // Provenance is recorded only after commit, mapping
                                            // each collapsed boundary to its source edge.
                                            collapsedTerminalBoundarySources[firstCollapsedBoundary] = firstSourceEdge;
                                            collapsedTerminalBoundarySources[secondCollapsedBoundary] = secondSourceEdge;
                                            TraceFilletStructure("mixed curved collapsed-wall provenance recorded first=" +
                                                firstCollapsedBoundary.GetHashCode().ToString() + "/" + firstSourceEdge.GetHashCode().ToString() +
                                                " second=" + secondCollapsedBoundary.GetHashCode().ToString() + "/" + secondSourceEdge.GetHashCode().ToString() +
                                                " count=" + collapsedTerminalBoundarySources.Count.ToString());
                                            return true;
                                        }
                                        // The transition is a Coons patch whose sides are the
                                        // first section, the wall spline, the second section and
                                        // the common junction, over the unit square.
                                        RalveLin.GeoObject.ISurface transitionSurface = new CoonsBoundarySurface(oriented1, curvedWallBoundary, oriented2, commonJunction);
                                        RalveLin.Shapes.SimpleShape transitionShape = new RalveLin.Shapes.SimpleShape(
                                            RalveLin.Shapes.Border.MakeRectangle(0.0, 1.0, 0.0, 1.0));
                                        TraceFilletStructure("mixed curved wall coons built collapsed=" + collapsedCommonBoundary.ToString());
                                        RalveLin.GeoObject.Face curvedTransitionFace = RalveLin.GeoObject.Face.MakeFace(transitionSurface, transitionShape);
                                        TraceFilletStructure("mixed curved wall make-face result=" + (curvedTransitionFace != null).ToString());
                                        if (curvedTransitionFace != null)
                                        {
                                            TraceFilletStructure("mixed curved wall face created boundary=" + curvedWallBoundary.StartPoint.ToString() +
                                                "->" + curvedWallBoundary.EndPoint.ToString());
                                            curvedTransitionFace.CopyAttributes(firstStripeFace);
                                            // IxviToFindTransitionEdge locates the provisional
                                            // edges between the raws and between the poles.
                                            Edge provisionalCommon = IxviToFindTransitionEdge(firstRaw, secondRaw, curvedTransitionFace);
                                            Edge provisionalWall = IxviToFindTransitionEdge(firstPole, secondPole, curvedTransitionFace);
                                            TraceFilletStructure("mixed curved wall provisional common=" + (provisionalCommon != null).ToString() +
                                                " wall=" + (provisionalWall != null).ToString());
                                            Edge sharedTransitionCommon = null;
                                            Edge sharedTransitionWall = null;
                                            string transitionCommonFailure = null;
                                            string transitionWallFailure = null;
                                            // A collapsed common side has no edge to share, so it
                                            // counts as already shared.
                                            bool transitionCommonShared = collapsedCommonBoundary;
                                            if (!collapsedCommonBoundary)
                                            {
                                                transitionCommonShared = provisionalCommon != null &&
                                                    commonPCurve != null &&
                                                    IxviToFilletReplaceEdgeToBoundary(provisionalCommon,
                                                        curvedTransitionFace,
                                                        commonFace,
                                                        commonPCurve,
                                                        cornerTolerance,
                                                        out sharedTransitionCommon,
                                                        out transitionCommonFailure,
                                                        false,
                                                        null);
                                            }
                                            // The wall edge is shared with the curved support,
                                            // using the uv spline itself as its curve on that
                                            // face.
                                            bool transitionWallShared = provisionalWall != null &&
                                                IxviToFilletReplaceEdgeToBoundary(provisionalWall,
                                                    curvedTransitionFace,
                                                    curvedWallSupport,
                                                    curvedWallPCurve,
                                                    cornerTolerance,
                                                    out sharedTransitionWall,
                                                    out transitionWallFailure,
                                                    false,
                                                    null);
                                            TraceFilletStructure("mixed curved exact boundaries common=" + transitionCommonShared.ToString() + ":" + (transitionCommonFailure ?? "ok") +
                                                " wall=" + transitionWallShared.ToString() + ":" + (transitionWallFailure ?? "ok"));
                                            // If either share or either replacement fails, nothing
                                            // is returned here and the miter fallback below runs.
                                            if (transitionCommonShared && transitionWallShared)
                                            {
                                                // The common distances stay 0 on a collapsed side,
                                                // where no common edge is replaced.
                                                double commonDirect = 0.0;
                                                double commonSwapped = 0.0;
                                                if (!collapsedCommonBoundary)
                                                {
                                                    commonDirect = (provisionalCommon.Vertex1.Position | sharedTransitionCommon.Vertex1.Position) +
                                                        (provisionalCommon.Vertex2.Position | sharedTransitionCommon.Vertex2.Position);
                                                    commonSwapped = (provisionalCommon.Vertex1.Position | sharedTransitionCommon.Vertex2.Position) +
                                                        (provisionalCommon.Vertex2.Position | sharedTransitionCommon.Vertex1.Position);
                                                }
                                                double wallDirect = (provisionalWall.Vertex1.Position | sharedTransitionWall.Vertex1.Position) +
                                                    (provisionalWall.Vertex2.Position | sharedTransitionWall.Vertex2.Position);
                                                double wallSwapped = (provisionalWall.Vertex1.Position | sharedTransitionWall.Vertex2.Position) +
                                                    (provisionalWall.Vertex2.Position | sharedTransitionWall.Vertex1.Position);
                                                // A collapsed side counts as replaced without a
                                                // call. The wall replacement runs only after the
                                                // common one succeeded.
                                                bool commonReplaced = collapsedCommonBoundary ||
                                                    curvedTransitionFace.ReplaceEdgeKnownDirection(provisionalCommon,
                                                        sharedTransitionCommon,
                                                        commonDirect <= commonSwapped,
                                                        true,
                                                        cornerTolerance * 20.0,
                                                        true,
                                                        null,
                                                        true);
                                                if (commonReplaced &&
                                                    curvedTransitionFace.ReplaceEdgeKnownDirection(provisionalWall,
                                                        sharedTransitionWall,
                                                        wallDirect <= wallSwapped,
                                                        true,
                                                        cornerTolerance * 20.0,
                                                        true,
                                                        null,
                                                        true))
                                                {
                                                    // Only edges that were actually shared are entered.
                                                    // The wall edge is keyed with the curved support
                                                    // first.
                                                    if (!collapsedCommonBoundary)
                                                    {
                                                        tangentialIntersectionEdges[sharedTransitionCommon] =
                                                            new Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(commonFace, curvedTransitionFace);
                                                    }
                                                    tangentialIntersectionEdges[sharedTransitionWall] =
                                                        new Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(curvedWallSupport, curvedTransitionFace);
                                                    IxviToSetRailOrigin(sharedTransitionWall.Curve3D, "mixed-wall-physical");
                                                    // The shared wall edge becomes physical topology.
                                                    // Construction and calculation marks are removed and
                                                    // the physical-junction key is set.
                                                    if (sharedTransitionWall.Curve3D is RalveLin.GeoObject.IGeoObject physicalRail)
                                                    {
                                                        IxviToUnmarkConstructionOnlyRail(sharedTransitionWall.Curve3D);
                                                        IxviToUnmarkCalculationRail(sharedTransitionWall.Curve3D);
                                                        physicalRail.UserData[IxviToPhysicalCurvedJunctionRailKey] = true;
                                                    }
                                                    GeoPoint transitionSetbackPoint = curvedWallSupport == firstNeighbor ? secondPole : firstPole;
                                                    rollingSetbackPoints[(curvedWallSupport, jointVertex)] = transitionSetbackPoint;
                                                    cornerFace = curvedTransitionFace;
                                                    additionalCornerFace = null;
                                                    TraceFilletStructure("mixed curved wall transition created wall=" + firstPole.ToString() + "->" + secondPole.ToString());
                                                    commitEdgeFaceMutations();
                                                    return true;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        // The miter fallback is a Coons face whose wall side is the straight
                        // pole-to-pole line. It is reached whenever the curved routes above fall
                        // through without returning.
                        RalveLin.GeoObject.Line mixedMiterLine = RalveLin.GeoObject.Line.Construct();
                        mixedMiterLine.SetTwoPoints(firstPole, secondPole);
                        if (mixedMiterLine.Length <= cornerTolerance)
                        {
                            return false;
                        }
                        // The miter fallback requires the joint seed to lie strictly inside the
                        // pole line, within 20 tolerances of it. The wall edge is later split at
                        // that point.
                        double mixedMiterParameter = mixedMiterLine.PositionOf(wallJointSeed);
                        // Example: poles at (0,0,0) and (4,0,0) and a seed at (1,0,0) give
                        // parameter 0.25. That is inside the open range and the seed lies on the
                        // line, so the split is accepted.
                        if (!double.IsFinite(mixedMiterParameter) ||
                            mixedMiterParameter <= cornerTolerance ||
                            mixedMiterParameter >= 1.0 - cornerTolerance ||
                            (mixedMiterLine.PointAt(mixedMiterParameter) | wallJointSeed) > cornerTolerance * 20.0)
                        {
                            TraceFilletStructure("mixed miter split rejected parameter=" + mixedMiterParameter.ToString("G17"));
                            return false;
                        }
                        // The sides are the first section, the pole line, the second section and
                        // the common junction, in the same order as the standard setback's Coons
                        // face.
                        CoonsBoundarySurface mixedMiterSurface = new CoonsBoundarySurface(oriented1, mixedMiterLine, oriented2, commonJunction);
                        RalveLin.GeoObject.Face mixedMiterFace = RalveLin.GeoObject.Face.MakeFace(mixedMiterSurface,
                            new RalveLin.Shapes.SimpleShape(
                            RalveLin.Shapes.Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                        if (mixedMiterFace == null)
                        {
                            return false;
                        }
                        mixedMiterFace.CopyAttributes(firstStripeFace);
                        // IxviToFindEdgeBetween locates the face's common edge between the raws. A
                        // collapsed common side has no junction curve on the common face, so this
                        // route refuses it.
                        Edge mixedMiterCommonEdge = IxviToFindEdgeBetween(mixedMiterFace, firstRaw, secondRaw);
                        string mixedMiterFailure = null;
                        Edge mixedMiterSharedEdge = null;
                        if (mixedMiterCommonEdge == null ||
                            commonPCurve == null ||
                            !IxviToFilletReplaceEdgeToBoundary(mixedMiterCommonEdge,
                                mixedMiterFace,
                                commonFace,
                                commonPCurve,
                                cornerTolerance,
                                out mixedMiterSharedEdge,
                                out mixedMiterFailure,
                                false,
                                null))
                        {
                            TraceFilletStructure("mixed miter common boundary rejected: " + (mixedMiterFailure ?? "not found"));
                            return false;
                        }
                        double mixedMiterDirect = (mixedMiterCommonEdge.Vertex1.Position | mixedMiterSharedEdge.Vertex1.Position) +
                            (mixedMiterCommonEdge.Vertex2.Position | mixedMiterSharedEdge.Vertex2.Position);
                        double mixedMiterSwapped = (mixedMiterCommonEdge.Vertex1.Position | mixedMiterSharedEdge.Vertex2.Position) +
                            (mixedMiterCommonEdge.Vertex2.Position | mixedMiterSharedEdge.Vertex1.Position);
                        if (!mixedMiterFace.ReplaceEdgeKnownDirection(mixedMiterCommonEdge,
                                mixedMiterSharedEdge,
                                mixedMiterDirect <= mixedMiterSwapped,
                                true,
                                cornerTolerance * 20.0,
                                true,
                                null,
                                true))
                        {
                            return false;
                        }
                        tangentialIntersectionEdges[mixedMiterSharedEdge] =
                            new Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(commonFace, mixedMiterFace);
                        // The wall edge between the poles is split at the seed's parameter, which
                        // is checked again on the edge's own curve.
                        Edge mixedMiterWallEdge = IxviToFindEdgeBetween(mixedMiterFace, firstPole, secondPole);
                        if (mixedMiterWallEdge?.Curve3D == null)
                        {
                            return false;
                        }
                        double mixedMiterSplitParameter = mixedMiterWallEdge.Curve3D.PositionOf(wallJointSeed);
                        if (!double.IsFinite(mixedMiterSplitParameter) ||
                            mixedMiterSplitParameter <= cornerTolerance ||
                            mixedMiterSplitParameter >= 1.0 - cornerTolerance ||
                            (mixedMiterWallEdge.Curve3D.PointAt(mixedMiterSplitParameter) | wallJointSeed) > cornerTolerance * 20.0)
                        {
                            return false;
                        }
                        // The new vertex sits at the seed. SortedList keys are curve parameters,
                        // and there is one entry here.
                        Vertex mixedMiterVertex = new Vertex(wallJointSeed);
                        SortedList<double, Vertex> splitVertices = new SortedList<double, Vertex>();
                        splitVertices.Add(mixedMiterSplitParameter, mixedMiterVertex);
                        // Splitting must yield exactly two pieces, one on each side of the joint
                        // vertex.
                        Edge[] mixedMiterPieces = mixedMiterWallEdge.Split(splitVertices, cornerTolerance);
                        if (mixedMiterPieces == null || mixedMiterPieces.Length != 2)
                        {
                            return false;
                        }
                        // The corner face is the miter face. The split wall pieces are not
                        // returned through the out parameters.
                        cornerFace = mixedMiterFace;
                        additionalCornerFace = null;
                        TraceFilletStructure("mixed miter transition created split=" + wallJointSeed.ToString());
                        commitEdgeFaceMutations();
                        return true;
                    }

                    // The standard setback also needs a pole line longer than one tolerance.
                    RalveLin.GeoObject.Line setbackLine = RalveLin.GeoObject.Line.Construct();
                    setbackLine.SetTwoPoints(firstPole, secondPole);
                    if (setbackLine.Length <= cornerTolerance)
                    {
                        return false;
                    }
                    // The standard setback builds two faces: a shaved corner bounded by both
                    // sections, the pole line and the junction, and a ruled wall face between the
                    // wall boundaries. The wall face takes the shaved face's pole edge.
                    RalveLin.GeoObject.Face shavedCornerFace;
                    // On a collapsed common side the shaved face is ruled between the two oriented
                    // sections, which start at the raws lying within tolerance of each other.
                    // Otherwise it is a Coons face with the pole line and the junction.
                    if (collapsedCommonBoundary)
                    {
                        RuledSurface collapsedEndpointCorner = new RuledSurface(oriented1, oriented2);
                        shavedCornerFace = RalveLin.GeoObject.Face.MakeFace(collapsedEndpointCorner,
                            new RalveLin.Shapes.SimpleShape(
                            RalveLin.Shapes.Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                    }
                    else
                    {
                        CoonsBoundarySurface cc = new CoonsBoundarySurface(oriented1,
                            setbackLine,
                            oriented2,
                            commonJunction);
                        shavedCornerFace = RalveLin.GeoObject.Face.MakeFace(cc,
                            new RalveLin.Shapes.SimpleShape(
                            RalveLin.Shapes.Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                    }
                    // Each wall boundary is cloned and turned to start at its pole, so the ruled
                    // wall face spans from the first pole's boundary to the second pole's.
                    RalveLin.GeoObject.ICurve wallPoleBoundary = secondWallBoundarySection.Clone();
                    if ((wallPoleBoundary.StartPoint | secondPole) > (wallPoleBoundary.EndPoint | secondPole))
                    {
                        wallPoleBoundary.Reverse();
                    }
                    RalveLin.GeoObject.ICurve wallStartBoundary = firstWallBoundarySection.Clone();
                    if ((wallStartBoundary.StartPoint | firstPole) > (wallStartBoundary.EndPoint | firstPole))
                    {
                        wallStartBoundary.Reverse();
                    }
                    RuledSurface physicalWallSetback = new RuledSurface(wallStartBoundary, wallPoleBoundary);
                    // wallSetbackFace is a builder field, so the wall face also stays on the
                    // builder after this call.
                    wallSetbackFace = RalveLin.GeoObject.Face.MakeFace(physicalWallSetback,
                        new RalveLin.Shapes.SimpleShape(
                        RalveLin.Shapes.Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                    // If either MakeFace failed, the corner is refused before any rail is
                    // replaced.
                    if (shavedCornerFace == null || wallSetbackFace == null)
                    {
                        return false;
                    }
                    // Wall rails are replaced only when the joint moved off the vertex or in the
                    // planar perimeter case. Otherwise the walls keep their rails.
                    if (hasTopologyWallJointPoint || mixedConvexConcavePlanarPerimeterCandidate)
                    {
                        // IxviToReplaceStripeMainRail receives each wall's new rail between its
                        // pole and the joint point as a uv line. Either failure refuses the
                        // corner.
                        if (!IxviToReplaceStripeMainRail(firstNeighbor,
                                firstPole,
                                wallJointPoint,
                                new RalveLin.Curve2D.Line2D(firstWallUv, wallJointUv),
                                "rolling-setback-first-wall") ||
                            !IxviToReplaceStripeMainRail(secondNeighbor,
                                wallJointPoint,
                                secondPole,
                                new RalveLin.Curve2D.Line2D(secondWallJointUv, secondWallPoleUv),
                                "rolling-setback-second-wall"))
                        {
                            return false;
                        }
                    }
                    // Only a common side that did not collapse has an edge to share with the
                    // common face.
                    if (!collapsedCommonBoundary)
                    {
                        // EdgeFromPoints finds the shaved face's edge between the junction's
                        // endpoints.
                        Edge shavedCommonEdge = EdgeFromPoints(shavedCornerFace,
                            commonJunction.StartPoint,
                            commonJunction.EndPoint);
                        Edge shavedSharedEdge = null;
                        string shavedFailure = null;
                        if (shavedCommonEdge == null ||
                            !IxviToFilletReplaceEdgeToBoundary(shavedCommonEdge,
                                shavedCornerFace,
                                commonFace,
                                commonPCurve,
                                cornerTolerance,
                                out shavedSharedEdge,
                                out shavedFailure,
                                false,
                                null))
                        {
                            TraceFilletStructure("setback shaved common boundary rejected: " + (shavedFailure ?? "not found"));
                            return false;
                        }
                        double shavedDirect = (shavedCommonEdge.Vertex1.Position | shavedSharedEdge.Vertex1.Position) +
                            (shavedCommonEdge.Vertex2.Position | shavedSharedEdge.Vertex2.Position);
                        double shavedSwapped = (shavedCommonEdge.Vertex1.Position | shavedSharedEdge.Vertex2.Position) +
                            (shavedCommonEdge.Vertex2.Position | shavedSharedEdge.Vertex1.Position);
                        if (!shavedCornerFace.ReplaceEdgeKnownDirection(shavedCommonEdge,
                                shavedSharedEdge,
                                shavedDirect <= shavedSwapped,
                                true,
                                cornerTolerance * 20.0,
                                true,
                                null,
                                true))
                        {
                            return false;
                        }
                        // In the planar perimeter case the shared common edge's 3D curve is also
                        // marked as a physical curved junction rail.
                        if (mixedConvexConcavePlanarPerimeterCandidate)
                        {
                            IxviToMarkPhysicalCurvedJunctionRail(shavedSharedEdge.Curve3D, "mixed-planar-perimeter-common-boundary");
                        }
                        tangentialIntersectionEdges[shavedSharedEdge] =
                            new Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(commonFace, shavedCornerFace);
                        TraceFilletStructure("setback common boundary=" + shavedSharedEdge.Curve3D.StartPoint.ToString() +
                            "->" + shavedSharedEdge.Curve3D.EndPoint.ToString());
                    }
                    // The pole edges of the shaved face and the wall face are matched, and the
                    // wall face takes the shaved face's edge, so the two faces are joined along
                    // it.
                    Edge shavedWallEdge = EdgeFromPoints(shavedCornerFace, firstPole, secondPole);
                    Edge setbackWallEdge = EdgeFromPoints(wallSetbackFace, firstPole, secondPole);
                    if (shavedWallEdge == null || setbackWallEdge == null)
                    {
                        return false;
                    }
                    double setbackDirect = (shavedWallEdge.Vertex1.Position | setbackWallEdge.Vertex1.Position) +
                        (shavedWallEdge.Vertex2.Position | setbackWallEdge.Vertex2.Position);
                    double setbackSwapped = (shavedWallEdge.Vertex1.Position | setbackWallEdge.Vertex2.Position) +
                        (shavedWallEdge.Vertex2.Position | setbackWallEdge.Vertex1.Position);
                    if (!wallSetbackFace.ReplaceEdgeKnownDirection(setbackWallEdge,
                            shavedWallEdge,
                            setbackDirect <= setbackSwapped,
                            true,
                            cornerTolerance * 20.0,
                            false,
                            null,
                            true))
                    {
                        return false;
                    }
                    // Both out faces are filled here: the shaved corner and the ruled wall face.
                    cornerFace = shavedCornerFace;
                    additionalCornerFace = wallSetbackFace;
                    // Setback points are recorded only when the joint point moved or in the planar
                    // perimeter case. Both walls get the same joint point, keyed by wall and
                    // vertex.
                    if (hasTopologyWallJointPoint || mixedConvexConcavePlanarPerimeterCandidate)
                    {
                        rollingSetbackPoints[(firstNeighbor, jointVertex)] = wallJointPoint;
                        rollingSetbackPoints[(secondNeighbor, jointVertex)] = wallJointPoint;
                        if (mixedConvexConcavePlanarPerimeterCandidate)
                        {
                            // Ownership tracking uses the pending rebuilt stripes when present,
                            // else the recorded ones, for each wall with its own pole.
                            IxviToFilletStripeData firstRebuiltForOwnership = pendingFirstRebuiltStripe;
                            IxviToFilletStripeData secondRebuiltForOwnership = pendingSecondRebuiltStripe;
                            if (firstRebuiltForOwnership == null)
                            {
                                filletStripes.TryGetValue(firstSourceEdge, out firstRebuiltForOwnership);
                            }
                            if (secondRebuiltForOwnership == null)
                            {
                                filletStripes.TryGetValue(secondSourceEdge, out secondRebuiltForOwnership);
                            }
                            TrackMixedConvexConcaveInwardSetbackBoundary(firstNeighbor,
                                firstSourceEdge,
                                firstRebuiltForOwnership,
                                firstPole);
                            TrackMixedConvexConcaveInwardSetbackBoundary(secondNeighbor,
                                secondSourceEdge,
                                secondRebuiltForOwnership,
                                secondPole);
                        }
                    }
                    TraceFilletStructure("setback rolling shaved corner created");
                    commitEdgeFaceMutations();
                    return true;
                }

                // This is the coincident-pole path. Centres are traced along the intersection of
                // the common offset surface and a sphere of radius r about the pole midpoint.
                GeoPoint commonMidPoint = new GeoPoint(firstPole, secondPole);
                // The raws' common uvs are adjusted periodically, the end into the period nearest
                // the start, as on the setback path.
                GeoPoint2D commonStart = commonFace.Surface.PositionOf(firstRaw);
                GeoPoint2D commonEnd = commonFace.Surface.PositionOf(secondRaw);
                BoundingRect commonDomain = commonFace.GetUVBounds();
                RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(commonFace.Surface, commonDomain, ref commonStart);
                BoundingRect commonStartBounds = new BoundingRect(new GeoPoint2D[] { commonStart });
                RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(commonFace.Surface, commonStartBounds, ref commonEnd);

                // The normal at the first raw's uv picks the offset side. A null normal refuses
                // the corner.
                GeoVector normal = commonFace.Surface.GetNormal(commonStart);
                if (normal.IsNullVector())
                {
                    return false;
                }
                normal.Norm();
                // Example with radius 2: a centre 2 above the raw along the normal gives +2 and an
                // offset of +2, and a centre below gives -2.
                double offset = (firstCenter - firstRaw) * normal;
                // Only the sign of the centre's side is kept. The offset is exactly ±radius, on
                // the side where the first centre lies.
                offset = offset >= 0.0 ? radius : -radius;

                // The offset surface holds every point at distance |radius| from the common
                // surface on the chosen side. A null result refuses the corner.
                RalveLin.GeoObject.ISurface commonOffset = commonFace.Surface.GetOffsetSurface(offset);
                if (commonOffset == null)
                {
                    return false;
                }
                BoundingRect offsetDomain = commonDomain;
                if (!offsetDomain.IsInfinite)
                {
                    // A finite domain is inflated by 10% of its size or 2·|r|, whichever is
                    // larger, so Newton steps near the edge stay inside.
                    offsetDomain.Inflate(Math.Max(offsetDomain.Size * 0.1, Math.Abs(radius) * 2.0));
                }
                // SetBounds limits the offset surface to the possibly inflated domain used by the
                // intersections below.
                commonOffset.SetBounds(offsetDomain);

                // Both centres, measured from the pole midpoint, must give non-zero vectors.
                GeoVector toFirst = firstCenter - commonMidPoint;
                GeoVector toSecond = secondCenter - commonMidPoint;
                if (toFirst.IsNullVector() || toSecond.IsNullVector())
                {
                    return false;
                }
                // The sphere axes are orthogonal with length radius. A zero cross product means
                // the centres are collinear with the midpoint, and then no frame exists.
                toFirst.Length = radius;
                GeoVector normalAxis = toFirst ^ toSecond;
                if (normalAxis.IsNullVector())
                {
                    return false;
                }
                normalAxis.Length = radius;
                // yAxis = normalAxis × toFirst lies in the plane of the centres, perpendicular to
                // toFirst, and completes the sphere's frame.
                GeoVector yAxis = normalAxis ^ toFirst;
                yAxis.Length = radius;
                // The sphere about the pole midpoint holds every point at distance radius from it.
                // Its natural bounds serve as its domain.
                RalveLin.GeoObject.SphericalSurface sphereSurface =
                    new RalveLin.GeoObject.SphericalSurface(commonMidPoint, toFirst, yAxis, normalAxis);
                sphereSurface.GetNaturalBounds(out double su, out double sv, out double eu, out double ev);
                BoundingRect sphereDomain = new BoundingRect(su, sv, eu, ev);

                // The chord from the first to the second centre fixes the normal of every section
                // plane below.
                GeoVector railDirection = secondCenter - firstCenter;
                if (railDirection.IsNullVector())
                {
                    return false;
                }
                railDirection.Norm();
                const int centerSamples = 16;
                List<GeoPoint> centerStations = new List<GeoPoint>(centerSamples + 1);
                List<GeoPoint2D> surfaceUvStations = new List<GeoPoint2D>(centerSamples + 1);
                List<GeoPoint2D> sphereUvStations = new List<GeoPoint2D>(centerSamples + 1);
                // There are 17 stations, at parameters 0, 1/16, …, 1. The surface tolerance is
                // cornerTolerance or |r|·1e-6, whichever is larger.
                double surfaceTolerance = Math.Max(cornerTolerance, Math.Abs(radius) * 1e-6);
                for (int sample = 0; sample <= centerSamples; ++sample)
                {
                    double parameter = (double)sample / centerSamples;
                    GeoPoint centerEstimate;
                    GeoPoint2D surfaceUvEstimate;
                    GeoPoint2D sphereUvEstimate;
                    // The endpoint stations start from the known centres. Interior stations start
                    // from linear interpolation in 3D and uv, then are refined by Newton on offset
                    // surface, sphere and a plane normal to the centre chord.
                    if (sample == 0 || sample == centerSamples)
                    {
                        centerEstimate = sample == 0 ? firstCenter : secondCenter;
                        surfaceUvEstimate = sample == 0 ? commonStart : commonEnd;
                        sphereUvEstimate = sphereSurface.PositionOf(centerEstimate);
                        TraceFilletStructure("rolling corner raw endpoint index=" + sample.ToString() +
                            " commonResidual=" + (commonOffset.PointAt(surfaceUvEstimate) | centerEstimate).ToString("G17") +
                            " sphereResidual=" + (sphereSurface.PointAt(sphereUvEstimate) | centerEstimate).ToString("G17") +
                            " commonPoint=" + commonOffset.PointAt(surfaceUvEstimate).ToString() +
                            " spherePoint=" + sphereSurface.PointAt(sphereUvEstimate).ToString() +
                            " center=" + centerEstimate.ToString());
                    }
                    else
                    {
                        // Example: parameter 0.25 with centres (0,0,2) and (4,0,2) estimates
                        // (1,0,2), and the uv estimate a quarter of the way from commonStart to
                        // commonEnd.
                        centerEstimate = firstCenter + parameter * (secondCenter - firstCenter);
                        surfaceUvEstimate = commonStart + parameter * (commonEnd - commonStart);
                        sphereUvEstimate = sphereSurface.PositionOf(centerEstimate);
                    }
                    // The section plane through the estimate, normal to the chord, fixes where
                    // along the corner this station lies. Its domain rectangle is built from the
                    // uv origin and max(4r, 1).
                    Plane sectionPlane = new Plane(centerEstimate, railDirection);
                    double sectionNormalLength = Math.Max(radius * 4.0, 1.0);
                    BoundingRect sectionDomain = new BoundingRect(GeoPoint2D.Origin,
                        sectionNormalLength,
                        sectionNormalLength);
                    RalveLin.GeoObject.PlaneSurface sectionSurface = new RalveLin.GeoObject.PlaneSurface(sectionPlane);
                    GeoPoint2D sectionUv = sectionSurface.PositionOf(centerEstimate);
                    GeoPoint requestedStation = centerEstimate;
                    // NewtonIntersect refines the estimate to a point on all three surfaces at
                    // once and returns its uv on each. Failure at any station refuses the corner.
                    if (!RalveLin.GeoObject.Surfaces.NewtonIntersect(commonOffset,
                            offsetDomain,
                            sphereSurface,
                            sphereDomain,
                            sectionSurface,
                            sectionDomain,
                            ref centerEstimate,
                            out surfaceUvEstimate,
                            out sphereUvEstimate,
                            out sectionUv))
                    {
                        TraceFilletStructure("rolling corner center station failed index=" + sample.ToString());
                        return false;
                    }
                    if (sample == 0 || sample == centerSamples)
                    {
                        TraceFilletStructure("rolling corner exact endpoint index=" + sample.ToString() +
                            " adjustment=" + (centerEstimate | requestedStation).ToString("G17") +
                            " center=" + centerEstimate.ToString());
                    }
                    // The residual is the larger distance from the refined point to the offset
                    // surface and to the sphere at the returned uvs.
                    double stationResidual = Math.Max(commonOffset.PointAt(surfaceUvEstimate) | centerEstimate,
                        sphereSurface.PointAt(sphereUvEstimate) | centerEstimate);
                    // A station off either surface by more than 10 surface tolerances aborts the
                    // corner, because the interpolated centre curve would be wrong.
                    if (!double.IsFinite(stationResidual) || stationResidual > surfaceTolerance * 10.0)
                    {
                        TraceFilletStructure("rolling corner center station residual index=" + sample.ToString() +
                            " value=" + stationResidual.ToString("G17"));
                        return false;
                    }
                    // Accepted stations and uvs are stored in step, so index i in all three lists
                    // refers to the same station.
                    centerStations.Add(centerEstimate);
                    surfaceUvStations.Add(surfaceUvEstimate);
                    sphereUvStations.Add(sphereUvEstimate);
                }

                // The centre curve is interpolated through these stations as a curve lying on both
                // the offset surface and the sphere.
                InterpolatedDualSurfaceCurve centerIc = new InterpolatedDualSurfaceCurve(commonOffset,
                    offsetDomain,
                    sphereSurface,
                    sphereDomain,
                    centerStations,
                    surfaceUvStations,
                    sphereUvStations,
                    false);
                // Its curve on the offset surface is cloned. A null result refuses the corner.
                RalveLin.Curve2D.ICurve2D commonPcurve = ((IDualSurfaceCurve)centerIc).GetCurveOnSurface(commonOffset)?.Clone();
                if (commonPcurve == null)
                {
                    return false;
                }

                // The corner surface gets the centre curve, the common surface, that
                // offset-surface curve, the pole midpoint and the radius.
                RollingBallCornerSurface cornerSurface = new RollingBallCornerSurface(centerIc,
                    commonFace.Surface,
                    commonPcurve,
                    commonMidPoint,
                    radius);

                // cornerFace is assigned here, so each failure below clears it again.
                cornerFace = RalveLin.GeoObject.Face.MakeFace(cornerSurface,
                    new RalveLin.Shapes.SimpleShape(
                    RalveLin.Shapes.Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                if (cornerFace == null)
                {
                    return false;
                }
                Edge commonChordEdge = null;
                // The common-side edge is the first corner-face edge whose 9 samples lie on the
                // common surface within 10 tolerances.
                foreach (Edge candidate in cornerFace.AllEdges)
                {
                    // worst keeps the largest distance of nine samples, at 0, 1/8, …, 1, from the
                    // common surface.
                    double worst = 0.0;
                    for (int step = 0; step <= 8; ++step)
                    {
                        worst = Math.Max(worst, commonFace.Surface.GetDistance(candidate.Curve3D.PointAt((double)step / 8.0)));
                    }
                    if (worst <= cornerTolerance * 10.0)
                    {
                        commonChordEdge = candidate;
                        break;
                    }
                }
                Edge adjacentJunctionEdge = null;
                string failure = null;
                // The chord edge is shared with the common face, passing commonPcurve, the centre
                // curve's curve on the offset surface, as the boundary curve.
                if (commonChordEdge == null ||
                    !IxviToFilletReplaceEdgeToBoundary(commonChordEdge,
                        cornerFace,
                        commonFace,
                        commonPcurve,
                        cornerTolerance,
                        out adjacentJunctionEdge,
                        out failure,
                        false,
                        null))
                {
                    TraceFilletStructure("rolling corner common boundary rejected: " +
                        (failure ?? "not found"));
                    // The out face is cleared on failure after creation, so callers never see a
                    // half-stitched face.
                    cornerFace = null;
                    return false;
                }

                // As elsewhere, the smaller summed vertex distance picks the replacement
                // direction.
                double firstDirection = (commonChordEdge.Vertex1.Position | adjacentJunctionEdge.Vertex1.Position) +
                    (commonChordEdge.Vertex2.Position | adjacentJunctionEdge.Vertex2.Position);
                double secondDirection = (commonChordEdge.Vertex1.Position | adjacentJunctionEdge.Vertex2.Position) +
                    (commonChordEdge.Vertex2.Position | adjacentJunctionEdge.Vertex1.Position);
                if (!cornerFace.ReplaceEdgeKnownDirection(commonChordEdge,
                    adjacentJunctionEdge,
                    firstDirection <= secondDirection,
                    true,
                    cornerTolerance * 20.0,
                    true,
                    null,
                    true))
                {
                    TraceFilletStructure("rolling corner common edge replacement failed");
                    cornerFace = null;
                    return false;
                }
                // The shared edge is recorded with the common face and the corner face.
                tangentialIntersectionEdges[adjacentJunctionEdge] =
                    new Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(commonFace, cornerFace);

                TraceFilletStructure("rolling corner created centerResidual=" +
                    (centerIc.StartPoint | firstCenter).ToString("G17") + "/" +
                    (centerIc.EndPoint | secondCenter).ToString("G17"));
                // On success the mutations are committed and true is returned with only cornerFace
                // set.
                commitEdgeFaceMutations();
                return true;
            }
        }
    }
}
