/*
 * Cuts face edges into virtual pieces and commits new outline and hole loops to two faces
 * together, putting the old loops back if anything fails. After a commit each face is finalized:
 * loop vertices are merged, loop order is repaired, vertices are moved toward the points their
 * parameter curves (pcurves) agree on, each edge's 3D curve is refit to its vertices, and vertex
 * uv is synchronized from the pcurves. When a 3D curve and its pcurves disagree too much, the 3D
 * curve is rebuilt on the surface from the stored pcurves. Vertex positions, vertex uv entries and
 * edge curves are changed in place. Most failures come back as false plus a reason string or a
 * TraceThick line, and many exceptions are caught and ignored.
 */
using RalveLin.GeoObject;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Attribute;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using MathNet.Numerics;
using System.Linq;
using System.Text.Json.Serialization;
namespace RalveLin.GeoObject
{
    /// <summary>
    /// 閉じたシェル
    /// </summary>
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Builds an edge on face that covers the [from, to] span of source's 3D curve, with a
        /// trimmed pcurve running from the start vertex's uv to the end vertex's uv. It returns
        /// true with piece left null when the span is too short to keep, so callers must check
        /// piece as well as the result. It returns false with a reason for missing inputs, a
        /// missing pcurve or split vertex, a degenerate pcurve span, or any exception.
        /// </summary>
        private static bool TryCreateVirtualEdgePiece(
            Face face,
            Edge source,
            double from,
            double to,
            IxviToBoundarySplitPaves paves,
            double tolerance,
            out Edge piece,
            out string reason)
        {
            piece = null;
            reason = null;
            if (face == null || source?.Curve3D == null)
            {
                reason = "missing source edge";
                return false;
            }
            try
            {
                // Trims a clone so the source edge's own 3D curve stays intact.
                ICurve pieceCurve = source.Curve3D.Clone();
                pieceCurve.Trim(from, to);
                // Pieces no longer than max(tolerance*0.1, Precision.eps) are dropped as success.
                // For example, tolerance 1e-3 drops anything up to 1e-4 long.
                if (pieceCurve.Length <= Math.Max(tolerance * 0.1, Precision.eps))
                {
                    return true;
                }

                var sourcePCurve = source.Curve2D(face);
                if (sourcePCurve == null)
                {
                    reason = "source edge has no pcurve";
                    return false;
                }
                // Each end reuses a pave vertex or a source end vertex when the parameter falls on
                // one. Otherwise a new vertex is created at that point.
                Vertex v1 = VirtualSplitVertex(face, source, from, paves, true);
                Vertex v2 = VirtualSplitVertex(face, source, to, paves, false);
                if (v1 == null || v2 == null)
                {
                    reason = "could not create split vertices";
                    return false;
                }
                // The vertex's stored uv on the face wins over the raw pcurve point, so the
                // trimmed pcurve ends where the shared vertex already sits in parameter space. The
                // pcurve point is used only when no uv can be found.
                GeoPoint2D expected1 = GetVertexFacePosition(face, v1, sourcePCurve.PointAt(from));
                GeoPoint2D expected2 = GetVertexFacePosition(face, v2, sourcePCurve.PointAt(to));
                double p0 = sourcePCurve.PositionOf(expected1);
                double p1 = sourcePCurve.PositionOf(expected2);
                // PositionOf can return values outside 0..1, and Clamp01 also turns NaN into 0.
                p0 = Clamp01(p0);
                p1 = Clamp01(p1);
                // Both ends projecting to the same place, for example both clamped to 1, would
                // give a zero-length pcurve.
                if (Math.Abs(p0 - p1) <= 1e-10)
                {
                    reason = "degenerate pcurve interval";
                    return false;
                }
                // The pcurve is trimmed with the smaller parameter first. Its direction is then
                // chosen below by endpoint distance, not by the order of from and to.
                ICurve2D pieceP = sourcePCurve.Trim(
                    Math.Min(p0, p1),
                    Math.Max(p0, p1));
                if (pieceP == null)
                {
                    reason = "could not trim pcurve";
                    return false;
                }
                // Compares the summed endpoint distances for both directions. If the swapped
                // direction fits better, the pcurve is reversed so it starts at v1's uv and ends
                // at v2's.
                double keepDistance =
                    (pieceP.StartPoint | expected1) +
                    (pieceP.EndPoint | expected2);
                double reverseDistance =
                    (pieceP.StartPoint | expected2) +
                    (pieceP.EndPoint | expected1);
                if (reverseDistance < keepDistance)
                {
                    pieceP.Reverse();
                }
                // The new edge has face as its only face. Its vertices then record the exact
                // pcurve endpoints as their uv on the face, so later uv lookups match the pcurve.
                piece = new Edge(null, pieceCurve, face, pieceP, true);
                piece.SetVertices(v1, v2);
                v1.AddPositionOnFace(face, pieceP.StartPoint);
                v2.AddPositionOnFace(face, pieceP.EndPoint);
                return true;
            }
            catch (Exception ex)
            {
                reason = $"virtual edge piece exception={ex.GetType().Name}: {ex.Message}";
                return false;
            }
        }

        /// <summary>
        /// Picks the vertex for a split parameter, checking in this order: the start pave, the end
        /// pave, then source's start or end vertex within 1e-7 of 0 or 1. Only when none of these
        /// match is a new vertex made. For example, parameter 0.5000000001 with a start pave at 0.5
        /// returns paves.StartVertex rather than a new vertex.
        /// </summary>
        private static Vertex VirtualSplitVertex(Face face,
            Edge source,
            double parameter,
            IxviToBoundarySplitPaves paves,
            bool preferStart)
        {
            parameter = Clamp01(parameter);
            if (Math.Abs(parameter - Clamp01(paves.StartPave.BoundaryParameter)) <= 1e-7)
            {
                return paves.StartVertex;
            }
            if (Math.Abs(parameter - Clamp01(paves.EndPave.BoundaryParameter)) <= 1e-7)
            {
                return paves.EndVertex;
            }
            // Values near 0 or 1 snap to the source's face-oriented end vertices, so a piece that
            // touches an end of the edge shares the existing vertex.
            if (parameter <= 1e-7)
            {
                return source.StartVertex(face);
            }
            if (parameter >= 1d - 1e-7)
            {
                return source.EndVertex(face);
            }
            // The new vertex's uv comes from the source pcurve if possible, or else from
            // projecting its 3D point onto the surface. If both fail it has no uv on the face, and
            // GetVertexFacePosition then falls back to the caller's point.
            Vertex vertex = new Vertex(source.Curve3D.PointAt(parameter));
            try
            {
                var sourcePCurve = source.Curve2D(face);
                if (sourcePCurve != null)
                {
                    vertex.AddPositionOnFace(face, sourcePCurve.PointAt(parameter));
                }
            }
            catch
            {
                try
                {
                    vertex.AddPositionOnFace(face, face.Surface.PositionOf(vertex.Position));
                }
                catch
                {
                }
            }
            return vertex;
        }

