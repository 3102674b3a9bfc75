/*
 * These methods rebuild a solid shell when a round or chamfer runs around the whole closed outline
 * of a planar face and consumes part or all of the side walls under that outline. The rounding
 * method recognizes walls whose full height equals the radius, walks the fillet band that meets
 * the opposite cap, and builds the near half of the blend by mirroring the shell about the
 * mid-plane. The chamfer method orders the selected tangent chain and builds closed offset paths.
 * It then picks one of three constructions: ruled solids, mirrored opposite faces for fully
 * consumed walls, or trimmed walls plus mirrored faces for partly consumed walls. Both mirroring
 * paths clone the shell with lookup maps, reflect it about a plane parallel to the primary face,
 * reverse its orientation and copy the faces they need. A null result always means the
 * configuration was rejected, and the reason is reported through a trace callback or an
 * environment-switched trace.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin;

public partial class BRepOperation : OctTree<BRepItem>
{

        // A 180° blend remains when the source volume meets the edge's infinite
        // circle in two places.  This gate recognizes that exact open pocket and
        // owns its complete reconstruction: direct cap removal, retained
        // near-side walls, sewing, and validation.
        private static Shell TryRoundOppositeClosedRimAtFullThickness(Shell source, Edge[] selection, double radius, Action<string> trace)
        {
            // Needs at least three selected edges and a positive radius; anything else returns
            // null without tracing.
            if (source == null || selection == null || selection.Length < 3 || radius <= Precision.eps) return null;
            // The selection must be exactly the outline of one planar face, with no edge missing
            // or extra; that face is the plate being removed.
            if (!TryGetCommonPlanarFace(selection, out Face plateFace, out PlaneSurface plateSurface) || !new HashSet<Edge>(selection).SetEquals(plateFace.OutlineEdges)) return null;
            // The tolerance grows with the shell's extent but is never below 5·eps. For example,
            // an extent size of 1000 gives 1e-6 unless 5·eps is larger.
            double precision = Math.Max(Precision.eps * 5, Math.Max(source.GetExtent(0).Size, 1) * 1e-9);
            // Gap measures signed depth along the reverse of the plate normal, so the plate plane
            // is depth 0 and the walls, mid-plane and opposite cap sit at 0..radius, radius and
            // 2·radius.
            Plane plane = plateSurface.Plane; GeoVector inward = -plane.Normal.Normalized;
            double Gap(GeoPoint point) => Dot(point - plane.Location, inward);
            try
            {
                // Collects the side wall behind each selected edge; a failed Add means two
                // selected edges share one wall, which rejects the case.
                HashSet<Face> consumed = new HashSet<Face>();
                foreach (Edge edge in selection)
                {
                    Face side = edge.OtherFace(plateFace);
                    if (side == null || side.HoleCount != 0 || !consumed.Add(side) || !(side.Surface is PlaneSurface || side.Surface is ICylinder || side.Surface is SurfaceOfLinearExtrusion)) return null;
                    double[] distances = side.Vertices.Select(v => Gap(v.Position)).ToArray();
                    // Every wall vertex must lie between depth 0 and depth radius, with both ends
                    // reached. With radius 2, a wall from depth 0 to 2 passes, but a wall reaching
                    // depth 3 fails because the round would not consume it completely.
                    if (distances.Length == 0 || distances.Any(d => !double.IsFinite(d)) || Math.Abs(distances.Min()) > precision || Math.Abs(distances.Max() - radius) > precision) return null;
                    // Nine samples along the edge are probed half a radius deep; each probe must
                    // lie on the wall surface, and the wall normal there must be perpendicular to
                    // the inward direction, so the wall runs straight along the depth axis.
                    for (int s = 0; s <= 8; s++)
                    {
                        GeoPoint p = edge.Curve3D.PointAt(s / 8.0), probe = p + radius * 0.5 * inward;
                        GeoPoint2D uv = side.Surface.PositionOf(probe);
                        if ((side.Surface.PointAt(uv) | probe) > precision || Math.Abs(Dot(side.Surface.GetNormal(uv).Normalized, inward)) > 1e-7) return null;
                    }
                }
                // Finds the single planar face at depth 2·radius whose normal lines up with the
                // inward direction; a second such face makes the case ambiguous and returns null.
                Face opposite = null;
                foreach (Face face in source.Faces)
                    if (!ReferenceEquals(face, plateFace) && face.Surface is PlaneSurface candidatePlane && Precision.SameDirection(candidatePlane.Plane.Normal, inward, false) && Math.Abs(Gap(candidatePlane.Plane.Location) - 2 * radius) <= precision)
                    {
                        if (opposite != null) return null;
                        opposite = face;
                    }
                if (opposite == null) return null;
                // The band search starts from every face across the cap's outline, so the band is
                // the ring of faces hanging off the opposite rim.
                HashSet<Edge> oppositeEdges = new HashSet<Edge>(opposite.OutlineEdges);
                HashSet<Face> band = new HashSet<Face>();
                Queue<Face> frontier = new Queue<Face>();
                foreach (Edge edge in oppositeEdges) frontier.Enqueue(edge.OtherFace(opposite));
                HashSet<Face> matchedWalls = new HashSet<Face>();
                while (frontier.Count > 0)
                {
                    Face face = frontier.Dequeue();
                    // A missing neighbour, or reaching the plate, the cap or a consumed wall
                    // straight from the cap's rim, means the band does not form a closed ring
                    // between the cap and the walls.
                    if (face == null || ReferenceEquals(face, plateFace) || ReferenceEquals(face, opposite) || consumed.Contains(face)) return Fail("opposite band is incomplete");
                    if (!band.Add(face)) continue;
                    bool expectedJoin = false;
                    // A cylinder of the rounding radius, with its axis at mid-depth and
                    // perpendicular to the inward direction, or a torus with that minor radius
                    // centred at mid-depth, counts as a matching fillet. With radius 2, such a
                    // quarter round spans depths 2 to 4.
                    if (face.Surface is ICylinder ring) expectedJoin = Math.Abs(Math.Abs(ring.Radius) - radius) <= precision && Math.Abs(Gap(ring.Axis.Location) - radius) <= precision && Math.Abs(Dot(ring.Axis.Direction.Normalized, inward)) <= 1e-7;
                    else if (face.Surface is ToroidalSurface torus) expectedJoin = Math.Abs(Math.Abs(torus.MinorRadius) - radius) <= precision && Math.Abs(Gap(torus.Location) - radius) <= precision && Precision.SameDirection(torus.Axis, inward, false);
                    // Ruled and Coons surfaces pass only as corner or end patches; they are not
                    // allowed to touch the cap rim, because that case below requires a matching
                    // fillet.
                    if (!expectedJoin && !(face.Surface is RuledSurface) && !(face.Surface is CoonsBoundarySurface)) return Fail("opposite surface is not a matching fillet");
                    foreach (Edge edge in face.AllEdges)
                    {
                        if (edge?.Curve3D == null)
                        {
                            // An edge without a curve is accepted only when it collapses to a
                            // single point inside the band's depth range, such as a pole of a
                            // toroidal corner.
                            if (edge?.Vertex1 != null && edge.Vertex2 != null && (edge.Vertex1.Position | edge.Vertex2.Position) <= precision && Gap(edge.Vertex1.Position) >= radius - precision && Gap(edge.Vertex1.Position) <= 2 * radius + precision) continue;
                            return Fail("missing band boundary");
                        }
                        // Nine samples per edge must all stay within depths radius..2·radius, so
                        // no band face crosses the mid-plane toward the plate.
                        for (int s = 0; s <= 8; s++)
                        {
                            GeoPoint point = edge.Curve3D.PointAt(s / 8.0);
                            double g = Gap(point);
                            if (!double.IsFinite(g) || g < radius - precision || g > 2 * radius + precision) return Fail("band extends outside the opposite half");
                        }
                        Face other = edge.OtherFace(face);
                        if (ReferenceEquals(other, opposite))
                        {
                            // A band face may meet the cap only if it is a matching fillet, the
                            // shared edge is on the cap outline, and the edge lies entirely at
                            // depth 2·radius.
                            if (expectedJoin && oppositeEdges.Contains(edge) && OnPlane(edge, 2 * radius)) continue;
                            return Fail("band does not meet the opposite outer rim");
                        }
                        if (consumed.Contains(other))
                        {
                            // Where the band meets a consumed wall, the shared edge must lie on
                            // the mid-plane; that edge becomes the seam between the original
                            // far-side half and its mirrored near-side half.
                            if (!OnPlane(edge, radius)) return Fail("consumed wall boundary is not on the mid-plane");
                            matchedWalls.Add(other);
                        }
                        else frontier.Enqueue(other);
                    }
                }
                // Every selected wall must have been reached from the band, otherwise part of the
                // rim would have no far-side fillet to mirror.
                if (!matchedWalls.SetEquals(consumed)) return Fail("unmatched consumed wall");
                // End patches are collected after the search because touching a consumed wall is
                // only known once the whole band has been classified.
                HashSet<Face> consumedEndPatches = new HashSet<Face>(band.Where(IsConsumedTouchingEndPatch));
                trace?.Invoke("opposite full-thickness fillet recognized walls=" + consumed.Count + " band=" + band.Count + " consumedEndPatches=" + consumedEndPatches.Count);
                Dictionary<Edge, Edge> mirroredEdges = new Dictionary<Edge, Edge>();
                Dictionary<Vertex, Vertex> mirroredVertices = new Dictionary<Vertex, Vertex>();
                Dictionary<Face, Face> mirroredFaces = new Dictionary<Face, Face>();
                // The maps link each source edge, vertex and face to its clone, which is how the
                // mirrored band faces and mirrored cap are found after the transform.
                Shell mirrored = source.Clone(mirroredEdges, mirroredVertices, mirroredFaces);
                // The reflection about the mid-plane maps depth d to 2·radius − d. With radius 2,
                // a band point at depth 3 lands at depth 1, and the cap at depth 4 lands on the
                // plate plane.
                mirrored.Modify(ModOp.ReflectPlane(new Plane(plane.Location + radius * inward, plane.DirectionX, plane.DirectionY)));
                // The reflection flips the orientation of every face; reversing it makes the
                // mirrored faces orient consistently with the unreflected faces they are sewn to.
                mirrored.ReverseOrientation();
                List<Face> retained = new List<Face>();
                HashSet<Face> mirroredRetained = new HashSet<Face>();
                // The original band faces stay as the far half of the blend; only the plate, the
                // consumed walls and their end patches are dropped.
                foreach (Face face in source.Faces)
                    if (!ReferenceEquals(face, plateFace) && !consumed.Contains(face) && !consumedEndPatches.Contains(face)) retained.Add(face.Clone() as Face);
                // The mirrored band supplies the near half. These copies are remembered so the
                // seam check can tell an original face from a mirrored one.
                foreach (Face face in band)
                    if (!consumedEndPatches.Contains(face))
                    {
                        Face copy = mirroredFaces[face].Clone() as Face;
                        retained.Add(copy);
                        mirroredRetained.Add(copy);
                    }
                Face mirroredOpposite = mirroredFaces[opposite];
                List<ICurve> outline = new List<ICurve>();
                foreach (Edge edge in mirroredOpposite.OutlineEdges)
                {
                    // Each outline curve is rebuilt from the edge's 2D curve on the mirrored cap.
                    // It is flipped when needed so that it starts at the edge's start vertex in
                    // the cap's own loop order, which makes consecutive curves join into one path.
                    ICurve curve = mirroredOpposite.Surface.Make3dCurve(edge.Curve2D(mirroredOpposite).Clone());
                    if (curve == null) return Fail("reflected cap curve unavailable");
                    if ((curve.EndPoint | edge.StartVertex(mirroredOpposite).Position) < (curve.StartPoint | edge.StartVertex(mirroredOpposite).Position)) curve.Reverse();
                    outline.Add(curve);
                }
                Path outer = Path.Construct(); outer.Set(outline.ToArray());
                // The new cap lies on the plate plane and keeps the plate's holes; a different
                // hole count rejects the result, because the holes would not match the untouched
                // faces.
                Face replacementCap = MakePlanarFaceFromPathPreservingHolesForIxviTo(outer, plateFace);
                if (replacementCap == null || replacementCap.HoleCount != plateFace.HoleCount) return Fail("replacement cap holes unavailable");
                replacementCap.CopyAttributes(plateFace);
                retained.Add(replacementCap);
                // The open edges are joined through their stored 2D curves with the same tolerance
                // used during recognition, before the shell is assembled without further sewing.
                ConnectOpenEdgesByStoredPCurvesForIxviTo(retained, precision, precision, false, "IxviTo OppositeFullThicknessFillet");
                Shell result = Shell.MakeShell(retained.ToArray(), false);
                // Any open edge other than a pole, or a failed consistency check, means the
                // mirrored boundaries did not line up exactly.
                if (result == null || result.OpenEdgesExceptPoles.Length != 0 || !result.CheckConsistency()) return Fail("exact boundary sharing failed");
                double validationTolerance = Math.Max(Precision.eps * 100, precision);
                if (!BRepDiagnostics.ValidateShellStrict(result, validationTolerance, out string validationProblem)) return Fail("strict validation: " + validationProblem);
                // A seam is a mid-plane edge that separates a mirrored face from an original one.
                // At seven interior samples the two unit normals must agree. Their difference,
                // scaled by the radius, bounds the kink: an angle θ gives about radius·θ.
                int tangentSeams = 0;
                foreach (Edge edge in result.Edges)
                    if (edge.Curve3D != null && OnPlane(edge, radius) && mirroredRetained.Contains(edge.PrimaryFace) != mirroredRetained.Contains(edge.SecondaryFace))
                    {
                        tangentSeams++;
                        for (int s = 1; s < 8; s++)
                        {
                            GeoPoint p = edge.Curve3D.PointAt(s / 8.0);
                            ISurface a = edge.PrimaryFace.Surface, b = edge.SecondaryFace.Surface;
                            GeoVector na = a.GetNormal(a.PositionOf(p)).Normalized, nb = b.GetNormal(b.PositionOf(p)).Normalized;
                            if (!double.IsFinite(radius * (na - nb).Length) || radius * (na - nb).Length > validationTolerance) return Fail("opposite bands do not meet tangentially");
                        }
                    }
                // There must be at least one tangent seam per consumed wall; fewer means some wall
                // position has no smooth join.
                if (tangentSeams < consumed.Count) return Fail("incomplete mid-plane seam");
                result.CopyAttributes(source);
                trace?.Invoke("opposite full-thickness fillet completed faces=" + result.Faces.Length);
                return result;
                // A corner or end patch of the band (ruled or Coons) that borders a consumed wall
                // goes with that wall: neither it nor its reflection is kept.
                bool IsConsumedTouchingEndPatch(Face face) => (face.Surface is RuledSurface || face.Surface is CoonsBoundarySurface) &&
                    face.AllEdges.Any(edge => edge != null && consumed.Contains(edge.OtherFace(face)));
            }
            catch (Exception exception) { return Fail(exception.GetType().Name + ": " + exception.Message); }
            // Checks nine evenly spaced points of the edge curve, ends included, against one depth
            // within the recognition tolerance.
            bool OnPlane(Edge edge, double expected)
            {
                for (int i = 0; i <= 8; i++) if (Math.Abs(Gap(edge.Curve3D.PointAt(i / 8.0)) - expected) > precision) return false;
                return true;
            }
            // Each rejection after recognition starts is traced with its reason and returns null.
            Shell Fail(string reason) { trace?.Invoke("opposite full-thickness fillet rejected: " + reason); return null; }
        }


        /// <summary>
        /// Finds, for each selected edge, the one face on the far side of that edge's wall along an
        /// edge lying wholly at boundaryDepth. It then mirrors the owning shell about the plane at
        /// reflectionDepth and returns copies of those faces' mirror images. It returns null unless
        /// every selected edge yields a distinct such face.
        /// </summary>
        private static List<Face> MirroredOppositeChamferFacesForConsumedSideFacesIxviTo(Face primaryFace, IEnumerable<Edge> selectedEdges, Plane primaryPlane, GeoVector inward, double boundaryDepth, double reflectionDepth)
        {
            // Both depths must be positive, and a zero inward vector cannot define depth.
            if (primaryFace == null || selectedEdges == null || inward.IsNullVector() || boundaryDepth <= Precision.eps || reflectionDepth <= Precision.eps) return null;
            // Normalized so that the dot products below measure true depth.
            inward.Norm();
            // The tolerance is relative to the larger depth with a floor of 10000·eps. For
            // example, a depth of 50 gives 5e-6 unless the floor is larger.
            double planeTolerance = Math.Max(Precision.eps * 10000, Math.Max(boundaryDepth, reflectionDepth) * 1e-7);
            HashSet<Face> oppositeFaces = new HashSet<Face>();
            int selectedCount = 0;
            foreach (Edge selected in selectedEdges)
            {
                selectedCount++;
                Face sideFace;
                try { sideFace = selected?.OtherFace(primaryFace); }
                catch { return null; }
                if (sideFace == null) return null;
                Face candidate = null;
                foreach (Edge edge in sideFace.Edges)
                {
                    // The selected edge itself is skipped; only the other wall edges can be the
                    // far boundary.
                    if (edge == null || ReferenceEquals(edge, selected) || edge.Vertex1 == null || edge.Vertex2 == null) continue;
                    double depth1 = Dot(edge.Vertex1.Position - primaryPlane.Location, inward);
                    double depth2 = Dot(edge.Vertex2.Position - primaryPlane.Location, inward);
                    // Both vertices must be at boundaryDepth, so only an edge lying along that
                    // depth qualifies, not one crossing it.
                    if (Math.Abs(depth1 - boundaryDepth) > planeTolerance || Math.Abs(depth2 - boundaryDepth) > planeTolerance) continue;
                    Face other;
                    try { other = edge.OtherFace(sideFace); }
                    catch { other = null; }
                    if (other == null || ReferenceEquals(other, primaryFace)) continue;
                    // Two different faces at the boundary depth behind one wall make the target
                    // ambiguous, so the whole search fails.
                    if (candidate != null && !ReferenceEquals(candidate, other)) return null;
                    candidate = other;
                }
                // A face already claimed by another selected edge also fails, which keeps one
                // opposite face per selected edge.
                if (candidate == null || !oppositeFaces.Add(candidate)) return null;
            }
            // This also rejects an empty selection, since a count of zero never yields a result.
            if (selectedCount == 0 || oppositeFaces.Count != selectedCount) return null;
            Plane mirroredPlane = new Plane(primaryPlane.Location + reflectionDepth * inward, primaryPlane.DirectionX, primaryPlane.DirectionY);
            ModOp reflection = ModOp.ReflectPlane(mirroredPlane);
            if (!(primaryFace.Owner is Shell sourceShell)) return null;
            Dictionary<Edge, Edge> mirroredEdges = new Dictionary<Edge, Edge>();
            Dictionary<Vertex, Vertex> mirroredVertices = new Dictionary<Vertex, Vertex>();
            Dictionary<Face, Face> mirroredFaces = new Dictionary<Face, Face>();
            // Reflection is applied to a full clone so the original shell stays unchanged, and the
            // maps locate each chosen face in the reflected copy.
            Shell mirroredShell = sourceShell.Clone(mirroredEdges, mirroredVertices, mirroredFaces);
            if (mirroredShell == null) return null;
            mirroredShell.Modify(reflection);
            // Reverses the orientation flip caused by the reflection.
            mirroredShell.ReverseOrientation();
            List<Face> result = new List<Face>();
            foreach (Face sourceFace in oppositeFaces)
            {
                if (!mirroredFaces.TryGetValue(sourceFace, out Face mirrored) || mirrored == null) return null;
                // Each face is copied again so the returned faces are separate from the temporary
                // mirrored shell.
                Face copy = mirrored.Clone() as Face;
                if (copy == null) return null;
                result.Add(copy);
            }
            return result;
        }
        /// <summary>
        /// Chamfers a closed tangent chain of edges around a planar face. Distances: primaryDist
        /// along the face and secondaryDist into depth. It returns a new shell or null.
        /// </summary>
        private static Shell TryChamferGeneralClosedTangentPrismTopChain(Face primaryFace, Edge[] edges, double primaryDist, double secondaryDist)
        {
            if (primaryFace == null || edges == null || edges.Length <= 2) return null;
            if (primaryDist <= 0 || secondaryDist <= 0) return null;

            // Tracing is switched on only when the environment variable equals "1". Trace write
            // failures are swallowed so tracing can never abort the operation.
            bool traceGeneralPath = Environment.GetEnvironmentVariable("IXVITO_TRACE_GENERAL_CHAMFER") == "1";

            void TraceGeneralPath(string message)
            {
                if (!traceGeneralPath) return;
                try
                {
                    Console.Error.WriteLine("[General chamfer prism] " + message);
                    Console.Error.Flush();
                }
                catch
                {
                }
            }

            TraceGeneralPath("start edges=" + edges.Length +
                             " primary=" + primaryDist.ToString("G17") +
                             " secondary=" + secondaryDist.ToString("G17"));

            if (!(primaryFace.Owner is Shell shell))
            {
                TraceGeneralPath("rejected: primary face has no shell");
                return null;
            }

            if (!TryGetPlane(primaryFace, out Plane primaryPlane))
            {
                TraceGeneralPath("rejected: primary face is not planar");
                return null;
            }

            // Orders the selected edges into one closed loop of tangent segments on the primary
            // face; any gap or unsupported edge rejects the chain.
            if (!TryOrderClosedGeneralTangentChainForIxviTo(primaryFace, edges, out List<IxviToGeneralTangentSegment> sourceSegments))
            {
                TraceGeneralPath("rejected: selected chain is not a supported closed tangent loop");
                return null;
            }

            // The signed loop area fixes the loop's winding on the plane; a zero area means a
            // degenerate loop with no orientation.
            double signedArea = SignedAreaOnPlaneForIxviToGeneral(primaryPlane, sourceSegments);
            if (Math.Abs(signedArea) <= Precision.eps)
            {
                TraceGeneralPath("rejected: selected loop area is zero");
                return null;
            }

            // A positive area reverses the sections so that every offset path built below runs in
            // a consistent direction.
            bool reverseSections = signedArea > 0;

            if (!TryGetPrimaryFaceInward(primaryFace, shell, out GeoVector inward))
            {
                TraceGeneralPath("rejected: inward direction unavailable");
                return null;
            }

            // The depth of the shell is measured from the vertex centroid of the primary face
            // along the inward direction.
            GeoPoint interiorPoint = CenterOfFaceVertices(primaryFace);
            if (!TryGetShellDepthAlongDirection(shell, interiorPoint, inward, out double shellDepth))
            {
                TraceGeneralPath("rejected: shell depth unavailable");
                return null;
            }

            // The chamfer depth must stay strictly above the shell's floor. For example, depth 10
            // with secondary 10 is rejected, while secondary 4 leaves a lower band 6 deep.
            if (shellDepth <= secondaryDist + Precision.eps)
            {
                TraceGeneralPath("rejected: shell depth=" + shellDepth.ToString("G17") +
                                 " is not greater than secondary distance");
                return null;
            }
            TraceGeneralPath("shell depth=" + shellDepth.ToString("G17"));

            // Three copies of the loop: one at the floor depth, one at the chamfer depth, and one
            // on the primary plane shifted by the primary distance instead of a depth.
            Path bottomPath = MakeGeneralTangentPathForIxviTo(primaryPlane, sourceSegments,
                                                             shellDepth * inward, 0.0, reverseSections);
            Path midPath = MakeGeneralTangentPathForIxviTo(primaryPlane, sourceSegments,
                                                          secondaryDist * inward, 0.0, reverseSections);
            Path topPath = MakeGeneralTangentPathForIxviTo(primaryPlane, sourceSegments,
                                                          GeoVector.NullVector, primaryDist, reverseSections);

            // Checks whether the selected walls end exactly at the chamfer depth, meaning the
            // chamfer consumes them completely.
            bool fullyConsumedSideFaces = SelectedChamferSideFacesEndAtDistanceForIxviTo(primaryFace, sourceSegments.Select(segment => segment.Edge), primaryPlane, inward, secondaryDist);
            bool hasOppositeEqualChamfer = false;
            double oppositeSideDepth = 0.0;
            Path retainedSideBoundaryPath = null;
            if (fullyConsumedSideFaces && midPath != null && midPath.IsClosed)
            {
                // With fully consumed walls the top outline is taken from the opposite cap,
                // translated, in place of the offset loop.
                Path replacementTopPath = TranslatedOppositeCapOutlineForConsumedChamferIxviTo(shell, primaryFace, inward, shellDepth, midPath);
                if (replacementTopPath != null)
                {
                    topPath = replacementTopPath;
                    TraceGeneralPath("using translated opposite cap outline for fully consumed side faces");
                }
                else TraceGeneralPath("opposite cap outline unavailable for fully consumed side faces");
            }
            else if (midPath != null && midPath.IsClosed && TryGetOppositeEqualChamferWallEndDepthForIxviTo(primaryFace, sourceSegments.Select(segment => segment.Edge), primaryPlane, inward, secondaryDist, shellDepth, out oppositeSideDepth))
            {
                // Here the walls continue past the chamfer depth to oppositeSideDepth, where an
                // equal opposite chamfer begins. Both the mirrored top outline and a closed far
                // boundary of the retained walls must exist, otherwise this mode is not used.
                Path mirroredTopPath = TranslatedOppositeCapOutlineForConsumedChamferIxviTo(shell, primaryFace, inward, shellDepth, midPath);
                retainedSideBoundaryPath = MakeSelectedSideFarBoundaryPathForIxviTo(primaryFace, sourceSegments, primaryPlane, inward, oppositeSideDepth);
                if (mirroredTopPath != null && retainedSideBoundaryPath != null && retainedSideBoundaryPath.IsClosed)
                {
                    topPath = mirroredTopPath;
                    hasOppositeEqualChamfer = true;
                    TraceGeneralPath("using opposite equal chamfer with retained wall depth=" + oppositeSideDepth.ToString("G17") + " remaining=" + (oppositeSideDepth - secondaryDist).ToString("G17"));
                }
                else TraceGeneralPath("opposite equal chamfer detected but reconstruction paths are unavailable");
            }

            // Used only while tracing an unclosed path: logs each curve's type, length and
            // endpoints, plus the gap between the path's ends.
            void TracePathClosure(string name, Path path)
            {
                if (!traceGeneralPath || path == null) return;
                try
                {
                    ICurve[] curves = path.Curves;
                    TraceGeneralPath(name + " curves=" + curves.Length +
                                     " closureGap=" + (path.StartPoint | path.EndPoint).ToString("G17") +
                                     " start=" + path.StartPoint.ToString() +
                                     " end=" + path.EndPoint.ToString());
                    for (int i = 0; i < curves.Length; i++)
                    {
                        ICurve curve = curves[i];
                        TraceGeneralPath(name + "[" + i + "] " +
                                         (curve?.GetType().Name ?? "<null>") +
                                         " length=" + (curve != null ? curve.Length.ToString("G17") : "<null>") +
                                         " start=" + (curve != null ? curve.StartPoint.ToString() : "<null>") +
                                         " end=" + (curve != null ? curve.EndPoint.ToString() : "<null>"));
                    }
                }
                catch
                {
                }
            }

            // Null checks come before the closure checks because the mode tests above only guarded
            // the mid path.
            if (bottomPath == null || midPath == null || topPath == null)
            {
                TraceGeneralPath("rejected: path creation failed");
                return null;
            }
            if (!bottomPath.IsClosed || !midPath.IsClosed || !topPath.IsClosed)
            {
                TracePathClosure("bottom", bottomPath);
                TracePathClosure("mid", midPath);
                TracePathClosure("top", topPath);
                TraceGeneralPath("rejected: generated path not closed bottom=" + bottomPath.IsClosed +
                                 " mid=" + midPath.IsClosed +
                                 " top=" + topPath.IsClosed);
                return null;
            }

            try
            {
                // The ruled solids are built only in the default mode; the two mirroring modes
                // take their faces from reflected shell copies instead.
                Solid lower = fullyConsumedSideFaces || hasOppositeEqualChamfer ? null : Make3D.MakeRuledSolid(bottomPath, midPath, null);
                Solid band = fullyConsumedSideFaces || hasOppositeEqualChamfer ? null : Make3D.MakeRuledSolid(midPath, topPath, null);
                // Fully consumed walls: opposite faces across the wall bottoms at the chamfer
                // depth, reflected about that same depth.
                List<Face> mirroredOppositeFaces = fullyConsumedSideFaces ? MirroredOppositeChamferFacesForConsumedSideFacesIxviTo(primaryFace, sourceSegments.Select(segment => segment.Edge), primaryPlane, inward, secondaryDist, secondaryDist) : null;
                // Partly consumed walls: opposite faces across the wall ends at oppositeSideDepth,
                // reflected about half the shell depth.
                List<Face> mirroredPartialChamferFaces = hasOppositeEqualChamfer ? MirroredOppositeChamferFacesForConsumedSideFacesIxviTo(primaryFace, sourceSegments.Select(segment => segment.Edge), primaryPlane, inward, oppositeSideDepth, shellDepth * 0.5) : null;
                TraceGeneralPath("fully consumed selected side faces=" + fullyConsumedSideFaces);
                TraceGeneralPath("partially consumed opposite equal chamfer=" + hasOppositeEqualChamfer);
                // Each mode fails only on the pieces it actually needs.
                if ((!fullyConsumedSideFaces && !hasOppositeEqualChamfer && (lower == null || band == null)) ||
                    (hasOppositeEqualChamfer && mirroredPartialChamferFaces == null) ||
                    (fullyConsumedSideFaces && mirroredOppositeFaces == null))
                {
                    TraceGeneralPath("rejected: ruled solid failed lower=" + (lower == null ? "null" : "OK") +
                                     " band=" + (band == null ? "null" : "OK") +
                                     " mirrored=" + (mirroredOppositeFaces == null ? "null" : mirroredOppositeFaces.Count.ToString()) +
                                     " partialMirrored=" + (mirroredPartialChamferFaces == null ? "null" : mirroredPartialChamferFaces.Count.ToString()));
                    return null;
                }

                Plane midPlane = new Plane(primaryPlane.Location + secondaryDist * inward,
                                           primaryPlane.DirectionX, primaryPlane.DirectionY);
                Plane bottomPlane = new Plane(primaryPlane.Location + shellDepth * inward,
                                              primaryPlane.DirectionX, primaryPlane.DirectionY);

                List<Face> faces = new List<Face>();
                // The selected edges are removed together with the faces bound to them, leaving
                // the untouched faces of the original shell.
                HashSet<Edge> removedEdges = new HashSet<Edge>(sourceSegments.Select(segment => segment.Edge));
                AddOriginalFacesExceptClosedChamferForIxviTo(faces, shell, primaryFace, removedEdges);
                if (!fullyConsumedSideFaces)
                {
                    if (hasOppositeEqualChamfer)
                    {
                        // The walls are kept only between the chamfer depth and oppositeSideDepth;
                        // if that trim fails, the whole operation is rejected.
                        if (!AddTrimmedSelectedSideFacesForIxviTo(faces, primaryFace, sourceSegments, primaryPlane, inward, secondaryDist, oppositeSideDepth))
                        {
                            TraceGeneralPath("rejected: retained wall face construction failed");
                            return null;
                        }
                        faces.AddRange(mirroredPartialChamferFaces);
                    }
                    else
                    {
                        // The ruled solids' own planar end caps at the floor, chamfer and top
                        // planes are dropped, so only their side faces join the result.
                        AddFacesExceptPlanes(faces, lower, bottomPlane, midPlane);
                        AddFacesExceptPlanes(faces, band, midPlane, primaryPlane);
                    }
                }
                else faces.AddRange(mirroredOppositeFaces);

                // The new top keeps the primary face's holes inside the chosen outline.
                Face replacementTopFace = MakePlanarFaceFromPathPreservingHolesForIxviTo(topPath, primaryFace);
                if (replacementTopFace == null)
                {
                    TraceGeneralPath("rejected: replacement cap with holes failed");
                    return null;
                }
                faces.Add(replacementTopFace);

                // A sanity floor: at least one face per selected edge plus two more, or the
                // construction lost faces.
                if (faces.Count < edges.Length + 2)
                {
                    TraceGeneralPath("rejected: too few replacement faces=" + faces.Count);
                    return null;
                }

                // Sewing closes the collected faces into a shell; a null here means their
                // boundaries did not match.
                Shell chamferedShell = SewChamferFacesForIxviTo(faces, "IxviTo GeneralPath", true);
                if (chamferedShell == null)
                {
                    TraceGeneralPath("rejected: shell sewing failed");
                    return null;
                }
                TraceGeneralPath("completed faces=" + chamferedShell.Faces.Length +
                                 " edges=" + chamferedShell.Edges.Length);
                return chamferedShell;
            }
            catch (Exception exception)
            {
                // Any exception during construction is traced with its stack and turned into a
                // null result.
                TraceGeneralPath("exception: " + exception.GetType().FullName + ": " + exception.Message +
                                 " stack=" + exception.StackTrace);
                return null;
            }
        }
/// <summary>
/// Tries three tests in turn: the same edge object, a rebuilt segment that matches geometrically,
/// and finally the vertex endpoints in either order. An exception in one test falls through to the
/// next.
/// </summary>
private static bool EdgeMatchesSegmentForOpenChamferIxviTo(Face primaryFace, Edge selectedEdge, IxviToGeneralTangentSegment sourceSegment)
        {
            if (primaryFace == null || selectedEdge == null || sourceSegment == null) return false;

            try
            {
                if (ReferenceEquals(selectedEdge, sourceSegment.Edge)) return true;
                // Rebuilding the segment lets an edge from a different topology object match when
                // its geometry coincides.
                if (TryCreateGeneralSegmentForIxviTo(primaryFace, selectedEdge, out IxviToGeneralTangentSegment selectedSegment) &&
                    SegmentsMatchForIxviToGeneral(selectedSegment, sourceSegment))
                    return true;
            }
            catch
            {
            }

            try
            {
                // The last fallback compares only the endpoints, so for an arc it cannot tell the
                // two arcs between the same points apart.
                Vertex v1 = selectedEdge.Vertex1;
                Vertex v2 = selectedEdge.Vertex2;
                if (v1 != null && v2 != null)
                {
                    bool same = SamePointForIxviToGeneral(v1.Position, sourceSegment.StartPoint) &&
                                SamePointForIxviToGeneral(v2.Position, sourceSegment.EndPoint);
                    bool reversed = SamePointForIxviToGeneral(v1.Position, sourceSegment.EndPoint) &&
                                    SamePointForIxviToGeneral(v2.Position, sourceSegment.StartPoint);
                    if (same || reversed) return true;
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Segments match when their endpoints agree in the same or reversed order, and for arcs
        /// when their midpoints also agree.
        /// </summary>
        private static bool SegmentsMatchForIxviToGeneral(IxviToGeneralTangentSegment selectedSegment, IxviToGeneralTangentSegment sourceSegment)
        {
            if (selectedSegment == null || sourceSegment == null) return false;

            bool endpointsSame = SamePointForIxviToGeneral(selectedSegment.StartPoint, sourceSegment.StartPoint) &&
                                 SamePointForIxviToGeneral(selectedSegment.EndPoint, sourceSegment.EndPoint);
            bool endpointsReversed = SamePointForIxviToGeneral(selectedSegment.StartPoint, sourceSegment.EndPoint) &&
                                     SamePointForIxviToGeneral(selectedSegment.EndPoint, sourceSegment.StartPoint);
            if (!endpointsSame && !endpointsReversed) return false;

            // Endpoints alone cannot tell the two semicircles between the same pair of points
            // apart; the midpoint decides which one is meant.
            if (selectedSegment.IsArc || sourceSegment.IsArc)
            {
                return SamePointForIxviToGeneral(selectedSegment.MidPoint, sourceSegment.MidPoint);
            }

            return true;
        }

        private static bool EdgeAlreadyInSourceForIxviTo(Face primaryFace, Edge edge, List<IxviToGeneralTangentSegment> source)
        {
            // Null input, or an edge that yields no segment, reads as already present, so such an
            // edge is never treated as a new source segment.
            if (primaryFace == null || edge == null || source == null) return true;
            if (!TryCreateGeneralSegmentForIxviTo(primaryFace, edge, out IxviToGeneralTangentSegment segment)) return true;
            return SegmentAlreadyInSourceForIxviTo(edge, segment, source);
        }
}
