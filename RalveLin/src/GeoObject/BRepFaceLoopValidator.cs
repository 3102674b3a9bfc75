/*
 * Checks and repairs the boundary loops of B-rep faces. For each edge it compares the
 * parameter-space curve (pcurve), the vertices and the 3D curve, and expects them to agree within
 * a tolerance. The Validate entry points walk the outline and the hole loops of each face and
 * record every problem as an error or warning in a BRepFaceLoopValidationReport; the result is
 * that report's IsValid. The Try/Synchronize entry points move things toward each other: vertices,
 * pcurve endpoints and 3D curve endpoints. They merge coincident join vertices, and for larger
 * gaps they solve for a point that lies on three surfaces. Every entry point first passes its
 * precision through NormalizePrecision, and looser tolerances are derived from it by fixed
 * factors. After changing a face, the face and shell entry points call ClearVertices on it.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using RalveLin.Curve2D;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Holds no static fields. Every method gets its faces, shells or edges as arguments and
    /// reports through a report created per call or through ref counters, so separate calls share
    /// no state here.
    /// </summary>
    internal static class BRepFaceLoopValidator
    {
        /// <summary>
        /// A loop with more non-null pcurves than this skips the self-intersection test and gets a
        /// warning. That test intersects every non-adjacent pair of curves, which is roughly n²/2
        /// curve intersections.
        /// </summary>
        private const int MaxSelfIntersectionEdges = 256;

        /// <summary>
        /// Stops early only on a null face or a null surface. Otherwise it validates the outline
        /// and then each hole, and collects every problem rather than stopping at the first. The
        /// return value is the report's validity, so warnings alone do not make a face invalid.
        /// </summary>
        internal static bool ValidateFace(Face face, double precision, out BRepFaceLoopValidationReport report)
        {
            report = new BRepFaceLoopValidationReport();
            // Normalizing once here lets every helper compare gaps against precision directly. For
            // example, 0, -1, NaN or infinity all become Precision.eps.
            precision = NormalizePrecision(precision);

            if (face == null)
            {
                report.Error("face is null");
                return false;
            }

            if (face.Surface == null)
            {
                report.Error("face surface is null");
                return false;
            }

            ValidateLoop(face, face.OutlineEdges, "outline", precision, report);
            for (int hole = 0; hole < face.HoleCount; hole++)
            {
                // Hole loops are named hole[0], hole[1] and so on. The invariant culture keeps
                // message text the same on every locale.
                ValidateLoop(face, face.HoleEdges(hole), "hole[" + hole.ToString(CultureInfo.InvariantCulture) + "]", precision, report);
            }

            return report.IsValid;
        }

        /// <summary>
        /// Each face is validated into its own report. A failing face adds one shell error that
        /// carries that face's whole report text. A valid face with warnings adds one shell
        /// warning. So the shell report holds at most one entry per face.
        /// </summary>
        internal static bool ValidateShell(Shell shell, double precision, out BRepFaceLoopValidationReport report)
        {
            report = new BRepFaceLoopValidationReport();
            precision = NormalizePrecision(precision);

            if (shell == null)
            {
                report.Error("shell is null");
                return false;
            }

            Face[] faces = shell.Faces;
            // A shell with zero faces is an error here. The synchronization entry points below
            // accept an empty face array and return valid.
            if (faces == null || faces.Length == 0)
            {
                report.Error("shell has no faces");
                return false;
            }

            for (int faceIndex = 0; faceIndex < faces.Length; faceIndex++)
            {
                BRepFaceLoopValidationReport faceReport;
                if (!ValidateFace(faces[faceIndex], precision, out faceReport))
                {
                    report.Error("face[" + faceIndex.ToString(CultureInfo.InvariantCulture) + "] invalid: " + faceReport.ToString());
                }
                else if (faceReport.WarningCount > 0)
                {
                    report.Warning("face[" + faceIndex.ToString(CultureInfo.InvariantCulture) + "] warnings: " + faceReport.ToString());
                }
            }

            return report.IsValid;
        }

        /// <summary>
        /// Only the per-face UV that each vertex caches is rewritten, taken from its edges' pcurve
        /// endpoints. The 3D vertex positions are not moved here. The out counter counts cache
        /// entries that were actually written.
        /// </summary>
        internal static bool TrySynchronizeShellVertexUvFromPCurves(
            Shell shell,
            double precision,
            out int synchronizedVertexPositions,
            out BRepFaceLoopValidationReport report)
        {
            report = new BRepFaceLoopValidationReport();
            synchronizedVertexPositions = 0;
            precision = NormalizePrecision(precision);

            if (shell == null)
            {
                report.Error("shell is null");
                return false;
            }

            Face[] faces = shell.Faces;
            if (faces == null)
            {
                report.Error("shell faces are null");
                return false;
            }

            for (int faceIndex = 0; faceIndex < faces.Length; faceIndex++)
            {
                Face face = faces[faceIndex];
                // Comparing the counter before and after each face means only faces that got at
                // least one new vertex UV have ClearVertices called. For example, a count of 3
                // before and 5 after clears that face, while 3 and 3 leaves it alone.
                int beforeCount = synchronizedVertexPositions;
                SynchronizeFaceVertexUvFromPCurves(
                    face,
                    "face[" + faceIndex.ToString(CultureInfo.InvariantCulture) + "]",
                    precision,
                    report,
                    ref synchronizedVertexPositions);
                if (synchronizedVertexPositions != beforeCount && face != null)
                {
                    // This runs once per changed face, after both its outline and its holes have
                    // been processed.
                    face.ClearVertices();
                }
            }

            return report.IsValid;
        }

        /// <summary>
        /// This single-face variant has no null check of its own. A null face or surface is
        /// reported as an error by SynchronizeFaceVertexUvFromPCurves, and the counter stays 0.
        /// </summary>
        internal static bool TrySynchronizeFaceVertexUvFromPCurves(
            Face face,
            double precision,
            out int synchronizedVertexPositions,
            out BRepFaceLoopValidationReport report)
        {
            report = new BRepFaceLoopValidationReport();
            synchronizedVertexPositions = 0;
            precision = NormalizePrecision(precision);
            SynchronizeFaceVertexUvFromPCurves(face, "face", precision, report, ref synchronizedVertexPositions);
            if (synchronizedVertexPositions != 0 && face != null)
            {
                face.ClearVertices();
            }

            return report.IsValid;
        }

        /// <summary>
        /// Unlike the UV-only variant, this one moves 3D vertex positions, rewrites pcurve
        /// endpoints, re-snaps 3D curve endpoints and merges distinct vertices that meet at a join.
        /// A nonzero value in either counter triggers ClearVertices.
        /// </summary>
        internal static bool TrySynchronizeFaceVerticesFromPCurves(
            Face face,
            double precision,
            out int synchronizedVertexPositions,
            out int mergedVertices,
            out BRepFaceLoopValidationReport report)
        {
            report = new BRepFaceLoopValidationReport();
            synchronizedVertexPositions = 0;
            mergedVertices = 0;
            precision = NormalizePrecision(precision);
            SynchronizeFaceVerticesFromPCurves(
                face,
                "face",
                precision,
                report,
                ref synchronizedVertexPositions,
                ref mergedVertices);
            if (synchronizedVertexPositions != 0 || mergedVertices != 0)
            {
                if (face != null)
                {
                    face.ClearVertices();
                }
            }

            return report.IsValid;
        }

        /// <summary>
        /// Faces are processed in array order. A vertex or edge moved or merged for one face is the
        /// same object reached from its neighbouring faces, so later faces see those changes.
        /// </summary>
        internal static bool TrySynchronizeShellVerticesFromPCurves(
            Shell shell,
            double precision,
            out int synchronizedVertexPositions,
            out int mergedVertices,
            out BRepFaceLoopValidationReport report)
        {
            report = new BRepFaceLoopValidationReport();
            synchronizedVertexPositions = 0;
            mergedVertices = 0;
            precision = NormalizePrecision(precision);

            if (shell == null)
            {
                report.Error("shell is null");
                return false;
            }

            Face[] faces = shell.Faces;
            if (faces == null)
            {
                report.Error("shell faces are null");
                return false;
            }
            for (int faceIndex = 0; faceIndex < faces.Length; faceIndex++)
            {
                int beforeSynchronized = synchronizedVertexPositions;
                int beforeMerged = mergedVertices;
                SynchronizeFaceVerticesFromPCurves(
                    faces[faceIndex],
                    "face[" + faceIndex.ToString(CultureInfo.InvariantCulture) + "]",
                    precision,
                    report,
                    ref synchronizedVertexPositions,
                    ref mergedVertices);
                if (synchronizedVertexPositions != beforeSynchronized || mergedVertices != beforeMerged)
                {
                    if (faces[faceIndex] != null)
                    {
                        faces[faceIndex].ClearVertices();
                    }
                }
            }

            return report.IsValid;
        }

        /// <summary>
        /// Gathers the distinct edges of all faces into a HashSet, so an edge shared by two faces
        /// is processed once. It then snaps each edge's 3D curve endpoints to Vertex1 and Vertex2.
        /// Returns the total number of changes, or 0 for a null sequence.
        /// </summary>
        internal static int SynchronizeCurve3DEndpointsFromVertices(
            IEnumerable<Face> faces,
            double precision)
        {
            precision = NormalizePrecision(precision);
            if (faces == null)
            {
                return 0;
            }

            HashSet<Edge> edges = new HashSet<Edge>();
            foreach (Face face in faces)
            {
                if (face == null)
                {
                    continue;
                }
                // AllEdges may throw on incomplete topology. Edges added to the set before the
                // throw stay in it, and the rest of that face is skipped.
                try
                {
                    foreach (Edge edge in face.AllEdges)
                    {
                        if (edge != null)
                        {
                            edges.Add(edge);
                        }
                    }
                }
                catch
                {
                    // Ignore faces with incomplete topology.
                }
            }

            // Each edge adds 0 to 2 direct endpoint snaps. If a gap remains and the rebuild
            // succeeds, it adds 1 for the rebuild and up to 2 more snaps. So one edge can
            // contribute up to 5.
            int synchronized = 0;
            foreach (Edge edge in edges)
            {
                synchronized += SynchronizeCurve3DEndpointsToVertices(edge, precision);
            }
            return synchronized;
        }

        /// <summary>
        /// Moves pcurve endpoints onto the UV of the vertex positions, the opposite direction from
        /// the vertex-UV synchronizers. The visited set is keyed by edge and face. An edge shared
        /// by two faces therefore gets each of its two pcurves handled once, and an edge listed
        /// twice for the same face is handled once for that face.
        /// </summary>
        internal static int SynchronizePCurveEndpointsFromVertices(
            IEnumerable<Face> faces,
            double precision)
        {
            precision = NormalizePrecision(precision);
            if (faces == null)
            {
                return 0;
            }

            HashSet<EdgeFaceKey> visited = new HashSet<EdgeFaceKey>();
            int synchronized = 0;
            foreach (Face face in faces)
            {
                if (face == null || face.Surface == null)
                {
                    continue;
                }
                Edge[] edges = null;
                // A face whose AllEdges throws is treated like a face with no edges and is
                // skipped.
                try
                {
                    edges = face.AllEdges;
                }
                catch
                {
                    edges = null;
                }
                if (edges == null)
                {
                    continue;
                }
                for (int i = 0; i < edges.Length; i++)
                {
                    Edge edge = edges[i];
                    if (edge == null)
                    {
                        continue;
                    }
                    EdgeFaceKey key = new EdgeFaceKey(edge, face);
                    if (!visited.Add(key))
                    {
                        continue;
                    }
                    synchronized += SynchronizePCurveEndpointsFromVertices(edge, face, precision);
                }
            }
            return synchronized;
        }

        /// <summary>
        /// For each face edge whose pcurve is missing or incoherent, projects the edge's 3D curve
        /// onto the face surface and stores the result as that face's pcurve. repairPrecision is
        /// max(precision*100, 1e-6). For example, precision 1e-8 gives 1e-6 and precision 1e-4
        /// gives 1e-2. It bounds both how far the 3D curve may lie from the surface and how far the
        /// projected pcurve may deviate from the curve.
        /// </summary>
        internal static bool TryRepairShellPCurvesFrom3DCurves(
            Shell shell,
            double precision,
            out int repairedPCurves,
            out BRepFaceLoopValidationReport report)
        {
            report = new BRepFaceLoopValidationReport();
            repairedPCurves = 0;
            precision = NormalizePrecision(precision);
            double repairPrecision = Math.Max(precision * 100.0, 1e-6);

            if (shell == null)
            {
                report.Error("shell is null");
                return false;
            }

            Face[] faces = shell.Faces;
            if (faces == null)
            {
                report.Error("shell faces are null");
                return false;
            }

            // One visited set is shared by all faces of the shell, so each (edge, face) pair is
            // examined at most once during the repair.
            HashSet<EdgeFaceKey> visited = new HashSet<EdgeFaceKey>();
            for (int faceIndex = 0; faceIndex < faces.Length; faceIndex++)
            {
                Face face = faces[faceIndex];
                int beforeRepairedPCurves = repairedPCurves;
                RepairFacePCurvesFrom3DCurves(
                    face,
                    "face[" + faceIndex.ToString(CultureInfo.InvariantCulture) + "]",
                    precision,
                    repairPrecision,
                    visited,
                    report,
                    ref repairedPCurves);
                if (repairedPCurves != beforeRepairedPCurves && face != null)
                {
                    face.ClearVertices();
                }
            }

            return report.IsValid;
        }

        /// <summary>
        /// Works in two passes. The first collects each edge's pcurve and its start and end vertex
        /// on this face, and checks that each edge's own endpoints agree. The second checks each
        /// join between consecutive edges. Edges whose pcurve is null or threw leave null slots,
        /// and the join pass and the self-intersection test skip those slots.
        /// </summary>
        private static void ValidateLoop(
            Face face,
            Edge[] edges,
            string loopName,
            double precision,
            BRepFaceLoopValidationReport report)
        {
            // An empty loop is one error, and no other check runs for it.
            if (edges == null || edges.Length == 0)
            {
                report.Error(loopName + " has no edges");
                return;
            }

            ICurve2D[] curves = new ICurve2D[edges.Length];
            Vertex[] startVertices = new Vertex[edges.Length];
            Vertex[] endVertices = new Vertex[edges.Length];

            for (int index = 0; index < edges.Length; index++)
            {
                Edge edge = edges[index];
                string edgeName = loopName + ".edge[" + index.ToString(CultureInfo.InvariantCulture) + "]";

                if (edge == null)
                {
                    report.Error(edgeName + " is null");
                    continue;
                }

                ICurve2D curve = null;
                try
                {
                    curve = edge.Curve2D(face);
                }
                catch (Exception ex)
                {
                    report.Error(edgeName + " Curve2D threw " + ex.GetType().Name + ": " + ex.Message);
                    continue;
                }

                if (curve == null)
                {
                    report.Error(edgeName + " has no pcurve on this face");
                    continue;
                }

                curves[index] = curve;
                Vertex start = null;
                Vertex end = null;
                // A failed vertex lookup is reported but the edge is not skipped. start and end
                // stay null, so ValidateEdgeEndpoints also reports the missing vertices and the
                // join pass reports a missing join vertex.
                try
                {
                    start = edge.StartVertex(face);
                    end = edge.EndVertex(face);
                }
                catch (Exception ex)
                {
                    report.Error(edgeName + " vertex lookup threw " + ex.GetType().Name + ": " + ex.Message);
                }
                startVertices[index] = start;
                endVertices[index] = end;

                ValidateEdgeEndpoints(face, edge, curve, start, end, edgeName, precision, report);
            }

            for (int index = 0; index < edges.Length; index++)
            {
                // The modulo wraps the last edge to the first. With 3 edges the joins are 0->1,
                // 1->2 and 2->0. In a single-edge loop next equals index, so the curve's end is
                // compared with its own start, which checks that the loop closes.
                int next = (index + 1) % edges.Length;
                if (curves[index] == null || curves[next] == null)
                {
                    continue;
                }

                string joinName = loopName + ".join[" + index.ToString(CultureInfo.InvariantCulture) + "->" +
                    next.ToString(CultureInfo.InvariantCulture) + "]";
                // UvDistance takes periodicity into account. On a surface with u-period 1,
                // endpoints at u=0.999 and u=0.001 count as 0.002 apart, not 0.998.
                double uvGap = UvDistance(face, curves[index].EndPoint, curves[next].StartPoint);
                if (uvGap > precision)
                {
                    report.Error(joinName + " uv gap=" + Format(uvGap));
                }

                if (endVertices[index] != null && startVertices[next] != null)
                {
                    // Compares the end vertex of this edge with the start vertex of the next one.
                    // When both are the same Vertex object the gap is 0.
                    double vertexGap = endVertices[index].Position | startVertices[next].Position;
                    if (vertexGap > precision)
                    {
                        report.Error(joinName + " vertex 3d gap=" + Format(vertexGap));
                    }
                }
                else
                {
                    report.Error(joinName + " missing join vertex");
                }
            }

            // Runs even when earlier checks already reported errors. Curves that failed to load
            // are null and are skipped there.
            ValidateSelfIntersections(face, edges, curves, loopName, precision, report);
        }

        /// <summary>
        /// A UV mismatch alone is not an error. It is reported only when both the periodic-aware UV
        /// distance and the 3D distance between the surface point at the pcurve end and the vertex
        /// position exceed precision. This tolerates different UVs that map to the same 3D point.
        /// </summary>
        private static void ValidateEdgeEndpoints(
            Face face,
            Edge edge,
            ICurve2D curve,
            Vertex startVertex,
            Vertex endVertex,
            string edgeName,
            double precision,
            BRepFaceLoopValidationReport report)
        {
            if (startVertex == null)
            {
                report.Error(edgeName + " has no start vertex on face");
            }
            else
            {
                double uvGap = UvDistance(face, curve.StartPoint, startVertex.GetPositionOnFace(face));
                if (uvGap > precision)
                {
                    double surfaceGap = SurfaceEndpointGap(face, curve.StartPoint, startVertex);
                    if (surfaceGap > precision)
                    {
                        report.Error(edgeName + " start pcurve/vertex uv gap=" + Format(uvGap) +
                            " surface3d gap=" + Format(surfaceGap));
                    }
                }
            }

            if (endVertex == null)
            {
                report.Error(edgeName + " has no end vertex on face");
            }
            else
            {
                double uvGap = UvDistance(face, curve.EndPoint, endVertex.GetPositionOnFace(face));
                if (uvGap > precision)
                {
                    double surfaceGap = SurfaceEndpointGap(face, curve.EndPoint, endVertex);
                    if (surfaceGap > precision)
                    {
                        report.Error(edgeName + " end pcurve/vertex uv gap=" + Format(uvGap) +
                            " surface3d gap=" + Format(surfaceGap));
                    }
                }
            }

            // The 3D checks need a 3D curve and both vertices. Without them the method stops after
            // the UV checks.
            if (edge.Curve3D == null || startVertex == null || endVertex == null)
            {
                return;
            }

            // Forward(face) tells whether the edge runs with this face's loop. When it runs
            // backwards, the 3D curve's end is the loop-order start. For example, a reversed edge
            // whose 3D curve goes from A to B compares B with startVertex.
            GeoPoint p3dStart = edge.Forward(face) ? edge.Curve3D.StartPoint : edge.Curve3D.EndPoint;
            GeoPoint p3dEnd = edge.Forward(face) ? edge.Curve3D.EndPoint : edge.Curve3D.StartPoint;

            double start3dGap = p3dStart | startVertex.Position;
            double end3dGap = p3dEnd | endVertex.Position;
            if (start3dGap > precision)
            {
                report.Error(edgeName + " start 3d curve/vertex gap=" + Format(start3dGap));
            }

            if (end3dGap > precision)
            {
                report.Error(edgeName + " end 3d curve/vertex gap=" + Format(end3dGap));
            }

            // Only the two projected pcurve types get the sampled parameter-agreement check. It
            // uses max(precision*100, 1e-6), which is looser than the endpoint checks.
            if (curve is ProjectedCurve || curve is InterpolatedDualSurfaceCurve.ProjectedCurve)
            {
                double maxGap;
                double projectedPrecision = Math.Max(precision * 100.0, 1e-6);
                if (!IsProjectedPcurveOnCurve(face, edge, curve, projectedPrecision, out maxGap))
                {
                    report.Error(edgeName + " projected pcurve/3d SameParameter gap=" + Format(maxGap));
                }
            }
        }

        private static void SynchronizeFaceVertexUvFromPCurves(
            Face face,
            string faceName,
            double precision,
            BRepFaceLoopValidationReport report,
            ref int synchronizedVertexPositions)
        {
            if (face == null)
            {
                report.Error(faceName + " is null");
                return;
            }

            if (face.Surface == null)
            {
                report.Error(faceName + " surface is null");
                return;
            }

            SynchronizeLoopVertexUvFromPCurves(
                face,
                face.OutlineEdges,
                faceName + ".outline",
                precision,
                report,
                ref synchronizedVertexPositions);
            for (int hole = 0; hole < face.HoleCount; hole++)
            {
                SynchronizeLoopVertexUvFromPCurves(
                    face,
                    face.HoleEdges(hole),
                    faceName + ".hole[" + hole.ToString(CultureInfo.InvariantCulture) + "]",
                    precision,
                    report,
                    ref synchronizedVertexPositions);
            }
        }

        /// <summary>
        /// A null edges array is skipped silently here, while ValidateLoop reports it. Each edge
        /// updates the vertex UV at both of its ends. A join vertex is therefore reached twice, and
        /// the second visit writes nothing if the cached UV already agrees.
        /// </summary>
        private static void SynchronizeLoopVertexUvFromPCurves(
            Face face,
            Edge[] edges,
            string loopName,
            double precision,
            BRepFaceLoopValidationReport report,
            ref int synchronizedVertexPositions)
        {
            if (edges == null)
            {
                return;
            }

            for (int index = 0; index < edges.Length; index++)
            {
                Edge edge = edges[index];
                string edgeName = loopName + ".edge[" + index.ToString(CultureInfo.InvariantCulture) + "]";
                if (edge == null)
                {
                    report.Error(edgeName + " is null");
                    continue;
                }

                ICurve2D curve = null;
                try
                {
                    curve = edge.Curve2D(face);
                }
                catch (Exception ex)
                {
                    report.Error(edgeName + " Curve2D threw " + ex.GetType().Name + ": " + ex.Message);
                    continue;
                }

                if (curve == null)
                {
                    report.Error(edgeName + " has no pcurve on this face");
                    continue;
                }

                TrySynchronizeVertexUv(face, edge.StartVertex(face), curve.StartPoint, edgeName + ".start",
                    precision, report, ref synchronizedVertexPositions);
                TrySynchronizeVertexUv(face, edge.EndVertex(face), curve.EndPoint, edgeName + ".end",
                    precision, report, ref synchronizedVertexPositions);
            }
        }

        /// <summary>
        /// Refuses, with an error, to cache a UV whose surface point lies more than precision from
        /// the vertex's 3D position. It skips the write when the vertex already caches a UV for
        /// this face within precision, using the periodic-aware distance. Otherwise it stores the
        /// UV and counts one write, so the counter counts real changes only.
        /// </summary>
        private static void TrySynchronizeVertexUv(
            Face face,
            Vertex vertex,
            GeoPoint2D uv,
            string endpointName,
            double precision,
            BRepFaceLoopValidationReport report,
            ref int synchronizedVertexPositions)
        {
            if (vertex == null)
            {
                report.Error(endpointName + " has no vertex");
                return;
            }

            double surfaceGap = SurfaceEndpointGap(face, uv, vertex);
            if (surfaceGap > precision)
            {
                report.Error(endpointName + " pcurve endpoint not on vertex surface3d gap=" + Format(surfaceGap));
                return;
            }

            GeoPoint2D cached;
            if (vertex.TryGetCachedPositionOnFace(face, out cached) && UvDistance(face, uv, cached) <= precision)
            {
                return;
            }

            vertex.AddPositionOnFace(face, uv);
            synchronizedVertexPositions++;
        }

        private static void SynchronizeFaceVerticesFromPCurves(
            Face face,
            string faceName,
            double precision,
            BRepFaceLoopValidationReport report,
            ref int synchronizedVertexPositions,
            ref int mergedVertices)
        {
            if (face == null)
            {
                report.Error(faceName + " is null");
                return;
            }

            if (face.Surface == null)
            {
                report.Error(faceName + " surface is null");
                return;
            }

            SynchronizeLoopVerticesFromPCurves(
                face,
                face.OutlineEdges,
                faceName + ".outline",
                precision,
                report,
                ref synchronizedVertexPositions,
                ref mergedVertices);
            for (int hole = 0; hole < face.HoleCount; hole++)
            {
                SynchronizeLoopVerticesFromPCurves(
                    face,
                    face.HoleEdges(hole),
                    faceName + ".hole[" + hole.ToString(CultureInfo.InvariantCulture) + "]",
                    precision,
                    report,
                    ref synchronizedVertexPositions,
                    ref mergedVertices);
            }
        }

        /// <summary>
        /// Handles each join current-&gt;next of the loop. If the two pcurve endpoints agree in UV
        /// and in 3D within the sync tolerance, both join vertices go to a shared position, both
        /// pcurves are pinned to a shared UV, the 3D curve endpoints are re-snapped, and distinct
        /// vertices are merged. Otherwise it falls back to TrySynchronizeJoinByIncidentSurfaces and
        /// warns only if that also fails.
        /// </summary>
        private static void SynchronizeLoopVerticesFromPCurves(
            Face face,
            Edge[] edges,
            string loopName,
            double precision,
            BRepFaceLoopValidationReport report,
            ref int synchronizedVertexPositions,
            ref int mergedVertices)
        {
            if (edges == null)
            {
                return;
            }

            // The sync tolerance is max(precision*50, 1e-5). Precision 1e-8 gives 1e-5 and
            // precision 1e-6 gives 5e-5. The same value bounds the UV gap and the 3D surface gap.
            double uvSyncPrecision = VertexPositionSyncSurfaceTolerance(precision);
            double surfaceSyncPrecision = VertexPositionSyncSurfaceTolerance(precision);
            for (int index = 0; index < edges.Length; index++)
            {
                Edge current = edges[index];
                Edge next = edges[(index + 1) % edges.Length];
                string joinName = loopName + ".join[" + index.ToString(CultureInfo.InvariantCulture) + "->" +
                    ((index + 1) % edges.Length).ToString(CultureInfo.InvariantCulture) + "]";
                // A null edge makes the joins on both of its sides report an error. For a loop of
                // N edges that is two errors for one null edge.
                if (current == null || next == null)
                {
                    report.Error(joinName + " has null edge");
                    continue;
                }

                ICurve2D currentCurve = null;
                ICurve2D nextCurve = null;
                try
                {
                    currentCurve = current.Curve2D(face);
                }
                catch (Exception ex)
                {
                    report.Error(joinName + " current Curve2D threw " + ex.GetType().Name + ": " + ex.Message);
                }
                try
                {
                    nextCurve = next.Curve2D(face);
                }
                catch (Exception ex)
                {
                    report.Error(joinName + " next Curve2D threw " + ex.GetType().Name + ": " + ex.Message);
                }
                // If either pcurve lookup threw, the exception was already reported, and the join
                // is skipped without a warning.
                if (currentCurve == null || nextCurve == null)
                {
                    continue;
                }

                double uvGap = UvDistance(face, currentCurve.EndPoint, nextCurve.StartPoint);
                if (uvGap > uvSyncPrecision)
                {
                    if (!TrySynchronizeJoinByIncidentSurfaces(face, current, next, currentCurve, nextCurve,
                        precision, report, joinName,
                        ref synchronizedVertexPositions, ref mergedVertices))
                    {
                        report.Warning(joinName + " vertex sync skipped: pcurve uv gap=" + Format(uvGap));
                    }
                    // A join handled by the incident-surface path, whether it succeeded or not,
                    // does not also go through the shared-position path below.
                    continue;
                }

                GeoPoint endSurface;
                GeoPoint startSurface;
                try
                {
                    endSurface = face.Surface.PointAt(currentCurve.EndPoint);
                    startSurface = face.Surface.PointAt(nextCurve.StartPoint);
                }
                catch (Exception ex)
                {
                    report.Error(joinName + " surface point failed " + ex.GetType().Name + ": " + ex.Message);
                    continue;
                }

                double surfaceGap = endSurface | startSurface;
                if (surfaceGap > surfaceSyncPrecision)
                {
                    if (!TrySynchronizeJoinByIncidentSurfaces(face, current, next, currentCurve, nextCurve,
                        precision, report, joinName,
                        ref synchronizedVertexPositions, ref mergedVertices))
                    {
                        report.Warning(joinName + " vertex sync skipped: pcurve surface gap=" + Format(surfaceGap));
                    }
                    continue;
                }

                Vertex currentEnd = null;
                Vertex nextStart = null;
                try
                {
                    currentEnd = current.EndVertex(face);
                }
                catch (Exception ex)
                {
                    report.Error(joinName + " current end vertex threw " + ex.GetType().Name + ": " + ex.Message);
                }
                try
                {
                    nextStart = next.StartVertex(face);
                }
                catch (Exception ex)
                {
                    report.Error(joinName + " next start vertex threw " + ex.GetType().Name + ": " + ex.Message);
                }
                if (currentEnd == null || nextStart == null)
                {
                    continue;
                }

                // The join target is built from both surface points and both UV endpoints. The
                // same two values are then written to both vertices and both pcurves, so after a
                // successful sync the two sides of the join agree exactly.
                GeoPoint sharedPosition = new GeoPoint(endSurface, startSurface);
                GeoPoint2D sharedUv = new GeoPoint2D(currentCurve.EndPoint, nextCurve.StartPoint);
                // Both vertices must pass before anything is written. If either would move more
                // than the maximum, or disagrees with another incident pcurve, this join is left
                // untouched and a warning explains why.
                if (!CanMoveVertexToPcurveTarget(currentEnd, sharedPosition, precision, report, joinName + ".end") ||
                    !CanMoveVertexToPcurveTarget(nextStart, sharedPosition, precision, report, joinName + ".start"))
                {
                    continue;
                }

                // Some pcurve types may reject an endpoint write. That only yields a warning, and
                // the vertex positions, UV caches and merge below still proceed.
                try
                {
                    currentCurve.EndPoint = sharedUv;
                    nextCurve.StartPoint = sharedUv;
                }
                catch (Exception ex)
                {
                    report.Warning(joinName + " pcurve endpoint sync skipped: " + ex.GetType().Name + ": " + ex.Message);
                }
                // A vertex is overwritten and counted only when it is more than precision from the
                // target. An already aligned join counts no moves but can still count a merge.
                if ((currentEnd.Position | sharedPosition) > precision)
                {
                    currentEnd.Position = sharedPosition;
                    synchronizedVertexPositions++;
                }
                if ((nextStart.Position | sharedPosition) > precision)
                {
                    nextStart.Position = sharedPosition;
                    synchronizedVertexPositions++;
                }
                // The cached UV on the face is always refreshed, even when the 3D position did not
                // move.
                currentEnd.AddPositionOnFace(face, sharedUv);
                nextStart.AddPositionOnFace(face, sharedUv);

                // The 3D curve endpoints of both edges are re-snapped after the vertex moves so
                // the curves follow the new vertex positions. This may rebuild a curve from its
                // pcurves.
                TrySynchronizeCurve3DEndpointsToVertices(current, precision);
                TrySynchronizeCurve3DEndpointsToVertices(next, precision);

                // A merge happens only when the two join vertices are distinct objects, and each
                // merge adds one to mergedVertices.
                if (!ReferenceEquals(currentEnd, nextStart))
                {
                    currentEnd.MergeWith(nextStart);
                    mergedVertices++;
                }
            }
        }

        /// <summary>
        /// Handles a join whose pcurve endpoints disagree by more than the sync tolerance. It looks
        /// for a 3D point that lies on this face's surface and on the surfaces of the faces across
        /// each of the two edges, then moves both vertex clusters there and merges them. Every step
        /// is limited by maxMove = max(precision*100, 1e-3). Each rejection adds a warning and
        /// returns false. Success also adds an informational warning with the remaining gap and the
        /// number of moves.
        /// </summary>
        private static bool TrySynchronizeJoinByIncidentSurfaces(
            Face face,
            Edge current,
            Edge next,
            ICurve2D currentCurve,
            ICurve2D nextCurve,
            double precision,
            BRepFaceLoopValidationReport report,
            string joinName,
            ref int synchronizedVertexPositions,
            ref int mergedVertices)
        {
            if (face == null || face.Surface == null || current == null || next == null || currentCurve == null || nextCurve == null)
            {
                return false;
            }

            Vertex currentEnd = null;
            Vertex nextStart = null;
            // A failed vertex lookup is swallowed. The null check below then returns false, and
            // the caller issues the skip warning.
            try
            {
                currentEnd = current.EndVertex(face);
            }
            catch
            {
            }
            try
            {
                nextStart = next.StartVertex(face);
            }
            catch
            {
            }
            if (currentEnd == null || nextStart == null)
            {
                return false;
            }

            double maxMove = VertexPositionSyncMaxMove(precision);
            GeoPoint currentSurface;
            GeoPoint nextSurface;
            try
            {
                currentSurface = face.Surface.PointAt(currentCurve.EndPoint);
                nextSurface = face.Surface.PointAt(nextCurve.StartPoint);
            }
            catch
            {
                report.Warning(joinName + " incident surface vertex sync skipped: endpoint surface point failed");
                return false;
            }

            double endpointGap = currentSurface | nextSurface;
            // For example, precision 1e-6 gives maxMove 1e-3, so endpoints 2e-3 apart in 3D are
            // rejected before any solving.
            if (endpointGap > maxMove)
            {
                report.Warning(joinName + " incident surface vertex sync skipped: endpoint gap=" +
                    Format(endpointGap) + " max=" + Format(maxMove));
                return false;
            }

            // These are the faces across each edge from this face. Together with this face they
            // supply the three surfaces that meet at the corner.
            Face currentOtherFace = OtherFace(current, face);
            Face nextOtherFace = OtherFace(next, face);
            if (currentOtherFace == null || nextOtherFace == null ||
                currentOtherFace.Surface == null || nextOtherFace.Surface == null)
            {
                report.Warning(joinName + " incident surface vertex sync skipped: missing adjacent face");
                return false;
            }

            GeoPoint2D currentOtherUv;
            GeoPoint2D nextOtherUv;
            if (!TryGetEndpointUv(current, currentOtherFace, currentEnd, out currentOtherUv) ||
                !TryGetEndpointUv(next, nextOtherFace, nextStart, out nextOtherUv))
            {
                report.Warning(joinName + " incident surface vertex sync skipped: adjacent endpoint uv missing");
                return false;
            }

            // The starting guess for the solver uses this face's two pcurve endpoints for the base
            // surface and each edge's pcurve endpoint on its other face for the other two
            // surfaces.
            GeoPoint2D baseUv = new GeoPoint2D(currentCurve.EndPoint, nextCurve.StartPoint);
            GeoPoint target;
            double refinedSurfaceGap;
            if (!TryRefineTripleSurfaceVertex(
                    face.Surface,
                    currentOtherFace.Surface,
                    nextOtherFace.Surface,
                    ref baseUv,
                    ref currentOtherUv,
                    ref nextOtherUv,
                    precision,
                    out target,
                    out refinedSurfaceGap))
            {
                report.Warning(joinName + " incident surface vertex sync skipped: triple refinement failed");
                return false;
            }

            // Neither vertex nor either original endpoint may end up farther than maxMove from the
            // refined point. This stops the solver from converging onto a distant intersection of
            // the three surfaces.
            if ((currentEnd.Position | target) > maxMove ||
                (nextStart.Position | target) > maxMove ||
                (currentSurface | target) > maxMove ||
                (nextSurface | target) > maxMove)
            {
                report.Warning(joinName + " incident surface vertex sync skipped: target move too large");
                return false;
            }

            // The overrides pin the UVs the solver found for exactly these four (edge, face,
            // vertex) endpoints. Every other incident endpoint gets its UV by projecting the
            // target onto its own face surface.
            List<EndpointUvOverride> overrides = new List<EndpointUvOverride>();
            overrides.Add(new EndpointUvOverride { Edge = current, Face = face, Vertex = currentEnd, Uv = baseUv });
            overrides.Add(new EndpointUvOverride { Edge = next, Face = face, Vertex = nextStart, Uv = baseUv });
            overrides.Add(new EndpointUvOverride { Edge = current, Face = currentOtherFace, Vertex = currentEnd, Uv = currentOtherUv });
            overrides.Add(new EndpointUvOverride { Edge = next, Face = nextOtherFace, Vertex = nextStart, Uv = nextOtherUv });

            int oldSynchronized = synchronizedVertexPositions;
            if (!TryMoveIncidentEndpointClusterToTarget(
                    currentEnd,
                    target,
                    precision,
                    overrides,
                    report,
                    joinName + ".end",
                    ref synchronizedVertexPositions))
            {
                report.Warning(joinName + " incident surface vertex sync skipped: end cluster update failed");
                return false;
            }
            // When both ends of the join are already the same vertex, its cluster was moved once
            // above and the second move and the merge are skipped.
            if (!ReferenceEquals(nextStart, currentEnd) &&
                !TryMoveIncidentEndpointClusterToTarget(
                    nextStart,
                    target,
                    precision,
                    overrides,
                    report,
                    joinName + ".start",
                    ref synchronizedVertexPositions))
            {
                report.Warning(joinName + " incident surface vertex sync skipped: start cluster update failed");
                return false;
            }

            if (!ReferenceEquals(nextStart, currentEnd))
            {
                currentEnd.MergeWith(nextStart);
                mergedVertices++;
            }

            // Reported as a warning even on success, so callers see which joins were moved by this
            // path and by how much.
            report.Warning(joinName + " synchronized incident surface vertex maxSurfaceGap=" +
                Format(refinedSurfaceGap) + " moved=" + (synchronizedVertexPositions - oldSynchronized).ToString(CultureInfo.InvariantCulture));
            return true;
        }

        /// <summary>
        /// Returns the face on the other side of the edge, or null when the given face is neither
        /// of the edge's faces. If both face slots hold the same face, that same face is returned.
        /// </summary>
        private static Face OtherFace(Edge edge, Face face)
        {
            if (edge == null || face == null)
            {
                return null;
            }
            if (ReferenceEquals(edge.PrimaryFace, face))
            {
                return edge.SecondaryFace;
            }
            if (ReferenceEquals(edge.SecondaryFace, face))
            {
                return edge.PrimaryFace;
            }
            return null;
        }

        /// <summary>
        /// Finds which end of the edge, in this face's orientation, is the given vertex by
        /// reference, and returns that pcurve endpoint. It returns false, with uv at Origin, when
        /// the pcurve is missing, neither end matches, or a lookup throws.
        /// </summary>
        private static bool TryGetEndpointUv(Edge edge, Face face, Vertex vertex, out GeoPoint2D uv)
        {
            uv = GeoPoint2D.Origin;
            if (edge == null || face == null || vertex == null)
            {
                return false;
            }
            ICurve2D curve = null;
            try
            {
                curve = edge.Curve2D(face);
            }
            catch
            {
                curve = null;
            }
            if (curve == null)
            {
                return false;
            }
            try
            {
                if (ReferenceEquals(edge.StartVertex(face), vertex))
                {
                    uv = curve.StartPoint;
                    return true;
                }
                if (ReferenceEquals(edge.EndVertex(face), vertex))
                {
                    uv = curve.EndPoint;
                    return true;
                }
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// For every edge around the vertex it updates the vertex's endpoint on the primary and
        /// secondary pcurves and on the 3D curve, and then moves the vertex itself. It stops and
        /// returns false at the first edge whose pcurve endpoint cannot be set.
        /// </summary>
        private static bool TryMoveIncidentEndpointClusterToTarget(
            Vertex vertex,
            GeoPoint target,
            double precision,
            List<EndpointUvOverride> overrides,
            BRepFaceLoopValidationReport report,
            string endpointName,
            ref int synchronizedVertexPositions)
        {
            if (vertex == null)
            {
                return false;
            }

            double maxMove = VertexPositionSyncMaxMove(precision);
            // The move is re-checked here because this method is entered once per vertex cluster
            // with the same target.
            if ((vertex.Position | target) > maxMove)
            {
                return false;
            }

            Edge[] incidentEdges;
            try
            {
                incidentEdges = vertex.Edges;
            }
            catch (Exception ex)
            {
                report.Warning(endpointName + " incident endpoint sync skipped: edge lookup threw " + ex.GetType().Name + ": " + ex.Message);
                return false;
            }

            if (incidentEdges == null)
            {
                return false;
            }

            for (int index = 0; index < incidentEdges.Length; index++)
            {
                Edge incidentEdge = incidentEdges[index];
                if (incidentEdge == null)
                {
                    continue;
                }
                if (!TrySetIncidentEndpointOnFace(incidentEdge, incidentEdge.PrimaryFace, vertex, target,
                    precision, overrides, report, endpointName))
                {
                    return false;
                }
                // The secondary face is skipped when it is null or the same object as the primary,
                // so no pcurve slot is updated twice for one face.
                if (incidentEdge.SecondaryFace != null &&
                    !ReferenceEquals(incidentEdge.SecondaryFace, incidentEdge.PrimaryFace) &&
                    !TrySetIncidentEndpointOnFace(incidentEdge, incidentEdge.SecondaryFace, vertex, target,
                        precision, overrides, report, endpointName))
                {
                    return false;
                }
                // A failed 3D endpoint write is ignored. Only pcurve failures abort the cluster
                // move.
                TrySetCurve3DEndpoint(incidentEdge, vertex, target);
            }

            // The vertex is moved last and counted only when it differs from the target by more
            // than precision.
            if ((vertex.Position | target) > precision)
            {
                vertex.Position = target;
                synchronizedVertexPositions++;
            }
            return true;
        }

        /// <summary>
        /// Returns true without doing anything when an input is missing or the vertex is not an
        /// endpoint of the edge on this face. It returns false on lookup or projection failures.
        /// The UV comes from an override, or else from PositionOf(target). The UV is rejected when
        /// its surface point lies more than maxMove from the target.
        /// </summary>
        private static bool TrySetIncidentEndpointOnFace(
            Edge edge,
            Face face,
            Vertex vertex,
            GeoPoint target,
            double precision,
            List<EndpointUvOverride> overrides,
            BRepFaceLoopValidationReport report,
            string endpointName)
        {
            if (edge == null || face == null || face.Surface == null || vertex == null)
            {
                return true;
            }

            bool isStart;
            try
            {
                // The start is tested first. On an edge whose start and end are both this vertex,
                // only the start endpoint of the pcurve is updated by this call.
                if (ReferenceEquals(edge.StartVertex(face), vertex))
                {
                    isStart = true;
                }
                else if (ReferenceEquals(edge.EndVertex(face), vertex))
                {
                    isStart = false;
                }
                else
                {
                    return true;
                }
            }
            catch
            {
                return false;
            }

            ICurve2D curve = null;
            try
            {
                curve = edge.Curve2D(face);
            }
            catch
            {
                curve = null;
            }
            if (curve == null)
            {
                return false;
            }

            GeoPoint2D uv;
            if (!TryFindEndpointOverride(edge, face, vertex, overrides, out uv))
            {
                try
                {
                    uv = face.Surface.PositionOf(target);
                }
                catch
                {
                    return false;
                }
            }

            try
            {
                double surfaceGap = face.Surface.PointAt(uv) | target;
                if (surfaceGap > VertexPositionSyncMaxMove(precision))
                {
                    report.Warning(endpointName + " incident endpoint sync skipped: projected face gap=" +
                        Format(surfaceGap));
                    return false;
                }
            }
            catch
            {
                return false;
            }

            try
            {
                if (isStart)
                {
                    curve.StartPoint = uv;
                }
                else
                {
                    curve.EndPoint = uv;
                }
                // The modified curve is assigned back to whichever pcurve slot belongs to this
                // face. If the face matches neither slot, only the curve object and the vertex
                // cache change.
                if (ReferenceEquals(edge.PrimaryFace, face))
                {
                    edge.PrimaryCurve2D = curve;
                }
                else if (ReferenceEquals(edge.SecondaryFace, face))
                {
                    edge.SecondaryCurve2D = curve;
                }
                vertex.AddPositionOnFace(face, uv);
                return true;
            }
            catch (Exception ex)
            {
                report.Warning(endpointName + " incident endpoint sync skipped: set pcurve threw " +
                    ex.GetType().Name + ": " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// A linear search by reference identity over the caller's list, which holds four entries.
        /// The first match wins.
        /// </summary>
        private static bool TryFindEndpointOverride(
            Edge edge,
            Face face,
            Vertex vertex,
            List<EndpointUvOverride> overrides,
            out GeoPoint2D uv)
        {
            uv = GeoPoint2D.Origin;
            if (overrides == null)
            {
                return false;
            }

            for (int index = 0; index < overrides.Count; index++)
            {
                EndpointUvOverride entry = overrides[index];
                if (entry != null && ReferenceEquals(entry.Edge, edge) && ReferenceEquals(entry.Face, face) &&
                    ReferenceEquals(entry.Vertex, vertex))
                {
                    uv = entry.Uv;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Uses the edge's own Vertex1 and Vertex2, not the face orientation. When both are the
        /// same vertex, both branches fire and both ends of the 3D curve move to the target.
        /// Exceptions from the setters are ignored.
        /// </summary>
        private static void TrySetCurve3DEndpoint(Edge edge, Vertex vertex, GeoPoint target)
        {
            if (edge == null || edge.Curve3D == null || vertex == null)
            {
                return;
            }
            try
            {
                if (ReferenceEquals(edge.Vertex1, vertex))
                {
                    edge.Curve3D.StartPoint = target;
                }
                if (ReferenceEquals(edge.Vertex2, vertex))
                {
                    edge.Curve3D.EndPoint = target;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Runs a damped Gauss-Newton solve with a backtracking line search on six unknowns, the u
        /// and v on each of three surfaces, to make the three surface points coincide. The residual
        /// is base minus first and base minus second. It runs at most 14 iterations, each with up
        /// to 8 step halvings. It tracks the best point seen and always writes it to the ref and
        /// out arguments. It succeeds when some iteration's gap reaches solverPrecision, or when
        /// the final best gap is at most max(10*solverPrecision, 1e-6).
        /// </summary>
        private static bool TryRefineTripleSurfaceVertex(
            ISurface baseSurface,
            ISurface firstOtherSurface,
            ISurface secondOtherSurface,
            ref GeoPoint2D baseUv,
            ref GeoPoint2D firstOtherUv,
            ref GeoPoint2D secondOtherUv,
            double precision,
            out GeoPoint target,
            out double maxSurfaceGap)
        {
            target = GeoPoint.Origin;
            maxSurfaceGap = double.PositiveInfinity;
            if (baseSurface == null || firstOtherSurface == null || secondOtherSurface == null)
            {
                return false;
            }

            GeoPoint2D bestBaseUv = baseUv;
            GeoPoint2D bestFirstOtherUv = firstOtherUv;
            GeoPoint2D bestSecondOtherUv = secondOtherUv;
            GeoPoint bestTarget = GeoPoint.Origin;
            double bestGap = double.PositiveInfinity;
            // Floors the target at 1e-7. For example, precision 1e-9 still uses 1e-7, and the
            // final acceptance is then max(1e-6, 1e-6) = 1e-6.
            double solverPrecision = Math.Max(NormalizePrecision(precision), 1e-7);
            for (int iteration = 0; iteration < 14; iteration++)
            {
                GeoPoint basePoint;
                GeoPoint firstOtherPoint;
                GeoPoint secondOtherPoint;
                GeoVector baseDu;
                GeoVector baseDv;
                GeoVector firstOtherDu;
                GeoVector firstOtherDv;
                GeoVector secondOtherDu;
                GeoVector secondOtherDv;
                if (!EvaluateTripleSurface(
                        baseSurface,
                        firstOtherSurface,
                        secondOtherSurface,
                        baseUv,
                        firstOtherUv,
                        secondOtherUv,
                        out basePoint,
                        out firstOtherPoint,
                        out secondOtherPoint,
                        out baseDu,
                        out baseDv,
                        out firstOtherDu,
                        out firstOtherDv,
                        out secondOtherDu,
                        out secondOtherDv))
                {
                    break;
                }

                double dBase = basePoint | firstOtherPoint;
                double dAdjacent = basePoint | secondOtherPoint;
                double dFacePair = firstOtherPoint | secondOtherPoint;
                // The gap is the largest of the three pairwise distances, so all three points must
                // be close, not just two pairs.
                double iterationGap = Math.Max(dBase, Math.Max(dAdjacent, dFacePair));
                if (iterationGap < bestGap)
                {
                    bestGap = iterationGap;
                    bestBaseUv = baseUv;
                    bestFirstOtherUv = firstOtherUv;
                    bestSecondOtherUv = secondOtherUv;
                    // The candidate target is built from all three surface points.
                    bestTarget = new GeoPoint(basePoint, firstOtherPoint, secondOtherPoint);
                }
                if (iterationGap <= solverPrecision)
                {
                    baseUv = bestBaseUv;
                    firstOtherUv = bestFirstOtherUv;
                    secondOtherUv = bestSecondOtherUv;
                    target = bestTarget;
                    maxSurfaceGap = bestGap;
                    return true;
                }

                // Rows 0-2 hold the residual base minus first, and rows 3-5 hold base minus
                // second. The base surface derivatives (columns 0-1) appear in both row blocks.
                // The first other surface's derivatives (columns 2-3) appear only in rows 0-2, and
                // the second's (columns 4-5) only in rows 3-5. Both are negated because they enter
                // the residual with a minus sign.
                double[,] jacobian = new double[6, 6];
                FillTripleSurfaceJacobianColumn(jacobian, 0, baseDu, true, true);
                FillTripleSurfaceJacobianColumn(jacobian, 1, baseDv, true, true);
                FillTripleSurfaceJacobianColumn(jacobian, 2, -firstOtherDu, true, false);
                FillTripleSurfaceJacobianColumn(jacobian, 3, -firstOtherDv, true, false);
                FillTripleSurfaceJacobianColumn(jacobian, 4, -secondOtherDu, false, true);
                FillTripleSurfaceJacobianColumn(jacobian, 5, -secondOtherDv, false, true);

                double[] residual = new double[6];
                GeoVector r0 = basePoint - firstOtherPoint;
                GeoVector r1 = basePoint - secondOtherPoint;
                residual[0] = r0.x;
                residual[1] = r0.y;
                residual[2] = r0.z;
                residual[3] = r1.x;
                residual[4] = r1.y;
                residual[5] = r1.z;

                double[,] normal = new double[6, 6];
                double[] rhs = new double[6];
                double maxDiag = 0.0;
                // Builds the normal equations JᵀJ·δ = −Jᵀr, accumulating row by row.
                for (int row = 0; row < 6; row++)
                {
                    for (int column = 0; column < 6; column++)
                    {
                        rhs[column] -= jacobian[row, column] * residual[row];
                        for (int other = 0; other < 6; other++)
                        {
                            normal[column, other] += jacobian[row, column] * jacobian[row, other];
                        }
                    }
                }
                for (int index = 0; index < 6; index++)
                {
                    if (normal[index, index] > maxDiag)
                    {
                        maxDiag = normal[index, index];
                    }
                }
                // The diagonal damping is max(maxDiag*1e-10, 1e-12). It keeps the 6x6 system
                // solvable when a derivative vanishes or tangents are parallel. For example,
                // maxDiag 4 adds 4e-10 to each diagonal entry.
                double damping = Math.Max(maxDiag * 1e-10, 1e-12);
                for (int index = 0; index < 6; index++)
                {
                    normal[index, index] += damping;
                }

                double[] delta;
                if (!SolveLinearSystem(normal, rhs, out delta))
                {
                    break;
                }

                bool improved = false;
                // Tries steps of 1, 0.5, 0.25 and so on down to 1/128. It accepts the first step
                // whose gap beats this iteration's gap. A step whose evaluation fails counts as no
                // improvement at that size.
                double step = 1.0;
                for (int trial = 0; trial < 8; trial++)
                {
                    GeoPoint2D trialBase = new GeoPoint2D(
                        baseUv.x + step * delta[0],
                        baseUv.y + step * delta[1]);
                    GeoPoint2D trialFirstOther = new GeoPoint2D(
                        firstOtherUv.x + step * delta[2],
                        firstOtherUv.y + step * delta[3]);
                    GeoPoint2D trialSecondOther = new GeoPoint2D(
                        secondOtherUv.x + step * delta[4],
                        secondOtherUv.y + step * delta[5]);

                    GeoPoint trialBasePoint;
                    GeoPoint trialFirstOtherPoint;
                    GeoPoint trialSecondOtherPoint;
                    GeoVector trialBaseDu;
                    GeoVector trialBaseDv;
                    GeoVector trialFirstOtherDu;
                    GeoVector trialFirstOtherDv;
                    GeoVector trialSecondOtherDu;
                    GeoVector trialSecondOtherDv;
                    if (EvaluateTripleSurface(
                            baseSurface,
                            firstOtherSurface,
                            secondOtherSurface,
                            trialBase,
                            trialFirstOther,
                            trialSecondOther,
                            out trialBasePoint,
                            out trialFirstOtherPoint,
                            out trialSecondOtherPoint,
                            out trialBaseDu,
                            out trialBaseDv,
                            out trialFirstOtherDu,
                            out trialFirstOtherDv,
                            out trialSecondOtherDu,
                            out trialSecondOtherDv))
                    {
                        double trialGap = Math.Max(trialBasePoint | trialFirstOtherPoint,
                            Math.Max(trialBasePoint | trialSecondOtherPoint,
                            trialFirstOtherPoint | trialSecondOtherPoint));
                        if (trialGap < iterationGap)
                        {
                            baseUv = trialBase;
                            firstOtherUv = trialFirstOther;
                            secondOtherUv = trialSecondOther;
                            improved = true;
                            break;
                        }
                    }

                    step *= 0.5;
                }

                // When no step improves the gap, the solve stops. The best point seen so far is
                // still returned below.
                if (!improved)
                {
                    break;
                }
            }

            // Reached after 14 iterations or an early break. The outputs are the best state seen,
            // not the last one tried.
            baseUv = bestBaseUv;
            firstOtherUv = bestFirstOtherUv;
            secondOtherUv = bestSecondOtherUv;
            target = bestTarget;
            maxSurfaceGap = bestGap;
            return bestGap <= Math.Max(solverPrecision * 10.0, 1e-6);
        }

        /// <summary>
        /// Defaults every output first so all are assigned even when a surface throws. It returns
        /// false when any surface throws or any of the six derivatives is invalid.
        /// </summary>
        private static bool EvaluateTripleSurface(
            ISurface baseSurface,
            ISurface firstOtherSurface,
            ISurface secondOtherSurface,
            GeoPoint2D baseUv,
            GeoPoint2D firstOtherUv,
            GeoPoint2D secondOtherUv,
            out GeoPoint basePoint,
            out GeoPoint firstOtherPoint,
            out GeoPoint secondOtherPoint,
            out GeoVector baseDu,
            out GeoVector baseDv,
            out GeoVector firstOtherDu,
            out GeoVector firstOtherDv,
            out GeoVector secondOtherDu,
            out GeoVector secondOtherDv)
        {
            basePoint = GeoPoint.Origin;
            firstOtherPoint = GeoPoint.Origin;
            secondOtherPoint = GeoPoint.Origin;
            baseDu = GeoVector.NullVector;
            baseDv = GeoVector.NullVector;
            firstOtherDu = GeoVector.NullVector;
            firstOtherDv = GeoVector.NullVector;
            secondOtherDu = GeoVector.NullVector;
            secondOtherDv = GeoVector.NullVector;
            try
            {
                baseSurface.DerivationAt(baseUv, out basePoint, out baseDu, out baseDv);
                firstOtherSurface.DerivationAt(firstOtherUv, out firstOtherPoint, out firstOtherDu, out firstOtherDv);
                secondOtherSurface.DerivationAt(secondOtherUv, out secondOtherPoint, out secondOtherDu, out secondOtherDv);
                return baseDu.IsValid() && baseDv.IsValid() &&
                    firstOtherDu.IsValid() && firstOtherDv.IsValid() &&
                    secondOtherDu.IsValid() && secondOtherDv.IsValid();
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Writes one derivative into the Jacobian column for the unknown it belongs to, in the row
        /// blocks of the residuals that depend on that unknown.
        /// </summary>
        private static void FillTripleSurfaceJacobianColumn(
            double[,] jacobian,
            int column,
            GeoVector derivative,
            bool firstResidual,
            bool secondResidual)
        {
            if (firstResidual)
            {
                jacobian[0, column] = derivative.x;
                jacobian[1, column] = derivative.y;
                jacobian[2, column] = derivative.z;
            }
            if (secondResidual)
            {
                jacobian[3, column] = derivative.x;
                jacobian[4, column] = derivative.y;
                jacobian[5, column] = derivative.z;
            }
        }

        /// <summary>
        /// Solves by Gauss-Jordan elimination with partial pivoting on an augmented copy, so the
        /// input matrix and rhs are not modified. It returns false on a size mismatch, or when a
        /// pivot column's largest remaining magnitude is below 1e-30.
        /// </summary>
        private static bool SolveLinearSystem(double[,] matrix, double[] rhs, out double[] result)
        {
            result = null;
            if (matrix == null || rhs == null)
            {
                return false;
            }
            int n = rhs.Length;
            if (matrix.GetLength(0) != n || matrix.GetLength(1) != n)
            {
                return false;
            }

            double[,] augmented = new double[n, n + 1];
            for (int row = 0; row < n; row++)
            {
                for (int column = 0; column < n; column++)
                {
                    augmented[row, column] = matrix[row, column];
                }
                augmented[row, n] = rhs[row];
            }

            for (int pivot = 0; pivot < n; pivot++)
            {
                int maxRow = pivot;
                double maxValue = Math.Abs(augmented[pivot, pivot]);
                for (int row = pivot + 1; row < n; row++)
                {
                    double value = Math.Abs(augmented[row, pivot]);
                    if (value > maxValue)
                    {
                        maxValue = value;
                        maxRow = row;
                    }
                }
                if (maxValue < 1e-30)
                {
                    return false;
                }
                if (maxRow != pivot)
                {
                    for (int column = pivot; column <= n; column++)
                    {
                        double tmp = augmented[pivot, column];
                        augmented[pivot, column] = augmented[maxRow, column];
                        augmented[maxRow, column] = tmp;
                    }
                }

                double diagonal = augmented[pivot, pivot];
                // Scales the pivot row to put 1 on the diagonal. Eliminating the pivot column from
                // every other row, both above and below, leaves the identity, so the last column
                // ends up holding the solution.
                for (int column = pivot; column <= n; column++)
                {
                    augmented[pivot, column] /= diagonal;
                }

                for (int row = 0; row < n; row++)
                {
                    if (row == pivot)
                    {
                        continue;
                    }
                    double factor = augmented[row, pivot];
                    // Rows that already hold 0 in the pivot column need no elimination.
                    if (Math.Abs(factor) < 1e-30)
                    {
                        continue;
                    }
                    for (int column = pivot; column <= n; column++)
                    {
                        augmented[row, column] -= factor * augmented[pivot, column];
                    }
                }
            }

            result = new double[n];
            for (int index = 0; index < n; index++)
            {
                result[index] = augmented[index, n];
            }
            return true;
        }

        /// <summary>
        /// Checks only and changes nothing. The vertex may move at most maxMove, and for every
        /// incident edge, on each of its faces, the surface point at that edge's pcurve endpoint
        /// for this vertex must lie within max(precision*50, 1e-5) of the target. A null
        /// incident-edge array counts as agreement.
        /// </summary>
        private static bool CanMoveVertexToPcurveTarget(
            Vertex vertex,
            GeoPoint target,
            double precision,
            BRepFaceLoopValidationReport report,
            string endpointName)
        {
            if (vertex == null)
            {
                return false;
            }

            double maxMove = VertexPositionSyncMaxMove(precision);
            double distance = vertex.Position | target;
            if (distance > maxMove)
            {
                report.Warning(endpointName + " vertex position sync skipped: move=" + Format(distance) +
                    " max=" + Format(maxMove));
                return false;
            }

            double allowed = VertexPositionSyncSurfaceTolerance(precision);
            Edge[] incidentEdges;
            try
            {
                incidentEdges = vertex.Edges;
            }
            catch (Exception ex)
            {
                report.Warning(endpointName + " vertex position sync skipped: incident edge lookup threw " +
                    ex.GetType().Name + ": " + ex.Message);
                return false;
            }

            if (incidentEdges == null)
            {
                return true;
            }

            for (int edgeIndex = 0; edgeIndex < incidentEdges.Length; edgeIndex++)
            {
                Edge incidentEdge = incidentEdges[edgeIndex];
                if (incidentEdge == null)
                {
                    continue;
                }

                if (!IncidentEdgeEndpointAgreesWithTarget(incidentEdge, incidentEdge.PrimaryFace,
                    vertex, target, allowed, report, endpointName))
                {
                    return false;
                }
                if (incidentEdge.SecondaryFace != null &&
                    !ReferenceEquals(incidentEdge.SecondaryFace, incidentEdge.PrimaryFace) &&
                    !IncidentEdgeEndpointAgreesWithTarget(incidentEdge, incidentEdge.SecondaryFace,
                        vertex, target, allowed, report, endpointName))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Returns true when the check does not apply: missing data, a face not on the edge, the
        /// vertex not on the edge, or no pcurve. Vertex1 is the pcurve start when the edge runs
        /// forward on this face and the end when it runs reversed. Vertex2 is the opposite end.
        /// When Vertex1 and Vertex2 are the same vertex, the Vertex1 branch is used.
        /// </summary>
        private static bool IncidentEdgeEndpointAgreesWithTarget(
            Edge edge,
            Face face,
            Vertex vertex,
            GeoPoint target,
            double allowed,
            BRepFaceLoopValidationReport report,
            string endpointName)
        {
            if (edge == null || face == null || face.Surface == null || vertex == null)
            {
                return true;
            }
            if (!ReferenceEquals(edge.PrimaryFace, face) && !ReferenceEquals(edge.SecondaryFace, face))
            {
                return true;
            }
            if (!ReferenceEquals(edge.Vertex1, vertex) && !ReferenceEquals(edge.Vertex2, vertex))
            {
                return true;
            }

            try
            {
                ICurve2D curve = edge.Curve2D(face);
                if (curve == null)
                {
                    return true;
                }

                bool forward = edge.Forward(face);
                GeoPoint2D edgeUv;
                if (ReferenceEquals(edge.Vertex1, vertex))
                {
                    edgeUv = forward ? curve.StartPoint : curve.EndPoint;
                }
                else
                {
                    edgeUv = forward ? curve.EndPoint : curve.StartPoint;
                }

                GeoPoint edgeSurfacePoint = face.Surface.PointAt(edgeUv);
                double gap = edgeSurfacePoint | target;
                if (gap > allowed)
                {
                    report.Warning(endpointName + " vertex position sync skipped: incident pcurve disagreement gap=" +
                        Format(gap) + " allowed=" + Format(allowed));
                    return false;
                }
            }
            catch (Exception ex)
            {
                report.Warning(endpointName + " vertex position sync skipped: incident pcurve check threw " +
                    ex.GetType().Name + ": " + ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Snaps the 3D curve endpoints first. If a gap still remains, it rebuilds the curve from
        /// the stored pcurves and snaps again, counting the rebuild as one change. An edge with no
        /// 3D curve has an infinite gap, so the rebuild is attempted and can create one.
        /// </summary>
        private static int SynchronizeCurve3DEndpointsToVertices(Edge edge, double precision)
        {
            if (edge == null || edge.Vertex1 == null || edge.Vertex2 == null)
            {
                return 0;
            }

            int changes = 0;
            double allowed = NormalizePrecision(precision);

            changes += SynchronizeCurve3DEndpointsDirect(edge, allowed);

            if (Curve3DEndpointGap(edge) > allowed && TryRebuildCurve3DFromStoredPCurves(edge, allowed))
            {
                changes++;
                changes += SynchronizeCurve3DEndpointsDirect(edge, allowed);
            }

            return changes;
        }

        /// <summary>
        /// Works on a clone of the pcurve, so the edge's stored curve is replaced only when at
        /// least one endpoint moved. Each endpoint target is the vertex position projected by
        /// PositionOf and shifted by whole periods to lie near the current endpoint. The vertex UV
        /// cache is updated even when the endpoint did not move.
        /// </summary>
        private static int SynchronizePCurveEndpointsFromVertices(Edge edge, Face face, double precision)
        {
            if (edge == null || face == null || face.Surface == null)
            {
                return 0;
            }

            ICurve2D curve = null;
            try
            {
                curve = edge.Curve2D(face) == null ? null : edge.Curve2D(face).Clone();
            }
            catch
            {
                curve = null;
            }
            if (curve == null)
            {
                return 0;
            }

            int changes = 0;
            try
            {
                Vertex start = edge.StartVertex(face);
                Vertex end = edge.EndVertex(face);
                if (start != null)
                {
                    GeoPoint2D targetUv = face.Surface.PositionOf(start.Position);
                    targetUv = AdjustPeriodicNear(face.Surface, curve.StartPoint, targetUv);
                    if (UvDistance(face, curve.StartPoint, targetUv) > precision)
                    {
                        curve.StartPoint = targetUv;
                        changes++;
                    }
                    start.AddPositionOnFace(face, targetUv);
                }
                if (end != null)
                {
                    GeoPoint2D targetUv = face.Surface.PositionOf(end.Position);
                    targetUv = AdjustPeriodicNear(face.Surface, curve.EndPoint, targetUv);
                    if (UvDistance(face, curve.EndPoint, targetUv) > precision)
                    {
                        curve.EndPoint = targetUv;
                        changes++;
                    }
                    end.AddPositionOnFace(face, targetUv);
                }

                if (changes > 0)
                {
                    if (ReferenceEquals(edge.PrimaryFace, face))
                    {
                        edge.PrimaryCurve2D = curve;
                    }
                    else if (ReferenceEquals(edge.SecondaryFace, face))
                    {
                        edge.SecondaryCurve2D = curve;
                    }
                }
            }
            catch
            {
                return 0;
            }

            return changes;
        }

        /// <summary>
        /// Shifts uv by whole periods until it lies within half a period of the reference. For
        /// example, with period 6.283, reference u=6.2 and uv.x=0.1, the difference 6.1 exceeds
        /// 3.14, so uv.x becomes 6.383. Non-periodic directions and periods at or below eps are
        /// left alone.
        /// </summary>
        private static GeoPoint2D AdjustPeriodicNear(ISurface surface, GeoPoint2D reference, GeoPoint2D uv)
        {
            if (surface == null)
            {
                return uv;
            }

            try
            {
                if (surface.IsUPeriodic)
                {
                    double period = surface.UPeriod;
                    if (period > Precision.eps)
                    {
                        while (uv.x - reference.x > period / 2.0)
                        {
                            uv.x -= period;
                        }
                        while (reference.x - uv.x > period / 2.0)
                        {
                            uv.x += period;
                        }
                    }
                }
                if (surface.IsVPeriodic)
                {
                    double period = surface.VPeriod;
                    if (period > Precision.eps)
                    {
                        while (uv.y - reference.y > period / 2.0)
                        {
                            uv.y -= period;
                        }
                        while (reference.y - uv.y > period / 2.0)
                        {
                            uv.y += period;
                        }
                    }
                }
            }
            catch
            {
            }
            return uv;
        }

        /// <summary>
        /// Pairs Vertex1 with the curve start and Vertex2 with the curve end, in the edge's own
        /// orientation. Each endpoint is compared and written in its own try, so a failure on one
        /// end does not block the other.
        /// </summary>
        private static int SynchronizeCurve3DEndpointsDirect(Edge edge, double allowed)
        {
            if (edge == null || edge.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null)
            {
                return 0;
            }

            int changes = 0;
            try
            {
                if ((edge.Curve3D.StartPoint | edge.Vertex1.Position) > allowed)
                {
                    edge.Curve3D.StartPoint = edge.Vertex1.Position;
                    changes++;
                }
            }
            catch
            {
            }
            try
            {
                if ((edge.Curve3D.EndPoint | edge.Vertex2.Position) > allowed)
                {
                    edge.Curve3D.EndPoint = edge.Vertex2.Position;
                    changes++;
                }
            }
            catch
            {
            }
            return changes;
        }

        /// <summary>
        /// Returns the larger of the two endpoint gaps. It returns infinity when something is
        /// missing or throws, and that makes the caller attempt a rebuild.
        /// </summary>
        private static double Curve3DEndpointGap(Edge edge)
        {
            if (edge == null || edge.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null)
            {
                return double.PositiveInfinity;
            }

            try
            {
                double gap1 = edge.Curve3D.StartPoint | edge.Vertex1.Position;
                double gap2 = edge.Curve3D.EndPoint | edge.Vertex2.Position;
                return Math.Max(gap1, gap2);
            }
            catch
            {
                return double.PositiveInfinity;
            }
        }

        /// <summary>
        /// Orients the primary pcurve, and the secondary one if present, to the edge's direction by
        /// reversing it when the edge runs backwards on that face. It first tries a canonical curve
        /// built from both pcurves, and falls back to Make3dCurve on the primary pcurve alone. The
        /// result is reversed if that fits Vertex1 and Vertex2 better. The curve is then stored,
        /// along with each pcurve in the orientation that fits its face.
        /// </summary>
        private static bool TryRebuildCurve3DFromStoredPCurves(Edge edge, double precision)
        {
            if (edge == null || edge.Vertex1 == null || edge.Vertex2 == null)
            {
                return false;
            }

            Face primaryFace = edge.PrimaryFace;
            ICurve2D primary = edge.PrimaryCurve2D;
            if (primaryFace == null || primaryFace.Surface == null || primary == null)
            {
                return false;
            }

            try
            {
                bool primaryForward = edge.Forward(primaryFace);
                ICurve2D orientedPrimary = primary.Clone();
                if (!primaryForward)
                {
                    orientedPrimary.Reverse();
                }

                ICurve rebuilt = null;
                ICurve2D canonicalPrimary = null;
                ICurve2D canonicalSecondary = null;

                Face secondaryFace = edge.SecondaryFace;
                ICurve2D secondary = edge.SecondaryCurve2D;
                if (secondaryFace != null && secondaryFace.Surface != null && secondary != null)
                {
                    bool secondaryForward = edge.Forward(secondaryFace);
                    ICurve2D orientedSecondary = secondary.Clone();
                    if (!secondaryForward)
                    {
                        orientedSecondary.Reverse();
                    }

                    // Clamps the tolerance to between 1e-5 and 1e-4. For example, precision 1e-8
                    // gives 1e-5, 1e-6 gives 1e-4, and 1e-5 is capped at 1e-4.
                    double dualPrecision = Math.Min(Math.Max(precision * 100.0, 1e-5), 1e-4);
                    ICurve builtCurve;
                    ICurve2D builtPrimary;
                    ICurve2D builtSecondary;
                    string dualReport;
                    if (BRepOffsetTrim.TryBuildCanonicalCurveFromStoredPCurves(
                        primaryFace,
                        orientedPrimary,
                        secondaryFace,
                        orientedSecondary,
                        dualPrecision,
                        out builtCurve,
                        out builtPrimary,
                        out builtSecondary,
                        out dualReport))
                    {
                        rebuilt = builtCurve;
                        canonicalPrimary = builtPrimary;
                        canonicalSecondary = builtSecondary;
                    }
                }

                if (rebuilt == null)
                {
                    rebuilt = primaryFace.Surface.Make3dCurve(orientedPrimary);
                    // In the fallback canonicalSecondary stays null, so the secondary pcurve slot
                    // is left as it was.
                    canonicalPrimary = orientedPrimary.Clone();
                }
                if (rebuilt == null)
                {
                    return false;
                }

                if (edge.Vertex1 != null && edge.Vertex2 != null)
                {
                    double direct = (rebuilt.StartPoint | edge.Vertex1.Position) +
                        (rebuilt.EndPoint | edge.Vertex2.Position);
                    double reversed = (rebuilt.StartPoint | edge.Vertex2.Position) +
                        (rebuilt.EndPoint | edge.Vertex1.Position);
                    // Compares the summed endpoint distances for both directions. For example,
                    // direct 2.0 against reversed 0.001 reverses the curve and both canonical
                    // pcurves together. A tie keeps the curve's direction.
                    if (reversed + Precision.eps < direct)
                    {
                        rebuilt.Reverse();
                        if (canonicalPrimary != null)
                        {
                            canonicalPrimary.Reverse();
                        }
                        if (canonicalSecondary != null)
                        {
                            canonicalSecondary.Reverse();
                        }
                    }
                }

                edge.Curve3D = rebuilt;
                if (canonicalPrimary != null)
                {
                    edge.PrimaryCurve2D = ChooseStoredPCurveOrientation(
                        canonicalPrimary,
                        primaryFace,
                        edge.Forward(primaryFace),
                        edge.Vertex1,
                        edge.Vertex2);
                }
                if (secondaryFace != null && secondaryFace.Surface != null && canonicalSecondary != null)
                {
                    edge.SecondaryCurve2D = ChooseStoredPCurveOrientation(
                        canonicalSecondary,
                        secondaryFace,
                        edge.Forward(secondaryFace),
                        edge.Vertex1,
                        edge.Vertex2);
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns a reversed clone only when it is better than the given curve by more than eps.
        /// Ties and exceptions keep the given curve.
        /// </summary>
        private static ICurve2D ChooseStoredPCurveOrientation(
            ICurve2D curve,
            Face face,
            bool forward,
            Vertex vertex1,
            Vertex vertex2)
        {
            if (curve == null || face == null || face.Surface == null || vertex1 == null || vertex2 == null)
            {
                return curve;
            }
            try
            {
                ICurve2D reversed = curve.Clone();
                reversed.Reverse();

                double direct = StoredPCurveVertexGap(curve, face, forward, vertex1, vertex2);
                double reversedGap = StoredPCurveVertexGap(reversed, face, forward, vertex1, vertex2);
                if (reversedGap + Precision.eps < direct)
                {
                    return reversed;
                }
            }
            catch
            {
            }

            return curve;
        }

        /// <summary>
        /// Maps the loop-direction start and end (swapped when not forward) onto the surface and
        /// sums their distances to Vertex1 and Vertex2. It returns infinity for missing input.
        /// </summary>
        private static double StoredPCurveVertexGap(
            ICurve2D curve,
            Face face,
            bool forward,
            Vertex vertex1,
            Vertex vertex2)
        {
            if (curve == null || face == null || face.Surface == null || vertex1 == null || vertex2 == null)
            {
                return double.PositiveInfinity;
            }
            GeoPoint p0 = face.Surface.PointAt(forward ? curve.StartPoint : curve.EndPoint);
            GeoPoint p1 = face.Surface.PointAt(forward ? curve.EndPoint : curve.StartPoint);
            return (p0 | vertex1.Position) + (p1 | vertex2.Position);
        }

        private static void TrySynchronizeCurve3DEndpointsToVertices(Edge edge, double precision)
        {
            SynchronizeCurve3DEndpointsToVertices(edge, precision);
        }

        /// <summary>
        /// With precision 1e-6 this gives 5e-5, and with precision 1e-4 it gives 5e-3. The 1e-5
        /// floor applies to any precision below 2e-7.
        /// </summary>
        private static double VertexPositionSyncSurfaceTolerance(double precision)
        {
            precision = NormalizePrecision(precision);
            return Math.Max(precision * 50.0, 1e-5);
        }

        /// <summary>
        /// This is at least 1e-3 whatever the precision. Precision 1e-4 gives 1e-2.
        /// </summary>
        private static double VertexPositionSyncMaxMove(double precision)
        {
            precision = NormalizePrecision(precision);
            return Math.Max(precision * 100.0, 1e-3);
        }

        private static void RepairFacePCurvesFrom3DCurves(
            Face face,
            string faceName,
            double precision,
            double repairPrecision,
            HashSet<EdgeFaceKey> visited,
            BRepFaceLoopValidationReport report,
            ref int repairedPCurves)
        {
            if (face == null)
            {
                report.Error(faceName + " is null");
                return;
            }

            if (face.Surface == null)
            {
                report.Error(faceName + " surface is null");
                return;
            }

            RepairLoopPCurvesFrom3DCurves(face, face.OutlineEdges, faceName + ".outline",
                precision, repairPrecision, visited, report, ref repairedPCurves);
            for (int hole = 0; hole < face.HoleCount; hole++)
            {
                RepairLoopPCurvesFrom3DCurves(face, face.HoleEdges(hole),
                    faceName + ".hole[" + hole.ToString(CultureInfo.InvariantCulture) + "]",
                    precision, repairPrecision, visited, report, ref repairedPCurves);
            }
        }

        /// <summary>
        /// Skips (edge, face) pairs already seen and keeps pcurves that are coherent. Otherwise it
        /// requires a 3D curve within repairPrecision of the surface at five samples. It then
        /// projects the curve, orients the result to the face, fits it to the face domain, verifies
        /// it, and stores it in the matching slot. The pair is marked visited before these checks,
        /// so a failed repair is not retried later in the same shell call.
        /// </summary>
        private static void RepairLoopPCurvesFrom3DCurves(
            Face face,
            Edge[] edges,
            string loopName,
            double precision,
            double repairPrecision,
            HashSet<EdgeFaceKey> visited,
            BRepFaceLoopValidationReport report,
            ref int repairedPCurves)
        {
            if (edges == null)
            {
                return;
            }

            for (int index = 0; index < edges.Length; index++)
            {
                Edge edge = edges[index];
                string edgeName = loopName + ".edge[" + index.ToString(CultureInfo.InvariantCulture) + "]";
                if (edge == null)
                {
                    report.Error(edgeName + " is null");
                    continue;
                }

                EdgeFaceKey key = new EdgeFaceKey(edge, face);
                if (!visited.Add(key))
                {
                    continue;
                }

                ICurve2D curve = null;
                try
                {
                    curve = edge.Curve2D(face);
                }
                catch (Exception ex)
                {
                    report.Error(edgeName + " Curve2D threw " + ex.GetType().Name + ": " + ex.Message);
                }

                // Coherence uses the base precision for the endpoints and 100 times that for the
                // sampled check.
                if (curve != null && IsPcurveGeometricallyCoherent(face, edge, curve, precision))
                {
                    continue;
                }

                if (edge.Curve3D == null)
                {
                    report.Error(edgeName + " cannot repair pcurve: edge has no 3d curve");
                    continue;
                }

                // A 3D curve that leaves the face surface cannot yield a faithful projection, so
                // it is refused before projecting.
                double curveSurfaceGap = MaxCurveSurfaceDistance(face, edge.Curve3D);
                if (curveSurfaceGap > repairPrecision)
                {
                    report.Error(edgeName + " cannot repair pcurve: 3d curve not on face maxSurfaceDistance=" +
                        Format(curveSurfaceGap));
                    continue;
                }

                ICurve2D projected = null;
                try
                {
                    projected = face.Surface.GetProjectedCurve(edge.Curve3D, precision);
                }
                catch (Exception ex)
                {
                    report.Error(edgeName + " GetProjectedCurve threw " + ex.GetType().Name + ": " + ex.Message);
                    continue;
                }

                if (projected == null)
                {
                    report.Error(edgeName + " cannot repair pcurve: projection returned null");
                    continue;
                }

                // The projection follows the 3D curve's direction. It is reversed for edges that
                // run backwards on this face so that it follows loop order, which
                // IsProjectedPcurveOnCurve expects when it samples 1−t.
                if (!edge.Forward(face))
                {
                    projected.Reverse();
                }
                try
                {
                    SurfaceHelper.AdjustPeriodic(face.Surface, face.Domain, projected);
                }
                catch
                {
                    // AdjustPeriodic is best-effort; the validation step below still rejects invalid UV.
                }

                double projectedGap;
                if (!IsProjectedPcurveOnCurve(face, edge, projected, repairPrecision, out projectedGap))
                {
                    report.Error(edgeName + " projected pcurve rejected: surface/curve gap=" + Format(projectedGap));
                    continue;
                }

                if (ReferenceEquals(face, edge.PrimaryFace))
                {
                    edge.PrimaryCurve2D = projected;
                }
                else if (ReferenceEquals(face, edge.SecondaryFace))
                {
                    edge.SecondaryCurve2D = projected;
                }
                else
                {
                    // The projected curve is discarded when the face is in neither of the edge's
                    // pcurve slots, and nothing is counted.
                    report.Error(edgeName + " cannot repair pcurve: edge does not own this face");
                    continue;
                }

                repairedPCurves++;
            }
        }

        /// <summary>
        /// A pcurve is coherent when both of its endpoints map within precision of their vertices
        /// and its sampled points track the 3D curve within max(precision*100, 1e-6). A missing
        /// vertex makes it incoherent, which leads to a repair attempt.
        /// </summary>
        private static bool IsPcurveGeometricallyCoherent(Face face, Edge edge, ICurve2D curve, double precision)
        {
            Vertex start = edge.StartVertex(face);
            Vertex end = edge.EndVertex(face);
            if (start == null || end == null)
            {
                return false;
            }

            if (SurfaceEndpointGap(face, curve.StartPoint, start) > precision)
            {
                return false;
            }

            if (SurfaceEndpointGap(face, curve.EndPoint, end) > precision)
            {
                return false;
            }

            double maxGap;
            return IsProjectedPcurveOnCurve(face, edge, curve, Math.Max(precision * 100.0, 1e-6), out maxGap);
        }

        /// <summary>
        /// Samples t at 0, 0.25, 0.5, 0.75 and 1. It compares the surface point at the pcurve's t
        /// with the 3D curve at t, or at 1−t for a reversed edge. Because points are matched at
        /// equal parameters, this checks that the parameterizations agree, not just that the paths
        /// overlap. A pcurve on the right path at a different speed can fail. maxGap is infinity
        /// for missing input.
        /// </summary>
        private static bool IsProjectedPcurveOnCurve(
            Face face,
            Edge edge,
            ICurve2D curve,
            double precision,
            out double maxGap)
        {
            maxGap = 0.0;
            if (face == null || face.Surface == null || edge == null || edge.Curve3D == null || curve == null)
            {
                maxGap = double.PositiveInfinity;
                return false;
            }

            double[] samples = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            bool forward = edge.Forward(face);
            for (int index = 0; index < samples.Length; index++)
            {
                double t = samples[index];
                GeoPoint surfacePoint = face.Surface.PointAt(curve.PointAt(t));
                GeoPoint edgePoint = edge.Curve3D.PointAt(forward ? t : (1.0 - t));
                double gap = surfacePoint | edgePoint;
                if (gap > maxGap)
                {
                    maxGap = gap;
                }
            }

            return maxGap <= precision;
        }

        /// <summary>
        /// Takes the largest surface distance over five samples of the curve at parameters 0 to 1.
        /// It returns infinity for missing input.
        /// </summary>
        private static double MaxCurveSurfaceDistance(Face face, ICurve curve)
        {
            if (face == null || face.Surface == null || curve == null)
            {
                return double.PositiveInfinity;
            }

            double maxDistance = 0.0;
            double[] samples = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            for (int index = 0; index < samples.Length; index++)
            {
                double distance = face.Surface.GetDistance(curve.PointAt(samples[index]));
                if (distance > maxDistance)
                {
                    maxDistance = distance;
                }
            }
            return maxDistance;
        }

        /// <summary>
        /// Returns infinity on missing input or a throw, so every "gap &gt; precision" test that
        /// uses it treats the endpoint as failing.
        /// </summary>
        private static double SurfaceEndpointGap(Face face, GeoPoint2D uv, Vertex vertex)
        {
            if (face == null || face.Surface == null || vertex == null)
            {
                return double.PositiveInfinity;
            }

            try
            {
                GeoPoint surfacePoint = face.Surface.PointAt(uv);
                return surfacePoint | vertex.Position;
            }
            catch
            {
                return double.PositiveInfinity;
            }
        }

        /// <summary>
        /// Tests each pair of non-adjacent, non-null pcurves in the loop for crossings. It skips
        /// curves that collapse to a single 3D point and ignores hits at curve ends. It reports
        /// only the first interior crossing found and then returns, so a loop gets at most one
        /// self-intersection error.
        /// </summary>
        private static void ValidateSelfIntersections(
            Face face,
            Edge[] edges,
            ICurve2D[] curves,
            string loopName,
            double precision,
            BRepFaceLoopValidationReport report)
        {
            int validCurveCount = 0;
            for (int index = 0; index < curves.Length; index++)
            {
                if (curves[index] != null)
                {
                    validCurveCount++;
                }
            }

            if (validCurveCount > MaxSelfIntersectionEdges)
            {
                report.Warning(loopName + " self-intersection check skipped for " + validCurveCount.ToString(CultureInfo.InvariantCulture) + " curves");
                return;
            }

            for (int first = 0; first < curves.Length; first++)
            {
                if (curves[first] == null)
                {
                    continue;
                }
                // Computed once per outer curve. A degenerate first curve skips its whole inner
                // loop.
                bool firstDegenerate = IsPointDegeneratedBoundary(face, edges != null && first < edges.Length ? edges[first] : null,
                    curves[first], precision);

                for (int second = first + 1; second < curves.Length; second++)
                {
                    // Adjacency uses array positions, including the wrap-around pair of first and
                    // last, because neighbours share a vertex and always touch.
                    if (curves[second] == null || AreAdjacent(first, second, curves.Length))
                    {
                        continue;
                    }
                    if (firstDegenerate)
                    {
                        continue;
                    }
                    if (IsPointDegeneratedBoundary(face, edges != null && second < edges.Length ? edges[second] : null,
                        curves[second], precision))
                    {
                        continue;
                    }

                    GeoPoint2DWithParameter[] intersections = null;
                    try
                    {
                        intersections = curves[first].Intersect(curves[second]);
                    }
                    catch (Exception ex)
                    {
                        report.Warning(loopName + " self-intersection test threw " + ex.GetType().Name + ": " + ex.Message);
                        continue;
                    }

                    if (intersections == null)
                    {
                        continue;
                    }

                    for (int hit = 0; hit < intersections.Length; hit++)
                    {
                        double firstParameter;
                        double secondParameter;
                        try
                        {
                            firstParameter = curves[first].PositionOf(intersections[hit].p);
                            secondParameter = curves[second].PositionOf(intersections[hit].p);
                        }
                        catch
                        {
                            continue;
                        }

                        // Hits whose recomputed parameters fall outside either curve are
                        // discarded.
                        if (!curves[first].IsParameterOnCurve(firstParameter) ||
                            !curves[second].IsParameterOnCurve(secondParameter))
                        {
                            continue;
                        }

                        if (!IsInteriorParameter(firstParameter) || !IsInteriorParameter(secondParameter))
                        {
                            // Closed UV loops necessarily intersect at their shared seam/vertex.
                            continue;
                        }

                        report.Error(loopName + " self-intersection edge[" +
                            first.ToString(CultureInfo.InvariantCulture) + "] edge[" +
                            second.ToString(CultureInfo.InvariantCulture) + "] p=(" +
                            Format(intersections[hit].p.x) + "," +
                            Format(intersections[hit].p.y) + ") parameters=(" +
                            Format(firstParameter) + "," +
                            Format(secondParameter) + ")");
                        return;
                    }
                }
            }
        }
        
        /// <summary>
        /// True only for an edge with no 3D curve, whose two vertices are the same object, and
        /// whose pcurve maps onto that vertex's position within tolerance at all 17 samples from 0
        /// to 1 in steps of 1/16. It describes a boundary that spans a UV range but is a single 3D
        /// point. The tolerance is at least 1e-8.
        /// </summary>
        private static bool IsPointDegeneratedBoundary(Face face, Edge edge, ICurve2D curve, double precision)
        {
            if (face == null || face.Surface == null || edge == null || curve == null)
            {
                return false;
            }
            if (edge.Curve3D != null || edge.Vertex1 == null || !ReferenceEquals(edge.Vertex1, edge.Vertex2))
            {
                return false;
            }

            double tolerance = Math.Max(NormalizePrecision(precision), 1e-8);
            GeoPoint vertexPosition = edge.Vertex1.Position;
            double[] samples = new double[] {
                0.0, 0.0625, 0.125, 0.1875, 0.25, 0.3125, 0.375, 0.4375,
                0.5, 0.5625, 0.625, 0.6875, 0.75, 0.8125, 0.875, 0.9375, 1.0
            };
            try
            {
                for (int sampleIndex = 0; sampleIndex < samples.Length; sampleIndex++)
                {
                    if ((face.Surface.PointAt(curve.PointAt(samples[sampleIndex])) | vertexPosition) > tolerance)
                    {
                        return false;
                    }
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// For example, with 4 curves the pairs (0,1), (1,2), (2,3) and (0,3) are adjacent and
        /// (0,2) is not. With 2 curves the pair (0,1) is adjacent by both rules.
        /// </summary>
        private static bool AreAdjacent(int first, int second, int count)
        {
            if (Math.Abs(first - second) == 1)
            {
                return true;
            }
            return first == 0 && second == count - 1;
        }

        /// <summary>
        /// A parameter counts as interior only when it lies strictly between 1e-7 and 0.9999999.
        /// Values near 0 or 1 are treated as endpoints.
        /// </summary>
        private static bool IsInteriorParameter(double parameter)
        {
            return parameter > 1e-7 && parameter < 0.9999999;
        }

        /// <summary>
        /// Tries second shifted by −period, 0 and +period in each periodic direction, up to 9
        /// candidates, and keeps the minimum. For example, with u-period 1, first.x=0.02 and
        /// second.x=0.98, the direct distance is 0.96, but the −1 shift gives −0.02, so the
        /// distance is 0.04.
        /// </summary>
        private static double UvDistance(Face face, GeoPoint2D first, GeoPoint2D second)
        {
            double best = first | second;
            if (face == null || face.Surface == null)
            {
                return best;
            }

            double[] uOffsets = GetPeriodicOffsets(face.Surface.IsUPeriodic, face.Surface.UPeriod);
            double[] vOffsets = GetPeriodicOffsets(face.Surface.IsVPeriodic, face.Surface.VPeriod);

            for (int u = 0; u < uOffsets.Length; u++)
            {
                for (int v = 0; v < vOffsets.Length; v++)
                {
                    GeoPoint2D shifted = new GeoPoint2D(second.x + uOffsets[u], second.y + vOffsets[v]);
                    double distance = first | shifted;
                    if (distance < best)
                    {
                        best = distance;
                    }
                }
            }

            return best;
        }

        /// <summary>
        /// A non-periodic direction, or a period at or below eps, gets only the zero offset, so no
        /// shifted candidate is tried.
        /// </summary>
        private static double[] GetPeriodicOffsets(bool periodic, double period)
        {
            if (!periodic || period <= Precision.eps)
            {
                return new double[] { 0.0 };
            }
            return new double[] { -period, 0.0, period };
        }

        /// <summary>
        /// NaN, infinity and non-positive values become Precision.eps. Any other value is raised to
        /// at least Precision.eps.
        /// </summary>
        private static double NormalizePrecision(double precision)
        {
            if (double.IsNaN(precision) || double.IsInfinity(precision) || precision <= 0.0)
            {
                return Precision.eps;
            }
            return Math.Max(precision, Precision.eps);
        }

        /// <summary>
        /// G17 with the invariant culture prints enough digits to tell close values apart, and the
        /// same text on every locale.
        /// </summary>
        private static string Format(double value)
        {
            return value.ToString("G17", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Pins the UV to use for one endpoint, identified by the (edge, face, vertex) triple and
        /// matched by reference.
        /// </summary>
        private sealed class EndpointUvOverride
        {
            internal Edge Edge;
            internal Face Face;
            internal Vertex Vertex;
            internal GeoPoint2D Uv;
        }

        /// <summary>
        /// Equality is reference identity of both the edge and the face, so two keys match only for
        /// the very same objects. A key with null parts hashes those parts as 0.
        /// </summary>
        private readonly struct EdgeFaceKey : IEquatable<EdgeFaceKey>
        {
            private readonly Edge edge;
            private readonly Face face;

            internal EdgeFaceKey(Edge edge, Face face)
            {
                this.edge = edge;
                this.face = face;
            }

            public bool Equals(EdgeFaceKey other)
            {
                return ReferenceEquals(edge, other.edge) && ReferenceEquals(face, other.face);
            }

            public override bool Equals(object obj)
            {
                return obj is EdgeFaceKey && Equals((EdgeFaceKey)obj);
            }

            public override int GetHashCode()
            {
                int edgeHash = edge == null ? 0 : edge.GetHashCode();
                int faceHash = face == null ? 0 : face.GetHashCode();
                // Multiplying by 397 before the XOR keeps swapped (edge, face) hash pairs from
                // colliding trivially.
                return (edgeHash * 397) ^ faceHash;
            }
        }
    }
}
