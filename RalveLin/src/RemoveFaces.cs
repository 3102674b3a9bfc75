/*
 * Removes a chosen set of faces from a copy of a shell and closes the gap using the first of three
 * strategies that recognizes the selection. The first strategy handles bands of planar or conical
 * chamfer faces that meet a planar cap. It moves each band's far edges onto the cap plane,
 * rebuilds the neighbouring faces and sews a new shell. The second handles conical chamfers
 * between one plane and cylindrical hole walls: it shrinks the plane's circular hole to the
 * cylinder radius and extends the cylinders up to the plane. Otherwise, caps enclosed by removed
 * faces join the removal set, the holes they fill are deleted from kept faces, and the removed
 * faces are detached from the cloned shell in place. Each result must be closed, connected and
 * pass validation, or Result returns null.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using MathNet.Numerics.LinearAlgebra;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using RalveLin.Curve2D;

namespace RalveLin
{
    /// <summary>
    /// Works on a clone of the caller's shell made in the constructor, so facesToRemove holds faces
    /// of that clone rather than the faces the caller passed in.
    /// </summary>
    public class RemoveFaces
    {
        /// <summary>
        /// Null when the constructor received a null shell. The hole-removal path in Result edits
        /// this clone in place, so later calls to Result see the edited state.
        /// </summary>
        private readonly Shell shell;
        /// <summary>
        /// Faces of the cloned shell. ExpandFeatureCaps adds to this set, and
        /// FindRemovableFeatureHoles may shrink it when incomplete features are skipped.
        /// </summary>
        private readonly HashSet<Face> facesToRemove;

        /// <summary>
        /// Writes a tagged message to standard error only when a specific environment variable
        /// equals "1"; otherwise does nothing.
        /// </summary>
        private static void TraceChamferRemoval(string message)
        {
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_REMOVE_CHAMFER") == "1")
                Console.Error.WriteLine("[Remove chamfer] " + message);
        }

        /// <summary>
        /// Splits the faces to remove into edge-connected bands and maps each band against a kept
        /// planar cap. Once any band maps, recognized stays true. A null return with recognized
        /// true makes Result return null instead of trying the other strategies.
        /// </summary>
        private Shell? TryRestoreOuterChamfers(out bool recognized)
        {
            recognized = false;
            // Any removed face that is neither planar nor conical leaves recognized false, so
            // Result falls through to the circular-hole strategy.
            if (facesToRemove.Any(f => !(f.Surface is PlaneSurface) && !(f.Surface is ConicalSurface))) return null;
            // A fixed tolerance is used here for mapping, rebuilding and sewing, unlike the
            // circular-hole path, which scales its tolerance with the model extent.
            double precision = Precision.eps;
            // remaining holds the faces not yet assigned to a band. vertices and curves collect
            // the moved vertex positions and replacement edge curves over all bands.
            HashSet<Face> remaining = new HashSet<Face>(facesToRemove);
            Dictionary<Vertex, GeoPoint> vertices = new Dictionary<Vertex, GeoPoint>();
            Dictionary<Edge, ICurve> curves = new Dictionary<Edge, ICurve>();
            // Each outer pass takes one band by breadth-first search over shared edges. Only faces
            // still in remaining are followed, so the search never leaves the removal set.
            while (remaining.Count > 0)
            {
                HashSet<Face> group = new HashSet<Face>();
                Queue<Face> queue = new Queue<Face>();
                Face start = remaining.First();
                remaining.Remove(start);
                queue.Enqueue(start);
                while (queue.Count > 0)
                {
                    Face f = queue.Dequeue();
                    group.Add(f);
                    foreach (Edge e in f.AllEdges)
                    {
                        Face? other = e.OtherFace(f);
                        // Remove returns true only the first time, so each face is queued once.
                        if (other != null && remaining.Remove(other)) queue.Enqueue(other);
                    }
                }
                bool mapped = false;
                // Every kept planar face is tried as the cap, and the first one that maps the
                // whole band is used.
                foreach (Face cap in shell.Faces.Where(f => !facesToRemove.Contains(f) && f.Surface is PlaneSurface))
                {
                    if (TryMapChamferBand(group, cap, precision, out var groupVertices, out var groupCurves))
                    {
                        recognized = true;
                        foreach (var v in groupVertices)
                        {
                            // A vertex reached from two bands must be sent to the same point,
                            // within precision, by both; otherwise the whole attempt fails.
                            if (vertices.TryGetValue(v.Key, out GeoPoint p) && (p | v.Value) > precision) return null;
                            vertices[v.Key] = v.Value;
                        }
                        foreach (var c in groupCurves) curves.Add(c.Key, c.Value);
                        mapped = true;
                        break;
                    }
                }
                if (!mapped)
                {
                    TraceChamferRemoval("unsupported or incomplete band");
                    return null;
                }
            }
            if (!recognized) return null;
            try
            {
                List<Face> faces = new List<Face>();
                // Faces untouched by moved vertices are cloned as they are. A rebuilt face can
                // come back null when it collapses, and it is then left out.
                foreach (Face f in shell.Faces)
                {
                    if (facesToRemove.Contains(f)) continue;
                    if (!TryRebuildChamferSupport(f, vertices, curves, precision, out Face? replacement))
                    {
                        TraceChamferRemoval("support reconstruction failed: " + f.Surface.GetType().Name);
                        return null;
                    }
                    if (replacement != null) faces.Add(replacement);
                }
                // The false argument asks for sewing without the gap option. Success requires
                // exactly one shell with no open edges.
                Shell[] sewn = Make3D.SewFaces(faces.ToArray(), precision, false);
                if (sewn == null || sewn.Length != 1 || sewn[0].OpenEdges.Length != 0)
                {
                    TraceChamferRemoval("sewing failed: " + string.Join(",", sewn?.Select(s => s.Faces.Length + "/" + s.OpenEdges.Length) ?? Array.Empty<string>()));
                    return null;
                }
                Shell result = sewn[0];
                result.AssertOutwardOrientation();
                result.RecalcVertices();
                result.RecalcEdges();
                // The new shell must be a single connected face set and pass strict validation
                // before it takes over the original shell's attributes.
                if (!FacesAreConnected(result) || !BRepDiagnostics.ValidateShellStrict(result, precision, out _)) return null;
                result.CopyAttributes(shell);
                return result;
            }
            catch (Exception ex)
            {
                // An exception anywhere in rebuilding or sewing is traced and treated as failure,
                // while recognized stays true.
                TraceChamferRemoval(ex.ToString());
                return null;
            }
        }

        /// <summary>
        /// Checks that every bevel in the group is a four-sided face with one edge on the cap's
        /// outline and an opposite side edge whose neighbour is kept. The side edge is translated
        /// along the cap normal onto the cap plane, and both bevel edges take that translated
        /// curve. The connecting edges' vertices all move to the translated ends, so each
        /// connecting edge shrinks to a point.
        /// </summary>
        private bool TryMapChamferBand(
            HashSet<Face> group, Face cap, double tolerance,
            out Dictionary<Vertex, GeoPoint> vertices,
            out Dictionary<Edge, ICurve> replacements)
        {
            vertices = new Dictionary<Vertex, GeoPoint>();
            replacements = new Dictionary<Edge, ICurve>();
            // capAxis is the unit normal of the cap, and capOrigin is a point on the cap plane;
            // together they measure signed distances to that plane.
            GeoVector capAxis = ((PlaneSurface)cap.Surface).Normal.Normalized;
            GeoPoint capOrigin = cap.Surface.PointAt(GeoPoint2D.Origin);
            foreach (Face bevel in group)
            {
                Edge[] outline = bevel.AllEdges;
                // The bevel must have exactly four edges, four vertices and no holes.
                if (outline.Length != 4 || bevel.HoleCount != 0 || bevel.Vertices.Length != 4) return false;
                // The cap edge must belong to the cap's outer outline, so bevels around a hole in
                // the cap are not matched.
                Edge[] capEdges = outline.Where(e => e.OtherFace(bevel) == cap && cap.OutlineEdges.Contains(e)).ToArray();
                if (capEdges.Length != 1) return false;
                Edge capEdge = capEdges[0];
                // The side edge is the only edge that shares no vertex with the cap edge, that is,
                // the edge opposite it on the quadrilateral.
                Edge? sideEdge = outline.SingleOrDefault(e => e != capEdge && e.Vertex1 != capEdge.Vertex1 && e.Vertex1 != capEdge.Vertex2 && e.Vertex2 != capEdge.Vertex1 && e.Vertex2 != capEdge.Vertex2);
                Face? side = sideEdge?.OtherFace(bevel);
                if (side == null || facesToRemove.Contains(side)) return false;
                // A planar bevel needs straight edges and a side plane perpendicular to the cap,
                // so the side can be extended to meet it. A conical bevel needs circular edges and
                // a side cylinder whose axis is parallel to the cap normal.
                if (bevel.Surface is PlaneSurface)
                {
                    if (!(capEdge.Curve3D is Line) || !(sideEdge.Curve3D is Line) || !(side.Surface is PlaneSurface sidePlane) || Math.Abs(sidePlane.Normal.Normalized * capAxis) > Precision.epsa) return false;
                }
                else
                {
                    if (!(capEdge.Curve3D is Ellipse capCircle && capCircle.IsCircle) ||
                        !(sideEdge.Curve3D is Ellipse sideCircle && sideCircle.IsCircle) ||
                        !(side.Surface is CylindricalSurface sideCylinder) ||
                        !Precision.SameDirection(sideCylinder.Axis, capAxis, false)) return false;
                }
                // chord is the signed distance from the side edge's start to the cap plane along
                // capAxis. For a cap at z = 10 with normal +z and a side edge at z = 8, chord = 2,
                // so the edge moves up by 2. A zero chord fails, and the end point must give the
                // same distance, which keeps the edge parallel to the cap.
                double chord = (capOrigin - sideEdge.Curve3D.StartPoint) * capAxis;
                if (Math.Abs(chord) <= tolerance || Math.Abs((capOrigin - sideEdge.Curve3D.EndPoint) * capAxis - chord) > tolerance) return false;
                // The side edge moved onto the cap plane must lie on both the
                // adjacent side support and the cap at every sample.
                ICurve oriented = sideEdge.Curve3D.Clone();
                ((IGeoObject)oriented).Modify(ModOp.Translate(chord * capAxis));
                // Five samples along the moved edge must lie on both the side face's surface and
                // the cap's surface.
                foreach (double p in new[] { 0.0, 0.25, 0.5, 0.75, 1.0 })
                    if (!PointOnChamferSupport(side, oriented.PointAt(p), tolerance) || !PointOnChamferSupport(cap, oriented.PointAt(p), tolerance)) return false;
                // The two remaining edges link the side edge to the cap edge. sideVertex is the
                // end touching the side edge, and capVertex is the other end.
                foreach (Edge side3D in bevel.AllEdges.Where(e => e != capEdge && e != sideEdge))
                {
                    Vertex sideVertex = side3D.Vertex1 == sideEdge.Vertex1 || side3D.Vertex1 == sideEdge.Vertex2 ? side3D.Vertex1 : side3D.Vertex2;
                    Vertex capVertex = side3D.Vertex1 == sideVertex ? side3D.Vertex2 : side3D.Vertex1;
                    // Both ends must really belong to the side and cap edges, or the quadrilateral
                    // is not laid out as expected.
                    if ((sideVertex != sideEdge.Vertex1 && sideVertex != sideEdge.Vertex2) || (capVertex != capEdge.Vertex1 && capVertex != capEdge.Vertex2)) return false;
                    // Both ends of this connecting edge collapse to the side vertex shifted onto
                    // the cap plane.
                    GeoPoint newPoint = sideVertex.Position + chord * capAxis;
                    Face? adjacent = side3D.OtherFace(bevel);
                    // A neighbour outside the band must contain the new point so it can be trimmed
                    // to it. Neighbouring bevels in the band are checked in their own pass.
                    if (adjacent == null || (!group.Contains(adjacent) && !PointOnChamferSupport(adjacent, newPoint, tolerance))) return false;
                    foreach (Vertex source in new[] { sideVertex, capVertex })
                    {
                        // A vertex shared by two bevels must receive the same new point from both.
                        if (vertices.TryGetValue(source, out GeoPoint existing) && (existing | newPoint) > tolerance) return false;
                        vertices[source] = newPoint;
                    }
                }
                // The cap and side edges each get a copy of the moved curve. It is reversed when
                // its end lies nearer to the edge's new Vertex1, and then both ends must match the
                // new vertex positions.
                foreach (Edge source in new[] { capEdge, sideEdge })
                {
                    ICurve c = oriented.Clone();
                    if ((c.EndPoint | vertices[source.Vertex1]) < (c.StartPoint | vertices[source.Vertex1])) c.Reverse();
                    if ((c.StartPoint | vertices[source.Vertex1]) > tolerance || (c.EndPoint | vertices[source.Vertex2]) > tolerance) return false;
                    replacements[source] = c;
                }
            }
            // Each bevel adds two entries. The count falls short when two bevels assigned the same
            // edge.
            return replacements.Count == group.Count * 2;
        }

        /// <summary>
        /// Projects the point onto the face's surface through its parameters and compares the
        /// distance. This tests closeness to the unbounded surface, not to the face's trimmed area.
        /// </summary>
        private static bool PointOnChamferSupport(Face face, GeoPoint point, double tolerance) =>
            (point | face.Surface.PointAt(face.Surface.PositionOf(point))) <= tolerance;

        /// <summary>
        /// Rebuilds one kept face against the moved vertices and replacement curves. The outline is
        /// processed first (hole = -1), then each hole. Returns false when a loop cannot be
        /// rebuilt. Returns true with a null result when the face collapses to two coincident
        /// curves.
        /// </summary>
        private static bool TryRebuildChamferSupport(
            Face face, Dictionary<Vertex, GeoPoint> vertices,
            Dictionary<Edge, ICurve> replacements, double tolerance,
            out Face? result)
        {
            result = null;
            // A face with no moved vertex is simply cloned.
            if (!face.AllEdges.Any(e => vertices.ContainsKey(e.Vertex1) || vertices.ContainsKey(e.Vertex2)))
            {
                result = (Face)face.Clone();
                return true;
            }
            List<Border> borders = new List<Border>();
            for (int hole = -1; hole < face.HoleCount; ++hole)
            {
                Edge[] edges = hole < 0 ? face.OutlineEdges : face.HoleEdges(hole);
                List<ICurve> curves = new List<ICurve>();
                List<ICurve2D> outline = new List<ICurve2D>();
                foreach (Edge edge in edges)
                {
                    // Vertices without a new position keep their current position.
                    GeoPoint v1 = vertices.TryGetValue(edge.Vertex1, out GeoPoint p1) ? p1 : edge.Vertex1.Position;
                    GeoPoint v2 = vertices.TryGetValue(edge.Vertex2, out GeoPoint p2) ? p2 : edge.Vertex2.Position;
                    bool changed = (v1 | edge.Vertex1.Position) > tolerance || (v2 | edge.Vertex2.Position) > tolerance;
                    // A moved edge whose ends now coincide has shrunk to a point and is left out
                    // of the loop.
                    if (changed && (v1 | v2) <= tolerance) continue;
                    ICurve curve;
                    if (replacements.TryGetValue(edge, out ICurve? replacement))
                        curve = replacement.Clone();
                    else if (!changed)
                        curve = edge.Curve3D.Clone();
                    else if (edge.Curve3D is Line)
                    {
                        Line line = Line.Construct();
                        line.SetTwoPoints(v1, v2);
                        curve = line;
                    }
                    else return false;
                    // Curves are stored in the face's own direction around the loop, so an edge
                    // running the other way is reversed.
                    if (!edge.Forward(face)) curve.Reverse();
                    // The curve's midpoint must lie on the face's surface, or the face cannot keep
                    // this edge.
                    if (!PointOnChamferSupport(face, curve.PointAt(0.5), tolerance)) return false;
                    // New or moved curves are projected into the surface's parameter space, while
                    // untouched edges reuse their existing 2D curve.
                    ICurve2D? projected = changed || replacements.ContainsKey(edge) ? face.Surface.GetProjectedCurve(curve, 0.0) : edge.Curve2D(face).Clone();
                    if (projected == null) return false;
                    // Aligns the projected curve on periodic surfaces with the previous curve's
                    // end, or with the original first 2D start for the first curve.
                    SurfaceHelper.AdjustPeriodicStartPoint(face.Surface, outline.Count == 0 ? edge.Curve2D(face).StartPoint : outline.Last().EndPoint, projected);
                    curves.Add(curve);
                    outline.Add(projected);
                }
                // An outline that is left with two coinciding curves and no holes encloses no
                // area, so the face is dropped by returning a null result.
                if (hole < 0 && face.HoleCount == 0 && curves.Count == 2 && Curves.SameGeometry(curves[0], curves[1], tolerance, out _)) return true;
                if (curves.Count == 0) return false;
                // The loop must close in 3D: each curve's end meets the next curve's start within
                // tolerance, wrapping around at the end.
                for (int j = 0; j < curves.Count; ++j)
                    if ((curves[j].EndPoint | curves[(j + 1) % curves.Count].StartPoint) > tolerance) return false;
                Border? border = Border.FromOrientedList(outline.ToArray());
                if (border == null) return false;
                borders.Add(border);
            }
            // The first border is the outline because hole -1 is processed first; the remaining
            // borders become holes on a copy of the surface.
            result = Face.MakeFace(face.Surface.Clone(), new SimpleShape(borders[0], borders.Skip(1).ToArray()));
            if (result == null) return false;
            result.CopyAttributes(face);
            return true;
        }

        /// <summary>
        /// Clones the shell while recording which clone face belongs to each original face, so the
        /// caller's faces can be turned into faces of the clone. Null faces and faces not found in
        /// that mapping are ignored.
        /// </summary>
        public RemoveFaces(Shell shell, System.Collections.Generic.IEnumerable<Face> faces)
        {
            var edgeMap = new Dictionary<Edge, Edge>();
            var vertexMap = new Dictionary<Vertex, Vertex>();
            var faceMap = new Dictionary<Face, Face>();
            this.shell = shell?.Clone(edgeMap, vertexMap, faceMap);
            facesToRemove = new HashSet<Face>();
            if (faces == null || this.shell == null) return;
            foreach (Face face in faces)
            {
                if (face != null && faceMap.TryGetValue(face, out Face cloned) && cloned != null)
                    facesToRemove.Add(cloned);
            }
        }

        public Shell Result()
        {
            // Uses strict mode: any incomplete feature makes the hole-removal path fail.
            return Result(false);
        }

        /// <summary>
        /// Tries the outer-chamfer strategy, then the circular-chamfer strategy, then hole removal.
        /// A strategy that recognized its pattern decides the outcome, even when that outcome is
        /// null.
        /// </summary>
        public Shell Result(bool skipIncompleteFeatures)
        {
            // Nothing to do when there is no shell or no face to remove.
            if (shell == null || facesToRemove.Count == 0) return null;
            Shell chamfered = TryRestoreOuterChamfers(out bool chamferRecognized);
            if (chamferRecognized) return chamfered;
            Shell circularHole = TryRestoreChamferedCircularHole(out bool circularHoleRecognized);
            if (circularHoleRecognized) return circularHole;
            // From here on the cloned shell and facesToRemove are changed in place.
            ExpandFeatureCaps();
            var holesToRemove = FindRemovableFeatureHoles(skipIncompleteFeatures);
            if (holesToRemove.Count == 0)
                return null;
            foreach (KeyValuePair<Face, List<int>> entry in holesToRemove)
            {
                // Holes are removed from the highest index down, so removing one never shifts the
                // index of a hole still waiting to be removed.
                entry.Value.Sort();
                for (int i = entry.Value.Count - 1; i >= 0; --i)
                {
                    try
                    {
                        Vertex[] baseline3D = entry.Key.Vertices;
                        entry.Key.RemoveHole(entry.Value[i]);
                    }
                    catch
                    {
                        return null;
                    }
                }
            }
            // Detaching each edge from the removed faces leaves those edges bordering only kept
            // faces. An edge that is already detached throws, and that exception is ignored.
            foreach (Face remove in facesToRemove)
            {
                foreach (Edge edge in remove.AllEdges)
                {
                    try { edge.DisconnectFromFace(remove); }
                    catch { /* Edge is no longer attached to this face. */ }
                }
            }

            Face[] kept = shell.Faces.Where(face => face != null && !facesToRemove.Contains(face)).ToArray();
            // When no face was actually dropped, nothing was removed, so the result is null.
            if (kept.Length == shell.Faces.Length) return null;
            shell.SetFaces(kept);
            // Exceptions here are ignored; the open-edge, consistency, connectivity and loop
            // checks below decide whether the shell is returned.
            try
            {
                shell.AssertOutwardOrientation();
                shell.RecalcVertices();
                shell.RecalcEdges();
            }
            catch { /* Final diagnostics reject an invalid topology. */ }
            foreach (Face remaining in shell.Faces)
            {
                try
                {
                    remaining.ForceAreaRecalc();
                    remaining.FreeCachedMemory();
                }
                catch { /* Cached area data is optional; shell diagnostics follow. */ }
            }
            // Open edges are allowed only when they are pole edges.
            if (shell.OpenEdges.Any(edge => !IsPoleEdge(edge)) || !shell.CheckConsistency() || !FacesAreConnected(shell))
                return null;
            // The loop validator uses a tolerance that scales with the model size.
            if (!BRepFaceLoopValidator.ValidateShell(shell, GetModelTolerance(shell), out _)) return null;
            return shell;
        }

        /// <summary>
        /// A pole edge has no 3D curve and starts and ends at the same vertex, so it marks a
        /// boundary that has collapsed to a point.
        /// </summary>
        private static bool IsPoleEdge(Edge edge)
        {
            return edge.Curve3D == null && edge.Vertex1 == edge.Vertex2;
        }

        /// <summary>
        /// Finds the holes in kept faces that are bounded only by removed faces. It then checks
        /// that every connected feature in the removal set touches kept faces only along those hole
        /// edges, and that it touches a kept face or open edge at least once. In strict mode any
        /// failing feature returns an empty map. Otherwise failing features are dropped and the
        /// search repeats, because a smaller removal set can change which holes qualify.
        /// </summary>
        private Dictionary<Face, List<int>> FindRemovableFeatureHoles(bool skipIncompleteFeatures)
        {
            while (facesToRemove.Count > 0)
            {
                Dictionary<Face, List<int>> candidates = FindClosedFeatureHoles();
                if (candidates.Count == 0) return candidates;

                // These are the hole edges that a complete feature may share with kept faces.
                HashSet<Edge> anchorEdges = new HashSet<Edge>();
                foreach (KeyValuePair<Face, List<int>> candidate in candidates)
                    foreach (int holeIndex in candidate.Value)
                        anchorEdges.UnionWith(candidate.Key.HoleEdges(holeIndex));

                // Each pass of the loop below collects one edge-connected feature by breadth-first
                // search through the removal set.
                HashSet<Face> unvisited = new HashSet<Face>(facesToRemove);
                HashSet<Face> incompleteFeatures = new HashSet<Face>();
                while (unvisited.Count > 0)
                {
                    Face start = unvisited.First();
                    unvisited.Remove(start);
                    HashSet<Face> feature = new HashSet<Face> { start };
                    Queue<Face> queue = new Queue<Face>();
                    queue.Enqueue(start);
                    bool attachedToApprovedHole = true;
                    bool orientedCompletion = false;
                    while (queue.Count > 0)
                    {
                        Face face = queue.Dequeue();
                        foreach (Edge edge in face.AllEdges)
                        {
                            Face other = edge.OtherFace(face);
                            if (other != null && facesToRemove.Contains(other))
                            {
                                if (unvisited.Remove(other))
                                {
                                    feature.Add(other);
                                    queue.Enqueue(other);
                                }
                            }
                            else if (!IsPoleEdge(edge))
                            {
                                // Any non-pole edge leading outside the feature counts as a
                                // boundary. It disqualifies the feature unless it is one of the
                                // approved hole edges; an open edge always disqualifies.
                                orientedCompletion = true;
                                if (other == null || !anchorEdges.Contains(edge)) attachedToApprovedHole = false;
                            }
                        }
                    }
                    // A feature with no outside boundary at all is also treated as incomplete.
                    if (!attachedToApprovedHole || !orientedCompletion) incompleteFeatures.UnionWith(feature);
                }
                // When every feature is complete, the candidate holes are returned.
                if (incompleteFeatures.Count == 0) return candidates;
                if (!skipIncompleteFeatures) return new Dictionary<Face, List<int>>();
                // Drop the incomplete features and retry with the remaining ones.
                facesToRemove.ExceptWith(incompleteFeatures);
            }
            // Reached only when skipping has emptied the removal set.
            return new Dictionary<Face, List<int>>();
        }
        /// <summary>
        /// Adds to the removal set every kept, hole-free face whose whole outline borders removed
        /// faces. The scan repeats until nothing changes, because a newly added face can complete
        /// the border of another face.
        /// </summary>
        private void ExpandFeatureCaps()
        {
            bool changed;
            do
            {
                changed = false;
                foreach (Face face in shell.Faces)
                {
                    if (face == null || facesToRemove.Contains(face) || face.HoleCount != 0) continue;
                    Edge[] outline = face.OutlineEdges;
                    // A face without outline edges is skipped.
                    if (outline == null || outline.Length == 0) continue;
                    bool attaches = true;
                    foreach (Edge edge in outline)
                    {
                        Face other = edge.OtherFace(face);
                        if (other == null || !facesToRemove.Contains(other))
                        {
                            attaches = false;
                            break;
                        }
                    }
                    if (attaches)
                    {
                        facesToRemove.Add(face);
                        changed = true;
                    }
                }
            } while (changed);
        }

        /// <summary>
        /// Maps each kept face to the indices of its holes whose every edge borders a removed face.
        /// Kept faces with no such hole do not appear.
        /// </summary>
        private Dictionary<Face, List<int>> FindClosedFeatureHoles()
        {
            Dictionary<Face, List<int>> result = new Dictionary<Face, List<int>>();
            foreach (Face face in shell.Faces)
            {
                if (face == null || facesToRemove.Contains(face)) continue;
                for (int hole = 0; hole < face.HoleCount; ++hole)
                {
                    Edge[] edges = face.HoleEdges(hole);
                    if (edges == null || edges.Length == 0 ||
                        !HoleIsBoundedByRemovedFaces(face, edges)) continue;
                    if (!result.TryGetValue(face, out List<int> holes))
                    {
                        holes = new List<int>();
                        result[face] = holes;
                    }
                    holes.Add(hole);
                }
            }
            return result;
        }

        /// <summary>
        /// Returns false when any hole edge is open or borders a kept face.
        /// </summary>
        private bool HoleIsBoundedByRemovedFaces(Face face, Edge[] holeEdges)
        {
            foreach (Edge edge in holeEdges)
            {
                Face other = edge.OtherFace(face);
                if (other == null || !facesToRemove.Contains(other))
                    return false;
            }
            return true;
        }

        // Recognizes conical chamfer faces between one plane and cylindrical
        // hole walls.  The plane is rebuilt with the hole at the cylinder
        // radius, the cylinders are extended up to the plane, and the result
        // is sewn into a new closed shell.
        private Shell? TryRestoreChamferedCircularHole(out bool recognized)
        {
            // The out flag starts false, so an early null return lets Result move on to hole
            // removal.
            recognized = false;
            // Every removed face must be conical; any other surface leaves recognized false.
            if (facesToRemove.Count == 0 || facesToRemove.Any(face => !(face?.Surface is ConicalSurface))) return null;
            List<CircularChamferSection> sections = new List<CircularChamferSection>();
            Face? planeFace = null;
            GeoPoint center = GeoPoint.Origin;
            double topRadius = 0.0;
            double bottomRadius = 0.0;
            double tolerance = GetModelTolerance(shell);

            // Each chamfer must have exactly one kept planar neighbour and one kept cylindrical
            // neighbour. Neighbours inside the removal set are skipped, while an open edge or any
            // other surface type fails.
            foreach (Face chamfer in facesToRemove)
            {
                Edge? planeEdge = null, cylinderEdge = null;
                Face? adjacentPlane = null, adjacentCylinder = null;
                foreach (Edge edge in chamfer.AllEdges)
                {
                    Face? adjacent = edge.OtherFace(chamfer);
                    if (adjacent == null) return null;
                    if (facesToRemove.Contains(adjacent)) continue;
                    if (adjacent.Surface is PlaneSurface)
                    {
                        if (planeEdge != null) return null;
                        planeEdge = edge;
                        adjacentPlane = adjacent;
                    }
                    else if (adjacent.Surface is CylindricalSurface)
                    {
                        if (cylinderEdge != null) return null;
                        cylinderEdge = edge;
                        adjacentCylinder = adjacent;
                    }
                    else
                    {
                        return null;
                    }
                }
                if (planeEdge == null || adjacentPlane == null || cylinderEdge == null || adjacentCylinder == null)
                    return null;
                // After the first matching chamfer, later failures return null with recognized
                // true, so Result ends with null.
                recognized = true;
                // All chamfers must border the same plane face, compared by reference.
                if (planeFace == null) planeFace = adjacentPlane;
                else if (!ReferenceEquals(planeFace, adjacentPlane)) return null;

                // The plane edge must be circular, and the cylinder must be circular with a radius
                // above tolerance.
                if (!TryGetCircularPlanarEdge(planeEdge, adjacentPlane, out GeoPoint planeEdgeCenter,
                        out double radius, out GeoVector section) ||
                    !(adjacentCylinder.Surface is CylindricalSurface cylinder) ||
                    Math.Abs(cylinder.RadiusX - cylinder.RadiusY) > tolerance ||
                    cylinder.RadiusX <= tolerance)
                    return null;
                // The first chamfer sets the shared hole center and radii, and every later chamfer
                // must match them within tolerance.
                if (sections.Count == 0)
                {
                    center = planeEdgeCenter;
                    topRadius = radius;
                    bottomRadius = cylinder.RadiusX;
                }
                else if ((planeEdgeCenter | center) > tolerance ||
                    Math.Abs(radius - topRadius) > tolerance ||
                    Math.Abs(cylinder.RadiusX - bottomRadius) > tolerance)
                {
                    return null;
                }
                // The hole center must lie on the cylinder's axis.
                if (!CenterLiesOnCylinderAxis(center, cylinder, tolerance)) return null;

                sections.Add(new CircularChamferSection
                {
                    ChamferFace = chamfer,
                    PlaneFace = adjacentPlane,
                    PlaneEdge = planeEdge,
                    CylinderFace = adjacentCylinder,
                    CylinderEdge = cylinderEdge,
                    Cylinder = cylinder,
                    RadialDirection = section
                });
            }

            // The plane must have a hole, and the chamfer must narrow toward the cylinder. For
            // example, a top radius of 6 and a bottom radius of 5 pass, while equal radii fail.
            if (!recognized || sections.Count == 0 || planeFace == null ||
                planeFace.HoleCount == 0 || bottomRadius >= topRadius - tolerance)
                return null;

            // The plane's matching hole is resized from the chamfer's top radius to the cylinder
            // radius.
            Face? rebuiltPlane = RebuildPlaneWithCircularHole(
                planeFace, center, topRadius, bottomRadius, tolerance);
            if (rebuiltPlane == null) return null;
            try { rebuiltPlane.CopyAttributes(planeFace); }
            catch { /* Attributes are optional. */ }

            // Each cylinder face is rebuilt once, even when several chamfers touch it.
            Dictionary<Face, Face> rebuiltCylinders = new Dictionary<Face, Face>();
            foreach (CircularChamferSection section in sections)
            {
                if (rebuiltCylinders.ContainsKey(section.CylinderFace)) continue;
                Face? rebuiltCylinder = RebuildCylinderToPlane(
                    section, center, bottomRadius, tolerance);
                if (rebuiltCylinder == null) return null;
                try { rebuiltCylinder.CopyAttributes(section.CylinderFace); }
                catch { /* Common scalar attributes are optional. */ }
                rebuiltCylinders[section.CylinderFace] = rebuiltCylinder;
            }
            HashSet<Face> cylindrical = new HashSet<Face>(sections.Select(section => section.CylinderFace));
            // Every cylindrical face attached to a removed chamfer must be one
            // of the rebuilt faces.
            foreach (Face chamfer in facesToRemove)
            {
                foreach (Edge edge in chamfer.AllEdges)
                {
                    Face? adjacent = edge.OtherFace(chamfer);
                    if (adjacent?.Surface is CylindricalSurface &&
                        !facesToRemove.Contains(adjacent) && !cylindrical.Contains(adjacent)) return null;
                }
            }

            Dictionary<Edge, Edge> cloneEdges = new Dictionary<Edge, Edge>();
            Dictionary<Vertex, Vertex> cloneVertices = new Dictionary<Vertex, Vertex>();
            Dictionary<Face, Face> cloneFaces = new Dictionary<Face, Face>();
            // A fresh clone is edited here, so the stored clone stays unchanged on this path.
            // Chamfers, the plane and the rebuilt cylinders' originals are removed from it before
            // the new faces are added.
            Shell? result = shell.Clone(cloneEdges, cloneVertices, cloneFaces);
            if (result == null) return null;
            HashSet<Face> source = new HashSet<Face>(facesToRemove) { planeFace };
            source.UnionWith(rebuiltCylinders.Keys);
            foreach (Face face in source)
            {
                if (!cloneFaces.TryGetValue(face, out Face removeFace)) return null;
                result.RemoveFace(removeFace);
            }

            List<Face> faces = new List<Face>(result.Faces) { rebuiltPlane };
            faces.AddRange(rebuiltCylinders.Values);
            Shell? sewn = SewSingleClosedShell(faces.ToArray(), tolerance);
            if (sewn == null) return null;
            sewn.CopyAttributes(shell);
            // Exceptions while tidying are ignored; the open-edge, consistency, connectivity and
            // loop checks that follow decide the outcome.
            try
            {
                sewn.RecalcVertices();
                sewn.TryConnectOpenEdges();
                sewn.RecalcVertices();
                sewn.AssertOutwardOrientation();
            }
            catch { /* Strict final diagnostics decide whether the result is returned. */ }
            if (sewn.OpenEdges.Length != 0 || !sewn.CheckConsistency() || !FacesAreConnected(sewn)) return null;
            if (!BRepFaceLoopValidator.ValidateShell(sewn, tolerance, out _)) return null;
            return sewn;
        }

        /// <summary>
        /// Returns the larger of 100·eps and 1e-8 times the extent size, where the extent is at
        /// least 1. An extent of 500 gives 5e-6 unless 100·eps is larger. If reading the extent
        /// throws, the size falls back to 1.
        /// </summary>
        private static double GetModelTolerance(Shell source)
        {
            double extent = 1.0;
            try { extent = Math.Max(source.GetExtent(0.0).Size, 1.0); }
            catch { /* Fall back to the unit extent. */ }
            return Math.Max(Precision.eps * 100.0, extent * 1.0e-8);
        }

        /// <summary>
        /// Reads the center and radius from a 3D circle when the edge has one. Otherwise it maps
        /// the center of the edge's 2D arc or circle on the plane back to 3D and measures the
        /// radius to the edge's midpoint. The radial direction is the unit vector from the center
        /// to that midpoint.
        /// </summary>
        private static bool TryGetCircularPlanarEdge(Edge edge, Face planeFace, out GeoPoint center, out double radius, out GeoVector radialDirection)
        {
            center = GeoPoint.Origin;
            radius = 0.0;
            radialDirection = GeoVector.NullVector;
            if (edge?.Curve3D == null || !(planeFace?.Surface is PlaneSurface)) return false;
            if (edge.Curve3D is Ellipse ellipse && ellipse.IsCircle)
            {
                center = ellipse.Center;
                radius = ellipse.Radius;
                radialDirection = edge.Curve3D.PointAt(0.5) - center;
            }
            else
            {
                ICurve2D curve;
                try { curve = edge.Curve2D(planeFace); }
                catch { return false; }
                GeoPoint2D center2D;
                if (curve is Arc2D arc) center2D = arc.Center;
                else if (curve is Circle2D circle) center2D = circle.Center;
                else return false;
                center = planeFace.Surface.PointAt(center2D);
                radialDirection = edge.Curve3D.PointAt(0.5) - center;
                radius = radialDirection.Length;
            }
            // A zero radius or a zero direction fails.
            if (radius <= Precision.eps || radialDirection.IsNullVector()) return false;
            radialDirection.Norm();
            return true;
        }

        /// <summary>
        /// Projects the center onto the line Location + t·ZAxis and compares the distance. Dividing
        /// by axis·axis lets ZAxis have any length: with axis (0,0,2), the origin as Location and
        /// center (0,0,4), t = 8/4 = 2, the projected point is (0,0,4) and the distance is 0.
        /// </summary>
        private static bool CenterLiesOnCylinderAxis(GeoPoint center, CylindricalSurface cylinder, double tolerance)
        {
            try
            {
                GeoVector axis = cylinder.ZAxis;
                double denominator = axis * axis;
                if (denominator <= Precision.eps) return false;
                double parameter = (center - cylinder.Location) * axis / denominator;
                GeoPoint onAxis = cylinder.Location + parameter * axis;
                return (onAxis | center) <= tolerance;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Only the first hole that matches the circle is resized; the other holes and the outline
        /// are cloned. Returns null when no hole matches.
        /// </summary>
        private static Face? RebuildPlaneWithCircularHole(Face planeFace, GeoPoint center, double sourceRadius, double targetRadius, double tolerance)
        {
            if (planeFace?.Area == null || !(planeFace.Surface is PlaneSurface)) return null;
            GeoPoint2D center2D = planeFace.Surface.PositionOf(center);
            Border[] source = planeFace.Area.Holes, resized = new Border[source.Length];
            bool changed = false;
            for (int i = 0; i < source.Length; ++i)
            {
                if (!changed && TryResizeCircularBorder(source[i], center2D, sourceRadius, targetRadius, tolerance, out Border? border))
                {
                    resized[i] = border;
                    changed = true;
                }
                else resized[i] = source[i].Clone();
            }
            if (!changed) return null;
            return Face.MakeFace(planeFace.Surface.Clone(), new SimpleShape(planeFace.Area.Outline.Clone(), resized));
        }

        /// <summary>
        /// Every segment of the border must be a 2D arc or circle at the expected center with one
        /// shared radius. Tolerance3D is also applied in 2D.
        /// </summary>
        private static bool TryResizeCircularBorder(Border source, GeoPoint2D expectedCenter, double sourceRadius3D, double targetRadius3D, double tolerance3D, out Border? resized)
        {
            resized = null;
            if (source == null || source.Count == 0 || sourceRadius3D <= Precision.eps) return false;
            double sourceRadius2D = 0.0;
            for (int i = 0; i < source.Count; ++i)
            {
                if (source[i] is Arc2D arc)
                {
                    if ((arc.Center | expectedCenter) > tolerance3D) return false;
                    // A radius of 0 marks that no radius has been read yet.
                    if (sourceRadius2D == 0.0) sourceRadius2D = arc.Radius;
                    else if (Math.Abs(arc.Radius - sourceRadius2D) > tolerance3D) return false;
                }
                else if (source[i] is Circle2D circle)
                {
                    if ((circle.Center | expectedCenter) > tolerance3D) return false;
                    if (sourceRadius2D == 0.0) sourceRadius2D = circle.Radius;
                    else if (Math.Abs(circle.Radius - sourceRadius2D) > tolerance3D) return false;
                }
                else
                {
                    return false;
                }
            }
            if (sourceRadius2D <= Precision.eps) return false;
            // Scale the source parameterization to the target radius.
            double targetRadius2D = sourceRadius2D * targetRadius3D / sourceRadius3D;
            ICurve2D[] curves = new ICurve2D[source.Count];
            for (int i = 0; i < source.Count; ++i)
            {
                if (source[i] is Arc2D arc)
                    curves[i] = new Arc2D(expectedCenter, targetRadius2D, new Angle(arc.StartParameter), arc.SweepAngle);
                else if (source[i] is Circle2D)
                    curves[i] = new Circle2D(expectedCenter, targetRadius2D);
            }
            resized = new Border(curves);
            return true;
        }

        /// <summary>
        /// Requires a hole-free cylinder face whose outline is made only of 2D lines. It keeps the
        /// u range and moves the v bound nearer the chamfer edge to the v of the plane section,
        /// giving a rectangular face on a copy of the cylinder surface.
        /// </summary>
        private static Face? RebuildCylinderToPlane(CircularChamferSection section, GeoPoint centerOnPlane, double radius, double tolerance)
        {
            if (section?.CylinderFace?.Area == null || section.Cylinder == null || section.CylinderFace.HoleCount != 0 || section.CylinderEdge?.Curve3D == null) return null;
            Border outline = section.CylinderFace.Area.Outline;
            for (int i = 0; i < outline.Count; ++i)
                if (!(outline[i] is Line2D)) return null;

            BoundingRect extent = section.CylinderFace.Area.GetExtent();
            // This point lies on the plane at the cylinder radius in the chamfer's radial
            // direction, so its v value is where the extended cylinder meets the plane.
            GeoPoint sectionOnPlane = centerOnPlane + radius * section.RadialDirection;
            double v1 = section.Cylinder.PositionOf(sectionOnPlane).y;
            double v2 = section.Cylinder.PositionOf(section.CylinderEdge.Curve3D.PointAt(0.5)).y;
            double low = extent.Bottom, high = extent.Top;
            // Replace only the boundary nearest the chamfer edge.
            if (Math.Abs(v2 - low) <= Math.Abs(v2 - high)) low = v1; else high = v1;
            // Bounds are swapped when the new v passes the opposite bound, and a height within
            // tolerance fails.
            if (low > high) { double t = low; low = high; high = t; }
            if (high - low <= tolerance) return null;
            GeoObject.ISurface surface = section.Cylinder.Clone();
            return Face.MakeFace(surface, new SimpleShape(Border.MakeRectangle(extent.Left, extent.Right, low, high)));
        }

        /// <summary>
        /// Tries the given precision and then ten times that, each first without and then with the
        /// gap option. The first sewing that gives a single shell with no open edges is returned,
        /// and exceptions move on to the next attempt.
        /// </summary>
        private static Shell? SewSingleClosedShell(Face[] faces, double precision)
        {
            double[] localPrecision = new[] { precision, precision * 10.0 };
            for (int i = 0; i < localPrecision.Length; ++i)
            {
                for (int gap = 0; gap < 2; ++gap)
                {
                    try
                    {
                        Shell[] shells = Make3D.SewFaces(faces, localPrecision[i], gap != 0);
                        if (shells.Length == 1 && shells[0] != null && shells[0].OpenEdges.Length == 0)
                            return shells[0];
                    }
                    catch { /* Try a wider tolerance, then fail closed. */ }
                }
            }
            return null;
        }

        /// <summary>
        /// Breadth-first search from the first face across shared edges. Returns true only when
        /// every face is reached, and false for a null or empty shell.
        /// </summary>
        private static bool FacesAreConnected(Shell candidate)
        {
            Face[] faces = candidate?.Faces;
            if (faces == null || faces.Length == 0) return false;
            HashSet<Face> visited = new HashSet<Face>();
            Queue<Face> queue = new Queue<Face>();
            visited.Add(faces[0]);
            queue.Enqueue(faces[0]);
            while (queue.Count > 0)
            {
                Face face = queue.Dequeue();
                foreach (Edge edge in face.AllEdges)
                {
                    Face? other = edge.OtherFace(face);
                    if (other != null && visited.Add(other)) queue.Enqueue(other);
                }
            }
            return visited.Count == faces.Length;
        }

        /// <summary>
        /// Records one chamfer face, its kept plane and cylinder neighbours and their shared edges,
        /// the cylinder surface, and the unit direction from the hole center to the plane edge's
        /// midpoint.
        /// </summary>
        private sealed class CircularChamferSection
        {
            internal Face ChamferFace;
            internal Face PlaneFace;
            internal Edge PlaneEdge;
            internal Face CylinderFace;
            internal Edge CylinderEdge;
            internal CylindricalSurface Cylinder;
            internal GeoVector RadialDirection;
        }
    }
}
