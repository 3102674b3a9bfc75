using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using Svg;
using Svg.Pathing;
using System.Runtime.Serialization;
using System.Xml.Linq;
using System.Linq;
using RalveLin.Shapes;
using RalveLin.Attribute;
using MathNet.Numerics.LinearAlgebra;
using MathNet.Numerics.LinearAlgebra.Double;
using MathNet.Numerics;
using System.Collections.Concurrent;
using ACadSharp;
using ACadSharp.IO;
using ACadSharp.Entities;

namespace RalveLin.GeoObject
{
#if NONNULLABLE
#pragma warning disable CS8618, CS8603, CS8602, CS8765
#endif
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        private static int TryAddPlanarOpenLoopFillFaces(List<Face> allfaces, double wallThickness)
        {
            if (allfaces == null || allfaces.Count == 0 || wallThickness <= Precision.eps)
            {
                return 0;
            }

            Face[] probeFaces = CloneConsistentFaces(allfaces);
            if (probeFaces == null)
            {
                return 0;
            }

            Shell probe;
            try
            {
                ConnectFaces(probeFaces, Precision.eps, 0.0);
                probe = MakeShell(probeFaces, false);
            }
            catch
            {
                return 0;
            }

            if (probe == null || probe.OpenEdges == null || probe.OpenEdges.Length == 0)
            {
                return 0;
            }

            BoundingCube extent = probe.GetExtent(0.0);
            double scale = extent.IsEmpty ? 1.0 : Math.Max(extent.Size, 1.0);
            double precision = Math.Max(Precision.eps, scale * 1.0e-7);
            double maxFaceArea = Math.Max(wallThickness * scale * 12.0, wallThickness * wallThickness * 20.0);
            List<ICurve[]> loops = GetOpenEdgeCurveLoops(probe.OpenEdges, precision);
            TraceThick("MakeThick planar open loop candidates=" + loops.Count.ToString() + " open=" + probe.OpenEdges.Length.ToString() + " maxArea=" + maxFaceArea.ToString("R"));
            int added = 0;
            for (int i = 0; i < loops.Count; i++)
            {
                Face fillFace = MakePlanarFillFaceFromCurves(loops[i], precision);
                if (fillFace == null)
                {
                    TraceThick("MakeThick planar open loop fill null index=" + i.ToString() + " edges=" + loops[i].Length.ToString());
                    continue;
                }

                double area = 0.0;
                try
                {
                    area = Math.Abs(fillFace.Area.Area);
                }
                catch
                {
                }

                if (area <= precision * precision * 100.0 || area > maxFaceArea)
                {
                    TraceThick("MakeThick planar open loop rejected area index=" + i.ToString() + " edges=" + loops[i].Length.ToString() + " area=" + area.ToString("R"));
                    continue;
                }

                List<Face> patchFaces = MakePlanarFillFacesWithoutExistingOverlap(fillFace, allfaces, precision);
                if (patchFaces == null || patchFaces.Count == 0)
                {
                    TraceThick("MakeThick planar open loop clipped away index=" + i.ToString() + " edges=" + loops[i].Length.ToString() + " area=" + area.ToString("R"));
                    continue;
                }

                for (int j = 0; j < patchFaces.Count; j++)
                {
                    allfaces.Add(patchFaces[j]);
                    added++;
                }
                TraceThick("MakeThick planar open loop added index=" + i.ToString() + " faces=" + patchFaces.Count.ToString() + " area=" + area.ToString("R"));
            }

            return added;
        }

