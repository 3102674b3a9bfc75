/*
 * Reads an SXF file through the native reader and rebuilds it as a new simple project. Table
 * records become layers, colours, line patterns, widths and font names, keyed by record id. Type-3
 * assemblies become curve lists that fill areas use as boundaries. The elements of every other
 * assembly become kernel objects in the active model. Element and Text build the geometry, and
 * Style attaches the table entries that a record's ids point to. Tables must exist before any
 * element is built, and boundaries before the other assemblies, because later steps look both up
 * by id.
 */
namespace RalveLin.Sxf;

/// <summary>
/// Reads an SXF drawing (.sfc/.p21) into a new project: the converter program reads the file
/// (<see cref="SxfNativeReader"/>), then its records become the project's layers and objects.
/// </summary>
public static class SxfProjectConverter
{
    public static async Task<Project> ReadAsync(string fileName, CancellationToken cancellation = default)
    {
        SxfDocument document = await SxfNativeReader.ReadAsync(fileName, cancellation);
        // ToProject does not observe the token, so this is the last point where a cancelled read
        // stops before the project is built.
        cancellation.ThrowIfCancellationRequested();
        return ToProject(document);
    }

    /// <summary>The records of <paramref name="document"/> as a project (the inverse of <see cref="SxfProjectExporter"/>).</summary>
    public static Project ToProject(SxfDocument document)
    {
        Project project = Project.CreateSimpleProject();
        Dictionary<int, object> tables = new Dictionary<int, object>();
        // A later table record with the same id replaces the earlier entry.
        foreach (SxfRecord t in document.Tables) tables[t.Id] = TableEntry(project, t);
        // boundary assemblies (type 3) hold the curves of fill areas, referenced by their id
        Dictionary<int, List<GeoObject.IGeoObject>> boundaries = new Dictionary<int, List<GeoObject.IGeoObject>>();
        // Boundary assemblies are converted first so that fill elements in the other assemblies
        // can find them. A fill inside a boundary assembly only sees boundaries converted before
        // it.
        foreach (SxfRecord a in document.Assemblies.Where(a => a.AssemblyType == 3))
            boundaries[a.Id] = a.Children.Select(c => Element(project, c, tables, boundaries)).Where(g => g != null).ToList();
        foreach (SxfRecord a in document.Assemblies.Where(a => a.AssemblyType != 3))
        {
            foreach (SxfRecord c in a.Children)
            {
                GeoObject.IGeoObject go = Element(project, c, tables, boundaries);
                // Element returns null for skipped kinds such as SFIG_LOCATE and CLOTHOID.
                if (go == null) continue;
                // Dimension blocks are not kept as blocks. Each part, already styled by Element,
                // goes into the model on its own.
                if (go is GeoObject.Block parts) foreach (GeoObject.IGeoObject part in parts.Children.ToArray()) project.GetActiveModel().Add(part);
                else project.GetActiveModel().Add(go);
            }
        }
        return project;
    }

    /// <summary>The layer, colour, line pattern, line width or font name a table record stands for.</summary>
    static object TableEntry(Project project, SxfRecord t)
    {
        switch (t.Table)
        {
            // Equal names share one layer.
            case 1: return project.LayerList.CreateOrFind(t.S("name"));
            case 2:
                {
                    System.Drawing.Color c = System.Drawing.Color.FromName(t.S("name"));
                    // Unknown colour names and black map to the foreground colour. Otherwise an
                    // existing colour with the same value is reused, or a new one is created under
                    // the record's name.
                    return !c.IsKnownColor || c.ToArgb() == System.Drawing.Color.Black.ToArgb() ? project.ColorList.GetCadForegroundColor() : project.ColorList.FindColor(c) ?? project.ColorList.CreateOrFind(t.S("name"), c);
                }
            case 3:
                {
                    // black stands for the foreground colour (see SxfProjectExporter)
                    System.Drawing.Color c = System.Drawing.Color.FromArgb(t.I("red"), t.I("green"), t.I("blue"));
                    // For example, RGB (255,0,0) reuses a matching colour or creates one named
                    // "SXF 255,0,0".
                    return c.R == 0 && c.G == 0 && c.B == 0 ? project.ColorList.GetCadForegroundColor() : project.ColorList.FindColor(c) ?? project.ColorList.CreateOrFind("SXF " + c.R + "," + c.G + "," + c.B, c);
                }
            // Null for "continuous" makes Style's LinePattern type check fail, so the object keeps
            // its default pattern.
            case 4: return t.S("name") == "continuous" ? null : project.LinePatternList.CreateOrFind(t.S("name"));
            case 5: return project.LinePatternList.CreateOrFind(t.S("name"), t.A("pitch"));
            // Widths are created with FixedOnPaper scaling.
            case 6: return project.LineWidthList.CreateOrFind(t.N("width"), Attribute.LineWidth.Scaling.FixedOnPaper);
            // Font entries stay plain strings, and Text picks them up by type.
            case 7: return t.S("name");
            default: throw new System.IO.InvalidDataException("SXFの表の種類が不正です: " + t.Table);
        }
    }

