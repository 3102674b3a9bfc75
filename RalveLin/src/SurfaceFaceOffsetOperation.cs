/*
 * Offsets a face that alone makes up an open shell and wraps the moved face in a new one-face
 * shell. TryCreate checks that the face is such a standalone surface and that the distance is
 * finite. It then gets the moved face from TryCreateOffsetFace and copies attributes from the
 * source face and the source shell. Failures come back as false, with TryCreate also giving a
 * reason string, because each step catches its own exceptions.
 */
using System;
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// Surface-only helpers.
    /// </summary>
    public static class SurfaceFaceOffsetOperation
    {
        /// <summary>
        /// A standalone surface is a shell containing exactly one face.
        /// </summary>
        public static bool IsStandaloneSurface(Face face)
        {
            // The face must be the very object held as the shell's only face; an equal but
            // separate face is rejected.
            if (!(face?.Owner is Shell shell) || shell.Faces.Length != 1 || !ReferenceEquals(shell.Faces[0], face))
            {
                return false;
            }

            try
            {
                // A one-face shell without open edges is closed and so does not count; an
                // exception while finding open edges also gives false.
                return shell.OpenEdges.Length > 0;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Creates an open shell from the offset of one standalone surface. Negative distances move
        /// against its oriented outward normal. Plane offsets are exact translations of
        /// the original face; every other surface uses the native offset surface
        /// evaluator through <see cref="Face.GetOffset(double, IReadOnlyDictionary{Vertex, Vertex})"/>.
        /// </summary>
        public static bool TryCreate(Face sourceFace, double outwardDistance, out Shell result, out string reason)
        {
            result = null;
            reason = null;
            if (!IsStandaloneSurface(sourceFace))
            {
                reason = "The selected face is not an independent open surface.";
                return false;
            }
            // NaN or infinity would make every moved point non-finite.
            if (!double.IsFinite(outwardDistance))
            {
                reason = "The offset distance is not finite.";
                return false;
            }

            if (!TryCreateOffsetFace(sourceFace, outwardDistance, out Face offsetFace))
            {
                reason = "The offset surface could not be created.";
                return false;
            }
            try
            {
                // The face gets the source face's attributes, and the shell later gets the source
                // shell's.
                offsetFace.CopyAttributes(sourceFace);
                result = Shell.FromFaces(new[] { offsetFace });
                // A shell that fails its own consistency check is discarded, not returned.
                if (!result.CheckConsistency())
                {
                    result = null;
                    reason = "The offset surface topology is inconsistent.";
                    return false;
                }
                if (sourceFace.Owner is Shell source)
                {
                    result.CopyAttributes(source);
                }
                return true;
            }
            catch (Exception ex)
            {
                result = null;
                reason = ex.Message;
                return false;
            }
        }

        internal static bool TryCreateOffsetFace(Face face, double outwardDistance, out Face result)
        {
            result = null;
            if (face?.Surface == null || !double.IsFinite(outwardDistance))
            {
                return false;
            }

            try
            {
                // The distance is meant along the outward side, so it is negated when the face is
                // not oriented outward. For example, 2 on a face whose OrientedOutward is false
                // moves by −2 along the surface normal.
                double signedDistance = face.OrientedOutward ? outwardDistance : -outwardDistance;
                if (face.Surface is PlaneSurface)
                {
                    // A plane has the same normal everywhere, so any inner parameter point gives
                    // it; a zero normal aborts.
                    GeoPoint2D p2d = face.Area.GetSomeInnerPoint();
                    GeoVector normal = face.Surface.GetNormal(p2d);
                    if (normal.IsNullVector()) return false;
                    normal.Norm();
                    result = face.Clone() as Face;
                    if (result == null) return false;
                    // The whole clone is translated, edges and vertices included, so planes need
                    // no offset surface.
                    result.Modify(ModOp.Translate(signedDistance * normal));
                }
                else
                {
                    // Each old vertex is keyed to a copy moved along the normal at its own
                    // parameter position, and the map is handed to GetOffset.
                    Dictionary<Vertex, Vertex> newVertices = new Dictionary<Vertex, Vertex>();
                    foreach (Vertex vertex in face.Vertices)
                    {
                        GeoPoint2D p2d = vertex.GetPositionOnFace(face);
                        GeoVector normal = face.Surface.GetNormal(p2d);
                        if (normal.IsNullVector()) return false;
                        normal.Norm();
                        // For example, a vertex at (0,0,0) with unit normal (0,0,1) and
                        // signedDistance 3 becomes (0,0,3).
                        newVertices[vertex] = new Vertex(vertex.Position + signedDistance * normal);
                    }
                    result = face.GetOffset(signedDistance, newVertices);
                }
                // Only a non-null face that passes its own consistency check succeeds; any
                // exception clears result and gives false.
                return result != null && result.CheckConsistency();
            }
            catch
            {
                result = null;
                return false;
            }
        }
    }
}
