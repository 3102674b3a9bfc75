/*
 * Checks ModOp and Plane: inverse round trips, the scale factor of a composition, refusal of
 * singular or degenerate input, three-point fitting, plane projection, plane-plane intersection
 * and fitting a plane to points.
 */
using RalveLin;

namespace RalveLin.Tests;

public class TransformAndPlaneTests
{
    [Fact]
    public void A_composed_transformation_and_its_inverse_give_the_point_back()
    {
        ModOp m = ModOp.Translate(1, 2, 3) * ModOp.Rotate(new GeoPoint(1, 1, 0), new GeoVector(1, 2, 3), new SweepAngle(0.7)) * ModOp.Scale(2.0);
        GeoPoint p = new GeoPoint(0.3, -4, 5);

        Assert.True((m.GetInverse() * (m * p) | p) < 1e-12);
        // Translation and rotation keep lengths, so only the uniform scale of 2 sets Factor.
        Assert.Equal(2.0, m.Factor, 12);
    }

    [Fact]
    public void A_singular_transformation_has_no_inverse()
    {
        // Scaling z by 0 flattens space onto a plane, which leaves no inverse.
        ModOp flat = ModOp.Scale(1, 1, 0);

        Assert.Throws<ModOpException>(() => flat.GetInverse());
    }

    [Fact]
    public void Fitting_three_points_maps_each_onto_its_target()
    {
        GeoPoint[] src = { new GeoPoint(0, 0, 0), new GeoPoint(1, 0, 0), new GeoPoint(0, 1, 0) };
        // The targets are the sources turned 90° about z, doubled and moved to (5,5,5): (1,0,0)
        // goes to (5,7,5) and (0,1,0) goes to (3,5,5).
        GeoPoint[] dst = { new GeoPoint(5, 5, 5), new GeoPoint(5, 7, 5), new GeoPoint(3, 5, 5) };

        ModOp fit = ModOp.Fit(src, dst, true);

        for (int i = 0; i < 3; i++) Assert.True((fit * src[i] | dst[i]) < 1e-12);
    }

    [Fact]
    public void A_point_projected_into_a_plane_comes_back_above_itself_by_its_distance()
    {
        Plane plane = new Plane(new GeoPoint(1, 2, 3), new GeoVector(1, 1, 0), new GeoVector(0, 0, 1));
        GeoPoint p = new GeoPoint(4, -2, 7);

        // Project gives the foot point in plane coordinates and ToGlobal lifts it back to 3D.
        // Adding the distance along Normal restores p only if Distance is signed in the Normal
        // direction.
        GeoPoint back = plane.ToGlobal(plane.Project(p)) + plane.Distance(p) * plane.Normal;

        Assert.True((back | p) < 1e-12);
        Assert.True((plane.ModOpToGlobal * plane.ToLocal(p) | p) < 1e-12);
    }

    [Fact]
    public void A_plane_of_parallel_directions_is_refused()
    {
        Assert.Throws<PlaneException>(() => new Plane(GeoPoint.Origin, GeoVector.XAxis, 2 * GeoVector.XAxis));
    }

    [Fact]
    public void Parallel_planes_have_no_intersection_line()
    {
        Plane lower = Plane.XYPlane;
        Plane upper = new Plane(new GeoPoint(0, 0, 5), GeoVector.ZAxis);

        Assert.False(lower.Intersect(upper, out GeoPoint _, out GeoVector _));
        // The XY plane and the plane spanned by x and z through the origin meet in the x axis.
        Assert.True(lower.Intersect(new Plane(GeoPoint.Origin, GeoVector.XAxis, GeoVector.ZAxis), out GeoPoint loc, out GeoVector dir));
        Assert.True(Precision.SameDirection(dir, GeoVector.XAxis, true) && Math.Abs(loc.z) < 1e-12);
    }

    [Fact]
    public void Points_on_a_line_give_no_plane()
    {
        GeoPoint[] onLine = { new GeoPoint(0, 0, 0), new GeoPoint(1, 1, 1), new GeoPoint(2, 2, 2) };
        // All four points lie in z = 1, so the fit has zero deviation and a normal along z.
        GeoPoint[] flat = { new GeoPoint(0, 0, 1), new GeoPoint(1, 0, 1), new GeoPoint(0, 1, 1), new GeoPoint(1, 1, 1.0) };

        Plane.FromPoints(onLine, out double _, out bool linear);
        Plane fitted = Plane.FromPoints(flat, out double maxDistance, out bool flatLinear);

        Assert.True(linear);
        Assert.False(flatLinear);
        Assert.True(maxDistance < 1e-12 && Precision.SameDirection(fitted.Normal, GeoVector.ZAxis, true));
    }
}
