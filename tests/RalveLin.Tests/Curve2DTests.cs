/*
 * Checks the two-dimensional curves against geometry worked out by hand: intersections of lines,
 * circles, arcs, an ellipse and an interpolating spline, splitting, signed distance, parallel
 * offsets of arcs, polylines and paths, and the merging done by Reduce2D. Each test builds its
 * curves from literal coordinates, so every expected count, length and area can be traced by hand.
 * The | operator between two points serves as their distance and is compared against a tolerance.
 */
using RalveLin;
using RalveLin.Curve2D;

namespace RalveLin.Tests;

public class Curve2DTests
{
    [Fact]
    public void Crossing_lines_meet_once_and_parallel_lines_not_at_all()
    {
        Line2D x = new Line2D(new GeoPoint2D(0, 0), new GeoPoint2D(10, 0));

        // The vertical segment crosses x at (5,0), halfway along 0..10, so the expected par1 is
        // 0.5.
        GeoPoint2DWithParameter[] crossing = x.Intersect(new Line2D(new GeoPoint2D(5, -5), new GeoPoint2D(5, 5)));

        Assert.Single(crossing);
        Assert.Equal(0.5, crossing[0].par1, 12);
        // The segment at y = 1 is parallel to x and never meets it, even extended.
        Assert.Empty(x.Intersect(new Line2D(new GeoPoint2D(0, 1), new GeoPoint2D(10, 1))));
    }

    [Fact]
    public void A_line_cuts_a_circle_twice_touches_it_once_or_misses_it()
    {
        Circle2D circle = new Circle2D(GeoPoint2D.Origin, 5);

        // With radius 5 about the origin, y = 0 passes through the center and gives two points, y
        // = 5 touches the top at (0,5), and y = 6 misses the circle.
        Assert.Equal(2, circle.Intersect(new Line2D(new GeoPoint2D(-10, 0), new GeoPoint2D(10, 0))).Length);
        GeoPoint2DWithParameter[] touch = circle.Intersect(new Line2D(new GeoPoint2D(-10, 5), new GeoPoint2D(10, 5)));
        Assert.Single(touch);
        Assert.True((touch[0].p | new GeoPoint2D(0, 5)) < 1e-6);
        Assert.Empty(circle.Intersect(new Line2D(new GeoPoint2D(-10, 6), new GeoPoint2D(10, 6))));
    }

    [Fact]
    public void Two_circles_meet_in_the_points_at_both_radii()
    {
        // The centers are 8 apart with radius 5 each, so the points are (4, ±3), since 3² + 4² =
        // 5².
        Circle2D a = new Circle2D(GeoPoint2D.Origin, 5), b = new Circle2D(new GeoPoint2D(8, 0), 5);

        GeoPoint2DWithParameter[] ip = a.Intersect(b);

        Assert.Equal(2, ip.Length);
        Assert.All(ip, i => Assert.True(Math.Abs((i.p | GeoPoint2D.Origin) - 5) < 1e-9 && Math.Abs((i.p | new GeoPoint2D(8, 0)) - 5) < 1e-9));
    }

    [Fact]
    public void The_parts_of_a_split_arc_join_and_keep_its_length()
    {
        // Through (1,0), (0,1) and (-1,0) the arc is the upper unit half circle of length π, so
        // the pieces split at 0.25 add up to π.
        Arc2D arc = Arc2D.From3Points(new GeoPoint2D(1, 0), new GeoPoint2D(0, 1), new GeoPoint2D(-1, 0));

        ICurve2D[] parts = arc.Split(0.25);

        Assert.Equal(2, parts.Length);
        Assert.True((parts[0].EndPoint | parts[1].StartPoint) < 1e-12);
        Assert.Equal(Math.PI, parts[0].Length + parts[1].Length, 12);
    }

    [Fact]
    public void The_parallel_of_a_counterclockwise_arc_to_the_left_is_smaller()
    {
        // On a counterclockwise arc the left of the direction of travel faces the center, so an
        // offset of 0.5 shrinks radius 1 to 0.5.
        Arc2D arc = new Arc2D(GeoPoint2D.Origin, 1, new Angle(0.0), new SweepAngle(Math.PI));

        ICurve2D inner = arc.Parallel(0.5, false, 1e-6, 0);

        Assert.Equal(0.5, Assert.IsAssignableFrom<Arc2D>(inner).Radius, 12);
    }

    [Fact]
    public void An_interpolating_spline_passes_through_its_points_and_crosses_a_line_on_it()
    {
        GeoPoint2D[] points = { new GeoPoint2D(0, 0), new GeoPoint2D(1, 2), new GeoPoint2D(3, 3), new GeoPoint2D(5, 1), new GeoPoint2D(6, 0) };
        // The second array gives the parameter at which each point is reached, so the curve at 0.2
        // and 0.5 must be points[1] and points[2]. Since y goes 0, 2, 3, 1, 0, the line y = 1 is
        // crossed once going up and once going down.
        BSpline2D spline = new BSpline2D(points, new[] { 0, 0.2, 0.5, 0.8, 1.0 }, 3);

        Assert.True((spline.PointAt(0.5) | points[2]) < 1e-9 && (spline.PointAt(0.2) | points[1]) < 1e-9);
        GeoPoint2DWithParameter[] crossings = spline.Intersect(new Line2D(new GeoPoint2D(0, 1), new GeoPoint2D(6, 1)));
        Assert.Equal(2, crossings.Length);
        Assert.All(crossings, c => Assert.True(Math.Abs(c.p.y - 1) < 1e-7));
    }

