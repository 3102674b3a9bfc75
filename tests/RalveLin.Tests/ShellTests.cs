/*
 * Exercises shell and solid topology on small solids whose face counts and volumes are known in
 * advance: merging coplanar faces, splitting a periodic cylinder face at its seam, thickening a
 * sheet, telling a feature and its caps apart, and revolving a profile. Where topology changes,
 * the result is checked with BRepDiagnostics.ValidateSolidStrict, whose reason string becomes the
 * assertion message.
 */
using System.Collections.Generic;
using RalveLin;
using RalveLin.GeoObject;

namespace RalveLin.Tests;

public class ShellTests
{
    // a 4 x 2 x 1 prism whose outline has an extra point in the middle of its first side: two coplanar side faces
    private static Solid PrismWithSplitSide()
    {
        Polyline outline = Polyline.Construct();
        // The extra point (2, 0, 0) splits the side y = 0 in two, so the prism has 5 side faces
        // plus top and bottom, 7 in all. Its volume is 4 x 2 x 1 = 8.
        outline.SetPoints(new[] { GeoPoint.Origin, new GeoPoint(2, 0, 0), new GeoPoint(4, 0, 0), new GeoPoint(4, 2, 0), new GeoPoint(0, 2, 0) }, true);
        return Assert.IsType<Solid>(Make3D.MakePrism((IGeoObject)outline, GeoVector.ZAxis));
    }

    [Fact]
    public void Coplanar_neighbouring_faces_are_combined_into_one_valid_face()
    {
        Solid prism = PrismWithSplitSide();
        Assert.Equal(7, prism.Faces.Length);

        // After the merge the solid has the 6 faces and 12 edges of a plain box, with no open edge
        // left behind.
        Assert.Equal(1, prism.Shells[0].CombineConnectedFaces(f => f.Surface is PlaneSurface));

        Assert.Equal(6, prism.Faces.Length);
        Assert.Equal(12, prism.Shells[0].Edges.Length);
        Assert.Empty(prism.Shells[0].OpenEdges);
        Assert.True(BRepDiagnostics.ValidateSolidStrict(prism, 1e-6, out string reason), reason);
        Assert.Equal(8, prism.Volume(1e-6), 9);
    }

    [Fact]
    public void Combining_with_kept_edges_maps_the_removed_face_to_the_merged_one()
    {
        Shell shell = PrismWithSplitSide().Shells[0];
        // These are the two faces that lie in the plane y = 0, the halves of the split side.
        Face[] sides = shell.Faces.Where(f => f.Surface is PlaneSurface p && Math.Abs(p.Normal.Normalized.y) > 0.99 && f.GetBoundingCube().Ymax < 1e-9).ToArray();
        Assert.Equal(2, sides.Length);
        // The mapping starts with each face pointing to itself, and the call is expected to
        // redirect the entries of both sides to the face that survives.
        Dictionary<Face, Face> mapping = sides.ToDictionary(f => f, f => f);

        Assert.Equal(1, shell.CombineConnectedFaces(mapping, f => sides.Contains(f), 1e-9, true));

        // the vertical edge between the two sides is gone, the split top and bottom edges stay
        Assert.Equal(14, shell.Edges.Length);
        Face merged = Assert.Single(mapping.Values.Distinct());
        Assert.Contains(merged, shell.Faces);
        Assert.Equal(6, merged.AllEdges.Length);
    }

    [Fact]
    public void Faces_that_would_close_round_a_cylinder_are_not_combined()
    {
        // A cylinder of radius 2 and height 5 along Z.
        Solid cylinder = Make3D.MakeCylinder(GeoPoint.Origin, 2 * GeoVector.XAxis, 5 * GeoVector.ZAxis);
        int faces = cylinder.Faces.Length;

        Assert.Equal(0, cylinder.Shells[0].CombineConnectedFaces());

        Assert.Equal(faces, cylinder.Faces.Length);
    }

    [Fact]
    public void A_cylinder_face_with_a_seam_is_split_into_two_halves()
    {
        // The side face covers the full turn 0..2π in u and 0..1 in v, which with the 5 x ZAxis
        // height is 0..5. It is closed by two discs of radius 2, so the volume is π · 4 · 5 = 20π.
        Face side = Face.MakeFace(new CylindricalSurface(GeoPoint.Origin, 2 * GeoVector.XAxis, 2 * GeoVector.YAxis, 5 * GeoVector.ZAxis), new BoundingRect(0, 0, 2 * Math.PI, 1));
        Plane topPlane = new Plane(new GeoPoint(0, 0, 5), GeoVector.XAxis, GeoVector.YAxis);
        Ellipse c0 = Ellipse.Construct();
        c0.SetCirclePlaneCenterRadius(Plane.XYPlane, GeoPoint.Origin, 2);
        Ellipse c1 = Ellipse.Construct();
        c1.SetCirclePlaneCenterRadius(topPlane, new GeoPoint(0, 0, 5), 2);
        Shell shell = Shell.MakeShell(new[] { side, Face.MakeFace(new PlaneSurface(Plane.XYPlane), new ICurve[] { c0 }), Face.MakeFace(new PlaneSurface(topPlane), new ICurve[] { c1 }) }, true);
        shell.AssertOutwardOrientation();
        Assert.Single(shell.Edges, e => e.IsSeam());

        shell.SplitPeriodicFaces();

        // Two halves of the side plus the two discs make 4 faces.
        Assert.Equal(4, shell.Faces.Length);
        Assert.DoesNotContain(shell.Edges, e => e.IsSeam());
        Assert.True(BRepDiagnostics.ValidateSolidStrict(Solid.MakeSolid(shell), 1e-6, out string reason), reason);
        Assert.Equal(Math.PI * 20, shell.Volume(1e-6), 6);
    }

