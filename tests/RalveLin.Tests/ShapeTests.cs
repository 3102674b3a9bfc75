/*
 * Checks the 2D shape algebra on small figures whose areas can be worked out by hand, mostly a 10
 * x 10 square, a copy with a hole of radius 2 (area 100 - 4π), and rectangles that overlap, touch
 * or stay apart. Booleans, splitting and curve grouping take a precision of 1e-6. The hatch test
 * goes further, building a region graph from 3D model curves and picking regions by a click point.
 */
using RalveLin;
using RalveLin.Curve2D;
using RalveLin.Shapes;

namespace RalveLin.Tests;

public class ShapeTests
{
    /// <summary>
    /// Arguments run left, right, bottom, top, so Rectangle(5, 15, 5, 15) covers x 5..15 and y
    /// 5..15.
    /// </summary>
    static CompoundShape Rectangle(double l, double r, double b, double t) => new CompoundShape(new SimpleShape(Border.MakeRectangle(l, r, b, t)));

    static SimpleShape SquareWithHole()
    {
        Border hole = Border.MakeCircle(new GeoPoint2D(5, 5), 2);
        // The circle's direction is reversed before it is passed as the hole; the area checks of
        // 100 - 4π rely on the shape taking it as a hole.
        hole.Reverse();
        return new SimpleShape(Border.MakeRectangle(0, 10, 0, 10), hole);
    }

    [Fact]
    public void A_point_is_inside_outside_in_a_hole_or_on_a_border()
    {
        SimpleShape shape = SquareWithHole();

        Assert.Equal(100 - 4 * Math.PI, shape.Area, 9);
        Assert.Equal(Border.Position.Inside, shape.GetPosition(new GeoPoint2D(1, 1)));
        // (5, 5) is the centre of the hole and so lies outside the material, and (5, 7) lies on
        // the hole's circle, 2 above the centre.
        Assert.Equal(Border.Position.Outside, shape.GetPosition(new GeoPoint2D(5, 5)));
        Assert.Equal(Border.Position.Outside, shape.GetPosition(new GeoPoint2D(11, 5)));
        Assert.Equal(Border.Position.OnCurve, shape.GetPosition(new GeoPoint2D(0, 5)));
        Assert.Equal(Border.Position.OnCurve, shape.GetPosition(new GeoPoint2D(5, 7)));
    }

    [Fact]
    public void A_line_through_a_shape_with_a_hole_is_clipped_into_two_parts()
    {
        // The line runs from x = -5 to x = 15, length 20, so parameters are (x + 5) / 20: the
        // square edges give 0.25 and 0.75, the hole edges at x = 3 and 7 give 0.4 and 0.6, leaving
        // the inside pieces 0.25..0.4 and 0.6..0.75.
        double[] inside = SquareWithHole().Clip(new Line2D(new GeoPoint2D(-5, 5), new GeoPoint2D(15, 5)), true);

        Assert.Equal(new[] { 0.25, 0.4, 0.6, 0.75 }, inside.Select(v => Math.Round(v, 9)));
    }

    [Fact]
    public void Overlapping_squares_unite_intersect_and_subtract_by_area()
    {
        // The squares overlap in 5..10 x 5..10, area 25, so the union is 100 + 100 - 25 = 175 and
        // the difference is 100 - 25 = 75.
        CompoundShape a = Rectangle(0, 10, 0, 10), b = Rectangle(5, 15, 5, 15);

        Assert.Equal(175, CompoundShape.Union(a, b, 1e-6).Area, 6);
        Assert.Equal(25, CompoundShape.Intersection(a, b, 1e-6).Area, 6);
        Assert.Equal(75, CompoundShape.Difference(a, b, 1e-6).Area, 6);
    }

    [Fact]
    public void Subtracting_an_inner_circle_leaves_a_hole()
    {
        CompoundShape result = CompoundShape.Difference(Rectangle(0, 10, 0, 10), new CompoundShape(new SimpleShape(Border.MakeCircle(new GeoPoint2D(5, 5), 2))), 1e-6);

        Assert.Single(result.SimpleShapes);
        Assert.Equal(1, result.SimpleShapes[0].NumHoles);
        Assert.Equal(100 - 4 * Math.PI, result.Area, 6);
    }

