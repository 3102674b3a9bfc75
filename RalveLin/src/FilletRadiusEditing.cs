/*
 * Recognises fillet faces and reads their radius, gathers the connected chain of equal-radius
 * fillet faces, and rebuilds a shell with selected fillets set to a new radius. ChangeRadius first
 * tries the annular-shoulder, cylinder-branch and bounded-elbow handlers. Otherwise it tries a
 * parametric radius change that must pass strict checks, and falls back to Rebuild. Rebuild clones
 * the shell and tags every face with its source face index under one UserData key. It removes the
 * fillets, re-fillets the resulting sharp edges, and strips the tags before returning.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    internal static partial class FilletRadiusEditing
    {
        internal static bool TryGetRadius(GeoObject.Face face, out double radius)
        {
            // Makes the out value defined on the null path; a later false return can leave a
            // radius already written.
            radius = 0;
            if (face == null)
                return false;
            try
            {
                // The bounded-elbow recogniser is only consulted for NURBS faces; the
                // cylinder-branch one is tried for every face.
                if (CylinderBranchFillet.TryRadius(face, out radius) ||
                    face.Surface is GeoObject.NurbsSurface && BoundedElbowFootFillet.TryRadius(face, out radius))
                    return true;
                if (face.Surface is CoonsBoundarySurface)
                    return CoonsFilletRecognition.TryRadius(face, out radius);
                // For a rolling-ball surface the radius is the fourth item of its contact
                // definition.
                if (face.Surface is RollingBallFilletSurface ball)
                    radius = ball.ContactDefinition.Item4;
                else if (face.Surface is GeoObject.ISurfaceOfArcExtrusion ext)
                    radius = ext.Radius;
                else if (face.Surface is GeoObject.ICylinder cyl)
                    radius = cyl.Radius;
                else if (face.Surface is GeoObject.SphericalSurface sp)
                    radius = sp.RadiusX;
                else if (face.Surface is GeoObject.SurfaceOfLinearExtrusion loft &&
                         loft.BasisCurve is GeoObject.Ellipse circle && circle.IsCircle)
                    radius = circle.Radius;
                else
                    return false;
                // A sphere counts as a fillet when a tangential edge joins it to an arc-extrusion
                // face that is itself a fillet and has the same radius within 1e-6, such as a ball
                // corner closing a cylindrical fillet.
                bool sphericalFillet = face.Surface is GeoObject.SphericalSurface &&
                    face.OutlineEdges.Any(edge => edge.IsTangentialEdge() &&
                        edge.OtherFace(face)?.Surface is GeoObject.ISurfaceOfArcExtrusion cylinder &&
                        Math.Abs(cylinder.Radius - ((GeoObject.SphericalSurface)face.Surface).RadiusX) < 1e-6 &&
                        edge.OtherFace(face).IsFillet());
                // A NaN or infinite radius, or one not above Precision.eps, is rejected even for a
                // recognised surface type.
                return double.IsFinite(radius) && radius > Precision.eps &&
                    (face.Surface is RollingBallFilletSurface || sphericalFillet || face.IsFillet());
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Breadth-first search from the seed, after the three specialised handlers have had the
        /// chance to return their own face sets.
        /// </summary>
        internal static HashSet<GeoObject.Face> Connected(GeoObject.Face seed)
        {
            var faces = new HashSet<GeoObject.Face>();
            if (AnnularShoulderFillet.TryConnected(seed, out var anchored))
                return anchored;
            if (CylinderBranchFillet.TryConnected(seed, out var branch))
                return branch;
            if (BoundedElbowFootFillet.TryConnected(seed, out var boundedElbow))
                return boundedElbow;
            // An unrecognised seed yields an empty set, not a set containing only the seed.
            if (!TryGetRadius(seed, out double radius))
                return faces;
            var queue = new Queue<GeoObject.Face>();
            queue.Enqueue(seed);
            faces.Add(seed);
            while (queue.Count > 0)
            {
                var current = queue.Dequeue();
                foreach (var edge in current.OutlineEdges)
                {
                    var next = edge.OtherFace(current);
                    // Neighbours must belong to the seed's shell and match its radius within
                    // max(1e-7, radius·1e-7). For radius 5 the tolerance is 5e-7; for radius 0.5
                    // the 1e-7 floor applies.
                    if (next == null || !ReferenceEquals(next.Owner, seed.Owner) || faces.Contains(next) ||
                        !TryGetRadius(next, out double nextRadius) ||
                        Math.Abs(radius - nextRadius) > Math.Max(1e-7, radius * 1e-7))
                        continue;
                    // Equal radius alone is not enough; the faces must meet tangentially or at a
                    // Coons corner connection.
                    if (!(edge.IsTangentialEdge() || CoonsFilletRecognition.IsCornerConnection(edge)))
                        continue;
                    faces.Add(next);
                    queue.Enqueue(next);
                }
            }
            return faces;
        }

        internal static GeoObject.Shell ChangeRadius(GeoObject.Shell source, GeoObject.Face[] selected, double radius)
        {
            // Null signals refusal: a bad radius, an empty selection, or a face from another shell
            // or not recognised as a fillet.
            if (!double.IsFinite(radius) || radius <= Precision.eps || selected.Length == 0 ||
                selected.Any(f => !ReferenceEquals(f.Owner, source) || !TryGetRadius(f, out _)))
                return null;
            // When every selected face already has the requested radius within 1e-9, a plain clone
            // is returned.
            if (selected.All(f => TryGetRadius(f, out double r) && Math.Abs(r - radius) < 1e-9))
                return source.Clone() as GeoObject.Shell;
            if (AnnularShoulderFillet.TryEdit(source, selected, radius, out var anchored)) return anchored;
            if (CylinderBranchFillet.TryEdit(source, selected, radius, out var branch)) return branch;
            if (BoundedElbowFootFillet.TryEdit(source, selected, radius, out var boundedElbow)) return boundedElbow;
            // These surface types skip the parametric path entirely, and Rebuild's result is
            // returned even when it is null.
            if (selected.Any(f => f.Surface is GeoObject.SphericalSurface || f.Surface is RollingBallFilletSurface ||
                    f.Surface is GeoObject.SurfaceOfLinearExtrusion || f.Surface is CoonsBoundarySurface))
                return Rebuild(source, selected, radius);
            try
            {
                var parametric = new Parametric(source);
                // Both the radius modification and the apply step must succeed before the result
                // is examined.
                if (parametric.ModifyFilletRadius(selected, radius) && parametric.Apply())
                {
                    var result = parametric.Result();
                    if (result != null)
                        RefreshVertexParameters(result);
                    // The face and edge dictionaries map source entities to their copies in the
                    // result.
                    parametric.GetDictionaries(out var faces, out var edges, out _);
                    // The result is accepted only if every selected face maps to a copy with the
                    // new radius within 1e-6. Every line edge whose copy is also a line must keep
                    // its direction, with a positive dot product at mid-parameter. Finally,
                    // ValidResult must pass.
                    if (result != null && selected.All(f => faces.TryGetValue(f, out var copy) &&
                        TryGetRadius(copy, out double r) && Math.Abs(r - radius) < 1e-6) &&
                        edges.All(p => !(p.Key.Curve3D is GeoObject.Line) || !(p.Value.Curve3D is GeoObject.Line) ||
                            p.Key.Curve3D.DirectionAt(0.5) * p.Value.Curve3D.DirectionAt(0.5) > 0) &&
                        ValidResult(source, result))
                        return result;
                }
            }
            catch (Exception) { }
            // Any failed check or exception falls through to the rebuild path.
            return Rebuild(source, selected, radius);
        }

        /// <summary>
        /// Strict validation at 1e-5, then finite volumes of the same sign. With source volume 10
        /// and result volume -3, the product is negative and the result is rejected as inverted.
        /// </summary>
        static bool ValidResult(GeoObject.Shell source, GeoObject.Shell result)
        {
            if (!GeoObject.BRepDiagnostics.ValidateShellStrict(result, 1e-5, out var message))
                return false;
            double vr = result.Volume(1e-6), vs = source.Volume(1e-6);
            return !(!double.IsFinite(vr) || !double.IsFinite(vs) || vr * vs <= 0);
        }

        /// <summary>
        /// Rebuilt shells containing rolling-ball faces need a reference face for the orientation
        /// check. The first non-fillet face is chosen whose tagged source support has the same
        /// geometry and a matching normal direction at the support domain's centre. Without such a
        /// face the result is rejected.
        /// </summary>
        static bool ValidRebuiltResult(GeoObject.Shell source, GeoObject.Shell result, string supportKey)
        {
            if (!result.Faces.Any(f => f.Surface is RollingBallFilletSurface))
                return ValidResult(source, result);
            foreach (var face in result.Faces)
            {
                if (face.Surface is RollingBallFilletSurface)
                    continue;
                if (face.UserData.GetData(supportKey) is not int id || id < 0 || id >= source.Faces.Length)
                    continue;
                var support = source.Faces[id];
                if (!support.Surface.SameGeometry(support.Domain, face.Surface, face.Domain, 1e-6,
                        out var transform))
                    continue;
                var sourcePoint = support.Domain.GetCenter();
                var resultPoint = transform * sourcePoint;
                var supportNormal = support.Surface.GetNormal(sourcePoint);
                if (!Precision.SameNotOppositeDirection(supportNormal, face.Surface.GetNormal(resultPoint)))
                    continue;
                // Validation and the normal comparison are repeated after the orientation call, so
                // the shell is judged in the state that call leaves it.
                return GeoObject.BRepDiagnostics.ValidateShellStrict(result, 1e-5, out var message) &&
                    result.AssertOutwardOrientationFromKnownFace(face, null) &&
                    Precision.SameNotOppositeDirection(supportNormal, face.Surface.GetNormal(resultPoint)) &&
                    GeoObject.BRepDiagnostics.ValidateShellStrict(result, 1e-5, out message);
            }
            return false;
        }

        /// <summary>
        /// Drops cached face parameters of vertices whose surface point lies more than 1e-7 from
        /// the vertex position.
        /// </summary>
        static void RefreshVertexParameters(GeoObject.Shell shell)
        {
            foreach (var face in shell.Faces)
                foreach (Vertex vertex in face.Vertices)
                    if (face.Surface.PointAt(vertex.GetPositionOnFace(face)).Distance(vertex.Position) > 1e-7)
                        vertex.RemovePositionOnFace(face);
        }

        static GeoObject.Shell Rebuild(GeoObject.Shell source, GeoObject.Face[] selected, double radius)
        {
            var faceMap = new Dictionary<GeoObject.Face, GeoObject.Face>();
            var copy = source.Clone(new Dictionary<Edge, Edge>(), null, faceMap);
            // The index tag lets faces be traced through RemoveFillet and MakeFillet back to
            // source.Faces.
            for (int i = 0; i < source.Faces.Length; i++) faceMap[source.Faces[i]].UserData["RalveLin.FilletRadius.Support"] = i;
            var chosen = new HashSet<GeoObject.Face>(selected.Select(f => faceMap[f]));
            var supports = new List<(int A, int B, BoundingCube Extent)>();
            foreach (var face in chosen)
            {
                var tangent = face.OutlineEdges.Where(e => e.IsTangentialEdge()).Select(e => e.OtherFace(face))
                    .Where(f => f != null && !chosen.Contains(f)).Distinct().ToArray();
                // Only fillets with exactly two distinct, unselected tangential neighbours give a
                // support pair.
                if (tangent.Length != 2) continue;
                // The search box grows by twice the radius plus 1e-5; radius 2 grows it by
                // 4.00001.
                var extent = face.GetExtent(0); TryGetRadius(face, out double faceRadius); extent.Expand(faceRadius * 2 + 1e-5);
                supports.Add(((int)tangent[0].UserData.GetData("RalveLin.FilletRadius.Support"), (int)tangent[1].UserData.GetData("RalveLin.FilletRadius.Support"), extent));
            }
            if (supports.Count == 0) return null;
            GeoObject.Shell sharp;
            try { sharp = new RemoveFillet(copy, chosen).Result(); } catch (Exception) { return null; }
            if (sharp == null || !GeoObject.BRepDiagnostics.ValidateShellStrict(sharp, 1e-5, out var sharpMessage)) return null;
            // Candidate sharp edges join two tagged faces forming a recorded pair in either order,
            // with the curve midpoint inside that pair's box.
            var edges = sharp.Edges.Where(e => e.Curve3D != null && e.PrimaryFace?.UserData.GetData("RalveLin.FilletRadius.Support") is int a && e.SecondaryFace?.UserData.GetData("RalveLin.FilletRadius.Support") is int b && supports.Any(p => ((p.A == a && p.B == b) || (p.A == b && p.B == a)) && p.Extent.Contains(e.Curve3D.PointAt(0.5)))).ToArray();
            // Each recorded support pair must be matched by at least one sharp edge, or the
            // rebuild gives up.
            if (edges.Length == 0 || supports.Any(p => !edges.Any(e => { return e.PrimaryFace.UserData.GetData("RalveLin.FilletRadius.Support") is int a && e.SecondaryFace.UserData.GetData("RalveLin.FilletRadius.Support") is int b && ((p.A == a && p.B == b) || (p.A == b && p.B == a)) && p.Extent.Contains(e.Curve3D.PointAt(0.5)); }))) return null;
            var removedIds = new HashSet<int>(chosen.Select(f => (int)f.UserData.GetData("RalveLin.FilletRadius.Support")));
            // A surviving face with a removed fillet's index means the fillet was not fully taken
            // away.
            if (sharp.Faces.Any(f => f.UserData.GetData("RalveLin.FilletRadius.Support") is int id && removedIds.Contains(id)))
                return null;
            // Remembering faces lets later fillet results map edges back to this shell.
            sharp.RememberFaces();
            var result = sharp;
            var forked = RebuildForkedRim(sharp, edges, radius, out bool forkAttempted);
            // Once the forked-rim path was attempted, its outcome is final, whether success or
            // null.
            if (forkAttempted)
            {
                if (forked == null) return null;
                RefreshVertexParameters(forked);
                bool validFork = ValidRebuiltResult(source, forked, "RalveLin.FilletRadius.Support");
                foreach (GeoObject.Face face in forked.Faces)
                    face.UserData.Remove("RalveLin.FilletRadius.Support");
                return validFork ? forked : null;
            }
            var pending = new HashSet<Edge>(edges);
            // Edges sharing a vertex are grouped, and each group is filleted in one MakeFillet
            // call.
            while (pending.Count > 0)
            {
                var seed = pending.First(); var component = new HashSet<Edge> { seed }; pending.ExceptWith(component);
                Edge[] connected;
                do
                {
                    connected = pending.Where(e => component.Any(g => e.Vertex1 == g.Vertex1 || e.Vertex1 == g.Vertex2 || e.Vertex2 == g.Vertex1 || e.Vertex2 == g.Vertex2)).ToArray();
                    component.UnionWith(connected); pending.ExceptWith(connected);
                } while (connected.Length > 0);
                // After the first group, edges are looked up in the latest result through the
                // remembered mapping from the sharp shell.
                Edge[] current = ReferenceEquals(result, sharp) ? component.ToArray() : component.Select(e => result.GetCorrespondingEdge(e, result.GetRememberedMultiDictionary(sharp))).ToArray();
                if (current.Any(e => e == null)) return null;
                // Each call replaces the result, so later groups are filleted on the previous
                // output.
                result = GeoObject.Make3D.MakeFillet(current, radius, out var filletFaces);
                if (result == null || filletFaces == null) return null;
            }
            RefreshVertexParameters(result);
            bool valid = ValidRebuiltResult(source, result, "RalveLin.FilletRadius.Support");
            // Tags are stripped whether or not the result is valid.
            foreach (GeoObject.Face face in result.Faces)
                face.UserData.Remove("RalveLin.FilletRadius.Support");
            return valid ? result : null;
        }
    }
}
