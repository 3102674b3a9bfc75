#nullable disable
using RalveLin.GeoObject;
using System;
using System.Collections.Generic;
using System.Linq;
using MathNet.Numerics.LinearAlgebra.Double;
using RalveLin.Curve2D;
using Svg;

namespace RalveLin { 
    public partial class BRepOperation : OctTree<BRepItem> {
    private sealed partial class FilletStripesState {

        /// <summary>
        /// Returns true with intersectionUv in the common face's chart and intersectionPoint
        /// evaluated on that face's surface. On false, failure names the stopping reason and both
        /// outputs are left at the origin, since every stage resets them and writes them only on an
        /// accepted hit.
        /// </summary>
        internal bool gar(Line2D supportLine, IxviToFilletStripeData movingStripe, Edge movingRail, GeoPoint movingContact,
                          out GeoPoint2D intersectionUv, out GeoPoint intersectionPoint, out string failure, ref CommonFaceExtensionState cornerState)
        {
            // default zeroes every field; the fields filled here and later (supportReference,
            // tolerances) are read by gat, gas, gau, cxq and cxr through the ref parameter.
            StripeCrossingState stripeState = default;
            stripeState.supportLine = supportLine;
            stripeState.movingContact = movingContact;
            stripeState.movingRail = movingRail;
            intersectionUv = GeoPoint2D.Origin;
            intersectionPoint = GeoPoint.Origin;
            failure = null;
            // The rail's curve on the stripe face must be exactly a Line2D. A null stripe, a face
            // without a surface, or any other curve type leaves stripeLine null and ends the
            // search before any stage runs.
            stripeState.stripeFace = movingStripe?.StripeFace;
            if (stripeState.stripeFace?.Surface != null) {
                ICurve2D movingStripeCurve = stripeState.movingRail?.Curve2D(stripeState.stripeFace);
                stripeState.stripeLine = movingStripeCurve as Line2D;
            }
            if (stripeState.stripeLine == null) {
                failure = "moving stripe rail is not an exact line";
                return false;
            }

            // A zero-length or non-finite support direction is rejected here; its length also
            // scales lineZeroTolerance below.
            stripeState.supportDirection = stripeState.supportLine.EndPoint - stripeState.supportLine.StartPoint;
            stripeState.supportDirectionLength = stripeState.supportDirection.Length;
            if (!double.IsFinite(stripeState.supportDirectionLength) || stripeState.supportDirectionLength <= Precision.eps) {
                failure = "support line is degenerate";
                return false;
            }

            // The first gat call runs with existingRailOnly true, so only the extended existing
            // rail is tried, and its failure text is discarded. The second gat call repeats that
            // rail check before computing new surface/surface curves.
            if (gat(out intersectionUv, out intersectionPoint, out _, true, ref cornerState, ref stripeState))
                return true;
            if (gas(out intersectionUv, out intersectionPoint, out string exactFailure, ref cornerState, ref stripeState))
                return true;
            WriteTrace("rolling corner OCCT exact support/stripe intersection rejected: " + (exactFailure ?? "unknown"));
            if (gat(out intersectionUv, out intersectionPoint, out string workingFailure, false, ref cornerState, ref stripeState))
                return true;
            WriteTrace("rolling corner OCCT working-surface rail intersection rejected: " + (workingFailure ?? "unknown"));

            // Stored before cxq and cxr run, as the rectangle spanned by the support line's two
            // end points.
            stripeState.supportReference = new BoundingRect(new[] { stripeState.supportLine.StartPoint, stripeState.supportLine.EndPoint });
            GeoPoint movingStripePoint1 = stripeState.stripeFace.Surface.PointAt(stripeState.stripeLine.StartPoint);
            GeoPoint movingStripePoint2 = stripeState.stripeFace.Surface.PointAt(stripeState.stripeLine.EndPoint);
            // The stripe line end whose 3D image lies nearer the moving contact is taken as the
            // contact end, and a tie picks the start. Position 0 is paired with the start and 1
            // with the end. The sign makes later positions move away from the other end's value:
            // below 0 when the start is the contact, above 1 otherwise.
            bool startIsContact = (movingStripePoint1 | stripeState.movingContact) <= (movingStripePoint2 | stripeState.movingContact);
            double contactPosition = startIsContact ? 0.0 : 1.0;
            double extensionSign = startIsContact ? -1.0 : 1.0;
            // The contact end is evaluated first; its line residual is the reference the first
            // sample's sign is compared with.
            if (!cxq(contactPosition,
                     out GeoPoint contactPoint,
                     out GeoPoint2D contactUv,
                     out double contactLineResidual,
                     out double contactSupportResidual,
                     ref cornerState,
                     ref stripeState)) {
                failure = "cannot evaluate moving stripe endpoint";
                return false;
            }

            // The step is in position units: the maximum extension as a share of the rail length
            // (at least the extension itself), divided by 32 and clamped to [1e-6, 0.025].
            // Example: a rail of length 10 with extension 2 gives 2 / 10 / 32 = 0.00625. A rail of
            // length 0.5 with extension 2 gives 2 / 2 / 32 = 0.03125, which is clamped to 0.025.
            double movingStripeLength = Math.Max(stripeState.movingRail.Curve3D.Length, Math.Abs(cornerState.maximumExtension));
            double lineStep = Math.Max(1e-6, Math.Min(0.025, Math.Abs(cornerState.maximumExtension) / Math.Max(movingStripeLength, Precision.eps) / 32.0));
            // The line-residual zero tolerance scales with the support line length and has a floor
            // of 1e-12, so length 2 gives 2e-12. The support tolerance scales with the fillet
            // radius, so radius 5 gives max(5e-8, 0.25 * Precision.eps).
            stripeState.lineZeroTolerance = Math.Max(stripeState.supportDirectionLength * 1e-12, 1e-12);
            stripeState.supportTolerance = Math.Max(Math.Abs(radius) * 1e-8, Precision.eps * 0.25);
            // The previous* variables hold the last sample still on the contact side of the
            // crossing, and the unprefixed variables hold the newest sample. Once a sign change
            // appears, the two sets bracket the crossing for bisection.
            double previousPosition = contactPosition;
            double previousLineResidual = contactLineResidual;
            GeoPoint previousPoint = contactPoint;
            GeoPoint2D previousUv = contactUv;
            double previousSupportResidual = contactSupportResidual;
            bool foundOppositeSigns = false;
            double position = contactPosition;
            double lineResidual = contactLineResidual;
            GeoPoint point = contactPoint;
            GeoPoint2D uv = contactUv;
            double supportResidual = contactSupportResidual;
            // cxr gets the first try. On success the returned uv is re-evaluated on the common
            // face for the output, and the point cxr returned is used only for the traced
            // extension.
            if (cxr(out double intersectionPosition, out GeoPoint mixedIntersectionPoint, out GeoPoint2D mixedIntersectionUv,
                    out double mixedLineResidual, out double mixedSupportResidual,
                    ref cornerState, ref stripeState)) {
                intersectionUv = mixedIntersectionUv;
                intersectionPoint = cornerState.commonFace.Surface.PointAt(intersectionUv);
                WriteTrace("rolling corner OCCT working-stripe intersection parameter=" + intersectionPosition.ToString("G17") +
                        " extension=" + (mixedIntersectionPoint | stripeState.movingContact).ToString("G17") + " lineResidual=" + mixedLineResidual.ToString("G17") +
                        " supportResidual=" + mixedSupportResidual.ToString("G17")); 
                return true;
            }
            // Each sample is offset from the contact position itself, not from the previous
            // sample. The step doubles after every sample that neither crosses nor overshoots, so
            // offsets grow 1, 2, 4, ... times the first step. Example: a first step of 0.00625
            // reaches 0.4 on the seventh sample.
            for (int sampleIndex = 0; sampleIndex < 48; ++sampleIndex) {
                position = contactPosition + extensionSign * lineStep;
                if (!cxq(position,
                             out point,
                             out uv,
                             out lineResidual,
                             out supportResidual,
                             ref cornerState,
                             ref stripeState)) {
                    // A failed evaluation halves the step and retries, and the retry still counts
                    // toward the 48 samples. Once the step falls to 1e-10 the loop stops with no
                    // bracket.
                    lineStep *= 0.5;
                    if (lineStep <= 1e-10)
                        break;
                    continue;
                }

                double distance = point | stripeState.movingContact;
                // A sample more than 25% beyond the maximum extension ends the search without a
                // bracket.
                if (distance > cornerState.maximumExtension * 1.25)
                    break;
                // A residual within tolerance, or a product of residuals that is zero or negative
                // (a sign change), places the crossing between the previous and current positions.
                if (Math.Abs(lineResidual) <= stripeState.lineZeroTolerance || previousLineResidual * lineResidual <= 0.0) {
                    foundOppositeSigns = true;
                    break;
                }

                previousPosition = position;
                previousLineResidual = lineResidual;
                previousPoint = point;
                previousUv = uv;
                previousSupportResidual = supportResidual;
                lineStep *= 2.0;
            }
            if (!foundOppositeSigns) {
                failure = "moving stripe continuation does not cross support line";
                return false;
            }
            double currentPosition;
            double currentLineResidual;
            GeoPoint currentPoint;
            GeoPoint2D currentUv;
            double currentSupportResidual;
            // A sample already within tolerance is used directly. Otherwise whichever bracket end
            // has the smaller absolute residual seeds the best-so-far, and bisection refines it.
            if (Math.Abs(lineResidual) <= stripeState.lineZeroTolerance) {
                currentPosition = position;
                currentPoint = point;
                currentUv = uv;
                currentLineResidual = lineResidual;
                currentSupportResidual = supportResidual;
            }
            else {
                currentPosition = Math.Abs(previousLineResidual) <= Math.Abs(lineResidual) ? previousPosition : position;
                currentPoint = Math.Abs(previousLineResidual) <= Math.Abs(lineResidual) ? previousPoint : point;
                currentUv = Math.Abs(previousLineResidual) <= Math.Abs(lineResidual) ? previousUv : uv;
                currentLineResidual = Math.Abs(previousLineResidual) <= Math.Abs(lineResidual) ? previousLineResidual : lineResidual;
                currentSupportResidual = Math.Abs(previousLineResidual) <= Math.Abs(lineResidual) ? previousSupportResidual : supportResidual;
                // Bisection on the line residual runs for up to 64 halvings, always keeping the
                // half whose ends differ in sign. The best-so-far is the midpoint with the
                // smallest absolute residual seen, which need not be the last one.
                for (int iteration = 0; iteration < 64; ++iteration) {
                    double middlePosition = 0.5 * (previousPosition + position);
                    if (!cxq(middlePosition,
                                 out GeoPoint middlePoint,
                                 out GeoPoint2D middleUv,
                                 out double middleLineResidual,
                                 out double middleSupportResidual,
                                 ref cornerState,
                                 ref stripeState)) {
                        // Unlike a failed sample during stepping, a failed midpoint ends the whole
                        // search with a failure instead of shrinking the bracket.
                        failure = "moving stripe continuation evaluation failed";
                        return false;
                    }

                    if (Math.Abs(middleLineResidual) < Math.Abs(currentLineResidual)) {
                        currentPosition = middlePosition;
                        currentPoint = middlePoint;
                        currentUv = middleUv;
                        currentLineResidual = middleLineResidual;
                        currentSupportResidual = middleSupportResidual;
                    }
                    if (Math.Abs(middleLineResidual) <= stripeState.lineZeroTolerance)
                        break;
                    // previousLineResidual keeps the sign of the near end. A midpoint of opposite
                    // sign, or zero, becomes the far end; otherwise it replaces the near end.
                    if (previousLineResidual * middleLineResidual <= 0.0) {
                        position = middlePosition;
                        lineResidual = middleLineResidual;
                    }
                    else {
                        previousPosition = middlePosition;
                        previousLineResidual = middleLineResidual;
                    }
                }
            }
            // Final acceptance requires a finite distance within the maximum extension, and both
            // residuals within ten times their tolerances. Example: for a support line of length 2
            // the line residual must be at most 2e-11.
            double distanceToCommonMovingRail = currentPoint | stripeState.movingContact;
            if (!double.IsFinite(distanceToCommonMovingRail) ||
                distanceToCommonMovingRail > cornerState.maximumExtension ||
                Math.Abs(currentLineResidual) > stripeState.lineZeroTolerance * 10.0 ||
                currentSupportResidual > stripeState.supportTolerance * 10.0) {
                failure = "common continuation intersection residual too large";
                return false;
            }

            // As in every other stage, the returned point is evaluated on the common face from the
            // uv.
            intersectionUv = currentUv;
            intersectionPoint = cornerState.commonFace.Surface.PointAt(intersectionUv);
            WriteTrace("rolling corner OCCT mixed support intersection parameter=" + currentPosition.ToString("G17") +
                    " extension=" + distanceToCommonMovingRail.ToString("G17") + " lineResidual=" + currentLineResidual.ToString("G17") +
                    " supportResidual=" + currentSupportResidual.ToString("G17"));
            return true;
        }

