/*
 * Tests for the project level of the kernel: writing and reading drawings in the compressed and
 * the JSON format, backup snapshots and export selections, attribute defaults, undo and redo, the
 * JSON serializer, painting and hidden lines in layouts, global settings, and plain and dynamic
 * blocks with purge. CreateDrawing builds one fixed drawing, and AssertSameDrawing checks a
 * read-back copy of it object by object at fixed indices, so the two must change together.
 * TempFile gives every test its own folder, so tests can reuse file names. Tests run one after
 * another because the global settings are shared by the whole process.
 */
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using Path = System.IO.Path;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using RalveLin.UserInterface;

// the kernel's global settings are one per process: test classes must not run side by side
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RalveLin.Tests;

/// <summary>
/// Being in the named collection keeps this class from running at the same time as any other class
/// in that collection, on top of the assembly-wide switch above.
/// </summary>
[Collection("GlobalSettings")]
public class ProjectTests
{
    /// <summary>
    /// Each call creates a new folder under the temp path, named with a fresh GUID, so repeated
    /// file names such as the JSON drawing name never collide between calls. The folders are left
    /// behind after the tests.
    /// </summary>
    private static string TempFile(string name)
    {
        // The "N" format writes the GUID as 32 hex digits without hyphens, which keeps the folder
        // name short and valid on any file system.
        string folder = Path.Combine(Path.GetTempPath(), "b11-tests-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        return Path.Combine(folder, name);
    }

    /// <summary>
    /// Builds the active model in a fixed order: a line on a new layer with its own colour (index
    /// 0), a circle (1), a box (2) and a block reference (3). It also adds one layout with one
    /// patch and one line on the paper. AssertSameDrawing relies on these indices and counts.
    /// </summary>
    private static Project CreateDrawing()
    {
        Project project = Project.CreateSimpleProject();
        Layer walls = new Layer("壁");
        // The layer must be in the project's layer list so that it is written with the project.
        // The read-back check also looks for it in that list.
        project.LayerList.Add(walls);
        Model model = project.GetActiveModel();
        Line line = Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(100, 50, 0));
        line.Layer = walls;
        line.ColorDef = new ColorDef("赤", Color.Red);
        model.Add(line);
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(20, 20, 0), 10);
        model.Add(circle);
        // A 10 x 20 x 30 box, which gives the volume 6000 that AssertSameDrawing expects.
        model.Add(Make3D.MakeBox(new GeoPoint(200, 0, 0), 10 * GeoVector.XAxis, 20 * GeoVector.YAxis, 30 * GeoVector.ZAxis));
        Block block = Block.Construct();
        block.Name = "窓";
        block.Add(Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(5, 5, 0)));
        // Registering the definition lets FindBlockDefinition find it by name after a read.
        project.AddBlockDefinition(block);
        BlockRef reference = BlockRef.Construct(block);
        model.Add(reference);
        Layout layout = new Layout(project) { Name = "A3", PaperWidth = 420, PaperHeight = 297 };
        // The patch shows the active model from the top. AssertSameDrawing expects the patch of
        // the read copy to point at that copy's own active model.
        layout.AddPatch(model, new Projection(Projection.StandardProjection.FromTop), Border.MakeRectangle(10, 200, 10, 150));
        layout.PaperModel.Add(Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(420, 0, 0)));
        project.AddLayout(layout);
        return project;
    }

    /// <summary>
    /// Uses only the count, extent and types of the expected model. The rest is checked against the
    /// values CreateDrawing used, so any change there must be mirrored here.
    /// </summary>
    private static void AssertSameDrawing(Project expected, Project actual)
    {
        Model a = expected.GetActiveModel(), b = actual.GetActiveModel();
        Assert.Equal(a.Count, b.Count);
        BoundingCube ea = a.Extent, eb = b.Extent;
        // The six extent values are compared exactly, so coordinates must survive writing and
        // reading with no rounding.
        Assert.Equal(new[] { ea.Xmin, ea.Xmax, ea.Ymin, ea.Ymax, ea.Zmin, ea.Zmax }, new[] { eb.Xmin, eb.Xmax, eb.Ymin, eb.Ymax, eb.Zmin, eb.Zmax });
        for (int i = 0; i < a.Count; ++i)
        {
            Assert.Equal(a[i].GetType(), b[i].GetType());
            // Every read object must be owned by the new project's active model, not left without
            // an owner.
            Assert.Same(actual.GetActiveModel(), b[i].Owner);
        }
        Line line = Assert.IsType<Line>(b[0]);
        Assert.Equal("壁", line.Layer.Name);
        Assert.Contains(line.Layer, actual.LayerList);
        // Colours are compared by their ARGB value, because Color equality also compares how the
        // colour was made, such as by name or from numbers.
        Assert.Equal(Color.Red.ToArgb(), line.ColorDef.Color.ToArgb());
        Solid box = Assert.IsType<Solid>(b[2]);
        Assert.Equal(6, box.Shells[0].Faces.Length);
        Assert.Equal(6000, box.Volume(1e-6), 3);
        Block block = actual.FindBlockDefinition("窓");
        // Assert.Same proves the reference resolves to the definition held in the read project's
        // list, not to a separate copy.
        Assert.Same(block, Assert.IsType<BlockRef>(b[3]).ReferencedBlock);
        Assert.Equal(1, actual.LayoutCount);
        Layout layout = actual.GetLayout(0);
        // Name, paper size, one patch and the one paper line, checked as one tuple.
        Assert.Equal(("A3", 420.0, 297.0, 1, 1), (layout.Name, layout.PaperWidth, layout.PaperHeight, layout.PatchCount, layout.PaperModel.Count));
        Assert.Same(b, layout.Patches[0].Model);
        // A freshly read project must not count as modified.
        Assert.False(actual.IsModified);
    }

    [Fact]
    public void A_drawing_written_as_jdc_and_as_jdc_json_reads_back_equal()
    {
        Project project = CreateDrawing();
        string jdc = TempFile("図面.jdc"), json = TempFile("図面.jdc.json");

        // The extension alone chooses the format. WriteToFile reports success as a bool.
        Assert.True(project.WriteToFile(jdc));
        Assert.True(project.WriteToFile(json));

        byte[] compressed = File.ReadAllBytes(jdc);
        // The .jdc file opens with the two bytes that start every gzip stream, while the JSON file
        // is plain text starting with an object.
        Assert.Equal(new byte[] { 0x1f, 0x8b }, compressed.Take(2).ToArray());
        Assert.StartsWith("{", File.ReadAllText(json));
        AssertSameDrawing(project, Project.ReadFromFile(jdc));
        AssertSameDrawing(project, Project.ReadFromFile(json));
        // After both writes the project's FileName is the path written last.
        Assert.Equal(json, project.FileName);
    }

    [Fact]
    public void A_drawing_reopens_with_the_extent_of_its_objects_not_the_one_its_file_was_saved_with()
    {
        Project project = Project.CreateSimpleProject();
        Dimension dimension = Dimension.Construct();
        dimension.DimType = Dimension.EDimType.DimLinear;
        dimension.AddPoint(GeoPoint.Origin);
        dimension.AddPoint(new GeoPoint(30, 0, 0));
        dimension.DimLineRef = new GeoPoint(0, 10, 0);
        project.GetActiveModel().Add(dimension);
        // Ymax is set to 10, below the dimension's text. The read must recompute the extent from
        // the objects instead of keeping this stored box.
        project.GetActiveModel().Extent = new BoundingCube(0, 30, 0, 10, 0, 0); // as saved while a dimension's box left out its text
        string file = TempFile("寸法.jdc");
        Assert.True(project.WriteToFile(file));

        // Ymax after reading must equal the dimension's own bounding cube to 9 decimals.
        Assert.Equal(dimension.GetBoundingCube().Ymax, Project.ReadFromFile(file).GetActiveModel().Extent.Ymax, 9);
    }

    [Fact]
    public void A_sphere_saves_at_the_same_size_after_a_hover_has_triangulated_it_and_reads_back_whole()
    {
        Project project = Project.CreateSimpleProject();
        Solid sphere = Make3D.MakeSphere(GeoPoint.Origin, 10);
        project.GetActiveModel().Add(sphere);
        string file = TempFile("球.jdc.json");
        Assert.True(project.WriteToFile(file) && project.WriteToFile(file)); // the second save holds the file name, as every later one
        // The size is taken after two saves. A third save after the hit test must write the same
        // number of bytes, so whatever the hit test builds on the faces must not change the file.
        long before = new FileInfo(file).Length;

        // (10,0,0) lies on the surface of the radius-10 sphere, so the cube around it must hit the
        // sphere.
        BoundingCube pick = new BoundingCube(new GeoPoint(10, 0, 0), 1); // a measuring tool's hover picks through the faces' triangles
        Assert.True(sphere.HitTest(ref pick, 0.01));
        Assert.True(project.WriteToFile(file));

        Assert.Equal(before, new FileInfo(file).Length);
        Solid read = Assert.IsType<Solid>(Project.ReadFromFile(file).GetActiveModel()[0]);
        Assert.Equal(sphere.Shells[0].Faces.Length, read.Shells[0].Faces.Length);
        // A sphere of radius 10 holds 4/3 · π · 10³ ≈ 4188.790.
        Assert.Equal(4188.790, read.Volume(1e-3), 3);
    }

    [Fact]
    public void A_backup_snapshot_reads_back_through_the_stream_reader_and_an_unknown_format_is_refused()
    {
        Project project = CreateDrawing();

        // The snapshot is a byte array read through a stream, which has no file name, so the
        // format cannot come from an extension here.
        using (MemoryStream snapshot = new MemoryStream(project.CreateBackupSnapshot()))
            AssertSameDrawing(project, Project.ReadFromStream(snapshot));
        string text = TempFile("notes.xyz");
        File.WriteAllText(text, "hello");
        // An unknown extension is refused with NotSupportedException. Forcing the "jdc" format
        // onto plain text fails with InvalidDataException instead.
        Assert.Throws<NotSupportedException>(() => Project.ReadFromFile(text));
        Assert.Throws<InvalidDataException>(() => Project.ReadFromFile(text, "jdc"));
    }

    [Fact]
    public void An_export_selection_holds_moved_copies_and_the_blocks_they_use()
    {
        Project project = CreateDrawing();
        Model model = project.GetActiveModel();

        // Exports the line and the block reference. The point (100,50,0) becomes the origin of the
        // export, so every copy is moved by (-100,-50,0).
        Project export = Project.CreateFileExportSelection(model, new GeoObjectList(model[0], model[3]), new GeoPoint(100, 50, 0));

        Assert.Equal(2, export.GetActiveModel().Count);
        // The | operator gives the distance between two points. The copied line ends at the
        // origin, while the model's own line still ends at (100,50,0), so only copies were moved.
        Assert.True((((Line)export.GetActiveModel()[0]).EndPoint | GeoPoint.Origin) < 1e-12);
        Assert.True((((Line)model[0]).EndPoint | new GeoPoint(100, 50, 0)) < 1e-12);
        // The selected block reference brings its definition into the exported project.
        Assert.NotNull(export.FindBlockDefinition("窓"));
    }

    [Fact]
    public void A_new_object_takes_the_current_attributes_by_layer_and_by_block()
    {
        Project project = Project.CreateSimpleProject();
        project.ColorList.CurrentByLayer = true;
        project.LineWidthList.CurrentByLayer = true;
        project.LinePatternList.CurrentByBlock = true;
        Line line = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(10, 0, 0));

        // SetDefaults reads the list flags just set. Colour and width take the shared "from layer"
        // instances, and the by-block pattern shows as a null pattern.
        project.SetDefaults(line);

        Assert.Same(ColorDef.CDfromLayer, line.ColorDef);
        Assert.Same(LineWidth.LWfromLayer, line.LineWidth);
        Assert.Null(line.LinePattern);
    }

    [Fact]
    public void A_drawing_saved_while_the_lists_kept_their_own_by_layer_flags_reopens_with_them_current()
    {
        Project project = Project.CreateSimpleProject();
        project.ColorList.CurrentByLayer = true;
        project.LineWidthList.CurrentByLayer = true;
        project.LinePatternList.CurrentByBlock = true;
        string file = TempFile("図面.jdc.json");
        Assert.True(project.WriteToFile(file));
        // the keys as the colour, width and pattern lists wrote them when each declared the flags itself
        File.WriteAllText(file, File.ReadAllText(file).Replace("\"ByLayerAttributeList`1.currentBy", "\"currentBy"));

        // The file now holds the bare keys. Reading must still set the flags, with each list
        // keeping its by-layer and by-block flags apart, as the tuples check.
        Project read = Project.ReadFromFile(file);

        Assert.Equal((true, false), (read.ColorList.CurrentByLayer, read.ColorList.CurrentByBlock));
        Assert.Equal((true, false), (read.LineWidthList.CurrentByLayer, read.LineWidthList.CurrentByBlock));
        Assert.Equal((false, true), (read.LinePatternList.CurrentByLayer, read.LinePatternList.CurrentByBlock));
    }

    [Fact]
    public void Undo_and_redo_of_an_add_and_a_modify()
    {
        Project project = Project.CreateSimpleProject();
        Model model = project.GetActiveModel();
        Line line = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(10, 0, 0));

        model.Add(line);
        // An add is one undo step. Undo empties the model, and redo puts back the very same
        // instance.
        project.Undo.UndoLastStep();
        Assert.Equal(0, model.Count);
        project.Undo.RedoLastStep();
        Assert.Same(line, Assert.Single(model));

        // A modify through the model is its own step. The translation moves y from 0 to 5, and
        // undo and redo switch it between the two.
        model.Modify(new GeoObjectList(line), ModOp.Translate(0, 5, 0));
        Assert.Equal(5, line.StartPoint.y, 12);
        project.Undo.UndoLastStep();
        Assert.Equal(0, line.StartPoint.y, 12);
        project.Undo.RedoLastStep();
        Assert.Equal(5, line.StartPoint.y, 12);
        // After the last redo, nothing is left to redo, but the steps can still be undone.
        Assert.True(project.Undo.CanUndo());
        Assert.False(project.Undo.CanRedo());
    }

    [Fact]
    public void Json_text_keeps_shared_objects_shared_and_types_exact()
    {
        Layer shared = new Layer("共有");
        Line a = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(1, 2, 3)), b = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(1, 0, 0));
        a.Layer = shared;
        b.Layer = shared;

        // One array mixes two lines that share a layer, an int, a double, an enum value and NaN,
        // to test identity and exact types in a single round trip.
        object read = JsonSerialize.FromString(JsonSerialize.ToString(new object[] { a, b, 1, 1.0, Model.Units.Inches, double.NaN }));

        object[] values = Assert.IsType<object[]>(read);
        Line ra = (Line)values[0], rb = (Line)values[1];
        // The shared layer comes back as one instance, so references are kept rather than the
        // layer being copied per line.
        Assert.Same(ra.Layer, rb.Layer);
        Assert.True((ra.EndPoint | new GeoPoint(1, 2, 3)) == 0);
        // object.Equals would treat int 1 and double 1.0 as different, so this passes only if each
        // value keeps its exact type. NaN compares equal through double.Equals.
        Assert.Equal(new object[] { 1, 1.0, Model.Units.Inches, double.NaN }, values.Skip(2).ToArray());
        // A $Type that names no loadable type makes reading throw SerializationException.
        Assert.Throws<System.Runtime.Serialization.SerializationException>(() => JsonSerialize.FromString("{\"$Type\":\"No.Such.Type\",\"$Id\":1}"));
    }

    [Fact]
    public void An_object_with_its_own_json_protocol_reads_back_through_it()
    {
        RalveLin.DXF.ExtendedEntityData data = new RalveLin.DXF.ExtendedEntityData("CYNEVIA");
        // 1000 and 1040 are the DXF extended-data group codes for a string and a real value.
        data.Add(1000, "壁");
        data.Add(1040, 2.5);

        // The object writes and reads itself through its own protocol. The result must be the same
        // type with the same application name and data.
        RalveLin.DXF.ExtendedEntityData read = Assert.IsType<RalveLin.DXF.ExtendedEntityData>(JsonSerialize.FromString(JsonSerialize.ToString(data)));

        Assert.Equal("CYNEVIA", read.ApplicationName);
        Assert.Equal(data.Data, read.Data);
    }

    /// <summary>Records the polylines painted into it.</summary>
    private sealed class RecordingPaint : IPaintTo3D
    {
        /// <summary>
        /// Each Polyline call adds its points array here, and the other drawing calls do nothing,
        /// so a test sees only the polylines.
        /// </summary>
        public readonly List<GeoPoint[]> Polylines = new List<GeoPoint[]>();
        /// <summary>
        /// Both return true so that painting code which checks them before drawing still draws.
        /// </summary>
        public bool PaintSurfaces => true;
        public bool PaintEdges => true;
        public bool PaintSurfaceEdges { get; set; }
        public bool UseLineWidth { get; set; }
        public bool SelectMode { get; set; }
        public Color SelectColor { get; set; }
        public bool TriangulateText => false;
        /// <summary>
        /// One pixel equals one world unit, so no size depends on a screen.
        /// </summary>
        public double PixelToWorld => 1.0;
        public void SetColor(Color color, int lockColor = 0) { }
        public void SetLineWidth(LineWidth lineWidth) { }
        public void SetLinePattern(LinePattern pattern, int lockLinePattern = 0) { }
        public void Polyline(params GeoPoint[] points) => Polylines.Add(points);
        public void Line2D(int sx, int sy, int ex, int ey) { }
        public void Line2D(PointF p1, PointF p2) { }
        public void Points(GeoPoint[] points, float size, PointSymbol pointSymbol) { }
        public void Triangle(GeoPoint[] vertex, GeoVector[] normals, int[] indextriples) { }
        public void RectangularBitmap(Bitmap bitmap, GeoPoint location, GeoVector directionWidth, GeoVector directionHeight) { }
        public void PreparePointSymbol(PointSymbol pointSymbol) { }
        public void PaintFaces(PaintTo3D.PaintMode paintMode) { }
        public void UseZBuffer(bool use) { }
        public void WriteToZBuffer(bool write) { }
        public void Blending(bool on) { }
        public void PushState() { }
        public void PopState() { }
        public void OpenList(string name = null) { }
        /// <summary>
        /// No display lists are kept, so a list that is closed is null.
        /// </summary>
        public IPaintTo3DList CloseList() => null;
        public void List(IPaintTo3DList paintThisList) { }
    }

    [Fact]
    public void A_layout_view_paints_model_objects_of_a_patch_through_the_patch_placement_onto_the_paper()
    {
        Project project = Project.CreateSimpleProject();
        Layout layout = new Layout(project);
        Projection projection = new Projection(Projection.StandardProjection.FromTop);
        // The patch's placement has scale 2 and moves the model origin to (100,50) on the paper.
        // The line from (0,0) to (10,5) therefore maps to (100,50)–(120,60), since 100 + 2·10 =
        // 120 and 50 + 2·5 = 60.
        projection.SetPlacement(2, 100, 50);
        LayoutPatch patch = layout.AddPatchAndGet(project.GetActiveModel(), projection, Border.MakeRectangle(10, 200, 10, 150), null);
        RecordingPaint paint = new RecordingPaint();

        new LayoutView(layout, project).PaintDrawingEdgeSelection(patch, new IGeoObject[] { Line.TwoPoints(GeoPoint.Origin, new GeoPoint(10, 5, 0)) }, Color.Red, paint);

        // Exactly one polyline must come out for the one line.
        GeoPoint[] painted = paint.Polylines.Single();
        Assert.True((painted[0] | new GeoPoint(100, 50, 0)) < 1e-9 && (painted.Last() | new GeoPoint(120, 60, 0)) < 1e-9);
    }

    [Fact]
    public void In_a_hidden_line_view_the_edges_behind_a_face_are_hidden_and_the_front_edges_not()
    {
        Project project = Project.CreateSimpleProject();
        Solid box = Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 20 * GeoVector.YAxis, 30 * GeoVector.ZAxis);
        project.GetActiveModel().Add(box);
        // Seen from the top, the face at z = 30 is in front and covers the rest of the box.
        Projection fromTop = new Projection(Projection.StandardProjection.FromTop) { Display = Projection.DisplayMode.HiddenLines };
        LayoutPatch patch = new Layout(project).AddPatchAndGet(project.GetActiveModel(), fromTop, Border.MakeRectangle(0, 100, 0, 100), null);
        // Each edge belongs to two faces, so Distinct keeps each one only once.
        Edge[] edges = box.Shells[0].Faces.SelectMany(f => f.AllEdges).Distinct().ToArray();
        bool HorizontalAt(Edge e, double z) => Math.Abs(e.Curve3D.StartPoint.z - z) < 1e-9 && Math.Abs(e.Curve3D.EndPoint.z - z) < 1e-9;

        Edge[] bottom = edges.Where(e => HorizontalAt(e, 0)).ToArray(), top = edges.Where(e => HorizontalAt(e, 30)).ToArray();

        // A box has four edges at each height. The four vertical edges fall in neither group.
        Assert.Equal((4, 4), (bottom.Length, top.Length));
        Assert.All(bottom, e => Assert.True(patch.IsDrawingEdgeHidden((IGeoObject)e.Curve3D)));
        Assert.All(top, e => Assert.False(patch.IsDrawingEdgeHidden((IGeoObject)e.Curve3D)));
        // The projection is changed after the patch was made. The answers then change too, so the
        // patch reads this projection instance when it decides.
        fromTop.Display = Projection.DisplayMode.Wireframe;
        Assert.All(edges, e => Assert.False(patch.IsDrawingEdgeHidden((IGeoObject)e.Curve3D)));
    }

    [Fact]
    public void A_paper_dimension_with_a_value_scale_reads_the_same_in_the_2D_export_of_its_layout()
    {
        Project project = Project.CreateSimpleProject();
        Layout layout = new Layout(project) { PaperWidth = 420, PaperHeight = 297 };
        Dimension dimension = Dimension.Construct();
        dimension.DimType = Dimension.EDimType.DimLinear;
        dimension.AddPoint(new GeoPoint(10, 10, 0));
        dimension.AddPoint(new GeoPoint(60, 10, 0));
        dimension.DimLineRef = new GeoPoint(10, 20, 0);
        // The measured points are 50 apart, so factor 2 makes the shown value 100.
        dimension.ValueScaleFactor = 2;
        layout.PaperModel.Add(dimension);

        Project exported = RalveLin.Actions.Layout2DExportOperations.CreateProject(new LayoutView(layout, project), out _);

        Dimension copy = Assert.IsType<Dimension>(Assert.Single(exported.GetActiveModel()));
        // The exported copy must still show 100, so the value scale goes along with the export.
        Assert.Equal("100", Assert.Single(copy.Decompose().OfType<Text>()).TextString);
    }

    [Fact]
    public void Global_settings_go_to_the_given_file_and_nowhere_when_never_saved()
    {
        string fileName = TempFile("CyneVia.GlobalSettings.json");
        SettingsGlobalFileName.GetGlobalSettingsFileNameDelegate name = () => fileName;
        // The handler supplies the temp file as the settings file name. It is removed again in the
        // finally block.
        SettingsGlobalFileName.GetGlobalSettingsFileName += name;
        try
        {
            SettingsGlobalFileName.neverSaveGlobalSettings = false;
            // Reload after hooking the name, so the settings that follow are bound to the temp
            // file.
            Settings.ReloadGlobalSettings();
            MRUFiles.AddPath(@"C:\図面\a.jdc", "jdc");
            Settings.GlobalSettings.SetValue("BlockManager.Folder", "ブロック");
            Settings.SaveGlobalSettings();
            Assert.True(File.Exists(fileName));
            Settings.GlobalSettings.RemoveSetting("BlockManager.Folder");
            // The value is removed in memory, then reloaded from the file. It returns only if the
            // save wrote it.
            Settings.ReloadGlobalSettings();
            Assert.Equal("ブロック", Settings.GlobalSettings.GetStringValue("BlockManager.Folder", null));
            // A recent-file entry is stored as path and format joined by ";".
            Assert.Equal(new[] { @"C:\図面\a.jdc;jdc" }, MRUFiles.GetAllMRUFiles());

            File.Delete(fileName);
            SettingsGlobalFileName.neverSaveGlobalSettings = true;
            // With saving turned off, a save must not create the file again.
            Settings.SaveGlobalSettings();
            Assert.False(File.Exists(fileName));
        }
        finally
        {
            // Restores the process-wide state, so later tests see normal settings.
            SettingsGlobalFileName.neverSaveGlobalSettings = false;
            SettingsGlobalFileName.GetGlobalSettingsFileName -= name;
            Settings.ReloadGlobalSettings();
        }
    }

    [Fact]
    public void Dialog_text_formats_its_arguments_and_a_string_id_without_entry_comes_back()
    {
        // {0} is replaced by the argument, as in string.Format.
        Assert.Equal("ファイル a.jdc を開けませんでした。", DialogText.Format("ファイル {0} を開けませんでした。", "a.jdc"));
        // An id with no entry comes back unchanged as its own text.
        Assert.Equal("No.Such.Id", StringTable.GetString("No.Such.Id"));
    }

    /// <summary>
    /// Checks only x and y of the bounding cube, to 9 decimals. z is not checked.
    /// </summary>
    private static void AssertExtent(IGeoObject placed, double xmin, double xmax, double ymin, double ymax)
    {
        BoundingCube extent = placed.GetBoundingCube();
        Assert.Equal(xmin, extent.Xmin, 9);
        Assert.Equal(xmax, extent.Xmax, 9);
        Assert.Equal(ymin, extent.Ymin, 9);
        Assert.Equal(ymax, extent.Ymax, 9);
    }

    // BLOCK from objects at x 400..420 with the base point (400,0), then an insertion of that block at (450,10)
    [Fact]
    public void A_block_made_from_objects_leaves_them_in_place_and_is_inserted_at_the_picked_point()
    {
        Project project = Project.CreateSimpleProject();
        Model model = project.GetActiveModel();
        Line line = Line.TwoPoints(new GeoPoint(400, 0, 0), new GeoPoint(420, 20, 0));
        model.Add(line);

        // The base point (400,0) becomes the block's origin. The model still holds a single object
        // covering 400..420 by 0..20, so the drawing does not move.
        BlockRef created = Actions.BlockCommandOperations.CreateNamedBlock(project, model, new GeoObjectList(line), "B", new GeoPoint(400, 0, 0));
        // Relative to the base point, the block covers 0..20 by 0..20. Inserted at (450,10) with
        // scale 1 and no rotation, it covers 450..470 by 10..30.
        BlockRef inserted = Actions.BlockCommandOperations.CreateBlockReference(created.ReferencedBlock, new GeoPoint(450, 10, 0), 1, 1, 1, new Angle(0.0), Plane.XYPlane);

        AssertExtent(Assert.Single(model), 400, 420, 0, 20);
        AssertExtent(inserted, 450, 470, 10, 30);
    }

    [Fact]
    public void The_value_of_a_block_attribute_is_drawn_where_its_definition_text_stood()
    {
        Project project = Project.CreateSimpleProject();
        Model model = project.GetActiveModel();
        Line line = Line.TwoPoints(new GeoPoint(400, 0, 0), new GeoPoint(420, 20, 0));
        Text tag = Text.Construct();
        tag.Set(5 * GeoVector.XAxis, 5 * GeoVector.YAxis, new GeoPoint(400, 30, 0), "Arial", "NUM", FontStyle.Regular, Text.AlignMode.Baseline, Text.LineAlignMode.Left);
        // The tag is NUM and the default value is A-7. The text stands at (400,30), which is
        // (0,30) from the base point.
        tag.SetBlockAttributeDefinition("NUM", "Number", "A-7", BlockAttributeFlags.None);
        model.Add(line);
        model.Add(tag);
        BlockRef created = Actions.BlockCommandOperations.CreateNamedBlock(project, model, new GeoObjectList(line, tag), "T", new GeoPoint(400, 0, 0));
        BlockRef inserted = Actions.BlockCommandOperations.CreateBlockReference(created.ReferencedBlock, GeoPoint.Origin, 1, 1, 1, new Angle(0.0), Plane.XYPlane);

        // Index 0 is the block's only attribute.
        inserted.SetAttributeValue(0, "XY-42");

        Text drawn = Assert.Single(inserted.Decompose().OfType<Text>());
        Assert.Equal("XY-42", drawn.TextString);
        Assert.True((drawn.Location | new GeoPoint(0, 30, 0)) < 1e-9);
        // The created reference never got a value, so it shows the default A-7.
        Assert.Equal("A-7", Assert.Single(created.Decompose().OfType<Text>()).TextString);
    }

    // A rectangle and a circle made a dynamic block with its base point at the rectangle's corner, a distance along
    // the bottom edge and a stretch of the right side, as the block editor builds it
    [Fact]
    public void A_dynamic_block_stays_in_place_is_inserted_at_the_picked_point_and_stretches_through_its_property()
    {
        Project project = Project.CreateSimpleProject();
        Model model = project.GetActiveModel();
        Polyline rectangle = Polyline.Construct();
        // A closed rectangle 60 wide (300..360) and 40 high (-300..-260).
        rectangle.SetPoints(new[] { new GeoPoint(300, -300, 0), new GeoPoint(360, -300, 0), new GeoPoint(360, -260, 0), new GeoPoint(300, -260, 0) }, true);
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(330, -280, 0), 10);
        model.Add(rectangle);
        model.Add(circle);
        // With no block given, the session builds a new block from the listed objects taken from
        // the model.
        DynamicBlockEditSession session = new DynamicBlockEditSession(project, null, new GeoObjectList(rectangle, circle), model);
        session.BasePoint = new GeoPoint(300, -300, 0);
        // The returned index names the parameter for AddAction. The distance from (300,-300) to
        // (360,-300) is 60.
        int distance = session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Distance, First = new GeoPoint(300, -300, 0), Second = new GeoPoint(360, -300, 0) });
        // The stretch box 350..370 by -310..-250 holds only the rectangle's right-hand corners at
        // x = 360, so only they follow the distance.
        session.AddAction(distance, DynamicActionKind.Stretch, session.Geometry.OfType<Polyline>(), new BoundingRect(350, -310, 370, -250), 0, new DynamicActionSettings());

        BlockRef placed = session.PrepareSave().Apply();
        // The block is 60 by 40 from its base point, so at (600,-450) it covers 600..660 by
        // -450..-410.
        BlockRef inserted = Actions.BlockCommandOperations.CreateBlockReference(placed.ReferencedBlock, new GeoPoint(600, -450, 0), 1, 1, 1, new Angle(0.0), Plane.XYPlane);
        AssertExtent(placed, 300, 360, -300, -260);
        AssertExtent(inserted, 600, 660, -450, -410);

        // The distance is the reference's only shown property and is edited as text.
        StringProperty value = Assert.IsType<StringProperty>(Assert.Single(inserted.GetShowProperties(null).SubItems));
        value.SetString("100");

        // Distance 100 moves the right side to 600 + 100 = 700. The circle, inside the rectangle,
        // does not widen the extent.
        AssertExtent(inserted, 600, 700, -450, -410);
        Assert.Equal("100", value.Value);
    }

    /// <summary>
    /// Formats each dynamic value as "Label=Value (choices)" joined by commas, or an empty string
    /// when there are none.
    /// </summary>
    private static string Values(BlockRef reference) => string.Join(", ", reference.DynamicBlockValues.Select(v => v.Label + "=" + v.Value + " (" + string.Join(", ", v.Choices) + ")"));

    // a plain block PB of a line, a circle and a rectangle with two references; in the block editor a visibility V
    // (A all three, B without the line) is added and saved: both references read V and switch, one undo takes it back
    [Fact]
    public void Saving_a_plain_block_with_a_visibility_in_the_editor_gives_its_references_the_visibility_and_undo_takes_it_back()
    {
        Project project = Project.CreateSimpleProject();
        Model model = project.GetActiveModel();
        Line line = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(100, 0, 0));
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(50, 30, 0), 10);
        Polyline rectangle = Polyline.Construct();
        rectangle.SetPoints(new[] { new GeoPoint(0, 50, 0), new GeoPoint(100, 50, 0), new GeoPoint(100, 80, 0), new GeoPoint(0, 80, 0) }, true);
        model.Add(new GeoObjectList(line, circle, rectangle));
        // The three objects become block PB with the origin as base point, and the first reference
        // stands at the origin.
        BlockRef first = Actions.BlockCommandOperations.CreateNamedBlock(project, model, new GeoObjectList(line, circle, rectangle), "PB", GeoPoint.Origin);
        Block plain = first.ReferencedBlock;
        BlockRef second = Actions.BlockCommandOperations.CreateBlockReference(plain, new GeoPoint(300, 0, 0), 1, 1, 1, new Angle(0.0), Plane.XYPlane);
        // The second reference is added to the model, so it is a user of PB like the first.
        model.Add(second);
        // Opens the editor on the existing plain block instead of on loose objects.
        DynamicBlockEditSession session = new DynamicBlockEditSession(project, plain);
        int v = session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Visibility, Label = "V", First = new GeoPoint(0, 100, 0) });
        session.SetVisibilityState(v, "A", session.Geometry.ToArray());
        // State B holds everything but the line.
        session.SetVisibilityState(v, "B", session.Geometry.Where(o => !(o is Line)).ToArray());

        // Saving updates every reference of the block, the one just made as well as the one from
        // before.
        session.PrepareSave().Apply();

        // Both references read V with value A, the first state, and choices A and B.
        Assert.Equal(new[] { "V=A (A, B)", "V=A (A, B)" }, new[] { Values(first), Values(second) });
        second.SetDynamicBlockValue(second.DynamicBlockValues.Single().Key, "B");
        // In state B the line is hidden, so the second reference breaks into 2 objects instead of
        // 3.
        Assert.Equal(new[] { 3, 2 }, new[] { first.Decompose().Count, second.Decompose().Count });
        project.Undo.UndoLastStep(); // V=B
        project.Undo.UndoLastStep(); // the save
        Assert.Equal(new[] { "", "" }, new[] { Values(first), Values(second) });
        // After undoing the save, the second reference again points at the very same plain block
        // instance.
        Assert.Same(plain, second.ReferencedBlock);
    }

    // a dynamic block DV of a line with a distance D (500) and one reference; V (A, B) added in the editor and saved:
    // the reference reads D and V, also after the drawing is saved and read again
    [Fact]
    public void Saving_a_dynamic_block_with_an_added_visibility_gives_its_reference_the_visibility_also_after_reopening()
    {
        Project project = Project.CreateSimpleProject();
        BlockRef placed = PlacedDistanceBlock(project);
        DynamicBlockEditSession session = new DynamicBlockEditSession(project, placed.ReferencedBlock);
        int v = session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Visibility, Label = "V", First = new GeoPoint(0, 100, 0) });
        session.SetVisibilityState(v, "A", session.Geometry.ToArray());
        // Both states show all the geometry. Only the presence of V is tested here.
        session.SetVisibilityState(v, "B", session.Geometry.ToArray());

        session.PrepareSave().Apply();
        string file = TempFile("DV.jdc.json");
        Assert.True(project.WriteToFile(file));

        // D is listed before V. A distance has no choices, so its list is empty.
        Assert.Equal("D=500 (), V=A (A, B)", Values(placed));
        // The same values come back from the file, so the added visibility is written with the
        // block.
        Assert.Equal("D=500 (), V=A (A, B)", Values(Project.ReadFromFile(file).GetActiveModel().OfType<BlockRef>().Single()));
    }

    // a dynamic block's reference written as a drawing (WBlock) brings one copy of its definition, which is also its dynamic source
    [Fact]
    public void Writing_a_dynamic_block_reference_as_a_drawing_brings_its_definition_once()
    {
        Project project = Project.CreateSimpleProject();
        BlockRef placed = PlacedDistanceBlock(project);

        // Writes the reference into a new project with the origin as base point.
        Project written = Actions.BlockCommandOperations.CreateWBlockProject(project.GetActiveModel(), new GeoObjectList(placed), GeoPoint.Origin, null);

        BlockRef copy = written.GetActiveModel().OfType<BlockRef>().Single();
        // The new project holds exactly one block, named like the source definition.
        Assert.Equal(new[] { placed.ReferencedBlock.Name }, written.SymbolList.OfType<Block>().Select(b => b.Name).ToArray());
        // The copy's definition and its dynamic source are one instance, so the definition is not
        // copied twice.
        Assert.Same(copy.ReferencedBlock, copy.DynamicSourceDefinition);
        Assert.Equal("D=500 ()", Values(copy));
    }

    // a line on a layer drawn 破線 written as a drawing (WBlock, with a reference to a block holding a line on that layer) and, on
    // the sheet of a layout, by Layout to 2D export: in each written drawing the layer uses that drawing's 破線, which Purge there
    // does not offer, and the written block's line is on the written layer; the source's layer keeps its own pattern entry, which
    // Purge does not offer as unused
    [Fact]
    public void Writing_a_selection_or_a_layout_as_a_drawing_points_its_layers_at_its_own_patterns_and_leaves_the_source()
    {
        Project project = Project.CreateSimpleProject();
        Layer layer = project.LayerList.CreateOrFind("L");
        // The layer uses the source project's own entry for the pattern named 破線.
        layer.LinePattern = project.LinePatternList.Find("破線");
        Line line = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(50, 0, 0));
        line.Layer = layer;
        project.GetActiveModel().Add(line);
        Block block = Block.Construct();
        block.Name = "B";
        // The block's line is a clone and keeps the same layer.
        block.Add(line.Clone());
        project.AddBlockDefinition(block);
        BlockRef reference = BlockRef.Construct(block);
        project.GetActiveModel().Add(reference);
        Layout layout = new Layout(project) { PaperWidth = 420, PaperHeight = 297 };
        layout.PaperModel.Add(line.Clone());

        foreach (Project written in new[] { Actions.BlockCommandOperations.CreateWBlockProject(project.GetActiveModel(), new GeoObjectList(line, reference), GeoPoint.Origin, null),
            RalveLin.Actions.Layout2DExportOperations.CreateProject(new LayoutView(layout, project), out _) })
        {
            // In each written project, layer L points at that project's own 破線 entry, not at the
            // source's.
            Assert.Same(written.LinePatternList.Find("破線"), written.LayerList.Find("L").LinePattern);
            // The pattern is in use through the layer, so Purge must not list it.
            Assert.DoesNotContain("破線", PurgeOperations.GetUnusedItems(written).Select(item => item.Name));
            // Child 0 of each written block is on the written project's layer L.
            Assert.All(written.SymbolList.OfType<Block>(), definition => Assert.Same(written.LayerList.Find("L"), definition.Child(0).Layer));
        }
        // The source layer still points at the source project's entry after both writes.
        Assert.Same(project.LinePatternList.Find("破線"), layer.LinePattern);
        Assert.DoesNotContain("破線", PurgeOperations.GetUnusedItems(project).Select(item => item.Name));
    }

    // a line on layer "G" inside a group (a Block in the model, no definition): Purge does not offer "G"
    [Fact]
    public void Purge_does_not_offer_a_layer_used_only_inside_a_group()
    {
        Project project = Project.CreateSimpleProject();
        Line line = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(10, 0, 0));
        line.Layer = project.LayerList.CreateOrFind("G");
        // The group is a Block added straight to the model and never registered with
        // AddBlockDefinition.
        Block group = Block.Construct();
        group.Add(line);
        project.GetActiveModel().Add(group);
        Assert.DoesNotContain("G", PurgeOperations.GetUnusedItems(project).Select(item => item.Name));
    }

    // a dynamic block of a line with a distance D (500), made in the block editor, and its one reference
    private static BlockRef PlacedDistanceBlock(Project project)
    {
        Model model = project.GetActiveModel();
        Line line = Line.TwoPoints(GeoPoint.Origin, new GeoPoint(500, 0, 0));
        model.Add(line);
        DynamicBlockEditSession create = new DynamicBlockEditSession(project, null, new GeoObjectList(line), model);
        // Only Second is set. The tests expect D to show 500 with no choices.
        create.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Distance, Label = "D", Second = new GeoPoint(500, 0, 0) });
        // Saving makes the block and returns the reference placed in the model.
        return create.PrepareSave().Apply();
    }
}