    static GeoPoint P(SxfRecord r, string x, string y) => new GeoPoint(r.N(x), r.N(y), 0.0);
    static double Rad(double degrees) => degrees * Math.PI / 180.0;

    /// <summary>Sweep in radians from start to end angle (degrees), counterclockwise for direction 0, clockwise otherwise.</summary>
    static double Sweep(SxfRecord r)
    {
        // The difference is folded into [0, 360). For example, start 350 and end 10 give (-340 %
        // 360 + 360) % 360 = 20.
        double sweep = ((r.N("end_angle") - r.N("start_angle")) % 360 + 360) % 360;
        // Equal start and end angles mean a full turn rather than an empty arc.
        if (sweep < 1e-9) sweep = 360;
        // A clockwise sweep is the counterclockwise one minus 360, so 20 becomes -340. A full turn
        // becomes -360 instead of 0.
        return Rad(r.I("direction") == 0 ? sweep : sweep - 360 == 0 ? -360 : sweep - 360);
    }

    static GeoObject.Line Line(GeoPoint a, GeoPoint b) => GeoObject.Line.TwoPoints(a, b);

    static GeoObject.Ellipse Arc(GeoPoint center, GeoVector major, GeoVector minor, double start, double sweep)
    {
        GeoObject.Ellipse e = GeoObject.Ellipse.Construct();
        e.SetEllipseArcCenterAxis(center, major, minor, start, sweep);
        return e;
    }

