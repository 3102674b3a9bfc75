/*
 * Rebuilds boundary curves and transition geometry where faces meet along shared edges or at
 * fillets. One method finds a 3D curve between two points of an edge shared by two faces. It tries
 * candidates in a fixed order and keeps the first that lies on both face surfaces within a small
 * tolerance. Another samples and bisects along the u direction of a linear extrusion to place a
 * fillet circle of a given radius. A third intersects a fillet face with an existing cylinder face
 * and, unless only the analytic boundary is asked for, fits and checks a NURBS transition surface.
 */
using System;
using System.Collections.Generic;
using System.IO;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin;

public partial class BRepOperation : OctTree<BRepItem>
{
    /// <summary>
    /// Candidates are tried in this order: the stored 3D curve trimmed between the points, an
    /// interpolated curve through swept stations, the stored projected source curve, an exact
    /// surface intersection, and finally a marched interpolated intersection. Each candidate must
    /// keep the residual against both face surfaces within localTolerance, and every step except
    /// the swept one also needs the open-curve check. When requireAuthoritativePCurves is set, the
    /// steps that test it accept only IDualSurfaceCurve results. Null is returned when the edge
    /// lacks a curve or either face surface, or when every candidate fails.
    /// </summary>
    private static ICurve IxviToRebuildStableFaceIntersectionBoundary(
        Edge sourceEdge,
        GeoPoint first,
        GeoPoint second,
        double precision,
        Action<string> trace,
        bool requireAuthoritativePCurves = false)
    {
        // Builds a uv search box on one face around the two endpoints and the edge's pcurve on
        // that face, widens it by a margin, and clamps it to the face domain in non-periodic
        // directions. The intersection and march steps below use this box instead of the whole
        // face, which keeps them near the edge.
        BoundingRect LocalIntersectionBounds(Face face)
        {
            BoundingRect faceDomain = face.Domain;
            GeoPoint2D firstUv = face.Surface.PositionOf(first);
            GeoPoint2D secondUv = face.Surface.PositionOf(second);
            // Both endpoints are first moved into the face domain's periods. The second is then
            // aligned against the first, because the box spans between the two uv points and their
            // periodic placement decides how wide it becomes.
            SurfaceHelper.AdjustPeriodic(face.Surface, faceDomain, ref firstUv);
            SurfaceHelper.AdjustPeriodic(face.Surface, faceDomain, ref secondUv);
            IxviToAlignPeriodicToReference(face.Surface, firstUv, ref secondUv);
            BoundingRect result = new BoundingRect(new[] { firstUv, secondUv });
            // The pcurve only widens the box. Any exception while fetching or adjusting it is
            // swallowed, so the box then rests on the two endpoints alone.
            try
            {
                // The pcurve is cloned before AdjustPeriodic is applied, so the shift acts on the
                // clone rather than on the curve object held by the edge.
                Curve2D.ICurve2D pcurve = sourceEdge.Curve2D(face)?.Clone();
                if (pcurve != null)
                {
                    SurfaceHelper.AdjustPeriodic(face.Surface, faceDomain, pcurve);
                    result.MinMax(pcurve.GetExtent());
                }
            }
            catch { }
            double faceUSpan = Math.Abs(faceDomain.Right - faceDomain.Left);
            double faceVSpan = Math.Abs(faceDomain.Top - faceDomain.Bottom);
            double resultUSpan = Math.Abs(result.Right - result.Left);
            double resultVSpan = Math.Abs(result.Top - result.Bottom);
            // The margin is a quarter of the box span, with a floor of a millionth of the face
            // span and an absolute 1e-8. For a box u span of 0.4 on a face of span 10, the margin
            // is max(0.1, 1e-5, 1e-8) = 0.1 on each side. When both endpoints share a u value, the
            // box span is zero and the floors still give it a nonzero width.
            double uMargin = Math.Max(Math.Max(resultUSpan * 0.25, faceUSpan * 1.0e-6), 1.0e-8);
            double vMargin = Math.Max(Math.Max(resultVSpan * 0.25, faceVSpan * 1.0e-6), 1.0e-8);
            result.Left -= uMargin;
            result.Right += uMargin;
            result.Bottom -= vMargin;
            result.Top += vMargin;
            // Clamping is skipped for periodic directions, where the box may run past the domain
            // edge across the seam. It is also skipped for infinite domains, where clamping would
            // do nothing.
            if (!face.Surface.IsUPeriodic && double.IsFinite(faceUSpan))
            {
                result.Left = Math.Max(result.Left, faceDomain.Left);
                result.Right = Math.Min(result.Right, faceDomain.Right);
            }
            if (!face.Surface.IsVPeriodic && double.IsFinite(faceVSpan))
            {
                result.Bottom = Math.Max(result.Bottom, faceDomain.Bottom);
                result.Top = Math.Min(result.Top, faceDomain.Top);
            }
            // The comparisons are negated so that a NaN bound also falls back to the whole face
            // domain. The same fallback applies to a box that clamping has emptied.
            return !(result.Right > result.Left) || !(result.Top > result.Bottom) ? faceDomain : result;
        }

        // All later steps read the 3D curve and both face surfaces, so a missing one ends the
        // method with null before any work is done.
        if (sourceEdge?.Curve3D == null || sourceEdge.PrimaryFace?.Surface == null || sourceEdge.SecondaryFace?.Surface == null)
        {
            return null;
        }
        // First candidate: the edge's own 3D curve, trimmed to the part between the two given
        // points.
        ICurve localBoundary = IxviToTrimCurveBetween(sourceEdge.Curve3D, first, second, precision);
        // The tolerance is 4% of the precision, capped at 1e-6 and floored at Precision.eps. A
        // precision of 1e-3 gives min(4e-5, 1e-6) = 1e-6, and a precision of 1e-6 gives 4e-8.
        double localTolerance = Math.Max(
            Precision.eps,
            Math.Min(Math.Abs(precision) * 0.04, 1.0e-6));
        // The trimmed stored curve is returned unchanged when it is a proper open curve between
        // the points and lies on both surfaces within localTolerance. Under
        // requireAuthoritativePCurves it must also be a dual-surface curve.
        if ((!requireAuthoritativePCurves || localBoundary is IDualSurfaceCurve) &&
            IxviToIsReasonableOpenBoundaryCurve(localBoundary, first, second, precision) &&
            IxviToCurveSurfaceLocusResidual(localBoundary, sourceEdge.PrimaryFace.Surface) <= localTolerance &&
            IxviToCurveSurfaceLocusResidual(localBoundary, sourceEdge.SecondaryFace.Surface) <= localTolerance)
        {
            return localBoundary;
        }

        Face firstFace = sourceEdge.PrimaryFace;
        Face secondFace = sourceEdge.SecondaryFace;
        // The two local boxes are computed once here and then shared by the swept,
        // exact-intersection and march candidates.
        BoundingRect firstIntersectionBounds = LocalIntersectionBounds(firstFace);
        BoundingRect secondIntersectionBounds = LocalIntersectionBounds(secondFace);

        // The swept rebuild is tried only when the stored curve is a SurfaceCurve whose own ends
        // already match first and second within precision. At least one surface must also be
        // exactly GeneralSweptCurve; GetType equality excludes subclasses.
        if (sourceEdge.Curve3D is SurfaceCurve sourceSwept &&
            (sourceSwept.StartPoint | first) <= precision &&
            (sourceSwept.EndPoint | second) <= precision &&
            (firstFace.Surface.GetType() == typeof(GeneralSweptCurve) || secondFace.Surface.GetType() == typeof(GeneralSweptCurve)))
        {
            var sweptPoints = new List<GeoPoint>();
            var firstSweptUvs = new List<GeoPoint2D>();
            var secondSweptUvs = new List<GeoPoint2D>();
            // 33 stations are sampled at u = k/32. Stations 0 and 32 use the given endpoints
            // exactly, and the stations in between use the stored curve, so the rebuilt curve
            // starts and ends on the requested points.
            for (int sweptIndex = 0; sweptIndex <= 32; sweptIndex++)
            {
                double u = sweptIndex / 32.0;
                sweptPoints.Add(sweptIndex == 0 ? first : (sweptIndex == 32 ? second : sourceSwept.PointAt(u)));
                GeoPoint2D a = firstFace.Surface.PositionOf(sweptPoints[^1]);
                GeoPoint2D b = secondFace.Surface.PositionOf(sweptPoints[^1]);
                // Each station's uv is moved into the local box of its face, so all stations on
                // one face sit in the same period. Without this, consecutive uv points could jump
                // across a seam.
                SurfaceHelper.AdjustPeriodic(firstFace.Surface, firstIntersectionBounds, ref a);
                SurfaceHelper.AdjustPeriodic(secondFace.Surface, secondIntersectionBounds, ref b);
                firstSweptUvs.Add(a);
                secondSweptUvs.Add(b);
            }
            ICurve localSwept = new InterpolatedDualSurfaceCurve(
                firstFace.Surface,
                firstIntersectionBounds,
                secondFace.Surface,
                secondIntersectionBounds,
                sweptPoints,
                firstSweptUvs,
                secondSweptUvs,
                true);
            // Besides the surface residuals, the points 1e-9 inside each parameter end must lie
            // within precision of first and second. This confirms the interpolated curve runs from
            // first to second and not the reverse.
            if (IxviToCurveSurfaceLocusResidual(localSwept, firstFace.Surface) <= localTolerance &&
                IxviToCurveSurfaceLocusResidual(localSwept, secondFace.Surface) <= localTolerance &&
                (localSwept.PointAt(1.0e-9) | first) <= precision &&
                (localSwept.PointAt(1.0 - 1.0e-9) | second) <= precision)
            {
                trace?.Invoke("rebuilt stored swept intersection with endpoint-consistent stations");
                return localSwept;
            }
        }

        trace?.Invoke(
            "normalizing shared boundary " +
            sourceEdge.Curve3D.GetType().Name +
            " length=" + sourceEdge.Curve3D.Length.ToString("G17") +
            " chord=" + (first | second).ToString("G17") +
            " surfaces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name +
            " localBounds=" + firstIntersectionBounds.ToString() + "/" + secondIntersectionBounds.ToString());
        // Next candidate: the source curve that the stored SurfaceCurve was projected from, when
        // it reports one.
        if (sourceEdge.Curve3D is SurfaceCurve stableSourceIntersection &&
            stableSourceIntersection.TryGetProjectedSourceCurve(out ICurve stableProjectedSource) &&
            stableProjectedSource != null)
        {
            ICurve trimmedStable = null;
            // A dual-surface source is trimmed in the uv of the first face. Any other source is
            // trimmed in 3D, but only when authoritative pcurves are not required; otherwise
            // trimmedStable stays null for this step.
            if (stableProjectedSource is IDualSurfaceCurve)
            {
                GeoPoint2D stableFirstUv = firstFace.Surface.PositionOf(first);
                GeoPoint2D stableSecondUv = firstFace.Surface.PositionOf(second);
                // These endpoint uv values are adjusted against the first face's full domain,
                // while the trim below searches within the local box. The second point is aligned
                // to the first so that the trim runs the short way across any seam.
                SurfaceHelper.AdjustPeriodic(
                    firstFace.Surface,
                    firstFace.Domain,
                    ref stableFirstUv);
                SurfaceHelper.AdjustPeriodic(
                    firstFace.Surface,
                    firstFace.Domain,
                    ref stableSecondUv);
                IxviToAlignPeriodicToReference(
                    firstFace.Surface,
                    stableFirstUv,
                    ref stableSecondUv);
                trimmedStable = IxviToTrimDualSurfaceCurveBetween(
                    stableProjectedSource,
                    firstFace.Surface,
                    firstIntersectionBounds,
                    stableFirstUv,
                    stableSecondUv,
                    first,
                    second,
                    precision);
            }
            else if (!requireAuthoritativePCurves)
            {
                trimmedStable = IxviToTrimCurveBetween(
                    stableProjectedSource,
                    first,
                    second,
                    precision);
            }
            // Both residuals and the open-curve check are computed before the trace, so a rejected
            // candidate still logs why it failed.
            double stableFirstResidual = IxviToCurveSurfaceLocusResidual(
                trimmedStable,
                firstFace.Surface);
            double stableSecondResidual = IxviToCurveSurfaceLocusResidual(
                trimmedStable,
                secondFace.Surface);
            bool reasonableStable = IxviToIsReasonableOpenBoundaryCurve(
                trimmedStable,
                first,
                second,
                precision);
            trace?.Invoke(
                "stored projected boundary candidate type=" +
                stableProjectedSource.GetType().Name +
                " trimmed=" + (trimmedStable?.GetType().Name ?? "null") +
                " residuals=" + stableFirstResidual.ToString("G17") + "," +
                stableSecondResidual.ToString("G17") +
                " reasonable=" + reasonableStable.ToString());
            // The IsFinite checks reject NaN or infinite residuals, which a plain <= comparison
            // against the tolerance would not catch on its own for NaN.
            if (reasonableStable &&
                (!requireAuthoritativePCurves || trimmedStable is IDualSurfaceCurve) &&
                double.IsFinite(stableFirstResidual) &&
                double.IsFinite(stableSecondResidual) &&
                stableFirstResidual <= localTolerance &&
                stableSecondResidual <= localTolerance)
            {
                trace?.Invoke(
                    "normalized periodic boundary from stored projected source length=" +
                    trimmedStable.Length.ToString("G17"));
                return trimmedStable;
            }
        }

        // Next candidate: a fresh intersection of the two surfaces inside the local boxes, seeded
        // with the two endpoints. If the intersection throws, the exception is written to the
        // trace and exactSurfaceBoundary stays null.
        ICurve exactSurfaceBoundary = null;
        try
        {
            exactSurfaceBoundary = Surfaces.Intersect(
                firstFace.Surface,
                firstIntersectionBounds,
                secondFace.Surface,
                secondIntersectionBounds,
                new List<GeoPoint> { first, second });
        }
        catch (Exception exception)
        {
            trace?.Invoke(
                "periodic boundary exact intersection exception " +
                exception.GetType().Name + ": " + exception.Message);
        }
        ICurve trimmedExactSurfaceBoundary = null;
        // The exact result is trimmed only when it is a dual-surface curve. The trim uses the same
        // uv preparation as the stored-source step: domain adjustment, then alignment of the
        // second point to the first.
        if (exactSurfaceBoundary is IDualSurfaceCurve)
        {
            GeoPoint2D exactFirstUv = firstFace.Surface.PositionOf(first);
            GeoPoint2D exactSecondUv = firstFace.Surface.PositionOf(second);
            SurfaceHelper.AdjustPeriodic(
                firstFace.Surface,
                firstFace.Domain,
                ref exactFirstUv);
            SurfaceHelper.AdjustPeriodic(
                firstFace.Surface,
                firstFace.Domain,
                ref exactSecondUv);
            IxviToAlignPeriodicToReference(
                firstFace.Surface,
                exactFirstUv,
                ref exactSecondUv);
            trimmedExactSurfaceBoundary = IxviToTrimDualSurfaceCurveBetween(
                exactSurfaceBoundary,
                firstFace.Surface,
                firstIntersectionBounds,
                exactFirstUv,
                exactSecondUv,
                first,
                second,
                precision);
        }
        // Acceptance here uses the same rules as the stored-source step: a reasonable open curve,
        // the authoritative-pcurve restriction when requested, and both residuals within
        // localTolerance.
        if (IxviToIsReasonableOpenBoundaryCurve(
            trimmedExactSurfaceBoundary,
            first,
            second,
            precision) &&
            (!requireAuthoritativePCurves || trimmedExactSurfaceBoundary is IDualSurfaceCurve) &&
            IxviToCurveSurfaceLocusResidual(trimmedExactSurfaceBoundary, firstFace.Surface) <= localTolerance &&
            IxviToCurveSurfaceLocusResidual(trimmedExactSurfaceBoundary, secondFace.Surface) <= localTolerance)
        {
            trace?.Invoke(
                "normalized periodic boundary from exact intersection length=" +
                trimmedExactSurfaceBoundary.Length.ToString("G17"));
            return trimmedExactSurfaceBoundary;
        }
        // Last resort: the interpolated intersection helper is run inside the local boxes, and its
        // result is oriented from first toward second before it is measured.
        ICurve rebuilt = IxviToTryBuildInterpolatedSurfaceIntersection(
            firstFace.Surface,
            firstIntersectionBounds,
            secondFace.Surface,
            secondIntersectionBounds,
            first,
            second,
            precision);
        rebuilt = IxviToOrientCurveBetweenEndpoints(rebuilt, first, second, precision);
        double firstResidual = IxviToCurveSurfaceLocusResidual(rebuilt, firstFace.Surface);
        double secondResidual = IxviToCurveSurfaceLocusResidual(rebuilt, secondFace.Surface);
        bool reasonableRebuilt = IxviToIsReasonableOpenBoundaryCurve(rebuilt, first, second, precision);
        // Any failed condition rejects the march. The trace records type, residuals, tolerance,
        // length, chord and summed endpoint error, printing NaN for length and error when no curve
        // was built, and the method returns null.
        if (!reasonableRebuilt ||
            (requireAuthoritativePCurves && rebuilt is not IDualSurfaceCurve) ||
            !double.IsFinite(firstResidual) ||
            !double.IsFinite(secondResidual) ||
            firstResidual > localTolerance ||
            secondResidual > localTolerance)
        {
            trace?.Invoke(
                "reject: periodic boundary normalization failed type=" +
                (rebuilt?.GetType().Name ?? "null") +
                " residuals=" + firstResidual.ToString("G17") + "," + secondResidual.ToString("G17") +
                " tolerance=" + localTolerance.ToString("G17") +
                " reasonable=" + reasonableRebuilt.ToString() +
                " length=" + (rebuilt == null ? "NaN" : rebuilt.Length.ToString("G17")) +
                " chord=" + (first | second).ToString("G17") +
                " endpointError=" + (rebuilt == null ? "NaN" : ((rebuilt.StartPoint | first) + (rebuilt.EndPoint | second)).ToString("G17")));
            return null;
        }
        trace?.Invoke(
            "normalized periodic boundary from exact-surface march length=" +
            rebuilt.Length.ToString("G17"));
        return rebuilt;
    }

