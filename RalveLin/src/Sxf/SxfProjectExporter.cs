/*
 * Converts the active model of a project into a flat list of SXF write records and passes them to
 * a native writer. WriteAsync runs ExportContext.Convert on a thread-pool task and only then calls
 * SxfNativeWriter, so conversion finishes before any writing starts. ExportContext walks the
 * geometry recursively and breaks compound objects into simpler ones. It stores layer, colour,
 * line type, width and font values once each as shared TABLE records, and writes boundary
 * assemblies for filled faces apart from ordinary features. One counter numbers every record, and
 * Convert returns tables, then boundaries, then the sheet assembly, then features.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;

namespace RalveLin.Sxf {
  public static partial class SxfProjectExporter {
    /// <summary>
    /// Lets code outside the nested context use dimension-text merging; the result is null when the
    /// pieces cannot be merged into one text.
    /// </summary>
    internal static GeoObject.Text? MergeDimensionText(IEnumerable<GeoObject.Text> texts) => ExportContext.DimensionText(texts);
    /// <summary>
    /// Blocks the calling thread until conversion and writing are done; GetResult rethrows the
    /// original exception rather than an AggregateException.
    /// </summary>
    public static void Write(string fileName, Project project) => WriteAsync(fileName, project).GetAwaiter().GetResult();
    /// <summary>
    /// Cancellation is checked once per object inside Add and is also handed to the writer;
    /// workerDirectory is passed through untouched.
    /// </summary>
    public static async System.Threading.Tasks.Task WriteAsync(string fileName, Project project, System.Threading.CancellationToken cancellation = default, string? workerDirectory = null) { var records = await System.Threading.Tasks.Task.Run(() => new ExportContext(project, cancellation).Convert(), cancellation).ConfigureAwait(false); await SxfNativeWriter.WriteAsync(fileName, records, cancellation, workerDirectory).ConfigureAwait(false); }
    private sealed partial class ExportContext(Project project, System.Threading.CancellationToken token) {
      const double Deg = 180 / Math.PI;
      /// <summary>
      /// Output is collected in three lists so Convert can order it as tables, then boundaries,
      /// then features, whatever order the objects were visited in.
      /// </summary>
      readonly Project project = project; readonly System.Threading.CancellationToken token = token; readonly List<SxfWriteRecord> tables = [], boundaries = [], features = [];
      /// <summary>
      /// Maps a "type:key" string to the id of the TABLE record already emitted, so equal attribute
      /// values share one entry.
      /// </summary>
      readonly Dictionary<string, int> tableIds = [];
      /// <summary>
      /// Ids start at 1 and come from this one counter for every record kind, so no two records
      /// share an id; Add also uses it as a cap on the total record count.
      /// </summary>
      int nextId = 1;
      static Dictionary<string, object?> D(params (string, object?)[] fields) => fields.ToDictionary(f => f.Item1, f => f.Item2);
      SxfWriteRecord Record(string kind, Dictionary<string, object?> data) => new() { Kind = kind, Id = nextId++, Data = data };
      /// <summary>
      /// The key gets the table type as a prefix so equal strings in different tables don't
      /// collide. The data is used only the first time a key is seen. For example, two objects on
      /// layer "A" both produce the key "1:A", and the second call returns the first record's id.
      /// </summary>
      int Table(int type, string key, Dictionary<string, object?> data) { key = $"{type}:{key}"; if (!tableIds.TryGetValue(key, out int id)) { var record = Record("TABLE", data); record.Table = type; tables.Add(record); tableIds.Add(key, id = record.Id); } return id; }
      /// <summary>
      /// Resolves the effective colour, width and pattern through the layer resolver, checks them,
      /// and returns the four table ids as a field dictionary.
      /// </summary>
      Dictionary<string, object?> Attributes(GeoObject.IGeoObject go) {
        var color = Attribute.LayerAttributeResolver.ResolveColor(go, (go as Attribute.IColorDef)?.ColorDef); var width = Attribute.LayerAttributeResolver.ResolveLineWidth(go, (go as Attribute.ILineWidth)?.LineWidth); var pattern = Attribute.LayerAttributeResolver.ResolveLinePattern(go, (go as Attribute.ILinePattern)?.LinePattern);
        // A missing or foreground colour becomes black, a missing width becomes 0.25 and a zero
        // width becomes 0.01. Widths outside the checked range throw, as do patterns with more
        // than 10 entries or any negative or non-finite entry. An empty pattern means a continuous
        // line.
        var c = color is null || color.IsCadForegroundColor ? System.Drawing.Color.Black : color.Color; var w = width?.Width ?? .25; if (w == 0) w = .01; if (!double.IsFinite(w) || w < 5e-15 || w >= 9.999999999999995e+14) throw new System.IO.InvalidDataException($"SXFへ書き出せない線幅です: {width?.Name} ({w.ToString("G", System.Globalization.CultureInfo.InvariantCulture)})"); var d = pattern?.Pattern ?? []; if (d.Length > 10 || d.Any(p => !double.IsFinite(p) || p < 0)) throw new System.IO.InvalidDataException($"SXFで表現できない線種です: {pattern?.Name}");
        // A missing layer is written as "0". The colour key is the full ARGB value, while only RGB
        // is stored. Pattern keys are the segments in invariant round-trip format; for example,
        // [1, 0.5] gives "5:1,0.5". As a result, two differently named patterns with equal
        // segments share one table, and the first name is the one kept.
        return D(("layer", Table(1, go.Layer?.Name ?? "0", D(("name", go.Layer?.Name ?? "0"), ("lflag", 1)))), ("color", Table(3, c.ToArgb().ToString(), D(("red", (int)c.R), ("green", (int)c.G), ("blue", (int)c.B)))), ("type", d.Length == 0 ? Table(4, "continuous", D(("name", "continuous"))) : Table(5, string.Join(",", d.Select(p => p.ToString("R", System.Globalization.CultureInfo.InvariantCulture))), D(("name", "JDC " + (pattern?.Name ?? "Line")), ("segment", d.Length), ("pitch", d)))), ("line_width", Table(6, w.ToString("R", System.Globalization.CultureInfo.InvariantCulture), D(("width", w)))));
      }
      internal IReadOnlyList<SxfWriteRecord> Convert() {
        // The display-unit scope lasts until Convert returns, so every dimension decomposed during
        // the walk uses it.
        using var _ = GeoObject.Dimension.UseDisplayUnits(project.GetActiveModel());
        foreach (GeoObject.IGeoObject go in project.GetActiveModel()) Add(go, features, 0);
        var assembly = Record("ASSEMBLY", D(("name", "CyneVia"), ("type", 9), ("orient", 1), ("x", 1189), ("y", 841))); assembly.AssemblyType = 1;
        // Optional sheet settings are stored as a JSON object in the project's user data. Each
        // property adds to or overwrites an assembly field. Strings are kept as they are, and any
        // other value is read with GetInt32, which throws for non-integers such as 1.5 or true.
        if (project.UserData["RalveLin.Sxf.Sheet"] is string sheetJson) {
          using var json = JsonDocument.Parse(sheetJson);
          foreach (var p in json.RootElement.EnumerateObject()) assembly.Data[p.Name] = p.Value.ValueKind == JsonValueKind.String ? p.Value.GetString() : p.Value.GetInt32();
        }
        // Convert.ToInt32 accepts an int or a numeric string, so "type":"9" still keeps x and y;
        // any other type sets both to 0.
        if (System.Convert.ToInt32(assembly.Data["type"]) != 9) { assembly.Data["x"] = 0; assembly.Data["y"] = 0; }
        // The assembly's id is taken after all feature ids, but the record is placed before the
        // features in the output.
        return [.. tables, .. boundaries, assembly, .. features];
      }
      /// <summary>
      /// Every emitted point, and each axis vector moved to the origin, passes through this check:
      /// coordinates must be finite and z must lie within 1e-7 of zero.
      /// </summary>
      static void XY(GeoPoint p) { if (!double.IsFinite(p.x) || !double.IsFinite(p.y) || !double.IsFinite(p.z) || Math.Abs(p.z) > 1e-7) throw new System.IO.InvalidDataException("SXFは2次元図面の形式です。XY平面の図形、または2Dへ変換した図面を書き出してください。"); }
      static void Point(Dictionary<string, object?> d, string x, string y, GeoPoint p) { XY(p); d[x] = p.x; d[y] = p.y; }
      /// <summary>
      /// Compound objects recurse with depth + 1, and leaf objects become one record. The caller
      /// chooses the target list, so Boundary can send its pieces to the boundaries list.
      /// </summary>
      void Add(GeoObject.IGeoObject go, List<SxfWriteRecord> target, int depth) {
        // The depth limit stops runaway nesting, and the id limit caps the total number of
        // records, tables included, at about one million.
        token.ThrowIfCancellationRequested(); if (depth > 64 || nextId > 1000000) throw new System.IO.InvalidDataException("SXF書き出しの図形数・階層数の上限を超えました。");
        if (go is GeoObject.BlockRef br) { Add(br.Flattened, target, depth + 1); return; }
        if (go is GeoObject.Block block) { foreach (var o in block.Children) Add(o, target, depth + 1); return; }
        if (go is GeoObject.Path path) { foreach (var o in path.Curves) Add((GeoObject.IGeoObject)o, target, depth + 1); return; }
        // A dimension is first tried as a native dimension record; if that fails, its decomposed
        // geometry is written instead.
        if (go is GeoObject.Dimension dim) { if (TryDimension(dim, target)) return; foreach (var o in dim.Decompose()) Add(o, target, depth + 1); return; }
        if (go is GeoObject.Hatch hatch) { foreach (var o in hatch.Decompose()) Add(o, target, depth + 1); return; }
        if (go is GeoObject.MText mtext) { foreach (var o in mtext.GetExchangeGeometry()) Add(o, target, depth + 1); return; }
        if (go is GeoObject.Text text && (text.TextString.Contains('\n') || text.TextString.Contains('\r'))) { foreach (var o in SplitTextLines(text)) Add(o, target, depth + 1); return; }
        // Empty text is dropped before Attributes runs, so its attributes are never checked.
        if (go is GeoObject.Text emptyText && string.IsNullOrEmpty(emptyText.TextString)) return;
        // Attributes are checked even for objects that are then handed back to Add as another
        // shape; in those cases the dictionary is thrown away and an empty kind tells Add to emit
        // nothing.
        var d = Attributes(go); var kind = new Func<string>(() => { switch (go) {
          // A clothoid that is not a similarity transform is approximated to 1e-5 instead.
          // Otherwise the parameter and lengths are multiplied by the X axis length; for example,
          // an axis length of 2 and a parameter of 10 give 20. direction is 1 when the axes are
          // left-handed.
          case GeoObject.Clothoid clothoid: XY(clothoid.Origin); XY(GeoPoint.Origin + clothoid.XAxis); XY(GeoPoint.Origin + clothoid.YAxis); if (!clothoid.IsSimilarity) { Add((GeoObject.IGeoObject)clothoid.Approximate(true, 1e-5), target, depth + 1); return ""; } double scale = clothoid.XAxis.Length; Point(d, "base_x", "base_y", clothoid.Origin); d["parameter"] = clothoid.Parameter * scale; d["start_length"] = clothoid.StartLength * scale; d["end_length"] = clothoid.EndLength * scale; d["angle"] = Angle(Math.Atan2(clothoid.XAxis.y, clothoid.XAxis.x)); d["direction"] = ((clothoid.XAxis ^ clothoid.YAxis).z < 0 ? 1 : 0); return "CLOTHOID";
          case GeoObject.Line line: Point(d, "start_x", "start_y", line.StartPoint); Point(d, "end_x", "end_y", line.EndPoint); return "LINE";
          // A closed polyline gets its first vertex added again at the end unless the last vertex
          // is already within 1e-9 of it, so a closed square with 4 vertices is written with 5
          // points.
          case GeoObject.Polyline polyline: var points = polyline.Vertices.ToList(); if (((GeoObject.ICurve)polyline).IsClosed && (points[0] | points[^1]) > 1e-9) points.Add(points[0]); Points(d, [.. points]); return "POLYLINE";
          // side is -1 for a mirrored ellipse, which flips the parameter sign and turns a positive
          // sweep into direction 1. For a circle, the major-axis angle is added to the start and
          // end angles. For example, a circle whose major axis points along +y with start
          // parameter 0 gets start_angle 90.
          case GeoObject.Ellipse ellipse: XY(ellipse.Center); XY(GeoPoint.Origin + ellipse.MajorAxis); XY(GeoPoint.Origin + ellipse.MinorAxis); double angle = Math.Atan2(ellipse.MajorAxis.y, ellipse.MajorAxis.x), side = (ellipse.MajorAxis ^ ellipse.MinorAxis).z < 0 ? -1 : 1; Point(d, "center_x", "center_y", ellipse.Center); d["radius"] = ellipse.MajorRadius; d["radius_x"] = ellipse.MajorRadius; d["radius_y"] = ellipse.MinorRadius; d["rotation_angle"] = angle * Deg; d["start_angle"] = Angle(side * ellipse.StartParameter + (ellipse.IsCircle ? angle : 0)); d["end_angle"] = Angle(side * (ellipse.StartParameter + ellipse.SweepParameter) + (ellipse.IsCircle ? angle : 0)); d["direction"] = (side * ellipse.SweepParameter < 0 ? 1 : 0); return ellipse.IsCircle ? ellipse.IsArc ? "ARC" : "CIRCLE" : ellipse.IsArc ? "ELLIPSE_ARC" : "ELLIPSE";
          case GeoObject.Text text: Text(d, text); return "TEXT";
          // Only a single-segment, non-rational cubic spline with 4 poles is written directly as
          // SPLINE poles; any other spline goes to the next case.
          case GeoObject.BSpline spline when spline.Degree == 3 && spline.Poles.Length == 4 && !spline.HasWeights: Points(d, spline.Poles); return "SPLINE";
          // The approximation must not be another BSpline, otherwise this method throws; this
          // check stops endless recursion. Copying the attributes keeps the original style on the
          // approximated curve.
          case GeoObject.BSpline spline: { var converted = ((GeoObject.ICurve)spline).Approximate(false, 1e-5) as GeoObject.IGeoObject; if (converted is null || converted is GeoObject.BSpline) throw new System.IO.InvalidDataException("スプラインをSXF曲線へ変換できません。"); converted.CopyAttributes(go); Add(converted, target, depth + 1); return ""; }
          case GeoObject.Point point: Point(d, "start_x", "start_y", point.Location); d["marker_code"] = point.Symbol == GeoObject.PointSymbol.Dot ? 1 : 2; d["scale"] = Math.Max(.01, point.Size); d["angle"] = 0.0; return "POINT_MARKER";
          // Only planar faces are written. The outline and the holes become boundary assemblies
          // first, and the feature refers to them by id. A face on any other surface falls through
          // to the default case and throws.
          case GeoObject.Face face when face.Surface is GeoObject.PlaneSurface plane: { d["out_id"] = Boundary(face.Area.Outline, plane.Plane, go, depth); d["number"] = face.Area.Holes.Length; d["in_id"] = face.Area.Holes.Select(h => Boundary(h, plane.Plane, go, depth)).ToArray(); return "FILL_AREA_STYLE_COLOUR"; }
          default: throw new System.IO.InvalidDataException($"SXFへ変換できない図形があります: {go.GetType().Name}。2D図形へ変換してから書き出してください。");
        } })(); if (kind.Length == 0) return; target.Add(Record(kind, d));
      }
      /// <summary>
      /// Normalises an angle to [0, 360) degrees; for example, -π/2 gives -90, then 270 after
      /// adding 360, and stays 270 after the final modulo.
      /// </summary>
      static double Angle(double radians) => ((radians * Deg % 360) + 360) % 360;
      static void Points(Dictionary<string, object?> data, GeoPoint[] points) { foreach (var p in points) XY(p); data["number"] = points.Length; data["x"] = points.Select(p => p.x).ToArray(); data["y"] = points.Select(p => p.y).ToArray(); }
      /// <summary>
      /// Adds the assembly before its segments, so the segment records follow it in the boundaries
      /// list. Lines are rewritten as two-point polylines, and full ellipses are split into two
      /// half arcs starting at parameters 0 and π. Returns the assembly id for the face to
      /// reference.
      /// </summary>
      int Boundary(Shapes.Border border, Plane plane, GeoObject.IGeoObject style, int depth) {
        var d = Attributes(style); d["flag"] = 0; var assembly = Record("ASSEMBLY", d); assembly.AssemblyType = 3; boundaries.Add(assembly);
        foreach (var c in border.GetClonedSegments()) { var g = c.MakeGeoObject(plane); g.CopyAttributes(style); if (g is GeoObject.Line line) { var poly = GeoObject.Polyline.Construct(); poly.SetPoints([line.StartPoint, line.EndPoint], false); poly.CopyAttributes(style); Add(poly, boundaries, depth + 1); } else if (g is GeoObject.Ellipse ellipse && !ellipse.IsArc) for (int i = 0; i < 2; i++) { var arc = GeoObject.Ellipse.Construct(); arc.SetEllipseArcCenterAxis(ellipse.Center, ellipse.MajorAxis, ellipse.MinorAxis, i * Math.PI, Math.PI); arc.CopyAttributes(style); Add(arc, boundaries, depth + 1); } else Add(g, boundaries, depth + 1); }
        return assembly.Id;
      }
      void Text(Dictionary<string, object?> data, GeoObject.Text text) {
        if (text.Bold || text.Italic || text.Underline || text.Strikeout) throw new System.IO.InvalidDataException("装飾付き文字は輪郭に分解してからSXFへ書き出してください。");
        if (text.TextString.Contains('\n') || text.TextString.Contains('\r')) throw new System.IO.InvalidDataException("SXF書き出しでは複数行文字を行ごとに分解してください。");
        // height is the glyph direction projected onto the left normal of the baseline, so
        // mirrored or flat text gives height ≤ 1e-9 and throws. For example, with glyph (0.2, 1)
        // and baseline (1, 0), height is 1 and the slant is atan(0.2), about 11.31 degrees.
        var p = text.FourPoints; var u = text.LineDirection; u.Norm(); var v = new GeoVector(-u.y, u.x, 0); double height = text.GlyphDirection * v; if (height <= 1e-9) throw new System.IO.InvalidDataException("鏡像の文字をSXFの文字へ変換できません。");
        // The anchor is FourPoints[0], fonts are stored once per name, and width is the text's
        // Length.
        Point(data, "text_x", "text_y", p[0]); data["str"] = text.TextString; data["font"] = Table(7, text.Font, D(("name", text.Font))); data["height"] = height; data["width"] = text.Length; data["spc"] = 0.0; data["angle"] = Angle(Math.Atan2(u.y, u.x)); data["slant"] = Math.Atan(text.GlyphDirection * u / height) * Deg; data["b_pnt"] = 1; data["direct"] = 1;
      }
      /// <summary>
      /// Sorts the pieces along the first text's baseline. Each piece must match the first in font,
      /// directions (within 1e-7), bold and italic, and must start within 1e-5 of the previous
      /// piece's FourPoints[1]. The merged clone joins the strings and rescales its baseline so it
      /// runs from the first start to the last end. It is then moved so its FourPoints[0] matches
      /// the first piece's. A single text is returned as it is, not cloned.
      /// </summary>
      internal static GeoObject.Text? DimensionText(IEnumerable<GeoObject.Text> source) { var texts = source.ToArray(); if (texts.Length == 0) return null; if (texts.Length == 1) return texts[0]; var first = texts[0]; var axis = first.LineDirection; axis.Norm(); texts = [.. texts.OrderBy(t => (t.FourPoints[0] - first.FourPoints[0]) * axis)]; first = texts[0]; for (int i = 0; i < texts.Length; i++) { var t = texts[i]; if (t.Font != first.Font || (t.GlyphDirection - first.GlyphDirection).Length > 1e-7 || (t.LineDirection - first.LineDirection).Length > 1e-7 || t.Bold != first.Bold || t.Italic != first.Italic) return null; if (i > 0 && (t.FourPoints[0] | texts[i - 1].FourPoints[1]) > 1e-5) return null; } var merged = (GeoObject.Text)first.Clone(); merged.TextString = string.Concat(texts.Select(t => t.TextString)); double width = (texts[^1].FourPoints[1] - first.FourPoints[0]).Length; merged.SetDirections(width / merged.Length * merged.LineDirection, merged.GlyphDirection); merged.Location += first.FourPoints[0] - merged.FourPoints[0]; return merged; }
      bool TryDimension(GeoObject.Dimension dim, List<SxfWriteRecord> target) {
        // A linear dimension with more than two points is rejected if any piece carries tolerance
        // or alternate-text data. Otherwise its points are sorted along the dimension line, and
        // each neighbouring pair becomes a two-point clone; for example, 3 points give 2 clones.
        // Points are removed from the highest index down so the remaining indices stay valid.
        // Automatic text is turned off so the copied text is kept.
        if (dim.DimType == GeoObject.Dimension.EDimType.DimLinear && dim.PointCount > 2) { var decomposed = dim.Decompose(); if (decomposed.Any(o => o.UserData["RalveLin.Dimension.TolPlus"] != null || o.UserData["RalveLin.Dimension.TolMinus"] != null || o.UserData["RalveLin.Dimension.AltText"] != null)) return false; var ordered = Enumerable.Range(0, dim.PointCount).OrderBy(i => (dim.GetPoint(i) - dim.DimLineRef) * dim.DimLineDirection).ToArray(); var parts = new List<SxfWriteRecord>(); for (int i = 0; i < ordered.Length - 1; i++) { var split = (GeoObject.Dimension)dim.Clone(); split.Owner = dim.Owner; for (int j = dim.PointCount - 1; j >= 0; j--) if (j != ordered[i] && j != ordered[i + 1]) split.RemovePoint(j); split.SetPoint(0, dim.GetPoint(ordered[i])); split.SetPoint(1, dim.GetPoint(ordered[i + 1])); split.SetPrefix(0, dim.GetPrefix(i)); split.SetPostfix(0, dim.GetPostfix(i)); split.SetDimText(0, dim.GetDimText(i)); split.SetTextPos(0, dim.GetTextPos(i)); split.DimensionStyle = dim.DimensionStyle.Clone(); split.DimensionStyle.DimTxtAutomatic = false;
          split.SuppressTerminalSymbol1 = split.SuppressTerminalSymbol2 = false; split.ReverseTerminalSymbol1 = split.ReverseTerminalSymbol2 = false; if (!TryDimension(split, parts)) return false; }
          // The split records are added only when every split succeeds; otherwise the whole
          // dimension falls back to decomposition.
          target.AddRange(parts); return true; }
        // Only these type and point-count combinations are written natively, and a style that
        // hides the dimension line falls back.
        bool linear = dim.DimType == GeoObject.Dimension.EDimType.DimLinear && dim.PointCount == 2, angular = dim.DimType == GeoObject.Dimension.EDimType.DimAngle && dim.PointCount == 3, radius = dim.DimType == GeoObject.Dimension.EDimType.DimRadius && dim.PointCount == 1, diameter = dim.DimType == GeoObject.Dimension.EDimType.DimDiameter && dim.PointCount == 1; if (!linear && !angular && !radius && !diameter) return false; var style = dim.DimensionStyle; if (style is null || style.DimNoDimLine) return false;
        // layoutFactor is the drawn glyph height divided by the style's TextSize; for example, a
        // glyph height of 5 with TextSize 2.5 gives 2. It scales every style size used below. A
        // terminal symbol with no code falls back.
        var pieces = dim.Decompose(); var text = DimensionText(pieces.OfType<GeoObject.Text>()); if (text is null) return false; double layoutFactor = text.GlyphDirection.Length / style.TextSize; int code = style.Symbol switch { Attribute.DimensionStyle.ESymbol.DimOpenArrow => 9, Attribute.DimensionStyle.ESymbol.DimFilledArrow => 6, Attribute.DimensionStyle.ESymbol.DimClosedArrow => 11, Attribute.DimensionStyle.ESymbol.DimCircle => 4, Attribute.DimensionStyle.ESymbol.DimFilledCircle => 7, Attribute.DimensionStyle.ESymbol.DimSlash => 10, _ => 0 }; if (code == 0) return false;
        // The record's attributes come from the first line piece, or from the dimension if there
        // are no lines, but the layer always comes from the dimension.
        double symbolFactor = code == 10 ? 2.5 / Math.Sqrt(2) : code is 4 or 7 ? 2.5 : 7.5; var d = Attributes((GeoObject.IGeoObject?)pieces.OfType<GeoObject.Line>().FirstOrDefault() ?? dim); d["layer"] = Attributes(dim)["layer"];
        // Every piece must share one colour, and every line must share one width and line type,
        // because the record holds one set.
        foreach (var p in pieces) { var q = Attributes(p); if (!Equals(q["color"], d["color"])) return false; if (p is GeoObject.Line && (!Equals(q["line_width"], d["line_width"]) || !Equals(q["type"], d["type"]))) return false; }
        // Legs are the lines tagged as dimension lines. Radius, diameter and linear dimensions
        // need exactly one, except a diameter with text outside and inner arrows, which needs two.
        var legs = pieces.OfType<GeoObject.Line>().Where(l => l.UserData["RalveLin.Dimension.DimensionLine"] != null).ToArray(); bool innerRadiusSplit = diameter && dim.RadiusTextOutsideWithInnerArrow && legs.Length == 2; if (!angular && legs.Length != 1 && !innerRadiusSplit) return false;
        // code2 is 0 when suppressed, 2 when reversed and 1 otherwise, and the symbol size is
        // scaled by layoutFactor and divided by symbolFactor.
        void Symbol(string prefix, GeoPoint tip, bool suppressed, bool reversed) { d[prefix + "_code1"] = code; d[prefix + "_code2"] = suppressed ? 0 : reversed ? 2 : 1; d[prefix + "_r"] = layoutFactor * style.SymbolSize / symbolFactor; Point(d, prefix + "_x", prefix + "_y", tip); }
        // An angular dimension needs exactly one circular arc with positive sweep. Extension lines
        // run from vertices 1 and 2 towards the arc ends, with offset and extension scaled by
        // layoutFactor. AngleText decides between an arc-length record and an angle record.
        if (!linear) { if (angular) { var arc = pieces.OfType<GeoObject.Ellipse>().SingleOrDefault(e => e.IsArc); if (arc is null || !arc.IsCircle || arc.SweepParameter <= 0) return false; Point(d, "sun_x", "sun_y", arc.Center); d["sun_radius"] = arc.MajorRadius; d["sun_angle0"] = Angle(Math.Atan2((arc.StartPoint - arc.Center).y, (arc.StartPoint - arc.Center).x)); d["sun_angle1"] = Angle(Math.Atan2((arc.EndPoint - arc.Center).y, (arc.EndPoint - arc.Center).x)); for (int i = 1; i <= 2; i++) { var vertex = dim.GetPoint(i); var endpoint = i == 1 ? arc.StartPoint : arc.EndPoint; var extension = endpoint - vertex; if (extension.Length < 1e-9) return false; extension.Norm(); d[i == 1 ? "flg2" : "flg3"] = !style.DimNoExtLine ? 1 : 0; Point(d, $"ho{i}_x0", $"ho{i}_y0", vertex); Point(d, $"ho{i}_x1", $"ho{i}_y1", vertex + layoutFactor * style.ExtLineOffset * extension); Point(d, $"ho{i}_x2", $"ho{i}_y2", endpoint + layoutFactor * style.ExtLineExtension * extension); Symbol("arr" + i, endpoint, false, false); } Text(d, text); d["flg4"] = 1; target.Add(Record(style.AngleText == Attribute.DimensionStyle.EAngleText.ArcLength ? "CURVE_DIMENSION" : "ANGULAR_DIMENSION", d)); return true; }
          // DimLineRef must not be at the centre, and must lie inside the radius unless this is
          // the inner-arrow split; tip is the point on the circle in that direction.
          var center = dim.GetPoint(0); var radialDirection = dim.DimLineRef - center; if (radialDirection.Length >= dim.Radius && !innerRadiusSplit || radialDirection.Length < 1e-9) return false; radialDirection.Norm(); var tip = center + dim.Radius * radialDirection; Point(d, "sun_x1", "sun_y1", legs[0].StartPoint); Point(d, "sun_x2", "sun_y2", legs[0].EndPoint);
          // For a diameter, arr1 is placed opposite the tip and takes reversal flag 2, while arr2
          // at the tip takes flag 1.
          if (radius) Symbol("arr", tip, false, dim.ReverseTerminalSymbol1); else { Symbol("arr1", center - dim.Radius * radialDirection, false, dim.ReverseTerminalSymbol2); Symbol("arr2", tip, false, dim.ReverseTerminalSymbol1); }
          Text(d, text); d["flg"] = 1; target.Add(Record(radius ? "RADIUS_DIMENSION" : "DIAMETER_DIMENSION", d));
          // The second leg of the split case is written as a separate LINE on the dimension's
          // layer.
          if (innerRadiusSplit) { var leader = Attributes(legs[1]); leader["layer"] = d["layer"]; Point(leader, "start_x", "start_y", legs[1].StartPoint); Point(leader, "end_x", "end_y", legs[1].EndPoint); target.Add(Record("LINE", leader)); }
          return true; }
        // first is the point that comes earlier along the dimension direction, and the points must
        // be more than 1e-8 apart along it. a and b are the points projected onto the dimension
        // line through DimLineRef; for example, with ref (0,10), direction (1,0) and p0 (2,0), a
        // is (2,10).
        var direction = dim.DimLineDirection; if (direction.Length < 1e-9) return false; direction.Norm(); int first = (dim.GetPoint(1) - dim.GetPoint(0)) * direction >= 0 ? 0 : 1, second = 1 - first; var p0 = dim.GetPoint(first); var p1 = dim.GetPoint(second); if ((p1 - p0) * direction <= 1e-8) return false; var a = dim.DimLineRef + (p0 - dim.DimLineRef) * direction * direction; var b = dim.DimLineRef + (p1 - dim.DimLineRef) * direction * direction;
        // The dimension line's extent comes from every untagged line lying on the line through a,
        // so segments that continue past a or b for outside arrows are included.
        var all = pieces.OfType<GeoObject.Line>().Where(l => l.UserData["RalveLin.Dimension.ExtensionLine"] == null && (l.StartPoint - a ^ direction).Length < 1e-6 && (l.EndPoint - a ^ direction).Length < 1e-6).SelectMany(l => new[] { l.StartPoint, l.EndPoint }).OrderBy(p => (p - a) * direction).ToArray(); Point(d, "sun_x1", "sun_y1", all[0]); Point(d, "sun_x2", "sun_y2", all[^1]);
        // Each extension-line tag value may appear on at most one line.
        if (pieces.OfType<GeoObject.Line>().GroupBy(l => l.UserData["RalveLin.Dimension.ExtensionLine"]).Any(g => g.Key != null && g.Count() > 1)) return false;
        // An extension line is found by the point index it is tagged with. If there is none, its
        // start collapses to the measured point and its end to the projected point.
        void Leg(int i, GeoPoint p, GeoPoint end, bool suppressed) { var legs = pieces.OfType<GeoObject.Line>().Where(l => l.UserData["RalveLin.Dimension.ExtensionLine"] is int n && n == (i == 1 ? first : second)).ToArray(); d[i == 1 ? "flg2" : "flg3"] = legs.Length > 0 ? 1 : 0; Point(d, $"ho{i}_x0", $"ho{i}_y0", p); Point(d, $"ho{i}_x1", $"ho{i}_y1", legs.Length == 0 ? p : legs[0].StartPoint); Point(d, $"ho{i}_x2", $"ho{i}_y2", legs.Length == 0 ? end : legs[^1].EndPoint); }
        Leg(1, p0, a, dim.SuppressExtensionLine1); Leg(2, p1, b, dim.SuppressExtensionLine2);
        // Symbols go outside when the placement forces it, or when it is automatic and the span is
        // at most 1 (circle or slash) or 2 symbol sizes; for example, SymbolSize 2.5 with factor 1
        // and a span of 4 puts arrows outside. reversed is outside XOR that point's reverse flag.
        for (int i = 1; i <= 2; i++) { int vertex = i == 1 ? first : second; var outside = style.SymbolPlacement == Attribute.DimensionStyle.ESymbolPlacement.DimOutside || (style.SymbolPlacement == Attribute.DimensionStyle.ESymbolPlacement.DimAutomatic && (b - a).Length <= (code is 4 or 7 or 10 ? 1 : 2) * style.SymbolSize * layoutFactor); bool reversed = outside ^ (vertex == 0 ? dim.ReverseTerminalSymbol1 : dim.ReverseTerminalSymbol2); string prefix = "arr" + i; d[prefix + "_code1"] = code; d[prefix + "_code2"] = (vertex == 0 ? dim.SuppressTerminalSymbol1 : dim.SuppressTerminalSymbol2) ? 0 : reversed ? 2 : 1; d[prefix + "_r"] = layoutFactor * style.SymbolSize / symbolFactor; Point(d, prefix + "_x", prefix + "_y", i == 1 ? a : b); }
        // After Text runs, the text anchor is overwritten and b_pnt is changed from 1 to 2.
        Text(d, text); Point(d, "text_x", "text_y", new GeoPoint(text.FourPoints[0], text.FourPoints[1])); d["b_pnt"] = 2; d["flg4"] = 1; target.Add(Record("LINEAR_DIMENSION", d));
        return true;
      }
    }
  }
}
