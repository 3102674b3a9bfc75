/*
 * Replaces a rectangular planar end face, whose two straight opposite rims lie exactly 2 * radius
 * apart, with a half-cylinder of that radius that is tangent to the two planar faces beside those
 * rims. AreFullRectangularEndRims is the geometric test for such a pair of rims.
 * TryRoundFullRectangularEndLocally splits a larger selection into such pairs and rounds them one
 * after another, finding each pair's edges again in the newest shell by their end points. For a
 * single pair it works on a clone: it checks the surrounding faces and edges, moves the end face's
 * vertices inward by radius, bends the two short rims into half-circles, turns the end face into a
 * cylinder and rebuilds the 2D trims of every face it touched. The result is kept only if topology
 * validation passes and the loss of volume matches the analytic value; any failed check ends in
 * null or in a call to Fail with a reason for the trace.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Two straight, equally long, parallel rims of one rectangular planar
        /// face that lie exactly 2 * radius apart.
        /// </summary>
        internal static bool AreFullRectangularEndRims(Edge first, Edge second, double radius)
        {
            // A null, repeated or non-line edge, or a radius that is not finite or is not above
            // eps, can never form a pair.
            if (first == null || second == null || ReferenceEquals(first, second) ||
                !(first.Curve3D is GeoObject.Line) || !(second.Curve3D is GeoObject.Line) ||
                !double.IsFinite(radius) || radius <= Precision.eps) return false;
            // The shared face is looked up only among the two faces of first. It must be a planar
            // four-sided face without holes, made only of lines, and it must also own second.
            // Without such a face the two edges are not rims of one rectangle.
            GeoObject.Face face = new[] { first.PrimaryFace, first.SecondaryFace }.FirstOrDefault(f =>
                f?.Surface is GeoObject.PlaneSurface && f.HoleCount == 0 &&
                f.OutlineEdges.Length == 4 && f.OutlineEdges.Contains(second) &&
                f.OutlineEdges.All(e => e.Curve3D is GeoObject.Line));
            if (face == null) return false;
            GeoVector axis = first.Curve3D.EndPoint - first.Curve3D.StartPoint;
            if (axis.Length <= Precision.eps) return false;
            // Measuring between the midpoints means both rims must be long enough to span one
            // width. For radius 1 the midpoints must be 2 apart within eps * 10.
            GeoVector gap = second.Curve3D.PointAt(0.5) - first.Curve3D.PointAt(0.5);
            // The gap must be 2 * radius, the gap must be perpendicular to first's direction, the
            // two lengths must be equal, and the directions must be parallel in either sense,
            // since the absolute value of the dot product is compared.
            return Math.Abs(gap.Length - 2.0 * radius) <= Precision.eps * 10.0 &&
                Math.Abs(gap * axis.Normalized) <= Precision.eps * 10.0 &&
                Math.Abs(first.Curve3D.Length - second.Curve3D.Length) <= Precision.eps * 10.0 &&
                Math.Abs(first.Curve3D.StartDirection.Normalized * second.Curve3D.StartDirection.Normalized) >= 0.9999999999;
        }

        /// <summary>
        /// Returns a new shell, or null when the selection is not a supported full rectangular end.
        /// The source shell is never edited; all changes are made on a clone.
        /// </summary>
        private static GeoObject.Shell TryRoundFullRectangularEndLocally(GeoObject.Shell source, Edge[] selected, double radius, Action<string> trace)
        {
            // With four, six or more distinct edges, the selection is paired first and each pair
            // is then rounded by a call back into this method with two edges. An odd count skips
            // this branch and is rejected by the two-edge check below.
            if (source != null && selected != null && selected.Length > 2 && selected.Length % 2 == 0 &&
                selected.Distinct().Count() == selected.Length && radius > Precision.eps)
            {
                var remaining = new HashSet<Edge>(selected);
                var caps = new List<Edge[]>();
                while (remaining.Count > 0)
                {
                    // Each edge taken from the set must have exactly one partner that passes the
                    // rim test. No partner, or two partners, makes the pairing ambiguous and the
                    // whole operation returns null.
                    var first = remaining.First();
                    var exact = remaining.Where(other => !ReferenceEquals(other, first) &&
                        AreFullRectangularEndRims(first, other, radius)).ToArray();
                    if (exact.Length != 1) return null;
                    caps.Add(new[] { first, exact[0] });
                    remaining.Remove(first);
                    remaining.Remove(exact[0]);
                }
                // Each round returns a new cloned shell, so the edges of later pairs no longer
                // belong to current. They are found again by their geometry.
                var current = source;
                foreach (var cap in caps)
                {
                    var mapped = new List<Edge>();
                    foreach (var original in cap)
                    {
                        // A line counts as a match when its end points equal those of the original
                        // in either direction, within eps. If an earlier pair moved one of those
                        // points, nothing matches and the call returns null.
                        var matches = current.Edges.Where(edge => edge.Curve3D is GeoObject.Line &&
                            ((edge.Curve3D.StartPoint.Distance(original.Curve3D.StartPoint) < Precision.eps &&
                              edge.Curve3D.EndPoint.Distance(original.Curve3D.EndPoint) < Precision.eps) ||
                             (edge.Curve3D.StartPoint.Distance(original.Curve3D.EndPoint) < Precision.eps &&
                              edge.Curve3D.EndPoint.Distance(original.Curve3D.StartPoint) < Precision.eps))).ToArray();
                        if (matches.Length != 1) return null;
                        mapped.Add(matches[0]);
                    }
                    current = TryRoundFullRectangularEndLocally(current, mapped.ToArray(), radius, trace);
                    if (current == null) return null;
                }
                return current;
            }
            // Two-edge case: a second null check, plus a check that the edges are distinct lines,
            // because the grouping branch was not entered.
            if (source == null || selected == null || selected.Length != 2 ||
                ReferenceEquals(selected[0], selected[1]) || radius <= Precision.eps ||
                selected.Any(e => !(e?.Curve3D is GeoObject.Line))) return null;
            // The end face is taken only from selected[0]'s faces. Unlike the rim test, this
            // lookup does not require the face to own selected[1].
            GeoObject.Face front = new[] { selected[0].PrimaryFace, selected[0].SecondaryFace }
                .FirstOrDefault(f => f?.Surface is GeoObject.PlaneSurface && f.HoleCount == 0 &&
                    f.OutlineEdges.Length == 4 && f.OutlineEdges.All(e => e.Curve3D is GeoObject.Line));
            if (front == null) return null;
            // The wider tolerance of eps * 100 is used for the geometric checks that follow.
            double tol = Precision.eps * 100.0;
            GeoVector axis = selected[0].Curve3D.EndPoint - selected[0].Curve3D.StartPoint;
            double height = axis.Length;
            if (height <= tol) return null;
            axis.Norm();
            GeoVector gap = selected[1].Curve3D.PointAt(0.5) - selected[0].Curve3D.PointAt(0.5);
            // These checks repeat the rim test against the normalized axis, except that the gap
            // length keeps the tighter tolerance of eps * 10.
            if (Math.Abs(gap.Length - 2.0 * radius) > Precision.eps * 10.0 || Math.Abs(gap * axis) > tol ||
                Math.Abs(selected[1].Curve3D.Length - height) > tol ||
                Math.Abs(selected[1].Curve3D.StartDirection.Normalized * axis) < 0.9999999999) return null;
            // The front face's other two edges are the rails that join the rims. They must be
            // perpendicular to the axis, so the face is a true rectangle.
            var frontLines = front.OutlineEdges.Where(e => !selected.Contains(e)).ToArray();
            if (frontLines.Any(e => Math.Abs(e.Curve3D.StartDirection.Normalized * axis) > tol)) return null;

            var map = new Dictionary<Edge, Edge>();
            var vertexMap = new Dictionary<Vertex, Vertex>();
            var faceMap = new Dictionary<GeoObject.Face, GeoObject.Face>();
            // The three maps link each source edge, vertex and face to its copy, so the checked
            // source edges can be looked up in the clone.
            var result = source.Clone(map, vertexMap, faceMap);
            if (!GeoObject.BRepDiagnostics.ValidateShellStrict(result, tol, out _))
                return Fail(trace, "invalid source topology");
            foreach (var face in result.Faces)
            {
                // Every face whose outer wire runs clockwise in its own parameter space is
                // accepted only if it is a planar four-sided face without holes, made of lines,
                // whose surface normal can be reversed. Any other face with a clockwise wire stops
                // the operation.
                bool outerClockwise = !Shapes.Border.CounterClockwise(
                    face.OutlineEdges.Select(e => e.Curve2D(face).Clone()).ToArray());
                if (outerClockwise)
                {
                    bool repaired = false;
                    if (face.Surface is GeoObject.PlaneSurface && face.HoleCount == 0 &&
                        face.OutlineEdges.Length == 4 &&
                        !face.OutlineEdges.Any(e => !(e.Curve3D is GeoObject.Line)))
                        repaired = face.IxviToReverseSurfaceNormalKeepingValidatedTopology(out _);
                    if (!repaired) return Fail(trace, "unsupported source wire orientation");
                }
            }
            // railFaces are the faces across the two selected rims, and supports are the faces
            // across the two rails, both taken in the clone.
            var front2 = faceMap[front];
            var localLines = selected.Select(e => map[e]).ToArray();
            var rails = frontLines.Select(e => map[e]).ToArray();
            var railFaces = localLines.Select(e => e.OtherFace(front2)).ToArray();
            var supports = rails.Select(e => e.OtherFace(front2)).ToArray();
            // The four neighbouring faces must be distinct planes, and each support must be a
            // four-sided face without holes.
            if (railFaces.Concat(supports).Distinct().Count() != 4 || railFaces.Concat(supports).Any(f => !(f?.Surface is GeoObject.PlaneSurface)) ||
                supports.Any(f => f.HoleCount != 0 || f.OutlineEdges.Length != 4))
                return null;

            // n is the front face's normal at an inner point. outward is its reverse, and the
            // vertex checks below require it to point along the lateral edges, away from the front
            // face.
            var n = front2.Surface.GetNormal(front2.Area.GetSomeInnerPoint()).Normalized;
            var outward = -n;
            if (Math.Abs(n * axis) > 1e-8 || Math.Abs(n * gap) > tol || supports.Any(f => f.OutlineEdges.Any(e => !(e.Curve3D is GeoObject.Line))))
                return null;
            // A plane's normal does not depend on the parameter, so the origin is enough. The rim
            // faces must face opposite ways, lie perpendicular to the front face, and support0
            // must point against gap. That places the two rim faces 2 * radius apart and facing
            // away from each other.
            var support0 = railFaces[0].Surface.GetNormal(GeoPoint2D.Origin).Normalized;
            var support1 = railFaces[1].Surface.GetNormal(GeoPoint2D.Origin).Normalized;
            if (support0 * support1 > -0.99999999 || Math.Abs(support0 * n) > 1e-8 || support0 * gap > -2.0 * radius + tol)
                return Fail(trace, "not opposite convex supports");

            var frontVertices = front2.Vertices;
            if (frontVertices.Length != 4) return null;
            // removedSet gathers every edge whose curve is replaced: the four front edges first,
            // then one lateral edge per corner.
            var removedSet = new HashSet<Edge>(front2.OutlineEdges);
            var collapsedEdges = new HashSet<Edge>();
            var tangentMap = new Dictionary<Vertex, Vertex>();
            foreach (var vertex in frontVertices)
            {
                // At each front corner exactly three edges must meet. Two of them are front edges;
                // the third, called lateral, must be a line leaving the corner along outward.
                var local = vertex.AllEdges.Distinct().Where(e => !ReferenceEquals(e.OtherFace(front2), front2)).ToArray();
                var lateral = local.Where(e => !removedSet.Contains(e)).ToArray();
                if (local.Length != 3 || lateral.Length != 1 || !(lateral[0].Curve3D is GeoObject.Line)) return null;
                var tangent = lateral[0];
                var far = tangent.Vertex1 == vertex ? tangent.Vertex2.Position : tangent.Vertex1.Position;
                var v = far - vertex.Position;
                if (v.Normalized * outward < 0.99999999) return Fail(trace, "end cap does not extend past tangent rail");
                // A lateral edge that is exactly radius long would shrink to a point. It is marked
                // as collapsed, and its corner is later merged into the edge's far vertex. A
                // lateral edge shorter than radius cannot take the cylinder and is rejected.
                if (v.Length <= radius + tol)
                {
                    if (Math.Abs(v.Length - radius) > Precision.eps) return Fail(trace, "end cap does not reach the tangent rail exactly");
                    var matchedVertex = tangent.OtherVertex(vertex);
                    // Two corners merged into one far vertex, or into another front corner, would
                    // break the topology.
                    if (frontVertices.Contains(matchedVertex) || tangentMap.ContainsValue(matchedVertex)) return null;
                    tangentMap.Add(vertex, matchedVertex);
                    collapsedEdges.Add(tangent);
                }
                removedSet.Add(tangent);
            }
            // Four front edges plus four distinct lateral edges give exactly eight. A lateral edge
            // shared by two corners leaves fewer.
            if (removedSet.Count != 8) return null;

            // Each rim moves by radius along outward. That shifted line is where the cylinder
            // meets the rim face.
            var shift = radius * outward;
            foreach (var i in new[] { 0, 1 })
            {
                var line = GeoObject.Line.TwoPoints(
                    localLines[i].Curve3D.StartPoint + shift,
                    localLines[i].Curve3D.EndPoint + shift);
                // The shifted rim must lie inside its rim face and must not cut, in parameter
                // space, any edge of that face that stays as it is.
                if (!FaceContainsPoint3D(railFaces[i], line.PointAt(0.5), tol))
                    return Fail(trace, "tangent rail outside support");
                var projected = railFaces[i].Surface.GetProjectedCurve(line, 0.0);
                foreach (var edge in railFaces[i].AllEdges.Where(edge => !removedSet.Contains(edge)))
                {
                    var intersections = projected.Intersect(edge.Curve2D(railFaces[i]));
                    // Hits at the very ends of the projected line are ignored, because that is
                    // where it meets the lateral edges it touches.
                    if (intersections.Any(ip => ip.par1 > 1e-8 && ip.par1 < 0.99999999 && ip.par2 >= 0.0 && ip.par2 <= 1.0))
                        return Fail(trace, "tangent rail crosses another boundary");
                }
            }

            // The volume before the change is taken here, for the analytic check at the end.
            double before = Math.Abs(result.Volume(tol));
            // The old corner positions are stored before any vertex moves, because Shifted tests
            // points against them.
            var oldPositions = frontVertices.ToDictionary(v => v, v => v.Position);
            foreach (var edge in removedSet.Where(edge => !collapsedEdges.Contains(edge)))
            {
                var old = edge.Curve3D;
                GeoObject.ICurve replacement;
                // A rail becomes a half-ellipse with both semi-axes equal to radius, so it is a
                // half-circle. Its center is the rail midpoint moved by shift. At parameter pi / 2
                // it reaches center + radius * n, which is the old rail midpoint, so the arc
                // touches the old front plane. This relies on the rail being 2 * radius long.
                if (rails.Contains(edge))
                {
                    var center = MidPoint(old.StartPoint, old.EndPoint) + shift;
                    var arc = GeoObject.Ellipse.Construct();
                    arc.SetEllipseArcCenterAxis(center, old.StartPoint + shift - center, radius * n, 0.0, Math.PI);
                    replacement = arc;
                }
                else replacement = GeoObject.Line.TwoPoints(Shifted(old.StartPoint), Shifted(old.EndPoint));
                if (replacement is GeoObject.IGeoObject newObject) newObject.CopyAttributes(old as GeoObject.IGeoObject);
                edge.Curve3D = replacement;
            }
            // The front vertices are moved only after all curves are rebuilt, so that Shifted
            // still compares against the unmoved positions.
            foreach (var v in frontVertices) v.Position = oldPositions[v] + shift;
            // Every edge that met a merged corner, other than the collapsed edge, is reconnected
            // to that edge's far vertex.
            foreach (var item in tangentMap)
            {
                foreach (var edge in item.Key.AllEdges.ToArray())
                {
                    if (!collapsedEdges.Contains(edge)) edge.ReplaceVertex(item.Key, item.Value);
                }
            }

            // After the rails are replaced, their start and end are the shifted corners. Their
            // midpoint is therefore the arc center, which lies on the cylinder axis along the rim
            // direction.
            var h = MidPoint(rails[0].Curve3D.StartPoint, rails[0].Curve3D.EndPoint);
            var surface = new GeoObject.CylindricalSurface(h, radius * n, radius * (axis ^ n), axis);
            // Every face bordering a replaced edge needs new 2D trims. Only the front face also
            // gets a new surface.
            var touched = new HashSet<GeoObject.Face>(removedSet.SelectMany(e => new[] { e.PrimaryFace, e.SecondaryFace }));
            foreach (var face in touched)
            {
                GeoObject.ISurface selection = face == front2 ? surface : face.Surface;
                var outer = face.OutlineEdges.Where(e => !collapsedEdges.Contains(e)).ToArray();
                if (outer.Length < 2) return Fail(trace, "collapsed cap has no boundary");
                ICurve2D previous = null;
                foreach (var edge in outer)
                {
                    // Replaced edges are projected again onto the face's surface. Edges that were
                    // kept reuse a copy of their existing 2D curve, and are reversed only when the
                    // edge was replaced.
                    ICurve2D curve = removedSet.Contains(edge)
                        ? selection.GetProjectedCurve(edge.Curve3D, 0.0)
                        : edge.Curve2D(face).Clone();
                    bool forward = edge.Forward(face);
                    if (removedSet.Contains(edge) && !forward) curve.Reverse();
                    // On the periodic cylinder each projected curve is moved to the parameter
                    // period where the previous curve ended, so the front wire stays connected.
                    if (face == front2 && previous != null)
                        GeoObject.SurfaceHelper.AdjustPeriodicStartPoint(selection, previous.EndPoint, curve);
                    if (edge.PrimaryFace == face) edge.SetPrimary(face, curve, forward);
                    else edge.SetSecondary(face, curve, forward);
                    previous = curve;
                }
                // The rebuilt outer wire must run counterclockwise, the same rule applied to the
                // source faces above.
                if (!Shapes.Border.CounterClockwise(outer.Select(e => e.Curve2D(face).Clone()).ToArray()))
                    return Fail(trace, "replacement outer wire is clockwise");
                var holes = Enumerable.Range(0, face.HoleCount).Select(face.HoleEdges).ToArray();
                face.Set(selection, outer, holes, false, true);
                face.InvalidateSecondaryData();
            }
            // Collapsed edges have already been taken out of every outer wire, so here they are
            // only detached from their faces.
            foreach (var edge in collapsedEdges)
            {
                var primary = edge.PrimaryFace; var secondary = edge.SecondaryFace;
                edge.DisconnectFromFace(primary);
                if (secondary != null) edge.DisconnectFromFace(secondary);
            }
            // Cached edges are cleared before validation, so the check sees the new topology.
            result.ClearEdgeCache();
            if (result.OpenEdgesExceptPoles.Length != 0 || !result.CheckConsistency() ||
                !GeoObject.BRepDiagnostics.ValidateShellStrict(result, tol, out var diagnostic))
                return Fail(trace, "replacement topology validation failed");
            // The removed part is the prism with a cross-section of 2r times r, minus the half
            // disc of area pi r^2 / 2. For height 10 and radius 1 that is 10 * (2 - pi / 2), about
            // 4.292.
            double removed = height * radius * radius * (2.0 - Math.PI / 2.0);
            double after = Math.Abs(result.Volume(tol));
            // The allowed volume error is the larger of a relative part of the old volume and a
            // scale-based term, so very small parts are still judged fairly.
            double tolerance = Math.Max(before * 1e-5, tol * height * radius * 10.0);
            if (Math.Abs(before - after - removed) > tolerance) return Fail(trace, "analytic removed volume mismatch");
            trace?.Invoke("full rectangular end: accepted exact half-cylinder");
            return result;

            // An end point at one of the moving front vertices moves with them by the shift.
            GeoPoint Shifted(GeoPoint point) => oldPositions.Values.Any(position => (position | point) < tol) ? point + shift : point;
        }
    }
}
