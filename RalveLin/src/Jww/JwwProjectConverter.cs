using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using RalveLin.GeoObject;
using Point = RalveLin.GeoObject.Point;

namespace RalveLin.Jww;

/// <summary>JWWプロジェクトとRalveLinプロジェクトの双方向変換。</summary>
public static class JwwProjectConverter
{
    public const string HeaderMetadataKey = "RalveLin.Jww.Header";
    public const string ImagesMetadataKey = "RalveLin.Jww.Images";
    /// <summary>
    /// Key for the JwwEntityMetadata attached to each imported object. On export, its presence
    /// fixes the layer slot and suppresses nearest-pen color matching.
    /// </summary>
    public const string EntityMetadataKey = "RalveLin.Jww.Entity";
    /// <summary>
    /// Serves both as the name of a Block built from a JWW dimension and as its metadata
    /// SourceKind. IsDimensionBlock checks the SourceKind so that export writes the block back as
    /// one JwwDimension instead of a block definition plus an insert.
    /// </summary>
    private const string DimensionMarker = "JwwDimension";
    /// <summary>
    /// Stores the model DefaultScale as it stood right after import. ApplyExportModelScale compares
    /// it with the current DefaultScale.
    /// </summary>
    private const string ImportedModelScaleMetadataKey = "RalveLin.Jww.ImportedModelScale";

    /// <summary>
    /// Validates the name before any file access, then converts what JwwFileReader returns.
    /// </summary>
    public static Project Read(string fileName)
    {
        if (string.IsNullOrWhiteSpace(fileName))
            throw new ArgumentException("A JWW file name is required.", nameof(fileName));
        return FromDocument(JwwFileReader.Read(fileName));
    }

    /// <summary>
    /// Both arguments are checked before conversion, so an invalid call writes no file.
    /// </summary>
    public static void Write(string fileName, Project project)
    {
        if (string.IsNullOrWhiteSpace(fileName))
            throw new ArgumentException("A JWW file name is required.", nameof(fileName));
        if (project == null) throw new ArgumentNullException(nameof(project));
        JwwFileWriter.Write(fileName, ToDocument(project));
    }

    /// <summary>
    /// The order matters here. Block definitions are built before the top-level entities so that
    /// inserts can find their Block by number. Layer states are applied after all entities have
    /// been converted, because ApplyLayerStates only touches layers that GetLayer has already
    /// created.
    /// </summary>
    public static Project FromDocument(JwwDocument document)
    {
        if (document == null) throw new ArgumentNullException(nameof(document));
        var project = Project.CreateSimpleProject();
        // A missing header is replaced by the default header, and the same fallback is cloned into
        // UserData below.
        var context = new ImportContext(project, document.Header ?? JwwHeader.CreateDefault());
        context.CreateBlockDefinitions(document.Blocks);
        var model = project.GetActiveModel();
        // Entities with an unsupported type, or whose conversion threw, come back as null and are
        // dropped.
        var entities = new GeoObjectList(document.Entities.Count);
        foreach (var source in document.Entities)
        {
            var converted = context.ConvertEntity(source);
            if (converted != null) entities.Add(converted);
        }
        model.Add(entities);
        // The model scale changes only when every entity, including those reached through block
        // inserts, uses the same group scale. The model then takes its reciprocal: a group scale
        // of 50 gives a DefaultScale of 0.02. With mixed scales, DefaultScale stays as the new
        // project set it.
        if (TryGetSingleUsedGroupScale(document, out var singleGroupScale))
            model.DefaultScale = 1.0 / singleGroupScale;
        project.UserData ??= new UserData();
        // Stores a round-trip copy, so later changes to the document's header object do not reach
        // the stored header.
        project.UserData[HeaderMetadataKey] = CloneHeader(document.Header ?? JwwHeader.CreateDefault());
        // Recorded after the possible scale change above. Export can therefore tell whether the
        // user has since changed DefaultScale.
        project.UserData[ImportedModelScaleMetadataKey] = model.DefaultScale;
        if (document.Images.Count > 0)
            project.UserData[ImagesMetadataKey] = document.Images.ToArray();
        // SetCurrentLayer may create the current layer through GetLayer, so ApplyLayerStates
        // covers it as well. EnsureCurrentLayerVisible runs last, so the current layer is shown in
        // every view even if the header hides it.
        context.SetCurrentLayer();
        context.ApplyLayerStates();
        context.EnsureCurrentLayerVisible();
        // The freshly imported project starts out unmodified.
        project.IsModified = false;
        return project;
    }

    /// <summary>
    /// For an imported project, the header comes from UserData; otherwise the default header is
    /// used. Either way it is cloned, so the scale and layer updates below never alter the header
    /// kept in the project.
    /// </summary>
    public static JwwDocument ToDocument(Project project)
    {
        if (project == null) throw new ArgumentNullException(nameof(project));
        var header = project.UserData?[HeaderMetadataKey] as JwwHeader;
        var document = new JwwDocument { Header = CloneHeader(header ?? JwwHeader.CreateDefault()) };
        // header != null is the signal that the header came from an import.
        ApplyExportModelScale(project, document.Header, header != null);
        if (project.UserData?[ImagesMetadataKey] is JwwImage[] images)
            foreach (var image in images) document.Images.Add(CloneImage(image));
        var context = new ExportContext(project, document);
        // The display-unit scope for the active model stays open while every top-level object is
        // converted. It is disposed when the method returns.
        using var displayUnits = Dimension.UseDisplayUnits(project.GetActiveModel());
        foreach (IGeoObject item in project.GetActiveModel())
            context.ConvertTopLevel(item, document.Entities);
        // Runs after all objects, so the current layer reuses the slot its objects already
        // received, or else takes the next free one.
        context.UpdateCurrentLayer();
        return document;
    }

    /// <summary>
    /// A non-finite or non-positive DefaultScale counts as 1. Without an imported header, every
    /// group scale becomes 1/DefaultScale: DefaultScale 0.01 writes 100 into each group. With an
    /// imported header, each group keeps its own scale multiplied by originalScale/currentScale.
    /// For example, imported at 0.02 and now 0.01, the ratio is 2, so group scales 50 and 20 become
    /// 100 and 40.
    /// </summary>
    private static void ApplyExportModelScale(Project project, JwwHeader header, bool importedHeader)
    {
        var activeModelScale = project.GetActiveModel().DefaultScale;
        if (!double.IsFinite(activeModelScale) || activeModelScale <= 0.0)
            activeModelScale = 1.0;

        if (!importedHeader)
        {
            for (var i = 0; i < header.GroupScales.Length; i++)
                header.GroupScales[i] = 1.0 / activeModelScale;
            return;
        }

        // If the imported scale is missing or invalid, the imported header's group scales are
        // written unchanged.
        if (!(project.UserData?[ImportedModelScaleMetadataKey] is double originalModelScale) ||
            !double.IsFinite(originalModelScale) ||
            originalModelScale <= 0.0)
            return;
        var ratio = originalModelScale / activeModelScale;
        for (var i = 0; i < header.GroupScales.Length; i++)
            header.GroupScales[i] = GetGroupModelScale(header, (uint)i) * ratio;
    }