    /// <summary>The kernel object of an element record (dimensions become a block of their lines, arcs and text).</summary>
    static GeoObject.IGeoObject Element(Project project, SxfRecord r, Dictionary<int, object> tables, Dictionary<int, List<GeoObject.IGeoObject>> boundaries)
    {
        GeoObject.IGeoObject go;
        switch (r.Kind)
        {
            case "LINE": go = Line(P(r, "start_x", "start_y"), P(r, "end_x", "end_y")); break;
            case "POLYLINE":
                {
                    double[] x = r.A("x"), y = r.A("y");
                    if (x.Length != y.Length || x.Length < 2) throw new System.IO.InvalidDataException("SXFの折れ線の点数が不正です。");
                    GeoPoint[] points = x.Select((v, i) => new GeoPoint(v, y[i], 0.0)).ToArray();
                    // The polyline counts as closed only with more than three points whose ends
                    // meet within 1e-9. The duplicate end point is then dropped, so four points
                    // with last equal to first give a closed triangle.
                    bool closed = points.Length > 3 && (points[0] | points[points.Length - 1]) < 1e-9;
                    GeoObject.Polyline polyline = GeoObject.Polyline.Construct();
                    polyline.SetPoints(closed ? points.Take(points.Length - 1).ToArray() : points, closed);
                    go = polyline;
                    break;
                }
            case "CIRCLE": go = Arc(P(r, "center_x", "center_y"), r.N("radius") * GeoVector.XAxis, r.N("radius") * GeoVector.YAxis, 0, 2 * Math.PI); break;
            case "ARC": go = Arc(P(r, "center_x", "center_y"), r.N("radius") * GeoVector.XAxis, r.N("radius") * GeoVector.YAxis, Rad(r.N("start_angle")), Sweep(r)); break;
            case "ELLIPSE":
            case "ELLIPSE_ARC":
                {
                    double a = Rad(r.N("rotation_angle"));
                    // The major axis is rotated by rotation_angle, and the minor axis is the major
                    // direction turned a quarter counterclockwise.
                    GeoVector major = r.N("radius_x") * new GeoVector(Math.Cos(a), Math.Sin(a), 0), minor = r.N("radius_y") * new GeoVector(-Math.Sin(a), Math.Cos(a), 0);
                    go = r.Kind == "ELLIPSE" ? Arc(P(r, "center_x", "center_y"), major, minor, 0, 2 * Math.PI) : Arc(P(r, "center_x", "center_y"), major, minor, Rad(r.N("start_angle")), Sweep(r));
                    break;
                }
            case "SPLINE":
                {
                    double[] x = r.A("x"), y = r.A("y");
                    GeoObject.BSpline spline = GeoObject.BSpline.Construct();
                    // Only four control points with knots 0 and 1 of multiplicity 4 are accepted,
                    // which is one cubic segment. A false return from SetData also throws.
                    if (x.Length != 4 || y.Length != 4 || !spline.SetData(3, x.Select((v, i) => new GeoPoint(v, y[i], 0.0)).ToArray(), null, new[] { 0.0, 1.0 }, new[] { 4, 4 }, false))
                        throw new System.IO.InvalidDataException("SXFのスプラインは4点の3次曲線だけ読み込めます。");
                    go = spline;
                    break;
                }
            case "POINT_MARKER":
                {
                    GeoObject.Point point = GeoObject.Point.Construct();
                    point.Location = P(r, "start_x", "start_y");
                    // Marker code 1 becomes a dot, and every other code becomes a cross.
                    point.Symbol = r.I("marker_code") == 1 ? GeoObject.PointSymbol.Dot : GeoObject.PointSymbol.Cross;
                    point.Size = r.N("scale");
                    go = point;
                    break;
                }
            case "TEXT": go = Text(r, tables); break;
            case "FILL_AREA_STYLE_COLOUR":
            case "FILL_AREA_STYLE_HATCHING":
                {
                    Shapes.Border Boundary(int id)
                    {
                        if (!boundaries.TryGetValue(id, out var curves)) throw new System.IO.InvalidDataException("SXFの塗りつぶし境界がありません: " + id);
                        // Only curve entries are used, each projected into the XY plane, and the
                        // border is built closed.
                        return new Shapes.Border(curves.OfType<GeoObject.ICurve>().Select(c => c.GetProjectedCurve(Plane.XYPlane)).ToArray(), true, true);
                    }
                    // Hole ids come straight from the record's JSON in_id array, and each one must
                    // name a converted boundary.
                    int[] holes = r.Data.GetProperty("in_id").EnumerateArray().Select(v => v.GetInt32()).ToArray();
                    go = GeoObject.Face.MakeFace(new GeoObject.PlaneSurface(Plane.XYPlane), new Shapes.SimpleShape(Boundary(r.I("out_id")), holes.Select(Boundary).ToArray()));
                    break;
                }
            case "LINEAR_DIMENSION":
            case "RADIUS_DIMENSION":
            case "DIAMETER_DIMENSION":
            case "ANGULAR_DIMENSION":
            case "CURVE_DIMENSION":
                {
                    // the dimension is taken apart into its dimension line (or arc), extension lines and text
                    GeoObject.Block parts = GeoObject.Block.Construct();
                    // A straight dimension line is used when sun_x1 exists. Otherwise an arc runs
                    // counterclockwise from sun_angle0 to sun_angle1, so 300° to 30° gives a sweep
                    // of 90°.
                    if (r.Has("sun_x1")) parts.Add(Line(P(r, "sun_x1", "sun_y1"), P(r, "sun_x2", "sun_y2")));
                    else
                    {
                        double a0 = Rad(r.N("sun_angle0")), a1 = Rad(r.N("sun_angle1"));
                        parts.Add(Arc(P(r, "sun_x", "sun_y"), r.N("sun_radius") * GeoVector.XAxis, r.N("sun_radius") * GeoVector.YAxis, a0, ((a1 - a0) % (2 * Math.PI) + 2 * Math.PI) % (2 * Math.PI)));
                    }
                    // Extension lines i = 1 and 2 read the flags flg2 and flg3. A line is added
                    // only when its flag is 1 and its two ends are more than 1e-9 apart.
                    for (int i = 1; i <= 2; i++)
                        if (r.Has("flg" + (i + 1)) && r.I("flg" + (i + 1)) == 1 && (P(r, $"ho{i}_x1", $"ho{i}_y1") | P(r, $"ho{i}_x2", $"ho{i}_y2")) > 1e-9) parts.Add(Line(P(r, $"ho{i}_x1", $"ho{i}_y1"), P(r, $"ho{i}_x2", $"ho{i}_y2")));
                    parts.Add(Text(r, tables));
                    // Each part is styled here, and the early return keeps the block itself away
                    // from the Style call below.
                    foreach (GeoObject.IGeoObject part in parts.Children) Style(part, r, tables);
                    return parts;
                }
            // These kinds yield null, and callers skip them.
            case "SFIG_LOCATE":
            case "CLOTHOID":
                return null;
            default: throw new System.IO.InvalidDataException("SXFの未対応要素です: " + r.Kind);
        }
        // Reached only by the single-object cases that break out of the switch.
        Style(go, r, tables);
        return go;
    }

