/*
 * Replaces a ring of toroidal faces with a new torus of a chosen radius, then rebuilds the
 * neighbouring faces and sews a new shell. The ring blends one or more solid cylindrical stems
 * into a flat plane perpendicular to their axis. TryConnected recognises the ring and its
 * shoulder. TryEdit then runs the constructor, which measures the stem, collar and drillings and
 * splits the ring into angular sectors, and then calls Build. BuildHole and BuildStem must run
 * before BuildSector, because BuildSector reads the walls entries and sector bounds they fill.
 * Angles are measured about the axis in the x, y frame, and heights along up from the shoulder
 * plane.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using static System.Math;

namespace RalveLin;

/// <summary>
/// Rounds the concave fold between one or many axial stems and a flat shoulder
/// or collar with a toroidal blend of a new radius. Drillings through the
/// shoulder keep their original walls, trimmed where the new blend or the
/// shoulder plane meets them.
/// </summary>
internal sealed class AnnularShoulderFillet
{
    /// <summary>
    /// Tol is the length tolerance for matching geometry and for sewing. Tau is one full turn, used
    /// to check that arcs close a ring and to unwrap angles.
    /// </summary>
    private const double Tol = 1.0e-6, Tau = 2 * PI;
    private readonly Shell source;
    /// <summary>
    /// The toroidal faces of the old round; they are left out of the result and replaced by the
    /// built sectors.
    /// </summary>
    private readonly HashSet<Face> bands;
    private readonly double radius, stemRadius, outerRadius, railRadius, rise;
    private readonly GeoPoint baseCenter;
    private readonly GeoVector up, x, y;
    private readonly Face plate;
    private readonly HashSet<Edge> collarRim;
    /// <summary>
    /// Maps each band face to the circular edge it shares with its stem cylinder, as found by
    /// StemRail.
    /// </summary>
    private readonly Dictionary<Face, Edge> roots;
    /// <summary>
    /// Faces that keep their surface but get a new boundary; Build rebuilds each key from its list
    /// instead of cloning it.
    /// </summary>
    private readonly Dictionary<Face, List<BoundedElbowFootFillet.Boundary>> walls = [];
    private readonly ToroidalSurface blend;
    /// <summary>
    /// Boundaries of the new flat shoulder region, collected from holes, sectors and the remaining
    /// plate edges.
    /// </summary>
    private readonly List<BoundedElbowFootFillet.Boundary> shoulder = [];
    private readonly List<Face> built = [];
    private readonly List<Sector> sectors = [];
    private readonly List<Hole> holes = [];

    private static void Require(bool ok, string why)
    { if (!ok) throw new InvalidOperationException(why); }

    /// <summary>
    /// Finds the circle where the torus meets its stem. The circle must be centred at the torus
    /// location, with radius equal to major minus minor radius. It must be shared with a parallel
    /// real cylinder whose normal at the arc start points away from the circle centre, as a solid
    /// stem's outward normal does. Returns null for null or non-toroidal faces.
    /// </summary>
    private static Edge StemRail(Face face)
    {
        if (face?.Surface is not ToroidalSurface tor) return null;
        return face.OutlineEdges.FirstOrDefault(e =>
            e.Curve3D is Ellipse a && a.IsCircle && (a.Center | tor.Location) < Tol &&
            Abs(a.MajorRadius + tor.MinorRadius - tor.MajorRadius) < Tol &&
            e.OtherFace(face)?.Surface is CylindricalSurface c && c.IsRealCylinder &&
            Abs(c.Axis.Normalized * tor.Axis.Normalized) > 1 - 1.0e-9 &&
            c.GetNormal(c.PositionOf(a.StartPoint)) * (a.StartPoint - a.Center) > 0.0);
    }

    /// <summary>
    /// Gathers, by breadth-first search over outline edges, every face on the same torus. The group
    /// is accepted only if every face has a stem rail and the rails together sweep one full turn. A
    /// shoulder must also exist. Either a band edge is a coaxial circle wider than the torus inner
    /// radius lying on a cylinder of that radius, or a neighbouring perpendicular plane is bounded
    /// only by such circles.
    /// </summary>
    internal static bool TryConnected(Face face, out HashSet<Face> group)
    {
        group = null;
        if (StemRail(face) is null) return false;
        ToroidalSurface tor = (ToroidalSurface)face.Surface;
        HashSet<Face> set = [face];
        Queue<Face> pending = [];
        pending.Enqueue(face);
        while (pending.Count != 0)
        {
            Face current = pending.Dequeue();
            foreach (Face f in current.OutlineEdges.Select(e => e.OtherFace(current)))
                if (f?.Surface is ToroidalSurface other &&
                    (other.Location | tor.Location) < Tol &&
                    Abs(other.MajorRadius - tor.MajorRadius) < Tol &&
                    Abs(other.MinorRadius - tor.MinorRadius) < Tol &&
                    Abs(other.Axis.Normalized * tor.Axis.Normalized) > 1 - 1.0e-9 &&
                    set.Add(f)) pending.Enqueue(f);
        }

        Edge[] rails = [.. set.Select(StemRail)];
        if (rails.Any(e => e is null) ||
            Abs(rails.Sum(e => Abs(((Ellipse)e.Curve3D).SweepParameter)) - Tau) > 1.0e-7)
            return false;
        IEnumerable<Face> neighbours = set.SelectMany(f => f.Edges.Select(e => e.OtherFace(f))).Where(f => f is not null).Distinct();
        bool Collar(Edge e) => e.Curve3D is Ellipse a && a.IsCircle &&
            a.MajorRadius > tor.MajorRadius - tor.MinorRadius + Tol &&
            ((a.Center - tor.Location) ^ tor.Axis.Normalized).Length < Tol &&
            e.Faces.Any(c => c.Surface is CylindricalSurface z && z.IsRealCylinder &&
                Abs(z.Axis.Normalized * tor.Axis.Normalized) > 1 - 1.0e-9 &&
                Abs(z.RadiusX - a.MajorRadius) < Tol);
        bool shoulder = set.Any(f => f.Edges.Any(Collar))
            || neighbours.Any(f =>
                f.Surface is PlaneSurface pl &&
                Abs(pl.Normal.Normalized * tor.Axis.Normalized) > 1 - 1.0e-9 &&
                f.OutlineEdges.All(Collar));
        if (!shoulder) return false;
        group = set;
        return true;
    }

    /// <summary>
    /// An empty selection gives a null first face, which StemRail rejects, so false is returned.
    /// Every selected face must belong to the group found from the first one, but the whole group
    /// is rebuilt. Once the group is recognised, true is returned. Result stays null when
    /// construction throws, and the exception is printed to standard error only when
    /// IXVITO_TRACE_ROUND_EDGES is "1".
    /// </summary>
    internal static bool TryEdit(Shell source, IEnumerable<Face> selected,
        double radius, out Shell result)
    {
        result = null;
        Face first = selected.FirstOrDefault();
        if (!TryConnected(first, out HashSet<Face> group) ||
            !selected.All(group.Contains)) return false;
        try { result = new AnnularShoulderFillet(source, group, radius).Build(); }
        catch (Exception ex) when (ex is not OutOfMemoryException
            and not OperationCanceledException)
        { if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
                Console.Error.WriteLine("[Annular shoulder] " + ex); }
        return true;
    }

    /// <summary>
    /// Takes the stem radius from the first rail. The shoulder plane comes from the single
    /// perpendicular plane neighbour, if there is one. The outer collar circle supplies baseCenter
    /// and outerRadius. up runs from baseCenter to the torus centre and must agree with the plate
    /// normal.
    /// </summary>
    private AnnularShoulderFillet(Shell source, HashSet<Face> bands, double radius)
    {
        this.source = source; this.bands = bands; this.radius = radius;
        roots = bands.ToDictionary(f => f, StemRail);
        ToroidalSurface tor = (ToroidalSurface)bands.First().Surface;
        stemRadius = ((Ellipse)roots.First().Value.Curve3D).MajorRadius;
        Face[] neighbours = [.. bands.SelectMany(f => f.Edges.Select(e => e.OtherFace(f))).Distinct()];
        plate = neighbours.SingleOrDefault(f =>
            f.Surface is PlaneSurface p && Abs(p.Normal.Normalized * tor.Axis.Normalized) > 1 - 1.0e-9);
        IEnumerable<Edge> circles = plate?.OutlineEdges ?? bands.SelectMany(f => f.Edges);
        collarRim = [.. circles.Where(e =>
            e.Curve3D is Ellipse a && a.IsCircle && (((a.Center - tor.Location) ^
            tor.Axis.Normalized).Length < Tol) && a.MajorRadius > stemRadius + Tol &&
            e.Faces.Any(f => f.Surface is CylindricalSurface z && Abs(z.RadiusX - a.MajorRadius) < Tol))];
        Require(collarRim.Count != 0 &&
            (plate is null || collarRim.SetEquals(plate.OutlineEdges)), "Unsupported shoulder outline");
        Ellipse outer = (Ellipse)collarRim.First().Curve3D;
        baseCenter = outer.Center; outerRadius = outer.MajorRadius;
        Require(collarRim.All(e => e.Curve3D is Ellipse a && (a.Center | baseCenter) < Tol &&
            Abs(a.MajorRadius - outerRadius) < Tol) &&
            Abs(collarRim.Sum(e => Abs(((Ellipse)e.Curve3D).SweepParameter)) - Tau) < 1.0e-7,
            "Incomplete outer collar");
        up = (tor.Location - baseCenter).Normalized;
        Require(Abs(up * tor.Axis.Normalized) > 1 - 1.0e-9 &&
            (plate is null || ((PlaneSurface)plate.Surface).Normal.Normalized * up > 0.999999),
            "Reversed shoulder");
        x = (((Ellipse)roots.First().Value.Curve3D).StartPoint - tor.Location).Normalized;
        y = up ^ x;
        // When the radius fits on the shoulder, the blend is tangent to the plane at stemRadius +
        // radius, and rise equals radius. Otherwise the rail is clamped to the collar, and the
        // torus is lowered so its tube passes through the collar circle at height zero. For
        // example, with stemRadius 10, outerRadius 14 and radius 5, leg is 4, railRadius is 14 and
        // rise is sqrt(24) ≈ 4.899. The tube centre at rho 15 then lies 1 away horizontally and
        // sqrt(25 - 1) above the plane.
        double leg = outerRadius - stemRadius;
        railRadius = stemRadius + Min(leg, radius);
        rise = radius <= leg ? radius : Sqrt(leg * (2 * radius - leg));
        // With radius zero no blend surface exists, and rise is zero, so the stem meets the plane
        // directly.
        if (radius > 0)
            blend = new ToroidalSurface(baseCenter + rise * up, x, y, up,
                stemRadius + radius, radius);
        // IdentifyHoles reads railRadius, so it must run after the values above are set.
        IdentifyHoles(neighbours.Concat(plate is null ? [] : plate.Edges.Select(e => e.OtherFace(plate))));

        // Each band's rail span becomes one or more sectors, split where a drilling's outer side
        // just touches the rail.
        foreach (KeyValuePair<Face, Edge> p in roots)
        {
            (double begin, double end) = ArcSpan((Ellipse)p.Value.Curve3D);
            List<double> cuts = [begin, end];
            foreach (Hole hole in holes)
                if (Abs(Rho(hole.Center) + hole.Radius - railRadius) < 1.0e-9)
                    AddAngle(cuts, Angle(hole.Center - baseCenter));
            foreach ((double start, double stop) in Intervals(cuts))
                sectors.Add(new Sector { Face = p.Key, Start = start, End = stop });
        }
    }

    /// <summary>
    /// Angle gives the polar angle about the axis. Height is the signed distance above the shoulder
    /// plane, Project drops a point onto that plane, and Rho gives the projected point's distance
    /// from the axis.
    /// </summary>
    private double Angle(GeoVector dir) => Atan2(dir * y, dir * x);
    private GeoVector Radial(double a) => Cos(a) * x + Sin(a) * y;
    private double Height(GeoPoint p) => (p - baseCenter) * up;
    private GeoPoint Project(GeoPoint p) => p - Height(p) * up;
    private double Rho(GeoPoint p) => (Project(p) - baseCenter).Length;

    /// <summary>
    /// Orders the arc's angles counterclockwise about up. It starts from whichever end the sign of
    /// radius vector crossed with start tangent selects, and adds the absolute sweep, so the end is
    /// not wrapped into -π..π.
    /// </summary>
    private (double, double) ArcSpan(Ellipse arc)
    {
        bool forward = (arc.StartPoint - arc.Center ^ arc.DirectionAt(0)) * up > 0;
        double a = Angle((forward ? arc.StartPoint : arc.EndPoint) - arc.Center);
        return (a, a + Abs(arc.SweepParameter));
    }

    private static Ellipse Arc(GeoPoint center, GeoVector a, GeoVector b,
        double r, double lo, double hi)
    {
        Ellipse arc = Ellipse.Construct();
        arc.SetArcPlaneCenterRadiusAngles(new Plane(center, a, b), center, r, lo, hi - lo);
        return arc;
    }

    /// <summary>
    /// Angle on the blend's cross-section circle for distance rho from the axis: 0 at the stem and
    /// π/2 at stemRadius + radius. With radius 4 and rho 2 beyond the stem, the cosine is 0.5,
    /// giving π/3.
    /// </summary>
    private double SectionAngle(double rho)
        => Acos(Math.Clamp(1 - (rho - stemRadius) / radius, -1, 1));
    /// <summary>
    /// Lifts a plane point onto the new surface. Outside the rail it stays on the plane. Inside, it
    /// rises to height rise - radius·sin(SectionAngle), which is rise at the stem and zero at the
    /// rail in both the tangent and the clamped case.
    /// </summary>
    private GeoPoint Top(GeoPoint p)
    {
        double rho = Rho(p);
        return rho >= railRadius || radius == 0
            ? Project(p)
            : Project(p) + (rise - radius * Sin(SectionAngle(rho))) * up;
    }

    /// <summary>
    /// Walks from the cylindrical neighbours of bands and plate, through straight seams, to every
    /// face of each axis-parallel drilling that reaches the old or new round. Walls with the same
    /// projected centre and radius are merged into one hole. Each wall keeps as its Section the
    /// circular edge lying below the shoulder plane.
    /// </summary>
    private void IdentifyHoles(IEnumerable<Face> neighbours)
    {
        Queue<Face> pending = new(neighbours.Where(f => f?.Surface is CylindricalSurface));
        HashSet<Face> seen = [];
        while (pending.Count != 0)
        {
            Face wall = pending.Dequeue();
            if (!seen.Add(wall)) continue;
            CylindricalSurface cyl = (CylindricalSurface)wall.Surface;
            if (!cyl.IsRealCylinder || Abs(up * cyl.Axis.Normalized) < 1 - 1.0e-9) continue;
            GeoPoint center = Project(cyl.Location);
            double axis = Rho(center);
            // Coaxial cylinders such as the stem or collar, and drillings lying wholly beyond the
            // round, are skipped.
            if (axis < Tol || axis - cyl.RadiusX >
                Max(railRadius, ((ToroidalSurface)bands.First().Surface).MajorRadius) + Tol) continue;
            GeoPoint midpoint = wall.Edges.First().Curve3D.PointAt(.5);
            // The wall normal must point toward the drilling axis, as a bore's does, and the bore
            // must fit strictly between stem and collar.
            Require(cyl.GetNormal(cyl.PositionOf(midpoint)) *
                (Project(midpoint) - center) < 0 &&
                axis - cyl.RadiusX > stemRadius + Tol &&
                axis + cyl.RadiusX < outerRadius - Tol,
                "Unsupported intersecting drilling");
            Edge section = wall.Edges.Single(e => e.Curve3D is Ellipse a && a.IsCircle &&
                (Project(a.Center) | center) < Tol && Abs(a.MajorRadius - cyl.RadiusX) < Tol &&
                Height(a.Center) < -1.0e-6);
            Require(wall.HoleCount == 0, "Perforated drilling wall");
            Hole hole = holes.FirstOrDefault(h => (h.Center | center) < Tol &&
                Abs(h.Radius - cyl.RadiusX) < Tol);
            if (hole is null)
            {
                hole = new Hole { Center = center, Radius = cyl.RadiusX };
                holes.Add(hole);
            }
            hole.Walls.Add((wall, section));
            foreach (Edge e in wall.Edges.Where(e => e.Curve3D is Line &&
                e.OtherFace(wall)?.Surface is CylindricalSurface))
                pending.Enqueue(e.OtherFace(wall));
        }
        // The sections of each hole must add up to one full turn.
        Require(holes.All(h => Abs(h.Walls.Sum(w => Abs(((Ellipse)w.Section.Curve3D).SweepParameter)) - Tau) < 1.0e-7),
            "Incomplete drilling");
    }

    /// <summary>
    /// Shifts the angle by whole turns to lie nearest the midpoint of the first two entries, which
    /// are the span's start and end. It is added only if strictly inside that span and not already
    /// present. For span [3.0, 4.0] and angle -2.8, the shift is one turn, giving about 3.483.
    /// </summary>
    private static void AddAngle(List<double> cuts, double angle)
    {
        double value = angle + Tau * Round(((cuts[0] + cuts[1]) / 2 - angle) / Tau);
        if (value > cuts[0] + 1.0e-10 && value < cuts[1] - 1.0e-10 &&
            cuts.All(q => Abs(q - value) > 1.0e-10)) cuts.Add(value);
    }

    /// <summary>
    /// Sorts the list in place when enumerated, then yields each pair of neighbouring values more
    /// than 1e-10 apart. Every AddAngle call on a list must therefore come before the list is
    /// enumerated.
    /// </summary>
    private static IEnumerable<(double Start, double End)> Intervals(List<double> cuts)
    {
        cuts.Sort();
        for (int i = 1; i < cuts.Count; ++i)
            if (cuts[i] - cuts[i - 1] > 1.0e-10) yield return (cuts[i - 1], cuts[i]);
    }

    /// <summary>
    /// Intersects the rail circle with a hole circle in the plane. Here s is the distance, along
    /// the line to the hole centre, from the axis to their common chord. With railRadius 13, hole
    /// centre at 12 and hole radius 2, s is 309/24 = 12.875 and the half chord is about 1.798. A
    /// tangent contact gives one point.
    /// </summary>
    private IEnumerable<GeoPoint> CrossRail(Hole h)
    {
        double rho = Rho(h.Center); var dir = (h.Center - baseCenter).Normalized;
        if (Abs(Abs(railRadius - rho) - h.Radius) < 1.0e-9) { yield return baseCenter + railRadius * dir; yield break; }
        double s = (railRadius * railRadius + rho * rho - h.Radius * h.Radius) / (2 * rho);
        if (Abs(s) > railRadius + 1.0e-10) yield break;
        GeoPoint p = baseCenter + s * dir;
        GeoVector perp = Sqrt(Max(0, (railRadius - s) * (railRadius + s))) * (up ^ dir);
        yield return p + perp; yield return p - perp;
    }

    /// <summary>
    /// Gives the distances along the ray from the axis at which the ray enters and leaves the hole
    /// circle. t is the hole centre's projection on the ray and n its sideways offset; crossings
    /// behind the axis are dropped.
    /// </summary>
    private IEnumerable<double> CrossMeridian(Hole h, GeoVector direction)
    {
        GeoVector v = h.Center - baseCenter;
        double t = v * direction, n = v * (up ^ direction);
        if (Abs(n) > h.Radius) yield break;
        double gap = Sqrt(Max(0, h.Radius * h.Radius - n * n));
        if (t - gap > 0) yield return t - gap;
        if (t + gap > 0) yield return t + gap;
    }

    private bool InsideHole(GeoPoint p) => holes.Any(h => (Project(p) | h.Center) < h.Radius - 1.0e-9);

    /// <summary>
    /// Bounds each drilling wall by four parts: its original lower section, two vertical seams up
    /// to Top, and a top curve split at the rail and at sector meridians. Pieces whose middle lies
    /// outside the rail become flat arcs shared with the shoulder region. The other pieces follow
    /// the blend as splines with a torus parameter curve and join the bounds of the one sector
    /// containing them.
    /// </summary>
    private void BuildHole(Hole hole)
    {
        foreach ((Face wall, Edge rim) in hole.Walls)
        {
            Ellipse section = (Ellipse)rim.Curve3D;
            List<BoundedElbowFootFillet.Boundary> regionBoundaries = [BoundedElbowFootFillet.Boundary.Original(rim)];
            walls.Add(wall, regionBoundaries);
            foreach (GeoPoint p in new[] { section.StartPoint, section.EndPoint })
                regionBoundaries.Add(new(Line.TwoPoints(p, Top(p)), 12));
            (double low, double high) = ArcSpan(section);
            List<double> cuts = [low, high];
            foreach (GeoPoint c in CrossRail(hole)) AddAngle(cuts, Angle(c - hole.Center));
            foreach (Sector sector in sectors)
                foreach (double rho in CrossMeridian(hole, Radial(sector.Start)))
                    if (rho < railRadius + Tol)
                        AddAngle(cuts, Angle(baseCenter + rho * Radial(sector.Start) - hole.Center));
            foreach ((double lo, double hi) in Intervals(cuts))
            {
                GeoPoint wallPoint(double s) => hole.Center + hole.Radius * Radial(lo + s * (hi - lo));
                GeoPoint top(double s) => Top(wallPoint(s));
                GeoPoint mid = wallPoint(.5);
                if (Rho(mid) >= railRadius || radius == 0)
                {
                    BoundedElbowFootFillet.Boundary shoulderEdge = new(
                        Arc(hole.Center, x, y, hole.Radius, lo, hi), 12);
                    regionBoundaries.Add(shoulderEdge); shoulder.Add(shoulderEdge);
                }
                else
                {
                    Sector sector = sectors.Single(o => o.Contains(Angle(mid - baseCenter)));
                    // u is the angle unwrapped into the sector's range, and v is π plus the
                    // section angle, the same convention BuildSector uses.
                    GeoPoint2D torusUV(double s) => new(
                        sector.Unwrap(Angle(wallPoint(s) - baseCenter)),
                        PI + SectionAngle(Rho(wallPoint(s))));
                    // The sample count grows by 24 per radian, with a floor of 12; a quarter turn
                    // gives ceil(37.7) = 38.
                    int n = Max(12, (int)Ceiling((hi - lo) * 24));
                    BoundedElbowFootFillet.Boundary rounded = new(BoundedElbowFootFillet.Spline(top, n), n)
                    { blend = blend, blendPC = BoundedElbowFootFillet.PCurve(torusUV, n) };
                    regionBoundaries.Add(rounded); sector.Bounds.Add(rounded);
                }
            }
        }
    }

    /// <summary>
    /// Cuts the stem wall at height rise. Edges away from the old rail must stay above rise,
    /// checked at 33 points, and are kept. Each edge touching the rail must be an axial seam with
    /// exactly one end on it, and is shortened to start at rise. The rail edges are dropped;
    /// BuildSector adds the new root arcs to this list.
    /// </summary>
    private void BuildStem(Face stem, HashSet<Edge> rim)
    {
        List<BoundedElbowFootFillet.Boundary> list = [];
        walls.Add(stem, list);
        HashSet<Vertex> vertices = [.. rim.SelectMany(e => new[] { e.Vertex1, e.Vertex2 })];
        foreach (Edge e in stem.Edges.Where(e => !rim.Contains(e)))
        {
            bool first = vertices.Contains(e.Vertex1), second = vertices.Contains(e.Vertex2);
            if (!first && !second)
            {
                Require(Enumerable.Range(0, 33).All(i => Height(e.Curve3D.PointAt(i / 32.0)) > rise + Tol),
                    "Round reaches another stem feature");
                list.Add(BoundedElbowFootFillet.Boundary.Original(e));
                continue;
            }
            Require(first != second && e.Curve3D is Line &&
                Abs(e.Curve3D.DirectionAt(.5).Normalized * up) > 1 - 1.0e-9,
                "Obstructed stem seam");
            GeoPoint bottom = (first ? e.Vertex1 : e.Vertex2).Position;
            GeoPoint top = (first ? e.Vertex2 : e.Vertex1).Position;
            Require(Height(top) > rise + Tol, "Round exceeds stem length");
            list.Add(new(Line.TwoPoints(Project(bottom) + rise * up, top), 12));
        }
    }

    /// <summary>
    /// Builds one blend piece. Its boundary is made of the root arc on the stem at height rise (v =
    /// π) and the rail arcs, split at drillings and collar edge ends. It also includes the meridian
    /// arcs at both sector ends, split where drillings cross them, and the hole top curves
    /// BuildHole added. Pieces whose midpoint lies over a drilling are left out.
    /// </summary>
    private void BuildSector(Sector sector)
    {
        Ellipse edge = Arc(baseCenter + rise * up, x, y, stemRadius, sector.Start, sector.End);
        BoundedElbowFootFillet.Boundary root = new(edge, 12);
        walls[roots[sector.Face].OtherFace(sector.Face)].Add(root);
        // With no radius the root arc lies on the plane and becomes a shoulder boundary instead.
        if (radius == 0) { shoulder.Add(root); return; }
        root.blend = blend;
        root.blendPC = new Line2D(new(sector.Start, Tau / 2), new(sector.End, Tau / 2));
        sector.Bounds.Add(root);
        List<double> cuts = [sector.Start, sector.End];
        foreach (Hole h in holes)
            foreach (GeoPoint p in CrossRail(h)) AddAngle(cuts, Angle(p - baseCenter));
        // When the rail lies on the collar, its arcs are split at the collar edge starts so they
        // meet those edges end to end.
        if (Abs(railRadius - outerRadius) < Tol)
            foreach (Edge e in collarRim) AddAngle(cuts, Angle(e.Curve3D.StartPoint - baseCenter));
        foreach ((double begin, double end) in Intervals(cuts))
        {
            if (InsideHole(baseCenter + railRadius * Radial((begin + end) / 2))) continue;
            double v = Tau / 2 + SectionAngle(railRadius);
            BoundedElbowFootFillet.Boundary inner = new(Arc(
                baseCenter, x, y, railRadius, begin, end), 12)
            { blend = blend, blendPC = new Line2D(new(begin, v), new(end, v)) };
            sector.Bounds.Add(inner);
            // When the rail reaches the collar, no shoulder region remains, so the rail arcs bound
            // only the blend.
            if (railRadius < outerRadius - Tol) shoulder.Add(inner);
        }
        foreach (double boundaryAngle in new[] { sector.Start, sector.End })
        {
            GeoVector meridian = Radial(boundaryAngle);
            List<double> radii = [stemRadius, railRadius];
            foreach (Hole h in holes)
                foreach (double rho in CrossMeridian(h, meridian))
                    if (rho > stemRadius + Tol && rho < railRadius - Tol &&
                        radii.All(q => Abs(rho - q) > Tol)) radii.Add(rho);
            foreach ((double begin, double end) in Intervals(radii))
            {
                if (InsideHole(baseCenter + .5 * (begin + end) * meridian)) continue;
                double v1 = Tau / 2 + SectionAngle(begin), v2 = Tau / 2 + SectionAngle(end);
                // The arc is centred on the tube centre in the plane of this meridian and up.
                // Angle π is the stem end, and π + SectionAngle(rho) lands at distance rho from
                // the axis at the height Top gives.
                Ellipse arc = Arc(baseCenter + rise * up + (stemRadius + radius) * meridian,
                    meridian, up, radius, v1, v2);
                sector.Bounds.Add(new BoundedElbowFootFillet.Boundary(arc, 12)
                { blend = blend, blendPC = new Line2D(new(boundaryAngle, v1), new(boundaryAngle, v2)) });
            }
        }
        Face region = BoundedElbowFootFillet.SingleRegion(blend, sector.Face, sector.Bounds);
        region.ReverseOrientation();
        built.Add(region);
    }

    private Shell Build()
    {
        foreach (Hole hole in holes) BuildHole(hole);
        foreach (IGrouping<Face, KeyValuePair<Face, Edge>> group in roots.GroupBy(p => p.Value.OtherFace(p.Key)))
            BuildStem(group.Key, [.. group.Select(p => p.Value)]);
        foreach (Sector sector in sectors) BuildSector(sector);
        // A flat shoulder region is made only when the rail stops short of the collar. It keeps
        // the plate's own edges, except those bordering bands or trimmed drilling walls, whose new
        // arcs are already listed. Without a plate, the collar circles are copied and a plane
        // through baseCenter is used.
        if (railRadius < outerRadius - Tol)
        {
            if (plate is not null)
                shoulder.AddRange(plate.Edges.Where(e => !bands.Contains(e.OtherFace(plate)) &&
                    !walls.ContainsKey(e.OtherFace(plate))).Select(e => BoundedElbowFootFillet.Boundary.Original(e)));
            else shoulder.AddRange(collarRim.Select(e => new BoundedElbowFootFillet.Boundary(e.Curve3D.Clone(), 12)));
            built.Add(BoundedElbowFootFillet.SingleRegion(plate?.Surface ??
                new PlaneSurface(baseCenter, x, y), plate ?? bands.First(), shoulder));
        }
        // Every other face is copied, or rebuilt from its new boundaries if it is in walls.
        foreach (Face face in source.Faces.Where(f => !bands.Contains(f) && !ReferenceEquals(f, plate)))
            built.Add(walls.TryGetValue(face, out List<BoundedElbowFootFillet.Boundary> b)
                ? BoundedElbowFootFillet.SingleRegion(face.Surface, face, b) : (Face)face.Clone());
        // Sewing must leave no open edges except at poles, and the shell must pass strict
        // validation, or the edit fails.
        Shell result = Shell.SewFacesTopology([.. built], Tol);
        Require(result is not null && result.OpenEdgesExceptPoles.Length == 0, "Open annular shoulder");
        Require(BRepDiagnostics.ValidateShellStrict(result, Tol, out string report), report);
        result.CopyAttributes(source);
        return result;
    }

    /// <summary>
    /// An angular range of one band face, with Start below End. Bounds collects every boundary of
    /// the blend piece built for it.
    /// </summary>
    private sealed class Sector
    {
        internal Face Face;
        internal double Start, End;
        internal double Unwrap(double a) => a + Tau * Round(((Start + End) / 2 - a) / Tau);
        internal bool Contains(double a)
        { a = Unwrap(a); return a >= Start - 1.0e-10 && a <= End + 1.0e-10; }
        internal readonly List<BoundedElbowFootFillet.Boundary> Bounds = [];
    }
    /// <summary>
    /// A drilling as a circle in the shoulder plane, with each wall face and its lower section
    /// edge.
    /// </summary>
    private sealed class Hole
    {
        internal GeoPoint Center;
        internal double Radius;
        internal readonly List<(Face Wall, Edge Section)> Walls = [];
    }
}