    /// <summary>
    /// Makes a deep copy by writing a document that holds only this header into memory and reading
    /// it back. The copy holds exactly what the writer and reader carry over. A null source yields
    /// a copy of the default header.
    /// </summary>
    private static JwwHeader CloneHeader(JwwHeader source)
    {
        using var stream = new MemoryStream();
        JwwFileWriter.Write(stream, new JwwDocument { Header = source ?? JwwHeader.CreateDefault() });
        stream.Position = 0;
        return JwwFileReader.Read(stream).Header;
    }

    /// <summary>
    /// Copies the byte array with ToArray. A null image, name or data becomes an empty name or an
    /// empty array.
    /// </summary>
    private static JwwImage CloneImage(JwwImage source) =>
        new() { Name = source?.Name ?? string.Empty, Data = source?.Data?.ToArray() ?? Array.Empty<byte>() };

    /// <summary>
    /// Walks the top-level entities and, through block inserts, each referenced definition at most
    /// once. It returns true only if at least one entity was seen and all their group scales agree.
    /// Otherwise groupScale stays 1 and the method returns false, which includes a document with no
    /// entities.
    /// </summary>
    private static bool TryGetSingleUsedGroupScale(JwwDocument document, out double groupScale)
    {
        groupScale = 1.0;
        if (document == null) return false;
        // Block numbers are stored as int and looked up as uint. A later definition with a
        // repeated number replaces the earlier one here.
        var blockDefinitions = new Dictionary<uint, JwwBlockDefinition>();
        foreach (var block in document.Blocks)
            blockDefinitions[(uint)block.Number] = block;
        var visitedBlocks = new HashSet<uint>();
        bool found = false;
        bool mixed = false;
        double candidateScale = 1.0;
        void AddScale(ushort layerGroup)
        {
            var candidate = GetGroupModelScale(document.Header, layerGroup);
            if (!found)
            {
                candidateScale = candidate;
                found = true;
                return;
            }
            // The tolerance is relative for magnitudes above 1 and absolute (1e-10) below that.
            // For 50 against 50.0000000001, the tolerance is 5e-9 and the difference is 1e-10, so
            // both count as the same scale.
            var scaleTolerance = Math.Max(1.0, Math.Max(Math.Abs(candidateScale), Math.Abs(candidate))) * 1e-10;
            if (Math.Abs(candidateScale - candidate) > scaleTolerance)
                mixed = true;
        }
        void ScanEntity(JwwEntity entity)
        {
            // Once a second scale has been found, the rest of the walk is cut short.
            if (entity == null || mixed) return;
            AddScale(entity.LayerGroup);
            // The insert's own layer group is counted before its definition's entities.
            // visitedBlocks makes sure shared or self-referencing definitions are scanned only
            // once, so the recursion ends.
            if (entity is JwwBlockInsert insert &&
                blockDefinitions.TryGetValue(insert.BlockNumber, out var definition) &&
                visitedBlocks.Add(insert.BlockNumber))
                foreach (var nested in definition.Entities) ScanEntity(nested);
        }
        foreach (var entity in document.Entities) ScanEntity(entity);
        if (!found || mixed) return false;
        groupScale = candidateScale;
        return true;
    }

    /// <summary>
    /// Holds caches for one import, so that each JWW layer slot, block number, pen width and color
    /// maps to a single project object. Layers are keyed by group*16+layer.
    /// </summary>
    private sealed class ImportContext
    {
        private readonly Project project;
        private readonly JwwHeader header;
        private readonly Dictionary<int, Attribute.Layer> layers = new();
        private readonly Dictionary<uint, Block> blocks = new();
        private readonly Dictionary<ushort, Attribute.LineWidth> lineWidths = new();
        private readonly Dictionary<int, Attribute.ColorDef> colors = new();
        /// <summary>
        /// Case-insensitive, so two layer names that differ only in case are still told apart by
        /// the suffix in GetLayer.
        /// </summary>
        private readonly HashSet<string> layerNames = new(StringComparer.OrdinalIgnoreCase);
        private Attribute.ColorDef blackWhiteColor;
        private Attribute.HatchStyleSolid jwwSolidHatchStyle;

        internal ImportContext(Project project, JwwHeader header)
        {
            this.project = project;
            this.header = header;
        }

        /// <summary>
        /// Works in two passes. The first creates and registers every empty Block, so an insert
        /// inside any definition can resolve a block number defined later in the list. The second
        /// pass fills the blocks. The sequence is enumerated twice, so it must support
        /// re-enumeration.
        /// </summary>
        internal void CreateBlockDefinitions(IEnumerable<JwwBlockDefinition> definitions)
        {
            foreach (var definition in definitions)
            {
                var block = Block.Construct();
                block.Name = UniqueBlockName(definition.Name, definition.Number);
                block.RefPoint = GeoPoint.Origin;
                blocks[(uint)definition.Number] = block;
                project.AddBlockDefinition(block);
            }
            foreach (var definition in definitions)
            {
                if (!blocks.TryGetValue((uint)definition.Number, out var block)) continue;
                ApplyAttributes(definition, block);
                foreach (var source in definition.Entities)
                {
                    // Entities inside a definition are scaled by their own layer group's scale,
                    // not by the scale of any insert.
                    var converted = ConvertEntity(source);
                    if (converted != null) block.Add(converted);
                }
            }
        }

        /// <summary>
        /// Dispatches on the JWW entity type. modelScaleOverride lets the parts of a dimension use
        /// the dimension's scale instead of their own group's. Any exception from a geometry
        /// conversion turns the entity into null. Layer, metadata, line width and color are applied
        /// only to a successful result.
        /// </summary>
        internal IGeoObject ConvertEntity(JwwEntity source, double? modelScaleOverride = null)
        {
            if (source == null) return null;
            IGeoObject result;
            var modelScale = modelScaleOverride ?? GetModelScale(source.LayerGroup);
            try
            {
                result = source switch
                {
                    JwwLine line => ConvertLine(line, modelScale),
                    JwwArc arc => ConvertArc(arc, modelScale),
                    JwwPoint point => ConvertPoint(point, modelScale),
                    JwwText text => ConvertText(text, modelScale),
                    JwwSolid solid => ConvertSolid(solid, modelScale),
                    JwwBlockInsert block => ConvertBlock(block, modelScale),
                    JwwDimension dimension => ConvertDimension(dimension, modelScale),
                    _ => null
                };
            }
            catch (Exception)
            {
                result = null;
            }
            if (result != null) ApplyAttributes(source, result);
            return result;
        }

