/*
 * Private static helpers for offsetting a shell by a distance. They check whether an opening
 * bounded by straight edges sits between coaxial circular cylinders and axis-aligned planes, solve
 * how far a vertex must move so that each adjacent face is shifted by the offset distance
 * (optionally with one plane held fixed), refit a face's edge curves to moved vertices, and
 * compare two edges' curves. None of them reads shared state; only the boundary refit changes its
 * input, writing new curves into the face's edges.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using System.Runtime.Serialization;
using System.Text.Json;
using Attribute=RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    public partial class Shell:
        IGeoObjectImpl, ISerializable, Attribute.IColorDef, Attribute.ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep,
        IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Tests whether an opening, given by its boundary edges and the faces around it, has a
        /// shape these analytic rules can handle: a non-planar loop of lines next to coaxial
        /// cylinders and planes that are either parallel or perpendicular to the axis.
        /// </summary>
        private static bool IsAxialAnalyticCornerOpening(Face[] sourceFaces, Edge[] boundary, double dist)
        {
            if (boundary.Length < 4)
                return false;
            // One tolerance is used for the edge, thickness and radius tests, a hundred times the
            // global epsilon.
            double edgeTolerance = Precision.eps * 100.0;
            HashSet<Vertex> vertices = new HashSet<Vertex>();
            Dictionary<Vertex, int> vertexUseCount = new Dictionary<Vertex, int>();
            foreach (Edge edge in boundary)
            {
                if (!(edge.Curve3D is Line line))
                    return false;
                foreach (Vertex vertex in new[] { edge.Vertex1, edge.Vertex2 })
                {
                    if (vertex == null)
                        return false;
                    vertices.Add(vertex);
                    // Every vertex must be shared by exactly two boundary edges, so the lines form
                    // closed loops without branches or dangling ends.
                    vertexUseCount[vertex] = vertexUseCount.TryGetValue(vertex, out int use) ? use + 1 : 1;
                }
            }
            if (vertexUseCount.Values.Any(value => value != 2))
                return false;
            // The plane fit's thickness is its out-of-plane spread; a flat loop (thickness at or
            // below tolerance) is rejected, so only openings that leave a plane pass.
            Plane.FromPoints(vertices.Select(vertex => vertex.Position).ToArray(), out double thickness, out bool degenerate);
            if (degenerate || !double.IsFinite(thickness) || thickness <= edgeTolerance)
                return false;
            CylindricalSurface firstCylinder = null;
            GeoVector axis = GeoVector.NullVector;
            foreach (Face sourceFace in sourceFaces)
            {
                if (sourceFace.HoleCount != 0)
                    return false;
                if (sourceFace.Surface is CylindricalSurface cylinder)
                {
                    // Elliptic cylinders fail, and so does any cylinder whose radius plus the
                    // offset would not stay above tolerance: with dist = -3, a radius of 3 or less
                    // is refused.
                    if (Math.Abs(cylinder.RadiusX - cylinder.RadiusY) > edgeTolerance || cylinder.RadiusX <= -dist + edgeTolerance || cylinder.Axis.IsNullVector())
                        return false;
                    if (firstCylinder == null)
                    {
                        firstCylinder = cylinder;
                        axis = cylinder.Axis.Normalized;
                    }
                    else if (!Precision.SameDirection(axis, cylinder.Axis, false))
                    {
                        return false;
                    }
                }
                else if (!(sourceFace.Surface is PlaneSurface))
                {
                    return false;
                }
            }
            // At least one cylinder is required; faces that are all planes never pass.
            if (axis.IsNullVector())
                return false;
            foreach (Face sourceFace in sourceFaces)
            {
                if (sourceFace.Surface is PlaneSurface plane)
                {
                    double parallel = Math.Abs(plane.Normal.Normalized * axis);
                    // A plane passes only if its normal is perpendicular to the axis or parallel
                    // to it, within 1e-8 on the normalized dot product.
                    if (parallel > 1e-8 && parallel < 1.0 - 1e-8)
                        return false;
                }
                if (sourceFace.Surface is CylindricalSurface)
                {
                    foreach (Edge edge in sourceFace.AllEdges)
                    {
                        Face otherFace = edge.OtherFace(sourceFace);
                        if (otherFace != null)
                        {
                            // Neighbours that are cap planes across the axis are skipped; every
                            // other neighbour of a cylinder must meet it along a line running with
                            // the axis.
                            if (otherFace.Surface is PlaneSurface otherPlane && Math.Abs(otherPlane.Normal.Normalized * axis) > 1.0 - 1e-8)
                                continue;
                            if (!(edge.Curve3D is Line tangentLine) || !Precision.SameDirection(edge.Curve3D.StartDirection, axis, false))
                                return false;
                            GeoPoint middle = edge.Curve3D.PointAt(0.5);
                            GeoVector cylinderNormal = sourceFace.Surface.GetNormal(sourceFace.Surface.PositionOf(middle)).Normalized;
                            GeoVector otherNormal = otherFace.Surface.GetNormal(otherFace.Surface.PositionOf(middle)).Normalized;
                            // At the edge midpoint both normals must agree almost exactly, so the
                            // cylinder joins its neighbour tangentially rather than at a crease.
                            if (cylinderNormal * otherNormal < 1.0 - 1e-8)
                                return false;
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Finds a vertex shift h with n·h = dist for each distinct face normal and releaseNormal·h
        /// = 0, so the vertex moves with the offset faces but stays on the release plane.
        /// </summary>
        private static bool TrySolveReleasePlaneOffsetVertexDisplacement(List<GeoVector> surfaceNormals, double dist, GeoVector releasePlaneNormal, double tolerance, out GeoVector displacement)
        {
            displacement = GeoVector.NullVector;
            if (surfaceNormals == null || surfaceNormals.Count == 0 || releasePlaneNormal.IsNullVector())
                return false;
            List<GeoVector> normals = new List<GeoVector>();
            List<double> targetDistances = new List<double>();
            for (int i = 0; i < surfaceNormals.Count; ++i)
            {
                if (surfaceNormals[i].IsNullVector()) continue;
                GeoVector normal = surfaceNormals[i].Normalized;
                bool duplicate = false;
                for (int j = 0; j < normals.Count; ++j)
                {
                    // Parallel and antiparallel normals count as one face, so a repeated plane
                    // does not make the system redundant.
                    if (Math.Abs(normals[j] * normal) > 1.0 - 1e-8) { duplicate = true; break; }
                }
                if (duplicate) continue;
                normals.Add(normal);
                targetDistances.Add(dist);
            }
            GeoVector releaseNormal = releasePlaneNormal.Normalized;
            for (int i = 0; i < normals.Count; ++i)
            {
                // A face parallel to the release plane would ask for both dist and 0 along the
                // same direction, so no solution exists.
                if (Math.Abs(normals[i] * releaseNormal) > 1.0 - 1e-8) return false;
            }
            normals.Add(releaseNormal);
            targetDistances.Add(0.0);
            // The release plane has zero target distance.
            int otherIndex = -1;
            for (int i = 1; i < normals.Count; ++i)
            {
                // normals[0] is the first usable face normal, because the release normal was
                // appended last; if it is the only normal, the search fails.
                if ((normals[0] ^ normals[i]).Length > 1e-8)
                {
                    otherIndex = i;
                    break;
                }
            }
            if (otherIndex < 0) return false;
            int thirdIndex = -1;
            for (int i = 1; i < normals.Count; ++i)
            {
                if (i == otherIndex) continue;
                // A nonzero triple product means three independent normals, so the system has
                // exactly one solution.
                if (Math.Abs(normals[0] * (normals[otherIndex] ^ normals[i])) > 1e-8)
                {
                    thirdIndex = i;
                    break;
                }
            }
            if (thirdIndex >= 0)
            {
                GeoVector n2 = normals[0];
                GeoVector n3 = normals[otherIndex];
                GeoVector n4 = normals[thirdIndex];
                double det = n2 * (n3 ^ n4);
                // Cramer's rule: normals (1,0,0), (0,1,0) with dist 2 and release (0,0,1) with 0
                // give det 1 and h = (2,2,0).
                displacement = (targetDistances[0] * (n3 ^ n4) + targetDistances[otherIndex] * (n4 ^ n2) + targetDistances[thirdIndex] * (n2 ^ n3)) / det;
            }
            else
            {
                GeoVector n1 = normals[0];
                GeoVector n2 = normals[otherIndex];
                double c = n1 * n2;
                double denom = 1.0 - c * c;
                if (denom < 1e-12) return false;
                // With only two independent directions h is taken in their span as a·n1 + b·n2;
                // solving a + c·b = t1 and c·a + b = t2 gives these formulas, for example c = 0,
                // t1 = 2, t2 = 0 gives h = 2·n1.
                double a = (targetDistances[0] - c * targetDistances[otherIndex]) / denom;
                double b = (targetDistances[otherIndex] - c * targetDistances[0]) / denom;
                displacement = a * n1 + b * n2;
            }
            // Each original equation is re-checked, because the directions left out of the solve
            // must also be satisfied; the allowance grows with |dist|.
            double allowed = Math.Max(tolerance, Math.Abs(dist) * 1e-8);
            for (int i = 0; i < normals.Count; ++i)
            {
                if (Math.Abs(normals[i] * displacement - targetDistances[i]) > allowed) return false;
            }
            // A zero shift, as when dist is 0, is reported as failure.
            return !displacement.IsNullVector();
        }

        /// <summary>
        /// Solves for a vertex shift that moves every adjacent face plane by the same dist; the
        /// closed forms assume unit normals.
        /// </summary>
        private static bool TrySolveEqualOffsetVertexDisplacement(List<GeoVector> normals, double dist, double tolerance, out GeoVector displacement)
        {
            displacement = GeoVector.NullVector;
            if (normals == null || normals.Count == 0) return false;
            // A single normal is accepted directly, without the residual check below.
            if (normals.Count == 1)
            {
                displacement = dist * normals[0];
                return true;
            }
            // Solve Nᵀh = d·1 in closed form. With two faces this is bisector/(1+c);
            // with three faces it is the inverse-normal-matrix apex.
            GeoVector n1 = normals[0];
            int n2Index = -1;
            for (int i = 1; i < normals.Count; ++i)
            {
                if ((n1 ^ normals[i]).Length > 1e-8) { n2Index = i; break; }
            }
            // All normals are parallel, so the shift goes along the first one; an antiparallel
            // pair then fails the check unless dist is 0.
            if (n2Index < 0)
            {
                displacement = dist * n1;
            }
            else
            {
                GeoVector n2 = normals[n2Index];
                double c = n1 * n2;
                // Opposite normals (c = -1) have no common shift; this check also keeps the
                // division from blowing up.
                if (1.0 + c < 1e-10) return false;
                // For unit normals n1·(n1+n2) = 1+c, so this gives n1·h = n2·h = dist; for example
                // (1,0,0) and (0,1,0) with dist 1 give (1,1,0).
                displacement = (dist / (1.0 + c)) * (n1 + n2);
                int n3Index = -1;
                for (int i = 1; i < normals.Count; ++i)
                {
                    if (i == n2Index) continue;
                    double det = n1 * (n2 ^ normals[i]);
                    if (Math.Abs(det) > 1e-8) { n3Index = i; break; }
                }
                if (n3Index >= 0)
                {
                    GeoVector n3 = normals[n3Index];
                    double det = n1 * (n2 ^ n3);
                    // A third independent normal replaces the two-face result; adding (0,0,1) to
                    // the example gives det 1 and h = (1,1,1).
                    displacement = (dist / det) * ((n2 ^ n3) + (n3 ^ n1) + (n1 ^ n2));
                }
            }
            double allowed = Math.Max(tolerance, Math.Abs(dist) * 1e-8);
            for (int i = 0; i < normals.Count; ++i)
            {
                if (Math.Abs(normals[i] * displacement - dist) > allowed) return false;
            }
            return !displacement.IsNullVector();
        }

        /// <summary>
        /// Rebuilds each edge of the face so its 2D and 3D curves end at the edge's current vertex
        /// positions, which may have moved. If it fails partway, edges already processed keep their
        /// new curves.
        /// </summary>
        private static bool TryRetargetAnalyticOffsetFaceBoundary(Face face, double tolerance)
        {
            foreach (Edge edge in face.AllEdges)
            {
                if (edge == null) return false;
                // Edges without a 3D curve are left unchanged.
                if (edge.Curve3D == null) continue;
                Curve2D.ICurve2D curve2D = edge.Curve2D(face)?.Clone();
                if (curve2D == null) return false;
                Vertex startVertex = edge.StartVertex(face);
                Vertex endVertex = edge.EndVertex(face);
                if (startVertex == null || endVertex == null) return false;
                GeoPoint2D start = face.Surface.PositionOf(startVertex.Position);
                GeoPoint2D end = face.Surface.PositionOf(endVertex.Position);
                // A surface may be periodic, so the projected parameter is moved by whole periods
                // next to the old curve endpoint; otherwise the curve could jump across the seam.
                start = AdjustAnalyticOffsetPeriodicPoint(face.Surface, curve2D.StartPoint, start);
                end = AdjustAnalyticOffsetPeriodicPoint(face.Surface, curve2D.EndPoint, end);
                curve2D.StartPoint = start;
                curve2D.EndPoint = end;
                ICurve curve3D = face.Surface.Make3dCurve(curve2D.Clone());
                if (curve3D == null) curve3D = new SurfaceCurve(face.Surface, curve2D.Clone());
                if (curve3D == null) return false;
                bool forward = edge.Forward(face);
                // The 2D curve follows the face's direction, so the 3D curve is reversed when
                // needed to run from Vertex1 to Vertex2 before the residual is compared.
                if (!forward) curve3D.Reverse();
                // The new curve is accepted only if both ends lie within 20 times the tolerance of
                // the vertices.
                double residual = Math.Max(curve3D.StartPoint | edge.Vertex1.Position, curve3D.EndPoint | edge.Vertex2.Position);
                if (residual > tolerance * 20.0) return false;
                // The new 2D curve is stored in whichever face slot this face holds on the edge;
                // an edge that belongs to neither slot ends the refit.
                if (edge.PrimaryFace == face) edge.PrimaryCurve2D = curve2D;
                else if (edge.SecondaryFace == face) edge.SecondaryCurve2D = curve2D;
                else return false;
                edge.Curve3D = curve3D;
            }
            // The face's own consistency check gives the final result once all edges are
            // rewritten.
            return face.CheckConsistency();
        }

        /// <summary>
        /// Moves value by whole periods in u and/or v so it lies as near as possible to reference.
        /// </summary>
        private static GeoPoint2D AdjustAnalyticOffsetPeriodicPoint(ISurface surface, GeoPoint2D reference, GeoPoint2D value)
        {
            if (surface.IsUPeriodic && double.IsFinite(surface.UPeriod) && surface.UPeriod > Precision.eps)
                value.x += Math.Round((reference.x - value.x) / surface.UPeriod) * surface.UPeriod;
            if (surface.IsVPeriodic && double.IsFinite(surface.VPeriod) && surface.VPeriod > Precision.eps)
                value.y += Math.Round((reference.y - value.y) / surface.VPeriod) * surface.VPeriod;
            return value;
        }

        /// <summary>
        /// Two edges coincide if they share end vertices and their curves stay within 20 times the
        /// tolerance of each other.
        /// </summary>
        private static bool AnalyticOffsetCurvesCoincide(Edge first, Edge second, double tolerance)
        {
            if (first?.Curve3D == null || second?.Curve3D == null) return false;
            if (!EdgesUseSameEndVertices(first, second, tolerance * 20.0)) return false;
            // The curves are sampled at five evenly spaced parameters and checked both ways,
            // because a one-sided check misses a curve that covers only part of the other.
            double[] parameters = new[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            for (int i = 0; i < parameters.Length; ++i)
            {
                GeoPoint firstPoint = first.Curve3D.PointAt(parameters[i]);
                GeoPoint secondPoint = second.Curve3D.PointAt(parameters[i]);
                if (second.Curve3D.DistanceTo(firstPoint) > tolerance * 20.0 || first.Curve3D.DistanceTo(secondPoint) > tolerance * 20.0)
                    return false;
            }
            return true;
        }
    }
}