    [Fact]
    public void An_open_planar_face_is_thickened_to_a_valid_block()
    {
        Shell sheet = Shell.MakeShell(new[] { Face.MakeFace(new PlaneSurface(Plane.XYPlane), new BoundingRect(0, 0, 10, 10)) });

        // The bounding cube check expects the block to span z -1..0 below the sheet. Its volume is
        // 10 · 10 · 1 = 100.
        Solid thick = sheet.MakeThick(-1, 0);

        Assert.NotNull(thick);
        Assert.Equal(6, thick.Faces.Length);
        Assert.True(BRepDiagnostics.ValidateSolidStrict(thick, 1e-6, out string reason), reason);
        Assert.Equal(100, thick.Volume(1e-6), 6);
        Assert.Equal(-1, thick.GetBoundingCube().Zmin, 9);
    }

    [Fact]
    public void A_through_hole_is_a_gap_closed_by_a_cap_on_either_side()
    {
        Solid box = Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis);
        // The cylinder runs from z = -1 to 11, through the whole 10-high box, so the hole is open
        // at both ends.
        Solid holed = Solid.Subtract(box, Make3D.MakeCylinder(new GeoPoint(5, 5, -1), 2 * GeoVector.XAxis, 12 * GeoVector.ZAxis))[0];
        Shell shell = holed.Shells[0];

        Assert.True(shell.FeatureFromFaces(shell.Faces.Where(f => f.Surface is CylindricalSurface), out IEnumerable<Face> feature, out List<Face> caps, out bool isGap));

        Assert.True(isGap);
        Assert.Equal(2, feature.Count());
        Assert.Equal(2, caps.Count);
        // Each cap is expected to be a disc of radius 2, area 4π.
        Assert.All(caps, c => Assert.Equal(4 * Math.PI, c.Area.Area, 3));
    }

    [Fact]
    public void A_boss_is_raised_and_closed_by_one_cap()
    {
        Solid box = Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis);
        // The boss runs from z = 5 to 15 and sticks 5 above the box top. The faces picked above z
        // = 10.5 are the boss's own faces, and the single cap is expected at z = 10.
        Shell shell = Solid.Unite(box, Make3D.MakeCylinder(new GeoPoint(5, 5, 5), 2 * GeoVector.XAxis, 10 * GeoVector.ZAxis)).Shells[0];

        Assert.True(shell.FeatureFromFaces(shell.Faces.Where(f => f.GetBoundingCube().Zmax > 10.5), out IEnumerable<Face> _, out List<Face> caps, out bool isGap));

        Assert.False(isGap);
        Assert.Equal(10, Assert.Single(caps).GetBoundingCube().Zmin, 9);
    }

    [Fact]
    public void All_faces_of_a_shell_are_no_feature()
    {
        Shell shell = Make3D.MakeBox(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis).Shells[0];

        Assert.False(shell.FeatureFromFaces(shell.Faces, out IEnumerable<Face> _, out List<Face> _, out bool _));
    }

    [Fact]
    public void A_revolved_half_ellipse_encloses_the_volume_of_the_spheroid()
    {
        Ellipse arc = Ellipse.Construct();
        // The arc has semi-axes 2 along X and 3 along Z and starts at parameter -π/2, so it runs
        // from (0, 0, -3) through (2, 0, 0) to (0, 0, 3). The line closes it along the Z axis.
        arc.SetEllipseArcCenterAxis(GeoPoint.Origin, 2 * GeoVector.XAxis, 3 * GeoVector.ZAxis, -Math.PI / 2, Math.PI);
        Path profile = Path.FromSegments(new ICurve[] { arc, Line.MakeLine(arc.EndPoint, arc.StartPoint) }, true);

        // Revolving through π gives half a spheroid: 4/3 · π · 2 · 2 · 3 / 2 = 8π.
        Solid half = Make3D.MakeRevolution(profile, GeoPoint.Origin, GeoVector.ZAxis, Math.PI);

        Assert.Contains(half.Faces, f => f.Surface is SurfaceOfRevolution);
        Assert.Equal(4.0 / 3.0 * Math.PI * 2 * 2 * 3 / 2, half.Volume(1e-6), 9);
    }
}