        /// <summary>
        /// Lifts a window of the support line around the contact to a 3D curve on the common face
        /// and intersects it with the stripe surface. Among qualifying hits it returns the one
        /// nearest the moving contact. Any exception is caught and reported as its type name and
        /// message.
        /// </summary>
        internal bool gas(out GeoPoint2D supportIntersectionUv, out GeoPoint supportIntersectionPoint, out string exactFailure, ref CommonFaceExtensionState cornerState, ref StripeCrossingState stripeState)
        {
            supportIntersectionUv = GeoPoint2D.Origin;
            supportIntersectionPoint = GeoPoint.Origin;
            exactFailure = null;
            try {
                BoundingRect supportReference = new BoundingRect(new[] { stripeState.supportLine.StartPoint, stripeState.supportLine.EndPoint });
                // The contact is projected into the common face's chart and shifted by periods
                // toward the support line's rectangle, so its parameter on the support line falls
                // near the line and not a period away. If the adjustment throws, the raw position
                // is kept.
                GeoPoint2D continuationReference = cornerState.commonFace.Surface.PositionOf(stripeState.movingContact);
                try {
                    SurfaceHelper.AdjustPeriodic(cornerState.commonFace.Surface, supportReference, ref continuationReference);
                } catch {
                    // Keep the unadjusted chart position.
                }
                // This is a central finite difference: the 3D distance between points 1e-5 to
                // either side of the contact's parameter, divided by 2e-5, estimates how much 3D
                // length one unit of line parameter covers. Example: points 0.001 apart give a
                // metric of 50. A zero or non-finite metric stops the stage.
                double supportParameter = stripeState.supportLine.PositionOf(continuationReference);
                GeoPoint previousPoint = cornerState.commonFace.Surface.PointAt(stripeState.supportLine.PointAt(supportParameter - 1e-5));
                GeoPoint nextPoint = cornerState.commonFace.Surface.PointAt(stripeState.supportLine.PointAt(supportParameter + 1e-5));
                double supportMetric = (previousPoint | nextPoint) / 2e-5;
                if (!double.IsFinite(supportMetric) || supportMetric <= Precision.eps) {
                    exactFailure = "common support curve metric is singular";
                    return false;
                }
                // Converts a 3D reach into a half-width in line parameter: max(1.25 * maximum
                // extension, 0.25 * |radius|) / metric. Example: extension 2, radius 4 and metric
                // 50 give max(2.5, 1) / 50 = 0.05, so the local line runs from the contact's
                // parameter - 0.05 to parameter + 0.05.
                double parameterWindow = Math.Max(cornerState.maximumExtension * 1.25, Math.Abs(radius) * 0.25) / supportMetric;
                Line2D localSupportLine = new Line2D(stripeState.supportLine.PointAt(supportParameter - parameterWindow),
                                                     stripeState.supportLine.PointAt(supportParameter + parameterWindow));
                ICurve localSupportCurve3D = cornerState.commonFace.Surface.Make3dCurve(localSupportLine);
                if (localSupportCurve3D == null) {
                    exactFailure = "cannot make common support curve";
                    return false;
                }
                // The stripe surface's search area comes from cxg, using the face's extent and a
                // reach of max(3 * |radius|, 1.5 * maximum extension).
                BoundingRect stripeBounds = cxg(stripeState.stripeFace.Surface,
                                                 stripeState.stripeFace.Area.GetExtent(),
                                                 Math.Max(Math.Abs(radius) * 3.0, cornerState.maximumExtension * 1.5));
                stripeState.stripeFace.Surface.Intersect(localSupportCurve3D,
                                                          stripeBounds,
                                                          out GeoPoint[] points,
                                                          out GeoPoint2D[] stripeUvs,
                                                          out double[] curveParameters);
                if (points == null || stripeUvs == null || curveParameters == null) {
                    exactFailure = "surface/curve intersection returned null";
                    return false;
                }
                // The three result arrays may differ in length, so only indices present in all of
                // them are read.
                int count = Math.Min(points.Length, Math.Min(stripeUvs.Length, curveParameters.Length));
                // Hit tolerance example: radius 5 gives max(2 * Precision.eps, 5e-8).
                double hitTolerance = Math.Max(Precision.eps * 2.0, Math.Abs(radius) * 1e-8);
                double bestExtension = double.MaxValue;
                double bestResidual = double.MaxValue;
                for (int index = 0; index < count; ++index) {
                    double supportCurveParameter = curveParameters[index];
                    if (!double.IsFinite(supportCurveParameter))
                        continue;
                    // Each hit's curve parameter is read back as a parameter of localSupportLine
                    // to get the support uv. The residual is the larger of two distances from that
                    // uv's 3D point: to the reported hit, and to the stripe surface at the
                    // reported stripe uv.
                    GeoPoint2D candidateSupportUv = localSupportLine.PointAt(supportCurveParameter);
                    GeoPoint candidateSupportPoint = cornerState.commonFace.Surface.PointAt(candidateSupportUv);
                    GeoPoint candidateStripePoint = stripeState.stripeFace.Surface.PointAt(stripeUvs[index]);
                    double residual = Math.Max(candidateSupportPoint | points[index], candidateSupportPoint | candidateStripePoint);
                    double extension = candidateSupportPoint | stripeState.movingContact;
                    // A hit must be finite, within hitTolerance, and no farther than the maximum
                    // extension with a relative slack of 1e-6. The strictly smaller extension
                    // wins, so the crossing nearest the contact is kept and on equal extensions
                    // the earlier hit stays.
                    if (double.IsFinite(residual) && double.IsFinite(extension) &&
                        residual <= hitTolerance &&
                        extension <= cornerState.maximumExtension * 1.000001 &&
                        extension < bestExtension) {
                        bestExtension = extension;
                        bestResidual = residual;
                        supportIntersectionUv = candidateSupportUv;
                        supportIntersectionPoint = candidateSupportPoint;
                    }
                }
                // A bestExtension still at double.MaxValue is the sentinel for no accepted hit.
                if (bestExtension == double.MaxValue) {
                    exactFailure = "no exact local support/stripe intersection";
                    return false;
                }
                WriteTrace("rolling corner OCCT exact support/stripe intersection extension=" + bestExtension.ToString("G17") +
                        " residual=" + bestResidual.ToString("G17"));
                return true;
            } catch (System.Exception exception) {
                exactFailure = exception.GetType().Name + ": " + exception.Message;
                return false;
            }
        }