        /// <summary>
        /// Header indices are capped at 15 before they are used for indexing; for example, a
        /// current group of 20 reads group 15. If no entity used the slot, this creates the layer.
        /// </summary>
        internal void SetCurrentLayer()
        {
            var group = ClampLayerIndex(header.CurrentLayerGroup);
            var layer = ClampLayerIndex(header.CurrentLayers[group]);
            project.LayerList.Current = GetLayer(group, layer);
        }

        /// <summary>
        /// Splits each cache key back into group and layer, e.g. key 37 gives group 2, layer 5. A
        /// zero group or layer state hides the layer in every projected view. A state of 1, or any
        /// protection flag, locks it.
        /// </summary>
        internal void ApplyLayerStates()
        {
            foreach (var pair in layers)
            {
                var group = pair.Key / 16;
                var layer = pair.Key % 16;
                var groupState = header.GroupStates[group];
                var layerState = header.LayerStates[group, layer];
                var visible = groupState != 0 && layerState != 0;
                pair.Value.Locked = header.GroupProtection[group] != 0 ||
                                    header.LayerProtection[group, layer] != 0 ||
                                    groupState == 1 || layerState == 1;
                for (var i = 0; i < project.ModelViewCount; i++)
                {
                    var view = project.GetProjectedModel(i);
                    if (visible) view.AddVisibleLayer(pair.Value);
                    else view.RemoveVisibleLayer(pair.Value);
                }
            }
        }

        internal void EnsureCurrentLayerVisible()
        {
            var layer = project.LayerList.Current;
            if (layer == null) return;
            for (var i = 0; i < project.ModelViewCount; i++)
                project.GetProjectedModel(i).AddVisibleLayer(layer);
        }

        /// <summary>
        /// Scales both JWW endpoints into a line with z = 0.
        /// </summary>
        private IGeoObject ConvertLine(JwwLine source, double modelScale) =>
            Line.TwoPoints(Point(source.StartX, source.StartY, modelScale), Point(source.EndX, source.EndY, modelScale));

        /// <summary>
        /// Turns a circle, arc or elliptic arc into an Ellipse. A radius that is non-finite or not
        /// above eps gives null. An invalid flatness falls back to 1, a circle. The x axis has
        /// length radius*scale along the tilt angle; the y axis is perpendicular and also scaled by
        /// flatness. Radius 10, flatness 0.5, tilt 0 and scale 2 give axes (20,0) and (0,10).
        /// </summary>
        private IGeoObject ConvertArc(JwwArc source, double modelScale)
        {
            if (!double.IsFinite(source.Radius) || source.Radius <= Precision.eps)
                return null;
            var flatness = double.IsFinite(source.Flatness) && source.Flatness > Precision.eps ? source.Flatness : 1.0;
            var cos = Math.Cos(source.TiltAngle);
            var sin = Math.Sin(source.TiltAngle);
            var xAxis = new GeoVector(source.Radius * modelScale * cos, source.Radius * modelScale * sin, 0.0);
            var yAxis = new GeoVector(-source.Radius * flatness * modelScale * sin, source.Radius * flatness * modelScale * cos, 0.0);
            var center = Point(source.CenterX, source.CenterY, modelScale);
            // A full circle is either flagged or has a sweep of ±2π within 1e-9. The full-circle
            // branch ignores the start angle.
            var fullCircle = source.FullCircle != 0 || Math.Abs(Math.Abs(source.SweepAngle) - (2 * Math.PI)) < 1e-9;
            var ellipse = Ellipse.Construct();
            if (fullCircle) ellipse.SetEllipseCenterAxis(center, xAxis, yAxis);
            else ellipse.SetEllipseArcCenterAxis(center, xAxis, yAxis, source.StartAngle, source.SweepAngle);
            return ellipse;
        }

        /// <summary>
        /// A nonzero Temporary flag gives a cross, otherwise a circle. Size is three times |Scale|
        /// with a floor of 1: Scale 2 gives 6, and Scale 0.2 gives 1. Export divides by 3 again.
        /// </summary>
        private IGeoObject ConvertPoint(JwwPoint source, double modelScale)
        {
            var point = GeoObject.Point.Construct();
            point.Location = Point(source.X, source.Y, modelScale);
            point.Symbol = source.Temporary != 0 ? PointSymbol.Cross : PointSymbol.Circle;
            point.Size = Math.Max(1.0, Math.Abs(source.Scale) * 3.0);
            return point;
        }

        /// <summary>
        /// The angle arrives in degrees. The line direction has a length of SizeX times the scale,
        /// and the glyph direction SizeY times the scale; SizeX 3 at scale 2 gives 6. The 1e-6
        /// floor keeps both vectors nonzero for zero sizes. A blank font name falls back to a fixed
        /// default, and the text is anchored at its start point, left and on the baseline.
        /// </summary>
        private IGeoObject ConvertText(JwwText source, double modelScale)
        {
            var angle = source.AngleDegrees * Math.PI / 180.0;
            var lineDirection = new GeoVector(Math.Cos(angle), Math.Sin(angle), 0.0);
            var glyphDirection = new GeoVector(-Math.Sin(angle), Math.Cos(angle), 0.0);
            lineDirection.Length = Math.Max(Math.Abs(source.SizeX * modelScale), 1e-6);
            glyphDirection.Length = Math.Max(Math.Abs(source.SizeY * modelScale), 1e-6);
            var text = Text.Construct();
            text.Font = string.IsNullOrWhiteSpace(source.FontName) ? "ＭＳ ゴシック" : source.FontName;
            text.TextString = source.Text ?? string.Empty;
            text.SetDirections(lineDirection, glyphDirection);
            text.Location = Point(source.StartX, source.StartY, modelScale);
            text.LineAlignment = Text.LineAlignMode.Left;
            text.Alignment = Text.AlignMode.Baseline;
            return text;
        }