        private static List<Face> MakePlanarFillFacesWithoutExistingOverlap(Face fillFace, List<Face> existingFaces, double precision)
        {
            if (fillFace == null || existingFaces == null)
            {
                return null;
            }

            Plane plane;
            if (!TryGetPlanarFacePlane(fillFace, precision, out plane))
            {
                return null;
            }

            SimpleShape fillShape;
            if (!TryProjectFaceToPlaneShape(fillFace, plane, precision, out fillShape))
            {
                return null;
            }

            CompoundShape remaining = new CompoundShape(fillShape.Clone());
            bool existingOverlap = false;
            for (int i = 0; i < existingFaces.Count; i++)
            {
                Face existingFace = existingFaces[i];
                Plane existingPlane;
                SimpleShape existingShape;
                if (existingFace == null ||
                    !TryGetPlanarFacePlane(existingFace, precision, out existingPlane) ||
                    !SamePlanarGeometry(plane, existingPlane, precision) ||
                    !TryProjectFaceToPlaneShape(existingFace, plane, precision, out existingShape))
                {
                    continue;
                }

                CompoundShape existingCompound = new CompoundShape(existingShape);
                CompoundShape overlap;
                try
                {
                    overlap = CompoundShape.Intersection(remaining, existingCompound, precision);
                }
                catch
                {
                    continue;
                }
                double overlapTolerance = Math.Max(precision * precision * 100.0, Math.Min(Math.Abs(remaining.Area), Math.Abs(existingCompound.Area)) * 1.0e-5);
                if (overlap == null || Math.Abs(overlap.Area) <= overlapTolerance)
                {
                    continue;
                }

                try
                {
                    remaining = CompoundShape.Difference(remaining, existingCompound, precision);
                    existingOverlap = true;
                }
                catch
                {
                    return null;
                }
                if (remaining == null || remaining.Empty || remaining.SimpleShapes == null || remaining.SimpleShapes.Length == 0)
                {
                    return new List<Face>();
                }
            }

            if (!existingOverlap)
            {
                return new List<Face>() { fillFace };
            }

            PlaneSurface surface = new PlaneSurface(plane);
            List<Face> result = new List<Face>();
            double minArea = Math.Max(precision * precision * 100.0, Precision.eps);
            for (int i = 0; i < remaining.SimpleShapes.Length; i++)
            {
                SimpleShape shape = remaining.SimpleShapes[i];
                if (shape == null || shape.Empty || Math.Abs(shape.Area) <= minArea)
                {
                    continue;
                }

                Face face = Face.MakeFace(surface.Clone() as PlaneSurface, shape.Clone());
                if (face == null || !face.CheckConsistency() || HasNonManifoldFaceBoundary(face))
                {
                    return null;
                }
                result.Add(face);
            }

            return result;
        }

        private static int TryAddSmallPlanarBoundaryPatchFaces(List<Face> allfaces, double wallThickness)
        {
            if (allfaces == null || allfaces.Count == 0 || wallThickness <= Precision.eps)
            {
                return 0;
            }

            int added = 0;
            for (int round = 0; round < 4; round++)
            {
                Face[] probeFaces = CloneConsistentFaces(allfaces);
                if (probeFaces == null)
                {
                    break;
                }

                Shell probe;
                try
                {
                    SplitLinearTJunctionEdges(probeFaces, Precision.eps);
                    ConnectFaces(probeFaces, Precision.eps, 0.0);
                    ConnectOpenEdgesSharingVertices(probeFaces, Precision.eps, 0.0);
                    probe = MakeShell(probeFaces, false);
                }
                catch
                {
                    break;
                }

                if (probe == null || probe.OpenEdges.Length == 0)
                {
                    break;
                }

                BoundingCube extent = probe.GetExtent(0.0);
                double precision = Math.Max(Precision.eps, (extent.IsEmpty ? 1.0 : extent.Size) * 1.0e-7);
                double maxPatchPerimeter = Math.Max(wallThickness * 3.75, precision * 100.0);
                int addedThisRound = 0;
                foreach (Edge openEdge in probe.OpenEdges)
                {
                    if (openEdge == null || openEdge.Curve3D == null || openEdge.PrimaryFace == null || openEdge.Curve3D.Length > maxPatchPerimeter)
                    {
                        continue;
                    }

                    List<Plane> candidatePlanes = GetSmallPatchCandidatePlanes(openEdge, precision);
                    for (int p = 0; p < candidatePlanes.Count; p++)
                    {
                        Plane candidatePlane = candidatePlanes[p];
                        if (!CurveLiesInPlane(openEdge.Curve3D, candidatePlane, precision))
                        {
                            continue;
                        }

                        ICurve[] returnPath;
                        if (!TryFindSmallPlanarReturnPath(probe, openEdge, candidatePlane, precision, maxPatchPerimeter, out returnPath))
                        {
                            continue;
                        }

                        ICurve closing = openEdge.Curve3D.Clone();
                        ICurve[] loop = new ICurve[returnPath.Length + 1];
                        loop[0] = closing;
                        for (int k = 0; k < returnPath.Length; k++)
                        {
                            loop[k + 1] = returnPath[k];
                        }

                        if (!CurvesConnect(loop, precision))
                        {
                            continue;
                        }

                        Face fillFace = MakePlanarFillFaceFromCurves(loop, precision);
                        if (fillFace == null)
                        {
                            continue;
                        }

                        allfaces.Add(fillFace);
                        added++;
                        addedThisRound++;
                        break;
                    }

                    if (addedThisRound > 0)
                    {
                        break;
                    }
                }

                if (addedThisRound == 0)
                {
                    break;
                }
            }

            return added;
        }

