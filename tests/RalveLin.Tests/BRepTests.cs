/*
 * Exercises the boundary-representation modelling with xUnit facts. Solids are built through
 * Make3D (box, cylinder, cone, sphere, torus, prism, revolution, pipe, loft) and checked three
 * ways: for closedness through shared, oppositely oriented edges; for volume through Volume; and
 * for area by summing the triangles of each face's triangulation, each against a closed formula
 * within a relative tolerance. The remaining facts cover topology edits (edge split and
 * recombination, sewing loose faces, closing open edges, surface simplification), subtraction and
 * interference, ray and box picking, sheet offsetting, and trimming a planar face by another face.
 * The static helpers at the top are pure. Each fact builds its own geometry, so the facts share no
 * state.
 */
using System.Collections.Generic;
using RalveLin;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin.Tests;

public class BRepTests
{
    /// <summary>
    /// Sums half the length of ^ over the two edge vectors of each index triple, with ^ taken as
    /// the cross product. For (0,0,0), (1,0,0), (0,1,0) the cross product is (0,0,1), length 1,
    /// giving area 0.5. The uv points and the extent are discarded.
    /// </summary>
    private static double TriangulatedArea(Face face, double precision)
    {
        face.GetTriangulation(precision, out GeoPoint[] p, out GeoPoint2D[] _, out int[] ind, out BoundingCube _);
        double area = 0.0;
        for (int i = 0; i < ind.Length; i += 3) area += ((p[ind[i + 1]] - p[ind[i]]) ^ (p[ind[i + 2]] - p[ind[i]])).Length / 2.0;
        return area;
    }

    /// <summary>
    /// Planar faces such as a box's give the exact area at any precision; curved faces only
    /// approach the formula, which is why those tests use looser tolerances.
    /// </summary>
    private static double TriangulatedArea(Solid solid, double precision) => solid.Faces.Sum(f => TriangulatedArea(f, precision));

    /// <summary>
    /// Builds a band proportional to the expected value, e.g. expected 100 with relative 1e-3
    /// accepts 99.9 to 100.1. An expected value of 0 collapses the band to exact equality.
    /// </summary>
    private static void AssertNear(double expected, double actual, double relative) => Assert.InRange(actual, expected - Math.Abs(expected) * relative, expected + Math.Abs(expected) * relative);

    /// <summary>
    /// Treats a solid as closed when no edge is open except at poles, such as a sphere's or a cone
    /// apex's, and when every non-singular edge joins its two faces with consistent orientation.
    /// Singular edges are skipped because they are degenerate.
    /// </summary>
    private static void AssertClosed(Solid solid)
    {
        Assert.NotNull(solid);
        Assert.Empty(solid.OpenEdgesExceptPoles);
        Assert.All(solid.Edges.Where(e => !e.IsSingular()), e => Assert.True(e.IsOrientedConnection));
    }

    /// <summary>
    /// A 4 x 4 square in the plane y = 0 (x from 2 to 6, z from 0 to 4) with a centred circular
    /// hole of radius 1. Its area is 16 - π and its centroid lies at x = 4, which the revolution
    /// test relies on.
    /// </summary>
    private static Face RectangleWithHole()
    {
        Path outer = Path.FromSegments(new ICurve[] { Line.MakeLine(new GeoPoint(2, 0, 0), new GeoPoint(6, 0, 0)), Line.MakeLine(new GeoPoint(6, 0, 0), new GeoPoint(6, 0, 4)), Line.MakeLine(new GeoPoint(6, 0, 4), new GeoPoint(2, 0, 4)), Line.MakeLine(new GeoPoint(2, 0, 4), new GeoPoint(2, 0, 0)) }, false);
        Ellipse hole = Ellipse.Construct();
        // The plane is spanned by the X and Z axes so the hole lies in the rectangle's plane,
        // centred at (4, 0, 2).
        hole.SetCirclePlaneCenterRadius(new Plane(new GeoPoint(4, 0, 2), GeoVector.XAxis, GeoVector.ZAxis), new GeoPoint(4, 0, 2), 1);
        // The surface is taken from a face made on the outer path alone; FromEdges then trims it
        // with two loops, the outer boundary and the hole.
        return Face.FromEdges(Make3D.MakeFace(outer, null).Surface, new ICurve[][] { outer.Curves, new ICurve[] { hole } });
    }

