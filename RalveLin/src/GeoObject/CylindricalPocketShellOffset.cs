/*
 * Builds an inward offset of an open shell made of planes, circular cylinders and planar ruled
 * faces around one cylinder axis. Each face gets its offset support surface, and ruled faces are
 * first turned into planes. Each vertex moves to where the supports of its faces meet; vertices on
 * the open boundary are also held to a release plane through that boundary. Each edge is then
 * rebuilt between the moved vertices as a line or as an arc on an offset cylinder. TryCreate
 * drives the work, with IsAxialSteppedSource and TryPlane screening input, TryVertex solving
 * points and TryEdge building curves.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;

namespace RalveLin.GeoObject
{
    internal static class CylindricalPocketShellOffset
    {
        /// <summary>
        /// Returns false on any rejection and leaves result null; distance must be finite and
        /// strictly negative, so zero or positive values fail at once. On success history maps
        /// every source edge to its rebuilt edge; on a later failure it may hold only the edges
        /// cloned so far.
        /// </summary>
        internal static bool TryCreate(Shell source, double distance, out Shell result, out Dictionary<Edge, Edge> history)
        {
            result = null;
            history = new Dictionary<Edge, Edge>();
            if (source == null || !double.IsFinite(distance) || distance >= 0)
            {
                return false;
            }

            // With ruled faces present, the stepped-shape test is skipped, cylinders must share
            // the reference axis line and open edges must all be ellipses.
            bool hasRuledPocket = source.Faces.Any(f => f.Surface is RuledSurface);
            // Holds the current stage and item for the trace line written in the finally block.
            string trace = "supports";
            try
            {
                Plane release = default;
                Dictionary<Face, ISurface> supports = new Dictionary<Face, ISurface>();
                // The first cylindrical face sets the reference axis; a shell without one is
                // rejected.
                CylindricalSurface axis = source.Faces.Select(f => f.Surface).OfType<CylindricalSurface>().FirstOrDefault();
                if (axis == null || axis.Axis.IsNullVector() || !double.IsFinite(axis.Axis.Length))
                {
                    return false;
                }
                GeoVector axisVector = axis.Axis.Normalized;
                // Shells without ruled faces must pass the stepped test below: planes and
                // cylinders only, with an axial-normal plane strictly inside the axial extent.
                if (!hasRuledPocket && !IsAxialSteppedSource(source))
                {
                    return false;
                }
                foreach (Face face in source.Faces)
                {
                    trace = "support " + Array.IndexOf(source.Faces, face) + " " + face.Surface.GetType().Name;
                    ISurface original = face.Surface;
                    if (original is RuledSurface ruled)
                    {
                        // A ruled face is only accepted if it is flat, and it is then handled
                        // exactly like a plane face.
                        if (!TryPlane(ruled, 1e-6, out Plane implied))
                        {
                            return false;
                        }
                        original = new PlaneSurface(implied);
                    }
                    if (original is PlaneSurface plane)
                    {
                        // parallel is the absolute cosine between the plane normal and the axis;
                        // only about 0 (plane containing the axis direction) or about 1 (plane
                        // across the axis) pass, so a 45 degree plane giving 0.707 is rejected.
                        double parallel = Math.Abs(plane.Normal.Normalized * axisVector);
                        if (!double.IsFinite(parallel) || (parallel > 1e-8 &&
                            parallel < 0.99999999)) { return false; }
                    }
                    else if (original is CylindricalSurface cylinder)
                    {
                        // Cylinders must be circular within 1e-6, have a mutually perpendicular
                        // frame, agree with the reference axis direction and, for ruled sources,
                        // lie on its line. The radius must exceed -distance by more than 1e-6:
                        // radius 5 fails at distance -5 and passes at -4.9.
                        if (!double.IsFinite(
                                cylinder.RadiusX) ||
                            !double.IsFinite(
                                cylinder.RadiusY) ||
                            !Precision.SameDirection(cylinder.Axis,axisVector,false) ||
                            System.Math.Abs(
                                    cylinder.XAxis.Normalized * cylinder.YAxis.Normalized)>
                                1e-08 || System.Math.Abs(
                                cylinder.XAxis.Normalized * cylinder.Axis.Normalized)>
                            1e-08 ||
                            System.Math.Abs(
                                    cylinder.YAxis.Normalized * cylinder.Axis.Normalized)>
                                1e-08 || (
                                hasRuledPocket && Geometry.DistPL(
                                    cylinder.Location,axis.Location,axisVector)>
                                9.9999999999999995E-07) || System.Math.Abs(
                                cylinder.RadiusX - cylinder.RadiusY)>
                            9.9999999999999995E-07 || cylinder.RadiusX <=
                            -distance + 9.9999999999999995E-07)
                        {
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }
                    // These offset supports are reused for every vertex solve, edge curve and new
                    // face below.
                    supports.Add(face, original.GetOffsetSurface(distance));
                }

                // The open boundary must be nonempty and made of ellipses, or of ellipses and
                // lines when no ruled face is present.
                Edge[] seam = source.OpenEdgesExceptPoles;
                trace = "opening";
                if (seam.Length == 0 || seam.Any(e => !(e.Curve3D is Ellipse) && (hasRuledPocket || !(e.Curve3D is Line)))) { return false; }
                // The release plane passes through the first boundary point with its normal along
                // the axis; every boundary edge must lie in it.
                release = new Plane(seam[0].Curve3D.StartPoint, axisVector);
                if (!Precision.SameDirection(release.Normal, axisVector, false) || seam.Any(e => !e.Curve3D.IsInPlane(release))) { return false; }
                PlaneSurface releaseSurface = new PlaneSurface(release);
                HashSet<Vertex> seamVertices = new HashSet<Vertex>(seam.SelectMany(e => new[] { e.Vertex1, e.Vertex2 }));
                // Maps each vertex to the set of faces using it; those faces' supports become the
                // vertex constraints.
                Dictionary<Vertex, HashSet<Face>> topology = new Dictionary<Vertex, HashSet<Face>>();
                foreach (Face face in source.Faces)
                {
                    foreach (Vertex vertex in face.Vertices)
                    {
                        if (!topology.TryGetValue(vertex, out HashSet<Face> faces)) { topology[vertex] = faces = new HashSet<Face>(); }
                        faces.Add(face);
                    }
                }
                Dictionary<Vertex, Vertex> newVertices = new Dictionary<Vertex, Vertex>();
                foreach (KeyValuePair<Vertex, HashSet<Face>> entry in topology)
                {
                    trace = "vertex " + entry.Key.Position;
                    List<ISurface> constraints = entry.Value.Select(f => supports[f]).ToList();
                    if (seamVertices.Contains(entry.Key)) { constraints.Add(releaseSurface); }
                    // A solved vertex more than 4 times |distance| from its source position is
                    // rejected; with distance -0.5 the limit is 2.
                    if (!TryVertex(entry.Key.Position, constraints, 1e-6, out GeoPoint p) || (p | entry.Key.Position) > Math.Abs(distance) * 4)
                    {
                        return false;
                    }
                    newVertices.Add(entry.Key, new Vertex(p));
                }

                // One empty face is created per source face up front, so edges can reference their
                // final faces before the faces get their geometry.
                Shell target = Shell.Construct();
                Dictionary<Face, Face> map = source.Faces.ToDictionary(f => f, f => Face.Construct());
                target.SetFaces(map.Values.ToArray());
                foreach (Edge edge in source.Edges)
                {
                    trace = "edge " + edge.Curve3D?.GetType().Name + " " + edge.Vertex1.Position + " to " + edge.Vertex2.Position;
                    if (edge.PrimaryFace == null || edge.Curve3D == null)
                    {
                        return false;
                    }
                    // An open edge has no secondary face, so the release plane takes its place as
                    // the second constraint surface.
                    ISurface surface = supports[edge.PrimaryFace];
                    ISurface second = edge.SecondaryFace == null ? releaseSurface : supports[edge.SecondaryFace];
                    if (!TryEdge(edge, newVertices[edge.Vertex1].Position, newVertices[edge.Vertex2].Position, surface, second, 1e-6, out ICurve curve))
                    {
                        return false;
                    }
                    // The 3D curve is projected onto the primary support; on a cylinder the 2D
                    // curve is shifted by whole periods to line up with the source edge's 2D
                    // extent.
                    RalveLin.Curve2D.ICurve2D p1 = surface.GetProjectedCurve(curve, 1e-6);
                    if (surface is CylindricalSurface)
                    {
                        SurfaceHelper.AdjustPeriodic(surface, edge.Curve2D(edge.PrimaryFace).GetExtent(), p1);
                    }
                    bool primaryForward = edge.Forward(edge.PrimaryFace);
                    // The 2D curve is reversed when the source edge runs backwards on that face,
                    // keeping the source orientation.
                    if (!primaryForward) { p1.Reverse(); }
                    RalveLin.Curve2D.ICurve2D p2 = null;
                    bool secondaryForward = false;
                    Face secondaryFace = null;
                    if (edge.SecondaryFace != null)
                    {
                        secondaryFace = map[edge.SecondaryFace];
                        p2 = second.GetProjectedCurve(curve, 1e-6);
                        if (second is CylindricalSurface)
                        {
                            SurfaceHelper.AdjustPeriodic(second, edge.Curve2D(edge.SecondaryFace).GetExtent(), p2);
                        }
                        secondaryForward = edge.Forward(edge.SecondaryFace);
                        if (!secondaryForward) { p2.Reverse(); }
                    }
                    // Vertices come from newVertices, so edges that shared a vertex in the source
                    // share the same new vertex.
                    Edge clone = new Edge(target, curve, map[edge.PrimaryFace], p1, primaryForward, secondaryFace, p2, secondaryForward);
                    clone.Vertex1 = newVertices[edge.Vertex1];
                    clone.Vertex2 = newVertices[edge.Vertex2];
                    history.Add(edge, clone);
                }
                // Every source edge is now in history; the face loops below look up their edges
                // through it.
                Dictionary<Edge, Edge> edgeMap = history;
                foreach (KeyValuePair<Face, Face> entry in map)
                {
                    trace = "face " + Array.IndexOf(source.Faces, entry.Key);
                    Face old = entry.Key;
                    Face face = entry.Value;
                    // Outline and each hole loop are rebuilt in source order from the cloned
                    // edges, on the offset support of the old face.
                    face.Set(supports[old], old.OutlineEdges.Select(e => edgeMap[e]).ToArray(),
                        Enumerable.Range(0, old.HoleCount).Select(i => old.HoleEdges(i).Select(e => edgeMap[e]).ToArray()).ToArray(), false, true);
                    face.CopyAttributes(old);
                }
                target.RebindTopologyOwners();
                trace = "validation";
                target.FreeCachedMemory();
                bool consistency = target.CheckConsistency();
                bool topologyValid = BRepOffsetTrim.ValidateShellCandidate(target, 1e-6,
                    "cylindrical pocket inner skin", null, out BRepFaceLoopValidationReport topologyReport);
                // The result is accepted only when the open-edge count equals the source boundary
                // count and both checks pass. Diagnostics are printed only when the trace variable
                // is "1".
                if (target.OpenEdgesExceptPoles.Length != seam.Length || !consistency || !topologyValid)
                {
                    if (Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_THICK") ==
                        "1") { Console.Error.WriteLine($"[CylindricalPocketShellOffset] open={target.OpenEdgesExceptPoles.Length}/{seam.Length} consistent={consistency} {topologyReport}"); }
                    return false;
                }
                result = target;
                return true;
            }
            catch (Exception ex)
            {
                // Any exception from the geometry calls becomes a plain rejection, and result
                // stays null.
                if (Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_THICK") == "1") { Console.Error.WriteLine("[CylindricalPocketShellOffset] " + ex); }
                return false;
            }
            finally
            {
                // Reports accepted or rejected together with the last stage recorded in trace.
                if (Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_THICK") == "1")
                {
                    Console.Error.WriteLine("[CylindricalPocketShellOffset] " + (result == null ? "rejected " : "accepted ") + trace);
                }
            }
        }

        /// <summary>
        /// Returns true only for shells of planes and cylinders that have an axial-normal plane
        /// strictly inside the vertex span along the axis. Positions are measured along the axis
        /// from the first vertex; with vertices spanning 0 to 10, a plane at 4 qualifies, while
        /// planes at 0 or 10 (the ends) do not.
        /// </summary>
        internal static bool IsAxialSteppedSource(Shell source)
        {
            if (source?.Faces == null ||
                source.Faces.Any(f =>
                    !(f.Surface is PlaneSurface) && !(f.Surface is CylindricalSurface)))
            {
                return false;
            }
            CylindricalSurface axis =
                source.Faces.Select(f => f.Surface).OfType<CylindricalSurface>()
                    .FirstOrDefault();
            if (axis == null || axis.Axis.IsNullVector() ||
                !double.IsFinite(axis.Axis.Length)) { return false; }
            GeoVector base_axis = axis.Axis.Normalized;
            Vertex[] vertices = source.Vertices;
            if (vertices.Length == 0) { return false; }
            GeoPoint origin = vertices[0].Position;
            double min = vertices.Min(v => (v.Position - origin) * base_axis);
            double max = vertices.Max(v => (v.Position - origin) * base_axis);
            return source.Faces.Any(f =>
            {
                if (f.Surface is PlaneSurface plane &&
                    Math.Abs(plane.Normal.Normalized * base_axis) > 0.99999999)
                {
                    double p = (plane.Location - origin) * base_axis;
                    return p > min + 1e-6 && p < max - 1e-6;
                }
                return false;
            });
        }

        /// <summary>
        /// Replaces each surface curve with its cylindrical iso curve at a tenth of the tolerance.
        /// Both curves must then be lines or ellipses lying in one common plane. The plane normal
        /// is flipped to agree with the ruled surface normal at parameter (0.5, 0.5), so the offset
        /// goes to the same side.
        /// </summary>
        internal static bool TryPlane(RuledSurface ruled, double tolerance, out Plane plane)
        {
            plane = Plane.XYPlane;
            ICurve c1 = ruled.FirstCurve;
            ICurve c2 = ruled.SecondCurve;
            if (c1 is SurfaceCurve s1 && !s1.TryGetCylindricalIsoCurve(tolerance * 0.1, out c1)) return false;
            if (c2 is SurfaceCurve s2 && !s2.TryGetCylindricalIsoCurve(tolerance * 0.1, out c2)) return false;
            if (!(c1 is Line || c1 is Ellipse) || !(c2 is Line || c2 is Ellipse)) return false;
            if (!Curves.GetCommonPlane(c1, c2, out plane) || !c1.IsInPlane(plane) || !c2.IsInPlane(plane)) return false;
            if (plane.Normal * ruled.GetNormal(new GeoPoint2D(0.5, 0.5)) < 0) plane = new Plane(plane.Location, -plane.Normal);
            return true;
        }

        /// <summary>
        /// Moves point onto all constraint surfaces at once, for at most 20 steps. Each step takes
        /// the foot point on every surface and the signed gap along its unit normal. It stops when
        /// the largest gap is at most a tenth of the tolerance. It fails on non-finite values, on
        /// two nearly parallel distinct normals, or when 20 steps do not converge.
        /// </summary>
        private static bool TryVertex(GeoPoint start, List<ISurface> constraints, double tolerance, out GeoPoint point)
        {
            point = start;
            for (int it = 0; it < 20; it++)
            {
                List<GeoVector> normals = new List<GeoVector>();
                List<double> distances = new List<double>();
                double error = 0;
                foreach (ISurface surface in constraints)
                {
                    GeoPoint2D uv = surface.PositionOf(point);
                    GeoVector normal = surface.GetNormal(uv).Normalized;
                    double gap = normal * (surface.PointAt(uv) - point);
                    if (!double.IsFinite(gap) || !double.IsFinite(normal.Length)) return false;
                    error = Math.Max(error, Math.Abs(gap));
                    // Normals within about 1e-10 of parallel or antiparallel are kept once, so
                    // coincident constraints such as a face plane and the release plane do not
                    // make the system singular.
                    if (!normals.Any(n => Math.Abs(n * normal) > 0.9999999999))
                    {
                        normals.Add(normal);
                        distances.Add(gap);
                    }
                }
                if (error <= tolerance * 0.1) return true;
                GeoVector step;
                if (normals.Count == 1)
                {
                    step = distances[0] * normals[0];
                }
                else
                {
                    GeoVector first = normals[0], second = normals[1];
                    // A third normal is only used if its triple product with the first two is not
                    // near zero; the search starts at index 2 and returns -1 when only two normals
                    // exist.
                    int third = normals.FindIndex(2, n => Math.Abs(first * (second ^ n)) > 1e-8);
                    if (third >= 0)
                    {
                        GeoVector n3 = normals[third];
                        // Solves n_i·step = d_i for three independent normals with Cramer's rule
                        // written with triple products.
                        step = (distances[0] * (second ^ n3) + distances[1] * (n3 ^ first) + distances[third] * (first ^ second)) / (first * (second ^ n3));
                    }
                    else
                    {
                        // With two usable normals the step lies in their span. With orthogonal
                        // normals, cos is 0 and the step is just d0·n0 + d1·n1.
                        double cos = first * second, den = 1 - cos * cos;
                        if (den < 1e-12) return false;
                        step = ((distances[0] - cos * distances[1]) * first + (distances[1] - cos * distances[0]) * second) / den;
                    }
                }
                point += step;
            }
            return false;
        }

        /// <summary>
        /// A cylinder paired with an axial-normal plane gives a circular arc on the cylinder; any
        /// other pair gives a straight line. The curve must match both end points, keep the source
        /// edge's start and end directions, and lie on both surfaces at nine evenly spaced samples.
        /// </summary>
        private static bool TryEdge(Edge source, GeoPoint start, GeoPoint end, ISurface first, ISurface second, double tolerance, out ICurve curve)
        {
            curve = null;
            CylindricalSurface cylinder = first as CylindricalSurface ?? second as CylindricalSurface;
            PlaneSurface plane = first as PlaneSurface ?? second as PlaneSurface;
            if (cylinder != null && plane != null && Math.Abs(cylinder.Axis.Normalized * plane.Normal.Normalized) > 0.99999999)
            {
                GeoPoint2D a = cylinder.PositionOf(start), b = cylinder.PositionOf(end);
                // The angle span is first taken the short way, within minus pi to pi, and the
                // source edge's midpoint angle then chooses the side. Example: start 0 and end
                // pi/2 give span pi/2 and target pi/4; a source midpoint at 5pi/4 is pi away, so
                // span becomes -3pi/2.
                double span = b.x - a.x;
                while (span > Math.PI) span -= 2 * Math.PI;
                while (span < -Math.PI) span += 2 * Math.PI;
                GeoPoint2D m = cylinder.PositionOf(source.Curve3D.PointAt(0.5));
                double target = a.x + 0.5 * span;
                double delta = m.x - target;
                delta -= Math.Round(delta / (2 * Math.PI)) * 2 * Math.PI;
                if (Math.Abs(delta) > Math.PI / 2) span += span > 0 ? -2 * Math.PI : 2 * Math.PI;
                // The arc is built at the start point's cylinder v parameter, running from its
                // angle by span.
                curve = cylinder.FixedV(a.y, a.x, a.x + span);
            }
            else
            {
                curve = Line.TwoPoints(start, end);
            }
            if (curve.IsSingular || (curve.StartPoint | start) > tolerance || (curve.EndPoint | end) > tolerance) return false;
            // A curve running against the source edge at either end is rejected, which catches an
            // arc that took the wrong way round.
            if (curve.StartDirection * source.Curve3D.StartDirection <= 0 || curve.EndDirection * source.Curve3D.EndDirection <= 0) return false;
            // Nine samples at parameters 0, 1/8 through 1 must each project back onto both
            // surfaces within the tolerance.
            for (int i = 0; i <= 8; i++)
            {
                GeoPoint p = curve.PointAt(i / 8.0);
                if ((first.PointAt(first.PositionOf(p)) | p) > tolerance || (second.PointAt(second.PositionOf(p)) | p) > tolerance) return false;
            }
            return true;
        }
    }
}
