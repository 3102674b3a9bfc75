/*
 * Rebuilds a face's outer boundary when some of its boundary edges receive new 2-D curves at
 * rolling-ball fillet transitions, and builds a NURBS fillet face from a list of arc sections.
 * MakeFaceReplacingBoundaryCurves2DTrimTransitionsForIxviTo orders the loop, trims each unselected
 * neighbour of a replaced segment with TrimBoundaryCurve2DAtFilletTransitionForIxviTo, and bridges
 * small remaining gaps with straight 2-D connectors. For a connector end on a planar face, it
 * tries TryCanonicalizePlanarFilletTransitionTrimPointForIxviTo and then queues an edge split with
 * AddFaceBoundarySplitRequestForIxviTo. ApplyFaceBoundarySplitRequestsForIxviTo consumes that
 * shared request list afterwards, mapping each request to an edge parameter and splitting each
 * edge once with all its points. MakeExistingFilletAdaptiveSmoothFaceForIxviTo stands apart and
 * tries degree and direction combinations until a consistent NURBS face results.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        #region Existing-fillet rolling-ball boundary and adaptive master surface helpers

        /// <summary>
        /// Trims an existing B-Rep boundary curve at the rolling-ball transition
        /// points. The preferred mapping is still face-point -> boundary-curve
        /// position. When the transition point cannot be found on the curve but
        /// lies within the connector distance, the trim keeps the curve end and
        /// reports that a short connector is needed.
        /// </summary>
        private static ICurve2D TrimBoundaryCurve2DAtFilletTransitionForIxviTo(
            Face face,
            ICurve2D sourceCurve,
            bool trimStart,
            GeoPoint newStart,
            bool trimEnd,
            GeoPoint newEnd,
            double precision,
            string diagnosticName,
            double maxTransitionConnectorDistance,
            out bool startNeedsConnector,
            out bool endNeedsConnector)
        {
            // Both flags are cleared first, so every early null return also reports that no
            // connector is needed.
            startNeedsConnector = false;
            endNeedsConnector = false;
            // Without a surface, the face points used in the lookups and in the degenerate check
            // cannot be evaluated, so the trim fails at once.
            if (face == null || face.Surface == null || sourceCurve == null)
                return null;
            try
            {
                // The trim works on the value returned by Clone, and a null from Clone ends the
                // trim.
                ICurve2D result = sourceCurve.Clone();
                if (result == null)
                    return null;
                // start and end are normalized curve positions. The defaults 0 and 1 keep an
                // untrimmed side as it is, and startPoint and endPoint hold the UV points written
                // back after Trim.
                double start = 0.0;
                double end = 1.0;
                GeoPoint2D startPoint = result.StartPoint;
                GeoPoint2D endPoint = result.EndPoint;

                // The start lookup is seeded with the curve's current start point and position
                // 0.0, so the search begins at the end being trimmed.
                if (trimStart)
                {
                    double startDistance;
                    if (!TryFindBoundaryCurvePositionByFacePointForIxviTo(
                        face,
                        result,
                        newStart,
                        result.StartPoint,
                        0.0,
                        precision,
                        diagnosticName,
                        out start,
                        out startPoint,
                        out startDistance))
                    {
                        // When the lookup fails, the reported distance decides what happens. With
                        // a limit of 0.2 and a distance of 0.05, the trim goes on and flags a
                        // connector. A distance of 0.3, a NaN or infinite distance, or a limit of
                        // zero or below makes the whole trim fail.
                        if (maxTransitionConnectorDistance <= 0.0
                            || double.IsNaN(startDistance)
                            || double.IsInfinity(startDistance)
                            || startDistance > maxTransitionConnectorDistance)
                            return null;
                        // start keeps whatever position the failed lookup wrote and is still
                        // range-checked below. The caller then bridges this end with a short
                        // connector instead of moving the neighbour.
                        startNeedsConnector = true;
                    }
                    else
                    {
                        // A found position may still have its UV point replaced by a snapped one,
                        // so the trimmed end matches the transition point more closely.
                        GeoPoint2D snappedStartPoint;
                        if (TrySnapFilletTransitionTrimPointForIxviTo(
                            face,
                            newStart,
                            startPoint,
                            precision,
                            out snappedStartPoint))
                            startPoint = snappedStartPoint;
                    }
                    // Positions up to 1e-6 outside [0, 1] are tolerated and clamped, so 1.0000005
                    // becomes 1.0. Anything further out means the point is off this curve, and the
                    // trim fails.
                    if (start < -1e-6 || start > 1.0 + 1e-6)
                        return null;
                    start = IxviToClamp(start, 0.0, 1.0);
                }

                // The end side mirrors the start side, seeded with the curve's end point and
                // position 1.0.
                if (trimEnd)
                {
                    double endDistance;
                    if (!TryFindBoundaryCurvePositionByFacePointForIxviTo(
                        face,
                        result,
                        newEnd,
                        result.EndPoint,
                        1.0,
                        precision,
                        diagnosticName,
                        out end,
                        out endPoint,
                        out endDistance))
                    {
                        // This is the same connector test as for the start, applied to the end
                        // lookup's distance.
                        if (maxTransitionConnectorDistance <= 0.0
                            || double.IsNaN(endDistance)
                            || double.IsInfinity(endDistance)
                            || endDistance > maxTransitionConnectorDistance)
                            return null;
                        endNeedsConnector = true;
                    }
                    else
                    {
                        GeoPoint2D snappedEndPoint;
                        if (TrySnapFilletTransitionTrimPointForIxviTo(
                            face,
                            newEnd,
                            endPoint,
                            precision,
                            out snappedEndPoint))
                            endPoint = snappedEndPoint;
                    }
                    // This applies the same 1e-6 tolerance and clamp to the end position.
                    if (end < -1e-6 || end > 1.0 + 1e-6)
                        return null;
                    end = IxviToClamp(end, 0.0, 1.0);
                }
                // An empty or reversed range cannot be trimmed. It yields a zero-length Line2D
                // only when both positions are equal within 1e-12 and both UV points map to model
                // points within 1e-8; otherwise the trim fails.
                if (end <= start + Precision.eps)
                {
                    return Math.Abs(end - start) <= 1e-12
                        && (face.Surface.PointAt(startPoint) | face.Surface.PointAt(endPoint)) <= 1e-8
                        ? new Line2D(startPoint, startPoint) : null;
                }
                // Trim takes the normalized positions found above, for example Trim(0.25, 1.0)
                // when only the start was moved.
                result = result.Trim(start, end);
                if (result == null)
                    return null;
                // The trimmed curve's endpoints are overwritten with the found or snapped UV
                // points, so they equal the transition points exactly rather than Trim's
                // evaluation.
                if (trimStart)
                    result.StartPoint = startPoint;
                if (trimEnd)
                    result.EndPoint = endPoint;
                return result;
            }
            catch (Exception)
            {
                // Any exception counts as a failed trim. The caller then abandons the whole face
                // rebuild.
                return null;
            }
        }

        /// <summary>
        /// Moves a trim point of a planar face onto the boundary curve of the
        /// adjacent swept face.  The move is accepted only when it stays below
        /// a small limit derived from the connector distance and does not
        /// noticeably increase the gap to the target point.  Without this, the
        /// two faces can end close to each other but not on an identical point.
        /// </summary>
        private static bool TryCanonicalizePlanarFilletTransitionTrimPointForIxviTo(
            Face sourceFace,
            Edge boundaryEdge,
            GeoPoint targetPoint,
            GeoPoint currentPoint,
            double maxTransitionConnectorDistance,
            out GeoPoint2D sourceUv,
            out GeoPoint canonicalPoint)
        {
            // The defaults leave the caller's point unchanged whenever false is returned.
            sourceUv = GeoPoint2D.Origin;
            canonicalPoint = currentPoint;
            // Canonicalization applies only to a planar source face.
            if (sourceFace == null || boundaryEdge == null || !(sourceFace.Surface is PlaneSurface))
                return false;
            Face otherFace = null;
            // A throwing OtherFace is treated the same as having no neighbour.
            try { otherFace = boundaryEdge.OtherFace(sourceFace); } catch { }
            // The neighbour face must be a GeneralSweptCurve surface; otherwise the point is left
            // where it is.
            if (otherFace == null || !(otherFace.Surface is GeneralSweptCurve))
                return false;
            try
            {
                // The search runs on the shared edge's pcurve in the neighbour face's UV space, so
                // the result lies on the neighbour's own boundary.
                ICurve2D otherCurve = boundaryEdge.Curve2D(otherFace);
                if (otherCurve == null)
                    return false;
                // The target point is projected into the neighbour's UV space to seed the
                // parameter guesses below.
                GeoPoint2D otherTargetUv = otherFace.Surface.PositionOf(targetPoint);
                double bestPosition = double.NaN;
                double bestDistance = double.MaxValue;
                // Each guess is clamped to [0, 1] and evaluated as a model point on the neighbour.
                // Only the guess with the smallest 3-D distance to the target is kept, and
                // non-finite guesses are ignored.
                void TestPosition(double candidate)
                {
                    if (double.IsNaN(candidate) || double.IsInfinity(candidate))
                        return;
                    candidate = IxviToClamp(candidate, 0.0, 1.0);
                    GeoPoint candidatePoint = otherFace.Surface.PointAt(otherCurve.PointAt(candidate));
                    double d = candidatePoint | targetPoint;
                    if (d < bestDistance)
                    {
                        bestDistance = d;
                        bestPosition = candidate;
                    }
                }
                // The first guess is the pcurve position of the projected target. A throw here
                // only drops this guess.
                try { TestPosition(otherCurve.PositionOf(otherTargetUv)); } catch { }
                try
                {
                    // Every perpendicular foot of the projected target on the pcurve becomes a
                    // further guess.
                    GeoPoint2D[] feet = otherCurve.PerpendicularFoot(otherTargetUv);
                    if (feet != null)
                        for (int i = 0; i < feet.Length; ++i)
                            TestPosition(otherCurve.PositionOf(feet[i]));
                }
                catch { }
                // Do not assume the projected/locally-matched curve is
                // monotone in parameter: scan the whole curve too, then keep
                // the closest actual point to the target.
                TestPosition(0.0);
                // Together with 0.0 and 1.0, the loop tests 15 interior positions i/16, from
                // 0.0625 to 0.9375, so a poor projection cannot hide a closer point elsewhere.
                TestPosition(1.0);
                const int samples = 16;
                for (int i = 1; i < samples; ++i)
                    TestPosition(i / (double)samples);
                // bestPosition stays NaN only if no guess produced a distance below
                // double.MaxValue.
                if (double.IsNaN(bestPosition) || double.IsInfinity(bestPosition))
                    return false;
                // This is the neighbour's boundary point nearest to the target.
                GeoPoint otherCanonicalPoint = otherFace.Surface.PointAt(otherCurve.PointAt(bestPosition));
                double matchedDistance = currentPoint | otherCanonicalPoint;
                // The allowed move is a tenth of the connector distance, capped at 0.5 and never
                // below 1000·eps. A distance of 2 gives 0.2, a distance of 10 gives 0.5, and a
                // distance of 0 gives 1000·eps.
                double maxMove = Math.Max(Precision.eps * 1000.0,
                    Math.Min(0.5, maxTransitionConnectorDistance * 0.1));
                // A boundary point farther than the allowed move from the current trim point is
                // rejected, so the trimmed end never jumps along the edge.
                if (matchedDistance > maxMove)
                    return false;
                // The move is also rejected when it widens the gap to the target by more than the
                // allowed move. For example, a gap of 0.05 may grow to at most 0.25 with a limit
                // of 0.2.
                double beforeTargetGap = currentPoint | targetPoint;
                double afterTargetGap = otherCanonicalPoint | targetPoint;
                if (afterTargetGap > beforeTargetGap + maxMove)
                    return false;
                // The matched point is mapped back into the plane's UV, and the returned model
                // point is re-evaluated from it, so both outputs agree on the planar surface.
                sourceUv = sourceFace.Surface.PositionOf(otherCanonicalPoint);
                canonicalPoint = sourceFace.Surface.PointAt(sourceUv);
                return true;
            }
            catch
            {
                // A failure anywhere leaves the outputs at their defaults.
                return false;
            }
        }

        /// <summary>
        /// Records a boundary split for a source-face UV point.  The requests
        /// are collected and applied together later, so that each shared edge
        /// is split once with all of its points.
        /// </summary>
        private static void AddFaceBoundarySplitRequestForIxviTo(
            List<IxviToFaceBoundarySplitRequest> requests,
            Edge edge,
            Face face,
            GeoPoint2D pointOnFace,
            GeoPoint point,
            string label)
        {
            // An edge without a 3-D curve gets no request, because the apply step skips such edges
            // anyway.
            if (requests == null || edge == null || edge.Curve3D == null)
                return;
            // Both the face UV point and the model point are stored. The apply step maps the UV
            // point through the face pcurve first and falls back to projecting the model point.
            requests.Add(new IxviToFaceBoundarySplitRequest
            {
                Edge = edge,
                Face = face,
                PointOnFace = pointOnFace,
                Point = point,
                Label = label
            });
        }

        /// <summary>
        /// Converts a source-face UV point to the edge parameter by way of the
        /// face's pcurve, without projecting the model point onto the 3-D curve.
        /// </summary>
        private static bool TryFindSplitParameterFromFacePcurveForIxviTo(
            Edge edge,
            Face face,
            GeoPoint2D pointOnFace,
            GeoPoint modelPoint,
            double precision,
            out double position,
            out GeoPoint splitPoint)
        {
            // splitPoint starts as the model point, so a false result still reports a usable
            // point.
            position = double.NaN;
            splitPoint = modelPoint;
            // A face with no surface cannot have the UV result checked, so the mapping fails.
            if (edge == null || edge.Curve3D == null || face == null || face.Surface == null)
                return false;
            try
            {
                // The edge's pcurve on this face carries pointOnFace into a curve position.
                ICurve2D pcurve = edge.Curve2D(face);
                if (pcurve == null)
                    return false;

                // PositionOf is tried first, and its result is used when it is finite.
                double uCurve = pcurve.PositionOf(pointOnFace);
                if (double.IsNaN(uCurve) || double.IsInfinity(uCurve))
                {
                    // If PositionOf gives no usable value, each perpendicular foot is tried. The
                    // foot whose surface point is closest to the model point wins and also
                    // replaces pointOnFace for the check below.
                    try
                    {
                        GeoPoint2D[] feet = pcurve.PerpendicularFoot(pointOnFace);
                        if (feet != null && feet.Length > 0)
                        {
                            double best = double.MaxValue;
                            double bestU = double.NaN;
                            GeoPoint2D bestUv = pointOnFace;
                            for (int i = 0; i < feet.Length; ++i)
                            {
                                double cand = pcurve.PositionOf(feet[i]);
                                if (double.IsNaN(cand) || double.IsInfinity(cand))
                                    continue;
                                GeoPoint chk = face.Surface.PointAt(feet[i]);
                                double d = chk | modelPoint;
                                if (d < best)
                                {
                                    best = d;
                                    bestU = cand;
                                    bestUv = feet[i];
                                }
                            }
                            if (!double.IsNaN(bestU) && !double.IsInfinity(bestU))
                            {
                                uCurve = bestU;
                                pointOnFace = bestUv;
                            }
                        }
                    }
                    catch { }
                }

                // With no finite position from either route, the caller falls back to the 3-D
                // projection.
                if (double.IsNaN(uCurve) || double.IsInfinity(uCurve))
                    return false;

                // The pcurve position is clamped to [0, 1] before the orientation flip.
                uCurve = IxviToClamp(uCurve, 0.0, 1.0);

                // The edge parameter follows the edge's own direction: for a
                // face that uses the edge reversed, the pcurve position u
                // becomes 1-u.
                bool edgeIsForward = true;
                // If Forward throws, the edge is taken as forward. On a reversed coedge, a pcurve
                // position of 0.3 becomes edge parameter 0.7.
                try { edgeIsForward = edge.Forward(face); } catch { }
                position = edgeIsForward ? uCurve : 1.0 - uCurve;
                position = IxviToClamp(position, 0.0, 1.0);

                // The split point is taken from the face surface at the UV used. It must lie
                // within 1000·max(precision, eps) of the model point, so a precision of 1e-6
                // allows 1e-3. On failure, splitPoint keeps this surface point, but the caller
                // discards it.
                GeoPoint checkFacePoint = face.Surface.PointAt(pointOnFace);
                splitPoint = checkFacePoint;
                double error = checkFacePoint | modelPoint;
                double tol = Math.Max(precision * 1000.0, Precision.eps * 1000.0);
                if (error > tol)
                    return false;
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Groups all queued requests by edge, turns each into an interior edge parameter with a
        /// vertex, drops near-duplicates, and then splits each edge once with its sorted set of
        /// points. Requests from several faces on the same edge therefore produce a single, shared
        /// split.
        /// </summary>
        private static void ApplyFaceBoundarySplitRequestsForIxviTo(
            List<IxviToFaceBoundarySplitRequest> requests,
            double precision,
            string diagnosticName,
            bool trace)
        {
            // Nothing is queued, so nothing is split.
            if (requests == null || requests.Count == 0)
                return;
            try
            {
                // Each model edge is split once with all corrected points
                // collected from every adjacent trimmed face, so that the
                // faces meet on an actual edge vertex.
                Dictionary<Edge, SortedList<double, Vertex>> pavingsByEdge =
                    new Dictionary<Edge, SortedList<double, Vertex>>();
                // This margin limits how far a 3-D-projected split point may lie from the
                // requested point. It equals 1000·max(precision, eps).
                double endpointMargin = Math.Max(precision * 1000.0, Precision.eps * 1000.0);
                // Only interior parameters are used; the tolerance is kept
                // small so that points close to an edge end still split it.
                double endpointParameterTolerance = 1e-7;
                // Each request is handled on its own, and a failing one only skips itself.
                for (int r = 0; r < requests.Count; ++r)
                {
                    IxviToFaceBoundarySplitRequest request = requests[r];
                    // Null requests, and edges without a 3-D curve, are skipped.
                    Edge edge = request != null ? request.Edge : null;
                    if (edge == null || edge.Curve3D == null)
                        continue;

                    double parameter;
                    GeoPoint checkedPointByFacePcurve;
                    // The face-pcurve route is preferred, because it keeps the split tied to the
                    // face's own UV trim point.
                    bool usedFacePcurve = TryFindSplitParameterFromFacePcurveForIxviTo(
                        edge,
                        request.Face,
                        request.PointOnFace,
                        request.Point,
                        precision,
                        out parameter,
                        out checkedPointByFacePcurve);
                    // The fallback projects the model point onto the 3-D curve. Any exception
                    // drops just this request.
                    if (!usedFacePcurve)
                    {
                        try
                        {
                            parameter = edge.Curve3D.PositionOf(request.Point);
                            checkedPointByFacePcurve = edge.Curve3D.PointAt(parameter);
                        }
                        catch { continue; }
                    }

                    // Only parameters strictly inside (1e-7, 1 − 1e-7) are used, so a request at
                    // 5e-8 or at 0.99999995 adds no vertex at an edge end.
                    if (!double.IsNaN(parameter) && !double.IsInfinity(parameter)
                        && parameter > endpointParameterTolerance
                        && parameter < 1.0 - endpointParameterTolerance)
                    {
                        // A pcurve result has already passed its own distance check. A projected
                        // result is kept only when its curve point is within the margin of the
                        // requested point.
                        double physicalError = checkedPointByFacePcurve | request.Point;
                        if (usedFacePcurve || !(physicalError > endpointMargin))
                        {
                            SortedList<double, Vertex> pavings;
                            // The sorted vertex list for an edge is created on first use, keyed by
                            // edge parameter.
                            if (!pavingsByEdge.TryGetValue(edge, out pavings))
                            {
                                pavings = new SortedList<double, Vertex>();
                                pavingsByEdge.Add(edge, pavings);
                            }
                            // A parameter within 1e-7 of an existing key is treated as the same
                            // point. This avoids a second vertex when two faces request the split,
                            // and avoids the throw SortedList.Add raises on an equal key.
                            bool duplicate = false;
                            foreach (double existing in pavings.Keys)
                            {
                                if (Math.Abs(existing - parameter) <= endpointParameterTolerance)
                                {
                                    duplicate = true;
                                    break;
                                }
                            }
                            if (!duplicate)
                                pavings.Add(parameter, new Vertex(checkedPointByFacePcurve));
                        }
                    }
                }

                // Each edge is split once with all its collected parameters.
                foreach (KeyValuePair<Edge, SortedList<double, Vertex>> item in pavingsByEdge)
                {
                    if (item.Key == null || item.Value == null || item.Value.Count == 0)
                        continue;
                    try
                    {
                        // The returned pieces are used only for the trace. A failing split is
                        // caught per edge, so the remaining edges are still split.
                        Edge[] pieces = item.Key.Split(item.Value, precision);
                        if (trace)
                        {
                            Console.Error.WriteLine("[RoundEdges existing-chain] "
                                + diagnosticName
                                + " boundary split edge="
                                + item.Key.GetHashCode().ToString()
                                + " paves="
                                + item.Value.Count.ToString()
                                + " pieces="
                                + (pieces == null ? 0 : pieces.Length).ToString());
                        }
                    }
                    catch (Exception ex)
                    {
                        // Split failures are visible only through the trace output.
                        if (trace)
                        {
                            Console.Error.WriteLine("[RoundEdges existing-chain] "
                                + diagnosticName
                                + " boundary split failed edge="
                                + item.Key.GetHashCode().ToString()
                                + " "
                                + ex.GetType().Name + ": " + ex.Message);
                        }
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Creates one independent replacement face for a source face whose
        /// selected boundary edges get new curves.  Non-selected boundary
        /// segments are cloned and trimmed where they meet a replaced segment;
        /// short connectors close small remaining gaps.
        ///
        /// Returning null means the whole source-boundary replacement failed.
        /// </summary>
        private static Face MakeFaceReplacingBoundaryCurves2DTrimTransitionsForIxviTo(
            Face sourceFace,
            Dictionary<Edge, ICurve2D> replacements,
            double precision,
            string diagnosticName,
            double maxTransitionConnectorDistance = 0.0,
            List<IxviToFaceBoundarySplitRequest> boundarySplitRequests = null)
        {
            // Without selected edges there is nothing to replace, and the rebuild fails.
            if (sourceFace == null || sourceFace.Surface == null || replacements == null
                || replacements.Count == 0)
                return null;
            try
            {
                // Tracing is enabled only when the environment variable is "1" or "true"
                // (case-insensitive). Failures while reading it leave tracing off.
                bool traceExistingChain = false;
                try
                {
                    string traceValue = Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_CHAIN");
                    traceExistingChain = traceValue == "1" || string.Equals(traceValue, "true", StringComparison.OrdinalIgnoreCase);
                }
                catch { }
                // Writes trace lines to standard error, prefixed with diagnosticName, and swallows
                // any write failure.
                void TraceBoundary(string message)
                {
                    if (!traceExistingChain)
                        return;
                    try
                    {
                        Console.Error.WriteLine("[RoundEdges existing-chain] " + diagnosticName + " " + message);
                    }
                    catch { }
                }

                // The replacement keys are the edges whose segments get new curves.
                List<Edge> selectedEdges = new List<Edge>(replacements.Keys);
                List<IxviToGeneralTangentSegment> orderedSegments;
                HashSet<Edge> selectedEdgeSet;
                // The ordered outer-loop segments must contain every selected edge. If they cannot
                // be built, the face is not rebuilt.
                if (!TryOrderFaceBoundaryLoopContainingEdgesForIxviTo(
                    sourceFace,
                    selectedEdges.ToArray(),
                    out orderedSegments,
                    out selectedEdgeSet))
                {
                    TraceBoundary("boundary loop failed face=" + IxviToFaceBrief(sourceFace));
                    return null;
                }
                int loopCount = orderedSegments.Count;
                // A loop with fewer than three segments cannot form a valid closed border.
                if (loopCount < 3)
                    return null;

                // A planar face accepts the full connector distance; swept,
                // extruded, ruled and cylindrical faces accept a reduced one.
                double effectiveConnectorDistance = 0.0;
                // Connectors stay disabled (distance 0) on surface types not listed here. Swept,
                // extruded, ruled and cylindrical faces get min(limit, max(10000·precision,
                // limit/50)). With a limit of 1.0 and a precision of 1e-6, this gives 0.02; with a
                // limit of 0.1, it gives 0.01.
                if (sourceFace.Surface is PlaneSurface)
                    effectiveConnectorDistance = maxTransitionConnectorDistance;
                else if (sourceFace.Surface is GeneralSweptCurve
                    || sourceFace.Surface is SurfaceOfLinearExtrusion
                    || sourceFace.Surface is RuledSurface
                    || sourceFace.Surface is ICylinder)
                    effectiveConnectorDistance = Math.Min(maxTransitionConnectorDistance,
                        Math.Max(precision * 10000.0,
                            maxTransitionConnectorDistance / 50.0));

                // Traces the loop size, hole count and number of selected edges before any curve
                // is built.
                TraceBoundary("face=" + IxviToFaceBrief(sourceFace)
                    + " loop=" + loopCount
                    + " holes=" + sourceFace.HoleCount
                    + " selected=" + selectedEdgeSet.Count);

                // replacementCurves[i] is the working curve for orderedSegments[i].
                // connectorAfter[i], declared below, is an optional line inserted between segment
                // i and segment i+1.
                ICurve2D[] replacementCurves = new ICurve2D[loopCount];
                // The selected edge curves here are still in the original
                // source face's boundary configuration. Their neighbours are
                // deliberately NOT trimmed until this same original local
                // loop is known to have a replacement curve for every
                // selected segment, so a failed rebuild never leaves a mixed
                // loop behind.
                ICurve2D[] connectorAfter = new ICurve2D[loopCount];
                // Returns true without a connector when both UV points name the same surface
                // point. Otherwise it fails if connectors are disabled, if the model gap exceeds
                // the effective distance, or if slot index already holds a connector. Only one
                // connector is allowed per gap.
                bool TrySetTransitionConnectorAfter(int index, GeoPoint2D start, GeoPoint2D end, string label)
                {
                    if (SameSurfacePoint2DForIxviTo(sourceFace, start, end))
                        return true;
                    if (effectiveConnectorDistance <= 0.0)
                        return false;
                    double modelGap = double.MaxValue;
                    try { modelGap = sourceFace.Surface.PointAt(start) | sourceFace.Surface.PointAt(end); } catch { }
                    if (modelGap > effectiveConnectorDistance)
                        return false;
                    if (connectorAfter[index] != null)
                        return false;
                    connectorAfter[index] = new Line2D(start, end);
                    TraceBoundary("transition connector " + label
                        + " after=" + index.ToString()
                        + " modelGap=" + modelGap.ToString("G17"));
                    return true;
                }
                // In the first pass, selected segments get an oriented copy of their replacement
                // and all others a copy of their current boundary curve. A null anywhere aborts
                // the rebuild before any trimming.
                for (int i = 0; i < loopCount; ++i)
                {
                    IxviToGeneralTangentSegment segment = orderedSegments[i];
                    // A loop with a missing segment or edge cannot be rebuilt.
                    if (segment == null || segment.Edge == null)
                        return null;
                    if (selectedEdgeSet.Contains(segment.Edge)
                        && replacements.TryGetValue(segment.Edge, out ICurve2D replacement))
                    {
                        // Returning null when Clone gives null keeps the loop free of empty slots.
                        ICurve2D clone = replacement.Clone();
                        if (clone == null)
                            return null;
                        // A replacement may be a valid curve whose direction
                        // is opposite to this source-face coedge. That
                        // orientation has to be fixed before a connector
                        // can be attached.
                        OrientReplacementCurve2DForSegmentForIxviTo(
                            sourceFace,
                            segment,
                            clone);
                        // The oriented replacement now runs in this coedge's direction, so its
                        // start and end can be matched with its neighbours.
                        replacementCurves[i] = clone;
                    }
                    else
                        replacementCurves[i] = CloneBoundaryCurve2DForSegmentForIxviTo(sourceFace, segment);
                    // This also catches a boundary copy that could not be made.
                    if (replacementCurves[i] == null)
                        return null;
                }
                // Trim only after a replacement exists for every selected segment.
                for (int i = 0; i < loopCount; ++i)
                {
                    // Selected segments keep their replacement as is; only their unselected
                    // neighbours are trimmed.
                    if (selectedEdgeSet.Contains(orderedSegments[i].Edge))
                        continue;
                    // Neighbours wrap around the loop. With four segments, segment 0 has previous
                    // 3 and next 1.
                    int previous = (i + loopCount - 1) % loopCount;
                    int next = (i + 1) % loopCount;
                    // An end is trimmed only where it touches a selected segment. A segment
                    // between two unselected segments stays untouched.
                    bool trimStart = selectedEdgeSet.Contains(orderedSegments[previous].Edge);
                    bool trimEnd = selectedEdgeSet.Contains(orderedSegments[next].Edge);
                    if (!trimStart && !trimEnd)
                        continue;
                    GeoPoint newStart = GeoPoint.Origin;
                    GeoPoint newEnd = GeoPoint.Origin;
                    // The trim targets are the model points where the adjacent replacement curves
                    // end or begin.
                    if (trimStart)
                        newStart = sourceFace.Surface.PointAt(replacementCurves[previous].EndPoint);
                    if (trimEnd)
                        newEnd = sourceFace.Surface.PointAt(replacementCurves[next].StartPoint);
                    // Uses the effective connector distance for this surface type, so the trim may
                    // keep its end and request a connector.
                    ICurve2D trimmed = TrimBoundaryCurve2DAtFilletTransitionForIxviTo(
                        sourceFace,
                        replacementCurves[i],
                        trimStart,
                        newStart,
                        trimEnd,
                        newEnd,
                        precision,
                        diagnosticName,
                        effectiveConnectorDistance,
                        out bool newStartNeedsConnector,
                        out bool newEndNeedsConnector);
                    // One untrimmable neighbour fails the whole face, leaving no partly rebuilt
                    // loop.
                    if (trimmed == null)
                    {
                        TraceBoundary("trim-transition failed segment=" + i.ToString()
                            + " edgeCurve=" + (replacementCurves[i] == null ? "<null>" : replacementCurves[i].GetType().Name));
                        return null;
                    }
                    if (trimStart)
                    {
                        // If the start could not reach the transition point, it gets
                        // canonicalization, a split request and a connector. Otherwise the two
                        // curves are joined directly.
                        if (newStartNeedsConnector)
                        {
                            // The model point of the kept start is used as the current point for
                            // canonicalization.
                            GeoPoint trimmedStartPoint = sourceFace.Surface.PointAt(trimmed.StartPoint);
                            if (TryCanonicalizePlanarFilletTransitionTrimPointForIxviTo(
                                sourceFace,
                                orderedSegments[i].Edge,
                                newStart,
                                trimmedStartPoint,
                                effectiveConnectorDistance,
                                out GeoPoint2D canonicalStartUv,
                                out GeoPoint canonicalStartPoint))
                            {
                                // Move the start onto the adjacent face's
                                // boundary so that both faces share the split
                                // point requested below.
                                trimmed.StartPoint = canonicalStartUv;
                                trimmedStartPoint = canonicalStartPoint;
                                TraceBoundary("transition connector canonicalized start edge="
                                    + orderedSegments[i].Edge.GetHashCode().ToString());
                            }
                            // The split is requested even when canonicalization fails, using the
                            // trimmed start as it is. The original edge then gains a vertex where
                            // this face now ends.
                            AddFaceBoundarySplitRequestForIxviTo(
                                boundarySplitRequests,
                                orderedSegments[i].Edge,
                                sourceFace,
                                trimmed.StartPoint,
                                trimmedStartPoint,
                                diagnosticName + " start");
                            // The connector goes in the slot after the previous segment, running
                            // from the replacement's end to the trimmed start. Failing to place it
                            // fails the face.
                            if (!TrySetTransitionConnectorAfter(
                                previous,
                                replacementCurves[previous].EndPoint,
                                trimmed.StartPoint,
                                "start"))
                                return null;
                        }
                        else
                        {
                            // The previous replacement's end is moved onto the trimmed start, so
                            // both share one UV point. A setter failure is left for the seam check
                            // below to catch.
                            try { replacementCurves[previous].EndPoint = trimmed.StartPoint; } catch { }
                        }
                    }
                    if (trimEnd)
                    {
                        // The end side mirrors the start side, with the roles of the previous and
                        // next segments swapped.
                        if (newEndNeedsConnector)
                        {
                            // The model point of the kept end is used as the current point for
                            // canonicalization.
                            GeoPoint trimmedEndPoint = sourceFace.Surface.PointAt(trimmed.EndPoint);
                            if (TryCanonicalizePlanarFilletTransitionTrimPointForIxviTo(
                                sourceFace,
                                orderedSegments[i].Edge,
                                newEnd,
                                trimmedEndPoint,
                                effectiveConnectorDistance,
                                out GeoPoint2D canonicalEndUv,
                                out GeoPoint canonicalEndPoint))
                            {
                                // The end now lies on the adjacent face's boundary, so both faces
                                // share the split point requested below.
                                trimmed.EndPoint = canonicalEndUv;
                                trimmedEndPoint = canonicalEndPoint;
                                TraceBoundary("transition connector canonicalized end edge="
                                    + orderedSegments[i].Edge.GetHashCode().ToString());
                            }
                            // As for the start, the split is requested even when canonicalization
                            // fails.
                            AddFaceBoundarySplitRequestForIxviTo(
                                boundarySplitRequests,
                                orderedSegments[i].Edge,
                                sourceFace,
                                trimmed.EndPoint,
                                trimmedEndPoint,
                                diagnosticName + " end");
                            // The end connector uses this segment's own slot i, running from the
                            // trimmed end to the next replacement's start.
                            if (!TrySetTransitionConnectorAfter(
                                i,
                                trimmed.EndPoint,
                                replacementCurves[next].StartPoint,
                                "end"))
                                return null;
                        }
                        else
                        {
                            // The next replacement's start is moved onto the trimmed end. A setter
                            // failure is again left to the seam check.
                            try { replacementCurves[next].StartPoint = trimmed.EndPoint; } catch { }
                        }
                    }
                    // The trimmed curve takes this segment's place in the loop.
                    replacementCurves[i] = trimmed;
                }

                // Builds the final cyclic curve list: each segment in loop order, each followed by
                // its connector if one exists.
                List<ICurve2D> oriented = new List<ICurve2D>();
                for (int i = 0; i < loopCount; ++i)
                {
                    if (replacementCurves[i] == null)
                        return null;
                    bool skipClone = false;
                    // A selected replacement whose model start and end lie within
                    // max(10·precision, 1000·eps) of each other is left out. This is the case when
                    // the fillet curve has collapsed to a point.
                    if (selectedEdgeSet.Contains(orderedSegments[i].Edge)
                        && replacements.ContainsKey(orderedSegments[i].Edge))
                    {
                        try
                        {
                            skipClone = (sourceFace.Surface.PointAt(replacementCurves[i].StartPoint)
                                | sourceFace.Surface.PointAt(replacementCurves[i].EndPoint))
                                <= Math.Max(precision * 10.0, Precision.eps * 1000.0);
                        }
                        catch { skipClone = false; }
                    }
                    // An unselected segment that a trim reduced to a zero-length Line2D next to a
                    // selected segment is left out. This avoids a degenerate edge in the border.
                    bool skipSyntheticSplitVertex = !selectedEdgeSet.Contains(orderedSegments[i].Edge)
                        && replacementCurves[i] is Line2D
                        && replacementCurves[i].Length <= 1e-12
                        && (selectedEdgeSet.Contains(orderedSegments[(i + loopCount - 1) % loopCount].Edge)
                            || selectedEdgeSet.Contains(orderedSegments[(i + 1) % loopCount].Edge));
                    if (!skipClone && !skipSyntheticSplitVertex)
                        oriented.Add(replacementCurves[i]);
                    // A connector is kept even when its segment was skipped.
                    if (connectorAfter[i] != null)
                        oriented.Add(connectorAfter[i]);
                }
                // After skipping, at least three curves must remain to close a border.
                if (oriented.Count < 3)
                    return null;
                // Each seam is checked cyclically, with the last curve's end against the first
                // curve's start.
                for (int i = 0; i < oriented.Count; ++i)
                {
                    ICurve2D previous = oriented[(i + oriented.Count - 1) % oriented.Count];
                    ICurve2D current = oriented[i];
                    if (previous == null || current == null)
                        return null;
                    try
                    {
                        // Shifts the current curve by a surface period where needed, so it starts
                        // near the previous end. Failures are ignored.
                        SurfaceHelper.AdjustPeriodicStartPoint(sourceFace.Surface, previous.EndPoint, current);
                    }
                    catch { }
                    // Any seam that still does not coincide on the surface fails the face, and the
                    // model gap is traced.
                    if (!SameSurfacePoint2DForIxviTo(sourceFace, previous.EndPoint, current.StartPoint))
                    {
                        double gap = double.MaxValue;
                        try { gap = sourceFace.Surface.PointAt(previous.EndPoint) | sourceFace.Surface.PointAt(current.StartPoint); } catch { }
                        TraceBoundary("trim-transition gap segment=" + i.ToString()
                            + " modelGap=" + gap.ToString("G17")
                            + " previous=" + (previous == null ? "<null>" : previous.GetType().Name)
                            + " current=" + (current == null ? "<null>" : current.GetType().Name));
                        return null;
                    }
                    // A periodic surface parameterization can make this seam
                    // differ by an exact surface period or nested-curve
                    // round-off. IxviTo's closed oriented-border list assumes
                    // one coincident endpoint set; normalize it locally without
                    // altering any neighbouring face boundary.
                    current.StartPoint = previous.EndPoint;
                }

                // Builds the outer border from the oriented curve list. A null result fails the
                // face.
                Border border = Border.FromOrientedList(oriented.ToArray());
                if (border == null)
                {
                    TraceBoundary("border creation failed");
                    return null;
                }
                // The new face is built on a Clone of the source surface.
                ISurface surfaceClone = sourceFace.Surface.Clone();
                Face face = Face.MakeFace(surfaceClone, new SimpleShape(border));
                if (face == null)
                {
                    TraceBoundary("Face.MakeFace returned null");
                    return null;
                }
                // The outline edges of the freshly made face are moved over to a new face object,
                // so that face can also take the holes.
                Face copy = Face.Construct();
                Edge[] outline = face.OutlineEdges;
                for (int i = 0; i < outline.Length; ++i)
                    outline[i].ReplaceFace(face, copy);
                // Each hole of the source face is rebuilt from its pcurves on the cloned surface.
                // A missing pcurve or edge fails the face.
                Edge[][] holes = new Edge[sourceFace.HoleCount][];
                for (int i = 0; i < holes.Length; ++i)
                {
                    Edge[] originalHole = sourceFace.HoleEdges(i);
                    holes[i] = new Edge[originalHole.Length];
                    for (int j = 0; j < originalHole.Length; ++j)
                    {
                        ICurve2D pcurve = originalHole[j].Curve2D(sourceFace);
                        if (pcurve == null)
                        {
                            TraceBoundary("hole pcurve missing index=" + i.ToString() + "/" + j.ToString());
                            return null;
                        }
                        holes[i][j] = Edge.MakeEdge(copy, surfaceClone, pcurve.Clone());
                        if (holes[i][j] == null)
                            return null;
                    }
                }
                // The new face gets the cloned surface, the new outline and the rebuilt holes.
                copy.Set(surfaceClone, outline, holes, false, true);
                // If the face fails its consistency check, its orientation is reversed once. A
                // second failure rejects the face.
                if (!copy.CheckConsistency())
                {
                    copy.ReverseOrientation();
                    if (!copy.CheckConsistency())
                    {
                        TraceBoundary("CheckConsistency failed");
                        return null;
                    }
                }
                // Attributes are taken from the source face, and the caller receives a face
                // separate from it.
                copy.CopyAttributes(sourceFace);
                return copy;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Creates a NURBS face whose control grid is taken directly from the
        /// arc points of the ordered sections: u runs along the arc points,
        /// v along the sections. Decreasing u and v degrees are tried until a
        /// consistent face results. The curves at v = 0 and v = 1 are returned
        /// as the start and end section curves.
        /// </summary>
        private static Face MakeExistingFilletAdaptiveSmoothFaceForIxviTo(
            List<IxviToAdaptiveFilletSection> sections,
            int arcPointCount,
            string diagnosticName,
            out ICurve startSectionCurve,
            out ICurve endSectionCurve,
            int preferredVDegree = 0,
            int preferredReverseU = -1)
        {
            // The section curves stay null unless a face is returned.
            startSectionCurve = null;
            endSectionCurve = null;
            // Both directions need at least two control points, so fewer than two sections or arc
            // points fails at once.
            if (sections == null || sections.Count < 2 || arcPointCount < 2)
                return null;
            try
            {
                // The u degrees 3, 2 and 1 are each capped at arcPointCount − 1. With three arc
                // points, the candidates are {2, 2, 1}.
                int[] uDegreeCandidates = new int[] {
                    Math.Min(3, arcPointCount - 1),
                    Math.Min(2, arcPointCount - 1),
                    1
                };
                int[] vDegreeCandidates;
                // A preferred v degree replaces the candidate list with that single degree, capped
                // at sections.Count − 1.
                if (preferredVDegree > 0)
                    vDegreeCandidates = new int[] { Math.Min(preferredVDegree, sections.Count - 1) };
                else
                {
                    vDegreeCandidates = new int[] {
                        Math.Min(3, sections.Count - 1),
                        Math.Min(2, sections.Count - 1),
                        1
                    };
                    try
                    {
                        // Without a preferred degree, a positive integer in this environment
                        // variable replaces the candidates. A value of 5 with four sections
                        // becomes 3.
                        string preferred = Environment.GetEnvironmentVariable("IXVITO_FILLET_SURFACE_VDEGREE");
                        if (int.TryParse(preferred, out int configuredVDegree)
                            && configuredVDegree > 0)
                        {
                            configuredVDegree = Math.Min(configuredVDegree,
                                sections.Count - 1);
                            vDegreeCandidates = new int[] { configuredVDegree };
                        }
                    }
                    catch { }
                }
                // Both u directions, 0 then 1, are tried unless a preferred direction of 0 or 1 is
                // given.
                int firstReverseU = 0;
                int lastReverseU = 1;
                if (preferredReverseU == 0 || preferredReverseU == 1)
                    firstReverseU = lastReverseU = preferredReverseU;
                for (int reverseU = firstReverseU; reverseU <= lastReverseU; ++reverseU)
                {
                    // The control grid has one row per arc point and one column per section, so v
                    // follows the section order.
                    GeoPoint[,] controls = new GeoPoint[arcPointCount, sections.Count];
                    for (int columnIndex = 0; columnIndex < sections.Count; ++columnIndex)
                    {
                        IxviToAdaptiveFilletSection section = sections[columnIndex];
                        // A missing section, or one with a different arc point count, fails the
                        // whole call, not just this attempt.
                        if (section == null || section.ArcPoints == null
                            || section.ArcPoints.Length != arcPointCount)
                            return null;
                        for (int uIndex = 0; uIndex < arcPointCount; ++uIndex)
                        {
                            // With reverseU = 1, the arc points are read last to first.
                            int point = reverseU == 0 ? uIndex : arcPointCount - 1 - uIndex;
                            controls[uIndex, columnIndex] = section.ArcPoints[point];
                        }
                    }
                    // Degrees are tried from highest to lowest, u outer and v inner. The first
                    // consistent face is returned.
                    for (int uCandidate = 0; uCandidate < uDegreeCandidates.Length; ++uCandidate)
                    {
                        if (uDegreeCandidates[uCandidate] < 1)
                            continue;
                        for (int vCandidate = 0; vCandidate < vDegreeCandidates.Length; ++vCandidate)
                        {
                            if (vDegreeCandidates[vCandidate] < 1)
                                continue;
                            // The surface is built directly from the grid with the current
                            // candidate degrees.
                            NurbsSurface surface = new NurbsSurface(controls,
                                uDegreeCandidates[uCandidate], vDegreeCandidates[vCandidate],
                                false, false);
                            ICurve candidateStart = null, candidateEnd = null;
                            try
                            {
                                // FixedV at v = 0 and v = 1 over u from 0 to 1 gives the curves
                                // along the first and last section columns. If extraction fails,
                                // they stay null, but the face can still be returned.
                                candidateStart = surface.FixedV(0.0, 0.0, 1.0);
                                candidateEnd = surface.FixedV(1.0, 0.0, 1.0);
                            }
                            catch { candidateStart = null; candidateEnd = null; }
                            // The face covers the unit parameter rectangle, so the whole surface
                            // is used.
                            Face face = Face.MakeFace(surface, new SimpleShape(Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                            if (face == null)
                                continue;
                            // If the face fails its consistency check, its orientation is reversed
                            // once. A second failure moves on to the next degree pair.
                            if (!face.CheckConsistency())
                            {
                                face.ReverseOrientation();
                                if (!face.CheckConsistency())
                                    continue;
                            }
                            // The section curves are published only for the combination that
                            // yields the returned face.
                            startSectionCurve = candidateStart;
                            endSectionCurve = candidateEnd;
                            // When the arc points were taken in reverse
                            // order, reverse the returned section curves so
                            // they run in the original arc direction.
                            if (reverseU != 0)
                            {
                                try
                                {
                                    if (startSectionCurve != null) startSectionCurve.Reverse();
                                    if (endSectionCurve != null) endSectionCurve.Reverse();
                                }
                                catch { }
                            }
                            // The first consistent face ends the search.
                            return face;
                        }
                    }
                }
                // No direction and degree combination produced a consistent face.
                return null;
            }
            catch (Exception)
            {
                return null;
            }
        }
        #endregion
    }
}
