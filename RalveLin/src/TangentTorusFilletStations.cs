/*
 * Computes points at a signed offset from the faces that meet at an edge end, and builds a curve,
 * sampled along an edge, whose points lie on both given surfaces. Joint tries a chain of cases in
 * turn and returns at the first that passes its checks: tangent faces, a cylinder pair collapsed
 * onto crossing axes, a collapsed terminal cylinder, a straight plane–cylinder seam, a circular
 * seam beside a plane, and a torus fixed-v curve. Guide calls Joint at both endpoints of an edge
 * and then samples between the two results. It samples either across a cylinder paired with a
 * cylinder, sphere or torus, or along a torus paired with a plane. SphericalEnd is a standalone
 * test, while Joint relies on the two collapsed-cylinder helpers. Failures return false or null,
 * and exceptions inside Joint and Guide are caught and turned into those same results.
 */
using System;
using System.Linq;

namespace RalveLin
{
    internal static class TangentTorusFilletStations
    {
        /// <summary>
        /// Distance tolerance for accepting a computed point on an offset surface or line; several
        /// checks use tighter literal tolerances instead.
        /// </summary>
        private const double Tol = 1e-6;
        /// <summary>
        /// Returns true only when patch is a sphere, both faces of source are cylinders, and the
        /// two faces are tangent at the vertex. Each face of source must also appear as the first
        /// element of a contacts entry paired with patch, whose key edge ends at the vertex.
        /// </summary>
        internal static bool SphericalEnd(Edge source, Vertex vertex, GeoObject.Face patch,
            System.Collections.Generic.Dictionary<Edge, System.Tuple<GeoObject.Face, GeoObject.Face>> contacts)
        {
            if (!(patch?.Surface is GeoObject.SphericalSurface) ||
                source.Faces.Any(f => f.Surface is not GeoObject.ICylinder))
                return false;
            GeoPoint p = vertex.Position;
            // The two face normals at the vertex must point the same way, with a dot product of at
            // least 1 - 1e-10; opposite or crossing normals mean the faces are not tangent there.
            if (source.PrimaryFace.Surface.GetNormal(source.PrimaryFace.Surface.PositionOf(p)).Normalized * source.SecondaryFace.Surface.GetNormal(source.SecondaryFace.Surface.PositionOf(p)).Normalized < 1 - 1e-10)
                return false;
            // Each face needs its own matching entry; an entry counts if either end of its key
            // edge lies within 1e-7 of the vertex position.
            return source.Faces.All(f => contacts.Any(kv => kv.Value.Item1 == f && kv.Value.Item2 == patch &&
                Math.Min(kv.Key.Vertex1.Position | p, kv.Key.Vertex2.Position | p) < 1e-7));
        }

