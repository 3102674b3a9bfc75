/*
 * Rebuilds the 2D parameter curves (pcurves) of one face's boundary loop so that each one, mapped
 * through the face surface, retraces its edge's 3D curve in the direction the edge runs on that
 * face. For each edge a candidate is taken from the first source that succeeds: a hemisphere walk
 * projection, the face's existing pcurve, an exact Coons boundary, a stored surface curve, or a
 * fresh projection. The candidate is then shifted periodically so it starts where the previous
 * edge ended. Joins between consecutive pcurves are checked in 3D and uv, uv gaps that collapse to
 * one pole vertex are recorded, and every edge is re-sampled densely. Once all checks pass, the
 * pcurves are written into the edges, degenerated pole edges are inserted into the face loop where
 * needed, and the face caches are cleared; any rejection returns false through Reject with a trace
 * message.
 */
using System.Collections.Generic;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using Line = RalveLin.GeoObject.Line;
using Plane = RalveLin.Plane;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Expects loop to hold the face's boundary edges in loop order, each bounding this face.
        /// Returns true when the new pcurves were committed. maximumResidual is the largest
        /// dense-sample 3D distance and maximumLoopJoinGap the largest 3D gap at a join, both
        /// measured before any rejection.
        /// </summary>
        private static bool IxviToTryRebuildFacePCurvesForFinalOrientations(Face face, Edge[] loop, out double maximumResidual, out double maximumLoopJoinGap, System.Action<string> trace = null)
        {
            maximumResidual = 0.0;
            maximumLoopJoinGap = 0.0;
            // Local helper that traces the reason together with the surface type and loop length,
            // then returns false so each failure site can be written as "return Reject(...)".
            bool Reject(string reason)
            {
                trace?.Invoke("final pcurve rebuild rejected face=" + (face?.Surface?.GetType().Name ?? "null") + " loop=" + (loop?.Length.ToString() ?? "null") + " reason=" + reason);
                return false;
            }
            // A loop needs at least two edges for the join checks to mean anything.
            if (face?.Surface == null || loop == null || loop.Length < 2)
                return Reject("invalid input");
            // Surface size stays 1.0 when the extent is empty, non-finite, not above eps, or its
            // computation throws.
            double surfaceSize = 1.0;
            try
            {
                BoundingCube extent = face.GetExtent(0.0);
                if (!extent.IsEmpty && double.IsFinite(extent.Size) && extent.Size > Precision.eps) surfaceSize = extent.Size;
            }
            catch { }
            // The 3D tolerance scales with the face size, for example 1.0e-6 for an extent of
            // 1000, but never drops below five times eps. The uv join tolerance is absolute and
            // does not scale.
            double residualTolerance = System.Math.Max(Precision.eps * 5.0, surfaceSize * 1.0e-9);
            double jointTolerance = System.Math.Max(Precision.eps * 5.0, 1.0e-8);
            ICurve2D[] projected = new ICurve2D[loop.Length];
            bool[] forward = new bool[loop.Length];
            bool[] singular = new bool[loop.Length];
            BoundingRect hemisphereDomain = BoundingRect.EmptyBoundingRect;
            ISurface hemisphereWalkSurface = null;
            // Special case for a sphere face bounded by exactly three circular edges.
            if (face.Surface is SphericalSurface && loop.Length == 3 &&
                System.Linq.Enumerable.All(loop, e => e?.Curve3D is Ellipse circle && circle.IsCircle))
            {
                // Each of the 33 samples per edge is taken in face orientation. From the second
                // sample on, u is shifted by whole turns to stay within half a turn of the
                // previous sample. For example, previous.x = 6.2 and value.x = 0.1 gives round(6.1
                // / 6.283) = 1, so value.x becomes 6.383.
                GeoPoint2D previous = GeoPoint2D.Origin;
                bool firstSample = true;
                bool hemisphereCandidate = true;
                foreach (Edge pathEdge in loop)
                {
                    for (int sampleIndex = 0; sampleIndex <= 32; ++sampleIndex)
                    {
                        double parameter = sampleIndex / 32.0;
                        GeoPoint2D value = face.Surface.PositionOf(
                            pathEdge.Curve3D.PointAt(pathEdge.Forward(face) ? parameter : 1.0 - parameter));
                        if (!firstSample)
                            value.x += 2.0 * System.Math.PI *
                                System.Math.Round((previous.x - value.x) / (2.0 * System.Math.PI));
                        hemisphereCandidate &= System.Math.Abs(value.y) < System.Math.PI / 2.0 - 1.0e-6;
                        hemisphereDomain.MinMax(value);
                        previous = value;
                        firstSample = false;
                    }
                }
                // The walk is used only if every sample keeps clear of both poles and the
                // unwrapped u span stays below pi. A clone of the surface is then projected onto,
                // with the sampled rectangle as the domain.
                if (hemisphereCandidate && hemisphereDomain.Width < System.Math.PI)
                    hemisphereWalkSurface = face.Surface.Clone();
            }
            // Each entry holds the join index (the edge the gap follows), the uv end and next
            // start, and the shared vertex at the pole.
            List<(int Join, GeoPoint2D Start, GeoPoint2D End, Vertex Pole)> collapsedJoins = new();
            for (int edgeIndex = 0; edgeIndex < loop.Length; ++edgeIndex)
            {
                Edge edge = loop[edgeIndex];
                // Largest 3D distance over 17 samples between the surface image of the candidate
                // and the edge, taken in face orientation, or the pole position for a singular
                // edge. A null candidate or a throwing evaluation counts as infinite. It reads
                // forward and singular for the current edge, so it is only meaningful after those
                // are set below.
                double PCurveResidual(ICurve2D candidate)
                {
                    if (candidate == null) return double.PositiveInfinity;
                    double error = 0.0;
                    try
                    {
                        for (int i = 0; i <= 16; ++i)
                        {
                            double u = i / 16.0;
                            GeoPoint expected = singular[edgeIndex] ? edge.Vertex1.Position : edge.Curve3D.PointAt(forward[edgeIndex] ? u : 1.0 - u);
                            GeoPoint actual = face.Surface.PointAt(candidate.PointAt(u));
                            error = System.Math.Max(error, expected | actual);
                        }
                    }
                    catch { return double.PositiveInfinity; }
                    return error;
                }
                // Checked by reference, so the edge must name this exact face as its primary or
                // secondary face.
                if (edge == null || (!ReferenceEquals(edge.PrimaryFace, face) && !ReferenceEquals(edge.SecondaryFace, face)))
                    return Reject("edge " + edgeIndex + " is null or not incident to face");
                forward[edgeIndex] = edge.Forward(face);
                // An edge without a 3D curve is treated as a degenerated edge sitting on a pole.
                singular[edgeIndex] = edge.Curve3D == null;
                ICurve2D curve2d;
                try
                {
                    curve2d = null;
                    // When the hemisphere walk applies, its projection is the candidate for every
                    // non-singular edge. Since the later sources run only while curve2d is null,
                    // they are skipped for these edges.
                    if (hemisphereWalkSurface != null && !singular[edgeIndex])
                        curve2d = new ProjectedCurve(edge.Curve3D.Clone(), hemisphereWalkSurface, forward[edgeIndex], hemisphereDomain, 0.0);
                    // A singular edge must start and end on the same vertex and keep its existing
                    // face pcurve. All 33 samples of that pcurve must map onto the pole within
                    // tolerance.
                    if (singular[edgeIndex])
                    {
                        Vertex pole = edge.Vertex1;
                        if (pole == null || edge.Vertex2 == null || !ReferenceEquals(pole, edge.Vertex2))
                            return Reject("singular edge " + edgeIndex + " does not own one shared vertex");
                        curve2d = edge.Curve2D(face)?.Clone();
                        if (curve2d == null)
                            return Reject("singular edge " + edgeIndex + " has no face-local pcurve");
                        double residual = 0.0;
                        for (int i = 0; i <= 32; ++i)
                        {
                            double u = i / 32.0;
                            residual = System.Math.Max(residual, face.Surface.PointAt(curve2d.PointAt(u)) | pole.Position);
                        }
                        if (!double.IsFinite(residual) || residual > residualTolerance)
                            return Reject("singular edge " + edgeIndex + " pcurve residual=" + residual.ToString("G17") + " tolerance=" + residualTolerance.ToString("G17"));
                        trace?.Invoke("final singular pcurve accepted edge=" + edgeIndex + " residual=" + residual.ToString("G17"));
                    }
                    // The face's current pcurve is reused when 33 samples in face orientation
                    // reproduce the 3D curve within tolerance.
                    ICurve2D originalCurve2d = singular[edgeIndex] ? null : edge.Curve2D(face)?.Clone();
                    if (curve2d == null && originalCurve2d != null)
                    {
                        double residual = 0.0;
                        try
                        {
                            for (int i = 0; i <= 32; ++i)
                            {
                                double u = i / 32.0;
                                GeoPoint expected = edge.Curve3D.PointAt(forward[edgeIndex] ? u : 1.0 - u);
                                residual = System.Math.Max(residual, expected | face.Surface.PointAt(originalCurve2d.PointAt(u)));
                            }
                        }
                        catch { residual = double.PositiveInfinity; }
                        if (double.IsFinite(residual) && residual <= residualTolerance)
                        {
                            curve2d = originalCurve2d;
                            trace?.Invoke("final face-local pcurve accepted edge=" + edgeIndex + " residual=" + residual.ToString("G17"));
                        }
                        else
                        {
                            trace?.Invoke("final face-local pcurve rejected edge=" + edgeIndex + " residual=" + residual.ToString("G17"));
                        }
                    }
                    // On a Coons boundary surface, an exact boundary pcurve is tried next.
                    if (curve2d == null && face.Surface is CoonsBoundarySurface coonsForPCurve &&
                        coonsForPCurve.TryGetExactBoundaryPCurve(edge.Curve3D, forward[edgeIndex], residualTolerance,
                            out ICurve2D exactCoonsBoundary, out double exactCoonsResidual))
                    {
                        curve2d = exactCoonsBoundary;
                        trace?.Invoke("final exact Coons boundary pcurve accepted edge=" + edgeIndex + " residual=" + exactCoonsResidual.ToString("G17") + " start=" + curve2d.StartPoint.x.ToString("G17") + "," + curve2d.StartPoint.y.ToString("G17") + " end=" + curve2d.EndPoint.x.ToString("G17") + "," + curve2d.EndPoint.y.ToString("G17"));
                    }
                    // A stored pcurve is tested against the 3D curve in its own parameter
                    // direction, both as-is and reversed. It is flipped when the reversed version
                    // fits better and within tolerance. After that it is reversed once more for an
                    // edge that runs backward on the face. For example, a stored curve that runs
                    // opposite to its edge on a backward edge is reversed twice and ends
                    // unchanged.
                    if (curve2d == null && edge.Curve3D is SurfaceCurve stored)
                    {
                        stored.TryGetPCurveOnSurface(face.Surface, face.Domain, out curve2d);
                        if (curve2d != null)
                        {
                            double storedResidual = 0.0;
                            double reversedResidual = 0.0;
                            try
                            {
                                for (int i = 0; i <= 16; ++i)
                                {
                                    double u = i / 16.0;
                                    GeoPoint expected = edge.Curve3D.PointAt(u);
                                    storedResidual = System.Math.Max(storedResidual, expected | face.Surface.PointAt(curve2d.PointAt(u)));
                                    reversedResidual = System.Math.Max(reversedResidual, expected | face.Surface.PointAt(curve2d.PointAt(1.0 - u)));
                                }
                            }
                            catch { storedResidual = double.PositiveInfinity; reversedResidual = double.PositiveInfinity; }
                            if (reversedResidual < storedResidual && reversedResidual <= residualTolerance)
                            {
                                curve2d.Reverse();
                                storedResidual = reversedResidual;
                            }
                            if (!double.IsFinite(storedResidual) || storedResidual > residualTolerance)
                            {
                                trace?.Invoke("final stored pcurve rejected edge=" + edgeIndex + " residual=" + storedResidual.ToString("G17") + " reverse=" + reversedResidual.ToString("G17"));
                                curve2d = null;
                            }
                            else if (!forward[edgeIndex]) curve2d.Reverse();
                        }
                    }
                    // Last resort is a fresh projection, reversed into face orientation.
                    if (curve2d == null)
                    {
                        curve2d = face.Surface.GetProjectedCurve(edge.Curve3D, 0.0);
                        if (curve2d != null && !forward[edgeIndex]) curve2d.Reverse();
                    }
                    // Whichever candidate was chosen, a Coons surface may swap it for a normalized
                    // boundary pcurve within the same tolerance.
                    if (curve2d != null && face.Surface is CoonsBoundarySurface coons &&
                        coons.TryNormalizeBoundaryPCurve(edge.Curve3D, forward[edgeIndex], curve2d, residualTolerance,
                            out ICurve2D normalized, out double normalizedResidual))
                    {
                        curve2d = normalized;
                        trace?.Invoke("final projected Coons boundary normalized edge=" + edgeIndex + " residual=" + normalizedResidual.ToString("G17") + " start=" + curve2d.StartPoint.x.ToString("G17") + "," + curve2d.StartPoint.y.ToString("G17") + " end=" + curve2d.EndPoint.x.ToString("G17") + "," + curve2d.EndPoint.y.ToString("G17"));
                    }
                }
                catch (System.Exception ex) { return Reject("edge " + edgeIndex + " projection threw " + ex.GetType().Name); }
                if (curve2d == null) return Reject("edge " + edgeIndex + " projection returned null");
                // The unshifted copy is kept so the periodic shift can be undone if it makes the
                // fit worse.
                double beforePeriodic = PCurveResidual(curve2d);
                ICurve2D periodicCandidate = curve2d.Clone();
                try
                {
                    // The first edge is moved into the face domain. Each later edge is moved so
                    // its start lies next to the previous edge's end, which keeps the whole loop
                    // on one periodic sheet. This is why edges must be handled in loop order.
                    if (edgeIndex == 0)
                    {
                        BoundingRect faceDomain = face.Domain;
                        if (!faceDomain.IsEmpty()) SurfaceHelper.AdjustPeriodic(face.Surface, faceDomain, curve2d);
                    }
                    else SurfaceHelper.AdjustPeriodicStartPoint(face.Surface, projected[edgeIndex - 1].EndPoint, curve2d);
                }
                catch (System.Exception ex) { return Reject("edge " + edgeIndex + " periodic adjustment threw " + ex.GetType().Name); }
                double adjustedResidual = PCurveResidual(curve2d);
                double originalResidual = PCurveResidual(periodicCandidate);
                trace?.Invoke("final periodic residual edge=" + edgeIndex + " before=" + beforePeriodic.ToString("G17") + " adjusted=" + adjustedResidual.ToString("G17") + " preserved=" + originalResidual.ToString("G17") + " candidate=" + curve2d.GetType().FullName + " preservedCandidate=" + (periodicCandidate?.GetType().FullName ?? "null"));
                // The shift is undone only when it broke a fit that was within tolerance before.
                if (adjustedResidual > residualTolerance && originalResidual <= residualTolerance)
                {
                    trace?.Invoke("final periodic branch reverted edge=" + edgeIndex + " adjusted=" + adjustedResidual.ToString("G17") + " original=" + originalResidual.ToString("G17"));
                    curve2d = periodicCandidate;
                }
                projected[edgeIndex] = curve2d;
                trace?.Invoke("final pcurve rebuilt edge=" + edgeIndex + " curve=" + (edge.Curve3D?.GetType().Name ?? "Degenerated") + " pcurve=" + curve2d.GetType().Name + " forward=" + forward[edgeIndex] + " start=" + curve2d.StartPoint.x.ToString("G17") + "," + curve2d.StartPoint.y.ToString("G17") + " end=" + curve2d.EndPoint.x.ToString("G17") + "," + curve2d.EndPoint.y.ToString("G17"));
            }
            // Diagnostic pass: it only traces the residual of each chosen pcurve before the joins
            // are handled.
            for (int index = 0; index < projected.Length; ++index)
            {
                double residual = 0.0;
                for (int sample = 0; sample <= 16; ++sample)
                {
                    double u = sample / 16.0;
                    GeoPoint actual = face.Surface.PointAt(projected[index].PointAt(u));
                    GeoPoint expected = singular[index] ? loop[index].Vertex1.Position : loop[index].Curve3D.PointAt(forward[index] ? u : 1.0 - u);
                    residual = System.Math.Max(residual, actual | expected);
                }
                string coonsProjection = string.Empty;
                if (projected[index] is ProjectedCurve diagnosticProjection)
                    coonsProjection = " sourceHash=" + (diagnosticProjection.Curve3D?.GetHashCode().ToString() ?? "null");
                trace?.Invoke("final pcurve pre-join edge=" + index + " residual=" + residual.ToString("G17") + " pcurveHash=" + projected[index].GetHashCode() + coonsProjection);
            }
            // Checks every join, including the wrap from the last edge back to the first.
            for (int index = 0; index < projected.Length; ++index)
            {
                int next = (index + 1) % projected.Length;
                GeoPoint2D expectedEnd = projected[index].EndPoint;
                GeoPoint2D nextStart = projected[next].StartPoint;
                // The next start is brought near the previous end with IxviToAdjustPeriodicNear.
                // Only this local copy is used for the gap measures, and the stored pcurve is not
                // moved.
                nextStart = IxviToAdjustPeriodicNear(face.Surface, expectedEnd, nextStart);
                double point3dGap;
                try { point3dGap = face.Surface.PointAt(expectedEnd) | face.Surface.PointAt(nextStart); }
                catch (System.Exception ex) { return Reject("join " + index + "->" + next + " evaluation threw " + ex.GetType().Name); }
                // Consecutive pcurves must meet in 3D within the size-scaled tolerance, whatever
                // their uv gap.
                if (!double.IsFinite(point3dGap) || point3dGap > residualTolerance)
                    return Reject("join " + index + "->" + next + " 3d gap=" + point3dGap.ToString("G17") + " tolerance=" + residualTolerance.ToString("G17"));
                maximumLoopJoinGap = System.Math.Max(maximumLoopJoinGap, point3dGap);
                double gap = expectedEnd | nextStart;
                trace?.Invoke("final pcurve join face=" + face.Surface.GetType().Name + " join=" + index + "->" + next + " uvGap=" + gap.ToString("G17") + " nextType=" + projected[next].GetType().Name);
                if (!double.IsFinite(gap) || gap > jointTolerance)
                {
                    // A uv gap is only accepted when the bridge between both
                    // points collapses to one 3D point (a pole); such joins get
                    // a degenerated edge below.
                    double jointError = 0.0;
                    // Samples the straight uv bridge at 17 points, all of which must map onto the
                    // 3D point at the end of the previous pcurve.
                    try
                    {
                        GeoPoint expectedPosition = face.Surface.PointAt(expectedEnd);
                        for (int sample = 0; sample <= 16; ++sample)
                        {
                            double t = sample / 16.0;
                            GeoPoint2D bridge = expectedEnd + t * (nextStart - expectedEnd);
                            jointError = System.Math.Max(jointError, face.Surface.PointAt(bridge) | expectedPosition);
                        }
                    }
                    catch { jointError = double.PositiveInfinity; }
                    if (!double.IsFinite(jointError) || jointError > residualTolerance)
                        return Reject("join " + index + "->" + next + " uv gap=" + gap.ToString("G17") + " tolerance=" + jointTolerance.ToString("G17") + " collapsedBridge3d=" + jointError.ToString("G17") + " end=" + expectedEnd.x.ToString("G17") + "," + expectedEnd.y.ToString("G17") + " start=" + nextStart.x.ToString("G17") + "," + nextStart.y.ToString("G17") + " pcurves=" + projected[index].GetType().Name + "/" + projected[next].GetType().Name);
                    trace?.Invoke("final pcurve collapsed join normalized face=" + face.Surface.GetType().Name + " join=" + index + "->" + next + " uvGap=" + gap.ToString("G17") + " collapsedBridge3d=" + jointError.ToString("G17"));
                    // In face orientation, the edge before the gap and the edge after it must
                    // share one vertex, which becomes the pole vertex.
                    Vertex endVertex = loop[index].EndVertex(face);
                    Vertex startVertex = loop[next].StartVertex(face);
                    if (endVertex == null || startVertex == null || !ReferenceEquals(endVertex, startVertex))
                        return Reject("collapsed join " + index + "->" + next + " does not share one topological vertex");
                    collapsedJoins.Add((index, expectedEnd, nextStart, endVertex));
                }
                // Only snap nearly identical uv joins; larger offsets may be an
                // intentional seam translation and are left unchanged.
                if (gap <= Precision.eps * 10.0 && projected[next] is not InterpolatedDualSurfaceCurve.ProjectedCurve)
                    projected[next].StartPoint = expectedEnd;
            }
            // Dense check parameters: every 1/32 step, plus points clustered within 1e-9 and 1e-7
            // of both ends where endpoint mismatches show up.
            double[] parameters = { 0.0, 1.0e-9, 1.0e-7, 0.03125, 0.0625, 0.09375, 0.125, 0.15625, 0.1875, 0.21875, 0.25, 0.28125, 0.3125, 0.34375, 0.375, 0.40625, 0.4375, 0.46875, 0.5, 0.53125, 0.5625, 0.59375, 0.625, 0.65625, 0.6875, 0.71875, 0.75, 0.78125, 0.8125, 0.84375, 0.875, 0.90625, 0.9375, 0.96875, 0.9999999, 0.999999999, 1.0 };
            for (int index = 0; index < loop.Length; ++index)
            {
                for (int sample = 0; sample < parameters.Length; ++sample)
                {
                    double a = parameters[sample];
                    GeoPoint actual, expected;
                    try
                    {
                        actual = face.Surface.PointAt(projected[index].PointAt(a));
                        expected = singular[index] ? loop[index].Vertex1.Position : loop[index].Curve3D.PointAt(forward[index] ? a : 1.0 - a);
                    }
                    catch (System.Exception ex) { return Reject("edge " + index + " parameter=" + a.ToString("G17") + " SameParameter evaluation threw " + ex.GetType().Name); }
                    double residual = actual | expected;
                    if (!double.IsFinite(residual)) return Reject("edge " + index + " parameter=" + a.ToString("G17") + " residual is non-finite");
                    // The maximum is updated before the threshold test, so on rejection it
                    // includes the failing sample.
                    maximumResidual = System.Math.Max(maximumResidual, residual);
                    if (residual > residualTolerance)
                    {
                        trace?.Invoke("final pcurve residual edge=" + index + " t=" + a.ToString("G17") + " value=" + residual.ToString("G17") + " tolerance=" + residualTolerance.ToString("G17") + " curve=" + (loop[index].Curve3D?.GetType().Name ?? "Degenerated") + " pcurve=" + projected[index].GetType().Name);
                        return Reject("edge " + index + " parameter=" + a.ToString("G17") + " residual=" + residual.ToString("G17") + " tolerance=" + residualTolerance.ToString("G17") + " curve=" + (loop[index].Curve3D?.GetType().Name ?? "Degenerated") + " pcurve=" + projected[index].GetType().Name);
                    }
                }
            }
            // Without collapsed joins, the committed loop is the input loop unchanged.
            Edge[] degeneratedEdges = null;
            Edge[] committedLoop = loop;
            if (collapsedJoins.Count > 0)
            {
                // Degenerated edges are only inserted into the face's own
                // boundary loop.
                if (!face.IxviToOwnsLoopReference(loop))
                    return Reject("collapsed joins require the actual face loop reference");
                // Indexed by join, so a pole edge is placed directly after the edge whose end it
                // bridges.
                degeneratedEdges = new Edge[loop.Length];
                List<Edge> createdDegeneratedEdges = new();
                try
                {
                foreach (var join in collapsedJoins)
                {
                    // A throw here, or in the checks below, lands in the cleanup handler, which
                    // disconnects every pole edge built so far.
                    if (degeneratedEdges[join.Join] != null) throw new System.InvalidOperationException("duplicate collapsed join");
                    ICurve2D line2d = new Line2D(join.Start, join.End);
                    // The pole edge has no 3D curve; its pcurve is the uv line from the previous
                    // end to the next start.
                    Edge degenerated = new Edge(null, null, face, line2d, true);
                    // Both ends must come out as the pole vertex. Otherwise the edge is
                    // disconnected before the throw.
                    degenerated.UseVerticesForce(new[] { join.Pole });
                    if (degenerated.Vertex1 == null || degenerated.Vertex2 == null || !ReferenceEquals(degenerated.Vertex1, degenerated.Vertex2) || !ReferenceEquals(degenerated.Vertex1, join.Pole))
                    {
                        degenerated.DisconnectFromVertices();
                        throw new System.InvalidOperationException("degenerated pole edge did not retain its vertex");
                    }
                    degeneratedEdges[join.Join] = degenerated;
                    createdDegeneratedEdges.Add(degenerated);
                }
                // Example: a three-edge loop with a join recorded at index 1 becomes [e0, e1,
                // pole, e2].
                List<Edge> augmented = new(loop.Length + collapsedJoins.Count);
                for (int index = 0; index < loop.Length; ++index)
                {
                    augmented.Add(loop[index]);
                    if (degeneratedEdges[index] != null) augmented.Add(degeneratedEdges[index]);
                }
                committedLoop = augmented.ToArray();
                }
                catch (System.Exception ex)
                {
                    // Disconnection failures are ignored so that cleanup of the remaining edges
                    // continues.
                    foreach (Edge created in createdDegeneratedEdges)
                    {
                        try { created.DisconnectFromVertices(); } catch { }
                    }
                    return Reject("degenerated pole construction threw " + ex.GetType().Name);
                }
            }
            // Commit into the original edge objects so every user of the face
            // sees the same two-dimensional boundary.
            for (int index = 0; index < loop.Length; ++index)
            {
                Edge edge = loop[index];
                // The pcurve goes to the side of the edge that belongs to this face, together with
                // its orientation flag.
                if (ReferenceEquals(edge.PrimaryFace, face)) edge.SetPrimary(face, projected[index], forward[index]);
                else edge.SetSecondary(face, projected[index], forward[index]);
            }
            // The loop is swapped only when pole edges exist. If the swap fails, the created pole
            // edges are disconnected, but the pcurves written just above stay in place.
            if (collapsedJoins.Count > 0 && !face.IxviToReplaceLoopReference(loop, committedLoop))
            {
                if (degeneratedEdges != null)
                {
                    foreach (Edge created in degeneratedEdges)
                        if (created != null) { try { created.DisconnectFromVertices(); } catch { } }
                }
                return Reject("degenerated pole loop commit failed");
            }
            try
            {
                // Cached vertices, memory and area are dropped so they are rebuilt from the new
                // boundary.
                face.ClearVertices();
                face.FreeCachedMemory();
                face.ForceAreaRecalc();
            }
            catch (System.Exception ex) { return Reject("face cache rebuild threw " + ex.GetType().Name); }
            // Traces the number of committed pole edges, one per collapsed join.
            if (collapsedJoins.Count > 0) trace?.Invoke("final degenerated pole edges committed face=" + face.Surface.GetType().Name + " count=" + collapsedJoins.Count);
            return true;
        }
    }
}
