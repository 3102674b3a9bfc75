/*
 * Recognises four blend faces that join a thinner cylinder to a thicker one whose axes cross at
 * right angles, and rebuilds them at a new radius as exact rolling-ball strips. Identify turns one
 * candidate face into a Sector with an orthonormal frame at the axis crossing. Contour grows that
 * into the family sharing the same frame, radius and cylinder sizes, and TryEdit requires exactly
 * four members before constructing the editor. Build runs BuildSector on each sector, which
 * records trimmed or extended seams in the shared removed, extended and added collections. Every
 * touched neighbour face is then rebuilt from its kept edges plus the new curves, and all faces
 * are sewn into one shell that must have no open edges.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin;

/// <summary>
/// A contour of four perpendicular quarter-tanks on real side branches of one cylindrical run.  The smoothing material
/// is the source cylinder and the adjoining branch cylinders translated along generators; every tangent circle between
/// them is an exact conic set on a cutting plane through both axes and on the corresponding branch cylinder.
/// </summary>
internal sealed class CylinderBranchFillet
{
    /// <summary>
    /// One blend face with its run face (main) and branch face (stem), the edges it shares with
    /// them, the sampled blend radius, the axis crossing point, and A and B taken from the run and
    /// branch radii. The frame has z along the branch axis, y along the run axis and x as their
    /// cross product, all flipped toward the face.
    /// </summary>
    private sealed class Sector
    {
        internal Face face, main, stem; internal Edge stemRail, mainRail;
        internal double radius; internal GeoPoint origin; internal GeoVector z, y, x; internal double A, B;
    }
    /// <summary>
    /// Meridian parameters t in [0, 1] are scaled by Quarter, so a sector spans a quarter turn
    /// about the branch axis.
    /// </summary>
    private const double Tol = 1e-6, Quarter = Math.PI / 2;
    private readonly Shell source;
    /// <summary>
    /// Always the four contour members; their faces form bands and are left out of the rebuilt
    /// shell.
    /// </summary>
    private readonly List<Sector> sectors;
    private readonly HashSet<Face> bands;
    private readonly double radius;

    /// <summary>
    /// Every failed precondition becomes an exception, which TryEdit catches.
    /// </summary>
    private static void Check(bool ok, string reason) { if (!ok) throw new InvalidOperationException(reason); }

    /// <summary>
    /// Returns the radius r of a ball whose centre is p moved r along the normal of `from` at p and
    /// lies at distance to.RadiusX + r from the axis of `to`. Expanding |d + r·n⊥|² = (R + r)²
    /// gives cosine²·r² + b·r − c = 0.
    /// </summary>
    private static double OffsetRadius(GeoPoint p, CylindricalSurface from, CylindricalSurface to)
    {
        GeoVector a = to.Axis.Normalized, n = from.GetNormal(from.PositionOf(p)).Normalized, d = p - to.Location;
        d -= d * a * a;
        double b = 2 * (to.RadiusX - d * n), c = d * d - to.RadiusX * to.RadiusX, cosine = n * a;
        // The positive root is written as 2c/(b + √…) instead of dividing by cosine², so it stays
        // finite when the normal is perpendicular to the axis; with cosine 0 it reduces to c/b.
        return 2 * c / (b + Math.Sqrt(b * b + 4 * cosine * cosine * c));
    }

    private static Sector Identify(Face face)
    {
        // Only these three surface kinds can be blend faces.
        if (face?.Surface is not (RollingBallFilletSurface or CoonsBoundarySurface or NurbsSurface)) return null;
        var rails = face.OutlineEdges.Where(e => e.OtherFace(face)?.Surface is CylindricalSurface c && c.IsRealCylinder).ToArray();
        // Every ordered pair of rails is tried, and the first pair that passes all tests wins.
        foreach (var stemRail in rails) foreach (var mainRail in rails)
        {
            var stem = stemRail.OtherFace(face); var main = mainRail.OtherFace(face);
            if (stem.Surface is not CylindricalSurface b || main.Surface is not CylindricalSurface a) continue;
            GeoVector axis = a.Axis.Normalized, bAxis = b.Axis.Normalized;
            // The branch must be strictly thinner, and the axes perpendicular to within a dot
            // product of 1e-8.
            if (b.RadiusX >= a.RadiusX || Math.Abs(axis * bAxis) > 1e-8) continue;
            // Foot of the branch location on the run axis; the next test requires it to lie on the
            // branch axis as well, so the two axes actually intersect.
            GeoPoint origin = a.Location + (b.Location - a.Location) * axis * axis;
            if ((origin - b.Location ^ bAxis).Length > Tol) continue;
            GeoPoint probe = stemRail.Curve3D.PointAt(.5);
            double r = OffsetRadius(probe, b, a);
            if (!double.IsFinite(r) || r < Tol) continue;
            // Relative tolerance with a floor: r = 10 gives 2e-4, and any r below 2.5 uses 5e-5.
            double error = Math.Max(5e-5, r * 2e-5);
            // Both rails, measured from the opposite cylinder at four stations, must give the same
            // radius, so only constant-radius blends qualify.
            bool circular = new[] { .05, .34, .67, .95 }.All(t => Math.Abs(OffsetRadius(stemRail.Curve3D.PointAt(t), b, a) - r) < error
                && Math.Abs(OffsetRadius(mainRail.Curve3D.PointAt(t), a, b) - r) < error);
            if (!circular) continue;
            if ((probe - origin) * bAxis < 0) bAxis = -bAxis;  // the stem outlet points away from the run,
            if ((probe - origin) * axis < 0) axis = -axis;
            // After the flips the probe has non-negative coordinates on x, y and z, so each sector
            // lies in the positive octant of its own frame.
            GeoVector x = axis ^ bAxis;
            if ((probe - origin) * x < 0) x = -x;
            return new Sector { face = face, main = main, stem = stem, mainRail = mainRail, stemRail = stemRail, origin = origin,
                A = a.RadiusX, B = b.RadiusX, radius = r, z = bAxis, y = axis, x = x };
        }
        return null;
    }

    /// <summary>
    /// Any exception except out-of-memory and cancellation simply means the face is not a
    /// recognised blend.
    /// </summary>
    internal static bool TryRadius(Face face, out double radius)
    {
        radius = 0;
        try
        {
            Sector sector = Identify(face);
            if (sector == null) return false;
            radius = sector.radius;
            return true;
        }
        catch (Exception e) when (e is not OutOfMemoryException and not OperationCanceledException) { return false; }
    }

    /// <summary>The maximal same-radius family across an internal weld; external side U patches intentionally do not link.</summary>
    private static List<Sector> Contour(Sector seed)
    {
        // Breadth-first walk over neighbours. Only accepted sectors are expanded, while seen also
        // holds rejected faces so that each face is identified at most once.
        var sectors = new List<Sector> { seed };
        var seen = new HashSet<Face> { seed.face };
        for (int i = 0; i < sectors.Count; i++)
            foreach (var neighbour in sectors[i].face.OutlineEdges.Select(e => e.OtherFace(sectors[i].face)))
            {
                if (neighbour == null || !seen.Add(neighbour)) continue;
                Sector s = Identify(neighbour);
                // Members need the same axis crossing, a radius within 1e-4, the same A and B, and
                // the same branch direction, which keeps the family on one branch outlet.
                if (s != null && (s.origin | seed.origin) < Tol && Math.Abs(s.radius - seed.radius) < 1e-4
                    && Math.Abs(s.A - seed.A) < Tol && Math.Abs(s.B - seed.B) < Tol && s.z * seed.z > .9999999)
                    sectors.Add(s);
            }
        return sectors;
    }

    internal static bool TryConnected(Face face, out HashSet<Face> group)
    {
        group = null;
        if (!TryRadius(face, out _)) return false;
        // The group always contains the seed face itself.
        group = Contour(Identify(face)).Select(s => s.face).ToHashSet();
        return true;
    }

    internal static bool TryEdit(Shell source, IEnumerable<Face> selected, double radius, out Shell result)
    {
        result = null;
        // The seed is the first selected face that is recognised; unrecognised selections before
        // it are skipped.
        Face seed = selected.FirstOrDefault(f => TryRadius(f, out _));
        if (seed == null) return false;
        try
        {
            List<Sector> sectors = Contour(Identify(seed));
            // The contour must have exactly four sectors, and every selected face must belong to
            // it.
            Check(sectors.Count == 4 && selected.All(f => sectors.Any(s => s.face == f)), "Incomplete or mixed branch contour");
            result = new CylinderBranchFillet(source, sectors, radius).Build();
        }
        catch (Exception e) when (e is not OutOfMemoryException and not OperationCanceledException)
        { if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1") Console.Error.WriteLine("[Cylinder branch] " + e); }
        // Once a seed exists the method returns true. If construction throws, result stays null,
        // and the exception is printed to standard error only when the environment variable equals
        // "1".
        return true;
    }

    /// <summary>
    /// Source edges that are not copied into rebuilt faces.
    /// </summary>
    private readonly HashSet<Edge> removed = new();
    /// <summary>
    /// Edges already trimmed or extended; each edge is replaced at most once across all sectors.
    /// </summary>
    private readonly HashSet<Edge> extended = new();
    /// <summary>
    /// New boundary pieces per source face, merged into that face's outline in Build.
    /// </summary>
    private readonly Dictionary<Face, List<BoundedElbowFootFillet.Boundary>> added = new();
    private readonly List<Face> skin = new();
    /// <summary>
    /// Every edge of a band face starts out removed, because the bands are replaced by new strips.
    /// </summary>
    private CylinderBranchFillet(Shell source, List<Sector> sectors, double radius)
    {
        this.source = source; this.sectors = sectors; this.radius = radius;
        bands = sectors.Select(s => s.face).ToHashSet();
        foreach (Face band in bands) foreach (Edge edge in band.Edges) removed.Add(edge);
    }

    private void Add(Face face, BoundedElbowFootFillet.Boundary curve)
    { if (!added.TryGetValue(face, out List<BoundedElbowFootFillet.Boundary> list)) added[face] = list = new(); list.Add(curve); }
    /// <summary>
    /// Registering the same curve on both faces gives the sewing step two coincident edges to join.
    /// </summary>
    private void Share(Face a, Face b, BoundedElbowFootFillet.Boundary curve) { Add(a, curve); Add(b, curve); }

    /// <summary>
    /// Cross-section of the rolling ball at t. The centre lies at distance B + r from the branch
    /// axis and A + r from the run axis. Example: A = 10, B = 4, r = 1, t = 1 gives u = 0, v = 5, w
    /// = 11, normal z, outward y, c = 0 and weight √0.5. At t = 0, u = 5 and w = √96 ≈ 9.80.
    /// </summary>
    private static BoundedElbowFootFillet.Section Meridian(Sector s, double t, double r)
    {
        double angle = t * Quarter, cos = Math.Cos(angle), sin = Math.Sin(angle),
            u = (s.B + r) * cos, v = (s.B + r) * sin,
            w = Math.Sqrt((s.A + r) * (s.A + r) - u * u);
        GeoPoint p = s.origin + u * s.x + v * s.y + w * s.z;
        // outward is the radial direction from the branch axis, and normal is the radial direction
        // from the run axis at the centre.
        GeoVector outward = cos * s.x + sin * s.y; GeoVector normal = (u * s.x + w * s.z) / (s.A + r);
        double c = outward * normal;
        // p touches the branch and q touches the run. m is where the arc tangents meet, at
        // distance r/cos(half angle) along the bisector, and weight is cos(half angle), so p, m, q
        // form an exact rational quadratic arc.
        return new() { center = p, p = p - r * outward, q = p - r * normal, m = p - r / (1 + c) * (outward + normal), weight = Math.Sqrt((1 + c) / 2) };
    }

    /// <summary>
    /// Signed distance that is positive outside a cylinder or torus tube and negative inside it;
    /// any other surface throws.
    /// </summary>
    private static double Signed(ISurface surface, GeoPoint pt)
    {
        if (surface is CylindricalSurface c) return ((pt - c.Location) ^ c.Axis.Normalized).Length - c.RadiusX;
        if (surface is ToroidalSurface t) { GeoVector d = pt - t.Location, major = d - (d * t.Axis.Normalized) * t.Axis.Normalized;
            double y = d * t.Axis.Normalized, q = major.Length - t.MajorRadius; return Math.Sqrt(q * q + y * y) - t.MinorRadius; }
        throw new InvalidOperationException("Unexpected adjoining pipe");
    }
    /// <summary>
    /// Bisection that needs a sign change unless an end value is already within 1e-10 of zero.
    /// Fifty halvings shrink the bracket by about 8.9e-16 of its width.
    /// </summary>
    private static double Root(Func<double, double> f, double a, double b)
    {
        double fa = f(a), fb = f(b);
        if (Math.Abs(fa) < 1e-10) return a; if (Math.Abs(fb) < 1e-10) return b; Check(fa * fb < 0, "Unbracketed support intersection");
        for (int i = 0; i < 50; i++) { double m = (a + b) / 2; if ((f(m) < 0) == (fa < 0)) a = m; else b = m; }
        return (a + b) / 2;
    }
    /// <summary>
    /// Walks around the run at height y along s.y, from angle 0 on z toward x at a quarter turn,
    /// and returns the point where it meets the port surface.
    /// </summary>
    private static GeoPoint MainOnPort(Sector s, Face port, double y)
    {
        GeoPoint Pt(double a) => s.origin + s.A * (Math.Sin(a) * s.x + Math.Cos(a) * s.z) + y * s.y;
        return Pt(Root(a => Signed(port.Surface, Pt(a)), 0, Quarter));
    }
    private static BoundedElbowFootFillet.Boundary Curve(Func<double, GeoPoint> f, int n = 64)
        => new(BoundedElbowFootFillet.Spline(f, n), n);

    private Face FindPort(Sector s)
    {
        // A port is a torus whose axis is parallel to the run axis, or a cylinder whose axis is
        // parallel to x.
        Face[] neighbours = s.face.Edges.Select(e => e.OtherFace(s.face))
            .Where(f => f?.Surface is ToroidalSurface { Axis: var pa } pt && Math.Abs(pa.Normalized * s.y) > .99999999
                || f?.Surface is CylindricalSurface { Axis: var ca } && Math.Abs(ca.Normalized * s.x) > .99999999).Distinct().ToArray();
        // If the blend touches ports directly there must be exactly one, or Single throws.
        if (neighbours.Length > 0) return neighbours.Single();
        foreach (Face f in s.main.Edges.Select(e => e.OtherFace(s.main))
            .Where(f => f?.Surface is ToroidalSurface { Axis: var pa } pt && Math.Abs(pa.Normalized * s.y) > .99999999
                || f?.Surface is CylindricalSurface { Axis: var ca } && Math.Abs(ca.Normalized * s.x) > .99999999).Distinct())
        {
            GeoPoint front = Meridian(s, 0, radius).q;
            // Ports that do not contain the new run contact at t = 0 are skipped.
            if (Signed(f.Surface, front) >= -1e-6) continue;
            // The anchor station lies at 0.65 of the smaller of the branch and port radii, so it
            // stays on the run-port seam and away from the blend.
            double y = Math.Min(s.B, PortRadius(f)) * .65;
            var anchor = MainOnPort(s, f, y);
            if (s.main.Edges.Any(e => e.OtherFace(s.main) == f && e.Curve3D.DistanceTo(anchor) < Tol)) return f;
        }
        return null;
    }

    private static double PortRadius(Face port) => port.Surface is ToroidalSurface t ? t.MinorRadius : ((CylindricalSurface)port.Surface).RadiusX;

    /// <summary>
    /// Moves the oldTip end of a straight or circular seam to newTip, keeping the other end.
    /// </summary>
    private void ReplaceEnd(Edge edge, GeoPoint oldTip, GeoPoint newTip)
    {
        if (!extended.Add(edge)) return;
        removed.Add(edge);
        ICurve c = edge.Curve3D;
        bool startIsTip = (c.StartPoint | oldTip) < (c.EndPoint | oldTip);
        Check((oldTip | (startIsTip ? c.StartPoint : c.EndPoint)) < 2e-5, "Missing seam endpoint");
        GeoPoint opposite = startIsTip ? c.EndPoint : c.StartPoint;
        // When the new tip reaches the kept end, the edge disappears entirely, because it is
        // already marked removed.
        if ((opposite | newTip) < Tol) return;
        ICurve tangent;
        if (c is Line) tangent = Line.TwoPoints(opposite, newTip);
        else if (c is Ellipse { IsCircle: true } arc)
        {
            // The arc is reversed when needed so that the kept end is its start and its sweep runs
            // toward the tip.
            var edited = (Ellipse)arc.Clone(); if (startIsTip) ((ICurve)edited).Reverse();
            double t = edited.PositionOf(newTip), angle = edited.SweepParameter * t;
            // Picks the angle + k·2π nearest the old sweep. For example, with a sweep of π/2 and a
            // raw angle of 2π + 1.7, round(−1.02) = −1 gives 1.7.
            angle += 2 * Math.PI * Math.Round((edited.SweepParameter - angle) / (2 * Math.PI)); edited.SweepParameter = angle;
            tangent = edited;
        }
        else throw new InvalidOperationException("Unsupported longitudinal seam");
        Check(Math.Min(tangent.StartPoint | newTip, tangent.EndPoint | newTip) < Tol, "Invalid extended seam");
        Share(edge.PrimaryFace, edge.SecondaryFace, new(tangent, 12));
    }

    /// <summary>
    /// Reshapes the run-port seam near one sector. The run keeps its authored seam above the
    /// station v, a new sampled intersection curve runs from the new contact height up to v, and
    /// the port seams meeting the old tip are moved to endTip.
    /// </summary>
    private void PortRegion(Sector s, Face port, double stop, GeoPoint endTip)
    {
        Edge[] shared = s.face.Edges.Where(e => e.OtherFace(s.face) == port).ToArray();
        // oldY is the highest point, along the run axis, of the old blend-port contact, or 0 when
        // there is none.
        double oldY = shared.SelectMany(e => new[] { e.Curve3D.StartPoint, e.Curve3D.EndPoint }).Select(p => (p - s.origin) * s.y).DefaultIfEmpty(0).Max();
        double newY = (Meridian(s, stop, radius).q - s.origin) * s.y, v = Math.Min(s.B, PortRadius(port)) * .65;
        Check(Math.Max(oldY, newY) < v - Tol, "Side port runs past the trimming station");
        // The probe midway between oldY and v selects which run-port edge to split, and that edge
        // must not have been edited by another sector.
        GeoPoint middle = MainOnPort(s, port, (oldY + v) / 2);
        Edge boundary = s.main.Edges.Where(e => e.OtherFace(s.main) == port).OrderBy(e => e.Curve3D.DistanceTo(middle)).First();
        Check(boundary.Curve3D.DistanceTo(middle) < 2e-5 && extended.Add(boundary), "Ambiguous side port boundary");
        removed.Add(boundary);
        ICurve c = boundary.Curve3D; GeoPoint newP = MainOnPort(s, port, v); double t = c.PositionOf(newP);
        bool oldStart = (c.StartPoint | MainOnPort(s, port, oldY)) < (c.EndPoint | MainOnPort(s, port, oldY));
        Check(t >= -1e-7 && t <= 1.0000001, "Cannot locate side port station");
        // Only the part of the old seam beyond v is kept, and only when it has non-zero length.
        if ((newP | (oldStart ? c.EndPoint : c.StartPoint)) > Tol)
            Share(s.main, port, BoundedElbowFootFillet.Boundary.Original(boundary, oldStart ? t : 0, oldStart ? 1 : t));
        Share(s.main, port, Curve(u => MainOnPort(s, port, newY + (v - newY) * u), 64));
        // The old tip is the blend-port endpoint nearest the y = 0 plane, or the run-port meeting
        // point at y = 0 when the blend never touched the port.
        GeoPoint oldTip = shared.SelectMany(e => new[] { e.Curve3D.StartPoint, e.Curve3D.EndPoint }).OrderBy(p => Math.Abs((p - s.origin) * s.y)).FirstOrDefault();
        if (shared.Length == 0) oldTip = MainOnPort(s, port, 0);
        // Moves only the port seams that lie in the y = 0 plane and do not border the run face or
        // a band.
        foreach (Edge e in port.Edges.Where(e => e.OtherFace(port) != s.main && !bands.Contains(e.OtherFace(port))
            && Math.Min(e.Curve3D.StartPoint | oldTip, e.Curve3D.EndPoint | oldTip) < 2e-5
            && Math.Abs((e.Curve3D.PointAt(.5) - s.origin) * s.y) < Tol))
            ReplaceEnd(e, oldTip, endTip);
    }

    private Face Cap(Sector s, out double height)
    {
        // Candidate caps are planes perpendicular to the run axis at or above height B. They are
        // sorted by how close their edges pass to the run point at that height on z.
        var cap = s.main.Edges.Select(e => e.OtherFace(s.main)).Distinct()
            .Where(f => f?.Surface is PlaneSurface p && Math.Abs(p.Normal.Normalized * s.y) > .99999999)
            .Select(f => (f, height: (((PlaneSurface)f.Surface).Plane.Location - s.origin) * s.y))
            .Where(v => v.height > s.B - Tol)
            .OrderBy(v => v.f.Edges.Min(e => e.Curve3D.DistanceTo(s.origin + v.height * s.y + s.A * s.z))).ToArray();
        Check(cap.Length != 0, "Missing end flange");
        height = cap[0].height;
        return cap[0].f;
    }

    private void BuildSector(Sector s)
    {
        // Enlarging the radius is allowed only if 63 interior stem contacts stay inside the branch
        // face.
        if (radius > s.radius + Tol)
            for (int i = 1; i < 64; i++)  // the newly enlarged contact strip must not overrun the real wall
            {
                GeoPoint wallPoint = Meridian(s, i / 64.0, radius).p;
                GeoPoint2D p = s.stem.Surface.PositionOf(wallPoint);
                Check(s.stem.Contains(ref p, true), "The new contact runs past the branch wall");
            }
        ICurve stemCurve = s.stemRail.Curve3D;
        // The end of the stem rail nearest the y = 0 plane is the t = 0 end; exactly one straight
        // branch seam must meet it.
        GeoPoint oldP = new[] { stemCurve.StartPoint, stemCurve.EndPoint }.OrderBy(p => Math.Abs((p - s.origin) * s.y)).First();
        Edge[] stemEdges = s.stem.Edges.Where(e => e.Curve3D is Line && Math.Min(e.Curve3D.StartPoint | oldP, e.Curve3D.EndPoint | oldP) < Tol).ToArray();
        Edge stemEdge = stemEdges.Single();
        ReplaceEnd(stemEdge, oldP, Meridian(s, 0, radius).p);  // replace the whole authored opening meridian
        Face port = FindPort(s);
        double portStop = 0;
        // When the new run contact at t = 0 lies inside the port, portStop is where the contacts
        // leave it.
        if (port != null && Signed(port.Surface, Meridian(s, 0, radius).q) < -1e-6)
            portStop = Root(t => Signed(port.Surface, Meridian(s, t, radius).q), 0, 1);
        Face cap = Cap(s, out double height);
        // Returns the parameter along the cross-section, from 0 at the branch to 1 at the run,
        // where the arc meets the wall. It returns 1 when there is no wall or when the run contact
        // already lies on it.
        double SurfacePoint(double t, Face wall)
        {
            var section = Meridian(s, t, radius);
            if (wall == null) return 1;
            double Distance(double v) => wall != cap ? Signed(wall.Surface, section.At(v)) : height - (section.At(v) - s.origin) * s.y;
            return Math.Abs(Distance(1)) < 1e-9 ? 1 : Root(Distance, 0, 1);
        }
        // capStop is where the ball centre height (B + r)·sin(angle) reaches the cap. For example,
        // B = 4, r = 2 and height 5 give asin(5/6) ≈ 0.985 rad, so t ≈ 0.627.
        double capStop = s.B + radius > height + Tol ? Math.Asin(height / (s.B + radius)) / Quarter : 1;
        Check(portStop < capStop, "Flange and port trims overlap");
        if (port != null)
        {
            var endTip = portStop == 0 ? MainOnPort(s, port, 0) : Meridian(s, 0, radius).At(SurfacePoint(0, port));
            PortRegion(s, port, portStop, endTip);
        }

        GeoPoint bodyCorner = s.origin + height * s.y + s.A * s.z;
        // The mirror sector shares the run direction and has the opposite x.
        Sector opposite = sectors.Single(o => o.y * s.y > .99 && o.x * s.x < -.99);
        Edge capStem = s.main.Edges.FirstOrDefault(e => e.OtherFace(s.main) == opposite.main && e.Curve3D is Line && Math.Min(e.Curve3D.StartPoint | bodyCorner, e.Curve3D.EndPoint | bodyCorner) < Tol);
        if (capStem != null) removed.Add(capStem);
        if (radius + s.B < height - Tol)  // the ruling that becomes part of the outer concave trace
            Add(s.main, new(Line.TwoPoints(Meridian(s, 1, radius).q, bodyCorner), 12));
        Edge band = s.face.Edges.FirstOrDefault(e => e.OtherFace(s.face) == cap);
        if (band != null || capStop < 1)  // the authored end cap must end where the sign-convention trim says
        {
            // Without a cap contact, the old end is taken to be the body corner; otherwise it is
            // the cap-contact endpoint lying nearest the run surface.
            var oldEnd = band == null ? bodyCorner : new[] { band.Curve3D.StartPoint, band.Curve3D.EndPoint }.OrderBy(p => Math.Abs(Signed(s.main.Surface, p))).First();
            Edge bandRail = s.main.Edges.Single(e => e.OtherFace(s.main) == cap && e.Curve3D is Ellipse && Math.Min(e.Curve3D.StartPoint | oldEnd, e.Curve3D.EndPoint | oldEnd) < Tol);
            ReplaceEnd(bandRail, oldEnd, capStop < 1 ? Meridian(s, capStop, radius).q : bodyCorner);
        }
        // At radius zero there is no strip, and the branch and run simply meet along the exact
        // intersection curve.
        if (radius == 0) { Share(s.main, s.stem, Curve(t => Meridian(s, t, 0).p, 64)); return; }
        // Along the blend surface, u follows the meridian t, and v runs across the section from
        // branch to run.
        var stemSurface = BoundedElbowFootFillet.MakeSurface(t => Meridian(s, t, radius), 72);
        var stemRing = Curve(t => Meridian(s, t, radius).p, 72);
        stemRing.blend = stemSurface; stemRing.blendPC = new RalveLin.Curve2D.Line2D(new(0, 0), new(1, 0)); Add(s.stem, stemRing);
        var cylinder = new List<BoundedElbowFootFillet.Boundary> { stemRing };
        (double lo, double hi, Face f)[] spans = { (0, portStop, port), (portStop, capStop, null), (capStop, 1, cap) };
        // Maps a span-local v to (t, trim parameter), so the curve ends where the ball meets the
        // port or cap, or on the run itself when the span has no wall.
        GeoPoint2D Sp((double lo, double hi, Face f) span, double v) { double t = span.lo + (span.hi - span.lo) * v; return new(t, SurfacePoint(t, span.f)); }
        // The three spans are port-trimmed, free and cap-trimmed; zero-width spans are skipped, so
        // sharing a stop does not produce a degenerate curve.
        foreach (var span in spans) if (span.hi - span.lo >= 1e-10)
        {
            var curve = Curve(v => { var p = Sp(span, v); return Meridian(s, p.x, radius).At(p.y); }, 72);
            curve.blend = stemSurface; curve.blendPC = span.f != null ? BoundedElbowFootFillet.PCurve(v => Sp(span, v), 72) : new RalveLin.Curve2D.Line2D(Sp(span, 0), Sp(span, 1));
            cylinder.Add(curve); Add(span.f ?? s.main, curve);
        }
        // Straight u-lines at t = 0 and t = 1 close the strip from the branch contact to the trim
        // parameter at that end.
        foreach (int end in new[] { 0, 1 })
        {
            double v = SurfacePoint(end, end == 0 && portStop > 0 ? port : end == 1 && capStop < 1 ? cap : null);
            cylinder.Add(new(stemSurface.FixedU(end, 0, v), 12) { blend = stemSurface, blendPC = new RalveLin.Curve2D.Line2D(new(end, 0), new(end, v)) });
        }
        Face strip = BoundedElbowFootFillet.SingleRegion(stemSurface, s.face, cylinder);
        GeoPoint2D mid = new(.5, .5);
        // The strip is flipped when needed so that its normal points toward the ball centres.
        if (stemSurface.GetNormal(mid) * (Meridian(s, .5, radius).center - stemSurface.PointAt(mid)) < 0) strip.ReverseOrientation();
        skin.Add(strip);
    }

    private RalveLin.GeoObject.Shell Build()
    {
        foreach (var s in sectors) BuildSector(s);
        // Untouched faces are cloned, while faces with new curves are rebuilt from their kept
        // edges plus the added pieces.
        foreach (Face f in source.Faces) if (!bands.Contains(f))
        {
            if (!added.TryGetValue(f, out List<BoundedElbowFootFillet.Boundary> local)) { skin.Add((Face)f.Clone()); continue; }
            var outline = f.Edges.Where(e => !removed.Contains(e)).Select(e => BoundedElbowFootFillet.Boundary.Original(e, 0, 1)).ToList();
            outline.AddRange(local); skin.Add(BoundedElbowFootFillet.SingleRegion(f.Surface, f, outline));
        }
        var result = Shell.SewFacesTopology(skin.ToArray(), Tol);
        // The sewn result must be closed apart from poles and pass strict validation, or the whole
        // edit fails.
        Check(result != null && result.OpenEdgesExceptPoles.Length == 0, "Branch repair leaves open edges");
        Check(BRepDiagnostics.ValidateShellStrict(result, Tol, out string reason), reason);
        result.CopyAttributes(source);
        return result;
    }
}
