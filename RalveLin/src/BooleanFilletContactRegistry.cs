/*
 * Finds edges where a fillet-like tool shell meets a body shell tangentially, and maps each such
 * edge to the tool face on one side and the single matching body face. Each shell is scanned in
 * turn as the tool. For each edge of a curved tool face, the face across the edge is compared with
 * body faces near the edge midpoint. That neighbour must lie on the same surface as the body face,
 * or, for a sphere beside a plane, the body face must be a cylinder capped by the sphere. The
 * match is then confirmed by sampling points and normals along the whole edge.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin
{
    internal static class BooleanFilletContactRegistry
    {
        /// <summary>
        /// Both directions fill one dictionary; CollectFrom skips edges already present, so an
        /// entry recorded with the first shell as tool is never overwritten.
        /// </summary>
        internal static Dictionary<Edge, Tuple<Face, Face>> Collect(Shell first, Shell second)
        {
            Dictionary<Edge, Tuple<Face, Face>> result = new();
            CollectFrom(first, second, result);
            CollectFrom(second, first, result);
            return result;
        }

        private static void CollectFrom(
            Shell tool,
            Shell body,
            Dictionary<Edge, Tuple<Face, Face>> result)
        {
            // A shell acts as tool only if it has a rolling-ball fillet face, or has at most 16
            // faces including a spherical one; otherwise this direction adds nothing.
            bool rollingTool = tool.Faces.Any(f => f.Surface is RollingBallFilletSurface);
            bool exactSphericalTool = tool.Faces.Length <= 16 &&
                tool.Faces.Any(f => f.Surface is SphericalSurface);
            if (!rollingTool && !exactSphericalTool)
            {
                return;
            }

            // Body face extents are computed once and reused as a cheap filter for every edge
            // midpoint.
            Dictionary<Face, BoundingCube> extents = body.Faces.ToDictionary(f => f, f => f.GetExtent(0.0));
            Face[] rollingFaces = tool.Faces.Where(f =>
                f.Surface is RollingBallFilletSurface ||
                f.Surface is CylindricalSurface ||
                f.Surface is ToroidalSurface ||
                f.Surface is SphericalSurface).ToArray();
            foreach (Face face in rollingFaces)
            {
                foreach (Edge edge in face.AllEdges)
                {
                    // When the tool qualified only through a sphere, only edges of its spherical
                    // faces are examined.
                    if (!rollingTool && face.Surface is not SphericalSurface)
                    {
                        continue;
                    }
                    if (edge.Curve3D is null || result.ContainsKey(edge))
                    {
                        continue;
                    }
                    // tangent is the face on the far side of the edge from face; edges without a
                    // neighbour are skipped.
                    Face tangent = edge.OtherFace(face);
                    if (tangent is null)
                    {
                        continue;
                    }
                    // The point at curve parameter 0.5 only filters body faces by bounding box;
                    // the full check samples the whole edge below.
                    GeoPoint midpoint = edge.Curve3D.PointAt(0.5);
                    List<Face> matches = new();
                    foreach (Face bodyFace in body.Faces)
                    {
                        if (!extents[bodyFace].Contains(midpoint, Precision.eps))
                        {
                            continue;
                        }
                        // The neighbour must lie on the body face's surface within the tight
                        // tolerance Precision.eps * 0.1.
                        bool samePlane = tangent.Surface.SameGeometry(
                            tangent.Domain,
                            bodyFace.Surface,
                            bodyFace.Domain,
                            Precision.eps * 0.1,
                            out _);
                        // Fallback for two spheres: same centre, same radius, and both round, with
                        // all three radii equal within the same tolerance.
                        if (!samePlane &&
                            tangent.Surface is SphericalSurface tangentSphere &&
                            bodyFace.Surface is SphericalSurface bodySphere)
                        {
                            samePlane =
                                (tangentSphere.Location |
                                    bodySphere.Location) <=
                                    Precision.eps * 0.1 &&
                                Math.Abs(
                                    tangentSphere.RadiusX -
                                    bodySphere.RadiusX) <=
                                    Precision.eps * 0.1 &&
                                Math.Abs(
                                    tangentSphere.RadiusX -
                                    tangentSphere.RadiusY) <=
                                    Precision.eps * 0.1 &&
                                Math.Abs(
                                    tangentSphere.RadiusX -
                                    tangentSphere.RadiusZ) <=
                                    Precision.eps * 0.1 &&
                                Math.Abs(
                                    bodySphere.RadiusX -
                                    bodySphere.RadiusY) <=
                                    Precision.eps * 0.1 &&
                                Math.Abs(
                                    bodySphere.RadiusX -
                                    bodySphere.RadiusZ) <=
                                    Precision.eps * 0.1;
                        }
                        bool sphericalCap = false;
                        // A spherical tool face beside a planar neighbour may instead match a
                        // cylindrical body face of equal radius whose axis passes through the
                        // sphere centre. Here the centre offset, minus its component along the
                        // axis, must be shorter than the tolerance.
                        if (tangent.Surface is PlaneSurface &&
                            face.Surface is SphericalSurface exactSphere &&
                            bodyFace.Surface is CylindricalSurface cap)
                        {
                            GeoVector centerOffset =
                                exactSphere.Location - cap.Location;
                            GeoVector axis = cap.Axis.Normalized;
                            sphericalCap =
                                Math.Abs(
                                    exactSphere.RadiusX - cap.RadiusX) <=
                                    Precision.eps * 0.1 &&
                                Math.Abs(
                                    exactSphere.RadiusX -
                                        exactSphere.RadiusY) <=
                                    Precision.eps * 0.1 &&
                                Math.Abs(
                                    exactSphere.RadiusX -
                                        exactSphere.RadiusZ) <=
                                    Precision.eps * 0.1 &&
                                Math.Abs(cap.RadiusX - cap.RadiusY) <=
                                    Precision.eps * 0.1 &&
                                (centerOffset -
                                    centerOffset * axis * axis).Length <=
                                    Precision.eps * 0.1;
                        }
                        if (!samePlane && !sphericalCap)
                        {
                            continue;
                        }
                        // The edge is sampled at 33 evenly spaced parameters, from 0 to 1 in steps
                        // of 1/32; one failing sample rejects this body face.
                        bool tangentAll = true;
                        const int tangentSamples = 32;
                        for (int i = 0; i <= tangentSamples; i++)
                        {
                            GeoPoint curvePoint =
                                edge.Curve3D.PointAt(i / (double)tangentSamples);
                            GeoPoint2D bodyPosition =
                                bodyFace.PositionOf(curvePoint);
                            GeoVector bodyNormal =
                                bodyFace.Surface.GetNormal(bodyPosition);
                            GeoVector toolNormal =
                                face.Surface.GetNormal(
                                    face.Surface.PositionOf(curvePoint));
                            GeoVector tangentNormal =
                                tangent.Surface.GetNormal(
                                    tangent.Surface.PositionOf(curvePoint));
                            // Each sample must project back onto the body surface within
                            // Precision.eps * 0.1 and fall inside the body face's area.
                            if ((curvePoint |
                                    bodyFace.Surface.PointAt(bodyPosition)) >
                                Precision.eps * 0.1 || !bodyFace.Area.Contains(
                                    bodyPosition,
                                    true))
                            {
                                tangentAll = false;
                                break;
                            }
                            // A zero normal, as at a degenerate point, is tolerated only at the
                            // two end samples (i equal to 0 or 32); anywhere else it rejects the
                            // face.
                            if (bodyNormal.Length == 0 ||
                                toolNormal.Length == 0 ||
                                tangentNormal.Length == 0)
                            {
                                if (i is 0 or 32)
                                {
                                    continue;
                                }
                                tangentAll = false;
                                break;
                            }
                            // The body surface normal must match the tool surface normal (dot at
                            // least 1 - 1e-9). Except in the cap case, it must also be opposite to
                            // the neighbour's surface normal (dot at most -1 + 1e-9).
                            if (bodyNormal.Normalized *
                                    toolNormal.Normalized < 1.0 -
                                        1.0e-9 ||
                                !sphericalCap &&
                                    bodyNormal.Normalized *
                                        tangentNormal.Normalized > -1.0 +
                                            1.0e-9)
                            {
                                tangentAll = false;
                                break;
                            }
                        }
                        if (!tangentAll)
                        {
                            continue;
                        }
                        matches.Add(bodyFace);
                    }
                    // Only an unambiguous match is recorded; zero or several matching body faces
                    // leave the edge out.
                    if (matches.Count == 1)
                    {
                        result[edge] = Tuple.Create(face, matches[0]);
                    }
                }
            }
        }
    }
}
