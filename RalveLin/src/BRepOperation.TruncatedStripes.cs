using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using GeoPoint = RalveLin.GeoPoint;
using BoundingRect = RalveLin.BoundingRect;
using ICurve = RalveLin.GeoObject.ICurve;
using ICurve2D = RalveLin.Curve2D.ICurve2D;
using Line2D = RalveLin.Curve2D.Line2D;
using SimpleShape = RalveLin.Shapes.SimpleShape;
using Face = RalveLin.GeoObject.Face;

namespace RalveLin;

public partial class BRepOperation : OctTree<BRepItem>
{
    private sealed partial class FilletStripesState
    {
        /// <summary>
        /// Per-call state: TryRebuildTruncatedStripe or TryPromoteExactCoonsStripe overwrites these
        /// fields, so values from the last call stay visible after it returns and the next call
        /// replaces them.
        /// </summary>
        private RalveLin.GeoObject.ICurve currentSection;
        private Face oldFace;
        private double tolerance;
        private ICurve2D oldJointSectionPCurve;
        /// <summary>
        /// True when the old joint section spans less in u than in v, so u is the station
        /// coordinate that places a section along the stripe.
        /// </summary>
        private bool sectionAtConstantU;
        private Face newFace;
        private Edge provisionalRail1;
        private Edge provisionalRail2;
        private Edge newJointSection;
        /// <summary>
        /// Reset to null just before the rails are rebuilt; when ghb returns null, a non-null value
        /// here becomes the reason text instead of the generic message.
        /// </summary>
        private string exactRailFailure;
        private Edge exactRail1;
        private Edge exactRail2;
        private RalveLin.GeoObject.ICurve exactJointCurve;
        /// <summary>
        /// Copied from the argument of TryPromoteExactCoonsStripe; the 4x multiple of this value
        /// bounds how far the section edges may be from the exact joint curve.
        /// </summary>
        private double boundaryTolerance;

        /// <summary>
        /// Returns true with a rebuilt stripe, its new joint section as a surface curve and a
        /// centre point. On any failure it returns false with reason set, and the catch at the end
        /// turns exceptions into a false result as well. When both override contacts are given, the
        /// rails are not snapped to a common station, and exactTerminalSupport may supply a curved
        /// terminal boundary.
        /// </summary>
        internal bool TryRebuildTruncatedStripe(
        RalveLin.GeoObject.Face commonFace,
        Edge sourceEdge,
        BRepOperation.IxviToFilletStripeData original,
        RalveLin.GeoObject.ICurve currentSection,
        GeoPoint currentCommonContact,
        GeoPoint exactAnchorContact,
        Edge anchorRail,
        out BRepOperation.IxviToFilletStripeData rebuilt,
        out RalveLin.GeoObject.ICurve rebuiltSection,
        out GeoPoint rebuiltCenter,
        out string reason,
        GeoPoint? exactRail1ContactOverride = null,
        GeoPoint? exactRail2ContactOverride = null,
        Face exactTerminalSupport = null)
        {
            // Out values are cleared first so that every early return leaves rebuilt and
            // rebuiltSection null and the centre at the origin.
            this.currentSection = currentSection;
            rebuilt = null;
            rebuiltSection = null;
            rebuiltCenter = GeoPoint.Origin;
            reason = null;
            // Every piece used below must be present; a stripe that is missing any rail, section
            // edge or surface is rejected before any geometry is touched.
            if (commonFace?.Surface == null || sourceEdge == null || original?.StripeFace?.Surface == null ||
                original.TangentRailOnSupport1 == null || original.TangentRailOnSupport2 == null ||
                original.SectionEdge1 == null || original.SectionEdge2 == null || currentSection == null)
            {
                reason = "stripe data incomplete";
                return false;
            }

            try
            {
                oldFace = original.StripeFace;
                // Relative tolerance with an absolute floor, for example a radius of 5 gives 5e-7
                // unless Precision.eps * 1000 is larger; the checks below use multiples of it.
                tolerance = Math.Max(Math.Abs(radius) * 1e-7, Precision.eps * 1000.0);
                // The section edge with the smaller cxt value is the joint that gets replaced, and
                // on a tie SectionEdge1 wins; the other section stays as it is.
                bool joint1IsSource = cxt(original.SectionEdge1) <= cxt(original.SectionEdge2);
                Edge jointEdge = joint1IsSource ? original.SectionEdge1 : original.SectionEdge2;
                Edge otherEdge = joint1IsSource ? original.SectionEdge2 : original.SectionEdge1;
                // All four pcurves are taken on the old stripe face and cloned before they are
                // tagged and combined into the new border; if any one is missing, the rebuild
                // stops.
                oldJointSectionPCurve = jointEdge.Curve2D(oldFace)?.Clone();
                ICurve2D oldOtherSectionPCurve = otherEdge.Curve2D(oldFace)?.Clone();
                ICurve2D oldRail1PCurve = original.TangentRailOnSupport1.Curve2D(oldFace)?.Clone();
                ICurve2D oldRail2PCurve = original.TangentRailOnSupport2.Curve2D(oldFace)?.Clone();
                if (oldJointSectionPCurve == null || oldOtherSectionPCurve == null ||
                    oldRail1PCurve == null || oldRail2PCurve == null)
                {
                    reason = "stripe pcurve missing";
                    return false;
                }

                // Only serves as a check that commonFace is one of the two supports, compared by
                // reference; Support1 is tested first, so a face that is both supports maps to
                // rail 1.
                Edge anchorRailInfo = object.ReferenceEquals(original.Support1, commonFace)
                    ? original.TangentRailOnSupport1
                    : object.ReferenceEquals(original.Support2, commonFace)
                        ? original.TangentRailOnSupport2
                        : null;
                if (anchorRailInfo == null)
                {
                    reason = "common support rail missing";
                    return false;
                }

                // The caller's anchor rail must be one of the stripe's own rail edges by
                // reference; a rail rebuilt elsewhere with equal geometry is rejected.
                if (!object.ReferenceEquals(anchorRail, original.TangentRailOnSupport1) &&
                    !object.ReferenceEquals(anchorRail, original.TangentRailOnSupport2))
                {
                    reason = "anchor rail does not belong to stripe";
                    return false;
                }

                // The anchor rail is the one whose contact is fixed by exactAnchorContact; the
                // opposite rail's contact is then solved at the same station.
                bool moveFirstRail = object.ReferenceEquals(anchorRail, original.TangentRailOnSupport1);
                GeoPoint2D exactAnchorUv = ggt(exactAnchorContact);
                GeoPoint2D currentCommonUv = ggt(currentCommonContact);
                // Both uvs are shifted into the period range of the old face's extent so that they
                // can be compared with the stored pcurves; if adjustment throws, the unadjusted
                // uvs are kept.
                try
                {
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                        oldFace.Surface,
                        oldFace.Area.GetExtent(),
                        ref exactAnchorUv);
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                        oldFace.Surface,
                        oldFace.Area.GetExtent(),
                        ref currentCommonUv);
                }
                catch
                {
                }

