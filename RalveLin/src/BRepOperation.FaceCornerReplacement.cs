/*
 * Rebuilds and checks the geometry for cutting a face corner: curves in a face's parameter space,
 * and the 3D curves that match them. The main routine finds the two stored boundaries that meet at
 * the old corner in one loop of the face area and shortens them to the new corner points. It then
 * inserts the transition curve's parameter-space image between them and rebuilds the outline and
 * holes. The other helpers trim or orient 3D and dual-surface curves between two points, shift
 * periodic parameters next to a reference, and search a torus for an isoparameter line that lies
 * on a support face. They share no state, and they report failure with null, or with false plus a
 * reason string, instead of throwing.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;

namespace RalveLin
{
    #region BRepOperation
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Replaces the corner at oldCorner in sourceArea. The two adjacent boundaries that meet
        /// there are cut back to commonNewPoint and otherNewPoint, and the pcurve of
        /// exactNewBoundary joins their new ends. Every failure returns false with a reason and
        /// leaves rebuiltArea null. Only a fully rebuilt, non-empty area is returned.
        /// </summary>
        private static bool IxviToTryReplaceFaceCornerAreaForOperation(Face face, RalveLin.Shapes.SimpleShape sourceArea, Edge commonStoredBoundary, Edge otherStoredBoundary, GeoPoint oldCorner, GeoPoint commonNewPoint, GeoPoint otherNewPoint, ICurve exactNewBoundary, double tolerance, bool allowCornerExtension, out RalveLin.Shapes.SimpleShape rebuiltArea, out string reason)
        {
            rebuiltArea = null;
            reason = null;
            // Guards against a null or non-positive tolerance; NaN also fails here because
            // double.IsFinite rejects it.
            if (face?.Surface == null || sourceArea == null || sourceArea.Empty || commonStoredBoundary?.Curve3D == null || otherStoredBoundary?.Curve3D == null || exactNewBoundary == null || !double.IsFinite(tolerance) || tolerance <= 0.0)
            {
                reason = "invalid face area, boundary, transition, or tolerance";
                return false;
            }
            try
            {
                // Index 0 holds the outline and index i + 1 holds hole i; the outline and holes
                // are rebuilt from this layout at the end.
                List<ICurve2D[]> loops = new List<ICurve2D[]>();
                loops.Add(sourceArea.Outline.GetClonedSegments());
                for (int holeIndex = 0; holeIndex < sourceArea.NumHoles; ++holeIndex)
                    loops.Add(sourceArea.Hole(holeIndex).GetClonedSegments());
                if (!IxviToTryFindCurve2DMember(loops, commonStoredBoundary, out int commonLoop, out int commonIndex, out double commonError))
                {
                    reason = "common boundary not found endpoint-error=" + commonError.ToString("G17");
                    return false;
                }
                if (!IxviToTryFindCurve2DMember(loops, otherStoredBoundary, out int otherLoop, out int otherIndex, out double otherError))
                {
                    reason = "other boundary not found endpoint-error=" + otherError.ToString("G17");
                    return false;
                }
                // Both boundaries must be different segments of the same loop, or there is no
                // single corner between them to replace.
                if (commonLoop != otherLoop || commonIndex == otherIndex)
                {
                    reason = "corner boundaries are not distinct members of one loop";
                    return false;
                }
                ICurve2D[] loop = loops[commonLoop];
                int loopCount = loop.Length;
                // Adjacency wraps around the loop. With four segments, commonIndex 3 and
                // otherIndex 0 give (3 + 1) % 4 = 0, so the other boundary follows the common one.
                bool otherFollows = (commonIndex + 1) % loopCount == otherIndex;
                bool otherPrecedes = (otherIndex + 1) % loopCount == commonIndex;
                if (!otherFollows && !otherPrecedes)
                {
                    reason = "corner boundaries are not adjacent in the face loop";
                    return false;
                }
                ICurve2D commonCurve = loop[commonIndex];
                ICurve2D otherCurve = loop[otherIndex];
                // The | operator between two GeoPoints yields their distance. Each test says
                // whether that end of a pcurve maps within tolerance of the old corner.
                bool commonAtEnd = (face.Surface.PointAt(commonCurve.EndPoint) | oldCorner) <= tolerance;
                bool commonAtStart = (face.Surface.PointAt(commonCurve.StartPoint) | oldCorner) <= tolerance;
                bool otherAtEnd = (face.Surface.PointAt(otherCurve.EndPoint) | oldCorner) <= tolerance;
                bool otherAtStart = (face.Surface.PointAt(otherCurve.StartPoint) | oldCorner) <= tolerance;
                // && binds tighter than ||. When the other boundary follows, the common one must
                // end at the corner and the other must start there. When it precedes, the roles
                // swap.
                if (otherFollows && (!commonAtEnd || !otherAtStart) || otherPrecedes && (!otherAtEnd || !commonAtStart))
                {
                    reason = "adjacent boundaries do not meet at the requested corner";
                    return false;
                }
                // The area's extent is the reference range that pulls the new uv points into the
                // same period as the face on periodic surfaces.
                BoundingRect faceDomain = sourceArea.GetExtent();
                GeoPoint2D commonNewUv = face.Surface.PositionOf(commonNewPoint);
                GeoPoint2D otherNewUv = face.Surface.PositionOf(otherNewPoint);
                SurfaceHelper.AdjustPeriodic(face.Surface, faceDomain, ref commonNewUv);
                SurfaceHelper.AdjustPeriodic(face.Surface, faceDomain, ref otherNewUv);
                // Round-trip check: a point that is projected to uv and evaluated back must land
                // within tolerance, or it is not on this surface.
                if ((face.Surface.PointAt(commonNewUv) | commonNewPoint) > tolerance || (face.Surface.PointAt(otherNewUv) | otherNewPoint) > tolerance)
                {
                    reason = "new corner points do not lie on the face support";
                    return false;
                }
                // The new corner uv must project onto a parameter of each stored boundary that
                // lies inside the curve, or within the allowed precision of it.
                double commonParameter = commonCurve.PositionOf(commonNewUv);
                double otherParameter = otherCurve.PositionOf(otherNewUv);
                if (!double.IsFinite(commonParameter) || !double.IsFinite(otherParameter)
                    || !IxviToParameterInsideCurveOrWithinPrecision(commonCurve, commonParameter, tolerance)
                    || !IxviToParameterInsideCurveOrWithinPrecision(otherCurve, otherParameter, tolerance))
                {
                    reason = "new corner point is outside a stored boundary common=" + commonParameter.ToString("G17") + " other=" + otherParameter.ToString("G17");
                    return false;
                }
                ICurve2D trimmedCommon = commonCurve.Clone();
                ICurve2D trimmedOther = otherCurve.Clone();
                if (trimmedCommon == null || trimmedOther == null)
                {
                    reason = "stored boundary trimming failed";
                    return false;
                }
                // Only the end that touched the old corner is moved. The far end stays attached to
                // the neighbouring segment.
                if (commonAtEnd)
                    trimmedCommon.EndPoint = commonNewUv;
                else
                    trimmedCommon.StartPoint = commonNewUv;
                if (otherAtEnd)
                    trimmedOther.EndPoint = otherNewUv;
                else
                    trimmedOther.StartPoint = otherNewUv;

                // A dual-surface transition already carries a pcurve on this surface, and that
                // pcurve is preferred. Otherwise the 3D curve is projected onto the surface.
                ICurve2D surfaceCurve = null;
                if (exactNewBoundary is IDualSurfaceCurve dualTransition)
                    surfaceCurve = dualTransition.GetCurveOnSurface(face.Surface)?.Clone();
                if (surfaceCurve == null)
                    surfaceCurve = face.Surface.GetProjectedCurve(exactNewBoundary, 0.0);
                if (surfaceCurve == null)
                {
                    reason = "transition projection failed";
                    return false;
                }
                try
                {
                    // The reference is the uv where the transition must begin, the end of
                    // whichever trimmed boundary comes first. This puts the projected curve in
                    // that same period. A failure here is ignored because the endpoint checks
                    // below reject a curve in the wrong period.
                    GeoPoint2D validationReference = otherFollows ? trimmedCommon.EndPoint : trimmedOther.EndPoint;
                    SurfaceHelper.AdjustPeriodicStartPoint(face.Surface, validationReference, surfaceCurve);
                }
                catch
                {
                    // Projection remains tolerance validated below.
                }
                // The transition must run from the first boundary's new end to the second
                // boundary's new start. Both orientations are scored by the sum of their endpoint
                // distances. For example, 0.8 directed against 0.001 reversed flips it, and a tie
                // keeps the current direction.
                GeoPoint generatedCommon = face.Surface.PointAt(surfaceCurve.StartPoint);
                GeoPoint generatedOther = face.Surface.PointAt(surfaceCurve.EndPoint);
                GeoPoint expectedCommon = otherFollows ? commonNewPoint : otherNewPoint;
                GeoPoint expectedOther = otherFollows ? otherNewPoint : commonNewPoint;
                double directedError = (generatedCommon | expectedCommon) + (generatedOther | expectedOther);
                double reversedDirectedError = (generatedCommon | expectedOther) + (generatedOther | expectedCommon);
                if (reversedDirectedError < directedError)
                {
                    // The pcurve and the 3D curve are reversed together so the residual check
                    // below compares curves running the same way.
                    surfaceCurve.Reverse();
                    exactNewBoundary = exactNewBoundary.Clone();
                    exactNewBoundary.Reverse();
                }
                else
                    exactNewBoundary = exactNewBoundary.Clone();
                if (exactNewBoundary == null)
                {
                    reason = "transition clone failed";
                    return false;
                }
                // Three conditions must all hold within tolerance: the 3D curve must match its
                // pcurve on the surface, and each pcurve end must reach its expected corner point.
                double transitionError = IxviToCurvePCurveResidual(exactNewBoundary, surfaceCurve, face.Surface);
                double transitionCommonError = face.Surface.PointAt(surfaceCurve.StartPoint) | (otherFollows ? commonNewPoint : otherNewPoint);
                double transitionOtherError = face.Surface.PointAt(surfaceCurve.EndPoint) | (otherFollows ? otherNewPoint : commonNewPoint);
                if (!double.IsFinite(transitionError) || transitionError > tolerance || transitionCommonError > tolerance || transitionOtherError > tolerance)
                {
                    reason = "transition pcurve mismatch residual=" + transitionError.ToString("G17") + " start=" + transitionCommonError.ToString("G17") + " end=" + transitionOtherError.ToString("G17");
                    return false;
                }
                // The trimmed boundaries take the transition's exact uv endpoints, so the rebuilt
                // loop closes without parameter-space gaps.
                if (otherFollows)
                {
                    trimmedCommon.EndPoint = surfaceCurve.StartPoint;
                    trimmedOther.StartPoint = surfaceCurve.EndPoint;
                }
                else
                {
                    trimmedOther.EndPoint = surfaceCurve.StartPoint;
                    trimmedCommon.StartPoint = surfaceCurve.EndPoint;
                }

                // Exactly one segment is inserted, placed right after whichever boundary comes
                // first in loop order. With loop [a,b,c,d], common 0 and other 3, the other
                // boundary precedes, so the result is [a',b,c,d',t]. Here t runs from the end of
                // d' to the start of a'.
                List<ICurve2D> rebuiltLoop = new List<ICurve2D>(loopCount + 1);
                for (int index = 0; index < loopCount; ++index)
                {
                    if (index == commonIndex)
                    {
                        rebuiltLoop.Add(trimmedCommon);
                        if (otherFollows)
                            rebuiltLoop.Add(surfaceCurve);
                        continue;
                    }
                    if (index == otherIndex)
                    {
                        rebuiltLoop.Add(trimmedOther);
                        if (otherPrecedes)
                            rebuiltLoop.Add(surfaceCurve);
                        continue;
                    }
                    rebuiltLoop.Add(loop[index]);
                }
                loops[commonLoop] = rebuiltLoop.ToArray();

                // Every loop is rebuilt even though only one changed. The outline comes from entry
                // 0 and the holes from the entries after it, keeping the source hole count.
                Border outline = RalveLin.Shapes.Border.FromOrientedList(loops[0], true);
                if (outline == null)
                {
                    reason = "rebuilt outline construction failed";
                    return false;
                }
                RalveLin.Shapes.Border[] holes = new RalveLin.Shapes.Border[sourceArea.NumHoles];
                for (int index = 0; index < holes.Length; ++index)
                {
                    holes[index] = RalveLin.Shapes.Border.FromOrientedList(loops[index + 1], true);
                    if (holes[index] == null)
                    {
                        reason = "rebuilt hole construction failed index=" + index.ToString();
                        return false;
                    }
                }
                rebuiltArea = new RalveLin.Shapes.SimpleShape(outline, holes);
                // A rebuilt shape that came out empty counts as failure, and no partial result is
                // handed back.
                if (rebuiltArea == null || rebuiltArea.Empty)
                {
                    reason = "rebuilt face area is empty";
                    rebuiltArea = null;
                    return false;
                }
                return true;
            }
            catch (Exception exception)
            {
                // Any exception from the geometry calls becomes a false result, and the
                // exception's type and message are kept in the reason.
                reason = "face corner replacement failed " + exception.GetType().Name + ": " + exception.Message;
                rebuiltArea = null;
                return false;
            }
        }

        /// <summary>
        /// Returns a trimmed copy of curve between the points nearest first and second, oriented
        /// from first to second. The result is null for a null curve, non-finite projections, a
        /// span no longer than Precision.eps, or any exception.
        /// </summary>
        private static ICurve IxviToTrimCurveBetween(ICurve curve, GeoPoint first, GeoPoint second, double precision)
        {
            if (curve == null)
                return null;
            try
            {
                ICurve trimmed = curve.Clone();
                if (trimmed == null)
                    return null;
                double firstParameter = trimmed.PositionOf(first);
                double secondParameter = trimmed.PositionOf(second);
                if (double.IsNaN(firstParameter) || double.IsInfinity(firstParameter) || double.IsNaN(secondParameter) || double.IsInfinity(secondParameter))
                    return null;
                // Trim is given the smaller parameter first, and the orientation is restored
                // afterwards by comparing endpoints.
                double startParameter = Math.Min(firstParameter, secondParameter);
                double endParameter = Math.Max(firstParameter, secondParameter);
                if (endParameter - startParameter <= Precision.eps)
                    return null;
                trimmed.Trim(startParameter, endParameter);
                double forwardError = (trimmed.StartPoint | first) + (trimmed.EndPoint | second);
                double reverseError = (trimmed.StartPoint | second) + (trimmed.EndPoint | first);
                // Reversal needs a clear gain of more than precision. With forward 0.3, reverse
                // 0.25 and precision 0.1, the curve stays as it is because 0.35 is not below 0.3.
                if (reverseError + precision < forwardError)
                    trimmed.Reverse();
                return trimmed;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Finds a pcurve of a dual-surface curve on targetSurface. A side whose surface is the
        /// same instance is used directly. A side whose surface only has the same geometry has its
        /// pcurve mapped through the ModOp2D returned by SameGeometry. Each candidate is sampled
        /// against the 3D curve and the closest one is kept. The residual is reported even on
        /// failure, and stays double.MaxValue when no side qualifies.
        /// </summary>
        private static bool IxviToTryGetDualSurfacePCurveOnEquivalentSurface(
            ICurve curve,
            ISurface targetSurface,
            BoundingRect targetDomain,
            double geometryTolerance,
            double residualTolerance,
            out ICurve2D targetPCurve,
            out double residual,
            out string reason)
        {
            targetPCurve = null;
            residual = double.MaxValue;
            reason = null;
            IDualSurfaceCurve dual = curve as IDualSurfaceCurve;
            if (dual == null || targetSurface == null)
            {
                reason = "curve is not a dual-surface curve";
                return false;
            }

            ISurface[] surfaces = new ISurface[] { dual.Surface1, dual.Surface2 };
            ICurve2D[] pcurves = new ICurve2D[] { dual.Curve2D1, dual.Curve2D2 };
            double bestResidual = double.MaxValue;
            ICurve2D bestPCurve = null;
            // Holds the message from the most recent failing side, because later sides overwrite
            // it.
            string firstFailure = null;
            for (int index = 0; index < surfaces.Length; ++index)
            {
                ISurface sourceSurface = surfaces[index];
                ICurve2D sourcePCurve = pcurves[index];
                if (sourceSurface == null || sourcePCurve == null)
                    continue;
                try
                {
                    ICurve2D candidate;
                    // Reference equality skips the transform. SameGeometry compares only the
                    // region covered by the source pcurve's extent against targetDomain.
                    if (object.ReferenceEquals(sourceSurface, targetSurface))
                        candidate = sourcePCurve.Clone();
                    else if (sourceSurface.SameGeometry(sourcePCurve.GetExtent(), targetSurface, targetDomain, geometryTolerance, out ModOp2D sourceToTarget))
                        candidate = sourcePCurve.GetModified(sourceToTarget);
                    else
                    {
                        firstFailure = "side " + (index + 1).ToString() + " does not geometrically match the target surface";
                        continue;
                    }
                    if (candidate == null)
                    {
                        firstFailure = "side " + (index + 1).ToString() + " pcurve transform failed";
                        continue;
                    }
                    double candidateResidual = 0.0;
                    // Takes 65 paired samples at the same normalized parameter on the 3D curve and
                    // the candidate. The maximum distance therefore reflects parameter agreement
                    // as well as shape. A non-finite sample sets the residual to double.MaxValue,
                    // which the strict comparison below can never accept.
                    for (int sample = 0; sample <= 64; ++sample)
                    {
                        double parameter = sample / 64.0;
                        GeoPoint curvePoint = curve.PointAt(parameter);
                        GeoPoint surfacePoint = targetSurface.PointAt(candidate.PointAt(parameter));
                        double sampleResidual = curvePoint | surfacePoint;
                        if (!double.IsFinite(sampleResidual))
                        {
                            candidateResidual = double.MaxValue;
                            break;
                        }
                        candidateResidual = Math.Max(candidateResidual, sampleResidual);
                    }
                    // Strict comparison: on equal residuals the side found first, Surface1, is
                    // kept.
                    if (candidateResidual < bestResidual)
                    {
                        bestResidual = candidateResidual;
                        bestPCurve = candidate;
                    }
                }
                catch (Exception exception)
                {
                    firstFailure = "side " + (index + 1).ToString() + " pcurve validation failed " + exception.GetType().Name + ": " + exception.Message;
                }
            }

            residual = bestResidual;
            if (bestPCurve == null)
            {
                reason = firstFailure ?? "no pcurve side matched the target surface";
                return false;
            }
            if (!double.IsFinite(bestResidual) || bestResidual > residualTolerance)
            {
                reason = "pcurve/3d residual=" + bestResidual.ToString("G17") + " exceeds " + residualTolerance.ToString("G17");
                return false;
            }
            targetPCurve = bestPCurve;
            return true;
        }

        /// <summary>
        /// Trims a dual-surface curve between two points that are given both in 3D and as uv on
        /// authoritativeSurface. The pcurve on that surface supplies the parameters, and one range
        /// trims the 3D curve and both pcurves alike, so it relies on all three sharing one
        /// parameterization. Of the candidates built, the one whose ends land closest to first and
        /// second is returned, oriented first to second. Otherwise the result is null.
        /// </summary>
        private static ICurve IxviToTrimDualSurfaceCurveBetween(
            ICurve curve,
            ISurface authoritativeSurface,
            BoundingRect authoritativeDomain,
            GeoPoint2D firstUv,
            GeoPoint2D secondUv,
            GeoPoint first,
            GeoPoint second,
            double precision)
        {
            // Tracing is on only when this environment variable is exactly "1". It only writes
            // diagnostics to standard error and does not change the result.
            bool trace = string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"), "1", StringComparison.OrdinalIgnoreCase);
            void TraceTrim(string message)
            {
                if (trace)
                    Console.Error.WriteLine("[RoundEdges dual trim] " + message);
            }
            IDualSurfaceCurve dual = curve as IDualSurfaceCurve;
            if (dual == null || authoritativeSurface == null || !firstUv.IsValid || !secondUv.IsValid)
            {
                TraceTrim("reject: invalid input");
                return null;
            }
            // The pcurve residual limit is twice the precision, capped at 0.0001, but never below
            // ten times Precision.eps. For example, precision 0.001 gives min(0.002, 0.0001) =
            // 0.0001.
            double residualTolerance = Math.Max(Precision.eps * 10, Math.Min(Math.Abs(precision) * 2, 0.0001));
            if (!IxviToTryGetDualSurfacePCurveOnEquivalentSurface(
                    curve, authoritativeSurface, authoritativeDomain,
                    Math.Max(Math.Abs(precision), Precision.eps * 10), residualTolerance,
                    out ICurve2D authoritativePCurve, out double pcurveResidual,
                    out string pcurveReason))
            {
                TraceTrim("reject: authoritative pcurve unavailable: " + pcurveReason);
                return null;
            }
            try
            {
                TraceTrim("pcurve=" + authoritativePCurve.GetType().Name + " start=" + authoritativePCurve.StartPoint.ToString() + " end=" + authoritativePCurve.EndPoint.ToString() + " target1=" + firstUv.ToString() + " target2=" + secondUv.ToString() + " residual=" + pcurveResidual.ToString("G17") + " surface-target-errors=" + (authoritativeSurface.PointAt(firstUv) | first).ToString("G17") + "," + (authoritativeSurface.PointAt(secondUv) | second).ToString("G17"));
                GeoPoint2D[] endpoints = new GeoPoint2D[] { authoritativePCurve.StartPoint, authoritativePCurve.EndPoint };
                ICurve bestCurve = null;
                double bestError = double.MaxValue;
                // Each target uv is shifted by whole periods next to the pcurve's start and then
                // next to its end. On a periodic surface this tries both unwrappings, giving up to
                // four first/second combinations.
                for (int firstEndpoint = 0; firstEndpoint < endpoints.Length; ++firstEndpoint)
                {
                    GeoPoint2D firstReference = firstUv;
                    IxviToAlignPeriodicToReference(authoritativeSurface, endpoints[firstEndpoint], ref firstReference);
                    // A point that already sits on an end of the 3D curve, within a tenth of
                    // Precision.eps, takes parameter 0 or 1 directly. This avoids a projection
                    // that could land on the wrong end of a closed curve.
                    double firstParameter = (curve.StartPoint | first) <= Precision.eps * 0.1 ? 0.0
                        : (curve.EndPoint | first) <= Precision.eps * 0.1 ? 1.0
                        : authoritativePCurve.PositionOf(firstReference);
                    TraceTrim("first ref=" + firstEndpoint.ToString() + " uv=" + firstReference.ToString() + " par=" + firstParameter.ToString("G17"));
                    if (!double.IsFinite(firstParameter))
                        continue;
                    for (int secondEndpoint = 0; secondEndpoint < endpoints.Length; ++secondEndpoint)
                    {
                        GeoPoint2D secondReference = secondUv;
                        IxviToAlignPeriodicToReference(authoritativeSurface, endpoints[secondEndpoint], ref secondReference);
                        double secondParameter = (curve.StartPoint | second) <= Precision.eps * 0.1 ? 0.0
                            : (curve.EndPoint | second) <= Precision.eps * 0.1 ? 1.0
                            : authoritativePCurve.PositionOf(secondReference);
                        TraceTrim("second ref=" + secondEndpoint.ToString() + " uv=" + secondReference.ToString() + " par=" + secondParameter.ToString("G17"));
                        // A zero-length range would give a degenerate curve, so such pairs are
                        // skipped.
                        if (!double.IsFinite(secondParameter) || Math.Abs(secondParameter - firstParameter) <= Precision.eps)
                            continue;
                        double startParameter = Math.Min(firstParameter, secondParameter);
                        double endParameter = Math.Max(firstParameter, secondParameter);
                        ICurve candidate = dual.Curve3D?.Clone();
                        ICurve2D candidatePCurve1 = dual.Curve2D1?.Clone();
                        ICurve2D candidatePCurve2 = dual.Curve2D2?.Clone();
                        if (candidate == null || candidatePCurve1 == null || candidatePCurve2 == null)
                            continue;
                        // Trim returns the trimmed pcurve, and the result of each call replaces
                        // the clone.
                        candidatePCurve1 = candidatePCurve1.Trim(startParameter, endParameter);
                        candidatePCurve2 = candidatePCurve2.Trim(startParameter, endParameter);
                        if (candidatePCurve1 == null || candidatePCurve2 == null)
                            continue;
                        // An interpolated dual-surface curve is replaced by a surface curve on
                        // Surface1 built from the trimmed first pcurve. Other 3D curves are
                        // trimmed in place to the same range.
                        if (candidate is InterpolatedDualSurfaceCurve)
                            candidate = new SurfaceCurve(dual.Surface1, candidatePCurve1);
                        else
                            candidate.Trim(startParameter, endParameter);
                        ICurve orientedCandidate = new DualSurfaceCurve(candidate, dual.Surface1, candidatePCurve1, dual.Surface2, candidatePCurve2);
                        double sameError = (orientedCandidate.StartPoint | first) + (orientedCandidate.EndPoint | second);
                        double reverseError = (orientedCandidate.StartPoint | second) + (orientedCandidate.EndPoint | first);
                        double candidateError = Math.Min(sameError, reverseError);
                        TraceTrim("trim=" + firstParameter.ToString("G17") + ".." + secondParameter.ToString("G17") + " same=" + sameError.ToString("G17") + " reverse=" + reverseError.ToString("G17") + " start=" + orientedCandidate.StartPoint.ToString() + " end=" + orientedCandidate.EndPoint.ToString());
                        // A candidate must beat the best so far strictly, so on ties the earlier
                        // combination wins.
                        if (!double.IsFinite(candidateError) || candidateError >= bestError)
                            continue;
                        // Only the accepted candidate is reversed, when its ends match
                        // second-to-first better than first-to-second.
                        if (reverseError < sameError)
                            orientedCandidate.Reverse();
                        bestCurve = orientedCandidate;
                        bestError = candidateError;
                    }
                }
                // Endpoint acceptance is looser than the residual limit: a hundred times
                // precision, but at least ten thousand times Precision.eps. For example, precision
                // 1e-5 allows a combined endpoint error of 1e-3 when that is the larger value.
                double tolerance = Math.Max(precision * 100.0, Precision.eps * 10000.0);
                if (bestCurve == null || bestError > tolerance)
                {
                    TraceTrim("reject: best endpoint error=" + bestError.ToString("G17") + " tolerance=" + tolerance.ToString("G17"));
                    return null;
                }
                TraceTrim("accept: endpoint error=" + bestError.ToString("G17"));
                return bestCurve;
            }
            catch (Exception exception)
            {
                TraceTrim("exception " + exception.GetType().Name + ": " + exception.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns a copy of curve running from first to second, or null when neither orientation
        /// fits. A dual-surface curve is rebuilt as a new DualSurfaceCurve from its cloned 3D curve
        /// and pcurves. The unchanged direction is checked first and wins when both would pass, for
        /// example on a closed curve.
        /// </summary>
        private static ICurve IxviToOrientCurveBetweenEndpoints(ICurve curve, GeoPoint first, GeoPoint second, double precision)
        {
            if (curve == null)
                return null;
            try
            {
                ICurve oriented;
                if (curve is IDualSurfaceCurve dual)
                {
                    ICurve curve3D = dual.Curve3D?.Clone();
                    ICurve2D pcurve1 = dual.Curve2D1?.Clone();
                    ICurve2D pcurve2 = dual.Curve2D2?.Clone();
                    if (curve3D == null || pcurve1 == null || pcurve2 == null)
                        return null;
                    oriented = new DualSurfaceCurve(curve3D, dual.Surface1, pcurve1, dual.Surface2, pcurve2);
                }
                else
                    oriented = curve.Clone();
                if (oriented == null)
                    return null;
                // Tolerance is ten times precision, but at least a thousand times Precision.eps.
                // It applies to the sum of both endpoint distances.
                double tolerance = Math.Max(precision * 10.0, Precision.eps * 1000.0);
                double sameError = (oriented.StartPoint | first) + (oriented.EndPoint | second);
                double reverseError = (oriented.StartPoint | second) + (oriented.EndPoint | first);
                if (sameError <= tolerance)
                    return oriented;
                if (reverseError <= tolerance)
                {
                    oriented.Reverse();
                    return oriented;
                }
                return null;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Moves parameter by whole periods so that it is as close as possible to reference in each
        /// periodic direction; non-periodic directions are left alone. For example, with UPeriod
        /// 2π, reference.x 0.1 and parameter.x 6.2, the difference 6.1 over 2π ≈ 0.97 rounds to 1,
        /// giving 6.2 − 2π ≈ −0.083.
        /// </summary>
        private static void IxviToAlignPeriodicToReference(ISurface surface, GeoPoint2D reference, ref GeoPoint2D parameter)
        {
            if (surface == null || !reference.IsValid || !parameter.IsValid)
                return;
            if (surface.IsUPeriodic && double.IsFinite(surface.UPeriod) && surface.UPeriod > Precision.eps)
                parameter.x -= Math.Round((parameter.x - reference.x) / surface.UPeriod) * surface.UPeriod;
            if (surface.IsVPeriodic && double.IsFinite(surface.VPeriod) && surface.VPeriod > Precision.eps)
                parameter.y -= Math.Round((parameter.y - reference.y) / surface.VPeriod) * surface.VPeriod;
        }

        /// <summary>
        /// Searches the torus for the fixed u value (v when fixedU is false) whose isoparameter
        /// line over [varyingMinimum, varyingMaximum] lies on supportFace's surface. A 129-point
        /// coarse scan is followed by golden-section refinement. The method succeeds only if that
        /// line's largest sample distance is at most max(50·|precision|, 1e-7), and on success the
        /// reason holds the fixed value, the residual and the score.
        /// </summary>
        private static bool IxviToTryFindToroidalSupportIsoparameter(ToroidalSurface torus, Face supportFace,
            bool fixedU, double firstFixed, double approximateFixed,
            double varyingMinimum, double varyingMaximum, double precision, out double exactFixed, out double maximumResidual, out string reason)
        {
            exactFixed = double.NaN;
            maximumResidual = double.MaxValue;
            reason = null;
            if (torus == null || supportFace?.Surface == null
                || !double.IsFinite(firstFixed) || !double.IsFinite(approximateFixed)
                || !double.IsFinite(varyingMinimum) || !double.IsFinite(varyingMaximum) || varyingMaximum <= varyingMinimum)
            {
                reason = "invalid torus/support isoparameter input";
                return false;
            }
            // In the non-periodic case the window pads the span between the two guesses by 35%,
            // with at least 0.1. For example, first 1.0 and approximate 1.4 give padding 0.14 and
            // a window [0.86, 1.54].
            double span = Math.Abs(approximateFixed - firstFixed);
            double padding = Math.Max(span * 0.35, 0.1);
            double low = Math.Min(firstFixed, approximateFixed) - padding;
            double high = Math.Max(firstFixed, approximateFixed) + padding;
            double parameterPeriod = fixedU ? torus.UPeriod : torus.VPeriod;
            if (double.IsFinite(parameterPeriod) && parameterPeriod > Precision.eps)
            {
                // Preserve the continuous branch of the circle selected by this fillet.  Choosing another centered
                // representative with an equal torus residual would fold the support and make the exact face diverge
                // badly from the adjacent base face.
                low = approximateFixed - 0.5 * parameterPeriod;
                // For a periodic direction the window is one full period centred on
                // approximateFixed, so firstFixed does not affect the search range.
                high = approximateFixed + 0.5 * parameterPeriod;
            }
            int coarse = -1;
            double coarseScore = double.MaxValue;
            double coarseResidual = double.MaxValue;
            // The scan covers both window ends. The strict comparison keeps the first sample that
            // reaches the lowest score.
            for (int sample = 0; sample <= 128; ++sample)
            {
                double parameter = low + (high - low) * sample / 128.0;
                double score = EvaluateToroidalSupportCandidate(parameter, out double residual);
                if (score < coarseScore)
                {
                    coarseScore = score;
                    coarse = sample;
                    exactFixed = parameter;
                    coarseResidual = residual;
                }
            }
            // A score of double.MaxValue means every sampled line failed to evaluate.
            if (coarse < 0 || !double.IsFinite(coarseScore) || coarseScore == double.MaxValue)
            {
                reason = "torus/support isoparameter evaluation failed";
                return false;
            }
            // Refinement stays within one coarse step on either side of the best sample, clipped
            // to the window. This assumes the score has a single minimum there.
            double coarseStep = (high - low) / 128.0;
            double localLow = Math.Max(low, exactFixed - coarseStep);
            double localHigh = Math.Min(high, exactFixed + coarseStep);
            // phi is the reciprocal of the golden ratio. The interior points sit at 0.382 and
            // 0.618 of the bracket, and each iteration reuses one of them, so only one new
            // evaluation is needed. After 80 iterations the bracket is about 2e-17 of its starting
            // width.
            double phi = 0.6180339887498949;
            double leftParameter = localHigh - phi * (localHigh - localLow);
            double rightParameter = localLow + phi * (localHigh - localLow);
            double leftScore = EvaluateToroidalSupportCandidate(leftParameter, out double leftResidual);
            double rightScore = EvaluateToroidalSupportCandidate(rightParameter, out double rightResidual);
            for (int iteration = 0; iteration < 80; ++iteration)
            {
                if (leftScore <= rightScore)
                {
                    localHigh = rightParameter;
                    rightParameter = leftParameter;
                    rightScore = leftScore;
                    rightResidual = leftResidual;
                    leftParameter = localHigh - phi * (localHigh - localLow);
                    leftScore = EvaluateToroidalSupportCandidate(leftParameter, out leftResidual);
                }
                else
                {
                    localLow = leftParameter;
                    leftParameter = rightParameter;
                    leftScore = rightScore;
                    leftResidual = rightResidual;
                    rightParameter = localLow + phi * (localHigh - localLow);
                    rightScore = EvaluateToroidalSupportCandidate(rightParameter, out rightResidual);
                }
            }
            if (leftScore <= rightScore)
            {
                exactFixed = leftParameter;
                coarseScore = leftScore;
                coarseResidual = leftResidual;
            }
            else
            {
                exactFixed = rightParameter;
                coarseScore = rightScore;
                coarseResidual = rightResidual;
            }
            // The pass/fail test uses the largest sample distance of the chosen line, not its
            // combined score.
            maximumResidual = coarseResidual;
            double residualTolerance = Math.Max(Math.Abs(precision) * 50.0, 1e-7);
            if (!double.IsFinite(maximumResidual) || maximumResidual > residualTolerance)
            {
                reason = "torus/support isoparameter residual=" + maximumResidual.ToString("G17") + " exceeds " + residualTolerance.ToString("G17");
                return false;
            }
            reason = "fixed=" + exactFixed.ToString("G17") + " residual=" + maximumResidual.ToString("G17") + " score=" + coarseScore.ToString("G17");
            return true;


            // Scores one fixed parameter by sampling 65 points along the varying range. Each torus
            // point is projected onto the support surface and evaluated back, and the distance is
            // measured. Non-finite distances are skipped. The score is mean + standard deviation +
            // a quarter of the maximum; for example, mean 0.002, deviation 0.001 and maximum 0.004
            // score 0.004. It returns double.MaxValue when no sample is usable.
            double EvaluateToroidalSupportCandidate(double fixedParameter, out double candidateResidual)
            {
                candidateResidual = double.MaxValue;
                int goodSamples = 0;
                double maximum = double.MaxValue;
                double mean = 0.0;
                double meanSquared = 0.0;
                double fixedScore = double.MaxValue;
                for (int index = 0; index <= 64; ++index)
                {
                    double varying = varyingMinimum + (varyingMaximum - varyingMinimum) * index / 64.0;
                    GeoPoint2D torusUv = fixedU ? new GeoPoint2D(fixedParameter, varying) : new GeoPoint2D(varying, fixedParameter);
                    GeoPoint torusPoint = torus.PointAt(torusUv);
                    GeoPoint supportPoint = supportFace.Surface.PointAt(supportFace.Surface.PositionOf(torusPoint));
                    double residual = torusPoint | supportPoint;
                    if (!double.IsFinite(residual))
                        continue;
                    ++goodSamples;
                    // double.MaxValue marks that no sample has been seen, so the first finite
                    // residual becomes the starting maximum.
                    maximum = maximum == double.MaxValue ? residual : Math.Max(maximum, residual);
                    mean += residual;
                    meanSquared += residual * residual;
                }
                if (goodSamples == 0 || maximum == double.MaxValue)
                    return double.MaxValue;
                mean /= goodSamples;
                // Clamped at zero because rounding can make the subtracted form slightly negative,
                // and Math.Sqrt of a negative value gives NaN.
                double variance = Math.Max(0.0, meanSquared / goodSamples - mean * mean);
                fixedScore = mean + Math.Sqrt(variance) + 0.25 * maximum;
                candidateResidual = maximum;
                return fixedScore;
            }
        }
    }
    #endregion
}