    static GeoObject.Text Text(SxfRecord r, Dictionary<int, object> tables)
    {
        double angle = Rad(r.N("angle")), height = r.N("height"), slant = Rad(r.N("slant"));
        GeoVector u = new GeoVector(Math.Cos(angle), Math.Sin(angle), 0), v = new GeoVector(-Math.Sin(angle), Math.Cos(angle), 0);
        GeoObject.Text text = GeoObject.Text.Construct();
        // Without a font table entry of string type, the default font is used.
        text.Font = tables.TryGetValue(r.I("font"), out object font) && font is string name ? name : "ＭＳ ゴシック";
        text.TextString = r.S("str");
        // The glyph direction is the height-scaled perpendicular, sheared along the baseline by
        // tan(slant) times the height.
        text.SetDirections(height * u, height * v + height * Math.Tan(slant) * u);
        // When a positive width is given, the line direction is rescaled so that the text's length
        // equals that width.
        if (text.Length > 0 && r.N("width") > 0) text.SetDirections(r.N("width") / text.Length * text.LineDirection, text.GlyphDirection);
        // the record's point is the corner, edge middle or centre of the text box that b_pnt names: 1..3 along the
        // bottom, 4..6 along the middle, 7..9 along the top, each from left to right (see SxfProjectExporter)
        int b = (r.Has("b_pnt") ? Math.Max(1, Math.Min(9, r.I("b_pnt"))) : 1) - 1;
        GeoPoint[] box = text.FourPoints;
        // b is 0-based. b % 3 / 2.0 moves along the baseline and b / 3 / 2.0 moves up the box. For
        // example, b_pnt 5 gives b = 4, which is halfway both ways, the centre. The text is then
        // shifted so that point lands on text_x, text_y.
        text.Location += P(r, "text_x", "text_y") - (box[0] + b % 3 / 2.0 * (box[1] - box[0]) + b / 3 / 2.0 * (box[3] - box[0]));
        return text;
    }

    static void Style(GeoObject.IGeoObject go, SxfRecord r, Dictionary<int, object> tables)
    {
        object entry;
        // An attribute is set only when the record has the field, the id is in the tables, the
        // entry has the right type and the object supports that attribute.
        if (r.Has("layer") && tables.TryGetValue(r.I("layer"), out entry) && entry is Attribute.Layer layer) go.Layer = layer;
        if (r.Has("color") && tables.TryGetValue(r.I("color"), out entry) && entry is Attribute.ColorDef color && go is Attribute.IColorDef colored) colored.ColorDef = color;
        if (r.Has("type") && tables.TryGetValue(r.I("type"), out entry) && entry is Attribute.LinePattern pattern && go is Attribute.ILinePattern patterned) patterned.LinePattern = pattern;
        if (r.Has("line_width") && tables.TryGetValue(r.I("line_width"), out entry) && entry is Attribute.LineWidth width && go is Attribute.ILineWidth widthed) widthed.LineWidth = width;
    }
}