                GeoPoint2D jointStart = oldJointSectionPCurve.StartPoint;
                GeoPoint2D jointEnd = oldJointSectionPCurve.EndPoint;
                // Decides which rail the joint pcurve starts on by comparing the ggu values of its
                // start point against rail 1 and rail 2, with rail 1 winning a tie; this fixes the
                // direction of the new joint and which old endpoint each rail is trimmed from.
                bool joint1StartsAtRail1 =
                    ggu(oldRail1PCurve, jointStart) <=
                    ggu(oldRail2PCurve, jointStart);
                GeoPoint2D oldJointStartRail = joint1StartsAtRail1 ? jointStart : jointEnd;
                GeoPoint2D oldJointEndRail = joint1StartsAtRail1 ? jointEnd : jointStart;
                // Example: a joint from (0.20, 0.0) to (0.21, 1.5) gives juSpan 0.01 and jvSpan
                // 1.5, so sectionAtConstantU is true and the anchor's u value becomes the station.
                double juSpan = Math.Abs(jointEnd.x - jointStart.x);
                double jvSpan = Math.Abs(jointEnd.y - jointStart.y);
                sectionAtConstantU = juSpan <= jvSpan;
                // The station value is used to place the opposite rail contact and later to
                // evaluate the centre on a sweep or torus.
                double alongValue = sectionAtConstantU ? exactAnchorUv.x : exactAnchorUv.y;
                GeoPoint2D rail1Uv, rail2Uv;
                // Independent mode needs both overrides; with only one given, the anchor-based
                // path below is used and that override is ignored.
                bool independentContacts = exactRail1ContactOverride.HasValue &&
                                           exactRail2ContactOverride.HasValue;
                if (independentContacts)
                {
                    // Each override contact is mapped onto the old stripe surface directly,
                    // without requiring both to lie at one station.
                    rail1Uv = oldFace.Surface.PositionOf(exactRail1ContactOverride.Value);
                    rail2Uv = oldFace.Surface.PositionOf(exactRail2ContactOverride.Value);
                    try
                    {
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                            oldFace.Surface,
                            oldFace.Area.GetExtent(),
                            ref rail1Uv);
                        // Rail 2's uv is shifted into the period of rail 1's uv, not the face
                        // extent, so the two contacts of a closed surface stay in one chart and do
                        // not differ by a full period.
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                            oldFace.Surface,
                            new BoundingRect(new[] { rail1Uv }),
                            ref rail2Uv);
                    }
                    catch
                    {
                    }
                    WriteTrace("more-three independent rail contacts preserved");
                }
                else if (moveFirstRail)
                {
                    // The anchor sits on rail 1, and rail 2's contact is the ggv result at the
                    // same station; if ggv fails, no matching section exists and the rebuild
                    // stops.
                    rail1Uv = exactAnchorUv;
                    if (!ggv(oldRail2PCurve, alongValue, out rail2Uv))
                    {
                        reason = "opposite rail has no exact station intersection";
                        return false;
                    }
                }
                else
                {
                    rail2Uv = exactAnchorUv;
                    if (!ggv(oldRail1PCurve, alongValue, out rail1Uv))
                    {
                        reason = "opposite rail has no exact station intersection";
                        return false;
                    }
                }

                // NaN parameters and zero residuals remain in the trace when independent contacts
                // skip the snapping step.
                double stored1T = double.NaN, stored2T = double.NaN;
                double stored1Residual = 0.0, stored2Residual = 0.0;
                if (independentContacts)
                {
                    // In independent mode each contact is traced against both rails, so a contact
                    // lying on the wrong rail is visible in the log.
                    ggx("independent contact1->rail1", oldRail1PCurve, rail1Uv);
                    ggx("independent contact1->rail2", oldRail2PCurve, rail1Uv);
                    ggx("independent contact2->rail1", oldRail1PCurve, rail2Uv);
                    ggx("independent contact2->rail2", oldRail2PCurve, rail2Uv);
                }
                // Outside independent mode both contacts must pass ggw against their own rail; ggw
                // returns the possibly updated uv, a curve parameter and a residual, and rail 1 is
                // checked first so rail 2 is only tried when rail 1 passes.
                if (!independentContacts &&
                    (!ggw(oldRail1PCurve, rail1Uv, out rail1Uv, out stored1T, out stored1Residual) ||
                     !ggw(oldRail2PCurve, rail2Uv, out rail2Uv, out stored2T, out stored2Residual)))
                {
                    reason = "exact contact is not on stored rolling rail";
                    return false;
                }

                TraceMixedSourceEdge("joint", jointEdge, oldJointSectionPCurve);
                TraceMixedSourceEdge("other", otherEdge, oldOtherSectionPCurve);
                TraceMixedSourceEdge("rail1", original.TangentRailOnSupport1, oldRail1PCurve);
                TraceMixedSourceEdge("rail2", original.TangentRailOnSupport2, oldRail2PCurve);
                WriteTrace(
                    "mixed source surfaces stripe=" + oldFace.Surface.GetType().Name +
                    " terminal=" +
                    (exactTerminalSupport?.Surface?.GetType().Name ?? "null"));
                WriteTrace(
                    "more-three stored rail contact parameters=" +
                    stored1T.ToString("G17") + "/" + stored2T.ToString("G17") +
                    " residuals=" +
                    stored1Residual.ToString("G17") + "/" + stored2Residual.ToString("G17"));
                // These 3D points are the new joint's end contacts; they feed the terminal checks,
                // the edge lookups, the rail rebuilds and the expected-value traces.
                GeoPoint anchorOnRail1 = oldFace.Surface.PointAt(rail1Uv);
                GeoPoint anchorOnRail2 = oldFace.Surface.PointAt(rail2Uv);
                if (independentContacts)
                {
                    WriteTrace(
                        "more-three independent rail contact1 input=" +
                        exactRail1ContactOverride.Value.ToString() +
                        " mapped=" + anchorOnRail1.ToString() +
                        " residual=" + (exactRail1ContactOverride.Value | anchorOnRail1).ToString("G17") +
                        " uv=" + rail1Uv.ToString());
                    WriteTrace(
                        "more-three independent rail contact2 input=" +
                        exactRail2ContactOverride.Value.ToString() +
                        " mapped=" + anchorOnRail2.ToString() +
                        " residual=" + (exactRail2ContactOverride.Value | anchorOnRail2).ToString("G17") +
                        " uv=" + rail2Uv.ToString() +
                        " stationDelta=" +
                        (sectionAtConstantU ? rail1Uv.x - rail2Uv.x : rail1Uv.y - rail2Uv.y).ToString("G17"));
                }

                // Stays null only until one of the branches below assigns either a straight uv
                // segment or an exact curved terminal pcurve.
                ICurve2D provisionalJoint = null;
                // A curved terminal is attempted only for independent contacts with a terminal
                // support surface; every other case gets the straight uv segment in the else
                // branch.
                if (independentContacts && exactTerminalSupport?.Surface != null)
                {
                    double terminal1Residual = exactTerminalSupport.Surface.GetDistance(anchorOnRail1);
                    double terminal2Residual = exactTerminalSupport.Surface.GetDistance(anchorOnRail2);
                    // Both contacts must lie on the terminal support within twenty tolerances,
                    // with an absolute floor; a non-finite distance also counts as failure.
                    double terminalTolerance = Math.Max(tolerance * 20.0, Precision.eps * 100.0);
                    bool validTerminalContacts =
                        double.IsFinite(terminal1Residual) && double.IsFinite(terminal2Residual) &&
                        terminal1Residual <= terminalTolerance && terminal2Residual <= terminalTolerance;
                    // A spherical contact0/contact2 pair can be diametrically
                    // opposite. There is then no single terminal cap circle, and
                    // a 180-degree sphere arc is geometrically ambiguous. The
                    // source rolling section already contains the exact common
                    // circle, so retain it in the overlap patch.
                    if (!validTerminalContacts)
                    {
                        // The segment is directed from the rail the old joint started on, so the
                        // new joint keeps the old joint's direction.
                        provisionalJoint = joint1StartsAtRail1
                            ? new Line2D(rail1Uv, rail2Uv)
                            : new Line2D(rail2Uv, rail1Uv);
                        WriteTrace("mixed terminal uses rolling section; terminal support does not own both contacts residuals=" +
                            terminal1Residual.ToString("G17") + "/" +
                            terminal2Residual.ToString("G17"));
                    }
                    if (provisionalJoint == null)
                    {
                        // The search domains are taken from the face domains and grown with MinMax
                        // so that both contact uvs lie inside them even when they fall outside the
                        // face's own domain.
                        BoundingRect stripeTerminalDomain = oldFace.Domain;
                        stripeTerminalDomain.MinMax(rail1Uv);
                        stripeTerminalDomain.MinMax(rail2Uv);
                        GeoPoint2D terminal1TerminalUv =
                            exactTerminalSupport.Surface.PositionOf(anchorOnRail1);
                        GeoPoint2D terminal2TerminalUv =
                            exactTerminalSupport.Surface.PositionOf(anchorOnRail2);
                        // Terminal uv 2 is adjusted toward the single-point rectangle of terminal
                        // uv 1, which keeps both contacts in one chart of a periodic terminal
                        // surface; on an exception the values are left as they were.
                        try
                        {
                            RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                                exactTerminalSupport.Surface,
                                exactTerminalSupport.Domain,
                                ref terminal1TerminalUv);
                            RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                                exactTerminalSupport.Surface,
                                new BoundingRect(new[] { terminal1TerminalUv }),
                                ref terminal2TerminalUv);
                        }
                        catch
                        {
                        }
                        BoundingRect terminalSearchDomain = exactTerminalSupport.Domain;
                        terminalSearchDomain.MinMax(terminal1TerminalUv);
                        terminalSearchDomain.MinMax(terminal2TerminalUv);
                        double seedTolerance = Math.Max(tolerance, Precision.eps * 100.0);
                        ICurve terminalSeedCurve = null;
                        bool usedProjectedWrappedTerminalSeed = false;
                        // When both surfaces are cylinders, a seed curve is sampled directly by
                        // shooting lines parallel to the stripe cylinder's ZAxis at the terminal
                        // cylinder, before the general intersection is tried.
                        if (oldFace.Surface is RalveLin.GeoObject.CylindricalSurface stripeTerminalCylinder)
                        {
                            RalveLin.GeoObject.CylindricalSurface terminalCylinderSupport =
                                exactTerminalSupport.Surface as RalveLin.GeoObject.CylindricalSurface;
                            if (terminalCylinderSupport != null)
                            {
                                var wrappedPoints = new List<GeoPoint>();
                                var wrappedStripeUv = new List<GeoPoint2D>();
                                var wrappedTerminalUv = new List<GeoPoint2D>();
                                // 33 samples at parameters 0, 1/32, ..., 1; stripe u is
                                // interpolated linearly between the two contact uvs, so index 16
                                // lies halfway between rail1Uv.x and rail2Uv.x.
                                for (int wrappedIndex = 0; wrappedIndex <= 32; wrappedIndex++)
                                {
                                    double wrappedParameter = (double)wrappedIndex / 32.0;
                                    double stripeU = rail1Uv.x + wrappedParameter * (rail2Uv.x - rail1Uv.x);
                                    GeoPoint stripePointOnAxis =
                                        stripeTerminalCylinder.PointAt(new GeoPoint2D(stripeU, 0.0));
                                    // Straight-line blend of the two contacts used only to choose
                                    // among several intersection hits; at index 16 it is the
                                    // midpoint of the chord.
                                    GeoPoint guidePoint =
                                        anchorOnRail1 + wrappedParameter * (anchorOnRail2 - anchorOnRail1);
                                    GeoPoint2D[] terminalUvValues =
                                        terminalCylinderSupport.GetLineIntersection(
                                            stripePointOnAxis,
                                            stripeTerminalCylinder.ZAxis);
                                    // A station without any hit clears the list and stops the
                                    // loop, so the count check below fails and the general
                                    // intersection is used instead.
                                    if (terminalUvValues == null || terminalUvValues.Length == 0)
                                    {
                                        wrappedPoints.Clear();
                                        break;
                                    }
                                    // A closed support can expose two equally
                                    // valid wrapped candidates even after the
                                    // exact contacts are in a common chart. The
                                    // one on the shorter side of the frozen
                                    // anchor is the local terminal circle.
                                    GeoPoint sampledPoint = terminalUvValues
                                        .Select(uv => terminalCylinderSupport.PointAt(uv))
                                        .OrderBy(q => q | guidePoint)
                                        .First();
                                    // The end samples are replaced by the exact contacts, so the
                                    // seed curve ends on them exactly, whatever the nearest hit
                                    // was.
                                    if (wrappedIndex == 0) sampledPoint = anchorOnRail1;
                                    if (wrappedIndex == 32) sampledPoint = anchorOnRail2;
                                    GeoPoint2D sampledStripeUv =
                                        stripeTerminalCylinder.PositionOf(sampledPoint);
                                    GeoPoint2D sampledTerminalUv =
                                        terminalCylinderSupport.PositionOf(sampledPoint);
                                    // Each sample's uv on both surfaces is moved into the grown
                                    // domains so that neighbouring samples do not jump by a
                                    // period.
                                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                                        stripeTerminalCylinder,
                                        stripeTerminalDomain,
                                        ref sampledStripeUv);
                                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                                        terminalCylinderSupport,
                                        terminalSearchDomain,
                                        ref sampledTerminalUv);
                                    wrappedPoints.Add(sampledPoint);
                                    wrappedStripeUv.Add(sampledStripeUv);
                                    wrappedTerminalUv.Add(sampledTerminalUv);
                                }
                                // Only a complete set of 33 samples builds the interpolated
                                // dual-surface curve; usedProjectedWrappedTerminalSeed marks that
                                // it needs no trimming later.
                                if (wrappedPoints.Count == 33)
                                {
                                    terminalSeedCurve = new InterpolatedDualSurfaceCurve(
                                        stripeTerminalCylinder,
                                        stripeTerminalDomain,
                                        terminalCylinderSupport,
                                        terminalSearchDomain,
                                        wrappedPoints,
                                        wrappedStripeUv,
                                        wrappedTerminalUv,
                                        true);
                                    usedProjectedWrappedTerminalSeed = true;
                                }
                            }
                        }
                        try
                        {
                            // The general surface intersection, seeded with both contacts, runs
                            // only when no wrapped seed was built; its exceptions are traced and
                            // leave the seed null.
                            terminalSeedCurve ??= RalveLin.GeoObject.Surfaces.Intersect(
                                oldFace.Surface,
                                stripeTerminalDomain,
                                exactTerminalSupport.Surface,
                                terminalSearchDomain,
                                new System.Collections.Generic.List<GeoPoint>
                                {
                                    anchorOnRail1,
                                    anchorOnRail2
                                });
                        }
                        catch (Exception exception)
                        {
                            WriteTrace("mixed terminal surface intersection failed " +
                                exception.GetType().Name + ": " + exception.Message);
                        }
                        // A wrapped seed is taken as it is because its ends already equal the
                        // contacts; an intersection seed is trimmed between rail1Uv and rail2Uv,
                        // and a null seed stays null.
                        ICurve exactTerminalBoundary = usedProjectedWrappedTerminalSeed
                            ? terminalSeedCurve
                            : terminalSeedCurve == null
                            ? null
                            : BRepOperation.IxviToTrimDualSurfaceCurveBetween(
                                terminalSeedCurve,
                                oldFace.Surface,
                                stripeTerminalDomain,
                                rail1Uv,
                                rail2Uv,
                                anchorOnRail1,
                                anchorOnRail2,
                                seedTolerance);
                        // Second attempt when there is no seed or its trim failed: an interpolated
                        // intersection between the two contacts, trimmed in the same way.
                        if (exactTerminalBoundary == null)
                        {
                            ICurve spatialTerminalBoundary =
                                BRepOperation.IxviToTryBuildInterpolatedSurfaceIntersection(
                                    oldFace.Surface,
                                    stripeTerminalDomain,
                                    exactTerminalSupport.Surface,
                                    terminalSearchDomain,
                                    anchorOnRail1,
                                    anchorOnRail2,
                                    seedTolerance);
                            exactTerminalBoundary = spatialTerminalBoundary == null
                                ? null
                                : BRepOperation.IxviToTrimDualSurfaceCurveBetween(
                                    spatialTerminalBoundary,
                                    oldFace.Surface,
                                    stripeTerminalDomain,
                                    rail1Uv,
                                    rail2Uv,
                                    anchorOnRail1,
                                    anchorOnRail2,
                                    seedTolerance);
                            if (exactTerminalBoundary == null && spatialTerminalBoundary != null)
                            {
                                // Coons projection can satisfy point residuals
                                // while assigning the spatial terminal to the
                                // opposite rail of the projected stripe. Keep
                                // the full sampled support curve and insist
                                // that its endpoints are the exact contacts;
                                // do not trim it to rail-sized UV intervals.
                                exactTerminalBoundary = BRepOperation.IxviToOrientCurveBetweenEndpoints(
                                    spatialTerminalBoundary,
                                    anchorOnRail1,
                                    anchorOnRail2,
                                    seedTolerance);
                            }
                        }
                        // Default failure text, replaced by the out value of the pcurve helper
                        // when that helper is reached and fails.
                        string terminalFailure = "terminal intersection unavailable";
                        ICurve2D exactTerminalUvCurve = null;
                        double stripeResidual = 0.0;
                        // The accepted 3D boundary must have a pcurve on the stripe surface within
                        // seedTolerance; stripeResidual receives the measured deviation for the
                        // trace below.
                        if (exactTerminalBoundary == null ||
                            !BRepOperation.IxviToTryGetDualSurfacePCurveOnEquivalentSurface(
                                exactTerminalBoundary,
                                oldFace.Surface,
                                stripeTerminalDomain,
                                seedTolerance,
                                Math.Max(seedTolerance * 2.0, Precision.eps * 10.0),
                                out exactTerminalUvCurve,
                                out stripeResidual,
                                out terminalFailure))
                        {
                            reason = "exact curved terminal boundary failed: " + terminalFailure;
                            return false;
                        }
                        double terminalResidual = 0.0;
                        // Checks 17 points at curve parameters 0, 1/16, ..., 1 and keeps the
                        // largest distance to the terminal support.
                        int terminalSamples = 16;
                        for (int sampleIndex = 0;
                             sampleIndex <= terminalSamples;
                             sampleIndex++)
                        {
                            GeoPoint terminalPoint =
                                exactTerminalBoundary.PointAt(
                                    (double)sampleIndex / terminalSamples);
                            terminalResidual = Math.Max(
                                terminalResidual,
                                exactTerminalSupport.Surface.GetDistance(terminalPoint));
                        }
                        // For each contact the nearer curve endpoint is taken, and the worse of
                        // the two results counts; a curve from A to B or from B to A both give 0
                        // when the ends match the contacts exactly.
                        double terminalEndpointResidual = Math.Max(
                            Math.Min(
                                exactTerminalBoundary.StartPoint | anchorOnRail1,
                                exactTerminalBoundary.EndPoint | anchorOnRail1),
                            Math.Min(
                                exactTerminalBoundary.StartPoint | anchorOnRail2,
                                exactTerminalBoundary.EndPoint | anchorOnRail2));
                        // Both residuals must be finite and within twenty times the larger of
                        // seedTolerance and tolerance, otherwise the rebuild stops with both
                        // values in the reason.
                        double terminalAcceptanceTolerance =
                            Math.Max(seedTolerance * 20.0, tolerance * 20.0);
                        if (!double.IsFinite(terminalResidual) ||
                            !double.IsFinite(terminalEndpointResidual) ||
                            terminalResidual > terminalAcceptanceTolerance ||
                            terminalEndpointResidual > terminalAcceptanceTolerance)
                        {
                            reason = "exact curved terminal residual=" +
                                     terminalResidual.ToString("G17") + "/" +
                                     terminalEndpointResidual.ToString("G17");
                            return false;
                        }
                        // Sums the endpoint distances for both orientations; the pcurve is
                        // reversed when the reversed pairing is closer, so it runs from the rail 1
                        // contact to the rail 2 contact.
                        double terminalCostForward =
                            (oldFace.Surface.PointAt(exactTerminalUvCurve.StartPoint) | anchorOnRail1) +
                            (oldFace.Surface.PointAt(exactTerminalUvCurve.EndPoint) | anchorOnRail2);
                        double terminalCostReversed =
                            (oldFace.Surface.PointAt(exactTerminalUvCurve.StartPoint) | anchorOnRail2) +
                            (oldFace.Surface.PointAt(exactTerminalUvCurve.EndPoint) | anchorOnRail1);
                        if (terminalCostReversed < terminalCostForward)
                        {
                            exactTerminalUvCurve.Reverse();
                        }
                        // A clone is reversed here so that the boundary runs from the joint's old
                        // start rail to its old end rail, matching the straight-segment case.
                        if (!joint1StartsAtRail1)
                        {
                            // Rail1 can be the terminal circle as well as rail2.
                            // Keep the terminal boundary directed from joint
                            // start to joint end, independently of which long
                            // rail reaches each terminal contact.
                            exactTerminalUvCurve = exactTerminalUvCurve.Clone();
                            exactTerminalUvCurve.Reverse();
                        }
                        provisionalJoint = exactTerminalUvCurve;
                        WriteTrace(
                            "mixed terminal exact curved boundary accepted type=" +
                            provisionalJoint.GetType().Name + " residuals=" +
                            stripeResidual.ToString("G17") + "/" +
                            terminalResidual.ToString("G17") + "/" +
                            terminalEndpointResidual.ToString("G17"));
                    }
                }
                else
                {
                    // Without independent contacts and a terminal support, the joint is the
                    // straight uv segment between the two contacts, directed from the rail the old
                    // joint started on.
                    provisionalJoint = joint1StartsAtRail1
                        ? new Line2D(rail1Uv, rail2Uv)
                        : new Line2D(rail2Uv, rail1Uv);
                }

                // ggy works from each rail's old joint endpoint and its new contact uv; rail 1
                // uses the start-side endpoint and rail 2 the end-side endpoint chosen by
                // joint1StartsAtRail1.
                ICurve2D trimmedRail1PCurve = ggy(oldRail1PCurve, oldFace.Surface.PointAt(oldJointStartRail), rail1Uv);
                ICurve2D trimmedRail2PCurve = ggy(oldRail2PCurve, oldFace.Surface.PointAt(oldJointEndRail), rail2Uv);
                if (trimmedRail1PCurve == null || trimmedRail2PCurve == null)
                {
                    reason = "stored rolling rail trim failed";
                    return false;
                }

                // These UserData tags let the loop after MakeFace recognise which new edge came
                // from which pcurve.
                trimmedRail1PCurve.UserData.Add("IxviTo.RoundEdges.OverlapRail1", true);
                trimmedRail2PCurve.UserData.Add("IxviTo.RoundEdges.OverlapRail2", true);
                provisionalJoint.UserData.Add("IxviTo.RoundEdges.OverlapJointSection", true);
                oldOtherSectionPCurve.UserData.Add("IxviTo.RoundEdges.OverlapOtherSection", true);

                // The four pcurves are passed in loop order, rail 1, joint, rail 2, other section;
                // FromUnorientedList is allowed to orient them as needed.
                Border wire = Border.FromUnorientedList(
                    new ICurve2D[] { trimmedRail1PCurve, provisionalJoint, trimmedRail2PCurve, oldOtherSectionPCurve },
                    true);
                // The new face uses a clone of the old surface, so the old face keeps its own
                // surface object.
                ISurface newSurface = oldFace.Surface.Clone();
                newFace = Face.MakeFace(newSurface, new SimpleShape(wire));
                if (newFace == null)
                {
                    reason = "truncated stripe face construction failed";
                    return false;
                }

                newFace.CopyAttributes(oldFace);
                provisionalRail1 = null;
                provisionalRail2 = null;
                newJointSection = null;
                Edge newOtherSection = null;
                // The first matching pass uses the tags; an edge whose pcurve on the new face is
                // missing is skipped.
                foreach (Edge boundary in newFace.Edges)
                {
                    ICurve2D boundaryPCurve = boundary.Curve2D(newFace);
                    if (boundaryPCurve == null)
                    {
                        continue;
                    }

                    if (boundaryPCurve.UserData.Contains("IxviTo.RoundEdges.OverlapRail1"))
                    {
                        provisionalRail1 = boundary;
                    }
                    else if (boundaryPCurve.UserData.Contains("IxviTo.RoundEdges.OverlapRail2"))
                    {
                        provisionalRail2 = boundary;
                    }
                    else if (boundaryPCurve.UserData.Contains("IxviTo.RoundEdges.OverlapJointSection"))
                    {
                        newJointSection = boundary;
                    }
                    else if (boundaryPCurve.UserData.Contains("IxviTo.RoundEdges.OverlapOtherSection"))
                    {
                        newOtherSection = boundary;
                    }
                }

                // A ggz match by 3D endpoints replaces the tag result when it is non-null; each
                // later call also receives the edges already found.
                Edge geometricJoint = ggz(anchorOnRail1, anchorOnRail2);
                if (geometricJoint != null)
                {
                    newJointSection = geometricJoint;
                }

                Edge geometricOther = ggz(
                    otherEdge.Curve3D.StartPoint,
                    otherEdge.Curve3D.EndPoint,
                    newJointSection);
                if (geometricOther != null)
                {
                    newOtherSection = geometricOther;
                }

                Edge geometricRail1 = ggz(
                    oldFace.Surface.PointAt(trimmedRail1PCurve.StartPoint),
                    oldFace.Surface.PointAt(trimmedRail1PCurve.EndPoint),
                    newJointSection,
                    newOtherSection);
                if (geometricRail1 != null)
                {
                    provisionalRail1 = geometricRail1;
                }

                Edge geometricRail2 = ggz(
                    oldFace.Surface.PointAt(trimmedRail2PCurve.StartPoint),
                    oldFace.Surface.PointAt(trimmedRail2PCurve.EndPoint),
                    newJointSection,
                    newOtherSection,
                    provisionalRail1);
                if (geometricRail2 != null)
                {
                    provisionalRail2 = geometricRail2;
                }

                // When only the other section is still missing, the edges that pass gha are
                // counted, and exactly one of them is accepted; zero or several leave it null.
                if (newOtherSection == null && newJointSection != null &&
                    provisionalRail1 != null && provisionalRail2 != null)
                {
                    Edge[] unmarkedBoundaries = newFace.Edges
                        .Where(gha)
                        .ToArray();
                    if (unmarkedBoundaries.Length == 1)
                    {
                        newOtherSection = unmarkedBoundaries[0];
                    }
                }

                // Any edge still missing ends the rebuild, after tracing which lookups failed,
                // every boundary's endpoints and the expected endpoints for comparison.
                if (provisionalRail1 == null || provisionalRail2 == null ||
                    newJointSection == null || newOtherSection == null)
                {
                    WriteTrace("more-three rebuilt stripe boundary lookup failed joint=" +
                        (newJointSection != null) + " other=" +
                        (newOtherSection != null) + " rail1=" + (provisionalRail1 != null) +
                        " rail2=" + (provisionalRail2 != null));
                    int boundaryIndex = 0;
                    foreach (Edge boundary in newFace.Edges)
                    {
                        WriteTrace("more-three rebuilt boundary[" + (boundaryIndex++) + "]=" +
                            (boundary?.Curve3D == null
                                ? "curve=null"
                                : boundary.Curve3D.StartPoint.ToString() + " -> " +
                                  boundary.Curve3D.EndPoint.ToString()));
                    }
                    WriteTrace("more-three expected joint=" + anchorOnRail1.ToString() + " -> " +
                        anchorOnRail2.ToString());
                    WriteTrace("more-three expected other=" + otherEdge.Curve3D.StartPoint.ToString() + " -> " +
                        otherEdge.Curve3D.EndPoint.ToString());
                    WriteTrace("more-three expected rail1=" +
                        oldFace.Surface.PointAt(trimmedRail1PCurve.StartPoint).ToString() + " -> " +
                        oldFace.Surface.PointAt(trimmedRail1PCurve.EndPoint).ToString());
                    WriteTrace("more-three expected rail2=" +
                        oldFace.Surface.PointAt(trimmedRail2PCurve.StartPoint).ToString() + " -> " +
                        oldFace.Surface.PointAt(trimmedRail2PCurve.EndPoint).ToString());
                    reason = "truncated stripe boundary identification failed";
                    return false;
                }

                exactRailFailure = null;
                // The old rail endpoints at the joint side, in 3D, passed to ghb together with the
                // new contact for the same rail.
                GeoPoint oldRail1Start = oldFace.Surface.PointAt(oldJointStartRail);
                GeoPoint oldRail2Start = oldFace.Surface.PointAt(oldJointEndRail);
                // ghb rebuilds rail 1 from the original rail, its provisional edge and support 1;
                // a null result ends the rebuild, with exactRailFailure as the reason when ghb set
                // it.
                exactRail1 = ghb(
                    original.TangentRailOnSupport1,
                    provisionalRail1,
                    original.Support1,
                    oldRail1Start,
                    anchorOnRail1);
                if (exactRail1 == null)
                {
                    reason = exactRailFailure ?? "first shared overlap rail failed";
                    return false;
                }

                WriteTrace(
                    "more-three exact rebuilt rail1=" +
                    exactRail1.Curve3D.StartPoint.ToString() + " -> " +
                    exactRail1.Curve3D.EndPoint.ToString() +
                    " expectedNew=" + anchorOnRail1.ToString());

                exactRail2 = ghb(
                    original.TangentRailOnSupport2,
                    provisionalRail2,
                    original.Support2,
                    oldRail2Start,
                    anchorOnRail2);
                if (exactRail2 == null)
                {
                    reason = exactRailFailure ?? "second shared overlap rail failed";
                    return false;
                }

                WriteTrace(
                    "more-three exact rebuilt rail2=" +
                    exactRail2.Curve3D.StartPoint.ToString() + " -> " +
                    exactRail2.Curve3D.EndPoint.ToString() +
                    " expectedNew=" + anchorOnRail2.ToString());

                // The sections are searched again with ggz because the exact rails replaced the
                // provisional ones; the other section can fall back to a single edge that passes
                // ghc.
                newJointSection = ggz(anchorOnRail1, anchorOnRail2, exactRail1, exactRail2);
                newOtherSection = ggz(
                    otherEdge.Curve3D.StartPoint,
                    otherEdge.Curve3D.EndPoint,
                    exactRail1,
                    exactRail2,
                    newJointSection);
                if (newOtherSection == null && newJointSection != null)
                {
                    Edge[] measuredOtherBoundaries = newFace.Edges
                        .Where(ghc)
                        .ToArray();
                    if (measuredOtherBoundaries.Length == 1)
                    {
                        newOtherSection = measuredOtherBoundaries[0];
                    }
                }
                // Both sections need a 3D curve, because the centre, the reversal test and the
                // trace read it.
                if (newJointSection?.Curve3D == null || newOtherSection?.Curve3D == null)
                {
                    reason = "rebuilt stripe section missing";
                    return false;
                }

                // Centre of the rolling section: a point on the sweep's AlongCurve at the station
                // value, or for a torus Location + cos(a)*XAxis + sin(a)*YAxis, so a = 0 gives
                // Location + XAxis; an elliptic joint gives its centre.
                if (newFace.Surface is GeneralSweptCurve rebuiltSweep)
                {
                    rebuiltCenter = rebuiltSweep.AlongCurve.PointAt(alongValue);
                }
                else if (newFace.Surface is RalveLin.GeoObject.ToroidalSurface rebuiltTorus)
                {
                    rebuiltCenter = rebuiltTorus.Location +
                                    Math.Cos(alongValue) * rebuiltTorus.XAxis +
                                    Math.Sin(alongValue) * rebuiltTorus.YAxis;
                }
                else if (newJointSection.Curve3D is RalveLin.GeoObject.Ellipse rebuiltEllipse)
                {
                    rebuiltCenter = rebuiltEllipse.Center;
                }
                else if (newFace.Surface is CoonsBoundarySurface)
                {
                    rebuiltCenter = exactAnchorContact;
                }
                else if (!independentContacts)
                {
                    reason = "unsupported overlap stripe surface " +
                             newFace.Surface.GetType().Name;
                    return false;
                }
                else
                {
                    // An exact Coons boundary is local data, not a continuous
                    // rolling-circle centre locus.
                    rebuiltCenter = exactAnchorContact;
                }

                // The centre should lie one radius from the anchor contact; for example, a
                // distance of 5.0000001 with radius 5 gives 1e-7, checked only outside independent
                // mode against twenty tolerances.
                double rebuiltCenterResidual =
                    Math.Abs((rebuiltCenter | exactAnchorContact) - Math.Abs(radius));
                if (!independentContacts)
                {
                    if (!double.IsFinite(rebuiltCenterResidual) ||
                        rebuiltCenterResidual > tolerance * 20.0)
                    {
                        reason = "overlap center residual=" +
                                 rebuiltCenterResidual.ToString("G17");
                        return false;
                    }
                }

                // The record keeps the source axis data and supports, takes the exact rails, and
                // places the new joint back into the same section slot (1 or 2) that the old joint
                // held.
                rebuilt = new IxviToFilletStripeData
                {
                    SourceEdge = original.SourceEdge,
                    AxisCurve = original.AxisCurve,
                    SourceAxisStart = original.SourceAxisStart,
                    SourceAxisEnd = original.SourceAxisEnd,
                    SourceAxisStartParameter = original.SourceAxisStartParameter,
                    SourceAxisEndParameter = original.SourceAxisEndParameter,
                    StripeFace = newFace,
                    Support1 = original.Support1,
                    Support2 = original.Support2,
                    TangentRailOnSupport1 = exactRail1,
                    TangentRailOnSupport2 = exactRail2,
                    SectionEdge1 = joint1IsSource ? newJointSection : newOtherSection,
                    SectionEdge2 = joint1IsSource ? newOtherSection : newJointSection,
                    SectionPCurve1 = (joint1IsSource ? newJointSection : newOtherSection).Curve2D(newFace),
                    SectionPCurve2 = (joint1IsSource ? newOtherSection : newJointSection).Curve2D(newFace)
                };

                // The returned section is a surface curve on the new face built from the joint's
                // pcurve; without that pcurve, rebuilt is cleared again and the call fails.
                ICurve2D rebuiltSectionUv = newJointSection.Curve2D(newFace)?.Clone();
                if (rebuiltSectionUv == null)
                {
                    reason = "rebuilt stripe section pcurve missing";
                    rebuilt = null;
                    return false;
                }

                rebuiltSection = new RalveLin.GeoObject.SurfaceCurve(newFace.Surface, rebuiltSectionUv);
                // Compares endpoint distances in both directions and reverses the surface curve
                // when it runs opposite to the joint edge's 3D curve.
                double rebuiltForward = (rebuiltSection.StartPoint | newJointSection.Curve3D.StartPoint)
                                      + (rebuiltSection.EndPoint | newJointSection.Curve3D.EndPoint);
                double rebuiltReversed = (rebuiltSection.StartPoint | newJointSection.Curve3D.EndPoint)
                                       + (rebuiltSection.EndPoint | newJointSection.Curve3D.StartPoint);
                if (rebuiltReversed < rebuiltForward)
                {
                    rebuiltSection.Reverse();
                }

                WriteTrace(
                    "more-three rebuilt section=" + rebuiltSection.StartPoint.ToString() + " -> " +
                    rebuiltSection.EndPoint.ToString() + " jointEdge=" +
                    newJointSection.Curve3D.StartPoint.ToString() + " -> " +
                    newJointSection.Curve3D.EndPoint.ToString());
                return true;
            }
            catch (Exception ex)
            {
                // Any exception in the rebuild becomes a false result with the exception type and
                // message as the reason and both out curves cleared.
                reason = ex.GetType().Name + ": " + ex.Message;
                rebuilt = null;
                rebuiltSection = null;
                return false;
            }
        }

        /// <summary>
        /// Writes the 3D curve type, start, middle (parameter 0.5) and end points, plus the same
        /// for the pcurve, and writes nothing unless traceRoundEdges is set; a null edge curve or
        /// pcurve is reported as null.
        /// </summary>
        internal void TraceMixedSourceEdge(string label, Edge edge, RalveLin.Curve2D.ICurve2D pcurve)
        {
            if (!traceRoundEdges)
            {
                return;
            }

            WriteTrace("mixed source " + label + " types=" + (edge?.Curve3D?.GetType().Name ?? "null") + "/" + (pcurve?.GetType().Name ?? "null"));
            if (edge?.Curve3D != null)
            {
                WriteTrace("mixed source " + label + " start=" + edge.Curve3D.StartPoint.ToString());
                WriteTrace("mixed source " + label + " middle=" + edge.Curve3D.PointAt(0.5).ToString());
                WriteTrace("mixed source " + label + " end=" + edge.Curve3D.EndPoint.ToString());
            }

            if (pcurve != null)
            {
                WriteTrace("mixed source " + label + " uv-start=" + pcurve.StartPoint.ToString());
                WriteTrace("mixed source " + label + " uv-middle=" + pcurve.PointAt(0.5).ToString());
                WriteTrace("mixed source " + label + " uv-end=" + pcurve.EndPoint.ToString());
            }
        }

        /// <summary>
        /// Replaces the stripe face with a Coons patch bounded by the kept other section, both
        /// rails and exactJointCurve; the old rail and other-section edges are reinstalled on the
        /// new face, and a new edge becomes the joint. It returns false with a reason on any check
        /// that fails.
        /// </summary>
        internal bool TryPromoteExactCoonsStripe(BRepOperation.IxviToFilletStripeData stripe, RalveLin.GeoObject.ICurve exactJointCurve, double boundaryTolerance, out BRepOperation.IxviToFilletStripeData promoted, out Edge promotedJointEdge, out string reason)
        {
            this.exactJointCurve = exactJointCurve;
            this.boundaryTolerance = boundaryTolerance;
            promoted = null;
            promotedJointEdge = null;
            reason = null;
            oldFace = stripe?.StripeFace;
            if (oldFace?.Surface == null || exactJointCurve == null ||
                stripe.SectionEdge1?.Curve3D == null || stripe.SectionEdge2?.Curve3D == null ||
                stripe.TangentRailOnSupport1?.Curve3D == null || stripe.TangentRailOnSupport2?.Curve3D == null)
            {
                reason = "exact Coons stripe data incomplete";
                return false;
            }

            // The section nearer to the exact curve by cxu is the joint; with a tie SectionEdge1
            // is chosen.
            double section1Distance = cxu(stripe.SectionEdge1);
            double section2Distance = cxu(stripe.SectionEdge2);
            bool joint1IsSource = section1Distance <= section2Distance;
            Edge jointEdge = joint1IsSource ? stripe.SectionEdge1 : stripe.SectionEdge2;
            Edge otherSectionEdge = joint1IsSource ? stripe.SectionEdge2 : stripe.SectionEdge1;
            // Even the nearer section must be within four boundary tolerances; for example a
            // tolerance of 1e-6 rejects a distance above 4e-6.
            if (Math.Min(section1Distance, section2Distance) > boundaryTolerance * 4.0)
            {
                reason = "exact Coons joint endpoints do not match stripe";
                return false;
            }

            Edge rail1 = stripe.TangentRailOnSupport1;
            Edge rail2 = stripe.TangentRailOnSupport2;
            GeoPoint originalJointStart, originalJointEnd, originalRail2Start, originalRail2End;
            // cxv gives each rail's two endpoints; rail 1's pair becomes the joint start and end
            // corners, and rail 2's pair the other two corners.
            if (!cxv(rail1, out originalJointStart, out originalJointEnd) ||
                !cxv(rail2, out originalRail2Start, out originalRail2End))
            {
                reason = "exact Coons rail endpoints do not match joint";
                return false;
            }

            // Four boundary curves from cxw: bottom runs jointEnd to rail2End, rail 2 side runs
            // rail2End to rail2Start, top runs jointStart to rail2Start, and rail 1 side runs
            // jointEnd to jointStart, so adjacent curves share corners.
            ICurve jointRailBottom = cxw(
                otherSectionEdge.Curve3D, originalJointEnd, originalRail2End);
            ICurve rail2Side = cxw(
                rail2.Curve3D, originalRail2End, originalRail2Start);
            ICurve jointTop = cxw(
                exactJointCurve, originalJointStart, originalRail2Start);
            ICurve rail1Side = cxw(
                rail1.Curve3D, originalJointEnd, originalJointStart);
            if (jointRailBottom == null || rail2Side == null || jointTop == null || rail1Side == null)
            {
                reason = "exact Coons boundary curves do not meet";
                return false;
            }

            // Curve order in the constructor follows the four boundaries built above, with the
            // exact joint curve as the third side.
            var coonsSurface = new CoonsBoundarySurface(
                jointRailBottom,
                rail2Side,
                jointTop,
                rail1Side);
            // The Coons surface is parameterised on the unit square, so the face is bounded by the
            // rectangle 0..1 by 0..1.
            newFace = Face.MakeFace(
                coonsSurface,
                new SimpleShape(Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
            if (newFace == null)
            {
                reason = "exact Coons face construction failed";
                return false;
            }

            newFace.CopyAttributes(oldFace);
            // Orientation flag is copied as well as attributes so that the new face points the
            // same way as the old one.
            newFace.OrientedOutward = oldFace.OrientedOutward;

            // cxx finds the new face's edge for each corner pair, using the same pairs as the
            // boundary curves; any missing edge ends the promotion.
            Edge newJointBottom = cxx(originalJointEnd, originalRail2End);
            Edge newRail2Side = cxx(originalRail2End, originalRail2Start);
            Edge newJointTop = cxx(originalJointStart, originalRail2Start);
            Edge newRail1Side = cxx(originalJointEnd, originalJointStart);
            if (newJointBottom == null || newRail2Side == null ||
                newJointTop == null || newRail1Side == null)
            {
                reason = "exact Coons boundary topology missing";
                return false;
            }

            // The three kept edges must agree: if all need reversing, the whole face is reversed
            // instead; if only some do, no single face orientation fits them and the promotion
            // fails.
            bool reverseJoin = cxy(otherSectionEdge, newJointBottom);
            bool reverseRail2 = cxy(rail2, newRail2Side);
            bool reverseRail1 = cxy(rail1, newRail1Side);
            if (reverseJoin && reverseRail2 && reverseRail1)
            {
                newFace.ReverseOrientation();
            }
            else if (reverseJoin || reverseRail2 || reverseRail1)
            {
                reason = "exact Coons retained boundaries have mixed orientations";
                return false;
            }

            // cxz installs each kept edge on the new face in place of the matching new boundary
            // edge; rail 1 is tried only after the other section and rail 2 succeed.
            if (!cxz(otherSectionEdge, newJointBottom) ||
                !cxz(rail2, newRail2Side) ||
                !cxz(rail1, newRail1Side))
            {
                reason = "exact Coons retained-boundary installation failed";
                return false;
            }

            // Both kept rails go through gay after installation.
            gay(rail1);
            gay(rail2);

            // Rails and the other section keep their original edges; only the joint slot, chosen
            // by joint1IsSource, receives the new top edge.
            promoted = new BRepOperation.IxviToFilletStripeData
            {
                SourceEdge = stripe.SourceEdge,
                AxisCurve = stripe.AxisCurve,
                SourceAxisStart = stripe.SourceAxisStart,
                SourceAxisEnd = stripe.SourceAxisEnd,
                SourceAxisStartParameter = stripe.SourceAxisStartParameter,
                SourceAxisEndParameter = stripe.SourceAxisEndParameter,
                StripeFace = newFace,
                Support1 = stripe.Support1,
                Support2 = stripe.Support2,
                TangentRailOnSupport1 = rail1,
                TangentRailOnSupport2 = rail2,
                SectionEdge1 = joint1IsSource ? newJointTop : otherSectionEdge,
                SectionEdge2 = joint1IsSource ? otherSectionEdge : newJointTop
            };
            // Section pcurves are read after installation so that they come from the new face.
            promoted.SectionPCurve1 = promoted.SectionEdge1.Curve2D(newFace);
            promoted.SectionPCurve2 = promoted.SectionEdge2.Curve2D(newFace);

            promotedJointEdge = newJointTop;
            // The replaced joint edge's 3D curve is passed to fzs with a tag naming this
            // promotion.
            fzs(jointEdge.Curve3D, "exact-coons-joint-promoted");
            WriteTrace("promoted transition stripe to exact four-boundary Coons surface");
            return true;
        }
    }
}