        /// <summary>
        /// Builds the working support window in supportState and tries gau on the existing rail.
        /// Unless existingRailOnly is set, it then computes intersection curves of the common and
        /// stripe surfaces and intersects their curves on the common face with that window.
        /// operation names the current step, so a caught exception reports where it happened.
        /// </summary>
        internal bool gat(out GeoPoint2D supportIntersectionUv, out GeoPoint supportIntersectionPoint, out string exactFailure, bool existingRailOnly, ref CommonFaceExtensionState cornerState, ref StripeCrossingState stripeState)
        {
            supportIntersectionUv = GeoPoint2D.Origin;
            supportIntersectionPoint = GeoPoint.Origin;
            exactFailure = null;
            string operation = "initialization";
            WorkingSupportState supportState = default;
            try {
                // supportReference and workingSupportLine must both be set before gau runs,
                // because gau reads them.
                supportState.supportReference = new BoundingRect(new[] { stripeState.supportLine.StartPoint, stripeState.supportLine.EndPoint });
                GeoPoint2D continuationReference = cornerState.commonFace.Surface.PositionOf(stripeState.movingContact);
                try {
                    SurfaceHelper.AdjustPeriodic(cornerState.commonFace.Surface, supportState.supportReference, ref continuationReference);
                } catch {
                    // Keep the unadjusted chart position.
                }
                // gat checks the support line's length itself, so it does not depend on gar's
                // earlier check.
                GeoVector2D supportDirection = stripeState.supportLine.EndPoint - stripeState.supportLine.StartPoint;
                double supportDirectionLength = supportDirection.Length;
                if (!double.IsFinite(supportDirectionLength) || supportDirectionLength <= Precision.eps) {
                    exactFailure = "common support line is degenerate";
                    return false;
                }
                double supportParameter = stripeState.supportLine.PositionOf(continuationReference);
                GeoPoint previousPoint = cornerState.commonFace.Surface.PointAt(stripeState.supportLine.PointAt(supportParameter - 1e-5));
                GeoPoint nextPoint = cornerState.commonFace.Surface.PointAt(stripeState.supportLine.PointAt(supportParameter + 1e-5));
                double supportMetric = (previousPoint | nextPoint) / 2e-5;
                if (!double.IsFinite(supportMetric) || supportMetric <= Precision.eps) {
                    exactFailure = "common support curve metric is singular";
                    return false;
                }
                // Same window formula as in gas: example extension 2, radius 4 and metric 50 give
                // a half-width of 0.05.
                double parameterWindow = Math.Max(cornerState.maximumExtension * 1.25, Math.Abs(radius) * 0.25) / supportMetric;
                supportState.workingSupportLine = new Line2D(stripeState.supportLine.PointAt(supportParameter - parameterWindow),
                                                             stripeState.supportLine.PointAt(supportParameter + parameterWindow));
                if (gau(out supportIntersectionUv,
                                out supportIntersectionPoint,
                                out string railFailure,
                             ref cornerState,
                             ref stripeState,
                             ref supportState)) {
                    return true;
                }
                WriteTrace("rolling corner OCCT existing common rail continuation rejected: " + (railFailure ?? "unknown"));
                // With existingRailOnly set, the rail failure text becomes exactFailure and no
                // surface/surface intersection is tried.
                if (existingRailOnly) {
                    exactFailure = railFailure;
                    return false;
                }

                // Both surfaces are searched with the same reach, max(3 * |radius|, 1.5 * maximum
                // extension), around their own face extents.
                double localSurfaceRadius = Math.Max(Math.Abs(radius) * 3.0, cornerState.maximumExtension * 1.5);
                BoundingRect supportSurfaceBounds = cxg(cornerState.commonFace.Surface,
                                                        cornerState.commonFace.Area.GetExtent(),
                                                        localSurfaceRadius);
                BoundingRect movingSurfaceBounds = cxg(stripeState.stripeFace.Surface,
                                                       stripeState.stripeFace.Area.GetExtent(),
                                                       localSurfaceRadius);
                // Seed points for the surface/surface intersection. The rail's start is always
                // included. Its end is added unless it lies within Precision.eps of the start, in
                // which case the moving contact is added instead, so the list always holds two
                // points.
                List<GeoPoint> knownRailHints = new List<GeoPoint>();
                GeoPoint movingRailStart = stripeState.movingRail.Curve3D.StartPoint;
                GeoPoint movingRailEnd = stripeState.movingRail.Curve3D.EndPoint;
                knownRailHints.Add(movingRailStart);
                if ((movingRailStart | movingRailEnd) > Precision.eps) {
                    knownRailHints.Add(movingRailEnd);
                }
                else {
                    knownRailHints.Add(stripeState.movingContact);
                }
                IDualSurfaceCurve[] workingRails = null;
                Exception workingSurfaceException = null;
                operation = "forward working surface intersection";
                // The forward order goes first. Its exception is held, not rethrown, so the
                // reversed call with surfaces and bounds swapped still runs when the forward call
                // throws or returns nothing.
                try {
                    workingRails = cornerState.commonFace.Surface.GetDualSurfaceCurves(supportSurfaceBounds,
                                                                             stripeState.stripeFace.Surface,
                                                                             movingSurfaceBounds,
                                                                             knownRailHints,
                                                                             null);
                } catch (Exception exception) {
                    workingSurfaceException = exception;
                }
                if (workingRails == null || workingRails.Length == 0) {
                    operation = "reverse working surface intersection";
                    try {
                        workingRails = stripeState.stripeFace.Surface.GetDualSurfaceCurves(movingSurfaceBounds,
                                                                                 cornerState.commonFace.Surface,
                                                                                 supportSurfaceBounds,
                                                                                 knownRailHints,
                                                                                 null);
                    } catch (Exception exception) {
                        // When the reverse call also throws, both exception type names are
                        // reported, with no-curve standing for a forward call that returned
                        // nothing without throwing.
                        string firstFailure = workingSurfaceException?.GetType().Name ?? "no-curve";
                        exactFailure = "working surface intersection failed forward=" + firstFailure + " reverse=" + exception.GetType().Name;
                        return false;
                    }
                }
                if (workingRails == null || workingRails.Length == 0) {
                    exactFailure = "working surfaces have no common rail";
                    return false;
                }

                double hitTolerance = Math.Max(Precision.eps * 2.0, Math.Abs(radius) * 1e-8);
                double bestExtension = double.MaxValue;
                double bestResidual = double.MaxValue;
                int bestWorkingRailIndex = -1;
                for (int workingRailIndex = 0; workingRailIndex < workingRails.Length; ++workingRailIndex) {
                    operation = "evaluate working rail " + workingRailIndex.ToString();
                    IDualSurfaceCurve workingRail = workingRails[workingRailIndex];
                    if (workingRail?.Curve3D == null)
                        continue;
                    ICurve2D onSupportSurface = null;
                    // The curve on the common face comes from whichever side of the dual curve
                    // holds that same surface instance, compared by reference. Otherwise it is
                    // requested through GetCurveOnSurface, and rails without such a curve are
                    // skipped.
                    if (workingRail.Surface1 == cornerState.commonFace.Surface) {
                        onSupportSurface = workingRail.Curve2D1;
                    }
                    else if (workingRail.Surface2 == cornerState.commonFace.Surface) {
                        onSupportSurface = workingRail.Curve2D2;
                    }
                    if (onSupportSurface == null) {
                        onSupportSurface = workingRail.GetCurveOnSurface(cornerState.commonFace.Surface);
                    }
                    if (onSupportSurface == null)
                        continue;

                    operation = "intersect working rail pcurve " + workingRailIndex.ToString();
                    // Each curve is intersected in the common face's parameter plane with the
                    // working window, not with the full support line.
                    GeoPoint2DWithParameter[] workingIntersections = onSupportSurface.Intersect(supportState.workingSupportLine);
                    if (workingIntersections == null)
                        continue;
                    for (int hitIndex = 0; hitIndex < workingIntersections.Length; ++hitIndex) {
                        operation = "evaluate working rail pcurve hit " + workingRailIndex.ToString() + "/" + hitIndex.ToString();
                        GeoPoint2D candidateSupportUv = workingIntersections[hitIndex].p;
                        try {
                            // Hits are shifted by periods toward the support line's rectangle.
                            // Charts where that throws keep the hit as returned.
                            SurfaceHelper.AdjustPeriodic(cornerState.commonFace.Surface, supportState.supportReference, ref candidateSupportUv);
                        } catch {
                            // Keep bounded/discontinuous charts unchanged.
                        }
                        GeoPoint candidateSupportPoint = cornerState.commonFace.Surface.PointAt(candidateSupportUv);
                        operation = "validate working rail support hit " + workingRailIndex.ToString() + "/" + hitIndex.ToString();
                        // With no reported 3D point to compare against, the residual here is the
                        // larger of the point's distances to the common surface and to the stripe
                        // surface.
                        double supportResidual = cornerState.commonFace.Surface.GetDistance(candidateSupportPoint);
                        operation = "validate working rail stripe hit " + workingRailIndex.ToString() + "/" + hitIndex.ToString();
                        double stripeResidual = stripeState.stripeFace.Surface.GetDistance(candidateSupportPoint);
                        double residual = Math.Max(supportResidual, stripeResidual);
                        double extension = candidateSupportPoint | stripeState.movingContact;
                        // The acceptance rule matches gas: finite, within hitTolerance, within the
                        // maximum extension plus 1e-6 relative slack, and strictly nearest the
                        // contact. The rail index is recorded only for the trace.
                        if (double.IsFinite(residual) && double.IsFinite(extension) &&
                            residual <= hitTolerance &&
                            extension <= cornerState.maximumExtension * 1.000001 &&
                            extension < bestExtension) {
                            bestExtension = extension;
                            bestResidual = residual;
                            bestWorkingRailIndex = workingRailIndex;
                            supportIntersectionUv = candidateSupportUv;
                            supportIntersectionPoint = candidateSupportPoint;
                        }
                    }
                }

                // A rail index of -1 means no rail yielded an accepted hit.
                if (bestWorkingRailIndex < 0) {
                    exactFailure = "common working rail has no exact local support intersection";
                    return false;
                }
                WriteTrace("rolling corner OCCT working-surface rail intersection rail=" + bestWorkingRailIndex.ToString() +
                        " extension=" + bestExtension.ToString("G17") + " residual=" + bestResidual.ToString("G17"));
                return true;
            } catch (Exception exception) {
                exactFailure = operation + ": " + exception.GetType().Name + ": " + exception.Message;
                return false;
            }
        }