    [Fact]
    public void Squares_sharing_an_edge_unite_into_one_shape_and_disjoint_ones_have_no_intersection()
    {
        // The squares meet only along x = 10, and the expected result is a single shape of 200.
        // The disjoint pair used for the intersection leaves a gap from x = 10 to 20.
        CompoundShape union = CompoundShape.Union(Rectangle(0, 10, 0, 10), Rectangle(10, 20, 0, 10), 1e-6);

        Assert.Single(union.SimpleShapes);
        Assert.Equal(200, union.Area, 6);
        Assert.True(CompoundShape.Intersection(Rectangle(0, 10, 0, 10), Rectangle(20, 30, 0, 10), 1e-6).Empty);
    }

    [Fact]
    public void A_strip_cut_through_the_hole_leaves_two_parts()
    {
        CompoundShape holed = new CompoundShape(SquareWithHole());

        // The strip reaches from x = -1 to 11, beyond both sides of the square, and its band y
        // 4..6 lies inside the hole's span y 3..7, so the material falls apart into a bottom and a
        // top part.
        CompoundShape cut = CompoundShape.Difference(holed, Rectangle(-1, 11, 4, 6), 1e-6);

        // the strip removes 20 less the part of the hole it covers (2*sqrt(3) + 4*pi/3)
        Assert.Equal(2, cut.SimpleShapes.Length);
        Assert.Equal(100 - 4 * Math.PI - (20 - (2 * Math.Sqrt(3) + 4 * Math.PI / 3)), cut.Area, 6);
    }

    [Fact]
    public void A_line_across_a_square_splits_it_in_two()
    {
        // The line x = 3 reaches from y = -1 to 11, past both edges of the square, so it cuts
        // parts 3 and 7 wide, areas 30 and 70. The test sorts the areas, so the order of the parts
        // does not matter.
        CompoundShape parts = Rectangle(0, 10, 0, 10).SimpleShapes[0].Split(new Border(new Line2D(new GeoPoint2D(3, -1), new GeoPoint2D(3, 11))));

        Assert.Equal(2, parts.SimpleShapes.Length);
        Assert.Equal(new[] { 30.0, 70.0 }, parts.SimpleShapes.Select(s => Math.Round(s.Area, 6)).OrderBy(v => v));
    }

    [Fact]
    public void Shrinking_moves_every_border_inwards_and_growing_rounds_the_corners()
    {
        // Shrink(1) leaves 8 x 8 = 64. Shrink(-1) adds four 10 x 1 strips and four quarter circles
        // of radius 1, giving 100 + 40 + π. In the holed square the hole grows to radius 3, giving
        // 64 - 9π.
        Assert.Equal(64, Rectangle(0, 10, 0, 10).Shrink(1).Area, 6);
        Assert.Equal(140 + Math.PI, Rectangle(0, 10, 0, 10).Shrink(-1).Area, 6);
        Assert.Equal(64 - 9 * Math.PI, new CompoundShape(SquareWithHole()).Shrink(1).Area, 6);
    }

    [Fact]
    public void Shrinking_a_narrow_shape_further_than_its_half_width_leaves_nothing()
    {
        CompoundShape l = new CompoundShape(new SimpleShape(Border.MakePolygon(new GeoPoint2D(0, 0), new GeoPoint2D(10, 0), new GeoPoint2D(10, 2), new GeoPoint2D(2, 2), new GeoPoint2D(2, 10), new GeoPoint2D(0, 10))));

        // The L covers 20 + 16 = 36 and its legs are 2 wide. Shrinking by 0.5 leaves bars of 9 x 1
        // and 1 x 8, which is 17. At the inner corner (2, 2) the offset keeps the 0.5 x 0.5 square
        // minus a quarter disc of radius 0.5, adding 0.25 - π/16. Shrinking by 1.5 exceeds the
        // half width of 1 and leaves nothing.
        Assert.Equal(17 + 0.25 - Math.PI / 16, l.Shrink(0.5).Area, 6);
        Assert.True(l.Shrink(1.5).Empty);
    }

