/*
 * Builds a constant-radius rolling fillet along the root where an open chain of circular arcs
 * joins a planar face to a coaxial cylindrical boss wall, and produces a new shell. TryCreate
 * first checks the selection without changing anything: coaxial equal-radius walls, one plane, and
 * an open chain whose two ends each stop at a planar or cylindrical side face. It then splits each
 * chain vertex into a wall point and a plane point, and rebuilds every unselected edge with its
 * moved vertices. It builds a toroidal strip bounded by lifted contact arcs, one rib arc and two
 * fitted side curves, then reassembles every face loop into shared edges. TryTrimOpening cuts the
 * strip where the rib crosses a circular hole in the plane, and the side-boundary helpers fit the
 * curves where the torus meets a side face. TryTriangulate meshes the marked strip faces with a uv
 * grid on the torus.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin.GeoObject;

internal static class BossRibRootFillet
{
    /// <summary>
    /// Distance, radius and endpoint tolerance used throughout; curve fits are held to the tighter
    /// inline limit of 1e-7.
    /// </summary>
    private const double Tol = 1e-6;

    /// <summary>
    /// Returns false only while the read-only checks reject the selection, with result null. After
    /// the try begins, every exit returns true, and result is set only when all stages and the
    /// final validation pass. Callers must therefore test result for null rather than rely on the
    /// return value alone.
    /// </summary>
    internal static bool TryCreate(Shell source, Edge[] selected, double radius, out Shell result)
    {
        result = null;
        if (source == null || selected == null || selected.Length == 0 || !double.IsFinite(radius) || radius <= Tol)
        {
            return false;
        }

        // The reference plane is the face of the first selected edge that lies on a PlaneSurface,
        // with the primary face tried first; every other selected edge must border this same face.
        var plane = selected[0].PrimaryFace?.Surface is PlaneSurface ? selected[0].PrimaryFace : selected[0].SecondaryFace?.Surface is PlaneSurface ? selected[0].SecondaryFace : null;
        if (plane == null)
        {
            return false;
        }

        var cylinderFaces = new HashSet<Face>();
        foreach (Edge edge in selected)
        {
            // Each selected edge must lie on this plane, be a circular arc, and have a cylindrical
            // face on its other side.
            if (!(edge.PrimaryFace == plane || edge.SecondaryFace == plane) ||
                !(edge.Curve3D is Ellipse { IsCircle: true, IsArc: true }) ||
                !(edge.OtherFace(plane)?.Surface is CylindricalSurface))
            {
                return false;
            }

            // The set collapses several arcs that lie on one wall face into a single entry.
            cylinderFaces.Add(edge.OtherFace(plane));
        }

        var cylinder = (CylindricalSurface)cylinderFaces.First().Surface;
        GeoVector normal = ((PlaneSurface)plane.Surface).Normal;
        GeoVector axis = normal.Normalized;
        // Takes the axial component of the first arc's start point relative to the cylinder
        // location, which puts origin on the axis in the plane of the arcs. Example: location
        // (0,0,5), axis z, start (10,0,0): offset (10,0,-5)·z = -5, so origin = (0,0,0).
        GeoPoint origin = cylinder.Location + (selected[0].Curve3D.StartPoint - cylinder.Location) * axis * axis;
        double bossRadius = cylinder.RadiusX;
        foreach (Face face in cylinderFaces)
        {
            var candidate = (CylindricalSurface)face.Surface;
            // Every wall face must be circular, have an axis parallel to the plane normal that
            // passes through origin, and share the first cylinder's radius.
            if (!Precision.SameDirection(candidate.Axis, axis) ||
                Math.Abs(candidate.RadiusX - candidate.RadiusY) > Tol ||
                Math.Abs(candidate.RadiusX - bossRadius) > Tol ||
                Geometry.DistPL(candidate.Location, origin, axis) > Tol)
            {
                return false;
            }
        }
        foreach (Edge edge in selected)
        {
            // Checks each arc at its midpoint: it must sit at origin's height, lie exactly
            // bossRadius from origin, and have a wall normal pointing radially outward. That last
            // test separates the outside of a boss from the inside of an equal-radius hole.
            GeoPoint middle = edge.Curve3D.PointAt(0.5);
            GeoVector radial = (middle - origin).Normalized;
            if (Math.Abs((middle - origin) * axis) > Tol || Math.Abs((middle | origin) - bossRadius) > Tol ||
                (edge.OtherFace(plane).Surface.GetNormal(edge.OtherFace(plane).Surface.PositionOf(middle))).Normalized * radial < 0.99999999)
            {
                return false;
            }
            // Takes a and b as unit normals of the two faces at the midpoint, and forward as the
            // arc tangent in the sense the primary face traverses it.
            GeoVector a = edge.PrimaryFace.Surface.GetNormal(edge.PrimaryFace.Surface.PositionOf(middle)).Normalized;
            GeoVector b = edge.SecondaryFace.Surface.GetNormal(edge.SecondaryFace.Surface.PositionOf(middle)).Normalized;
            double direction = edge.Forward(edge.PrimaryFace) ? 1 : -1;
            GeoVector forward = direction * edge.Curve3D.DirectionAt(0.5).Normalized;
            // Their cross product must run almost exactly against forward; the opposite sense of
            // the angle between plane and wall is rejected.
            if ((a ^ b) * forward > -0.999999)
            {
                return false;
            }
        }

        // Other coaxial wall faces of the boss radius whose normal points outward belong to the boss too.
        foreach (Face face in source.Faces)
        {
            // Only circular cylinders of the boss radius on the same axis line are candidates
            // here.
            if (face.Surface is not CylindricalSurface side || !Precision.SameDirection(side.Axis, axis) ||
                Math.Abs(side.RadiusX - bossRadius) >= Tol || Math.Abs(side.RadiusY - bossRadius) >= Tol ||
                Geometry.DistPL(side.Location, origin, axis) >= Tol)
            {
                continue;
            }
            // Samples the candidate at the boss-circle point in the first cylinder's X direction.
            // Its normal must point along that direction, that is outward, before the face is
            // counted as boss wall.
            GeoVector wallNormal = side.GetNormal(side.PositionOf(origin + bossRadius * cylinder.XAxis.Normalized)).Normalized;
            if (wallNormal * cylinder.XAxis.Normalized > 0.999999) cylinderFaces.Add(face);
        }

        // Counts how many selected edges meet at each vertex. An open chain has exactly two
        // vertices counted once and none counted more than twice. A closed ring (no count-1
        // vertex), a branch (a count of 3) or two separate arcs (four count-1 vertices) are all
        // rejected.
        Dictionary<Vertex, int> incidence = selected.SelectMany(e => new[] { e.Vertex1, e.Vertex2 })
            .GroupBy(v => v).ToDictionary(g => g.Key, g => g.Count());
        if (incidence.Count(v => v.Value == 1) != 2 || incidence.Any(v => v.Value > 2))
        {
            return false;
        }
        var selectedSet = new HashSet<Edge>(selected);
        var ends = new Dictionary<Vertex, End>();
        foreach (var pair in incidence)
        {
            var end = new End { Old = pair.Key };
            if (pair.Value == 1)
            {
                // At an open end, exactly one unselected plane edge may meet the vertex; the face
                // across it is where the fillet has to stop.
                Edge[] touching = plane.Edges.Where(e => !selectedSet.Contains(e) && (e.Vertex1 == pair.Key || e.Vertex2 == pair.Key)).ToArray();
                if (touching.Length != 1)
                {
                    return false;
                }
                ISurface otherSide = touching[0].OtherFace(plane)?.Surface;
                var sideCylinder = otherSide as CylindricalSurface;
                // A linear extrusion of a circle along its own normal is converted to its
                // canonical cylinder so it is handled like one.
                if (sideCylinder == null && otherSide is SurfaceOfLinearExtrusion
                    { BasisCurve: Ellipse { IsCircle: true } basis } s && Precision.SameDirection(s.Direction, basis.Plane.Normal))
                {
                    sideCylinder = s.GetCanonicalForm(Tol) as CylindricalSurface;
                }
                if (sideCylinder != null)
                {
                    // The side cylinder only has to be circular and parallel to the axis. It may
                    // sit off the boss axis; TrySideBoundary deals with the offset.
                    if (!Precision.SameDirection(sideCylinder.Axis, axis) || Math.Abs(sideCylinder.RadiusX - sideCylinder.RadiusY) > Tol)
                    {
                        return false;
                    }
                    end.SideCylinder = sideCylinder;
                }
                else if (otherSide is PlaneSurface planarSide && touching[0].Curve3D is Line)
                {
                    // A planar side must contain the axis direction (normal perpendicular to it
                    // within 1e-10) and must meet the plane along a straight line.
                    if (Math.Abs(planarSide.GetNormal(GeoPoint2D.Origin) * axis) > 1e-10)
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
                // Side is recorded only for the two open ends; interior chain vertices keep Side
                // null and never receive a boundary edge.
                end.Side = touching[0].OtherFace(plane);
            }
            ends.Add(pair.Key, end);
        }

        // Names the phase now running; both the catch and the finally block trace it when no shell
        // comes out.
        string stage = "endpoints";
        try
        {
            // Everything above is read-only. Every changed boundary id is created first;
            // only then do faces and owners move.
            var replacedSurfaces = source.Faces.ToDictionary(f => f, f => f.Surface.Clone());
            // loops holds, per face, the outline followed by the holes as directed uses.
            // replacements maps an old edge, seen from one face, to the new edge that face uses,
            // so a selected arc becomes different edges on the plane and on the wall. moved does
            // the same for vertices.
            var loops = new Dictionary<Face, List<List<Use>>>();
            var fixedUvBounds = new Dictionary<Face, BoundingRect>();
            var replacements = new Dictionary<(Edge, Face), Edge>();
            Dictionary<(Vertex, Face), Vertex> moved = new();
            GeoVector xDirection = (selected[0].Curve3D.PointAt(0.5) - origin).Normalized;
            GeoVector yDirection = axis ^ xDirection;
            // The torus centre circle has radius bossRadius+radius and sits radius above the
            // plane, so the tube touches the wall at height radius and the plane at distance
            // bossRadius+radius. Example: boss 10 and fillet 2 give a centre circle of radius 12
            // at height 2, which touches r=10 at z=2 and z=0 at r=12.
            var torus = new ToroidalSurface(origin + radius * axis, xDirection, yDirection, axis, bossRadius + radius, radius);
            torus.ReverseOrientation();
            foreach (End end in ends.Values)
            {
                GeoPoint old = end.Old.Position;
                // Boss is the old vertex lifted radius up the wall. The default rib point is
                // pushed radially out onto the rib circle; at the open ends the side helpers
                // overwrite it.
                end.Boss = new Vertex(old + radius * axis);
                GeoPoint ribPoint = origin + (bossRadius + radius) * (old - origin).Normalized;
                ICurve boundary = null;
                if (end.Side != null)
                {
                    Edge sideEdge = plane.Edges.Single(e => !selectedSet.Contains(e) && e.OtherFace(plane) == end.Side &&
                        (e.Vertex1 == end.Old || e.Vertex2 == end.Old));
                    bool ok = end.Side.Surface is PlaneSurface planarSide
                        ? TryPlanarSideBoundary(planarSide, sideEdge.Curve3D, old, origin, axis, bossRadius, radius, torus, out ribPoint, out boundary)
                        : TrySideBoundary(end.SideCylinder, sideEdge.Curve3D, old, origin, axis, bossRadius, radius, torus, out ribPoint, out boundary);
                    if (!ok)
                    {
                        // The side boundary could not be built, so no shell is produced; the
                        // finally block traces the stage.
                        return true;
                    }
                }
                end.Rib = new Vertex(ribPoint);
                if (boundary != null)
                {
                    end.Boundary = new Edge(boundary, end.Boss, end.Rib);
                }
                // The plane sees the old vertex as Rib, while each boss wall face containing it
                // sees Boss. This split is what later opens a gap in the side face loop, and that
                // gap is closed with the boundary edge.
                moved[(end.Old, plane)] = end.Rib;
                foreach (Face face in cylinderFaces.Where(f => f.Vertices.Contains(end.Old)))
                {
                    moved[(end.Old, face)] = end.Boss;
                }
            }

            stage = "unchanged and trimmed edges";
            Dictionary<Vertex, Vertex> unchangedVertices = new();
            // Resolves the new vertex at one end of an unselected edge by looking it up from both
            // of its faces. The faces disagree when the edge itself runs between the plane and a
            // boss wall at a moved vertex, and that case throws.
            Vertex Moved(Edge edge, Vertex old)
            {
                Vertex primary = moved.TryGetValue((old, edge.PrimaryFace), out Vertex a) ? a : null;
                Vertex secondary = moved.TryGetValue((old, edge.SecondaryFace), out Vertex b) ? b : null;
                if (primary != null && secondary != null && primary != secondary)
                {
                    throw new InvalidOperationException("unselected root at junction");
                }
                if (primary != null || secondary != null)
                {
                    return primary ?? secondary;
                }
                // A vertex away from the fillet keeps its position; one copy per old vertex.
                if (!unchangedVertices.TryGetValue(old, out Vertex copy))
                {
                    unchangedVertices[old] = copy = new Vertex(old.Position);
                }
                return copy;
            }
            foreach (Edge edge in source.Edges.Where(e => !selectedSet.Contains(e)))
            {
                Vertex a = Moved(edge, edge.Vertex1), b = Moved(edge, edge.Vertex2);
                // The edge counts as changed only if one of its ends moved farther than Tol.
                bool changed = (a.Position | edge.Vertex1.Position) > Tol || (b.Position | edge.Vertex2.Position) > Tol;
                ICurve curve = edge.Curve3D.Clone();
                if (changed)
                {
                    if (cylinderFaces.Contains(edge.PrimaryFace) && cylinderFaces.Contains(edge.SecondaryFace))
                    {
                        // Both cylindrical wall curves end exactly where the rolling surface begins.
                        // Keeping their 3D axial lines elsewhere would leave a gap across the fillet.
                        ISurface wall = edge.PrimaryFace.Surface;
                        // The u values come from the projection of the original curve, which keeps
                        // the periodic branch of the old edge; only v is taken from the moved
                        // vertices. The result is a straight uv line on a clone of the wall
                        // surface.
                        var projected = wall.GetProjectedCurve(edge.Curve3D, 1e-7);
                        GeoPoint2D s = wall.PositionOf(a.Position), end = wall.PositionOf(b.Position);
                        s.x = projected.StartPoint.x; end.x = projected.EndPoint.x;
                        curve = new SurfaceCurve(wall.Clone(), new RalveLin.Curve2D.Line2D(s, end));
                    }
                    else if (curve is Line)
                    {
                        GeoVector chord = b.Position - a.Position;
                        // Rejects the edge when the new chord no longer points forward along the
                        // original line by more than Tol. This happens when a moved end reaches or
                        // passes the other end, and the fillet swallows the edge.
                        if (chord * edge.Curve3D.StartDirection.Normalized <= Tol)
                        {
                            Trace($"consumed line {edge.Vertex1.Position} / {edge.Vertex2.Position}");
                            return true;
                        }
                        curve = Line.TwoPoints(a.Position, b.Position);
                    }
                    else if (curve is Ellipse arc)
                    {
                        // The cloned arc is given the new end vertices as its endpoints. If it
                        // becomes longer than the old arc it has gone the other way round, and if
                        // it is near zero it has been consumed; both are rejected.
                        arc.StartPoint = a.Position; arc.EndPoint = b.Position;
                        if (arc.Length > edge.Curve3D.Length + Tol || arc.Length < Tol)
                        {
                            Trace($"consumed arc {edge.Vertex1.Position} / {edge.Vertex2.Position} old={edge.Curve3D.Length} new={arc.Length}");
                            return true;
                        }
                    }
                    else
                    {
                        Trace("changed " + curve.GetType().Name);
                        return true;
                    }
                    // Every rebuilt curve must still meet its new vertices within Tol.
                    if ((curve.StartPoint | a.Position) > Tol || (curve.EndPoint | b.Position) > Tol)
                    {
                        Trace($"endpoint residual {curve.GetType().Name} {curve.StartPoint} != {a.Position} / {curve.EndPoint} != {b.Position}");
                        return true;
                    }
                }
                // The same new edge is stored under both faces of the old edge, so each face loop
                // picks up the shared object.
                var replacement = new Edge(curve, a, b);
                replacements[(edge, edge.PrimaryFace)] = replacement;
                replacements[(edge, edge.SecondaryFace)] = replacement;
            }

            stage = "toroidal strips";
            // From one open end to the other.
            var chainDirections = new List<(Edge Edge, bool StartToEnd)>();
            // The walk starts at one count-1 vertex. Single succeeds at each step because a chain
            // vertex has at most two selected edges and the one already walked has been removed.
            Vertex cursor = incidence.First(p => p.Value == 1).Key, start = cursor;
            var remainingEdges = new HashSet<Edge>(selected);
            while (remainingEdges.Count > 0)
            {
                Edge current = remainingEdges.Single(e => e.Vertex1 == cursor || e.Vertex2 == cursor);
                bool forward = current.Vertex1 == cursor;
                chainDirections.Add((current, forward));
                remainingEdges.Remove(current);
                cursor = forward ? current.Vertex2 : current.Vertex1;
            }
            End startEnd = ends[start], finishEnd = ends[cursor];
            // Scales the first arc about origin by (bossRadius+radius)/bossRadius, giving the
            // concentric rib circle on the plane; with 10 and 2 the factor is 1.2, so radius 12.
            // Its ends are then set to the two open-end rib points, so one arc covers the whole
            // chain.
            ICurve ribCurve = chainDirections[0].Edge.Curve3D.CloneModified(ModOp.Scale(origin, (bossRadius + radius) / bossRadius));
            // The chain curve must have its direction oriented with its edge list.
            if (!chainDirections[0].StartToEnd) ribCurve.Reverse();
            ribCurve.StartPoint = startEnd.Rib.Position;
            ribCurve.EndPoint = finishEnd.Rib.Position;
            // The rib may sweep the chain's total angle plus halfAngle beyond each end. Example:
            // boss 10, fillet 2, chain length 5π (angle π/2): halfAngle = acos(10/12) ≈ 0.586, so
            // the limit is 12·(1.571+1.172) ≈ 32.9.
            double tangentRadius = bossRadius + radius, halfAngle = Math.Acos(bossRadius / tangentRadius);
            double maximumSweep = tangentRadius * (selected.Sum(e => e.Curve3D.Length) / bossRadius + 2 * halfAngle);
            if (ribCurve.Length < Tol || ribCurve.Length > maximumSweep + Tol)
            {
                return true;
            }
            // A single rib edge serves the whole chain; every chain arc on the plane maps to it.
            var rib = new Edge(ribCurve, startEnd.Rib, finishEnd.Rib);
            var chain = chainDirections.ToDictionary(p => p.Edge, p => p.StartToEnd);
            var touching = new List<Use>();
            foreach (var pair in chainDirections)
            {
                Edge old = pair.Edge;
                Face other = old.OtherFace(plane);
                End first = ends[old.Vertex1], second = ends[old.Vertex2];
                // The contact arc is the old root arc raised by radius along the axis, on the same
                // wall face, where the torus touches the wall.
                ICurve clone = old.Curve3D.CloneModified(ModOp.Translate(radius * axis));
                var touchingEdge = new Edge(clone, first.Boss, second.Boss);
                replacements[(old, other)] = touchingEdge;
                replacements[(old, plane)] = rib;
                touching.Add(new Use(touchingEdge, pair.StartToEnd));
                // Every boss contact edge must lie inside its cylindrical face.
                for (int i = 1; i < 8; i++)
                {
                    GeoPoint inside = clone.PointAt(i / 8.0);
                    GeoPoint2D uv = other.Surface.PositionOf(inside);
                    SurfaceHelper.AdjustPeriodic(other.Surface, other.GetUVBounds(), ref uv);
                    if (!other.Area.Contains(uv, true))
                    {
                        Trace($"boss contact outside at={inside} uv={uv} bounds={other.GetUVBounds()}");
                        return true;
                    }
                }
            }
            // The rib curve may leave the planar face or cross one of its openings.
            bool needsOpeningTrim = Enumerable.Range(1, 31).Any(i => !plane.Area.Contains(plane.Surface.PositionOf(ribCurve.PointAt(i / 32.0)), true));
            if (plane.HoleCount > 0)
            {
                RalveLin.Curve2D.ICurve2D tangentPC = plane.Surface.GetProjectedCurve(ribCurve, 1e-7);
                // A hole edge counts as crossed when the rib meets it at an interior rib parameter
                // and within that edge's own span.
                needsOpeningTrim |= Enumerable.Range(0, plane.HoleCount).SelectMany(i => plane.HoleEdges(i))
                    .Any(e => tangentPC.Intersect(plane.Surface.GetProjectedCurve(e.Curve3D, 1e-7))
                        .Any(h => h.par1 > 1e-8 && h.par1 < .99999999 && h.par2 >= 0 && h.par2 <= 1));
            }
            // The closed strip loop runs over the contact arcs from start boss to finish boss,
            // then up the finish boundary to its rib point, back along the rib, and down the start
            // boundary to the start boss.
            touching.Add(new Use(finishEnd.Boundary, true));
            touching.Add(new Use(rib, false));
            touching.Add(new Use(startEnd.Boundary, false));

            // The strip shares the contact arcs with the wall faces, so it must run each one
            // opposite to the wall. If the chain direction matches the wall's sense, the whole
            // loop is reversed and each use flipped.
            if (chain[chainDirections[0].Edge] == chainDirections[0].Edge.Forward(chainDirections[0].Edge.OtherFace(plane)))
            {
                touching.Reverse();
                foreach (var use in touching) use.Forward = !use.Forward;
            }

            Face strip = Face.Construct();
            strip.CopyAttributes(plane);
            // The marker added here is what TryTriangulate looks for.
            strip.UserData.Remove("RalveLin.RememberFace");
            strip.UserData.Add("RalveLin.Fillet.OpenBossRoot", true);
            replacedSurfaces[strip] = torus.Clone();
            double stripU = torus.PositionOf(ribCurve.PointAt(0.5)).x;
            // The new face has no surface to take bounds from, so the strip gets a fixed uv
            // window: u within π either side of the rib midpoint and v over 0 to 2π. All of its
            // edges are then brought into this one window.
            fixedUvBounds[strip] = new BoundingRect(stripU - Math.PI, 0, stripU + Math.PI, 2 * Math.PI);
            loops[strip] = new List<List<Use>> { touching };
            stage = "support loops";
            foreach (Face old in source.Faces)
            {
                var oldLoops = new List<Edge[]> { old.OutlineEdges };
                for (int i = 0; i < old.HoleCount; i++) oldLoops.Add(old.HoleEdges(i));
                loops[old] = new();
                foreach (Edge[] loop in oldLoops)
                {
                    var uses = loop.Select(e => new Use(replacements[(e, old)],
                        old == plane && selectedSet.Contains(e) ? chain[e] == e.Forward(old) : e.Forward(old))).ToList();
                    for (int i = uses.Count - 1; i > 0; i--)
                    {
                        if (uses[i].Edge == uses[i - 1].Edge) uses.RemoveAt(i);
                    }
                    if (uses.Count > 1 && uses[0].Edge == uses[^1].Edge) uses.RemoveAt(uses.Count - 1);
                    var filled = new List<Use>();
                    for (int i = 0; i < uses.Count; i++)
                    {
                        Use current = uses[i], next = uses[(i + 1) % uses.Count];
                        filled.Add(current);
                        // A break between consecutive uses can only be the Boss/Rib split at an
                        // open end whose Side is this face. The break is closed with that end's
                        // boundary edge, oriented to start where the current use finishes.
                        if (current.Finish != next.Start)
                        {
                            End gap = ends.Values.SingleOrDefault(e => e.Side == old &&
                                ((current.Finish == e.Boss && next.Start == e.Rib) || (current.Finish == e.Rib && next.Start == e.Boss)));
                            if (gap == null) return true;
                            filled.Add(new Use(gap.Boundary, current.Finish == gap.Boss));
                        }
                    }
                    loops[old].Add(filled);
                }
            }
            if (needsOpeningTrim)
            {
                stage = "opening intersection";
                if (!TryTrimOpening(plane, strip, rib, torus, origin, axis, bossRadius, radius, replacements, loops))
                {
                    return true;
                }
            }

            stage = "shared topology";
            // Builds one new face per key, the strip included, before any edge is assigned.
            var consumer = replacedSurfaces.Keys.ToDictionary(f => f, _ => Face.Construct());
            foreach (var pair in loops)
            {
                Face oldFace = pair.Key, face = consumer[oldFace];
                ISurface surface = replacedSurfaces[oldFace];
                // The strip's face has no surface, so it gets empty bounds here; the fixed window
                // replaces them below.
                BoundingRect bounds = oldFace.Surface != null ? oldFace.GetUVBounds() : BoundingRect.EmptyBoundingRect;
                foreach (Use use in pair.Value.SelectMany(l => l))
                {
                    RalveLin.Curve2D.ICurve2D pc = surface.GetProjectedCurve(use.Edge.Curve3D, 1e-7);
                    if (pc == null) return true;
                    // The rolling face uses its fixed parameter window.
                    if (surface is ToroidalSurface && fixedUvBounds.TryGetValue(oldFace, out BoundingRect fixedBounds)) bounds = fixedBounds;
                    if (surface.IsUPeriodic || surface.IsVPeriodic)
                    {
                        SurfaceHelper.AdjustPeriodic(surface, bounds, pc);
                    }
                    // Reverses the uv curve for backward uses, so every face's 2D curve runs in
                    // its own loop direction.
                    if (!use.Forward) pc.Reverse();
                    // The first face to claim an edge becomes its primary face and the second its
                    // secondary; a third claim means the topology does not close, and no shell is
                    // produced.
                    if (use.Edge.PrimaryFace == null)
                    {
                        use.Edge.SetPrimary(face, pc, use.Forward);
                    }
                    else if (use.Edge.SecondaryFace == null)
                    {
                        use.Edge.SetSecondary(face, pc, use.Forward);
                    }
                    else
                    {
                        return true;
                    }
                }
                // The first loop is the outline and the rest are holes.
                face.Set(surface, pair.Value[0].Select(u => u.Edge).ToArray(),
                    pair.Value.Skip(1).Select(l => l.Select(u => u.Edge).ToArray()).ToArray(), false, true);
                face.CopyAttributes(oldFace);
            }

            stage = "validation";
            Shell shell = Shell.MakeShell(consumer.Values.ToArray(), false);
            shell.CopyAttributes(source);
            shell.UserData.Add("RalveLin.Fillet.OpenBossRoot", true);
            shell.RebindTopologyOwners();
            // Every edge needs two faces that traverse it in opposite senses, and the shell must
            // then pass both consistency checks.
            if (shell.Edges.Any(e => e.SecondaryFace == null || e.Forward(e.PrimaryFace) == e.Forward(e.SecondaryFace)) ||
                !shell.CheckConsistency() || !BRepOffsetTrim.ValidateShellCandidate(
                    shell, Tol, "open boss root fillet", null, out _)) return true;
            result = shell;
            return true;
        }
        catch (Exception ex) when (ex is not System.Threading.ThreadAbortException)
        {
            Trace($"{stage}: {ex.Message}");
            return true;
        }
        finally { if (result == null) Trace("rejected at " + stage); }
    }

    /// <summary>
    /// State for one chain vertex: Old in the source shell, Boss on the wall and Rib on the plane.
    /// At the two open ends it also holds the Side face, SideCylinder when that side is
    /// cylindrical, and the Boundary edge running from Boss to Rib.
    /// </summary>
    private sealed class End
    {
        internal Vertex Old, Boss, Rib;
        internal Face Side;
        internal CylindricalSurface SideCylinder;
        internal Edge Boundary;
    }

    /// <summary>
    /// An edge used in a loop in a given direction; Start and Finish are its vertices read in that
    /// direction.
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
    /// Makes the rib pass through one circular hole in the plane. It finds the two crossing points
    /// on the hole edge and fits the cut curve between them on the hole wall and the torus. It then
    /// splits the rib and the hole edge, inserts the cut into the strip and the wall, and regroups
    /// the plane's uses, which merges the outline with that hole.
    /// </summary>
    private static bool TryTrimOpening(
        Face plane,
        Face strip,
        Edge tangent,
        ToroidalSurface torus,
        GeoPoint origin,
        GeoVector normal,
        double bossRadius,
        double radius,
        Dictionary<(Edge, Face), Edge> replacements,
        Dictionary<Face, List<List<Use>>> loops)
    {
        RalveLin.Curve2D.ICurve2D tangentPC = plane.Surface.GetProjectedCurve(tangent.Curve3D, 1e-7);
        var intersections = new List<(Edge Edge, double Tangent, double Wall)>();
        foreach (Edge edge in plane.Edges)
        {
            RalveLin.Curve2D.ICurve2D projected = plane.Surface.GetProjectedCurve(edge.Curve3D, 1e-7);
            foreach (RalveLin.Curve2D.GeoPoint2DWithParameter h in tangentPC.Intersect(projected))
            {
                // Keeps only hits at an interior rib parameter and within the plane edge's own
                // span.
                if (h.par1 > 1e-8 && h.par1 < .99999999 && h.par2 >= 0 && h.par2 <= 1)
                {
                    intersections.Add((edge, h.par1, h.par2));
                }
            }
        }
        // Exactly two crossings are accepted, and both must be on the same plane edge.
        if (intersections.Count != 2 || intersections[0].Edge != intersections[1].Edge)
        {
            return false;
        }
        intersections.Sort((a, b) => a.Tangent.CompareTo(b.Tangent));
        // Builds a new edge from a trimmed clone of the given edge's curve, between the given
        // vertices.
        Edge Piece(Edge edge, double from, double to, Vertex start, Vertex end)
        {
            ICurve c = edge.Curve3D.Clone();
            c.Trim(from, to);
            return new Edge(c, start, end);
        }
        // Replaces every use of edge in all loops of the face with the pieces. A backward use gets
        // the pieces in reverse order, each flipped, so the loop keeps its direction.
        void ReplaceEdge(Face face, Edge edge, params Use[] pieces)
        {
            foreach (List<Use> loop in loops[face])
            {
                for (int i = loop.Count - 1; i >= 0; i--)
                {
                    if (loop[i].Edge == edge)
                    {
                        bool forward = loop[i].Forward;
                        loop.RemoveAt(i);
                        loop.InsertRange(i, forward
                            ? pieces.Select(u => new Use(u.Edge, u.Forward))
                            : Enumerable.Reverse(pieces).Select(u => new Use(u.Edge, !u.Forward)));
                    }
                }
            }
        }

        (Edge first, double ft, double fw) = intersections[0];
        (Edge last, double lt, double lw) = intersections[1];
        // The two crossings must be distinct both along the rib and along the hole edge.
        if (lt - ft < 1e-8 || Math.Abs(lw - fw) < 1e-8)
        {
            return false;
        }
        Edge old = first;
        Face wall = old.OtherFace(plane);
        // The crossed edge must be a circular arc in one of the plane's hole loops, on a circular
        // wall parallel to the axis, and crossed strictly inside its span.
        if (old.Curve3D is not Ellipse { IsCircle: true, IsArc: true } ||
            wall?.Surface is not CylindricalSurface side ||
            !Precision.SameDirection(side.Axis, normal) ||
            Math.Abs(side.RadiusX - side.RadiusY) > Tol ||
            !Enumerable.Range(0, plane.HoleCount).Any(i => plane.HoleEdges(i).Contains(old)) ||
            fw < 1e-8 || fw > .99999999 || lw < 1e-8 || lw > .99999999)
        {
            return false;
        }
        GeoPoint middle = old.Curve3D.PointAt((fw + lw) / 2);
        GeoVector radial = middle - side.Location;
        radial -= radial * normal * normal;
        // The wall normal at the middle of the crossed stretch must point back toward its own
        // axis.
        if (side.GetNormal(side.PositionOf(middle)).Normalized * radial.Normalized > -0.999999)
        {
            return false;
        }

        // The rib lies inside the planar face exactly outside the stretch where it crosses the opening.
        for (int i = 1; i < 64; i++)
        {
            double t = i / 64.0;
            // The flag is true when the rib point lies in the plane's area. It must be true
            // exactly before the first crossing and after the second.
            bool outside = plane.Area.Contains(plane.Surface.PositionOf(tangent.Curve3D.PointAt(t)), true);
            if (outside != (t < intersections[0].Tangent || t > intersections[1].Tangent))
            {
                return false;
            }
        }

        // Lifts a point of the hole arc onto the lower side of the torus tube. With c as its
        // horizontal distance inside the rib circle, the height is radius - √(radius²-c²).
        // Example: boss 10 and fillet 2 at r=11 give c=1 and height 2-√3 ≈ 0.268; r=12 gives 0 and
        // r=10 gives 2. Points nearer than the boss or outside the rib circle throw.
        GeoPoint CutPoint(double t)
        {
            GeoPoint point = old.Curve3D.PointAt(fw + t * (lw - fw));
            double r = (point - origin).Length;
            if (r < bossRadius + Tol || r > bossRadius + radius + Tol)
            {
                throw new InvalidOperationException("opening crosses boss contact");
            }
            double c = bossRadius + radius - r;
            double u = radius - Math.Sqrt(Math.Max(0, radius * radius - c * c));
            return point + u * normal;
        }

        // Fit the cut on the opening wall and the torus, refining until it holds.
        ICurve cut = null;
        // Fits a cubic through n+1 lifted points and checks it at 4n+1 samples against the lifted
        // points, the hole wall and the torus, all within 1e-7. n doubles from 16 up to 256.
        for (int n = 16; n <= 256; n *= 2)
        {
            var spline = BSpline.Construct();
            double[] parameters = Enumerable.Range(0, n + 1).Select(i => i / (double)n).ToArray();
            if (!spline.ThroughPoints(parameters.Select(CutPoint).ToArray(), 3, false, parameters))
            {
                return false;
            }
            bool fits = true;
            for (int j = 0; j <= n * 4; j++)
            {
                GeoPoint p = ((ICurve)spline).PointAt(j / (double)(n * 4));
                if ((p | CutPoint(j / (double)(n * 4))) > 1e-7
                    || (p | side.PointAt(side.PositionOf(p))) > 1e-7
                    || (p | torus.PointAt(torus.PositionOf(p))) > 1e-7)
                {
                    fits = false;
                    break;
                }
            }
            if (fits)
            {
                cut = spline;
                break;
            }
        }
        if (cut == null) return false;

        var oldStart = new Vertex(tangent.Curve3D.PointAt(intersections[0].Tangent));
        var oldEnd = new Vertex(tangent.Curve3D.PointAt(intersections[1].Tangent));
        // The cut must start and end at the rib's two crossing points; start goes with the smaller
        // rib parameter because the crossings were sorted that way.
        if ((oldStart.Position | cut.StartPoint) > Tol || (oldEnd.Position | cut.EndPoint) > Tol)
        {
            return false;
        }
        var cutEdge = new Edge(cut, oldStart, oldEnd);
        var tangentBefore = Piece(tangent, 0, intersections[0].Tangent, tangent.Vertex1, oldStart);
        var tangentAfter = Piece(tangent, intersections[1].Tangent, 1, oldEnd, tangent.Vertex2);
        // The hole edge the plane now uses is the rebuilt edge, which is shared with the wall
        // face.
        var wallEdge = replacements[(old, plane)];
        // Records whether the earlier rib crossing is also earlier along the hole edge. This
        // decides which new vertex ends each piece and the direction in which the wall runs the
        // cut.
        bool firstStartsArc = intersections[0].Wall < intersections[1].Wall;
        var wallBefore = Piece(wallEdge, 0, Math.Min(intersections[0].Wall, intersections[1].Wall), wallEdge.Vertex1, firstStartsArc ? oldStart : oldEnd);
        var wallAfter = Piece(wallEdge, Math.Max(intersections[0].Wall, intersections[1].Wall), 1, firstStartsArc ? oldEnd : oldStart, wallEdge.Vertex2);

        // The strip swaps the middle of the rib for the cut. The wall swaps the crossed stretch of
        // the hole edge for the cut. The plane just drops both middle stretches, which leaves it
        // with open paths.
        ReplaceEdge(strip, tangent, new[] { new Use(tangentBefore, true), new Use(cutEdge, true), new Use(tangentAfter, true) });
        ReplaceEdge(wall, wallEdge, new[] { new Use(wallBefore, true), new Use(cutEdge, firstStartsArc), new Use(wallAfter, true) });
        ReplaceEdge(plane, tangent, new[] { new Use(tangentBefore, true), new Use(tangentAfter, true) });
        ReplaceEdge(plane, wallEdge, new[] { new Use(wallBefore, true), new Use(wallAfter, true) });

        // Rebuilds the plane's loops by chaining each use onto the one whose start equals its
        // finish; any branch or dead end rejects the trim.
        List<Use> oldBoundary = loops[plane].SelectMany(l => l).ToList();
        var split = new List<List<Use>>();
        while (oldBoundary.Count > 0)
        {
            var loop = new List<Use> { oldBoundary[0] };
            oldBoundary.RemoveAt(0);
            while (loop[^1].Finish != loop[0].Start)
            {
                Use[] next = oldBoundary.Where(u => u.Start == loop[^1].Finish).ToArray();
                if (next.Length != 1)
                {
                    return false;
                }
                loop.Add(next[0]);
                oldBoundary.Remove(next[0]);
            }
            split.Add(loop);
        }
        // Joining the outline with the crossed hole must leave exactly one loop fewer than before.
        if (split.Count != loops[plane].Count - 1)
        {
            return false;
        }
        loops[plane] = split;
        Trace("trimmed rolling face against opening wall");
        return true;
    }

    // Boundary curve where the rolling face meets a planar side face.
    private static bool TryPlanarSideBoundary(
        PlaneSurface side, ICurve sideEdge, GeoPoint old, GeoPoint origin, GeoVector normal,
        double bossRadius, double radius, ToroidalSurface torus, out GeoPoint ribPoint, out ICurve boundary)
    {
        ribPoint = GeoPoint.Origin;
        boundary = null;
        // x is the unit normal of the side plane and y runs along the side plane, perpendicular to
        // the axis. h is the signed offset of the side plane from origin along x.
        GeoVector x = side.GetNormal(GeoPoint2D.Origin).Normalized, y = normal ^ x;
        double h = (side.Location - origin) * x;
        double distance = bossRadius + radius;
        // The side plane must cut the boss circle, since the old vertex lies on both.
        if (Math.Abs(h) > bossRadius + Tol) return false;
        // The side plane meets the rib circle at two points ±q along y. The one nearer the side
        // edge is taken and must lie on it. Example: boss 10, fillet 2, h=6: q = √(144-36) ≈
        // 10.39.
        double q = Math.Sqrt(Math.Max(0, distance * distance - h * h));
        GeoPoint in1 = origin + h * x + q * y, in2 = origin + h * x - q * y;
        double sign = sideEdge.DistanceTo(in1) <= sideEdge.DistanceTo(in2) ? 1 : -1;
        ribPoint = sign > 0 ? in1 : in2;
        if (sideEdge.DistanceTo(ribPoint) > Tol) return false;

        // Walks a quarter turn of the tube from t=0 (old vertex lifted by radius) to t=1 (on the
        // plane at the rib circle). At each step it keeps the point on the side plane by solving
        // for the y offset at horizontal radius rho. The t=0 case returns the Boss position
        // exactly.
        GeoPoint CleanPoint(double t)
        {
            if (t == 0) return old + radius * normal;
            double angle = t * Math.PI / 2, rho = bossRadius + radius * (1 - Math.Cos(angle));
            double span = Math.Sqrt(Math.Max(0, (rho - Math.Abs(h)) * (rho + Math.Abs(h))));
            return origin + h * x + sign * span * y + radius * (1 - Math.Sin(angle)) * normal;
        }

        return TrySurfaceBoundary(CleanPoint, old, torus, p => side.PointAt(side.PositionOf(p)), out boundary);
    }

    // Boundary curve where the rolling face meets a cylindrical side face.
    private static bool TrySideBoundary(CylindricalSurface side, ICurve sideEdge, GeoPoint old, GeoPoint origin, GeoVector normal, double bossRadius,
        double radius, ToroidalSurface torus, out GeoPoint ribPoint, out ICurve boundary)
    {
        ribPoint = GeoPoint.Origin;
        boundary = null;
        // Projects the side axis to origin's height; d is the distance between the two axes, and a
        // coaxial side is rejected.
        GeoPoint axisPoint = side.Location + (origin - side.Location) * normal * normal;
        double d = axisPoint | origin, q = side.RadiusX, distance = bossRadius + radius;
        if (d < Tol) return false;
        GeoVector x = (axisPoint - origin) / d, y = normal ^ x;
        // Uses the law of cosines for the angle at origin between x and the point that is
        // bossRadius+radius from origin and q from the side axis; with no real angle there is no
        // intersection. Example: boss 10, fillet 2, d=15, q=5: a = (144+225-25)/360 ≈ 0.956.
        double a = (distance * distance + d * d - q * q) / (2 * distance * d);
        if (Math.Abs(a) > 1) return false;
        double h = Math.Sqrt(Math.Max(0, 1 - a * a));
        GeoPoint inside1 = origin + distance * (a * x + h * y), inside2 = origin + distance * (a * x - h * y);
        double sign = sideEdge.DistanceTo(inside1) <= sideEdge.DistanceTo(inside2) ? 1 : -1;
        ribPoint = sign > 0 ? inside1 : inside2;
        if (sideEdge.DistanceTo(ribPoint) > Tol) return false;
        // This is the same quarter-turn walk as for a planar side, but each rho is intersected
        // with the side circle by the law of cosines. A cosine beyond 1 by more than 1e-10 throws;
        // a smaller overshoot is clamped.
        GeoPoint CleanPoint(double t)
        {
            if (t == 0) return old + radius * normal;
            double angle = t * Math.PI / 2, rho = bossRadius + radius * (1 - Math.Cos(angle));
            double trig = (rho * rho + d * d - q * q) / (2 * rho * d);
            if (Math.Abs(trig) > 1 + 1e-10) throw new InvalidOperationException("side cannot bound torus");
            trig = Math.Max(-1, Math.Min(1, trig));
            return origin + rho * (trig * x + sign * Math.Sqrt(Math.Max(0, 1 - trig * trig)) * y) + radius * (1 - Math.Sin(angle)) * normal;
        }

        return TrySurfaceBoundary(CleanPoint, old, torus, p => side.PointAt(side.PositionOf(p)), out boundary);
    }

    /// <summary>
    /// Fits a cubic through cleanPoint at n+1 parameters. Each fit is checked at 4n+1 samples,
    /// within 1e-7, against the exact points, the torus and the support surface. n doubles from 16
    /// to 256, and the method returns false if no fit passes.
    /// </summary>
    private static bool TrySurfaceBoundary(
        Func<double, GeoPoint> cleanPoint, GeoPoint old, ToroidalSurface torus,
        Func<GeoPoint, GeoPoint> pointOnSupport, out ICurve boundary)
    {
        boundary = null;
        for (int n = 16; n <= 256; n *= 2)
        {
            var spline = BSpline.Construct();
            double[] p = Enumerable.Range(0, n + 1).Select(i => i / (double)n).ToArray();
            if (!spline.ThroughPoints(p.Select(cleanPoint).ToArray(), 3, false, p)) return false;
            bool ok = true;
            for (int i = 0; ok && i <= n * 4; i++)
            {
                var curve = (ICurve)spline;
                GeoPoint c = curve.PointAt(i / (double)(n * 4));
                ok = (c | cleanPoint(i / (double)(n * 4))) <= 1e-7 &&
                    (c | torus.PointAt(torus.PositionOf(c))) <= 1e-7 &&
                    (c | pointOnSupport(c)) <= 1e-7;
            }
            if (ok) { boundary = spline; return true; }
        }
        return false;
    }

    private static void Trace(string message)
    {
        // Diagnostics go to standard error only when the named environment variable is exactly
        // "1".
        if (System.Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
        {
            System.Console.Error.WriteLine("[BossRibRootFillet] " + message);
        }
    }

    /// <summary>
    /// Meshes a strip face built by TryCreate, which carries the marker and has a torus surface and
    /// no holes. It lays a grid between the two spline side boundaries across the quarter tube,
    /// with the top of each column following the cut if there is one. The grid is refined until
    /// every triangle matches the torus.
    /// </summary>
    internal static bool TryTriangulate(
        Face face,
        double precision,
        out GeoPoint2D[] uv,
        out GeoPoint[] points,
        out int[] indices)
    {
        uv = null;
        points = null;
        indices = null;
        if (!face.UserData.ContainsData("RalveLin.Fillet.OpenBossRoot") ||
            face.Surface is not ToroidalSurface torus || face.HoleCount > 0)
        {
            return false;
        }
        // Spline edges are the fitted side boundaries plus an optional cut. Ellipse edges are the
        // contact arcs and the rib pieces, and no other edge kind is accepted.
        Edge[] arcs = face.Edges.Where(e => e.Curve3D is BSpline).ToArray();
        Edge[] circles = face.Edges.Where(e => e.Curve3D is Ellipse).ToArray();

        // Finds u at a given v on a uv curve by bisecting its parameter, assuming v changes
        // monotonically along it. 42 halvings narrow the parameter to about 2e-13.
        double UAt(RalveLin.Curve2D.ICurve2D curve, double v)
        {
            // Endpoints return their exact u.
            if (Math.Abs(v - curve.StartPoint.y) < 1e-12) return curve.StartPoint.x;
            if (Math.Abs(v - curve.EndPoint.y) < 1e-12) return curve.EndPoint.x;
            double lo = 0, hi = 1;
            bool ascending = curve.EndPoint.y > curve.StartPoint.y;
            for (int i = 0; i < 42; i++)
            {
                double middle = (lo + hi) / 2;
                if ((curve.PointAt(middle).y < v) == ascending) lo = middle; else hi = middle;
            }
            return curve.PointAt((lo + hi) / 2).x;
        }

        if (arcs.Length < 2 || arcs.Length > 3 || circles.Length < 2 || arcs.Length + circles.Length != face.Edges.Count())
        {
            return false;
        }
        BoundingRect bounds = face.GetUVBounds();
        double low = bounds.Bottom, high = bounds.Top;
        RalveLin.Curve2D.ICurve2D[] uvArcs = arcs.Select(e => e.Curve2D(face)).ToArray();
        // The two spline curves that span the full v range are the side boundaries; a third
        // spline, if present, is the cut and must have both ends at v = high.
        RalveLin.Curve2D.ICurve2D[] openingArcs = uvArcs.Where(c =>
            Math.Abs(Math.Min(c.StartPoint.y, c.EndPoint.y) - low) < Tol &&
            Math.Abs(Math.Max(c.StartPoint.y, c.EndPoint.y) - high) < Tol).ToArray();
        if (openingArcs.Length != 2)
        {
            return false;
        }
        RalveLin.Curve2D.ICurve2D opening = uvArcs.Except(openingArcs).SingleOrDefault();
        if (opening != null && (Math.Abs(opening.StartPoint.y - high) > Tol ||
            Math.Abs(opening.EndPoint.y - high) > Tol))
        {
            return false;
        }

        // Returns the top v of the grid column at u: high outside the cut's u span, and otherwise
        // the cut's v found by bisection on u.
        double LowerParameter(double u)
        {
            if (opening == null || u <= Math.Min(opening.StartPoint.x, opening.EndPoint.x) || u >= Math.Max(opening.StartPoint.x, opening.EndPoint.x))
            {
                return high;
            }
            bool ascending = opening.EndPoint.x > opening.StartPoint.x;
            double lo = 0, hi = 1;
            for (int i = 0; i < 42; i++)
            {
                double middle = (lo + hi) / 2;
                if ((opening.PointAt(middle).x < u) == ascending) lo = middle; else hi = middle;
            }
            return opening.PointAt((lo + hi) / 2).y;
        }

        // The face must cover exactly a quarter of the tube in v, and every ellipse edge must sit
        // at constant v.
        if (Math.Abs(high - low - Math.PI / 2) > 1e-5 || circles.Any(e => Math.Abs(e.Curve2D(face).StartPoint.y - e.Curve2D(face).EndPoint.y) > Tol) ||
            openingArcs.Any(c => Math.Abs(Math.Min(c.StartPoint.y, c.EndPoint.y) - low) > Tol ||
                Math.Abs(Math.Max(c.StartPoint.y, c.EndPoint.y) - high) > Tol))
        {
            return false;
        }
        try
        {
            double tolerance = Math.Max(precision, Tol);
            double bottomLeft = Math.Min(UAt(openingArcs[0], high), UAt(openingArcs[1], high));
            double bottomRight = Math.Max(UAt(openingArcs[0], high), UAt(openingArcs[1], high));
            // Picks step counts so the chord sag stays near tolerance/2. Example: major+minor
            // radius 12, tolerance 0.01 and width π/2 give nu = ⌈1.571·√300⌉ = 28; minor radius 2
            // gives nv = ⌈1.571·√50⌉ = 12.
            int nu = Math.Max(8, (int)Math.Ceiling(bounds.Width * Math.Sqrt((torus.MajorRadius + torus.MinorRadius) / (4 * tolerance))));
            int nv = Math.Max(8, (int)Math.Ceiling((high - low) * Math.Sqrt(torus.MinorRadius / (4 * tolerance))));
            // Allows up to five refinements that double both counts, stopping once the grid
            // reaches 200000 points.
            for (int refine = 0; refine < 5 && (long)(nu + 1) * (nv + 1) < 200000; refine++, nv *= 2, nu *= 2)
            {
                List<double> parameters = Enumerable.Range(0, nu + 1).Select(i => i / (double)nu).ToList();
                if (opening != null)
                {
                    // Add the opening's end columns so the grid follows its boundary.
                    parameters.AddRange(new[] { opening.StartPoint.x, opening.EndPoint.x }.Select(u => (u - bottomLeft) / (bottomRight - bottomLeft)));
                }
                parameters = parameters.Distinct().OrderBy(t => t).ToList();
                if (parameters[0] < 0 || parameters[^1] > 1)
                {
                    return false;
                }
                int width = parameters.Count;
                double[] verticalParameters = parameters.Select(t => LowerParameter(bottomLeft + (bottomRight - bottomLeft) * t)).ToArray();
                var localUV = new GeoPoint2D[width * (nv + 1)];
                var localPoints = new GeoPoint[localUV.Length];
                var localIndices = new List<int>(nu * nv * 6);
                for (int j = 0; j <= nv; j++)
                {
                    double v = low + (high - low) * j / nv;
                    double first = UAt(openingArcs[0], v), second = UAt(openingArcs[1], v);
                    double left = Math.Min(first, second), right = Math.Max(first, second);
                    // Each row must have a positive width below a full turn; without a cut, the
                    // row's midpoint must also lie inside the face.
                    if (right - left <= 1e-8 || right - left >= 2 * Math.PI ||
                        opening == null && !face.Area.Contains(new GeoPoint2D((first + second) / 2, v), true))
                    {
                        return false;
                    }
                    for (int i = 0; i < width; i++)
                    {
                        int index = j * width + i;
                        // u is spread between the row's side boundaries, and v rises from low to
                        // that column's top.
                        localUV[index] = new GeoPoint2D(left + (right - left) * parameters[i], low + (verticalParameters[i] - low) * j / nv);
                        localPoints[index] = torus.PointAt(localUV[index]);
                    }
                }
                bool triangulationValid = true;
                for (int j = 0; j < nv; j++)
                {
                    for (int i = 0; i < width - 1; i++)
                    {
                        // Each grid cell is split into two triangles with the same winding.
                        int a = j * width + i, b = a + 1, c = a + width, d = c + 1;
                        AddTriangle(a, b, d);
                        AddTriangle(a, d, c);
                    }
                }
                if (triangulationValid)
                {
                    uv = localUV;
                    points = localPoints;
                    indices = localIndices.ToArray();
                    return true;
                }
                continue;
                void AddTriangle(int a, int b, int c)
                {
                    GeoPoint p = localPoints[a], q = localPoints[b], r = localPoints[c];
                    var pointUV = new GeoPoint2D(new[] { localUV[a], localUV[b], localUV[c] });
                    var middle = new GeoPoint((p.x + q.x + r.x) / 3, (p.y + q.y + r.y) / 3, (p.z + q.z + r.z) / 3);
                    GeoVector sampled = (q - p) ^ (r - p);
                    // A triangle fails if it is degenerate, if its normal turns more than about
                    // 5.7° (cosine 0.995) away from the torus normal, or if its centroid is
                    // farther than tolerance from the torus point at the uv built from its
                    // corners. Any failure sends the loop to a finer grid.
                    if (sampled.IsNullVector() || sampled.Normalized * torus.GetNormal(pointUV).Normalized < 0.995 || (middle | torus.PointAt(pointUV)) > tolerance)
                    {
                        triangulationValid = false;
                    }
                    localIndices.Add(a); localIndices.Add(b); localIndices.Add(c);
                }
            }
        }
        catch (Exception ex) when (ex is not System.Threading.ThreadAbortException)
        {
            // A failure while meshing is traced, and the method falls through to false.
            Trace("mesh: " + ex.Message);
        }
        return false;
    }
}