        /// <summary>
        /// Returns the vertex's uv on face by trying three sources in turn: the stored value, then
        /// a projection of the 3D position onto the surface, then fallback. A projected value is
        /// also stored on the vertex, so later lookups skip the projection.
        /// </summary>
        private static GeoPoint2D GetVertexFacePosition(Face face, Vertex vertex, GeoPoint2D fallback)
        {
            if (face == null || vertex == null)
            {
                return fallback;
            }
            try
            {
                return vertex.GetPositionOnFace(face);
            }
            catch
            {
                try
                {
                    GeoPoint2D uv = face.Surface.PositionOf(vertex.Position);
                    vertex.AddPositionOnFace(face, uv);
                    return uv;
                }
                catch
                {
                    return fallback;
                }
            }
        }

        /// <summary>
        /// Adds a parameter, clamped to 0..1, unless one already in the list lies within tolerance,
        /// in which case the existing value is kept. For example, with {0.3} and tolerance 1e-6,
        /// adding 0.3000004 changes nothing. The scan is linear, so each call costs O(n).
        /// </summary>
        private static void AddDistinctParameter(List<double> parameters, double parameter, double tolerance)
        {
            parameter = Clamp01(parameter);
            for (int i = 0; i < parameters.Count; ++i)
            {
                if (Math.Abs(parameters[i] - parameter) <= tolerance)
                {
                    return;
                }
            }
            parameters.Add(parameter);
        }

        /// <summary>
        /// Clamps a value to 0..1 and maps NaN to 0, so a failed projection becomes the start of
        /// the range instead of passing NaN along.
        /// </summary>
        private static double Clamp01(double value)
        {
            if (double.IsNaN(value))
            {
                return 0d;
            }
            if (value < 0d)
            {
                return 0d;
            }
            if (value > 1d)
            {
                return 1d;
            }
            return value;
        }

        /// <summary>
        /// Puts each hole's edge array into a new outer array to keep as a snapshot for restoring.
        /// A null face or a face with no holes gives an empty array, never null.
        /// </summary>
        private static Edge[][] CloneHoleEdges(Face face)
        {
            if (face == null || face.HoleCount == 0)
            {
                return new Edge[0][];
            }
            Edge[][] holes = new Edge[face.HoleCount][];
            for (int i = 0; i < holes.Length; ++i)
            {
                holes[i] = face.HoleEdges(i);
            }
            return holes;
        }

