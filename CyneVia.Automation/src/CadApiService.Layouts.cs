/*
 * Builds, inspects and edits the paper side of drawing layouts: dimensions and leader annotations
 * in a layout's paper model, and the model views (patches) placed on a layout page.
 * BuildPaperLeader runs a fixed leader definition through BuildPaperDimension and then restyles
 * the result, and UpdateLayoutAnnotations swaps paper objects for such leaders inside one Atomic
 * call. PrepareLayoutView checks view parameters and derives the projection, clipping border and
 * layer set that EditLayoutView hands to the editing action. The inspect methods return anonymous
 * snapshots whose indices match the indices the edit methods accept. The two public async methods
 * run through Dispatch, check the expected revision, and page or detail model entities. Edits bump
 * the shared revision counter.
 */
using CyneVia.Api;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using RalveLin.Actions;

namespace CyneVia.Automation;

public sealed partial class CadApiService :
    ICadAutomationApi,
    ICadModelApi,
    ICadApi,
    IDisposable,
    ICadFileApi,
    ICadInteractionApi,
    ICadWorkspaceApi,
    ICadJobApi,
    ICadInputApi
{
    /// <summary>
    /// Turns a dimension request into a paper-space Dimension. The kind string selects the type,
    /// and the points are checked for count and flatness. The object then gets project defaults and
    /// its own cloned style sized from the text height, and geometry validation runs last.
    /// </summary>
    private Dimension BuildPaperDimension(LayoutDimensionParameters item)
    {
        DimensionParameters p = item.Dimension
            ?? throw Invalid("Dimension definition is required.");
        Dimension.EDimType type = p.Kind switch
        {
            "linear" => Dimension.EDimType.DIM_LINEAR,
            "coordinate" => Dimension.EDimType.DIM_COORDINATE,
            "angle" => Dimension.EDimType.DIM_ANGLE,
            "radius" => Dimension.EDimType.DIM_RADIUS,
            "diameter" => Dimension.EDimType.DIM_DIAMETER,
            "leader" => Dimension.EDimType.DIM_LEADER,
            "baseline" => Dimension.EDimType.DIM_BASE_LINE,
            _ => throw Invalid("Unknown dimension kind."),
        };
        // The count passed to Vertices is 1 for radius, diameter and leader, 3 for angle and 2 for
        // the other kinds. The hard cap of 100 points is checked separately just below.
        GeoPoint[] pts = Vertices(
            p.Points,
            (type == Dimension.EDimType.DIM_RADIUS
             || type == Dimension.EDimType.DIM_DIAMETER
             || type == Dimension.EDimType.DIM_LEADER) ? 1 :
            type == Dimension.EDimType.DIM_ANGLE ? 3 : 2,
            false);
        if (pts.Length > 100) throw Invalid("Maximum 100 dimension points.");
        GeoVector normal = Vector(p.Normal, true), dir = Vector(p.Direction, true);
        Perpendicular(normal, dir);
        // The normal only has to be parallel to Z, so a normal of (0,0,-1) also passes. Points and
        // the raw text position must have |z| within 1e-8.
        if (Math.Abs(normal.Normalized.z) < 0.99999999 ||
            pts.Any(x => Math.Abs(x.z) > 1e-8) ||
            Math.Abs(p.TextPosition.Z) > 1e-8)
            throw Invalid("Paper dimensions must lie in XY at Z=0.");

        Dimension d = Dimension.Construct();
        d.DimType = type;
        d.Normal = normal;
        d.DimLineDirection = dir;
        d.DimLineRef = Point(p.TextPosition);
        foreach (GeoPoint x in pts) d.AddPoint(x);
        // Radius is read only for radius and diameter kinds, so other kinds may pass any value
        // (the leader path passes 0).
        if (type == Dimension.EDimType.DIM_RADIUS ||
            type == Dimension.EDimType.DIM_DIAMETER)
            d.Radius = Number(p.Radius, 1e-6, 1000000000);
        // Defaults are applied before the style is assigned, so the cloned style set below
        // replaces whatever style the defaults chose.
        project.SetDefaults(d);
        DimensionStyle style;
        if (p.Style != null)
        {
            style = project.DimensionStyleList.Find(p.Style)
                ?? throw Invalid("Unknown dimension style.");
        }
        else
        {
            style = project.DimensionStyleList.Current;
        }
        // The clone keeps the named or current project style unchanged. The "N" GUID format (32
        // hex digits, no dashes) gives each clone a distinct name. Example: TextHeight 2.5 gives
        // TextSize 2.5 and SymbolSize 1.625.
        DimensionStyle ds = style.Clone();
        ds.Name = "MCP paper " + Guid.NewGuid().ToString("N");
        ds.TextSize = Number(item.TextHeight, .1, 100);
        ds.SymbolSize = item.TextHeight * .65;
        ds.Scale = 1;
        ds.Round = .01;
        d.DimensionStyle = ds;
        d.ValueScaleFactor = Number(item.ValueScale, 1e-6, 1000000);
        ValidateGeometry(d);
        return d;
    }

    /// <summary>
    /// Makes the layout view with the given name the active view and zooms it to fit with a 1.05
    /// factor. SingleOrDefault throws if two layout views share the name. No geometry is created,
    /// so the result is an empty array.
    /// </summary>
    private IGeoObject[] ActivateLayout(LayoutActivateParameters p)
    {
        IFrame frame = frameAccessor();
        LayoutView view = frame.AllViews.OfType<LayoutView>()
            .SingleOrDefault(v => v.Layout.Name == p.Name)
            ?? throw Invalid("Layout not found.");
        frame.ActiveView = view;
        view.ZoomTotal(1.05);
        return Array.Empty<IGeoObject>();
    }

    /// <summary>
    /// The 2000 limit applies to the total of paper objects across all layouts, not per layout.
    /// Each object's index is its position in PaperModel, the same index UpdateLayoutAnnotations
    /// accepts for removal. Leader dimensions also report their text.
    /// </summary>
    private object InspectLayoutAnnotations()
    {
        Layout[] layouts = Enumerable.Range(0, project.LayoutCount)
            .Select(project.GetLayout).ToArray();
        if (layouts.Sum(l => l.PaperModel.Count) > 2000)
            throw new CadApiException("too_large",
                "At most 2000 paper objects can be inspected together.");
        return layouts.Select(l => new
        {
            name = l.Name,
            objects = l.PaperModel.Cast<IGeoObject>().Select((o, index) => new
            {
                index,
                kind = o.GetType().Name,
                layer = o.Layer?.Name,
                bounds = Bounds(o),
                text = o is Text t ? new
                {
                    text = t.TextString,
                    location = ToPoint(t.Location),
                    height = t.TextSize,
                    font = t.Font
                } : null,
                line = o is Line line ? new LineDefinition(
                    ToPoint(line.StartPoint),
                    ToPoint(line.EndPoint)) : null,
                dimension = o is Dimension d ? new
                {
                    kind = d.DimType.ToString(),
                    points = Enumerable.Range(0, d.PointCount)
                        .Select(i => ToPoint(d.GetPoint(i))).ToArray(),
                    text = d.DimType == Dimension.EDimType.DIM_LEADER
                        ? d.GetDimText(0) : null,
                    textPosition = ToPoint(d.DimLineRef),
                    valueScale = d.ValueScaleFactor
                } : null
            }).ToArray()
        }).ToArray();
    }

    /// <summary>
    /// Replaces selected paper objects of a named layout with new leaders. All validation, the
    /// lookup of removed objects and the building of every leader happen before Atomic, so a bad
    /// leader throws while the layout is still untouched.
    /// </summary>
    private IGeoObject[] UpdateLayoutAnnotations(LayoutAnnotationsParameters p)
    {
        Layout layout = Enumerable.Range(0, project.LayoutCount)
            .Select(project.GetLayout).SingleOrDefault(l => l.Name == p.Name)
            ?? throw Invalid("Layout not found.");
        // RemoveIndices may be empty but not null, must hold distinct in-range indices, and at
        // most 1000 of them. Between 1 and 500 leaders must be given.
        if (p.RemoveIndices == null || p.RemoveIndices.Length > 1000 ||
            p.RemoveIndices.Distinct().Count() != p.RemoveIndices.Length ||
            p.RemoveIndices.Any(i => i < 0 || i >= layout.PaperModel.Count) ||
            p.Leaders == null || p.Leaders.Length < 1 || p.Leaders.Length > 500)
            throw Invalid("Provide valid distinct paper indices and 1..500 leaders.");
        // Indices are turned into object references first, so removing by object is not affected
        // by shifting positions. Example: with indices [0,2] on three objects, removing index 0
        // first would move the old index 2 to position 1.
        IGeoObject[] remove = p.RemoveIndices
            .Select(i => layout.PaperModel[i]).ToArray();
        RequireEditable(remove);
        if (project.LayerList.Current?.Locked == true)
            throw new CadApiException("layer_locked", "Current layer is locked.");
        Dimension[] add = p.Leaders.Select(BuildPaperLeader).ToArray();
        Atomic(() =>
        {
            foreach (IGeoObject o in remove) layout.PaperModel.Remove(o);
            layout.PaperModel.Add(new GeoObjectList(add));
        });
        // Counts as a document change: the project is marked modified and the revision advances,
        // so callers holding the old revision are refused by ValidateTarget.
        project.IsModified = true;
        revision++;
        return Array.Empty<IGeoObject>();
    }

    /// <summary>
    /// Builds one leader in paper XY. It passes the anchor as the single point, the landing as the
    /// text position, a +Z normal, a +X direction, the current style and a value scale of 1 to
    /// BuildPaperDimension. It then sets the text, the elbows and the style details on the
    /// dimension's own cloned style.
    /// </summary>
    private Dimension BuildPaperLeader(LayoutLeaderParameters p)
    {
        if (p == null
            || string.IsNullOrWhiteSpace(p.Text) || p.Text.Length > 4096
            || string.IsNullOrWhiteSpace(p.Font) || p.Font.Length > 128)
        {
            throw Invalid("Leader text and font are required.");
        }
        GeoPoint anchor = Point(p.Anchor), land = Point(p.Landing);
        GeoPoint[] elbows = (p.Elbows ?? Array.Empty<Point3>()).Select(Point).ToArray();
        // Anchor, landing and up to 32 elbows must all have |z| within 1e-8. The anchor must
        // differ from the landing.
        if (elbows.Length > 32 || Math.Abs(anchor.z) > 1e-8 ||
            Math.Abs(land.z) > 1e-8 ||
            elbows.Any(x => Math.Abs(x.z) > 1e-8) ||
            Precision.IsEqual(anchor, land))
            throw Invalid("Leader points must be distinct and lie in paper XY.");
        Dimension d = BuildPaperDimension(new LayoutDimensionParameters(
            new DimensionParameters("leader", new[] { p.Anchor }, p.Landing,
                new Point3(0, 0, 1), new Point3(1, 0, 0), 0, null),
            1, p.TextHeight));
        d.SetDimText(0, p.Text);
        d.SetLeaderPoints(elbows);
        d.SetTextPos(0, .5);
        DimensionStyle s = d.DimensionStyle;
        s.TextFont = p.Font;
        // Example for TextHeight 2: LeaderTextDist is 2*0.5+0.6 = 1.6, and SymbolSize becomes 1.0,
        // replacing the 1.3 set by BuildPaperDimension.
        s.LeaderTextDist = p.TextHeight * .5 + .6;
        s.Symbol = DimensionStyle.ESymbol.SYMBOL_SMALL_DOT;
        s.SymbolSize = p.TextHeight * .5;
        // Without a color the leader uses the "foreground" color. The same value is assigned to
        // the dimension line, extension lines, text and fill.
        ColorDef c = ColorValue(p.Color ?? new CadColor("foreground", null), false);
        s.DimLineColor = s.ExtLineColor = s.FontColor = s.FillColor = c;
        ValidateGeometry(d);
        return d;
    }

    /// <summary>
    /// Checks a view request against the layout page and derives the projection, a clipping
    /// rectangle in paper units and the distinct visible layers. Nothing is changed here, so
    /// EditLayoutView can fail before editing.
    /// </summary>
    private (Projection projection, Border clipping, Layer[] layers) PrepareLayoutView(Layout layout, LayoutViewParameters v)
    {
        GeoVector dir = Vector(v.Direction, true), up = Vector(v.Up, true);
        // The cross product length equals |dir|·|up|·sin(angle). Directions whose sine is at most
        // 1e-10 are treated as parallel.
        if ((dir ^ up).Length <= 1e-10 * dir.Length * up.Length)
            throw Invalid("View up must not be parallel to direction.");
        // The result is discarded; the call only rejects scales outside 1e-6..1000, and v.Scale is
        // used directly below.
        Number(v.Scale, 1e-6, 1000);
        GeoPoint paperOrigin = Point(v.PaperOrigin), modelOrigin = Point(v.ModelOrigin);
        if (Math.Abs(paperOrigin.z) > 1e-8)
            throw Invalid("Paper origin must lie in XY.");
        LayoutRectangle rect = v.Clip ?? throw Invalid("View clipping rectangle is required.");
        // Each clip edge must lie on the page: 0..PaperWidth horizontally and 0..PaperHeight
        // vertically.
        Number(rect.Left, 0, layout.PaperWidth);
        Number(rect.Right, 0, layout.PaperWidth);
        Number(rect.Bottom, 0, layout.PaperHeight);
        Number(rect.Top, 0, layout.PaperHeight);
        if (rect.Right <= rect.Left || rect.Top <= rect.Bottom)
            throw Invalid("View clipping rectangle must have positive area.");
        if (v.VisibleLayers == null || v.VisibleLayers.Length > 1000)
            throw Invalid("Specify visible layer names.");
        // An unknown layer name aborts the request. Duplicate names resolve to the same Layer and
        // are removed by Distinct.
        Layer[] visibleLayers = v.VisibleLayers.Select(n =>
            project.LayerList.Find(n) ?? throw Invalid("Unknown layer: " + n))
            .Distinct().ToArray();
        Projection projection = new Projection(dir, up)
        {
            Display = v.Display switch
            {
                "hiddenLines" => Projection.DisplayMode.DISPLAY_HIDDEN_LINES,
                "shaded" => Projection.DisplayMode.DISPLAY_SHADED,
                "wireframe" => Projection.DisplayMode.DISPLAY_WIREFRAME,
                _ => throw Invalid("Display must be hiddenLines, shaded or wireframe.")
            }
        };
        // The offset places the projected model origin exactly at the paper origin. Example: scale
        // 0.5, model origin projecting to (100,40), paper origin (50,30) gives offset (0,10), and
        // 0.5*100+0 = 50, 0.5*40+10 = 30.
        GeoPoint2D unit = projection.ProjectUnscaled(modelOrigin);
        projection.SetPlacement(
            v.Scale,
            paperOrigin.x - v.Scale * unit.x,
            paperOrigin.y - v.Scale * unit.y);
        Border clipping = Border.MakeRectangle(
            rect.Left, rect.Right, rect.Bottom, rect.Top);
        return (projection, clipping, visibleLayers);
    }

    /// <summary>
    /// Adds, updates or removes a view patch on a named layout. Add needs index -1 and fewer than
    /// 32 existing patches. Update and remove need an existing index, and remove must omit View.
    /// </summary>
    private IGeoObject[] EditLayoutView(LayoutViewEditParameters p)
    {
        LayoutView view = frameAccessor.Invoke().AllViews.OfType<LayoutView>()
            .SingleOrDefault(v => v.Layout.Name == p.Name)
            ?? throw Invalid("Layout not found.");
        Layout layout = view.Layout;
        if (p.Mode is not ("add" or "update" or "remove")) throw Invalid("Mode must be add, update or remove.");
        if (p.Mode != "add" && (p.Index < 0 || p.Index >= layout.PatchCount)) throw Invalid("Invalid view index.");
        if (p.Mode == "add" && (p.Index != -1 || layout.PatchCount >= 32)) throw Invalid("Add requires index=-1 and fewer than 32 views.");
        if (p.Mode == "remove")
        {
            if (p.View != null) throw Invalid("Omit View when removing a view.");
            Atomic(() => RalveLin.Actions.AutomationDirectEditing.EditLayoutView(layout, view, p.Mode, p.Index, null, null, null, null));
        }
        else
        {
            (Projection projection, Border clipping, Layer[] layers) =
                PrepareLayoutView(layout, p.View ?? throw Invalid("View is required."));
            // A new view attaches the current model, while an update keeps the model already
            // attached to that patch.
            Model attachedModel = model;
            if (p.Mode == "update") layout.GetPatch(p.Index, out attachedModel, out _, out _);
            Atomic(() => RalveLin.Actions.AutomationDirectEditing.EditLayoutView(
                layout, view, p.Mode, p.Index, attachedModel, projection,
                clipping, layers));
        }
        revision++;
        return Array.Empty<IGeoObject>();
    }

    /// <summary>
    /// Lists every layout's view patches with scale, paper origin, view direction, up vector,
    /// display mode, clip extent and visible layers. Visibility is tested for each project layer
    /// per patch, and a patch without a clip border reports clip as null.
    /// </summary>
    private object InspectLayoutViews()
    {
        return Enumerable.Range(0, project.LayoutCount).Select(i => project.GetLayout(i))
            .Select(layout => new
            {
                name = layout.Name,
                views = Enumerable.Range(0, layout.PatchCount).Select(i =>
                {
                    layout.GetPatch(i, out Model attached, out Projection p, out Border clip);
                    p.GetPlacement(out double s, out double x, out double y);
                    BoundingRect? r = clip?.Extent;
                    return new
                    {
                        index = i,
                        model = attached.Name,
                        scale = s,
                        paperOrigin = new Point3(x, y, 0),
                        direction = ToPoint(p.Direction),
                        up = ToPoint(p.DrawingPlane.DirectionY),
                        display = p.Display.ToString(),
                        clip = r.HasValue ? new LayoutRectangle(r.Value.Left, r.Value.Right,
                            r.Value.Bottom, r.Value.Top) : null,
                        visibleLayers = project.LayerList.Cast<Layer>()
                            .Where(l => layout.IsLayerVisible(i, l)).Select(l => l.Name).ToArray()
                    };
                }).ToArray()
            }).ToArray();
    }

    /// <summary>
    /// Returns one page of model entities. Example: with 10 entities, offset 8 and limit 5, end is
    /// min(5, 2) = 2. An offset of 12 gives end 0 and an empty page, while the total count is still
    /// reported.
    /// </summary>
    public Task<EntityPage> GetEntitiesAsync(EntityQuery request, CancellationToken cancellationToken = default) =>
        Dispatch(() =>
        {
            ArgumentNullException.ThrowIfNull(request);
            Current(false, false);
            ValidateTarget(request.DocumentId, request.ExpectedRevision);
            if (request.Offset < 0 || request.Limit is < 1 or > 1000)
                throw Invalid("Offset must be >= 0; limit must be 1..1000.");
            var values = new List<EntityInfo>();
            int end = Math.Min(request.Limit, Math.Max(0, model.Count - request.Offset));
            for (int i = 0; i < end; i++) values.Add(Describe(model[request.Offset + i]));
            return new EntityPage(Snapshot(), values.ToArray(), model.Count, request.Offset);
        }, cancellationToken);

    /// <summary>
    /// Returns geometry for up to the 100 entities that the ResolveEntities call allows. Lines,
    /// full circles, circular arcs and polylines get their definitions, and anything else,
    /// including non-circular ellipses, is marked unsupported.
    /// </summary>
    public Task<EntityDetailsResult> GetEntityDetailsAsync(
        EntityDetailsRequest request,
        CancellationToken cancellationToken = default) =>
        Dispatch(() =>
        {
            ArgumentNullException.ThrowIfNull(request);
            Current(false, false);
            ValidateTarget(request.DocumentId, request.ExpectedRevision);
            IGeoObject[] objects = ResolveEntities(request.EntityIds, 100, false);
            // One budget of 4096 polyline points is shared by the whole request and passed by ref
            // to PolylineDetail. Because entities are handled in request order, a polyline that no
            // longer fits the remaining budget is reported as too_large.
            int remainingPoints = 4096;
            EntityDetail[] details = objects.Select(o =>
            {
                EntityInfo summary = Describe(o);
                bool locked = o.Layer?.Locked == true;
                return o switch
                {
                    Line line => new EntityDetail(
                        summary,
                        locked,
                        "available",
                        new LineDefinition(
                            ToPoint(line.StartPoint),
                            ToPoint(line.EndPoint)),
                        null,
                        null,
                        null),
                    Ellipse circle when circle.IsCircle && !circle.IsArc => new EntityDetail(
                        summary,
                        locked,
                        "available",
                        null,
                        new CircleDefinition(
                            ToPoint(circle.Center),
                            circle.MajorRadius,
                            ToPoint(circle.Plane.Normal)),
                        null,
                        null),
                    Ellipse arc when arc.IsCircle && arc.IsArc => new EntityDetail(
                        summary,
                        locked,
                        "available",
                        null,
                        null,
                        new ArcDefinition(
                            ToPoint(arc.Center),
                            ToPoint(arc.StartPoint),
                            ToPoint(arc.Plane.Normal),
                            arc.SweepParameter * 180 / Math.PI),
                        null),
                    Polyline polyline when polyline.PointCount <= remainingPoints =>
                        PolylineDetail(polyline, summary, locked, ref remainingPoints),
                    Polyline =>
                        new EntityDetail(
                            summary,
                            locked,
                            "too_large",
                            null,
                            null,
                            null,
                            null),
                    _ => new EntityDetail(
                        summary,
                        locked,
                        "unsupported",
                        null,
                        null,
                        null,
                        null)
                };
            }).ToArray();
            // The arc sweep is converted from radians to degrees above, for example π/2 becomes
            // 90. The snapshot is taken after all details are built.
            return new EntityDetailsResult(Snapshot(), details);
        }, cancellationToken);
}