    [Fact]
    public void A_box_is_closed_with_shared_edges_and_vertices_and_has_its_volume_and_area()
    {
        // A 10 x 20 x 30 box: volume 6000, area 2 · (200 + 300 + 600) = 2200.
        Solid box = Make3D.MakeBox(new GeoPoint(1, 2, 3), 10 * GeoVector.XAxis, 20 * GeoVector.YAxis, 30 * GeoVector.ZAxis);

        AssertClosed(box);
        Assert.Equal(6, box.Faces.Length);
        Assert.Equal(12, box.Edges.Length);
        Assert.Equal(8, box.Shells[0].Vertices.Length);
        // Three edges per vertex shows that adjacent faces share edges and vertices instead of
        // holding copies.
        Assert.All(box.Shells[0].Vertices, v => Assert.Equal(3, v.AllEdges.Length));
        Assert.Equal(6000, box.Volume(1e-6), 6);
        Assert.Equal(2 * (200 + 300 + 600), TriangulatedArea(box, 0.01), 6);
    }

    [Fact]
    public void A_left_handed_box_is_turned_outward()
    {
        // Y, X, Z is a left-handed triple; a positive volume of 1 shows the faces were still
        // turned outward.
        Solid box = Make3D.MakeBox(GeoPoint.Origin, GeoVector.YAxis, GeoVector.XAxis, GeoVector.ZAxis);

        AssertClosed(box);
        Assert.Equal(1, box.Volume(1e-6), 9);
    }

    [Fact]
    public void Cylinder_volume_and_area_follow_the_formulas()
    {
        double r = 3, h = 5;
        // The radius is given by the length of the first vector and the height by the second:
        // volume 45π ≈ 141.37, area 48π ≈ 150.80.
        Solid s = Make3D.MakeCylinder(new GeoPoint(1, 1, 1), r * GeoVector.XAxis, h * GeoVector.ZAxis);

        AssertClosed(s);
        Assert.Equal(4, s.Faces.Length);
        AssertNear(Math.PI * r * r * h, s.Volume(1e-6), 1e-9);
        AssertNear(2 * Math.PI * r * (r + h), TriangulatedArea(s, 1e-3), 1e-3);
    }

    [Fact]
    public void Cone_and_frustum_volume_and_area_follow_the_formulas()
    {
        double r1 = 3, r2 = 1, h = 4;
        // The frustum's volume is π · 4/3 · (9 + 3 + 1) = 52π/3 ≈ 54.45. Passing 0 as the top
        // radius gives a cone of 12π with three faces.
        Solid frustum = Make3D.MakeCone(GeoPoint.Origin, GeoVector.XAxis, h * GeoVector.ZAxis, r1, r2);
        Solid cone = Make3D.MakeCone(GeoPoint.Origin, GeoVector.XAxis, h * GeoVector.ZAxis, r1, 0);

        AssertClosed(frustum);
        AssertClosed(cone);
        Assert.Equal(3, cone.Faces.Length);
        AssertNear(Math.PI * h / 3 * (r1 * r1 + r1 * r2 + r2 * r2), frustum.Volume(1e-6), 1e-6);
        AssertNear(Math.PI * h / 3 * r1 * r1, cone.Volume(1e-6), 1e-6);
        // The slant is √(16 + 4) ≈ 4.472, so the lateral area is π · 4 · 4.472 and the two caps
        // add π · (9 + 1).
        double slant = Math.Sqrt(h * h + (r1 - r2) * (r1 - r2));
        AssertNear(Math.PI * (r1 + r2) * slant + Math.PI * (r1 * r1 + r2 * r2), TriangulatedArea(frustum, 1e-3), 1e-3);
    }

    [Fact]
    public void Sphere_volume_and_area_follow_the_formulas()
    {
        double r = 2;
        // Radius 2: volume 32π/3 ≈ 33.51, area 16π ≈ 50.27. The coarser triangulation precision of
        // 1e-2 is matched by a looser tolerance of 5e-3.
        Solid s = Make3D.MakeSphere(new GeoPoint(1, 2, 3), r);

        AssertClosed(s);
        AssertNear(4.0 / 3.0 * Math.PI * r * r * r, s.Volume(1e-6), 1e-6);
        AssertNear(4 * Math.PI * r * r, TriangulatedArea(s, 1e-2), 5e-3);
    }

    [Fact]
    public void Torus_volume_and_area_follow_the_formulas()
    {
        double R = 5, r = 1;
        // R = 5, r = 1: volume 2π² · 5 ≈ 98.70, area 4π² · 5 ≈ 197.39.
        Solid s = Make3D.MakeTorus(GeoPoint.Origin, GeoVector.ZAxis, R, r);

        AssertClosed(s);
        AssertNear(2 * Math.PI * Math.PI * R * r * r, s.Volume(1e-6), 1e-6);
        AssertNear(4 * Math.PI * Math.PI * R * r, TriangulatedArea(s, 1e-2), 5e-3);
    }