        /// <summary>
        /// Commits new loops to two faces as one step: either both faces pass finalize and
        /// shared-edge validation, or both get their old loops back. Every failure after the
        /// snapshot is turned into an exception, so there is a single restore path. Returns false
        /// with a reason on failure.
        /// </summary>
        private static bool TryCommitVirtualBoundaryTrims(
            Face face1,
            Face face2,
            IxviToVirtualBoundaryTrim trim1,
            IxviToVirtualBoundaryTrim trim2,
            double tolerance,
            string context,
            out string reason)
        {
            reason = null;
            if (face1 == null || face2 == null || trim1 == null || trim2 == null)
            {
                reason = "missing trim commit inputs";
                return false;
            }

            // The old loops are captured before any change, because Set below replaces them.
            Edge[] oldOutline1 = face1.OutlineEdges;
            Edge[][] oldHoles1 = CloneHoleEdges(face1);
            Edge[] oldOutline2 = face2.OutlineEdges;
            Edge[][] oldHoles2 = CloneHoleEdges(face2);
            // These flags record which wire orientation was actually applied, so the restore path
            // reverses only those.
            bool appliedWire1 = false;
            bool appliedWire2 = false;
            bool commitSucceeded = false;
            try
            {
                ApplyWireLoopOrientation(face1, trim1.WireLoop);
                appliedWire1 = true;
                ApplyWireLoopOrientation(face2, trim2.WireLoop);
                appliedWire2 = true;

                // Face2 is set before face1 is finalized, so the shared-edge validation sees both
                // new loops.
                face1.Set(face1.Surface, trim1.Outline, trim1.Holes, false, true);
                face2.Set(face2.Surface, trim2.Outline, trim2.Holes, false, true);
                if (!FinalizeCommittedBoundaryTrimFace(face1, tolerance, context + " face1", out reason))
                {
                    reason = "face1 finalize: " + reason;
                    // Throwing sends control to the catch block. Reason is already filled in, so
                    // the catch keeps this message instead of the exception text.
                    throw new InvalidOperationException(reason);
                }
                if (!FinalizeCommittedBoundaryTrimFace(face2, tolerance, context + " face2", out reason))
                {
                    reason = "face2 finalize: " + reason;
                    throw new InvalidOperationException(reason);
                }
                // Runs only after both faces are finalized, because it checks the two faces
                // against each other.
                if (!TryValidateSharedEdgeReplacement(face1, face2, tolerance, context + " virtual boundary split"))
                {
                    reason = "virtual boundary split validation failed";
                    throw new InvalidOperationException(reason);
                }
                commitSucceeded = true;
                return true;
            }
            catch (Exception ex)
            {
                // A reason set by a failed step is kept. Only unexpected exceptions get a reason
                // built from the exception itself.
                if (string.IsNullOrEmpty(reason))
                {
                    reason = "commit exception=" + ex.GetType().Name + ": " + ex.Message;
                }
                TraceThick(context + " virtual boundary split rollback: " + reason);
                try
                {
                    // Each restore has its own try, so a failure restoring face1 does not stop
                    // face2 or the orientation reversal from running.
                    face1.Set(face1.Surface, oldOutline1, oldHoles1, false, true);
                }
                catch
                {
                }
                try
                {
                    face2.Set(face2.Surface, oldOutline2, oldHoles2, false, true);
                }
                catch
                {
                }
                // Wire orientations are reversed only after the loops are restored, undoing the
                // changes in the reverse order they were made.
                if (appliedWire1)
                {
                    ReverseWireLoopOrientation(face1, trim1.WireLoop);
                }
                if (appliedWire2)
                {
                    ReverseWireLoopOrientation(face2, trim2.WireLoop);
                }
                return false;
            }
            finally
            {
                // Runs after the catch on every failed path. Vertices are cleared only when the
                // commit did not succeed, so a good commit keeps its vertices.
                if (!commitSucceeded)
                {
                    try
                    {
                        face1.ClearVertices();
                    }
                    catch
                    {
                    }
                    try
                    {
                        face2.ClearVertices();
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Brings a freshly set face into a consistent state, in order: join loop vertices, repair
        /// loop order, repair pcurves and 3D curves per loop, sync vertex uv from pcurves, then
        /// check the area. A vertex that won't join, a failed uv sync, an empty area or an
        /// exception returns false with a reason.
        /// </summary>
        private static bool FinalizeCommittedBoundaryTrimFace(
            Face face,
            double tolerance,
            string context,
            out string reason)
        {
            reason = null;
            if (face == null)
            {
                reason = "null face";
                return false;
            }
            try
            {
                // Vertex joining allows ten times the general tolerance. For example, tolerance
                // 1e-4 lets loop ends up to 1e-3 apart be merged.
                double vertexJoinTolerance = tolerance * 10d;
                if (!MergeAdjacentLoopVertices(face, face.OutlineEdges, vertexJoinTolerance))
                {
                    reason = "outline vertices do not join " +
                        DescribeLoopJoinGaps(face, face.OutlineEdges);
                    return false;
                }
                for (int i = 0; i < face.HoleCount; ++i)
                {
                    if (!MergeAdjacentLoopVertices(face, face.HoleEdges(i), vertexJoinTolerance))
                    {
                        reason = "hole vertices do not join " +
                            DescribeLoopJoinGaps(face, face.HoleEdges(i));
                        return false;
                    }
                }
                // The result is ignored: loop order repair is attempted, and any problem that
                // remains shows up in the checks below.
                TryRepairFaceLoopOrder(face);
                RepairFaceLoopPCurvesBeforeFinalize(face, face.OutlineEdges, tolerance, context + " outline", true);
                for (int i = 0; i < face.HoleCount; ++i)
                {
                    RepairFaceLoopPCurvesBeforeFinalize(face, face.HoleEdges(i), tolerance, context + " hole[" + i + "]", true);
                }
                // The uv sync runs after all pcurve repairs, because those repairs may move
                // vertices and rebuild curves.
                if (!BRepFaceLoopValidator.TrySynchronizeFaceVertexUvFromPCurves(face, tolerance, out int syncedUvCount, out var uvReport))
                {
                    TraceFaceLoopEndpointState(face, context + " sync failure");
                    reason = "vertex uv synchronization failed: " + uvReport;
                    return false;
                }
                if (syncedUvCount != 0)
                {
                    TraceThick(context + " synchronized vertex uv from pcurves count=" + syncedUvCount);
                }
                // The area is checked last, because it depends on the repaired loops. A null area
                // counts as empty.
                if (face.Area == null || face.Area.Empty)
                {
                    reason = "face area is empty";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                reason = "finalize exception=" + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Repairs one loop in two passes. First, vertex positions are optionally moved toward
        /// their pcurve ends. Then, for each edge, the gap between the surface points at its pcurve
        /// ends and its vertices is measured, endpoint vertices are adjusted on non-plane surfaces
        /// when a gap is too large, and finally the 3D curve is synced to the vertices. Edges with
        /// no 3D curve, pcurve or end vertex are skipped entirely.
        /// </summary>
        private static void RepairFaceLoopPCurvesBeforeFinalize(
            Face face,
            Edge[] loop,
            double tolerance,
            string context,
            bool allowVertexPositionFromPcurves = true)
        {
            if (face?.Surface == null || loop == null)
            {
                return;
            }
            double pcurveMismatchTolerance = PcurveVertexSyncTolerance(tolerance);
            int synchronizedVertices = 0;
            if (allowVertexPositionFromPcurves)
            {
                synchronizedVertices = SynchronizeLoopVertexPositionsFromFacePCurves(face, loop, tolerance, context);
                if (synchronizedVertices != 0)
                {
                    TraceThick(context + " synchronized vertex positions from pcurves count=" + synchronizedVertices);
                }
            }
            for (int i = 0; i < loop.Length; ++i)
            {
                Edge edge = loop[i];
                // The continue statements inside the try below also skip the final 3D sync, so
                // these edges are left untouched.
                if (edge == null || edge.Curve3D == null)
                {
                    continue;
                }
                try
                {
                    ICurve2D p = edge.Curve2D(face);
                    Vertex startVertex = edge.StartVertex(face);
                    Vertex endVertex = edge.EndVertex(face);
                    if (p == null || startVertex == null || endVertex == null)
                    {
                        continue;
                    }
                    // Gaps are measured in 3D, from the surface point at each pcurve end to the
                    // face-oriented vertex.
                    double start = face.Surface.PointAt(p.StartPoint) | startVertex.Position;
                    double end = face.Surface.PointAt(p.EndPoint) | endVertex.Position;
                    // When both ends already agree, the edge only gets its 3D endpoint sync, and
                    // the repair trace is not written.
                    if (start <= pcurveMismatchTolerance && end <= pcurveMismatchTolerance)
                    {
                        TrySynchronizeEdge3DEndpointsToVertices(edge, tolerance, context + " edge[" + i + "]", face);
                        continue;
                    }
                    // The pcurve and vertices are read again to measure the gaps the repair works
                    // on. Start and end keep the first measurement for the trace below.
                    p = edge.Curve2D(face);
                    if (p == null)
                    {
                        continue;
                    }
                    double startAfterVertexSync = face.Surface.PointAt(p.StartPoint) | edge.StartVertex(face).Position;
                    double endAfterVertexSync = face.Surface.PointAt(p.EndPoint) | edge.EndVertex(face).Position;
                    // Plane surfaces are left out of endpoint vertex adjustment. On them only the
                    // 3D endpoint sync below runs.
                    if (!(face.Surface is PlaneSurface) &&
                        (startAfterVertexSync > pcurveMismatchTolerance || endAfterVertexSync > pcurveMismatchTolerance))
                    {
                        ICurve2D pp = edge.Curve2D(face);
                        if (pp != null)
                        {
                            if (startAfterVertexSync > pcurveMismatchTolerance &&
                                TryAdjustEdgeEndpointVertexToFacePcurve(
                                    face,
                                    edge,
                                    pp,
                                    true,
                                    tolerance,
                                    context + " edge[" + i + "].start",
                                    out double repairedStartGap))
                            {
                                // A gap value is replaced only when the adjustment succeeds, using
                                // the gap it reports. Otherwise the trace shows the old gap.
                                startAfterVertexSync = repairedStartGap;
                            }
                            if (endAfterVertexSync > pcurveMismatchTolerance &&
                                TryAdjustEdgeEndpointVertexToFacePcurve(
                                    face,
                                    edge,
                                    pp,
                                    false,
                                    tolerance,
                                    context + " edge[" + i + "].end",
                                    out double repairedEndGap))
                            {
                                endAfterVertexSync = repairedEndGap;
                            }
                        }
                    }
                    TraceThick(context + " repaired pcurve edge[" + i + "] startGap=" +
                        start.ToString("R") + " -> " + startAfterVertexSync.ToString("R") +
                        " endGap=" + end.ToString("R") + " -> " + endAfterVertexSync.ToString("R"));
                }
                catch (Exception ex)
                {
                    // An exception only skips the pcurve repair. Control still reaches the 3D
                    // endpoint sync below.
                    TraceThick(context + " pcurve repair skipped edge[" + i + "]: " + ex.GetType().Name + ": " + ex.Message);
                }
                TrySynchronizeEdge3DEndpointsToVertices(edge, tolerance, context + " edge[" + i + "]", face);
            }
        }

        /// <summary>
        /// Moves loop vertices to where their pcurve ends land on the surface. Each vertex collects
        /// one sample from every loop edge end that touches it, usually two: the end of one edge
        /// and the start of the next. A vertex is moved only if its samples agree with each other,
        /// the move is larger than the sync tolerance but no larger than the allowed maximum, and
        /// its other incident edges accept the new point. Returns the number of vertices moved.
        /// </summary>
        private static int SynchronizeLoopVertexPositionsFromFacePCurves(
            Face face,
            Edge[] loop,
            double tolerance,
            string context)
        {
            if (face?.Surface == null || loop == null)
            {
                return 0;
            }
            var samples = new Dictionary<Vertex, IxviToLoopVertexPCurveSamples>();
            for (int i = 0; i < loop.Length; ++i)
            {
                Edge edge = loop[i];
                if (edge == null)
                {
                    continue;
                }
                ICurve2D p = null;
                // A pcurve lookup that throws is treated like a missing pcurve, so that edge adds
                // no samples.
                try
                {
                    p = edge.Curve2D(face);
                }
                catch
                {
                }
                if (p == null)
                {
                    continue;
                }
                AddLoopVertexPCurveSample(face, samples, edge.StartVertex(face), p.StartPoint);
                AddLoopVertexPCurveSample(face, samples, edge.EndVertex(face), p.EndPoint);
            }

            int synchronized = 0;
            double allowedDistance = PcurveVertexSyncTolerance(tolerance);
            double surfaceConsistencyTolerance = PcurveSurfaceConsistencyTolerance(tolerance);
            double maxDistance = MaxPcurveVertexAdjustmentDistance(face, tolerance);
            // Edges of this loop count as preferred. Any other edge at a vertex belongs elsewhere
            // and is checked more strictly.
            HashSet<Edge> preferredEdges = new HashSet<Edge>();
            for (int i = 0; i < loop.Length; ++i)
            {
                if (loop[i] != null)
                {
                    preferredEdges.Add(loop[i]);
                }
            }
            foreach (KeyValuePair<Vertex, IxviToLoopVertexPCurveSamples> pair in samples)
            {
                Vertex vertex = pair.Key;
                IxviToLoopVertexPCurveSamples sample = pair.Value;
                if (vertex == null || sample.Points.Count == 0)
                {
                    continue;
                }
                // Samples that spread further apart than the consistency tolerance mean the
                // pcurves disagree about the vertex, so there is no single point to move it to.
                double spread = MaxPointSpread(sample.Points);
                if (spread > surfaceConsistencyTolerance)
                {
                    TraceThick(context + " vertex pcurve sync skipped: endpoint spread=" +
                        spread.ToString("R") + " allowed=" + surfaceConsistencyTolerance.ToString("R"));
                    continue;
                }
                // The target 3D point and the uv stored below are built from all the samples for
                // this vertex.
                GeoPoint target = new GeoPoint(sample.Points.ToArray());
                double gap = vertex.Position | target;
                // Only gaps inside (allowedDistance, maxDistance] lead to a move. Smaller gaps
                // already agree, and larger ones are refused and traced.
                if (gap <= allowedDistance || gap > maxDistance)
                {
                    if (gap > maxDistance)
                    {
                        TraceThick(context + " vertex pcurve sync skipped: gap=" +
                            gap.ToString("R") + " max=" + maxDistance.ToString("R"));
                    }
                    continue;
                }
                if (!CanSynchronizeSharedVertexFromFacePCurves(vertex, face, target, preferredEdges, tolerance, context))
                {
                    continue;
                }
                // The position is changed first. If storing the uv fails, the vertex is still
                // counted as moved.
                vertex.Position = target;
                try
                {
                    vertex.AddPositionOnFace(face, new GeoPoint2D(sample.Uvs.ToArray()));
                }
                catch
                {
                }
                synchronized++;
            }
            return synchronized;
        }

        /// <summary>
        /// Decides whether a vertex shared with other edges may move to target. Every incident
        /// edge's pcurve end on each of its faces must land within the consistency tolerance of
        /// target. An incident edge outside the preferred set whose pcurve could not be checked
        /// blocks any move larger than the sync tolerance. A vertex with no edges may always move,
        /// and one whose edge list cannot be read never moves.
        /// </summary>
        private static bool CanSynchronizeSharedVertexFromFacePCurves(
            Vertex vertex,
            Face preferredFace,
            GeoPoint target,
            HashSet<Edge> preferredEdges,
            double tolerance,
            string context)
        {
            if (vertex == null)
            {
                return false;
            }
            double allowed = PcurveSurfaceConsistencyTolerance(tolerance);
            bool hasExternalEdge = false;
            bool checkedAnyPoint = false;
            Edge[] incidentEdges;
            try
            {
                incidentEdges = vertex.Edges;
            }
            catch
            {
                return false;
            }
            if (incidentEdges == null || incidentEdges.Length == 0)
            {
                return true;
            }
            for (int i = 0; i < incidentEdges.Length; ++i)
            {
                Edge edge = incidentEdges[i];
                if (edge == null)
                {
                    continue;
                }
                bool isPreferred = preferredEdges != null && preferredEdges.Contains(edge);
                if (!isPreferred)
                {
                    hasExternalEdge = true;
                }
                bool checkedThisEdge = false;
                if (!CheckIncidentVertexPCurvePoint(edge, edge.PrimaryFace, vertex, target,
                    allowed, ref checkedAnyPoint, ref checkedThisEdge, context))
                {
                    return false;
                }
                // The secondary face is checked only when it differs from the primary, so the same
                // pcurve end is not checked twice.
                if (!ReferenceEquals(edge.SecondaryFace, edge.PrimaryFace) &&
                    !CheckIncidentVertexPCurvePoint(edge, edge.SecondaryFace, vertex, target,
                        allowed, ref checkedAnyPoint, ref checkedThisEdge, context))
                {
                    return false;
                }
                // Without a pcurve check, an outside edge allows only moves within the sync
                // tolerance, since nothing shows that its geometry would follow.
                if (!isPreferred && !checkedThisEdge)
                {
                    double gap = vertex.Position | target;
                    if (gap > PcurveVertexSyncTolerance(tolerance))
                    {
                        TraceThick(context + " vertex pcurve sync skipped: external edge has no pcurve agreement gap=" +
                            gap.ToString("R"));
                        return false;
                    }
                }
            }
            // Applies the same rule to the vertex as a whole when no incident pcurve end was
            // checked at all.
            if (hasExternalEdge && !checkedAnyPoint)
            {
                double gap = vertex.Position | target;
                if (gap > PcurveVertexSyncTolerance(tolerance))
                {
                    TraceThick(context + " vertex pcurve sync skipped: shared vertex has no incident pcurve agreement gap=" +
                        gap.ToString("R"));
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Checks one edge's pcurve end at vertex against target on face, and returns false only on
        /// a real disagreement or an exception. It returns true when there is nothing to check:
        /// null inputs, face not incident to the edge, no pcurve, or vertex at neither end. The ref
        /// flags are set only when a comparison actually took place.
        /// </summary>
        private static bool CheckIncidentVertexPCurvePoint(
            Edge edge,
            Face face,
            Vertex vertex,
            GeoPoint target,
            double allowed,
            ref bool checkedAny,
            ref bool checkedThisEdge,
            string context)
        {
            if (edge == null || face?.Surface == null || vertex == null)
            {
                return true;
            }
            if (!ReferenceEquals(edge.PrimaryFace, face) && !ReferenceEquals(edge.SecondaryFace, face))
            {
                return true;
            }
            try
            {
                ICurve2D p = edge.Curve2D(face);
                if (p == null)
                {
                    return true;
                }
                // Picks the pcurve end by edge direction on this face. Vertex1 is the pcurve start
                // when forward and the pcurve end otherwise, and Vertex2 the opposite.
                bool forward = edge.Forward(face);
                GeoPoint2D uv;
                if (ReferenceEquals(edge.Vertex1, vertex))
                {
                    uv = forward ? p.StartPoint : p.EndPoint;
                }
                else if (ReferenceEquals(edge.Vertex2, vertex))
                {
                    uv = forward ? p.EndPoint : p.StartPoint;
                }
                else
                {
                    return true;
                }
                GeoPoint surfacePoint = face.Surface.PointAt(uv);
                checkedAny = true;
                checkedThisEdge = true;
                double gap = surfacePoint | target;
                if (gap > allowed)
                {
                    TraceThick(context + " vertex pcurve sync skipped: incident pcurve disagreement gap=" +
                        gap.ToString("R") + " allowed=" + allowed.ToString("R"));
                    return false;
                }
            }
            catch (Exception ex)
            {
                TraceThick(context + " vertex pcurve sync incident check skipped: " +
                    ex.GetType().Name + ": " + ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Records one sample for a vertex: the 3D point the surface gives at uv and the uv itself,
        /// kept in matching lists. If evaluating the surface fails, the sample is dropped without
        /// notice.
        /// </summary>
        private static void AddLoopVertexPCurveSample(
            Face face,
            Dictionary<Vertex, IxviToLoopVertexPCurveSamples> samples,
            Vertex vertex,
            GeoPoint2D uv)
        {
            if (face?.Surface == null || samples == null || vertex == null)
            {
                return;
            }
            try
            {
                GeoPoint p = face.Surface.PointAt(uv);
                if (!samples.TryGetValue(vertex, out IxviToLoopVertexPCurveSamples sample))
                {
                    sample = new IxviToLoopVertexPCurveSamples();
                    samples[vertex] = sample;
                }
                sample.Points.Add(p);
                sample.Uvs.Add(uv);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns the largest pairwise distance, checking all pairs at O(n²) cost, or 0 for fewer
        /// than two points. For example, three collinear points at 0, 1 and 3 give 3.
        /// </summary>
        private static double MaxPointSpread(List<GeoPoint> points)
        {
            if (points == null || points.Count < 2)
            {
                return 0d;
            }
            double max = 0d;
            for (int i = 0; i < points.Count; ++i)
            {
                for (int j = i + 1; j < points.Count; ++j)
                {
                    max = Math.Max(max, points[i] | points[j]);
                }
            }
            return max;
        }

        /// <summary>
        /// Fits an edge's 3D curve to its Vertex1 and Vertex2. A pcurve/3D mismatch rebuild is
        /// tried first and ends the call with true. Otherwise, with gaps within the sync tolerance,
        /// nothing changes and it returns false. Gaps above the adjustment limit force a rebuild
        /// from a pcurve. Smaller gaps are closed by setting the curve endpoints, which is undone
        /// if that makes things worse. Dual-surface curves are then updated, and a last rebuild is
        /// tried if gaps remain. Returns true if either endpoint gap shrank.
        /// </summary>
        private static bool TrySynchronizeEdge3DEndpointsToVertices(Edge edge, double tolerance, string context, Face preferredFace = null)
        {
            if (edge == null || edge.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null)
            {
                return false;
            }
            try
            {
                TraceThick(context + " endpoint gap check start curve=" + edge.Curve3D.GetType().Name);
                // Gaps use the curve's own direction with Vertex1 and Vertex2, not the
                // face-oriented vertices.
                double gap1 = edge.Curve3D.StartPoint | edge.Vertex1.Position;
                double gap2 = edge.Curve3D.EndPoint | edge.Vertex2.Position;
                TraceThick(context + " endpoint gaps start=" + gap1.ToString("R") + " end=" + gap2.ToString("R"));

                double allowedGap = PcurveVertexSyncTolerance(tolerance);
                // This check runs even when the endpoint gaps are small, since a curve can end at
                // its vertices yet still stray from its pcurves.
                if (TryRebuildEdge3DCurveForPcurveMismatch(edge, preferredFace, tolerance, context, out string rebuildReason))
                {
                    double rebuiltGap1 = edge.Curve3D.StartPoint | edge.Vertex1.Position;
                    double rebuiltGap2 = edge.Curve3D.EndPoint | edge.Vertex2.Position;
                    TraceThick(context + " rebuilt curve for pcurve/3d mismatch startGap=" + rebuiltGap1.ToString("R") +
                        " endGap=" + rebuiltGap2.ToString("R"));
                    return true;
                }
                // A null reason means no mismatch was found, so nothing is traced.
                if (!string.IsNullOrEmpty(rebuildReason))
                {
                    TraceThick(context + " pcurve/3d mismatch rebuild skipped: " + rebuildReason);
                }

                if (gap1 <= allowedGap && gap2 <= allowedGap)
                {
                    return false;
                }
                double maxAdjustment = MaxCurveEndpointAdjustmentDistance(edge, tolerance);
                TraceThick(context + " max endpoint adjustment=" + maxAdjustment.ToString("R") +
                    " allowed=" + allowedGap.ToString("R"));
                bool rebuiltFromPcurve = false;
                if (gap1 > maxAdjustment || gap2 > maxAdjustment)
                {
                    TraceThick(context + " large endpoint gap; rebuild from pcurve start");
                    // The preferred-face rebuild is tried first and the automatic face choice
                    // second. The reason reported is from the last attempt. With no preferred
                    // face, the first call returns false at once.
                    if (TryRebuildEdge3DCurveFromFacePCurve(edge, preferredFace, maxAdjustment, out string largeGapReason) ||
                        TryRebuildEdge3DCurveFromFacePCurve(edge, maxAdjustment, out largeGapReason))
                    {
                        rebuiltFromPcurve = true;
                        TraceThick(context + " rebuilt curve from pcurve for large endpoint gap startGap=" + gap1.ToString("R") +
                            " endGap=" + gap2.ToString("R") + " max=" + maxAdjustment.ToString("R"));
                    }
                    else
                    {
                        TraceThick(context + " curve endpoint sync skipped startGap=" + gap1.ToString("R") +
                            " endGap=" + gap2.ToString("R") + " max=" + maxAdjustment.ToString("R") +
                            " rebuild failed: " + largeGapReason);
                        return false;
                    }
                }

                if (!rebuiltFromPcurve)
                {
                    try
                    {
                        // The clone keeps the previous curve so it can be put back if the endpoint
                        // setters make the gaps worse.
                        ICurve originalCurve = edge.Curve3D.Clone();
                        TraceThick(context + " set curve endpoints start");
                        edge.Curve3D.StartPoint = edge.Vertex1.Position;
                        edge.Curve3D.EndPoint = edge.Vertex2.Position;
                        TraceThick(context + " set curve endpoints done");
                        double setGap1 = edge.Curve3D.StartPoint | edge.Vertex1.Position;
                        double setGap2 = edge.Curve3D.EndPoint | edge.Vertex2.Position;
                        // The change is undone only if the summed gap grows by more than
                        // allowedGap. For example, with old gaps 0.001 and 0.002 and allowedGap
                        // 1e-4, it is undone once the new sum exceeds 0.0031.
                        if (setGap1 + setGap2 > gap1 + gap2 + allowedGap)
                        {
                            edge.Curve3D = originalCurve;
                            TraceThick(context + " endpoint setter worsened gaps; restored previous curve startGap=" +
                                setGap1.ToString("R") + " endGap=" + setGap2.ToString("R"));
                            if (TryRebuildEdge3DCurveFromFacePCurve(edge, preferredFace, maxAdjustment, out string regressionReason) ||
                                TryRebuildEdge3DCurveFromFacePCurve(edge, maxAdjustment, out regressionReason))
                            {
                                rebuiltFromPcurve = true;
                                TraceThick(context + " rebuilt curve from pcurve after setter regression");
                            }
                            else
                            {
                                TraceThick(context + " pcurve rebuild after setter regression skipped: " + regressionReason);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        TraceThick(context + " set curve endpoints failed; rebuild from pcurve start");
                        if (!TryRebuildEdge3DCurveFromFacePCurve(edge, preferredFace, maxAdjustment, out string fallbackReason) &&
                            !TryRebuildEdge3DCurveFromFacePCurve(edge, maxAdjustment, out fallbackReason))
                        {
                            TraceThick(context + " curve endpoint sync failed: " + ex.GetType().Name + ": " + ex.Message +
                                "; rebuild failed: " + fallbackReason);
                            return false;
                        }
                        rebuiltFromPcurve = true;
                    }
                }
                // Dual-surface curves shared by two faces are updated from their stored pcurves
                // even after a rebuild, so the curve stays consistent with both faces.
                if (edge.Curve3D is InterpolatedDualSurfaceCurve &&
                    edge.PrimaryFace != null && edge.SecondaryFace != null)
                {
                    try
                    {
                        edge.UpdateInterpolatedDualSurfaceCurve();
                        TraceThick(context + " rebuilt dual curve from stored pcurves after endpoint sync");
                    }
                    catch (Exception ex)
                    {
                        TraceThick(context + " dual pcurve-authority rebuild skipped: " + ex.GetType().Name + ": " + ex.Message);
                    }
                }
                else if (!rebuiltFromPcurve)
                {
                    TraceThick(context + " kept existing pcurves after curve endpoint sync");
                }
                double newGap1 = edge.Curve3D.StartPoint | edge.Vertex1.Position;
                double newGap2 = edge.Curve3D.EndPoint | edge.Vertex2.Position;
                string lateRebuildReason = null;
                // Last attempt: if either gap is still above the sync tolerance, the curve is
                // rebuilt from a pcurve once more.
                if (newGap1 > allowedGap || newGap2 > allowedGap)
                {
                    if (TryRebuildEdge3DCurveFromFacePCurve(edge, preferredFace, maxAdjustment, out lateRebuildReason) ||
                        TryRebuildEdge3DCurveFromFacePCurve(edge, maxAdjustment, out lateRebuildReason))
                    {
                        rebuiltFromPcurve = true;
                        newGap1 = edge.Curve3D.StartPoint | edge.Vertex1.Position;
                        newGap2 = edge.Curve3D.EndPoint | edge.Vertex2.Position;
                        TraceThick(context + " rebuilt curve from pcurve after endpoint sync startGap=" + newGap1.ToString("R") +
                            " endGap=" + newGap2.ToString("R"));
                    }
                    else
                    {
                        TraceThick(context + " late pcurve rebuild skipped: " + lateRebuildReason);
                    }
                }
                TraceThick(context + " synchronized curve endpoints startGap=" + gap1.ToString("R") + " -> " + newGap1.ToString("R") +
                    " endGap=" + gap2.ToString("R") + " -> " + newGap2.ToString("R"));
                // The comparison is against the gaps measured at entry. For example, gap1 going
                // from 0.01 to 0 returns true even if gap2 stayed the same.
                return newGap1 < gap1 || newGap2 < gap2;
            }
            catch (Exception ex)
            {
                TraceThick(context + " curve endpoint sync failed: " + ex.GetType().Name + ": " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Finds the incident face whose pcurve strays furthest from the 3D curve and, if that
        /// distance exceeds the consistency tolerance, rebuilds the 3D curve. An edge with two
        /// distinct faces uses the shared rebuild from both stored pcurves; otherwise a single-face
        /// rebuild is used. Returns false with reason null when no face shows a mismatch, and with
        /// a reason when the rebuild fails.
        /// </summary>
        private static bool TryRebuildEdge3DCurveForPcurveMismatch(
            Edge edge,
            Face preferredFace,
            double tolerance,
            string context,
            out string reason)
        {
            reason = null;
            if (edge?.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null)
            {
                return false;
            }

            double allowed = PcurveSurfaceConsistencyTolerance(tolerance);
            // The preferred face comes first. Since only a strictly larger gap replaces the
            // current one, it wins ties, and listing it twice does no harm.
            Face[] candidates = preferredFace != null
                ? new[] { preferredFace, edge.PrimaryFace, edge.SecondaryFace }
                : new[] { edge.PrimaryFace, edge.SecondaryFace };
            Face worstFace = null;
            double worstGap = 0d;
            for (int i = 0; i < candidates.Length; ++i)
            {
                Face face = candidates[i];
                if (face?.Surface == null)
                {
                    continue;
                }
                ICurve2D p = null;
                try
                {
                    p = edge.Curve2D(face);
                }
                catch
                {
                    p = null;
                }
                if (p == null)
                {
                    continue;
                }
                double gap = MaxPcurveToCurve3DDistance(edge, face, p);
                if (gap > worstGap)
                {
                    worstGap = gap;
                    worstFace = face;
                }
            }
            // A worst gap within allowed means the curves agree, so this returns false with no
            // reason.
            if (worstFace == null || worstGap <= allowed)
            {
                return false;
            }
            double maxAdjustment = MaxCurveEndpointAdjustmentDistance(edge, tolerance);
            TraceThick(context + " pcurve/3d mismatch detected face=" +
                (worstFace.Surface?.GetType().Name ?? "null") + " gap=" + worstGap.ToString("R") + " allowed=" + allowed.ToString("R"));
            if (edge.PrimaryFace != null && edge.SecondaryFace != null &&
                !ReferenceEquals(edge.PrimaryFace, edge.SecondaryFace))
            {
                // Shared seam rebuild may add a small reparameterization error, but
                // the stored pcurves remain authoritative and agree across both faces.
                double sharedTolerance = Math.Max(allowed * 20d, 1e-4);
                // The shared tolerance is max(20*allowed, 1e-4). For example, allowed 1e-6 gives
                // 1e-4, and allowed 1e-5 gives 2e-4.
                if (TryRebuildSharedEdge3DCurveFromStoredPCurves(edge, maxAdjustment, sharedTolerance, out reason))
                {
                    return true;
                }
                reason = "shared pcurve canonical rebuild failed after mismatch gap=" + worstGap.ToString("R") + ": " + reason;
                return false;
            }
            if (TryRebuildEdge3DCurveFromFacePCurve(edge, worstFace, maxAdjustment, out reason) ||
                TryRebuildEdge3DCurveFromFacePCurve(edge, maxAdjustment, out reason))
            {
                return true;
            }
            reason = "single-face pcurve rebuild failed after mismatch gap=" + worstGap.ToString("R") + ": " + reason;
            return false;
        }

        /// <summary>
        /// Rebuilds the 3D curve as a surface curve from whichever incident face's pcurve lands
        /// closest to Vertex1 and Vertex2. Edges between two distinct faces go to the shared
        /// rebuild instead. The rebuilt curve is accepted only if its summed endpoint gap is at
        /// most 2*maxAdjustment; for example, maxAdjustment 0.01 allows a sum up to 0.02.
        /// </summary>
        private static bool TryRebuildEdge3DCurveFromFacePCurve(Edge edge, double maxAdjustment, out string reason)
        {
            reason = null;
            if (edge?.Vertex1 == null || edge.Vertex2 == null)
            {
                reason = "missing edge vertices";
                return false;
            }
            if (edge.PrimaryFace != null && edge.SecondaryFace != null &&
                !object.ReferenceEquals(edge.PrimaryFace, edge.SecondaryFace))
            {
                // With two incident faces, canonicalize through both stored
                // pcurves instead of rebuilding from a single one.
                return TryRebuildSharedEdge3DCurveFromStoredPCurves(edge, maxAdjustment, out reason);
            }
            ICurve rebuilt = null;
            double bestEndpointGap = double.PositiveInfinity;
            // Primary and secondary may be the same face or one may be null. Null faces are
            // skipped, and a repeated face just yields the same candidate again.
            foreach (Face face in new[] { edge.PrimaryFace, edge.SecondaryFace })
            {
                if (face?.Surface == null)
                {
                    continue;
                }
                try
                {
                    ICurve2D p = edge.Curve2D(face)?.Clone();
                    if (p == null)
                    {
                        continue;
                    }
                    // The stored pcurve follows the face's direction, so it is reversed when the
                    // edge runs backward on this face. After that its start corresponds to
                    // Vertex1, as the gap sum assumes.
                    if (!edge.Forward(face))
                    {
                        p.Reverse();
                    }
                    p = MakeIndependentHistoryBatchPCurve(p);
                    ICurve candidate = new SurfaceCurve(face.Surface, p);
                    double candidateGap = (candidate.StartPoint | edge.Vertex1.Position) +
                        (candidate.EndPoint | edge.Vertex2.Position);
                    if (candidateGap < bestEndpointGap)
                    {
                        bestEndpointGap = candidateGap;
                        rebuilt = candidate;
                    }
                }
                catch (Exception ex)
                {
                    // An exception on one face only records its reason and the loop goes on. The
                    // recorded reason is used when no candidate is found.
                    reason = ex.GetType().Name + ": " + ex.Message;
                }
            }
            if (rebuilt == null)
            {
                if (string.IsNullOrEmpty(reason))
                {
                    reason = "no face pcurve could rebuild 3d curve";
                }
                return false;
            }
            if (bestEndpointGap > maxAdjustment * 2d)
            {
                reason = "rebuilt curve endpoint gap too large=" + bestEndpointGap.ToString("R") +
                    " max=" + maxAdjustment.ToString("R");
                return false;
            }
            edge.Curve3D = rebuilt;
            return true;
        }

        /// <summary>
        /// Same as the overload above but uses face's pcurve only. An edge with two distinct faces
        /// still goes to the shared rebuild, whatever face is passed. Missing face, surface or
        /// vertices return false with reason null, so the callers then try the other overload.
        /// </summary>
        private static bool TryRebuildEdge3DCurveFromFacePCurve(Edge edge, Face face, double maxAdjustment, out string reason)
        {
            reason = null;
            if (face?.Surface == null || edge?.Vertex1 == null || edge.Vertex2 == null)
            {
                return false;
            }
            if (edge.PrimaryFace != null && edge.SecondaryFace != null &&
                !object.ReferenceEquals(edge.PrimaryFace, edge.SecondaryFace))
            {
                // A caller may prefer one incident face, but a canonical seam has
                // two incident pcurves and must honor both of them.
                return TryRebuildSharedEdge3DCurveFromStoredPCurves(edge, maxAdjustment, out reason);
            }
            try
            {
                ICurve2D p = edge.Curve2D(face)?.Clone();
                if (p == null)
                {
                    reason = "preferred face has no pcurve";
                    return false;
                }
                if (!edge.Forward(face))
                {
                    p.Reverse();
                }
                p = MakeIndependentHistoryBatchPCurve(p);
                ICurve rebuilt = new SurfaceCurve(face.Surface, p);
                double gap = (rebuilt.StartPoint | edge.Vertex1.Position) +
                    (rebuilt.EndPoint | edge.Vertex2.Position);
                // A preferred-face curve that lands far from the vertices is refused and the edge
                // keeps its old curve, so callers can still try the other faces.
                if (gap > maxAdjustment * 2d)
                {
                    reason = "preferred rebuilt curve endpoint gap too large=" + gap.ToString("R") +
                        " max=" + maxAdjustment.ToString("R");
                    return false;
                }
                edge.Curve3D = rebuilt;
                return true;
            }
            catch (Exception ex)
            {
                reason = ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Calls the four-argument shared rebuild with 0d as its third argument. The mismatch path
        /// passes its computed sharedTolerance instead.
        /// </summary>
        private static bool TryRebuildSharedEdge3DCurveFromStoredPCurves(Edge edge, double maxAdjustment, out string reason)
        {
            return TryRebuildSharedEdge3DCurveFromStoredPCurves(edge, maxAdjustment, 0d, out reason);
        }
    }
}
