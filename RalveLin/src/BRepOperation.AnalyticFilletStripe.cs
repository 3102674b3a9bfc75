/*
 * Builds the (u,v) outline of a fillet stripe on a cylinder or torus from four 3D boundary edges:
 * a common rail, an end section, an other rail and a start section.
 * MakeAnalyticFilletStripeShapeForIxviTo maps each edge into the surface's parameter plane. Edges
 * expected to follow a constant-u or constant-v line go through MakeAnalyticIsoPCurveForIxviTo,
 * and the remaining sides are either straight lines built from the returned corner values or
 * general projections. Every edge's pcurve is checked against the tolerance with a residual
 * helper, then the four are chained into a closed Border and wrapped in a SimpleShape. Both
 * methods catch exceptions and report failure as null plus a text reason, and setting
 * IXVITO_TRACE_FILLET_EXISTING_CHAIN to "1" writes diagnostics to standard error.
 */
using RalveLin.GeoObject;
using RalveLin.Shapes;
using System;
using System.Linq;
using Wintellect.PowerCollections;
using RalveLin.Curve2D;

namespace RalveLin
{
	public partial class BRepOperation : OctTree<BRepItem>
	{
        /// <summary>
        /// Returns a Line2D pcurve for exactCurve that holds one parameter fixed (u when constantU,
        /// otherwise v) at constantCoordinate and runs the other from variableStart. It first tries
        /// to reuse the surface's own projection if that comes out as a Line2D. If that is
        /// rejected, it builds iso lines directly and keeps the best one. selectedVariableEnd
        /// reports the end value of the moving coordinate on the returned line, and reason explains
        /// a null result.
        /// </summary>
        private static ICurve2D MakeAnalyticIsoPCurveForIxviTo(
            ISurface surface,
            ICurve exactCurve,
            bool constantU,
            double constantCoordinate,
            double variableStart,
            double variableEnd,
            double variablePeriod,
            double tolerance,
            out double selectedVariableEnd,
            out string reason)
        {
            // Both out values are set before any early return, so callers can read them on every
            // path.
            selectedVariableEnd = variableEnd;
            reason = null;
            // Tracing only changes console output, never the result.
            bool trace = string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_CHAIN"), "1", StringComparison.OrdinalIgnoreCase);
            if (surface == null || exactCurve == null)
            {
                reason = "missing analytic surface or exact curve";
                return null;
            }
            try
            {
                // This general projection is only used below when it happens to be a Line2D; any
                // other curve type goes straight to the constructed-line fallback.
                ICurve2D projected = surface.GetProjectedCurve(exactCurve, 0.0);
                if (projected is Line2D)
                {
                    GeoPoint2D originalStart = projected.StartPoint;
                    GeoPoint2D originalEnd = projected.EndPoint;
                    // The projection may run opposite to exactCurve, so both orientations are
                    // scored and the one with the lower residual is kept.
                    ICurve2D reversed = projected.Clone();
                    if (reversed != null)
                        reversed.Reverse();
                    double directResidual = IxviToCurvePCurveResidual(exactCurve, projected, surface);
                    double reverseResidual = IxviToCurvePCurveResidual(exactCurve, reversed, surface);
                    double residual = directResidual;
                    if (reverseResidual < residual)
                    {
                        projected = reversed;
                        residual = reverseResidual;
                    }
                    // For a constant-u line the fixed coordinate is x and the moving one is y; for
                    // constant-v it is the reverse.
                    double constantValue = constantU ? projected.StartPoint.x : projected.StartPoint.y;
                    double constantEnd = constantU ? projected.EndPoint.x : projected.EndPoint.y;
                    double variableValue = constantU ? projected.StartPoint.y : projected.StartPoint.x;
                    // This is the period of the fixed coordinate's direction, or 0 when that
                    // direction is not periodic, which disables the shift below.
                    double period = constantU
                        ? (surface.IsUPeriodic ? surface.UPeriod : 0.0)
                        : (surface.IsVPeriodic ? surface.VPeriod : 0.0);
                    // Moves the line by whole periods onto the copy nearest the expected rail.
                    // Example: with period 10, constantCoordinate 9 and constantValue -1, the
                    // quotient is (9 - (-1)) / 10 = 1, so the shift is 10 and the line lands on 9.
                    double shiftConstant = period > Precision.eps ? Math.Round((constantCoordinate - constantValue) / period) * period : 0.0;
                    // Same whole-period alignment for the moving coordinate, so the line starts at
                    // variableStart rather than at a copy one or more periods away.
                    double shiftVariable = variablePeriod > Precision.eps ? Math.Round((variableStart - variableValue) / variablePeriod) * variablePeriod : 0.0;
                    if (shiftConstant != 0.0 || shiftVariable != 0.0)
                    {
                        // The translation arguments are swapped when v is the fixed coordinate, so
                        // each shift is applied to the matching axis.
                        projected = projected.GetModified(constantU ? ModOp2D.Translate(shiftConstant, shiftVariable) : ModOp2D.Translate(shiftVariable, shiftConstant));
                        constantValue += shiftConstant;
                        constantEnd += shiftConstant;
                        variableValue += shiftVariable;
                    }
                    // The fixed 1e-8 is independent of the tolerance argument. isoValidation
                    // requires the fixed coordinate to be equal at both ends, and sameRail
                    // requires the line to start exactly at the expected corner.
                    double isoTolerance = 1e-8;
                    bool isoValidation = Math.Abs(constantEnd - constantValue) <= isoTolerance;
                    bool sameRail = Math.Abs(constantValue - constantCoordinate) <= isoTolerance
                        && Math.Abs(variableValue - variableStart) <= isoTolerance;
                    // The residual is recomputed because the translation above moved the curve
                    // after the orientation choice.
                    residual = IxviToCurvePCurveResidual(exactCurve, projected, surface);
                    if (trace)
                    {
                        Console.Error.WriteLine("[RoundEdges analytic-pcurve] surface=" + surface.GetType().Name
                            + " curve=" + exactCurve.GetType().Name
                            + " constantU=" + constantU
                            + " expectedConstant=" + constantCoordinate.ToString("G17")
                            + " expectedVariable=" + variableStart.ToString("G17") + "->" + variableEnd.ToString("G17")
                            + " projected=" + originalStart.ToString() + "->" + originalEnd.ToString()
                            + " shifted=" + projected.StartPoint.ToString() + "->" + projected.EndPoint.ToString()
                            + " directResidual=" + directResidual.ToString("G17")
                            + " reverseResidual=" + reverseResidual.ToString("G17")
                            + " finalResidual=" + residual.ToString("G17")
                            + " iso=" + isoValidation
                            + " branch=" + sameRail);
                    }
                    // Accepted only when all three checks pass. The reported end then comes from
                    // the shifted projection itself, so it can differ from the requested
                    // variableEnd.
                    if (isoValidation && sameRail && double.IsFinite(residual) && residual <= tolerance)
                    {
                        selectedVariableEnd = constantU ? projected.EndPoint.y : projected.EndPoint.x;
                        return projected;
                    }
                }
                // Fallback: builds straight iso lines from the expected start corner to
                // variableEnd shifted by whole periods, and keeps the candidate with the lowest
                // residual.
                ICurve2D best = null;
                double bestResidual = double.MaxValue;
                // When periodic, cycles -2 to 2 give five candidates; otherwise only cycle 0 is
                // tried. Example: variableEnd 1 with period 10 gives candidate ends -19, -9, 1, 11
                // and 21.
                int minimumCycle = variablePeriod > Precision.eps ? -2 : 0;
                int maximumCycle = variablePeriod > Precision.eps ? 2 : 0;
                for (int cycle = minimumCycle; cycle <= maximumCycle; cycle++)
                {
                    double shiftedEnd = variableEnd + cycle * variablePeriod;
                    GeoPoint2D start = constantU
                        ? new GeoPoint2D(constantCoordinate, variableStart)
                        : new GeoPoint2D(variableStart, constantCoordinate);
                    GeoPoint2D end = constantU
                        ? new GeoPoint2D(constantCoordinate, shiftedEnd)
                        : new GeoPoint2D(shiftedEnd, constantCoordinate);
                    ICurve2D candidate = new Line2D(start, end);
                    double residual = IxviToCurvePCurveResidual(exactCurve, candidate, surface);
                    // The strict comparison keeps the earlier, more negative cycle on ties. A NaN
                    // residual never wins, so if every candidate scores NaN, best stays null.
                    if (residual < bestResidual)
                    {
                        bestResidual = residual;
                        selectedVariableEnd = shiftedEnd;
                        best = candidate;
                    }
                }
                // On rejection selectedVariableEnd is left at the best rejected candidate's end,
                // or at variableEnd if no candidate was chosen; the trace line reports that value.
                if (best == null || !double.IsFinite(bestResidual) || bestResidual > tolerance)
                {
                    if (trace)
                    {
                        Console.Error.WriteLine("[RoundEdges analytic-pcurve] fallback surface=" + surface.GetType().Name
                            + " curve=" + exactCurve.GetType().Name
                            + " constantU=" + constantU
                            + " expectedConstant=" + constantCoordinate.ToString("G17")
                            + " expectedVariable=" + variableStart.ToString("G17") + "->" + variableEnd.ToString("G17")
                            + " bestEnd=" + selectedVariableEnd.ToString("G17")
                            + " residual=" + bestResidual.ToString("G17"));
                    }
                    reason = "analytic iso pcurve residual=" + bestResidual.ToString("G17");
                    return null;
                }
                return best;
            }
            catch (Exception ex)
            {
                // Any exception from projection, cloning or residual evaluation becomes a null
                // result whose reason carries the exception type and message.
                reason = "analytic iso pcurve failed " + ex.GetType().Name + ": " + ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Returns the trimmed stripe or null with a reason. The corner layout is taken from the
        /// code below: the start section joins the common rail's start to the other rail's start,
        /// the end section joins their ends, and both rails run from start to end. The loop is then
        /// common rail, end section, other rail reversed, start section reversed. Only
        /// CylindricalSurface and ToroidalSurface are handled, and a toroidal stripe with an
        /// InterpolatedDualSurfaceCurve section uses a separate, projection-based path.
        /// </summary>
        private static SimpleShape MakeAnalyticFilletStripeShapeForIxviTo(
            ISurface stripeSurface,
            ICurve commonRail,
            ICurve endSection,
            ICurve otherRail,
            ICurve startSection,
            double tolerance,
            out string reason)
        {
            reason = null;
            if (stripeSurface == null || commonRail == null || endSection == null || otherRail == null || startSection == null)
            {
                reason = "missing analytic stripe boundary";
                return null;
            }
            // Projects a curve and then translates it by the offset that puts its start near
            // reference. Feeding the previous curve's corner in as reference keeps all four
            // pcurves in one continuous patch of the periodic parameter plane.
            ICurve2D ProjectAligned(ICurve curve, GeoPoint2D reference)
            {
                ICurve2D projected;
                // For interpolated curves, 33 samples (indices 0 to 32) are unwrapped one after
                // another to measure the region the curve covers. That region is passed as the
                // bounds of a ProjectedCurve built on clones of the curve and surface.
                if (curve is InterpolatedDualSurfaceCurve)
                {
                    BoundingRect projectedBounds = BoundingRect.EmptyBoundingRect;
                    GeoPoint2D previous = reference;
                    const int samples = 32;
                    for (int index = 0; index <= samples; index++)
                    {
                        // Each sample is adjusted near the previous one, so a path crossing a
                        // periodic seam continues past it instead of jumping back by a period.
                        GeoPoint2D position = IxviToAdjustPeriodicNear(stripeSurface, previous,
                            stripeSurface.PositionOf(curve.PointAt(index / (double)samples)));
                        projectedBounds.MinMax(position);
                        previous = position;
                    }
                    ICurve2D interpolatedProjection = new ProjectedCurve(curve.Clone(), stripeSurface.Clone(),
                        true, projectedBounds, 0.0);
                    projected = interpolatedProjection;
                }
                else
                {
                    projected = stripeSurface.GetProjectedCurve(curve, 0.0);
                }
                if (projected == null)
                    return null;
                // Only the start is aligned; the whole curve is moved by the same offset. Offsets
                // of 1e-12 or less are skipped.
                GeoPoint2D originalStart = projected.StartPoint;
                GeoPoint2D aligned = IxviToAdjustPeriodicNear(stripeSurface, reference, originalStart);
                double shiftU = aligned.x - originalStart.x;
                double shiftV = aligned.y - originalStart.y;
                if (Math.Abs(shiftU) > 1e-12 || Math.Abs(shiftV) > 1e-12)
                    projected.Move(shiftU, shiftV);
                return projected;
            }
            try
            {
                // Corner parameters on the stripe. otherStart is unwrapped near commonStart so the
                // stripe's width is not measured across a seam.
                GeoPoint2D commonStart = stripeSurface.PositionOf(commonRail.StartPoint);
                GeoPoint2D commonEnd = stripeSurface.PositionOf(commonRail.EndPoint);
                GeoPoint2D otherStart = stripeSurface.PositionOf(otherRail.StartPoint);
                otherStart = IxviToAdjustPeriodicNear(stripeSurface, commonStart, otherStart);
                ICurve2D commonProjection;
                ICurve2D startProjection;
                ICurve2D endProjection;
                ICurve2D otherProjection;
                // Chaining order matters here: the common rail fixes the two common corners, each
                // section is aligned to one of them, and the other rail is aligned to the start
                // section's far end.
                if (stripeSurface is ToroidalSurface
                    && (startSection is InterpolatedDualSurfaceCurve || endSection is InterpolatedDualSurfaceCurve))
                {
                    commonProjection = ProjectAligned(commonRail, commonStart);
                    if (commonProjection == null)
                    {
                        reason = "torus projected common rail";
                        return null;
                    }
                    startProjection = ProjectAligned(startSection, commonProjection.StartPoint);
                    endProjection = ProjectAligned(endSection, commonProjection.EndPoint);
                    if (startProjection == null || endProjection == null)
                    {
                        reason = "torus projected termination";
                        return null;
                    }
                    otherProjection = ProjectAligned(otherRail, startProjection.EndPoint);
                    if (otherProjection == null)
                    {
                        reason = "torus projected other rail";
                        return null;
                    }
                }
                else
                {
                    // On a cylinder the common rail is taken as a constant-u line at
                    // commonStart.x, running in v from commonStart.y to commonEnd.y.
                    if (stripeSurface is CylindricalSurface)
                    {
                        // The flag is true when either section is an Ellipse that is not a circle;
                        // that selects the oblique branch, where sections are projected instead of
                        // being built as iso lines.
                        bool circularTermination = startSection is Ellipse { IsCircle: false }
                            || endSection is Ellipse { IsCircle: false };
                        double commonU = commonStart.x;
                        double commonV = commonStart.y;
                        commonProjection = MakeAnalyticIsoPCurveForIxviTo(
                            stripeSurface,
                            commonRail,
                            true,
                            commonU,
                            commonV,
                            commonEnd.y,
                            stripeSurface.IsVPeriodic ? stripeSurface.VPeriod : 0.0,
                            tolerance,
                            out double commonEndValue0,
                            out string commonReason0);
                        if (commonProjection == null)
                        {
                            reason = "cylinder common rail: " + commonReason0;
                            return null;
                        }
                        // Start section as a constant-v line at commonV, running in u from commonU
                        // toward otherStart.x. The end section and other rail are then built
                        // directly from the two returned end values.
                        if (!circularTermination)
                        {
                            startProjection = MakeAnalyticIsoPCurveForIxviTo(
                                stripeSurface,
                                startSection,
                                false,
                                commonV,
                                commonU,
                                otherStart.x,
                                stripeSurface.IsUPeriodic ? stripeSurface.UPeriod : 0.0,
                                tolerance,
                                out double startEndValue0,
                                out string startReason0);
                            if (startProjection == null)
                            {
                                reason = "cylinder start section: " + startReason0;
                                return null;
                            }
                            // Example: commonU 0, commonV 0, commonEndValue0 5 and startEndValue0
                            // 1.2 give an end section (0,5)->(1.2,5) and an other rail
                            // (1.2,0)->(1.2,5), which meet the other two sides at the corners.
                            // These lines are only validated by the residual check after the
                            // branches.
                            endProjection = new Line2D(new GeoPoint2D(commonU, commonEndValue0), new GeoPoint2D(startEndValue0, commonEndValue0));
                            otherProjection = new Line2D(new GeoPoint2D(startEndValue0, commonV), new GeoPoint2D(startEndValue0, commonEndValue0));
                        }
                        else
                        {
                            // In the oblique branch the other rail is its own constant-u line at
                            // otherStart.x, with its end unwrapped near its start.
                            GeoPoint2D otherEnd = stripeSurface.PositionOf(otherRail.EndPoint);
                            otherEnd = IxviToAdjustPeriodicNear(stripeSurface, otherStart, otherEnd);
                            double otherConstant = otherStart.x;
                            otherProjection = MakeAnalyticIsoPCurveForIxviTo(
                                stripeSurface,
                                otherRail,
                                true,
                                otherConstant,
                                otherStart.y,
                                otherEnd.y,
                                stripeSurface.IsVPeriodic ? stripeSurface.VPeriod : 0.0,
                                tolerance,
                                out double otherEndValue,
                                out string otherReason);
                            if (otherProjection == null)
                            {
                                reason = "cylinder oblique other rail: " + otherReason;
                                return null;
                            }
                            // Captured by the local function so the caller can report which
                            // section failed and why.
                            string obliqueProjectionReason = null;
                            // Projects a section and puts it into the parameter box spanned by its
                            // two expected corners. It orients the projection by comparing the |
                            // values between its evaluated ends and the expected 3D corners, then
                            // pins the ends to the corner parameters. A residual above tolerance
                            // rejects the result.
                            ICurve2D ProjectObliqueSection(ICurve section, GeoPoint expectedCommon, GeoPoint expectedOther, string label)
                            {
                                ICurve2D projection = stripeSurface.GetProjectedCurve(section, 0.0);
                                if (projection == null)
                                    return null;
                                GeoPoint2D actualCommon = stripeSurface.PositionOf(expectedCommon);
                                GeoPoint2D actualOther = stripeSurface.PositionOf(expectedOther);
                                actualOther = IxviToAdjustPeriodicNear(stripeSurface, actualCommon, actualOther);
                                try
                                {
                                    SurfaceHelper.AdjustPeriodic(stripeSurface, new BoundingRect(
                                        Math.Min(actualCommon.x, actualOther.x),
                                        Math.Min(actualCommon.y, actualOther.y),
                                        Math.Max(actualCommon.x, actualOther.x),
                                        Math.Max(actualCommon.y, actualOther.y)), projection);
                                }
                                catch
                                {
                                    // The endpoint matching below is the final validation.
                                }
                                // direct is the summed gap for start-to-common and end-to-other;
                                // reverse swaps the two pairs. The lower total decides the
                                // orientation.
                                double direct = (stripeSurface.PointAt(projection.StartPoint) | expectedCommon)
                                    + (stripeSurface.PointAt(projection.EndPoint) | expectedOther);
                                double reverse = (stripeSurface.PointAt(projection.StartPoint) | expectedOther)
                                    + (stripeSurface.PointAt(projection.EndPoint) | expectedCommon);
                                if (reverse < direct)
                                    projection.Reverse();
                                // Pinning the ends makes the border close exactly; the residual
                                // that follows checks that the pinned curve still follows the
                                // section within tolerance.
                                IxviToForceCurveEndPoints(projection, actualCommon, actualOther);
                                double residual = IxviToCurvePCurveResidual(section, projection, stripeSurface);
                                if (!double.IsFinite(residual) || residual > tolerance)
                                {
                                    obliqueProjectionReason = "cylinder " + label
                                        + " oblique section residual=" + residual.ToString("G17");
                                    return null;
                                }
                                return projection;
                            }
                            // Both sections are always projected. If both fail, the end section's
                            // message is the one kept in obliqueProjectionReason.
                            startProjection = ProjectObliqueSection(startSection, commonRail.StartPoint, otherRail.StartPoint, "start");
                            endProjection = ProjectObliqueSection(endSection, commonRail.EndPoint, otherRail.EndPoint, "end");
                            if (startProjection == null || endProjection == null)
                            {
                                reason = obliqueProjectionReason ?? "cylinder oblique section projection failed";
                                return null;
                            }
                        }
                    }
                    else if (stripeSurface is ToroidalSurface)
                    {
                        double commonConstant = commonStart.x;
                        double commonVariable = commonStart.y;
                        commonProjection = MakeAnalyticIsoPCurveForIxviTo(
                            stripeSurface,
                            commonRail,
                            false,
                            commonVariable,
                            commonConstant,
                            commonEnd.x,
                            stripeSurface.IsUPeriodic ? stripeSurface.UPeriod : 0.0,
                            tolerance,
                            out double commonEndValue,
                            out string commonReason);
                        if (commonProjection == null)
                        {
                            reason = "torus common rail: " + commonReason;
                            return null;
                        }
                        startProjection = MakeAnalyticIsoPCurveForIxviTo(
                            stripeSurface,
                            startSection,
                            true,
                            commonConstant,
                            commonVariable,
                            otherStart.y,
                            stripeSurface.IsVPeriodic ? stripeSurface.VPeriod : 0.0,
                            tolerance,
                            out double startEndValue,
                            out string startReason);
                        if (startProjection == null)
                        {
                            reason = "torus start section: " + startReason;
                            return null;
                        }
                        // Example: u 0, v 0, commonEndValue 2 and startEndValue 0.5 give an end
                        // section (2,0)->(2,0.5) and an other rail (0,0.5)->(2,0.5).
                        endProjection = new Line2D(new GeoPoint2D(commonEndValue, commonVariable), new GeoPoint2D(commonEndValue, startEndValue));
                        otherProjection = new Line2D(new GeoPoint2D(commonConstant, startEndValue), new GeoPoint2D(commonEndValue, startEndValue));
                    }
                    else
                    {
                        reason = "unsupported analytic stripe surface " + stripeSurface.GetType().Name;
                        return null;
                    }
                }
                // All four pcurves are checked again here, including the directly built lines that
                // no earlier check covered. The worst residual decides, and a non-finite value
                // also rejects.
                double commonResidual = IxviToCurvePCurveResidual(commonRail, commonProjection, stripeSurface);
                double endResidual = IxviToCurvePCurveResidual(endSection, endProjection, stripeSurface);
                double otherResidual = IxviToCurvePCurveResidual(otherRail, otherProjection, stripeSurface);
                double startResidual = IxviToCurvePCurveResidual(startSection, startProjection, stripeSurface);
                double maximumResidual = Math.Max(Math.Max(commonResidual, endResidual), Math.Max(otherResidual, startResidual));
                if (!double.IsFinite(maximumResidual) || maximumResidual > tolerance)
                {
                    reason = "analytic stripe boundary residual common=" + commonResidual.ToString("G17")
                        + " end=" + endResidual.ToString("G17")
                        + " other=" + otherResidual.ToString("G17")
                        + " start=" + startResidual.ToString("G17");
                    return null;
                }
                // The clones are reversed so the loop runs common rail, end section, other rail
                // backward, start section backward; the originals stay untouched.
                ICurve2D otherReversed = otherProjection.Clone();
                ICurve2D startReversed = startProjection.Clone();
                otherReversed.Reverse();
                startReversed.Reverse();
                // A null Border is treated as a loop whose ends do not join; the trace then prints
                // each curve's parameter endpoints to show where the gap is.
                Border border = Border.FromOrientedList(new[] {
                    commonProjection, endProjection, otherReversed, startReversed });
                if (border == null)
                {
                    if (Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_CHAIN") == "1")
                    {
                        ICurve2D[] traceCurves = { commonProjection, endProjection, otherReversed, startReversed };
                        for (int traceIndex = 0; traceIndex < traceCurves.Length; traceIndex++)
                        {
                            ICurve2D traceCurve = traceCurves[traceIndex];
                            Console.Error.WriteLine("[RoundEdges analytic-border] curve=" + traceIndex
                                + " type=" + traceCurve.GetType().Name
                                + " uv=" + traceCurve.StartPoint.ToString() + "->" + traceCurve.EndPoint.ToString());
                        }
                    }
                    reason = "analytic stripe border is not closed";
                    return null;
                }
                // The returned shape's outline is exactly the four validated pcurves.
                return new SimpleShape(border);
            }
            catch (Exception ex)
            {
                // Exceptions from projection, periodic adjustment or border building become a null
                // result, with the exception type and message in the reason.
                reason = "analytic stripe trim failed " + ex.GetType().Name + ": " + ex.Message;
                return null;
            }
        }
	}
}
