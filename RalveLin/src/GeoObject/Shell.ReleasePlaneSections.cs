/*
 * Replaces an open boundary edge of an inner face with a section edge that lies on a release
 * plane, then re-trims that face's outline or hole loop. TrySelectReleasePlaneSectionCandidate
 * filters and scores section candidates. TryAdoptReleasePlaneSectionEdge tries three routes in
 * turn: a pave-based virtual boundary trim on the given candidate, the same trim on candidates
 * from a fresh surface intersection with the support face, and a rebuilt wire loop. Every route
 * that changes the face first keeps its outline, holes and section geometry and restores them when
 * a later step fails. The remaining methods build a planar support face, project guides, test
 * plane contact and write traces.
 */
#nullable disable

using RalveLin.Attribute;
using RalveLin.Curve2D;
using MathNet.Numerics.LinearAlgebra.Double;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Gets a 2D curve for curve3D on the face's surface. Projection comes first; the sampled
        /// polyline is tried only when projection throws, returns null, or measures no gap below
        /// infinity. gap receives the measured gap of the returned curve, or stays +infinity when
        /// null is returned.
        /// </summary>
        private static RalveLin.Curve2D.ICurve2D TryRebuildGuidePCurveFromCurrentFace(Face face, ICurve curve3D, double precision, out double gap)
        {
            // Starting at +infinity lets each attempt accept any finite measured gap, and it
            // leaves the infinite value in place when nothing is returned.
            gap = double.PositiveInfinity;
            if (face?.Surface == null || curve3D == null)
            {
                return null;
            }

            try
            {
                var projected = face.Surface.GetProjectedCurve(curve3D, precision);
                var projectedGap = MeasureFaceCurveGap(face, curve3D, projected);
                if (projected != null && projectedGap < gap)
                {
                    gap = projectedGap;
                    return projected;
                }
            }
            catch
            {
            }

            try
            {
                // 33 samples at t = i/32 cover both curve ends. For example, i = 16 gives t = 0.5,
                // the midpoint, and i = 32 gives t = 1, the end point. Each sample is mapped into
                // the surface's uv space with PositionOf.
                var points = new GeoPoint2D[33];
                for (int i = 0; i <= 32; i++)
                {
                    double t = i / 32.0;
                    points[i] = face.Surface.PositionOf(curve3D.PointAt(t));
                }
                var polyline = RalveLin.Curve2D.Polyline2D.MakePolyline2D(points);
                var polylineGap = MeasureFaceCurveGap(face, curve3D, polyline);
                if (polyline != null && polylineGap < gap)
                {
                    gap = polylineGap;
                    return polyline;
                }
            }
            catch
            {
            }

            // Both attempts threw or gave no usable curve; gap is still +infinity here.
            return null;
        }

        /// <summary>
        /// Builds a planar face on the given plane, large enough to hold the uv projections of the
        /// outer and inner open edges plus a margin. Returns null when no edge adds a point, when
        /// the inflated rectangle is still no wider or taller than precision, or when anything
        /// throws. An exception is traced before null is returned.
        /// </summary>
        private static Face MakeReleaseSupportPlaneFace(Plane plane, Edge[] outerOpenEdges, Edge[] innerOpenEdges, double wallThickness, double precision)
        {
            try
            {
                var surface = new PlaneSurface(plane);
                var bounds = BoundingRect.EmptyBoundingRect;
                AddProjectedEdgeBounds(surface, outerOpenEdges, ref bounds);
                AddProjectedEdgeBounds(surface, innerOpenEdges, ref bounds);
                if (bounds.IsEmpty())
                {
                    return null;
                }

                // The margin is the largest of four times the wall thickness, 5% of the rectangle
                // size (size taken as at least 1), and 1000 times precision. Example:
                // wallThickness 2, size 100 and precision 0.001 give max(8, 5) = 8, then max(8, 1)
                // = 8.
                double inflate = Math.Max(Math.Abs(wallThickness) * 4.0, Math.Max(bounds.Size, 1.0) * 0.05);
                inflate = Math.Max(inflate, precision * 1000.0);
                bounds.Inflate(inflate);
                // This test runs after inflation, so it rejects only rectangles that stay thin
                // even with the margin added.
                if (bounds.Width <= precision || bounds.Height <= precision)
                {
                    return null;
                }

                return Face.MakeFace(surface, bounds);
            }
            catch (Exception ex)
            {
                TraceThick("MakeThick rim outer-plane release support face failed: " + ex.GetType().Name + ": " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Widens bounds by the plane uv positions of the start, middle and end of each edge's 3D
        /// curve. Only those three samples are used, so the rectangle covers those points and not
        /// every point of a curved edge. Null edges or curves are skipped.
        /// </summary>
        private static void AddProjectedEdgeBounds(PlaneSurface surface, Edge[] edges, ref BoundingRect bounds)
        {
            if (surface == null || edges == null)
            {
                return;
            }

            for (int i = 0; i < edges.Length; i++)
            {
                var curve = edges[i]?.Curve3D;
                if (curve == null)
                {
                    continue;
                }

                // A throwing edge is skipped on its own, and the points of the other edges still
                // count.
                try
                {
                    bounds.MinMax(surface.PositionOf(curve.StartPoint));
                    bounds.MinMax(surface.PositionOf(curve.PointAt(0.5)));
                    bounds.MinMax(surface.PositionOf(curve.EndPoint));
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Treats an edge as lying on the plane when its start, parameter-0.5 point and end each
        /// lie within tolerance of the plane. This is a three-point test, so points between those
        /// samples are not checked. A missing curve or an exception counts as off the plane.
        /// </summary>
        private static bool EdgeCurveIsOnPlane(Edge edge, Plane plane, double tolerance)
        {
            if (edge?.Curve3D == null)
            {
                return false;
            }

            try
            {
                return Math.Abs(plane.Distance(edge.Curve3D.StartPoint)) <= tolerance &&
                    Math.Abs(plane.Distance(edge.Curve3D.PointAt(0.5))) <= tolerance &&
                    Math.Abs(plane.Distance(edge.Curve3D.EndPoint)) <= tolerance;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// The "R" format writes each coordinate so that it reads back to the same double, which
        /// keeps traced points comparable.
        /// </summary>
        private static string FormatTracePoint(GeoPoint point)
        {
            return point.x.ToString("R") + "," + point.y.ToString("R") + "," + point.z.ToString("R");
        }

        /// <summary>
        /// Makes a straight line between the orthogonal projections of source's endpoints onto the
        /// plane, so any curvature of source is dropped. Returns null for a null source, for
        /// projected endpoints closer than Precision.eps, or when an exception is thrown.
        /// </summary>
        private static ICurve MakePlaneProjectedGuide(Plane plane, ICurve source)
        {
            if (source == null)
            {
                return null;
            }

            try
            {
                // The normal is normalized so that the plane distance times it is a displacement
                // of exactly that length. For example, with normal (0,0,1), a point at distance 3
                // moves down by 3 along z.
                var normal = plane.Normal.Normalized;
                var start = source.StartPoint - (plane.Distance(source.StartPoint) * normal);
                var end = source.EndPoint - (plane.Distance(source.EndPoint) * normal);
                return (start | end) <= Precision.eps ? null : Line.MakeLine(start, end);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Picks the candidate that is attached to innerFace and lies on the plane, is longer than
        /// edgeTolerance, and has both ends within endpointTolerance of an endpoint of an on-plane
        /// open edge. Among those, the lowest score wins. Returns false with null outputs when no
        /// candidate qualifies or an input list is null.
        /// </summary>
        private static bool TrySelectReleasePlaneSectionCandidate(
            List<BRepSectionEdgeCandidate> candidates,
            Face innerFace,
            Plane plane,
            Edge[] innerOpenEdges,
            double precision,
            out BRepSectionEdgeCandidate selectedCandidate,
            out Edge selected,
            out double selectedScore)
        {
            selectedCandidate = null;
            selected = null;
            // MaxValue lets the first qualifying score always replace it.
            selectedScore = double.MaxValue;
            if (candidates == null || innerFace == null || innerOpenEdges == null)
            {
                return false;
            }

            // Example: precision 1e-6 gives an edgeTolerance of max(5e-5, 1e-5) = 5e-5 and an
            // endpointTolerance of max(5e-4, 0.02) = 0.02. The 0.02 floor keeps the endpoint check
            // loose at small precisions.
            double edgeTolerance = Math.Max(precision * 50.0, 0.00001);
            double endpointTolerance = Math.Max(precision * 500.0, 0.02);
            for (int i = 0; i < candidates.Count; i++)
            {
                var candidate = candidates[i]?.Edge;
                if (candidate?.Curve3D == null ||
                    (candidate.PrimaryFace != innerFace && candidate.SecondaryFace != innerFace) ||
                    !EdgeCurveIsOnPlane(candidate, plane, edgeTolerance) ||
                    candidate.Curve3D.Length <= edgeTolerance)
                {
                    continue;
                }

                double startGap = MinDistanceToPlanarOpenEdgeEndpoint(candidate.Curve3D.StartPoint, innerOpenEdges, plane, edgeTolerance);
                double endGap = MinDistanceToPlanarOpenEdgeEndpoint(candidate.Curve3D.EndPoint, innerOpenEdges, plane, edgeTolerance);
                // A gap of double.MaxValue, meaning no on-plane open edge was found, is always
                // above the tolerance, so such a candidate is rejected here.
                if (startGap > endpointTolerance || endGap > endpointTolerance)
                {
                    TraceThick("MakeThick rim outer-plane release section candidate endpoint rejected startGap=" +
                        startGap.ToString("R") + " endGap=" + endGap.ToString("R") +
                        " tolerance=" + endpointTolerance.ToString("R") +
                        " curve=" + (candidate.Curve3D?.GetType().Name ?? "null") +
                        " start=" + FormatTracePoint(candidate.Curve3D.StartPoint) +
                        " mid=" + FormatTracePoint(candidate.Curve3D.PointAt(0.5)) +
                        " end=" + FormatTracePoint(candidate.Curve3D.EndPoint));
                    continue;
                }

                double midDistance = Math.Abs(plane.Distance(candidate.Curve3D.PointAt(0.5)));
                // The surface gap is weighted tenfold. Example: startGap 0.001, endGap 0.002,
                // midDistance 0 and MaxSurfaceGap 0.0005 give 0.003 + 0.005 = 0.008.
                double score = startGap + endGap + midDistance + (candidates[i].MaxSurfaceGap * 10.0);
                // The comparison is strict, so of two equal scores the earlier candidate is kept.
                if (score < selectedScore)
                {
                    selectedCandidate = candidates[i];
                    selected = candidate;
                    selectedScore = score;
                }
            }

            return selected != null;
        }

        /// <summary>
        /// Returns the smallest distance from point to the start or end of any open edge that lies
        /// on the plane within planeTolerance. Returns double.MaxValue when edges is null or no
        /// edge qualifies. Edges that throw are skipped.
        /// </summary>
        private static double MinDistanceToPlanarOpenEdgeEndpoint(GeoPoint point, Edge[] edges, Plane plane, double planeTolerance)
        {
            double minimum = double.MaxValue;
            if (edges == null)
            {
                return minimum;
            }

            for (int i = 0; i < edges.Length; i++)
            {
                var edge = edges[i];
                if (edge?.Curve3D == null || !EdgeCurveIsOnPlane(edge, plane, planeTolerance))
                {
                    continue;
                }

                try
                {
                    minimum = Math.Min(minimum, point | edge.Curve3D.StartPoint);
                    minimum = Math.Min(minimum, point | edge.Curve3D.EndPoint);
                }
                catch
                {
                }
            }

            return minimum;
        }

        /// <summary>
        /// Passes the candidate's edge together with the candidate, so the pave-based virtual trim
        /// can use the candidate's boundary paves.
        /// </summary>
        private static bool TryAdoptReleasePlaneSectionEdge(
            Face innerFace,
            Edge oldOpenEdge,
            BRepSectionEdgeCandidate candidate,
            double precision)
        {
            return TryAdoptReleasePlaneSectionEdge(innerFace, oldOpenEdge, candidate?.Edge, candidate, precision);
        }

        /// <summary>
        /// No candidate is passed, so the first virtual trim attempt fails with "missing virtual
        /// trim inputs". Adoption then relies on the surface-intersection trim and the wire
        /// rebuild.
        /// </summary>
        private static bool TryAdoptReleasePlaneSectionEdge(
            Face innerFace,
            Edge oldOpenEdge,
            Edge section,
            double precision)
        {
            return TryAdoptReleasePlaneSectionEdge(innerFace, oldOpenEdge, section, null, precision);
        }

        /// <summary>
        /// Makes section part of innerFace's boundary in place of oldOpenEdge. Section must be
        /// attached to innerFace. The virtual trim routes are tried first and return at once on
        /// success. Otherwise the pre-trim section state is restored and a wire loop is built and
        /// committed, with full rollback on any failure after the wire is built.
        /// </summary>
        private static bool TryAdoptReleasePlaneSectionEdge(
            Face innerFace,
            Edge oldOpenEdge,
            Edge section,
            BRepSectionEdgeCandidate candidate,
            double precision)
        {
            if (innerFace == null || oldOpenEdge == null || section?.Curve3D == null)
            {
                return false;
            }

            if (section.PrimaryFace != innerFace && section.SecondaryFace != innerFace)
            {
                return false;
            }

            // Example: precision 1e-6 gives a tolerance of 1e-4, and precision 1e-8 gives the 1e-5
            // floor.
            double tolerance = Math.Max(precision * 100.0, 0.00001);
            // The support face is read before the rebuild call. It is read again afterwards only
            // when that first read gave null.
            var supportFace = OtherFace(section, innerFace);
            TryRebuildExistingSectionPieceFromStoredPCurves(section, tolerance, "MakeThick rim outer-plane release section");
            supportFace = supportFace ?? OtherFace(section, innerFace);

            section.Owner = innerFace;

            // The snapshot is taken before the virtual trim. TryPrepareReleaseSectionFromPaves can
            // replace the section's curve, vertices and pcurves before a later step of that route
            // fails.
            var preTrimVertex1 = section.Vertex1;
            var preTrimVertex2 = section.Vertex2;
            var preTrimCurve3D = section.Curve3D;
            // The virtual trim also replaces the section's pcurves on both faces, so they are kept
            // for the restore below as well.
            var preTrimInnerCurve2D = section.Curve2D(innerFace);
            // The orientation flag is recorded only when a pcurve exists; otherwise it is false
            // and is not used by the restore.
            bool preTrimInnerForward = preTrimInnerCurve2D != null && section.Forward(innerFace);
            var preTrimSupportCurve2D = supportFace != null ? section.Curve2D(supportFace) : null;
            bool preTrimSupportForward = preTrimSupportCurve2D != null && section.Forward(supportFace);
            string virtualTrimReason;
            // On success the face is already committed and the restore below is not run.
            if (TryAdoptReleasePlaneSectionByVirtualBoundaryTrim(innerFace, oldOpenEdge, section, supportFace, candidate, tolerance, out virtualTrimReason))
            {
                return true;
            }

            TraceThick("MakeThick rim outer-plane release section virtual trim skipped: " + virtualTrimReason);

            // Puts back the curve, the vertices (only when both were present) and the pcurves on
            // each face the section is still attached to, so the wire rebuild starts from the
            // untrimmed section. Exceptions leave whatever was restored so far.
            try
            {
                section.Curve3D = preTrimCurve3D;
                if (preTrimVertex1 != null && preTrimVertex2 != null)
                {
                    section.SetVertices(preTrimVertex1, preTrimVertex2);
                }
                if (preTrimInnerCurve2D != null && section.PrimaryFace == innerFace) section.SetPrimary(innerFace, preTrimInnerCurve2D, preTrimInnerForward);
                else if (preTrimInnerCurve2D != null && section.SecondaryFace == innerFace) section.SetSecondary(innerFace, preTrimInnerCurve2D, preTrimInnerForward);
                if (preTrimSupportCurve2D != null && section.PrimaryFace == supportFace) section.SetPrimary(supportFace, preTrimSupportCurve2D, preTrimSupportForward);
                else if (preTrimSupportCurve2D != null && section.SecondaryFace == supportFace) section.SetSecondary(supportFace, preTrimSupportCurve2D, preTrimSupportForward);
            }
            catch
            {
            }

            bool outline;
            int holeIndex;
            BRepWire2DLoop wire;
            string reason;
            // outline tells whether the new loop replaces the outline or the hole at holeIndex.
            if (!TryBuildReleasePlaneSectionWire(innerFace, oldOpenEdge, section, supportFace, tolerance,
                out outline, out holeIndex, out wire, out reason))
            {
                TraceThick("MakeThick rim outer-plane release section wire rebuild failed: " + reason);
                return false;
            }

            // These values are what the rollback below restores. The section fields are
            // overwritten once the loop's own section edge is known.
            var oldOutline = innerFace.OutlineEdges;
            var oldHoles = CloneHoleEdges(innerFace);
            var oldSection = section;
            var oldVertex1 = section.Vertex1;
            var oldVertex2 = section.Vertex2;
            var oldCurve3D = section.Curve3D;
            bool orientationApplied = false;

            try
            {
                // Works on a copy of the wire's edge array; the Edge objects themselves are
                // shared. A loop of fewer than two edges cannot close and is rejected.
                var loop = wire.Edges.Clone() as Edge[];
                var holeEdges = CloneHoleEdges(innerFace);
                if (loop == null || loop.Length < 2)
                {
                    reason = "selected release loop is degenerate";
                    throw new InvalidOperationException(reason);
                }

                // The loop may hold another edge object standing for the section. When one is
                // found, it is the edge that is detached, checked and restored on rollback;
                // otherwise the original section is used.
                var committedSection = FindReleaseSectionEdgeInLoop(innerFace, loop, section, tolerance) ?? section;
                oldSection = committedSection;
                oldVertex1 = committedSection.Vertex1;
                oldVertex2 = committedSection.Vertex2;
                oldCurve3D = committedSection.Curve3D;

                // After detaching, innerFace must be the primary face of the section edge, or the
                // commit is rolled back.
                DetachReleaseSupportFace(committedSection, innerFace, supportFace);
                if (committedSection.PrimaryFace != innerFace)
                {
                    reason = "release section is not owned by the inner face after support detach";
                    throw new InvalidOperationException(reason);
                }

                // The flag makes the rollback reverse the orientation only when it was actually
                // applied.
                ApplyWireLoopOrientation(innerFace, wire);
                orientationApplied = true;

                // Join vertices are first snapped from the pcurves, then adjacent vertices are
                // merged with ten times the tolerance. For example, a tolerance of 1e-4 merges
                // within 1e-3.
                if (!TrySnapSectionLoopJoinVerticesFromPCurves(innerFace, loop, committedSection, tolerance, "MakeThick rim outer-plane release section", out reason))
                {
                    throw new InvalidOperationException(reason);
                }

                if (!MergeAdjacentLoopVertices(innerFace, loop, tolerance * 10.0))
                {
                    reason = "release section wire vertices do not join " + DescribeLoopJoinGaps(innerFace, loop);
                    throw new InvalidOperationException(reason);
                }

                if (outline)
                {
                    innerFace.Set(innerFace.Surface, loop, holeEdges, false, true);
                }
                else
                {
                    // A hole loop needs a valid index into the face's current holes; anything else
                    // rolls back.
                    if (holeIndex < 0 || holeIndex >= holeEdges.Length)
                    {
                        reason = "invalid release section hole index";
                        throw new InvalidOperationException(reason);
                    }

                    holeEdges[holeIndex] = loop;
                    innerFace.Set(innerFace.Surface, oldOutline, holeEdges, false, true);
                }

                // Loop order and pcurves are repaired, vertex uv is synchronized from the pcurves,
                // and the face is validated. Any failure throws into the rollback.
                TryRepairFaceLoopOrder(innerFace);
                RepairFaceLoopPCurvesBeforeFinalize(innerFace, outline ? innerFace.OutlineEdges : innerFace.HoleEdges(holeIndex), tolerance, "MakeThick rim outer-plane release section", true);

                bool synchronized = BRepFaceLoopValidator.TrySynchronizeFaceVertexUvFromPCurves(innerFace, tolerance,
                    out _, out var syncReport);
                bool valid = BRepFaceLoopValidator.ValidateFace(innerFace, tolerance, out var faceReport);
                if (!synchronized || !valid)
                {
                    reason = "face validation failed sync=" + syncReport + " validation=" + faceReport;
                    throw new InvalidOperationException(reason);
                }

                // The old open edge is disconnected only after the face has validated. An
                // exception here is ignored and does not undo the commit.
                try
                {
                    oldOpenEdge.DisconnectFromFace(innerFace);
                }
                catch
                {
                }

                return true;
            }
            catch (Exception ex)
            {
                // An explicit reason set before a throw is preferred; otherwise the exception type
                // and message are traced.
                string traceReason = string.IsNullOrEmpty(reason) ? ex.GetType().Name + ": " + ex.Message : reason;
                TraceThick("MakeThick rim outer-plane release section rollback: " + traceReason);

                // Rollback order: face loops first, then the orientation reversal, then the
                // section's curve and vertices. Each step swallows its own exceptions so the later
                // steps still run.
                try
                {
                    innerFace.Set(innerFace.Surface, oldOutline, oldHoles, false, true);
                }
                catch
                {
                }

                if (orientationApplied)
                {
                    ReverseWireLoopOrientation(innerFace, wire);
                }

                try
                {
                    oldSection.Curve3D = oldCurve3D;
                    if (oldVertex1 != null && oldVertex2 != null)
                    {
                        oldSection.SetVertices(oldVertex1, oldVertex2);
                    }
                }
                catch
                {
                }
                return false;
            }
        }

        /// <summary>
        /// Tries the given candidate's paves first, then section edges from a fresh intersection of
        /// the inner and support surfaces. On failure both reasons are joined into one string.
        /// </summary>
        private static bool TryAdoptReleasePlaneSectionByVirtualBoundaryTrim(
            Face innerFace,
            Edge oldOpenEdge,
            Edge section,
            Face supportReleaseFace,
            BRepSectionEdgeCandidate candidate,
            double tolerance,
            out string reason)
        {
            if (TryCommitReleasePlaneVirtualTrimCandidate(innerFace, oldOpenEdge, section, supportReleaseFace, candidate,
                tolerance, "MakeThick rim outer-plane release section", out reason))
            {
                return true;
            }

            string firstReason = reason;
            string surfaceReason;
            if (TryAdoptReleasePlaneSurfaceIntersectionTrim(innerFace, oldOpenEdge, supportReleaseFace, tolerance,
                out surfaceReason))
            {
                return true;
            }

            reason = firstReason + "; surface section: " + surfaceReason;
            return false;
        }

        /// <summary>
        /// Trims innerFace along section between two boundary paves from candidate. It takes the
        /// paves on innerFace's side, keeps those on the loop holding oldOpenEdge, picks the
        /// outermost pair, trims the section to them when a support surface exists, builds the
        /// virtual trim, and commits it. Every failure before the commit returns false with a
        /// prefixed reason and changes no face loops.
        /// </summary>
        private static bool TryCommitReleasePlaneVirtualTrimCandidate(
            Face innerFace,
            Edge oldOpenEdge,
            Edge section,
            Face supportReleaseFace,
            BRepSectionEdgeCandidate candidate,
            double tolerance,
            string context,
            out string reason)
        {
            reason = null;
            if (innerFace == null || oldOpenEdge == null || section?.Curve3D == null || candidate == null)
            {
                reason = "missing virtual trim inputs";
                return false;
            }

            IReadOnlyList<BRepSectionBoundaryPave> inputPaves = null;
            // The candidate may hold innerFace as either its first or its second face, so the
            // matching pave list is taken.
            if (candidate.FirstFace == innerFace)
            {
                inputPaves = candidate.FirstBoundaryPaves;
            }
            else if (candidate.SecondFace == innerFace)
            {
                inputPaves = candidate.SecondBoundaryPaves;
            }

            // At least two paves are needed to bound a section piece.
            if (inputPaves == null || inputPaves.Count < 2)
            {
                reason = "candidate has no inner-face boundary paves";
                return false;
            }

            if (!TryGetLoopContainingEdge(innerFace, oldOpenEdge, out _, out _, out var activeLoopEdges))
            {
                reason = "old open edge is not on a face loop";
                return false;
            }

            if (!TrySelectReleaseBoundarySplitPaves(innerFace, section, inputPaves, activeLoopEdges, tolerance,
                out var selectedPaves, out reason))
            {
                reason = "select paves: " + reason;
                return false;
            }

            // Without a support surface this step is skipped, and the section is used as it
            // stands.
            if (supportReleaseFace?.Surface != null && !TryPrepareReleaseSectionFromPaves(section, innerFace, supportReleaseFace,
                selectedPaves, tolerance, out reason))
            {
                reason = "prepare section: " + reason;
                return false;
            }

            if (!TryBuildVirtualBoundaryTrim(innerFace, oldOpenEdge, selectedPaves, section, tolerance, context,
                out var trim, out reason))
            {
                reason = "virtual trim: " + reason;
                return false;
            }

            // These are the face loops restored if the commit below throws.
            var oldOutline = innerFace.OutlineEdges;
            var oldHoles = CloneHoleEdges(innerFace);
            bool orientationApplied = false;

            try
            {
                var committedSection = FindReleaseSectionEdgeInLoop(innerFace, trim.WireLoop?.Edges, section, tolerance) ?? section;
                DetachReleaseSupportFace(committedSection, innerFace, supportReleaseFace);
                if (committedSection.PrimaryFace != innerFace)
                {
                    reason = "release section is not owned by the inner face after virtual support detach";
                    throw new InvalidOperationException(reason);
                }

                // The orientation is applied before the face's loops are replaced by the trim's
                // outline and holes, as in the wire-rebuild route.
                ApplyWireLoopOrientation(innerFace, trim.WireLoop);
                orientationApplied = true;
                innerFace.Set(innerFace.Surface, trim.Outline, trim.Holes, false, true);

                if (!FinalizeCommittedBoundaryTrimFace(innerFace, tolerance, context + " virtual trim", out reason))
                {
                    throw new InvalidOperationException(reason);
                }

                try
                {
                    oldOpenEdge.DisconnectFromFace(innerFace);
                }
                catch
                {
                }

                TraceThick(context + " committed with virtual boundary trim");
                return true;
            }
            catch (Exception ex)
            {
                // A reason already set by a failed step is kept; only an unexplained exception
                // gets the generic text.
                if (string.IsNullOrEmpty(reason))
                {
                    reason = "commit exception=" + ex.GetType().Name + ": " + ex.Message;
                }

                TraceThick(context + " virtual trim rollback: " + reason);

                try
                {
                    innerFace.Set(innerFace.Surface, oldOutline, oldHoles, false, true);
                }
                catch
                {
                }

                if (orientationApplied)
                {
                    ReverseWireLoopOrientation(innerFace, trim.WireLoop);
                }

                // Unlike the wire-rebuild rollback, this route also clears the face's vertices
                // after restoring its loops.
                try
                {
                    innerFace.ClearVertices();
                }
                catch
                {
                }
                return false;
            }
        }

        /// <summary>
        /// Chooses the paves with the smallest and largest section parameter, compared after
        /// Clamp01, among paves on face whose boundary edge is in allowedBoundaryLoop (any edge
        /// when that is null). Example: qualifying parameters 0.1, 0.7 and 0.4 give start 0.1 and
        /// end 0.7. The section must have a pcurve on face.
        /// </summary>
        private static bool TrySelectReleaseBoundarySplitPaves(
            Face face,
            Edge section,
            IReadOnlyList<BRepSectionBoundaryPave> paves,
            IReadOnlyList<Edge> allowedBoundaryLoop,
            double tolerance,
            out IxviToBoundarySplitPaves selected,
            out string reason)
        {
            selected = null;
            reason = null;
            if (face == null || section == null || paves == null || paves.Count < 2)
            {
                reason = "not enough paves";
                return false;
            }

            ICurve2D sectionCurve;
            try
            {
                sectionCurve = section.Curve2D(face);
            }
            catch
            {
                sectionCurve = null;
            }

            if (sectionCurve == null)
            {
                reason = "section edge has no pcurve on face";
                return false;
            }

            BRepSectionBoundaryPave start = null;
            BRepSectionBoundaryPave end = null;
            double startParameter = double.MaxValue;
            double endParameter = double.MinValue;
            for (int i = 0; i < paves.Count; i++)
            {
                var pave = paves[i];
                if (pave == null || pave.Face != face || pave.BoundaryEdge == null)
                {
                    continue;
                }
                if (allowedBoundaryLoop != null && !allowedBoundaryLoop.Contains(pave.BoundaryEdge))
                {
                    continue;
                }

                // Strict comparisons keep the first pave met at an equal parameter.
                double parameter = Clamp01(pave.SectionParameter);
                if (parameter < startParameter)
                {
                    startParameter = parameter;
                    start = pave;
                }
                if (parameter > endParameter)
                {
                    endParameter = parameter;
                    end = pave;
                }
            }

            // One qualifying pave, or several with the same parameter, leaves start and end as the
            // same object, so the selection fails.
            if (start == null || end == null || ReferenceEquals(start, end))
            {
                TraceReleaseBoundaryPaves(face, section, paves, allowedBoundaryLoop, "MakeThick rim outer-plane release select paves failed");
                reason = "could not select two distinct endpoint paves";
                return false;
            }

            // Two distinct paves within 1e-7 of each other would bound an almost zero-length piece
            // and are rejected.
            if (Math.Abs(endParameter - startParameter) <= 1.0e-7)
            {
                reason = "section pave span is degenerate";
                return false;
            }

            selected = new IxviToBoundarySplitPaves
            {
                StartPave = start,
                EndPave = end
            };
            return true;
        }

        /// <summary>
        /// Writes one trace line per pave, with its face surface type, whether its boundary edge is
        /// in the allowed loop, its parameters and its uv point. A null pave is traced as null.
        /// </summary>
        private static void TraceReleaseBoundaryPaves(
            Face face,
            Edge section,
            IReadOnlyList<BRepSectionBoundaryPave> paves,
            IReadOnlyList<Edge> allowedBoundaryLoop,
            string context)
        {
            if (paves == null)
            {
                return;
            }

            for (int i = 0; i < paves.Count; i++)
            {
                var pave = paves[i];
                if (pave == null)
                {
                    TraceThick(context + " pave[" + i + "]=null");
                    continue;
                }

                bool allowed = allowedBoundaryLoop == null || allowedBoundaryLoop.Contains(pave.BoundaryEdge);
                string edgeType = pave.BoundaryEdge?.Curve3D?.GetType().Name ?? "null";
                string sectionType = section?.Curve3D?.GetType().Name ?? "null";
                TraceThick(context + " pave[" + i + "] face=" + (pave.Face?.Surface?.GetType().Name ?? "null") +
                    " allowed=" + allowed +
                    " edge=" + edgeType +
                    " section=" + sectionType +
                    " sectionParameter=" + pave.SectionParameter.ToString("R") +
                    " boundaryParameter=" + pave.BoundaryParameter.ToString("R") +
                    " uv=" + pave.FacePoint.x.ToString("R") + "," + pave.FacePoint.y.ToString("R"));
            }
        }

        /// <summary>
        /// Cuts the section down to the interval between the two paves using its stored pcurves on
        /// both faces. It then tries to rebuild the 3D curve and both pcurves together. When the
        /// rebuild fails, the trimmed result is accepted only if its pcurve endpoints stay within
        /// the vertex sync tolerance. It then writes new vertices, the curve and both pcurves, all
        /// marked forward, onto the section.
        /// </summary>
        private static bool TryPrepareReleaseSectionFromPaves(
            Edge section,
            Face innerFace,
            Face releaseFace,
            IxviToBoundarySplitPaves paves,
            double tolerance,
            out string reason)
        {
            reason = null;
            if (section?.Curve3D == null || innerFace?.Surface == null || releaseFace?.Surface == null ||
                paves?.StartPave == null || paves.EndPave == null)
            {
                reason = "missing release section pcurve inputs";
                return false;
            }

            // Both ends go through Clamp01 again before the degenerate check at 1e-10.
            double startParameter = Clamp01(paves.StartPave.SectionParameter);
            double endParameter = Clamp01(paves.EndPave.SectionParameter);
            if (Math.Abs(startParameter - endParameter) <= 1.0e-10)
            {
                reason = "section pave interval is degenerate";
                return false;
            }

            ICurve trimmed;
            ICurve2D innerCurve;
            ICurve2D releaseCurve;
            if (!TryTrimDualSectionWithPCurves(section, innerFace, releaseFace, startParameter, endParameter,
                out trimmed, out innerCurve, out releaseCurve))
            {
                reason = "could not trim release section from stored pcurves";
                return false;
            }

            ICurve rebuiltCurve;
            ICurve2D rebuiltInnerCurve;
            ICurve2D rebuiltReleaseCurve;
            string rebuildReason;
            // When the rebuild succeeds, its curve and pcurves replace the trimmed ones.
            if (TryRebuildHistoryBatchSectionFromPCurves(innerFace, releaseFace, innerCurve, releaseCurve, tolerance,
                out rebuiltCurve, out rebuiltInnerCurve, out rebuiltReleaseCurve, out rebuildReason))
            {
                trimmed = rebuiltCurve;
                innerCurve = rebuiltInnerCurve;
                releaseCurve = rebuiltReleaseCurve;
            }
            else
            {
                double endpointGap = MaxSectionPcurveEndpointGapToCurve(trimmed, innerFace, innerCurve, releaseFace, releaseCurve);
                if (endpointGap > PcurveVertexSyncTolerance(tolerance))
                {
                    reason = "release section pcurve rebuild failed: " + rebuildReason +
                        " endpointGap=" + endpointGap.ToString("R");
                    return false;
                }
            }

            // Fresh vertices are made at the trimmed curve's ends and given uv positions on both
            // faces. A failing position is skipped, and the vertex still gets the others.
            var start = new Vertex(trimmed.StartPoint);
            var end = new Vertex(trimmed.EndPoint);
            try
            {
                start.AddPositionOnFace(innerFace, innerCurve.StartPoint);
            }
            catch
            {
            }

            try
            {
                end.AddPositionOnFace(innerFace, innerCurve.EndPoint);
            }
            catch
            {
            }

            try
            {
                start.AddPositionOnFace(releaseFace, releaseCurve.StartPoint);
            }
            catch
            {
            }

            try
            {
                end.AddPositionOnFace(releaseFace, releaseCurve.EndPoint);
            }
            catch
            {
            }

            // The pave pair now carries the same vertex objects that the section ends in.
            paves.StartVertex = start;
            paves.EndVertex = end;
            section.Curve3D = trimmed;
            section.SetVertices(start, end);
            // The section must be attached to both innerFace and releaseFace. Either missing side
            // returns false after the curve and vertices have already been written.
            if (section.PrimaryFace == innerFace)
            {
                section.SetPrimary(innerFace, innerCurve, true);
            }
            else if (section.SecondaryFace == innerFace)
            {
                section.SetSecondary(innerFace, innerCurve, true);
            }
            else
            {
                reason = "section edge does not own inner face";
                return false;
            }

            if (section.PrimaryFace == releaseFace)
            {
                section.SetPrimary(releaseFace, releaseCurve, true);
            }
            else if (section.SecondaryFace == releaseFace)
            {
                section.SetSecondary(releaseFace, releaseCurve, true);
            }
            else
            {
                reason = "section edge does not own release face";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Intersects the inner and support surfaces to find new section candidates. Seed points
        /// are the open edge's start, middle and end plus the endpoints of every edge in its loop.
        /// Candidates are tried with TryCommitReleasePlaneVirtualTrimCandidate, and the first one
        /// that commits wins.
        /// </summary>
        private static bool TryAdoptReleasePlaneSurfaceIntersectionTrim(
            Face innerFace,
            Edge oldOpenEdge,
            Face supportReleaseFace,
            double tolerance,
            out string reason)
        {
            reason = null;
            if (innerFace?.Surface == null || supportReleaseFace?.Surface == null || oldOpenEdge?.Curve3D == null)
            {
                reason = "missing surface-section inputs";
                return false;
            }

            // The intersection uses a hundredth of the trim tolerance, floored at Precision.eps.
            // For example, 1e-4 becomes 1e-6.
            double sectionTolerance = Math.Max(tolerance / 100.0, Precision.eps);
            var points = new List<GeoPoint>();
            try
            {
                points.Add(oldOpenEdge.Curve3D.StartPoint);
                points.Add(oldOpenEdge.Curve3D.PointAt(0.5));
                points.Add(oldOpenEdge.Curve3D.EndPoint);
            }
            catch
            {
            }

            if (TryGetLoopContainingEdge(innerFace, oldOpenEdge, out _, out _, out var activeLoopEdges) &&
                activeLoopEdges != null)
            {
                for (int i = 0; i < activeLoopEdges.Length; i++)
                {
                    var loopEdge = activeLoopEdges[i];
                    if (loopEdge?.Curve3D == null)
                    {
                        continue;
                    }

                    try
                    {
                        points.Add(loopEdge.Curve3D.StartPoint);
                        points.Add(loopEdge.Curve3D.EndPoint);
                    }
                    catch
                    {
                    }
                }
            }

            if (!BRepSectionPaveBuilder.TryCreateSectionEdges(
                innerFace,
                supportReleaseFace,
                sectionTolerance,
                points,
                TraceThick,
                out var candidates,
                out reason))
            {
                reason = "surface intersection failed: " + reason;
                return false;
            }

            // Sorts by inner-face pave count, most first, then by surface gap, smallest first.
            // Example: A with 2 paves and gap 0.01 and B with 4 paves and gap 0.1 put B first.
            candidates.Sort((left, right) =>
            {
                int innerPaveCount = InnerFacePaveCount(innerFace, left);
                int otherInnerPaveCount = InnerFacePaveCount(innerFace, right);
                int compare = otherInnerPaveCount.CompareTo(innerPaveCount);
                if (compare != 0)
                {
                    return compare;
                }

                return left.MaxSurfaceGap.CompareTo(right.MaxSurfaceGap);
            });

            string lastTrimReason = null;
            for (int i = 0; i < candidates.Count; i++)
            {
                var candidate = candidates[i];
                if (candidate?.Edge == null)
                {
                    continue;
                }

                if (TryCommitReleasePlaneVirtualTrimCandidate(
                    innerFace,
                    oldOpenEdge,
                    candidate.Edge,
                    supportReleaseFace,
                    candidate,
                    tolerance,
                    "MakeThick rim outer-plane release surface section",
                    out lastTrimReason))
                {
                    TraceThick("MakeThick rim outer-plane release surface section adopted candidate[" + i +
                        "] paves=" + InnerFacePaveCount(innerFace, candidate) +
                        " gap=" + candidate.MaxSurfaceGap.ToString("R"));
                    return true;
                }

                TraceThick("MakeThick rim outer-plane release surface section candidate[" + i + "] rejected: " + lastTrimReason);
            }

            // The reason names only the last rejected candidate, and it is null when no candidate
            // had an edge.
            reason = "no surface section candidate could trim the face: " + lastTrimReason;
            return false;
        }

        /// <summary>
        /// Counts the boundary paves on innerFace's side of the candidate. Returns 0 when either
        /// argument is null or the candidate's faces do not include innerFace.
        /// </summary>
        private static int InnerFacePaveCount(Face innerFace, BRepSectionEdgeCandidate candidate)
        {
            if (candidate == null || innerFace == null)
            {
                return 0;
            }

            if (candidate.FirstFace == innerFace)
            {
                return candidate.FirstBoundaryPaves?.Count ?? 0;
            }

            if (candidate.SecondFace == innerFace)
            {
                return candidate.SecondBoundaryPaves?.Count ?? 0;
            }

            return 0;
        }

        /// <summary>
        /// Returns the edge's face that is not face, checking the primary face first. Returns null
        /// when the edge has no other face or either argument is null.
        /// </summary>
        private static Face OtherFace(Edge edge, Face face)
        {
            if (edge == null || face == null)
            {
                return null;
            }

            if (edge.PrimaryFace != null && edge.PrimaryFace != face)
            {
                return edge.PrimaryFace;
            }

            if (edge.SecondaryFace != null && edge.SecondaryFace != face)
            {
                return edge.SecondaryFace;
            }

            return null;
        }

        /// <summary>
        /// Removes the support face from the edge so that innerFace can remain its only, primary
        /// face. Callers check afterwards that innerFace is primary and roll back if not. Without a
        /// support face, any secondary face other than innerFace is removed.
        /// </summary>
        private static void DetachReleaseSupportFace(Edge edge, Face innerFace, Face supportFace)
        {
            if (edge == null || innerFace == null)
            {
                return;
            }

            // When innerFace sits only in the secondary slot, the primary face is removed first.
            if (edge.PrimaryFace != innerFace && edge.SecondaryFace == innerFace)
            {
                edge.RemovePrimaryFace();
            }

            if (supportFace != null)
            {
                if (edge.SecondaryFace == supportFace)
                {
                    edge.RemoveSecondaryFace();
                }

                // A support face still in the primary slot with innerFace secondary is removed as
                // well.
                if (edge.PrimaryFace == supportFace && edge.SecondaryFace == innerFace)
                {
                    edge.RemovePrimaryFace();
                }
            }
            else if (edge.SecondaryFace != null && edge.SecondaryFace != innerFace)
            {
                edge.RemoveSecondaryFace();
            }
        }
    }
}