        /// <summary>
        /// JwwSolidGeometry returns the boundary already scaled, and only triangles and
        /// quadrilaterals are accepted. The solid becomes a Hatch in the XY plane with the shared
        /// JWW Solid style. If building the border or hatch throws, a closed polyline through the
        /// same vertices is returned instead, or null if its points are rejected.
        /// </summary>
        private IGeoObject ConvertSolid(JwwSolid source, double modelScale)
        {
            var vertices = JwwSolidGeometry.GetBoundary(source, modelScale);
            if (vertices.Length != 3 && vertices.Length != 4)
                return null;
            try
            {
                var points2d = vertices.Select(point => new GeoPoint2D(point.x, point.y)).ToArray();
                var border = new Shapes.Border(points2d);
                // An open border or one with near-zero area yields null.
                if (!border.IsClosed || Math.Abs(border.Area) <= Precision.eps) return null;
                // A negative area is corrected by reversing the vertex order, so the border handed
                // to the shape always has a positive area.
                if (border.Area < 0)
                {
                    Array.Reverse(points2d);
                    border = new Shapes.Border(points2d);
                }
                var hatch = Hatch.Construct();
                hatch.Plane = Plane.XYPlane;
                hatch.CompoundShape = new Shapes.CompoundShape(new Shapes.SimpleShape[] { new(border) });
                hatch.HatchStyle = ResolveJwwSolidHatchStyle();
                return hatch;
            }
            catch
            {
                var polyline = Polyline.Construct();
                return polyline.TrySetPoints(vertices, true) ? polyline : null;
            }
        }

        /// <summary>
        /// Resolved once per import and then cached. An existing solid style named "JWW Solid" with
        /// no color is reused; otherwise one is created and added to the project's list.
        /// </summary>
        private Attribute.HatchStyleSolid ResolveJwwSolidHatchStyle()
        {
            if (jwwSolidHatchStyle != null) return jwwSolidHatchStyle;
            for (var i = 0; i < project.HatchStyleList.Count; i++)
            {
                if (project.HatchStyleList[i] is Attribute.HatchStyleSolid style &&
                    style.Color == null &&
                    string.Equals(style.Name, "JWW Solid", StringComparison.Ordinal))
                {
                    jwwSolidHatchStyle = style;
                    return style;
                }
            }
            jwwSolidHatchStyle = new Attribute.HatchStyleSolid { Name = "JWW Solid", Color = null };
            project.HatchStyleList.Add(jwwSolidHatchStyle);
            return jwwSolidHatchStyle;
        }

        /// <summary>
        /// An unknown block number yields null. The matrix columns hold the x axis (ScaleX cos,
        /// ScaleX sin) and the y axis (-ScaleY sin, ScaleY cos). Only the translation is multiplied
        /// by the model scale, because the block contents were scaled when the definition was
        /// filled. Rotation π/2 with ScaleX 2 and ScaleY 1 gives columns (0,2) and (-1,0).
        /// </summary>
        private IGeoObject ConvertBlock(JwwBlockInsert source, double modelScale)
        {
            if (!blocks.TryGetValue(source.BlockNumber, out var definition)) return null;
            var cos = Math.Cos(source.Rotation);
            var sin = Math.Sin(source.Rotation);
            var matrix = new ModOp(
                source.ScaleX * cos, -source.ScaleY * sin, 0.0, source.X * modelScale,
                source.ScaleX * sin, source.ScaleY * cos, 0.0, source.Y * modelScale,
                0.0, 0.0, 1.0, 0.0);
            var result = BlockRef.Construct(definition);
            result.Insertion = matrix;
            return result;
        }

        /// <summary>
        /// Packs a dimension into a Block whose children follow a fixed order. ConvertDimension in
        /// ExportContext reads them back by index 0 to 7 and needs at least eight, so a part that
        /// yields no child prevents the dimension from being exported. Every part uses the
        /// dimension's own model scale.
        /// </summary>
        private IGeoObject ConvertDimension(JwwDimension source, double modelScale)
        {
            var block = Block.Construct();
            block.Name = DimensionMarker;
            block.RefPoint = GeoPoint.Origin;
            AddDimensionChild(block, source.DimensionLine, modelScale);
            AddDimensionChild(block, source.DimensionText, modelScale);
            AddDimensionChild(block, source.ExtensionLine1, modelScale);
            AddDimensionChild(block, source.ExtensionLine2, modelScale);
            AddDimensionChild(block, source.DimensionPoint1, modelScale);
            AddDimensionChild(block, source.DimensionPoint2, modelScale);
            AddDimensionChild(block, source.ExtensionPoint1, modelScale);
            AddDimensionChild(block, source.ExtensionPoint2, modelScale);
            block.UserData[EntityMetadataKey] = new JwwEntityMetadata
            {
                SourceKind = DimensionMarker,
                CurveGroup = source.CurveGroup,
                PenStyle = source.PenStyle,
                PenColor = source.PenColor,
                PenWidth = source.PenWidth,
                Layer = source.Layer,
                LayerGroup = source.LayerGroup,
                Flags = source.Flags
            };
            // SxfMode is kept under its own key as an int. Export casts it back to ushort.
            block.UserData["RalveLin.Jww.Entity.SxfMode"] = (int)source.SxfMode;
            return block;
        }

        /// <summary>
        /// A null or failing part adds nothing, which shifts the positions of the later children.
        /// </summary>
        private void AddDimensionChild(Block block, JwwEntity source, double modelScale)
        {
            var child = ConvertEntity(source, modelScale);
            if (child != null) block.Add(child);
        }

        private double GetModelScale(ushort layerGroup) => JwwProjectConverter.GetGroupModelScale(header, layerGroup);

        /// <summary>
        /// Sets the layer from the clamped group and layer indices and stores a metadata snapshot
        /// that export uses to restore JWW fields. Line width and color are set only on targets
        /// that support them. A solid's own color is passed to DecodeColor, which uses it only for
        /// pen 10.
        /// </summary>
        private void ApplyAttributes(JwwEntity source, IGeoObject target)
        {
            target.Layer = GetLayer(ClampLayerIndex(source.LayerGroup), ClampLayerIndex(source.Layer));
            target.UserData[EntityMetadataKey] = JwwEntityMetadata.FromEntity(source);
            if (target is Attribute.ILineWidth lineWidth) lineWidth.LineWidth = ResolveLineWidth(source.PenWidth);
            var color = DecodeColor(source.PenColor, source is JwwSolid solid ? solid.Color : 0U);
            if (target is Attribute.IColorDef colorTarget)
                colorTarget.SetTopLevel(ResolveColor(source.PenColor, color), true);
        }

        /// <summary>
        /// Pen widths are hundredths, so 25 becomes width 0.25, fixed on paper. Pen width 0 becomes
        /// width 0 and zoom-invariant. Each pen width is looked up once and then cached.
        /// </summary>
        private Attribute.LineWidth ResolveLineWidth(ushort penWidth)
        {
            if (lineWidths.TryGetValue(penWidth, out var cached)) return cached;
            var width = penWidth == 0 ? 0.0 : penWidth / 100.0;
            var scaling = penWidth == 0 ? Attribute.LineWidth.Scaling.ZoomInvariant : Attribute.LineWidth.Scaling.FixedOnPaper;
            cached = project.LineWidthList.CreateOrFind(width, scaling);
            lineWidths[penWidth] = cached;
            return cached;
        }