        /// <summary>
        /// Succeeds when both faces are cylinders whose radius equals the offset magnitude and
        /// whose axes cross at a single point, so offsetting each cylinder shrinks it onto its
        /// axis. center is that crossing point and stays at the origin on early failure.
        /// </summary>
        internal static bool CollapsedPairCenter(Edge edge, double offset, out GeoPoint center)
        {
            center = GeoPoint.Origin;
            // Radius 3 with offset 3 or -3 passes the 1e-8 radius test; parallel or antiparallel
            // axes are refused because they have no single crossing point.
            if ((edge.PrimaryFace.Surface as GeoObject.ICylinder) is not GeoObject.ICylinder a ||
                (edge.SecondaryFace.Surface as GeoObject.ICylinder) is not GeoObject.ICylinder b ||
                Math.Abs(a.Radius - Math.Abs(offset)) > 1e-8 || Math.Abs(b.Radius - Math.Abs(offset)) > 1e-8 ||
                Math.Abs(a.Axis.Direction.Normalized * b.Axis.Direction.Normalized) > 0.99999999)
                return false;
            center = Geometry.IntersectLL(a.Axis.Location, a.Axis.Direction, b.Axis.Location, b.Axis.Direction);
            // The computed intersection is kept only when it lies on both axis lines, which rules
            // out skew axes.
            if (Geometry.DistPL(center, a.Axis.Location, a.Axis.Direction) > 1e-8 ||
                Geometry.DistPL(center, b.Axis.Location, b.Axis.Direction) > 1e-8)
                return false;
            // At the edge midpoint, u points radially outward from the axis, and the offset must
            // have the opposite sign to u·normal. An outward normal (u·n = 1) with offset -3 gives
            // -3 and passes, since the offset moves the surface inward onto the axis; a zero
            // product is also refused.
            foreach (GeoObject.Face f in edge.Faces)
            {
                var cyl = (GeoObject.ICylinder)f.Surface;
                GeoPoint p = edge.Curve3D.PointAt(.5);
                GeoVector u = p - Geometry.DropPL(p, cyl.Axis.Location, cyl.Axis.Direction);
                if (offset * (u.Normalized * f.Surface.GetNormal(f.Surface.PositionOf(p)).Normalized) >= 0)
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Looks at the end of the collapsed edge away from joint for a face whose radius equals
        /// the offset magnitude and which is not shared with neighbour, while its partner face on
        /// the collapsed edge is shared with neighbour. The first face passing all checks becomes
        /// terminal, and its axis point becomes center.
        /// </summary>
        internal static bool CollapsedTerminal(Edge collapsed, Vertex joint, Edge neighbour, double offset,
            out GeoPoint center, out GeoObject.Face terminal)
        {
            center = GeoPoint.Origin;
            terminal = null;
            // If joint is neither endpoint, far is Vertex1.
            Vertex far = collapsed.Vertex1 == joint ? collapsed.Vertex2 : collapsed.Vertex1;
            foreach (GeoObject.Face pair in collapsed.Faces)
            {
                if ((pair.Surface as GeoObject.ICylinder) is not GeoObject.ICylinder cyl ||
                    Math.Abs(cyl.Radius - Math.Abs(offset)) > 1e-8 || neighbour.Faces.Contains(pair))
                    continue;
                GeoObject.Face other = collapsed.OtherFace(pair);
                if (!neighbour.Faces.Contains(other))
                    continue;
                GeoPoint p = far.Position;
                GeoVector n = pair.Surface.GetNormal(pair.Surface.PositionOf(p)).Normalized;
                GeoVector m = other.Surface.GetNormal(other.Surface.PositionOf(p)).Normalized;
                GeoPoint candidate = p + offset * n;
                // The two faces must be tangent at far, and the point offset from far along the
                // cylinder normal must land on that cylinder's axis. It must also lie within 1e-7
                // of every neighbour face's offset surface; a face without an offset surface
                // rejects the candidate.
                if (n * m < 1 - 1e-10 || Geometry.DistPL(candidate, cyl.Axis.Location, cyl.Axis.Direction) > 1e-8 ||
                    neighbour.Faces.Any(f => f.Surface.GetOffsetSurface(offset) is not { } s || s.GetDistance(candidate) > 1e-7))
                    continue;
                center = candidate;
                terminal = pair;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Computes a point at the given offset from the faces meeting at vertex, trying cases in
        /// order and returning at the first success. On false, center holds whatever the last
        /// attempt wrote, and any exception also yields false.
        /// </summary>
        internal static bool Joint(Edge edge, Vertex vertex, Edge[] selected, double offset, out GeoPoint center)
        {
            center = GeoPoint.Origin;
            try
            {
                // Other selected edges that end at this vertex; the cases below handle none or
                // exactly one of them.
                Edge[] cylinderNeighbours = selected.Where(e => e != edge && (e.Vertex1 == vertex || e.Vertex2 == vertex)).ToArray();
                if (cylinderNeighbours.Length == 0)
                {
                    GeoObject.ISurface p = edge.PrimaryFace.Surface, s = edge.SecondaryFace.Surface;
                    GeoVector a = p.GetNormal(p.PositionOf(vertex.Position)).Normalized;
                    GeoVector b = s.GetNormal(s.PositionOf(vertex.Position)).Normalized;
                    // With no neighbour and tangent faces, the point is the vertex pushed along
                    // the shared normal, accepted only if it lies on both offset surfaces.
                    // Non-tangent faces with no neighbour fall through and are refused by the
                    // count test below.
                    if (a * b > 1 - 1e-10)
                    {
                        center = vertex.Position + offset * a;
                        return p.GetOffsetSurface(offset)?.GetDistance(center) < Tol &&
                               s.GetOffsetSurface(offset)?.GetDistance(center) < Tol;
                    }
                }
                if (cylinderNeighbours.Length != 1)
                    return false;
                Edge next = cylinderNeighbours[0];
                // The collapsed-pair point is accepted only if it also lies on both offset
                // surfaces of this edge's faces. pairCenter copies it because an out parameter
                // cannot be captured by the lambda.
                bool pairFound = CollapsedPairCenter(next, offset, out center);
                GeoPoint pairCenter = center;
                if (pairFound &&
                    edge.Faces.All(f => f.Surface.GetOffsetSurface(offset) is { } s && s.GetDistance(pairCenter) < 1e-7))
                    return true;
                Vertex far = next.Vertex1 == vertex ? next.Vertex2 : next.Vertex1;
                // The collapsed-terminal case applies only when the neighbour's far end touches no
                // other selected edge.
                if (!selected.Any(e => e != next && (e.Vertex1 == far || e.Vertex2 == far)) &&
                    CollapsedTerminal(next, vertex, edge, offset, out center, out _))
                    return true;

                // common is a face shared by both selected edges. Without one, one is this edge's
                // torus (or else cylinder) face, and two is the neighbour face meeting it at the
                // vertex. common and fourth are the remaining faces, which must be tangent at nine
                // evenly spaced samples along their shared edge.
                GeoObject.Face common = edge.Faces.FirstOrDefault(f => next.Faces.Contains(f));
                GeoObject.Face one, two, fourth = null;
                if (common == null)
                {
                    one = edge.Faces.FirstOrDefault(f => f.Surface is GeoObject.ToroidalSurface) ?? edge.Faces.FirstOrDefault(f => f.Surface is GeoObject.CylindricalSurface);
                    if (one == null) return false;
                    two = next.Faces.FirstOrDefault(f => one.AllEdges.Any(e => e.OtherFace(one) == f && (e.Vertex1 == vertex || e.Vertex2 == vertex)));
                    if (two == null) return false;
                    common = edge.OtherFace(one);
                    fourth = next.OtherFace(two);
                    Edge shared = common.AllEdges.FirstOrDefault(e => e.OtherFace(common) == fourth && (e.Vertex1 == vertex || e.Vertex2 == vertex));
                    if (shared?.Curve3D == null) return false;
                    for (int i = 0; i <= 8; i++)
                    {
                        GeoPoint p = shared.Curve3D.PointAt(i / 8.0);
                        GeoVector a = common.Surface.GetNormal(common.Surface.PositionOf(p)).Normalized;
                        GeoVector b = fourth.Surface.GetNormal(fourth.Surface.PositionOf(p)).Normalized;
                        if (a * b < 1 - 1e-10) return false;
                    }
                }
                else
                {
                    one = edge.OtherFace(common);
                    two = next.OtherFace(common);
                }
                // For a plane beside a cylinder, the seam between one and two must be a straight
                // line along which both normals equal the vertex normal, checked at five
                // parameters. The point is then where a line parallel to the seam, offset from the
                // vertex along that normal, meets the offset of common.
                if (((one.Surface is GeoObject.PlaneSurface && two.Surface is GeoObject.CylindricalSurface) || (two.Surface is GeoObject.PlaneSurface && one.Surface is GeoObject.CylindricalSurface)))
                {
                    Edge seam = one.AllEdges.FirstOrDefault(e => e.OtherFace(one) == two && (e.Vertex1 == vertex || e.Vertex2 == vertex));
                    if (seam?.Curve3D != null)
                    {
                        GeoVector c = one.Surface.GetNormal(one.Surface.PositionOf(vertex.Position)).Normalized;
                        GeoVector seamAxis = (seam.Vertex2.Position - seam.Vertex1.Position).Normalized;
                        bool seamOk = true;
                        foreach (double t in new[] { 0, .25, .5, .75, 1 })
                        {
                            GeoPoint p = seam.Curve3D.PointAt(t);
                            seamOk &= one.Surface.GetNormal(one.Surface.PositionOf(p)).Normalized * c > 1 - 1e-10 &&
                                      two.Surface.GetNormal(two.Surface.PositionOf(p)).Normalized * c > 1 - 1e-10 &&
                                      Geometry.DistPL(p, seam.Vertex1.Position, seamAxis) < Tol;
                        }
                        if (seamOk)
                        {
                            GeoObject.ISurface surface = common.Surface.GetOffsetSurface(offset);
                            GeoPoint reference = vertex.Position + offset * c;
                            GeoPoint2D[] hits = surface.GetLineIntersection(reference, seamAxis);
                            if (hits != null && hits.Length > 0)
                            {
                                // The hit nearest the vertex is taken. It must lie within eight
                                // times the offset magnitude of the vertex (16 for offset 2) and
                                // on the offset surfaces of one and two.
                                center = hits.Select(surface.PointAt).OrderBy(p => p | vertex.Position).First();
                                if ((center | vertex.Position) < 8 * Math.Abs(offset) &&
                                    one.Surface.GetOffsetSurface(offset).GetDistance(center) < Tol &&
                                    two.Surface.GetOffsetSurface(offset).GetDistance(center) < Tol)
                                    return true;
                            }
                        }
                    }
                }
                // The remaining cases need common to be a plane or a cylinder.
                if (!(common.Surface is GeoObject.PlaneSurface) && !(common.Surface is GeoObject.CylindricalSurface))
                    return false;

                // For a plane common with a sphere on one side and a cylinder or torus on the
                // other, the seam between one and two is offset along one's normal. A circle is
                // fitted through the offset points at parameters 0, 0.5 and 1.
                if (common.Surface is GeoObject.PlaneSurface plane &&
                    (one.Surface is GeoObject.SphericalSurface || two.Surface is GeoObject.SphericalSurface))
                {
                    Edge circularSeam = one.AllEdges.FirstOrDefault(e =>
                        e.OtherFace(one) == two && (e.Vertex1 == vertex || e.Vertex2 == vertex));
                    if (circularSeam?.Curve3D != null &&
                        (one.Surface is GeoObject.CylindricalSurface ||
                         two.Surface is GeoObject.CylindricalSurface ||
                         one.Surface is GeoObject.ToroidalSurface ||
                         two.Surface is GeoObject.ToroidalSurface))
                    {
                        GeoPoint Along(double t)
                        {
                            GeoPoint p = circularSeam.Curve3D.PointAt(t);
                            return p + offset * one.Surface.GetNormal(one.Surface.PositionOf(p)).Normalized;
                        }
                        GeoPoint start = Along(0), middle = Along(.5), end = Along(1);
                        GeoObject.Ellipse guide = GeoObject.Ellipse.Construct();
                        guide.SetCircle3Points(start, middle, end, new Plane(start, middle, end));
                        // Seventeen samples must show tangency along the seam and offset points
                        // within 1e-8 of the fitted circle. The circle is then cut with the offset
                        // plane, and the hit nearest the vertex passes the same checks as above.
                        bool guideOk = true;
                        for (int i = 0; i <= 16; i++)
                        {
                            double t = i / 16.0;
                            GeoPoint p = circularSeam.Curve3D.PointAt(t);
                            guideOk &= one.Surface.GetNormal(one.Surface.PositionOf(p)).Normalized *
                                      two.Surface.GetNormal(two.Surface.PositionOf(p)).Normalized > 1 - 1e-10 &&
                                      ((GeoObject.ICurve)guide).DistanceTo(Along(t)) < 1e-8;
                        }
                        if (guideOk && plane.GetOffsetSurface(offset) is GeoObject.PlaneSurface offsetPlane)
                        {
                            GeoPoint[] hits = guide.PlaneIntersection(offsetPlane.Plane);
                            if (hits != null && hits.Length > 0)
                            {
                                center = hits.OrderBy(p => p | vertex.Position).First();
                                if ((center | vertex.Position) < 8 * Math.Abs(offset) &&
                                    one.Surface.GetOffsetSurface(offset).GetDistance(center) < Tol &&
                                    two.Surface.GetOffsetSurface(offset).GetDistance(center) < Tol)
                                    return true;
                            }
                        }
                    }
                }

                // Torus case: one of one and two is a torus, the other a plane or cylinder, and
                // they meet along an edge at the vertex.
                GeoObject.Face torusFace = one.Surface is GeoObject.ToroidalSurface ? one : two.Surface is GeoObject.ToroidalSurface ? two : null;
                GeoObject.Face otherFace = torusFace == one ? two : one;
                if (!(torusFace?.Surface is GeoObject.ToroidalSurface torus) ||
                    (!(otherFace.Surface is GeoObject.PlaneSurface) && !(otherFace.Surface is GeoObject.CylindricalSurface)))
                    return false;

                Edge circle = torusFace.AllEdges.FirstOrDefault(e =>
                    e.OtherFace(torusFace) == otherFace && (e.Vertex1 == vertex || e.Vertex2 == vertex));
                if (circle?.Curve3D == null)
                    return false;
                GeoPoint2D at = torus.PositionOf(vertex.Position);
                // The vertex's v parameter is snapped to the nearest multiple of π/2; for v = 1.5,
                // 1.5 / 1.571 ≈ 0.955 rounds to 1, giving v = π/2.
                double v = Math.Round(at.y / (.5 * Math.PI)) * (.5 * Math.PI);
                // At five samples the seam must be tangent and lie on the torus curve at that
                // fixed v, so the seam is that curve.
                foreach (double t in new[] { 0, .25, .5, .75, 1 })
                {
                    GeoPoint p = circle.Curve3D.PointAt(t);
                    GeoVector n = torus.GetNormal(torus.PositionOf(p)).Normalized;
                    GeoVector o = otherFace.Surface.GetNormal(otherFace.Surface.PositionOf(p)).Normalized;
                    if (n * o < 1 - 1e-10 || torus.FixedV(v, 0, 2 * Math.PI).DistanceTo(p) > Tol)
                        return false;
                }

                // The same fixed-v curve on the offset torus is intersected with common's offset
                // surface. A plane is cut directly; any other surface uses a parameter box
                // gathered from 65 points of the curve projected onto that surface.
                if (!(torus.GetOffsetSurface(offset) is GeoObject.ToroidalSurface t2))
                    return false;
                GeoObject.ISurface s2 = common.Surface.GetOffsetSurface(offset);
                if (!(t2.FixedV(v, 0, 2 * Math.PI) is GeoObject.Ellipse latitude))
                    return false;
                GeoPoint[] crossings;
                if (s2 is GeoObject.PlaneSurface planeOffset)
                    crossings = latitude.PlaneIntersection(planeOffset.Plane);
                else
                {
                    BoundingRect box = BoundingRect.EmptyBoundingRect;
                    for (int i = 0; i <= 64; i++) box.MinMax(s2.PositionOf(latitude.PointAt(i / 64.0)));
                    s2.Intersect(latitude, box, out crossings, out _, out _);
                }
                if (crossings == null || crossings.Length == 0) return false;
                // The crossing nearest the vertex must lie on otherFace's offset and on fourth's
                // offset when fourth was set. It must also be within eight times the offset
                // magnitude of the vertex.
                center = crossings.OrderBy(p => p | vertex.Position).First();
                if (otherFace.Surface.GetOffsetSurface(offset).GetDistance(center) > Tol ||
                    (fourth != null && fourth.Surface.GetOffsetSurface(offset).GetDistance(center) > Tol) ||
                    (center | vertex.Position) > 8 * Math.Abs(offset))
                    return false;
                return true;
            }
            catch { return false; }
        }

        /// <summary>
        /// Builds a curve lying on both surfaces between the Joint points at the edge's two
        /// endpoints, or returns null; any exception also yields null.
        /// </summary>
        internal static GeoObject.ICurve Guide(Edge edge, GeoObject.ISurface first, GeoObject.ISurface second, Edge[] selected, double offset)
        {
            try
            {
                var a = first as GeoObject.CylindricalSurface;
                var b = second as GeoObject.CylindricalSurface;
                // Three pairings take the cylinder route: two real cylinders with non-parallel
                // axes, or a real cylinder with a sphere, or a real cylinder with a torus.
                bool crossing = a?.IsRealCylinder == true && b?.IsRealCylinder == true &&
                    Math.Abs(a.Axis.Normalized * b.Axis.Normalized) < 1 - 1e-8;
                bool sphere = (a?.IsRealCylinder == true && second is GeoObject.SphericalSurface) ||
                    (b?.IsRealCylinder == true && first is GeoObject.SphericalSurface);
                bool torusPair = (a?.IsRealCylinder == true && second is GeoObject.ToroidalSurface) ||
                    (b?.IsRealCylinder == true && first is GeoObject.ToroidalSurface);
                if ((crossing || sphere || torusPair) &&
                    Joint(edge, edge.Vertex1, selected, offset, out GeoPoint s) &&
                    Joint(edge, edge.Vertex2, selected, offset, out GeoPoint t))
                {
                    // For sphere or torus pairs the sampling cylinder is the one cylinder present;
                    // for two cylinders it is the one with smaller RadiusX.
                    GeoObject.CylindricalSurface cylinder = sphere || torusPair ? a ?? b : a.RadiusX < b.RadiusX ? a : b;
                    GeoObject.ISurface other = cylinder == first ? second : first;
                    GeoPoint2D start = cylinder.PositionOf(s), end = cylinder.PositionOf(t);
                    GeoObject.SurfaceHelper.AdjustPeriodic(cylinder, new BoundingRect(start), ref end);
                    // After periodic adjustment, the angular span between the endpoints must
                    // exceed 0.01 and stay below π. For example, 0.2 to 1.0 spans 0.8 and is
                    // sampled, while a span of 3.5 skips to the torus–plane route below.
                    if (Math.Abs(end.x - start.x) > .01 && Math.Abs(end.x - start.x) < Math.PI)
                    {
                        var points = new System.Collections.Generic.List<GeoPoint>();
                        BoundingRect a2 = BoundingRect.EmptyBoundingRect;
                        BoundingRect b2 = BoundingRect.EmptyBoundingRect;
                        const int steps = 64;
                        for (int i = 0; i <= steps; i++)
                        {
                            double u = i / (double)steps;
                            // Each of 65 samples steps linearly in angle on the cylinder. Interior
                            // points move along the cylinder axis onto the other surface, taking
                            // the hit nearest the edge curve at the same parameter, while the two
                            // ends are pinned to the Joint points.
                            var flat = new GeoPoint2D(start.x + (end.x - start.x) * u, 0);
                            GeoPoint p = cylinder.PointAt(flat);
                            if (i == 0)
                                p = s;
                            else if (i == steps)
                                p = t;
                            else
                            {
                                var hits = other.GetLineIntersection(p, cylinder.Axis);
                                if (hits == null || hits.Length == 0)
                                    return null;
                                p = hits.Select(other.PointAt).OrderBy(q => q | edge.Curve3D.PointAt(u)).First();
                            }
                            if (i == 0 && (p | s) > Tol) return null;
                            if (i == 0) p = s;
                            if (i == steps && (p | t) > Tol) return null;
                            if (i == steps) p = t;

                            points.Add(p);
                            // Each parameter position is adjusted into the range collected so far,
                            // so a periodic seam does not split the bounding rectangles passed to
                            // the curve.
                            GeoPoint2D q = first.PositionOf(p), r = second.PositionOf(p);
                            if (!a2.IsEmpty()) GeoObject.SurfaceHelper.AdjustPeriodic(first, a2, ref q);
                            if (!b2.IsEmpty()) GeoObject.SurfaceHelper.AdjustPeriodic(second, b2, ref r);
                            a2.MinMax(q); b2.MinMax(r);
                        }
                        return new InterpolatedDualSurfaceCurve(first, a2, second, b2, points, null, null, false);
                    }
                }
                // Otherwise the edge must join a torus face to a plane face, and the two surfaces
                // must include a torus and a plane.
                GeoObject.Face torusFace = edge.Faces.FirstOrDefault(f => f.Surface is GeoObject.ToroidalSurface);
                if (!(torusFace?.Surface is GeoObject.ToroidalSurface torus) ||
                    !(edge.OtherFace(torusFace)?.Surface is GeoObject.PlaneSurface))
                    return null;
                var tf = first as GeoObject.ToroidalSurface ?? second as GeoObject.ToroidalSurface;
                var pf = first as GeoObject.PlaneSurface ?? second as GeoObject.PlaneSurface;
                if (tf == null || pf == null ||
                    !Joint(edge, edge.Vertex1, selected, offset, out GeoPoint startPoint) ||
                    !Joint(edge, edge.Vertex2, selected, offset, out GeoPoint endPoint))
                    return null;
                var sp = tf.PositionOf(startPoint); var ep = tf.PositionOf(endPoint);
                GeoObject.SurfaceHelper.AdjustPeriodic(tf, new BoundingRect(sp, sp), ref ep);
                double v0 = sp.y, v1 = ep.y;
                // The endpoints' torus v parameters must differ by at least 0.1 and at most π.
                if (Math.Abs(v1 - v0) < .1 || Math.Abs(v1 - v0) > Math.PI)
                    return null;
                var sampled = new System.Collections.Generic.List<GeoPoint>();
                BoundingRect tb = BoundingRect.EmptyBoundingRect, sharedPlaneRect = BoundingRect.EmptyBoundingRect;
                // Sixty-five samples step v linearly, and each fixed-v torus curve is cut by the
                // plane, keeping the hit nearest the edge curve. The first and last hits must lie
                // within Tol of the Joint points.
                for (int i = 0; i <= 64; i++)
                {
                    double u = i / 64.0;
                    double v = v0 + (v1 - v0) * u;
                    GeoPoint nearby = edge.Curve3D.PointAt(u);
                    GeoPoint[] hits = ((GeoObject.Ellipse)tf.FixedV(v, 0, 2 * Math.PI)).PlaneIntersection(pf.Plane);
                    if (hits == null || hits.Length == 0) return null;
                    var hit = hits.OrderBy(h => h | nearby).First();
                    if (i == 0 && (hit | startPoint) > Tol) return null;
                    if (i == 64 && (hit | endPoint) > Tol) return null;
                    sampled.Add(hit);
                    GeoPoint2D tp = tf.PositionOf(hit);
                    if (!tb.IsEmpty()) GeoObject.SurfaceHelper.AdjustPeriodic(tf, tb, ref tp);
                    tb.MinMax(tp); sharedPlaneRect.MinMax(pf.PositionOf(hit));
                }
                // Each surface gets its own collected rectangle: the torus rectangle for whichever
                // argument is the torus, the plane rectangle for the other.
                return new InterpolatedDualSurfaceCurve(first, (object)first == tf ? tb : sharedPlaneRect, second, (object)second == tf ? tb : sharedPlaneRect, sampled, null, null, false);
            }
            catch { return null; }
        }
    }
}