        private static List<Plane> GetSmallPatchCandidatePlanes(Edge openEdge, double precision)
        {
            List<Plane> planes = new List<Plane>();
            if (openEdge == null || openEdge.Curve3D == null)
            {
                return planes;
            }

            AddSmallPatchCandidatePlane(openEdge.PrimaryFace, openEdge.Curve3D, precision, planes);
            AddSmallPatchCandidatePlane(openEdge.SecondaryFace, openEdge.Curve3D, precision, planes);
            AddSmallPatchCandidatePlanes(openEdge.Vertex1, openEdge.Curve3D, precision, planes);
            AddSmallPatchCandidatePlanes(openEdge.Vertex2, openEdge.Curve3D, precision, planes);
            return planes;
        }

        private static void AddSmallPatchCandidatePlanes(Vertex vertex, ICurve openCurve, double precision, List<Plane> planes)
        {
            if (vertex == null || vertex.AllEdges == null)
            {
                return;
            }

            foreach (Edge vertexEdge in vertex.AllEdges)
            {
                if (vertexEdge == null)
                {
                    continue;
                }
                AddSmallPatchCandidatePlane(vertexEdge.PrimaryFace, openCurve, precision, planes);
                AddSmallPatchCandidatePlane(vertexEdge.SecondaryFace, openCurve, precision, planes);
            }
        }

        private static void AddSmallPatchCandidatePlane(Face face, ICurve openCurve, double precision, List<Plane> planes)
        {
            if (face == null || openCurve == null || planes == null)
            {
                return;
            }

            Plane plane;
            if (!TryGetPlanarFacePlane(face, precision, out plane) || !CurveLiesInPlane(openCurve, plane, precision))
            {
                return;
            }

            for (int i = 0; i < planes.Count; i++)
            {
                if (SamePlanarGeometry(planes[i], plane, precision))
                {
                    return;
                }
            }
            planes.Add(plane);
        }

        private static bool TryFindSmallPlanarReturnPath(Shell shell, Edge openEdge, Plane plane, double precision, double maxPathLength, out ICurve[] path)
        {
            path = null;
            if (shell == null || openEdge == null || openEdge.Curve3D == null)
            {
                return false;
            }

            GeoPoint start = openEdge.Curve3D.EndPoint;
            GeoPoint end = openEdge.Curve3D.StartPoint;
            double tolerance = Math.Max(precision * 100.0, 1.0e-8);
            List<Edge> candidates = new List<Edge>();
            foreach (Edge edge in shell.Edges)
            {
                if (edge == null || ReferenceEquals(edge, openEdge) || edge.Curve3D == null || edge.SecondaryFace == null)
                {
                    continue;
                }
                if (edge.Curve3D.Length > maxPathLength || !CurveLiesInPlane(edge.Curve3D, plane, precision))
                {
                    continue;
                }
                candidates.Add(edge);
            }

            List<ICurve> bestPath = null;
            double bestLength = double.MaxValue;
            TryFindSmallPlanarReturnPath(candidates, start, end, tolerance, maxPathLength, new HashSet<Edge>(), new List<ICurve>(), 0.0, ref bestPath, ref bestLength, 0);
            if (bestPath == null || bestPath.Count == 0)
            {
                return false;
            }
            path = bestPath.ToArray();
            return true;
        }

