/*
 * Replaces corner patches of a filleted shell with TangentSetbackSurface faces and then stitches
 * the result back together. Build scans ruled cap faces that meet two rolling-ball fillets. For
 * each cap whose ruled bridge leads round a smooth, closed front profile, it makes a three-sided
 * setback face. BuildTerminalCorners handles the remaining caps whose bridge ends at a NURBS lobe,
 * and trims the neighbouring faces through a shared replacement map. Complete swaps the consumed
 * faces for the added ones in a clone of the shell, joins open edges whose endpoints and sampled
 * curves coincide, and checks the result as a strict solid.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    internal static class TangentSetbackTransition
    {
        /// <summary>
        /// Returns null when Build finds nothing to replace. Otherwise it returns the stitched
        /// clone, or throws when a setback boundary cannot be shared or the strict solid check
        /// fails.
        /// </summary>
        internal static Shell Complete(Shell source, Action<string> trace)
        {
            Face[] additions = Build(source, out Face[] consumed, trace);
            if (additions.Length == 0)
                return null;

            // Every consumed face comes from source, so it is found by its index in source.Faces
            // and the face at that index in the clone is removed. This relies on the clone listing
            // its faces in the same order.
            Shell result = (Shell)source.Clone();
            Face[] faces = result.Faces.ToArray();
            foreach (Face face in consumed)
                result.RemoveFace(faces[Array.IndexOf(source.Faces, face)]);
            result.SetFaces(result.Faces.Concat(additions).ToArray());

            // The open edges are captured once. Edges joined below stay in this array, which is
            // why both loops re-check SecondaryFace before using an edge.
            Edge[] openEdges = result.OpenEdgesExceptPoles;
            // First pass: for each open boundary of a new setback face, find the matching open
            // edge of an ordinary face so that the two faces share one edge.
            foreach (Edge edge in openEdges.Where(e => e.PrimaryFace.Surface is TangentSetbackSurface))
            {
                if (edge.SecondaryFace != null)
                    continue;
                Face cutter = edge.PrimaryFace;
                TangentSetbackSurface squeezed = (TangentSetbackSurface)cutter.Surface;
                foreach (Edge other in openEdges.Where(e => !(e.PrimaryFace.Surface is TangentSetbackSurface) && e.SecondaryFace == null))
                {
                    // same is true when edge.Vertex1 is nearer other.Vertex1 than other.Vertex2,
                    // i.e. the edges run the same way. delta is then the larger endpoint gap under
                    // that pairing.
                    bool same = (edge.Vertex1.Position | other.Vertex1.Position) < (edge.Vertex1.Position | other.Vertex2.Position);
                    double delta = same
                        ? Math.Max(edge.Vertex1.Position | other.Vertex1.Position, edge.Vertex2.Position | other.Vertex2.Position)
                        : Math.Max(edge.Vertex1.Position | other.Vertex2.Position, edge.Vertex2.Position | other.Vertex1.Position);
                    // The endpoints must agree within 1e-6. For example, gaps of 2e-7 and 8e-7
                    // give delta 8e-7, so the pair is kept.
                    if (delta > 1e-6)
                        continue;
                    // forward combines the setback edge's own direction with same, so that
                    // other.Curve3D is sampled from the end that matches the setback's uv curve.
                    bool forward = edge.Forward(cutter) == same;
                    ICurve2D replacement = null;
                    ICurve2D exactUv = edge.Curve2D(cutter).Clone();
                    bool ownsOneTrace = true;
                    // Tests at 129 even samples whether the setback's current uv curve already
                    // lies on other's 3D curve within 1e-8. If it does, that curve is reused.
                    // Otherwise the surface must supply one through TryRightPCurve, and a
                    // candidate it rejects is passed over.
                    for (int i = 0; i <= 128; i++)
                        if ((cutter.Surface.PointAt(exactUv.PointAt(i / 128.0)) | other.Curve3D.PointAt(forward ? i / 128.0 : 1.0 - i / 128.0)) > 1e-8)
                        { ownsOneTrace = false; break; }
                    if (ownsOneTrace) replacement = exactUv;
                    else if (!squeezed.TryRightPCurve(other.Curve3D, forward, out replacement)) continue;
                    // Once the geometry has been matched, a failed replacement is fatal rather
                    // than skipped.
                    if (!(cutter.ReplaceEdgeKnownDirection(edge, other, same, true, 1e-6,
                        true, replacement, true)))
                        throw new InvalidOperationException("Setback boundary sharing failed.");
                    trace?.Invoke("setback exact right boundary shared");
                    // Only the first matching candidate is used for each setback edge.
                    break;
                }
            }

            // Second pass: joins the remaining open edges of ordinary faces, including faces
            // trimmed in Build, to an open edge of another face that has the same endpoints.
            foreach (Edge edge in openEdges.Where(e => !(e.PrimaryFace.Surface is TangentSetbackSurface)))
            {
                if (edge.SecondaryFace != null)
                    continue;
                // Edges of the same face are excluded, so a face is never joined to itself.
                foreach (Edge other in openEdges.Where(e => e != edge && e.PrimaryFace != edge.PrimaryFace && e.SecondaryFace == null))
                {
                    bool same = (edge.Vertex1.Position | other.Vertex1.Position) < (edge.Vertex1.Position | other.Vertex2.Position);
                    double delta = Math.Max(edge.Vertex1.Position | (same ? other.Vertex1.Position : other.Vertex2.Position),
                        edge.Vertex2.Position | (same ? other.Vertex2.Position : other.Vertex1.Position));
                    if (delta > 1e-6)
                        continue;
                    bool proven = true;
                    // Unlike the first pass, this proof compares the two 3D curves directly,
                    // sampling other backwards when the edges run in opposite directions.
                    for (int i = 0; i <= 128; i++)
                    {
                        double t = same ? i / 128.0 : 1.0 - i / 128.0;
                        if ((edge.Curve3D.PointAt(i / 128.0) | other.Curve3D.PointAt(t)) > 1e-8)
                        { proven = false; break; }
                    }
                    if (!proven) continue;
                    // No uv curve is passed and the result is not checked here. Edges that are
                    // still open are listed by the trace below and caught by the strict
                    // validation.
                    edge.PrimaryFace.ReplaceEdgeKnownDirection(edge, other, same, true, 1e-6, false, null, true);
                    break;
                }
            }

            // The edge and vertex data are refreshed after all replacements, so the open-edge
            // listing and the solid check see the stitched topology.
            result.ClearEdgeCache();
            result.RecalcVertices();
            foreach (Edge edge in result.OpenEdgesExceptPoles)
                trace?.Invoke("setback OPEN " + edge.PrimaryFace.Surface.GetType().Name + " " + edge.Vertex1.Position + " -> " + edge.Vertex2.Position);
            // The solid is built only for validation at tolerance 1e-6; the shell is returned, not
            // the solid.
            Solid solid = Solid.MakeSolid(result);
            if (!BRepDiagnostics.ValidateSolidStrict(solid, 1e-6, out string summary))
                throw new InvalidOperationException(summary);
            return result;
        }

        /// <summary>
        /// Returns the new setback faces, and through consumed every source face they replace. The
        /// removed set and the additions list are shared with BuildTerminalCorners.
        /// </summary>
        internal static Face[] Build(Shell source, out Face[] consumed, Action<string> trace)
        {
            HashSet<Face> removed = new HashSet<Face>();
            List<Face> additions = new List<Face>();
            // Each ruled face is tried as a cap. It is kept only if it has exactly two
            // rolling-ball fillet seams, one ruled bridge not yet consumed, a NURBS corner face
            // touching both fillets, and a single vertex shared by both seams.
            foreach (Face cap in source.Faces.Where(f => f.Surface is RuledSurface))
            {
                Edge[] seams = cap.AllEdges.Where(e => e.OtherFace(cap)?.Surface is RollingBallFilletSurface).ToArray();
                if (seams.Length != 2)
                    continue;
                Face bridge = cap.AllEdges.Select(e => e.OtherFace(cap)).SingleOrDefault(f => f?.Surface is RuledSurface);
                // A bridge that is already in removed was consumed by an earlier pair, so the same
                // pair is not built twice.
                if (bridge == null || removed.Contains(bridge))
                    continue;
                Face firstFace = seams[0].OtherFace(cap);
                Face secondFace = seams[1].OtherFace(cap);
                Face corner = firstFace.AllEdges.Select(e => e.OtherFace(firstFace))
                    .Intersect(secondFace.AllEdges.Select(e => e.OtherFace(secondFace)))
                    .FirstOrDefault(f => f?.Surface is NurbsSurface);
                if (corner == null)
                    continue;
                Vertex apex = new[] { seams[0].Vertex1, seams[0].Vertex2 }
                    .Intersect(new[] { seams[1].Vertex1, seams[1].Vertex2 }).SingleOrDefault();
                if (apex == null)
                    continue;

                // Both side boundaries are oriented to start at the apex. The front chain below is
                // walked from firstSide.PointAt(1) to secondSide.PointAt(1).
                TangentSetbackSurface.Boundary firstSide = new TangentSetbackSurface.Boundary(new[] { firstFace.Surface },
                    new[] { Oriented(seams[0], firstFace, apex.Position) });
                TangentSetbackSurface.Boundary secondSide = new TangentSetbackSurface.Boundary(new[] { secondFace.Surface },
                    new[] { Oriented(seams[1], secondFace, apex.Position) });
                List<(Face owner, ICurve2D curve)> chain = new List<(Face owner, ICurve2D curve)>();
                // The front profile comes from the bridge's edges other than those facing the cap;
                // edges without a 3D curve are ignored.
                List<Edge> remaining = bridge.AllEdges.Where(e => e.OtherFace(bridge) != cap && e.Curve3D != null).ToList();
                GeoPoint current = firstSide.PointAt(1);
                bool closed = true;
                while (remaining.Count > 0)
                {
                    // Greedy walk: the edge with an endpoint nearest current comes next. A gap
                    // above 1e-5, or no face across that edge, marks the chain as not closed.
                    Edge next = remaining.OrderBy(e => Math.Min(current | e.Vertex1.Position, current | e.Vertex2.Position)).First();
                    if (Math.Min(current | next.Vertex1.Position, current | next.Vertex2.Position) > 1e-5)
                    {
                        closed = false;
                        break;
                    }
                    remaining.Remove(next);
                    Face neighbour = next.OtherFace(bridge);
                    if (neighbour == null)
                    {
                        closed = false;
                        break;
                    }
                    // Each piece is the neighbour's uv curve oriented to start near current, and
                    // current then moves to its mapped end.
                    ICurve2D piece = Oriented(next, neighbour, current);
                    chain.Add((neighbour, piece));
                    current = neighbour.Surface.PointAt(piece.EndPoint);
                }
                // The chain must be closed, end within 1e-5 of the second side's end, and contain
                // at least three pieces.
                if (!closed || (current | secondSide.PointAt(1)) > 1e-5 || chain.Count < 3)
                    continue;

                // kink is the largest value of 1 minus the cosine between surface normals at
                // consecutive joints. A 1 degree break gives about 1.5e-4, far above the 1e-8
                // limit, so only a tangent-continuous front passes.
                double kink = 0.0;
                for (int index = 1; index < chain.Count; index++)
                {
                    (Face owner, ICurve2D curve) previous = chain[index - 1];
                    (Face owner, ICurve2D curve) following = chain[index];
                    double dot = previous.owner.Surface.GetNormal(previous.curve.EndPoint).Normalized
                        * following.owner.Surface.GetNormal(following.curve.StartPoint).Normalized;
                    kink = Math.Max(kink, 1.0 - dot);
                }
                if (kink > 1e-8)
                {
                    trace?.Invoke("setback skipped: unsmoothed front profile " + kink.ToString("R"));
                    continue;
                }

                TangentSetbackSurface.Boundary frontSide = new TangentSetbackSurface.Boundary(
                    chain.Select(p => p.owner.Surface).ToArray(), chain.Select(p => p.curve).ToArray());
                // The apex normal is taken from the corner surface at the apex. When the fillet
                // provides one, the contact point of the first seam's start against the corner
                // surface is used instead.
                GeoPoint2D apexUv = corner.Surface.PositionOf(apex.Position);
                GeoPoint2D startUv = firstSide.curves[0].StartPoint;
                if (firstFace.Surface is RollingBallFilletSurface fillet
                    && fillet.TryGetContactParameter(startUv.x, startUv.y, corner.Surface, out GeoPoint2D contactUv))
                    apexUv = contactUv;
                GeoVector apexNormal = corner.Surface.GetNormal(apexUv).Normalized;
                TangentSetbackSurface surface = new TangentSetbackSurface(firstSide, secondSide, frontSide, apexNormal);
                // The parameter domain is the unit square. v=0 follows the first side, u=1 follows
                // the front split at its knots, v=1 runs back along the second side, and u=0
                // closes the loop.
                List<ICurve2D> loop = new List<ICurve2D> { new Line2D(new GeoPoint2D(0, 0), new GeoPoint2D(1, 0)) };
                for (int i = 0; i < frontSide.curves.Length; i++)
                    loop.Add(new Line2D(new GeoPoint2D(1, frontSide.knots[i]), new GeoPoint2D(1, frontSide.knots[i + 1])));
                loop.Add(new Line2D(new GeoPoint2D(1, 1), new GeoPoint2D(0, 1)));
                loop.Add(new Line2D(new GeoPoint2D(0, 1), new GeoPoint2D(0, 0)));

                // gap is the largest point distance and deviation the largest 1 - |cos| between
                // surface and boundary normals, taken over 127 interior samples per side. Both are
                // only traced and never reject the patch.
                double deviation = 0.0;
                double gap = 0.0;
                for (int step = 1; step < 128; step++)
                {
                    double t = step / 128.0;
                    foreach ((GeoPoint2D uv, GeoPoint point, GeoVector expected) in new[]
                    {
                        (new GeoPoint2D(t, 0), firstSide.PointAt(t), firstSide.NormalAt(t)),
                        (new GeoPoint2D(t, 1), secondSide.PointAt(t), secondSide.NormalAt(t)),
                        (new GeoPoint2D(1, t), frontSide.PointAt(t), frontSide.NormalAt(t))
                    })
                    {
                        gap = Math.Max(gap, surface.PointAt(uv) | point);
                        GeoVector surfaceNormal = surface.GetNormal(uv);
                        // A zero normal means the parametrisation is singular at that sample. The
                        // exception reports the cap index, the uv point and both partial
                        // derivatives.
                        if (surfaceNormal.IsNullVector())
                            throw new InvalidOperationException($"Singular setback cap={Array.IndexOf(source.Faces, cap)} uv={uv} du={surface.UDirection(uv)} dv={surface.VDirection(uv)}");
                        deviation = Math.Max(deviation, 1.0 - Math.Abs(surfaceNormal.Normalized * expected));
                    }
                }
                trace?.Invoke($"setback candidate cap={Array.IndexOf(source.Faces, cap)} bridge={Array.IndexOf(source.Faces, bridge)} gap={gap:R} normal={deviation:R}");

                Face setback = Face.MakeFace(surface, new SimpleShape(Border.FromUnorientedList(loop.ToArray(), true)));
                // The face is flipped when its normal at the middle of the first side points
                // against that boundary's normal.
                if (surface.GetNormal(new GeoPoint2D(.5, 0)) * firstSide.NormalAt(0.5) < 0)
                    setback.ReverseOrientation();
                additions.Add(setback);
                // Only the cap and bridge are consumed; the fillets and the corner face stay, and
                // Complete later joins them to the setback.
                removed.Add(cap); removed.Add(bridge);
            }

            // Same logic as From: clones the edge's uv curve on owner and reverses the copy when
            // its end maps nearer to start than its beginning does.
            ICurve2D Oriented(Edge e, Face owner, GeoPoint start)
            {
                ICurve2D c = e.Curve2D(owner).Clone();
                if ((owner.Surface.PointAt(c.StartPoint) | start) > (owner.Surface.PointAt(c.EndPoint) | start))
                    c.Reverse();
                return c;
            }

            // Terminal corners run after the ordinary pass, so caps already consumed there are
            // skipped.
            BuildTerminalCorners(source, removed, additions, trace);
            consumed = removed.ToArray();
            return additions.ToArray();
        }

        /// <summary>
        /// Returns e's uv curve on owner, oriented to begin at the end nearer start. For example,
        /// if the start maps 3 away and the end 0.1 away, the copy is reversed.
        /// </summary>
        private static ICurve2D From(Edge e, Face owner, GeoPoint start)
        {
            ICurve2D c = e.Curve2D(owner).Clone();
            if ((owner.Surface.PointAt(c.StartPoint) | start) > (owner.Surface.PointAt(c.EndPoint) | start))
                c.Reverse();
            return c;
        }

        /// <summary>
        /// Handles caps whose ruled bridge ends at a NURBS lobe. It identifies the surrounding
        /// faces by type and adjacency, replaces the common face's edge with a cubic cut, cuts
        /// profile, stripe and front along a blended curve, and adds one setback face per cap.
        /// Trimmed faces are kept in replacements, so a face touched by several caps is trimmed
        /// cumulatively and added once.
        /// </summary>
        private static void BuildTerminalCorners(Shell source, HashSet<Face> removed, List<Face> additions, Action<string> trace)
        {
            Dictionary<Face, Face> replacements = new Dictionary<Face, Face>();
            foreach (Face cap in source.Faces.Where(f => f.Surface is RuledSurface && !removed.Contains(f)))
            {
                Edge[] seams = cap.AllEdges.Where(e => e.OtherFace(cap)?.Surface is RollingBallFilletSurface).ToArray();
                if (seams.Length != 2)
                    continue;
                Face bridge = cap.AllEdges.Select(e => e.OtherFace(cap)).SingleOrDefault(f => f?.Surface is RuledSurface);
                if (bridge == null)
                    continue;
                Face lobe = bridge.AllEdges.Select(e => e.OtherFace(bridge)).SingleOrDefault(f => f?.Surface is NurbsSurface);
                if (lobe == null)
                    continue;
                // upper is the fillet that also borders the lobe, and lower is the other one.
                Face upper = seams.Select(e => e.OtherFace(cap)).SingleOrDefault(f => f.AllEdges.Any(e => e.OtherFace(f) == lobe));
                if (upper == null)
                    continue;
                Face lower = seams.Select(e => e.OtherFace(cap)).Single(f => f != upper);
                // Each remaining face is the single shared neighbour of a given type: common
                // (NURBS; upper, lower), rim (plane; upper, lobe), stripe (cylinder; lobe,
                // bridge), profile (cylinder; lower, bridge) and front (plane; lobe, stripe). If
                // any is missing, the cap is skipped.
                Face common = upper.AllEdges.Select(e => e.OtherFace(upper)).Intersect(lower.AllEdges.Select(e => e.OtherFace(lower)))
                    .SingleOrDefault(f => f?.Surface is NurbsSurface);
                Face rim = upper.AllEdges.Select(e => e.OtherFace(upper)).Intersect(lobe.AllEdges.Select(e => e.OtherFace(lobe)))
                    .SingleOrDefault(f => f?.Surface is PlaneSurface);
                Face stripe = lobe.AllEdges.Select(e => e.OtherFace(lobe)).Intersect(bridge.AllEdges.Select(e => e.OtherFace(bridge)))
                    .SingleOrDefault(f => f?.Surface is ICylinder);
                if (common == null || rim == null || stripe == null)
                    continue;
                Face profile = lower.AllEdges.Select(e => e.OtherFace(lower)).Intersect(bridge.AllEdges.Select(e => e.OtherFace(bridge)))
                    .SingleOrDefault(f => f?.Surface is ICylinder);
                Face front = lobe.AllEdges.Select(e => e.OtherFace(lobe)).Intersect(stripe.AllEdges.Select(e => e.OtherFace(stripe)))
                    .SingleOrDefault(f => f?.Surface is PlaneSurface);
                if (profile == null || front == null)
                    continue;

                // Gets the lower fillet's exact contact curve with target, starting from the
                // shared edge's end nearest endpoint. Unlike the structural checks, a missing
                // contact curve throws.
                ICurve2D LowerContact(Face target, GeoPoint endpoint)
                {
                    Edge shared = lower.AllEdges.Single(e => e.OtherFace(lower) == target);
                    ICurve2D lowerCurve = From(shared, lower, endpoint);
                    if (!((RollingBallFilletSurface)lower.Surface).TryGetContactCurve(
                        lowerCurve.StartPoint.x, lowerCurve.StartPoint.y, lowerCurve.EndPoint.y, target.Surface, out ICurve2D exactLower))
                        throw new InvalidOperationException("Terminal lower contact unavailable.");
                    return exactLower;
                }

                Edge edgeA = seams.Single(e => e.OtherFace(cap) == lower);
                // cornerVertex is the end of the lower seam that lies on common; the oriented
                // curves below start from it.
                Vertex cornerVertex = new[] { edgeA.Vertex1, edgeA.Vertex2 }.Single(v => System.Linq.Enumerable.Contains(common.Vertices, v));
                TangentSetbackSurface.Boundary bottom = new TangentSetbackSurface.Boundary(new[] { lower.Surface },
                    new[] { From(edgeA, lower, cornerVertex.Position) });
                Edge edgeB = upper.AllEdges.Single(e => e.OtherFace(upper) == common);
                ICurve2D sideB = From(edgeB, upper, cornerVertex.Position);
                if (!((RollingBallFilletSurface)upper.Surface).TryGetContactCurve(
                    sideB.StartPoint.x, sideB.StartPoint.y, sideB.EndPoint.y, common.Surface, out ICurve2D exactCut))
                    throw new InvalidOperationException("Terminal side contact unavailable.");
                ICurve2D exactLowerCut = LowerContact(common, cornerVertex.Position);
                // seamLength is the straight 3D distance between the cut's ends. Both end tangents
                // are rescaled so that their 3D length equals it; for example, a tangent of 3D
                // length 0.5 with seamLength 2 is multiplied by 4.
                double seamLength = common.Surface.PointAt(exactCut.StartPoint)
                    | common.Surface.PointAt(exactCut.EndPoint);
                // The start tangent is the reversed start direction of the lower contact curve, so
                // the cut leaves the corner aligned with that curve.
                GeoVector2D lowerDirection = -exactLowerCut.StartDirection;
                GeoVector2D cutDirection = exactCut.EndDirection;
                lowerDirection = seamLength / SurfaceDirection(common.Surface, exactCut.StartPoint, lowerDirection).Length * lowerDirection;
                cutDirection = seamLength / SurfaceDirection(common.Surface, exactCut.EndPoint, cutDirection).Length * cutDirection;
                GeoPoint2D p0 = exactCut.StartPoint, p1 = exactCut.EndPoint;
                // The cut becomes a single cubic Bézier with the same ends (one span, end knots of
                // multiplicity 4). Its inner control points at one third of each tangent make its
                // end derivatives equal lowerDirection and cutDirection.
                exactCut = new BSpline2D(new[] { p0, p0 + 1.0 / 3.0 * lowerDirection,
                    p1 - 1.0 / 3.0 * cutDirection, p1 }, null, new[] { 0.0, 1.0 }, new[] { 4, 4 }, 3, false);

                ICurve2D oriented = exactCut.Clone();
                if ((common.Surface.PointAt(oriented.StartPoint)
                    | edgeB.StartVertex(common).Position) > 1e-6)
                    oriented.Reverse();
                // A common face already trimmed by an earlier cap is trimmed again from that
                // version, so both cuts survive.
                Face trimBase = common;
                if (replacements.TryGetValue(common, out Face trimmed))
                    trimBase = trimmed;
                Face replacement = (Face)trimBase.Clone();
                // The old edge is found by edgeB's outline index in common, which requires the
                // clone to keep the outline order.
                Edge old = replacement.OutlineEdges[Array.IndexOf(common.OutlineEdges, edgeB)];
                ICurve2D uv = oriented.Clone();
                if (!old.Forward(replacement)) uv.Reverse();
                // The new edge keeps the old vertices, and its surface curve is reversed when the
                // old edge runs backward on the face.
                Edge cut = new Edge(null, new SurfaceCurve(replacement.Surface, uv),
                    replacement, oriented, old.Forward(replacement), null) { Vertex1 = old.Vertex1, Vertex2 = old.Vertex2 };
                if (!replacement.ReplaceEdgeKnownDirection(old, cut, true, true, 1e-6,
                    true, oriented, true))
                    throw new InvalidOperationException("Terminal side boundary replacement failed.");
                replacements[common] = replacement;
                TangentSetbackSurface.Boundary side = new TangentSetbackSurface.Boundary(new[] { common.Surface }, new[] { exactCut });

                // The top boundary runs over the rim plane along its edges with upper and then
                // lobe, chained from the side boundary's end.
                Edge[] squeezed = new[] { upper.AllEdges.Single(e => e.OtherFace(upper) == rim),
                    lobe.AllEdges.Single(e => e.OtherFace(lobe) == rim) };
                List<ICurve2D> bridgeCurves = new List<ICurve2D>();
                GeoPoint current = side.PointAt(1);
                foreach (Edge edge in squeezed)
                {
                    ICurve2D curve = From(edge, rim, current);
                    bridgeCurves.Add(curve);
                    current = rim.Surface.PointAt(curve.EndPoint);
                }
                TangentSetbackSurface.Boundary squeezedBoundary = new TangentSetbackSurface.Boundary(new[] { rim.Surface, rim.Surface },
                    bridgeCurves.ToArray());
                // Along moves a point parallel to the unit axis a onto the plane through the
                // bottom end b that is perpendicular to the axis: p + ((b - p)·a)a.
                Axis axisValue = ((ICylinder)stripe.Surface).Axis;
                GeoVector axis = axisValue.Direction.Normalized;
                GeoPoint Along(GeoPoint p) => p + (bottom.PointAt(1) - p) * axis * axis;
                Edge[] vertical = new[] { profile.AllEdges.Single(e => e.OtherFace(profile) == stripe),
                    stripe.AllEdges.Single(e => e.OtherFace(stripe) == front) };
                // The four corners lie in that plane, so consecutive corners give one chord each
                // on profile, stripe and front.
                GeoPoint[] bridgeCorners = new[] { bottom.PointAt(1), Along(vertical[0].Curve3D.PointAt(0.5)),
                    Along(vertical[1].Curve3D.PointAt(0.5)), Along(squeezedBoundary.PointAt(1)) };
                Face[] faces = new[] { profile, stripe, front };
                Line2D[] line2Ds = new Line2D[3];
                double[] lengths = new double[3];
                for (int i = 0; i < 3; i++)
                {
                    GeoPoint2D uvStart = faces[i].Surface.PositionOf(bridgeCorners[i]);
                    GeoPoint2D uvEnd = faces[i].Surface.PositionOf(bridgeCorners[i + 1]);
                    // On u-periodic faces the start is wrapped into the domain, and the end is
                    // shifted by whole periods until it lies within pi of the start.
                    if (faces[i].Surface.IsUPeriodic)
                    {
                        while (uvStart.x < faces[i].Domain.Left - 1e-8) uvStart.x += faces[i].Surface.UPeriod;
                        while (uvStart.x > faces[i].Domain.Right + 1e-8) uvStart.x -= faces[i].Surface.UPeriod;
                        while (uvEnd.x - uvStart.x > Math.PI) uvEnd.x -= faces[i].Surface.UPeriod;
                        while (uvEnd.x - uvStart.x < -Math.PI) uvEnd.x += faces[i].Surface.UPeriod;
                    }
                    line2Ds[i] = new Line2D(uvStart, uvEnd);
                    lengths[i] = new SurfaceCurve(faces[i].Surface, line2Ds[i]).Length;
                }
                double total = lengths.Sum();
                double arcLength = 0.0;
                // axialShift is how far the top boundary's end lies off that plane along the axis;
                // the stripe curve must rise by this much in total.
                double axialShift = (squeezedBoundary.PointAt(1) - bridgeCorners[3]) * axis;
                ICurve2D profileCurve = LowerContact(profile, bottom.PointAt(1));
                GeoVector desired = -SurfaceDirection(profile.Surface, profileCurve.StartPoint, profileCurve.StartDirection);
                double desiredLength = (desired - desired * axis * axis).Length;
                // linearStart turns the lower contact's ratio of axial to sideways slope at the
                // bottom end into a slope per unit of normalised t, so the stripe starts tangent
                // to that contact.
                double linearStart = total * (desired * axis) / desiredLength;
                // Gives 0 at t=0 with slope linearStart, and axialShift at t=1 with slope 0. For
                // example, axialShift 2 with linearStart 0 gives 1 at t=0.5. PolynomialSlope is
                // its derivative.
                double Polynomial(double t) => axialShift * t * t * (3 - 2 * t)
                    + linearStart * t * (1 - t) * (1 - t);
                double PolynomialSlope(double t) => axialShift * 6 * t * (1 - t)
                    + linearStart * (1 - 4 * t + 3 * t * t);
                List<ICurve2D> stripeCurves = new List<ICurve2D>();
                for (int i = 0; i < 3; i++)
                {
                    ISurface target = faces[i].Surface;
                    Line2D chord = line2Ds[i];
                    // The face's share of normalised arc length: chord lengths 1, 2 and 1 give
                    // 0–0.25, 0.25–0.75 and 0.75–1.
                    double t0 = arcLength / total, t1 = (arcLength + lengths[i]) / total;
                    double length = t1 - t0;
                    // axial is the uv change for one unit along the axis from the chord's start
                    // corner.
                    GeoVector2D axial = target.PositionOf(bridgeCorners[i] + axis) - target.PositionOf(bridgeCorners[i]);
                    if (target.IsUPeriodic)
                    {
                        while (axial.x > Math.PI) axial.x -= target.UPeriod;
                        while (axial.x < -Math.PI) axial.x += target.UPeriod;
                    }
                    // The ends are the chord ends lifted by Polynomial. Each tangent is the chord
                    // vector plus the slope scaled by length (chain rule to local t), so adjacent
                    // pieces meet with matching offset and slope.
                    GeoPoint2D w0 = chord.StartPoint + Polynomial(t0) * axial;
                    GeoPoint2D w1 = chord.EndPoint + Polynomial(t1) * axial;
                    GeoVector2D tangent0 = chord.EndPoint - chord.StartPoint + length * PolynomialSlope(t0) * axial;
                    GeoVector2D tangent1 = chord.EndPoint - chord.StartPoint + length * PolynomialSlope(t1) * axial;
                    ICurve2D nurbs = new BSpline2D(
                        new[] { w0, w0 + 1.0 / 3.0 * tangent0, w1 - 1.0 / 3.0 * tangent1, w1 },
                        null, new[] { 0.0, 1.0 }, new[] { 4, 4 }, 3, false);
                    // Each piece must stay inside its face at all 129 samples; otherwise the
                    // corner is abandoned with an exception.
                    for (int n = 0; n <= 128; n++)
                    {
                        GeoPoint2D sample = nurbs.PointAt(n / 128.0);
                        if (!faces[i].Contains(ref sample, true))
                            throw new InvalidOperationException("Terminal setback leaves " + target.GetType().Name
                                + " at " + sample);
                    }
                    stripeCurves.Add(nurbs);
                    GeoPoint2D? stripeFrontAnchor = null;
                    // For the front face only, the centroid of its vertices, mapped to uv, is
                    // passed to CutAtContact as an anchor.
                    if (i == 2)
                    {
                        Vertex[] frontVertices = front.Vertices;
                        GeoPoint frontCenter = GeoPoint.Origin + (1.0 / frontVertices.Length)
                            * frontVertices.Aggregate(GeoVector.NullVector, (sum, v) => sum + (v.Position - GeoPoint.Origin));
                        stripeFrontAnchor = front.Surface.PositionOf(frontCenter);
                    }
                    Face symmetricTrimSource = faces[i];
                    if (replacements.TryGetValue(faces[i], out Face source2d))
                        symmetricTrimSource = source2d;
                    replacements[faces[i]] = RollingBallSupportTransition.CutAtContact(symmetricTrimSource, nurbs, stripeFrontAnchor);
                    arcLength += lengths[i];
                }
                TangentSetbackSurface.Boundary stripeBoundary = new TangentSetbackSurface.Boundary(faces.Select(f => f.Surface).ToArray(), stripeCurves.ToArray());
                // Built from the bottom, top, stripe and side boundaries plus a flag; unlike the
                // patch in Build, this surface has four boundaries.
                TangentSetbackSurface surface = new TangentSetbackSurface(bottom, squeezedBoundary, stripeBoundary, side, true);
                // The loop runs along the bottom at v=0, up the stripe pieces at u=1, back along
                // the rim pieces at v=1, and down u=0 to the start.
                List<ICurve2D> loop = new List<ICurve2D> { new Line2D(new GeoPoint2D(0, 0), new GeoPoint2D(1, 0)) };
                for (int i = 0; i < stripeBoundary.curves.Length; i++)
                    loop.Add(new Line2D(new GeoPoint2D(1, stripeBoundary.knots[i]), new GeoPoint2D(1, stripeBoundary.knots[i + 1])));
                for (int i = squeezedBoundary.curves.Length - 1; i >= 0; i--)
                    loop.Add(new Line2D(new GeoPoint2D(squeezedBoundary.knots[i + 1], 1), new GeoPoint2D(squeezedBoundary.knots[i], 1)));
                loop.Add(new Line2D(new GeoPoint2D(0, 1), new GeoPoint2D(0, 0)));
                Face setback = Face.MakeFace(surface, new SimpleShape(Border.FromUnorientedList(loop.ToArray(), true)));
                if (surface.GetNormal(new GeoPoint2D(.5, 0)) * bottom.NormalAt(0.5) < 0)
                    setback.ReverseOrientation();
                additions.Add(setback);
                // lower is kept, while common, profile, stripe and front are swapped for their
                // trimmed versions below.
                removed.Add(cap); removed.Add(bridge); removed.Add(lobe); removed.Add(upper);
                trace?.Invoke("terminal setback cap=" + Array.IndexOf(source.Faces, cap));
            }
            // Each key is a source face, so Complete can find it by index. Only the last trimmed
            // version of each face is added.
            foreach (KeyValuePair<Face, Face> replacement in replacements)
            {
                removed.Add(replacement.Key);
                additions.Add(replacement.Value);
            }
        }

        /// <summary>
        /// Maps a uv direction to a 3D tangent through the partial derivatives; for example, d =
        /// (2, 0) gives twice UDirection at uv.
        /// </summary>
        internal static GeoVector SurfaceDirection(ISurface s, GeoPoint2D uv, GeoVector2D d)
        {
            return d.x * s.UDirection(uv) + d.y * s.VDirection(uv);
        }
    }
}