    [Fact]
    public void A_line_has_a_signed_distance_positive_on_its_left()
    {
        Line2D line = new Line2D(new GeoPoint2D(0, 0), new GeoPoint2D(10, 0));

        Assert.Equal(2, line.Distance(new GeoPoint2D(3, 2)), 12);
        Assert.Equal(-2, line.Distance(new GeoPoint2D(3, -2)), 12);
    }

    [Fact]
    public void Reducing_merges_overlapping_collinear_lines_and_drops_covered_arcs()
    {
        Reduce2D reducer = new Reduce2D { Precision = 1e-6, BreakPolylines = true };
        // Four curves are expected. The segments 0..6 and 10..4 overlap and merge into one of
        // length 10. BreakPolylines splits the polyline into legs of 5 and 10, and the leg at x =
        // 10 covers the segment from y 1 to 2. The half circle of radius 3 covers the arc from 0.5
        // to 1.5 rad.
        reducer.Add(new Line2D(new GeoPoint2D(0, 0), new GeoPoint2D(6, 0)), new Line2D(new GeoPoint2D(10, 0), new GeoPoint2D(4, 0)),
            new Polyline2D(new[] { new GeoPoint2D(10, 0), new GeoPoint2D(10, 5), new GeoPoint2D(20, 5) }), new Line2D(new GeoPoint2D(10, 1), new GeoPoint2D(10, 2)),
            new Arc2D(new GeoPoint2D(0, 0), 3, new Angle(0), new SweepAngle(Math.PI)), new Arc2D(new GeoPoint2D(0, 0), 3, new Angle(0.5), new SweepAngle(1)));

        ICurve2D[] reduced = reducer.Reduced;

        Assert.Equal(4, reduced.Length);
        Assert.Contains(reduced, c => c is Line2D && Math.Abs(c.Length - 10) < 1e-9);
        Assert.Contains(reduced, c => c is Line2D && Math.Abs(c.Length - 5) < 1e-9);
        Assert.Single(reduced.OfType<Arc2D>());
    }

    [Fact]
    public void Offset_polylines_meet_at_sharp_corners_and_an_outer_corner_of_a_path_is_rounded()
    {
        Polyline2D corner = new Polyline2D(new[] { new GeoPoint2D(0, 0), new GeoPoint2D(10, 0), new GeoPoint2D(10, 10) });
        Polyline2D square = new Polyline2D(new[] { new GeoPoint2D(0, 0), new GeoPoint2D(10, 0), new GeoPoint2D(10, 10), new GeoPoint2D(0, 10), new GeoPoint2D(0, 0) });
        Path2D path = new Path2D(new ICurve2D[] { new Arc2D(new GeoPoint2D(0, 0), 5, new GeoPoint2D(5, 0), new GeoPoint2D(0, 5), true), new Line2D(new GeoPoint2D(0, 5), new GeoPoint2D(0, 10)) });

        // Offset 1 to the left, inside the turn, the legs shrink to 9 + 9. To the right they grow
        // to 11 + 11 and still meet at a sharp corner. The square shrinks to 8 a side, area 64.
        Assert.Equal(18, corner.Parallel(1, false, 1e-6, 0).Length, 9);
        Assert.Equal(22, corner.Parallel(-1, false, 1e-6, 0).Length, 9);
        Assert.Equal(64, square.Parallel(1, false, 1e-6, 0).GetArea(), 9);
        // The quarter arc of radius 5 offset to its left becomes radius 4 (length 2π). At (0,5)
        // the path turns right, so a joining arc of radius 1 about (0,5) runs from (0,4) to (-1,5)
        // (length π/2), followed by the line at x = -1 of length 5.
        Path2D offset = Assert.IsType<Path2D>(path.Parallel(1, false, 1e-6, 0));
        Assert.Equal(new[] { typeof(Arc2D), typeof(Arc2D), typeof(Line2D) }, offset.SubCurves.Select(c => c.GetType()));
        Assert.Equal(2.5 * Math.PI + 5, offset.Length, 9);
        Assert.True((offset.SubCurves[1].EndPoint | new GeoPoint2D(-1, 5)) < 1e-9);
    }
    // an arc starting 0.5e-6 inside an ellipse (touching it within eps) and leaving it at 30°: one crossing, its start,
    // not also the crossing just past its start found beyond the first segment of its polyline
    [Fact]
    public void A_curve_starting_within_eps_inside_an_ellipse_meets_it_once()
    {
        Ellipse2D ellipse = new Ellipse2D(GeoPoint2D.Origin, new GeoVector2D(10, 0), new GeoVector2D(0, 5));
        // The ellipse's gradient at the 30° point is proportional to (cos/10, sin/5), so after
        // Norm this is the outward unit normal and start lies 0.5e-6 inside.
        GeoVector2D normal = new GeoVector2D(Math.Cos(Math.PI / 6) / 10, Math.Sin(Math.PI / 6) / 5);
        normal.Norm();
        GeoPoint2D start = new GeoPoint2D(10 * Math.Cos(Math.PI / 6), 5 * Math.Sin(Math.PI / 6)) - 0.5e-6 * normal;
        // The sum 0.5·normal + √0.75·normal.ToLeft() is a unit vector 60° from the normal (cos 60°
        // and sin 60°). The center lies 5 along its left side, so the radius-5 arc passes through
        // start.
        GeoPoint2D center = start + 5 * (0.5 * normal + Math.Sqrt(0.75) * normal.ToLeft()).ToLeft();
        Arc2D arc = new Arc2D(center, 5, new Angle(Math.Atan2(start.y - center.y, start.x - center.x)), new SweepAngle(1.0));

        Assert.True((Assert.Single(arc.Intersect(ellipse)).p | start) < 1e-6);
        Assert.Single(ellipse.Intersect(arc));
    }
}