        private static void TryFindSmallPlanarReturnPath(List<Edge> candidates, GeoPoint current, GeoPoint target, double tolerance, double maxPathLength, HashSet<Edge> used, List<ICurve> currentPath, double currentLength, ref List<ICurve> bestPath, ref double bestLength, int depth)
        {
            if ((current | target) <= tolerance && currentPath.Count >= 2)
            {
                if (currentLength < bestLength)
                {
                    bestLength = currentLength;
                    bestPath = new List<ICurve>(currentPath);
                }
                return;
            }

            if (depth >= 4 || currentLength >= bestLength || currentLength > maxPathLength)
            {
                return;
            }

            for (int i = 0; i < candidates.Count; i++)
            {
                Edge edge = candidates[i];
                if (used.Contains(edge))
                {
                    continue;
                }

                ICurve oriented;
                GeoPoint next;
                if (!TryOrientCurveFrom(edge.Curve3D, current, tolerance, out oriented, out next))
                {
                    continue;
                }

                double len = oriented.Length;
                if (len <= tolerance || currentLength + len > maxPathLength)
                {
                    continue;
                }

                used.Add(edge);
                currentPath.Add(oriented);
                TryFindSmallPlanarReturnPath(candidates, next, target, tolerance, maxPathLength, used, currentPath, currentLength + len, ref bestPath, ref bestLength, depth + 1);
                currentPath.RemoveAt(currentPath.Count - 1);
                used.Remove(edge);
            }
        }

        private static bool TryOrientCurveFrom(ICurve curve, GeoPoint from, double tolerance, out ICurve oriented, out GeoPoint next)
        {
            oriented = null;
            next = GeoPoint.Origin;
            if (curve == null)
            {
                return false;
            }

            double startDistance = curve.StartPoint | from;
            double endDistance = curve.EndPoint | from;
            if (startDistance <= tolerance)
            {
                oriented = curve.Clone();
                next = oriented.EndPoint;
                return true;
            }
            if (endDistance <= tolerance)
            {
                oriented = curve.Clone();
                oriented.Reverse();
                next = oriented.EndPoint;
                return true;
            }
            return false;
        }

        private static bool CurveLiesInPlane(ICurve curve, Plane plane, double precision)
        {
            if (curve == null || !plane.IsValid())
            {
                return false;
            }

            double planeLimit = precision * 100.0;
            return PointPlaneDistance(curve.StartPoint, plane) <= planeLimit &&
                PointPlaneDistance(curve.PointAt(0.5), plane) <= planeLimit &&
                PointPlaneDistance(curve.EndPoint, plane) <= planeLimit;
        }

        private static double PointPlaneDistance(GeoPoint point, Plane plane)
        {
            GeoVector normal = plane.Normal;
            if (normal.IsNullVector())
            {
                return double.MaxValue;
            }

            normal.Norm();
            return Math.Abs((point - plane.Location) * normal);
        }

        private static bool CurvesConnect(ICurve[] curves, double precision)
        {
            if (curves == null || curves.Length < 2)
            {
                return false;
            }

            double tolerance = Math.Max(precision * 100.0, 1.0e-8);
            for (int i = 0; i < curves.Length; i++)
            {
                ICurve curve = curves[i];
                ICurve next = curves[(i + 1) % curves.Length];
                if (curve == null || next == null)
                {
                    return false;
                }
                if ((curve.EndPoint | next.StartPoint) > tolerance)
                {
                    return false;
                }
            }
            return true;
        }

        private static bool HasComplexThickSurfaces(Shell shell)
        {
            if (shell == null || shell.Faces == null)
            {
                return false;
            }

            for (int i = 0; i < shell.Faces.Length; i++)
            {
                ISurface surface = shell.Faces[i]?.Surface;
                if (surface is NurbsSurface || surface is OffsetSurface || surface is SurfaceOfLinearExtrusion)
                {
                    return true;
                }
            }
            return false;
        }

        private static double IxviToFastShellVertexSize(Shell shell)
        {
            if (shell == null || shell.Faces == null)
            {
                return 1.0;
            }

            BoundingCube extent = BoundingCube.EmptyBoundingCube;
            bool anyVertex = false;
            try
            {
                for (int i = 0; i < shell.Faces.Length; i++)
                {
                    Face face = shell.Faces[i];
                    if (face == null)
                    {
                        continue;
                    }

                    IEnumerable<Edge> edges = null;
                    try
                    {
                        edges = face.Edges;
                    }
                    catch
                    {
                        edges = null;
                    }

                    if (edges == null)
                    {
                        continue;
                    }

                    foreach (Edge edge in edges)
                    {
                        if (edge?.Vertex1 != null)
                        {
                            extent.MinMax(edge.Vertex1.Position);
                            anyVertex = true;
                        }
                        if (edge?.Vertex2 != null)
                        {
                            extent.MinMax(edge.Vertex2.Position);
                            anyVertex = true;
                        }
                    }
                }
            }
            catch
            {
            }

            if (!anyVertex || extent.IsEmpty)
            {
                return 1.0;
            }

            double size = extent.Size;
            if (double.IsNaN(size) || double.IsInfinity(size) || size <= Precision.eps)
            {
                return 1.0;
            }
            return Math.Max(size, 1.0);
        }

