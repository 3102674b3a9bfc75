/*
 * Builds a copy of an open shell at a negative distance from its outward-oriented faces, or
 * reports failure. TryCreate checks the face mix, picks the plane face opposite a coplanar
 * opening, orients the shell, and gets each face's offset support from OffsetSupport. It then
 * solves a new position for every vertex where the supports around it meet, with the opening plane
 * added on the rim, and sometimes splits a vertex in two. It keeps the results in dictionaries
 * that the edge, seam and face passes read, so vertices must be solved before edges, and edges
 * before seams and faces. TrySection tries exact contact constructions before falling back to a
 * sampled intersection.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using MathNet.Numerics.LinearAlgebra.Double;
using MathNet.Numerics.LinearAlgebra.Factorization;

namespace RalveLin.GeoObject;

internal static class LoftShellOffset
{
    /// <summary>
    /// Distance limit for matching endpoints, for telling distinct points apart and for the margin
    /// by which the opening must clear the bottom plane; several tighter checks below use their own
    /// literal limits instead.
    /// </summary>
    private const double Tolerance = 1e-6;

    /// <summary>
    /// Writes diagnostics to standard error only while the environment variable checked here equals
    /// "1"; TryCreate and its helpers report rejections through it, and TrySection reads the same
    /// variable for extra sampling output.
    /// </summary>
    private static void Trace(string message)
    {
        if (Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_THICK") == "1")
            Console.Error.WriteLine("[LoftShellOffset] " + message);
    }

    /// <summary>
    /// Turns a face surface into the support that the new shell uses for that face. Rolling-ball
    /// fillets and corners are swapped for their continuation forms before offsetting. A ruled
    /// surface that TryPlane accepts within 1e-8 becomes the offset of that plane. Any other ruled
    /// surface is rebuilt from continued copies of its two curves before it is offset.
    /// </summary>
    private static ISurface OffsetSupport(ISurface surface, double distance) {
        // Trim curves of type SurfaceCurve get their rolling offset continuation, and every other
        // curve is cloned, so the rebuilt ruled surface never shares curve objects with the
        // source.
        ICurve Continue(ICurve curve) {
            return curve is SurfaceCurve trim
                ? trim.WithRollingOffsetContinuation()
                : curve.Clone();
        }
        if (surface is RollingBallFilletSurface rolling)
            surface = rolling.WithOffsetContinuation();
        else if (surface is RollingBallCornerSurface corner)
            surface = corner.WithOffsetContinuation();
        else if (surface is RuledSurface open
            && CylindricalPocketShellOffset.TryPlane(open, 1e-8, out Plane inferredPlane))
            return new PlaneSurface(inferredPlane).GetOffsetSurface(distance);
        else if (surface is RuledSurface ruled) {
            RuledSurface copy = new(Continue(ruled.FirstCurve), Continue(ruled.SecondCurve));
            // The new RuledSurface is built from curves alone, so declared poles at parameters 0
            // and 1 are declared again on it; VertexUV, TryMeet and TrySection all test these
            // flags on the supports.
            if (ruled.IsTopologicalPole(0)) copy.DeclareTopologicalPole(0);
            if (ruled.IsTopologicalPole(1)) copy.DeclareTopologicalPole(1);
            surface = copy;
        }
        // Surfaces of any other kind reach this line unchanged and are offset directly.
        return surface.GetOffsetSurface(distance);
    }

    /// <summary>
    /// Returns true with the new shell and a map from each source edge to its rebuilt edge, or to
    /// null where a pole edge was dropped. On any rejection or exception, result stays null and
    /// history may already hold partial entries.
    /// </summary>
    internal static bool TryCreate(Shell source, double distance, out Shell result, out Dictionary<Edge, Edge> history)
    {
        result = null;
        history = [];
        // Only a finite, strictly negative distance is accepted. Throughout, -distance is the
        // positive wall thickness, and most search limits are multiples of it, such as 4 ×
        // thickness for vertex travel.
        if (source == null || !double.IsFinite(distance) || distance >= 0)
            return false;
        Face[] planes = source.Faces.Where(f => f.Surface is PlaneSurface).ToArray();
        Face[] lobes = source.Faces.Where(f => f.Surface is NurbsSurface).ToArray();
        // The contoured case covers shells with at least two NURBS faces plus at least one
        // rolling-ball fillet, where every face is one of the listed surface kinds. It skips the
        // strict layout test below and the later per-lobe edge test.
        bool contoured = lobes.Length >= 2
            && source.Faces.Any(f => f.Surface is RollingBallFilletSurface)
            && source.Faces.All(f => f.Surface is PlaneSurface or NurbsSurface or CylindricalSurface or RollingBallFilletSurface or RuledSurface or RollingBallCornerSurface or TangentSetbackSurface);
        // Outside the contoured case the shell must be exactly one plane face plus at least two
        // NURBS faces, with no other face kinds and no holes, and each NURBS face must be bounded
        // by four outline edges.
        if (!contoured
            && (source.Faces.Any(f => f.HoleCount != 0)
                || planes.Length != 1
                || lobes.Length < 2
                || planes.Length + lobes.Length != source.Faces.Length
                || lobes.Any(f => f.OutlineEdges.Length != 4)))
            return false;
        // stage names the current step, so the catch block and the final trace can report where a
        // rejection happened.
        string stage = "opening";
        try {
            // The opening is the set of free edges that are not poles. The shell is refused when
            // there is none, because the cap plane is built from the first opening edge.
            Edge[] openings = source.OpenEdgesExceptPoles;
            Trace("opening edges=" + openings.Length + " poles=" + source.Edges.Count(e => e.Curve3D == null));
            if (openings.Length == 0)
                return false;
            // Picks the first plane face that can serve as the closed end. For each candidate, a
            // plane parallel to it is passed through the first opening vertex. The candidate is
            // kept only when that plane is more than thickness plus Tolerance away, every opening
            // edge lies in it, and no shell vertex lies on the far side of the candidate from the
            // opening.
            Face bottomFace = planes.FirstOrDefault(f => {
                Plane plane = ((PlaneSurface)f.Surface).Plane;
                Plane openingPlane = new(openings[0].Vertex1.Position, plane.Normal);
                double openingDistance = plane.Distance(openingPlane.Location);
                bool coplanar = openings.All(e => IsInOpeningPlane(e.Curve3D, openingPlane));
                // Distances are signed toward the opening. With the opening at +5 along the
                // normal, a vertex at -0.01 gives -0.01 and fails the -Tolerance test, while a
                // vertex at +3 passes.
                double supporting = source.Vertices.Min(v => plane.Distance(v.Position) * Math.Sign(openingDistance));
                Trace("cap candidate=" + f.GetExtent(0) + " separation=" + openingDistance + " coplanar=" + coplanar + " supporting=" + supporting);
                return Math.Abs(plane.Distance(openingPlane.Location)) > -distance + Tolerance && coplanar && supporting >= -Tolerance;
            });
            if (bottomFace == null)
                return false;
            // release is the opening plane, built with the bottom normal. It is rechecked here for
            // the chosen face and later becomes the cap support that pins the rim vertices.
            Plane bottom = ((PlaneSurface)bottomFace.Surface).Plane;
            Plane release = new(openings[0].Vertex1.Position, bottom.Normal);
            if (openings.Any(e => !IsInOpeningPlane(e.Curve3D, release)) || Math.Abs(bottom.Distance(release.Location)) <= -distance + Tolerance)
                return false;
            // In the strict layout each NURBS face must have exactly one free edge on the opening
            // and exactly one edge shared with the bottom face.
            if (!contoured
                && lobes.Any(f => f.AllEdges.Count(e => e.SecondaryFace == null) != 1
                    || f.AllEdges.Count(e => e.OtherFace(f) == bottomFace) != 1))
                return false;
            stage = "orientation";
            // After its loop winding is normalised, the bottom face is reversed when its plane
            // normal points toward the opening. The whole shell's orientation is then checked
            // outward starting from this known face, and a failed check rejects the shell.
            bottomFace.NormalizeAnalyticPlanarLoopWinding(true);
            if (bottom.Normal * (release.Location - bottom.Location) > 0)
                bottomFace.ReverseOrientationFromValidatedTopology();
            if (!source.AssertOutwardOrientationFromKnownFace(bottomFace, Trace))
                return false;

            // Closed pole edges on ruled faces (no 3D curve, same start and end vertex) whose
            // parameter curve has constant u get that u declared as a topological pole on the
            // face's ruled surface. This happens before the supports are built, so OffsetSupport
            // can carry the flags at 0 and 1 over.
            foreach (Face ruled in source.Faces.Where(f => f.Surface is RuledSurface)) {
                foreach (Edge seam in ruled.AllEdges.Where(e => e.Curve3D == null && e.Vertex1 == e.Vertex2)) {
                    ICurve2D support = seam.Curve2D(ruled);
                    if (support != null && Math.Abs(support.StartPoint.x - support.EndPoint.x) < 1e-12)
                        ((RuledSurface)ruled.Surface).DeclareTopologicalPole(support.StartPoint.x);
                }
            }
            // One support per source face, all at the same distance. Later steps look supports up
            // by source face, and cap takes the place of the missing neighbour of every opening
            // edge.
            Dictionary<Face, ISurface> supports = source.Faces.ToDictionary(f => f, f => OffsetSupport(f.Surface, distance));
            // The cap plane is release itself, not offset, so rim vertices solved against it stay
            // in the opening plane.
            PlaneSurface cap = new(release);
            // Shared state filled by the vertex pass and read by the edge and face passes. points
            // maps each source vertex to its new vertex, and vertexUV keeps the solved parameter
            // of that vertex on each adjacent support. The split dictionaries override both per
            // edge where TryNotch or TryFourWayStarRelief replaced one vertex by two.
            Dictionary<Vertex, Vertex> points = [];
            Dictionary<(Vertex, Face), GeoPoint2D> vertexUV = [];
            Dictionary<(Vertex, Edge), Vertex> splitPoints = [];
            Dictionary<(Vertex, Edge, Face), GeoPoint2D> splitUV = [];
            // Vertices on the opening get the cap plane as an extra constraint, so their new
            // positions stay in the opening plane.
            HashSet<Vertex> rimVertices = new HashSet<Vertex>(openings.SelectMany(e => new[] { e.Vertex1, e.Vertex2 }));
            // Each join records a split vertex whose two new points must be linked by an extra
            // seam edge. vertexJoins are later solved by TrySection, while seamJoins are built as
            // straight parameter lines mapped through the equivalence transform.
            List<(Face a, Face b, Vertex old, Vertex split1, Vertex split2, GeoPoint2D a1, GeoPoint2D a2, GeoPoint2D b1, GeoPoint2D b2)> vertexJoins = [];
            List<(Face a, Face b, Vertex old, Vertex left, Vertex right, GeoPoint2D leftUV, GeoPoint2D rightUV, ModOp2D transform)> seamJoins = [];
            // Pole edges made obsolete by a four-way split. The edge pass maps them to null, and
            // the face pass leaves them out of outlines.
            HashSet<Edge> removedPoles = [];

            // Gives the seed parameter of a source vertex on a face, and the offset supports are
            // then searched starting from these source parameters. Special cases cover planar
            // replacement supports, declared poles and rolling-ball corners before the generic
            // vertex position lookup.
            GeoPoint2D VertexUV(Vertex vertex, Face face) {
                // A ruled face whose support became a plane is not parametrised like the ruled
                // surface, so the vertex is projected onto that plane instead.
                if (face.Surface is RuledSurface && supports[face] is PlaneSurface)
                    return supports[face].PositionOf(vertex.Position);
                // At a declared pole a whole parameter line evaluates to one point, so the pole
                // edge's own start parameter is used to pick a definite seed on that line.
                if (face.Surface is RuledSurface ruledFace) {
                    Edge pole = face.AllEdges.FirstOrDefault(e => e.Curve3D == null && e.Vertex1 == vertex && e.Vertex2 == vertex);
                    if (pole != null && ruledFace.IsTopologicalPole(pole.Curve2D(face).StartPoint.x))
                        return pole.Curve2D(face).StartPoint;
                }
                // A rolling-ball corner vertex can end several outline edges that carry different
                // parameters. The candidates are tried in increasing v, and the first one that
                // evaluates within 1e-7 of the vertex wins.
                if (face.Surface is RollingBallCornerSurface) {
                    List<GeoPoint2D> candidates = [];
                    foreach (Edge edge in face.OutlineEdges.Where(e => e.Curve3D != null)) {
                        ICurve2D uv = edge.Curve2D(face);
                        if (edge.StartVertex(face) == vertex) candidates.Add(uv.StartPoint);
                        if (edge.EndVertex(face) == vertex) candidates.Add(uv.EndPoint);
                    }
                    foreach (GeoPoint2D candidate in candidates.OrderBy(p => p.y))
                        if ((face.Surface.PointAt(candidate) | vertex.Position) < 1e-7)
                            return candidate;
                }
                return vertex.GetPositionOnFace(face);
            }

            // Called when TryMeet finds no common point for a rim vertex with one plane face and
            // two NURBS faces that SameGeometry reports as equivalent. The vertex is split into a
            // rim point on the cap plane and a foot point on the offset bottom plane, both on the
            // first lobe's support at the same u. A seam between the two points is queued in
            // seamJoins.
            bool TryNotch(Vertex old, Face[] adjacent) {
                if (!rimVertices.Contains(old) || adjacent.Length != 3) {
                    Trace("notch unavailable rim=" + rimVertices.Contains(old) + " adjacent=" + adjacent.Length);
                    return false;
                }
                Face planeFace = adjacent.SingleOrDefault(f => f.Surface is PlaneSurface);
                Face[] notchLobes = adjacent.Where(f => f.Surface is NurbsSurface).ToArray();
                if (planeFace == null || notchLobes.Length != 2
                    || !notchLobes[0].Surface.SameGeometry(notchLobes[0].Domain, notchLobes[1].Surface, notchLobes[1].Domain, 1e-8, out ModOp2D transform)) {
                    Trace("notch requires two equivalent loft supports and a plane");
                    return false;
                }
                // Both iso searches start from the vertex parameter on the first lobe and move
                // only v, so the rim and the foot share u and the later seam is a constant-u
                // segment.
                GeoPoint2D anchor = old.GetPositionOnFace(notchLobes[0]);
                // Newton iteration in v alone: offPlane is the signed distance to the target plane
                // and slope is its rate along v. With offPlane 0.2 and slope 0.5, the next v is
                // 0.4 lower. It fails on a flat slope, on an invalid parameter, on wandering more
                // than 4 × thickness from the vertex, or after 30 steps.
                bool IsoIntersection(Plane target, out GeoPoint2D uv) {
                    uv = anchor;
                    for (int i = 0; i < 30; i++) {
                        double offPlane = target.Distance(supports[notchLobes[0]].PointAt(uv));
                        if (Math.Abs(offPlane) < 1e-10) return true;
                        double slope = target.Normal * supports[notchLobes[0]].VDirection(uv);
                        if (Math.Abs(slope) < 1e-12) return false;
                        uv.y -= offPlane / slope;
                        if (!uv.IsValid || (supports[notchLobes[0]].PointAt(uv) | old.Position) > -distance * 4)
                            return false;
                    }
                    return false;
                }
                if (!IsoIntersection(release, out GeoPoint2D rimUV)
                    || !IsoIntersection(((PlaneSurface)supports[planeFace]).Plane, out GeoPoint2D footUV)) {
                    Trace("notch iso intersection unavailable");
                    return false;
                }
                // The rim point lies in the opening plane and the foot lies in the offset bottom
                // plane.
                GeoPoint rim = supports[notchLobes[0]].PointAt(rimUV);
                GeoPoint foot = supports[notchLobes[0]].PointAt(footUV);
                // Rejects a collapsed notch, and a foot on the far side of the opening plane from
                // the bottom face (a non-positive product of signed distances). It also rejects a
                // second lobe whose support, at the transformed parameters, does not reproduce
                // both points within 1e-8.
                if ((rim | foot) <= Tolerance || release.Distance(foot) * release.Distance(bottom.Location) <= 0
                    || (supports[notchLobes[1]].PointAt(transform * rimUV) | rim) > 1e-8
                    || (supports[notchLobes[1]].PointAt(transform * footUV) | foot) > 1e-8) {
                    Trace("notch retraction rejected distances=" + (rim | foot) + "/" + (release.Distance(foot) * release.Distance(bottom.Location))
                        + " equivalent=" + (supports[notchLobes[1]].PointAt(transform * rimUV) | rim) + "/" + (supports[notchLobes[1]].PointAt(transform * footUV) | foot));
                    return false;
                }
                Vertex rimVertex = new(rim);
                Vertex footVertex = new(foot);
                // Every lobe edge at the vertex must be either an opening edge, which then ends at
                // the rim point, or an edge shared with the plane face, which ends at the foot;
                // any other neighbour aborts. Second-lobe parameters are stored through the
                // transform, and foot edges also record the plane's parameter.
                foreach (Face lobe in notchLobes) {
                    foreach (Edge edge in lobe.AllEdges.Where(e => e.Vertex1 == old || e.Vertex2 == old)) {
                        Face neighbour = edge.OtherFace(lobe);
                        if (neighbour != null && neighbour != planeFace) {
                            Trace("notch touches another support=" + neighbour.Surface.GetType().Name);
                            return false;
                        }
                        bool atRim = neighbour == null;
                        splitPoints[(old, edge)] = atRim ? rimVertex : footVertex;
                        GeoPoint2D uv = atRim ? rimUV : footUV;
                        splitUV[(old, edge, lobe)] = lobe == notchLobes[0] ? uv : transform * uv;
                        if (!atRim)
                            splitUV[(old, edge, planeFace)] = supports[planeFace].PositionOf(foot);
                    }
                }
                // The unsplit entry points to the rim point, so lookups without their own split
                // entry fall back to it.
                points[old] = rimVertex;
                seamJoins.Add((notchLobes[0], notchLobes[1], old, rimVertex, footVertex, rimUV, footUV, transform));
                Trace("retracted rim notch foot=" + foot + " rim=" + rim);
                return true;
            }

            // Handles an interior vertex with four faces around it. Each face must touch the
            // vertex through exactly one incoming and one outgoing real edge, all four real edges
            // must be two-sided, and any pole edge must be owned by a single rolling-ball corner
            // or ruled face. Two faces a and b that share no edge at the vertex are joined by a
            // new seam, whose ends are where a, b and each remaining side face meet.
            bool TryFourWayStarRelief(Vertex old, Face[] adjacent) {
                if (rimVertices.Contains(old) || adjacent.Length != 4)
                    return false;
                Edge[] incident = source.Edges.Where(e => e.Curve3D != null && (e.Vertex1 == old || e.Vertex2 == old)).ToArray();
                Edge[] poles = source.Edges.Where(e => e.Curve3D == null && (e.Vertex1 == old || e.Vertex2 == old)).ToArray();
                bool ruledPole = poles.Any(e => e.PrimaryFace.Surface is RuledSurface);
                Face[] starLobes = adjacent.Where(f => f.Surface is NurbsSurface).ToArray();
                bool equivalentLobes = starLobes.Length == 2 && adjacent.Count(f => f.Surface is PlaneSurface) == 2
                    && starLobes[0].Surface.SameGeometry(starLobes[0].Domain, starLobes[1].Surface, starLobes[1].Domain, 1e-8, out ModOp2D _);
                Trace("four-way star incident=" + incident.Length + " poles=" + poles.Length
                    + " faces=" + string.Join(",", adjacent.Select(f => f.Surface.GetType().Name + ":"
                        + f.OutlineEdges.Count(e => e.Curve3D != null && e.StartVertex(f) == old) + "/"
                        + f.OutlineEdges.Count(e => e.Curve3D != null && e.EndVertex(f) == old)))
                    + " poleOwners=" + string.Join(",", poles.Select(e => e.PrimaryFace.Surface.GetType().Name + "/" + e.SecondaryFace?.Surface.GetType().Name)));
                if (poles.Any(e => e.SecondaryFace != null && e.SecondaryFace != e.PrimaryFace
                        || e.PrimaryFace.Surface is not RollingBallCornerSurface && e.PrimaryFace.Surface is not RuledSurface)
                    || incident.Length != 4
                    || incident.Any(e => e.SecondaryFace == null)
                    || adjacent.Any(f => f.OutlineEdges.Count(e => e.Curve3D != null && e.StartVertex(f) == old) != 1
                        || f.OutlineEdges.Count(e => e.Curve3D != null && e.EndVertex(f) == old) != 1))
                    return false;
                // Pairs that share an incident edge are skipped, so only faces without a common
                // edge at the vertex are joined, tried in order until one pair succeeds.
                for (int i = 0; i < adjacent.Length; i++) {
                    for (int j = i + 1; j < adjacent.Length; j++) {
                        Face a = adjacent[i], b = adjacent[j];
                        if (incident.Any(e => e.PrimaryFace == a && e.SecondaryFace == b || e.PrimaryFace == b && e.SecondaryFace == a))
                            continue;
                        Face[] sides = adjacent.Where(f => f != a && f != b).ToArray();
                        Vertex[] splits = new Vertex[2];
                        GeoPoint2D[][] splitParameters = new GeoPoint2D[2][];
                        bool solved = true;
                        for (int p = 0; p < 2; p++) {
                            Face[] corner = [a, b, sides[p]];
                            splitParameters[p] = corner.Select(f => VertexUV(old, f)).ToArray();
                            ISurface[] cornerSupports = corner.Select(f => supports[f]).ToArray();
                            // The search radius is 4 × thickness, doubled to 8 × when a ruled pole
                            // sits at the vertex; with thickness 0.5 that is 2 or 4.
                            double reach = -distance * (ruledPole ? 8 : 4);
                            bool met = TryMeet(cornerSupports, splitParameters[p], old.Position, reach, out GeoPoint meeting);
                            // When a and b are both planes and the lobes are equivalent, the side
                            // face's seed is pulled toward its domain centre by 10 %, 25 % and
                            // then 50 %, skipping seeds whose point is out of reach. A meeting
                            // counts only if it stays within reach and its solved side parameter
                            // still lies on the centre side of the corner, giving a positive dot
                            // product.
                            if (!met && equivalentLobes && a.Surface is PlaneSurface && b.Surface is PlaneSurface) {
                                GeoPoint2D corner2D = VertexUV(old, sides[p]);
                                BoundingRect domain = sides[p].Domain;
                                GeoPoint2D centre = new((domain.Left + domain.Right) * 0.5, (domain.Bottom + domain.Top) * 0.5);
                                foreach (double fraction in (double[])[0.1, 0.25, 0.5]) {
                                    GeoPoint2D inward = corner2D + fraction * (centre - corner2D);
                                    GeoPoint inwardPoint = supports[sides[p]].PointAt(inward);
                                    if ((inwardPoint | old.Position) > reach)
                                        continue;
                                    // The seed array is rebuilt for each try because TryMeet
                                    // writes parameters back into it, even on failed attempts.
                                    splitParameters[p] = corner.Select(f => VertexUV(old, f)).ToArray();
                                    splitParameters[p][2] = inward;
                                    if (TryMeet(cornerSupports, splitParameters[p], inwardPoint, reach, out meeting)
                                        && (meeting | old.Position) <= reach
                                        && (splitParameters[p][2] - corner2D) * (centre - corner2D) > 0) {
                                        met = true;
                                        break;
                                    }
                                }
                            }
                            if (!met) {
                                solved = false;
                                break;
                            }
                            splits[p] = new Vertex(meeting);
                        }
                        // A split whose two points coincide within Tolerance would give a
                        // zero-length seam, so that pair is abandoned.
                        if (!solved || (splits[0].Position | splits[1].Position) <= Tolerance)
                            continue;
                        // For ruled poles or equivalent lobes, each split point is projected onto
                        // the opposite side support and measured along that support's normal. The
                        // pair is refused only when both points lie more than 1e-7 on the normal
                        // side.
                        if (ruledPole || equivalentLobes) {
                            bool[] outside = new bool[2];
                            for (int s = 0; s < 2; s++) {
                                ISurface opposite = supports[sides[1 - s]];
                                GeoPoint position = splits[s].Position;
                                GeoPoint2D projected = VertexUV(old, sides[1 - s]);
                                if (!Project(opposite, position, ref projected)) {
                                    solved = false;
                                    break;
                                }
                                outside[s] = (position - opposite.PointAt(projected)) * opposite.GetNormal(projected).Normalized > 1e-7;
                            }
                            if (!solved || outside[0] && outside[1]) {
                                Trace("four-way exterior split rejected " + a.Surface.GetType().Name + "/" + b.Surface.GetType().Name);
                                continue;
                            }
                        }
                        // An edge touching sides[0] takes split 0 and every other edge takes split
                        // 1, each with its parameters on a, b and the matching side face.
                        foreach (Edge edge in incident) {
                            int side = edge.PrimaryFace == sides[0] || edge.SecondaryFace == sides[0] ? 0 : 1;
                            splitPoints[(old, edge)] = splits[side];
                            splitUV[(old, edge, a)] = splitParameters[side][0];
                            splitUV[(old, edge, b)] = splitParameters[side][1];
                            splitUV[(old, edge, sides[side])] = splitParameters[side][2];
                        }
                        foreach (Edge pole in poles)
                            removedPoles.Add(pole);
                        // points keeps split 0 for lookups without a split entry. The join stores
                        // both points and their parameters on a and b for the seam built after the
                        // edge pass.
                        points[old] = splits[0];
                        vertexJoins.Add((a, b, old, splits[0], splits[1], splitParameters[0][0], splitParameters[1][0], splitParameters[0][1], splitParameters[1][1]));
                        Trace("split four-way vertex " + old.Position + " join=" + a.Surface.GetType().Name + "/" + b.Surface.GetType().Name
                            + " length=" + (splits[0].Position | splits[1].Position));
                        return true;
                    }
                }
                return false;
            }

            // Vertex pass: each source vertex moves to the common point of the supports of all
            // faces around it, plus the cap plane on the rim, starting from the source parameters.
            // If no common point lies within 4 × thickness, the notch split and then the four-way
            // split are tried, and failure of both rejects the shell.
            foreach (Vertex old in source.Vertices) {
                stage = "vertex " + old.Position;
                Face[] adjacent = source.Faces.Where(f => f.Vertices.Contains(old)).ToArray();
                List<ISurface> moving = adjacent.Select(f => supports[f]).ToList();
                List<GeoPoint2D> seeds = adjacent.Select(f => VertexUV(old, f)).ToList();
                if (rimVertices.Contains(old)) {
                    moving.Add(cap);
                    seeds.Add(cap.PositionOf(old.Position));
                }
                GeoPoint2D[] seed = seeds.ToArray();
                if (!TryMeet([.. moving], seed, old.Position, -distance * 4, out GeoPoint meeting)) {
                    if (TryNotch(old, adjacent) || TryFourWayStarRelief(old, adjacent))
                        continue;
                    return false;
                }
                // A meeting farther than 4 × thickness from the source vertex rejects the shell.
                if ((meeting | old.Position) > -distance * 4)
                    return false;
                points[old] = new Vertex(meeting);
                // seed now holds the parameters TryMeet settled on, because it writes them back
                // into the array. The trailing cap entry is not stored, since opening edges
                // compute their cap parameters from positions.
                for (int i = 0; i < adjacent.Length; i++)
                    vertexUV[(old, adjacent[i])] = seed[i];
            }

            // Faces are created empty and registered first so that edges can refer to them; their
            // surfaces and loops are set in the face pass.
            Shell shell = Shell.Construct();
            Dictionary<Face, Face> faceMap = source.Faces.ToDictionary(f => f, _ => Face.Construct());
            shell.SetFaces(faceMap.Values.ToArray());

            // Per-edge lookups: a split entry for this vertex and edge wins; otherwise the single
            // new vertex and its stored parameter apply.
            Vertex SplitOrOriginal(Vertex old, Edge edge) => splitPoints.TryGetValue((old, edge), out Vertex v) ? v : points[old];
            GeoPoint2D SplitUV(Vertex old, Edge edge, Face face) => splitUV.TryGetValue((old, edge, face), out GeoPoint2D uv) ? uv : vertexUV[(old, face)];

            // Edge pass: every source edge becomes one new edge between the new positions of its
            // vertices. It lies on the supports of its two faces, or on its one face's support and
            // the cap plane for an opening edge.
            foreach (Edge old in source.Edges) {
                if (removedPoles.Contains(old)) {
                    history[old] = null;
                    continue;
                }
                stage = "edge " + Array.IndexOf(source.Edges, old);
                Face first = old.PrimaryFace;
                Face second = old.SecondaryFace;
                Trace(stage + " " + first.Surface.GetType().Name + "/" + second?.Surface.GetType().Name);
                ISurface firstSupport = supports[first];
                ISurface secondSupport = second == null ? cap : supports[second];
                GeoPoint start = SplitOrOriginal(old.Vertex1, old).Position;
                GeoPoint end = SplitOrOriginal(old.Vertex2, old).Position;
                GeoPoint2D a0 = SplitUV(old.Vertex1, old, first);
                GeoPoint2D a1 = SplitUV(old.Vertex2, old, first);
                // The cap has no stored vertex parameters, so opening-edge parameters come from
                // projecting the new endpoints onto it.
                GeoPoint2D b0 = second == null ? secondSupport.PositionOf(start) : SplitUV(old.Vertex1, old, second);
                GeoPoint2D b1 = second == null ? secondSupport.PositionOf(end) : SplitUV(old.Vertex2, old, second);
                // Pole edges keep their parameter curves. A pole on the opening of a ruled face
                // whose support became a plane is dropped. Any other pole must still collapse to
                // one point on each of its offset supports.
                if (old.Curve3D == null) {
                    if (removedPoles.Contains(old)) { history[old] = null; continue; }
                    if (first.Surface is RuledSurface && firstSupport is PlaneSurface && second == null) { history[old] = null; continue; }
                    if (!TrySupportBoundaryOutsideShell(first, firstSupport, old, start, end) || (second != null && !TrySupportBoundaryOutsideShell(second, secondSupport, old, start, end)))
                        return false;
                    // Pole copies keep their parameter curves and orientation flags and only get
                    // the new vertices.
                    Edge copy = new(shell, null, faceMap[first], old.Curve2D(first).Clone(), old.Forward(first), second == null ? null : faceMap[second], second == null ? null : old.Curve2D(second).Clone(), second != null && old.Forward(second));
                    copy.Vertex1 = SplitOrOriginal(old.Vertex1, old);
                    copy.Vertex2 = SplitOrOriginal(old.Vertex2, old);
                    history[old] = copy;
                    continue;
                }

                // The allowed deviation from the source curve is the larger of 4 × thickness and
                // the bigger endpoint move plus one thickness. With thickness 0.5 and endpoints
                // moved 2.3 and 0.6, the limit is max(2, 2.8) = 2.8.
                double maximumTravel = Math.Max(-distance * 4, Math.Max(start | old.Curve3D.StartPoint, end | old.Curve3D.EndPoint) - distance);
                if (!TrySection(old, firstSupport, secondSupport, start, end, a0, a1, b0, b1, maximumTravel, out ICurve2D pa, out ICurve2D pb, out bool exactContact))
                    return false;
                // The 3D edge is the first support's parameter curve. It must start and end at the
                // new vertices within Tolerance and keep the source edge's direction at both ends,
                // shown by positive dot products.
                ICurve curve = new SurfaceCurve(firstSupport, pa.Clone());
                if ((curve.StartPoint | start) > Tolerance || (curve.EndPoint | end) > Tolerance
                    || curve.StartDirection * old.Curve3D.StartDirection <= 0
                    || curve.EndDirection * old.Curve3D.EndDirection <= 0)
                    return false;
                // Exact contact curves skip the sampled travel check; all others are compared with
                // the source curve at 129 equal parameter steps.
                if (!exactContact)
                    for (int i = 0; i <= 128; i++)
                        if ((curve.PointAt(i / 128d) | old.Curve3D.PointAt(i / 128d)) > maximumTravel)
                            return false;
                // TrySection returns curves running from Vertex1 to Vertex2, so they are reversed
                // for any face that uses the edge backward.
                bool firstForward = old.Forward(first);
                bool secondForward = second != null && old.Forward(second);
                if (!firstForward) pa.Reverse();
                if (second != null && !secondForward) pb.Reverse();
                Edge created = new(shell, curve, faceMap[first], pa, firstForward, second == null ? null : faceMap[second], second == null ? null : pb, secondForward);
                created.Vertex1 = SplitOrOriginal(old.Vertex1, old);
                created.Vertex2 = SplitOrOriginal(old.Vertex2, old);
                history[old] = created;
            }

            // Seam pass: each split vertex gets one shared edge closing the gap between its two
            // new points. The edge is stored under both joined faces and the source vertex so that
            // the face pass can insert it.
            Dictionary<(Face, Vertex), Edge> cornerSeams = [];
            foreach (var join in vertexJoins) {
                // The first joined face's outline edge that ends at the source vertex fixes the
                // seam's direction. If its rebuilt copy ends at split 1, the seam runs from split
                // 1 to split 2 on that face; otherwise it runs the other way.
                Edge cylinderEdge = join.Item1.OutlineEdges.Single(e => e.Curve3D != null && e.EndVertex(join.Item1) == join.Item3);
                bool cylinderForward = history[cylinderEdge].EndVertex(faceMap[join.Item1]) == join.Item4;
                Vertex start = cylinderForward ? join.Item4 : join.Item5;
                Vertex end = cylinderForward ? join.Item5 : join.Item4;
                GeoPoint2D s1 = cylinderForward ? join.Item6 : join.Item7;
                GeoPoint2D e1 = cylinderForward ? join.Item7 : join.Item6;
                GeoPoint2D s2 = cylinderForward ? join.Item8 : join.Item9;
                GeoPoint2D e2 = cylinderForward ? join.Item9 : join.Item8;
                // A temporary edge, attached to no shell, gives TrySection a straight 3D guide and
                // straight parameter guesses on both faces. pc2 is reversed because the shared
                // seam is used backward on the second face.
                Line seam = Line.Construct();
                seam.SetTwoPoints(start.Position, end.Position);
                Edge support = new(null, seam, join.Item1, new Line2D(s1, e1), true, join.Item2, new Line2D(e2, s2), false);
                if (!TrySection(support, supports[join.Item1], supports[join.Item2], start.Position, end.Position, s1, e1, s2, e2, -distance * 4, out ICurve2D pc1, out ICurve2D pc2, out _))
                    return false;
                pc2.Reverse();
                Edge shared = new(shell, new SurfaceCurve(supports[join.Item1], pc1.Clone()), faceMap[join.Item1], pc1, true, faceMap[join.Item2], pc2, false);
                shared.Vertex1 = start;
                shared.Vertex2 = end;
                cornerSeams[(join.Item1, join.Item3)] = shared;
                cornerSeams[(join.Item2, join.Item3)] = shared;
            }
            // Notch seams are built without sectioning. The rim and the foot share u on the first
            // lobe, so the seam there is the straight parameter segment between them. The second
            // lobe gets the same segment mapped through the equivalence transform and reversed to
            // match its backward use.
            foreach (var join in seamJoins) {
                Edge cylinderEdge = join.Item1.OutlineEdges.Single(e => e.EndVertex(join.Item1) == join.Item3);
                Vertex atStart = history[cylinderEdge].EndVertex(faceMap[join.Item1]);
                bool cylinderForward = atStart == join.Item4;
                Vertex end = cylinderForward ? join.Item5 : join.Item4;
                GeoPoint2D start1 = cylinderForward ? join.Item6 : join.Item7;
                GeoPoint2D end1 = cylinderForward ? join.Item7 : join.Item6;
                ModOp2D transform = join.Item8;
                Line2D cylinderSide = new(start1, end1);
                Line2D otherSide = new(transform * end1, transform * start1);
                Edge shared = new(shell, new SurfaceCurve(supports[join.Item1], cylinderSide.Clone()), faceMap[join.Item1],
                    cylinderSide, true, faceMap[join.Item2], otherSide, false);
                shared.Vertex1 = atStart; shared.Vertex2 = end;
                cornerSeams[(join.Item1, join.Item3)] = shared;
                cornerSeams[(join.Item2, join.Item3)] = shared;
            }

            // Face pass: outlines are rebuilt from the edge map, skipping edges mapped to null and
            // inserting a corner seam right after any edge whose end vertex, seen from this face,
            // was split.
            foreach (Face old in source.Faces) {
                stage = "face " + Array.IndexOf(source.Faces, old);
                Dictionary<Edge, Edge> map = history;
                List<Edge> outline = [];
                for (int i = 0; i < old.OutlineEdges.Length; i++) {
                    Edge copiedEdge = old.OutlineEdges[i];
                    Edge mappedEdge = map[copiedEdge];
                    if (mappedEdge != null) outline.Add(mappedEdge);
                    if (mappedEdge != null && cornerSeams.TryGetValue((old, copiedEdge.EndVertex(old)), out Edge closingSeam))
                        outline.Add(closingSeam);
                }
                // Hole loops are mapped edge by edge without seams or skipping.
                Edge[][] holes = Enumerable.Range(0, old.HoleCount)
                    .Select(h => old.HoleEdges(h).Select(e => map[e]).ToArray()).ToArray();
                // Pole edges in the new outline get a straight parameter connector from the
                // previous edge's end to the next edge's start. It is checked at 33 points to map
                // onto the pole vertex within 1e-7, and it is written to whichever side of the
                // edge belongs to this face.
                for (int i = 0; i < outline.Count; i++) {
                    Edge edge = outline[i];
                    if (edge.Curve3D == null) {
                        Face mappedFace = faceMap[old];
                        ICurve2D before = outline[(i + outline.Count - 1) % outline.Count].Curve2D(mappedFace);
                        ICurve2D after = outline[(i + 1) % outline.Count].Curve2D(mappedFace);
                        Line2D connector = new(before.EndPoint, after.StartPoint);
                        bool connects = true;
                        for (int j = 0; j <= 32; j++) if ((supports[old].PointAt(connector.PointAt(j / 32d)) | edge.Vertex1.Position) > 1e-7) { connects = false; break; }
                        if (!connects) return false;
                        if (edge.PrimaryFace == mappedFace) edge.PrimaryCurve2D = connector; else edge.SecondaryCurve2D = connector;
                    }
                }
                // A rebuilt face with zero or negative area rejects the shell after its outline is
                // traced.
                faceMap[old].Set(supports[old], outline.ToArray(), holes, false, true);
                faceMap[old].CopyAttributes(old);
                if (faceMap[old].Area.Area <= 0) {
                    Trace("invalid rebuilt face area=" + faceMap[old].Area.Area + " outline=" + faceMap[old].Area.Outline.Area + " sourceArea=" + old.Area.Area + " surface=" + supports[old].GetType().Name);
                    foreach (Edge edge in outline)
                        Trace("invalid face edge " + edge.Curve2D(faceMap[old]).StartPoint + "->" + edge.Curve2D(faceMap[old]).EndPoint + " physical=" + edge.StartVertex(faceMap[old]).Position + "->" + edge.EndVertex(faceMap[old]).Position);
                    return false;
                }
            }
            // The result must keep exactly as many open non-pole edges as the source, pass the
            // consistency check and pass the shared shell validation.
            shell.RebindTopologyOwners();
            shell.FreeCachedMemory();
            stage = "validation";
            if (shell.OpenEdgesExceptPoles.Length != openings.Length
                || !shell.CheckConsistency() || !BRepOffsetTrim.ValidateShellCandidate(shell, Tolerance, "loft inner skin", Trace, out _))
                return false;
            result = shell;
            return true;
        } catch (Exception exception) {
            Trace(stage + " " + exception);
            return false;
        } finally {
            Trace((result == null ? "rejected " : "accepted ") + stage);
        }
    }

    /// <summary>
    /// Accepts a curve that IsInPlane reports as lying in the plane, or one whose 65 evenly spaced
    /// points all lie within 1e-7 of it.
    /// </summary>
    private static bool IsInOpeningPlane(ICurve curve, Plane plane) {
        if (curve.IsInPlane(plane))
            return true;
        if (curve == null)
            return false;
        for (int i = 0; i <= 64; i++) {
            double t = i / 64d;
            if (Math.Abs(plane.Distance(curve.PointAt(t))) > 1e-7) {
                Trace("opening off plane type=" + curve.GetType().Name
                    + " t=" + t + " p=" + curve.PointAt(t)
                    + " distance=" + plane.Distance(curve.PointAt(t)));
                return false;
            }
        }
        return true;
    }

    /// <summary>
    /// Moves uv toward the foot of point on the surface with damped Gauss-Newton steps. It returns
    /// false only for a degenerate tangent frame or a non-finite step. When no step improves, when
    /// the 3D step drops below 1e-10, or after 30 rounds, it returns true with the best uv so far,
    /// so callers measure the remaining gap themselves.
    /// </summary>
    private static bool Project(ISurface surface, GeoPoint point, ref GeoPoint2D uv) {
        // Rolling fillets that do not continue for offsetting, bare or inside an OffsetSurface,
        // keep their parameters clamped to the unit square.
        bool closed = surface is RollingBallFilletSurface rolling && !rolling.ContinuesForOffset
            || surface is OffsetSurface { BaseSurface: RollingBallFilletSurface baseRolling } && !baseRolling.ContinuesForOffset;
        for (int i = 0; i < 30; i++) {
            GeoVector delta = point - surface.PointAt(uv);
            GeoVector uTan = surface.UDirection(uv), vTan = surface.VDirection(uv);
            // Solves the 2×2 normal equations [uu uv; uv vv]·(du, dv) = (delta·u, delta·v) by
            // Cramer's rule. The determinant test, scaled by the tangent lengths, rejects nearly
            // parallel tangents.
            double aa = uTan * uTan, ab = uTan * vTan, bb = vTan * vTan;
            double det = aa * bb - ab * ab;
            if (!double.IsFinite(det) || det <= aa * bb * 1e-14) return false;
            double du = (delta * uTan * bb - delta * vTan * ab) / det;
            double dv = (delta * vTan * aa - delta * uTan * ab) / det;
            if (!double.IsFinite(du) || !double.IsFinite(dv)) return false;
            GeoPoint2D accepted = uv;
            bool improved = false;
            GeoVector halfStep;
            // Step halving, up to 14 times down to a factor of 2^-13, takes the first scaled step
            // whose surface point is no farther from point than before, plus 1e-12. An
            // InvalidOperationException during evaluation just moves on to the next smaller step.
            for (int division = 0; division < 14; division++) {
                double scale = Math.Pow(0.5, division);
                accepted = new GeoPoint2D(uv.x + scale * du, uv.y + scale * dv);
                if (closed)
                    accepted = new GeoPoint2D(Math.Clamp(accepted.x, 0, 1), Math.Clamp(accepted.y, 0, 1));
                try {
                    if ((point | surface.PointAt(accepted)) <= delta.Length + 1e-12) {
                        improved = true;
                        break;
                    }
                } catch (InvalidOperationException) { }
            }
            if (!improved) return true;
            // halfStep is the linearised 3D length of the accepted step and serves as the stop
            // test.
            halfStep = (accepted.x - uv.x) * uTan + (accepted.y - uv.y) * vTan;
            uv = accepted;
            if (halfStep.Length < 1e-10)
                return true;
        }
        return true;
    }

    /// <summary>
    /// Finds one point on all the given surfaces near seed and writes the matching parameters into
    /// uv. Attempts run in order: the current parameters already agree; a degenerate boundary point
    /// of an offset ruled or setback support; the setback, rolling-ball and ruled-support contact
    /// solvers; and finally a general Newton iteration. Every accepted point lies within maxTravel
    /// of seed.
    /// </summary>
    private static bool TryMeet(ISurface[] surfaces, GeoPoint2D[] uv, GeoPoint seed,
        double maxTravel, out GeoPoint point) {
        // Fast path: the first surface's point is accepted when it is within reach and every other
        // surface evaluates within 1e-9 of it at its current parameters.
        GeoPoint retained = surfaces[0].PointAt(uv[0]);
        if ((retained | seed) <= maxTravel && Enumerable.Range(1, surfaces.Length - 1)
            .All(i => (surfaces[i].PointAt(uv[i]) | retained) < 1e-9)) {
            point = retained;
            return true;
        }
        for (int movedIndex = 0; movedIndex < surfaces.Length; movedIndex++) {
            if (surfaces[movedIndex] is not OffsetSurface moved)
                continue;
            // An offset ruled support sitting at u = 0 or 1, where that boundary is a declared
            // pole or its two curves meet, or an offset setback at a pole, offers its current
            // point as the answer. All other surfaces are projected onto it, and it is accepted
            // when every one evaluates within 1e-9.
            bool boundaryDegenerate = moved.BaseSurface is RuledSurface ruled
                && (Math.Abs(uv[movedIndex].x) <= 1e-12 || Math.Abs(uv[movedIndex].x - 1) <= 1e-12)
                && (ruled.IsTopologicalPole(uv[movedIndex].x)
                    || (ruled.FirstCurve.PointAt(uv[movedIndex].x)
                        | ruled.SecondCurve.PointAt(uv[movedIndex].x)) <= 1e-12);
            bool setbackCorner = moved.BaseSurface is TangentSetbackSurface setback
                && setback.IsPole(uv[movedIndex].x);
            if (!boundaryDegenerate && !setbackCorner)
                continue;
            GeoPoint setbackPoint = moved.PointAt(uv[movedIndex]);
            if ((setbackPoint | seed) > maxTravel)
                continue;
            GeoPoint2D[] projected = (GeoPoint2D[])uv.Clone();
            bool compatible = true;
            for (int i = 0; i < surfaces.Length; i++) {
                if (i != movedIndex && !Project(surfaces[i], setbackPoint, ref projected[i])) { compatible = false; break; }
                if ((surfaces[i].PointAt(projected[i]) | setbackPoint) > 1e-9) { compatible = false; break; }
            }
            if (compatible) {
                Array.Copy(projected, uv, uv.Length);
                point = setbackPoint;
                return true;
            }
        }
        if (TryMeetOnSetbackContact(surfaces, uv, seed, maxTravel, out point))
            return true;
        if (TryMeetOnRollingContact(surfaces, uv, seed, maxTravel, out point))
            return true;
        if (TryMeetOnRuledSupport(surfaces, uv, seed, maxTravel, out point))
            return true;
        // General case, starting at seed: each round projects the point onto every surface and
        // replaces each surface by its tangent plane at the foot. The point then moves by the
        // least-squares solution of normal·move = normal·(foot − point).
        point = seed;
        for (int iteration = 0; iteration < 30; iteration++) {
            DenseMatrix normals = new(surfaces.Length, 3);
            DenseVector residual = new(surfaces.Length);
            double maximumGap = 0;
            for (int i = 0; i < surfaces.Length; i++) {
                if (!Project(surfaces[i], point, ref uv[i])) {
                    Trace("meet projection rejected iteration=" + iteration + " support=" + i + " type=" + surfaces[i].GetType().Name + " uv=" + uv[i] + " point=" + point);
                    return false;
                }
                GeoVector normal = surfaces[i].GetNormal(uv[i]).Normalized;
                GeoVector delta = surfaces[i].PointAt(uv[i]) - point;
                maximumGap = Math.Max(maximumGap, delta.Length);
                normals[i, 0] = normal.x;
                normals[i, 1] = normal.y;
                normals[i, 2] = normal.z;
                residual[i] = normal * delta;
            }
            if (maximumGap < 1e-9) return true;
            // The SVD gives the minimum-norm solution. Directions whose singular value is below
            // 1e-8 of the largest are dropped, so with only two surfaces, or tangent ones, the
            // point moves only along constrained directions. For three perpendicular planes, one
            // step lands exactly on the corner.
            Svd<double> svd = normals.Svd(true);
            DenseVector move = new DenseVector(3);
            for (int direction = 0; direction < svd.S.Count; direction++) {
                if (svd.S[direction] < svd.S[0] * 1e-8) continue;
                double coefficient = 0;
                for (int row = 0; row < surfaces.Length; row++) coefficient += svd.U[row, direction] * residual[row];
                coefficient /= svd.S[direction];
                for (int axis = 0; axis < 3; axis++) move[axis] += svd.VT[direction, axis] * coefficient;
            }
            point += new GeoVector(move[0], move[1], move[2]);
            // The iteration fails on a non-finite point or when the point leaves the maxTravel
            // ball around seed. After 30 rounds without converging, the remaining gaps are traced
            // and false is returned.
            if (!double.IsFinite(point.x) || !double.IsFinite(point.y) || !double.IsFinite(point.z) || (point | seed) > maxTravel) return false;
        }
        Trace("meet did not converge seed=" + seed + " point=" + point);
        for (int i = 0; i < surfaces.Length; i++) Trace("meet support=" + i + " type=" + surfaces[i].GetType().Name + " uv=" + uv[i] + " gap=" + (surfaces[i].PointAt(uv[i]) | point).ToString("R"));
        return false;
    }

    /// <summary>
    /// Three-surface case with one offset tangent setback. It looks for a second surface that
    /// yields a contact curve with the setback, while the third surface must be a plane. It then
    /// slides along the shared contact parameter until the point reaches the plane.
    /// </summary>
    private static bool TryMeetOnSetbackContact(ISurface[] surfaces, GeoPoint2D[] uv, GeoPoint seed, double maxTravel, out GeoPoint point) {
        point = GeoPoint.Invalid;
        if (surfaces.Length != 3) return false;
        for (int movedIndex = 0; movedIndex < 3; movedIndex++) {
            if (surfaces[movedIndex] is not OffsetSurface { BaseSurface: TangentSetbackSurface setback } moved)
                continue;
            for (int contactIndex = 0; contactIndex < 3; contactIndex++) {
                if (contactIndex == movedIndex) continue;
                ISurface baseSupport = surfaces[contactIndex];
                ISurface support;
                // A support offset by the same amount is replaced by its base surface, and a plane
                // or cylinder is offset back by the setback's offset; any other kind is skipped.
                if (baseSupport is OffsetSurface offsetSupport && offsetSupport.Offset == moved.Offset)
                    support = offsetSupport.BaseSurface;
                else if (baseSupport is PlaneSurface || baseSupport is ICylinder)
                    support = baseSupport.GetOffsetSurface(-moved.Offset);
                else continue;
                // Indices 0, 1 and 2 sum to 3, so the remaining index is 3 minus the other two;
                // for moved 0 and contact 2 it is 1.
                int planeIndex = 3 - movedIndex - contactIndex;
                if (surfaces[planeIndex] is not PlaneSurface plane) continue;
                if (!setback.TryContactCurve(uv[movedIndex], support, out ICurve2D movedContact, out ICurve2D contactSupport))
                    continue;
                // The start parameter is the position of the current setback parameter on the
                // contact curve, clamped to [0, 1].
                double line = Math.Clamp(movedContact.PositionOf(uv[movedIndex]), 0, 1);
                GeoVector planeNormal = plane.GetNormal(GeoPoint2D.Origin).Normalized;
                // Newton steps on the contact parameter: residual is the signed distance to the
                // plane. Its derivative is the contact curve tangent pushed through the surface's
                // u and v directions and dotted with the plane normal. Steps stay in [0, 1], and a
                // vanishing derivative or a step below 1e-14 abandons this pairing.
                for (int iteration = 0; iteration < 40; iteration++) {
                    GeoPoint2D movedUV = movedContact.PointAt(line);
                    GeoPoint candidate = moved.PointAt(movedUV);
                    GeoPoint2D planeUV = plane.PositionOf(candidate);
                    double residual = (candidate - plane.PointAt(planeUV)) * planeNormal;
                    // On reaching the plane, the contact support's curve parameter must evaluate
                    // within 1e-9 of the point on the surface actually passed in, and the point
                    // must be within reach, before all three parameters are written back.
                    if (Math.Abs(residual) < 1e-9) {
                        GeoPoint2D contactUV = contactSupport.PointAt(line);
                        if ((candidate | seed) > maxTravel || (baseSupport.PointAt(contactUV) | candidate) > 1e-9)
                            break;
                        uv[movedIndex] = movedUV; uv[contactIndex] = contactUV; uv[planeIndex] = planeUV; point = candidate;
                        return true;
                    }
                    GeoVector2D tangent = movedContact.DirectionAt(line);
                    double derivative = (tangent.x * moved.UDirection(movedUV) + tangent.y * moved.VDirection(movedUV)) * planeNormal;
                    if (Math.Abs(derivative) < 1e-12) break;
                    double next = Math.Clamp(line - residual / derivative, 0, 1);
                    if (Math.Abs(next - line) < 1e-14) break;
                    line = next;
                }
            }
        }
        return false;
    }

    /// <summary>
    /// Three-surface case with one offset ruled support. It runs a Newton search in that support's
    /// (u, v) for a point whose signed distances to the other two surfaces are both zero,
    /// restarting from several seeds.
    /// </summary>
    private static bool TryMeetOnRuledSupport(ISurface[] surfaces, GeoPoint2D[] parameters, GeoPoint seed, double maxTravel, out GeoPoint point) {
        point = GeoPoint.Invalid;
        if (surfaces.Length != 3) return false;
        for (int moving = 0; moving < surfaces.Length; moving++) {
            if (surfaces[moving] is not OffsetSurface { BaseSurface: RuledSurface } rollingOffset)
                continue;
            int[] other = Enumerable.Range(0, 3).Where(i => i != moving).ToArray();
            // Seeds: first the current parameters with u kept in [0.001, 0.999], then nine grid
            // seeds with u in 0.1, 0.01 and 0.5 and v in 0.5, 0.1 and 0.9. The u values are
            // mirrored to 1 − u when the current u is at least 0.5, so with u 0.97 the grid uses
            // 0.9, 0.99 and 0.5.
            List<GeoPoint2D> starts = [new(Math.Clamp(parameters[moving].x, 0.001, 0.999), Math.Clamp(parameters[moving].y, 0, 1))];
            foreach (double x in (double[])[0.1, 0.01, 0.5])
                foreach (double y in (double[])[0.5, 0.1, 0.9])
                    starts.Add(new(parameters[moving].x < .5 ? x : 1 - x, y));
            foreach (GeoPoint2D start in starts) {
                GeoPoint2D uv = start;
                // projected carries the other supports' parameters between residual evaluations of
                // one seed, so each projection starts from the previous foot.
                GeoPoint2D[] projected = (GeoPoint2D[])parameters.Clone();
                bool Residual(GeoPoint2D value, out double[] errors, out GeoVector[] normals) {
                    errors = new double[2]; normals = new GeoVector[2];
                    GeoPoint candidate = surfaces[moving].PointAt(value);
                    for (int i = 0; i < 2; i++) {
                        int support = other[i];
                        if (!Project(surfaces[support], candidate, ref projected[support])) return false;
                        normals[i] = surfaces[support].GetNormal(projected[support]).Normalized;
                        errors[i] = (candidate - surfaces[support].PointAt(projected[support])) * normals[i];
                    }
                    return true;
                }
                // An InvalidOperationException during one seed abandons that seed only.
                try {
                for (int iteration = 0; iteration < 60; iteration++) {
                    if (!Residual(uv, out double[] residual, out GeoVector[] normals)) break;
                    double gap = Math.Max(Math.Abs(residual[0]), Math.Abs(residual[1]));
                    if (gap < 1e-10) {
                        GeoPoint candidate = surfaces[moving].PointAt(uv);
                        // A converged seed is accepted only within reach and when both other
                        // surfaces evaluate within 1e-9 of the point; otherwise the next seed is
                        // tried.
                        if ((candidate | seed) <= maxTravel && !other.Any(k => (surfaces[k].PointAt(projected[k]) | candidate) > 1e-9)) {
                            projected[moving] = uv;
                            Array.Copy(projected, parameters, 3);
                            point = candidate;
                            return true;
                        }
                        break;
                    }
                    GeoVector uTan = surfaces[moving].UDirection(uv), vTan = surfaces[moving].VDirection(uv);
                    // The Jacobian of the two residuals with respect to (u, v) is inverted by
                    // Cramer's rule. The step is then halved up to 20 times, keeping u strictly
                    // inside (0, 1) and v in [0, 1], until the larger residual drops.
                    double a = uTan * normals[0], b = vTan * normals[0], c = uTan * normals[1], d = vTan * normals[1];
                    double detJ = a * d - b * c;
                    if (!double.IsFinite(detJ) || Math.Abs(detJ) < 1e-16) break;
                    GeoVector2D delta = new((d * residual[0] - b * residual[1]) / detJ, (a * residual[1] - c * residual[0]) / detJ);
                    bool accepted = false;
                    for (int division = 0; division < 20; division++) {
                        GeoPoint2D next = uv - Math.Pow(.5, division) * delta;
                        if (next.x <= 0 || next.x >= 1 || next.y < 0 || next.y > 1) continue;
                        if (Residual(next, out double[] nextResidual, out _) && Math.Max(Math.Abs(nextResidual[0]), Math.Abs(nextResidual[1])) < gap) {
                            uv = next; accepted = true; break;
                        }
                    }
                    if (!accepted) break;
                }
                } catch (InvalidOperationException) { }
            }
        }
        return false;
    }

    /// <summary>
    /// For an offset rolling-ball fillet or corner whose current u lies on boundary 0 or 1, it
    /// slides along v on that boundary. One other surface must admit a contact parameter there, and
    /// the remaining surfaces are matched by one-dimensional Gauss-Newton steps on v.
    /// </summary>
    private static bool TryMeetOnRollingContact(ISurface[] surfaces, GeoPoint2D[] uv, GeoPoint seed, double maxTravel, out GeoPoint point) {
        point = GeoPoint.Invalid;
        for (int rolling = 0; rolling < surfaces.Length; rolling++) {
            if (surfaces[rolling] is not OffsetSurface { BaseSurface: RollingBallFilletSurface or RollingBallCornerSurface } offset)
                continue;
            RollingBallFilletSurface rollingSurface = offset.BaseSurface as RollingBallFilletSurface;
            RollingBallCornerSurface cornerSurface = offset.BaseSurface as RollingBallCornerSurface;
            double boundary = uv[rolling].x < 0.5 ? 0 : 1;
            if (Math.Abs(uv[rolling].x - boundary) > 1e-8)
                continue;
            // Contact lookup for one other surface: corners use their own offset contact. Fillets
            // try the cylinder offset contact first and then, for a support offset by the same
            // amount, contact with that support's base.
            bool TryContactParameter(double parameter, int index, out GeoPoint2D contactUV) {
                contactUV = GeoPoint2D.Origin;
                if (cornerSurface != null)
                    return cornerSurface.TryGetOffsetContactParameter(boundary, parameter, offset.Offset, surfaces[index], out contactUV);
                if (rollingSurface.TryGetCylinderOffsetContactParameter(boundary, parameter, offset.Offset, surfaces[index], out contactUV))
                    return true;
                return surfaces[index] is OffsetSurface support && support.Offset == offset.Offset
                    && rollingSurface.TryGetContactParameter(boundary, parameter, support.BaseSurface, out contactUV);
            }
            // The first surface with a contact parameter at the starting v becomes the contact
            // surface. It is left out of the gap sum, and at least one further surface must
            // remain.
            int contactIndex = -1;
            for (int i = 0; i < surfaces.Length; i++)
                if (i != rolling && TryContactParameter(uv[rolling].y, i, out _)) { contactIndex = i; break; }
            if (contactIndex < 0) continue;
            if (cornerSurface != null)
                Trace("corner contact solve start=" + uv[rolling] + " support=" + surfaces[contactIndex].GetType().Name);
            int[] applicable = Enumerable.Range(0, surfaces.Length).Where(i => i != rolling && i != contactIndex).ToArray();
            if (applicable.Length == 0) continue;
            double v = uv[rolling].y;
            for (int iteration = 0; iteration < 30; iteration++) {
                GeoPoint rollingPoint = offset.PointAt(new GeoPoint2D(boundary, v));
                double maximumGap = 0, residualDerivative = 0, derivativeSquared = 0;
                bool rollingContinues = cornerSurface != null || rollingSurface.ContinuesForOffset;
                // The boundary tangent is a central difference with step 1e-5, clamped to [0, 1]
                // when the fillet does not continue for offsetting.
                double left = rollingContinues ? v - 1e-5 : Math.Max(0, v - 1e-5);
                double right = rollingContinues ? v + 1e-5 : Math.Min(1, v + 1e-5);
                if (right <= left) break;
                GeoVector boundaryTangent = (offset.PointAt(new GeoPoint2D(boundary, right))
                    - offset.PointAt(new GeoPoint2D(boundary, left))) / (right - left);
                GeoPoint2D[] candidate = (GeoPoint2D[])uv.Clone();
                bool projectable = true;
                foreach (int i in applicable) {
                    if (!Project(surfaces[i], rollingPoint, ref candidate[i])) { projectable = false; break; }
                    GeoVector normal = surfaces[i].GetNormal(candidate[i]).Normalized;
                    double gap = (rollingPoint - surfaces[i].PointAt(candidate[i])) * normal;
                    // The update is v -= Σ gap·d / Σ d², where d is the normal component of the
                    // boundary tangent. One surface with gap 0.002 and d 0.4 moves v by −0.005.
                    double derivative = normal * boundaryTangent;
                    maximumGap = Math.Max(maximumGap, Math.Abs(gap));
                    residualDerivative += gap * derivative;
                    derivativeSquared += derivative * derivative;
                }
                if (!projectable) break;
                if (maximumGap < 1e-10) {
                    if ((rollingPoint | seed) > maxTravel) break;
                    // Once converged, the contact parameter is recomputed at the final v. The
                    // contact surface and every other surface must evaluate within 1e-9 of the
                    // boundary point before uv is overwritten.
                    GeoPoint2D[] accepted = (GeoPoint2D[])uv.Clone();
                    accepted[rolling] = new GeoPoint2D(boundary, v);
                    if (!TryContactParameter(v, contactIndex, out accepted[contactIndex])) break;
                    // A true contact only constrains two surfaces. Keep every
                    // other support exactly at the candidate's projection.
                    bool commonPoint = (surfaces[contactIndex].PointAt(accepted[contactIndex]) | rollingPoint) <= 1e-9;
                    foreach (int i in applicable) {
                        accepted[i] = candidate[i];
                        commonPoint &= (surfaces[i].PointAt(accepted[i]) | rollingPoint) <= 1e-9;
                    }
                    if (!commonPoint) {
                        if (cornerSurface == null) break;
                        Trace("corner contact validation failed commonGap=" + (surfaces[contactIndex].PointAt(accepted[contactIndex]) | rollingPoint));
                        break;
                    }
                    Array.Copy(accepted, uv, uv.Length);
                    point = rollingPoint;
                    if (cornerSurface != null) Trace("corner contact accepted v=" + v);
                    return true;
                }
                // A vanishing derivative sum, or a step below 1e-14, ends the search for this
                // surface.
                if (derivativeSquared < 1e-20) break;
                double next = rollingContinues ? v - residualDerivative / derivativeSquared
                    : Math.Clamp(v - residualDerivative / derivativeSquared, 0, 1);
                if (Math.Abs(next - v) < 1e-14) break;
                v = next;
            }
        }
        return false;
    }

    /// <summary>
    /// Computes parameter curves pcA on first and pcB on second for the intersection running from
    /// start to end, with end parameters a0, a1 and b0, b1. Exact constructions are tried first and
    /// set exactContact. Otherwise the intersection is sampled with TryMeet and fitted with cubic
    /// B-splines until the two fits agree within 1e-7.
    /// </summary>
    private static bool TrySection(Edge old, ISurface first, ISurface second,
        GeoPoint start, GeoPoint end, GeoPoint2D a0, GeoPoint2D a1, GeoPoint2D b0, GeoPoint2D b1,
        double maxTravel, out ICurve2D pcA, out ICurve2D pcB, out bool exactContact) {
        pcA = pcB = null;
        exactContact = false;
        // The setback solvers are tried with either support acting as the setback. When it is the
        // second support, the output arguments are swapped so pcA still belongs to first.
        if (first is OffsetSurface firstOffset && TryTangentSetbackContact(firstOffset, second, a0, a1, old, first, start, end, out pcA, out pcB))
            { exactContact = true; return true; }
        if (second is OffsetSurface secondOffset && TryTangentSetbackContact(secondOffset, first, b0, b1, old, first, start, end, out pcB, out pcA))
            { exactContact = true; return true; }
        if (first is OffsetSurface normalTrimFirst && TryNormalOffsetSetbackContact(normalTrimFirst, second, a0, a1, start, end, out pcA, out pcB))
            { exactContact = true; return true; }
        if (second is OffsetSurface normalTrimSecond && TryNormalOffsetSetbackContact(normalTrimSecond, first, b0, b1, start, end, out pcB, out pcA))
            { exactContact = true; return true; }
        // When a setback support is involved and the edge is two-sided, the old parameter curves,
        // turned to run along the edge, are reused unchanged if they map onto both new supports
        // within 1e-7 at 129 points.
        if ((first is OffsetSurface firstSetback && firstSetback.BaseSurface is TangentSetbackSurface)
            || (second is OffsetSurface secondSetback && secondSetback.BaseSurface is TangentSetbackSurface)) {
            ICurve2D uv1 = old.Curve2D(old.PrimaryFace)?.Clone();
            ICurve2D uv2 = old.SecondaryFace == null ? null : old.Curve2D(old.SecondaryFace)?.Clone();
            if (uv1 != null && uv2 != null) {
                if (!old.Forward(old.PrimaryFace)) uv1.Reverse();
                if (!old.Forward(old.SecondaryFace)) uv2.Reverse();
                bool exact = (first.PointAt(uv1.StartPoint) | start) < 1e-7
                    && (first.PointAt(uv1.EndPoint) | end) < 1e-7;
                for (int i = 0; exact && i <= 128; i++)
                    exact = (first.PointAt(uv1.PointAt(i / 128.0)) | second.PointAt(uv2.PointAt(i / 128.0))) < 1e-7;
                if (exact) { pcA = uv1; pcB = uv2; exactContact = true; return true; }
            }
        }
        // Covers an offset rolling fillet next to an offset corner at the same offset, or two such
        // fillets whose sections are constant in v and whose ContactDefinition entries agree at
        // the edge. Straight parameter lines between the end parameters are used if they coincide
        // in 3D within 1e-7 at 129 points.
        if (first is OffsetSurface firstRolling && second is OffsetSurface secondRolling
            && firstRolling.Offset == secondRolling.Offset
            && ((firstRolling.BaseSurface is RollingBallFilletSurface && secondRolling.BaseSurface is RollingBallCornerSurface)
                || (firstRolling.BaseSurface is RollingBallCornerSurface && secondRolling.BaseSurface is RollingBallFilletSurface)
                || (firstRolling.BaseSurface is RollingBallFilletSurface firstFillet && secondRolling.BaseSurface is RollingBallFilletSurface secondFillet
                && Math.Abs(a0.y - a1.y) < 1e-9 && Math.Abs(b0.y - b1.y) < 1e-9
                && Math.Abs(firstFillet.ContactDefinition.Item4 - secondFillet.ContactDefinition.Item4) < 1e-9
                && (firstFillet.ContactDefinition.Item3.PointAt(a0.y) | secondFillet.ContactDefinition.Item3.PointAt(b0.y)) < 1e-7))) {
            Line2D rollingRequested = new(a0, a1), supportRequested = new(b0, b1);
            bool exact = true;
            for (int i = 0; i <= 128; i++)
                if ((first.PointAt(rollingRequested.PointAt(i / 128d)) | second.PointAt(supportRequested.PointAt(i / 128d))) > 1e-7) { exact = false; break; }
            if (exact) { pcA = rollingRequested; pcB = supportRequested; exactContact = true; return true; }
        }
        if (first is OffsetSurface { BaseSurface: RollingBallCornerSurface } || second is OffsetSurface { BaseSurface: RollingBallCornerSurface })
            Trace("corner section endpoints=" + a0 + " -> " + a1 + " other=" + b0 + " -> " + b1);
        // Constant-u boundary lines of rolling-ball offsets against a neighbouring surface go
        // through TryRollingBallCylinderContact, again in either order.
        if (first is OffsetSurface cylinderOffset && TryRollingBallCylinderContact(cylinderOffset, second, a0, a1, out pcA, out pcB)
            || second is OffsetSurface secondCylinderOffset && TryRollingBallCylinderContact(secondCylinderOffset, first, b0, b1, out pcB, out pcA)) {
            exactContact = true; return true;
        }
        // Marching fallback. The initial guesses are the old parameter curves turned to the edge's
        // direction. For an opening edge, the second guess is the old 3D curve projected onto
        // second, and a plane support that replaced a ruled face gets the old curve projected onto
        // it.
        ICurve2D oldPrimaryUV = old.Curve2D(old.PrimaryFace).Clone();
        if (!old.Forward(old.PrimaryFace)) oldPrimaryUV.Reverse();
        ICurve2D oldSecondaryUV = old.SecondaryFace == null
            ? second.GetProjectedCurve(old.Curve3D, Tolerance)
            : old.Curve2D(old.SecondaryFace).Clone();
        if (old.SecondaryFace != null && !old.Forward(old.SecondaryFace)) oldSecondaryUV.Reverse();
        ICurve2D pcA0 = oldPrimaryUV, pcB0 = oldSecondaryUV;
        if (first is PlaneSurface && old.PrimaryFace.Surface is RuledSurface)
            pcA0 = first.GetProjectedCurve(old.Curve3D, 1e-8);
        if (second is PlaneSurface && old.SecondaryFace?.Surface is RuledSurface)
            pcB0 = second.GetProjectedCurve(old.Curve3D, 1e-8);
        // samples caches solved parameter pairs by curve parameter. Entries at 0 and 1 hold the
        // given end parameters, so every new knot has neighbours on both sides.
        Dictionary<double, (GeoPoint2D, GeoPoint2D)> samples = [];
        bool traceSection = Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_THICK") == "1"
            && ((first is OffsetSurface ruledFirst && ruledFirst.BaseSurface is RuledSurface)
                || (second is OffsetSurface ruledSecond && ruledSecond.BaseSurface is RuledSurface));
        if (traceSection) Trace("ruled section old=" + old.Curve3D.StartPoint + "->" + old.Curve3D.EndPoint
            + " new=" + start + "->" + end + " uv=" + a0 + "->" + a1 + " / " + b0 + "->" + b1);
        samples[0] = (a0, b0);
        samples[1] = (a1, b1);
        // Knots start at 17 even values in [0, 1]. Each pass solves any new knots, fits and
        // refines where the fit fails, for at most 32 passes or until more than 2049 knots exist.
        SortedSet<double> knots = new(Enumerable.Range(0, 17).Select(i => i / 16.0));
        for (int pass = 0; pass < 32 && knots.Count <= 2049; pass++) {
            int count = knots.Count;
            GeoPoint2D[] p1 = new GeoPoint2D[count], p2 = new GeoPoint2D[count];
            double[] parameters = [.. knots];
            // At an end that lies on a declared ruled pole, y is extrapolated linearly from the
            // two next samples while x is kept. The adjusted parameter is used only if it still
            // evaluates within 1e-9 of the same point.
            void MatchPoleLimit(ISurface support, GeoPoint2D[] values, bool atEnd) {
                int c = atEnd ? count - 1 : 0;
                int i = atEnd ? count - 2 : 1;
                int j = atEnd ? count - 3 : 2;
                if (support is not OffsetSurface { BaseSurface: RuledSurface surface } offset
                    || !surface.IsTopologicalPole(values[c].x))
                    return;
                double t = parameters[c], t1 = parameters[i], t2 = parameters[j];
                double y = values[i].y + (t - t1) / (t2 - t1) * (values[j].y - values[i].y);
                GeoPoint2D adjusted = new(values[c].x, y);
                if (adjusted.IsValid && (support.PointAt(adjusted) | support.PointAt(values[c])) <= 1e-9)
                    values[c] = adjusted;
            }
            for (int i = 0; i < count; i++) {
                double t = parameters[i];
                if (!samples.TryGetValue(t, out var pair)) {
                    // For a new sample, the old curve point is shifted by the end displacements
                    // blended linearly in t. A plane through that point, normal to the old curve,
                    // pins the solution along the edge, and TryMeet finds the point on first,
                    // second and that plane.
                    GeoPoint candidate = old.Curve3D.PointAt(t)
                        + (1 - t) * (start - old.Curve3D.StartPoint)
                        + t * (end - old.Curve3D.EndPoint);
                    PlaneSurface cellPlane = new(new Plane(candidate, old.Curve3D.DirectionAt(t)));
                    double left = samples.Keys.Where(p => p < t).Max(), right = samples.Keys.Where(p => p > t).Min();
                    // Parameter guesses follow the old parameter curve, corrected by the
                    // neighbours' corrections blended linearly; for t = 0.5 between samples at
                    // 0.25 and 1, the weights are 2/3 and 1/3.
                    double ratio = (t - left) / (right - left);
                    GeoPoint2D[] initial = [
                        pcA0.PointAt(t) + (1 - ratio) * (samples[left].Item1 - pcA0.PointAt(left)) + ratio * (samples[right].Item1 - pcA0.PointAt(right)),
                        pcB0.PointAt(t) + (1 - ratio) * (samples[left].Item2 - pcB0.PointAt(left)) + ratio * (samples[right].Item2 - pcB0.PointAt(right)),
                        cellPlane.PositionOf(candidate)];
                    if (!TryMeet([first, second, cellPlane], initial, candidate, maxTravel, out _))
                        return false;
                    pair = (initial[0], initial[1]);
                    samples[t] = pair;
                }
                p1[i] = pair.Item1; p2[i] = pair.Item2;
                if (traceSection && pass == 0) Trace("ruled sample t=" + t
                    + " a=" + p1[i] + " b=" + p2[i] + " p=" + first.PointAt(p1[i]));
            }
            MatchPoleLimit(first, p1, false);
            MatchPoleLimit(first, p1, true);
            MatchPoleLimit(second, p2, false);
            MatchPoleLimit(second, p2, true);
            // The end samples are rewritten so that pole adjustments carry into later passes.
            samples[0] = (p1[0], p2[0]);
            samples[1] = (p1[count - 1], p2[count - 1]);
            ICurve2D csA = new BSpline2D(p1, parameters, 3);
            ICurve2D csB = new BSpline2D(p2, parameters, 3);
            double maximumGap = 0;
            // Each span is checked at five points. A span whose two surface points differ by more
            // than 1e-7 gets its midpoint as a new knot, so [0.25, 0.3125] adds 0.28125.
            for (int i = 0; i < count - 1; i++) {
                double segment = 0;
                for (int k = 0; k <= 4; k++) {
                    double sampleParameter = parameters[i] + (parameters[i + 1] - parameters[i]) * k / 4.0;
                    segment = Math.Max(segment, first.PointAt(csA.PointAt(sampleParameter)) | second.PointAt(csB.PointAt(sampleParameter)));
                }
                maximumGap = Math.Max(maximumGap, segment);
                if (segment > 1e-7) knots.Add((parameters[i] + parameters[i + 1]) * .5);
            }
            Trace("section samples=" + count + " gap=" + maximumGap.ToString("R"));
            // Success needs every span within 1e-7; using up all passes returns false.
            if (maximumGap <= 1e-7) { pcA = csA; pcB = csB; return true; }
        }
        return false;
    }

    /// <summary>
    /// Checks that a pole edge still collapses on the offset support: the new endpoints coincide
    /// within 1e-7, and 33 points of its parameter curve all evaluate to the start.
    /// </summary>
    private static bool TrySupportBoundaryOutsideShell(Face support, ISurface offset,
        Edge edge, GeoPoint start, GeoPoint end) {
        ICurve2D uv = edge.Curve2D(support);
        if (uv == null || (start | end) > 1e-7)
            return false;
        for (int i = 0; i <= 32; i++)
            if ((offset.PointAt(uv.PointAt(i / 32d)) | start) > 1e-7)
                return false;
        return true;
    }

    /// <summary>
    /// Exact rim curve where an offset tangent setback with a free top meets a plane. The source
    /// edge must run along v = 1 on its face and span distinct u values. A support-transition locus
    /// gives matching contact curves on both sides, accepted when their ends hit start and end and
    /// 129 samples stay in the unit square and coincide within 1e-7.
    /// </summary>
    private static bool TryTangentSetbackContact(OffsetSurface offset, ISurface other,
        GeoPoint2D begin, GeoPoint2D finish, Edge sourceEdge, ISurface firstSupport, GeoPoint start, GeoPoint end,
        out ICurve2D first, out ICurve2D second) {
        first = second = null;
        if (offset.BaseSurface is not TangentSetbackSurface setback || !setback.HasFreeTop
            || other is not PlaneSurface) return false;
        // The face is chosen by reference: the primary face when the offset is the first support
        // passed to TrySection, otherwise the secondary face.
        Face face = ReferenceEquals(offset, firstSupport) ? sourceEdge.PrimaryFace : sourceEdge.SecondaryFace;
        if (face == null) return false;
        ICurve2D sourceUV = sourceEdge.Curve2D(face);
        if (Math.Abs(sourceUV.StartPoint.y - 1) > 1e-8 || Math.Abs(sourceUV.EndPoint.y - 1) > 1e-8
            || Math.Abs(begin.x - finish.x) < 1e-8) return false;
        RollingBallSupportTransition.Locus locus = new(offset, other,
            begin.x, finish.x, (begin.y + finish.y) * .5, other);
        first = new RollingBallSupportTransition.ContactCurve(locus, true);
        second = new RollingBallSupportTransition.ContactCurve(locus, false);
        if ((offset.PointAt(first.StartPoint) | start) > 1e-7 || (offset.PointAt(first.EndPoint) | end) > 1e-7)
            return false;
        for (int i = 0; i <= 128; i++) {
            GeoPoint2D point = first.PointAt(i / 128.0);
            if (point.x < -1e-8 || point.x > 1 + 1e-8 || point.y < -1e-8 || point.y > 1 + 1e-8
                || (offset.PointAt(point) | other.PointAt(second.PointAt(i / 128.0))) > 1e-7)
                return false;
        }
        Trace("exact setback rim");
        return true;
    }

    /// <summary>
    /// Exact section along a setback's contact curve with the neighbouring support. That support is
    /// reduced to its base when offset by the same amount, or offset back when it is a plane or
    /// cylinder; any other kind is refused.
    /// </summary>
    private static bool TryNormalOffsetSetbackContact(OffsetSurface offset, ISurface other,
        GeoPoint2D begin, GeoPoint2D finish, GeoPoint start, GeoPoint end, out ICurve2D first, out ICurve2D second) {
        first = second = null;
        if (offset.BaseSurface is not TangentSetbackSurface setback) return false;
        ISurface support;
        if (other is OffsetSurface offsetOther && offsetOther.Offset == offset.Offset)
            support = offsetOther.BaseSurface;
        else if (other is PlaneSurface || other is ICylinder) support = other.GetOffsetSurface(-offset.Offset);
        else return false;
        if (!setback.TryContactCurve(new GeoPoint2D(begin, finish), support, out ICurve2D primary, out ICurve2D supported))
            return false;
        // The end parameters are located on the contact curve, must lie in [0, 1] within 1e-8 and
        // must differ. The same sub-interval is then cut from both contact curves, so the two
        // results share one parameter.
        double low = primary.PositionOf(begin), high = primary.PositionOf(finish);
        if (low < -1e-8 || high < -1e-8 || low > 1 + 1e-8 || high > 1 + 1e-8) return false;
        low = Math.Clamp(low, 0, 1); high = Math.Clamp(high, 0, 1);
        if (Math.Abs(low - high) < 1e-12) return false;
        first = new Curve2DInterval(primary, low, high);
        second = new Curve2DInterval(supported, low, high);
        // The trimmed curves must start and end at start and end and coincide within 1e-7 at 129
        // samples.
        if ((offset.PointAt(first.StartPoint) | start) > 1e-7 || (offset.PointAt(first.EndPoint) | end) > 1e-7)
            return false;
        for (int i = 0; i <= 128; i++)
            if ((offset.PointAt(first.PointAt(i / 128d)) | other.PointAt(second.PointAt(i / 128d))) > 1e-7)
                return false;
        return true;
    }

    /// <summary>
    /// Section along a constant-u line of an offset rolling fillet or corner against a neighbouring
    /// surface. The requested parameter line itself becomes the rolling-side curve, and a contact
    /// method supplies the other side.
    /// </summary>
    internal static bool TryRollingBallCylinderContact(OffsetSurface rollingOffset, ISurface other,
        GeoPoint2D startUV, GeoPoint2D endUV, out ICurve2D rollingPC, out ICurve2D otherPC) {
        rollingPC = otherPC = null;
        if (Math.Abs(startUV.x - endUV.x) > 1e-9)
            return false;
        ICurve2D mapped = null;
        // Three routes are tried in order: fillet contact with a support offset by the same
        // amount, fillet contact with an offset cylinder, and the corner's own offset contact.
        bool exact = rollingOffset.BaseSurface is RollingBallFilletSurface rolling
                && other is OffsetSurface support
                && rollingOffset.Offset == support.Offset
                && rolling.TryGetContactCurve(startUV.x, startUV.y, endUV.y, support.BaseSurface, out mapped)
            || rollingOffset.BaseSurface is RollingBallFilletSurface cylindricalRolling
                && cylindricalRolling.TryGetCylinderOffsetContactCurve(startUV.x, startUV.y, endUV.y,
                    rollingOffset.Offset, other, out mapped)
            || rollingOffset.BaseSurface is RollingBallCornerSurface rollingCorner
                && rollingCorner.TryGetOffsetContactCurve(startUV.x, startUV.y, endUV.y, rollingOffset.Offset,
                    other, out mapped);
        if (!exact) return false;
        Line2D requested = new(startUV, endUV);
        const int samples = 128;
        // Each of 129 samples must coincide with the mapped point within 1e-7. It must also lie
        // |Offset| from the base surface at the same parameters, within 1e-7.
        for (int i = 0; i <= samples; i++) {
            double t = i / (double)samples;
            if ((rollingOffset.PointAt(requested.PointAt(t)) | other.PointAt(mapped.PointAt(t))) > 1e-7)
                return false;
            if (Math.Abs((rollingOffset.PointAt(requested.PointAt(t)) | rollingOffset.BaseSurface.PointAt(requested.PointAt(t))) - Math.Abs(rollingOffset.Offset)) > 1e-7)
                return false;
        }
        rollingPC = requested; otherPC = mapped;
        return true;
    }
}