    [Fact]
    public void Extruding_a_profile_with_a_hole_gives_a_through_hole()
    {
        // Extrusion along Y runs perpendicular to the profile's plane y = 0, so the volume is the
        // profile area times 3, about 38.58. A single shell shows the hole goes right through
        // instead of leaving an inner void.
        Solid s = Make3D.MakePrism(RectangleWithHole(), 3 * GeoVector.YAxis);

        AssertClosed(s);
        Assert.Single(s.Shells);
        // Four sides, two caps, and the hole's wall counted as two faces.
        Assert.Equal(4 + 2 + 2, s.Faces.Length);
        AssertNear((16 - Math.PI) * 3, s.Volume(1e-6), 1e-9);
    }

    [Fact]
    public void Revolving_a_profile_with_a_hole_gives_a_void_and_a_partial_revolution_gets_caps()
    {
        // The profile spans x from 2 to 6 and never reaches the Z axis. A full turn sweeps the
        // hole into an enclosed ring-shaped cavity, which appears as a second shell.
        Solid full = Make3D.MakeRevolution(RectangleWithHole(), GeoPoint.Origin, GeoVector.ZAxis, 2 * Math.PI);
        Solid half = Make3D.MakeRevolution(RectangleWithHole(), GeoPoint.Origin, GeoVector.ZAxis, Math.PI);

        AssertClosed(full);
        Assert.Equal(2, full.Shells.Length);
        // Pappus: the profile area times the path of its centroid (at radius 4)
        AssertNear((16 - Math.PI) * 2 * Math.PI * 4, full.Volume(1e-6), 1e-6);
        AssertClosed(half);
        // After half a turn the swept hole opens onto both cap faces, so the cavity joins the
        // outside and one shell remains.
        Assert.Single(half.Shells);
        AssertNear((16 - Math.PI) * Math.PI * 4, half.Volume(1e-6), 1e-6);
    }

    [Fact]
    public void Revolving_straight_lines_gives_plane_cylinder_and_cone_faces_that_a_box_can_be_cut_by()
    {
        // A profile in the plane y = 20 that starts on the axis at z = 25. It runs out to radius
        // 2, down to z = -4, chamfers in to radius 1 at z = -5, and returns along the axis, which
        // the wrap-around segment closes.
        GeoPoint[] p = { new GeoPoint(20, 20, 25), new GeoPoint(22, 20, 25), new GeoPoint(22, 20, -4), new GeoPoint(21, 20, -5), new GeoPoint(20, 20, -5) };
        Path profile = Path.FromSegments(Enumerable.Range(0, p.Length).Select(i => (ICurve)Line.MakeLine(p[i], p[(i + 1) % p.Length])).ToArray(), false);

        // The axis points along -Z through p[0]. A sweep of 360 degrees with start 0 is expected
        // to yield a Solid.
        Solid tool = Assert.IsType<Solid>(Make3D.Rotate(profile, new Axis(p[0], -GeoVector.ZAxis), SweepAngle.Deg(360), SweepAngle.Deg(0), null));
        // the plain bore (no chamfer): the two half cylinders share one frame, so the box is cut by it
        GeoPoint[] q = { p[0], p[1], new GeoPoint(22, 20, -5), new GeoPoint(20, 20, -5) };
        Path bore = Path.FromSegments(Enumerable.Range(0, q.Length).Select(i => (ICurve)Line.MakeLine(q[i], q[(i + 1) % q.Length])).ToArray(), false);
        Solid[] cut = Solid.Subtract(Make3D.MakeBox(GeoPoint.Origin, 40 * GeoVector.XAxis, 40 * GeoVector.YAxis, 20 * GeoVector.ZAxis), (Solid)Make3D.Rotate(bore, new Axis(p[0], -GeoVector.ZAxis), SweepAngle.Deg(360), SweepAngle.Deg(0), null));

        // The reason string serves as the assertion message when validation fails.
        Assert.True(BRepDiagnostics.ValidateSolidStrict(tool, 1e-6, out string reason), reason);
        // Sorting the distinct type names makes the comparison independent of face order.
        Assert.Equal(new[] { "ConicalSurface", "CylindricalSurface", "PlaneSurface" }, tool.Faces.Select(f => f.Surface.GetType().Name).Distinct().OrderBy(n => n));
        // a cylinder of radius 2 and height 29 on a frustum from radius 2 to 1 of height 1 (below the box)
        AssertNear(Math.PI * (4 * 29 + 7.0 / 3), tool.Volume(1e-6), 1e-9);
        // The bore removes π · 2² · 20 from the 40 · 40 · 20 box. Exactly one resulting solid is
        // expected.
        AssertNear(40 * 40 * 20 - Math.PI * 4 * 20, Assert.Single(cut).Volume(1e-6), 1e-9);
    }

