/*
 * Builds a constant-radius cylindrical fillet along one straight edge where two planar faces meet,
 * and returns it as a new shell without changing the input. TryCreate first reshapes the topology
 * where it can: it merges two matching cylindrical step faces at the edge's ends, or merges a root
 * edge that is split into collinear pieces. It then passes a single root edge to TryCreateCore.
 * TryCreateCore classifies both ends of the root, computes the tangent rails and the two end arcs,
 * and rebuilds every other edge and face loop on new vertices and edges. It then projects pcurves
 * and returns the shell only if it passes orientation and consistency checks. Failures return
 * false, and their reasons go to standard error when the trace environment variable is "1".
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin.GeoObject
{
    internal static class PlanarSplitEndFillet
    {
        /// <summary>
        /// Distance tolerance for positions, lengths and the smallest accepted radius; several
        /// checks below use their own tighter constants instead.
        /// </summary>
        private const double Tol = 1e-6;

        /// <summary>
        /// Needs exactly one non-null edge and a finite radius above Tol; result is null on every
        /// false return. Up to three attempts run in order: merged step faces, merged collinear
        /// root pieces, then the shell as given. Each failed attempt falls through to the next one.
        /// </summary>
        internal static bool TryCreate(Shell source, Edge[] selected, double radius, out Shell result,
            bool includeThreeFaceEnds = false)
        {
            result = null;
            if (source == null || selected == null || selected.Length != 1 || selected[0] == null
                || !double.IsFinite(radius) || radius <= Tol)
            {
                return false;
            }
            try
            {
                Edge edge = selected[0];
                // Step-face attempt: only for a straight edge between two planes, and only when
                // the caller allows ends capped by a single curved face.
                if (includeThreeFaceEnds && Straight(edge)
                    && edge.PrimaryFace?.Surface is PlaneSurface && edge.SecondaryFace?.Surface is PlaneSurface)
                {
                    HashSet<Face> steps = new();
                    foreach (Vertex vertex in new[] { edge.Vertex1, edge.Vertex2 })
                    {
                        // At each end vertex, the faces other than the two planes count as a split
                        // cap only when there are exactly two, both are cylinders, and they
                        // describe the same surface through a map whose determinant is positive.
                        Face[] others = vertex.Faces.Where(f => f != edge.PrimaryFace && f != edge.SecondaryFace).ToArray();
                        if (others.Length == 2 && !others.Any(f => !(f.Surface is CylindricalSurface))
                            && others[0].Surface.SameGeometry(others[0].Domain, others[1].Surface, others[1].Domain, 1e-7, out ModOp2D same)
                            && !(same.Determinant <= 0))
                        {
                            steps.UnionWith(others);
                        }
                    }
                    if (steps.Count > 0)
                    {
                        // The clone records old-to-new edges, so the step faces can be found in
                        // the copy while the source shell stays untouched.
                        Dictionary<Edge, Edge> copiedEdges = new();
                        Shell subdivided = source.Clone(copiedEdges, null, null);
                        HashSet<Face> copiedCaps = new();
                        foreach (Face step in steps)
                        {
                            // A step face is located through its first edge: take that edge's copy
                            // and pick the face on the same side the step face occupied.
                            Edge oldEdge = step.AllEdges.First();
                            Edge copiedEdge = copiedEdges[oldEdge];
                            copiedCaps.Add(oldEdge.PrimaryFace == step ? copiedEdge.PrimaryFace : copiedEdge.SecondaryFace);
                        }
                        // Only the copied step faces may be merged; a return of 0 means nothing
                        // merged, and this attempt is abandoned.
                        if (subdivided.CombineConnectedFaces(null, f => copiedCaps.Contains(f), 1e-7, true) > 0)
                        {
                            // Merging invalidates edge identity, so the root is found again by
                            // geometry: straight, same midpoint within Tol and same length as the
                            // selected edge.
                            Edge root = subdivided.Edges.FirstOrDefault(e => Straight(e)
                                && (e.Curve3D.PointAt(.5) | edge.Curve3D.PointAt(.5)) < Tol
                                && Math.Abs(e.Curve3D.Length - edge.Curve3D.Length) < Tol);
                            // The three-face option is forced on here because the merged cap is a
                            // single cylindrical face shared by both boundaries.
                            if (root != null && TryCreateCore(subdivided, new[] { root }, radius, out result, true))
                            {
                                return true;
                            }
                        }
                    }
                }
                // Second attempt: another straight edge that touches only p and/or q shares an
                // endpoint with the selected edge. This means the line between the planes is
                // broken into several edges.
                if (Straight(edge) && edge.PrimaryFace?.Surface is PlaneSurface && edge.SecondaryFace?.Surface is PlaneSurface
                    && source.Edges.Any(e =>
                    {
                        if (e != edge && Straight(e) && e.Faces.All(f => edge.Faces.Contains(f)))
                        {
                            return e.Vertex1 == edge.Vertex1 || e.Vertex1 == edge.Vertex2
                                || e.Vertex2 == edge.Vertex1 || e.Vertex2 == edge.Vertex2;
                        }
                        return false;
                    }))
                {
                    // First throws if the copy of the selected edge is not found; the outer catch
                    // turns that into false.
                    Shell split = (Shell)source.Clone();
                    GeoPoint mid = edge.Curve3D.PointAt(.5);
                    Edge subdivided = split.Edges.First(e => Straight(e)
                        && (e.Curve3D.PointAt(.5) | mid) < Tol
                        && Math.Abs(e.Curve3D.Length - edge.Curve3D.Length) < Tol);
                    Face p = subdivided.PrimaryFace, q = subdivided.SecondaryFace;
                    // Both planes merge their collinear edges so the pieces become one edge.
                    // Owners and vertices are then rebuilt so the shell refers to the merged
                    // edges.
                    p.CombineConnectedSameSurfaceEdges();
                    q.CombineConnectedSameSurfaceEdges();
                    split.RebindTopologyOwners();
                    split.RecalcVertices();
                    // The merged root is longer than the selected piece, so it is matched by
                    // passing within Tol of the old midpoint rather than by length.
                    Edge root = split.Edges.FirstOrDefault(e => Straight(e) && e.Faces.Contains(p) && e.Faces.Contains(q)
                        && e.Curve3D.DistanceTo(mid) < Tol);
                    if (root != null)
                    {
                        return TryCreateCore(split, new[] { root }, radius, out result, includeThreeFaceEnds);
                    }
                }
                return TryCreateCore(source, selected, radius, out result, includeThreeFaceEnds);
            }
            catch (Exception ex) when (ex is not OutOfMemoryException and not System.Threading.ThreadAbortException)
            {
                if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
                {
                    Console.Error.WriteLine("[PlanarSplitEnd] subdivided root: " + ex);
                }
                return false;
            }
        }

        /// <summary>
        /// Core construction on a root that must already be one straight edge between two planes.
        /// Each end must be classifiable, and at least one end must have a junction unless
        /// three-face ends are allowed.
        /// </summary>
        private static bool TryCreateCore(Shell source, Edge[] selected, double radius, out Shell result,
            bool includeThreeFaceEnds)
        {
            // Labels the current phase in Reject traces; it stays null during classification,
            // whose early returns are silent.
            string stage = null;
            bool Reject(string reason)
            {
                Trace(stage + ": " + reason);
                return false;
            }
            result = null;
            if (source == null || selected == null || selected.Length != 1 || selected[0] == null
                || !double.IsFinite(radius) || radius <= Tol)
            {
                return false;
            }

            Edge root = selected[0];
            Face p = root.PrimaryFace, q = root.SecondaryFace;
            if (p?.Surface is not PlaneSurface || q?.Surface is not PlaneSurface || !Straight(root))
            {
                return false;
            }
            // Unit direction from Vertex1 to Vertex2. The End order, the end-overlap check and the
            // fillet loop all follow this direction.
            GeoVector axis = (root.Vertex2.Position - root.Vertex1.Position).Normalized;
            GeoPoint reference = root.Curve3D.PointAt(.5);
            GeoVector pn = p.Surface.GetNormal(p.Surface.PositionOf(reference)).Normalized;
            GeoVector qn = q.Surface.GetNormal(q.Surface.PositionOf(reference)).Normalized;
            // In-plane directions perpendicular to the root, with the sign taken from the edge's
            // direction in each face. They point along the face away from the root, as the later
            // strip check requires.
            GeoVector pout = (pn ^ (root.Forward(p) ? axis : -axis)).Normalized;
            GeoVector qout = (qn ^ (root.Forward(q) ? axis : -axis)).Normalized;
            // Each plane's normal must have at least Tol of component along the other face's rail,
            // so both normals face into the wedge spanned by pout and qout.
            if (pn * qout < Tol || qn * pout < Tol)
            {
                return false;
            }
            // Angle between the rails, clamped for Acos. Near 0 or π, tan(angle/2) or sin(angle)
            // below would make the offsets blow up.
            double angle = Math.Acos(Math.Max(-1, Math.Min(1, pout * qout)));
            if (angle < 1e-5 || angle > Math.PI - 1e-5)
            {
                return false;
            }

            // ends[0] belongs to Vertex1 and ends[1] to Vertex2; later code relies on this order
            // along the axis.
            End[] ends =
            {
                new() { Old = root.Vertex1 },
                new() { Old = root.Vertex2 },
            };
            foreach (End end in ends)
            {
                // Edges meeting the end vertex besides the root: two when both boundaries share
                // one cap face, three when a junction edge separates two caps.
                Edge[] local = source.Edges.Where(e => e != root && (e.Vertex1 == end.Old || e.Vertex2 == end.Old)).ToArray();
                if (local.Length < 2 || local.Length > 3)
                {
                    return false;
                }
                // Exactly one edge at this vertex may border p and one may border q, and they must
                // be different edges.
                Edge[] pb = local.Where(e => e.PrimaryFace == p || e.SecondaryFace == p).ToArray();
                Edge[] qb = local.Where(e => e.PrimaryFace == q || e.SecondaryFace == q).ToArray();
                if (pb.Length != 1 || qb.Length != 1 || pb[0] == qb[0])
                {
                    return false;
                }
                end.PBoundary = pb[0];
                end.QBoundary = qb[0];
                end.PCap = end.PBoundary.OtherFace(p);
                end.QCap = end.QBoundary.OtherFace(q);
                // A three-face end is one where both boundaries lead into the same cylindrical or
                // toroidal cap.
                bool three = includeThreeFaceEnds && end.PCap == end.QCap
                             && (end.PCap?.Surface is CylindricalSurface || end.PCap?.Surface is ToroidalSurface);
                // Every other end needs planar caps and straight incident edges.
                if (!three && (end.PCap?.Surface is not PlaneSurface || end.QCap?.Surface is not PlaneSurface
                              || local.Any(e => !Straight(e))))
                {
                    return false;
                }
                if (!three)
                {
                    // Tangent points are slid along the axis onto the caps by dividing by
                    // axis·normal, so a cap almost parallel to the axis (|cos| < 1e-4) is
                    // rejected.
                    GeoVector pcap = end.PCap.Surface.GetNormal(end.PCap.Surface.PositionOf(end.Old.Position)).Normalized;
                    GeoVector qcap = end.QCap.Surface.GetNormal(end.QCap.Surface.PositionOf(end.Old.Position)).Normalized;
                    if (Math.Abs(pcap * axis) < 1e-4 || Math.Abs(qcap * axis) < 1e-4)
                    {
                        return false;
                    }
                }
                if (end.PCap == end.QCap)
                {
                    end.Cap = end.PCap;
                }
                else
                {
                    // The junction is the remaining incident edge and must separate PCap from
                    // QCap, in either primary/secondary order.
                    end.Junction = local.SingleOrDefault(e => e != end.PBoundary && e != end.QBoundary);
                    if (end.Junction == null
                        || (end.Junction.PrimaryFace != end.PCap || end.Junction.SecondaryFace != end.QCap)
                        && (end.Junction.SecondaryFace != end.PCap || end.Junction.PrimaryFace != end.QCap))
                    {
                        return false;
                    }
                    // A junction antiparallel to PBoundary continues P's boundary line past Old.
                    // The arc then lies on QCap, and the junction's Old endpoint is moved to the
                    // new P vertex. The Q case is symmetric, and a junction continuing neither
                    // line is rejected.
                    GeoVector junction = Away(end.Junction, end.Old).Normalized;
                    if (junction * Away(end.PBoundary, end.Old).Normalized < -0.99999999)
                    {
                        end.Cap = end.QCap;
                        end.JunctionToP = true;
                    }
                    else if (junction * Away(end.QBoundary, end.Old).Normalized < -0.99999999)
                    {
                        end.Cap = end.PCap;
                        end.JunctionToP = false;
                    }
                    else
                    {
                        return false;
                    }
                }
                if (!three)
                {
                    GeoVector cton = end.Cap.Surface.GetNormal(end.Cap.Surface.PositionOf(end.Old.Position)).Normalized;
                    if (Math.Abs(cton * axis) < 1e-4)
                    {
                        return false;
                    }
                }
            }
            // With two shared-cap ends and without the three-face option there is nothing this
            // builder handles.
            bool anyJunction = ends.Any(e => e.Junction != null);
            if (!anyJunction && !includeThreeFaceEnds)
            {
                return false;
            }

            stage = "finite tangent limits";
            try
            {
                // Example: angle = π/2 and radius = 2 give headOffset = 2/tan(π/4) = 2 and
                // arcOffset = 2/sin(π/2) = 2. The center is then V1 + 2(pout + qout), 2√2 from V1,
                // with tangent points 2 along each rail. In general the center lies
                // radius/sin(angle/2) from the root.
                double headOffset = radius / Math.Tan(angle / 2);
                double arcOffset = radius / Math.Sin(angle);
                GeoPoint center = root.Vertex1.Position + arcOffset * (pout + qout);
                // Radial directions from the center to the two tangent lines. middle bisects them
                // and later picks which way the arcs turn.
                GeoVector first = (root.Vertex1.Position + headOffset * pout - center).Normalized;
                GeoVector last = (root.Vertex1.Position + headOffset * qout - center).Normalized;
                GeoVector middle = (first + last).Normalized;
                CylindricalSurface cylinder = new(center, radius * first, radius * (axis ^ first), axis);
                cylinder.ReverseOrientation();
                foreach (End end in ends)
                {
                    // The tangent points start at Old plus headOffset along each rail and are then
                    // moved along the axis onto their caps. On an oblique cap they therefore do
                    // not sit at Old's axial position.
                    end.P = new Vertex(OnCapAlongAxis(
                        end.Old.Position + headOffset * pout, axis, end.PCap));
                    end.Q = new Vertex(OnCapAlongAxis(
                        end.Old.Position + headOffset * qout, axis, end.QCap));
                    // Each new vertex must lie on its boundary edge, strictly past Old and no
                    // farther than the far end; a larger radius would consume the boundary.
                    if (!WithinBoundary(end.PBoundary, end.Old, end.P.Position)
                        || !WithinBoundary(end.QBoundary, end.Old, end.Q.Position))
                    {
                        return Reject("radius consumes an adjacent boundary P=" + end.P.Position
                        + " boundary=" + end.PBoundary.Curve3D.StartPoint + " -> " + end.PBoundary.Curve3D.EndPoint
                        + " Q=" + end.Q.Position + " boundary=" + end.QBoundary.Curve3D.StartPoint + " -> "
                        + end.QBoundary.Curve3D.EndPoint);
                    }
                    // Both tangent points must lie on the one face that carries the arc. At a
                    // junction end one of them was projected onto the other cap, so this checks
                    // that both caps agree there.
                    if (CapDistance(end.Cap, end.P.Position) > Tol || CapDistance(end.Cap, end.Q.Position) > Tol)
                    {
                        return Reject("cap does not bound both tangencies");
                    }
                    // Plane caps get an analytic elliptic arc; curved caps get an intersection
                    // curve, or an ellipse when it matches.
                    ICurve arc = end.Cap.Surface is PlaneSurface
                        ? PlaneCylinderArc(center, axis, first, middle, last, radius, end.Cap)
                        : CurvedCapIntersection(cylinder, end, center, axis, first, last, radius);
                    if (arc == null)
                    {
                        return Reject("curved cap intersection");
                    }
                    if ((arc.StartPoint | end.P.Position) > Tol || (arc.EndPoint | end.Q.Position) > Tol)
                    {
                        return Reject("analytic cap endpoints");
                    }
                    end.Arc = new Edge(arc, end.P, end.Q);
                }
                // ends[1] must lie strictly farther along the axis than ends[0] on both rails;
                // otherwise the trimmed tangent lines would have zero or negative length.
                if ((ends[1].P.Position - ends[0].P.Position) * axis <= Tol
                    || (ends[1].Q.Position - ends[0].Q.Position) * axis <= Tol)
                {
                    return Reject("end trims overlap");
                }

                // Samples the quad between the root and each new tangent line: 31 steps along and
                // 4 across, excluding the end stations. For example, i = 16 and j = 4 is the
                // tangent line's midpoint. Every sample must lie inside the supporting plane face.
                foreach ((Face support, Vertex near, Vertex far) in new[] { (p, ends[0].P, ends[1].P), (q, ends[0].Q, ends[1].Q) })
                {
                    const int lengthSamples = 32;
                    const int crossSamples = 4;
                    for (int i = 1; i < lengthSamples; i++)
                    {
                        for (int j = 1; j <= crossSamples; j++)
                        {
                            double length = i / (double)lengthSamples;
                            double cross = j / (double)crossSamples;
                            GeoPoint rootPoint = root.Vertex1.Position + length * (root.Vertex2.Position - root.Vertex1.Position);
                            GeoPoint limit = near.Position + length * (far.Position - near.Position);
                            GeoPoint target = rootPoint + cross * (limit - rootPoint);
                            if (!support.Area.Contains(support.Surface.PositionOf(target), true))
                            {
                                return Reject("tangent strip leaves support");
                            }
                        }
                    }
                }

                stage = "shared edges";
                // Maps old vertices to new ones. When a boundary's far vertex coincides with P or
                // Q, that vertex is identified with the tangent vertex, so edges meeting there
                // connect directly to the fillet.
                Dictionary<Vertex, Vertex> vertices = new();
                foreach (End end in ends)
                {
                    foreach ((Edge boundary, Vertex vertex) in new[] { (end.PBoundary, end.P), (end.QBoundary, end.Q) })
                    {
                        Vertex other = boundary.Vertex1 == end.Old ? boundary.Vertex2 : boundary.Vertex1;
                        if ((other.Position | vertex.Position) < Tol)
                        {
                            vertices[other] = vertex;
                        }
                    }
                }
                // Root end vertices map by the edge's role at that end. Every other old vertex
                // gets one new vertex, created on first request and shared by all its edges.
                Vertex Corresponding(Edge edge, Vertex old)
                {
                    End end = ends.SingleOrDefault(e => e.Old == old);
                    if (end != null)
                    {
                        if (edge == end.PBoundary)
                        {
                            return end.P;
                        }
                        if (edge == end.QBoundary)
                        {
                            return end.Q;
                        }
                        if (edge == end.Junction)
                        {
                            return end.JunctionToP ? end.P : end.Q;
                        }
                        throw new InvalidOperationException("unexpected incident edge");
                    }
                    if (!vertices.TryGetValue(old, out Vertex cloned))
                    {
                        vertices[old] = cloned = new Vertex(old.Position);
                    }
                    return cloned;
                }
                Dictionary<(Edge, Face), Edge> replacements = new();
                Dictionary<Edge, Edge> fallbackSource = new();
                // Each non-root edge gets one replacement edge shared by both of its faces, or
                // null when it collapses.
                foreach (Edge edge in source.Edges.Where(e => e != root))
                {
                    Vertex a = Corresponding(edge, edge.Vertex1), b = Corresponding(edge, edge.Vertex2);
                    // Both ends map to the same vertex when a boundary is used up completely; the
                    // edge is then dropped from both faces' loops.
                    if (a == b)
                    {
                        replacements[(edge, edge.PrimaryFace)] = null;
                        replacements[(edge, edge.SecondaryFace)] = null;
                        continue;
                    }
                    // An edge counts as changed when either endpoint moved by more than Tol.
                    bool changed = (a.Position | edge.Vertex1.Position) > Tol || (b.Position | edge.Vertex2.Position) > Tol;
                    ICurve curve = edge.Curve3D?.Clone();
                    if (changed)
                    {
                        if (Straight(edge))
                        {
                            // A straight edge whose new endpoints reverse its direction has been
                            // overrun by the fillet.
                            if ((b.Position - a.Position) * (edge.Vertex2.Position - edge.Vertex1.Position) <= 0)
                            {
                                return Reject("consumed line");
                            }
                            curve = Line.TwoPoints(a.Position, b.Position);
                        }
                        else
                        {
                            // Curved edges are trimmed by parameter in [0, 1]. The new endpoints
                            // must keep their order, and the trimmed ends are checked against the
                            // new vertices.
                            double u0 = curve.PositionOf(a.Position), u1 = curve.PositionOf(b.Position);
                            if (u0 < -1e-6 || u1 > 1 + 1e-6 || u1 - u0 <= Tol)
                            {
                                return Reject("consumed curved boundary");
                            }
                            curve.Trim(Math.Max(0, u0), Math.Min(1, u1));
                            if ((curve.StartPoint | a.Position) > Tol || (curve.EndPoint | b.Position) > Tol)
                            {
                                return Reject("curved boundary trim");
                            }
                        }
                    }
                    if (curve is IGeoObject curveObject && edge.Curve3D is IGeoObject original)
                    {
                        curveObject.CopyAttributes(original);
                    }
                    Edge replacement = new(curve, a, b);
                    replacements[(edge, edge.PrimaryFace)] = replacement;
                    replacements[(edge, edge.SecondaryFace)] = replacement;
                    // Unchanged edges remember their original so its existing pcurve can be reused
                    // instead of projecting again.
                    if (!changed)
                    {
                        fallbackSource[replacement] = edge;
                    }
                }
                Edge pEdge = new(Line.TwoPoints(ends[0].P.Position, ends[1].P.Position), ends[0].P, ends[1].P);
                Edge qEdge = new(Line.TwoPoints(ends[0].Q.Position, ends[1].Q.Position), ends[0].Q, ends[1].Q);
                foreach (Edge newEdge in new[] { pEdge, qEdge, ends[0].Arc, ends[1].Arc })
                {
                    if (newEdge.Curve3D is IGeoObject created && root.Curve3D is IGeoObject original)
                    {
                        created.CopyAttributes(original);
                    }
                }
                // The root is replaced per face: p sees pEdge and q sees qEdge, each taking the
                // root's direction in that face.
                replacements[(root, p)] = pEdge;
                replacements[(root, q)] = qEdge;

                // The loop runs P0 to P1, then the ends[1] arc to Q1, back along qEdge to Q0, and
                // along the ends[0] arc to P0. It is reversed when the root is forward in p, so
                // pEdge is used in the opposite direction to its use in p.
                var loop = new List<Use>
                {
                    new(pEdge, true),
                    new(ends[1].Arc, true),
                    new(qEdge, false),
                    new(ends[0].Arc, false),
                };
                if (root.Forward(p))
                {
                    loop.Reverse();
                    foreach (Use use in loop)
                    {
                        use.Forward = !use.Forward;
                    }
                }
                // The fillet face copies p's attributes except the remember-face entry. The added
                // key records whether a junction end or only three-face ends produced it.
                Face END = Face.Construct();
                END.CopyAttributes(p);
                END.UserData.Remove("RalveLin.RememberFace");
                END.UserData.Add(
                    anyJunction ? "RalveLin.Fillet.PlanarSplitEnd" : "RalveLin.Fillet.PlanarCorner",
                    true);
                Dictionary<Face, ISurface> surfaces = source.Faces.ToDictionary(f => f, f => (ISurface)f.Surface.Clone());
                surfaces[END] = cylinder;
                Dictionary<Face, List<List<Use>>> loops = new()
                {
                    [END] = new List<List<Use>> { loop }
                };
                foreach (Face old in source.Faces)
                {
                    // Outline first, then holes; index 0 of each face's loop list is passed as the
                    // outline below.
                    List<Edge[]> outer = new() { old.OutlineEdges };
                    for (int h = 0; h < old.HoleCount; h++)
                    {
                        outer.Add(old.HoleEdges(h));
                    }
                    loops[old] = new List<List<Use>>();
                    foreach (Edge[] loopEdges in outer)
                    {
                        // Collapsed edges are dropped. Each kept edge takes the direction the old
                        // edge had in this face.
                        List<Use> uses = loopEdges.Where(e => replacements[(e, old)] != null).Select(
                            e => new Use(replacements[(e, old)], e.Forward(old))).ToList();
                        List<Use> composite = new();
                        for (int i = 0; i < uses.Count; i++)
                        {
                            Use current = uses[i], next = uses[(i + 1) % uses.Count];
                            composite.Add(current);
                            // A gap between consecutive uses can only be a cap edge cut short at P
                            // on one side and Q on the other. It is bridged by that end's arc,
                            // used forward when the loop arrives at P.
                            if (current.Finish != next.Start)
                            {
                                End connector = ends.SingleOrDefault(e =>
                                    e.Cap == old && ((current.Finish == e.P && next.Start == e.Q)
                                                     || (current.Finish == e.Q && next.Start == e.P)));
                                if (connector == null)
                                {
                                    return Reject("unmatched cap boundary");
                                }
                                composite.Add(new Use(connector.Arc, current.Finish == connector.P));
                            }
                        }
                        loops[old].Add(composite);
                    }
                }
                stage = "face pcurves";
                // Fresh faces receive the rebuilt edges through SetPrimary and SetSecondary; none
                // of the old faces are reused.
                Dictionary<Face, Face> fallbackFaces = surfaces.Keys.ToDictionary(f => f, _ => Face.Construct());
                // The fillet arc spans π − angle, which is less than π, so a u window of width π
                // centred on the arc's middle holds it without wrapping. The v range is taken from
                // the shell's extent.
                double seam = cylinder.PositionOf(center + radius * middle).x;
                double boundedLeft = seam - Math.PI / 2;
                double boundedBottom = -source.GetExtent(0.0).Size;
                double boundedRight = seam + Math.PI / 2;
                BoundingRect bounds = new(boundedLeft, boundedBottom, boundedRight,
                    source.GetExtent(0.0).Size * 2);
                foreach (var pair in loops)
                {
                    Face f = pair.Key;
                    Face clone = fallbackFaces[f];
                    ISurface fallback = surfaces[f];
                    foreach (Use use in pair.Value.SelectMany(l => l))
                    {
                        RalveLin.Curve2D.ICurve2D uv2;
                        // Unchanged edges reuse their original pcurve on this face as is. Other
                        // edges are projected at 1e-7, fitted into the window on the fillet face,
                        // and reversed for backward uses.
                        if (fallbackSource.TryGetValue(use.Edge, out Edge original))
                        {
                            uv2 = original.Curve2D(f).Clone();
                        }
                        else
                        {
                            uv2 = fallback.GetProjectedCurve(use.Edge.Curve3D, 1e-7);
                            if (uv2 == null)
                            {
                                return Reject("missing pcurve");
                            }
                            if (f == END)
                            {
                                SurfaceHelper.AdjustPeriodic(fallback, bounds, uv2);
                            }
                            if (!use.Forward)
                            {
                                uv2.Reverse();
                            }
                        }
                        // The first face to reach an edge becomes its primary and the second its
                        // secondary; a third use means the loops are not manifold.
                        if (use.Edge.PrimaryFace == null)
                        {
                            use.Edge.SetPrimary(clone, uv2, use.Forward);
                        }
                        else if (use.Edge.SecondaryFace == null)
                        {
                            use.Edge.SetSecondary(clone, uv2, use.Forward);
                        }
                        else
                        {
                            return Reject("nonmanifold edge");
                        }
                    }
                    clone.Set(fallback, pair.Value[0].Select(u => u.Edge).ToArray(),
                        pair.Value.Skip(1).Select(l => l.Select(u => u.Edge).ToArray()).ToArray(), false, true);
                    clone.CopyAttributes(f);
                }

                stage = "strict validation";
                Shell candidate = Shell.MakeShell(fallbackFaces.Values.ToArray(), false);
                candidate.CopyAttributes(source);
                candidate.RebindTopologyOwners();
                // Every edge must have two faces that use it in opposite directions, and the shell
                // must pass its own consistency check before the general validation.
                if (candidate.Edges.Any(edge => edge.SecondaryFace == null || edge.Forward(edge.PrimaryFace) == edge.Forward(edge.SecondaryFace))
                    || !candidate.CheckConsistency())
                {
                    if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
                    {
                        foreach (Edge edge in candidate.Edges.Where(e => e.SecondaryFace == null || e.Forward(e.PrimaryFace) == e.Forward(e.SecondaryFace)))
                        {
                            Trace("bad use " + edge.Curve3D?.StartPoint + " -> " + edge.Curve3D?.EndPoint);
                        }
                        foreach (Face face in candidate.Faces)
                        {
                            if (!BRepDiagnostics.ValidateFaceLoopsStrict(face, Tol, out string reason))
                            {
                                Trace("bad face " + face.Surface.GetType().Name + " " + reason);
                            }
                        }
                    }
                    return Reject("shared edge orientation");
                }
                if (!BRepOffsetTrim.ValidateShellCandidate(candidate, Tol, "planar split-end fillet", null, out var report))
                {
                    return Reject(report.ToString());
                }
                result = candidate;
                Trace("accepted radius=" + radius);
                return true;
            }
            catch (Exception ex) when (ex is not System.Threading.ThreadAbortException)
            {
                Trace(stage + ": " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Per-end state for one root vertex. P and Q are the new tangent vertices on the p and q
        /// sides. Cap is the face that carries Arc, and Junction is null at a shared-cap end.
        /// JunctionToP tells which new vertex the junction's Old endpoint becomes.
        /// </summary>
        private sealed class End
        {
            internal Vertex Old, P, Q;
            internal Edge PBoundary, QBoundary, Junction, Arc;
            internal Face PCap, QCap, Cap;
            internal bool JunctionToP;
        }

        /// <summary>
        /// An edge plus its traversal direction in a loop. Start and Finish give the vertices in
        /// walking order, which is how gaps between loop entries are found.
        /// </summary>
        private sealed class Use
        {
            internal Edge Edge;
            internal bool Forward;
            internal Use(Edge edge, bool forward) { Edge = edge; Forward = forward; }
            internal Vertex Start => Forward ? Edge.Vertex1 : Edge.Vertex2;
            internal Vertex Finish => Forward ? Edge.Vertex2 : Edge.Vertex1;
        }

        /// <summary>
        /// Vector from v to the edge's other vertex; its length equals the chord length.
        /// </summary>
        private static GeoVector Away(Edge e, Vertex v)
        {
            return (e.Vertex1 == v ? e.Vertex2 : e.Vertex1).Position - v.Position;
        }

        /// <summary>
        /// Checks 9 samples at parameters 0, 1/8, …, 1. Each must lie within Tol of the chord line,
        /// and its projection must stay between the endpoints. axis*axis is the squared chord
        /// length because axis is not normalised here.
        /// </summary>
        private static bool Straight(Edge e)
        {
            if (e?.Curve3D == null || e.Vertex1 == null || e.Vertex2 == null)
            {
                return false;
            }
            GeoVector axis = e.Vertex2.Position - e.Vertex1.Position;
            if (axis.Length < Tol)
            {
                return false;
            }
            for (int i = 0; i <= 8; i++)
            {
                GeoVector offset = e.Curve3D.PointAt(i / 8.0) - e.Vertex1.Position;
                if ((offset ^ axis.Normalized).Length > Tol
                    || offset * axis < -1e-6 || offset * axis > axis * axis + Tol)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Checks that point lies on the boundary beyond old. A straight edge needs t in (Tol,
        /// chord length + Tol]. A curved edge needs a strictly interior parameter or the far
        /// endpoint itself, and the point must be within Tol of the curve.
        /// </summary>
        private static bool WithinBoundary(Edge boundary, Vertex old, GeoPoint point)
        {
            if (!Straight(boundary))
            {
                double position = boundary.Curve3D.PositionOf(point);
                bool endpoint = ((boundary.Vertex1 == old ? boundary.Vertex2 : boundary.Vertex1).Position | point) < Tol;
                return (endpoint || position > Tol && position < 1 - 1e-6)
                    && boundary.Curve3D.DistanceTo(point) <= Tol;
            }
            GeoVector axis = Away(boundary, old);
            GeoVector offset = point - old.Position;
            double t = offset * axis.Normalized;
            return (offset ^ axis.Normalized).Length < Tol && t > Tol && t <= axis.Length + Tol;
        }

        /// <summary>
        /// Distance from point to its projection onto the face's surface, ignoring the face's
        /// trimming.
        /// </summary>
        private static double CapDistance(Face face, GeoPoint point)
        {
            return face.Surface.PointAt(face.Surface.PositionOf(point)) | point;
        }

        /// <summary>
        /// Moves point along axis onto the face. Plane faces use a direct line-plane intersection.
        /// Curved faces keep the intersections inside the face area, or within 1e-9 of it, and
        /// return the one nearest to point. If none lie inside, a single hit within extensionReach
        /// of extensionCorner is accepted instead; otherwise this throws.
        /// </summary>
        private static GeoPoint OnCapAlongAxis(GeoPoint point, GeoVector axis, Face face,
            GeoPoint? extensionCorner = null, double extensionReach = 0.0)
        {
            if (face.Surface is PlaneSurface)
            {
                return OnPlaneAlongAxis(point, axis, face);
            }
            var hits = face.Surface.GetLineIntersection(point, axis);
            if (hits == null || hits.Length == 0)
            {
                throw new InvalidOperationException("cap misses tangent rail");
            }
            var representatives = new List<GeoPoint>();
            var extensionCandidates = new List<GeoPoint>();
            foreach (GeoPoint2D hit in hits)
            {
                GeoPoint2D periodic = hit;
                SurfaceHelper.AdjustPeriodic(face.Surface, face.GetUVBounds(), ref periodic);
                if (face.Area.Contains(periodic, true) || face.Area.Distance(periodic) <= 1e-9)
                {
                    representatives.Add(face.Surface.PointAt(periodic));
                }
                else if (extensionCorner.HasValue && (face.Surface.PointAt(periodic) | extensionCorner.Value) <= extensionReach)
                {
                    extensionCandidates.Add(face.Surface.PointAt(periodic));
                }
            }
            if (representatives.Count == 0 && extensionCandidates.Count == 1)
            {
                return extensionCandidates[0];
            }
            if (representatives.Count == 0)
            {
                throw new InvalidOperationException("cap misses bounded tangent rail");
            }
            return representatives.OrderBy(p => p | point).First();
        }

        private static ICurve CurvedCapIntersection(CylindricalSurface cylinder, End end, GeoPoint center, GeoVector axis,
            GeoVector first, GeoVector last, double radius)
        {
            // Unit vector in the plane of first and last, perpendicular to first and turned toward
            // last, so cos/sin of 0…angle sweep from first to last.
            GeoVector tangent = (first ^ last).Normalized ^ first;
            double angle = Math.Acos(Math.Max(-1, Math.Min(1, first * last)));
            var points = new List<GeoPoint>();
            BoundingRect cylinderUV = BoundingRect.EmptyBoundingRect;
            BoundingRect capUV = BoundingRect.EmptyBoundingRect;
            // Here headOffset is Old's axial coordinate relative to the center, which sits at
            // Vertex1's level: 0 for ends[0] and the root length for ends[1].
            double headOffset = (end.Old.Position - center) * axis;
            for (int i = 0; i <= 32; i++)
            {
                double f = angle * i / 32.0;
                GeoPoint radial = center + headOffset * axis + radius * (Math.Cos(f) * first + Math.Sin(f) * tangent);
                // Only the 31 interior samples may use the extension near Old, with reach set to
                // the farther tangent point plus 5% of the radius.
                GeoPoint point = OnCapAlongAxis(radial, axis, end.Cap,
                    i > 0 && i < 32 ? end.Old.Position : null,
                    Math.Max(end.P.Position | end.Old.Position, end.Q.Position | end.Old.Position) + radius * 0.05);
                points.Add(point);
                GeoPoint2D c = cylinder.PositionOf(point), k = end.Cap.Surface.PositionOf(point);
                // Each UV point is shifted by period to follow the box of earlier samples, so the
                // boxes cover one continuous branch.
                if (!cylinderUV.IsEmpty()) SurfaceHelper.AdjustPeriodic(cylinder, cylinderUV, ref c);
                if (!capUV.IsEmpty()) SurfaceHelper.AdjustPeriodic(end.Cap.Surface, capUV, ref k);
                cylinderUV.MinMax(c);
                capUV.MinMax(k);
            }
            // Special case: the cap is a cylinder of the same radius with its axis perpendicular
            // to the fillet axis. When the two axes meet, the intersection consists of two planar
            // ellipses.
            if (end.Cap.Surface is CylindricalSurface cylindricalCap
                && Math.Abs(cylindricalCap.RadiusX - radius) <= Tol
                && Math.Abs(cylindricalCap.Axis.Normalized * axis) < 1e-10)
            {
                GeoVector xAxis = cylindricalCap.Axis.Normalized;
                GeoVector yAxis = (axis ^ xAxis).Normalized;
                // The fillet center moved along the axis to the level of the cap's axis; it must
                // lie on that axis.
                GeoPoint capCenter = center + (cylindricalCap.Location - center) * axis * axis;
                if (Geometry.DistPL(capCenter, cylindricalCap.Location, cylindricalCap.Axis) <= Tol)
                {
                    double start = Math.Atan2((points[0] - capCenter) * xAxis, (points[0] - capCenter) * yAxis);
                    double stop = Math.Atan2((points[32] - capCenter) * xAxis, (points[32] - capCenter) * yAxis);
                    // Angles are measured from yAxis, the ellipse's first axis, and delta is the
                    // signed sweep reduced into [−π, π].
                    double delta = Math.IEEERemainder(stop - start, 2 * Math.PI);
                    foreach (double normalSign in new[] { -1.0, 1.0 })
                    {
                        Ellipse circle = Ellipse.Construct();
                        circle.SetEllipseArcCenterAxis(capCenter, radius * yAxis,
                            radius * (xAxis + normalSign * axis), start, delta);
                        // The two ellipses are tilted ±45° toward the axis, with second semi-axis
                        // radius·√2. One is used only if all 33 samples match within Tol.
                        if (Enumerable.Range(0, 33).All(i => (circle.PointAt(i / 32.0) | points[i]) <= Tol))
                        {
                            return circle;
                        }
                    }
                }
            }
            // Otherwise an interpolated curve through the samples on both surfaces is built, and
            // all 65 checks on both surfaces must pass.
            ICurve curve = new InterpolatedDualSurfaceCurve(
                cylinder.Clone(), cylinderUV, end.Cap.Surface.Clone(), capUV, points, null, null, false);
            for (int i = 0; i <= 64; i++)
            {
                GeoPoint q = curve.PointAt(i / 64.0);
                if (CapDistance(end.Cap, q) > Tol || (cylinder.PointAt(cylinder.PositionOf(q)) | q) > Tol)
                {
                    return null;
                }
            }
            return curve;
        }

        /// <summary>
        /// Line-plane intersection along axis. Example: normal (0,0,1), plane through z = 5, point
        /// at z = 1 and axis (0,0,1) give point + 4·axis. It divides by axis·n, which callers
        /// checked is not near zero for plane caps.
        /// </summary>
        private static GeoPoint OnPlaneAlongAxis(GeoPoint p, GeoVector axis, Face face)
        {
            GeoVector n = face.Surface.GetNormal(GeoPoint2D.Origin).Normalized;
            return p + (((PlaneSurface)face.Surface).Location - p) * n / (axis * n) * axis;
        }

        private static ICurve PlaneCylinderArc(GeoPoint center, GeoVector axis, GeoVector start, GeoVector middle,
            GeoVector end, double radius, Face cap)
        {
            GeoVector normal = cap.Surface.GetNormal(GeoPoint2D.Origin).Normalized;
            // The plane normal with its axial part removed marks the direction in which the plane
            // tilts. If the normal is parallel to the axis the section is a circle, and start
            // serves as the reference direction instead.
            GeoVector xAxis = normal - normal * axis * axis;
            if (xAxis.Length < 1e-10)
            {
                xAxis = start;
            }
            else
            {
                xAxis.Norm();
            }
            GeoVector yAxis = axis ^ xAxis;
            // Folds an angle into [0, 2π).
            double Positive(double value)
            {
                while (value < 0) value += 2 * Math.PI;
                while (value >= 2 * Math.PI) value -= 2 * Math.PI;
                return value;
            }
            double Angle(GeoVector radial) { return Math.Atan2(radial * yAxis, radial * xAxis); }
            GeoPoint circleCenter = OnPlaneAlongAxis(center, axis, cap);
            // Example: if end sits at −π/2 from start, sweep becomes 3π/2. If middle sits at −π/4
            // (7π/4 > 3π/2), the short way is taken and sweep becomes −π/2.
            double sweep = Positive(Angle(end) - Angle(start));
            if (Positive(Angle(middle) - Angle(start)) > sweep)
            {
                sweep -= 2 * Math.PI;
            }
            Ellipse arc = Ellipse.Construct();
            // The first semi-axis is xAxis lifted along the axis into the plane. For a plane
            // tilted 45°, with n = (axis + xAxis)/√2, it becomes radius·(xAxis − axis), of length
            // radius·√2. yAxis is already perpendicular to the normal.
            arc.SetEllipseArcCenterAxis(circleCenter, radius * (xAxis - normal * xAxis / (axis * normal) * axis),
                radius * yAxis, Angle(start), sweep);
            return arc;
        }

        /// <summary>
        /// Writes to standard error only when the trace environment variable equals "1".
        /// </summary>
        private static void Trace(string message)
        {
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
            {
                Console.Error.WriteLine("[PlanarSplitEndFillet] " + message);
            }
        }
    }
}
