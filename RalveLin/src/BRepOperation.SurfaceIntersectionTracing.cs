/*
 * Traces and repairs the intersection curve of two parametric surfaces, kept as three parallel
 * lists: 3D points, uv parameters on the first surface and uv parameters on the second.
 * IxviToTryTraceSurfaceIntersectionBranch marches from one known intersection point to another
 * with a predictor-corrector loop. IxviToTryBuildTangentSurfaceIntersectionBridge fills a gap by
 * walking a straight uv line on one surface, and IxviToTryStitchPartialSurfaceIntersectionTraces
 * joins a forward trace and a backward trace through such a bridge.
 * IxviToTryRefineTracedSurfaceIntersection re-snaps an existing trace in place. Each of these can
 * reach IxviToCorrectSurfaceIntersectionOnNormalPlane, a damped Newton solve that pulls a guess
 * onto both surfaces inside a given plane, and two small checks test edge straightness and curve
 * length against chord.
 */
using RalveLin.GeoObject;
using System;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation:OctTree<BRepItem>
    {
        /// <summary>
        /// Joins a forward trace to a backward trace whose reversed order runs toward the forward
        /// one. The gap runs from the last forward sample to the last backward sample, which is the
        /// first sample once reversed, and a bridge fills it. The result is forward samples, then
        /// the bridge interior, then the reversed backward samples.
        /// </summary>
        private static bool IxviToTryStitchPartialSurfaceIntersectionTraces(GeoObject.ISurface surface1, BoundingRect bounds1,
                                                                            GeoObject.ISurface surface2, BoundingRect bounds2,
                                                                            System.Collections.Generic.List<GeoPoint> forwardPoints,
                                                                            System.Collections.Generic.List<GeoPoint2D> forwardUvPoints1,
                                                                            System.Collections.Generic.List<GeoPoint2D> forwardUvPoints2,
                                                                            System.Collections.Generic.List<GeoPoint> backwardPoints,
                                                                            System.Collections.Generic.List<GeoPoint2D> backwardUvPoints1,
                                                                            System.Collections.Generic.List<GeoPoint2D> backwardUvPoints2,
                                                                            double precision,
                                                                            out System.Collections.Generic.List<GeoPoint> points,
                                                                            out System.Collections.Generic.List<GeoPoint2D> uvPoints1,
                                                                            out System.Collections.Generic.List<GeoPoint2D> uvPoints2)
        {
            // Failure paths return with all three outputs null, so callers must check the return
            // value before using them.
            points = null;
            uvPoints1 = null;
            uvPoints2 = null;
            // Both traces need at least two samples and uv lists of matching length. A null uv
            // list yields a null Count, which never equals an int, so it is rejected here as well.
            if (forwardPoints == null || backwardPoints == null ||
                forwardPoints.Count < 2 || backwardPoints.Count < 2 ||
                forwardUvPoints1?.Count != forwardPoints.Count ||
                forwardUvPoints2?.Count != forwardPoints.Count ||
                backwardUvPoints1?.Count != backwardPoints.Count ||
                backwardUvPoints2?.Count != backwardPoints.Count)
                return false;

            // Copies are reversed so the caller's backward lists keep their order.
            var reversedBackwardPoints = new System.Collections.Generic.List<GeoPoint>(backwardPoints);
            var reversedBackwardUvPoints1 = new System.Collections.Generic.List<GeoPoint2D>(backwardUvPoints1);
            var reversedBackwardUvPoints2 = new System.Collections.Generic.List<GeoPoint2D>(backwardUvPoints2);
            reversedBackwardPoints.Reverse();
            reversedBackwardUvPoints1.Reverse();
            reversedBackwardUvPoints2.Reverse();

            // Tries a bridge parameterized on the second surface first. Because of the
            // short-circuit, the first-surface attempt runs only if that fails, and its outputs
            // then replace the empty ones.
            if (!IxviToTryBuildTangentSurfaceIntersectionBridge(surface1, bounds1, surface2, bounds2,
                                                                 forwardPoints[forwardPoints.Count - 1],
                                                                 forwardUvPoints1[forwardUvPoints1.Count - 1],
                                                                 forwardUvPoints2[forwardUvPoints2.Count - 1],
                                                                 reversedBackwardPoints[0],
                                                                 reversedBackwardUvPoints1[0],
                                                                 reversedBackwardUvPoints2[0],
                                                                 precision, true,
                                                                 out var bridgePoints,
                                                                 out var bridgeUvPoints1,
                                                                 out var bridgeUvPoints2) &&
                !IxviToTryBuildTangentSurfaceIntersectionBridge(surface1, bounds1, surface2, bounds2,
                                                                 forwardPoints[forwardPoints.Count - 1],
                                                                 forwardUvPoints1[forwardUvPoints1.Count - 1],
                                                                 forwardUvPoints2[forwardUvPoints2.Count - 1],
                                                                 reversedBackwardPoints[0],
                                                                 reversedBackwardUvPoints1[0],
                                                                 reversedBackwardUvPoints2[0],
                                                                 precision, false,
                                                                 out bridgePoints,
                                                                 out bridgeUvPoints1,
                                                                 out bridgeUvPoints2))
                return false;

            // The capacity is two more than needed, because the bridge's end samples are dropped
            // below.
            points = new System.Collections.Generic.List<GeoPoint>(forwardPoints.Count + bridgePoints.Count + reversedBackwardPoints.Count);
            uvPoints1 = new System.Collections.Generic.List<GeoPoint2D>(points.Capacity);
            uvPoints2 = new System.Collections.Generic.List<GeoPoint2D>(points.Capacity);

            points.AddRange(forwardPoints);
            uvPoints1.AddRange(forwardUvPoints1);
            uvPoints2.AddRange(forwardUvPoints2);

            // Bridge samples 0 and Count-1 sit at the forward end and the backward start already
            // in the lists, so only the interior is copied. A 17-sample bridge contributes 15
            // points.
            for (int i = 1; i < bridgePoints.Count - 1; ++i)
            {
                points.Add(bridgePoints[i]);
                uvPoints1.Add(bridgeUvPoints1[i]);
                uvPoints2.Add(bridgeUvPoints2[i]);
            }

            points.AddRange(reversedBackwardPoints);
            uvPoints1.AddRange(reversedBackwardUvPoints1);
            uvPoints2.AddRange(reversedBackwardUvPoints2);
            return true;
        }

        /// <summary>
        /// Builds a gap-filling curve by sampling a straight line in the uv space of one surface,
        /// chosen by parameterizeOnSecondSurface, from the first endpoint to the second. Each
        /// sample is projected onto the other surface and, if the two points are farther apart than
        /// a loose tangent tolerance, corrected within the plane whose normal is the 3D image of
        /// the uv direction. Any invalid sample, failed correction or leftover gap aborts the whole
        /// bridge, and on success it returns segmentCount + 1 samples.
        /// </summary>
        private static bool IxviToTryBuildTangentSurfaceIntersectionBridge(GeoObject.ISurface surface1, BoundingRect bounds1,
                                                                           GeoObject.ISurface surface2, BoundingRect bounds2,
                                                                           GeoPoint first, GeoPoint2D firstUv1, GeoPoint2D firstUv2,
                                                                           GeoPoint second, GeoPoint2D secondUv1, GeoPoint2D secondUv2,
                                                                           double precision, bool parameterizeOnSecondSurface,
                                                                           out System.Collections.Generic.List<GeoPoint> points,
                                                                           out System.Collections.Generic.List<GeoPoint2D> uvPoints1,
                                                                           out System.Collections.Generic.List<GeoPoint2D> uvPoints2)
        {
            points = new System.Collections.Generic.List<GeoPoint>();
            uvPoints1 = new System.Collections.Generic.List<GeoPoint2D>();
            uvPoints2 = new System.Collections.Generic.List<GeoPoint2D>();
            // Diagnostics go to standard error only when the environment variable equals "1",
            // compared case-insensitively.
            bool trace = string.Equals(System.Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"),
                                       "1", StringComparison.OrdinalIgnoreCase);
            try
            {
                // The second endpoint's uv is aligned against the first before taking the
                // difference, so the straight uv line does not cross a periodic seam the long way.
                IxviToAlignPeriodicToReference(surface1, firstUv1, ref secondUv1);
                IxviToAlignPeriodicToReference(surface2, firstUv2, ref secondUv2);
                var parameterDelta1 = secondUv1 - firstUv1;
                var parameterDelta2 = secondUv2 - firstUv2;
                // The acceptance gap is precision * 10000 clamped to [0.0001, 0.001]. Precision
                // 1e-8 gives 0.0001 and precision 1e-6 gives 0.001, so it is much looser than
                // precision.
                double tangentTolerance = Math.Max(0.0001,
                                                   Math.Min(0.001, precision * 10000.0));
                double maxInitialGap = 0.0;
                double spatialChord = first | second;
                // Roughly one segment per 0.0015 of chord, clamped to 16..128. A chord of 0.06
                // gives 40 segments, 0.01 gives 16 and 1.0 gives 128. The loop below includes both
                // ends.
                int segmentCount = Math.Max(16, Math.Min(128, (int)Math.Ceiling(spatialChord / 0.0015)));
                GeoPoint2D previousUv1 = firstUv1;
                GeoPoint2D previousUv2 = firstUv2;
                for (int sample = 0; sample <= segmentCount; ++sample)
                {
                    double lineParameter = sample / (double)segmentCount;
                    GeoPoint2D predictedUv1;
                    GeoPoint2D predictedUv2;
                    GeoPoint surfacePoint;
                    GeoVector crossTangent;
                    if (parameterizeOnSecondSurface)
                    {
                        // Linear interpolation in uv. The derivative along parameterDelta2 gives
                        // the 3D direction of the uv line at this sample, used as the correction
                        // plane normal.
                        predictedUv2 = firstUv2 + lineParameter * parameterDelta2;
                        surface2.DerivationAt(predictedUv2, out surfacePoint,
                                             out var tangentU, out var tangentV);
                        crossTangent = parameterDelta2.x * tangentU + parameterDelta2.y * tangentV;
                        // The evaluated point is mapped onto the other surface to get its matching
                        // parameters.
                        predictedUv1 = surface1.PositionOf(surfacePoint);
                    }
                    else
                    {
                        predictedUv1 = firstUv1 + lineParameter * parameterDelta1;
                        surface1.DerivationAt(predictedUv1, out surfacePoint,
                                             out var tangentU, out var tangentV);
                        crossTangent = parameterDelta1.x * tangentU + parameterDelta1.y * tangentV;
                        predictedUv2 = surface2.PositionOf(surfacePoint);
                    }
                    // A parameter that failed to map, or a degenerate direction that cannot serve
                    // as a plane normal, rejects the bridge immediately.
                    if (!predictedUv1.IsValid || !predictedUv2.IsValid || crossTangent.IsNullVector())
                    {
                        if (trace)
                            Console.Error.WriteLine("[RoundEdges branch trace] bridge invalid parameter/tangent surface=" +
                                                    (parameterizeOnSecondSurface ? "second" : "first") +
                                                    " index=" + sample.ToString());
                        return false;
                    }
                    // Parameters are normalized into the bounds and then aligned against the
                    // previous sample, so consecutive uvs stay continuous across periodic seams.
                    SurfaceHelper.AdjustPeriodic(surface1, bounds1, ref predictedUv1);
                    SurfaceHelper.AdjustPeriodic(surface2, bounds2, ref predictedUv2);
                    IxviToAlignPeriodicToReference(surface1, previousUv1, ref predictedUv1);
                    IxviToAlignPeriodicToReference(surface2, previousUv2, ref predictedUv2);
                    var initialPredictedPoint1 = surface1.PointAt(predictedUv1);
                    var initialPredictedPoint2 = surface2.PointAt(predictedUv2);
                    // maxInitialGap is only reported in the diagnostic output and does not affect
                    // the result.
                    maxInitialGap = Math.Max(maxInitialGap, initialPredictedPoint1 | initialPredictedPoint2);

                    GeoPoint correctedPoint;
                    // Samples already within tangentTolerance are accepted as the midpoint of the
                    // two surface points, with uv left uncorrected.
                    if ((initialPredictedPoint1 | initialPredictedPoint2) <= tangentTolerance)
                    {
                        correctedPoint = new GeoPoint(initialPredictedPoint1, initialPredictedPoint2);
                    }
                    else if (!IxviToCorrectSurfaceIntersectionOnNormalPlane(surface1, bounds1,
                                 surface2, bounds2, surfacePoint, crossTangent,
                                 previousUv1, previousUv2,
                                 ref predictedUv1, ref predictedUv2,
                                 precision, out correctedPoint))
                    {
                        if (trace)
                            Console.Error.WriteLine("[RoundEdges branch trace] bridge correction failed surface=" +
                                                    (parameterizeOnSecondSurface ? "second" : "first") +
                                                    " index=" + sample.ToString() + "/" + segmentCount.ToString() +
                                                    " initialGap=" + (initialPredictedPoint1 | initialPredictedPoint2).ToString("G17"));
                        return false;
                    }

                    // The gap is measured again after correction, because the corrector's own
                    // convergence test mixes the gap with the plane residual. For uncorrected
                    // samples this repeats the check above and passes.
                    var finalPredictedPoint1 = surface1.PointAt(predictedUv1);
                    var finalPredictedPoint2 = surface2.PointAt(predictedUv2);
                    if ((finalPredictedPoint1 | finalPredictedPoint2) > tangentTolerance)
                    {
                        if (trace)
                            Console.Error.WriteLine("[RoundEdges branch trace] bridge residual failed surface=" +
                                                    (parameterizeOnSecondSurface ? "second" : "first") +
                                                    " index=" + sample.ToString() + " gap=" +
                                                    (finalPredictedPoint1 | finalPredictedPoint2).ToString("G17"));
                        return false;
                    }
                    points.Add(correctedPoint);
                    uvPoints1.Add(predictedUv1);
                    uvPoints2.Add(predictedUv2);
                    // The accepted sample becomes the periodic reference for the next one.
                    previousUv1 = predictedUv1;
                    previousUv2 = predictedUv2;
                }

                if (trace)
                    Console.Error.WriteLine("[RoundEdges branch trace] bridge accepted surface=" +
                                            (parameterizeOnSecondSurface ? "second" : "first") + " samples=" +
                                            points.Count.ToString() + " maxInitialGap=" + maxInitialGap.ToString("G17"));
                // Reaching this point means every one of at least 17 samples was added.
                return points.Count >= 2;
            }
            catch
            {
                // A thrown exception clears the lists so no partial bridge is returned.
                points.Clear();
                uvPoints1.Clear();
                uvPoints2.Clear();
                return false;
            }
        }

        /// <summary>
        /// Re-snaps every sample of an existing trace onto the intersection, in place, to within
        /// max(20 * precision, 1e-9). The correction plane at each sample is first normal to the
        /// local chord direction, then normal to the cross product of the surface normals. The
        /// lists are modified as it goes, so a false return can leave earlier indices refined and
        /// later ones untouched.
        /// </summary>
        private static bool IxviToTryRefineTracedSurfaceIntersection(GeoObject.ISurface surface1, BoundingRect bounds1,
                                                                     GeoObject.ISurface surface2, BoundingRect bounds2,
                                                                     System.Collections.Generic.List<GeoPoint> points,
                                                                     System.Collections.Generic.List<GeoPoint2D> uvPoints1,
                                                                     System.Collections.Generic.List<GeoPoint2D> uvPoints2,
                                                                     double precision)
        {
            if (surface1 == null || surface2 == null || points == null || uvPoints1 == null || uvPoints2 == null ||
                points.Count < 2 || uvPoints1.Count != points.Count || uvPoints2.Count != points.Count)
                return false;
            try
            {
                // Tangents are taken from this unmodified snapshot, so central differences do not
                // mix already-refined neighbours with unrefined ones.
                var originalPoints = new System.Collections.Generic.List<GeoPoint>(points);
                var tolerance = Math.Max(precision * 20.0, 1e-9);
                for (int index = 0; index < points.Count; ++index)
                {
                    // End samples use one-sided differences. Index 0 uses points[1] - points[0],
                    // and an interior index uses points[i+1] - points[i-1].
                    var previousIndex = Math.Max(0, index - 1);
                    var nextIndex = Math.Min(points.Count - 1, index + 1);
                    var tangent = originalPoints[nextIndex] - originalPoints[previousIndex];
                    // Coincident neighbours leave no direction for the plane, and the whole
                    // refinement fails.
                    if (tangent.IsNullVector())
                        return false;
                    tangent.Norm();
                    // The chord tangent is always tried first. The normals' cross product is added
                    // only when it is not nearly parallel to it (|cos| < 0.999999), since a nearly
                    // parallel vector would repeat the same plane.
                    var normals = new System.Collections.Generic.List<GeoVector> { tangent };
                    var crossTangent = surface1.GetNormal(uvPoints1[index]) ^ surface2.GetNormal(uvPoints2[index]);
                    if (!crossTangent.IsNullVector())
                    {
                        crossTangent.Norm();
                        if (Math.Abs(crossTangent * tangent) < 0.999999)
                            normals.Add(crossTangent);
                    }

                    bool refined = false;
                    var currentUv1 = uvPoints1[index];
                    var currentUv2 = uvPoints2[index];
                    var correctedPoint = originalPoints[index];
                    var currentPoint1 = surface1.PointAt(currentUv1);
                    var currentPoint2 = surface2.PointAt(currentUv2);
                    // A sample already within tolerance keeps its uv, and only its 3D point is
                    // replaced by the midpoint.
                    if ((currentPoint1 | currentPoint2) <= tolerance)
                    {
                        correctedPoint = new GeoPoint(currentPoint1, currentPoint2);
                        refined = true;
                    }
                    // Each plane starts again from the stored uv, not from a previous failed
                    // attempt, and the loop stops at the first success.
                    for (int normalIndex = 0; normalIndex < normals.Count && !refined; ++normalIndex)
                    {
                        currentUv1 = uvPoints1[index];
                        currentUv2 = uvPoints2[index];
                        refined = IxviToCorrectSurfaceIntersectionOnNormalPlane(surface1, bounds1,
                                                                                 surface2, bounds2,
                                                                                 originalPoints[index],
                                                                                 normals[normalIndex],
                                                                                 uvPoints1[index],
                                                                                 uvPoints2[index],
                                                                                 ref currentUv1, ref currentUv2,
                                                                                 precision, out correctedPoint);
                    }
                    // None of the planes converged, so the refinement aborts with the earlier
                    // samples already rewritten.
                    if (!refined)
                    {
                        if (string.Equals(System.Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"),
                                          "1", StringComparison.OrdinalIgnoreCase))
                            Console.Error.WriteLine("[RoundEdges branch trace] refine failed index=" + index.ToString() + "/" +
                                                    points.Count.ToString() + " initialGap=" +
                                                    (surface1.PointAt(uvPoints1[index]) | surface2.PointAt(uvPoints2[index])).ToString("G17"));
                        return false;
                    }
                    // Checks the actual distance between the two surface points against the
                    // refinement tolerance, independent of the corrector's combined residual.
                    var residualPoint1 = surface1.PointAt(currentUv1);
                    var residualPoint2 = surface2.PointAt(currentUv2);
                    if ((residualPoint1 | residualPoint2) > tolerance)
                    {
                        if (string.Equals(System.Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"),
                                          "1", StringComparison.OrdinalIgnoreCase))
                            Console.Error.WriteLine("[RoundEdges branch trace] refine residual failed index=" + index.ToString() +
                                                    " gap=" + (residualPoint1 | residualPoint2).ToString("G17"));
                        return false;
                    }
                    // The sample is written back only after both checks pass.
                    points[index] = correctedPoint;
                    uvPoints1[index] = currentUv1;
                    uvPoints2[index] = currentUv2;
                }
                return true;
            }
            catch
            {
                // An exception also returns false, with any samples written before it kept.
                return false;
            }
        }

        /// <summary>
        /// Traces the intersection branch from first to second by marching along the cross product
        /// of the surface normals. Each predicted point is corrected back onto both surfaces in the
        /// plane normal to the march direction. Both endpoints must lie on both surfaces within
        /// max(10 * precision, 1e-9). On success the lists start at the seed and end exactly at the
        /// target parameters. Failures other than exceptions leave the partial samples in the
        /// lists.
        /// </summary>
        private static bool IxviToTryTraceSurfaceIntersectionBranch(GeoObject.ISurface surface1,
                                                                    BoundingRect bounds1,
                                                                    GeoObject.ISurface surface2,
                                                                    BoundingRect bounds2,
                                                                    GeoPoint first,
                                                                    GeoPoint second,
                                                                    double precision,
                                                                    out System.Collections.Generic.List<GeoPoint> points,
                                                                    out System.Collections.Generic.List<GeoPoint2D> uvPoints1,
                                                                    out System.Collections.Generic.List<GeoPoint2D> uvPoints2)
        {
            points = new System.Collections.Generic.List<GeoPoint>();
            uvPoints1 = new System.Collections.Generic.List<GeoPoint2D>();
            uvPoints2 = new System.Collections.Generic.List<GeoPoint2D>();
            if (surface1 == null || surface2 == null)
                return false;
            bool trace = string.Equals(System.Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"),
                                       "1", StringComparison.OrdinalIgnoreCase);
            // Local helper so every diagnostic message shares the prefix and the on/off check.
            void TraceBranch(string message)
            {
                if (trace)
                    Console.Error.WriteLine("[RoundEdges branch trace] " + message);
            }
            try
            {
                // Each endpoint is projected onto each surface independently, which gives four
                // parameter pairs.
                var seedUv1 = surface1.PositionOf(first);
                var seedUv2 = surface2.PositionOf(first);
                var targetUv1 = surface1.PositionOf(second);
                var targetUv2 = surface2.PositionOf(second);
                if (!seedUv1.IsValid || !seedUv2.IsValid || !targetUv1.IsValid || !targetUv2.IsValid)
                {
                    TraceBranch("reject: invalid endpoint parameters");
                    return false;
                }
                // Normalizes all four parameters into the bounds, then aligns each target to its
                // seed so the march does not cross a periodic seam the long way.
                SurfaceHelper.AdjustPeriodic(surface1, bounds1, ref seedUv1);
                SurfaceHelper.AdjustPeriodic(surface2, bounds2, ref seedUv2);
                SurfaceHelper.AdjustPeriodic(surface1, bounds1, ref targetUv1);
                SurfaceHelper.AdjustPeriodic(surface2, bounds2, ref targetUv2);
                IxviToAlignPeriodicToReference(surface1, seedUv1, ref targetUv1);
                IxviToAlignPeriodicToReference(surface2, seedUv2, ref targetUv2);

                var seedPoint1 = surface1.PointAt(seedUv1);
                var seedPoint2 = surface2.PointAt(seedUv2);
                var targetPoint1 = surface1.PointAt(targetUv1);
                var targetPoint2 = surface2.PointAt(targetUv2);
                var endpointTolerance = Math.Max(precision * 10.0, 1e-9);
                // Rejects endpoints that are off either surface, or whose surface midpoint drifts
                // from the given point, by more than endpointTolerance.
                if ((seedPoint1 | seedPoint2) > endpointTolerance ||
                    (targetPoint1 | targetPoint2) > endpointTolerance ||
                    (new GeoPoint(seedPoint1, seedPoint2) | first) > endpointTolerance ||
                    (new GeoPoint(targetPoint1, targetPoint2) | second) > endpointTolerance)
                {
                    TraceBranch("reject: endpoint residuals=" + (seedPoint1 | seedPoint2).ToString("G17") + "," +
                                (targetPoint1 | targetPoint2).ToString("G17"));
                    return false;
                }

                var currentPoint = new GeoPoint(seedPoint1, seedPoint2);
                var targetPoint = new GeoPoint(targetPoint1, targetPoint2);
                var currentUv1 = seedUv1;
                var currentUv2 = seedUv2;
                // Endpoints closer than the tolerance leave nothing to trace, and false is
                // returned with empty lists.
                var spatialChord = currentPoint | targetPoint;
                if (spatialChord <= endpointTolerance)
                    return false;
                points.Add(currentPoint);
                uvPoints1.Add(currentUv1);
                uvPoints2.Add(currentUv2);

                // Step limits scale with the chord. With chord 9.6 and precision 1e-6, the
                // tolerance is 1e-5, maximumStep is min(0.25, max(0.1, 4e-5)) = 0.1 and
                // minimumStep is max(2.93e-4, 2e-5) = 2.93e-4.
                double maximumStep = Math.Min(0.25, Math.Max(spatialChord / 96.0, endpointTolerance * 4.0));
                double desiredStep = maximumStep;
                double minimumStep = Math.Max(spatialChord / 32768.0, endpointTolerance * 2.0);
                // At most 2048 samples. Each iteration either adds one sample, finishes or fails.
                for (int iteration = 0; iteration < 2048; ++iteration)
                {
                    var remainingVector = targetPoint - currentPoint;
                    var remainingLength = remainingVector.Length;
                    // Close enough to the target: the exact target sample is appended instead of
                    // another step. With desiredStep 0.1 this triggers within 0.125.
                    if (remainingLength <= Math.Max(desiredStep * 1.25, endpointTolerance * 2.0))
                    {
                        points.Add(targetPoint);
                        uvPoints1.Add(targetUv1);
                        uvPoints2.Add(targetUv2);
                        TraceBranch("accept: samples=" + points.Count.ToString() + " chord=" +
                                    spatialChord.ToString("G17"));
                        return true;
                    }

                    var normal1 = surface1.GetNormal(currentUv1);
                    var normal2 = surface2.GetNormal(currentUv2);
                    // The cross product of the normals is the intersection direction. It vanishes
                    // where the surfaces are tangent, and there the march cannot continue.
                    var intersectionTangent = normal1 ^ normal2;
                    if (intersectionTangent.IsNullVector())
                    {
                        TraceBranch("reject: singular intersection tangent at sample " + iteration.ToString());
                        return false;
                    }
                    intersectionTangent.Norm();
                    // The direction is flipped to point toward the target along the straight
                    // remaining vector.
                    if (intersectionTangent * remainingVector < 0.0)
                        intersectionTangent = -intersectionTangent;

                    bool advanced = false;
                    // A step never exceeds half the remaining distance.
                    var step = Math.Min(desiredStep, remainingLength * 0.5);
                    // Halves the step up to ten times while it stays at or above minimumStep.
                    // Starting at 0.1 with minimum 2.93e-4, the tries are 0.1 down to 3.9e-4, nine
                    // in all.
                    for (int backtrack = 0; backtrack < 10 && step >= minimumStep; step *= 0.5, ++backtrack)
                    {
                        var predictedPoint = currentPoint + step * intersectionTangent;
                        var predictedUv1 = surface1.PositionOf(predictedPoint);
                        var predictedUv2 = surface2.PositionOf(predictedPoint);
                        // A failed projection falls back to the current parameters as the starting
                        // guess for the corrector.
                        if (!predictedUv1.IsValid)
                            predictedUv1 = currentUv1;
                        if (!predictedUv2.IsValid)
                            predictedUv2 = currentUv2;
                        SurfaceHelper.AdjustPeriodic(surface1, bounds1, ref predictedUv1);
                        SurfaceHelper.AdjustPeriodic(surface2, bounds2, ref predictedUv2);
                        IxviToAlignPeriodicToReference(surface1, currentUv1, ref predictedUv1);
                        IxviToAlignPeriodicToReference(surface2, currentUv2, ref predictedUv2);

                        // Corrects within the plane through the predicted point, normal to the
                        // march direction, using the current sample's uv as periodic reference.
                        if (IxviToCorrectSurfaceIntersectionOnNormalPlane(surface1, bounds1,
                                                                          surface2, bounds2,
                                                                          predictedPoint,
                                                                          intersectionTangent,
                                                                          currentUv1, currentUv2,
                                                                          ref predictedUv1,
                                                                          ref predictedUv2,
                                                                          precision,
                                                                          out var correctedPoint))
                        {
                            var advance = correctedPoint | currentPoint;
                            var remainingAfter = correctedPoint | targetPoint;
                            // A correction is accepted only if it moved between 0.1 and 1.75 step
                            // lengths and did not move away from the target by more than 0.1 step.
                            // This rejects stalls and jumps to another part of the intersection.
                            if (advance >= step * 0.1 &&
                                advance <= step * 1.75 &&
                                remainingAfter < remainingLength + step * 0.1)
                            {
                                currentPoint = correctedPoint;
                                currentUv1 = predictedUv1;
                                currentUv2 = predictedUv2;
                                points.Add(currentPoint);
                                uvPoints1.Add(currentUv1);
                                uvPoints2.Add(currentUv2);
                                // After success the step grows by 15%, capped at maximumStep. A
                                // step of 0.05 becomes 0.0575.
                                desiredStep = Math.Min(step * 1.15, maximumStep);
                                advanced = true;
                                break;
                            }
                        }
                    }
                    // Every step size failed, so the branch is rejected with the samples gathered
                    // so far still in the lists.
                    if (!advanced)
                    {
                        TraceBranch("reject: continuation failed sample=" + iteration.ToString() +
                                    " remaining=" + remainingLength.ToString("G17") +
                                    " minimumStep=" + minimumStep.ToString("G17") +
                                    " current=" + currentPoint.ToString() +
                                    " target=" + targetPoint.ToString() +
                                    " uv1=" + currentUv1.ToString() + "->" + targetUv1.ToString() +
                                    " uv2=" + currentUv2.ToString() + "->" + targetUv2.ToString());
                        return false;
                    }
                }
                // The sample cap was reached before the target came within range.
                TraceBranch("reject: maximum sample count reached");
                return false;
            }
            catch (Exception ex)
            {
                TraceBranch("exception " + ex.GetType().Name + ": " + ex.Message);
                // Only the exception path clears the partial trace.
                points.Clear();
                uvPoints1.Clear();
                uvPoints2.Clear();
                return false;
            }
        }

        /// <summary>
        /// Solves for (u1, v1, u2, v2) so that surface1 at uv1 equals surface2 at uv2 and their
        /// midpoint lies in the plane through predictor with normal planeNormal. That is three
        /// coincidence equations plus one plane equation. Each of up to 30 iterations builds
        /// candidate steps from an exact Newton solve and from damped normal equations, and takes
        /// the first candidate, with backtracking, that lowers the combined residual. uv1 and uv2
        /// are updated by reference even when it finally returns false, and point is meaningful
        /// only on true.
        /// </summary>
        private static bool IxviToCorrectSurfaceIntersectionOnNormalPlane(GeoObject.ISurface surface1,
                                                                          BoundingRect bounds1,
                                                                          GeoObject.ISurface surface2,
                                                                          BoundingRect bounds2,
                                                                          GeoPoint predictor,
                                                                          GeoVector planeNormal,
                                                                          GeoPoint2D referenceUv1,
                                                                          GeoPoint2D referenceUv2,
                                                                          ref GeoPoint2D uv1,
                                                                          ref GeoPoint2D uv2,
                                                                          double precision,
                                                                          out GeoPoint point)
        {
            // point stays at the origin on every failure path.
            point = GeoPoint.Origin;
            if (surface1 == null || surface2 == null || planeNormal.IsNullVector())
                return false;
            // Normalizing makes normalResidual a signed distance from the plane.
            planeNormal.Norm();
            double convergence = Math.Max(precision, 1e-10);
            for (int iteration = 0; iteration < 30; ++iteration)
            {
                surface1.DerivationAt(uv1, out var point1, out var tangentU1, out var tangentV1);
                surface2.DerivationAt(uv2, out var point2, out var tangentU2, out var tangentV2);
                var equalityResidual = point1 - point2;
                var midpoint = new GeoPoint(point1, point2);
                var normalResidual = (midpoint - predictor) * planeNormal;
                // Combined residual is sqrt(|p1 - p2|^2 + d^2), where d is the plane distance. It
                // converges at max(precision, 1e-10).
                var residualLength = Math.Sqrt(equalityResidual * equalityResidual + normalResidual * normalResidual);
                if (residualLength <= convergence)
                {
                    point = midpoint;
                    return true;
                }

                // Jacobian of the four residuals with respect to (u1, v1, u2, v2). Coincidence
                // rows take surface1 tangents and negated surface2 tangents. The plane row has 0.5
                // factors because the midpoint is (p1 + p2) / 2.
                var jacobian = new double[,]
                {
                    { tangentU1.x, tangentV1.x, -tangentU2.x, -tangentV2.x },
                    { tangentU1.y, tangentV1.y, -tangentU2.y, -tangentV2.y },
                    { tangentU1.z, tangentV1.z, -tangentU2.z, -tangentV2.z },
                    { 0.5 * (tangentU1 * planeNormal), 0.5 * (tangentV1 * planeNormal),
                      0.5 * (tangentU2 * planeNormal), 0.5 * (tangentV2 * planeNormal) }
                };
                // The right-hand side is the negated residual, so the solve gives the Newton step
                // J * step = -r.
                var residual = new[] { -equalityResidual.x, -equalityResidual.y, -equalityResidual.z, -normalResidual };
                var candidateSteps = new System.Collections.Generic.List<double[]>();
                // The exact step is missing when the solver reports failure, for example on a
                // singular Jacobian.
                if (IxviToSolve4x4ForIxviTo(jacobian, residual, out var exactStep))
                    candidateSteps.Add(exactStep);
                // Builds the normal equations J^T J step = -J^T r. jacobian[column, row] reads J
                // transposed.
                var normalEquations = new double[4, 4];
                var normalRight = new double[4];
                var predictedResidual = new[] { equalityResidual.x, equalityResidual.y, equalityResidual.z, normalResidual };
                double largestNormalDiagonal = 0.0;
                for (int row = 0; row < 4; ++row)
                {
                    for (int column = 0; column < 4; ++column)
                    {
                        normalRight[row] -= jacobian[column, row] * predictedResidual[column];
                        for (int inner = 0; inner < 4; ++inner)
                            normalEquations[row, inner] += jacobian[column, row] * jacobian[column, inner];
                    }
                    largestNormalDiagonal = Math.Max(largestNormalDiagonal, normalEquations[row, row]);
                }
                // Increasing damping levels give progressively more gradient-like steps that can
                // still be solved when J^T J is singular or ill-conditioned.
                double[] dampingLevels = { 1e-14, 1e-12, 1e-10, 1e-8, 1e-6 };
                for (int level = 0; level < dampingLevels.Length; ++level)
                {
                    var regularized = (double[,])normalEquations.Clone();
                    // Damping is relative to the largest diagonal entry, with a floor of 1e-18. A
                    // largest diagonal of 4 gives 4e-14 up to 4e-6.
                    double damping = Math.Max(largestNormalDiagonal * dampingLevels[level], 1e-18);
                    for (int diagonal = 0; diagonal < 4; ++diagonal)
                        regularized[diagonal, diagonal] += damping;
                    if (IxviToSolve4x4ForIxviTo(regularized, normalRight, out var dampedStep))
                        candidateSteps.Add(dampedStep);
                }

                bool accepted = false;
                for (int candidateIndex = 0; candidateIndex < candidateSteps.Count && !accepted; ++candidateIndex)
                {
                    var candidateStep = candidateSteps[candidateIndex];
                    // Step fractions are 1, 1/2, down to 1/8192 over 14 tries.
                    double alpha = 1.0;
                    for (int backtrack = 0; backtrack < 14; ++backtrack)
                    {
                        var candidateUv1 = new GeoPoint2D(uv1.x + alpha * candidateStep[0],
                                                          uv1.y + alpha * candidateStep[1]);
                        var candidateUv2 = new GeoPoint2D(uv2.x + alpha * candidateStep[2],
                                                          uv2.y + alpha * candidateStep[3]);
                        // Candidates are normalized into the bounds and aligned to the caller's
                        // reference uvs, not to the current iterate.
                        SurfaceHelper.AdjustPeriodic(surface1, bounds1, ref candidateUv1);
                        SurfaceHelper.AdjustPeriodic(surface2, bounds2, ref candidateUv2);
                        IxviToAlignPeriodicToReference(surface1, referenceUv1, ref candidateUv1);
                        IxviToAlignPeriodicToReference(surface2, referenceUv2, ref candidateUv2);

                        var candidatePoint1 = surface1.PointAt(candidateUv1);
                        var candidatePoint2 = surface2.PointAt(candidateUv2);
                        var candidateEquality = candidatePoint1 - candidatePoint2;
                        var candidateMidpoint = new GeoPoint(candidatePoint1, candidatePoint2);
                        var candidateNormalResidual = (candidateMidpoint - predictor) * planeNormal;
                        double candidateResidual = Math.Sqrt(candidateEquality * candidateEquality +
                                                             candidateNormalResidual * candidateNormalResidual);
                        // The first finite, strictly lower residual is taken. Later candidates and
                        // smaller fractions are not tried.
                        if (double.IsFinite(candidateResidual) && candidateResidual < residualLength)
                        {
                            uv1 = candidateUv1;
                            uv2 = candidateUv2;
                            accepted = true;
                            break;
                        }
                        alpha *= 0.5;
                    }
                }
                // No candidate reduced the residual, so the solve has stalled and fails.
                if (!accepted)
                    return false;
            }
            // Thirty iterations passed without reaching convergence.
            return false;
        }

        /// <summary>
        /// Accepts an edge as straight when seven samples of its 3D curve, at fractions 0 to 1, all
        /// lie within tolerance of the line through its two vertex positions. The returned line is
        /// built from the vertices, not from the curve.
        /// </summary>
        private static bool TryGetRoundableStraightEdgeLine(Edge edge, out Line line)
        {
            line = null;
            if (edge?.Vertex1 == null || edge.Vertex2 == null)
                return false;

            var first = edge.Vertex1.Position;
            var second = edge.Vertex2.Position;
            var chord = second - first;
            // Coincident vertices give no direction, so closed or degenerate edges are rejected.
            if (chord.IsNullVector())
                return false;

            double chordLength = chord.Length;
            // Tolerance scales with the edge length, with a floor of 1000 * Precision.eps. A
            // 10-unit edge allows 1e-6.
            double tolerance = Math.Max(chordLength * 1e-7, Precision.eps * 1000.0);
            var curve = edge.Curve3D;
            if (curve == null)
                return false;
            try
            {
                var fractions = new[] { 0.0, 0.125, 0.25, 0.5, 0.75, 0.875, 1.0 };
                for (int i = 0; i < fractions.Length; ++i)
                {
                    // Sampling includes fractions near each end as well as the middle, so a bulge
                    // close to either vertex is also caught.
                    var point = curve.PointAt(fractions[i]);
                    if (Geometry.DistPL(point, first, second) > tolerance)
                        return false;
                }
                line = Line.TwoPoints(first, second);
                return line != null;
            }
            catch
            {
                line = null;
                return false;
            }
        }

        /// <summary>
        /// Accepts an open curve only when the chord between first and second and the curve length
        /// both exceed a gap tolerance, and the length is at most max(6 * chord, chord + 10 *
        /// gapTolerance). The curve's own endpoints are not compared with first and second.
        /// </summary>
        private static bool IxviToIsReasonableOpenBoundaryCurve(GeoObject.ICurve curve,
                                                                GeoPoint first,
                                                                GeoPoint second,
                                                                double precision)
        {
            if (curve == null)
                return false;
            try
            {
                double chord = first | second;
                // Uses the magnitude of precision, so a negative value acts like its positive
                // counterpart.
                double gapTolerance = Math.Max(Math.Abs(precision) * 100.0, Precision.eps * 10000.0);
                if (!double.IsFinite(chord) || chord <= gapTolerance)
                    return false;
                double length = curve.Length;
                if (!double.IsFinite(length) || length <= gapTolerance)
                    return false;
                // With chord 2 and precision 1e-6, the gap tolerance is at least 1e-4 and the
                // length limit is max(12, about 2.001) = 12.
                return length <= Math.Max(chord * 6.0, chord + gapTolerance * 10.0);
            }
            catch
            {
                return false;
            }
        }
    }
}