        /// <summary>
        /// Pure black and pure white both map to the project's foreground color. Other colors are
        /// cached by ARGB value; an existing project color with that value is reused, otherwise one
        /// named "JWW " plus the pen number is created. Pens with equal colors therefore share the
        /// first name created.
        /// </summary>
        private Attribute.ColorDef ResolveColor(ushort penColor, Color color)
        {
            if (IsBlackOrWhite(color)) return GetBlackWhiteColor();
            var key = color.ToArgb();
            if (colors.TryGetValue(key, out var cached)) return cached;
            cached = project.ColorList.FindColor(color) ?? project.ColorList.CreateOrFind("JWW " + penColor, color);
            colors[key] = cached;
            return cached;
        }

        private Attribute.ColorDef GetBlackWhiteColor()
        {
            if (blackWhiteColor != null) return blackWhiteColor;
            blackWhiteColor = project.ColorList.GetCadForegroundColor();
            return blackWhiteColor;
        }

        private static bool IsBlackOrWhite(Color color) =>
            (color.R == 0 && color.G == 0 && color.B == 0) || (color.R == 255 && color.G == 255 && color.B == 255);

        /// <summary>
        /// A blank group or layer name falls back to the hex digit of its index, e.g. group 10
        /// becomes "A". If the combined name is already taken, the slot is appended: group 2, layer
        /// 11 adds " (G2LB)". The lock state comes from the group and layer protection flags.
        /// </summary>
        private Attribute.Layer GetLayer(int group, int layer)
        {
            var key = group * 16 + layer;
            if (layers.TryGetValue(key, out var cached)) return cached;
            var groupName = CleanName(header.GroupNames[group], group.ToString("X1"));
            var layerName = CleanName(header.LayerNames[group, layer], layer.ToString("X1"));
            var candidateName = groupName + " - " + layerName;
            var name = candidateName;
            if (!layerNames.Add(name))
            {
                name = candidateName + " (G" + group.ToString("X1") + "L" + layer.ToString("X1") + ")";
                layerNames.Add(name);
            }
            cached = project.LayerList.CreateOrFind(name);
            cached.Locked = header.GroupProtection[group] != 0 || header.LayerProtection[group, layer] != 0;
            layers[key] = cached;
            return cached;
        }

        /// <summary>
        /// A blank name becomes "JWW Block " plus the block number. Names already used in the
        /// project get " 2", " 3" and so on appended, until one is free.
        /// </summary>
        private string UniqueBlockName(string requested, int number)
        {
            var baseName = string.IsNullOrWhiteSpace(requested) ? "JWW Block " + number : requested.Trim();
            var name = baseName;
            var suffix = 2;
            while (project.FindBlockDefinition(name) != null)
                name = baseName + " " + suffix++;
            return name;
        }

        /// <summary>
        /// Pen 10 with a nonzero custom color uses that color. Pens within ScreenColors index that
        /// table. Other pens use the SXF table, with pens from 100 upward shifted down by 100, so
        /// pen 105 reads entry 5. Indices outside the table use a fixed fallback value. The raw
        /// value is then decoded into a Color.
        /// </summary>
        private Color DecodeColor(ushort penColor, uint customColor)
        {
            uint value;
            if (penColor == 10 && customColor != 0) value = customColor;
            else if (penColor < header.ScreenColors.Length) value = header.ScreenColors[penColor];
            else
            {
                var screen = penColor >= 100 ? penColor - 100 : penColor;
                value = screen >= 0 && screen < header.SxfScreenColors.Length ? header.SxfScreenColors[screen] : 0x00FFFFFFU;
            }
            return JwwColorEncoding.Decode(value);
        }
    }

    /// <summary>
    /// Assigns each project layer a JWW slot (index = group*16 + layer, 256 in total), writes each
    /// Block as a definition once, and turns objects into JWW entities. The constructor reserves
    /// the slots named in existing metadata before any conversion, so new layers never take a slot
    /// that imported objects will claim.
    /// </summary>
    private sealed class ExportContext
    {
        private readonly Project project;
        private readonly JwwDocument document;
        private readonly Dictionary<Attribute.Layer, (ushort group, ushort layer)> layerSlots = new();
        private readonly HashSet<int> usedLayerSlots = new();
        /// <summary>
        /// A slot shared by all objects that have no layer while the project has no current layer.
        /// </summary>
        private (ushort group, ushort layer)? unassignedLayerSlot;
        private readonly Dictionary<Block, JwwBlockDefinition> blocks = new();
        /// <summary>
        /// Block numbers start at 1 and rise in the order in which blocks are first needed.
        /// </summary>
        private int nextBlockNumber = 1;

        internal ExportContext(Project project, JwwDocument document)
        {
            this.project = project;
            this.document = document;
            CollectKnownLayerSlots(project.GetActiveModel());
        }

        /// <summary>
        /// Dimension blocks are checked first, because they are also Blocks and would otherwise be
        /// written as definitions. ConvertObject also sends nested Blocks back here.
        /// </summary>
        internal void ConvertTopLevel(IGeoObject source, IList<JwwEntity> output)
        {
            if (source == null) return;
            if (source is Block dimensionBlock && IsDimensionBlock(dimensionBlock))
            {
                var dimension = ConvertDimension(dimensionBlock);
                if (dimension != null) output.Add(dimension);
                return;
            }
            if (source is Hatch hatch)
            {
                ConvertHatch(hatch, source, output);
                return;
            }
            if (source is Block block)
            {
                var definition = EnsureBlockDefinition(block);
                var scale = GetModelScale(source);
                // A plain top-level Block exports as a definition plus an insert at the origin,
                // because its children keep world coordinates, with no rotation or scale set.
                var insert = new JwwBlockInsert { BlockNumber = (uint)definition.Number, X = 0.0, Y = 0.0 };
                ApplyAttributes(source, insert);
                output.Add(insert);
                return;
            }
            ConvertObject(source, output);
        }

        /// <summary>
        /// No metadata is passed, so the current layer gets its recorded slot or a new free one.
        /// That slot becomes the current group and the current layer of that group.
        /// </summary>
        internal void UpdateCurrentLayer()
        {
            var current = project.LayerList.Current;
            if (current == null) return;
            var slot = GetLayerSlot(current, null);
            document.Header.CurrentLayerGroup = slot.group;
            document.Header.CurrentLayers[slot.group] = slot.layer;
        }