    /// <summary>
    /// Finds a fillet circle of the given radius in the section plane normal to the extrusion
    /// direction through the corner. The circle touches the common plane and the extrusion face.
    /// The method samples u along the extrusion domain to bracket a sign change of a signed
    /// distance residual and then bisects it. It returns true only when the final centre and
    /// contacts meet a precision-based tolerance.
    /// </summary>
    private static bool IxviToTryBuildExactLineExtrusionSectionFillet(
        SurfaceOfLinearExtrusion extrusion,
        Face extrusionFace,
        GeoPoint corner,
        GeoVector extrusionDirection,
        GeoVector commonPlaneInward,
        GeoVector extrusionFaceInward,
        double radius,
        double precision,
        out GeoPoint center,
        out GeoPoint commonContact,
        out GeoPoint extrusionContact)
    {
        // Every out value is set to the origin first, so every early false return leaves defined
        // outputs.
        center = GeoPoint.Origin;
        commonContact = GeoPoint.Origin;
        extrusionContact = GeoPoint.Origin;
        // Radius must exceed Precision.eps, because a zero radius gives no circle to fit and the
        // tolerance checks at the end compare distances against it.
        if (extrusion == null || extrusionFace == null || radius <= Precision.eps)
        {
            return false;
        }

        IxviToFilletLog? exactSectionLog = null;
        bool exactSectionTrace = string.Equals(System.Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"), "1", StringComparison.OrdinalIgnoreCase);
        GeoVector sectionNormal = extrusionDirection;
        if (sectionNormal.IsNullVector())
        {
            return false;
        }
        // The section plane has the unit extrusion direction as its normal. The inward directions
        // of both faces are projected into this plane, so all later geometry is two-dimensional
        // within the section.
        sectionNormal.Norm();
        GeoVector commonDirection = commonPlaneInward - (commonPlaneInward * sectionNormal) * sectionNormal;
        GeoVector extrusionDirection2D = extrusionFaceInward
            - (extrusionFaceInward * sectionNormal) * sectionNormal;
        if (commonDirection.IsNullVector() || extrusionDirection2D.IsNullVector())
        {
            return false;
        }
        commonDirection.Norm();
        extrusionDirection2D.Norm();

        // outwardNormal lies in the section plane, perpendicular to the common inward direction.
        // It is flipped when needed so that it points to the same side as the extrusion face's
        // inward direction. The common contact is later placed one radius from the centre against
        // this normal.
        GeoVector outwardNormal = sectionNormal ^ commonDirection;
        if (outwardNormal.IsNullVector())
        {
            return false;
        }
        outwardNormal.Norm();
        if (outwardNormal * extrusionDirection2D < 0.0)
        {
            outwardNormal = -outwardNormal;
        }

        // The corner's u is clamped into the face domain, and its v fixes the section that every
        // candidate is evaluated in.
        GeoPoint2D cornerUv = extrusion.PositionOf(corner);
        BoundingRect extrusionDomain = extrusionFace.Domain;
        double uCorner = Math.Max(
            extrusionDomain.Left,
            Math.Min(extrusionDomain.Right, cornerUv.x));
        double vSection = cornerUv.y;
        extrusion.DerivationAt(
            new GeoPoint2D(uCorner, vSection),
            out GeoPoint _,
            out GeoVector cornerUDerivative,
            out GeoVector _);
        // Only the in-section part of the u derivative matters. It decides which way along u moves
        // toward the extrusion face's inward side.
        cornerUDerivative = cornerUDerivative
            - (cornerUDerivative * sectionNormal) * sectionNormal;
        if (cornerUDerivative.IsNullVector())
        {
            return false;
        }

        bool increaseAlongPositiveU =
            cornerUDerivative * extrusionDirection2D >= 0.0;
        // A domain that is not formally periodic in u is still treated as periodic when the points
        // at its left and right u ends coincide within max(128·eps, 1e-8·radius) at this v. For
        // radius 2, that seam tolerance is max(128·eps, 2e-8).
        bool segmentPeriodicInU = extrusion.IsUPeriodic;
        double domainTopologyGap = double.NaN;
        if (!segmentPeriodicInU)
        {
            bool geometryWrapsU;
            try
            {
                GeoPoint seamStart = extrusion.PointAt(
                    new GeoPoint2D(extrusionDomain.Left, vSection));
                GeoPoint seamEnd = extrusion.PointAt(
                    new GeoPoint2D(extrusionDomain.Right, vSection));
                double seamTolerance = Math.Max(
                    Precision.eps * 128.0,
                    radius * 1.0e-8);
                domainTopologyGap = seamStart | seamEnd;
                geometryWrapsU = domainTopologyGap <= seamTolerance;
            }
            catch
            {
                geometryWrapsU = false;
            }

            if (geometryWrapsU)
            {
                segmentPeriodicInU = true;
            }
            else
            {
                // When the corner sits on exactly one u end of an open domain, the marching
                // direction is forced to run from that end into the domain. The inward direction
                // is replaced by the u tangent pointing that way, and outwardNormal is re-oriented
                // to match. When the corner is on both ends or neither, the earlier choice stands.
                double seamBoundaryMargin = Math.Max(
                    System.Math.Abs(extrusionDomain.Right - extrusionDomain.Left) * 1.0e-9,
                    Precision.eps * 16.0);
                bool cornerOnLeftBoundary =
                    Math.Abs(uCorner - extrusionDomain.Left) <= seamBoundaryMargin;
                bool cornerOnRightBoundary =
                    Math.Abs(uCorner - extrusionDomain.Right) <= seamBoundaryMargin;
                if (cornerOnLeftBoundary != cornerOnRightBoundary)
                {
                    increaseAlongPositiveU = cornerOnLeftBoundary;
                    GeoVector inwardTangent = increaseAlongPositiveU
                        ? cornerUDerivative
                        : -cornerUDerivative;
                    if (!inwardTangent.IsNullVector())
                    {
                        inwardTangent.Norm();
                        extrusionDirection2D = inwardTangent;
                        if (outwardNormal * extrusionDirection2D < 0.0)
                        {
                            outwardNormal = -outwardNormal;
                        }
                    }
                }
            }
        }

        // The march runs from the corner's u toward the domain end in the chosen direction. If the
        // corner is already at that end, a periodic face restarts from the opposite end, which is
        // the same point geometrically. A non-periodic face marches toward the opposite end
        // instead. A range that is still zero after this ends the method with false.
        double uTarget = increaseAlongPositiveU ? extrusionDomain.Right : extrusionDomain.Left;
        if (Math.Abs(uTarget - uCorner) <= Precision.eps)
        {
            if (segmentPeriodicInU)
            {
                uCorner = increaseAlongPositiveU ? extrusionDomain.Left : extrusionDomain.Right;
            }
            else
            {
                uTarget = uTarget == extrusionDomain.Right ? extrusionDomain.Left : extrusionDomain.Right;
            }
        }
        if (Math.Abs(uTarget - uCorner) <= Precision.eps)
        {
            return false;
        }

        // Evaluates one trial u: it takes the extrusion point at (uOpen, vSection), builds a
        // circle of the radius around it, and takes the single intersection with the common plane
        // as the centre. It then finds the extrusion contact and computes the signed residual. It
        // returns false only when no single centre is found.
        bool TryCandidate(
            double uOpen,
            out GeoPoint candidateExtrusionPoint,
            out GeoPoint candidateCenter,
            out double residual)
        {
            candidateCenter = GeoPoint.Origin;
            candidateExtrusionPoint = GeoPoint.Origin;
            residual = double.PositiveInfinity;

            GeoPoint extrusionSectionPoint;
            if (segmentPeriodicInU)
            {
                extrusion.DerivationAt(
                    new GeoPoint2D(uOpen, vSection),
                    out extrusionSectionPoint,
                    out _,
                    out _);
            }
            else
            {
                extrusionSectionPoint = extrusion.PointAt(new GeoPoint2D(uOpen, vSection));
            }

            // The section spine starts at the start curve's point for this section. For a non-line
            // start curve, it is a path to the end curve's matching point, and the axis is rebuilt
            // from the spine midpoint and kept only when its in-section part is nonzero.
            GeoPoint v = extrusion.StartCurve.PointAt(vSection);
            GeoVector currentAxis = extrusionDirection;
            ICurve sectionSpine;
            if (extrusion.StartCurve is not GeoObject.Line)
            {
                sectionSpine = new GeoObject.Path(new[] { v, extrusion.EndCurve.PointAt(vSection) });
                GeoPoint midpoint = sectionSpine.PointAt(0.5);
                GeoVector midAxis = extrusion.StartCurve.PointAt(vSection + extrusion.StartCurve.EndParameter) - midpoint;
                midAxis -= (midAxis * sectionNormal) * sectionNormal;
                if (!midAxis.IsNullVector())
                {
                    midAxis.Norm();
                    currentAxis = midAxis;
                }
            }
            else
            {
                sectionSpine = new GeoObject.Line(v, v + extrusionDirection);
            }
            if (!currentAxis.IsNullVector())
            {
                sectionSpine.Reverse();
            }

            var candidateCircle = new ConstOrientedCircle(
                extrusionSectionPoint,
                currentAxis,
                radius,
                commonDirection);
            // A candidate needs exactly one centre point. When the first intersection call gives
            // none or several, the plane-circle helper is tried before the candidate is rejected.
            GeoPoint[] radiusResult = candidateCircle.Intersect(
                commonPlaneInward,
                corner,
                GeoPoint.Origin);
            if (radiusResult == null || radiusResult.Length != 1)
            {
                radiusResult = IxviToPlaneCircleIntersections(
                    candidateCircle,
                    commonPlaneInward,
                    corner);
            }
            if (radiusResult == null || radiusResult.Length != 1)
            {
                return false;
            }

            candidateCenter = radiusResult[0];
            // The extrusion contact is sought by intersecting the extrusion with a line from the
            // corner along outwardNormal, and the section boundary helper chooses among the hits
            // relative to the corner's uv.
            ICurve profileLine = new Edge(
                null,
                new GeoObject.Line(corner, corner + outwardNormal),
                precision).Curve3D;
            GeoPoint[] extrusionIntersections = extrusion.Intersect(
                profileLine,
                extrusion.GetProjectedCurve(profileLine, precision),
                false);
            candidateExtrusionPoint = IxviToSectionBoundaryContact(
                extrusionIntersections,
                extrusion,
                cornerUv,
                precision);
            // When no contact is chosen, the centre is projected onto the section spine and used
            // as the contact instead.
            if (candidateExtrusionPoint == null)
            {
                candidateExtrusionPoint = candidateCenter;
                candidateExtrusionPoint.Project(sectionSpine, false);
            }

            TryExtractSectionDistanceResidual(
                candidateCenter,
                sectionSpine,
                candidateExtrusionPoint,
                out double alignment,
                out residual);
            return true;
        }

        // The residual at the corner's own u is the starting sign for bracketing. If even this
        // candidate fails, there is nothing to march from, so the method returns false.
        if (!TryCandidate(uCorner, out GeoPoint _, out GeoPoint _, out double startResidual))
        {
            return false;
        }

        exactSectionLog?.Write(
            "cornerUv=" + cornerUv.ToString() +
            " domain=" + extrusionDomain.ToString() +
            " periodic=" + extrusion.IsUPeriodic.ToString() +
            " wrapsU=" + segmentPeriodicInU.ToString() +
            " seamDistance=" + domainTopologyGap.ToString("G17") +
            " uCorner=" + uCorner.ToString("G17") +
            " uTarget=" + uTarget.ToString("G17") +
            " startResidual=" + startResidual.ToString("G17"));

        // uLow always holds the last sample whose residual kept the starting sign, and
        // solvedResidualLow will hold that sample's residual once a bracket is found. The best
        // absolute residual is kept only for the no-bracket log.
        double uLow = uCorner;
        double uHigh = double.NaN;
        double solvedResidualLow = double.NaN;
        double lastResidualLow = startResidual;
        double bestResidualAbs = Math.Abs(startResidual);
        double bestSolvedU = uCorner;
        const int sectionSamples = 256;
        // The 256 samples are evenly spaced from uCorner to uTarget. For uCorner 0 and uTarget 1
        // with residuals -0.01 at 0.5 and +0.003 at 0.50390625, the bracket becomes [0.5,
        // 0.50390625]. Failed samples are skipped without moving uLow.
        for (int sample = 1; sample <= sectionSamples; sample++)
        {
            double fraction = sample / (double)sectionSamples;
            double uOpen = uCorner + (uTarget - uCorner) * fraction;
            if (!TryCandidate(
                uOpen,
                out GeoPoint _,
                out GeoPoint _,
                out double residual))
            {
                continue;
            }

            if (Math.Abs(residual) < bestResidualAbs)
            {
                bestResidualAbs = Math.Abs(residual);
                bestSolvedU = uOpen;
            }

            // A zero residual on either side counts as a bracket, as does a sign change between
            // consecutive successful samples.
            if (lastResidualLow == 0.0 ||
                residual == 0.0 ||
                lastResidualLow < 0.0 != residual < 0.0)
            {
                uHigh = uOpen;
                solvedResidualLow = lastResidualLow;
                break;
            }
            uLow = uOpen;
            lastResidualLow = residual;
        }
        // Without any sign change along the whole range, the circle cannot be placed on this
        // section, so the method returns false.
        if (!double.IsFinite(uHigh))
        {
            exactSectionLog?.Write(
                "no bracket minimumResidual=" + bestResidualAbs.ToString("G17") +
                " at=" + bestSolvedU.ToString("G17") +
                " finishResidual=" + lastResidualLow.ToString("G17"));
            return false;
        }

        // Bisection keeps the sign of the low end's residual. A midpoint with the opposite sign
        // becomes the new high end; otherwise it becomes the new low end. The loop stops after 96
        // halvings, once the residual is within max(precision·1e-4, 1e-12), or once the interval
        // is within 1e-13 of the domain span (at least 1e-14).
        const int refinementIterations = 96;
        double solvedU = uLow;
        double uSolveTolerance = Math.Max(
            System.Math.Abs(extrusionDomain.Right - extrusionDomain.Left) * 1.0e-13,
            1.0e-14);
        for (int iteration = 0; iteration < refinementIterations; iteration++)
        {
            double uMiddle = 0.5 * (uLow + uHigh);
            if (!TryCandidate(
                uMiddle,
                out GeoPoint _,
                out GeoPoint _,
                out double middleResidual))
            {
                // The bracket came from working samples, so a midpoint that fails to evaluate ends
                // the whole method with false rather than guessing a side.
                return false;
            }
            solvedU = uMiddle;
            if (Math.Abs(middleResidual) <= Math.Max(precision * 1.0e-4, 1.0e-12) ||
                Math.Abs(uHigh - uLow) <= uSolveTolerance)
            {
                break;
            }
            if (solvedResidualLow < 0.0 != middleResidual < 0.0)
            {
                uHigh = uMiddle;
            }
            else
            {
                uLow = uMiddle;
                solvedResidualLow = middleResidual;
            }
        }
        // Re-evaluating at the solved u writes the extrusion contact and the centre directly into
        // the out parameters.
        if (!TryCandidate(solvedU, out extrusionContact, out center, out double finalResidual))
        {
            return false;
        }
        // The common contact is the foot of the circle on the common-plane side: one radius from
        // the centre, opposite to outwardNormal.
        commonContact = center - radius * outwardNormal;

        // The result is accepted when four checks hold within max(precision·0.1, 1e-9): the final
        // residual is small, the common contact has no offset from the corner along outwardNormal,
        // and both contacts lie one radius from the centre. For a precision of 1e-3, that
        // tolerance is 1e-4.
        double tolerance = Math.Max(precision * 0.1, 1.0e-9);
        return Math.Abs(finalResidual) <= tolerance &&
            System.Math.Abs((commonContact - corner) * outwardNormal) <= tolerance &&
            Math.Abs((center | commonContact) - radius) <= tolerance &&
            Math.Abs((center | extrusionContact) - radius) <= tolerance;

        // The signed residual of one candidate is how far the extrusion contact lies off the
        // circle of the radius about the centre (negative inside); alignment is the cosine
        // between the centre-to-contact direction and the section spine, zero for a contact in
        // the section plane.
        void TryExtractSectionDistanceResidual(GeoPoint sectionCenter, ICurve spine, GeoPoint contact, out double alignment, out double residual)
        {
            GeoVector toContact = contact - sectionCenter;
            GeoVector spineDirection = spine.StartDirection;
            alignment = toContact.IsNullVector() || spineDirection.IsNullVector() ? 0.0 : toContact.Normalized * spineDirection.Normalized;
            residual = toContact.Length - radius;
        }
    }

    // Build the shared trim situation between an incoming fillet and an
    // authored cylinder end. The old radius is allowed to be smaller, equal or
    // larger than the new radius.
    private static bool IxviToTryBuildExistingCylinderEndTransition(
        Face existingCylinderFace,
        Face firstSupport,
        Face secondSupport,
        Face fullFilletFace,
        GeoPoint upperFirst,
        GeoPoint upperSecond,
        GeoVector fromReferenceToCylinder,
        double radius,
        double maximumTransitionLength,
        double precision,
        bool directAnalyticOnly,
        Action<string> trace,
        out IxviToExistingCylinderEndTransition transition)
    {
        // transition stays null on every false return, so callers can use the out value only after
        // a true result.
        transition = null;
        ICylinder existingCylinder = existingCylinderFace?.Surface as ICylinder;
        if (existingCylinder == null ||
            firstSupport?.Surface == null ||
            secondSupport?.Surface == null ||
            fullFilletFace?.Surface == null ||
            radius <= Precision.eps ||
            fromReferenceToCylinder.IsNullVector())
        {
            return false;
        }
        GeoVector outward = fromReferenceToCylinder.Normalized;
        // The tolerance is twice the precision, capped at 1e-4 and floored at ten eps. A precision
        // of 1e-3 gives 1e-4, and a precision of 1e-6 gives 2e-6.
        double tolerance = Math.Max(
            Precision.eps * 10.0,
            Math.Min(Math.Abs(precision) * 2.0, 1.0e-4));
        // The bounds handed to the intersection are grown to contain both endpoints'
        // periodic-adjusted uv on the fillet. This keeps the seeds inside the searched region even
        // when they fall just outside the face domain.
        BoundingRect filletBounds = fullFilletFace.Domain;
        GeoPoint2D upperFirstUv = fullFilletFace.Surface.PositionOf(upperFirst);
        GeoPoint2D upperSecondUv = fullFilletFace.Surface.PositionOf(upperSecond);
        SurfaceHelper.AdjustPeriodic(fullFilletFace.Surface, filletBounds, ref upperFirstUv);
        SurfaceHelper.AdjustPeriodic(fullFilletFace.Surface, filletBounds, ref upperSecondUv);
        filletBounds.MinMax(upperFirstUv);
        filletBounds.MinMax(upperSecondUv);

        ICurve upperIntersection = null;
        try
        {
            upperIntersection = Surfaces.Intersect(
                fullFilletFace.Surface,
                filletBounds,
                existingCylinderFace.Surface,
                existingCylinderFace.Domain,
                new List<GeoPoint> { upperFirst, upperSecond });
        }
        catch (Exception exception)
        {
            trace?.Invoke(
                "two-end fillet/cylinder intersection exception " +
                exception.GetType().Name + ": " + exception.Message);
        }
        // The intersection is trimmed in fillet uv between the two upper endpoints. The trim uses
        // the fillet face's domain, while the intersection itself was searched in the widened
        // bounds.
        ICurve upperBoundary = upperIntersection == null
            ? null
            : IxviToTrimDualSurfaceCurveBetween(
                upperIntersection,
                fullFilletFace.Surface,
                fullFilletFace.Domain,
                upperFirstUv,
                upperSecondUv,
                upperFirst,
                upperSecond,
                precision);
        string upperFailure = "intersection trim failed";
        ICurve2D upperPCurve = null;
        double upperResidual = double.MaxValue;
        // The upper boundary is accepted only when a pcurve on the cylinder can be derived for it
        // within tolerance. That pcurve also supplies the cylinder normals at the endpoints used
        // further down.
        bool upperAccepted = upperBoundary != null &&
            IxviToTryGetDualSurfacePCurveOnEquivalentSurface(
                upperBoundary,
                existingCylinderFace.Surface,
                existingCylinderFace.Domain,
                Math.Max(Math.Abs(precision), Precision.eps * 10.0),
                tolerance,
                out upperPCurve,
                out upperResidual,
                out upperFailure);
        if (!upperAccepted)
        {
            if (upperBoundary != null)
            {
                trace?.Invoke(
                    "two-end primary upper boundary rejected " + upperFailure +
                    " residual=" + upperResidual.ToString("G17"));
            }
            // Fallback: the interpolated intersection is marched between the same endpoints and
            // trimmed the same way. When trimming fails, the untrimmed march is only oriented from
            // upperFirst to upperSecond.
            ICurve marchedUpper = IxviToTryBuildInterpolatedSurfaceIntersection(
                fullFilletFace.Surface,
                filletBounds,
                existingCylinderFace.Surface,
                existingCylinderFace.Domain,
                upperFirst,
                upperSecond,
                precision);
            upperBoundary = marchedUpper == null
                ? null
                : IxviToTrimDualSurfaceCurveBetween(
                    marchedUpper,
                    fullFilletFace.Surface,
                    fullFilletFace.Domain,
                    upperFirstUv,
                    upperSecondUv,
                    upperFirst,
                    upperSecond,
                    precision);
            if (upperBoundary == null && marchedUpper != null)
            {
                upperBoundary = IxviToOrientCurveBetweenEndpoints(marchedUpper, upperFirst, upperSecond, precision);
            }
            // upperFailure is reset before the second attempt, so a later rejection reports the
            // march's failure and not the first intersection's.
            upperFailure = "exact-surface march failed";
            upperPCurve = null;
            upperResidual = double.MaxValue;
            upperAccepted = upperBoundary != null &&
                IxviToTryGetDualSurfacePCurveOnEquivalentSurface(
                    upperBoundary,
                    existingCylinderFace.Surface,
                    existingCylinderFace.Domain,
                    Math.Max(Math.Abs(precision), Precision.eps * 10.0),
                    tolerance,
                    out upperPCurve,
                    out upperResidual,
                    out upperFailure);
        }
        if (!upperAccepted)
        {
            trace?.Invoke("two-end upper boundary unavailable " + upperFailure);
            return false;
        }

        ICurve2D upperOnFillet = null;
        // Direct analytic output also needs a pcurve of the upper boundary on the fillet. The
        // general path skips this and later projects its own lower boundary onto the fillet
        // instead.
        if (directAnalyticOnly &&
            !IxviToTryGetDualSurfacePCurveOnEquivalentSurface(
                upperBoundary,
                fullFilletFace.Surface,
                fullFilletFace.Domain,
                Math.Max(Math.Abs(precision), Precision.eps * 10.0),
                tolerance,
                out upperOnFillet,
                out double filletResidual,
                out string filletFailure))
        {
            trace?.Invoke(
                "two-end upper fillet pcurve unavailable " + filletFailure +
                " residual=" + filletResidual.ToString("G17"));
            return false;
        }
        trace?.Invoke(
            "two-end upper accepted curve=" + upperBoundary.GetType().Name +
            " curve3d=" + ((upperBoundary as IDualSurfaceCurve)?.Curve3D?.GetType().Name ?? "none") +
            " cylinderPCurve=" + upperPCurve.GetType().Name +
            " filletPCurve=" + (upperOnFillet?.GetType().Name ?? "none") +
            " residual=" + upperResidual.ToString("G17"));

        // The boundary is cloned before it may be reversed. Its pcurves are reversed with it, so
        // curve and pcurves keep running the same way.
        ICurve sourceUpper = upperBoundary.Clone();
        if (sourceUpper == null)
        {
            trace?.Invoke("two-end reject: upper clone returned null");
            return false;
        }
        // Each orientation is scored by the worse of its two endpoint distances. A start lying
        // within 1e-7 of upperSecond, with the end lying near upperFirst, makes the reverse score
        // smaller and flips all three curves.
        double sameError = Math.Max(
            sourceUpper.StartPoint | upperFirst,
            sourceUpper.EndPoint | upperSecond);
        double reverseError = Math.Max(
            sourceUpper.StartPoint | upperSecond,
            sourceUpper.EndPoint | upperFirst);
        if (reverseError < sameError)
        {
            sourceUpper.Reverse();
            upperPCurve.Reverse();
            upperOnFillet?.Reverse();
            sameError = reverseError;
        }
        trace?.Invoke(
            "two-end upper clone=" + sourceUpper.GetType().Name +
            " same=" + sameError.ToString("G17") +
            " reverse=" + reverseError.ToString("G17") +
            " tolerance=" + tolerance.ToString("G17"));
        // Even after choosing the better orientation, both ends must lie within tolerance of the
        // given points. A NaN error is rejected as well.
        if (!double.IsFinite(sameError) || sameError > tolerance)
        {
            trace?.Invoke("two-end reject: upper clone endpoint mismatch");
            return false;
        }

        // The direct analytic result carries only the upper boundary data: the oriented curve, its
        // cylinder pcurve and its fillet pcurve. No transition surface is built.
        if (directAnalyticOnly)
        {
            transition = new IxviToExistingCylinderEndTransition
            {
                CylinderFace = existingCylinderFace,
                UpperFirst = sourceUpper.StartPoint,
                UpperSecond = sourceUpper.EndPoint,
                UpperBoundary = sourceUpper,
                UpperOnCylinder = upperPCurve,
                UpperOnFillet = upperOnFillet
            };
            trace?.Invoke(
                "two-end exact cylinder intersection built existingR=" + existingCylinder.Radius.ToString("G17") +
                " newR=" + radius.ToString("G17") +
                " residual=" + upperResidual.ToString("G17"));
            return true;
        }

        // The transition length is the radius difference, with a floor of half the smaller radius,
        // capped at maximumTransitionLength. Radii 5 and 3 give max(2, 1.5) = 2, and equal radii 4
        // and 4 give max(0, 2) = 2. A length of at most ten times the precision is rejected as too
        // short to build on.
        double transitionLength = Math.Max(
            Math.Abs(existingCylinder.Radius - radius),
            Math.Min(existingCylinder.Radius, radius) * 0.5);
        transitionLength = Math.Min(transitionLength, maximumTransitionLength);
        if (transitionLength <= precision * 10.0)
        {
            return false;
        }

        // At each upper endpoint, the cylinder normal is taken from the cylinder pcurve at
        // parameter 0 or 1. Together with the support face at that end and the outward direction,
        // it yields the tangent the transition leaves along. A null normal or tangent rejects the
        // transition.
        GeoVector[] endpointTangents = new GeoVector[2];
        GeoPoint[] upperEndpoints = { sourceUpper.PointAt(0.0), sourceUpper.PointAt(1.0) };
        Face[] endpointSupports = { firstSupport, secondSupport };
        for (int endpoint = 0; endpoint < 2; endpoint++)
        {
            GeoPoint2D cylinderUv = upperPCurve.PointAt(endpoint);
            GeoVector cylinderNormal = existingCylinderFace.Surface.GetNormal(cylinderUv);
            if (cylinderNormal.IsNullVector())
            {
                return false;
            }
            cylinderNormal.Norm();
            endpointTangents[endpoint] = IxviToExistingCylinderEndTangent(
                endpointSupports[endpoint],
                upperEndpoints[endpoint],
                cylinderNormal,
                outward,
                tolerance);
            if (endpointTangents[endpoint].IsNullVector())
            {
                return false;
            }
        }

        NurbsSurface transitionSurface = null;
        // Boundary seams must fit within a quarter of the precision, capped at 1e-6 and floored at
        // eps/4. A precision of 1e-3 gives 1e-6, and a precision of 1e-7 gives 2.5e-8.
        double seamLimit = Math.Max(
            Precision.eps * 0.25,
            Math.Min(Math.Abs(precision) * 0.25, 1.0e-6));
        int[] sampleCounts = { 32, 64, 128, 256 };
        bool allowPiecewiseTransition = string.Equals(
            System.Environment.GetEnvironmentVariable("IXVITO_FILLET_PIECEWISE_TRANSITION"),
            "1",
            StringComparison.OrdinalIgnoreCase);
        // Sample counts rise from 32 to 256, and the first candidate that is both regular and
        // seam-accurate is kept.
        foreach (int samples in sampleCounts)
        {
            NurbsSurface candidate = IxviToBuildExistingCylinderSmoothTransition(
                samples,
                existingCylinderFace,
                firstSupport,
                secondSupport,
                sourceUpper,
                upperPCurve,
                endpointTangents,
                outward,
                transitionLength,
                tolerance,
                trace);
            if (candidate == null)
            {
                continue;
            }
            double[] candidateUKnots = candidate.UKnots;
            double candidateUMin = candidateUKnots[0];
            double candidateUMax = candidateUKnots[candidateUKnots.Length - 1];
            bool regular = true;
            // Regularity is checked on a 64 by 17 grid of u-cell midpoints and v steps of 1/16. A
            // zero cross product of the derivatives fails the check. So does a unit normal whose
            // dot with the previous u sample's normal at the same v is at most 0.1, a turn of
            // about 84 degrees or more.
            GeoVector[] previousNormals = new GeoVector[17];
            for (int uIndex = 0; uIndex < 64 && regular; uIndex++)
            {
                for (int vIndex = 0; vIndex <= 16; vIndex++)
                {
                    GeoPoint2D uv = new GeoPoint2D(candidateUMin + (candidateUMax - candidateUMin) * (uIndex + 0.5) / 64.0, vIndex / 16.0);
                    candidate.DerivationAt(uv, out GeoPoint _, out GeoVector uDerivative, out GeoVector vDerivative);
                    GeoVector normal = uDerivative ^ vDerivative;
                    if (normal.IsNullVector())
                    {
                        trace?.Invoke(
                            "two-end smooth transition non-regular: null normal samples=" + samples.ToString() +
                            " uv=" + uv.ToString());
                        regular = false;
                        break;
                    }
                    normal.Norm();
                    if (uIndex > 0 && previousNormals[vIndex] * normal <= 0.1)
                    {
                        trace?.Invoke(
                            "two-end smooth transition non-regular: normal reversal samples=" + samples.ToString() +
                            " uv=" + uv.ToString() +
                            " dot=" + (previousNormals[vIndex] * normal).ToString("G17"));
                        regular = false;
                        break;
                    }
                    previousNormals[vIndex] = normal;
                }
            }
            if (!regular)
            {
                continue;
            }
            // The four parameter edges are checked at 257 stations each, against the surface each
            // one must lie on. The upper edge belongs on the cylinder, the lower edge on the
            // fillet, and the two sides on their supports. Each distance is taken between an edge
            // point and that point's projection onto its surface.
            ICurve upperEdge = candidate.FixedV(1.0, candidateUMin, candidateUMax);
            ICurve lowerEdge = candidate.FixedV(0.0, candidateUMin, candidateUMax);
            ICurve firstEdge = candidate.FixedU(candidateUMin, 0.0, 1.0);
            ICurve secondEdge = candidate.FixedU(candidateUMax, 0.0, 1.0);
            if (upperEdge == null || lowerEdge == null || firstEdge == null || secondEdge == null)
            {
                continue;
            }
            double seamResidual = 0.0;
            for (int station = 0; station <= 256; station++)
            {
                double t = station / 256.0;
                GeoPoint onUpper = upperEdge.PointAt(t);
                GeoPoint onLower = lowerEdge.PointAt(t);
                GeoPoint onFirst = firstEdge.PointAt(t);
                GeoPoint onSecond = secondEdge.PointAt(t);
                seamResidual = Math.Max(seamResidual, onUpper | existingCylinderFace.Surface.PointAt(existingCylinderFace.Surface.PositionOf(onUpper)));
                seamResidual = Math.Max(seamResidual, onLower | fullFilletFace.Surface.PointAt(fullFilletFace.Surface.PositionOf(onLower)));
                seamResidual = Math.Max(seamResidual, onFirst | firstSupport.Surface.PointAt(firstSupport.Surface.PositionOf(onFirst)));
                seamResidual = Math.Max(seamResidual, onSecond | secondSupport.Surface.PointAt(secondSupport.Surface.PositionOf(onSecond)));
            }
            trace?.Invoke(
                "two-end smooth transition samples=" + samples.ToString() +
                " seamResidual=" + seamResidual.ToString("G17") +
                " limit=" + seamLimit.ToString("G17"));
            if (double.IsFinite(seamResidual) && seamResidual <= seamLimit)
            {
                transitionSurface = candidate;
                break;
            }
        }

        // The piecewise fallback is enabled only by the IXVITO_FILLET_PIECEWISE_TRANSITION
        // environment variable. It checks only the upper and lower edges.
        if (transitionSurface == null && allowPiecewiseTransition)
        {
            // Interval counts rise from 32 to 512, and the first candidate whose upper and lower
            // edges stay within seamLimit is kept.
            foreach (int intervals in new[] { 32, 64, 128, 256, 512 })
            {
                NurbsSurface candidate = IxviToBuildExistingCylinderPiecewiseTransition(
                    intervals,
                    existingCylinderFace,
                    firstSupport,
                    secondSupport,
                    sourceUpper,
                    upperPCurve,
                    endpointTangents,
                    outward,
                    transitionLength,
                    tolerance,
                    trace);
                if (candidate == null)
                {
                    continue;
                }
                ICurve upperEdge = candidate.FixedV(1.0, 0.0, 1.0);
                ICurve lowerEdge = candidate.FixedV(0.0, 0.0, 1.0);
                if (upperEdge == null || lowerEdge == null)
                {
                    continue;
                }
                double seamResidual = 0.0;
                for (int station = 0; station <= 256; station++)
                {
                    double t = station / 256.0;
                    GeoPoint onUpper = upperEdge.PointAt(t);
                    GeoPoint onLower = lowerEdge.PointAt(t);
                    seamResidual = Math.Max(seamResidual, onUpper | existingCylinderFace.Surface.PointAt(existingCylinderFace.Surface.PositionOf(onUpper)));
                    seamResidual = Math.Max(seamResidual, onLower | fullFilletFace.Surface.PointAt(fullFilletFace.Surface.PositionOf(onLower)));
                }
                trace?.Invoke(
                    "two-end diagnostic piecewise transition intervals=" + intervals.ToString() +
                    " seamResidual=" + seamResidual.ToString("G17"));
                if (double.IsFinite(seamResidual) && seamResidual <= seamLimit)
                {
                    transitionSurface = candidate;
                    break;
                }
            }
        }
        if (transitionSurface == null)
        {
            return false;
        }

        // The final boundaries are cut from the accepted surface using its own u knot range and v
        // from 0 to 1.
        double[] uKnots = transitionSurface.UKnots;
        double uMin = uKnots[0];
        double uMax = uKnots[uKnots.Length - 1];
        ICurve lowerBoundary = transitionSurface.FixedV(0.0, uMin, uMax);
        ICurve upperTransitionBoundary = transitionSurface.FixedV(1.0, uMin, uMax);
        ICurve firstSideBoundary = transitionSurface.FixedU(uMin, 0.0, 1.0);
        ICurve secondSideBoundary = transitionSurface.FixedU(uMax, 0.0, 1.0);
        if (lowerBoundary == null || upperTransitionBoundary == null || firstSideBoundary == null || secondSideBoundary == null)
        {
            return false;
        }
        ICurve2D upperOnCylinder;
        ICurve2D lowerOnFillet;
        // The upper and lower boundaries are projected onto the cylinder and the fillet. An
        // exception or a null projection rejects the transition.
        try
        {
            upperOnCylinder = existingCylinderFace.Surface.GetProjectedCurve(upperTransitionBoundary, tolerance);
            lowerOnFillet = fullFilletFace.Surface.GetProjectedCurve(lowerBoundary, tolerance);
        }
        catch
        {
            return false;
        }
        if (upperOnCylinder == null || lowerOnFillet == null)
        {
            return false;
        }

        // The result records the surface, its u range, all four boundary curves with their
        // endpoints, and the upper and lower pcurves. The upper endpoints come from the rebuilt
        // surface and not from the seeds, which is why the trace prints both.
        transition = new IxviToExistingCylinderEndTransition
        {
            CylinderFace = existingCylinderFace,
            UpperFirst = upperTransitionBoundary.StartPoint,
            UpperSecond = upperTransitionBoundary.EndPoint,
            LowerFirst = lowerBoundary.StartPoint,
            LowerSecond = lowerBoundary.EndPoint,
            Surface = transitionSurface,
            UMin = uMin,
            UMax = uMax,
            UpperBoundary = upperTransitionBoundary,
            LowerBoundary = lowerBoundary,
            FirstSideBoundary = firstSideBoundary,
            SecondSideBoundary = secondSideBoundary,
            UpperOnCylinder = upperOnCylinder,
            LowerOnFillet = lowerOnFillet
        };
        trace?.Invoke(
            "two-end transition built existingR=" + existingCylinder.Radius.ToString("G17") +
            " newR=" + radius.ToString("G17") +
            " length=" + transitionLength.ToString("G17") +
            " upperResidual=" + upperResidual.ToString("G17") +
            " seed=" + upperFirst.ToString() + " -> " + upperSecond.ToString() +
            " rebuilt=" + transition.UpperFirst.ToString() + " -> " + transition.UpperSecond.ToString());
        return true;
    }
}
