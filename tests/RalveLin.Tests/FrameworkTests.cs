using System.Drawing;
using Point = System.Drawing.Point;
using RalveLin;
using RalveLin.GeoObject;
using System.Collections.Generic;
using System.IO;
using Path = System.IO.Path;
using RalveLin.UserInterface;
using MouseButtons = RalveLin.Substitutes.MouseButtons;
using MouseEventArgs = RalveLin.Substitutes.MouseEventArgs;

namespace RalveLin.Tests;

/// <summary>
/// Drives a frame without a screen: a canvas stand-in that only has a size, a model view from the top
/// with one world unit per pixel and the origin at pixel (100, 100), mouse input as the canvas passes it on.
/// </summary>
public class FrameworkTests
{
    sealed class FrameWithControlCenter : FrameImpl
    {
        public readonly ScreenlessControlCenter Explorer = new();
        public FileDialogs Dialogs;
        public FrameWithControlCenter(Project project) : base(project) { }
        public override IControlCenter ControlCenter => Explorer;
        public override IUIService UIService => Dialogs;
    }

    /// <summary>The user's side of the file dialogs: answers each with <see cref="FileName"/> and keeps the titles and filters
    /// that it was shown with; any other question is a failure of the test.</summary>
    sealed class FileDialogs : IUIService
    {
        public string FileName;
        public readonly List<(string title, string filter)> Shown = new();
        public Substitutes.DialogResult ShowSaveFileDlg(string id, string title, string filter, ref int filterIndex, ref string fileName)
        {
            Shown.Add((title, filter));
            fileName = FileName;
            return Substitutes.DialogResult.OK;
        }
        public Substitutes.DialogResult ShowOpenFileDlg(string id, string title, string filter, ref int filterIndex, out string fileName)
        {
            Shown.Add((title, filter));
            fileName = FileName;
            return Substitutes.DialogResult.OK;
        }
        public Substitutes.DialogResult ShowMessageBox(string text, string caption, Substitutes.MessageBoxButtons buttons) => throw new InvalidOperationException(caption + ": " + text);
        public void ShowProgressBar(bool show, double percent, string title) { }
        public void ShowCancellableProgress(string title, Action cancel) { }
        public bool ShowPartsListDialog(PartsListDialogData data) => throw new NotSupportedException();
        public bool ShowBlockAttributeValuesDialog(string blockName, IList<BlockAttributePromptValue> values) => throw new NotSupportedException();
        public bool ShowGeometricToleranceDialog(GeometricToleranceData data) => throw new NotSupportedException();
        public bool ShowSurfaceFinishDialog(SurfaceFinishData data) => throw new NotSupportedException();
        /// <summary>Answers the closed contour check; Asked runs while it is asked.</summary>
        public ClosedContourDialogChoice Answer;
        public Action Asked;
        public string AskedText;
        public ClosedContourDialogChoice ShowClosedContourDialog(string text, string caption) { AskedText = text; Asked?.Invoke(); return Answer; }
        public void ShowMTextEditor(IView view, MText mText, Action<string> commit, Action cancel) => throw new NotSupportedException();
        public IPaintTo3D CreatePaintInterface(Bitmap paintToBitmap, double precision) => throw new NotSupportedException();
        public Substitutes.Keys ModifierKeys => Substitutes.Keys.None;
        public Point CurrentMousePosition => Point.Empty;
        /// <summary>What waits for the program to be idle; the test calls it where the program would be idle.</summary>
        public EventHandler Idle;
        public event EventHandler ApplicationIdle { add { Idle += value; } remove { Idle -= value; } }
    }

    /// <summary>A file dialog's filter is pairs of a text and its patterns, all split by '|'.</summary>
    static void AssertFilterPairs(string filter)
    {
        Assert.Contains("*.jdc", filter);
        Assert.Equal(0, filter.Split('|').Length % 2);
    }

    static (FrameImpl frame, ModelView view) Frame(FrameImpl frame = null)
    {
        Project project = frame?.Project ?? Project.CreateSimpleProject();
        frame ??= new FrameImpl(project);
        Projection projection = new Projection(Projection.StandardProjection.FromTop);
        projection.SetPlacement(1.0, 100.0, 100.0);
        ModelView view = new ModelView(project, new ProjectedModel(project.GetActiveModel(), projection));
        view.Connect(new ScreenlessCanvas(frame));
        frame.AddView(view);
        return (frame, view);
    }

    // world (x, y) is at pixel (100 + x, 100 - y)
    static void Click(IView view, double x, double y)
    {
        MouseEventArgs e = new MouseEventArgs(MouseButtons.Left, 1, (int)Math.Round(100 + x), (int)Math.Round(100 - y), 0);
        view.OnMouseMove(new MouseEventArgs(MouseButtons.None, 0, e.X, e.Y, 0));
        view.OnMouseDown(e);
        view.OnMouseUp(e);
    }

    [Fact]
    public void The_line_command_makes_one_line_from_two_clicks_as_one_undo_step()
    {
        (FrameImpl frame, ModelView view) = Frame();

        Assert.True(frame.OnCommand("MenuId.Constr.Line.TwoPoints"));
        Click(view, 10, 20);
        Click(view, 60, 20);

        Line line = Assert.IsType<Line>(Assert.Single(view.Model.AllObjects));
        Assert.True(Precision.IsEqual(new GeoPoint(10, 20, 0), line.StartPoint));
        Assert.True(Precision.IsEqual(new GeoPoint(60, 20, 0), line.EndPoint));
        Assert.IsType<Actions.SelectObjectsAction>(frame.ActiveAction);
        Assert.True(frame.OnCommand("MenuId.Edit.Undo"));
        Assert.Empty(view.Model.AllObjects);
        Assert.False(frame.Project.Undo.CanUndo());
    }

    [Fact]
    public void A_second_point_on_the_first_is_refused_and_the_line_waits_for_a_real_end_point()
    {
        (FrameImpl frame, ModelView view) = Frame();

        frame.OnCommand("MenuId.Constr.Line.TwoPoints");
        Click(view, 10, 20);
        Click(view, 10, 20);

        Assert.Empty(view.Model.AllObjects);
        Assert.Equal("Constr.Line.TwoPoints", frame.ActiveAction.GetID());
        Click(view, 10, 50);
        Assert.Single(view.Model.AllObjects);
    }

    [Fact]
    public void A_click_near_an_end_point_snaps_onto_it()
    {
        (FrameImpl frame, ModelView view) = Frame();
        using (frame.Project.Undo.UndoFrame) view.Model.Add(Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(50, 0, 0)));
        frame.SnapMode = SnapPointFinder.SnapModes.SNAP_POINT;

        frame.OnCommand("MenuId.Constr.Line.TwoPoints");
        Click(view, 52, 3);
        Click(view, 50, 40);

