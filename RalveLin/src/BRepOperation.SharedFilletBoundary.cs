/*
 * Attaches a straight rolling round to a solid. TryShareFilletBoundary turns a provisional fillet
 * boundary into one Edge whose 3D curve is checked against a pcurve on the fillet face and a
 * pcurve on the neighbouring support face. TryBuildSectionArc makes the circular cross-section
 * through the two contact points around a center point. RebuildShellWithRound extrudes that arc
 * along the rounded edge into the round face, takes the new support faces from
 * TryReplaceSupportFace, replaces both end faces with caps, and then tries to close a new shell,
 * first directly and then by two sewing modes. Failures come back as false or null, with a reason
 * in an out parameter or a log line.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing.Drawing2D;
using System.Linq;
using static System.Math;

namespace RalveLin
{
    /// <summary>
    /// deals with boolean operations and blend operations
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Validates, completes and publishes one boundary shared by a newly generated fillet/blend and an
        /// already-valid adjacent support face. The shared Edge then owns the canonical full curve with one
        /// pcurve per adjacent face.
        /// </summary>
        static bool TryShareFilletBoundary(Edge provisionalEdge, Face filletFace, Face supportFace,
            ICurve2D? knownSupportPCurve, double precision, out Edge? sharedEdge, out string? reason,
            bool preserveProvisionalCurve3D = false, ICurve? authoritativeCurve3D = null)
        {
            // Outputs are cleared first so every early return leaves sharedEdge null. On the two
            // ExactBoundaryCurve failures the reason is the interval failure text that call wrote.
            // On a failed canonical build at the end, it is that builder's own reason.
            sharedEdge = null; reason = null;
            // The provisional edge needs a 3D curve and both vertices, and both faces need a
            // surface, because every later check lifts pcurves onto the surfaces and compares them
            // with the vertices.
            if (provisionalEdge?.Curve3D == null || provisionalEdge.Vertex1 == null || provisionalEdge.Vertex2 == null ||
                filletFace?.Surface == null || supportFace?.Surface == null)
                { reason = "invalid provisional boundary"; return false; }
            try
            {
                // The pairing tolerance is 100 times the caller's precision, but never below the
                // larger of 1e-6 and 1000 eps. Example: precision 1e-4 gives 1e-2 unless 1000 eps
                // is larger, and precision 0 falls back to that floor. The residual checks further
                // down allow 20 times this value.
                double pairTolerance = Math.Max(Math.Abs(precision) * 100.0, Math.Max(Precision.eps * 1000.0, 1e-6));
                string? curveIntervalFailure = null;
                // The fillet pcurve is cloned from the provisional edge, so the period adjustment
                // below changes only this copy and not the edge the caller still holds.
                ICurve2D? filletPCurve = provisionalEdge.Curve2D(filletFace)?.Clone();
                ICurve2D? supportPCurve = knownSupportPCurve != null ? knownSupportPCurve.Clone() : null;
                // Without a known support pcurve, the exact 3D boundary is projected onto the
                // support surface. A null boundary aborts here with the failure text that
                // ExactBoundaryCurve wrote.
                if (supportPCurve == null)
                {
                    ICurve? boundary = ExactBoundaryCurve(provisionalEdge, authoritativeCurve3D, pairTolerance,
                        ref curveIntervalFailure);
                    if (boundary == null)
                    {
                        reason = curveIntervalFailure;
                        return false;
                    }
                    supportPCurve = supportFace.Surface.GetProjectedCurve(boundary, 0.0);
                }
                if (filletPCurve == null || supportPCurve == null) { reason = "stored/projected pcurve missing"; return false; }
                // Period adjustment moves each pcurve into the parameter extent of its face's
                // area. A failure is swallowed and the unadjusted pcurve goes on to the endpoint
                // test.
                try { SurfaceHelper.AdjustPeriodic(filletFace.Surface, filletFace.Area.GetExtent(), filletPCurve); } catch { }
                try { SurfaceHelper.AdjustPeriodic(supportFace.Surface, supportFace.Area.GetExtent(), supportPCurve); } catch { }
                // Both pcurves must map their ends onto the provisional vertices within
                // pairTolerance, as judged by PCurveMatchesVertices.
                bool filletMatches = PCurveMatchesVertices(filletFace, filletPCurve, provisionalEdge, pairTolerance);
                bool supportMatches = PCurveMatchesVertices(supportFace, supportPCurve, provisionalEdge, pairTolerance);
                // A known support pcurve that misses the vertices is not kept. The exact boundary
                // is projected in its place, and that projection is used only if its own endpoints
                // match. Otherwise supportMatches stays false and the mismatch report below is
                // returned.
                if (!supportMatches && knownSupportPCurve != null)
                {
                    ICurve? knownRail = ExactBoundaryCurve(provisionalEdge, authoritativeCurve3D, pairTolerance,
                        ref curveIntervalFailure);
                    ICurve2D? rectified = knownRail == null ? null :
                        supportFace.Surface.GetProjectedCurve(knownRail, 0.0);
                    if (rectified != null)
                    {
                        try
                        { SurfaceHelper.AdjustPeriodic(supportFace.Surface,
                            supportFace.Area.GetExtent(), rectified); }
                        catch { }
                        if (PCurveMatchesVertices(supportFace, rectified, provisionalEdge,
                            pairTolerance))
                        {
                            supportPCurve = rectified;
                            supportMatches = true;
                            LogRound("stored offset rail replaced by projected exact tangent boundary");
                        }
                    }
                }
                // Fails with both endpoint errors in the message. The stated tolerance is 20 times
                // pairTolerance, the same multiple the residual checks below use. G17 prints each
                // value with enough digits to round-trip.
                if (!filletMatches || !supportMatches)
                {
                    reason = "pcurve endpoints do not match provisional vertices fillet=" +
                        PCurveEndpointError(filletFace, filletPCurve, provisionalEdge).ToString("G17") + " support=" +
                        PCurveEndpointError(supportFace, supportPCurve, provisionalEdge).ToString("G17") + " tolerance=" +
                        (pairTolerance * 20.0).ToString("G17");
                    return false;
                }
                // Preserve mode keeps the exact 3D boundary as the edge curve and fits both
                // pcurves to it. The later paths do the opposite and derive the 3D curve from the
                // pcurves.
                if (preserveProvisionalCurve3D)
                {
                    ICurve? exactBoundary = ExactBoundaryCurve(
                        provisionalEdge, authoritativeCurve3D, pairTolerance,
                        ref curveIntervalFailure);
                    if (exactBoundary == null)
                    {
                        reason = curveIntervalFailure;
                        return false;
                    }
                    ICurve2D preservedFilletPCurve = filletPCurve;
                    ICurve2D preservedSupportPCurve = supportPCurve;
                    // The tolerance scales with the chord between the curve's ends. Example: ends
                    // 1000 units apart give 1e-5, while ends 10 units apart give 1e-7, so the 1e-6
                    // floor applies (or 1000 eps if that is larger).
                    double preserveTolerance = Math.Max(Precision.eps * 1000.0,
                        Math.Max(1e-6, (exactBoundary.StartPoint | exactBoundary.EndPoint) * 1e-8));
                    // The stored fillet pcurve is kept when its image on the fillet surface stays
                    // on the exact boundary within preserveTolerance. Otherwise a fresh projection
                    // of a clone of the boundary is used.
                    double fullResidual = PCurveResidual(filletFace, preservedFilletPCurve,
                        exactBoundary);
                    ICurve2D preservedFilletForFace;
                    if (double.IsFinite(fullResidual) &&
                        fullResidual <= preserveTolerance)
                    {
                        preservedFilletForFace = preservedFilletPCurve.Clone();
                        LogRound("stored rail retained exact generated-face domain pcurve residual=" +
                            fullResidual.ToString("G17"));
                    }
                    else
                    {
                        preservedFilletForFace = filletFace.Surface.GetProjectedCurve(
                            exactBoundary.Clone(), 0.0);
                    }
                    // The stored support pcurve may reach beyond the boundary, so the exact
                    // endpoints are located on it and it is trimmed to that span. An exception or
                    // a residual miss leaves this null, and the code falls back to projecting the
                    // boundary.
                    ICurve2D preservedSupportForFace = null;
                    try
                    {
                        ICurve supportBoundary = new SurfaceCurve(supportFace.Surface,
                            preservedSupportPCurve.Clone());
                        double interiorStart = supportBoundary.PositionOf(exactBoundary.StartPoint, 0.0);
                        double interiorEnd = supportBoundary.PositionOf(exactBoundary.EndPoint, 1.0);
                        double startResidual = supportBoundary.PointAt(interiorStart) | exactBoundary.StartPoint;
                        double endResidual = supportBoundary.PointAt(interiorEnd) | exactBoundary.EndPoint;
                        // Both located parameters must be finite, and the surface points at them
                        // must lie within preserveTolerance of the exact endpoints, before any
                        // trimming is done.
                        if (double.IsFinite(interiorStart) && double.IsFinite(interiorEnd) &&
                            startResidual <= preserveTolerance && endResidual <= preserveTolerance)
                        {
                            ICurve2D trimmed;
                            // Trim takes an ascending interval. A span found backwards is
                            // therefore trimmed as [end, start] and then reversed, so it runs from
                            // the boundary's start to its end.
                            if (interiorStart <= interiorEnd)
                                trimmed = preservedSupportPCurve.Trim(
                                    interiorStart, interiorEnd);
                            else
                            {
                                trimmed = preservedSupportPCurve.Trim(
                                    interiorEnd, interiorStart);
                                trimmed?.Reverse();
                            }
                            // The trimmed piece is checked along its whole length, not only at its
                            // ends.
                            double trimmedResidual = PCurveResidual(supportFace, trimmed,
                                exactBoundary);
                            if (double.IsFinite(trimmedResidual) &&
                                trimmedResidual <= preserveTolerance)
                            {
                                preservedSupportForFace = trimmed;
                                LogRound("stored rail trimmed exact support pcurve parameters=" +
                                    interiorStart.ToString("G17") + "->" +
                                    interiorEnd.ToString("G17") + " residual=" +
                                    trimmedResidual.ToString("G17"));
                            }
                        }
                    }
                    catch { preservedSupportForFace = null; }
                    if (preservedSupportForFace == null)
                    {
                        preservedSupportForFace = supportFace.Surface.GetProjectedCurve(
                            exactBoundary.Clone(), 0.0);
                    }
                    // Either fallback projection may return null, and the edge cannot be built
                    // without both pcurves.
                    if (preservedFilletForFace == null || preservedSupportForFace == null)
                    {
                        reason = "authoritative boundary projection missing"; return false;
                    }
                    // Endpoints are checked here and again after the start-point period shift
                    // below, because moving a pcurve by a period changes its parameter values.
                    if (!PCurveMatchesVertices(filletFace, preservedFilletForFace, provisionalEdge,
                             pairTolerance) || !PCurveMatchesVertices(supportFace,
                             preservedSupportForFace, provisionalEdge, pairTolerance))
                    {
                        reason = "authoritative boundary projection endpoints mismatch vertices";
                        return false;
                    }
                    try
                    {
                        // AdjustPeriodicStartPoint shifts each new pcurve toward the start of the
                        // pcurve it replaces, so it lands on the same period copy as the face
                        // domain. A failure is ignored; the recheck that follows still catches a
                        // mismatch.
                        SurfaceHelper.AdjustPeriodicStartPoint(filletFace.Surface,
                            preservedFilletPCurve.StartPoint, preservedFilletForFace);
                    }
                    catch { }
                    try
                    {
                        SurfaceHelper.AdjustPeriodicStartPoint(supportFace.Surface,
                            preservedSupportPCurve.StartPoint, preservedSupportForFace);
                    }
                    catch { }
                    if (!PCurveMatchesVertices(filletFace, preservedFilletForFace, provisionalEdge, pairTolerance) ||
                        !PCurveMatchesVertices(supportFace, preservedSupportForFace, provisionalEdge, pairTolerance))
                    {
                        reason = "period-adjusted authoritative pcurve endpoints mismatch vertices";
                        return false;
                    }
                    double supportResidual = 0.0, filletResidual = 0.0;
                    // Thirteen samples are taken, dense near both ends (1e-9, 1e-7 and their
                    // mirrors near 1) and at every eighth in between. A pcurve that drifts right
                    // at an endpoint or across a seam is caught this way. The largest gap for each
                    // face is kept.
                    foreach (double t in new[] { 0.0, 1e-9, 1e-7, 0.125, 0.25, 0.375, 0.5, 0.625,
                        0.75, 0.875, 0.9999999, 1.0 - 1e-9, 1.0 })
                    {
                        GeoPoint b = exactBoundary.PointAt(t);
                        filletResidual = Math.Max(filletResidual,
                            filletFace.Surface.PointAt(preservedFilletForFace.PointAt(t)) | b);
                        supportResidual = Math.Max(supportResidual,
                            supportFace.Surface.PointAt(preservedSupportForFace.PointAt(t)) | b);
                    }
                    // The worse of the two faces decides the result. A non-finite value or
                    // anything above preserveTolerance rejects, and the reason lists both per-face
                    // residuals.
                    double exactResidual = Math.Max(filletResidual, supportResidual);
                    if (!double.IsFinite(exactResidual) || exactResidual > preserveTolerance)
                    {
                        reason = "authoritative provisional boundary leaves surfaces residual=" +
                            exactResidual.ToString("G17") + " fillet=" + filletResidual.ToString("G17") +
                            " support=" + supportResidual.ToString("G17") + " tolerance=" + preserveTolerance.ToString("G17");
                        return false;
                    }
                    // The edge gets fresh vertices at the exact curve's ends rather than the
                    // provisional vertices. It registers the fillet face as primary and the
                    // support face as secondary, each with its fitted pcurve.
                    sharedEdge = new Edge(null, exactBoundary);
                    sharedEdge.SetVertices(new Vertex(exactBoundary.StartPoint), new Vertex(exactBoundary.EndPoint));
                    sharedEdge.SetPrimary(filletFace, preservedFilletForFace, true);
                    sharedEdge.SetSecondary(supportFace, preservedSupportForFace, true);
                    LogRound("stored rail kept authoritative provisional 3d residual=" + exactResidual.ToString("G17") +
                        " fillet=" + filletResidual.ToString("G17") + " support=" + supportResidual.ToString("G17") +
                        " curve=" + exactBoundary.GetType().Name +
                        " filletPCurve=" + preservedFilletForFace.GetType().Name +
                        " supportPCurve=" + preservedSupportForFace.GetType().Name);
                    return true;
                }
                // Known-pcurve path: the 3D curve is the support pcurve lifted onto the support
                // surface. At the same thirteen parameters, the fillet pcurve lifted onto the
                // fillet surface must stay within 20 times pairTolerance of it. Because equal
                // parameters are compared, both pcurves must be parametrised alike along the
                // boundary.
                if (knownSupportPCurve != null)
                {
                    ICurve? boundary = new SurfaceCurve(supportFace.Surface, supportPCurve);
                    if (boundary == null) { reason = "support pcurve could not make rail curve"; return false; }
                    double residual = 0.0; foreach (double t in new[] { 0.0, 1e-9, 1e-7, .125, .25, .375, .5, .625, .75, .875,
                        0.9999999, 1.0 - 1e-9, 1.0 })
                        residual = Math.Max(residual, boundary.PointAt(t) | filletFace.Surface.PointAt(filletPCurve.PointAt(t)));
                    if (!double.IsFinite(residual) || residual > pairTolerance * 20)
                    { reason = "known rail pcurves disagree residual=" + residual.ToString("G17"); return false; }
                    sharedEdge = new Edge(null, boundary);
                    sharedEdge.SetVertices(new Vertex(boundary.StartPoint), new Vertex(boundary.EndPoint));
                    sharedEdge.SetPrimary(filletFace, filletPCurve, true);
                    sharedEdge.SetSecondary(supportFace, supportPCurve, true);
                    return true;
                }
                // Remaining path: a canonical 3D curve and both pcurves are rebuilt from the
                // stored pcurves. A false result or any null output returns false with the
                // builder's reason unchanged.
                if (!BRepOffsetTrim.TryBuildCanonicalCurveFromStoredPCurves(supportFace, supportPCurve, filletFace,
                        filletPCurve, pairTolerance, out ICurve? curve, out ICurve2D? supportCurve,
                        out ICurve2D? filletCurve, out reason) || curve == null || supportCurve == null ||
                    filletCurve == null) return false;
                // The canonical curve may run either way, so the summed endpoint gaps to Vertex1
                // and Vertex2 are compared with the swapped pairing. Example: direct 0.4 and
                // reverse 1e-7 reverses the curve and both pcurves together, keeping all three
                // consistent, and direct becomes 1e-7.
                double direct = curve.StartPoint.Distance(provisionalEdge.Vertex1.Position) +
                    curve.EndPoint.Distance(provisionalEdge.Vertex2.Position);
                double reverse = curve.StartPoint.Distance(provisionalEdge.Vertex2.Position) + curve.EndPoint.Distance(provisionalEdge.Vertex1.Position);
                if (reverse < direct)
                { curve.Reverse(); supportCurve.Reverse(); filletCurve.Reverse(); direct = reverse; }
                // After orientation, the summed endpoint gap must be within 20 times
                // pairTolerance.
                if (direct > pairTolerance * 20)
                { reason = "canonical curve endpoints do not match provisional vertices"; return false; }
                // Five samples at t = 0, 0.25, 0.5, 0.75 and 1 check both lifted pcurves against
                // the canonical curve.
                double curveResidual = 0.0;
                for (int i = 0; i <= 4; i++)
                {
                    double t = i / 4.0;
                    GeoPoint p = curve.PointAt(t);
                    curveResidual = Math.Max(curveResidual,
                        supportFace.Surface.PointAt(supportCurve.PointAt(t)) | p);
                    curveResidual = Math.Max(curveResidual,
                        filletFace.Surface.PointAt(filletCurve.PointAt(t)) | p);
                }
                if (curveResidual > pairTolerance * 20)
                { reason = "canonical curve leaves support surfaces residual=" + curveResidual.ToString("G17"); return false; }
                sharedEdge = new Edge(null, curve);
                sharedEdge.SetVertices(new Vertex(curve.StartPoint), new Vertex(curve.EndPoint));
                sharedEdge.SetPrimary(filletFace, filletCurve, true);
                sharedEdge.SetSecondary(supportFace, supportCurve, true);
                return true;
            }
            catch (Exception e) { reason = e.GetType().Name + ": " + e.Message; sharedEdge = null; return false; }
        }

        /// <summary>
        /// Builds the round section arc around the start point of the center curve. The arc runs from the contact
        /// point on the primary face to the contact point on the secondary face; its radius is the mean distance
        /// of both contacts from the center.
        /// </summary>
        static bool TryBuildSectionArc(Face primaryFace, Face secondaryFace,
            ICurve? centerCurve, double sectionRadius,
            out Ellipse? sectionArc,
            ICurve2D? primaryCenterPCurve = null,
            ICurve2D? secondaryCenterPCurve = null)
        {
            // Only the start point of the center curve is used, so the arc is the cross-section at
            // that single point.
            sectionArc = null;
            if (primaryFace?.Surface == null || secondaryFace?.Surface == null || centerCurve == null)
                return false;
            try
            {
                GeoPoint center = centerCurve.StartPoint;
                GeoPoint centerOnPrimary;
                GeoPoint centerOnSecondary;
                // Contacts come from the start points of the two center pcurves when both are
                // supplied. If either is missing, both contacts are searched with
                // FindSupportContact, using the section radius.
                if (primaryCenterPCurve != null && secondaryCenterPCurve != null)
                {
                    centerOnPrimary = primaryFace.Surface.PointAt(primaryCenterPCurve.StartPoint);
                    centerOnSecondary = secondaryFace.Surface.PointAt(secondaryCenterPCurve.StartPoint);
                }
                else if (!FindSupportContact(primaryFace, center, sectionRadius, out centerOnPrimary) ||
                         !FindSupportContact(secondaryFace, center, sectionRadius, out centerOnSecondary))
                {
                    return false;
                }
                GeoVector sectionToPrimary = centerOnPrimary - center;
                GeoVector sectionToSecondary = centerOnSecondary - center;
                if (sectionToPrimary.IsNullVector() || sectionToSecondary.IsNullVector())
                    return false;

                // The radius is the mean contact distance. Example: contacts 4.9 and 5.1 from the
                // center give 5.0, so with unequal distances the arc ends miss the contacts
                // slightly; the endpoint errors logged below show this.
                double sectionSpineRadius = 0.5 * (sectionToPrimary.Length +
                    sectionToSecondary.Length);
                if (sectionSpineRadius <= Precision.eps)
                    return false;
                LogRound("section contacts center-to-support=" + sectionToPrimary.Length.ToString("G17") +
                    "/" + sectionToSecondary.Length.ToString("G17") + " centerCurve=" + centerCurve.GetType().Name);
                // The cross product of the two contact directions is the section-plane normal.
                // Parallel or opposite contacts give a null vector and no plane.
                GeoVector normal = sectionToPrimary ^ sectionToSecondary;
                if (normal.IsNullVector())
                    return false;
                normal.Norm();
                // normal ^ sectionToPrimary lies in the plane at right angles to sectionToPrimary.
                // This puts the secondary contact on the positive side of the second plane
                // direction.
                GeoVector axis = normal ^ sectionToPrimary;
                if (axis.IsNullVector())
                    return false;
                axis.Norm();
                // The dot product is clamped to [-1, 1] so rounding cannot push Acos to NaN.
                // Example: perpendicular contacts give π/2, a quarter arc.
                double angle = Math.Acos(Math.Max(-1.0, Math.Min(1.0,
                    sectionToPrimary.Normalized * sectionToSecondary.Normalized)));
                // Nearly coincident or nearly opposite contacts are rejected, since the arc would
                // be empty or half a circle with an unstable plane.
                if (angle <= Precision.eps || angle >= Math.PI - Precision.eps)
                    return false;

                Plane sectionPlane = new Plane(center, sectionToPrimary, axis);
                Ellipse candidate = Ellipse.Construct();
                // The arc sweeps from angle 0 to the contact angle in sectionPlane around the
                // center, at the mean radius.
                candidate.SetArcPlaneCenterRadiusAngles(sectionPlane, center, sectionSpineRadius, 0.0, angle);
                double directError = candidate.StartPoint.Distance(centerOnPrimary) +
                    candidate.EndPoint.Distance(centerOnSecondary);
                double reverseError = candidate.StartPoint.Distance(centerOnSecondary) +
                    candidate.EndPoint.Distance(centerOnPrimary);
                // The arc is reversed only when the swapped pairing is better by more than eps, so
                // a tie keeps the constructed direction.
                if (reverseError + Precision.eps < directError)
                    ((ICurve)candidate).Reverse();

                LogRound("section contact endpoint error direct=" + directError.ToString("G17") +
                    " reverse=" + reverseError.ToString("G17") + " final=" +
                    (candidate.StartPoint.Distance(centerOnPrimary) +
                     candidate.EndPoint.Distance(centerOnSecondary)).ToString("G17"));
                sectionArc = candidate;
                return true;
            }
            catch (Exception) { return false; }
        }

        /// <summary>
        /// Rebuilds the complete shell from a cloned face set.  Cap faces and support faces are replaced,
        /// faces touched by the cut are trimmed, and the round face is inserted.
        /// </summary>
        Shell? RebuildShellWithRound(Shell sourceShell, Edge edgeToRound,
            Ellipse? sectionArc,
            double filletRadius)
        {
            // The edge needs both adjacent faces and the arc must exist. Every failure in this
            // method goes through RejectRebuild, which logs and returns null.
            if (sourceShell == null || edgeToRound == null || sectionArc == null ||
                edgeToRound.PrimaryFace == null || edgeToRound.SecondaryFace == null)
                return RejectRebuild("invalid input");
            try
            {
                Face primaryFace = edgeToRound.PrimaryFace;
                Face secondaryFace = edgeToRound.SecondaryFace;
                GeoPoint p0 = edgeToRound.Vertex1.Position;
                GeoPoint p1 = edgeToRound.Vertex2.Position;
                // The round is straight: the edge vector p1 - p0 is the extrusion that carries the
                // start arc to the finish arc and each contact along its rail.
                GeoVector extrusion = p1 - p0;
                // Example: fillet radius 5 gives 5e-5 unless 1000 eps is larger. This one
                // tolerance is used for face matching, the face booleans, the volume and sewing
                // below.
                double localPrecision = Math.Max(Abs(filletRadius) * 1e-5,
                    Precision.eps * 1000.0);

                GeoPoint arcP0 = sectionArc.StartPoint; GeoPoint arcP1 = sectionArc.EndPoint;
                GeoPoint arc1P0 = arcP0 + extrusion; GeoPoint arc1P1 = arcP1 + extrusion;
                // The finish arc is a translated copy, so both arcs share radius and sweep.
                ICurve? arc1 = ((ICurve) sectionArc).CloneModified(ModOp.Translate(extrusion));
                if (arc1 == null) return RejectRebuild("end arc failed");
                Line selectedLine = Line.TwoPoints(p0, p1);
                // spine0 runs from the arc's start contact and spine1 from its end contact, each
                // along the extrusion. They become the new boundaries on the primary and secondary
                // faces respectively.
                Line spine0 = Line.TwoPoints(arcP0, arc1P0);
                Line spine1 = Line.TwoPoints(arcP1, arc1P1);
                if (selectedLine == null || spine0 == null || spine1 == null) return RejectRebuild("rail creation failed");

                // This map holds every source face that is swapped out wholesale. Both support
                // faces must get a replacement or the rebuild stops.
                Dictionary<Face, Face> supportReplacements = new Dictionary<Face, Face>();
                if (TryReplaceSupportFace(primaryFace, spine0, out Face? primaryReplacement, edgeToRound, localPrecision))
                    supportReplacements[primaryFace] = primaryReplacement;
                if (TryReplaceSupportFace(secondaryFace, spine1, out Face? secondaryReplacement, edgeToRound, localPrecision))
                    supportReplacements[secondaryFace] = secondaryReplacement;
                if (!supportReplacements.ContainsKey(primaryFace) ||
                    !supportReplacements.ContainsKey(secondaryFace))
                    return RejectRebuild("exact support-face replacement failed");

                // Each cut region is bounded by the selected edge, the rail on that face, and two
                // connecting lines at the ends; both cuts must be built.
                SimpleShape? primaryCut = BRepOperation.MakeProjectedCutShape(primaryFace,
                    new ICurve[] { selectedLine, Line.TwoPoints(p1, arc1P0), spine0,
                        Line.TwoPoints(arcP0, p0) });
                SimpleShape? secondaryCut = BRepOperation.MakeProjectedCutShape(secondaryFace,
                    new ICurve[] { selectedLine, Line.TwoPoints(p1, arc1P1), spine1,
                        Line.TwoPoints(arcP1, p0) });
                if (primaryCut == null || secondaryCut == null) return RejectRebuild("support cut failed");

                // End faces are found at each vertex of the rounded edge and replaced by caps that
                // take in the start or finish arc. Both caps then join the replacement map.
                Face? endFace0 = FindEndFace(p0, sourceShell, edgeToRound); Face? endFace1 = FindEndFace(p1, sourceShell, edgeToRound);
                if (endFace0 == null || endFace1 == null)
                    return RejectRebuild("end face missing start=" + (endFace0 != null) +
                        " finish=" + (endFace1 != null));
                if (!ReplaceEndCap(endFace0, p0, arcP0, arcP1, sectionArc, out Face? startCap,
                    out string startReason))
                    return RejectRebuild("exact start-face replacement failed: " + startReason);
                if (!ReplaceEndCap(endFace1, p1, arc1P0, arc1P1, arc1, out Face? finishCap,
                    out string finishReason))
                    return RejectRebuild("exact finish-face replacement failed: " + finishReason);
                supportReplacements[endFace0] = startCap;
                supportReplacements[endFace1] = finishCap;

                // Cuts are kept in a list per face, so several cuts on one face are subtracted in
                // turn.
                Dictionary<Face, List<SimpleShape>> cutShapes = new Dictionary<Face, List<SimpleShape>>();
                AddCutShape(cutShapes, primaryFace, primaryCut); AddCutShape(cutShapes, secondaryFace, secondaryCut);
                // Clone(...) also maps Edge/Vertex references, keeping adjacent faces topologically welded.
                Dictionary<Edge, Edge> clonedEdges = new Dictionary<Edge, Edge>();
                Dictionary<Vertex, Vertex> clonedVertices = new Dictionary<Vertex, Vertex>();
                Dictionary<Face, Face> clonedFaces = new Dictionary<Face, Face>();
                // Unchanged faces are later looked up in clonedFaces. A null shell or an empty
                // face map rejects the rebuild.
                Shell? atomicShell = sourceShell.Clone(clonedEdges, clonedVertices, clonedFaces);
                if (atomicShell == null || clonedFaces.Count == 0)
                    return RejectRebuild("topology-preserving clone failed");

                List<Face> rebuiltFaces = new List<Face>();
                // Each source face is either swapped for its replacement, taken as its clone, or
                // trimmed by its cuts. Replacements are checked first, so a face in both maps is
                // swapped, not trimmed. Null faces and faces with no clone are skipped.
                foreach (Face sourceFace in sourceShell.Faces)
                {
                    if (sourceFace == null) continue;
                    if (supportReplacements.TryGetValue(sourceFace, out Face? supportReplacement))
                    {
                        rebuiltFaces.Add(supportReplacement);
                        continue;
                    }
                    if (!cutShapes.TryGetValue(sourceFace, out List<SimpleShape>? cuts))
                    {
                        if (clonedFaces.TryGetValue(sourceFace, out Face? clonedFace) && clonedFace != null)
                            rebuiltFaces.Add(clonedFace);
                        continue;
                    }
                    // Trimming works on a clone of the face area and subtracts the cuts one at a
                    // time. A null result aborts, an empty result drops the face, and each
                    // remaining piece becomes its own face on a cloned surface.
                    CompoundShape outline = new CompoundShape(new SimpleShape[] { sourceFace.Area.Clone() });
                    for (int cutIndex = 0; cutIndex < cuts.Count; cutIndex++)
                    {
                        CompoundShape cutCompound = new CompoundShape(new SimpleShape[] { cuts[cutIndex] });
                        outline = CompoundShape.Difference(outline, cutCompound, localPrecision);
                        if (outline == null) return RejectRebuild("face boolean failed");
                    }
                    if (outline.Empty) continue;
                    for (int outlineIndex = 0; outlineIndex < outline.SimpleShapes.Length; outlineIndex++)
                    {
                        Face? cutFace = Face.MakeFace(sourceFace.Surface.Clone(), outline.SimpleShapes[outlineIndex]);
                        if (cutFace != null) { cutFace.CopyAttributes(sourceFace); rebuiltFaces.Add(cutFace); }
                    }
                }

                // The round face: the section arc extruded along the selected edge.
                SurfaceOfLinearExtrusion roundSurface = new SurfaceOfLinearExtrusion((ICurve)sectionArc, extrusion, 0.0, 1.0);
                // Unit bounds match the unit-square pcurves of the round face's boundary.
                roundSurface.SetBounds(BoundingRect.UnitBoundingRect);
                Face roundFace = Face.Construct();
                ICurve2D[] boundaryPCurves = new ICurve2D[]
                {
                    new Line2D(new GeoPoint2D(0, 0), new GeoPoint2D(1, 0)), new Line2D(new GeoPoint2D(1, 0), new GeoPoint2D(1, 1)),
                    new Line2D(new GeoPoint2D(1, 1), new GeoPoint2D(0, 1)), new Line2D(new GeoPoint2D(0, 1), new GeoPoint2D(0, 0))
                };
                ICurve? arc1Boundary = arc1.Clone();
                ICurve? spine0Boundary = spine0.Clone() as ICurve;
                if (arc1Boundary == null || spine0Boundary == null) return RejectRebuild("fillet boundary clone failed");
                // Reversing the end arc and spine0 makes the four 3D curves run head to tail, like
                // the square sides they pair with: arcP0 to arcP1, arcP1 to arc1P1, arc1P1 to
                // arc1P0, then arc1P0 back to arcP0.
                arc1Boundary.Reverse(); spine0Boundary.Reverse();
                ICurve?[] boundaryCurves = new ICurve?[] { sectionArc.Clone() as ICurve, spine1.Clone() as ICurve, arc1Boundary, spine0Boundary };
                Edge[] roundBoundaries = new Edge[boundaryPCurves.Length];
                // Each edge is created from the round face, its 3D curve and the matching
                // square-side pcurve. A null clone rejects the rebuild.
                for (int i = 0; i < roundBoundaries.Length; i++)
                {
                    if (boundaryCurves[i] == null) return RejectRebuild("fillet boundary curve failed");
                    roundBoundaries[i] = new Edge(roundFace, boundaryCurves[i], roundFace,
                        boundaryPCurves[i], true);
                }
                roundFace.Set(roundSurface, roundBoundaries, Array.Empty<Edge[]>(), false, true);
                // Each boundary is shared with the face across it: the start cap over the section
                // arc, the secondary replacement over spine1, the finish cap over the reversed end
                // arc, and the primary replacement over reversed spine0. Any failure rejects.
                if (!ShareRoundBoundary(startCap, sectionArc, roundBoundaries[0]) ||
                    !ShareRoundBoundary(secondaryReplacement, spine1, roundBoundaries[1]) ||
                    !ShareRoundBoundary(finishCap, arc1Boundary, roundBoundaries[2]) ||
                    !ShareRoundBoundary(primaryReplacement, spine0Boundary, roundBoundaries[3]))
                    return RejectRebuild("exact shared fillet boundary failed");
                // The four edges are only logged, and only when traceRoundEdges is set.
                for (int edgeIndex = 0; edgeIndex < roundBoundaries.Length; edgeIndex++)
                {
                    if (traceRoundEdges)
                    {
                        ICurve? edgeCurve = roundBoundaries[edgeIndex]?.Curve3D;
                        if (edgeCurve != null)
                            LogRound("exact fillet face edge[" + edgeIndex + "] " + edgeCurve.GetType().Name + " " +
                                edgeCurve.StartPoint.ToString() + " -> " + edgeCurve.EndPoint.ToString());
                    }
                }
                if (roundFace == null) return RejectRebuild("fillet face failed");
                // The round face takes its attributes from the primary face.
                roundFace.CopyAttributes(primaryFace);
                rebuiltFaces.Add(roundFace);

                // Source volume and its tolerance are passed to AcceptCandidate. Example: a volume
                // of 1000 gives a tolerance of 1e-7 unless 10000 eps is larger.
                double sourceVolume = Abs(sourceShell.Volume(localPrecision));
                double volumeTolerance = Math.Max(sourceVolume * 1e-10, Precision.eps * 10000);

                // Candidates are tried in order: the faces as one shell, then each shell from
                // sewing with false, then each from sewing with true. The first candidate accepted
                // is returned.
                Shell? candidate = AcceptCandidate(Shell.MakeShell(rebuiltFaces.ToArray(), false), "direct", ref p0, ref p1,
                    ref primaryFace, ref secondaryFace, ref localPrecision, ref sourceVolume,
                    ref volumeTolerance);
                if (candidate != null) return candidate;
                Shell[]? sewn = Make3D.SewFaces(rebuiltFaces.ToArray(), localPrecision, false);
                if (sewn != null) for (int i = 0; i < sewn.Length; i++) { candidate = AcceptCandidate(sewn[i], "sew(false)", ref p0, ref p1, ref primaryFace, ref secondaryFace, ref localPrecision, ref sourceVolume, ref volumeTolerance); if (candidate != null) return candidate; }
                sewn = Make3D.SewFaces(rebuiltFaces.ToArray(), localPrecision, true);
                if (sewn != null) for (int i = 0; i < sewn.Length; i++) { candidate = AcceptCandidate(sewn[i], "sew(true)", ref p0, ref p1, ref primaryFace, ref secondaryFace, ref localPrecision, ref sourceVolume, ref volumeTolerance); if (candidate != null) return candidate; }
                // This is reached only when none of the three attempts produced an accepted shell.
                return RejectRebuild("no closed candidate");
            }
            catch (Exception e) { return RejectRebuild("exception " + e.GetType().Name + ": " + e.Message); }
        }

        /// <summary>
        /// Logs the reason with a fixed prefix and returns null, so callers can reject in a single
        /// return statement.
        /// </summary>
        static Shell? RejectRebuild(string reason)
        {
            LogRound("plane-cylinder local rebuild reject: " + reason);
            return null;
        }

        /// <summary>
        /// Replaces the support face with a copy in which the border segment along the rounded edge
        /// is swapped for the projected rail. All other segments and holes stay in place.
        /// </summary>
        static bool TryReplaceSupportFace(Face supportFace, ICurve exactRail, out Face replacementFace,
            Edge edgeToRound, double localPrecision)
        {
            replacementFace = null;
            if (supportFace?.Surface == null || exactRail == null || edgeToRound == null)
                return false;
            // Works on a clone because the rail may be reversed below, and the caller still uses
            // its own rail for the round face and for sharing.
            exactRail = exactRail.Clone();
            if (exactRail == null) return false;
            // Index 0 holds the outer outline and index h + 1 holds hole h. Segments are cloned,
            // so splicing them does not touch the source face.
            List<ICurve2D[]> borders = new List<ICurve2D[]>();
            borders.Add(supportFace.Area.Outline.GetClonedSegments());
            for (int i = 0; i < supportFace.Area.NumHoles; i++)
                borders.Add(supportFace.Area.Hole(i).GetClonedSegments());
            int closestBorder = -1, closestLocal = -1;
            double closestError = double.MaxValue;
            // The segment whose 3D ends lie closest to the edge's two vertices, in either order,
            // is taken as the edge's imprint. Its error is the larger endpoint gap of the better
            // orientation.
            for (int b = 0; b < borders.Count; b++)
            {
                ICurve2D[] segments = borders[b];
                for (int i = 0; i < segments.Length; i++)
                {
                    ICurve2D s = segments[i]; if (s == null) continue;
                    GeoPoint q0 = supportFace.Surface.PointAt(s.StartPoint);
                    GeoPoint q1 = supportFace.Surface.PointAt(s.EndPoint);
                    double direct = Math.Max(q0 | edgeToRound.Vertex1.Position,
                        q1 | edgeToRound.Vertex2.Position);
                    double reverse = Math.Max(q0 | edgeToRound.Vertex2.Position,
                        q1 | edgeToRound.Vertex1.Position);
                    double candidateError = Math.Min(direct, reverse);
                    // Written as a negated >=, so only a strictly smaller error wins and ties keep
                    // the segment found first.
                    if (!(candidateError >= closestError)) { closestError = candidateError; closestBorder = b; closestLocal = i; }
                }
            }
            // Fails if no segment ends within localPrecision of both vertices.
            if (closestBorder < 0 || closestLocal < 0 || closestError > localPrecision) return false;
            ICurve2D[] containingBorder = borders[closestBorder];
            ICurve2D imprint = containingBorder[closestLocal];

            ICurve2D? replacementSupportPCurve =
                supportFace.Surface.GetProjectedCurve(exactRail, 0.0);
            if (replacementSupportPCurve == null) return false;
            try
            {
                SurfaceHelper.AdjustPeriodic(supportFace.Surface, supportFace.Area.GetExtent(),
                    replacementSupportPCurve);
            }
            catch { }
            GeoPoint imprintStart = supportFace.Surface.PointAt(imprint.StartPoint);
            GeoPoint imprintEnd = supportFace.Surface.PointAt(imprint.EndPoint);
            GeoPoint boundaryStart = supportFace.Surface.PointAt(replacementSupportPCurve.StartPoint);
            GeoPoint boundaryEnd = supportFace.Surface.PointAt(replacementSupportPCurve.EndPoint);
            // The projected rail is turned to match the imprint's direction using summed endpoint
            // gaps, and the 3D rail is reversed with it so both stay aligned. Example: if the
            // projection ends where the imprint starts, reverseResidual is near zero and both
            // flip.
            double directResidual = (imprintStart | boundaryStart) + (imprintEnd | boundaryEnd);
            double reverseResidual = (imprintStart | boundaryEnd) + (imprintEnd | boundaryStart);
            if (reverseResidual < directResidual)
            {
                replacementSupportPCurve.Reverse();
                exactRail.Reverse();
                boundaryStart = supportFace.Surface.PointAt(replacementSupportPCurve.StartPoint);
                boundaryEnd = supportFace.Surface.PointAt(replacementSupportPCurve.EndPoint);
            }
            // After orientation, the 3D rail's ends must meet the lifted pcurve ends within
            // localPrecision.
            double finalResidual = Math.Max(exactRail.StartPoint | boundaryStart,
                exactRail.EndPoint | boundaryEnd);
            if (!double.IsFinite(finalResidual) || finalResidual > localPrecision) return false;

            // Neighbours wrap around the closed border: with four segments and index 0, previous
            // is 3 and next is 1. Their ends are moved onto the new pcurve's ends so the border
            // stays closed in parameter space.
            int previousIndex = (closestLocal + containingBorder.Length - 1) % containingBorder.Length;
            int nextIndex = (closestLocal + 1) % containingBorder.Length;
            containingBorder[previousIndex].EndPoint = replacementSupportPCurve.StartPoint;
            containingBorder[closestLocal] = replacementSupportPCurve;
            containingBorder[nextIndex].StartPoint = replacementSupportPCurve.EndPoint;

            // Borders are rebuilt from the modified segment lists, and any border that fails
            // aborts the replacement.
            Border? outerBorder = Border.FromOrientedList(borders[0], true);
            if (outerBorder == null) return false;
            Border[] holes = new Border[supportFace.Area.NumHoles];
            for (int h = 0; h < holes.Length; h++)
            {
                holes[h] = Border.FromOrientedList(borders[h + 1], true);
                if (holes[h] == null) return false;
            }
            SimpleShape? outline = new SimpleShape(outerBorder, holes);
            if (outline == null || outline.Empty) return false;
            // The new face uses a cloned surface and keeps the old face's attributes and outward
            // orientation.
            replacementFace = Face.MakeFace(supportFace.Surface.Clone(), outline);
            if (replacementFace == null) return false;
            replacementFace.CopyAttributes(supportFace);
            replacementFace.OrientedOutward = supportFace.OrientedOutward;
            replacementFace.InvalidateSecondaryData();
            // The replacement's outline edges are only logged, and only when traceRoundEdges is
            // set.
            if (traceRoundEdges)
            {
                Edge[] replacementEdges = replacementFace.OutlineEdges;
                for (int i = 0; i < replacementEdges.Length; i++)
                {
                    Edge edge = replacementEdges[i];
                    var edgeCurve = edge?.Curve3D;
                    if (edgeCurve != null)
                        LogRound("exact support replacement " + supportFace.Surface.GetType().Name + " edge[" + i + "] " +
                            edgeCurve.GetType().Name + " " + edgeCurve.StartPoint.ToString() + " -> " +
                            edgeCurve.EndPoint.ToString());
                }
            }
            return true;
        }

    }
}