        /// <summary>
        /// Intersects the moving rail's 3D curve, extended past both ends, with the working support
        /// window lifted to 3D on the common face, and returns the accepted hit nearest the
        /// contact. It reads workingSupportLine and supportReference from supportState, which gat
        /// fills before calling.
        /// </summary>
        internal bool gau(
    out GeoPoint2D continuationUv,
    out GeoPoint continuationPoint,
    out string continuationFailure,
    ref CommonFaceExtensionState cornerState, ref StripeCrossingState stripeState, ref WorkingSupportState supportState)
        {
            continuationUv = GeoPoint2D.Origin;
            continuationPoint = GeoPoint.Origin;
            continuationFailure = null;
            try
            {
                // Trim below is applied to the object returned by Clone, not to the edge's Curve3D
                // instance.
                ICurve movingRail = stripeState.movingRail.Curve3D.Clone();
                double movingRailLength = movingRail.Length;
                if (!double.IsFinite(movingRailLength) || movingRailLength <= Precision.eps)
                {
                    continuationFailure = "existing common rail is degenerate";
                    return false;
                }
                // The extension per end is a fraction of the rail's parameter range: 1.5 * maximum
                // extension / rail length, but at least 0.0001. Example: extension 2 on a rail of
                // length 10 gives 0.3, so the curve is trimmed to [-0.3, 1.3].
                double trimExtension = Math.Max(cornerState.maximumExtension * 1.5 / movingRailLength, 0.0001);
                movingRail.Trim(-trimExtension, 1.0 + trimExtension);
                ICurve supportCurve = cornerState.commonFace.Surface.Make3dCurve(supportState.workingSupportLine);
                if (supportCurve == null)
                {
                    continuationFailure = "cannot make working support curve";
                    return false;
                }

                Curves.Intersect(movingRail,
                                 supportCurve,
                                 out double[] intersectionParameters,
                                 out double[] supportCurveParameters,
                                 out GeoPoint[] points);
                if (points == null || intersectionParameters == null || supportCurveParameters == null)
                {
                    continuationFailure = "common rail continuation returned null";
                    return false;
                }
                // Only indices present in all three result arrays are read; hitTolerance follows
                // the same formula as gas and gat.
                int count = Math.Min(points.Length, Math.Min(intersectionParameters.Length, supportCurveParameters.Length));
                double hitTolerance = Math.Max(Precision.eps * 2.0, Math.Abs(radius) * 1e-8);
                double bestExtension = double.MaxValue;
                double bestResidual = double.MaxValue;
                for (int index = 0; index < count; ++index)
                {
                    double supportCurveParameter = supportCurveParameters[index];
                    if (!double.IsFinite(supportCurveParameter))
                        continue;
                    // The support curve parameter is read back on workingSupportLine to get the
                    // uv, which is then shifted by periods toward the support line's rectangle.
                    GeoPoint2D candidateSupportUv = supportState.workingSupportLine.PointAt(supportCurveParameter);
                    try
                    {
                        SurfaceHelper.AdjustPeriodic(cornerState.commonFace.Surface, supportState.supportReference, ref candidateSupportUv);
                    }
                    catch
                    {
                        // Keep the unadjusted parameter.
                    }
                    GeoPoint candidateSupportPoint = cornerState.commonFace.Surface.PointAt(candidateSupportUv);
                    GeoPoint movingRailPoint = movingRail.PointAt(intersectionParameters[index]);
                    GeoPoint supportCurvePoint = supportCurve.PointAt(supportCurveParameter);
                    // supportResidual is the largest of three distances from the uv's 3D point: to
                    // the reported hit, to the rail at its hit parameter, and to the lifted
                    // support curve at its parameter.
                    double supportResidual = Math.Max(candidateSupportPoint | points[index],
                                               Math.Max(candidateSupportPoint | movingRailPoint,
                                                        candidateSupportPoint | supportCurvePoint));
                    // The stripe check has three tiers. First, the nearest of the stripe line's
                    // two end images. If that is beyond tolerance, the candidate's rail parameter
                    // is mapped onto the stripe line, as 1 - t when the rail does not run forward
                    // on the stripe face. If it is still beyond tolerance, not finite, or an
                    // exception occurred, the stripe surface's GetDistance is used.
                    double stripeEdgeResidual = double.MaxValue;
                    try
                    {
                        GeoPoint2D[] movingStripeUvs = { stripeState.stripeLine.StartPoint, stripeState.stripeLine.EndPoint };
                        foreach (GeoPoint2D movingStripeUv in movingStripeUvs)
                        {
                            GeoPoint movingStripePoint = stripeState.stripeFace.Surface.PointAt(movingStripeUv);
                            if (movingStripePoint.IsValid)
                                stripeEdgeResidual = Math.Min(stripeEdgeResidual, candidateSupportPoint | movingStripePoint);
                        }
                        if (stripeEdgeResidual > hitTolerance)
                        {
                            double candidateParameter = stripeState.movingRail.Curve3D.PositionOf(candidateSupportPoint);
                            double stripeParameter = stripeState.movingRail.Forward(stripeState.stripeFace) ? candidateParameter : 1.0 - candidateParameter;
                            GeoPoint movingStripeOnRail = stripeState.stripeFace.Surface.PointAt(stripeState.stripeLine.PointAt(stripeParameter));
                            if (movingStripeOnRail.IsValid)
                                stripeEdgeResidual = candidateSupportPoint | movingStripeOnRail;
                        }
                    }
                    catch
                    {
                        // Surface residual below remains the fallback.
                    }
                    if (!double.IsFinite(stripeEdgeResidual) || stripeEdgeResidual > hitTolerance)
                        stripeEdgeResidual = stripeState.stripeFace.Surface.GetDistance(candidateSupportPoint);
                    // The accepted hit must pass both the rail/support residual and the stripe
                    // residual, then the same extension limit and nearest-to-contact rule as the
                    // other stages.
                    double residual = Math.Max(supportResidual, stripeEdgeResidual);
                    double extension = candidateSupportPoint | stripeState.movingContact;
                    if (double.IsFinite(residual) && double.IsFinite(extension) &&
                        residual <= hitTolerance &&
                        extension <= cornerState.maximumExtension * 1.000001 &&
                        extension < bestExtension)
                    {
                        bestExtension = extension;
                        bestResidual = residual;
                        continuationUv = candidateSupportUv;
                        continuationPoint = candidateSupportPoint;
                    }
                }
                // A bestExtension still at double.MaxValue means no intersection passed. This
                // failure text is what gat traces and, with existingRailOnly, returns.
                if (bestExtension == double.MaxValue)
                {
                    continuationFailure = "existing common rail has no exact local support intersection";
                    return false;
                }
                WriteTrace("rolling corner OCCT existing common rail continuation extension=" + bestExtension.ToString("G17") +
                        " residual=" + bestResidual.ToString("G17"));
                return true;
            }
            catch (Exception exception)
            {
                continuationFailure = exception.GetType().Name + ": " + exception.Message;
                return false;
            }
        }
    }
}
}