    [Fact]
    public void A_closed_polyline_is_extruded_to_a_valid_prism_with_one_side_per_segment()
    {
        Polyline outline = Polyline.Construct();
        // The true flag closes the 4 x 2 rectangle, giving four sides and two caps and a volume of
        // 4 · 2 · 1 = 8.
        outline.SetPoints(new[] { GeoPoint.Origin, new GeoPoint(4, 0, 0), new GeoPoint(4, 2, 0), new GeoPoint(0, 2, 0) }, true);

        // The cast to IGeoObject selects the MakePrism overload that takes a general object.
        Solid prism = Assert.IsType<Solid>(Make3D.MakePrism((IGeoObject)outline, GeoVector.ZAxis));

        Assert.True(BRepDiagnostics.ValidateSolidStrict(prism, 1e-6, out string reason), reason);
        Assert.Equal(6, prism.Faces.Length);
        Assert.All(prism.Faces, f => Assert.IsType<PlaneSurface>(f.Surface));
        AssertNear(8, prism.Volume(1e-6), 1e-9);
    }

    [Fact]
    public void Six_separate_faces_of_a_cube_are_sewn_to_one_closed_outward_shell()
    {
        Solid source = Make3D.MakeBox(GeoPoint.Origin, 2 * GeoVector.XAxis, 2 * GeoVector.YAxis, 2 * GeoVector.ZAxis);
        // Cloned faces are independent of the source box. Inverting one face forces the sewing to
        // reconcile orientation, and the following check confirms that no edge starts with a
        // second face.
        Face[] loose = source.Faces.Select(f => (Face)f.Clone()).ToArray();
        loose[0].MakeInverseOrientation();
        Assert.All(loose, f => Assert.All(f.AllEdges, e => Assert.Null(e.SecondaryFace)));

        Shell[] shells = Make3D.SewFaces(loose, Precision.eps, false);

        Assert.Single(shells);
        Assert.True(shells[0].IsClosed);
        Assert.Equal(12, shells[0].Edges.Length);
        Assert.Equal(8, shells[0].Vertices.Length);
        // A volume of +8 for the 2-cube shows the sewn shell faces outward, including the inverted
        // face.
        Assert.Equal(8, shells[0].Volume(1e-6), 9);
    }

    [Fact]
    public void The_triangulation_of_a_face_with_a_hole_covers_its_area_and_leaves_the_hole_out()
    {
        Face face = RectangleWithHole();

        // The triangulation is requested once here, for its uv points and extent; TriangulatedArea
        // asks for its own.
        face.GetTriangulation(1e-3, out GeoPoint[] points, out GeoPoint2D[] uv, out int[] indices, out BoundingCube extent);

        AssertNear(16 - Math.PI, TriangulatedArea(face, 1e-3), 1e-4);
        // Each triangle's uv centroid must lie inside the face's 2D area, so no triangle may sit
        // centred inside the hole.
        for (int i = 0; i < indices.Length; i += 3)
        {
            GeoPoint2D center = new GeoPoint2D((uv[indices[i]].x + uv[indices[i + 1]].x + uv[indices[i + 2]].x) / 3, (uv[indices[i]].y + uv[indices[i + 1]].y + uv[indices[i + 2]].y) / 3);
            Assert.True(face.Area.Contains(center, true));
        }
        // The extent must reach the opposite corners (2, 0, 0) and (6, 0, 4) of the outer
        // rectangle.
        Assert.True(extent.Contains(new GeoPoint(2, 0, 0), 1e-9) && extent.Contains(new GeoPoint(6, 0, 4), 1e-9));
    }

    [Fact]
    public void A_moved_clone_keeps_volume_and_topology_and_a_mirrored_one_stays_outward()
    {
        // A unit-radius cylinder of height 2 has volume 2π.
        Solid cylinder = Make3D.MakeCylinder(GeoPoint.Origin, GeoVector.XAxis, 2 * GeoVector.ZAxis);
        Solid moved = (Solid)cylinder.Clone();
        moved.Modify(ModOp.Translate(10, 0, 0));
        Solid mirrored = (Solid)cylinder.Clone();
        // The matrix maps x to -x and keeps y and z. Its negative determinant reverses handedness,
        // and the positive volume checked below shows the faces stay outward.
        mirrored.Modify(new ModOp(-1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0));

        AssertClosed(moved);
        // The clone holds new face objects; no face is shared with the original.
        Assert.Empty(moved.Faces.Intersect(cylinder.Faces));
        // (11, 0, 2) lies on the top rim after the shift by 10 along x.
        Assert.True(moved.GetExtent(0.0).Contains(new GeoPoint(11, 0, 2), 1e-6));
        AssertNear(2 * Math.PI, moved.Volume(1e-6), 1e-9);
        AssertClosed(mirrored);
        AssertNear(2 * Math.PI, mirrored.Volume(1e-6), 1e-9);
        // The original is checked last to show that modifying the clones left it unchanged.
        AssertNear(2 * Math.PI, cylinder.Volume(1e-6), 1e-9);
    }

