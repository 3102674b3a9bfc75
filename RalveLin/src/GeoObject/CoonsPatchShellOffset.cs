/*
 * Builds an inward offset of a shell that contains Coons boundary patches, returning a new shell
 * whose faces lie on offset surfaces and a map from each source edge to its rebuilt edge.
 * TryCreate first picks a support for each face and moves every vertex along the normal its faces
 * share. It then rebuilds every edge: edges next to an OffsetSurface get a section curve from
 * TrySection, and the rest become lines or cylinder arcs between moved vertices, projected onto
 * neighbouring surfaces by TryProject. Pole edges come last because they join 2D curves already
 * stored for their neighbours. Any failed check returns false; the stage string records how far
 * the run got and is traced on exit when tracing is enabled.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;

namespace RalveLin.GeoObject
{
    internal static class CoonsPatchShellOffset
    {
        /// <summary>
        /// Writes to stderr only when IXVITO_TRACE_SHELL_THICK is exactly "1".
        /// </summary>
        private static void Trace(string message)
        {
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_THICK") == "1")
            {
                Console.Error.WriteLine($"[CoonsPatchShellOffset] {message}");
            }
        }
        /// <summary>
        /// Returns false with result null on any rejection or exception. history is filled before
        /// validation, so it may hold entries even when false is returned; read it only on true.
        /// </summary>
        internal static bool TryCreate(Shell source, double distance, out Shell result, out Dictionary<Edge, Edge> history)
        {
            result = null;
            history = new Dictionary<Edge, Edge>();
            // Only finite negative distances are accepted, so the offset always runs against the
            // face normals; a shell without any Coons patch is rejected at once.
            if (distance >= 0d || !double.IsFinite(distance) || !source.Faces.Any(f => f.Surface is CoonsBoundarySurface)) return false;
            string stage = "supports";
            try
            {
                Dictionary<Face, ISurface> offsets = new Dictionary<Face, ISurface>();
                foreach (Face face in source.Faces)
                {
                    ISurface support = face.Surface;
                    if (support is CoonsBoundarySurface patch)
                    {
                        // A Coons patch matching a cylinder within 1e-7 is replaced by it. One
                        // that does not match is kept only when it has a pole edge (an edge with
                        // no 3D curve). Any other support that is neither plane nor cylinder
                        // rejects the shell.
                        if (TryCylinder(patch, 1e-7, out var cylinder)) support = cylinder;
                        else if (!face.AllEdges.Any(e => e.Curve3D == null)) return false; // Keep pole reconstruction inside the exact donor Coons surface.
                    }
                    else if (!(support is PlaneSurface) && !(support is CylindricalSurface)) return false;
                    // Cylinders must be circular and must not collapse under the offset. Example:
                    // with distance -2, radius 3 passes, while radius 2 fails because 2 <= 2 +
                    // 1e-6.
                    if (support is CylindricalSurface acceptedCylinder && (Math.Abs(acceptedCylinder.RadiusX - acceptedCylinder.RadiusY) > 1e-6 || acceptedCylinder.RadiusX <= -distance + 1e-6)) return false;
                    offsets[face] = support.GetOffsetSurface(distance);
                }
                // The edge pass below builds exact sections only along faces whose offset is an
                // OffsetSurface, so at least one is required.
                if (!offsets.Values.Any(s => s is OffsetSurface)) return false;
                Edge[] openEdges = source.OpenEdgesExceptPoles;
                if (openEdges.Length == 0) return false;
                GeoPoint[] boundary = openEdges.SelectMany(e => new[] { e.Vertex1.Position, e.Vertex2.Position }).ToArray();
                // The open boundary must be planar: its vertex positions must fit a non-degenerate
                // plane within 1e-6, and every open edge curve must lie in it. That plane later
                // serves as the second surface for boundary edges.
                Plane contour = Plane.FromPoints(boundary, out double sampleDeviation, out bool linear);
                if (linear || sampleDeviation > 1e-6 || openEdges.Any(e => !e.Curve3D.IsInPlane(contour))) return false;

                stage = "vertices";
                Dictionary<Vertex, Vertex> pinnedVertices = new Dictionary<Vertex, Vertex>();
                foreach (Vertex vertex in source.Vertices)
                {
                    // Every face touching the vertex must give the same unit normal, within a dot
                    // product of 0.99999999 (about 1.4e-4 rad). The vertex then moves by distance
                    // along that normal; for example, -0.5 moves it 0.5 against the normal.
                    GeoVector[] normals = source.Faces.Where(f => f.Vertices.Contains(vertex)).Select(f => f.Surface.GetNormal(vertex.GetPositionOnFace(f))).ToArray();
                    if (normals.Length == 0 || normals.Any(n => n.IsNullVector() || !double.IsFinite(n.Length))) return false;
                    GeoVector reference = normals[0].Normalized;
                    if (normals.Any(n => reference * n.Normalized < 0.99999999)) return false;
                    pinnedVertices[vertex] = new Vertex(vertex.Position + distance * reference);
                }

                Shell skin = Shell.Construct();
                // Empty faces are created first so new edges can reference them; surfaces and
                // loops are set at the end.
                Dictionary<Face, Face> faceMap = source.Faces.ToDictionary(f => f, _ => Face.Construct());
                skin.SetFaces(faceMap.Values.ToArray());
                // Keyed by (source edge, source face): the rebuilt edge's 2D curve in the
                // parameter space of that face's offset surface.
                Dictionary<(Edge, Face), ICurve2D> oldCurves = new Dictionary<(Edge, Face), ICurve2D>();
                // Holds the 3D curve of each rebuilt edge; pole edges get null.
                Dictionary<Edge, ICurve> reconstructedCurves = new Dictionary<Edge, ICurve>();

                foreach (Edge edge in source.Edges.Where(e => e.Curve3D != null))
                {
                    // A trace names the indices of both faces of the edge, with -1 when there is
                    // no secondary face.
                    stage = $"section {Array.IndexOf(source.Faces, edge.PrimaryFace)}/{Array.IndexOf(source.Faces, edge.SecondaryFace)}";
                    // When both offsets are OffsetSurface the primary face wins; owner stays null
                    // when neither is.
                    Face owner = offsets[edge.PrimaryFace] is OffsetSurface ? edge.PrimaryFace : (edge.SecondaryFace != null && offsets[edge.SecondaryFace] is OffsetSurface ? edge.SecondaryFace : null);
                    ICurve offsetCurve;
                    if (owner != null)
                    {
                        Face other = edge.OtherFace(owner);
                        // Such an edge must be shared with a face whose offset is a cylinder. The
                        // section is traced on the owner's offset surface, starting from the
                        // owner-side 2D boundary.
                        if (other == null || !(offsets[other] is CylindricalSurface support)) return false;
                        if (!TrySection((OffsetSurface)offsets[owner], support, edge.Curve2D(owner), 1e-7, out ICurve2D oldSection)) return false;
                        oldCurves[(edge, owner)] = oldSection;
                        ICurve2D exactSection = oldSection.Clone();
                        // The stored section keeps the boundary's direction in the owner's
                        // parameters; only the copy used for the 3D curve is flipped to follow the
                        // edge.
                        if (!edge.Forward(owner)) exactSection.Reverse();
                        offsetCurve = new SurfaceCurve(offsets[owner], exactSection);
                    }
                    else
                    {
                        GeoPoint p1 = pinnedVertices[edge.Vertex1].Position;
                        GeoPoint p2 = pinnedVertices[edge.Vertex2].Position;
                        offsetCurve = Line.TwoPoints(p1, p2);
                        // Boundary edges have no secondary face, so the contour plane becomes
                        // their second surface.
                        ISurface oldSurface = offsets[edge.PrimaryFace], supportSurface = edge.SecondaryFace != null ? offsets[edge.SecondaryFace] : new PlaneSurface(contour);
                        // Next to a cylinder, the chord is replaced by a constant-height arc when
                        // both ends differ axially by under 1e-6, measured in parameter times axis
                        // length.
                        if (oldSurface is CylindricalSurface || supportSurface is CylindricalSurface cylinder)
                        {
                            cylinder = oldSurface as CylindricalSurface ?? supportSurface as CylindricalSurface;
                            GeoPoint2D start = cylinder.PositionOf(p1), end = cylinder.PositionOf(p2);
                            // Follows the original edge in small steps, unwrapping by whole periods,
                            // so the arc keeps the span and direction of the original edge.
                            double unwrapped = start.x;
                            // Example: with start.x 6.2 and a sampled u of 0.05, (6.2-0.05)/2π
                            // rounds to 1, so the running value becomes 0.05+2π ≈ 6.33. The arc
                            // therefore continues past the seam instead of jumping back.
                            for (int step = 1; step <= 32; step++) { double u = cylinder.PositionOf(edge.Curve3D.PointAt(step / 32.0)).x; unwrapped = u + Math.Round((unwrapped - u) / (2.0 * Math.PI)) * 2.0 * Math.PI; }
                            end.x = unwrapped;
                            if (Math.Abs(start.y - end.y) * cylinder.Axis.Length < 1e-6) offsetCurve = cylinder.FixedV(start.y, start.x, end.x);
                        }
                    }
                    // Whatever curve was chosen must start and end within 1e-6 of the moved
                    // vertices, or the shell is rejected.
                    if ((offsetCurve.StartPoint | pinnedVertices[edge.Vertex1].Position) > 1e-6 || (offsetCurve.EndPoint | pinnedVertices[edge.Vertex2].Position) > 1e-6) return false;
                    reconstructedCurves[edge] = offsetCurve;
                    foreach (Face face in new[] { edge.PrimaryFace, edge.SecondaryFace }.Where(f => f != null))
                    {
                        // The owner face already has its exact section, so only the other face
                        // gets a projection.
                        if (oldCurves.ContainsKey((edge, face))) continue;
                        if (!TryProject(offsetCurve, offsets[face], 1e-7, out ICurve2D newCurve)) return false;
                        if (offsets[face].IsUPeriodic)
                        {
                            // Shifts by whole periods so the curve's midpoint lands near the
                            // face's own centre. Example: with period 2π, target 3.0 and midpoint
                            // -3.0, 6.0/2π rounds to 1, giving a midpoint of about 3.28.
                            GeoPoint2D target = offsets[face].PositionOf(face.Surface.PointAt(face.GetUVBounds().GetCenter()));
                            double period = offsets[face].UPeriod;
                            newCurve.Move(Math.Round((target.x - newCurve.PointAt(0.5).x) / period) * period, 0d);
                        }
                        if (!edge.Forward(face)) newCurve.Reverse();
                        oldCurves[(edge, face)] = newCurve;
                    }
                }

                // Runs after all curved edges so the neighbours' 2D curves already exist. A
                // missing one throws, and the catch rejects the shell.
                foreach (Edge edge in source.Edges.Where(e => e.Curve3D == null))
                {
                    stage = "pole";
                    Face face = edge.PrimaryFace;
                    if (face == null || edge.SecondaryFace != null || edge.Vertex1 != edge.Vertex2) return false;
                    Edge[] loop = face.OutlineEdges;
                    int index = Array.IndexOf(loop, edge);
                    if (index < 0) return false;
                    ICurve2D previous = oldCurves[(loop[(index + loop.Length - 1) % loop.Length], face)];
                    ICurve2D next = oldCurves[(loop[(index + 1) % loop.Length], face)];
                    // The pole becomes a 2D segment from the previous curve's end to the next
                    // curve's start. All 33 samples must map within 1e-6 of the single moved pole
                    // vertex, so the segment must collapse to that point.
                    ICurve2D pole = new Line2D(previous.EndPoint, next.StartPoint);
                    for (int sample = 0; sample <= 32; sample++)
                        if ((offsets[face].PointAt(pole.PointAt(sample / 32.0)) | pinnedVertices[edge.Vertex1].Position) > 1e-6) return false;
                    oldCurves[(edge, face)] = pole;
                    reconstructedCurves[edge] = null;
                }

                foreach (Edge edge in source.Edges)
                {
                    Face primary = edge.PrimaryFace, secondary = edge.SecondaryFace;
                    // Each clone keeps the source edge's forward flags and face pairing and takes
                    // the moved vertices, so the topology matches the source edge for edge.
                    Edge clone = new Edge(skin, reconstructedCurves[edge], faceMap[primary], oldCurves[(edge, primary)], edge.Forward(primary), secondary == null ? null : faceMap[secondary], secondary == null ? null : oldCurves[(edge, secondary)], secondary != null && edge.Forward(secondary));
                    clone.Vertex1 = pinnedVertices[edge.Vertex1]; clone.Vertex2 = pinnedVertices[edge.Vertex2];
                    history[edge] = clone;
                }
                foreach (KeyValuePair<Face, Face> item in faceMap)
                {
                    Face old = item.Key; Dictionary<Edge, Edge> map = history;
                    // Outline and hole loops are rebuilt by mapping each source edge through
                    // history, keeping the loop structure over the offset surface.
                    item.Value.Set(offsets[old], old.OutlineEdges.Select(e => map[e]).ToArray(), Enumerable.Range(0, old.HoleCount).Select(i => old.HoleEdges(i).Select(e => map[e]).ToArray()).ToArray(), false, true);
                    item.Value.CopyAttributes(old);
                }
                skin.RebindTopologyOwners(); skin.FreeCachedMemory();
                stage = "validation";
                // Validation requires as many open non-pole edges as the source, a consistent
                // topology, and acceptance by the shell validator at 1e-6.
                if (skin.OpenEdgesExceptPoles.Length != openEdges.Length || !skin.CheckConsistency() || !BRepOffsetTrim.ValidateShellCandidate(skin, 1e-6, "Coons patch inner skin", Trace, out _)) return false;
                result = skin; return true;
            }
            catch (Exception ex) { Trace($"{stage} {ex}"); return false; }
            finally { Trace((result == null ? "rejected " : "accepted ") + stage); }
        }

        /// <summary>
        /// Recognises a patch whose boundaries c0 and c2 are parallel circles of equal radius and
        /// phase joined by straight c1 and c3. It builds a circular cylinder on c0 and confirms it
        /// on a 9 by 9 grid of patch points.
        /// </summary>
        private static bool TryCylinder(CoonsBoundarySurface patch, double tolerance, out CylindricalSurface result)
        {
            bool IsLine(ICurve curve) => curve is Line || (curve is SurfaceCurve sc && sc.TryGetCenterLineLine(out _));
            result = null;
            patch.GetBoundaryClones(out ICurve c0, out ICurve c1, out ICurve c2, out ICurve c3);
            if (!(c0 is Ellipse e0 && c2 is Ellipse e2 && e0.IsCircle && e2.IsCircle)) return false;
            GeoVector axis = e2.Center - e0.Center;
            // The centre offset must be parallel to c0's normal (|cos| at least 1 - 1e-10), which
            // rules out oblique cylinders.
            if (axis.IsNullVector() || Math.Abs(axis.Normalized * e0.Plane.Normal.Normalized) < 1 - 1e-10) return false;
            if (!IsLine(c3) || !IsLine(c1)) return false;
            for (int sample = 0; sample <= 16; sample++)
                if ((e0.PointAt(sample / 16.0) + axis | e2.PointAt(sample / 16.0)) > tolerance) return false;
            GeoVector major = e0.StartPoint - e0.Center;
            // The minor axis is perpendicular to both axis and major and has the same length,
            // giving a circular section whose u starts at c0's start point.
            GeoVector minor = major.Length * (axis.Normalized ^ major).Normalized;
            CylindricalSurface cylinder = new CylindricalSurface(e0.Center, major, minor, axis);
            // The cylinder is flipped if its normal opposes the patch normal at the patch centre,
            // so offsets move the same way.
            if (cylinder.GetNormal(cylinder.PositionOf(patch.PointAt(new GeoPoint2D(.5, .5)))) * patch.GetNormal(new GeoPoint2D(.5, .5)) < 0) cylinder.ReverseOrientation();
            for (int i = 0; i <= 8; i++) for (int j = 0; j <= 8; j++) { GeoPoint p = patch.PointAt(new GeoPoint2D(i / 8.0, j / 8.0)); if ((cylinder.PointAt(cylinder.PositionOf(p)) | p) > tolerance) return false; }
            result = cylinder; return true;
        }

        /// <summary>
        /// Traces the curve on the offset surface, near a straight patch boundary, where the
        /// distance to the cylinder axis equals the radius. Root searches at knot samples become a
        /// cubic B-spline.
        /// </summary>
        private static bool TrySection(OffsetSurface patch, CylindricalSurface cylinder, ICurve2D boundary, double tolerance, out ICurve2D result)
        {
            result = null;
            GeoPoint2D start = boundary.StartPoint, end = boundary.EndPoint;
            bool fixedU = Math.Abs(start.x - end.x) < 1e-12;
            if (!fixedU && Math.Abs(start.y - end.y) >= 1e-12) return false;
            double coordinate = fixedU ? start.x : start.y;
            // Only boundaries at parameter 0 or 1 are handled; sign points the search into the
            // domain, so a boundary at u = 1 searches toward smaller u.
            if (coordinate != 0.0e+0 && coordinate != 1.0e+0) return false;
            double sign = coordinate == 0.0e+0 ? 1 : -1;
            // Sample counts grow until the radial error, checked at four points per span, meets
            // tolerance; failing at 257 returns false.
            foreach (int count in new[] { 17, 33, 65, 129, 257 })
            {
                GeoPoint2D[] control = new GeoPoint2D[count];
                double[] knots = new double[count];
                for (int i = 0; i < count; i++)
                {
                    knots[i] = i / (double)(count - 1);
                    control[i] = Signed(knots[i]);
                }
                BSpline2D spline = new BSpline2D(control, knots, 3);
                double maximum = 0d;
                for (int sample = 0; sample <= (count - 1) * 4; sample++)
                {
                    GeoPoint q = patch.PointAt(spline.PointAt(sample / (double)((count - 1) * 4)));
                    maximum = Math.Max(maximum, Math.Abs(Geometry.DistPL(q, cylinder.Location, cylinder.Axis) - cylinder.RadiusX));
                }
                Trace($"section samples={count} error={maximum:R}");
                if (maximum <= tolerance) { result = spline; return true; }
            }
            return false;
            GeoPoint2D Signed(double t)
            {
                // On a fixed-v boundary, a point at u = 1 is searched at u = 0.9999 with a tighter
                // zero test, and its u is restored to 1 afterwards.
                GeoPoint2D at = boundary.PointAt(t); bool atEnd = !fixedU && Math.Abs(at.x - 1) < 1e-12; at.x = atEnd ? .9999 : at.x;
                double f0 = Deviation(0), tolerance2 = atEnd ? 1e-13 : 1e-12;
                // A point already on the cylinder returns the boundary point itself, including its
                // unclamped u.
                if (Math.Abs(f0) <= tolerance2) return boundary.PointAt(t);
                // The root must lie within 0.125 of the boundary with a sign change; 48 halvings
                // shrink the bracket to 0.125/2^48, about 4.4e-16.
                double a = 0, b = .125;
                if (f0 * Deviation(b) > 0) throw new InvalidOperationException("No local offset section bracket");
                for (int i = 0; i < 48; i++) { double m = (a + b) * .5; if (f0 * Deviation(m) <= 0) b = m; else a = m; }
                GeoPoint2D p = OffsetAt((a + b) * .5); if (atEnd) p.x = 1; return p;
                GeoPoint2D OffsetAt(double s) => fixedU ? new GeoPoint2D(at.x + sign * s, at.y) : new GeoPoint2D(at.x, at.y + sign * s);
                double Deviation(double s) { GeoPoint q = patch.PointAt(OffsetAt(s)); return Geometry.DistPL(q, cylinder.Location, cylinder.Axis) - cylinder.RadiusX; }
            }
        }

        /// <summary>
        /// Fits a 2D parameter curve to a 3D curve, first as a segment and then as cubic B-splines
        /// of growing size. It accepts the first fit whose points, compared at equal parameter
        /// fractions from 0 to 1, lie within tolerance.
        /// </summary>
        private static bool TryProject(ICurve curve, ISurface surface, double tolerance, out ICurve2D result)
        {
            result = null; GeoPoint2D first = surface.PositionOf(curve.StartPoint), second = surface.PositionOf(curve.EndPoint);
            // Example: with period 2π, first 0.1 and second 6.2, (0.1-6.2)/2π rounds to -1, so
            // second becomes about -0.08.
            if (surface.IsUPeriodic) second.x += Math.Round((first.x - second.x) / surface.UPeriod) * surface.UPeriod;
            Line2D line = new Line2D(first, second); double linearMaximum = 0;
            for (int sample = 0; sample <= 32; sample++) linearMaximum = Math.Max(linearMaximum, surface.PointAt(line.PointAt(sample / 32.0)) | curve.PointAt(sample / 32.0));
            if (linearMaximum <= tolerance) { result = line; return true; }
            foreach (int count in new[] { 9, 17, 33, 65, 129, 257 })
            {
                GeoPoint2D[] control = new GeoPoint2D[count]; double[] knots = new double[count];
                // Each control point is unwrapped against the previous one, so a curve crossing
                // the seam stays continuous in u.
                for (int i = 0; i < count; i++) { knots[i] = i / (double)(count - 1); control[i] = surface.PositionOf(curve.PointAt(knots[i])); if (i > 0 && surface.IsUPeriodic) control[i].x += Math.Round((control[i - 1].x - control[i].x) / surface.UPeriod) * surface.UPeriod; }
                ICurve2D spline = new BSpline2D(control, knots, 3); double maximum = 0;
                for (int sample = 0; sample <= (count - 1) * 4; sample++) { double t = sample / (double)((count - 1) * 4); maximum = Math.Max(maximum, surface.PointAt(spline.PointAt(t)) | curve.PointAt(t)); }
                if (maximum <= tolerance) { result = spline; return true; }
            }
            return false;
        }
    }
}