        private static double IxviToFastShellsVertexSize(Shell first, Shell second)
        {
            return Math.Max(IxviToFastShellVertexSize(first), IxviToFastShellVertexSize(second));
        }

        private static void IxviToConnectRawOffsetOpenEdges(Shell shell, double offsetDistance)
        {
            if (shell == null || shell.Faces == null || shell.Faces.Length == 0)
            {
                return;
            }

            int openCountBefore = shell.OpenEdges?.Length ?? 0;
            if (openCountBefore == 0)
            {
                return;
            }

            double vertexSize = IxviToFastShellVertexSize(shell);
            double rawTol = Math.Max(Precision.eps * 1000.0, Math.Min(Math.Abs(offsetDistance) * 0.02, vertexSize * 0.0002));
            if (rawTol <= Precision.eps)
            {
                return;
            }

            try
            {
                TraceThick("MakeThick raw offset fuzzy connect start open=" + openCountBefore.ToString() + " tol=" + rawTol.ToString("R"));
                TraceThick("MakeThick raw offset fuzzy connect vertex-share start");
                ConnectOpenEdgesSharingVertices(shell.Faces, rawTol / 100.0, rawTol);
                TraceThick("MakeThick raw offset fuzzy connect vertex-share done");
                TraceThick("MakeThick raw offset fuzzy connect recalc start");
                shell.RecalcEdges();
                TraceThick("MakeThick raw offset fuzzy connect recalc done");
                int openCountAfter = shell.OpenEdges?.Length ?? 0;
                if (openCountAfter != openCountBefore)
                {
                    TraceThick("MakeThick raw offset fuzzy connect open " + openCountBefore.ToString() + " -> " + openCountAfter.ToString() + " tol=" + rawTol.ToString("R"));
                }
            }
            catch (Exception ex)
            {
                TraceThick("MakeThick raw offset fuzzy connect exception=" + ex.GetType().Name + ": " + ex.Message);
            }
        }

        private static int IxviToConnectRawOffsetOpenEdgesByHistory(IxviToRawOffsetEdgeHistory history, double precision)
        {
            if (history == null)
            {
                return 0;
            }

            int connected = 0;
            int attempted = 0;
            double tolerance = Math.Max(precision * 100.0, 1.0e-8);
            bool replaceWithIntersections = UseRawOffsetHistoryIntersectionRepair();
            connected += IxviToConnectCoincidentRawOffsetOpenEdgesByHistory(history, precision);
            if (UseRawOffsetHistoryBatchTrim())
            {
                connected += IxviToConnectRawOffsetOpenEdgesByHistoryBatch(history, precision);
            }
            foreach (KeyValuePair<Edge, List<IxviToRawOffsetEdgeHistoryEntry>> entry in history.BySourceEdge)
            {
                List<IxviToRawOffsetEdgeHistoryEntry> entries = entry.Value;
                if (entries == null || entries.Count != 2)
                {
                    continue;
                }

                Edge first = entries[0].OffsetEdge;
                Edge second = entries[1].OffsetEdge;
                if (first == null || second == null || first.SecondaryFace != null || second.SecondaryFace != null)
                {
                    continue;
                }
                if (first.PrimaryFace == null || second.PrimaryFace == null || ReferenceEquals(first.PrimaryFace, second.PrimaryFace))
                {
                    continue;
                }

                bool sameEndVertices = EdgesUseSameEndVertices(first, second, tolerance);
                if (!sameEndVertices && !replaceWithIntersections)
                {
                    continue;
                }

                attempted++;
                if (sameEndVertices)
                {
                    double directCurveDistance = OpenEdgePairCurveDistance(first, second);
                    if (directCurveDistance <= tolerance)
                    {
                        bool replaced = TryReplaceFaceEdgeChecked(second.PrimaryFace, second, first, tolerance, "GetRawOffset history connect same-source", tolerance) ||
                            TryReplaceFaceEdgeChecked(first.PrimaryFace, first, second, tolerance, "GetRawOffset history connect same-source reverse", tolerance);
                        if (!replaced)
                        {
                            continue;
                        }
                        connected++;
                        continue;
                    }

                    TraceThick("GetRawOffset history connect skipped same-source replacement: curveDistance=" + directCurveDistance.ToString("R") + " tolerance=" + tolerance.ToString("R"));
                }
                else
                {
                    TraceThick("GetRawOffset history connect endpoint mismatch; trying face intersection");
                }
                if (replaceWithIntersections && TryReplaceOpenEdgePairWithIntersectionFromHistory(first, second, precision, "GetRawOffset history connect"))
                {
                    connected++;
                }
            }

            if (attempted > 0 || connected > 0)
            {
                TraceThick("GetRawOffset history connect attempted=" + attempted.ToString() + " connected=" + connected.ToString());
            }
            return connected;
        }

