/*
 * Builds a negatively offset copy of a shell whose faces are coaxial tori, coaxial circular
 * cylinders, and planes parallel or perpendicular to that axis, and whose open edges form groups
 * that each lie in a plane perpendicular to the axis. TryCreate gives each face an offset support
 * surface and closes each open-edge group with a plane. TryVertex places each vertex where its
 * supports and closures meet. TryEdge builds each edge curve as an iso-parameter curve, a line or
 * a fitted torus–plane section, and OnSurfaces checks it. Any failure or exception returns false
 * with a null result, and Trace reports the last stage reached.
 */
using RalveLin.Curve2D;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Builds the inner skin/bore of a complete toroidal tube without delegating to Face.GetOffsetFace.
    /// </summary>
    internal static class ToroidalShellOffset
    {
        /// <summary>
        /// Attempts to construct a new Shell whose offset edges and vertices lie on explicit geometry.
        /// The input shell is never modified.
        /// </summary>
        internal static bool TryCreate(Shell source, double distance, out Shell result,
            out Dictionary<Edge, Edge> history)
        {
            result = null;
            history = new Dictionary<Edge, Edge>();
            // Only strictly negative finite distances pass; for example, -0.5 continues, while 0
            // or NaN returns false before any geometry is touched.
            if (source == null || !double.IsFinite(distance) || distance >= 0)
                return false;
            // The first toroidal face fixes the reference axis and location that every other face
            // is checked against.
            ToroidalSurface original = source.Faces.Select(f => f.Surface).OfType<ToroidalSurface>().FirstOrDefault();
            if (original == null)
                return false;
            // stage names the step in progress, so the catch and finally blocks can say where a
            // rejection or exception happened.
            string stage = "supports";
            try
            {
                GeoVector axis = original.Axis, normal = axis.Normalized;
                Dictionary<Face, ISurface> supports = new();
                foreach (Face face in source.Faces)
                {
                    if (face.Surface is ToroidalSurface torus)
                    {
                        // A torus must lie on the same axis line, with orthogonal, equal-length
                        // axes perpendicular to it, and its minor radius must exceed |distance|;
                        // with minor radius 2 and distance -2, the tube would collapse and the
                        // torus is rejected.
                        if (!Precision.SameDirection(torus.Axis, normal) ||
                            Geometry.DistPL(torus.Location, original.Location, normal) > 1e-6 ||
                            Math.Abs(torus.XAxis.Normalized * torus.YAxis.Normalized) > 1e-8 ||
                            Math.Abs(torus.XAxis.Normalized * normal) > 1e-8 ||
                            Math.Abs(torus.YAxis.Normalized * normal) > 1e-8 ||
                            Math.Abs(torus.XAxis.Length - torus.YAxis.Length) > 1e-6 ||
                            Math.Abs(torus.XAxis.Length - torus.ZAxis.Length) > 1e-6 ||
                            torus.MinorRadius <= -distance)
                            return false;
                        ISurface s = torus.GetOffsetSurface(distance, face.Area.GetExtent());
                        // The offset must still be a torus, because later edge construction relies
                        // on the torus parameterisation.
                        if (s is not ToroidalSurface)
                            return false;
                        supports.Add(face, s);
                    }
                    else if (face.Surface is CylindricalSurface cylinder)
                    {
                        // Cylinders get the same coaxial checks, plus a circular cross section and
                        // a radius larger than |distance|.
                        if (!Precision.SameDirection(cylinder.Axis, normal) ||
                            Geometry.DistPL(cylinder.Location, original.Location, normal) > 1e-6 ||
                            Math.Abs(cylinder.XAxis.Normalized * cylinder.YAxis.Normalized) > 1e-8 ||
                            Math.Abs(cylinder.XAxis.Normalized * normal) > 1e-8 ||
                            Math.Abs(cylinder.YAxis.Normalized * normal) > 1e-8 ||
                            Math.Abs(cylinder.RadiusX - cylinder.RadiusY) > 1e-6 ||
                            cylinder.RadiusX <= -distance)
                            return false;
                        supports.Add(face, cylinder.GetOffsetSurface(distance));
                    }
                    else if (face.Surface is PlaneSurface plane)
                    {
                        // A dot product near 1 means the plane is perpendicular to the axis, and
                        // near 0 means it is parallel; any oblique plane rejects the shell.
                        double dot = Math.Abs(plane.Normal.Normalized * normal);
                        if (dot > 1e-8 && dot < 0.99999999)
                            return false;
                        supports.Add(face, plane.GetOffsetSurface(distance));
                    }
                    else
                        return false;
                }
                // Every connected group of open edges must lie in one plane perpendicular to the axis;
                // that plane closes the group.
                stage = "opening planes";
                // Open edges are flood-filled into groups of edges that share vertices. Each group
                // must fit one plane whose normal has the axis direction, and that plane becomes
                // the group's closing surface.
                HashSet<Edge> remaining = new(source.OpenEdgesExceptPoles);
                Dictionary<Edge, ISurface> openings = new();
                while (remaining.Count > 0)
                {
                    HashSet<Edge> group = new() { remaining.First() };
                    bool changed;
                    // The loop repeats until a pass adds no edge. Edges already in the group make
                    // group.Add return false, so the loop ends.
                    do
                    {
                        HashSet<Vertex> groupVertices = new(group.SelectMany(e => new[] { e.Vertex1, e.Vertex2 }));
                        changed = false;
                        foreach (Edge e in remaining)
                            if ((groupVertices.Contains(e.Vertex1) || groupVertices.Contains(e.Vertex2)) && group.Add(e))
                                changed = true;
                    }
                    while (changed);
                    // Three samples per edge (start, middle, end) feed the plane fit.
                    GeoPoint[] points = group.SelectMany(e => new[]
                    {
                        e.Curve3D.StartPoint, e.Curve3D.PointAt(0.5), e.Curve3D.EndPoint
                    }).ToArray();
                    Plane plane = Plane.FromPoints(points, out double planarError, out bool degenerate);
                    if (degenerate || planarError > 1e-6 ||
                        !Precision.SameDirection(plane.Normal, normal) ||
                        group.Any(e => !e.Curve3D.IsInPlane(plane)))
                        return false;
                    // One closure surface is shared by the whole group, so vertices joined by
                    // several open edges see it only once after Distinct.
                    PlaneSurface closure = new(plane);
                    foreach (Edge edge in group)
                    {
                        openings.Add(edge, closure);
                        remaining.Remove(edge);
                    }
                }
                // A shell with no open edges has nothing to close and is rejected.
                if (openings.Count == 0)
                    return false;
                stage = "vertices";
                // Each vertex gets one image on all offset surfaces of its faces and closures.
                Dictionary<Vertex, Vertex> vertices = new();
                foreach (Vertex sourceVertex in source.Vertices)
                {
                    Face[] faces = source.Faces.Where(f => f.Vertices.Contains(sourceVertex)).ToArray();
                    // The targets are the supports of every face at the vertex plus the closures
                    // of its open edges. For example, a rim vertex usually gets two supports and
                    // one closure.
                    ISurface[] targetSurfaces = faces.Select(f => supports[f])
                        .Concat(openings.Where(p => p.Key.Vertex1 == sourceVertex ||
                            p.Key.Vertex2 == sourceVertex).Select(p => p.Value)).Distinct().ToArray();
                    // The starting point is the vertex moved by distance along the normal of its
                    // first face. This throws, and is caught, if no face holds the vertex.
                    GeoPoint guess = sourceVertex.Position +
                        distance * faces[0].Surface.GetNormal(sourceVertex.GetPositionOnFace(faces[0])).Normalized;
                    // The solved point may move at most 4·|distance| from the original; with
                    // distance -0.5, anything farther than 2 rejects the shell.
                    if (!TryVertex(guess, targetSurfaces, 1e-6, out GeoPoint target) ||
                        (target | sourceVertex.Position) > -distance * 4)
                        return false;
                    vertices.Add(sourceVertex, new Vertex(target));
                }

                Shell shell = Shell.Construct();
                // Empty faces are created first so that new edges can reference them. The faces
                // are filled only after every edge exists.
                Dictionary<Face, Face> faceMap = source.Faces.ToDictionary(f => f, f => Face.Construct());
                shell.SetFaces(faceMap.Values.ToArray());
                foreach (Edge edge in source.Edges)
                {
                    stage = "edge " + Array.IndexOf(source.Faces, edge.PrimaryFace) + "/" +
                        Array.IndexOf(source.Faces, edge.SecondaryFace);
                    if (edge.Curve3D == null || edge.PrimaryFace == null)
                        return false;
                    // An open edge has no secondary face, so its closing plane serves as the
                    // second surface.
                    ISurface first = supports[edge.PrimaryFace], second = edge.SecondaryFace == null
                        ? openings[edge] : supports[edge.SecondaryFace];
                    if (!TryEdge(edge, vertices[edge.Vertex1].Position, vertices[edge.Vertex2].Position,
                            first, second, 1e-6, out ICurve c, out ICurve2D p1, out ICurve2D p2))
                        return false;
                    // When TryEdge gives no parameter curve for this support, the 3D curve is
                    // projected onto it.
                    if (p1 == null)
                        p1 = first.GetProjectedCurve(c, 1e-7);
                    // The old edge's parameter extent serves as the reference for periodic
                    // adjustment, keeping the new parameter curve in the same period as the old
                    // one.
                    SurfaceHelper.AdjustPeriodic(first, edge.Curve2D(edge.PrimaryFace).GetExtent(), p1);
                    // The 2D curves follow the 3D curve from Vertex1 to Vertex2, so each is
                    // reversed where the old edge ran backwards on that face. This keeps the face
                    // orientation unchanged.
                    bool f1 = edge.Forward(edge.PrimaryFace);
                    if (!f1)
                        p1.Reverse();
                    bool f2 = false;
                    if (edge.SecondaryFace != null)
                    {
                        if (p2 == null)
                            p2 = second.GetProjectedCurve(c, 1e-7);
                        SurfaceHelper.AdjustPeriodic(second, edge.Curve2D(edge.SecondaryFace).GetExtent(), p2);
                        f2 = edge.Forward(edge.SecondaryFace);
                        if (!f2)
                            p2.Reverse();
                    }
                    Edge mapped = new(shell, c, faceMap[edge.PrimaryFace], p1, f1,
                        edge.SecondaryFace == null ? null : faceMap[edge.SecondaryFace], p2, f2);
                    mapped.Vertex1 = vertices[edge.Vertex1];
                    mapped.Vertex2 = vertices[edge.Vertex2];
                    history.Add(edge, mapped);
                }
                // The local copy is needed because C# forbids using an out parameter inside a
                // lambda.
                Dictionary<Edge, Edge> edgeMap = history;
                foreach (var pair in faceMap)
                {
                    Face old = pair.Key;
                    // Each new face gets its offset support and the old outline and hole loops,
                    // mapped edge by edge, so the loop order is preserved.
                    pair.Value.Set(supports[old], old.OutlineEdges.Select(e => edgeMap[e]).ToArray(),
                        Enumerable.Range(0, old.HoleCount).Select(i => old.HoleEdges(i)
                            .Select(e => edgeMap[e]).ToArray()).ToArray(), false, true);
                    pair.Value.CopyAttributes(old);
                }
                shell.RebindTopologyOwners();
                shell.FreeCachedMemory();
                stage = "validation";
                // Every source open edge must stay open, so the count of open edges must equal the
                // number of closed openings before the general consistency checks run.
                if (shell.OpenEdgesExceptPoles.Length != openings.Count || !shell.CheckConsistency() ||
                    !BRepOffsetTrim.ValidateShellCandidate(shell, 1e-6,
                        "toroidal inner skin", null, out _))
                    return false;
                result = shell;
                return true;
            }
            catch (Exception ex)
            {
                // This catch also turns the torus-section solver's InvalidOperationException into
                // a plain rejection.
                Trace(stage + " " + ex);
                return false;
            }
            finally
            {
                // The finally block runs on every exit path, so each attempt leaves exactly one
                // accepted or rejected trace.
                Trace((result == null ? "rejected " : "accepted ") + stage);
            }
        }

        /// <summary>
        /// This is a Newton-style search for a point common to all the given surfaces. Each pass
        /// measures the signed normal distance to each surface's foot point and solves n_i·delta =
        /// d_i for up to three independent normals. It succeeds when every distance falls below
        /// tolerance·0.01, and gives up after 40 passes.
        /// </summary>
        private static bool TryVertex(GeoPoint point, ISurface[] surfaces, double tolerance, out GeoPoint result)
        {
            result = point;
            for (int iteration = 0; iteration < 40; iteration++)
            {
                List<GeoVector> normals = new();
                List<double> distances = new();
                double error = 0;
                foreach (ISurface surface in surfaces)
                {
                    GeoPoint2D p = surface.PositionOf(result);
                    GeoVector n = surface.GetNormal(p).Normalized;
                    // d is the signed distance from the current point to the foot point, measured
                    // along the surface normal.
                    double d = n * (surface.PointAt(p) - result);
                    error = Math.Max(error, Math.Abs(d));
                    if (!double.IsFinite(d))
                        return false;
                    // A normal parallel or antiparallel to one already kept adds no new equation,
                    // so only the first such surface contributes its distance.
                    if (!normals.Any(x => Math.Abs(x * n) > 1 - 1e-9))
                    {
                        normals.Add(n);
                        distances.Add(d);
                    }
                }
                if (error < tolerance * 0.01)
                    return true;
                GeoVector a = normals[0], delta;
                if (normals.Count == 1)
                    delta = distances[0] * a;
                else
                {
                    GeoVector b = normals[1];
                    // The search starts at index 2 for a normal that is not coplanar with a and b.
                    int third = normals.FindIndex(2, n => Math.Abs(a * (b ^ n)) > 1e-8);
                    if (third >= 0)
                    {
                        GeoVector c = normals[third];
                        // This is Cramer's rule for a·delta = d0, b·delta = d1, c·delta = d2. With
                        // a = x, b = y and c = z, the denominator is 1 and delta = (d0, d1, d2).
                        delta = (distances[0] * (b ^ c) + distances[1] * (c ^ a) +
                            distances[third] * (a ^ b)) / (a * (b ^ c));
                    }
                    else
                    {
                        // The step is delta = αa + βb with α + ab·β = d0 and ab·α + β = d1. For
                        // perpendicular normals, ab = 0 and delta = d0·a + d1·b, while nearly
                        // parallel normals make the system singular.
                        double ab = a * b, denominator = 1 - ab * ab;
                        if (denominator < 1e-12)
                            return false;
                        delta = ((distances[0] - ab * distances[1]) * a +
                            (distances[1] - ab * distances[0]) * b) / denominator;
                    }
                }
                result += delta;
            }
            return false;
        }

        /// <summary>
        /// The projected parameters are shifted by whole periods to land nearest the reference.
        /// With period 2π, reference u = 6.2 and projected u = 0.1, one period is added, giving
        /// about 6.38.
        /// </summary>
        private static GeoPoint2D Near(ISurface surface, GeoPoint point, GeoPoint2D reference)
        {
            GeoPoint2D p = surface.PositionOf(point);
            if (surface.IsUPeriodic)
                p.x += Math.Round((reference.x - p.x) / surface.UPeriod) * surface.UPeriod;
            if (surface.IsVPeriodic)
                p.y += Math.Round((reference.y - p.y) / surface.VPeriod) * surface.VPeriod;
            return p;
        }

        /// <summary>
        /// Each non-planar side is tried first as an iso-parameter curve between the mapped
        /// endpoints. Two planes then get a line. Otherwise, only a torus cut by a plane parallel
        /// to its axis is fitted numerically.
        /// </summary>
        private static bool TryEdge(Edge old, GeoPoint start, GeoPoint end, ISurface first, ISurface second,
            double tolerance, out ICurve curve, out ICurve2D firstCurve, out ICurve2D secondCurve)
        {
            curve = null;
            firstCurve = null;
            secondCurve = null;
            foreach ((Face face, ISurface surface) in new[]
            {
                (old.PrimaryFace, first), (old.SecondaryFace, second)
            })
            {
                if (face == null || surface is PlaneSurface)
                    continue;
                // The old parameter curve is cloned, so the source edge stays untouched, and it is
                // turned into Vertex1-to-Vertex2 direction so that its ends can guide Near.
                ICurve2D p = face == old.PrimaryFace ? old.Curve2D(old.PrimaryFace).Clone()
                    : old.Curve2D(old.SecondaryFace).Clone();
                if (!old.Forward(face))
                    p.Reverse();
                GeoPoint2D a = Near(surface, start, p.StartPoint), b = Near(surface, end, p.EndPoint);
                if (Math.Abs(a.x - b.x) < 1e-9)
                    curve = surface.FixedU((a.x + b.x) * 0.5, a.y, b.y);
                else if (Math.Abs(a.y - b.y) < 1e-9)
                    curve = surface.FixedV((a.y + b.y) * 0.5, a.x, b.x);
                if (curve != null && OnSurfaces(curve, start, end, first, second, tolerance))
                    return true;
                // A candidate that fails OnSurfaces is cleared so that it cannot be returned
                // later.
                curve = null;
            }
            if (first is PlaneSurface && second is PlaneSurface)
            {
                curve = Line.TwoPoints(start, end);
                return OnSurfaces(curve, start, end, first, second, tolerance);
            }
            ToroidalSurface torus = first as ToroidalSurface ?? second as ToroidalSurface;
            PlaneSurface plane = first as PlaneSurface ?? second as PlaneSurface;
            if (torus == null || plane == null || !Precision.IsPerpendicular(torus.Axis, plane.Normal))
                return false;
            Face faceToCut = first == torus ? old.PrimaryFace : old.SecondaryFace;
            if (faceToCut == null)
                return false;
            ICurve2D radialCurve = old.Curve2D(faceToCut).Clone();
            if (!old.Forward(faceToCut))
                radialCurve.Reverse();
            GeoPoint2D s0 = Near(torus, start, radialCurve.StartPoint);
            GeoPoint2D s1 = Near(torus, end, radialCurve.EndPoint);
            // Both inputs move into the torus unit frame. The code then solves (1 + r·cos
            // v)(n.x·cos u + n.y·sin u) = n·L for cos v, where r is the minor-to-major radius
            // ratio.
            Plane unitPlane = torus.ToUnit * plane.Plane;
            double r = torus.MinorRadius / torus.MajorRadius;
            // The 17 start parameters are cosine-spaced and cluster near the ends: t = 0, about
            // 0.0096, …, 0.5, …, 1.
            List<double> parameters = Enumerable.Range(0, 17).Select(i =>
                0.5 * (1 - Math.Cos(Math.PI * i / 16.0))).ToList();
            // Refinement allows at most 16 passes and stops growing once more than 2049 parameters
            // exist.
            for (int pass = 0; pass < 16 && parameters.Count <= 2049; pass++)
            {
                BSpline2D candidate2D = new(parameters.Select(t =>
                {
                    // u runs linearly between the endpoint parameters, and only v is solved from
                    // the plane equation.
                    double u = s0.x + t * (s1.x - s0.x);
                    double denominator = unitPlane.Normal.x * Math.Cos(u) + unitPlane.Normal.y * Math.Sin(u);
                    double numerator = unitPlane.Normal *
                        (unitPlane.Location - GeoPoint.Origin);
                    double argument = (numerator / denominator - 1) / r;
                    // An overshoot of up to 1e-10 beyond ±1 is allowed and clamped; anything
                    // larger means the plane misses the torus at this u.
                    if (!double.IsFinite(argument) || Math.Abs(argument) > 1.0000000001)
                        throw new InvalidOperationException("No local torus-plane section");
                    argument = Math.Acos(Math.Clamp(argument, -1.0, 1.0));
                    double v = s0.y + t * (s1.y - s0.y);
                    // Both roots ±acos are shifted by whole turns toward the linear v estimate,
                    // and the closer one is used. With root 1 and estimate 7.0, the candidates are
                    // about 7.28 and 5.28, so 7.28 is chosen.
                    double vPositive = argument + Math.Round((v - argument) / (2 * Math.PI)) * 2 * Math.PI;
                    double vNegative = -argument + Math.Round((v + argument) / (2 * Math.PI)) * 2 * Math.PI;
                    return new GeoPoint2D(u, Math.Abs(vPositive - v) < Math.Abs(vNegative - v)
                        ? vPositive : vNegative);
                }).ToArray(), parameters.ToArray(), 3);
                ICurve candidate = new SurfaceCurve(torus, candidate2D);
                List<double> add = new();
                double sampledError = 0;
                // Each span is sampled at 9 points. A span whose worst plane distance exceeds
                // tolerance·0.1 gets its midpoint added for the next pass.
                for (int i = 0; i < parameters.Count - 1; i++)
                {
                    double error = 0;
                    for (int j = 0; j <= 8; j++)
                        error = Math.Max(error,
                            Math.Abs(plane.Plane.Distance(candidate.PointAt(
                                parameters[i] + (parameters[i + 1] - parameters[i]) * j / 8.0))));
                    sampledError = Math.Max(sampledError, error);
                    if (error > tolerance * 0.1)
                        add.Add((parameters[i] + parameters[i + 1]) * 0.5);
                }
                Trace("section count=" + parameters.Count + " error=" + sampledError);
                // When every span is within the limit, the parameter curve is reported only for
                // the toroidal side; the planar side is projected by the caller.
                if (add.Count == 0)
                {
                    curve = candidate;
                    if (first == torus)
                        firstCurve = candidate2D;
                    else
                        secondCurve = candidate2D;
                    break;
                }
                parameters.AddRange(add);
                parameters.Sort();
            }
            // If the passes run out without convergence, curve stays null and the edge is
            // rejected.
            return curve != null && OnSurfaces(curve, start, end, first, second, tolerance);
        }

        /// <summary>
        /// A curve is accepted only if it is not singular, its ends lie within tolerance of the
        /// target vertices, and all 65 samples project back onto both surfaces within tolerance.
        /// </summary>
        private static bool OnSurfaces(ICurve curve, GeoPoint start, GeoPoint end, ISurface first, ISurface second,
            double tolerance)
        {
            if ((curve.StartPoint | start) > tolerance || (curve.EndPoint | end) > tolerance || curve.IsSingular)
                return false;
            for (int i = 0; i <= 64; i++)
            {
                GeoPoint q = curve.PointAt(i / 64.0);
                if ((first.PointAt(first.PositionOf(q)) | q) > tolerance ||
                    (second.PointAt(second.PositionOf(q)) | q) > tolerance)
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Diagnostics are written to standard error only when IXVITO_TRACE_SHELL_THICK is set to
        /// "1".
        /// </summary>
        private static void Trace(string text) { if (Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_THICK") == "1") Console.Error.WriteLine("[ToroidalShellOffset] " + text); }
    }
}
