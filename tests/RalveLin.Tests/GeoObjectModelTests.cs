/*
 * xUnit tests that build geometry objects, change them and check the results through their public
 * behaviour. The objects covered are block references, dimensions, hatches, layers, display lists,
 * font glyphs, multiline text, picking and snapping. CountingPaint is passed wherever painting
 * happens: it counts polylines, triangles and colours, and it stores calls made between OpenList
 * and CloseList so they can be replayed later. Several tests reach members of
 * CategorizedDislayLists by reflection, calling Finish before any Paint method so that the
 * recorded lists exist to replay. The Linear helper gives every linear dimension the same
 * dimension line, at y = 10 running along X.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Reflection;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.Tests;

public class GeoObjectModelTests
{
    /// <summary>An IPaintTo3D that counts what is painted and records display lists to replay them.</summary>
    sealed class CountingPaint : IPaintTo3D, ITransientFrameCache
    {
        /// <summary>
        /// One display list: the painter calls made while it was open, kept as closures that are
        /// run against the painter when the list is replayed.
        /// </summary>
        sealed class Recorded : IPaintTo3DList
        {
            public readonly List<Action<CountingPaint>> Calls = new();
            public string Name { get; set; }
            public void Dispose() { }
        }

        /// <summary>
        /// Set only between OpenList and CloseList; while it is set, Do stores calls instead of
        /// running them, so nothing is counted until the list is replayed.
        /// </summary>
        Recorded recording;
        public int Polylines, Triangles, ListsReplayed;
        public readonly List<Color> Colors = new();
        public readonly List<GeoPoint> PolylinePoints = new();

        /// <summary>
        /// Routes every counted call, so a recorded list adds to Polylines, Triangles and Colors
        /// only when List replays it, and not when it is recorded. The display list test depends on
        /// this when it expects zero counts after Finish.
        /// </summary>
        void Do(Action<CountingPaint> call) { if (recording != null) recording.Calls.Add(call); else call(this); }
        public bool PaintSurfaces => true;
        public bool PaintEdges => true;
        public bool PaintSurfaceEdges { get; set; } = true;
        public bool UseLineWidth { get; set; }
        public bool SelectMode { get; set; }
        public Color SelectColor { get; set; }
        public bool TriangulateText { get; set; } = true;
        public double PixelToWorld => 0.01;
        public void SetColor(Color color, int lockColor = 0) => Do(p => p.Colors.Add(color));
        public void SetLineWidth(LineWidth lineWidth) { }
        public void SetLinePattern(LinePattern pattern, int lockLinePattern = 0) { }
        public void Polyline(params GeoPoint[] points) => Do(p => { p.Polylines++; p.PolylinePoints.AddRange(points); });
        public void Line2D(int sx, int sy, int ex, int ey) { }
        public void Line2D(PointF p1, PointF p2) { }
        public void Points(GeoPoint[] points, float size, PointSymbol pointSymbol) { }
        /// <summary>
        /// Counts triangles, not indices: six indices, for example, add 2.
        /// </summary>
        public void Triangle(GeoPoint[] vertex, GeoVector[] normals, int[] indextriples) => Do(p => p.Triangles += indextriples.Length / 3);
        public void RectangularBitmap(Bitmap bitmap, GeoPoint location, GeoVector directionWidth, GeoVector directionHeight) { }
        public void PreparePointSymbol(PointSymbol pointSymbol) { }
        public void PaintFaces(PaintTo3D.PaintMode paintMode) { }
        public void UseZBuffer(bool use) { }
        public void WriteToZBuffer(bool write) { }
        public void Blending(bool on) { }
        public void PushState() { }
        public void PopState() { }
        /// <summary>
        /// Starts a fresh recording and drops any recording that is still open, so lists recorded
        /// here cannot nest.
        /// </summary>
        public void OpenList(string name = null) => recording = new Recorded { Name = name };
        public IPaintTo3DList CloseList() { Recorded done = recording; recording = null; return done; }
        /// <summary>
        /// The cast means only lists made by this painter can be replayed. The stored closures
        /// change the counters directly rather than going through Do, so a replay is counted even
        /// while another list is being recorded. ListsReplayed goes up once per list, however many
        /// calls the list holds.
        /// </summary>
        public void List(IPaintTo3DList paintThisList) { ListsReplayed++; foreach (var call in ((Recorded)paintThisList).Calls) call(this); }
    }

    /// <summary>
    /// The points are added in the order given, and chain and coordinate dimensions measure in that
    /// order. The dimension line passes through (0,10,0) and runs along X, so texts are expected
    /// above y = 10.
    /// </summary>
    static Dimension Linear(DimensionStyle style, params GeoPoint[] points)
    {
        Dimension dimension = Dimension.Construct();
        dimension.DimType = Dimension.EDimType.DimLinear;
        dimension.DimensionStyle = style;
        foreach (GeoPoint p in points) dimension.AddPoint(p);
        dimension.DimLineRef = new GeoPoint(0, 10, 0);
        dimension.DimLineDirection = GeoVector.XAxis;
        return dimension;
    }

    [Fact]
    public void A_block_reference_moved_and_turned_has_its_extent_and_explodes_into_placed_copies()
    {
        Block block = Block.Construct();
        block.RefPoint = new GeoPoint(1, 0, 0);
        block.Add(Line.MakeLine(new GeoPoint(1, 0, 0), new GeoPoint(11, 0, 0)));
        BlockRef reference = BlockRef.Construct(block);
        // the insertion moves the reference point (1,0) to (5,5)
        reference.Insertion = ModOp.Translate(4, 5, 0);

        // The translation takes the line (1,0)-(11,0) to (5,5)-(15,5), and a quarter turn about Z
        // maps (x,y) to (-y,x), giving (-5,5)-(-5,15). That is why the extent has x = -5 at both
        // ends and y from 5 to 15.
        reference.Modify(ModOp.Rotate(GeoVector.ZAxis, new SweepAngle(Math.PI / 2)));

        BoundingCube extent = reference.GetBoundingCube();
        Assert.Equal(-5, extent.Xmin, 9);
        Assert.Equal(-5, extent.Xmax, 9);
        Assert.Equal(5, extent.Ymin, 9);
        Assert.Equal(15, extent.Ymax, 9);
        Line exploded = Assert.IsType<Line>(Assert.Single(reference.Decompose()));
        Assert.True((exploded.EndPoint | new GeoPoint(-5, 15, 0)) < 1e-9);
        // the definition itself stays where it was
        Assert.True((((Line)block.Child(0)).EndPoint | new GeoPoint(11, 0, 0)) < 1e-9);
    }

    [Fact]
    public void A_linear_dimension_shows_the_measured_distance_rounded_and_scaled_by_its_style()
    {
        DimensionStyle style = new DimensionStyle { Round = 0.1, Scale = 2.0 };
        // Only the X component of the second point counts along the dimension direction, so the
        // distance is 12.34. Scale 2 makes it 24.68 and rounding to 0.1 makes it 24.7. The text
        // sits at the midpoint x = 6.17.
        Dimension dimension = Linear(style, new GeoPoint(0, 0, 0), new GeoPoint(12.34, -3, 0));

        GeoObjectList parts = dimension.Decompose();

        Text text = Assert.Single(parts.OfType<Text>());
        Assert.Equal("24.7", text.TextString);
        // The parts of the dimension are told apart by UserData keys: one line is marked as the
        // dimension line and two as extension lines.
        Assert.Single(parts.OfType<Line>(), l => l.UserData["RalveLin.Dimension.DimensionLine"] != null);
        Assert.Equal(2, parts.OfType<Line>().Count(l => l.UserData["RalveLin.Dimension.ExtensionLine"] != null));
        // the text stands above the middle of the dimension line
        Assert.True(text.Location.y > 10 && Math.Abs(text.Location.x - 6.17) < 1e-9);
    }

    [Fact]
    public void A_models_extent_takes_in_the_text_of_a_dimension()
    {
        Model model = new Model();
        Dimension dimension = Linear(null, GeoPoint.Origin, new GeoPoint(30, 0, 0));
        model.Add(dimension);

        // The text is only a decomposed part of the dimension and is not an object in the model,
        // yet the model extent must still reach at least as high as the text, which lies above the
        // dimension line at y = 10.
        BoundingCube text = Assert.Single(dimension.Decompose().OfType<Text>()).GetBoundingCube();
        Assert.True(model.Extent.Ymax >= text.Ymax && text.Ymax > 10);
    }

    [Fact]
    public void A_chain_dimension_measures_each_step_a_coordinate_dimension_from_the_first_point()
    {
        GeoPoint[] points = { new GeoPoint(0, 0, 0), new GeoPoint(10, 0, 0), new GeoPoint(30, 0, 0) };
        Dimension chain = Linear(null, points);
        Dimension coordinate = Linear(null, points);
        coordinate.DimType = Dimension.EDimType.DimCoord;
        coordinate.SetPrefix(1, "X=");

        // A chain dimension measures consecutive steps, 0→10 and 10→30, giving 10 and 20. A
        // coordinate dimension measures each point from the first, giving 10 and 30, and the
        // prefix set at index 1 lands on the second text.
        Assert.Equal(new[] { "10", "20" }, chain.Decompose().OfType<Text>().Select(t => t.TextString));
        Assert.Equal(new[] { "10", "X=30" }, coordinate.Decompose().OfType<Text>().Select(t => t.TextString));
    }

    [Fact]
    public void Inside_the_display_units_of_an_inch_model_a_dimension_shows_inches()
    {
        Dimension dimension = Linear(null, GeoPoint.Origin, new GeoPoint(50.8, 0, 0));
        Model model = new Model { DisplayLengthUnit = Model.Units.Inches };

        // 50.8 mm is two inches of 25.4 mm. The inch display lasts only while the object returned
        // by UseDisplayUnits is alive; once the using block ends, the same dimension shows 50.8
        // again.
        using (Dimension.UseDisplayUnits(model)) Assert.Equal("2", Assert.Single(dimension.Decompose().OfType<Text>()).TextString);
        Assert.Equal("50.8", Assert.Single(dimension.Decompose().OfType<Text>()).TextString);
    }

    [Fact]
    public void Angle_and_radius_dimensions_show_degrees_and_the_radius()
    {
        Dimension angle = Dimension.Construct();
        angle.DimType = Dimension.EDimType.DimAngle;
        angle.AddPoint(GeoPoint.Origin);
        angle.AddPoint(new GeoPoint(10, 0, 0));
        angle.AddPoint(new GeoPoint(0, 10, 0));
        angle.DimLineRef = new GeoPoint(5, 5, 0);
        Dimension radius = Dimension.Construct();
        radius.DimType = Dimension.EDimType.DimRadius;
        radius.AddPoint(GeoPoint.Origin);
        radius.Radius = 7.5;
        radius.DimLineRef = new GeoPoint(3, 4, 0);

        // The legs run to (10,0) and (0,10), so the angle is 90°. The arc radius is the distance
        // from the vertex to DimLineRef (5,5), which is sqrt(50). The radius dimension takes its
        // text from Radius with an R in front.
        GeoObjectList angleParts = angle.Decompose();

        Assert.Equal("90°", Assert.Single(angleParts.OfType<Text>()).TextString);
        Ellipse arc = Assert.Single(angleParts.OfType<Ellipse>());
        Assert.Equal(Math.Sqrt(50), arc.MajorRadius, 9);
        Assert.Equal(Math.PI / 2, arc.SweepParameter, 9);
        Assert.Equal("R7.5", Assert.Single(radius.Decompose().OfType<Text>()).TextString);
    }

    [Fact]
    public void A_hatch_fills_a_square_around_its_hole_but_not_the_hole()
    {
        Border hole = Border.MakeCircle(new GeoPoint2D(50, 50), 20);
        // Reversing the circle gives it the opposite orientation to the rectangle, so the shape
        // treats it as a hole.
        hole.Reverse();
        Hatch hatch = Hatch.Construct();
        hatch.CompoundShape = new CompoundShape(new SimpleShape(Border.MakeRectangle(0, 100, 0, 100), hole));
        hatch.HatchStyle = new HatchStyleStackBond();

        hatch.Recalc();

        Line[] lines = hatch.Children.OfType<Line>().ToArray();
        Assert.NotEmpty(lines);
        foreach (Line line in lines)
        {
            GeoPoint middle = line.PointAt(0.5);
            Assert.InRange(middle.x, -1e-6, 100 + 1e-6);
            Assert.InRange(middle.y, -1e-6, 100 + 1e-6);
            // Each line's midpoint has to lie inside the square, allowing for rounding, and no
            // closer than 20 to the centre, which means outside the hole.
            Assert.True(Math.Sqrt((middle.x - 50) * (middle.x - 50) + (middle.y - 50) * (middle.y - 50)) >= 20 - 1e-6);
        }
        // the block edge at y = 48 from x = 22 to 42 runs into the hole and stops at its rim
        Assert.Contains(lines, l => Math.Abs(l.StartPoint.y - 48) < 1e-9 && Math.Abs(l.EndPoint.y - 48) < 1e-9 && Math.Abs(Math.Max(l.StartPoint.x, l.EndPoint.x) - (50 - Math.Sqrt(396))) < 1e-6);
    }

    [Fact]
    public void Attributes_are_found_by_name_and_by_layer_colours_resolve_through_the_block_layer()
    {
        Project project = Project.CreateSimpleProject();
        Layer walls = project.LayerList.CreateOrFind("Walls");
        walls.ColorDef = project.ColorList.CreateOrFind("red", Color.Red);
        // CreateOrFind hands back the existing layer for a name it has seen, and Find compares
        // names with case, so "walls" is not found.
        Assert.Same(walls, project.LayerList.CreateOrFind("Walls"));
        Assert.Null(project.LayerList.Find("walls"));

        // a line read from elsewhere carries its own layer object with the same name
        Line line = Line.MakeLine(GeoPoint.Origin, new GeoPoint(1, 0, 0));
        line.Layer = new Layer("Walls");
        // The line's own layer object is swapped for the project layer that has the same name, so
        // both end up as one object.
        line.UpdateAttributes(project);
        Assert.Same(walls, line.Layer);

        // a by-layer line on layer "0" in a block on "Walls" paints in the colour of "Walls"
        Line inBlock = Line.MakeLine(GeoPoint.Origin, new GeoPoint(1, 0, 0));
        inBlock.Layer = project.LayerList.Find("0");
        inBlock.ColorDef = ColorDef.CDfromLayer;
        Block block = Block.Construct();
        block.Layer = walls;
        block.Add(inBlock);
        CountingPaint paint = new CountingPaint();
        block.PaintTo3D(paint);
        // The line's colour comes from its layer, and since the line is on "0" inside a block, the
        // block's layer "Walls" supplies red. That red is the last colour set before the one
        // polyline is drawn.
        Assert.Equal(Color.Red.ToArgb(), paint.Colors.Last().ToArgb());
        Assert.Equal(1, paint.Polylines);
    }

    [Fact]
    public void Display_lists_record_curves_and_texts_by_layer_and_replay_them()
    {
        Type listsType = typeof(IGeoObject).Assembly.GetType("RalveLin.GeoObject.CategorizedDislayLists");
        // The type is created through reflection with non-public binding flags. The arguments are
        // a null model and false.
        ICategorizedDislayLists lists = (ICategorizedDislayLists)Activator.CreateInstance(listsType, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, new object[] { null, false }, null);
        Layer layer = new Layer("A");
        Line line = Line.MakeLine(GeoPoint.Origin, new GeoPoint(10, 0, 0));
        line.Layer = layer;
        Text text = Text.Construct();
        text.Set(2 * GeoVector.XAxis, 2 * GeoVector.YAxis, GeoPoint.Origin, "DejaVu Sans", "o", FontStyle.Regular, Text.AlignMode.Baseline, Text.LineAlignMode.Left);
        text.Layer = layer;
        line.PaintTo3DList(null, lists);
        text.PaintTo3DList(null, lists);
        CountingPaint recorder = new CountingPaint();
        listsType.GetMethod("Finish").Invoke(lists, new object[] { recorder });
        // Finish records the lists into this painter. Because every call made during recording is
        // stored rather than run, nothing is counted here.
        Assert.Equal(0, recorder.Polylines + recorder.Triangles);

        CountingPaint screen = new CountingPaint();
        Func<Layer, bool> allVisible = null;
        // A null filter lets every layer through, so the curve list holding the line is replayed.
        listsType.GetMethod("PaintCurves", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(lists, new object[] { screen, allVisible });
        // This filter rejects layer A, which both objects are on, so the annotation list is not
        // replayed and the counts stay at 1.
        listsType.GetMethod("PaintAnnotations", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(lists, new object[] { screen, (Func<Layer, bool>)(l => l != layer) });
        Assert.Equal(1, screen.ListsReplayed);
        Assert.Equal(1, screen.Polylines);
        listsType.GetMethod("PaintAnnotations", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(lists, new object[] { screen, allVisible });
        Assert.Equal(2, screen.ListsReplayed);
        // Replayed with no filter, the annotation list draws the "o" as triangles, because
        // CountingPaint has TriangulateText on by default.
        Assert.True(screen.Triangles > 0);
    }

    // the first line is given order index 1, the second gets the fallback index (the count so far), also 1
    [Fact]
    public void Two_curves_with_the_same_display_order_index_are_both_painted_and_removable()
    {
        Type listsType = typeof(IGeoObject).Assembly.GetType("RalveLin.GeoObject.CategorizedDislayLists");
        Model model = new Model();
        Line first = Line.MakeLine(GeoPoint.Origin, new GeoPoint(10, 0, 0));
        Line second = Line.MakeLine(new GeoPoint(0, 5, 0), new GeoPoint(10, 5, 0));
        model.Add(first);
        model.Add(second);
        // This time the lists are given a model that already holds both lines.
        ICategorizedDislayLists lists = (ICategorizedDislayLists)Activator.CreateInstance(listsType, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, new object[] { model, false }, null);
        MethodInfo setIndex = listsType.GetMethod("SetCurrentDisplayOrderIndex", BindingFlags.Instance | BindingFlags.NonPublic);
        setIndex.Invoke(lists, new object[] { 1 });
        first.PaintTo3DList(null, lists);
        setIndex.Invoke(lists, new object[] { -1 });
        second.PaintTo3DList(null, lists);
        listsType.GetMethod("Finish").Invoke(lists, new object[] { new CountingPaint() });

        CountingPaint screen = new CountingPaint();
        // Both lines share index 1 and both must be painted; had one replaced the other, only one
        // polyline would be counted.
        listsType.GetMethod("PaintCurvesInDisplayOrder", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(lists, new object[] { screen, null, false });
        Assert.Equal(2, screen.Polylines);
        Assert.True((bool)listsType.GetMethod("TryRemoveObject", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(lists, new object[] { first }));
    }

    [Fact]
    public void The_glyph_of_an_o_is_an_outline_with_a_hole_and_text_is_painted_as_outlines_or_triangles()
    {
        Text text = Text.Construct();
        text.Set(10 * GeoVector.XAxis, 10 * GeoVector.YAxis, new GeoPoint(100, 0, 0), "DejaVu Sans", "o i", FontStyle.Regular, Text.AlignMode.Baseline, Text.LineAlignMode.Left);

        CompoundShape[] shapes = text.GetShapes();

        // The space yields no shape, so "o i" gives two. The "o" is one outline with a hole, and
        // the "i" is two separate outlines, its dot and its stem, which makes four outlines in
        // all.
        Assert.Equal(2, shapes.Length);
        Assert.Equal(1, Assert.Single(shapes[0].SimpleShapes).NumHoles);
        Assert.Equal(2, shapes[1].SimpleShapes.Length);
        Assert.Equal(4, text.GetOutline(true).Count);
        BoundingCube outline = text.GetOutline(true).GetExtent();
        // The text starts at x = 100 and is 10 high. The left edge lies a small bearing to the
        // right of the start, and the bottom of the "o" reaches slightly below the baseline at y =
        // 0.
        Assert.InRange(outline.Xmin, 100, 102);
        Assert.InRange(outline.Ymin, -1, 0.5);
        CountingPaint paint = new CountingPaint { TriangulateText = false };
        text.PaintTo3D(paint);
        // With triangulation off, each of the four outlines is painted as one polyline.
        Assert.Equal(4, paint.Polylines);
    }

    // the glyphs were placed by the font's cell ascent, which is not where the path's layout puts the baseline
    // (IPAGothic: 0.07 of the height apart, the Arial substitute half of it)
    [Fact]
    public void A_text_stands_on_its_baseline_where_the_fonts_cell_ascent_is_not_the_layouts()
    {
        Text text = Text.Construct();
        text.Set(10 * GeoVector.XAxis, 10 * GeoVector.YAxis, GeoPoint.Origin, "IPAGothic", "H", FontStyle.Regular, Text.AlignMode.Baseline, Text.LineAlignMode.Left);

        // At a height of 10, the bottom of the "H" must lie within 0.2 of the baseline.
        Assert.InRange(text.GetOutline(true).GetExtent().Ymin, -0.2, 0.2);
    }

    // multiline texts 100 wide, 5 high (lines 6 apart): a paragraph's first line is placed by the codes after the \P that
    // starts it (before, it took the codes of the paragraph before), its wrapped lines too
    [Fact]
    public void Each_paragraph_of_a_multiline_text_is_drawn_with_its_own_alignment_and_indent()
    {
        (double left, double right) Drawn(string content, int line)
        {
            MText text = MText.Construct();
            text.Font = "DejaVu Sans";
            text.TextSize = 5;
            text.RectangleWidth = 100;
            text.RawContent = content;
            CountingPaint paint = new CountingPaint { TriangulateText = false };
            text.PaintTo3D(paint);
            double[] xs = paint.PolylinePoints.Where(p => p.y < -6.0 * line && p.y > -6.0 * (line + 1)).Select(p => p.x).ToArray();
            return (xs.Min(), xs.Max());
        }

        (double left, double right) centred = Drawn("\\pql;Beta {\\fDejaVu Sans|b1|i0;bold}\\P\\pqc;third row", 1);
        // A line centred in a rectangle 100 wide has its left and right ends adding up to 100,
        // checked to whole units.
        Assert.Equal(100, centred.left + centred.right, 0);
        Assert.InRange(Drawn("\\pql;Beta\\P\\pqr;third row", 1).right, 98, 100);
        Assert.InRange(Drawn("\\pqc;Beta\\P\\pql;third row", 1).left, 0, 1);
        // The indent codes put the first line of the second paragraph about 13 in from the left
        // edge; the range leaves room for the glyph's side bearing.
        Assert.InRange(Drawn("\\pql;Beta\\P\\pxi3,l10;third row", 1).left, 13, 14);
        foreach (int line in new[] { 1, 2 })
        {
            (double left, double right) wrapped = Drawn("\\pql;Beta\\P\\pqc;third row and the fourth one of this centred block", line);
            Assert.Equal(100, wrapped.left + wrapped.right, 0);
        }
    }

    // a multiline text pasted with Windows line ends: each CR LF is one line break, a lone CR still one
    [Fact]
    public void A_multiline_text_with_windows_line_ends_breaks_each_line_once()
    {
        MText text = MText.Construct();
        text.RawContent = "A\r\nB\rC";

        // Each CR LF becomes a single "\n" and so does the lone CR, so there is no empty line
        // between A and B.
        Assert.Equal("A\nB\nC", text.PlainText);
    }

    [Fact]
    public void A_curve_is_picked_near_its_path_not_inside_its_extent_and_lies_where_the_ray_meets_it()
    {
        Ellipse arc = Ellipse.Construct();
        // This is the upper half of a circle of radius 10 around the origin, running from angle 0
        // to π.
        arc.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, GeoPoint.Origin, 10, 0, Math.PI);
        Projection top = Projection.FromTop;

        Assert.True(arc.HitTest(top, new BoundingRect(new GeoPoint2D(0, 10), 0.1, 0.1), false));
        // The point (0,5) lies inside the arc's extent but 5 away from its path, so the arc is not
        // picked there.
        Assert.False(arc.HitTest(top, new BoundingRect(new GeoPoint2D(0, 5), 0.1, 0.1), false));
        // With the last argument true, the arc is hit only when the rectangle holds all of it. The
        // top of the arc is at y = 10, so a rectangle ending at 9.9 fails and one ending at 11
        // succeeds.
        Assert.False(arc.HitTest(top, new BoundingRect(-11, -1, 11, 9.9), true));
        Assert.True(arc.HitTest(top, new BoundingRect(-11, -1, 11, 11), true));
        BoundingCube cube = new BoundingCube(new GeoPoint(10, 0, 0), 0.01);
        Assert.True(arc.HitTest(ref cube, 0));
        // A ray going down from z = 7 meets the arc at (0,10,0) after 7 units. A ray above (0,5)
        // never meets the arc, and that miss is reported as double.MaxValue.
        Assert.Equal(7, arc.Position(new GeoPoint(0, 10, 7), -GeoVector.ZAxis, 0.01), 6);
        Assert.Equal(double.MaxValue, arc.Position(new GeoPoint(0, 5, 7), -GeoVector.ZAxis, 0.01));
    }

    [Fact]
    public void The_mouse_snaps_to_a_point_object_or_a_measured_point_of_a_dimension_within_its_distance()
    {
        RalveLin.GeoObject.Point point = RalveLin.GeoObject.Point.Construct();
        point.Location = new GeoPoint(5, -20, 0);
        Dimension dimension = Linear(null, GeoPoint.Origin, new GeoPoint(30, 0, 0));
        SnapPointFinder finder = new SnapPointFinder();

        // From the top, the mouse at (28,1) lies about 2.2 from the dimension's measured point
        // (30,0), which is within the distance of 5. The point object is checked first but is too
        // far away to win.
        finder.Init(new System.Drawing.Point(28, 1), Projection.FromTop, SnapPointFinder.SnapModes.SNAP_POINT, 5);
        point.FindSnapPoint(finder);
        dimension.FindSnapPoint(finder);
        Assert.Same(dimension, finder.SnapObject);
        Assert.True((finder.SnapPoint | new GeoPoint(30, 0, 0)) < 1e-9);

        // Here the mouse is near the point object at (5,-20); this only works with the screen's y
        // running opposite to world y. The object within range wins even though the dimension is
        // checked first.
        finder.Init(new System.Drawing.Point(6, 19), Projection.FromTop, SnapPointFinder.SnapModes.SNAP_POINT, 5);
        dimension.FindSnapPoint(finder);
        point.FindSnapPoint(finder);
        Assert.Same(point, finder.SnapObject);
        // Nothing lies within 5 of (15,5), so the finder reports that it did not snap.
        finder.Init(new System.Drawing.Point(15, 5), Projection.FromTop, SnapPointFinder.SnapModes.SNAP_POINT, 5);
        dimension.FindSnapPoint(finder);
        Assert.Equal(SnapPointFinder.DidSnapModes.DidNotSnap, finder.DidSnap);
    }
}