        /// <summary>
        /// Lines, ellipses, points, texts and block references each add one entity. Polylines,
        /// hatches and faces may add several or none. Any other type is decomposed and its children
        /// converted recursively; a child that is the source object itself is skipped so the
        /// recursion cannot repeat on it.
        /// </summary>
        private void ConvertObject(IGeoObject source, IList<JwwEntity> output)
        {
            switch (source)
            {
                case Line line:
                    output.Add(ConvertLine(line, source));
                    break;
                case Ellipse ellipse:
                    output.Add(ConvertEllipse(ellipse, source));
                    break;
                case Point point:
                    output.Add(ConvertPoint(point, source));
                    break;
                case Text text:
                    output.Add(ConvertText(text, source));
                    break;
                case Polyline polyline:
                    ConvertPolyline(polyline, source, output);
                    break;
                case Hatch hatch:
                    ConvertHatch(hatch, source, output);
                    break;
                case Face face:
                    ConvertFace(face, source, output);
                    break;
                case BlockRef blockRef:
                    output.Add(ConvertBlockRef(blockRef, source));
                    break;
                case Block nested:
                    ConvertTopLevel(nested, output);
                    break;
                default:
                    var decomposed = source.Decompose();
                    if (decomposed != null)
                        foreach (var child in decomposed)
                            if (!ReferenceEquals(child, source)) ConvertObject(child, output);
                    break;
            }
        }

        /// <summary>
        /// Reverses the import scaling by dividing by the owner's group scale: the point (200,100)
        /// at group scale 100 becomes (2,1). The owner supplies the layer and metadata. Attributes
        /// are applied first, and the metadata's restore step then gets the line and the finished
        /// entity.
        /// </summary>
        private JwwLine ConvertLine(Line source, IGeoObject owner, double? modelScaleOverride = null)
        {
            var modelScale = modelScaleOverride ?? GetModelScale(owner);
            var result = new JwwLine { StartX = source.StartPoint.x / modelScale, StartY = source.StartPoint.y / modelScale, EndX = source.EndPoint.x / modelScale, EndY = source.EndPoint.y / modelScale };
            ApplyAttributes(owner, result);
            (owner.UserData?[EntityMetadataKey] as JwwEntityMetadata)?.TryRestoreLineGeometry(source, result, modelScale);
            return result;
        }

        /// <summary>
        /// The major axis length becomes the radius and the minor-to-major ratio the flatness. Axes
        /// of 20 and 10 at scale 2 give radius 10 and flatness 0.5. The tilt comes from the major
        /// axis direction, and the parameters are copied as start and sweep angles. The full-circle
        /// flag is set when the sweep is ±2π within 1e-8.
        /// </summary>
        private JwwArc ConvertEllipse(Ellipse source, IGeoObject owner)
        {
            var modelScale = GetModelScale(owner);
            var major = source.MajorAxis.Length / modelScale;
            var minor = source.MinorAxis.Length / modelScale;
            var result = new JwwArc
            {
                CenterX = source.Center.x / modelScale,
                CenterY = source.Center.y / modelScale,
                Radius = major,
                Flatness = major > Precision.eps ? minor / major : 1.0,
                TiltAngle = Math.Atan2(source.MajorAxis.y, source.MajorAxis.x),
                StartAngle = source.StartParameter,
                SweepAngle = source.SweepParameter,
                FullCircle = Math.Abs(Math.Abs(source.SweepParameter) - 2.0 * Math.PI) < 1e-8 ? 1u : 0u
            };
            ApplyAttributes(owner, result);
            (owner.UserData?[EntityMetadataKey] as JwwEntityMetadata)?.TryRestoreArcGeometry(source, result, modelScale);
            return result;
        }

        /// <summary>
        /// The inverse of the import: Size is divided by 3 with a floor of 1e-6, and a cross symbol
        /// sets Temporary to 1.
        /// </summary>
        private JwwPoint ConvertPoint(Point source, IGeoObject owner, double? modelScaleOverride = null)
        {
            var modelScale = modelScaleOverride ?? GetModelScale(owner);
            var result = new JwwPoint { X = source.Location.x / modelScale, Y = source.Location.y / modelScale, Temporary = source.Symbol == PointSymbol.Cross ? 1u : 0u, Scale = Math.Max(source.Size / 3.0, 1e-6) };
            ApplyAttributes(owner, result);
            (owner.UserData?[EntityMetadataKey] as JwwEntityMetadata)?.TryRestorePointGeometry(source, result, modelScale);
            return result;
        }

        /// <summary>
        /// The end point is the location plus the line direction, and the line and glyph direction
        /// lengths become SizeX and SizeY. The angle is converted back to degrees from the line
        /// direction. All lengths and positions are divided by the model scale.
        /// </summary>
        private JwwText ConvertText(Text source, IGeoObject owner, double? modelScaleOverride = null)
        {
            var modelScale = modelScaleOverride ?? GetModelScale(owner);
            var lineDirection = source.LineDirection;
            var result = new JwwText
            {
                StartX = source.Location.x / modelScale,
                StartY = source.Location.y / modelScale,
                EndX = (source.Location.x + lineDirection.x) / modelScale,
                EndY = (source.Location.y + lineDirection.y) / modelScale,
                SizeX = source.LineDirection.Length / modelScale,
                SizeY = source.GlyphDirection.Length / modelScale,
                AngleDegrees = Math.Atan2(lineDirection.y, lineDirection.x) * 180.0 / Math.PI,
                FontName = source.Font ?? string.Empty,
                Text = source.TextString ?? string.Empty
            };
            ApplyAttributes(owner, result);
            (owner.UserData?[EntityMetadataKey] as JwwEntityMetadata)?.TryRestoreTextGeometry(source, result, modelScale);
            return result;
        }

        /// <summary>
        /// Each segment becomes its own JwwLine carrying the owner's attributes, with no metadata
        /// restore. The modulo in the loop adds the closing segment: four points give four lines
        /// when closed and three when open. Fewer than two points give nothing.
        /// </summary>
        private void ConvertPolyline(Polyline source, IGeoObject owner, IList<JwwEntity> output)
        {
            var modelScale = GetModelScale(owner);
            var count = source.PointCount;
            if (count < 2) return;
            var lastIndex = source.IsClosed ? count : count - 1;
            for (var i = 0; i < lastIndex; i++)
            {
                var p1 = source.GetPoint(i);
                var p2 = source.GetPoint((i + 1) % count);
                var line = new JwwLine { StartX = p1.x / modelScale, StartY = p1.y / modelScale, EndX = p2.x / modelScale, EndY = p2.y / modelScale };
                ApplyAttributes(owner, line);
                output.Add(line);
            }
        }