        private static int IxviToConnectCoincidentRawOffsetOpenEdgesByHistory(IxviToRawOffsetEdgeHistory history, double precision)
        {
            if (history == null)
            {
                return 0;
            }

            int connected = 0;
            double tolerance = Math.Max(precision * 100.0, 1.0e-8);
            foreach (KeyValuePair<Edge, List<IxviToRawOffsetEdgeHistoryEntry>> entry in history.BySourceEdge)
            {
                List<IxviToRawOffsetEdgeHistoryEntry> entries = entry.Value;
                if (entries == null || entries.Count != 2)
                {
                    continue;
                }

                Edge first = entries[0].OffsetEdge;
                Edge second = entries[1].OffsetEdge;
                if (first == null || second == null || first.SecondaryFace != null || second.SecondaryFace != null)
                {
                    continue;
                }
                if (first.PrimaryFace == null || second.PrimaryFace == null || ReferenceEquals(first.PrimaryFace, second.PrimaryFace))
                {
                    continue;
                }
                if (!EdgesUseSameEndVertices(first, second, tolerance))
                {
                    continue;
                }

                double curveDistance = OpenEdgePairCurveDistance(first, second);
                if (curveDistance > tolerance)
                {
                    continue;
                }

                if (TryReplaceFaceEdgeChecked(second.PrimaryFace, second, first, tolerance, "GetRawOffset history preconnect same-source", tolerance) ||
                    TryReplaceFaceEdgeChecked(first.PrimaryFace, first, second, tolerance, "GetRawOffset history preconnect same-source reverse", tolerance))
                {
                    connected++;
                    TraceThick("GetRawOffset history preconnected same-source edge curveDistance=" + curveDistance.ToString("R") + " tolerance=" + tolerance.ToString("R"));
                }
            }

            if (connected > 0)
            {
                TraceThick("GetRawOffset history preconnected same-source edges=" + connected.ToString());
            }
            return connected;
        }

        private static bool UseRawOffsetHistoryBatchTrim()
        {
            try
            {
                string value = System.Environment.GetEnvironmentVariable("IXVITO_THICK_HISTORY_BATCH_TRIM");
                if (string.IsNullOrWhiteSpace(value))
                {
                    return true;
                }
                if (value == "0" || string.Equals(value, "false", StringComparison.OrdinalIgnoreCase))
                {
                    return false;
                }
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return true;
            }
        }