    [Fact]
    public void Loops_given_as_loose_curves_become_an_outline_with_a_hole()
    {
        ICurve2D[] curves =
        {
            new Line2D(new GeoPoint2D(0, 0), new GeoPoint2D(4, 0)), new Line2D(new GeoPoint2D(4, 4), new GeoPoint2D(4, 0)),
            new Line2D(new GeoPoint2D(4, 4), new GeoPoint2D(0, 4)), new Line2D(new GeoPoint2D(0, 4), new GeoPoint2D(0, 0)),
            new Circle2D(new GeoPoint2D(2, 2), 1)
        };

        // The four lines do not all run the same way round, since the second goes from (4, 4) down
        // to (4, 0). The expected result has the circle inside the 4 x 4 outline taken as its
        // hole: 16 - π.
        CompoundShape shape = CompoundShape.CreateFromList(curves, 1e-6);

        Assert.Single(shape.SimpleShapes);
        Assert.Equal(1, shape.SimpleShapes[0].NumHoles);
        Assert.Equal(16 - Math.PI, shape.Area, 6);
    }

    [Fact]
    public void A_crossed_polygon_reports_its_self_intersection()
    {
        // The edges (0,0)-(2,2) and (2,0)-(0,2) cross at (1, 1).
        Border bow = Border.MakePolygon(new GeoPoint2D(0, 0), new GeoPoint2D(2, 2), new GeoPoint2D(2, 0), new GeoPoint2D(0, 2));

        Assert.NotEmpty(bow.GetSelfIntersection(1e-6));
        Assert.Empty(Border.MakeRectangle(0, 1, 0, 1).GetSelfIntersection(1e-6));
    }

    [Fact]
    public void The_hatch_boundary_around_a_click_has_the_island_as_hole_and_a_click_in_the_island_finds_the_island()
    {
        // the model's curves as the hatch command collects them: four crossing lines and a circle inside
        RalveLin.GeoObject.GeoObjectList curves = new();
        // Each line overshoots the 0..10 square by 2 at both ends, so the square is only closed
        // where the lines cross one another.
        curves.Add(RalveLin.GeoObject.Line.TwoPoints(new GeoPoint(-2, 0, 0), new GeoPoint(12, 0, 0)));
        curves.Add(RalveLin.GeoObject.Line.TwoPoints(new GeoPoint(10, -2, 0), new GeoPoint(10, 12, 0)));
        curves.Add(RalveLin.GeoObject.Line.TwoPoints(new GeoPoint(12, 10, 0), new GeoPoint(-2, 10, 0)));
        curves.Add(RalveLin.GeoObject.Line.TwoPoints(new GeoPoint(0, 12, 0), new GeoPoint(0, -2, 0)));
        RalveLin.GeoObject.Ellipse circle = RalveLin.GeoObject.Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(5, 5, 0), 2);
        curves.Add(circle);
        // The graph type and its methods are found by name through reflection, so renaming any of
        // them shows up only at run time, as a null from GetType or GetMethod.
        Type graphType = typeof(CompoundShape).Assembly.GetType("RalveLin.Shapes.CurveGraph");
        object graph = graphType.GetMethod("CrackCurves").Invoke(null, new object[] { curves, Plane.XYPlane, Precision.eps * 10, true });
        CompoundShape Region(double x, double y, RalveLin.Actions.ConstrHatchInside.HatchMode mode) =>
            (CompoundShape)graphType.GetMethod("CreateCompoundShape").Invoke(graph, new object[] { true, new GeoPoint2D(x, y), mode, false });

        // (1, 1) lies between the square's edges and the circle, and (5, 5) is the circle's
        // centre. These regions are checked to 2 decimals, while the region that leaves out the
        // island is checked to 9.
        CompoundShape around = Region(1, 1, RalveLin.Actions.ConstrHatchInside.HatchMode.simple);
        CompoundShape island = Region(5, 5, RalveLin.Actions.ConstrHatchInside.HatchMode.simple);
        CompoundShape ignoringIslands = Region(1, 1, RalveLin.Actions.ConstrHatchInside.HatchMode.excludeHoles);

        Assert.Equal(1, Assert.Single(around.SimpleShapes).NumHoles);
        Assert.Equal(100 - 4 * Math.PI, around.Area, 2);
        Assert.Equal(4 * Math.PI, island.Area, 2);
        Assert.Equal(100, ignoringIslands.Area, 9);
    }
}