        private void ConvertHatch(Hatch source, IGeoObject owner, IList<JwwEntity> output)
        {
            if (source.HatchStyle is Attribute.HatchStyleSolid &&
                source.CompoundShape is { SimpleShapes: { Length: 1 } shapes } &&
                shapes[0].NumHoles == 0)
            {
                // A single solid outline with three or four vertices maps to a JWW SOLID;
                // anything else keeps its ordinary geometric conversion.
                var outlineVertices = shapes[0].Outline.Vertices;
                if (outlineVertices.Length is 3 or 4)
                {
                    // Outline vertices are in the hatch plane's 2D coordinates and are mapped to
                    // global points before scaling.
                    var boundaryPoints = outlineVertices.Select(source.Plane.ToGlobal).ToArray();
                    var modelScale = GetModelScale(owner);
                    var solid = new JwwSolid();
                    // If SetBoundary rejects the points, the hatch falls through to decomposition
                    // below.
                    if (JwwSolidGeometry.SetBoundary(solid, boundaryPoints, modelScale))
                    {
                        ApplyAttributes(owner, solid);
                        (owner.UserData?[EntityMetadataKey] as JwwEntityMetadata)?.TryRestoreSolidGeometry(boundaryPoints, solid, modelScale);
                        output.Add(solid);
                        return;
                    }
                }
            }
            // A null decomposition writes nothing.
            var children = source.Decompose();
            if (children == null) return;
            foreach (var child in children)
                if (!ReferenceEquals(child, source)) ConvertObject(child, output);
        }

        /// <summary>
        /// A face with three or four outline edges whose start vertices share one z value within
        /// 1e-7 becomes a single solid. Otherwise, or if SetBoundary rejects the points, each edge
        /// curve that is a geo object is converted on its own.
        /// </summary>
        private void ConvertFace(Face source, IGeoObject owner, IList<JwwEntity> output)
        {
            var modelScale = GetModelScale(owner);
            var edges = source.OutlineEdges;
            if (edges.Length is 3 or 4)
            {
                var points = edges.Select(edge => edge.StartVertex(source).Position).ToArray();
                if (points.All(point => Math.Abs(point.z - points[0].z) < 1e-7))
                {
                    var solid = new JwwSolid();
                    if (JwwSolidGeometry.SetBoundary(solid, points, modelScale))
                    {
                        ApplyAttributes(owner, solid);
                        (owner.UserData?[EntityMetadataKey] as JwwEntityMetadata)?.TryRestoreSolidGeometry(points, solid, modelScale);
                        output.Add(solid);
                        return;
                    }
                }
            }
            foreach (var edge in edges)
                if (edge.Curve3D is IGeoObject child) ConvertObject(child, output);
        }

        /// <summary>
        /// The inverse of the import matrix. The image of the origin gives the position, which is
        /// divided by the model scale. The lengths of the mapped unit axes give ScaleX and ScaleY,
        /// and the mapped x axis gives the rotation. For x axis image (0,2): ScaleX 2, rotation
        /// π/2.
        /// </summary>
        private JwwBlockInsert ConvertBlockRef(BlockRef source, IGeoObject owner)
        {
            var modelScale = GetModelScale(owner);
            var definition = EnsureBlockDefinition(source.ReferencedBlock);
            var position = source.Insertion * GeoPoint.Origin;
            var xDirection = source.Insertion * GeoVector.XAxis;
            var yDirection = source.Insertion * GeoVector.YAxis;
            var insert = new JwwBlockInsert
            {
                X = position.x / modelScale,
                Y = position.y / modelScale,
                ScaleX = xDirection.Length,
                ScaleY = yDirection.Length,
                Rotation = Math.Atan2(xDirection.y, xDirection.x),
                BlockNumber = (uint)definition.Number
            };
            ApplyAttributes(owner, insert);
            (owner.UserData?[EntityMetadataKey] as JwwEntityMetadata)?.TryRestoreBlockGeometry(source, insert, modelScale);
            return insert;
        }

        /// <summary>
        /// The definition is stored in the map and the document before its children are converted.
        /// A block that references itself directly or through nesting therefore finds the existing
        /// definition instead of recursing. A blank name becomes "Block" plus the number, e.g.
        /// "Block3". The creation time is the current UTC time in Unix seconds.
        /// </summary>
        private JwwBlockDefinition EnsureBlockDefinition(Block source)
        {
            if (blocks.TryGetValue(source, out var existing)) return existing;
            var number = nextBlockNumber++;
            var definition = new JwwBlockDefinition
            {
                Number = number,
                Referenced = true,
                CreatedTime = DateTimeOffset.UtcNow.ToUnixTimeSeconds(),
                Name = string.IsNullOrWhiteSpace(source.Name) ? "Block" + number : source.Name
            };
            ApplyAttributes(source, definition);
            blocks[source] = definition;
            document.Blocks.Add(definition);
            for (var i = 0; i < source.Count; i++)
                ConvertObject(source.Item(i), definition.Entities);
            return definition;
        }

        /// <summary>
        /// A block with fewer than eight children gives null and is dropped. Each child uses itself
        /// as owner, so its own metadata and layer apply, but all take the dimension block's model
        /// scale. A child of the wrong type becomes an empty entity of the expected kind.
        /// </summary>
        private JwwDimension ConvertDimension(Block source)
        {
            if (source.Count < 8) return null;
            var modelScale = GetModelScale(source);
            var result = new JwwDimension
            {
                DimensionLine = source.Item(0) is Line line0 ? ConvertLine(line0, line0, modelScale) : new JwwLine(),
                DimensionText = source.Item(1) is Text text1 ? ConvertText(text1, text1, modelScale) : new JwwText(),
                ExtensionLine1 = source.Item(2) is Line line2 ? ConvertLine(line2, line2, modelScale) : new JwwLine(),
                ExtensionLine2 = source.Item(3) is Line line3 ? ConvertLine(line3, line3, modelScale) : new JwwLine(),
                DimensionPoint1 = source.Item(4) is Point point4 ? ConvertPoint(point4, point4, modelScale) : new JwwPoint(),
                DimensionPoint2 = source.Item(5) is Point point5 ? ConvertPoint(point5, point5, modelScale) : new JwwPoint(),
                ExtensionPoint1 = source.Item(6) is Point point6 ? ConvertPoint(point6, point6, modelScale) : new JwwPoint(),
                ExtensionPoint2 = source.Item(7) is Point point7 ? ConvertPoint(point7, point7, modelScale) : new JwwPoint()
            };
            if (source.UserData["RalveLin.Jww.Entity.SxfMode"] is int sxfMode)
                result.SxfMode = (ushort)sxfMode;
            ApplyAttributes(source, result);
            return result;
        }

        /// <summary>
        /// Stored metadata is copied onto the entity first. The layer slot is then assigned, which
        /// overrides any group and layer it set. The nearest pen is chosen from the object's color
        /// only when there is no metadata.
        /// </summary>
        private void ApplyAttributes(IGeoObject source, JwwEntity target)
        {
            var metadata = source.UserData?[EntityMetadataKey] as JwwEntityMetadata;
            metadata?.ApplyTo(target);
            var slot = GetLayerSlot(source.Layer, metadata);
            target.LayerGroup = slot.group;
            target.Layer = slot.layer;
            if (metadata == null && source is Attribute.IColorDef colored && colored.ColorDef != null)
                target.PenColor = FindNearestPenColor(colored.ColorDef.Color);
        }