        private static bool UseHistoryBatchRemovedBoundaryPieces()
        {
            try
            {
                string value = System.Environment.GetEnvironmentVariable("IXVITO_HISTORY_KEEP_REMOVED_BOUNDARY");
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        private static int IxviToConnectRawOffsetOpenEdgesByHistoryBatch(IxviToRawOffsetEdgeHistory history, double precision)
        {
            if (history == null)
            {
                return 0;
            }

            double tolerance = Math.Max(precision * 100.0, 1.0e-8);
            List<IxviToRawOffsetSectionCandidate> sections = new List<IxviToRawOffsetSectionCandidate>();
            int eligible = 0;
            foreach (KeyValuePair<Edge, List<IxviToRawOffsetEdgeHistoryEntry>> entry in history.BySourceEdge)
            {
                List<IxviToRawOffsetEdgeHistoryEntry> entries = entry.Value;
                if (entries == null || entries.Count != 2)
                {
                    continue;
                }

                Edge first = entries[0].OffsetEdge;
                Edge second = entries[1].OffsetEdge;
                Face firstFace = first?.PrimaryFace;
                Face secondFace = second?.PrimaryFace;
                if (first == null || second == null || firstFace == null || secondFace == null || ReferenceEquals(firstFace, secondFace) || first.SecondaryFace != null || second.SecondaryFace != null)
                {
                    continue;
                }

                eligible++;
                TraceThickStage("HistoryBatch section pair start source=" + TraceCurveName(entry.Key) + " faces=" + TraceSurfaceName(firstFace) + "/" + TraceSurfaceName(secondFace));
                TraceThick("GetRawOffset history batch section begin source=" + TraceCurveName(entry.Key) + " sourceFaces=" + TraceSurfaceName(entry.Key?.PrimaryFace) + "/" + TraceSurfaceName(entry.Key?.SecondaryFace) + " offsetFaces=" + TraceSurfaceName(firstFace) + "/" + TraceSurfaceName(secondFace));
                IxviToRawOffsetSectionCandidate section;
                string reason;
                if (!TryCreateHistoryBatchSection(entry.Key, first, second, precision, out section, out reason))
                {
                    TraceThickStage("HistoryBatch section pair skipped reason=" + reason);
                    TraceThick("GetRawOffset history batch section skipped: " + reason + " source=" + TraceCurveName(entry.Key) + " sourceFaces=" + TraceSurfaceName(entry.Key?.PrimaryFace) + "/" + TraceSurfaceName(entry.Key?.SecondaryFace) + " offsetFaces=" + TraceSurfaceName(firstFace) + "/" + TraceSurfaceName(secondFace));
                    continue;
                }

                TraceThickStage("HistoryBatch section pair accepted");
                TraceThick("GetRawOffset history batch section accepted source=" + TraceCurveName(entry.Key) + " offsetFaces=" + TraceSurfaceName(firstFace) + "/" + TraceSurfaceName(secondFace));
                sections.Add(section);
            }

            if (sections.Count == 0)
            {
                return 0;
            }
            if (sections.Count != eligible)
            {
                TraceThick("GetRawOffset history batch partial candidate set sections=" + sections.Count.ToString() + " eligible=" + eligible.ToString());
            }

            int connected = 0;
            List<List<IxviToRawOffsetSectionCandidate>> components = BuildHistoryBatchSectionComponents(sections);
            for (int componentIndex = 0; componentIndex < components.Count; componentIndex++)
            {
                List<IxviToRawOffsetSectionCandidate> component = components[componentIndex];
                if (component == null || component.Count == 0)
                {
                    continue;
                }

                TraceThickStage("HistoryBatch component[" + componentIndex.ToString() + "] start count=" + component.Count.ToString());
                Dictionary<Face, List<IxviToRawOffsetFaceTrimItem>> trimItemsByFace = new Dictionary<Face, List<IxviToRawOffsetFaceTrimItem>>();
                for (int i = 0; i < component.Count; i++)
                {
                    AddHistoryBatchFaceItem(trimItemsByFace, component[i].FirstFace, component[i].FirstOpenEdge, component[i].SectionEdge, component[i].Section);
                    AddHistoryBatchFaceItem(trimItemsByFace, component[i].SecondFace, component[i].SecondOpenEdge, component[i].SectionEdge, component[i].Section);
                }

                List<IxviToRawOffsetFaceTrim> trims = new List<IxviToRawOffsetFaceTrim>();
                bool canCommitComponent = true;
                foreach (KeyValuePair<Face, List<IxviToRawOffsetFaceTrimItem>> item in trimItemsByFace)
                {
                    TraceThickStage("HistoryBatch component[" + componentIndex.ToString() + "] trim face start surface=" + (item.Key?.Surface?.GetType().Name ?? "null") + " items=" + (item.Value?.Count ?? 0).ToString());
                    IxviToRawOffsetFaceTrim trim;
                    string reason;
                    if (!TryBuildHistoryBatchFaceTrim(item.Key, item.Value, tolerance, out trim, out reason))
                    {
                        TraceThickStage("HistoryBatch component[" + componentIndex.ToString() + "] trim face failed");
                        TraceThick("GetRawOffset history batch component[" + componentIndex.ToString() + "] trim skipped: " + reason);
                        canCommitComponent = false;
                        break;
                    }
                    TraceThickStage("HistoryBatch component[" + componentIndex.ToString() + "] trim face done");
                    trims.Add(trim);
                }

                if (!canCommitComponent)
                {
                    continue;
                }

                string commitReason;
                TraceThickStage("HistoryBatch component[" + componentIndex.ToString() + "] commit start trims=" + trims.Count.ToString());
                if (!TryCommitHistoryBatchFaceTrims(trims, component, tolerance, "GetRawOffset history batch component[" + componentIndex.ToString() + "]", out commitReason))
                {
                    TraceThickStage("HistoryBatch component[" + componentIndex.ToString() + "] commit failed");
                    TraceThick("GetRawOffset history batch component[" + componentIndex.ToString() + "] commit failed: " + commitReason);
                    continue;
                }

                TraceThickStage("HistoryBatch component[" + componentIndex.ToString() + "] commit done");
                connected += component.Count;
                TraceThick("GetRawOffset history batch component[" + componentIndex.ToString() + "] connected sections=" + component.Count.ToString() + " faces=" + trims.Count.ToString());
            }

            TraceThick("GetRawOffset history batch connected sections=" + connected.ToString() + " components=" + components.Count.ToString());
            return connected;
        }

        private static List<List<IxviToRawOffsetSectionCandidate>> BuildHistoryBatchSectionComponents(List<IxviToRawOffsetSectionCandidate> sections)
        {
            List<List<IxviToRawOffsetSectionCandidate>> components = new List<List<IxviToRawOffsetSectionCandidate>>();
            if (sections == null || sections.Count == 0)
            {
                return components;
            }

            HashSet<IxviToRawOffsetSectionCandidate> remaining = new HashSet<IxviToRawOffsetSectionCandidate>();
            for (int i = 0; i < sections.Count; i++)
            {
                if (sections[i] != null)
                {
                    remaining.Add(sections[i]);
                }
            }

            while (remaining.Count > 0)
            {
                IxviToRawOffsetSectionCandidate seed = null;
                foreach (IxviToRawOffsetSectionCandidate candidate in remaining)
                {
                    seed = candidate;
                    break;
                }
                if (seed == null)
                {
                    break;
                }

                List<IxviToRawOffsetSectionCandidate> component = new List<IxviToRawOffsetSectionCandidate>();
                HashSet<Face> componentFaces = new HashSet<Face>();
                Queue<IxviToRawOffsetSectionCandidate> queue = new Queue<IxviToRawOffsetSectionCandidate>();
                queue.Enqueue(seed);
                remaining.Remove(seed);
                while (queue.Count > 0)
                {
                    IxviToRawOffsetSectionCandidate current = queue.Dequeue();
                    if (current == null)
                    {
                        continue;
                    }
                    component.Add(current);
                    AddHistoryBatchComponentFace(componentFaces, current.FirstFace);
                    AddHistoryBatchComponentFace(componentFaces, current.SecondFace);

                    bool changed;
                    do
                    {
                        changed = false;
                        List<IxviToRawOffsetSectionCandidate> connected = new List<IxviToRawOffsetSectionCandidate>();
                        foreach (IxviToRawOffsetSectionCandidate candidate in remaining)
                        {
                            if (candidate == null)
                            {
                                continue;
                            }
                            if ((candidate.FirstFace != null && componentFaces.Contains(candidate.FirstFace)) ||
                                (candidate.SecondFace != null && componentFaces.Contains(candidate.SecondFace)))
                            {
                                connected.Add(candidate);
                            }
                        }

                        for (int i = 0; i < connected.Count; i++)
                        {
                            remaining.Remove(connected[i]);
                            queue.Enqueue(connected[i]);
                            AddHistoryBatchComponentFace(componentFaces, connected[i].FirstFace);
                            AddHistoryBatchComponentFace(componentFaces, connected[i].SecondFace);
                            changed = true;
                        }
                    }
                    while (changed);
                }

                if (component.Count > 0)
                {
                    components.Add(component);
                }
            }

            return components;
        }

        private static void AddHistoryBatchComponentFace(HashSet<Face> faces, Face face)
        {
            if (faces == null || face == null)
            {
                return;
            }
            faces.Add(face);
        }
    }
}
