/*
 * Replaces one circular arc edge between a plane and a cylindrical boss by a rolling-ball fillet
 * of radius r whose two ends roll onto the cylindrical side faces that meet the plane at the arc's
 * vertices. TryCreate checks the local topology and geometry, builds a toroidal strip for the
 * middle of the arc and one fitted NURBS face per end, trims the plane and any boundary walls the
 * strip reaches (TrimPlaneBoundary), rebuilds every face loop from per-edge replacement lists,
 * regroups the plane pieces into faces (SplitPlane) and assembles a new shell that must pass
 * validation. The shared state is a set of dictionaries local to TryCreate, keyed by source edges,
 * faces and vertices, and each stage records its name so a thrown failure is traced and reported
 * as false. TryTriangulate separately meshes a tagged toroidal face whose boundary is a monotone
 * function of u.
 */
using RalveLin.Curve2D;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// 円柱ボスに対するリング状フィレットを、端部が丸まった管状面へ置き換える。
    /// </summary>
    internal static class RoundedEndBossFillet
    {
        /// <summary>
        /// Distance and length tolerance used for point coincidence, degenerate lengths and
        /// parameter margins.
        /// </summary>
        private const double Tol = 1e-6;
        /// <summary>
        /// Tighter tolerance for curve and surface fitting and for projecting 3D edges into
        /// pcurves.
        /// </summary>
        private const double FitTol = 1e-7;

        /// <summary>
        /// Returns false, with result null, when any precondition below fails or any later stage
        /// throws; only a shell that passed every Check is returned. Exactly one edge and a finite
        /// radius above Tol are accepted.
        /// </summary>
        internal static bool TryCreate(Shell source, Edge[] selected, double radius, out Shell result)
        {
            result = null;
            if (source == null || selected == null || selected.Length != 1 || !double.IsFinite(radius) || radius <= Tol)
                return false;
            var root = selected[0];
            // The root must be a circular arc with two faces, exactly one of them planar; the
            // other face is the boss.
            if (!(root?.Curve3D is Ellipse ring) || !ring.IsCircle || !ring.IsArc || root.SecondaryFace == null) return false;
            var planes = root.Faces.Where(f => f.Surface is PlaneSurface).ToArray();
            if (planes.Length != 1) return false;
            var plane = planes[0];
            var boss = plane == null ? null : root.OtherFace(plane);
            if (!(boss?.Surface is CylindricalSurface cyl) || !cyl.IsRealCylinder) return false;
            var origin = ring.Center;
            var normal = ((PlaneSurface)plane.Surface).Normal.Normalized;
            double R = cyl.RadiusX, r = radius;
            // The boss axis must be parallel to the plane normal, so the arc lies in a plane
            // perpendicular to the axis.
            if (!Precision.SameDirection(cyl.Axis, normal, false)) return false;
            var mid = ring.PointAt(.5);
            // At the arc midpoint the boss normal must point radially away from the ring center
            // (dot product at least 0.999999), i.e. the arc lies on the cylinder with the normal
            // facing away from the axis.
            if (cyl.GetNormal(cyl.PositionOf(mid)).Normalized * (mid - origin).Normalized < .999999)
                return false;
            var primaryNormal = root.PrimaryFace.Surface.GetNormal(root.PrimaryFace.Surface.PositionOf(mid)).Normalized;
            var secondaryNormal = root.SecondaryFace.Surface.GetNormal(root.SecondaryFace.Surface.PositionOf(mid)).Normalized;
            // The cross product of the two face normals at the midpoint must be almost exactly
            // opposite to the arc tangent as oriented on its primary face; this accepts one
            // convexity of the root edge and rejects the other.
            var outer = primaryNormal ^ secondaryNormal;
            double side = root.Forward(root.PrimaryFace) ? 1 : -1;
            if (outer * (side * root.Curve3D.DirectionAt(.5).Normalized) > -.999999) return false;

            // Each arc vertex must have exactly three other edges: a straight plane edge, a
            // straight boss edge, and a circular edge between the side cylinder and the cap plane
            // that those two edges lead to.
            var ends = new[] { new End { Old = root.Vertex1 }, new End { Old = root.Vertex2 } };
            foreach (var end in ends)
            {
                var around = source.Edges.Where(e => e != root && (e.Vertex1 == end.Old || e.Vertex2 == end.Old)).ToArray();
                if (around.Length != 3) return false;
                var planeEdges = around.Where(e => e.Faces.Contains(plane)).ToArray();
                var bossEdges = around.Where(e => e.Faces.Contains(boss)).ToArray();
                if (planeEdges.Length != 1 || bossEdges.Length != 1 || planeEdges[0] == bossEdges[0]) return false;
                end.PlaneEdge = planeEdges[0];
                end.BossCap = bossEdges[0];
                if (!(end.PlaneEdge?.Curve3D is Line) || !(end.BossCap?.Curve3D is Line)) return false;
                end.Side = end.PlaneEdge.OtherFace(plane);
                end.Cap = end.BossCap.OtherFace(boss);
                var oldSide = end.Side?.Surface as CylindricalSurface;
                if (oldSide == null || !oldSide.IsRealCylinder || !(end.Cap?.Surface is PlaneSurface oldCap)) return false;
                end.SideCap = around.SingleOrDefault(e => e.Faces.Contains(end.Side) && e.Faces.Contains(end.Cap));
                if (!(end.SideCap?.Curve3D is Ellipse sideCircle) || !sideCircle.IsCircle) return false;
                end.Cylinder = oldSide;
                // Radial points from the ring center to this vertex; Along is the direction of the
                // plane edge leaving the vertex, taken from StartDirection or the reversed
                // EndDirection depending on which end of that edge the vertex is.
                end.Radial = (end.Old.Position - origin).Normalized;
                end.Along = ((end.PlaneEdge.Vertex1 == end.Old ? end.PlaneEdge.Curve3D.StartDirection : -end.PlaneEdge.Curve3D.EndDirection)).Normalized;
                // Along must be perpendicular to the plane normal and to Radial, parallel to the
                // side axis and the cap normal, and the side normal at the vertex must not
                // coincide with the plane normal.
                if (Math.Abs(end.Along * normal) > 1e-8 ||
                    Math.Abs(end.Along * end.Radial) > 1e-8 ||
                    !Precision.SameDirection(oldSide.Axis, end.Along, false) ||
                    !Precision.SameDirection(oldCap.Normal, end.Along, false) ||
                    oldSide.GetNormal(oldSide.PositionOf(end.Old.Position)).Normalized * normal >= .999999) return false;
            }

            // Names the current stage; the catch block prefixes the trace message with it.
            string step = "finite supports";
            try
            {
            // Angle around the boss that each end transition uses. Example: R = 10, r = 5 gives
            // cos θ = 10/15 and θ ≈ 0.841 rad.
            double theta = Math.Acos(R / (R + r));
            // Both ends use θ of the arc's angle (Length / R), so the arc must exceed 2θ; with the
            // example numbers more than about 1.682 rad.
            Check(2 * theta < root.Curve3D.Length / R - Tol, "end transitions overlap");
            // Every new face gets a cloned surface from this map; new faces are added to it as
            // they are made, which later drives the set of faces built.
            var originalSurfaces = source.Faces.ToDictionary(f => f, f => f.Surface.Clone());
            // Maps each face key to the source face whose pcurves can be reused; split plane
            // pieces are later mapped back to the plane.
            var originalFaces = source.Faces.ToDictionary(f => f, f => f);
            var loops = new Dictionary<Face, List<List<Use>>>();
            // Keyed by (old edge, face): the ordered uses that take the old edge's place in that
            // face's loop.
            var replacements = new Dictionary<(Edge, Face), List<Use>>();
            // Keyed by (edge, old vertex): the new vertex a specific edge ends at instead of the
            // old arc vertex, so one old vertex can split into different new vertices per edge.
            var moved = new Dictionary<(Edge, Vertex), Vertex>();
            var vertices = new Dictionary<Vertex, Vertex>();
            var edges = new Dictionary<Edge, Edge>();
            // Per face, extra edges that close gaps left where an edge's end vertex was moved.
            var extra = new Dictionary<Face, List<Edge>>();
            // Fixed pcurves of the new edges on the rounded end faces, stored in edge direction.
            var contacts = new Dictionary<(Edge, Face), ICurve2D>();

            foreach (var end in ends)
            {
                // side is the unique cylinder between this end circle and the cut plane.
                Check(r < end.Cylinder.RadiusX && end.PlaneEdge.Curve3D.Length > (R + r) * Math.Sin(theta) + Tol, "radius consumes round side");
                // Ball center for t in [0, 1]: it swings around the boss axis by θ·t at horizontal
                // distance R + r, and rises to keep distance q + r from the side cylinder's axis.
                // At t = 0 it lies in the cap plane; at t = 1, c equals R and h equals r, so it
                // joins the central torus spine.
                GeoPoint CenterAt(double t)
                {
                    double a = theta * t;
                    double c = (R + r) * Math.Cos(a), s = (R + r) * Math.Sin(a);
                    double q = end.Cylinder.RadiusX;
                    // The side axis sits at Old − q·normal along Along and the center is offset (c
                    // − R) radially from it, so its height follows from (c − R)² + (h + q)² = (q +
                    // r)². Example R = 10, r = 5, q = 20: t = 0 gives h ≈ 4.495, t = 1 gives h =
                    // 5.
                    double h = Math.Sqrt((q + r) * (q + r) - (c - R) * (c - R)) - q;
                    return origin + c * end.Radial + s * end.Along + h * normal;
                }
                GeoPoint Contact(double t)
                {
                    double a = theta * t;
                    // Stepping r back toward the boss axis from a center at horizontal distance R
                    // + r lands at distance R, on the boss cylinder.
                    return CenterAt(t) - r * (Math.Cos(a) * end.Radial + Math.Sin(a) * end.Along);
                }
                GeoPoint SidePoint(double t)
                {
                    var c = CenterAt(t);
                    // Offset of the center from the side axis; removing its Along component leaves
                    // a perpendicular of length q + r, so stepping r along it lands on the side
                    // cylinder.
                    GeoVector perp = c - (end.Old.Position - end.Cylinder.RadiusX * normal);
                    perp -= perp * end.Along * end.Along;
                    return c - r * perp.Normalized;
                }
                // t = 1 points join the central torus; t = 0 points lie in the cap plane.
                end.OnPlane = new Vertex(SidePoint(1));
                end.OnBoss = new Vertex(Contact(1));
                end.CapBoss = new Vertex(Contact(0));
                end.CapSide = new Vertex(SidePoint(0));
                // Point on the ball of radius r around CenterAt(v), spherically interpolated from
                // the boss contact (u = 0) to the side contact (u = 1) along the short great arc
                // between them.
                GeoPoint Surface(double u, double v)
                {
                    var c = CenterAt(v);
                    var a = (Contact(v) - c).Normalized;
                    var b = (SidePoint(v) - c).Normalized;
                    double angle = Math.Acos(Math.Clamp(a * b, -1, 1));
                    return c + r / Math.Sin(angle) * (Math.Sin((1 - u) * angle) * a + Math.Sin(u * angle) * b);
                }
                // Samples 33 points of each contact path and requires them inside the parameter
                // area of the face they run on, after periodic adjustment.
                foreach (var support in new (Face Face, Func<double, GeoPoint> Point)[] { (boss, Contact), (end.Side, SidePoint) })
                {
                    for (int i = 0; i <= 32; i++)
                    {
                        var point = support.Point(i / 32.0);
                        var uv = support.Face.Surface.PositionOf(point);
                        SurfaceHelper.AdjustPeriodic(support.Face.Surface, support.Face.GetUVBounds(), ref uv);
                        Check(support.Face.Area.Contains(uv, true), "contact leaves finite support");
                    }
                }
                step = "rolling end surface";
                var surface = FitSurface(Surface);
                // The rounded face takes the plane's attributes and is tagged with the radius;
                // TryTriangulate looks for this tag.
                var roundFace = Face.Construct(); roundFace.CopyAttributes(plane);
                roundFace.UserData.Remove("RalveLin.RememberFace");
                roundFace.UserData.Add("RalveLin.Fillet.RoundedBossEnd", r);
                ModOp2D fix = ModOp2D.Identity;
                // If the fitted surface's normal at the center of its domain points away from the
                // ball center, the surface is reversed, and the returned 2D transform is applied
                // to every pcurve on this face.
                if (surface.GetNormal(new GeoPoint2D(.5, .5)) * (CenterAt(.5) - Surface(.5, .5)) < 0) fix = surface.ReverseOrientation();
                // Boss and side contact edges run from the cap (t = 0) to the torus junction (t =
                // 1); Cross and CapArc are the ball's cross arcs at those two ends.
                end.BossContact = new Edge(FitCurve(Contact), end.CapBoss, end.OnBoss);
                end.SideContact = new Edge(FitCurve(SidePoint), end.CapSide, end.OnPlane);
                end.Cross = new Edge(CircleArc(CenterAt(1), end.OnBoss.Position, end.OnPlane.Position), end.OnBoss, end.OnPlane);
                end.CapArc = new Edge(CircleArc(CenterAt(0), end.CapBoss.Position, end.CapSide.Position), end.CapBoss, end.CapSide);
                originalSurfaces[roundFace] = surface;
                // In uv this loop is the unit square: u = 0 upward, v = 1 rightward, u = 1
                // downward, v = 0 leftward, matching the four pcurves below.
                loops[roundFace] = new List<List<Use>> { new List<Use> { new Use(end.BossContact, true), new Use(end.Cross, true), new Use(end.SideContact, false), new Use(end.CapArc, false) } };
                contacts[(end.BossContact, roundFace)] = new RalveLin.Curve2D.Line2D(new GeoPoint2D(0, 0), new GeoPoint2D(0, 1)).GetModified(fix);
                contacts[(end.Cross, roundFace)] = new RalveLin.Curve2D.Line2D(new GeoPoint2D(0, 1), new GeoPoint2D(1, 1)).GetModified(fix);
                contacts[(end.SideContact, roundFace)] = new RalveLin.Curve2D.Line2D(new GeoPoint2D(1, 0), new GeoPoint2D(1, 1)).GetModified(fix);
                contacts[(end.CapArc, roundFace)] = new RalveLin.Curve2D.Line2D(new GeoPoint2D(0, 0), new GeoPoint2D(1, 0)).GetModified(fix);
                // The plane edge, boss cap edge and side cap circle each now stop at a different
                // new vertex instead of the old arc vertex.
                moved[(end.PlaneEdge, end.Old)] = end.OnPlane;
                moved[(end.BossCap, end.Old)] = end.CapBoss;
                moved[(end.SideCap, end.Old)] = end.CapSide;
                void Extra(Face face, Edge edge)
                {
                    if (!extra.TryGetValue(face, out var list)) extra[face] = list = new List<Edge>();
                    list.Add(edge);
                }
                // The side face gains SideContact between the moved plane edge and side cap
                // circle; the cap face gains CapArc between the moved boss edge and side cap
                // circle.
                Extra(end.Side, end.SideContact); Extra(end.Cap, end.CapArc);
            }

            step = "central torus";
            // Parameter fraction trimmed from each end of the arc, assuming parameter proportional
            // to angle. Example: θ ≈ 0.841 on an arc of π gives psi ≈ 0.268.
            double psi = theta / (root.Curve3D.Length / R);
            // Lifting the arc by r gives the torus contact circle on the boss; scaling it about
            // the center by (R + r)/R gives the contact circle on the plane.
            var translated = root.Curve3D.CloneModified(ModOp.Translate(r * normal));
            translated.Trim(psi, 1 - psi);
            var scaled = root.Curve3D.CloneModified(ModOp.Scale(origin, (R + r) / R));
            scaled.Trim(psi, 1 - psi);
            var central = new Edge(translated, ends[0].OnBoss, ends[1].OnBoss);
            var tangent = new Edge(scaled, ends[0].OnPlane, ends[1].OnPlane);
            // Samples 65 points of the central boss contact and requires them inside the boss
            // face's parameter area.
            for (int i = 0; i <= 64; i++)
            {
                var p = translated.PointAt(i / 64.0); var uv = boss.Surface.PositionOf(p); SurfaceHelper.AdjustPeriodic(boss.Surface, boss.GetUVBounds(), ref uv);
                Check(boss.Area.Contains(uv, true), "central contact leaves boss");
            }
            // On the boss, the root becomes end-0 contact, central arc, then end-1 contact
            // reversed, running from CapBoss of end 0 to CapBoss of end 1.
            replacements[(root, boss)] = new List<Use> { new Use(ends[0].BossContact, true), new Use(central, true), new Use(ends[1].BossContact, false) };
            replacements[(root, plane)] = new List<Use> { new Use(tangent, true) };
            var m = mid - origin;
            var ringNormal = m.Normalized;
            // Torus whose spine circle has radius R + r at height r above the plane and whose tube
            // radius is r; the frame's first axis points toward the arc midpoint.
            var function = new ToroidalSurface(origin + r * normal, ringNormal, normal ^ ringNormal, normal, R + r, r);
            function.ReverseOrientation();
            var stripFace = Face.Construct(); stripFace.CopyAttributes(plane);
            stripFace.UserData.Remove("RalveLin.RememberFace");
            stripFace.UserData.Add("RalveLin.Fillet.RoundedBossEnd", r);
            originalSurfaces[stripFace] = function;
            // Closed loop: central arc, cross arc of end 1, tangent circle backward, cross arc of
            // end 0 backward.
            loops[stripFace] = new List<List<Use>> { new List<Use> { new Use(central, true), new Use(ends[1].Cross, true), new Use(tangent, false), new Use(ends[0].Cross, false) } };
            step = "finite plane boundary intersections";
            // May replace the plane entry for the root, split or lift plane edges the tangent
            // circle crosses, and rebuild the strip loop; it also fills vertices with lifted
            // vertices reused below.
            TrimPlaneBoundary(plane, root, ends, tangent, stripFace, origin, normal, R, r, replacements, vertices, loops);
            step = "trimmed existing edges";
            // Returns the per-edge moved vertex if there is one, otherwise one shared copy per old
            // vertex, so all edges meeting at an unmoved vertex share its copy.
            Vertex VertexFor(Edge edge, Vertex vertex)
            {
                if (moved.TryGetValue((edge, vertex), out var movedVertex)) return movedVertex;
                if (!vertices.TryGetValue(vertex, out var copy)) vertices[vertex] = copy = new Vertex(vertex.Position);
                return copy;
            }
            // Every other edge not already handled by TrimPlaneBoundary gets one new edge used by
            // both of its faces.
            foreach (var old in source.Edges.Where(e => e != root))
            {
                if (replacements.ContainsKey((old, plane))) continue;
                var v1 = VertexFor(old, old.Vertex1);
                var v2 = VertexFor(old, old.Vertex2);
                // An endpoint counts as changed when it moved by more than Tol, either from the
                // end transitions or from lifting by TrimPlaneBoundary.
                bool endpointChanged = (v1.Position | old.Vertex1.Position) > Tol || (v2.Position | old.Vertex2.Position) > Tol;
                var curve = old.Curve3D.Clone();
                if (endpointChanged)
                {
                    // Line and analytic cap-circle arcs may be trimmed parametrically.
                    // Every other finite convex support must not be silently deformed.
                    if (curve is Line) { Check((v2.Position - v1.Position) * old.Curve3D.StartDirection > Tol, "consumed line"); curve = Line.TwoPoints(v1.Position, v2.Position); }
                    else if (curve is Ellipse trimmable) { trimmable.StartPoint = v1.Position; trimmable.EndPoint = v2.Position; Check(curve.Length <= old.Curve3D.Length + Tol && curve.Length > Tol, "consumed cap arc"); }
                    else throw new InvalidOperationException("unsupported adjacent edge");
                    Check((curve.StartPoint | v1.Position) < Tol && (curve.EndPoint | v2.Position) < Tol, "trim endpoint residual");
                }
                var newEdge = new Edge(curve, v1, v2);
                replacements[(old, old.PrimaryFace)] = new List<Use> { new Use(newEdge, true) };
                replacements[(old, old.SecondaryFace)] = new List<Use> { new Use(newEdge, true) };
                // Only unchanged edges are mapped back to their source edge so their source
                // pcurves can be reused.
                if (!endpointChanged) edges[newEdge] = old;
            }
            step = "support loops";
            foreach (var face in source.Faces)
            {
                var boundaries = new List<Edge[]> { face.OutlineEdges };
                for (int i = 0; i < face.HoleCount; i++) boundaries.Add(face.HoleEdges(i));
                loops[face] = new List<List<Use>>();
                foreach (var boundary in boundaries)
                {
                    var oldLoop = new List<Use>();
                    foreach (var old in boundary)
                    {
                        // Copies the uses because Reverse flips Forward in place and the same
                        // replacement list serves both faces of an edge.
                        var replacement = replacements[(old, face)].Select(u => new Use(u.Edge, u.Forward)).ToList();
                        if (!old.Forward(face)) Reverse(replacement);
                        oldLoop.AddRange(replacement);
                    }
                    // The plane's uses stay unordered and possibly split into several rings;
                    // SplitPlane sorts them out.
                    if (face == plane) loops[face].Add(oldLoop);
                    else
                    {
                        var loop = new List<Use>();
                        for (int i = 0; i < oldLoop.Count; i++)
                        {
                            var use = oldLoop[i];
                            var next = oldLoop[(i + 1) % oldLoop.Count];
                            loop.Add(use);
                            // A gap appears where neighboring edges now end at different moved
                            // vertices, e.g. the side face's plane edge ends at OnPlane while its
                            // cap circle ends at CapSide; exactly one extra edge of this face must
                            // join them.
                            if (use.End != next.Start)
                            {
                                Edge bridge = extra.TryGetValue(face, out var local)
                                    ? local.SingleOrDefault(e => e.Vertex1 == use.End && e.Vertex2 == next.Start || e.Vertex2 == use.End && e.Vertex1 == next.Start)
                                    : null;
                                Check(bridge != null, "unmatched support loop");
                                loop.Add(new Use(bridge, bridge.Vertex1 == use.End));
                            }
                        }
                        loops[face].Add(loop);
                    }
                }
            }
            SplitPlane(plane, loops, originalSurfaces, originalFaces);

            step = "shared topology";
            // One fresh face per key of originalSurfaces, which now holds the source faces, both
            // rounded end faces, the strip and any extra plane pieces.
            var replacementFaces = originalSurfaces.Keys.ToDictionary(f => f, f => Face.Construct());
            foreach (var item in loops)
            {
                var oldFace = item.Key; var newFace = replacementFaces[oldFace]; var surface = originalSurfaces[oldFace];
                // The strip and the rounded end faces have no surface yet, so the strip gets this
                // fixed rectangle and the end faces the unit rectangle for periodic adjustment.
                var profileBounds = ReferenceEquals(oldFace, stripFace) ? new BoundingRect(-Math.PI, Math.PI, Math.PI, 2 * Math.PI) : oldFace.Surface != null ? oldFace.GetUVBounds() : BoundingRect.UnitBoundingRect;
                foreach (var loop in item.Value)
                {
                    var curves = new List<ICurve2D>();
                    foreach (var use in loop)
                    {
                        ICurve2D p;
                        // Every pcurve is first brought into the 3D edge's direction: stored
                        // contacts already are, source pcurves are flipped if the source edge ran
                        // backward in its face, and projections follow the 3D curve.
                        if (contacts.TryGetValue((use.Edge, oldFace), out var contact)) p = contact.Clone();
                        else if (edges.TryGetValue(use.Edge, out var originalEdge))
                        {
                            var originalFace = originalFaces[oldFace];
                            var pcurve = originalEdge.Curve2D(originalFace);
                            if (pcurve is ProjectedCurve) p = surface.GetProjectedCurve(use.Edge.Curve3D, FitTol);
                            else { p = pcurve.Clone(); if (!originalEdge.Forward(originalFace)) p.Reverse(); }
                        }
                        else p = surface.GetProjectedCurve(use.Edge.Curve3D, FitTol);
                        Check(p != null, "missing pcurve");
                        if (surface.IsUPeriodic || surface.IsVPeriodic) SurfaceHelper.AdjustPeriodic(surface, profileBounds, p);
                        if (!use.Forward) p.Reverse();
                        curves.Add(p);
                    }
                    // For new non-planar faces the loop orientation is not known, so a sampled
                    // shoelace sum (17 points per curve) decides it and a negative sum reverses
                    // the loop, its curves and each curve.
                    if (oldFace.Surface == null && !(surface is PlaneSurface))
                    {
                        double signedArea = 0;
                        var previous = curves[curves.Count - 1].EndPoint;
                        foreach (var curve in curves)
                            for (int i = 0; i <= 16; i++)
                            {
                                var p = curve.PointAt(i / 16.0);
                                signedArea += previous.x * p.y - previous.y * p.x;
                                previous = p;
                            }
                        if (signedArea < 0)
                        {
                            Reverse(loop);
                            curves.Reverse();
                            foreach (var curve in curves) curve.Reverse();
                        }
                    }
                    for (int i = 0; i < loop.Count; i++)
                    {
                        var use = loop[i];
                        // The first face to use an edge becomes its primary face, the second its
                        // secondary; a third use is rejected.
                        if (use.Edge.PrimaryFace == null) use.Edge.SetPrimary(newFace, curves[i], use.Forward);
                        else if (use.Edge.SecondaryFace == null) use.Edge.SetSecondary(newFace, curves[i], use.Forward);
                        else throw new InvalidOperationException("nonmanifold edge");
                    }
                }
                newFace.Set(surface, item.Value[0].Select(u => u.Edge).ToArray(), item.Value.Skip(1).Select(l => l.Select(u => u.Edge).ToArray()).ToArray(), false, true);
                newFace.CopyAttributes(oldFace);
            }
            step = "validation";
            var shell = Shell.MakeShell(replacementFaces.Values.ToArray(), false);
            shell.CopyAttributes(source);
            // Replacement faces are fresh objects.  Rebind source-derived CAD
            // dependencies after topology is complete but before validation.
            shell.RebindTopologyOwners();
            shell.UserData.Add("RalveLin.Fillet.OpenBossRoot", true);
            // Every edge must have two faces and be used in opposite directions by them.
            Check(shell.Edges.All(e => e.SecondaryFace != null && e.Forward(e.PrimaryFace) != e.Forward(e.SecondaryFace)), "edge ownership");
            Check(shell.CheckConsistency(), "shell consistency");
            Check(BRepOffsetTrim.ValidateShellCandidate(shell, Tol, "rounded boss ends", null, out var report), "invalid shell: " + report);
            result = shell; return true;
            }
            catch (Exception ex) when (!(ex is OutOfMemoryException || ex is System.Threading.ThreadAbortException)) { Trace(step + ": " + ex.Message); return false; }
        }

        /// <summary>
        /// Cuts the plane face along the tangent circle where that circle crosses other plane
        /// edges, lifts the crossed parts onto the torus on the adjoining walls, and closes the
        /// strip's loop from the resulting edges.
        /// </summary>
        private static void TrimPlaneBoundary(Face plane, Edge root, End[] ends, Edge tangent, Face strip,
            GeoPoint origin, GeoVector normal, double R, double r, Dictionary<(Edge, Face), List<Use>> replacements,
            Dictionary<Vertex, Vertex> vertices, Dictionary<Face, List<List<Use>>> loops)
        {
            // The central tangent extends into the planar cap.  Consumed circular
            // edges may intersect elsewhere on the same supporting plane, and the
            // tangent may cross non-circular or nonconvex finite supports.  Use true
            // CAD pcurve intersections instead of ClosestParameter or circular tests.
            var tangentCurve = plane.Surface.GetProjectedCurve(tangent.Curve3D, FitTol);
            var points = new List<(double th, Edge edge, double pe, Vertex shared)>();
            foreach (var old in plane.Edges.Where(e => e != root && !ends.Any(end => end.PlaneEdge == e)))
            {
                var oldCurve = plane.Surface.GetProjectedCurve(old.Curve3D, FitTol);
                foreach (var hit in tangentCurve.Intersect(oldCurve))
                {
                    // Hits at the ends of the tangent circle, where it meets the end plane edges,
                    // and hits outside the other curve's parameter range are ignored; a hit at the
                    // other curve's own endpoint aborts.
                    if (hit.par1 <= 1e-8 || hit.par1 >= .99999999 || hit.par2 < 0 || hit.par2 > 1) continue;
                    Check(hit.par2 > 1e-8 && hit.par2 < .99999999, "plane tangent consumes boundary vertex");
                    points.Add((hit.par1, old, hit.par2, new Vertex(tangent.Curve3D.PointAt(hit.par1))));
                }
            }
            if (points.Count == 0)
            {
                for (int i = 1; i < 64; i++) Check(plane.Area.Contains(plane.Surface.PositionOf(tangent.Curve3D.PointAt(i / 64.0)), true), "unsupported finite plane trim");
                return;
            }
            points.Sort((a, b) => a.th.CompareTo(b.th));
            // Crossings must come in pairs and be distinct along the tangent circle.
            Check(points.Count % 2 == 0 && points.Zip(points.Skip(1), (a, b) => b.th - a.th).All(d => d > 1e-8), "tangent plane boundary contact");
            var newPlaneLoop = new List<Use>();
            // Splits the tangent circle at the sorted crossings; only pieces whose midpoint lies
            // inside the plane face stay as plane boundary.
            var bounds = new[] { 0.0 }.Concat(points.Select(c => c.th)).Concat(new[] { 1.0 }).ToArray();
            var contacts = new[] { tangent.Vertex1 }.Concat(points.Select(c => c.shared)).Concat(new[] { tangent.Vertex2 }).ToArray();
            Edge Piece(ICurve original, double a, double b, Vertex va, Vertex vb)
            {
                var curve = original.Clone(); curve.Trim(a, b); return new Edge(curve, va, vb);
            }
            for (int i = 0; i < bounds.Length - 1; i++)
            {
                var curve = tangent.Curve3D;
                var middle = plane.Surface.PositionOf(curve.PointAt((bounds[i] + bounds[i + 1]) / 2));
                if (plane.Area.Contains(middle, true)) newPlaneLoop.Add(new Use(Piece(curve, bounds[i], bounds[i + 1], contacts[i], contacts[i + 1]), true));
            }
            var newWalls = new List<Edge>();
            var consumed = plane.Edges.Where(e => e != root && !ends.Any(end => end.PlaneEdge == e)).ToArray();
            foreach (var old in consumed)
            {
                var hits = points.Where(c => c.edge == old).OrderBy(c => c.pe).ToArray();
                var parameters = new[] { 0.0 }.Concat(hits.Select(c => c.pe)).Concat(new[] { 1.0 }).ToArray();
                // Marks each segment of a crossed edge whose midpoint lies in the band swept by
                // the torus between radii R and R + r.
                bool[] holeSide = Enumerable.Range(0, parameters.Length - 1).Select(i => InsideTangent(old.Curve3D.PointAt((parameters[i] + parameters[i + 1]) / 2))).ToArray();
                if (!holeSide.Any(b => b)) continue;
                var wall = old.OtherFace(plane);
                var wallSurface = wall.Surface;
                // A linear extrusion of a circle along its own axis is taken in canonical form so
                // it can pass the axial cylinder test.
                if (wallSurface is SurfaceOfLinearExtrusion extrusion && extrusion.BasisCurve is Ellipse circle && circle.IsCircle &&
                    Precision.SameDirection(extrusion.Direction, circle.Plane.Normal, false))
                {
                    wallSurface = extrusion.GetCanonicalForm(Tol);
                }
                // The wall must be vertical to the plane: a plane whose normal is perpendicular to
                // it or a cylinder whose axis is parallel to it.
                bool axialWall = wallSurface is PlaneSurface planar && Math.Abs(planar.Normal.Normalized * normal) < 1e-8 ||
                    wallSurface is CylindricalSurface wallCylinder && Precision.SameDirection(wallCylinder.Axis, normal, false);
                Check(axialWall, "non-axial plane boundary wall");
                // Endpoints inside the band are lifted onto the torus; crossing points are shared
                // with the tangent circle pieces.
                var oldVertices = new[] { TrimmedVertex(old.Vertex1) }.Concat(hits.Select(c => c.shared)).Concat(new[] { TrimmedVertex(old.Vertex2) }).ToArray();
                var holeUses = new List<Use>();
                var strippedUses = new List<Use>();
                for (int i = 0; i < holeSide.Length; i++)
                {
                    Edge newEdge;
                    if (holeSide[i])
                    {
                        GeoPoint Contact(double s)
                        {
                            var p = old.Curve3D.PointAt(parameters[i] + s * (parameters[i + 1] - parameters[i]));
                            return TangentPoint(p);
                        }
                        // Inside segments are replaced on the wall by a fitted curve following the
                        // torus surface above the original segment.
                        newEdge = new Edge(FitCurve(Contact), oldVertices[i], oldVertices[i + 1]);
                        newWalls.Add(newEdge);
                    }
                    else
                    {
                        newEdge = Piece(old.Curve3D, parameters[i], parameters[i + 1], oldVertices[i], oldVertices[i + 1]);
                        holeUses.Add(new Use(newEdge, true));
                    }
                    strippedUses.Add(new Use(newEdge, true));
                }
                // The plane keeps only the outside pieces; the wall keeps all pieces in order,
                // with inside ones lifted.
                replacements[(old, plane)] = holeUses;
                replacements[(old, wall)] = strippedUses;
            }
            replacements[(root, plane)] = newPlaneLoop;
            // The central boundary contains endpoints of each tangent-cap wall.  Close
            // it in topological order instead of trusting either the clone order or the
            // source loop's existing orientation.
            var candidates = loops[strip][0].Where(u => u.Edge != tangent).Select(u => u.Edge).Concat(newPlaneLoop.Select(u => u.Edge)).Concat(newWalls).ToList();
            var orderedLoop = new List<Use> { new Use(candidates[0], true) };
            candidates.RemoveAt(0);
            while (candidates.Count > 0)
            {
                var end = orderedLoop[orderedLoop.Count - 1].End;
                var next = candidates.Where(e => e.Vertex1 == end || e.Vertex2 == end).ToArray();
                // Each step must find exactly one unused edge touching the current end vertex; it
                // is used forward when its Vertex1 is that vertex.
                Check(next.Length == 1, "ambiguous torus rim"); orderedLoop.Add(new Use(next[0], next[0].Vertex1 == end)); candidates.Remove(next[0]);
            }
            Check(orderedLoop[orderedLoop.Count - 1].End == orderedLoop[0].Start, "open torus rim");
            loops[strip] = new List<List<Use>> { orderedLoop };
            Trace("finite wall trims=" + newWalls.Count);

            Vertex TrimmedVertex(Vertex v)
            {
                // Cached in the shared vertices map so the main loop's VertexFor reuses the lifted
                // vertex for the wall's other edges.
                if (!vertices.TryGetValue(v, out var replacement)) vertices[v] = replacement = new Vertex(InsideTangent(v.Position) ? TangentPoint(v.Position) : v.Position);
                return replacement;
            }

            bool InsideTangent(GeoPoint point)
            {
                GeoVector offset = point - origin;
                // In the band means on the plane, strictly between radius R and R + r, and
                // radially below a point of the trimmed tangent circle.
                if (Math.Abs(offset * normal) > Tol) return false;
                double distance = offset.Length;
                if (distance <= R + Tol || distance >= R + r - Tol) return false;
                return tangent.Curve3D.DistanceTo(origin + (R + r) * offset.Normalized) < Tol;
            }

            GeoPoint TangentPoint(GeoPoint p)
            {
                double depth = R + r - (p - origin).Length;
                Check(depth >= -1e-6 && depth < r - Tol, "side reaches boss tangent");
                // Height of the torus above a plane point at distance R + r − depth from the axis:
                // r − √(r² − depth²). Example r = 5, depth = 3 gives a lift of 1.
                return p + (r - Math.Sqrt(Math.Max(0, r * r - depth * depth))) * normal;
            }
        }

        /// <summary>
        /// Groups the plane's unordered uses into closed rings, treats rings with positive sampled
        /// area as outlines and negative ones as holes, and makes one face per outline.
        /// </summary>
        private static void SplitPlane(Face plane, Dictionary<Face, List<List<Use>>> loops, Dictionary<Face, ISurface> surfaces, Dictionary<Face, Face> originals)
        {
            var remaining = loops[plane].SelectMany(l => l).ToList();
            var components = new List<(List<Use> ring, Border border, double area)>();
            while (remaining.Count > 0)
            {
                var ring = new List<Use> { remaining[0] }; remaining.RemoveAt(0);
                // Follows Start to End; each step must find exactly one continuing use.
                while (ring[ring.Count - 1].End != ring[0].Start)
                {
                    var next = remaining.Where(u => u.Start == ring[ring.Count - 1].End).ToArray(); Check(next.Length == 1, "ambiguous plane component");
                    ring.Add(next[0]); remaining.Remove(next[0]);
                }
                var curves = ring.Select(u => { var c = plane.Surface.GetProjectedCurve(u.Edge.Curve3D, FitTol); if (!u.Forward) c.Reverse(); return c; }).ToArray();
                double area = 0; var prev = curves[curves.Length - 1].EndPoint;
                // Shoelace sum over 65 samples per curve; its sign gives the ring's orientation.
                foreach (var curve in curves) for (int j = 0; j <= 64; j++) { var p = curve.PointAt(j / 64.0); area += prev.x * p.y - prev.y * p.x; prev = p; }
                Check(Math.Abs(area) > 1e-12, "zero plane component");
                var border = Border.FromOrientedList(curves);
                Check(border != null, "disconnected plane component");
                components.Add((ring, border, area));
            }
            var outlines = components.Where(c => c.area > 0).ToArray();
            Check(outlines.Length > 0, "no plane outline");
            var assigned = new HashSet<List<Use>>();
            for (int i = 0; i < outlines.Length; i++)
            {
                // The first outline keeps the plane's key; further outlines get new faces with a
                // cloned plane surface, mapped back to the plane for pcurve reuse.
                var newFace = i == 0 ? plane : Face.Construct();
                if (i != 0) { newFace.CopyAttributes(plane); surfaces[newFace] = plane.Surface.Clone(); originals[newFace] = plane; }
                loops[newFace] = new List<List<Use>> { outlines[i].ring };
                foreach (var hole in components.Where(c => c.area < 0))
                    if (outlines[i].border.GetPosition(plane.Surface.PositionOf(hole.ring[0].Start.Position)) == Border.Position.Inside)
                    {
                        Check(assigned.Add(hole.ring), "ambiguous hole owner");
                        loops[newFace].Add(hole.ring);
                    }
            }
            Check(assigned.Count == components.Count(c => c.area < 0), "orphan plane hole");
            Trace("remaining plane components=" + outlines.Length);
        }

        /// <summary>
        /// Failures throw so TryCreate's catch turns them into a traced false.
        /// </summary>
        private static void Check(bool condition, string reason) { if (!condition) throw new InvalidOperationException(reason); }
        /// <summary>
        /// Reverses the traversal in place, flipping each use's direction as well as the order.
        /// </summary>
        private static void Reverse(List<Use> loop) { loop.Reverse(); foreach (var u in loop) u.Forward = !u.Forward; }

        /// <summary>
        /// Per arc vertex: the old edges and faces around it, the local frame, and the new vertices
        /// and edges of its rounded end.
        /// </summary>
        private sealed class End
        {
            internal Vertex Old; internal Face Side, Cap; internal Edge PlaneEdge, BossCap, SideCap;
            internal CylindricalSurface Cylinder; internal GeoVector Radial, Along; internal Vertex OnPlane, OnBoss, CapBoss, CapSide;
            internal Edge Cross, BossContact, SideContact, CapArc;
        }

        /// <summary>
        /// One traversal of an edge in a loop; Start and End follow the direction.
        /// </summary>
        private sealed class Use
        {
            internal Edge Edge; internal bool Forward;
            internal Use(Edge e, bool f = true) { Edge = e; Forward = f; }
            internal Vertex Start => Forward ? Edge.Vertex1 : Edge.Vertex2;
            internal Vertex End => Forward ? Edge.Vertex2 : Edge.Vertex1;
        }

        /// <summary>
        /// Arc from start to end around center, sweeping the angle between them, which is at most
        /// π; y is a perpendicular of the same length as a on the side of end.
        /// </summary>
        private static Ellipse CircleArc(GeoPoint center, GeoPoint start, GeoPoint end)
        {
            var a = start - center; var b = end - center;
            var y = (a.Length * ((a ^ b).Normalized ^ a).Normalized);
            var result = Ellipse.Construct();
            result.SetEllipseArcCenterAxis(center, a, y, 0, Math.Acos(Math.Clamp(a.Normalized * b.Normalized, -1, 1)));
            return result;
        }

        /// <summary>
        /// Interpolates a degree-5 B-spline through count + 1 uniform samples for count 16 up to
        /// 256, accepting the first whose deviation at four times as many points stays below
        /// FitTol.
        /// </summary>
        private static BSpline FitCurve(Func<double, GeoPoint> point)
        {
            for (int count = 16; count <= 256; count *= 2)
            {
                var parameters = Enumerable.Range(0, count + 1).Select(i => (double)i / count).ToArray();
                var curve = BSpline.Construct();
                Check(curve.ThroughPoints(parameters.Select(point).ToArray(), 5, false, parameters), "curve interpolation");
                if (Enumerable.Range(0, 4 * count + 1).All(i => (curve.PointAt(i / (4.0 * count)) | point(i / (4.0 * count))) < FitTol)) return curve;
            }
            throw new InvalidOperationException("curve accuracy");
        }

        /// <summary>
        /// Tensor-product interpolation: one degree-5 row per v sample, then columns through
        /// matching row poles, for count 8 up to 64. The first row and column supply knots for all,
        /// relying on equal parameters and degree; weights are 1.
        /// </summary>
        private static NurbsSurface FitSurface(Func<double, double, GeoPoint> point)
        {
            for (int count = 8; count <= 64; count *= 2)
            {
                var parameters = Enumerable.Range(0, count + 1).Select(i => (double)i / count).ToArray();
                var rows = parameters.Select(v => { var c = BSpline.Construct(); Check(c.ThroughPoints(parameters.Select(u => point(u, v)).ToArray(), 5, false, parameters), "surface rows"); return c; }).ToArray();
                var columns = Enumerable.Range(0, rows[0].Poles.Length).Select(i => { var c = BSpline.Construct(); Check(c.ThroughPoints(rows.Select(r => r.Poles[i]).ToArray(), 5, false, parameters), "surface columns"); return c; }).ToArray();
                var poles = new GeoPoint[columns.Length, columns[0].Poles.Length]; var weights = new double[poles.GetLength(0), poles.GetLength(1)];
                for (int i = 0; i < poles.GetLength(0); i++) for (int j = 0; j < poles.GetLength(1); j++) { poles[i, j] = columns[i].Poles[j]; weights[i, j] = 1; }
                var surface = new NurbsSurface(poles, weights, rows[0].Knots, columns[0].Knots, rows[0].Multiplicities, columns[0].Multiplicities, 5, 5, false, false);
                double residual = 0; for (int i = 0; i <= 4 * count; i++) for (int j = 0; j <= 4 * count; j++) residual = Math.Max(residual, surface.PointAt(new GeoPoint2D(i / (4.0 * count), j / (4.0 * count))) | point(i / (4.0 * count), j / (4.0 * count)));
                Trace("rolling surface n=" + count + " residual=" + residual);
                if (residual < FitTol) return surface;
            }
            throw new InvalidOperationException("surface accuracy");
        }

        /// <summary>
        /// Meshes only the tagged toroidal face without holes whose v range is exactly π/2, as a
        /// grid of columns from the bottom v to a boundary curve Y(u).
        /// </summary>
        internal static bool TryTriangulate(Face face, double precision, out GeoPoint2D[] uv, out GeoPoint[] points, out int[] indices)
        {
            uv = null; points = null; indices = null;
            if (!face.UserData.ContainsData("RalveLin.Fillet.RoundedBossEnd") || !(face.Surface is ToroidalSurface torus) || face.HoleCount != 0) return false;
            try
            {
                var bounds = face.GetUVBounds();
                double low = bounds.Bottom; double high = bounds.Top;
                if (Math.Abs(high - low - Math.PI / 2) > Tol) return false;
                // Keeps boundary pcurves that vary in u and are not the straight line at the
                // bottom v; each must be strictly monotone in u over 32 samples.
                var lower = face.Edges.Select(e => e.Curve2D(face)).Where(c => Math.Abs(c.StartPoint.x - c.EndPoint.x) > 1e-8 && !(Math.Abs(c.StartPoint.y - low) < Tol && Math.Abs(c.EndPoint.y - low) < Tol)).ToArray();
                if (lower.Length == 0) return false;
                foreach (var curve in lower) { var sign = Math.Sign(curve.EndPoint.x - curve.StartPoint.x); if (Enumerable.Range(0, 32).Any(i => sign * (curve.PointAt((i + 1) / 32.0).x - curve.PointAt(i / 32.0).x) <= 0)) return false; }
                // Finds the kept curve spanning u and bisects its parameter 40 times for the point
                // with that u, returning its v.
                double Y(double u)
                {
                    var curve = lower.FirstOrDefault(c => u >= Math.Min(c.StartPoint.x, c.EndPoint.x) - 1e-9 && u <= Math.Max(c.StartPoint.x, c.EndPoint.x) + 1e-9);
                    Check(curve != null, "missing display boundary");
                    if (Math.Abs(u - curve.StartPoint.x) < 1e-10) return curve.StartPoint.y; if (Math.Abs(u - curve.EndPoint.x) < 1e-10) return curve.EndPoint.y;
                    double a = 0, b = 1; bool increasing = curve.EndPoint.x > curve.StartPoint.x;
                    for (int i = 0; i < 40; i++) { double c = (a + b) / 2; bool left = curve.PointAt(c).x < u; if (left == increasing) a = c; else b = c; }
                    return curve.PointAt((a + b) / 2).y;
                }
                double tolerance = Math.Max(precision, Tol);
                // Counts aim for a sagitta near tolerance/2: an angular step Δ on radius ρ
                // deviates about ρΔ²/8.
                int nu = Math.Max(8, (int)Math.Ceiling(bounds.Width * Math.Sqrt((torus.MajorRadius + torus.MinorRadius) / (4 * tolerance))));
                int nv = Math.Max(8, (int)Math.Ceiling((high - low) * Math.Sqrt(torus.MinorRadius / (4 * tolerance))));
                // Up to five tries, each doubling both counts after a failed check, while the
                // estimated vertex count stays under 200000.
                for (int attempt = 0; attempt < 5 && (long)(nu + lower.Length * 2 + 1) * (nv + 1) < 200000; nv *= 2)
                {
                    // Curve endpoints are inserted as extra columns so the top edge of the grid
                    // follows the boundary breaks; near-duplicate columns are removed.
                    var xs = Enumerable.Range(0, nu + 1).Select(i => bounds.Left + bounds.Width * i / nu).Concat(lower.SelectMany(c => new[] { c.StartPoint.x, c.EndPoint.x })).OrderBy(u => u).ToList();
                    for (int i = xs.Count - 1; i > 0; i--) if (xs[i] - xs[i - 1] < 1e-9) xs.RemoveAt(i);
                    var ys = xs.Select(Y).ToArray();
                    int columns = xs.Count;
                    var localUV = new GeoPoint2D[columns * (nv + 1)]; var localPoints = new GeoPoint[localUV.Length]; var localIndices = new List<int>();
                    for (int row = 0; row <= nv; row++) for (int column = 0; column < columns; column++)
                        {
                            int index = row * columns + column; localUV[index] = new GeoPoint2D(xs[column], low + (ys[column] - low) * row / nv);
                            localPoints[index] = torus.PointAt(localUV[index]);
                        }
                    bool good = true;
                    void Triangle(int a, int b, int c)
                    {
                        GeoPoint p = localPoints[a], q = localPoints[b], rr = localPoints[c]; var center = new GeoPoint((p.x + q.x + rr.x) / 3, (p.y + q.y + rr.y) / 3, (p.z + q.z + rr.z) / 3);
                        var normal = (q - p) ^ (rr - p); var uvCenter = new GeoPoint2D(localUV[a], localUV[b], localUV[c]);
                        // A triangle fails if degenerate, if its normal differs from the surface
                        // normal by more than about 5.7°, or if its centroid is farther than the
                        // tolerance from the surface.
                        if (normal.IsNullVector() || normal.Normalized * torus.GetNormal(uvCenter).Normalized < .995 || (center | torus.PointAt(uvCenter)) > tolerance) good = false;
                        localIndices.Add(a); localIndices.Add(b); localIndices.Add(c);
                    }
                    for (int row = 0; row < nv; row++) for (int column = 0; column < columns - 1; column++)
                        {
                            int a = row * columns + column, b = a + 1, c = a + columns, d = c + 1;
                            Triangle(a, b, d); Triangle(a, d, c);
                        }
                    if (good) { uv = localUV; points = localPoints; indices = localIndices.ToArray(); return true; }
                    attempt++;
                    nu *= 2;
                }
            }
            catch (Exception ex) when (!(ex is OutOfMemoryException || ex is System.Threading.ThreadAbortException)) { Trace("mesh: " + ex.Message); return false; }
            return false;
        }

        /// <summary>
        /// Writes to standard error only when the environment variable is set to exactly "1".
        /// </summary>
        private static void Trace(string message)
        {
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
                Console.Error.WriteLine("[RoundedEndBossFillet] " + message);
        }
    }
}