        /// <summary>
        /// Uses the same slot logic as ApplyAttributes, so coordinates are divided by the scale of
        /// the group the entity is written into.
        /// </summary>
        private double GetModelScale(IGeoObject source)
        {
            var metadata = source?.UserData?[EntityMetadataKey] as JwwEntityMetadata;
            var slot = GetLayerSlot(source?.Layer, metadata);
            return JwwProjectConverter.GetGroupModelScale(document.Header, slot.group);
        }

        /// <summary>
        /// Precedence: a metadata slot (clamped) always wins and also binds the layer to it. A null
        /// layer falls back to the current layer. A layer that already has a slot reuses it.
        /// Otherwise the lowest unused index is taken: with 0 to 2 used, index 3 gives group 0,
        /// layer 3, and index 37 gives group 2, layer 5. Once all 256 are used, an exception is
        /// thrown.
        /// </summary>
        private (ushort group, ushort layer) GetLayerSlot(Attribute.Layer layer, JwwEntityMetadata metadata)
        {
            if (metadata != null)
            {
                var knownIndex = ClampLayerIndex(metadata.LayerGroup) * 16 + ClampLayerIndex(metadata.Layer);
                usedLayerSlots.Add(knownIndex);
                (ushort group, ushort layer) knownSlot = ((ushort)(knownIndex / 16), (ushort)(knownIndex % 16));
                if (layer != null) layerSlots[layer] = knownSlot;
                return knownSlot;
            }
            layer ??= project.LayerList.Current;
            if (layer == null && unassignedLayerSlot.HasValue) return unassignedLayerSlot.Value;
            if (layer != null && layerSlots.TryGetValue(layer, out var existing)) return existing;
            var freeIndex = Enumerable.Range(0, 256).Where(index => !usedLayerSlots.Contains(index)).DefaultIfEmpty(-1).First();
            if (freeIndex < 0)
                throw new InvalidOperationException("JWW supports at most 16 layer groups with 16 layers each (256 layers).");
            usedLayerSlots.Add(freeIndex);
            (ushort group, ushort layer) slot = ((ushort)(freeIndex / 16), (ushort)(freeIndex % 16));
            if (layer == null) unassignedLayerSlot = slot;
            // Only a newly assigned layer writes its name and lock state into the header slot.
            if (layer != null)
            {
                layerSlots[layer] = slot;
                document.Header.LayerNames[slot.group, slot.layer] = layer.Name ?? slot.layer.ToString("X1");
                if (layer.Locked)
                    document.Header.LayerProtection[slot.group, slot.layer] = 1u;
            }
            return slot;
        }

        /// <summary>
        /// Walks every top-level object and the contents of the Blocks reached directly or through
        /// BlockRefs, visiting each Block once. Slots found in metadata are reserved before any
        /// export allocates free slots.
        /// </summary>
        private void CollectKnownLayerSlots(Model model)
        {
            var visited = new HashSet<Block>();
            foreach (IGeoObject item in model)
                CollectKnownLayerSlots(item, visited);
        }

        private void CollectKnownLayerSlots(IGeoObject item, HashSet<Block> visited)
        {
            if (item == null) return;
            if (item.UserData?[EntityMetadataKey] is JwwEntityMetadata metadata)
            {
                var index = ClampLayerIndex(metadata.LayerGroup) * 16 + ClampLayerIndex(metadata.Layer);
                usedLayerSlots.Add(index);
                if (item.Layer != null)
                    layerSlots[item.Layer] = ((ushort)(index / 16), (ushort)(index % 16));
            }
            if (item is BlockRef blockRef)
                CollectKnownLayerSlots(blockRef.ReferencedBlock, visited);
            else if (item is Block block && visited.Add(block))
                for (var i = 0; i < block.Count; i++)
                    CollectKnownLayerSlots(block.Item(i), visited);
        }

        /// <summary>
        /// Picks the pen from 1 to 9 whose header screen color has the smallest squared RGB
        /// distance. Ties keep the lower pen, and long arithmetic is used for the sums. A color of
        /// (250,0,0) against a candidate of (255,0,0) has distance 25.
        /// </summary>
        private ushort FindNearestPenColor(Color color)
        {
            var bestDistance = long.MaxValue;
            ushort bestPen = 1;
            for (ushort pen = 1; pen < 10; pen++)
            {
                var candidate = JwwColorEncoding.Decode(document.Header.ScreenColors[pen]);
                int r = candidate.R;
                int g = candidate.G;
                int b = candidate.B;
                var distance = (long)(r - color.R) * (r - color.R) +
                               (long)(g - color.G) * (g - color.G) +
                               (long)(b - color.B) * (b - color.B);
                if (distance < bestDistance)
                {
                    bestDistance = distance;
                    bestPen = pen;
                }
            }
            return bestPen;
        }

        /// <summary>
        /// An ordinal, case-sensitive comparison of the metadata SourceKind with the dimension
        /// marker.
        /// </summary>
        private static bool IsDimensionBlock(Block block) =>
            block.UserData?[EntityMetadataKey] is JwwEntityMetadata metadata &&
            string.Equals(metadata.SourceKind, DimensionMarker, StringComparison.Ordinal);
    }

    /// <summary>
    /// A null header gives 1. The group index is capped at 15, and a stored scale that is
    /// non-finite or not above eps also gives 1. Group 20 reads group 15's scale.
    /// </summary>
    private static double GetGroupModelScale(JwwHeader header, uint layerGroup)
    {
        var scale = header?.GroupScales[ClampLayerIndex(layerGroup)] ?? 1.0;
        return double.IsFinite(scale) && scale > Precision.eps ? scale : 1.0;
    }

    /// <summary>
    /// Caps indices at 15, so 300 becomes 15. Smaller values pass through unchanged.
    /// </summary>
    private static int ClampLayerIndex(uint value) => (int)Math.Min(value, 15u);
    private static int ClampLayerIndex(ushort value) => Math.Min(value, (ushort)15);

    /// <summary>
    /// A blank value takes the fallback; otherwise the value is trimmed.
    /// </summary>
    private static string CleanName(string value, string fallback) =>
        string.IsNullOrWhiteSpace(value) ? fallback : value.Trim();

    /// <summary>
    /// Multiplies JWW 2D coordinates by the model scale and places them at z = 0.
    /// </summary>
    private static GeoPoint Point(double x, double y, double modelScale) =>
        new(x * modelScale, y * modelScale, 0.0);
}