    [Fact]
    public void Overlapping_boxes_interfere_apart_boxes_do_not()
    {
        Solid a = Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis);
        // b overlaps a in the cube from 5 to 10 on every axis, volume 125. c starts at x = 20,
        // clear of a, which ends at x = 10.
        Solid b = Make3D.MakeBox(new GeoPoint(5, 5, 5), 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis);
        Solid c = Make3D.MakeBox(new GeoPoint(20, 0, 0), 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis);

        Solid.InterferenceCheckResult overlap = Solid.CheckInterferences(new[] { a, b });
        Solid.InterferenceCheckResult apart = Solid.CheckInterferences(new[] { a, c });

        Assert.Single(overlap.InterferenceSolids);
        // Abs is used because the test does not fix the sign of the interference solid's volume.
        AssertNear(125, Math.Abs(overlap.InterferenceSolids[0].Volume(1e-6)), 1e-6);
        Assert.Empty(apart.InterferenceSolids);
        Assert.Empty(apart.ContactFaces);
    }

    [Fact]
    public void Splitting_an_edge_puts_the_pieces_into_both_faces()
    {
        Solid box = Make3D.MakeBox(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis);
        // Every edge of a unit box is a line of length 1, so the first one is taken.
        Edge edge = box.Edges.First(e => e.Curve3D is Line && Math.Abs(e.Curve3D.Length - 1) < 1e-9);
        Face[] faces = edge.Faces;
        Vertex middle = new Vertex(edge.Curve3D.PointAt(0.5));

        // The split key is the curve parameter 0.5 and maps to the new midpoint vertex.
        Edge[] parts = edge.Split(new SortedList<double, Vertex> { { 0.5, middle } }, 1e-6);

        Assert.Equal(2, parts.Length);
        // The original edge must be gone from both neighbouring faces, and each half must bound
        // both of them.
        Assert.All(faces, f => Assert.DoesNotContain(edge, f.AllEdges));
        Assert.All(faces, f => Assert.True(f.CheckTopologicalConsistency(out string _)));
        Assert.All(parts, p => Assert.Equal(2, p.Faces.Length));
        Assert.Equal(2, middle.AllEdges.Length);
        // Splitting changes only topology, so the volume stays 1.
        Assert.Equal(1, box.Volume(1e-6), 9);
    }

    [Fact]
    public void A_pipe_along_lines_and_an_arc_has_the_profile_area_times_the_path_length()
    {
        Ellipse circle = Ellipse.Construct();
        // A unit circle in the XY plane serves as the profile; it is perpendicular to the first
        // path segment along Z.
        circle.SetCirclePlaneCenterRadius(new Plane(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis), GeoPoint.Origin, 1);
        Ellipse bend = Ellipse.Construct();
        // A quarter arc about (5, 0, 10) with radius 5, running from (0, 0, 10) to (5, 0, 15),
        // joins the two lines.
        bend.SetEllipseArcCenterAxis(new GeoPoint(5, 0, 10), -5 * GeoVector.XAxis, 5 * GeoVector.ZAxis, 0, Math.PI / 2);
        Path path = Path.FromSegments(new ICurve[] { Line.MakeLine(GeoPoint.Origin, new GeoPoint(0, 0, 10)), bend, Line.MakeLine(new GeoPoint(5, 0, 15), new GeoPoint(15, 0, 15)) }, false);

        Solid pipe = Make3D.MakePipe(Make3D.MakeFace(circle, null), path, null);

        AssertClosed(pipe);
        // The path length is 10 + 5π/2 + 10 ≈ 27.85, so the volume is π times that, about 87.49.
        AssertNear(Math.PI * (10 + 5 * Math.PI / 2 + 10), pipe.Volume(1e-6), 1e-4);
    }

    [Fact]
    public void Extruding_an_open_curve_gives_an_open_shell_a_closed_one_a_solid()
    {
        // An open L of two unit lines, and the same L closed into a right triangle with legs 1.
        Path open = Path.FromSegments(new ICurve[] { Line.MakeLine(GeoPoint.Origin, new GeoPoint(1, 0, 0)), Line.MakeLine(new GeoPoint(1, 0, 0), new GeoPoint(1, 1, 0)) }, false);
        Path closed = Path.FromSegments(new ICurve[] { Line.MakeLine(GeoPoint.Origin, new GeoPoint(1, 0, 0)), Line.MakeLine(new GeoPoint(1, 0, 0), new GeoPoint(1, 1, 0)), Line.MakeLine(new GeoPoint(1, 1, 0), GeoPoint.Origin) }, false);

        Shell shell = Assert.IsType<Shell>(Make3D.MakePrism((IGeoObject)open, 2 * GeoVector.ZAxis));
        Solid solid = Assert.IsType<Solid>(Make3D.MakePrism((IGeoObject)closed, 2 * GeoVector.ZAxis));

        // The two side faces of the open prism meet only along the vertical edge through (1, 0,
        // 0).
        Assert.Equal(2, shell.Faces.Length);
        Assert.Single(shell.Edges.Where(e => e.SecondaryFace != null));
        AssertClosed(solid);
        // The triangle area of 0.5 times the height of 2 gives 1. Abs leaves the sign unchecked.
        Assert.Equal(1, Math.Abs(solid.Volume(1e-6)), 9);
    }

    [Fact]
    public void A_ray_picks_the_near_face_of_a_box_and_a_cube_hits_only_where_it_touches_a_face()
    {
        Solid box = Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis);
        BoundingCube touching = new BoundingCube(new GeoPoint(9, 4, 4), new GeoPoint(11, 6, 6));
        BoundingCube insideOnly = new BoundingCube(new GeoPoint(4, 4, 4), new GeoPoint(6, 6, 6));

        // The ray from (5, 5, -5) along +Z meets the bottom face z = 0 after 5 units;
        // double.MaxValue marks a miss.
        Assert.Equal(5, box.Position(new GeoPoint(5, 5, -5), GeoVector.ZAxis, 1e-3), 9);
        Assert.Equal(double.MaxValue, box.Position(new GeoPoint(20, 5, -5), GeoVector.ZAxis, 1e-3));
        // The touching cube straddles the face x = 10. The cube inside the box touches no face and
        // must not hit, so HitTest is checked against the surface, not the enclosed volume.
        Assert.True(box.HitTest(ref touching, 1e-3));
        Assert.False(box.HitTest(ref insideOnly, 1e-3));
    }

    [Fact]
    public void The_open_edges_of_a_box_without_its_top_are_closed_by_a_planar_face()
    {
        Solid box = Make3D.MakeBox(GeoPoint.Origin, 2 * GeoVector.XAxis, 2 * GeoVector.YAxis, 2 * GeoVector.ZAxis);
        Shell shell = (Shell)box.Shells[0].Clone();
        // The top face is the only one whose lowest z is the box height of 2.
        Face top = shell.Faces.Single(f => f.GetExtent(0.0).Zmin > 2 - 1e-9);
        // Its edges are disconnected before removal so that the four rim edges become open on the
        // remaining faces.
        top.DisconnectAllEdges();
        shell.RemoveFace(top);
        Assert.Equal(4, shell.OpenEdges.Length);

        Assert.True(shell.CloseOpenEdges(shell.OpenEdges));

        Assert.Equal(6, shell.Faces.Length);
        // Six faces and a volume of 8 again show the new planar face closes the box.
        Assert.Equal(8, shell.Volume(1e-6), 9);
    }

    private static Path CircleSection(GeoPoint center, double r)
    {
        // A full circle in the horizontal plane through center, wrapped as a one-curve path for
        // lofting.
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(new Plane(center, GeoVector.XAxis, GeoVector.YAxis), center, r);
        return Path.FromSegments(new ICurve[] { circle }, false);
    }

    private static Path SquareSection(double z, double side)
    {
        // The square's corner is at the origin of its layer, at height z. The modulo closes the
        // last side back to the first corner.
        GeoPoint[] p = { new GeoPoint(0, 0, z), new GeoPoint(side, 0, z), new GeoPoint(side, side, z), new GeoPoint(0, side, z) };
        return Path.FromSegments(Enumerable.Range(0, 4).Select(i => (ICurve)Line.MakeLine(p[i], p[(i + 1) % 4])).ToArray(), false);
    }

    [Fact]
    public void A_loft_from_a_circle_to_a_smaller_one_is_a_valid_frustum()
    {
        // Circles of radius 2 at z = 0 and radius 1 at z = 10: the frustum volume is π · 10/3 · (4
        // + 2 + 1) = 70π/3 ≈ 73.30.
        Solid loft = Make3D.MakeLoftSolid(new List<Path> { CircleSection(GeoPoint.Origin, 2), CircleSection(new GeoPoint(0, 0, 10), 1) }, null);

        AssertClosed(loft);
        Assert.True(BRepDiagnostics.ValidateSolidStrict(loft, 1e-6, out string reason), reason);
        AssertNear(Math.PI * 10 / 3 * (4 + 2 + 1), loft.Volume(1e-6), 1e-8);
    }

    [Fact]
    public void A_loft_between_two_squares_has_the_prism_volume_and_a_square_to_a_circle_is_a_valid_solid()
    {
        // the loft action hands a picked closed polyline on as a path holding it
        Path polyline = Path.FromSegments(new ICurve[] { Polyline.FromPoints(SquareSection(10, 4).SubCurves.Select(c => c.StartPoint).ToArray(), true) }, false);
        // The square sections are 4 x 4 and 10 apart, giving a prism volume of 160.
        Solid prism = Make3D.MakeLoftSolid(new List<Path> { SquareSection(0, 4), polyline }, null);
        // The circle of radius 2 about (2, 2, 10) is inscribed in the square above it.
        Solid transition = Make3D.MakeLoftSolid(new List<Path> { SquareSection(0, 4), CircleSection(new GeoPoint(2, 2, 10), 2) }, null);

        AssertClosed(prism);
        Assert.Equal(160, prism.Volume(1e-6), 6);
        AssertClosed(transition);
        Assert.True(BRepDiagnostics.ValidateSolidStrict(transition, 1e-6, out string reason), reason);
        // The volume must lie between the cylinder on the circle (10 · 4π ≈ 125.66) and the prism
        // on the square (160).
        Assert.InRange(transition.Volume(1e-6), 10 * 4 * Math.PI, 160);
    }

    [Fact]
    public void Offsetting_a_cylindrical_sheet_gives_the_sheet_on_the_greater_radius()
    {
        Ellipse arc = Ellipse.Construct();
        // A quarter arc of radius 2 in the XY plane; extruding it 5 along Z gives an open
        // cylindrical sheet, hence a Shell.
        arc.SetEllipseArcCenterAxis(GeoPoint.Origin, 2 * GeoVector.XAxis, 2 * GeoVector.YAxis, 0, Math.PI / 2);
        Shell sheet = Assert.IsType<Shell>(Make3D.MakePrism((IGeoObject)Path.FromSegments(new ICurve[] { arc }, false), 5 * GeoVector.ZAxis));

        // An offset of +1 is expected to move the sheet to radius 3.
        Assert.True(SurfaceFaceOffsetOperation.TryCreate(sheet.Faces[0], 1.0, out Shell offset, out string reason), reason);

        Face face = Assert.Single(offset.Faces);
        Assert.Equal(3, Assert.IsType<CylindricalSurface>(face.Surface).Radius, 9);
        Assert.Equal(4, face.AllEdges.Length);
        // Every vertex of the offset face must lie at distance 3 from the Z axis.
        Assert.All(face.Vertices, v => Assert.Equal(3, Math.Sqrt(v.Position.x * v.Position.x + v.Position.y * v.Position.y), 9));
    }

    [Fact]
    public void Simplify_turns_an_extruded_line_into_a_plane_and_leaves_a_plane_alone()
    {
        // A line along X extruded along Z spans a flat surface over the parameter range 0 to 1.
        SurfaceOfLinearExtrusion extrusion = new SurfaceOfLinearExtrusion(Line.MakeLine(GeoPoint.Origin, new GeoPoint(3, 0, 0)), 2 * GeoVector.ZAxis, 0, 1);
        Face face = Face.MakeFace(extrusion, new RalveLin.Shapes.SimpleShape(RalveLin.Shapes.Border.MakeRectangle(0, 1, 0, 1)));
        // The normal and corner positions are captured before simplifying so the replacement plane
        // can be compared with them.
        GeoVector normal = extrusion.GetNormal(new GeoPoint2D(0.5, 0.5));
        GeoPoint[] corners = face.Vertices.Select(v => v.Position).ToArray();

        Assert.True(face.Simplify(1e-6));

        Assert.IsType<PlaneSurface>(face.Surface);
        Assert.True(face.CheckTopologicalConsistency(out string reason), reason);
        // The dot product must be positive, so the plane keeps the original side as its front.
        Assert.True(face.Surface.GetNormal(face.Area.GetSomeInnerPoint()) * normal > 0);
        Assert.Equal(corners, face.Vertices.Select(v => v.Position));
        // A second call finds a plane already and reports no change.
        Assert.False(face.Simplify(1e-6));
    }

    [Fact]
    public void The_two_halves_of_a_split_box_edge_are_combined_again()
    {
        Solid box = Make3D.MakeBox(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis);
        Edge edge = box.Edges.First(e => e.Curve3D is Line);
        Face[] faces = edge.Faces;
        // Splits the edge at its midpoint so both neighbouring faces have five edges.
        edge.Split(new SortedList<double, Vertex> { { 0.5, new Vertex(edge.Curve3D.PointAt(0.5)) } }, 1e-6);

        // Only faces[0] is combined, yet both faces are checked afterwards. RecalcEdges then
        // rebuilds the shell's edge list.
        faces[0].CombineConnectedSameSurfaceEdges();
        box.Shells[0].RecalcEdges();

        Assert.All(faces, f => Assert.Equal(4, f.AllEdges.Length));
        Assert.All(faces, f => Assert.True(f.CheckTopologicalConsistency(out string _)));
        // Twelve edges and eight vertices mean the midpoint vertex no longer exists.
        Assert.Equal(12, box.Edges.Length);
        Assert.Equal(8, box.Shells[0].Vertices.Length);
        Assert.Equal(1, box.Volume(1e-6), 9);
    }

    private static Face PlanarSurface(params GeoPoint[] corners) => Make3D.MakeFace(Polyline.FromPoints(corners, true), null, true);

    // a planar surface 100 x 60 trimmed by a plane across it at x = 50 (both halves 3000, the points (25, 30) and (75, 30)
    // found in their halves) and by a cylinder of radius 15 about the middle of its edge x = 100 (a half disc cut off)
    [Fact]
    public void A_planar_surface_is_split_by_a_crossing_plane_and_by_a_cylinder_and_the_piece_under_a_point_is_found()
    {
        Face target = Face.MakeFace(new PlaneSurface(Plane.XYPlane), new BoundingRect(0, 0, 100, 60));
        // The cutting plane extends past the target in y (-10 to 70) and in z (-10 to 10), so it
        // crosses the target completely.
        Face plane = PlanarSurface(new GeoPoint(50, -10, -10), new GeoPoint(50, 70, -10), new GeoPoint(50, 70, 10), new GeoPoint(50, -10, 10));
        Assert.True(SurfaceTrimOperation.TrySplitFace(target, plane, out Face[] halves, out string reason), reason);
        Assert.Equal(2, halves.Length);
        // Abs is taken because the sign of the 2D area is not checked.
        Assert.All(halves, h => Assert.Equal(3000.0, Math.Abs(h.Area.Area), 6));
        Assert.Equal(0.0, halves[SurfaceTrimOperation.FindPiece(halves, new GeoPoint(25, 30, 0))].GetExtent(0.0).Xmin, 6);
        Assert.Equal(50.0, halves[SurfaceTrimOperation.FindPiece(halves, new GeoPoint(75, 30, 0))].GetExtent(0.0).Xmin, 6);

        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(new Plane(new GeoPoint(100, 30, -10), GeoVector.ZAxis), new GeoPoint(100, 30, -10), 15);
        // The circle about (100, 30, -10) extruded 20 along Z gives a cylinder wall from z = -10
        // to 10 that crosses the target's plane z = 0.
        Face cylinder = Assert.IsType<Shell>(Make3D.MakePrism((IGeoObject)circle, 20 * GeoVector.ZAxis, null, true)).Faces[0];
        Assert.True(SurfaceTrimOperation.TrySplitFace(target, cylinder, out Face[] pieces, out reason), reason);
        Assert.Equal(2, pieces.Length);
        // The test expects the half disc at index 1, spanning x 85 to 100 and y 15 to 45.
        BoundingCube halfDisc = pieces[1].GetExtent(0.0);
        Assert.Equal(85.0, halfDisc.Xmin, 6);
        Assert.Equal(30.0, halfDisc.Ymax - halfDisc.Ymin, 6);
    }

    // a cylinder of radius 15 wholly inside the surface (about its middle) cuts a closed circle: the disc and the surface
    // with a hole, each found under a point
    [Fact]
    public void A_planar_surface_is_split_by_a_cylinder_inside_it_into_the_disc_and_the_surface_with_a_hole()
    {
        Face target = Face.MakeFace(new PlaneSurface(Plane.XYPlane), new BoundingRect(0, 0, 100, 60));
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(new Plane(new GeoPoint(50, 30, -10), GeoVector.ZAxis), new GeoPoint(50, 30, -10), 15);
        // This circle lies wholly inside the 100 x 60 target, so the cut is a closed loop with no
        // contact with the target's edges.
        Face cylinder = Assert.IsType<Shell>(Make3D.MakePrism((IGeoObject)circle, 20 * GeoVector.ZAxis, null, true)).Faces[0];
        Assert.True(SurfaceTrimOperation.TrySplitFace(target, cylinder, out Face[] pieces, out string reason), reason);
        Assert.Equal(2, pieces.Length);
        Face disc = pieces[SurfaceTrimOperation.FindPiece(pieces, new GeoPoint(50, 30, 0))];
        Assert.Equal(0, disc.Area.NumHoles);
        // The disc spans 50 ± 15 in x.
        Assert.Equal(35.0, disc.GetExtent(0.0).Xmin, 6);
        Assert.Equal(65.0, disc.GetExtent(0.0).Xmax, 6);
        // (10, 10) lies outside the disc, so the piece found there is the surface with one hole.
        Assert.Equal(1, pieces[SurfaceTrimOperation.FindPiece(pieces, new GeoPoint(10, 10, 0))].Area.NumHoles);
    }
}