        Line line = view.Model.AllObjects.OfType<Line>().Last();
        Assert.True(Precision.IsEqual(new GeoPoint(50, 0, 0), line.StartPoint));
        Assert.Equal(SnapPointFinder.DidSnapModes.DidNotSnap, view.LastSnapMode);
    }

    static Ellipse Circle(double x, double y, double r)
    {
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(x, y, 0), r);
        return circle;
    }

    /// <summary>Draws a line from the first click to the second with only <paramref name="mode"/> on; its end point.</summary>
    static GeoPoint LineEnd(FrameImpl frame, ModelView view, SnapPointFinder.SnapModes mode, double x1, double y1, double x2, double y2)
    {
        frame.SnapMode = mode;
        frame.OnCommand("MenuId.Constr.Line.TwoPoints");
        Click(view, x1, y1);
        Click(view, x2, y2);
        return view.Model.AllObjects.OfType<Line>().Last().EndPoint;
    }

    [Fact]
    public void The_tangent_snap_ends_the_line_where_it_touches_the_circle()
    {
        (FrameImpl frame, ModelView view) = Frame();
        using (frame.Project.Undo.UndoFrame) view.Model.Add(Circle(100, -50, 50));

        GeoPoint end = LineEnd(frame, view, SnapPointFinder.SnapModes.TANGENT, -50, -50, 85, -1);

        Assert.True(Precision.IsEqual(new GeoPoint(100 - 50 / 3.0, -50 + 100 * Math.Sqrt(2) / 3, 0), end));
    }

    [Fact]
    public void The_intersection_snap_takes_the_crossing_of_two_lines_and_of_a_line_and_a_circle()
    {
        (FrameImpl frame, ModelView view) = Frame();
        using (frame.Project.Undo.UndoFrame) view.Model.Add(new GeoObjectList(Line.TwoPoints(new GeoPoint(0, -50, 0), new GeoPoint(200, -50, 0)), Line.TwoPoints(new GeoPoint(50, -100, 0), new GeoPoint(50, 0, 0)), Circle(150, -50, 30)));

        Assert.True(Precision.IsEqual(new GeoPoint(50, -50, 0), LineEnd(frame, view, SnapPointFinder.SnapModes.IN, 0, 50, 52, -48)));
        Assert.True(Precision.IsEqual(new GeoPoint(120, -50, 0), LineEnd(frame, view, SnapPointFinder.SnapModes.IN, 0, 50, 122, -47)));
    }

    [Fact]
    public void The_middle_snap_of_an_arc_and_a_circle_is_exact()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Ellipse half = Ellipse.Construct(), quarter = Ellipse.Construct();
        half.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, new GeoPoint(100, -50, 0), 70, 0, Math.PI);
        quarter.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, new GeoPoint(200, -150, 0), 40, 0, Math.PI / 2);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(new GeoObjectList(half, quarter, Circle(-20, -100, 40)));

        Assert.True((LineEnd(frame, view, SnapPointFinder.SnapModes.CENTER, 0, 80, 101, 21) | new GeoPoint(100, 20, 0)) < 1e-9);
        Assert.True((LineEnd(frame, view, SnapPointFinder.SnapModes.CENTER, 0, 80, 229, -121) | new GeoPoint(200 + 20 * Math.Sqrt(2), -150 + 20 * Math.Sqrt(2), 0)) < 1e-9);
        Assert.True((LineEnd(frame, view, SnapPointFinder.SnapModes.CENTER, 0, 80, -59, -99) | new GeoPoint(-60, -100, 0)) < 1e-9);
    }

    // Section curves to XY plane while the live section is on: once the plane is toggled off nothing cuts the drawing,
    // the plane is the only section plane and the 2D block lies on the plane's layer in its colour
    [Fact]
    public void Section_curves_made_while_the_live_section_is_on_are_no_section_plane()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Block plane = RalveLin.Attribute.SectionPlaneManager.Create(new Plane(new GeoPoint(50, -50, 20), GeoVector.XAxis, GeoVector.YAxis), 120, 120);
        frame.Project.SetDefaults(plane);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(new GeoObjectList(Make3D.MakeBox(new GeoPoint(0, -100, 0), 100 * GeoVector.XAxis, 100 * GeoVector.YAxis, 50 * GeoVector.ZAxis), plane));
        frame.SelectedObjects = new GeoObjectList(plane);
        frame.OnCommand("MenuId.SectionPlane.Live");
        frame.OnCommand("MenuId.SectionPlane.Generate2D");
        Click(view, 150, 50);
        frame.SelectedObjects = new GeoObjectList(plane);
        frame.OnCommand("MenuId.SectionPlane.Live");

        Block section2D = view.Model.OfType<Block>().Single(block => block.Name == "断面2D");
        Assert.Equal(new[] { plane }, view.Model.OfType<Block>().Where(RalveLin.Attribute.SectionPlaneManager.IsMarker));
        Assert.False(RalveLin.Attribute.SectionPlaneManager.TryGetLivePlane(view.Model, out _));
        Assert.True(section2D.Layer == plane.Layer && section2D.ColorDef == plane.ColorDef && section2D.Count > 0);
    }

    /// <summary>A frame showing a box 100 × 100 × 50 at the origin in an isometric view.</summary>
    static (FrameImpl frame, ModelView view) BoxInIsometricView()
    {
        (FrameImpl frame, ModelView view) = Frame();
        view.Projection.SetDirection(new GeoVector(-1, 1, -1), GeoVector.ZAxis);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 100 * GeoVector.YAxis, 50 * GeoVector.ZAxis));
        return (frame, view);
    }

    [Fact]
    public void The_surface_snap_takes_the_point_of_the_top_face_under_the_mouse()
    {
        (FrameImpl frame, ModelView view) = BoxInIsometricView();
        PointF mouse = view.Projection.ProjectF(new GeoPoint(50, 50, 50));

        GeoPoint end = LineEnd(frame, view, SnapPointFinder.SnapModes.SURFACE, 280, -180, mouse.X - 100, 100 - mouse.Y);

        Assert.Equal(50, end.z, 6);
        Assert.True((end | new GeoPoint(50, 50, 50)) < 2);
    }

    [Fact]
    public void The_end_point_snap_catches_a_corner_of_a_solid()
    {
        (FrameImpl frame, ModelView view) = BoxInIsometricView();
        PointF corner = view.Projection.ProjectF(new GeoPoint(0, 0, 50));

        GeoPoint end = LineEnd(frame, view, SnapPointFinder.SnapModes.SNAP_POINT, 280, -180, corner.X - 98, 100 - corner.Y);

        Assert.True(Precision.IsEqual(new GeoPoint(0, 0, 50), end));
    }

    [Fact]
    public void An_unknown_command_is_not_handled_and_an_action_command_replaces_the_running_action()
    {
        (FrameImpl frame, _) = Frame();

        Assert.False(frame.OnCommand("MenuId.No.Such.Command"));
        frame.OnCommand("MenuId.Constr.Line.TwoPoints");
        frame.OnCommand("MenuId.Constr.Circle.CenterRadius");
        Assert.Equal(2, frame.Actions.Length);
        Assert.Equal("Constr.Circle.CenterRadius", frame.ActiveAction.GetID());
        Assert.True(frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Escape)));
        Assert.IsType<Actions.SelectObjectsAction>(frame.ActiveAction);
    }

    [Fact]
    public void Coordinates_typed_into_the_action_page_give_the_points_like_clicks()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);

        frame.OnCommand("MenuId.Constr.Line.TwoPoints");
        List<IPropertyEntry> entries = withExplorer.Explorer.Pages["Action"].Entries;
        Assert.Equal(2, entries.Count);
        entries[0].EndEdit(false, true, "1; 2; 0");
        entries[1].EndEdit(false, true, "1; 2; 0");
        Assert.Empty(view.Model.AllObjects);
        entries[1].EndEdit(false, true, "4; 6; 0");

        Line line = Assert.IsType<Line>(Assert.Single(view.Model.AllObjects));
        Assert.Equal(5.0, line.Length, 9);
        Assert.Empty(entries);
    }

    [Fact]
    public void Trimming_removes_the_piece_between_the_neighbouring_crossings()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Line trimmed = Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(90, 0, 0));
        using (frame.Project.Undo.UndoFrame)
        {
            view.Model.Add(trimmed);
            view.Model.Add(Line.TwoPoints(new GeoPoint(30, -20, 0), new GeoPoint(30, 20, 0)));
            view.Model.Add(Line.TwoPoints(new GeoPoint(60, -20, 0), new GeoPoint(60, 20, 0)));
        }
        frame.SnapMode = 0;

        frame.OnCommand("MenuId.Trim");
        Click(view, 45, 0);

        Line[] horizontal = view.Model.AllObjects.OfType<Line>().Where(l => Math.Abs(l.StartPoint.y) < 1e-9 && Math.Abs(l.EndPoint.y) < 1e-9).ToArray();
        Assert.Equal(2, horizontal.Length);
        Assert.Equal(60.0, horizontal.Sum(l => l.Length), 6);
        Assert.DoesNotContain(trimmed, view.Model.AllObjects);
        Assert.Equal("Trim", frame.ActiveAction.GetID());
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Contains(trimmed, view.Model.AllObjects);
    }

    // a click 4 mm from a corner, both lines in the pick square: the line under the mouse is cut, not the one drawn first
    [Fact]
    public void Trimming_beside_a_corner_cuts_the_line_under_the_mouse()
    {
        (FrameImpl frame, ModelView view) = Frame();
        using (frame.Project.Undo.UndoFrame)
        {
            view.Model.Add(Line.TwoPoints(new GeoPoint(20, 0, 0), new GeoPoint(20, -40, 0)));
            view.Model.Add(Line.TwoPoints(new GeoPoint(-20, 0, 0), new GeoPoint(20, 0, 0)));
            view.Model.Add(Line.TwoPoints(new GeoPoint(0, 10, 0), new GeoPoint(0, -10, 0)));
        }
        frame.SnapMode = 0;
        frame.OnCommand("MenuId.Trim");
        Click(view, 16, 0);
        Assert.Equal(new[] { 20.0, 20.0, 40.0 }, view.Model.AllObjects.OfType<Line>().Select(l => Math.Round(l.Length, 6)).OrderBy(l => l));
    }

    // a click on a block's line, a line 3 mm beside it drawn after: the block is taken as before; of objects as near only
    // the curves are ordered by their distance to the mouse
    [Fact]
    public void A_click_on_a_block_beside_a_line_drawn_after_it_selects_the_block()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Block block = Block.Construct();
        block.Add(Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(40, 0, 0)));
        using (frame.Project.Undo.UndoFrame)
        {
            view.Model.Add(block);
            view.Model.Add(Line.TwoPoints(new GeoPoint(0, -3, 0), new GeoPoint(40, -3, 0)));
        }
        Click(view, 20, 0);
        Assert.Same(block, Assert.Single(frame.SelectedObjects));
    }

    // a line trimmed at a crossing line: the view is painted again once the piece is off, while the command waits for the
    // next click; undo paints the whole line back
    [Fact]
    public void A_trim_is_painted_right_after_its_click_while_the_command_goes_on()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Line trimmed = Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(90, 0, 0));
        using (frame.Project.Undo.UndoFrame)
        {
            view.Model.Add(trimmed);
            view.Model.Add(Line.TwoPoints(new GeoPoint(30, -20, 0), new GeoPoint(30, 20, 0)));
        }
        frame.SnapMode = 0;
        bool paintedWhole = true;
        ((ScreenlessCanvas)view.Canvas).Invalidated = () => paintedWhole = view.Model.AllObjects.Contains(trimmed);

        frame.OnCommand("MenuId.Trim");
        Click(view, 60, 0);
        Assert.False(paintedWhole);
        Assert.Equal("Trim", frame.ActiveAction.GetID());
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.True(paintedWhole);
    }

    // a circle cut by the line x 30 (crossings at ±53.13°): each click leaves the rest as one arc, also where the clicked
    // piece holds the circle's start point (0°)
    [Fact]
    public void Trimming_a_circle_leaves_one_arc_between_the_crossings()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(Plane.XYPlane, GeoPoint.Origin, 50);
        using (frame.Project.Undo.UndoFrame)
        {
            view.Model.Add(circle);
            view.Model.Add(Line.TwoPoints(new GeoPoint(30, -70, 0), new GeoPoint(30, 70, 0)));
        }
        frame.SnapMode = 0;
        frame.OnCommand("MenuId.Trim");
        double crossing = Math.Atan2(40, 30);

        Click(view, 49, -10);
        Ellipse left = Assert.Single(view.Model.AllObjects.OfType<Ellipse>());
        Assert.Equal(50 * (2 * Math.PI - 2 * crossing), left.Length, 6);
        Assert.True((left.PointAt(0.5) | new GeoPoint(-50, 0, 0)) < 1e-6);
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Contains(circle, view.Model.AllObjects);

        frame.OnCommand("MenuId.Trim");
        Click(view, -49, -10);
        Ellipse right = Assert.Single(view.Model.AllObjects.OfType<Ellipse>());
        Assert.Equal(50 * 2 * crossing, right.Length, 6);
        Assert.True((right.PointAt(0.5) | new GeoPoint(50, 0, 0)) < 1e-6);
    }

    [Fact]
    public void A_rectangle_dragged_to_the_right_selects_what_is_inside_dragged_to_the_left_what_it_touches()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Line inside = Line.TwoPoints(new GeoPoint(10, 10, 0), new GeoPoint(20, 10, 0));
        Line across = Line.TwoPoints(new GeoPoint(10, 20, 0), new GeoPoint(80, 20, 0));
        using (frame.Project.Undo.UndoFrame) { view.Model.Add(inside); view.Model.Add(across); }

        Drag(view, 0, 30, 40, 0);
        Assert.Equal(new IGeoObject[] { inside }, frame.SelectedObjects.ToArray());
        Drag(view, 40, 30, 0, 0);
        Assert.Equal(2, frame.SelectedObjects.Count);
    }

    // a line on the locked layer LK is left out by a click, a window, a crossing and select all; unlocked, a click selects it
    [Fact]
    public void Objects_on_a_locked_layer_are_not_selected()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Line locked = Line.TwoPoints(new GeoPoint(10, 10, 0), new GeoPoint(20, 10, 0));
        Line free = Line.TwoPoints(new GeoPoint(10, 20, 0), new GeoPoint(20, 20, 0));
        locked.Layer = frame.Project.LayerList.CreateOrFind("LK");
        locked.Layer.Locked = true;
        using (frame.Project.Undo.UndoFrame) { view.Model.Add(locked); view.Model.Add(free); }

        Click(view, 15, 10);
        Assert.Empty(frame.SelectedObjects);
        Drag(view, 0, 30, 40, 0);
        Assert.Equal(new IGeoObject[] { free }, frame.SelectedObjects.ToArray());
        Drag(view, 40, 30, 15, 0);
        Assert.Equal(new IGeoObject[] { free }, frame.SelectedObjects.ToArray());
        frame.OnCommand("MenuId.Edit.SelectAll");
        Assert.Equal(new IGeoObject[] { free }, frame.SelectedObjects.ToArray());
        locked.Layer.Locked = false;
        Click(view, 15, 10);
        Assert.Equal(new IGeoObject[] { locked }, frame.SelectedObjects.ToArray());
    }

    static void Drag(IView view, double x0, double y0, double x1, double y1)
    {
        MouseEventArgs Args(MouseButtons b, double x, double y) => new MouseEventArgs(b, 1, (int)Math.Round(100 + x), (int)Math.Round(100 - y), 0);
        view.OnMouseDown(Args(MouseButtons.Left, x0, y0));
        view.OnMouseMove(Args(MouseButtons.Left, x1, y1));
        view.OnMouseUp(Args(MouseButtons.Left, x1, y1));
    }

    [Fact]
    public void Clothoid_lines_put_cross_sections_every_interval_along_the_picked_clothoid()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        Clothoid clothoid = Clothoid.Construct();
        clothoid.SetData(new GeoPoint(0, 0, 0), GeoVector.XAxis, GeoVector.YAxis, 60, 0, 50);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(clothoid);
        frame.SnapMode = 0;

        frame.OnCommand("MenuId.Constr.Clothoid.Lines");
        List<IPropertyEntry> entries = withExplorer.Explorer.Pages["Action"].Entries;
        entries[2].EndEdit(false, true, "10");
        entries[3].EndEdit(false, true, "10");
        entries[4].EndEdit(false, true, "10");
        Click(view, 0, 0);

        Line[] lines = view.Model.AllObjects.OfType<Line>().ToArray();
        Assert.Equal(6, lines.Length);
        Assert.True(Precision.IsEqual(new GeoPoint(0, -10, 0), lines[0].StartPoint));
        Assert.True(Precision.IsEqual(new GeoPoint(0, 10, 0), lines[0].EndPoint));
        Assert.True(Precision.IsEqual(clothoid.EndPoint, lines[5].PointAt(0.5)));
    }

    // a triangle A (100,-600), B (500,-600), C (300,-253.59): sides AB and AC clicked, then the point (350,-600) on AB where the
    // circle (r 144.338) touches it; the arc runs from there to the contact on AC, 120 degrees inside the corner
    [Fact]
    public void An_arc_by_two_tangents_and_a_point_runs_from_one_contact_to_the_other()
    {
        (FrameImpl frame, ModelView view) = Frame();
        GeoPoint a = new(100, -600, 0), b = new(500, -600, 0), c = new(300, -600 + 200 * Math.Sqrt(3), 0);
        using (frame.Project.Undo.UndoFrame) { view.Model.Add(Line.TwoPoints(a, b)); view.Model.Add(Line.TwoPoints(a, c)); view.Model.Add(Line.TwoPoints(b, c)); }
        frame.SnapMode = 0;

        Assert.True(frame.OnCommand("MenuId.Constr.Arc.TwoTangentsPoint"));
        Click(view, 200, -600);
        Click(view, 150, -513);
        Click(view, 350, -600);

        Ellipse arc = Assert.Single(view.Model.AllObjects.OfType<Ellipse>());
        Assert.Equal(144.338, arc.Radius, 2);
        Assert.True(Precision.IsEqual(new GeoPoint(350, -600, 0), arc.StartPoint));
        Assert.True((arc.EndPoint | new GeoPoint(225, -383.494, 0)) < 1e-3);
        Assert.Equal(120.0, Math.Abs(arc.SweepParameter) * 180 / Math.PI, 3);
    }

    // the radius typed before the two lines are picked is kept and used: the circle of radius 15 in the corner they make;
    // a parallel line 20 away, between which and the first no such circle fits, is refused as the second curve;
    // before that the mouse, with the focus on the radius (Tab, Tab), gives it nothing while no curve is picked
    [Fact]
    public void A_radius_typed_before_the_two_tangent_curves_are_picked_is_used_for_the_circle()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        GeoPoint[] ends = { new(0, 0, 0), new(100, 0, 0), new(0, 0, 0), new(0, 100, 0), new(0, 20, 0), new(100, 20, 0) };
        using (frame.Project.Undo.UndoFrame) for (int i = 0; i < ends.Length; i += 2) view.Model.Add(Line.TwoPoints(ends[i], ends[i + 1]));
        frame.SnapMode = 0;

        Assert.True(frame.OnCommand("MenuId.Constr.Circle.TwoTangentsRadius"));
        IPropertyEntry radius = withExplorer.Explorer.Pages["Action"].Entries[2];
        string shown = radius.Value;
        for (int i = 0; i < 2; i++) frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Tab));
        Click(view, 60, 60);
        Assert.Equal(shown, radius.Value);
        radius.EndEdit(false, true, "15");
        Assert.Equal(15.0, double.Parse(radius.Value), 6);
        Click(view, 60, 0);
        Click(view, 60, 20);
        Assert.Empty(view.Model.AllObjects.OfType<Ellipse>());
        Click(view, 0, 60);

        Ellipse circle = Assert.Single(view.Model.AllObjects.OfType<Ellipse>());
        Assert.Equal(15.0, circle.Radius, 6);
        Assert.True(Precision.IsEqual(new GeoPoint(15, 15, 0), circle.Center));
    }

    // a closed 50 x 50 square of four lines (one undo step), clicked with snapping off
    static void SquareOfLines(FrameImpl frame, ModelView view)
    {
        GeoPoint[] corners = { new(0, 0, 0), new(50, 0, 0), new(50, 50, 0), new(0, 50, 0) };
        using (frame.Project.Undo.UndoFrame) for (int i = 0; i < 4; i++) view.Model.Add(Line.TwoPoints(corners[i], corners[(i + 1) % 4]));
        frame.SnapMode = 0;
    }

    // a closed square of four lines clicked inside with the hatch command: the view is painted again once the hatch is in
    // the model, while the command waits for the next click
    [Fact]
    public void A_hatch_is_painted_right_after_its_click_while_the_command_goes_on()
    {
        (FrameImpl frame, ModelView view) = Frame();
        SquareOfLines(frame, view);
        int paintedWith = 0;
        ((ScreenlessCanvas)view.Canvas).Invalidated = () => paintedWith = view.Model.Count;

        Assert.True(frame.OnCommand("MenuId.Constr.Hatch.Inside"));
        Click(view, 25, 25);

        Assert.Single(view.Model.AllObjects.OfType<Hatch>());
        Assert.Equal(5, paintedWith);
        Assert.Equal("Constr.Hatch.Inside", frame.ActiveAction.GetID());
    }

    // a circle touching the square's top side from inside: a click in it hatches the circle, a click beside it the square
    // without the circle (at the touching point the side goes on straight, the circle bends away)
    [Fact]
    public void Hatch_by_a_click_beside_a_circle_touching_a_side_fills_the_square_without_the_circle()
    {
        (FrameImpl frame, ModelView view) = Frame();
        SquareOfLines(frame, view);
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(25, 35, 0), 15);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(circle);

        frame.OnCommand("MenuId.Constr.Hatch.Inside");
        Click(view, 25, 35);
        Click(view, 5, 5);

        double[] areas = view.Model.AllObjects.OfType<Hatch>().Select(h => Math.Round(h.CompoundShape.Area, 6)).ToArray();
        Assert.Equal(new[] { Math.Round(Math.PI * 225, 6), Math.Round(2500 - Math.PI * 225, 6) }, areas);
    }

    // Hatch (with holes) in the square around a circle r 8 holding a circle r 4: a click beside them leaves the ring between
    // them open and fills the inner disk again; a click in the ring fills the ring alone
    [Fact]
    public void Hatch_with_holes_leaves_the_hole_open_and_fills_the_part_inside_it()
    {
        (FrameImpl frame, ModelView view) = Frame();
        SquareOfLines(frame, view);
        foreach (double r in new[] { 8.0, 4.0 })
        {
            Ellipse circle = Ellipse.Construct();
            circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(25, 25, 0), r);
            using (frame.Project.Undo.UndoFrame) view.Model.Add(circle);
        }

        frame.OnCommand("MenuId.Constr.Hatch.WithHoles");
        Click(view, 5, 5);
        Click(view, 25, 31);

        double[] areas = view.Model.AllObjects.OfType<Hatch>().Select(h => Math.Round(h.CompoundShape.Area, 6)).ToArray();
        Assert.Equal(new[] { Math.Round(2500 - Math.PI * 48, 6), Math.Round(Math.PI * 48, 6) }, areas);
    }

    // Hatch (with holes) in the square around circles r 8, 4, 2 and 1: islands in islands alternate, the ring between
    // r 4 and r 2 and the r 1 disk are filled again, the ring between r 2 and r 1 stays open
    [Fact]
    public void Hatch_with_holes_alternates_islands_in_islands()
    {
        (FrameImpl frame, ModelView view) = Frame();
        SquareOfLines(frame, view);
        foreach (double r in new[] { 8.0, 4.0, 2.0, 1.0 })
        {
            Ellipse circle = Ellipse.Construct();
            circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(25, 25, 0), r);
            using (frame.Project.Undo.UndoFrame) view.Model.Add(circle);
        }

        frame.OnCommand("MenuId.Constr.Hatch.WithHoles");
        Click(view, 5, 5);

        Assert.Equal(Math.Round(2500 - Math.PI * 51, 6), Math.Round(view.Model.AllObjects.OfType<Hatch>().Single().CompoundShape.Area, 6));
    }

    // Boundary keeps the region's lines and arc as they are: three lines closed by a half circle, a closed polyline rectangle,
    // and the cap of a circle cut by a line, the cap holding the circle's start point
    [Fact]
    public void A_boundary_keeps_the_lines_and_arcs_of_its_region()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Ellipse arc = Ellipse.Construct(), circle = Ellipse.Construct();
        arc.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, new GeoPoint(100, 0, 0), 50, Math.PI / 2, -Math.PI);
        circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(220, -100, 0), 40);
        using (frame.Project.Undo.UndoFrame)
        {
            view.Model.Add(Line.TwoPoints(new GeoPoint(0, 50, 0), new GeoPoint(100, 50, 0)));
            view.Model.Add(Line.TwoPoints(new GeoPoint(100, -50, 0), new GeoPoint(0, -50, 0)));
            view.Model.Add(Line.TwoPoints(new GeoPoint(0, -50, 0), new GeoPoint(0, 50, 0)));
            view.Model.Add(arc);
            view.Model.Add(Polyline.FromPoints(new[] { new GeoPoint(0, -150, 0), new GeoPoint(100, -150, 0), new GeoPoint(100, -100, 0), new GeoPoint(0, -100, 0) }, true));
            view.Model.Add(circle);
            view.Model.Add(Line.TwoPoints(new GeoPoint(240, -150, 0), new GeoPoint(240, -50, 0)));
        }
        frame.SnapMode = 0;

        frame.OnCommand("MenuId.Constr.Boundary");
        Click(view, 50, 0);
        Click(view, 50, -125);
        Click(view, 250, -100);
        frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Escape));

        ICurve[][] parts = view.Model.AllObjects.OfType<GeoObject.Path>().Select(p => p.Curves).ToArray();
        Assert.Equal(3, parts.Length);
        Assert.Equal(3, parts[0].OfType<Line>().Count());
        Ellipse side = Assert.Single(parts[0].OfType<Ellipse>());
        Assert.True(side.IsCircle && (side.Center | arc.Center) < 1e-6 && Math.Abs(side.Radius - 50) < 1e-6);
        Assert.Equal(4, parts[0].Length);
        Assert.All(parts[1].SelectMany(c => c is Polyline pl ? pl.Vertices : new[] { c.StartPoint, c.EndPoint }), p => Assert.True(p.x % 100 == 0 && (p.y == -150 || p.y == -100)));
        Assert.Single(parts[2].OfType<Ellipse>());
        Assert.Equal(2, parts[2].Length);
    }

    // the hatch's content made when it is first drawn is no undo step of its own
    [Fact]
    public void One_undo_takes_back_a_hatch_that_was_drawn()
    {
        (FrameImpl frame, ModelView view) = Frame();
        SquareOfLines(frame, view);
        frame.OnCommand("MenuId.Constr.Hatch.Inside");
        Click(view, 25, 25);
        frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Escape));

        Assert.Single(view.Model.AllObjects.OfType<Hatch>()).Decompose(); // drawn, as the screen draws it
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Equal(4, view.Model.Count);
    }

    // the property page's content entry (内容) changes the text and its plain text as one undo step
    [Fact]
    public void One_undo_takes_back_an_MText_content_changed_on_its_page()
    {
        (FrameImpl frame, ModelView view) = Frame();
        MText text = MText.Construct();
        text.RawContent = "A";
        using (frame.Project.Undo.UndoFrame) view.Model.Add(text);

        ((StringProperty)text.GetShowProperties(frame).SubItems[0]).SetString("B");
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Equal(("A", "A"), (text.RawContent, text.TextString));
    }

    // a rectangle of four lines 600..700 x -100..-40 selected by a window: Auto dimension paints the view again with its
    // horizontal and vertical dimension in the model
    [Fact]
    public void Auto_dimension_paints_the_view_again_with_its_dimensions()
    {
        (FrameImpl frame, ModelView view) = Frame();
        GeoPoint[] corners = { new(600, -100, 0), new(700, -100, 0), new(700, -40, 0), new(600, -40, 0) };
        using (frame.Project.Undo.UndoFrame) for (int i = 0; i < 4; i++) view.Model.Add(Line.TwoPoints(corners[i], corners[(i + 1) % 4]));
        Drag(view, 590, -30, 710, -110);
        int paintedWith = 0;
        ((ScreenlessCanvas)view.Canvas).Invalidated = () => paintedWith = view.Model.Count;

        Assert.True(frame.OnCommand("MenuId.Constr.Automatic.Dimension"));

        Assert.Equal(2, view.Model.AllObjects.OfType<Dimension>().Count());
        Assert.Equal(6, paintedWith);
    }

    // nothing selected: the rectangle 600..700 x -100..-40 is measured, not a balloon at the origin nor a text beside it,
    // and run again not the dimensions of the first run either; a drawing of annotations alone gets none
    [Fact]
    public void Auto_dimension_with_nothing_selected_leaves_the_annotations_out()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Text text = Text.Construct();
        text.Location = new GeoPoint(900, 50, 0);
        text.TextString = "A";
        using (frame.Project.Undo.UndoFrame) view.Model.Add(new GeoObjectList(Balloon("1"), text));
        Assert.True(frame.OnCommand("MenuId.Constr.Automatic.Dimension"));
        Assert.Equal(2, view.Model.Count);
        GeoPoint[] corners = { new(600, -100, 0), new(700, -100, 0), new(700, -40, 0), new(600, -40, 0) };
        using (frame.Project.Undo.UndoFrame) for (int i = 0; i < 4; i++) view.Model.Add(Line.TwoPoints(corners[i], corners[(i + 1) % 4]));

        frame.OnCommand("MenuId.Constr.Automatic.Dimension");
        frame.OnCommand("MenuId.Constr.Automatic.Dimension");

        Assert.All(view.Model.AllObjects.OfType<Dimension>().Where(d => d.DimType == Dimension.EDimType.DimLinear),
            d => Assert.Contains((d.GetPoint(0) | d.GetPoint(1)), new[] { 100.0, 60.0 }));
        Assert.Equal(4, view.Model.AllObjects.OfType<Dimension>().Count(d => d.DimType == Dimension.EDimType.DimLinear));
    }

    // nothing selected: a geometric tolerance frame and a surface finish symbol alone get no dimension, a user's block beside them is measured
    [Fact]
    public void Auto_dimension_with_nothing_selected_leaves_tolerance_frames_and_surface_finish_symbols_out()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;
        frame.OnCommand("MenuId.Constr.GeometricTolerance");
        Click(view, 10, 10);
        Click(view, 40, 30);
        frame.OnCommand("MenuId.Constr.SurfaceFinish");
        Click(view, 80, 0);
        Assert.True(frame.OnCommand("MenuId.Constr.Automatic.Dimension"));
        Assert.Empty(view.Model.AllObjects.OfType<Dimension>());

        Block own = Block.Construct();
        own.Add(Line.TwoPoints(new GeoPoint(-50, -20, 0), new GeoPoint(150, 60, 0)));
        using (frame.Project.Undo.UndoFrame) view.Model.Add(own);
        frame.OnCommand("MenuId.Constr.Automatic.Dimension");
        Assert.Equal(new[] { 80.0, 200.0 }, view.Model.AllObjects.OfType<Dimension>().Select(d => Math.Round(d.GetPoint(0) | d.GetPoint(1), 6)).OrderBy(l => l));
    }

    [Fact]
    public void A_geometric_tolerance_frame_hangs_on_a_leader_from_the_picked_feature_as_one_block()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;

        Assert.True(frame.OnCommand("MenuId.Constr.GeometricTolerance"));
        Click(view, 10, 10);
        Click(view, 40, 30);

        Block symbol = Assert.IsType<Block>(Assert.Single(view.Model.AllObjects));
        Line leader = symbol.Children.OfType<Line>().First();
        Assert.True(Precision.IsEqual(new GeoPoint(10, 10, 0), leader.EndPoint));
        Assert.Contains(symbol.Children.OfType<Text>(), t => t.TextString == "⌖");
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Empty(view.Model.AllObjects);
    }

    [Fact]
    public void A_surface_finish_symbol_stands_with_its_vertex_on_the_picked_point()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;

        Assert.True(frame.OnCommand("MenuId.Constr.SurfaceFinish"));
        Click(view, 20, 0);

        Block symbol = Assert.IsType<Block>(Assert.Single(view.Model.AllObjects));
        Line[] legs = symbol.Children.OfType<Line>().Where(l => Precision.IsEqual(l.EndPoint, new GeoPoint(20, 0, 0)) || Precision.IsEqual(l.StartPoint, new GeoPoint(20, 0, 0))).ToArray();
        Assert.Equal(2, legs.Length);
        Assert.Equal(3, symbol.Children.Count);
    }

    // a box 100 x 60 x 40 seen from above: the click lands on its top face, which is nearer than the bottom face under it
    [Fact]
    public void Offset_faces_offsets_the_top_face_that_is_clicked_not_the_bottom_face_under_it()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis));

        Assert.True(frame.OnCommand("MenuId.Face.Offset"));
        Click(view, 50, 30);
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "10");

        Solid offset = Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects));
        BoundingCube extent = offset.GetExtent(0.0);
        Assert.Equal(0.0, extent.Zmin, 6);
        Assert.Equal(50.0, extent.Zmax, 6);
        Assert.Equal(300000.0, offset.Volume(1e-6), 3);
    }

    // Enter with no face picked keeps the face input open: the top face clicked next is offset
    [Fact]
    public void Offset_faces_takes_the_face_clicked_after_an_Enter_with_no_face_picked()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis));

        Assert.True(frame.OnCommand("MenuId.Face.Offset"));
        frame.ActiveAction.OnEnter(frame);
        Click(view, 50, 30);
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "10");

        Assert.Equal(300000.0, Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects)).Volume(1e-6), 3);
    }

    // a box 80 x 60 x 40 at (900, 500, 0) with its two top edges along x rounded (r 5) and its bottom edge at x 900 chamfered (3 x 3),
    // seen from the right: its +X face clicked and 10 typed adds 10 times the face's area 2400 - 2 (1 - π/4) 25; undo brings it back
    [Fact]
    public void Offset_faces_offsets_the_plus_x_face_of_a_box_with_fillets_and_a_chamfer()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        Solid box = Make3D.MakeBox(new GeoPoint(900, 500, 0), 80 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis);
        Solid filleted = Solid.MakeSolid(Make3D.MakeFillet(box.Edges.Where(e => e.Curve3D.GetExtent().Zmin > 39 && e.Curve3D.Length > 79).ToArray(), 5, out _));
        Face bottom = filleted.Shells[0].Faces.Single(f => f.GetExtent(0.0).Zmax < 1);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(Solid.MakeSolid((Shell)Make3D.MakeChamfer(bottom, bottom.AllEdges.Where(e => e.Curve3D.GetExtent().Xmax < 901).ToArray(), 3, 3, out _)[0]));
        view.Projection = new Projection(Projection.StandardProjection.FromRight);
        GeoPoint2D middle = view.Projection.ProjectUnscaled(new GeoPoint(980, 530, 20));
        view.Projection.SetPlacement(1.0, 100 - middle.x, 100 + middle.y);

        Assert.True(frame.OnCommand("MenuId.Face.Offset"));
        Click(view, 0, 0);
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "10");

        Assert.Equal(214764.29, Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects)).Volume(1e-6), 2);
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Equal(190871.59, Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects)).Volume(1e-6), 2);
    }

    // a box 80 x 60 x 40 at (800, 0, 0) less a cylinder r 12 flush with its top and bottom, seen from the right: its +X face clicked
    // and 10 typed adds 10 times the face's area 2400 (the hole's halves stay where they are); undo brings it back
    [Fact]
    public void Offset_faces_offsets_the_plus_x_face_of_a_box_with_a_flush_hole()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        Solid box = Make3D.MakeBox(new GeoPoint(800, 0, 0), 80 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(Assert.Single(box.Subtract(Make3D.MakeCylinder(new GeoPoint(840, 30, 0), 12 * GeoVector.XAxis, 40 * GeoVector.ZAxis))));
        view.Projection = new Projection(Projection.StandardProjection.FromRight);
        GeoPoint2D middle = view.Projection.ProjectUnscaled(new GeoPoint(880, 30, 20));
        view.Projection.SetPlacement(1.0, 100 - middle.x, 100 + middle.y);

        Assert.True(frame.OnCommand("MenuId.Face.Offset"));
        Click(view, 0, 0);
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "10");

        Assert.Equal(197904.4263, Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects)).Volume(1e-6), 4);
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Equal(173904.4263, Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects)).Volume(1e-6), 4);
    }

    // a box 100 x 60 x 40 at (1700, 0, 0) with a sphere r 15 about the middle of its top subtracted (a dimple) or added (a cap), seen
    // from the right, its +X face clicked and 10 typed: the dimple's solid gains 10 times the face's area 2400; the cap's halves are not
    // made anew, so the offset is refused and the solid kept
    [Theory]
    [InlineData(true, 256931.4165)]
    [InlineData(false, 247068.5835)]
    public void Offset_faces_offsets_the_plus_x_face_of_a_box_with_a_spherical_dimple_and_keeps_a_solid_it_cannot_remake(bool dimple, double volume)
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        Solid box = Make3D.MakeBox(new GeoPoint(1700, 0, 0), 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis), sphere = Make3D.MakeSphere(new GeoPoint(1750, 30, 40), 15);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(dimple ? Assert.Single(box.Subtract(sphere)) : Solid.Unite(box, sphere));
        view.Projection = new Projection(Projection.StandardProjection.FromRight);
        GeoPoint2D middle = view.Projection.ProjectUnscaled(new GeoPoint(1800, 30, 20));
        view.Projection.SetPlacement(1.0, 100 - middle.x, 100 + middle.y);

        Assert.True(frame.OnCommand("MenuId.Face.Offset"));
        Click(view, 0, 0);
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "10");

        Assert.Equal(volume, Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects)).Volume(1e-6), 4);
    }

    // the tops of two boxes side by side, at z 40 and z 30: the line joins their nearest edges and the distance is told
    [Fact]
    public void Face_distance_adds_the_line_between_the_faces_and_shows_the_distance()
    {
        FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs() };
        (FrameImpl frame, ModelView view) = Frame(withDialogs);
        using (frame.Project.Undo.UndoFrame)
        {
            view.Model.Add(Make3D.MakeBox(GeoPoint.Origin, 40 * GeoVector.XAxis, 40 * GeoVector.YAxis, 40 * GeoVector.ZAxis));
            view.Model.Add(Make3D.MakeBox(new GeoPoint(90, 0, 0), 40 * GeoVector.XAxis, 40 * GeoVector.YAxis, 30 * GeoVector.ZAxis));
        }

        Assert.True(frame.OnCommand("MenuId.Measure.Calculate.FaceDistance"));
        Click(view, 20, 20);
        // the stand-in answers the message box by throwing its caption and text
        InvalidOperationException shown = Assert.Throws<InvalidOperationException>(() => Click(view, 110, 20));
        Assert.Equal(StringTable.GetString("MenuId.Measure.Calculate.FaceDistance") + ": 面間距離 = " + Math.Sqrt(2600).ToString("0.############"), shown.Message);
        Line line = Assert.Single(view.Model.AllObjects.OfType<Line>());
        Assert.Equal(Math.Sqrt(2600), line.Length, 6);
    }

    // a box 100 x 60 x 40 seen from the front: its front face clicked, Enter, then its bottom edge as the axis (a click on the
    // face, where the edge is asked, is not taken) and 5 degrees typed: the face leans about that edge
    [Fact]
    public void Taper_faces_takes_the_clicked_edge_as_its_axis()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        view.Projection = new Projection(Projection.StandardProjection.FromFront);
        view.Projection.SetPlacement(1.0, 100.0, 100.0);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis));
        List<IPropertyEntry> entries = withExplorer.Explorer.Pages["Action"].Entries;

        Assert.True(frame.OnCommand("MenuId.Face.Taper"));
        Click(view, 50, 20);
        frame.ActiveAction.OnEnter(frame);
        Click(view, 50, 20);
        Assert.Equal("0", entries[1].Value);
        Click(view, 50, 0);
        entries[2].EndEdit(false, true, "5");

        Solid tapered = Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects));
        Assert.Contains(Math.Round(tapered.Volume(1e-6)), new[] { 233001.0, 246999.0 });
    }

    // a slot 20 x 6 x 5 cut into the top of a box 100 x 60 x 40, its floor clicked from above (the walls can't be seen):
    // rotated 90 degrees about its centre, the slot runs the other way and the volume stays
    [Fact]
    public void Rotate_features_turns_the_slot_whose_floor_is_clicked_about_its_centre()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        Solid box = Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis);
        Solid slotted = Solid.Subtract(box, Make3D.MakeBox(new GeoPoint(40, 27, 35), 20 * GeoVector.XAxis, 6 * GeoVector.YAxis, 5 * GeoVector.ZAxis))[0];
        using (frame.Project.Undo.UndoFrame) view.Model.Add(slotted);

        Assert.True(frame.OnCommand("MenuId.Face.Rotate"));
        Click(view, 50, 30);
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "50; 30; 40");
        withExplorer.Explorer.Pages["Action"].Entries[2].EndEdit(false, true, "90");

        Solid rotated = Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects));
        Face floor = Assert.Single(rotated.Shells[0].Faces, f => Math.Abs(f.GetExtent(0.0).Zmax - 35) < 1e-6);
        Assert.Equal(47.0, floor.GetExtent(0.0).Xmin, 6);
        Assert.Equal(20.0, floor.GetExtent(0.0).Ymin, 6);
        Assert.Equal(239400.0, rotated.Volume(1e-6), 3);
    }

    // the same slot beside a through hole r5 at (50, 44): turned 90 degrees its end would run into the hole, off the top
    // face, so the rotation is refused and the slot stays
    [Fact]
    public void Rotate_features_refuses_to_turn_the_slot_into_a_hole_of_the_top_face()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        Solid box = Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis);
        Solid pierced = Solid.Subtract(box, Make3D.MakeCylinder(new GeoPoint(50, 44, 0), 5 * GeoVector.XAxis, 40 * GeoVector.ZAxis))[0];
        Solid slotted = Solid.Subtract(pierced, Make3D.MakeBox(new GeoPoint(40, 27, 35), 20 * GeoVector.XAxis, 6 * GeoVector.YAxis, 5 * GeoVector.ZAxis))[0];
        using (frame.Project.Undo.UndoFrame) view.Model.Add(slotted);

        Assert.True(frame.OnCommand("MenuId.Face.Rotate"));
        Click(view, 50, 30);
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "50; 30; 40");
        withExplorer.Explorer.Pages["Action"].Entries[2].EndEdit(false, true, "90");

        Solid kept = Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects));
        Face floor = Assert.Single(kept.Shells[0].Faces, f => Math.Abs(f.GetExtent(0.0).Zmax - 35) < 1e-6);
        Assert.Equal(40.0, floor.GetExtent(0.0).Xmin, 6);
    }

    // a round pocket r8 x 10 in the top of a box 100 x 60 x 40, its floor clicked from above, taken from (30, 30, 40) to
    // (70, 30, 40) by a feature command: the floor alone closed on the wall around it, so it was taken for the feature
    static Solid PocketTakenBy(string command)
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        Solid box = Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(Solid.Subtract(box, Make3D.MakeCylinder(new GeoPoint(30, 30, 30), 8 * GeoVector.XAxis, 10 * GeoVector.ZAxis))[0]);

        Assert.True(frame.OnCommand(command));
        Click(view, 30, 30);
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "30; 30; 40");
        withExplorer.Explorer.Pages["Action"].Entries[2].EndEdit(false, true, "70; 30; 40");
        return Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects));
    }

    static double[] FloorsXmin(Solid solid) => solid.Shells[0].Faces.Where(f => f.Surface is PlaneSurface && Math.Abs(f.GetExtent(0.0).Zmax - 30) < 1e-6)
        .Select(f => Math.Round(f.GetExtent(0.0).Xmin, 6)).OrderBy(x => x).ToArray();

    [Fact]
    public void Move_features_carries_the_round_pocket_whose_floor_is_clicked()
    {
        Solid moved = PocketTakenBy("MenuId.Face.MoveFeature");
        Assert.Equal(new[] { 62.0 }, FloorsXmin(moved));
        Assert.Equal(240000 - 640 * Math.PI, moved.Volume(1e-6), 3);
    }

    [Fact]
    public void Copy_features_adds_a_second_round_pocket_whose_floor_is_clicked()
    {
        Solid copied = PocketTakenBy("MenuId.Face.Copy");
        Assert.Equal(new[] { 22.0, 62.0 }, FloorsXmin(copied));
        Assert.Equal(240000 - 1280 * Math.PI, copied.Volume(1e-6), 3);
    }

    // a 30 mm cube seen from above, its top face clicked and the thickness typed: the shell is built off the UI thread,
    // replaces the cube, and only then the action ends (it was ended, and the build cancelled, as soon as OnDone awaited)
    [Fact]
    public void Shell_with_a_typed_thickness_hollows_the_cube_whose_face_is_clicked()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs() };
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(Make3D.MakeBox(GeoPoint.Origin, 30 * GeoVector.XAxis, 30 * GeoVector.YAxis, 30 * GeoVector.ZAxis));

        Assert.True(frame.OnCommand("MenuId.Constr.Solid.Shell"));
        Click(view, 15, 15);
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "2");

        Assert.True(System.Threading.SpinWait.SpinUntil(() => frame.ActiveAction?.GetID() != "Constr.Solid.Shell", 30000));
        Solid shell = Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects));
        Assert.Equal(30 * 30 * 30 - 26 * 26 * 28, shell.Volume(1e-6), 3);
    }

    // a circle and a closed rectangle above an open planar surface (an extruded line), projected from above onto it
    [Fact]
    public void A_circle_and_a_closed_rectangle_project_onto_the_open_surface_clicked()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Shell surface = Assert.IsType<Shell>(Make3D.MakePrism((IGeoObject)Line.TwoPoints(GeoPoint.Origin, new GeoPoint(100, 0, 0)), 60 * GeoVector.YAxis, null, true));
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(new Plane(new GeoPoint(0, 0, 20), GeoVector.ZAxis), new GeoPoint(30, 30, 20), 12);
        Polyline rectangle = Polyline.FromPoints(new[] { new GeoPoint(60, 20, 20), new GeoPoint(85, 20, 20), new GeoPoint(85, 40, 20), new GeoPoint(60, 40, 20) }, true);
        using (frame.Project.Undo.UndoFrame) { view.Model.Add(surface); view.Model.Add(circle); view.Model.Add(rectangle); }
        frame.SelectedObjects = new GeoObjectList(circle, rectangle);

        Assert.True(frame.OnCommand("MenuId.Curve.ProjectToFace"));
        Click(view, 50, 55);

        Shell split = Assert.Single(view.Model.AllObjects.OfType<Shell>());
        Assert.Equal(3, split.Faces.Length);
        Assert.Contains(split.Faces, f => Precision.IsEqual(f.GetExtent(0.0).GetCenter(), new GeoPoint(72.5, 30, 0)));
        Assert.Contains(split.Faces, f => Precision.IsEqual(f.GetExtent(0.0).GetCenter(), new GeoPoint(30, 30, 0)));
    }

    // a circle and then a closed square above a box 100 x 60 x 45, each projected from above onto its top face: the second
    // projection splits a face the first one made, and the box keeps its volume with the imprinted faces facing up
    [Fact]
    public void Curves_projected_one_after_the_other_onto_a_box_imprint_its_top_and_keep_its_volume()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(new Plane(new GeoPoint(30, 30, 60), GeoVector.ZAxis), new GeoPoint(30, 30, 60), 10);
        Polyline square = Polyline.FromPoints(new[] { new GeoPoint(60, 20, 60), new GeoPoint(80, 20, 60), new GeoPoint(80, 40, 60), new GeoPoint(60, 40, 60) }, true);
        using (frame.Project.Undo.UndoFrame)
        {
            view.Model.Add(Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 45 * GeoVector.ZAxis));
            view.Model.Add(circle);
            view.Model.Add(square);
        }
        foreach (ICurve curve in new ICurve[] { circle, square })
        {
            frame.SelectedObjects = new GeoObjectList((IGeoObject)curve);
            Assert.True(frame.OnCommand("MenuId.Curve.ProjectToFace"));
            Click(view, 50, 50);
        }

        Solid imprinted = Assert.Single(view.Model.AllObjects.OfType<Solid>());
        Face[] top = imprinted.Shells[0].Faces.Where(f => f.GetExtent(0.0).Zmin > 44.9).ToArray();
        Assert.Equal(3, top.Length);
        Assert.All(top, f => Assert.True(f.Surface.GetNormal(f.Area.GetSomeInnerPoint()).z > 0));
        Assert.Equal(270000.0, imprinted.Volume(1e-6), 3);
    }

    // a circle under a planar surface 120 x 120 (made from a closed polyline as the ribbon's planar surface makes it) extruded
    // into a cylinder surface with the ribbon's surface extrude (one face, not two halves that the trim, taking one cutter face,
    // refused), then the surface trimmed by it: the disc clicked goes, the hole's border is the circle's two halves
    [Fact]
    public void A_planar_surface_trimmed_by_a_cylinder_extruded_from_a_circle_loses_the_disc_clicked()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs() };
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        Polyline outline = Polyline.FromPoints(new[] { new GeoPoint(560, 120, 0), new GeoPoint(680, 120, 0), new GeoPoint(680, 240, 0), new GeoPoint(560, 240, 0) }, true);
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(new Plane(new GeoPoint(600, 200, -10), GeoVector.ZAxis), new GeoPoint(600, 200, -10), 10);
        using (frame.Project.Undo.UndoFrame) { view.Model.Add(outline); view.Model.Add(circle); }
        frame.SelectedObjects = new GeoObjectList(outline);
        Assert.True(frame.OnCommand("MenuId.Constr.Face.FromObject"));
        Face surface = Assert.Single(view.Model.AllObjects.OfType<Face>());
        frame.SelectedObjects = new GeoObjectList(circle);
        Assert.True(frame.OnCommand("MenuId.Constr.Face.ObjectExtrude"));
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "20");

        frame.SelectedObjects = new GeoObjectList(surface, Assert.Single(view.Model.AllObjects.OfType<Shell>()));
        Assert.True(frame.OnCommand("MenuId.Constr.Face.SurfaceTrim"));
        Click(view, 597, 203);

        Face trimmed = Assert.Single(view.Model.AllObjects.OfType<Face>());
        Assert.Equal(1, trimmed.Area.NumHoles);
        Assert.All(trimmed.HoleEdges(0), e => Assert.Equal(Math.PI * 10, e.Curve3D.Length, 2));
    }

    [Fact]
    public void Export_block_writes_copies_of_the_selection_to_the_file_chosen_in_its_dialog()
    {
        string fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jdc");
        FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = fileName } };
        (FrameImpl frame, ModelView view) = Frame(withDialogs);
        Line line = Line.TwoPoints(new GeoPoint(10, 10, 0), new GeoPoint(40, 10, 0));
        using (frame.Project.Undo.UndoFrame) view.Model.Add(line);
        frame.SnapMode = 0;
        Drag(view, 0, 30, 50, 0);
        try
        {
            Assert.True(frame.OnCommand("MenuId.WBlock"));
            Click(view, 10, 10);

            (string title, string filter) = Assert.Single(withDialogs.Dialogs.Shown);
            Assert.NotEqual("MenuId.WBlock", title);
            AssertFilterPairs(filter);
            Line written = Assert.IsType<Line>(Assert.Single(Project.ReadFromFile(fileName).GetActiveModel().AllObjects));
            Assert.Equal(30.0, written.Length, 9);
            Assert.Equal(new IGeoObject[] { line }, view.Model.AllObjects.ToArray());
        }
        finally
        {
            File.Delete(fileName);
        }
    }

    [Fact]
    public void Export_cad_of_a_selection_writes_a_drawing_whose_objects_lie_on_its_own_layers_and_in_its_view()
    {
        string fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jdc");
        FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = fileName } };
        (FrameImpl frame, ModelView view) = Frame(withDialogs);
        // the view shows the project's own model view, as the program's frame joins them
        frame.Project.GetProjectedModel().Projection = view.Projection;
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(20, 20, 0), 10);
        circle.Layer = frame.Project.LayerList.Current;
        Line line = Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(40, 0, 0));
        line.Layer = frame.Project.LayerList.CreateOrFind("WALLS");
        line.Layer.ColorDef = new RalveLin.Attribute.ColorDef("red", Color.Red);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(new GeoObjectList(circle, line));
        frame.SelectedObjects = new GeoObjectList(circle, line);
        try
        {
            Assert.True(frame.OnCommand("MenuId.Export.Selection"));

            // the opened drawing's views show the layers of its layer list
            Project read = Project.ReadFromFile(fileName);
            Assert.All(read.GetActiveModel().AllObjects, go => Assert.Contains(go.Layer, read.LayerList));
            var walls = read.GetActiveModel().AllObjects.OfType<Line>().Single().Layer;
            Assert.Equal(("WALLS", Color.Red.ToArgb()), (walls.Name, walls.ColorDef.Color.ToArgb()));
            Assert.Equal(new GeoPoint2D(120, 80), read.GetProjectedModel().Projection.WorldToWindow(new GeoPoint(20, 20, 0)));
        }
        finally
        {
            File.Delete(fileName);
        }
    }

    [Fact]
    public void Write_block_of_a_selection_writes_a_drawing_whose_objects_lie_on_its_own_layers()
    {
        string fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jdc");
        (FrameImpl frame, ModelView view) = Frame(new FrameWithControlCenter(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = fileName } });
        Line line = Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(40, 0, 0));
        line.Layer = frame.Project.LayerList.CreateOrFind("WALLS");
        using (frame.Project.Undo.UndoFrame) view.Model.Add(line);
        frame.SelectedObjects = new GeoObjectList(line);
        try
        {
            Assert.True(frame.OnCommand("MenuId.WBlock"));
            Click(view, 0, 0);

            Project read = Project.ReadFromFile(fileName);
            Assert.Contains(read.GetActiveModel().AllObjects.OfType<Line>().Single().Layer, read.LayerList);
        }
        finally
        {
            File.Delete(fileName);
        }
    }

    /// <summary>A frame whose model holds the lines through <paramref name="corners"/> (each to the next), all selected; the
    /// closed contour check is answered with <paramref name="answer"/>.</summary>
    static (FrameWithControlCenter frame, Model model) SelectedLines(ClosedContourDialogChoice answer, params GeoPoint[] corners)
    {
        FrameWithControlCenter frame = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { Answer = answer } };
        Model model = Frame(frame).view.Model;
        using (frame.Project.Undo.UndoFrame) for (int i = 1; i < corners.Length; i++) model.Add(Line.TwoPoints(corners[i - 1], corners[i]));
        frame.SelectedObjects = model.AllObjects;
        return (frame, model);
    }

    [Fact]
    public void The_closed_contour_check_marks_the_gap_ends_and_connecting_them_closes_the_outline_as_one_undo_step()
    {
        (FrameWithControlCenter frame, Model model) = SelectedLines(ClosedContourDialogChoice.ConnectGaps,
            new GeoPoint(0, 0, 0), new GeoPoint(100, 0, 0), new GeoPoint(100, 50, 0), new GeoPoint(0, 50, 0), new GeoPoint(0, 0.005, 0));
        GeoPoint[] marked = null;
        frame.Dialogs.Asked = () => marked = frame.ActiveAction.FeedBack.FeedBackObjects.OfType<GeoObject.Point>().Select(p => p.Location).ToArray();

        Assert.True(frame.OnCommand("MenuId.CheckClosedContour"));

        Assert.Equal(new[] { 0.005, 0.0 }, marked.Select(p => p.y).OrderByDescending(y => y));
        Assert.Empty(frame.ActiveAction.FeedBack.FeedBackObjects.OfType<GeoObject.Point>());
        Assert.True(ClosedContourCheckOperations.Check(model.AllObjects, Precision.eps).IsAllClosed);
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Equal(2, ClosedContourCheckOperations.Check(model.AllObjects, Precision.eps).DanglingEndpointCount);
    }

    [Fact]
    public void The_closed_contour_check_marks_where_lines_overlap_and_removing_the_overlaps_leaves_one_line()
    {
        (FrameWithControlCenter frame, Model model) = SelectedLines(ClosedContourDialogChoice.RemoveOverlaps, new GeoPoint(0, 0, 0), new GeoPoint(100, 0, 0));
        model.Add(Line.TwoPoints(new GeoPoint(50, 0, 0), new GeoPoint(150, 0, 0)));
        frame.SelectedObjects = model.AllObjects;
        double[] marked = null;
        frame.Dialogs.Asked = () => marked = frame.ActiveAction.FeedBack.FeedBackObjects.OfType<Line>().Select(l => l.Length).ToArray();

        Assert.True(frame.OnCommand("MenuId.CheckClosedContour"));

        // the part the two share
        Assert.Equal(new[] { 50.0 }, marked);
        Assert.Single(model.AllObjects);
    }

    // a side broken into two pieces on one line: the gap is connected in its middle
    [Fact]
    public void A_gap_between_two_pieces_of_one_straight_side_is_connected_as_one_undo_step()
    {
        (FrameWithControlCenter frame, Model model) = SelectedLines(ClosedContourDialogChoice.ConnectGaps,
            new GeoPoint(900.005, 0, 0), new GeoPoint(940, 0, 0), new GeoPoint(940, 70, 0), new GeoPoint(870, 70, 0), new GeoPoint(870, 0, 0), new GeoPoint(900, 0, 0));

        Assert.True(frame.OnCommand("MenuId.CheckClosedContour"));

        Assert.True(ClosedContourCheckOperations.Check(model.AllObjects, Precision.eps).IsAllClosed);
        Assert.Equal(2, model.AllObjects.OfType<Line>().Count(l => (l.StartPoint | new GeoPoint(900.0025, 0, 0)) < 1e-9 || (l.EndPoint | new GeoPoint(900.0025, 0, 0)) < 1e-9));
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Equal(2, ClosedContourCheckOperations.Check(model.AllObjects, Precision.eps).DanglingEndpointCount);
    }

    // overlapping lines and identical lines lie on one line, which is in a plane: the check names the overlap
    [Fact]
    public void Lines_on_one_line_that_overlap_or_are_identical_check_as_overlapping()
    {
        foreach (double end in new[] { 150.0, 100.0 })
        {
            (FrameWithControlCenter frame, Model model) = SelectedLines(ClosedContourDialogChoice.Close, new GeoPoint(0, 0, 0), new GeoPoint(100, 0, 0));
            model.Add(Line.TwoPoints(new GeoPoint(end - 100, 0, 0), new GeoPoint(end, 0, 0)));
            frame.SelectedObjects = model.AllObjects;

            Assert.True(frame.OnCommand("MenuId.CheckClosedContour"));

            Assert.StartsWith(StringTable.GetString("ClosedContourCheck.Result.OverlapFound") + Environment.NewLine, frame.Dialogs.AskedText);
        }
    }

    [Fact]
    public void A_gap_wider_than_the_repair_gap_is_not_connected_and_the_check_says_so()
    {
        (FrameWithControlCenter frame, Model model) = SelectedLines(ClosedContourDialogChoice.ConnectGaps,
            new GeoPoint(0, 0, 0), new GeoPoint(100, 0, 0), new GeoPoint(100, 50, 0), new GeoPoint(0, 50, 0), new GeoPoint(0, 2, 0));

        InvalidOperationException said = Assert.Throws<InvalidOperationException>(() => frame.OnCommand("MenuId.CheckClosedContour"));

        Assert.Contains(0.01.ToString(), said.Message);
        Assert.Equal(2, ClosedContourCheckOperations.Check(model.AllObjects, Precision.eps).DanglingEndpointCount);
    }

    [Fact]
    public void Importing_an_svg_file_that_is_no_xml_ends_in_a_message_and_leaves_the_drawing_as_it_was()
    {
        string fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".svg");
        File.WriteAllText(fileName, "<svg xmlns=\"http://www.w3.org/2000/svg\"><line x1=\"0\"</svg");
        FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = fileName } };
        (FrameImpl frame, ModelView view) = Frame(withDialogs);
        try
        {
            // the stand-in answers the message box by throwing its caption and text
            InvalidOperationException shown = Assert.Throws<InvalidOperationException>(() => frame.OnCommand("MenuId.Import.SVG"));
            Assert.StartsWith(StringTable.GetString("MenuId.Import.SVG") + ": ", shown.Message);
            Assert.Empty(view.Model.AllObjects);
            Assert.IsType<Actions.SelectObjectsAction>(frame.ActiveAction);
        }
        finally
        {
            File.Delete(fileName);
        }
    }

    [Fact]
    public void Insert_block_offers_a_block_or_a_file_and_inserts_the_file_chosen_in_its_dialog()
    {
        string fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jdc");
        Project blockFile = Project.CreateSimpleProject();
        blockFile.GetActiveModel().Add(Line.TwoPoints(GeoPoint.Origin, new GeoPoint(30, 0, 0)));
        Assert.True(blockFile.WriteToFile(fileName));
        FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = fileName } };
        (FrameImpl frame, ModelView view) = Frame(withDialogs);
        frame.SnapMode = 0;
        try
        {
            // a drawing without blocks inserts from a file, whose dialog opens as the command starts
            Assert.True(frame.OnCommand("MenuId.Insert"));
            MultipleChoiceProperty source = Assert.IsType<MultipleChoiceProperty>(withDialogs.Explorer.Pages["Action"].Entries[0]);
            Assert.Equal(2, source.Choices.Length);
            Assert.Equal(source.Choices[1], source.Value);
            AssertFilterPairs(Assert.Single(withDialogs.Dialogs.Shown).filter);
            Click(view, 50, 50);

            BlockRef inserted = Assert.IsType<BlockRef>(Assert.Single(view.Model.AllObjects));
            Assert.Equal(30.0, Assert.IsType<Line>(Assert.Single(inserted.ReferencedBlock.Children)).Length, 9);
        }
        finally
        {
            File.Delete(fileName);
        }
    }

    // a drawing file holding a line on layer WALLS
    private static string WallsFile()
    {
        string drawing = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jdc");
        Project blockFile = Project.CreateSimpleProject();
        Line walls = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(30, 0, 0));
        walls.Layer = blockFile.LayerList.CreateOrFind("WALLS");
        blockFile.GetActiveModel().Add(walls);
        Assert.True(blockFile.WriteToFile(drawing));
        return drawing;
    }

    // into a drawing whose view shows layer 0 only: a file with a line on WALLS inserted exploded, and a DXF with a line on
    // WALL brought in by Import CAD, show their line at once on the layer it brings in; one undo takes each back
    [Fact]
    public void Objects_brought_in_from_another_file_show_at_once_on_the_layers_they_bring_in()
    {
        string drawing = WallsFile(), dxf = Path.ChangeExtension(drawing, ".dxf");
        File.WriteAllText(dxf, "0\nSECTION\n2\nENTITIES\n0\nLINE\n8\nWALL\n10\n0\n20\n0\n30\n0\n11\n30\n21\n0\n31\n0\n0\nENDSEC\n0\nEOF\n");
        try
        {
            foreach ((string command, string file, string layer) in new[] { ("MenuId.Insert", drawing, "WALLS"), ("MenuId.Import", dxf, "WALL") })
            {
                FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = file } };
                (FrameImpl frame, ModelView view) = Frame(withDialogs);
                view.SetLayerVisibility(frame.Project.LayerList.Current, true);
                frame.SnapMode = 0;
                frame.OnCommand(command);
                if (command == "MenuId.Insert") withDialogs.Explorer.Pages["Action"].Entries.OfType<BooleanProperty>().Single(p => p.ResourceId == "Insert.Explode").BooleanValue = true;
                Click(view, 50, 50);
                Line line = Assert.IsType<Line>(Assert.Single(view.Model.AllObjects));
                Assert.Equal(layer, line.Layer.Name);
                Assert.True(view.IsLayerVisible(line.Layer), layer + " is shown");
                frame.OnCommand("MenuId.Edit.Undo");
                Assert.Empty(view.Model.AllObjects);
            }
        }
        finally
        {
            Settings.GlobalSettings.SetValue("Insert.ExplodeOnInsert", false);
            File.Delete(drawing);
            File.Delete(dxf);
        }
    }

    // Import CAD of a DXF cut off within its tables gives the program's message and leaves the drawing as it was; one with
    // lines of colour index 255 and 250 brings them in white and in the darkest grey; one cut off within a hatch's
    // boundary brings in the line before it
    [Fact]
    public void Import_cad_refuses_a_cut_off_dxf_with_a_message_and_reads_colour_index_255()
    {
        string dxf = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".dxf");
        FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = dxf } };
        (FrameImpl frame, ModelView view) = Frame(withDialogs);
        frame.SnapMode = 0;
        try
        {
            File.WriteAllText(dxf, "0\nSECTION\n2\nTABLES\n0\nTABLE\n2\nLAYER\n0\nLAYER\n");
            Assert.Contains("LAYER", Assert.Throws<InvalidOperationException>(() => frame.OnCommand("MenuId.Import")).Message);
            Assert.Empty(view.Model.AllObjects);
            File.WriteAllText(dxf, "0\nSECTION\n2\nENTITIES\n0\nLINE\n8\n0\n62\n255\n10\n0\n20\n0\n11\n30\n21\n0\n0\nLINE\n8\n0\n62\n250\n10\n0\n20\n5\n11\n30\n21\n5\n0\nENDSEC\n0\nEOF\n");
            frame.OnCommand("MenuId.Import");
            Click(view, 50, 50);
            Assert.Equal(new[] { 255, 51 }, view.Model.AllObjects.OfType<Line>().Select(line => (int)line.ColorDef.Color.G));
            File.WriteAllText(dxf, "0\nSECTION\n2\nENTITIES\n0\nLINE\n8\n0\n10\n0\n20\n0\n11\n30\n21\n0\n0\nHATCH\n8\n0\n2\nSOLID\n70\n1\n91\n1\n92\n0\n93\n1\n");
            frame.OnCommand("MenuId.Import");
            Click(view, 50, 50);
            Assert.Equal(3, view.Model.AllObjects.OfType<Line>().Count());
        }
        finally
        {
            File.Delete(dxf);
        }
    }

    // Import CAD of a DXF whose LTYPE table holds DASHED (used by layer LD) and DASHDOT2 (used by a line), twice: both
    // patterns join the drawing's pattern list once, and the lines and the layer use those entries
    [Fact]
    public void Import_cad_adds_the_line_patterns_the_file_brings_in_once()
    {
        string dxf = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".dxf");
        File.WriteAllText(dxf, ("0 SECTION 2 TABLES 0 TABLE 2 LTYPE 0 LTYPE 2 DASHED 70 0 73 2 40 6 49 4 49 -2 0 LTYPE 2 DASHDOT2 70 0 73 4 40 6 49 3 49 -1 49 0 49 -2"
            + " 0 ENDTAB 0 TABLE 2 LAYER 0 LAYER 2 LD 70 0 62 7 6 DASHED 0 ENDTAB 0 ENDSEC 0 SECTION 2 ENTITIES 0 LINE 8 LD 10 0 20 0 11 30 21 0"
            + " 0 LINE 8 0 6 DASHDOT2 10 0 20 5 11 30 21 5 0 ENDSEC 0 EOF").Replace(' ', '\n') + "\n");
        FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = dxf } };
        (FrameImpl frame, ModelView view) = Frame(withDialogs);
        frame.SnapMode = 0;
        try
        {
            for (int i = 0; i < 2; i++)
            {
                frame.OnCommand("MenuId.Import");
                Click(view, 50, 50);
            }
            var patterns = frame.Project.LinePatternList;
            Assert.Equal(new[] { 1, 1 }, new[] { "DASHED", "DASHDOT2" }.Select(name => patterns.Count(p => p.Name == name)));
            Assert.Same(patterns.Find("DASHED"), frame.Project.LayerList.Find("LD").LinePattern);
            Assert.All(view.Model.AllObjects.OfType<Line>().Where(l => l.Layer.Name == "0"), l => Assert.Same(patterns.Find("DASHDOT2"), l.LinePattern));
        }
        finally
        {
            File.Delete(dxf);
        }
    }

    // Import CAD of a DXF with DASHED (layer LD on it) and DASHDOT2, then of one with DASHED again, CENTERX, a new layer LE on
    // DASHED, LC on CENTERX and a block holding a line on LE: LE and LC use the drawing's entries, each name listed once, and the
    // block's line is on the drawing's LE, shown
    [Fact]
    public void A_layer_brought_in_by_import_cad_uses_the_drawings_entry_of_its_line_pattern()
    {
        string first = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".dxf"), second = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".dxf");
        File.WriteAllText(first, ("0 SECTION 2 TABLES 0 TABLE 2 LTYPE 0 LTYPE 2 DASHED 70 0 73 2 40 6 49 4 49 -2 0 LTYPE 2 DASHDOT2 70 0 73 4 40 6 49 3 49 -1 49 0 49 -2"
            + " 0 ENDTAB 0 TABLE 2 LAYER 0 LAYER 2 LD 70 0 62 7 6 DASHED 0 ENDTAB 0 ENDSEC 0 SECTION 2 ENTITIES 0 LINE 8 LD 10 0 20 0 11 30 21 0 0 ENDSEC 0 EOF").Replace(' ', '\n') + "\n");
        File.WriteAllText(second, ("0 SECTION 2 TABLES 0 TABLE 2 LTYPE 0 LTYPE 2 DASHED 70 0 73 2 40 6 49 4 49 -2 0 LTYPE 2 CENTERX 70 0 73 4 40 10 49 6 49 -2 49 0 49 -2"
            + " 0 ENDTAB 0 TABLE 2 LAYER 0 LAYER 2 LE 70 0 62 7 6 DASHED 0 LAYER 2 LC 70 0 62 7 6 CENTERX 0 ENDTAB 0 TABLE 2 BLOCK_RECORD 0 BLOCK_RECORD 2 BK 0 ENDTAB"
            + " 0 ENDSEC 0 SECTION 2 BLOCKS 0 BLOCK 8 0 2 BK 70 0 10 0 20 0 30 0 3 BK 0 LINE 8 LE 10 0 20 0 11 30 21 5 0 ENDBLK 8 0 0 ENDSEC 0 SECTION 2 ENTITIES"
            + " 0 LINE 8 LE 10 0 20 10 11 30 21 10 0 LINE 8 LC 10 0 20 20 11 30 21 20 0 INSERT 8 0 2 BK 10 0 20 30 30 0 0 ENDSEC 0 EOF").Replace(' ', '\n') + "\n");
        FileDialogs dialogs = new FileDialogs { FileName = first };
        (FrameImpl frame, ModelView view) = Frame(new FrameWithControlCenter(Project.CreateSimpleProject()) { Dialogs = dialogs });
        frame.SnapMode = 0;
        try
        {
            frame.OnCommand("MenuId.Import");
            Click(view, 50, 50);
            dialogs.FileName = second;
            frame.OnCommand("MenuId.Import");
            Click(view, 50, 50);
            var patterns = frame.Project.LinePatternList;
            Assert.Equal(new[] { 1, 1 }, new[] { "DASHED", "CENTERX" }.Select(name => patterns.Count(p => p.Name == name)));
            Assert.Same(patterns.Find("DASHED"), frame.Project.LayerList.Find("LE").LinePattern);
            Assert.Same(patterns.Find("CENTERX"), frame.Project.LayerList.Find("LC").LinePattern);
            Assert.Same(frame.Project.LayerList.Find("LE"), frame.Project.SymbolList.OfType<Block>().Single(block => block.Name == "BK").Child(0).Layer);
            Assert.True(view.IsLayerVisible(frame.Project.LayerList.Find("LE")));
        }
        finally
        {
            File.Delete(first);
            File.Delete(second);
        }
    }

    // a DXF with a line on L_OFF, a layer switched off in the file (colour -3), and one on L_ON: opened, and brought in by
    // Import CAD, the line on L_OFF is hidden in the views (its layer green), the one on L_ON shown
    [Fact]
    public void A_dxf_layer_switched_off_in_the_file_comes_in_hidden()
    {
        string dxf = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".dxf");
        File.WriteAllText(dxf, "0\nSECTION\n2\nTABLES\n0\nTABLE\n2\nLAYER\n0\nLAYER\n2\nL_OFF\n70\n0\n62\n-3\n0\nLAYER\n2\nL_ON\n70\n0\n62\n1\n0\nENDTAB\n0\nENDSEC\n"
            + "0\nSECTION\n2\nENTITIES\n0\nLINE\n8\nL_OFF\n10\n0\n20\n0\n11\n30\n21\n0\n0\nLINE\n8\nL_ON\n10\n0\n20\n9\n11\n30\n21\n9\n0\nENDSEC\n0\nEOF\n");
        try
        {
            Project opened = Project.ReadFromFile(dxf);
            Assert.Equal(Color.FromArgb(0, 255, 0).ToArgb(), opened.LayerList.Find("L_OFF").ColorDef.Color.ToArgb());
            Assert.Equal(new[] { false, true, true }, new[] { "L_OFF", "L_ON", "0" }.Select(name => opened.GetProjectedModel().IsLayerVisible(opened.LayerList.Find(name))));
            FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = dxf } };
            (FrameImpl frame, ModelView view) = Frame(withDialogs);
            view.SetLayerVisibility(frame.Project.LayerList.Current, true);
            frame.SnapMode = 0;
            frame.OnCommand("MenuId.Import");
            Click(view, 50, 50);
            Assert.Equal(new[] { ("L_OFF", false), ("L_ON", true) }, view.Model.AllObjects.Select(line => (line.Layer.Name, view.IsLayerVisible(line.Layer))));
        }
        finally
        {
            File.Delete(dxf);
        }
    }

    // a file with a line on WALLS inserted as a block (Insert block, and the Block Manager) into a drawing whose view shows
    // layer 0 only, taken back by undo and inserted again, then exploded: the line is shown at once on WALLS; one undo gives
    // the reference back, one more leaves the drawing empty
    [Fact]
    public void A_file_inserted_as_a_block_again_after_an_undo_and_exploded_shows_its_parts_on_the_layers_it_brings_in()
    {
        string drawing = WallsFile();
        try
        {
            foreach (bool blockManager in new[] { false, true })
            {
                FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = drawing } };
                (FrameImpl frame, ModelView view) = Frame(withDialogs);
                view.SetLayerVisibility(frame.Project.LayerList.Current, true);
                frame.SnapMode = 0;
                void Insert()
                {
                    if (blockManager) frame.SetAction(new Actions.ConstructBlockManagerInsert(frame.Project, new Actions.BlockManagerInsertionOptions { FileName = drawing, AngleOnScreen = false }));
                    else frame.OnCommand("MenuId.Insert");
                    Click(view, 50, 50);
                }
                Insert();
                frame.OnCommand("MenuId.Edit.Undo");
                Insert();
                BlockRef reference = Assert.IsType<BlockRef>(Assert.Single(view.Model.AllObjects));
                frame.SelectedObjects = new GeoObjectList(reference);
                frame.OnCommand("MenuId.SelectedObjects.Decompose");
                Line line = Assert.IsType<Line>(Assert.Single(view.Model.AllObjects));
                Assert.True(view.IsLayerVisible(line.Layer), line.Layer.Name + " is shown");
                frame.OnCommand("MenuId.Edit.Undo");
                Assert.Same(reference, Assert.Single(view.Model.AllObjects));
                frame.OnCommand("MenuId.Edit.Undo");
                Assert.Empty(view.Model.AllObjects);
            }
        }
        finally
        {
            File.Delete(drawing);
        }
    }

    // the Block Manager's exploded insert of a file shows at once the layers its parts bring in
    [Fact]
    public void The_block_managers_exploded_insert_shows_at_once_the_layers_its_parts_bring_in()
    {
        string drawing = WallsFile();
        try
        {
            (FrameImpl frame, ModelView view) = Frame(new FrameWithControlCenter(Project.CreateSimpleProject()));
            view.SetLayerVisibility(frame.Project.LayerList.Current, true);
            frame.SnapMode = 0;
            frame.SetAction(new Actions.ConstructBlockManagerInsert(frame.Project, new Actions.BlockManagerInsertionOptions { FileName = drawing, Explode = true, AngleOnScreen = false }));
            Click(view, 50, 50);
            Line line = Assert.IsType<Line>(Assert.Single(view.Model.AllObjects));
            Assert.Equal("WALLS", line.Layer.Name);
            Assert.True(view.IsLayerVisible(line.Layer));
            frame.OnCommand("MenuId.Edit.Undo");
            Assert.Empty(view.Model.AllObjects);
        }
        finally
        {
            File.Delete(drawing);
        }
    }

    // an SVG file has no layers: opened, its objects are on the new drawing's current layer; imported, on the current layer
    // of the drawing they go into
    [Fact]
    public void An_svg_file_opened_or_imported_puts_its_objects_on_the_current_layer()
    {
        string fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".svg");
        File.WriteAllText(fileName, "<svg xmlns=\"http://www.w3.org/2000/svg\"><circle cx=\"10\" cy=\"10\" r=\"5\" fill=\"none\" stroke=\"black\"/></svg>");
        FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = fileName } };
        (FrameImpl frame, ModelView view) = Frame(withDialogs);
        frame.SnapMode = 0;
        try
        {
            Project opened = Project.ReadFromFile(fileName);
            Assert.Same(opened.LayerList.Current, Assert.Single(opened.GetActiveModel().AllObjects).Layer);
            frame.Project.LayerList.Current = frame.Project.LayerList.CreateOrFind("DRAFT");
            frame.OnCommand("MenuId.Import.SVG");
            Click(view, 50, 50);
            Assert.Same(frame.Project.LayerList.Current, Assert.Single(view.Model.AllObjects).Layer);
        }
        finally
        {
            File.Delete(fileName);
        }
    }

    // Import CAD's dialog offers the STEP, SAT and STL files (and all files) that it reads: a 10 mm cube's STL file picked
    // in it comes in as a solid of 1000
    [Fact]
    public void Import_cad_offers_step_sat_and_stl_files_and_brings_in_an_stl_cube()
    {
        string stl = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".stl");
        Project cube = Project.CreateSimpleProject();
        cube.GetActiveModel().Add(Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis));
        cube.WriteDetachedFileOutput(stl, "stl", null, Color.White);
        FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = stl } };
        (FrameImpl frame, ModelView view) = Frame(withDialogs);
        frame.SnapMode = 0;
        try
        {
            frame.OnCommand("MenuId.Import");
            string[] patterns = Assert.Single(withDialogs.Dialogs.Shown).filter.Split('|').Where((_, i) => i % 2 == 1).ToArray();
            Assert.Equal(new[] { "*.step;*.stp", "*.sat", "*.stl", "*.*" }, patterns.Skip(4));
            Click(view, 50, 50);
            Assert.Equal(1000.0, Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects)).Volume(1e-6), 6);
        }
        finally
        {
            File.Delete(stl);
        }
    }

    static Ellipse Circle(GeoPoint center, GeoVector normal, double radius)
    {
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(new Plane(center, normal), center, radius);
        return circle;
    }

    static void Add(ModelView view, params IGeoObject[] objects)
    {
        using (view.Model.Undo.UndoFrame) foreach (IGeoObject go in objects) view.Model.Add(go);
    }

    [Fact]
    public void A_three_point_arc_passes_through_its_three_points()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;

        frame.OnCommand("MenuId.Constr.Arc.3Points");
        Click(view, 0, 0);
        Click(view, 50, 50);
        Click(view, 100, 0);

        Ellipse arc = Assert.IsType<Ellipse>(Assert.Single(view.Model.AllObjects));
        Assert.True(Precision.IsEqual(new GeoPoint(50, 0, 0), arc.Center));
        Assert.Equal(50.0, arc.Radius, 9);
        Assert.Equal(Math.PI * 50.0, arc.Length, 6);
    }

    [Fact]
    public void Move_and_copy_go_to_the_clicked_point_whatever_the_direction()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;
        Ellipse circle = Circle(GeoPoint.Origin, GeoVector.ZAxis, 10);
        Add(view, circle);

        frame.SelectedObjects = new GeoObjectList(circle);
        frame.OnCommand("MenuId.IxviTo.Modify.Move");
        Click(view, 0, 0);
        Click(view, 0, -80);
        Assert.True(Precision.IsEqual(new GeoPoint(0, -80, 0), circle.Center));
        Assert.IsType<Actions.SelectObjectsAction>(frame.ActiveAction);

        frame.SelectedObjects = new GeoObjectList(circle);
        frame.OnCommand("MenuId.IxviTo.Modify.Copy");
        Click(view, 0, -80);
        Click(view, -60, -160);
        Ellipse copy = view.Model.AllObjects.OfType<Ellipse>().Single(e => !ReferenceEquals(e, circle));
        Assert.True(Precision.IsEqual(new GeoPoint(-60, -160, 0), copy.Center));
    }

    // copied in the XY plane and pasted with the XZ plane current, the copy stands in XZ; pasted with XY current, where it was
    [Fact]
    public void Paste_puts_the_copies_on_the_drawing_plane_current_when_pasting()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Ellipse circle = Circle(new GeoPoint(100, 250, 0), GeoVector.ZAxis, 20);
        Add(view, circle);

        frame.SelectedObjects = new GeoObjectList(circle);
        frame.OnCommand("MenuId.Edit.Copy");
        frame.OnCommand("MenuId.DrawingPlane.StandardXZ");
        frame.OnCommand("MenuId.Edit.Paste");
        Ellipse inXZ = Assert.IsType<Ellipse>(Assert.Single(frame.SelectedObjects));
        Assert.True(Precision.IsEqual(new GeoPoint(100, 0, 250), inXZ.Center));
        Assert.True(Precision.SameDirection(GeoVector.YAxis, inXZ.Plane.Normal, true));

        frame.OnCommand("MenuId.DrawingPlane.StandardXY");
        frame.OnCommand("MenuId.Edit.Paste");
        Ellipse inXY = Assert.IsType<Ellipse>(Assert.Single(frame.SelectedObjects));
        Assert.True(Precision.IsEqual(circle.Center, inXY.Center));
        Assert.True(Precision.SameDirection(GeoVector.ZAxis, inXY.Plane.Normal, true));
    }

    // a line on red L and a reference to block B holding a line and an attribute text on L, copied; pasted into a drawing with its own B,
    // whose L is then made green, and twice into a new drawing: the first lists B and "B (2)", the second only B (both references to it),
    // its L red and shown, and the pasted line, the block's line and the attribute texts on it; two undo steps take it all back
    [Fact]
    public void Paste_into_another_drawing_leaves_the_copied_block_definition_as_it_was()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Line line = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(50, 0, 0));
        line.Layer = frame.Project.LayerList.CreateOrFind("L");
        line.Layer.ColorDef = new RalveLin.Attribute.ColorDef("red", Color.Red);
        Block block = Block.Construct();
        block.Name = "B";
        block.Add(line.Clone());
        Text tag = Text.Construct();
        tag.Layer = line.Layer;
        block.AddAttributeDefinition(new BlockAttributeDefinition { Tag = "T", TextTemplate = tag });
        frame.Project.AddBlockDefinition(block);
        BlockRef reference = BlockRef.Construct(block);
        Add(view, line, reference);
        frame.SelectedObjects = new GeoObjectList(line, reference);
        frame.OnCommand("MenuId.Edit.Copy");

        (FrameImpl second, _) = Frame();
        Block own = Block.Construct();
        own.Name = "B";
        second.Project.AddBlockDefinition(own);
        second.OnCommand("MenuId.Edit.Paste");
        Assert.Equal(new[] { "B", "B (2)" }, second.Project.SymbolList.OfType<Block>().Select(b => b.Name));
        second.Project.LayerList.Find("L").ColorDef = new RalveLin.Attribute.ColorDef("green", Color.Green);

        (FrameImpl third, ModelView thirdView) = Frame();
        thirdView.SetLayerVisibility(third.Project.LayerList.Current, true);
        third.OnCommand("MenuId.Edit.Paste");
        third.OnCommand("MenuId.Edit.Paste");
        Block pasted = Assert.IsType<Block>(Assert.Single(third.Project.SymbolList));
        Assert.Equal(2, thirdView.Model.AllObjects.OfType<BlockRef>().Count(r => r.ReferencedBlock == pasted));
        Assert.Equal("B", pasted.Name);
        RalveLin.Attribute.Layer layer = third.Project.LayerList.Find("L");
        Assert.Equal(Color.Red, layer.ColorDef.Color);
        Assert.Same(layer, pasted.Child(0).Layer);
        Assert.Same(layer, third.SelectedObjects.OfType<Line>().Single().Layer);
        Assert.Same(layer, pasted.AttributeDefinitions[0].TextTemplate.Layer);
        Assert.Same(layer, third.SelectedObjects.OfType<BlockRef>().Single().BlockAttributes[0].TextTemplate.Layer);
        Assert.True(thirdView.IsLayerVisible(layer));
        third.OnCommand("MenuId.Edit.Undo");
        third.OnCommand("MenuId.Edit.Undo");
        Assert.Empty(thirdView.Model.AllObjects);
        Assert.Empty(third.Project.SymbolList);
        Assert.Null(third.Project.LayerList.Find("L"));
    }

    [Fact]
    public void Explode_turns_a_closed_polyline_into_its_segments()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Polyline rectangle = Polyline.FromPoints(new[] { new GeoPoint(0, 0, 0), new GeoPoint(40, 0, 0), new GeoPoint(40, 20, 0), new GeoPoint(0, 20, 0) }, true);
        Add(view, rectangle);

        frame.SelectedObjects = new GeoObjectList(rectangle);
        frame.OnCommand("MenuId.SelectedObjects.Decompose");

        Line[] lines = view.Model.AllObjects.OfType<Line>().ToArray();
        Assert.Equal(4, view.Model.AllObjects.Count());
        Assert.Equal(120.0, lines.Sum(l => l.Length), 9);
        Assert.True(Precision.IsEqual(new GeoPoint(0, 20, 0), lines[3].StartPoint) && Precision.IsEqual(GeoPoint.Origin, lines[3].EndPoint));
        Assert.Equal(4, frame.SelectedObjects.Count);
    }

    // the first and last segment of an open polyline belong to one corner only: a fillet may take all of the first one (r 10 of
    // 15 mm), not more (r 20 leaves the corner sharp)
    [Fact]
    public void Fillet_all_corners_rounds_a_corner_beside_a_short_first_segment_that_it_does_not_share()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        frame.SnapMode = 0;
        Polyline polyline = Polyline.FromPoints(new[] { new GeoPoint(0, 0, 0), new GeoPoint(15, 0, 0), new GeoPoint(15, 60, 0) }, false);
        Add(view, polyline);

        foreach (string radius in new[] { "20", "10" })
        {
            frame.OnCommand("MenuId.RoundMultiple");
            withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, radius);
            Click(view, 15, 30);
        }

        Ellipse arc = Assert.Single(Assert.IsType<GeoObject.Path>(Assert.Single(view.Model.AllObjects)).Curves.OfType<Ellipse>());
        Assert.True(Precision.IsEqual(new GeoPoint(5, 10, 0), arc.Center) && Precision.IsEqual(new GeoPoint(5, 0, 0), arc.StartPoint));
        Assert.Equal(10.0, arc.Radius, 9);
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Same(polyline, Assert.Single(view.Model.AllObjects));
    }

    [Fact]
    public void The_offset_of_a_circle_is_the_concentric_circle()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;
        Add(view, Circle(GeoPoint.Origin, GeoVector.ZAxis, 40));

        frame.OnCommand("MenuId.Aequidist");
        Click(view, 40, 0);
        Click(view, 60, 0);

        Ellipse offset = Assert.IsType<Ellipse>(view.Model.AllObjects.Last());
        Assert.True(offset.IsCircle && !offset.IsArc);
        Assert.Equal(60.0, offset.Radius, 9);
    }

    [Fact]
    public void A_circular_array_over_the_full_turn_spreads_six_copies_sixty_degrees_apart()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;
        Ellipse circle = Circle(new GeoPoint(50, 0, 0), GeoVector.ZAxis, 5);
        Add(view, circle);

        frame.SelectedObjects = new GeoObjectList(circle);
        frame.OnCommand("MenuId.Copy.Circular");
        Click(view, 0, 0);

        double[] angles = view.Model.AllObjects.OfType<Ellipse>().Select(e => Math.Round(Math.Atan2(e.Center.y, e.Center.x) * 180.0 / Math.PI)).OrderBy(a => a).ToArray();
        Assert.Equal(new double[] { -120, -60, 0, 60, 120, 180 }, angles);
    }

    [Fact]
    public void A_full_turn_keeps_its_360_degrees_other_angles_are_directions()
    {
        Assert.Equal(2.0 * Math.PI, new Angle(2.0 * Math.PI).Radian);
        Assert.Equal(360.0, Angle.FromDegree(-360.0).Degree, 9);
        Assert.Equal(270.0, Angle.FromDegree(-90.0).Degree, 9);
        Assert.Equal(0.0, Angle.FromDegree(720.0).Degree, 9);
    }

    [Fact]
    public void A_full_turn_revolve_of_a_rectangle_gives_the_ring()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;
        Polyline rectangle = Polyline.FromPoints(new[] { new GeoPoint(20, 0, 0), new GeoPoint(60, 0, 0), new GeoPoint(60, 30, 0), new GeoPoint(20, 30, 0) }, true);
        Add(view, rectangle);

        frame.SelectedObjects = new GeoObjectList(rectangle);
        frame.OnCommand("MenuId.Constr.Solid.FaceRotate");
        Click(view, 0, 0);
        Click(view, 0, 50);

        Solid ring = Assert.Single(view.Model.AllObjects.OfType<Solid>());
        Assert.Equal(Math.PI * (60 * 60 - 20 * 20) * 30, ring.Volume(1e-3), 3);
    }

    [Fact]
    public void A_loft_solid_away_from_any_solid_is_added_and_Enter_ends_the_action()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Ellipse lower = Circle(GeoPoint.Origin, GeoVector.ZAxis, 40), upper = Circle(new GeoPoint(30, 0, 100), GeoVector.ZAxis, 30);
        Add(view, lower, upper);

        frame.SelectedObjects = new GeoObjectList(lower, upper);
        frame.OnCommand("MenuId.Constr.Solid.Loft");
        Assert.True(frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Enter)));

        Solid loft = Assert.Single(view.Model.AllObjects.OfType<Solid>());
        Assert.Equal(100.0 * Math.PI / 3.0 * (40 * 40 + 40 * 30 + 30 * 30), loft.Volume(1e-3), 3);
        Assert.IsType<Actions.SelectObjectsAction>(frame.ActiveAction);
    }

    // a square of four lines at z 50 picked as a section and picked again is taken out: the loft runs between the circles only
    [Fact]
    public void A_section_chained_from_lines_and_picked_again_is_taken_out_of_the_loft()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Ellipse lower = Circle(GeoPoint.Origin, GeoVector.ZAxis, 40), upper = Circle(new GeoPoint(30, 0, 100), GeoVector.ZAxis, 30);
        GeoPoint[] corners = { new(-100, -100, 50), new(100, -100, 50), new(100, 100, 50), new(-100, 100, 50) };
        Add(view, lower, upper);
        Add(view, Enumerable.Range(0, 4).Select(i => (IGeoObject)Line.TwoPoints(corners[i], corners[(i + 1) % 4])).ToArray());

        frame.SelectedObjects = new GeoObjectList(lower, upper);
        frame.OnCommand("MenuId.Constr.Solid.Loft");
        Click(view, 100, 0);
        Click(view, 100, 0);
        Assert.True(frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Enter)));

        Solid loft = Assert.Single(view.Model.AllObjects.OfType<Solid>());
        Assert.Equal(100.0 * Math.PI / 3.0 * (40 * 40 + 40 * 30 + 30 * 30), loft.Volume(1e-3), 3);
    }

    [Fact]
    public void A_path_loft_of_one_circle_along_a_polyline_sweeps_it_to_a_pipe()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Ellipse profile = Circle(GeoPoint.Origin, GeoVector.XAxis, 10);
        Polyline guide = Polyline.FromPoints(new[] { GeoPoint.Origin, new GeoPoint(150, 0, 0), new GeoPoint(150, 100, 0) }, false);
        Add(view, profile, guide);

        frame.SelectedObjects = new GeoObjectList(profile, guide);
        frame.OnCommand("MenuId.Constr.Solid.PathLoft");
        frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Enter));

        Solid pipe = Assert.Single(view.Model.AllObjects.OfType<Solid>());
        Assert.Equal(Math.PI * 10 * 10 * 250, pipe.Volume(1e-3), 3);
    }

    // a circle above a box 100 x 60 x 40 seen from above: the click on the circle selects it, not the box under it
    [Fact]
    public void A_click_selects_the_curve_above_a_solid_not_the_solid_under_it()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(new Plane(new GeoPoint(0, 0, 60), GeoVector.ZAxis), new GeoPoint(30, 30, 60), 12);
        using (frame.Project.Undo.UndoFrame)
        {
            view.Model.Add(Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis));
            view.Model.Add(circle);
        }

        Click(view, 42, 30);

        Assert.Same(circle, Assert.Single(frame.SelectedObjects));
    }

    // a sheet 420 x 297 shown in a layout view (paper (x, y) at pixel (x, 300 - y)) and made active, over a box 100 x 60 x 40
    static (FrameWithControlCenter frame, LayoutView sheet) Sheet(string fileName = null, Solid body = null)
    {
        FrameWithControlCenter frame = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = fileName } };
        (_, ModelView view) = Frame(frame);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(body ?? Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis));
        LayoutView sheet = new(new Layout(frame.Project) { Name = "Sheet", PaperWidth = 420, PaperHeight = 297 }, frame.Project);
        sheet.Projection.SetPlacement(1.0, 0.0, 300.0);
        sheet.Connect(new ScreenlessCanvas(frame));
        frame.AddView(sheet);
        frame.ActiveView = sheet;
        return (frame, sheet);
    }

    static void ClickPaper(IView sheet, double x, double y) => Click(sheet, x - 100, y - 200);

    static void Enter(FrameImpl frame) => frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Enter));

    // the frame of a placed view: the projected extent at the scale (1) and 2.5 mm around it, centred where clicked
    static void AssertArea(LayoutPatch patch, double x, double y, double width, double height)
    {
        BoundingRect area = patch.Area.Extent;
        Assert.Equal(x, area.GetCenter().x, 6);
        Assert.Equal(y, area.GetCenter().y, 6);
        Assert.Equal(width + 5, area.Width, 6);
        Assert.Equal(height + 5, area.Height, 6);
    }

    // the base view command places the front view at scale 1 where clicked and goes on with the views projected from it
    // (the top view above, the right view beside it) until Enter; the projected view command refuses a click on the bare
    // paper, takes the right view clicked as its source and projects the top view seen from it above it; undo removes it
    [Fact]
    public void Base_and_projected_views_are_placed_where_clicked_on_the_sheet()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet();

        Assert.True(frame.OnCommand("MenuId.ViewBase"));
        Assert.Equal(7, Assert.IsType<Actions.ConstructAction.MultipleChoiceInput>(((Actions.ConstructAction)frame.ActiveAction).Inputs[0]).Choices.Length);
        ClickPaper(sheet, 120, 200);
        ClickPaper(sheet, 120, 262);
        ClickPaper(sheet, 220, 200);
        Enter(frame);
        Assert.IsType<Actions.SelectObjectsAction>(frame.ActiveAction);
        Assert.True(frame.OnCommand("MenuId.ViewProject"));
        ClickPaper(sheet, 300, 60);
        Assert.Equal(StringTable.GetString("ViewProject.Error.Source"), ((Actions.ConstructAction)frame.ActiveAction).Inputs[0].ErrorText);
        Assert.NotEqual("ViewProject.Error.Source", StringTable.GetString("ViewProject.Error.Source"));
        ClickPaper(sheet, 220, 200);
        ClickPaper(sheet, 220, 270);

        LayoutPatch[] views = sheet.Layout.Patches;
        Assert.Equal(4, views.Length);
        AssertArea(views[0], 120, 200, 100, 40);
        AssertArea(views[1], 120, 262, 100, 60);
        AssertArea(views[2], 220, 200, 60, 40);
        AssertArea(views[3], 220, 270, 60, 100);
        Assert.True(frame.OnCommand("MenuId.Edit.Undo"));
        Assert.Equal(3, sheet.Layout.PatchCount);
    }

    // as in the program, each click is followed by a move to where the mouse already is (Windows Forms raises one): Enter
    // right after a projected view is clicked ends the command instead of placing that view a second time
    [Fact]
    public void Enter_right_after_a_projected_view_is_clicked_ends_the_command()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet();
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        ClickPaper(sheet, 120, 262);
        sheet.OnMouseMove(new MouseEventArgs(MouseButtons.None, 0, 120, 300 - 262, 0));
        Enter(frame);

        Assert.Equal(2, sheet.Layout.PatchCount);
        Assert.IsType<Actions.SelectObjectsAction>(frame.ActiveAction);
    }

    // a section through the middle of the front view: its source clicked, the cutting points clicked and ended by Enter, the
    // section view (seen from the right) placed where clicked with the cutting-line annotation and its title; Export 2D
    // writes them to the drawing file at these paper coordinates
    [Fact]
    public void A_section_view_is_cut_along_the_points_clicked_and_exported_with_its_annotation()
    {
        string fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jdc");
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet(fileName);
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        Enter(frame);
        try
        {
            Assert.True(frame.OnCommand("MenuId.ViewSection"));
            ClickPaper(sheet, 100, 195);
            ClickPaper(sheet, 120, 228);
            ClickPaper(sheet, 120, 172);
            Enter(frame);
            ClickPaper(sheet, 250, 200);

            LayoutPatch section = sheet.Layout.Patches[1];
            Assert.Equal(Actions.LayoutDrawingViewKind.Section, section.DrawingViewKind);
            AssertArea(section, 250, 200, 60, 40);
            Assert.True(frame.OnCommand("MenuId.LayoutView.Export2D"));
            IGeoObject[] exported = Project.ReadFromFile(fileName).GetActiveModel().AllObjects.ToArray();
            Text title = Assert.Single(exported.OfType<Text>(), text => text.TextString == "A-A");
            Assert.Equal(250.0, title.Location.x, 6);
            Assert.Contains(exported.OfType<Line>(), line => Precision.IsEqual(line.StartPoint, new GeoPoint(120, 228, 0)) && Precision.IsEqual(line.EndPoint, new GeoPoint(120, 172, 0)));
            Assert.Equal(280.0, exported.OfType<Line>().Max(line => line.GetExtent(0.0).Xmax), 6);
        }
        finally
        {
            File.Delete(fileName);
        }
    }

    // the section through the middle of the front view (model x 50, looking toward -X) of the box and a small box at x 70..90:
    // the view shows the box cut at x 50, its cut face 60 x 40 (scale 1) hatched at the stored angle, and nothing of the small
    // box on the side the cut takes away; on the sheet as in Export 2D, and after save and reopen
    [Fact]
    public void A_section_view_shows_the_part_cut_at_its_cutting_line_with_the_cut_face_hatched()
    {
        string fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jdc");
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet(fileName);
        using (frame.Project.Undo.UndoFrame) frame.Project.GetActiveModel().Add(Make3D.MakeBox(new GeoPoint(70, -15, 0), 20 * GeoVector.XAxis, 10 * GeoVector.YAxis, 20 * GeoVector.ZAxis));
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        Enter(frame);
        frame.OnCommand("MenuId.ViewSection");
        ClickPaper(sheet, 100, 195);
        ClickPaper(sheet, 120, 228);
        ClickPaper(sheet, 120, 172);
        Enter(frame);
        ClickPaper(sheet, 250, 200);
        LayoutPatch section = sheet.Layout.Patches[1];
        frame.Project.AddLayout(sheet.Layout);
        string saved = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jdc");
        try
        {
            Assert.True(frame.Project.WriteToFile(saved));
            Project reopened = Project.ReadFromFile(saved);
            Assert.True(frame.OnCommand("MenuId.LayoutView.Export2D"));
            foreach (Project drawing in new[] { Project.ReadFromFile(fileName), Actions.Layout2DExportOperations.CreateProject(new LayoutView(reopened.GetLayout(0), reopened), out _) })
            {
                IGeoObject[] exported = drawing.GetActiveModel().AllObjects.ToArray();
                Hatch hatch = Assert.Single(exported.OfType<Hatch>());
                BoundingRect face = hatch.CompoundShape.GetExtent();
                Assert.Equal(60.0, face.Width, 6);
                Assert.Equal(40.0, face.Height, 6);
                Assert.Equal(section.SectionHatchAngle.Radian, Assert.IsType<RalveLin.Attribute.HatchStyleTripleLines>(hatch.HatchStyle).LineAngle.Radian, 9);
                BoundingRect area = section.Area.Extent, near = face;
                near.Inflate(1e-6);
                ICurve[] inView = exported.OfType<ICurve>().Where(c => area.Contains(((IGeoObject)c).GetExtent(0.0).GetExtent(Projection.FromTop))).ToArray();
                Assert.NotEmpty(inView);
                Assert.All(inView, c => Assert.True(near.Contains(((IGeoObject)c).GetExtent(0.0).GetExtent(Projection.FromTop)), ((IGeoObject)c).GetExtent(0.0).ToString()));
            }
        }
        finally
        {
            File.Delete(fileName);
            File.Delete(saved);
        }
    }

    // the same two boxes made into one block and inserted: cut and hatched as they are outside a block, the block left as it was
    [Fact]
    public void A_section_view_cuts_and_hatches_the_solids_inside_a_block()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet();
        Model model = frame.Project.GetActiveModel();
        Block block = Block.Construct();
        using (frame.Project.Undo.UndoFrame)
        {
            block.Add(new GeoObjectList(model[0], Make3D.MakeBox(new GeoPoint(70, -15, 0), 20 * GeoVector.XAxis, 10 * GeoVector.YAxis, 20 * GeoVector.ZAxis)));
            model.Add(BlockRef.Construct(block));
        }
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        Enter(frame);
        frame.OnCommand("MenuId.ViewSection");
        ClickPaper(sheet, 100, 195);
        ClickPaper(sheet, 120, 228);
        ClickPaper(sheet, 120, 172);
        Enter(frame);
        ClickPaper(sheet, 250, 200);

        IGeoObject[] exported = Actions.Layout2DExportOperations.CreateProject(sheet, out _).GetActiveModel().AllObjects.ToArray();
        BoundingRect face = Assert.Single(exported.OfType<Hatch>()).CompoundShape.GetExtent(), near = face, area = sheet.Layout.Patches[1].Area.Extent;
        Assert.Equal(60.0, face.Width, 6);
        Assert.Equal(40.0, face.Height, 6);
        near.Inflate(1e-6);
        Assert.All(exported.OfType<ICurve>().Select(c => ((IGeoObject)c).GetExtent(0.0).GetExtent(Projection.FromTop)).Where(area.Contains), e => Assert.True(near.Contains(e), e.ToString()));
        Assert.Equal(new[] { 4000.0, 240000.0 }, block.Children.OfType<Solid>().Select(b => Math.Round(b.Volume(1e-6), 3)).OrderBy(v => v));
    }

    // the cutting points typed into the action page make the same section as the clicked ones
    [Fact]
    public void A_section_view_takes_typed_cutting_points()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet();
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        Enter(frame);
        frame.OnCommand("MenuId.ViewSection");
        ClickPaper(sheet, 100, 195);
        frame.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "120; 228; 0");
        frame.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "120; 172; 0");
        Enter(frame);
        ClickPaper(sheet, 250, 200);

        BoundingRect face = Assert.Single(Actions.Layout2DExportOperations.CreateProject(sheet, out _).GetActiveModel().AllObjects.OfType<Hatch>()).CompoundShape.GetExtent();
        Assert.Equal(60.0, face.Width, 6);
        Assert.Equal(40.0, face.Height, 6);
    }

    // cutting points typed before the source view is taken are each kept: the front view clicked once then asks for the
    // next cutting point, and Enter places the section seen from the right, as after the points typed after the source
    [Fact]
    public void Cutting_points_typed_before_the_source_view_are_each_kept()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet();
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        Enter(frame);
        frame.OnCommand("MenuId.ViewSection");
        frame.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "120; 228; 0");
        frame.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "120; 172; 0");
        ClickPaper(sheet, 100, 195);
        Assert.Equal("ViewSection.CuttingPoint", ((Actions.ConstructAction)frame.ActiveAction).CurrentInputResourceId);
        Enter(frame);
        ClickPaper(sheet, 250, 200);

        AssertArea(sheet.Layout.Patches[1], 250, 200, 60, 40);
        Assert.Equal(-1.0, sheet.Layout.Patches[1].Projection.Direction.x, 6);
    }

    // Return pressed again in the value box after the typed cutting points adds no second point: Escape then ends the chain
    // and the section is placed where clicked, its cutting line drawn as after clicked points (one chain line, a 5 mm thick
    // mark at each end)
    [Fact]
    public void A_typed_cutting_point_confirmed_again_is_not_added_a_second_time()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet();
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        Enter(frame);
        frame.OnCommand("MenuId.ViewSection");
        ClickPaper(sheet, 100, 195);
        frame.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "120; 228; 0");
        frame.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "120; 172; 0");
        frame.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "120; 172; 0");
        frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Escape));
        ClickPaper(sheet, 250, 200);

        AssertArea(sheet.Layout.Patches[1], 250, 200, 60, 40);
        Line[] lines = Assert.Single(sheet.Layout.PaperModel.OfType<Block>()).Children.OfType<Line>().ToArray();
        Assert.Single(lines, line => Precision.IsEqual(line.StartPoint, new GeoPoint(120, 228, 0)) && Precision.IsEqual(line.EndPoint, new GeoPoint(120, 172, 0)));
        Assert.DoesNotContain(lines, line => Precision.IsEqual(line.StartPoint, line.EndPoint));
        Assert.Contains(lines, line => Precision.IsEqual(line.StartPoint, new GeoPoint(120, 172, 0)) && Precision.IsEqual(line.EndPoint, new GeoPoint(120, 177, 0)));
    }

    // a source view typed into the action page is picked as a click there is: a point on the bare paper is refused with the
    // message and the command waits; the front view typed gives the projected top view, the auxiliary view and, after the
    // cutting points, the section view
    [Fact]
    public void A_source_view_typed_into_the_action_page_is_picked_as_a_click_there()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet();
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        Enter(frame);
        void TypeSource(string point) => frame.Explorer.Pages["Action"].Entries[0].EndEdit(false, true, point);

        frame.OnCommand("MenuId.ViewProject");
        Actions.ConstructAction project = (Actions.ConstructAction)frame.ActiveAction;
        TypeSource("300; 60; 0");
        Assert.Same(project, frame.ActiveAction);
        Assert.Equal(StringTable.GetString("ViewProject.Error.Source"), project.Inputs[0].ErrorText);
        TypeSource("100; 195; 0");
        ClickPaper(sheet, 120, 262);
        Enter(frame);
        frame.OnCommand("MenuId.ViewAuxiliary");
        TypeSource("100; 195; 0");
        ClickPaper(sheet, 170, 205);
        ClickPaper(sheet, 330, 120);
        frame.OnCommand("MenuId.ViewSection");
        TypeSource("100; 195; 0");
        ClickPaper(sheet, 120, 228);
        ClickPaper(sheet, 120, 172);
        Enter(frame);
        ClickPaper(sheet, 250, 200);

        LayoutPatch[] views = sheet.Layout.Patches;
        AssertArea(views[1], 120, 262, 100, 60);
        AssertArea(views[2], 330, 200, 60, 40);
        AssertArea(views[3], 250, 200, 60, 40);
        Assert.Equal(Actions.LayoutDrawingViewKind.Section, views[3].DrawingViewKind);
    }

    // a bare-paper point typed into the 元の図 row after the front view was taken is refused with the message and leaves the
    // view taken: Enter twice after clicked cutting points, or Escape twice after typed ones, starts the placement (A-A, B-B)
    [Fact]
    public void A_source_refused_after_the_view_was_taken_leaves_the_section_its_view()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet();
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        Enter(frame);
        void Type(int row, string point) => frame.Explorer.Pages["Action"].Entries[row].EndEdit(false, true, point);

        frame.OnCommand("MenuId.ViewSection");
        Type(0, "100; 195; 0");
        Type(0, "300; 60; 0");
        Assert.Equal(StringTable.GetString("ViewProject.Error.Source"), ((Actions.ConstructAction)frame.ActiveAction).Inputs[0].ErrorText);
        ClickPaper(sheet, 120, 228);
        ClickPaper(sheet, 120, 172);
        Enter(frame);
        Enter(frame);
        ClickPaper(sheet, 250, 200);
        frame.OnCommand("MenuId.ViewSection");
        ClickPaper(sheet, 100, 195);
        Type(1, "110; 228; 0");
        Type(1, "110; 172; 0");
        Type(0, "300; 60; 0");
        frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Escape));
        frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Escape));
        ClickPaper(sheet, 250, 120);

        Assert.All(sheet.Layout.Patches.Skip(1), view => Assert.Equal(Actions.LayoutDrawingViewKind.Section, view.DrawingViewKind));
        AssertArea(sheet.Layout.Patches[1], 250, 200, 60, 40);
        AssertArea(sheet.Layout.Patches[2], 250, 120, 60, 40);
    }

    // no source taken: Tab to the cutting points, two clicked, Enter, Enter (then Escape) fix the 元の図 row at the bare paper
    // it shows, which is refused with the message; the command waits, and the front view clicked then starts the placement
    [Fact]
    public void Enter_or_Escape_without_a_source_view_refuses_the_source_and_waits_for_one()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet();
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        Enter(frame);
        frame.OnCommand("MenuId.ViewSection");
        frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Tab));
        ClickPaper(sheet, 120, 228);
        ClickPaper(sheet, 120, 172);
        Enter(frame);
        Enter(frame);
        frame.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Escape));

        Assert.Equal(StringTable.GetString("ViewProject.Error.Source"), ((Actions.ConstructAction)frame.ActiveAction).Inputs[0].ErrorText);
        ClickPaper(sheet, 100, 195);
        ClickPaper(sheet, 250, 200);
        Assert.Equal(Actions.LayoutDrawingViewKind.Section, sheet.Layout.Patches[1].DrawingViewKind);
        AssertArea(sheet.Layout.Patches[1], 250, 200, 60, 40);
    }

    // a horizontal dimension clicked near the ends of the front view's bottom edge (paper y 180, x 70..170) is taken onto them
    // and linked to that edge: after the box's +X face is offset by 20 (as Offset faces applies it) it ends at the new corner,
    // and undo puts it back
    [Fact]
    public void A_dimension_placed_on_a_drawing_view_follows_an_offset_face_of_the_model()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet();
        frame.Project.AddLayout(sheet.Layout);
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        Enter(frame);
        frame.OnCommand("MenuId.Constr.Horizontal.Dimension");
        ClickPaper(sheet, 72, 179);
        ClickPaper(sheet, 168, 181);
        ClickPaper(sheet, 120, 170);
        Dimension dimension = sheet.Layout.PaperModel.OfType<Dimension>().Single();
        Assert.Equal(new GeoPoint(170, 180, 0), dimension.GetPoint(1));

        Shell shell = frame.Project.GetActiveModel().OfType<Solid>().Single().Shells[0];
        Parametric offset = new(shell);
        Assert.True(offset.OffsetFacesOriented(shell.Faces.Where(f => f.GetExtent(0.0).Xmin > 99), 20) && offset.Apply());
        Assert.True(Actions.FaceEditResult.ApplyAll(frame, new[] { new Actions.FaceEditResult { Original = shell, Replacement = offset.Result(), OffsetHistory = offset } }));
        Assert.Equal(new GeoPoint(70, 180, 0), dimension.GetPoint(0));
        Assert.Equal(new GeoPoint(190, 180, 0), dimension.GetPoint(1));
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Equal(new GeoPoint(170, 180, 0), dimension.GetPoint(1));
    }

    // a radius dimension clicked on the hole's circle (radius 10, scale 1) in the top view above the front view is made on
    // that circle and linked to the hole's edge
    [Fact]
    public void A_radius_dimension_is_made_on_a_hole_circle_of_a_drawing_view_and_linked_to_its_edge()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet(null, Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis).Subtract(Make3D.MakeCylinder(new GeoPoint(50, 30, -5), 10 * GeoVector.XAxis, 50 * GeoVector.ZAxis)).Single());
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        ClickPaper(sheet, 120, 262);
        Enter(frame);
        frame.OnCommand("MenuId.Constr.Radius.Dimension");
        ClickPaper(sheet, 129, 263);
        ClickPaper(sheet, 150, 285);

        Dimension dimension = sheet.Layout.PaperModel.OfType<Dimension>().Single();
        Assert.Equal(10, dimension.Radius, 6);
        Assert.Equal(0, dimension.GetPoint(0) | new GeoPoint(120, 262, 0), 6);
        Assert.Equal(Actions.LayoutDrawingViewKind.Projected, sheet.Layout.Patches.Single(p => p.DrawingViewId == dimension.AssociativeDimension.DrawingViewId).DrawingViewKind);
    }

    // an angle dimension measures the angle on the side where it is placed, whatever the order of the clicks: three points
    // (vertex, then legs along 0° and -45°), four points and two picked lines (the lines x = 70 and y = 0 meeting at (70, 0)),
    // placed inside the wedge or corner and outside it
    [Fact]
    public void An_angle_dimension_measures_the_angle_on_the_side_where_it_is_placed()
    {
        static double Degrees(string command, params double[] clicks)
        {
            (FrameImpl frame, ModelView view) = Frame();
            using (frame.Project.Undo.UndoFrame) view.Model.Add(new GeoObjectList(Line.TwoPoints(new GeoPoint(70, 0, 0), new GeoPoint(70, -40, 0)), Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(40, 0, 0))));
            frame.OnCommand(command);
            for (int i = 0; i < clicks.Length; i += 2) Click(view, clicks[i], clicks[i + 1]);
            return view.Model.AllObjects.OfType<Dimension>().Single().Decompose().OfType<Ellipse>().Single().SweepParameter * 180 / Math.PI;
        }
        Assert.Equal(45, Degrees("MenuId.Constr.Angle.Dimension.3p", 0, 0, 40, 0, 30, -30, 18, -8), 6);
        Assert.Equal(315, Degrees("MenuId.Constr.Angle.Dimension.3p", 0, 0, 40, 0, 30, -30, -20, 0), 6);
        Assert.Equal(90, Degrees("MenuId.Constr.Angle.Dimension.4p", 70, 0, 70, -40, 0, 0, 40, 0, 62, -8), 6);
        Assert.Equal(270, Degrees("MenuId.Constr.Angle.Dimension.4p", 70, 0, 70, -40, 0, 0, 40, 0, 78, 8), 6);
        // the first line's points clicked ending at the corner
        Assert.Equal(90, Degrees("MenuId.Constr.Angle.Dimension.4p", 70, -40, 70, 0, 0, 0, 40, 0, 62, -8), 6);
        Assert.Equal(270, Degrees("MenuId.Constr.Angle.Dimension.4p", 70, -40, 70, 0, 0, 0, 40, 0, 78, 8), 6);
        Assert.Equal(90, Degrees("MenuId.Constr.Angle.Dimension.Objects", 70, -30, 30, 0, 62, -8), 6);
        Assert.Equal(270, Degrees("MenuId.Constr.Angle.Dimension.Objects", 70, -30, 30, 0, 78, 8), 6);
    }

    // a three point angle clicked on the front view's bottom left corner (70, 180), its bottom edge and its left edge, placed
    // inside the corner (90) and outside it (270), is linked to those two edges: with the box moved by -20 along X the
    // linked dimensions, brought up to date, have their vertex at the new corner (50, 180) and keep their side
    [Fact]
    public void An_angle_dimension_placed_on_a_drawing_view_follows_its_edges()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet();
        frame.Project.AddLayout(sheet.Layout);
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        Enter(frame);
        foreach ((double x, double y) in new[] { (85.0, 195.0), (60.0, 170.0) })
        {
            frame.OnCommand("MenuId.Constr.Angle.Dimension.3p");
            ClickPaper(sheet, 70, 180);
            ClickPaper(sheet, 120, 180);
            ClickPaper(sheet, 70, 200);
            ClickPaper(sheet, x, y);
        }

        frame.Project.GetActiveModel().OfType<Solid>().Single().Modify(ModOp.Translate(-20, 0, 0));
        sheet.UpdateAssociativeDimensionsForPatch(sheet.Layout.Patches.Single(), false);
        Dimension[] dimensions = sheet.Layout.PaperModel.OfType<Dimension>().ToArray();
        Assert.All(dimensions, d => Assert.Equal(0, d.GetPoint(0) | new GeoPoint(50, 180, 0), 6));
        Assert.Equal(new[] { 90.0, 270.0 }, dimensions.Select(d => Math.Round(d.Decompose().OfType<Ellipse>().Single().SweepParameter * 180 / Math.PI, 6)));
    }

    // the box with a through hole along Z and its top edge at x = 100 chamfered 20/20: Export 2D of its front, top and right
    // views keeps each edge once where edges meet or fall on the same place on paper (the top view's long edges beside the
    // chamfer, the right view's outline pieces), the top view's hole circle and both hole lines of the front view
    [Fact]
    public void Export_2D_of_the_front_top_and_right_views_keeps_each_edge_once()
    {
        string fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jdc");
        Solid holed = Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis).Subtract(Make3D.MakeCylinder(new GeoPoint(50, 30, -5), 10 * GeoVector.XAxis, 50 * GeoVector.ZAxis)).Single();
        Face top = holed.Shells[0].Faces.Single(f => f.Surface is PlaneSurface && f.GetExtent(0.0).Zmin > 39);
        Edge edge = top.AllEdges.Single(e => e.Curve3D.GetExtent().Xmin > 99);
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet(fileName, Solid.MakeSolid((Shell)Make3D.MakeChamfer(top, new[] { edge }, 20, 20, out _).Single()));
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 70, 110);
        ClickPaper(sheet, 70, 170);
        ClickPaper(sheet, 200, 110);
        Enter(frame);
        try
        {
            Assert.True(frame.OnCommand("MenuId.LayoutView.Export2D"));
            ICurve[] curves = Project.ReadFromFile(fileName).GetActiveModel().AllObjects.OfType<ICurve>().ToArray();
            bool Has(double x0, double y0, double x1, double y1) => curves.Count(c => (c.StartPoint | new GeoPoint(x0, y0, 0)) + (c.EndPoint | new GeoPoint(x1, y1, 0)) < 1e-6 || (c.StartPoint | new GeoPoint(x1, y1, 0)) + (c.EndPoint | new GeoPoint(x0, y0, 0)) < 1e-6) == 1;

            Assert.Equal(25, curves.Length);
            Assert.True(Has(20, 140, 100, 140) && Has(20, 200, 100, 200));
            Assert.Equal(new[] { "70 160", "70 180" }, curves.Where(c => Math.Abs((c.PointAt(0.5) | new GeoPoint(70, 170, 0)) - 10) < 1e-4).Select(c => $"{c.PointAt(0.5).x:0.####} {c.PointAt(0.5).y:0.####}").OrderBy(p => p));
            Assert.True(Has(60, 90, 60, 130) && Has(80, 90, 80, 130));
            Assert.True(Has(170, 90, 170, 110) && Has(170, 110, 170, 130) && Has(230, 90, 230, 110) && Has(230, 110, 230, 130));
        }
        finally
        {
            File.Delete(fileName);
        }
    }

    // an auxiliary view of the face seen edge-on where clicked in the front view (its right edge: the right face, not the
    // front face under it, which would give the front view again), placed along that face's normal
    [Fact]
    public void An_auxiliary_view_of_the_face_clicked_is_placed_where_clicked()
    {
        (FrameWithControlCenter frame, LayoutView sheet) = Sheet();
        frame.OnCommand("MenuId.ViewBase");
        ClickPaper(sheet, 120, 200);
        Enter(frame);

        Assert.True(frame.OnCommand("MenuId.ViewAuxiliary"));
        ClickPaper(sheet, 100, 195);
        ClickPaper(sheet, 170, 205);
        ClickPaper(sheet, 330, 120);

        AssertArea(sheet.Layout.Patches[1], 330, 200, 60, 40);
        Assert.IsType<Actions.SelectObjectsAction>(frame.ActiveAction);
    }

    // Fillet from the ribbon: the radius typed, one edge clicked from above, Enter (the solid in the view is replaced)
    static Solid FilletClicked(Solid solid, string command, string radius, double x, double y)
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(solid);
        Assert.True(frame.OnCommand(command));
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, radius);
        Click(view, x, y);
        Enter(frame);
        return Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects));
    }

    // the top rim of a cylinder r20 h50 is two half circles; one of them clicked, rounded r5: the whole rim is rounded, the
    // section r² - πr²/4 outside the arc goes round the axis at its centroid 20 - r + r/(6(1 - π/4)) (Pappus)
    [Fact]
    public void Fillet_of_one_half_of_a_cylinder_rim_clicked_rounds_the_whole_rim()
    {
        Solid rounded = FilletClicked(Make3D.MakeCylinder(new GeoPoint(0, 0, -50), 20 * GeoVector.XAxis, 50 * GeoVector.ZAxis), "MenuId.Fillet", "5", 0, 20);
        Assert.Equal(62195.30971, rounded.Volume(1e-6), 5);
    }

    // a radius of 30 does not fit the rim of the cylinder r20: refused, the cylinder stays as it was
    [Fact]
    public void Fillet_of_a_cylinder_rim_with_a_radius_beyond_the_rim_is_refused()
    {
        Solid rounded = FilletClicked(Make3D.MakeCylinder(new GeoPoint(0, 0, -50), 20 * GeoVector.XAxis, 50 * GeoVector.ZAxis), "MenuId.Fillet", "30", 0, 20);
        Assert.Equal(62831.85307, rounded.Volume(1e-6), 5);
    }

    // a box 100 x 60 x 20 with a hole r10 through it; one half of the hole's top rim clicked, rounded r2: the whole rim
    [Fact]
    public void Fillet_of_one_half_of_a_hole_rim_clicked_rounds_the_whole_rim()
    {
        Solid box = Make3D.MakeBox(new GeoPoint(0, 0, -20), 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 20 * GeoVector.ZAxis);
        Solid holed = Solid.Subtract(box, Make3D.MakeCylinder(new GeoPoint(50, 30, -30), 10 * GeoVector.XAxis, 40 * GeoVector.ZAxis))[0];
        Assert.Equal(113660.47, FilletClicked(holed, "MenuId.Fillet", "2", 50, 40).Volume(1e-6), 2);
    }

    // a box 100 x 60 x 40 with a hole r10 through it; the hole's top rim rounded r30 would reach 10 past the box's long
    // sides (the top face is 20 wide beside the hole): refused with the fillet message, the solid stays as it was; r2 rounds
    // the rim
    [Fact]
    public void Fillet_of_a_hole_rim_that_would_run_past_the_faces_beside_it_is_refused()
    {
        Solid Holed() => Solid.Subtract(Make3D.MakeBox(new GeoPoint(0, 0, -40), 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis),
            Make3D.MakeCylinder(new GeoPoint(50, 30, -50), 10 * GeoVector.XAxis, 60 * GeoVector.ZAxis))[0];
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs() };
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(Holed());
        Assert.True(frame.OnCommand("MenuId.Fillet"));
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "30");
        Click(view, 50, 40);
        Assert.Contains("フィレットを作成できませんでした", Assert.Throws<InvalidOperationException>(() => Enter(frame)).Message);
        Assert.Equal(227433.62939, Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects)).Volume(1e-6), 5);
        Assert.Equal(227377.28458, FilletClicked(Holed(), "MenuId.Fillet", "2", 50, 40).Volume(1e-6), 5);
    }

    // the box 100 x 60 x 40 minus a cylinder r10 standing through it: Chamfer 2 with both halves of the hole's top rim
    // clicked gives one solid of 227433.6294 - 2π(10 + 2/3)·2 and one undo gives the holed box back; the bottom rim with
    // the bottom face as reference likewise
    [Fact]
    public void Chamfer_of_a_hole_rim_after_a_subtract_cuts_the_ring()
    {
        Solid holed = Solid.Subtract(Make3D.MakeBox(new GeoPoint(0, 0, -40), 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis),
            Make3D.MakeCylinder(new GeoPoint(50, 30, -50), 10 * GeoVector.XAxis, 60 * GeoVector.ZAxis))[0];
        double chamfered = 227433.62939 - 2 * Math.PI * (10 + 2.0 / 3) * 2;
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(holed);
        Assert.True(frame.OnCommand("MenuId.Chamfer"));
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "2");
        Click(view, 50, 40);
        Click(view, 50, 20);
        Enter(frame);
        Assert.Equal(chamfered, Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects)).Volume(1e-6), 4);
        frame.Project.Undo.UndoLastStep();
        Assert.Same(holed, Assert.Single(view.Model.AllObjects));
        Face bottom = holed.Shells[0].Faces.Single(f => f.Surface is PlaneSurface && f.GetExtent(0).Zmax < -39);
        Edge[] rim = holed.Shells[0].Edges.Where(e => e.Curve3D is Ellipse && e.Curve3D.StartPoint.z < -39).ToArray();
        Assert.Equal(chamfered, ((Shell)Make3D.MakeChamfer(bottom, rim, 2, 2, out _).Single()).Volume(1e-6), 4);
    }

    // the cylinder r30 h50 made by the program: Chamfer 3 on one half of its top rim clicked chamfers the whole rim
    // (141371.6694 - 2π·29·4.5, Pappus); the bottom rim with the bottom disc as reference likewise
    [Fact]
    public void Chamfer_of_a_cylinder_rim_cuts_the_whole_rim()
    {
        Solid cylinder = Make3D.MakeCylinder(new GeoPoint(0, 0, -50), 30 * GeoVector.XAxis, 50 * GeoVector.ZAxis);
        Face bottom = cylinder.Shells[0].Faces.Single(f => f.Surface is PlaneSurface && f.GetExtent(0).Zmax < -49);
        Edge[] rim = cylinder.Shells[0].Edges.Where(e => e.Curve3D is Ellipse && e.Curve3D.StartPoint.z < -49).ToArray();
        Assert.Equal(140551.71372, ((Shell)Make3D.MakeChamfer(bottom, rim, 3, 3, out _).Single()).Volume(1e-6), 4);
        Assert.Equal(140551.71372, FilletClicked(cylinder, "MenuId.Chamfer", "3", 0, 30).Volume(1e-6), 4);
    }

    // both rims of that cylinder in one chamfer 3, both halves of each given (the action passes the first edge's face,
    // solid.chamfer the top disc): 141371.6694 - 2 · 2π·29·4.5
    [Fact]
    public void Chamfer_of_both_rims_of_a_cylinder_takes_both_halves_of_each()
    {
        Solid cylinder = Make3D.MakeCylinder(new GeoPoint(0, 0, -50), 30 * GeoVector.XAxis, 50 * GeoVector.ZAxis);
        Face top = cylinder.Shells[0].Faces.Single(f => f.Surface is PlaneSurface && f.GetExtent(0).Zmin > -1);
        Edge[] edges = cylinder.Shells[0].Edges.Where(e => e.Curve3D is Ellipse).ToArray();
        Assert.Equal(Math.PI * (900 * 50 - 4 * 29 * 4.5), ((Shell)Make3D.MakeChamfer(edges[0].PrimaryFace, edges, 3, 3, out _).Single()).Volume(1e-6), 4);
        Assert.Equal(Math.PI * (900 * 50 - 4 * 29 * 4.5), ((Shell)Make3D.MakeChamfer(top, edges, 3, 3, out _).Single()).Volume(1e-6), 4);
    }

    // the cylinder r30 h50 at the origin: one half of each rim chamfered 20 in one command (the action's face) cuts both
    // rims, each 2π(30 − 20/3)·20²/2; the bottom half chamfered 23 on the cylinder whose top rim is chamfered 23 is refused
    // (null: the chamfer message); neither comes back as the solid with nothing cut
    [Fact]
    public void Chamfer_of_cylinder_rims_gives_the_cut_solid_or_none_but_not_the_solid_uncut()
    {
        Shell cylinder = Make3D.MakeCylinder(GeoPoint.Origin, 30 * GeoVector.XAxis, 50 * GeoVector.ZAxis).Shells[0];
        Edge[] edges = { cylinder.Edges.First(e => e.Curve3D is Ellipse && e.Curve3D.StartPoint.z > 49), cylinder.Edges.First(e => e.Curve3D is Ellipse && e.Curve3D.StartPoint.z < 1) };
        Assert.Equal(Math.PI * (900 * 50 - 2 * (30 - 20.0 / 3) * 400), ((Shell)Make3D.MakeChamfer(edges[0].PrimaryFace, edges, 20, 20, out _).Single()).Volume(1e-6), 4);
        Shell chamfered = (Shell)Make3D.MakeChamfer(edges[0].PrimaryFace, new[] { edges[0] }, 23, 23, out _).Single();
        Edge bottom = chamfered.Edges.First(e => e.Curve3D is Ellipse && e.Curve3D.StartPoint.z < 1);
        Assert.Null(Make3D.MakeChamfer(bottom.PrimaryFace, new[] { bottom }, 23, 23, out _));
    }

    // the box 100 x 60 x 40 with a hole r10 through it: one half of the hole's top rim clicked, Chamfer 2 cuts the whole
    // ring, as both halves clicked do
    [Fact]
    public void Chamfer_of_one_half_of_a_hole_rim_clicked_cuts_the_whole_rim()
    {
        Solid holed = Solid.Subtract(Make3D.MakeBox(new GeoPoint(0, 0, -40), 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis),
            Make3D.MakeCylinder(new GeoPoint(50, 30, -50), 10 * GeoVector.XAxis, 60 * GeoVector.ZAxis))[0];
        Assert.Equal(227433.62939 - 2 * Math.PI * (10 + 2.0 / 3) * 2, FilletClicked(holed, "MenuId.Chamfer", "2", 50, 40).Volume(1e-6), 4);
    }

    // a chamfer of 30 does not fit the rim of the cylinder r20: refused with the chamfer message, the cylinder stays
    [Fact]
    public void Chamfer_the_kernel_refuses_shows_the_message_and_keeps_the_solid()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs() };
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(Make3D.MakeCylinder(new GeoPoint(0, 0, -50), 20 * GeoVector.XAxis, 50 * GeoVector.ZAxis));
        Assert.True(frame.OnCommand("MenuId.Chamfer"));
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "30");
        Click(view, 0, 20);
        Assert.Contains("面取りを作成できませんでした", Assert.Throws<InvalidOperationException>(() => Enter(frame)).Message);
        Assert.Equal(62831.85307, Assert.IsType<Solid>(Assert.Single(view.Model.AllObjects)).Volume(1e-6), 5);
    }

    // the rim fillet r5 of the cylinder r20 h50 (two torus halves), one half clicked with Change radius and 3 typed: the
    // whole rim gets the radius 3
    [Fact]
    public void Change_radius_of_one_half_of_a_cylinder_rim_fillet_clicked_changes_the_whole_rim()
    {
        Solid cylinder = Make3D.MakeCylinder(new GeoPoint(0, 0, -50), 20 * GeoVector.XAxis, 50 * GeoVector.ZAxis);
        Solid rounded = Solid.MakeSolid(Make3D.MakeFillet(cylinder.Shells[0].Edges.Where(e => e.Curve3D is Ellipse && e.Curve3D.StartPoint.z > -1).ToArray(), 5, out _));
        Assert.Equal(62597.27612, FilletClicked(rounded, "MenuId.Fillet.ChangeRadius", "3", 0, 18).Volume(1e-6), 5);
    }

    // the plane y = 30 through the axis of a cylinder r15 h40 (two half cylinders): each seam edge in it belongs to two faces
    [Fact]
    public void Section_curve_through_a_cylinder_axis_gives_its_rectangle_once()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Solid cylinder = Make3D.MakeCylinder(new GeoPoint(200, 30, 0), 15 * GeoVector.XAxis, 40 * GeoVector.ZAxis);
        view.Model.Add(cylinder);
        view.Projection.DrawingPlane = new Plane(new GeoPoint(0, 30, 0), GeoVector.XAxis, GeoVector.ZAxis);
        frame.SelectedObjects = new GeoObjectList(cylinder);
        Assert.True(frame.OnCommand("MenuId.PlaneIntersection"));
        Assert.Equal(4, frame.SelectedObjects.Count);
    }

    static Dimension Balloon(string text)
    {
        Dimension balloon = Dimension.Construct();
        balloon.DimType = Dimension.EDimType.DimLocation;
        balloon.LocationSymbolType = Dimension.ELocationSymbolType.Balloon;
        balloon.AddPoint(GeoPoint.Origin);
        balloon.DimLineRef = new GeoPoint(10, 10, 0);
        balloon.SetDimText(0, text);
        return balloon;
    }

    // a parts list with バルーンと同期 ticked gets balloon 2's row when the program is next idle and loses it when the
    // balloon is deleted; a drawing saved right after balloon 3 is placed holds its row; a table with the box unticked stays
    [Fact]
    public void A_parts_list_in_step_with_the_balloons_follows_them_and_is_saved_up_to_date()
    {
        FileDialogs dialogs = new();
        FrameWithControlCenter frame = new(null) { Dialogs = dialogs };
        frame.Project = Project.CreateSimpleProject();
        Model model = frame.Project.GetActiveModel();
        Block table = PartsListOperations.CreateBlock(new PartsListData { Rows = { new PartsListRow { Item = "1" } } }, model);
        Block unticked = PartsListOperations.CreateBlock(new PartsListData { SynchronizeWithCallouts = false, Rows = { new PartsListRow { Item = "1" } } }, model);
        model.Add(new GeoObjectList(Balloon("1"), table, unticked));
        Dimension second = Balloon("2");
        model.Add(second);
        dialogs.Idle?.Invoke(null, EventArgs.Empty);
        Assert.Equal(new[] { "1", "2" }, PartsListOperations.ReadData(table).Rows.Select(row => row.Item));
        model.Remove(second);
        dialogs.Idle?.Invoke(null, EventArgs.Empty);
        Assert.Equal(new[] { "1" }, PartsListOperations.ReadData(table).Rows.Select(row => row.Item));
        model.Add(Balloon("3"));
        string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jdc.json");
        Assert.True(frame.Project.WriteToFile(file));
        Block saved = Project.ReadFromFile(file).GetActiveModel().OfType<Block>().First();
        File.Delete(file);
        Assert.Equal(new[] { "1", "3" }, PartsListOperations.ReadData(saved).Rows.Select(row => row.Item));
        Assert.Single(PartsListOperations.ReadData(unticked).Rows);
    }

    // P-100 / BRACKET typed into balloon 1's row of a parts list with バルーンと同期 ticked stay when the program is next idle
    [Fact]
    public void Values_typed_into_a_balloons_row_stay_in_a_parts_list_in_step_with_the_balloons()
    {
        FileDialogs dialogs = new();
        FrameWithControlCenter frame = new(null) { Dialogs = dialogs };
        frame.Project = Project.CreateSimpleProject();
        Model model = frame.Project.GetActiveModel();
        Block table = PartsListOperations.CreateBlock(new PartsListData { Rows = { new PartsListRow { Item = "1", PartNumber = "P-100", Description = "BRACKET" } } }, model);
        model.Add(new GeoObjectList(Balloon("1"), table));
        dialogs.Idle?.Invoke(null, EventArgs.Empty);
        PartsListRow row = Assert.Single(PartsListOperations.ReadData(table).Rows);
        Assert.Equal(("P-100", "BRACKET"), (row.PartNumber, row.Description));
    }

    // the table rewritten when the program is idle after a balloon is deleted is painted again, not left as it was drawn
    [Fact]
    public void A_parts_list_rewritten_after_a_balloon_is_deleted_is_painted_again()
    {
        FileDialogs dialogs = new();
        FrameWithControlCenter frame = new(null) { Dialogs = dialogs };
        frame.Project = Project.CreateSimpleProject();
        ModelView view = Frame(frame).view;
        Model model = frame.Project.GetActiveModel();
        Dimension balloon = Balloon("1");
        Block table = PartsListOperations.CreateBlock(new PartsListData { Rows = { new PartsListRow { Item = "1" } } }, model);
        model.Add(new GeoObjectList(balloon, table));
        dialogs.Idle?.Invoke(null, EventArgs.Empty);
        model.Remove(balloon);
        int painted = -1;
        ((ScreenlessCanvas)view.Canvas).Invalidated = () => painted = PartsListOperations.ReadData(table).Rows.Count;
        dialogs.Idle?.Invoke(null, EventArgs.Empty);
        Assert.Equal(0, painted);
    }

    // the 図面 page: each parts list column with 表示/見出し/幅/順番; 新規… adds a variable that is renamed (not onto a name in
    // use) and deleted, a built-in one is neither; the columns go into the drawing's file
    [Fact]
    public void The_project_page_adds_renames_and_deletes_parts_list_variables_that_the_file_keeps()
    {
        Project project = Project.CreateSimpleProject();
        IPropertyEntry group = project.GetShowProperties().Single(entry => entry.Label == "部品表の列");
        IPropertyEntry item = group.SubItems[0];
        Assert.Equal(new[] { "表示", "見出し", "幅", "順番" }, item.SubItems.Select(entry => entry.Label));
        Assert.True(group.ContextMenu.Single().Target.OnCommand("MenuId.PartsListVariableList.New"));
        group.SubItems.Last().EndEdit(false, true, "item");
        group.SubItems.Last().EndEdit(false, true, "Finish");
        item.EndEdit(false, true, "Part");
        item.ContextMenu[1].Target.OnCommand("MenuId.PartsListVariableEntry.Delete");
        string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jdc.json");
        Assert.True(project.WriteToFile(file));
        List<PartsListColumnDefinition> read = Project.ReadFromFile(file).PartsListColumns;
        File.Delete(file);
        Assert.Equal(new[] { "Item", "Finish" }, new[] { read.First().Variable, read.Last().Variable });
        group.SubItems.Last().ContextMenu[1].Target.OnCommand("MenuId.PartsListVariableEntry.Delete");
        Assert.Equal(read.Count - 1, project.PartsListColumns.Count);
    }

    // a solid selected shows its parts list values; a name typed there is taken back by one undo
    [Fact]
    public void A_selected_solid_shows_its_parts_list_values_and_one_undo_takes_back_a_name_typed_there()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        Solid box = Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis);
        using (frame.Project.Undo.UndoFrame) view.Model.Add(box);
        ((Actions.SelectObjectsAction)frame.ActiveAction).SetSelectedObjects(new GeoObjectList(box));
        IPropertyEntry name = withExplorer.Explorer.Pages["Action"].Entries.Single(entry => entry.Label == "部品情報").SubItems.Single(entry => entry.Label == "名称");
        name.EndEdit(false, true, "Base");
        Assert.Equal("Base", name.Value);
        Assert.True(frame.OnCommand("MenuId.Edit.Undo"));
        Assert.Equal("", name.Value);
        Assert.Same(box, Assert.Single(view.Model.AllObjects));
    }

    // a balloon placed from the ribbon by clicking a box's corner, and one on a block reference's corner, link to the box
    // and to the reference
    [Fact]
    public void A_balloon_clicked_onto_a_solid_or_a_block_reference_links_to_it()
    {
        (FrameImpl frame, ModelView view) = Frame();
        Solid box = Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis);
        Block part = Block.Construct();
        part.Add(Make3D.MakeBox(new GeoPoint(50, 0, 0), 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis));
        BlockRef reference = BlockRef.Construct(part);
        Add(view, box, reference);
        frame.SnapMode = SnapPointFinder.SnapModes.SNAP_POINT;
        foreach ((IGeoObject component, double x) in new[] { ((IGeoObject)box, 11.0), (reference, 61.0) })
        {
            Assert.True(frame.OnCommand("MenuId.Constr.Labeling.Balloon"));
            Click(view, x, 11);
            Click(view, x + 20, 30);
            Dimension balloon = view.Model.AllObjects.OfType<Dimension>().Last();
            Assert.Same(component, balloon.UserData.GetData("RalveLin.PartsList.LinkedComponent"));
        }
    }
    /// <summary>Makes 部品 the current layer and 赤 the current colour of the frame's project.</summary>
    static (RalveLin.Attribute.Layer, RalveLin.Attribute.ColorDef) PartsLayerInRed(FrameImpl frame)
    {
        frame.Project.LayerList.Current = frame.Project.LayerList.CreateOrFind("部品");
        frame.Project.ColorList.Current = frame.Project.ColorList.CreateOrFind("赤", Color.Red);
        return (frame.Project.LayerList.Current, frame.Project.ColorList.Current);
    }

    // a balloon and a marker are placed on the current layer in the current colour, as a leader is
    [Fact]
    public void A_balloon_and_a_marker_take_the_current_layer_and_colour()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;
        (RalveLin.Attribute.Layer layer, RalveLin.Attribute.ColorDef red) = PartsLayerInRed(frame);

        Assert.True(frame.OnCommand("MenuId.Constr.Labeling.Balloon"));
        Click(view, 10, 10);
        Click(view, 30, 30);
        Assert.True(frame.OnCommand("MenuId.Constr.Labeling.Marker"));
        Click(view, 60, 30);

        Assert.Equal(2, view.Model.AllObjects.OfType<Dimension>().Count());
        Assert.All(view.Model.AllObjects, go => { Assert.Same(layer, go.Layer); Assert.Same(red, ((Dimension)go).ColorDef); });
    }

    // a point distance's result text and a box's centroid point are placed on the current layer in the current colour
    [Fact]
    public void Measuring_results_take_the_current_layer_and_colour()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;
        Solid box = Make3D.MakeBox(new GeoPoint(200, 200, 0), 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis);
        Add(view, box);
        (RalveLin.Attribute.Layer layer, RalveLin.Attribute.ColorDef red) = PartsLayerInRed(frame);

        Assert.True(frame.OnCommand("MenuId.Measure.Calculate.Distance3D"));
        Click(view, 10, 10);
        Click(view, 40, 50);
        Enter(frame);
        frame.SelectedObjects = new GeoObjectList(box);
        Assert.True(frame.OnCommand("MenuId.Measure.Calculate.SolidMassProperties"));
        Enter(frame);

        IGeoObject[] results = view.Model.AllObjects.Where(go => go is Text || go is RalveLin.GeoObject.Point).ToArray();
        Assert.Equal(2, results.Length);
        Assert.All(results, go => { Assert.Same(layer, go.Layer); Assert.Same(red, ((RalveLin.Attribute.IColorDef)go).ColorDef); });
    }

    // a red line and a red circle on layer 0 clipped by a rectangle over the line's left half and the circle's left half, L3
    // current in green: the line piece and the arc are added on 0 in red, the outline on L3 in green, each a separate object,
    // and one undo takes them all back
    [Fact]
    public void A_rectangular_clip_adds_its_pieces_as_separate_objects_keeping_their_attributes()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;
        RalveLin.Attribute.Layer layer0 = frame.Project.LayerList.Current;
        RalveLin.Attribute.ColorDef red = frame.Project.ColorList.CreateOrFind("赤", Color.Red);
        Line line = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(100, 0, 0));
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(50, -40, 0), 20);
        line.ColorDef = circle.ColorDef = red;
        line.Layer = circle.Layer = layer0;
        view.SetLayerVisibility(layer0, true);
        Add(view, line, circle);
        frame.Project.LayerList.Current = frame.Project.LayerList.CreateOrFind("L3");
        frame.Project.ColorList.Current = frame.Project.ColorList.CreateOrFind("緑", Color.Green);

        Assert.True(frame.OnCommand("MenuId.IxviTo.ClipCopy.Rectangle"));
        Click(view, -10, 10);
        Click(view, 50, -70);
        Click(view, 150, -30);

        IGeoObject[] added = view.Model.AllObjects.Except(new IGeoObject[] { line, circle }).ToArray();
        Assert.Equal(3, added.Length);
        Assert.All(added.Take(2), go => { Assert.Same(layer0, go.Layer); Assert.Same(red, ((RalveLin.Attribute.IColorDef)go).ColorDef); });
        Assert.Equal(new[] { typeof(Line), typeof(Ellipse) }, added.Take(2).Select(go => go.GetType()));
        Assert.Same(frame.Project.LayerList.Current, added[2].Layer);
        Assert.Same(frame.Project.ColorList.Current, ((RalveLin.Attribute.IColorDef)added[2]).ColorDef);
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Equal(2, view.Model.Count);
    }

    // a chamfer dimension, a datum identifier, an attribute definition (and the text of its exploded reference) and a block
    // count table are placed on the current layer
    [Fact]
    public void A_chamfer_dimension_a_datum_identifier_an_attribute_definition_and_a_block_count_table_take_the_current_layer()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        frame.SnapMode = 0;
        Add(view, Line.TwoPoints(GeoPoint.Origin, new GeoPoint(30, 0, 0)), Line.TwoPoints(new GeoPoint(30, 0, 0), new GeoPoint(40, 10, 0)),
            Line.TwoPoints(new GeoPoint(40, 10, 0), new GeoPoint(40, 40, 0)));
        (RalveLin.Attribute.Layer layer, _) = PartsLayerInRed(frame);

        Assert.True(frame.OnCommand("MenuId.Constr.Chamfer.Dimension"));
        Click(view, 35, 5);
        Click(view, 60, 0);
        Assert.True(frame.OnCommand("MenuId.Constr.DatumIdentifier"));
        Click(view, 0, 40);
        Click(view, 20, 60);
        Assert.Equal(new[] { layer, layer }, view.Model.AllObjects.OfType<Dimension>().Select(d => d.Layer));

        Assert.True(frame.OnCommand("MenuId.Constr.Block.AttributeDefinition"));
        withExplorer.Explorer.Pages["Action"].Entries[0].EndEdit(false, true, "NUM");
        withExplorer.Explorer.Pages["Action"].Entries[3].EndEdit(false, true, "-50; -50; 0");
        Enter(frame);
        Text definition = view.Model.AllObjects.OfType<Text>().Single();
        Assert.Same(layer, definition.Layer);
        BlockRef reference = Actions.BlockCommandOperations.CreateNamedBlock(frame.Project, view.Model, new GeoObjectList(definition), "番号", GeoPoint.Origin);
        Assert.Same(layer, reference.Flattened.Children.OfType<Text>().Single().Layer);

        Assert.True(frame.OnCommand("MenuId.BlockCount"));
        Click(view, -80, 80);
        Assert.Same(layer, view.Model.AllObjects.OfType<Block>().Single().Layer);
    }

    // a drawing attached as an external reference is placed on the current layer
    [Fact]
    public void An_attached_drawing_takes_the_current_layer()
    {
        string fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jdc");
        Project drawing = Project.CreateSimpleProject();
        drawing.GetActiveModel().Add(Line.TwoPoints(GeoPoint.Origin, new GeoPoint(30, 0, 0)));
        Assert.True(drawing.WriteToFile(fileName));
        FrameWithControlCenter withDialogs = new(Project.CreateSimpleProject()) { Dialogs = new FileDialogs { FileName = fileName } };
        (FrameImpl frame, ModelView view) = Frame(withDialogs);
        (RalveLin.Attribute.Layer layer, _) = PartsLayerInRed(frame);
        try
        {
            Assert.True(frame.OnCommand("MenuId.ExternalReference.Attach"));
            Assert.Same(layer, Assert.IsType<BlockRef>(Assert.Single(view.Model.AllObjects)).Layer);
        }
        finally
        {
            File.Delete(fileName);
        }
    }

    // the offset of a closed polyline (a 40 x 30 rectangle), 10 outside and 10 inside, is a closed polyline of four vertices
    [Fact]
    public void The_offset_of_a_closed_polyline_is_closed()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;
        Polyline rectangle = Polyline.Construct();
        rectangle.SetPoints(new GeoPoint[] { new(0, 0, 0), new(40, 0, 0), new(40, 30, 0), new(0, 30, 0) }, true);
        Add(view, rectangle);
        foreach ((double y, double min, double max) in new[] { (-10.0, -10.0, 50.0), (10.0, 10.0, 30.0) })
        {
            frame.OnCommand("MenuId.Aequidist");
            Click(view, 20, 0);
            Click(view, 20, y);
            Polyline offset = Assert.IsType<Polyline>(view.Model.AllObjects.Last());
            Assert.True(offset.IsClosed);
            Assert.Equal(4, offset.PointCount);
            Assert.Equal(min, offset.GetBoundingCube().Xmin, 9);
            Assert.Equal(max, offset.GetBoundingCube().Xmax, 9);
        }
    }

    // a datum identifier's leader from (0, 0) ends on the edge of its box that faces that point: the top edge for a datum
    // placed below it, the left edge for one placed to its right, the bottom edge for one placed above
    [Fact]
    public void A_datum_identifiers_leader_ends_on_the_box_edge_facing_the_datum_point()
    {
        foreach ((double x, double y) in new[] { (0.0, -42.0), (50.0, 0.0), (0.0, 42.0) })
        {
            (FrameImpl frame, ModelView view) = Frame();
            frame.SnapMode = 0;
            frame.OnCommand("MenuId.Constr.DatumIdentifier");
            Click(view, 0, 0);
            Click(view, x, y);
            GeoObjectList parts = view.Model.AllObjects.OfType<Dimension>().Single().Decompose();
            BoundingCube box = parts.OfType<Polyline>().Single(p => p.PointCount == 4).GetBoundingCube();
            GeoPoint end = parts.OfType<Line>().Single(l => (l.StartPoint | GeoPoint.Origin) < 1e-9).EndPoint;
            GeoPoint facing = y < 0 ? new GeoPoint(0, box.Ymax, 0) : y > 0 ? new GeoPoint(0, box.Ymin, 0) : new GeoPoint(box.Xmin, 0, 0);
            Assert.True((end | facing) < 1e-9, $"{end} for {facing}");
        }
    }

    // a radius typed while the second tangent line is not yet accepted is kept, though the mouse passed over a parallel
    // line that gives no circle; the crossing line then makes the circle at once. With a tangent point, a radius typed
    // after the line and before the point is kept and the point makes the circle
    [Fact]
    public void A_radius_typed_before_the_last_curve_or_the_point_is_kept()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        GeoPoint[] ends = { new(0, 0, 0), new(100, 0, 0), new(0, -50, 0), new(100, -50, 0), new(80, 10, 0), new(80, -60, 0) };
        using (frame.Project.Undo.UndoFrame) for (int i = 0; i < ends.Length; i += 2) view.Model.Add(Line.TwoPoints(ends[i], ends[i + 1]));
        frame.SnapMode = 0;
        static void Move(IView view, double x, double y) => view.OnMouseMove(new MouseEventArgs(MouseButtons.None, 0, (int)Math.Round(100 + x), (int)Math.Round(100 - y), 0));

        Assert.True(frame.OnCommand("MenuId.Constr.Circle.TwoTangentsRadius"));
        Click(view, 20, 0);
        Move(view, 20, -50);
        Move(view, 20, -25);
        IPropertyEntry radius = withExplorer.Explorer.Pages["Action"].Entries[2];
        radius.EndEdit(false, true, "10");
        Assert.Equal(10.0, double.Parse(radius.Value), 6);
        Click(view, 80, -30);
        Ellipse circle = Assert.Single(view.Model.AllObjects.OfType<Ellipse>());
        Assert.True(Precision.IsEqual(new GeoPoint(70, -10, 0), circle.Center) && Math.Abs(circle.Radius - 10) < 1e-6);

        Assert.True(frame.OnCommand("MenuId.Constr.Circle.TangentPointRadius"));
        Click(view, 20, 0);
        Move(view, 60, -30);
        withExplorer.Explorer.Pages["Action"].Entries[2].EndEdit(false, true, "10");
        withExplorer.Explorer.Pages["Action"].Entries[1].EndEdit(false, true, "40; -10; 0");
        circle = view.Model.AllObjects.OfType<Ellipse>().Last();
        Assert.True(Precision.IsEqual(new GeoPoint(30, -10, 0), circle.Center) && Math.Abs(circle.Radius - 10) < 1e-6);
    }

    // Extend (its row names the 延長する曲線): the arc about the origin r 50 from 0° to 90°, clicked near its 90° end, runs on to the line x = -30 (126.87°)
    [Fact]
    public void Extend_lengthens_an_arc_to_its_boundary()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;
        Ellipse arc = Ellipse.Construct();
        arc.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, GeoPoint.Origin, 50, 0, Math.PI / 2);
        Add(view, arc, Line.TwoPoints(new GeoPoint(-30, 70, 0), new GeoPoint(-30, 10, 0)));

        frame.OnCommand("MenuId.Expand");
        Assert.Equal("延長する曲線", ((RalveLin.Actions.ConstructAction)frame.ActiveAction).Inputs[0].LabelText);
        Click(view, 9, 49);

        Ellipse extended = view.Model.AllObjects.OfType<Ellipse>().Single();
        Assert.True((extended.EndPoint | new GeoPoint(-30, 40, 0)) < 1e-6);
        Assert.True((extended.StartPoint | new GeoPoint(50, 0, 0)) < 1e-6);
        // its other end, clicked near (50, 0), runs back to the line y = -30
        Add(view, Line.TwoPoints(new GeoPoint(30, -30, 0), new GeoPoint(60, -30, 0)));
        Click(view, 50, 1);
        extended = view.Model.AllObjects.OfType<Ellipse>().Single();
        Assert.True((extended.StartPoint | new GeoPoint(40, -30, 0)) < 1e-6 && (extended.EndPoint | new GeoPoint(-30, 40, 0)) < 1e-6);
    }

    // Round r 10 of the line (0, 0)-(100, 0) and the arc about (180, 0) r 60 from 90° to 180° that it does not reach,
    // picked in either order: the line runs on to the fillet arc about (110.718, 10), the arc is trimmed at the fillet's
    // other end, one undo step; Chamfer 10 of them: the line runs on to (110, 0), the chamfer line joins it to the arc
    [Fact]
    public void Round_and_chamfer_lengthen_a_line_that_does_not_reach_the_arc()
    {
        foreach ((string command, bool lineFirst) in new[] { ("MenuId.Round.Off", true), ("MenuId.Round.Off", false), ("MenuId.Cut.Off", true) })
        {
            FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
            (FrameImpl frame, ModelView view) = Frame(withExplorer);
            frame.SnapMode = 0;
            Ellipse arc = Ellipse.Construct();
            arc.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, new GeoPoint(180, 0, 0), 60, Math.PI / 2, Math.PI / 2);
            Line line = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(100, 0, 0));
            Add(view, line, arc);

            frame.OnCommand(command);
            withExplorer.Explorer.Pages["Action"].Entries[2].EndEdit(false, true, "10");
            Click(view, lineFirst ? 80 : 137.57, lineFirst ? 0 : 42.43);
            Click(view, lineFirst ? 137.57 : 80, lineFirst ? 42.43 : 0);

            ICurve corner = (ICurve)Assert.Single(view.Model.AllObjects.Where(go => go != line && go != arc));
            if (corner is Ellipse fillet) Assert.True((fillet.Center | new GeoPoint(110.718, 10, 0)) < 1e-3 && Math.Abs(fillet.Radius - 10) < 1e-6);
            Assert.Equal(corner is Ellipse ? 110.718 : 110.0, line.EndPoint.x, 3);
            Assert.True((corner.StartPoint | line.EndPoint) + (corner.EndPoint | arc.EndPoint) < 1e-6 || (corner.EndPoint | line.EndPoint) + (corner.StartPoint | arc.EndPoint) < 1e-6);
            frame.OnCommand("MenuId.Edit.Undo");
            Assert.Equal(2, view.Model.AllObjects.Count());
            Assert.True(Precision.IsEqual(new GeoPoint(100, 0, 0), line.EndPoint));
        }
    }

    // Chamfer 10 of a polyline of unequal segments cuts 10 along it; of a circle, picked at 30° or 330° on the piece right of
    // the line x = 25, cuts on that piece and keeps all the circle but 300°..311.46°, though its start point (0°) lies on the
    // piece; Round 20 of a circle picked on its top, where it turns away from the corner, lies outside it, tangent to both
    [Fact]
    public void Round_and_chamfer_cut_along_a_polyline_and_keep_the_picked_part_of_a_circle()
    {
        FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
        (FrameImpl frame, ModelView view) = Frame(withExplorer);
        frame.SnapMode = 0;
        Ellipse chamfered = Ellipse.Construct(), rounded = Ellipse.Construct();
        chamfered.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(0, -100, 0), 50);
        rounded.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(200, -100, 0), 50);
        Add(view, Polyline.FromPoints(new[] { new GeoPoint(-100, 60, 0), new GeoPoint(100, 60, 0), new GeoPoint(100, 10, 0), new GeoPoint(300, 10, 0) }, false),
            Line.TwoPoints(new GeoPoint(0, 110, 0), new GeoPoint(0, -10, 0)), chamfered, Line.TwoPoints(new GeoPoint(25, 20, 0), new GeoPoint(25, -220, 0)),
            rounded, Line.TwoPoints(new GeoPoint(100, -110, 0), new GeoPoint(370, -110, 0)));
        static bool At(GeoPoint p, double x, double y) => (p | new GeoPoint(x, y, 0)) < 0.01;

        frame.OnCommand("MenuId.Cut.Off");
        withExplorer.Explorer.Pages["Action"].Entries[2].EndEdit(false, true, "10");
        Click(view, 50, 60);
        Click(view, 0, 90);
        Line cut = (Line)view.Model.AllObjects.Last();
        Assert.True(At(cut.StartPoint, 10, 60) && At(cut.EndPoint, 0, 70), $"{cut.StartPoint} {cut.EndPoint}");
        foreach (double y in new[] { -75.0, -125.0 })
        {
            frame.OnCommand("MenuId.Cut.Off");
            Click(view, 43.3, y);
            Click(view, 25, -190);
            cut = (Line)view.Model.AllObjects.Last();
            Assert.True(At(cut.StartPoint, 33.10, -137.47) && At(cut.EndPoint, 25, -153.30), $"{cut.StartPoint} {cut.EndPoint}");
            Assert.Equal(348.54, chamfered.SweepParameter * 180 / Math.PI, 2);
            frame.OnCommand("MenuId.Edit.Undo");
        }

        frame.OnCommand("MenuId.Round.Off");
        withExplorer.Explorer.Pages["Action"].Entries[2].EndEdit(false, true, "20");
        Click(view, 200, -50);
        Click(view, 310, -110);
        Ellipse fillet = (Ellipse)view.Model.AllObjects.Last();
        Assert.True(At(fillet.Center, 269.28, -90), $"{fillet.Center}");
        Assert.Equal(340.25, rounded.SweepParameter * 180 / Math.PI, 2);

        // chamfer 10 of an ellipse crossed once just before its start point goes on round past it
        Ellipse tip = Ellipse.Construct();
        tip.SetEllipseCenterAxis(new GeoPoint(0, -400, 0), new GeoVector(150, 0, 0), new GeoVector(0, 50, 0));
        Add(view, tip, Line.TwoPoints(new GeoPoint(100, -402, 0), new GeoPoint(250, -398, 0)));
        frame.OnCommand("MenuId.Cut.Off");
        Click(view, 129.9, -375);
        Click(view, 220, -398.8);
        cut = (Line)view.Model.AllObjects.Last();
        Assert.True((cut.StartPoint | new GeoPoint(147.60, -391.08, 0)) < 0.1 && At(cut.EndPoint, 159.98, -400.40), $"{cut.StartPoint} {cut.EndPoint}");
    }

    // Round of a corner and Divide of a line into 4 change the drawing at a click while the command waits for the next: the view
    // is painted with the result at once (Chamfer ends in Round's OnDone); undo paints the drawing back without it
    [Fact]
    public void Round_and_divide_are_painted_right_after_their_click_while_the_command_goes_on()
    {
        (FrameImpl frame, ModelView view) = Frame();
        frame.SnapMode = 0;
        Add(view, Line.TwoPoints(GeoPoint.Origin, new GeoPoint(90, 0, 0)), Line.TwoPoints(new GeoPoint(90, 0, 0), new GeoPoint(90, -90, 0)));
        int painted = 0;
        ((ScreenlessCanvas)view.Canvas).Invalidated = () => painted = view.Model.Count;

        frame.OnCommand("MenuId.Round.Off");
        Click(view, 45, 0);
        Click(view, 90, -45);
        Assert.Equal(3, painted);
        Assert.Equal("Round.Off", frame.ActiveAction.GetID());
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Equal(2, painted);

        frame.SetAction(new RalveLin.Actions.ConstrDivide());
        Click(view, 45, 0);
        Assert.Equal(7, painted);
        Assert.Equal("Constr.Point.Divide", frame.ActiveAction.GetID());
        frame.OnCommand("MenuId.Edit.Undo");
        Assert.Equal(2, painted);
    }

    // Chamfer 10 of (0, 0)-(90, 0) and (90, 0)-(90, -90), the first line clicked 5 from the corner, between it and the cut,
    // with the click snapping onto the corner and without: it keeps (0, 0)-(80, 0) as a click further along does
    [Fact]
    public void Chamfer_picked_between_the_corner_and_the_cut_keeps_the_picked_side()
    {
        foreach (SnapPointFinder.SnapModes snap in new[] { SnapPointFinder.SnapModes.SNAP_POINT, default })
        {
            FrameWithControlCenter withExplorer = new(Project.CreateSimpleProject());
            (FrameImpl frame, ModelView view) = Frame(withExplorer);
            frame.SnapMode = snap;
            Line first = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(90, 0, 0)), second = Line.TwoPoints(new GeoPoint(90, 0, 0), new GeoPoint(90, -90, 0));
            Add(view, first, second);
            frame.OnCommand("MenuId.Cut.Off");
            withExplorer.Explorer.Pages["Action"].Entries[2].EndEdit(false, true, "10");
            Click(view, 85, 0);
            Click(view, 90, -45);
            Assert.True(Precision.IsEqual(GeoPoint.Origin, first.StartPoint) && Precision.IsEqual(new GeoPoint(80, 0, 0), first.EndPoint), $"{snap}: {first.StartPoint} {first.EndPoint}");
            Assert.True(Precision.IsEqual(new GeoPoint(90, -10, 0), second.StartPoint), $"{snap}: {second.StartPoint}");
        }
    }
}
