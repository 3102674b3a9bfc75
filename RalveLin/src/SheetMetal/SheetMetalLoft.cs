/*
 * Builds sheet-metal transition lofts as a strip of triangles, unfolds the strip into the plane
 * and turns either form into a thick solid. Kind 1 joins two circles, kind 3 two rectangles, and
 * other kinds a rectangular bottom to a circular top; rounded-corner rectangles go to
 * SheetMetalRoundedLoft. Layout validates the data, samples both outlines at matching stations and
 * joins them into alternating triangles. Develop lays those triangles flat one at a time, each
 * from an edge already placed. Build offsets the mesh into inner and outer skins, closes the
 * boundary with walls and sews one solid.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.SheetMetal;

/// <summary>Transition lofts between rectangular and circular sections, built from triangular facets
/// and developed flat.</summary>
public static class SheetMetalLoft
{
    /// <summary>
    /// Creates the shared geometry error without throwing it, so callers write throw Invalid().
    /// </summary>
    internal static Exception Invalid() => SheetMetalOperations.Error("LoftGeometry");

    /// <summary>
    /// Requires kind 0 to 3 and a segment count that is a multiple of 8 from 8 to 128, so stations
    /// i/n land exactly on the rectangle corners at u = .125, .375, .625 and .875. All four
    /// rectangle sizes and the seam gap must be finite and positive, even for circular outlines.
    /// </summary>
    internal static void Validate(SheetMetalRollData d)
    {
        // Rounded lofts get the extra checks first, and the plain checks below still run.
        if (d.LoftKind >= 2 && (d.CornerRadius > 0 || d.TopCornerRadius > 0))
            SheetMetalRoundedLoft.Validate(d);
        if (d.LoftKind is < 0 or > 3 || d.Segments < 8 || d.Segments > 128 || d.Segments % 8 != 0
            || new[] { d.BottomWidth, d.BottomDepth, d.TopWidth, d.TopDepth, d.SeamGap }
                   .Any(x => !double.IsFinite(x) || x <= 0) || !double.IsFinite(d.OffsetX) || !double.IsFinite(d.OffsetY))
            throw Invalid();
        // The seam gap must stay under half the across-size of each outline: a diameter for a
        // circle, the depth for a rectangle.
        double bottom = d.LoftKind == 1 ? 2 * d.BottomRadius : d.BottomDepth;
        double top = d.LoftKind == 3 ? d.TopDepth : 2 * d.TopRadius;
        if (d.SeamGap >= Math.Min(bottom, top) / 2) throw Invalid();
        // The gap must also be shorter, by 1e-6, than this per-segment measure on each outline.
        double bottomChord = d.LoftKind == 1 ? 2 * d.BottomRadius * Math.Sin(2 * Math.PI / d.Segments)
            : 8 * d.BottomDepth / d.Segments;
        double topChord = d.LoftKind == 3 ? 8 * d.TopDepth / d.Segments : 2 * d.TopRadius * Math.Sin(2 * Math.PI / d.Segments);
        if (d.SeamGap >= Math.Min(bottomChord, topChord) - 1e-6) throw Invalid();
    }

    internal static Mesh Layout(SheetMetalRollData d)
    {
        // Validate runs in both branches before any mesh is built.
        if (d.LoftKind >= 2 && (d.CornerRadius > 0 || d.TopCornerRadius > 0))
        {
            Validate(d);
            return SheetMetalRoundedLoft.FacetedLayout(d);
        }

        Validate(d);
        int n = d.Segments;
        double[]? stations = null;
        // Seam mode 1 moves the seam from u = 0 to a chosen angle. The regular stations are
        // rotated to start there, and the seam becomes both the first and the last station.
        if (d.SeamMode == 1)
        {
            double seam = d.SeamRadians / (2 * Math.PI);
            if (d.LoftKind != 1)
            {
                // For a rectangle, the ray at the seam angle is scaled to the nearer side so that
                // (c0, s0) lies on the outline. The edge it hits then inverts the bottom
                // function's mapping. Example: width 4, depth 2 and angle π/2 give the point (0,
                // 1) and seam = .125 + 2/16 = .25.
                double c0 = Math.Cos(d.SeamRadians), s0 = Math.Sin(d.SeamRadians);
                double scale = Math.Min(d.BottomWidth / (2 * Math.Max(Math.Abs(c0), 1e-15)),
                    d.BottomDepth / (2 * Math.Max(Math.Abs(s0), 1e-15)));
                c0 *= scale;
                s0 *= scale;
                // The +x edge straddles u = 0: points above the centre map into [0, .125) and
                // points below into (.875, 1].
                if (Math.Abs(c0 - d.BottomWidth / 2) < 1e-8) seam = s0 >= 0 ? s0 / (4 * d.BottomDepth) : 1 + s0 / (4 * d.BottomDepth);
                else if (Math.Abs(s0 - d.BottomDepth / 2) < 1e-8) seam = .125 + (d.BottomWidth / 2 - c0) / (4 * d.BottomWidth);
                else if (Math.Abs(c0 + d.BottomWidth / 2) < 1e-8) seam = .375 + (d.BottomDepth / 2 - s0) / (4 * d.BottomDepth);
                else seam = .625 + (c0 + d.BottomWidth / 2) / (4 * d.BottomWidth);
            }

            // A station at or before the seam moves up by one, and a station within 1e-10 of the
            // seam is dropped. Example: n = 8 and seam = .3 keep all eight stations, giving ten
            // values and nine segments.
            var values = new List<double> { seam, seam + 1 };
            for (int i = 0; i < n; i++)
            {
                double u = (double)i / n;
                if (u <= seam + 1e-10) u += 1;
                if (u < seam + 1 - 1e-10) values.Add(u);
            }

            stations = values.OrderBy(u => u).ToArray();
            // n is one more than Segments unless the seam falls on a regular station.
            n = stations.Length - 1;
        }

        // Walks the rectangle counter-clockwise from the middle of its +x side, with each side
        // taking a quarter of u whatever its length.
        Func<int, GeoPoint> bottom = i =>
        {
            bool circular = d.LoftKind == 1;
            double radius = circular ? d.BottomRadius : 0, width = circular ? 0 : d.BottomWidth, depth = circular ? 0 : d.BottomDepth;
            double u = stations == null ? (double)i / n : stations[i] % 1;
            // Without a chosen seam, the end stations are pulled in so the two seam edges sit
            // gap/2 from the x axis. For a rectangle this is y = 4·depth·gap/(8·depth); for a
            // circle the arcsine gives r·sin θ = gap/2.
            double product = circular ? Math.Asin(d.SeamGap / (2 * radius)) / (2 * Math.PI) : d.SeamGap / (8 * depth);
            if (stations == null && i == 0) u = product;
            if (stations == null && i == n) u = 1 - product;
            return circular ? new GeoPoint(radius * Math.Cos(2 * Math.PI * u), radius * Math.Sin(2 * Math.PI * u), 0)
                : u < .125 ? new GeoPoint(width / 2, 4 * depth * u, 0)
                : u < .375 ? new GeoPoint(width / 2 - 4 * width * (u - .125), depth / 2, 0)
                : u < .625 ? new GeoPoint(-width / 2, depth / 2 - 4 * depth * (u - .375), 0)
                : u < .875 ? new GeoPoint(-width / 2 + 4 * width * (u - .625), -depth / 2, 0)
                : new GeoPoint(width / 2, -depth / 2 + 4 * depth * (u - .875), 0);
        };
        // Uses the same outline mapping, circular unless kind is 3, then applies OffsetX, OffsetY
        // and Height.
        Func<int, GeoPoint> top = i =>
        {
            bool circular = d.LoftKind != 3;
            double radius = circular ? d.TopRadius : 0, width = circular ? 0 : d.TopWidth, depth = circular ? 0 : d.TopDepth;
            double u = stations == null ? (double)i / n : stations[i] % 1;
            double product = circular ? Math.Asin(d.SeamGap / (2 * radius)) / (2 * Math.PI) : d.SeamGap / (8 * depth);
            if (stations == null && i == 0) u = product;
            if (stations == null && i == n) u = 1 - product;
            var p = circular ? new GeoPoint(radius * Math.Cos(2 * Math.PI * u), radius * Math.Sin(2 * Math.PI * u), 0)
                : u < .125 ? new GeoPoint(width / 2, 4 * depth * u, 0)
                : u < .375 ? new GeoPoint(width / 2 - 4 * width * (u - .125), depth / 2, 0)
                : u < .625 ? new GeoPoint(-width / 2, depth / 2 - 4 * depth * (u - .375), 0)
                : u < .875 ? new GeoPoint(-width / 2 + 4 * width * (u - .625), -depth / 2, 0)
                : new GeoPoint(width / 2, -depth / 2 + 4 * depth * (u - .875), 0);
            return p + new GeoVector(d.OffsetX, d.OffsetY, d.Height);
        };

        // Bottom points take indices 0..n and top points n+1..2n+1, as the faces below assume.
        GeoPoint[] points = Enumerable.Range(0, n + 1).Select(bottom).Concat(Enumerable.Range(0, n + 1).Select(top)).ToArray();
        var faces = new List<int[]>();
        // Each quad is split along bottom i to top i+1. After the first triangle, each one shares
        // an edge with the one before and adds one new vertex, which is the order Develop needs.
        for (int i = 0; i < n; i++)
        {
            faces.Add(new[] { i, n + 2 + i, n + 1 + i });
            faces.Add(new[] { i, i + 1, n + 2 + i });
        }

        return Develop(points, faces);
    }

    /// <summary>
    /// Keeps every 3D edge length. Each face after the first must have exactly two placed vertices,
    /// both also in the previous face; otherwise Invalid or Single throws.
    /// </summary>
    internal static Mesh Develop(GeoPoint[] points, List<int[]> faces)
    {
        var flat = new GeoPoint[points.Length];
        var known = new bool[points.Length];
        var first = faces[0];
        // Projecting the first triangle onto its own plane keeps its shape and fixes where the
        // pattern sits.
        var plane = new Plane(points[first[0]], points[first[1]], points[first[2]]);
        foreach (int p in first)
        {
            var q = plane.Project(points[p]);
            flat[p] = new GeoPoint(q.x, q.y, 0);
            known[p] = true;
        }

        for (int fi = 1; fi < faces.Count; fi++)
        {
            int[] f = faces[fi];
            var common = f.Where(v => known[v]).ToArray();
            var fresh = f.Where(v => !known[v]).ToArray();
            if (common.Length != 2 || fresh.Length != 1) throw Invalid();
            int a = common[0], b = common[1], p = fresh[0];
            double axis = flat[a].Distance(flat[b]);
            double a3 = points[p].Distance(points[a]), b3 = points[p].Distance(points[b]);
            // t is the foot of the new vertex along ab and h its height above ab. Example: |ab| =
            // 5, |pa| = 3 and |pb| = 4 give t = 1.8 and h = 2.4.
            double t = (a3 * a3 - b3 * b3 + axis * axis) / (2 * axis);
            double h2 = a3 * a3 - t * t;
            if (axis < 1e-7 || h2 <= 1e-12) throw Invalid();
            var u = (flat[b] - flat[a]).Normalized;
            // n is the in-plane normal of ab, found by crossing the z axis with u.
            var n = GeoVector.ZAxis ^ u;
            int previous = faces[fi - 1].Single(i => i != a && i != b);
            // The new vertex goes on the far side of ab from the previous face, so facets unfold
            // side by side instead of folding back.
            double side = (flat[previous] - flat[a]) * n > 0 ? -1 : 1;
            flat[p] = flat[a] + t * u + side * Math.Sqrt(h2) * n;
            known[p] = true;
        }

        // Faces a and a+1 share an edge and are skipped. An extent test gates the area test, and
        // any flat overlap above 1e-7 raises FlangeConflict.
        var polygons = faces.Select(f => new SimpleShape(Border.MakePolygon(f.Select(i => new GeoPoint2D(flat[i].x, flat[i].y)).ToArray()))).ToArray();
        for (int a = 0; a < polygons.Length; a++)
            for (int b = a + 2; b < polygons.Length; b++)
            {
                var ea = polygons[a].GetExtent();
                var eb = polygons[b].GetExtent();
                bool boxes = !(ea.Right <= eb.Left + 1e-7 || eb.Right <= ea.Left + 1e-7
                    || ea.Top <= eb.Bottom + 1e-7 || eb.Top <= ea.Bottom + 1e-7);
                if (boxes && CompoundShape.Intersection(new CompoundShape(polygons[a]), new CompoundShape(polygons[b]), 1e-7).Area > 1e-7)
                    throw SheetMetalOperations.Error("FlangeConflict");
            }

        return new Mesh { Points = points, Faces = faces.ToArray(), Flat = flat };
    }

    /// <summary>
    /// The normal is left unnormalised, and its direction follows the winding of f.
    /// </summary>
    private static GeoVector Normal(GeoPoint[] points, int[] f) => (points[f[1]] - points[f[0]]) ^ (points[f[2]] - points[f[0]]);

    /// <summary>
    /// Shifts each vertex so that every plane of its faces moves by distance along its unit normal.
    /// Throws if the planes cannot all be met or a face flips.
    /// </summary>
    internal static GeoPoint[] Offset(Mesh mesh, GeoPoint[] points, double distance)
    {
        var normals = mesh.Faces.Select(f => Normal(points, f).Normalized).ToArray();
        var shifted = new GeoPoint[points.Length];
        for (int i = 0; i < points.Length; i++)
        {
            // Near-equal normals count once, so a vertex on a flat pattern gets a plain shift.
            var owners = mesh.Faces.Select((f, index) => (f, index)).Where(x => x.f.Contains(i)).Select(x => normals[x.index]).ToList();
            var planes = new List<GeoVector>();
            foreach (var normal in owners)
                if (!planes.Any(n => (n - normal).Length < 1e-8)) planes.Add(normal);
            GeoVector shift;
            if (planes.Count == 1) shift = distance * planes[0];
            else
            {
                // Solves n·x = distance for three normals by Cramer's rule, choosing b and third
                // to keep the system well conditioned.
                var a = planes[0];
                var b = planes.OrderByDescending(n => (a ^ n).Length).First();
                var third = planes.OrderByDescending(n => Math.Abs(a * (b ^ n))).First();
                double third0 = distance;
                // If all the normals lie in one plane, z = 0 becomes the third equation.
                if (Math.Abs(a * (b ^ third)) < 1e-8) { third = GeoVector.ZAxis; third0 = 0; }
                double denominator = a * (b ^ third);
                if (Math.Abs(denominator) < 1e-10) throw Invalid();
                shift = (distance * (b ^ third) + distance * (third ^ a) + third0 * (a ^ b)) / denominator;
                // The shift must satisfy every owning face within 1e-7, not only the three used to
                // solve it.
                if (owners.Any(n => Math.Abs(n * shift - distance) > 1e-7)) throw Invalid();
            }

            shifted[i] = points[i] + shift;
        }

        // An offset face whose normal no longer points the original way is rejected.
        for (int i = 0; i < mesh.Faces.Length; i++)
            if (Normal(shifted, mesh.Faces[i]) * normals[i] < 1e-8) throw Invalid();
        return shifted;
    }

    private static Face Triangle(GeoPoint a, GeoPoint b, GeoPoint c)
    {
        var plane = new Plane(a, b, c);
        return Face.MakeFace(new PlaneSurface(plane), new SimpleShape(Border.MakePolygon(plane.Project(a), plane.Project(b), plane.Project(c))));
    }

    internal static Solid Build(SheetMetalPart part, bool flat)
    {
        var d = part.Roll;
        Mesh mesh = Layout(d);
        GeoPoint[] points = flat ? mesh.Flat : mesh.Points;
        double thickness = part.Rules.Thickness, k = part.Rules.KFactor;
        // The mesh is the neutral surface. Example: thickness 2 and k 0.4 give offsets of −0.8 and
        // 1.2.
        GeoPoint[] inside = Offset(mesh, points, -k * thickness), outside = Offset(mesh, points, (1 - k) * thickness);
        var faces = new List<Face>();
        // Counts the faces on each unordered edge. An edge used only once lies on the boundary and
        // needs a wall.
        var edges = new Dictionary<(int, int), (int start, int end, int count)>();
        foreach (var f in mesh.Faces)
        {
            Face a = Triangle(inside[f[0]], inside[f[1]], inside[f[2]]), b = Triangle(outside[f[0]], outside[f[1]], outside[f[2]]);
            a.UserData["CyneVia.SheetMetal.DevelopedRegion"] = true;
            b.UserData["CyneVia.SheetMetal.DevelopedRegion"] = true;
            faces.Add(a);
            faces.Add(b);
            for (int i = 0; i < 3; i++)
            {
                int startIndex = f[i], endIndex = f[(i + 1) % 3];
                var key = (Math.Min(startIndex, endIndex), Math.Max(startIndex, endIndex));
                edges[key] = edges.TryGetValue(key, out var old) ? (startIndex, endIndex, old.count + 1) : (startIndex, endIndex, 1);
            }
        }

        foreach (var e in edges.Values.Where(e => e.count == 1))
        {
            var line = Line.TwoPoints(inside[e.start], inside[e.end]);
            var reverse = Line.TwoPoints(outside[e.start], outside[e.end]);
            // The wall loop runs inner start to end, then outer end to start. b is built before
            // reverse is flipped, so it still uses the outer start.
            if (Curves.GetCommonPlane(line, reverse, out var plane))
            {
                var a = Line.TwoPoints(line.EndPoint, reverse.EndPoint);
                var b = Line.TwoPoints(reverse.StartPoint, line.StartPoint);
                ((ICurve)reverse).Reverse();
                faces.Add(Face.MakeFace(new PlaneSurface(plane), new ICurve[] { line, a, reverse, b }));
            }
            else faces.Add(Face.MakeFace(new RuledSurface(line, reverse), new BoundingRect(0, 0, 1, 1)));
        }

        // Sewing must give exactly one closed shell. Placement is applied only after the solid has
        // been checked.
        Shell[] sewn = Make3D.SewFaces(faces.ToArray(), 1e-7, true);
        if (sewn == null || sewn.Length != 1 || sewn[0].OpenEdges.Length != 0) throw Invalid();
        sewn[0].AssertOutwardOrientation();
        var result = Solid.Construct();
        result.SetShell(sewn[0]);
        SheetMetalOperations.ValidateSolid(result);
        result.Modify(d.Placement);
        return result;
    }

    internal static IEnumerable<Line> FlatGuides(SheetMetalRollData d)
    {
        Mesh mesh = Layout(d);
        var seen = new HashSet<(int, int)>();
        foreach (var f in mesh.Faces)
            for (int i = 0; i < 3; i++)
            {
                int a = f[i], b = f[(i + 1) % 3];
                // HashSet.Add fails on the second visit, so only shared edges, the fold lines, are
                // returned.
                if (!seen.Add((Math.Min(a, b), Math.Max(a, b)))) yield return Line.TwoPoints(d.Placement * mesh.Flat[a], d.Placement * mesh.Flat[b]);
            }
    }

    /// <summary>Maximum radial deviation between a circular bend cylinder and its faceted polyhedron.</summary>
    public static double ChordError(SheetMetalRollData d)
    {
        Validate(d);
        double radius = d.LoftKind == 1 ? Math.Max(d.BottomRadius, d.TopRadius)
            : d.LoftKind == 2 ? Math.Max(d.CornerRadius, d.TopRadius) : Math.Max(d.CornerRadius, d.TopCornerRadius);
        // Gives the sagitta of a chord spanning 2π/n. Example: radius 100 and 32 segments give
        // about 0.48.
        return radius * (1 - Math.Cos(Math.PI / d.Segments));
    }

    /// <summary>
    /// Faces index both Points and Flat, so these two arrays keep the same length and order.
    /// </summary>
    internal sealed class Mesh
    {
        internal GeoPoint[] Points = Array.Empty<GeoPoint>();
        internal int[][] Faces = Array.Empty<int[]>();
        internal GeoPoint[] Flat = Array.Empty<GeoPoint>();
    }
}
