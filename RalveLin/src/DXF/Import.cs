/*
 * Converts a document read by ACadSharp into a project of this program's geometric objects.
 * FromDocument creates the project and its layers, then registers an empty block for each block
 * record it keeps. Only after that does it fill the blocks and convert the model space entities.
 * ToGeoObject picks a converter by entity type, and Common then applies the layer, colour, line
 * pattern, line width and extended data. All converters share the instance fields: the project,
 * the document, the block map and the colour and font caches. FromDocument sets the project and
 * document first because the lookups depend on them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ACadSharp;
using ACadSharp.IO;
using ACadSharp.Tables;
using ACadSharp.XData;
using CSMath;
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using Cad = ACadSharp.Entities;
using Color = ACadSharp.Color;
using Layer = ACadSharp.Tables.Layer;

namespace RalveLin.DXF
{
    /// <summary>
    /// Reads DXF files into projects (on the ACadSharp document model). DWG files are refused: the DWG reader
    /// of this build does not read the binary format.
    /// </summary>
    public class Import
    {
        /// <summary>The colours of the AutoCAD colour indexes 0..9 (7 is the foreground colour).</summary>
        internal static readonly System.Drawing.Color[] BasicColors =
        {
            System.Drawing.Color.Black, System.Drawing.Color.FromArgb(255, 0, 0), System.Drawing.Color.FromArgb(255, 255, 0),
            System.Drawing.Color.FromArgb(0, 255, 0), System.Drawing.Color.FromArgb(0, 255, 255), System.Drawing.Color.FromArgb(0, 0, 255),
            System.Drawing.Color.FromArgb(255, 0, 255), System.Drawing.Color.FromArgb(255, 255, 255), System.Drawing.Color.FromArgb(128, 128, 128),
            System.Drawing.Color.FromArgb(192, 192, 192)
        };

        private Project project;
        private CadDocument document;
        /// <summary>
        /// Each kept block record maps to its block. The map is complete before any entity is
        /// converted, so an insert finds its block even when that block is defined later in the
        /// file. Records skipped in FromDocument have no entry, and their inserts give null.
        /// </summary>
        private readonly Dictionary<BlockRecord, Block> blocks = new Dictionary<BlockRecord, Block>();
        /// <summary>
        /// Caches colours by the ARGB integer written as text. A true colour and an index colour
        /// with the same RGB value therefore share one ColorDef.
        /// </summary>
        private readonly Dictionary<string, ColorDef> colors = new Dictionary<string, ColorDef>();
        /// <summary>
        /// Holds the installed family found for each text style. A null result is cached as well,
        /// so a failed font search runs at most once per style.
        /// </summary>
        private readonly Dictionary<TextStyle, string> styleFonts = new Dictionary<TextStyle, string>();

        /// <summary>
        /// Reads the DXF file (or refuses a DWG file with a NotSupportedException). A malformed DXF file is refused
        /// with an InvalidDataException.
        /// </summary>
        public Project Read(string fileName)
        {
            // Compares the extension case-insensitively; every other extension is read as DXF.
            if (string.Equals(System.IO.Path.GetExtension(fileName), ".dwg", StringComparison.OrdinalIgnoreCase)) return FromDocument(DwgReader.Read(fileName));
            return FromDocument(DxfReader.Read(fileName));
        }

        /// <summary>
        /// The project of a DXF document: layers, line types, blocks and the model space entities.
        /// </summary>
        internal Project FromDocument(CadDocument document)
        {
            // Must be set before the layers are converted, because PatternOf and TextOf read the
            // line types and text styles of this document.
            this.document = document;
            project = Project.CreateSimpleProject();
            Model model = project.GetActiveModel();
            // In DXF, $INSUNITS 1 means inches. Any other value, or a missing header entry, leaves
            // the default display unit.
            if (document.Header.TryGetValue("$INSUNITS", out object units) && Convert.ToInt32(units) == 1) model.DisplayLengthUnit = Model.Units.Inches;
            // Every layer is created here up front, so each later LayerOf call from Common only
            // finds the existing layer.
            foreach (Layer layer in document.Layers) LayerOf(layer);
            foreach (BlockRecord record in document.BlockRecords)
            {
                // Layouts and records whose name starts with "*D" in any case get no block.
                // Dimensions are built from their definition points in DimensionOf instead.
                if (record.IsLayout || record.Name.StartsWith("*D", StringComparison.OrdinalIgnoreCase)) continue;
                // Each block is created and added to the project before any block is filled, so
                // nested inserts can be resolved in the second loop.
                Block block = Block.Construct();
                block.Name = record.Name;
                block.RefPoint = Point(record.BasePoint);
                blocks[record] = block;
                project.AddBlockDefinition(block);
            }
            foreach (KeyValuePair<BlockRecord, Block> pair in blocks)
            {
                // Maps an entity handle to its child index in the block. Count is read before Add,
                // so it is the index the object receives.
                Dictionary<ulong, int> entityMap = new Dictionary<ulong, int>();
                foreach (Cad.Entity entity in pair.Key.Entities)
                {
                    IGeoObject go = ToGeoObject(entity);
                    if (go == null) continue;
                    entityMap[entity.Handle] = pair.Value.Count;
                    pair.Value.Add(go);
                    // An attribute definition text becomes both a visible child and an attribute
                    // definition of the block.
                    if (go is Text text && text.IsBlockAttributeDefinition) pair.Value.AddAttributeDefinition(text.CreateBlockAttributeDefinition());
                }
                if (pair.Key.EvaluationGraph != null) AcadSharpDynamicBlocks.Attach(pair.Key, pair.Value, entityMap);
            }
            // Only model space entities reach the model; other layouts are not read.
            foreach (Cad.Entity entity in document.ModelSpace.Entities)
            {
                IGeoObject go = ToGeoObject(entity);
                if (go != null) model.Add(go);
            }
            return project;
        }

        /// <summary>The x and y axes of the object coordinate system of an extrusion direction (DXF's arbitrary axis rule).</summary>
        internal static void ObjectAxes(GeoVector normal, out GeoVector ax, out GeoVector ay)
        {
            // A null normal counts as the world z axis.
            GeoVector n = normal.IsNullVector() ? GeoVector.ZAxis : normal.Normalized;
            // This is the arbitrary axis rule: near the z axis (both x and y below 1/64), ax = Y ×
            // N, otherwise ax = Z × N. For N = (0,0,1), ax = X and ay = Y. For N = (0,0,-1), ax =
            // -X and ay = Y.
            ax = Math.Abs(n.x) < 1.0 / 64 && Math.Abs(n.y) < 1.0 / 64 ? (GeoVector.YAxis ^ n).Normalized : (GeoVector.ZAxis ^ n).Normalized;
            ay = (n ^ ax).Normalized;
        }

        private static GeoPoint Point(XYZ p) => new GeoPoint(p.X, p.Y, p.Z);
        private static GeoVector Vector(XYZ p) => new GeoVector(p.X, p.Y, p.Z);

        /// <summary>A point given in the object coordinate system of the normal, in world coordinates.</summary>
        private static GeoPoint Ocs(XYZ p, XYZ normal)
        {
            GeoVector n = Vector(normal);
            // A null normal or a normal along +z leaves the coordinates unchanged, which skips the
            // axis arithmetic in the common case.
            if (n.IsNullVector() || (Math.Abs(n.x) < 1e-12 && Math.Abs(n.y) < 1e-12 && n.z > 0)) return Point(p);
            ObjectAxes(n, out GeoVector ax, out GeoVector ay);
            // The OCS coordinates become the weights of ax, ay and the unit normal, measured from
            // the world origin.
            return GeoPoint.Origin + p.X * ax + p.Y * ay + p.Z * n.Normalized;
        }

        /// <summary>The colour of a DXF colour (null for by layer).</summary>
        private ColorDef ColorOf(Color color)
        {
            // Null means the object keeps the colour of its layer.
            if (color.IsByLayer) return null;
            if (color.IsByBlock) return ColorDef.CDfromParent;
            // Index 7 with no true colour stands for the foreground colour, which the colour list
            // supplies.
            if (color.TrueColor < 0 && color.Index == 7) return project.ColorList.GetCadForegroundColor();
            // A true colour packs RGB as 0xRRGGBB. For example, 0xFF8000 gives (255,128,0).
            System.Drawing.Color c = color.TrueColor >= 0
                ? System.Drawing.Color.FromArgb((color.TrueColor >> 16) & 255, (color.TrueColor >> 8) & 255, color.TrueColor & 255)
                : IndexColor(color.Index);
            string key = c.ToArgb().ToString();
            if (colors.TryGetValue(key, out ColorDef cached)) return cached;
            // Reuses any project colour with the same value; otherwise it creates one named "RGB
            // r,g,b" or "ACI n".
            cached = project.ColorList.FindColor(c) ?? project.ColorList.CreateOrFind(color.TrueColor >= 0 ? "RGB " + c.R + "," + c.G + "," + c.B : "ACI " + color.Index, c);
            colors[key] = cached;
            return cached;
        }

        /// <summary>The colour of an AutoCAD colour index: the basic colours, the hue wheel 10..249 (24 hues in steps
        /// of 15 degrees, five shades each, odd indexes paler) and the grey steps 250..255.</summary>
        private static System.Drawing.Color IndexColor(short index)
        {
            // Indexes 0..9 come straight from BasicColors.
            if (index >= 0 && index < BasicColors.Length) return BasicColors[index];
            if (index >= 250 && index <= 255)
            {
                // Grey steps of 41 starting at 51: 250→51, 251→92 and so on up to 254→215. Index
                // 255 would give 256 and is clamped to 255.
                int g = Math.Min(255, 51 + (index - 250) * 41);
                return System.Drawing.Color.FromArgb(g, g, g);
            }
            // Negative indexes and indexes above 255 fall back to the foreground white.
            if (index < 10 || index > 255) return BasicColors[7];
            // The tens digit picks the hue: 10..19 give 0°, 20..29 give 15°, and 240..249 give
            // 345°.
            double hue = (index / 10 - 1) * 15.0;
            double[] shade = { 1.0, 0.65, 0.5, 0.3, 0.15 };
            // The last digit picks the brightness: 0 and 1 give 1.0, 2 and 3 give 0.65, and so on
            // down to 8 and 9, which give 0.15.
            double v = shade[(index % 10) / 2];
            double s = index % 2 == 0 ? 1.0 : 0.5;
            // This is the usual HSV to RGB conversion. For index 30: hue 30°, h = 0.5, f = 0.5, v
            // = s = 1, so p = 0, q = t = 0.5. Case 0 then gives (255,127,0).
            double h = hue / 60.0, f = h - Math.Floor(h);
            double p = v * (1 - s), q = v * (1 - s * f), t = v * (1 - s * (1 - f));
            double[] rgb;
            switch ((int)Math.Floor(h) % 6)
            {
                case 0: rgb = new[] { v, t, p }; break;
                case 1: rgb = new[] { q, v, p }; break;
                case 2: rgb = new[] { p, v, t }; break;
                case 3: rgb = new[] { p, q, v }; break;
                case 4: rgb = new[] { t, p, v }; break;
                default: rgb = new[] { v, p, q }; break;
            }
            // Channels are truncated, not rounded, which is why 0.5 becomes 127.
            return System.Drawing.Color.FromArgb((int)(rgb[0] * 255), (int)(rgb[1] * 255), (int)(rgb[2] * 255));
        }

        private LinePattern PatternOf(string name)
        {
            // Null leaves the object's or layer's own pattern in place; callers only assign a
            // non-null result.
            if (string.IsNullOrEmpty(name) || string.Equals(name, "ByLayer", StringComparison.OrdinalIgnoreCase)) return null;
            // Continuous, ByBlock and any name missing from the line type table give no pattern.
            if (string.Equals(name, "Continuous", StringComparison.OrdinalIgnoreCase) || string.Equals(name, "ByBlock", StringComparison.OrdinalIgnoreCase) || !document.LineTypes.Contains(name)) return null;
            LineType lt = document.LineTypes[name];
            if (lt.Segments.Count == 0) return null;
            // The segment lengths are passed in order as magnitudes, so their signs are dropped.
            return project.LinePatternList.CreateOrFind(lt.Name, lt.Segments.Select(s => Math.Abs(s)).ToArray());
        }

        private LineWidth WidthOf(short weight)
        {
            // Zero and the negative special weights give null, which leaves the width untouched.
            if (weight <= 0) return null;
            // DXF line weights are hundredths of a millimetre, so 25 becomes 0.25.
            return project.LineWidthList.CreateOrFind(weight / 100.0, LineWidth.Scaling.FixedOnPaper);
        }

        private Attribute.Layer LayerOf(Layer layer)
        {
            if (layer == null) return project.LayerList.EnsureZeroLayer();
            // A layer found by name is returned unchanged, so the first definition of a name wins.
            Attribute.Layer res = project.LayerList.Find(layer.Name);
            if (res != null) return res;
            res = project.LayerList.CreateOrFind(layer.Name);
            res.ColorDef = ColorOf(layer.Color);
            LinePattern pattern = PatternOf(layer.LineTypeName);
            if (pattern != null) res.LinePattern = pattern;
            LineWidth width = WidthOf(layer.LineWeight);
            if (width != null) res.LineWidth = width;
            // Bit 4 of the layer flags marks the layer as locked.
            res.Locked = (layer.Flags & 4) != 0;
            // a layer switched off in the file (negative colour) is hidden in the views; the views show every layer
            // until one is hidden, then each layer that is on is added to them
            for (int i = 0; i < project.ModelViewCount; i++)
            {
                ProjectedModel view = project.GetProjectedModel(i);
                // The known layers here already include res, which CreateOrFind has just added, so
                // the removal on the next line is still needed.
                if (!layer.IsOn && !view.LayerVisibilityInitialized) foreach (Attribute.Layer known in project.LayerList) view.AddVisibleLayer(known);
                if (!layer.IsOn) view.RemoveVisibleLayer(res);
                else if (view.LayerVisibilityInitialized) view.AddVisibleLayer(res);
            }
            return res;
        }

        private void Common(Cad.Entity entity, IGeoObject go)
        {
            // A missing entity layer gives the zero layer.
            go.Layer = LayerOf(entity.Layer);
            // A null colour leaves the object to take its layer's colour.
            if (go is IColorDef c) c.ColorDef = ColorOf(entity.Color);
            if (go is ILinePattern p) { LinePattern pattern = PatternOf(entity.LineTypeName); if (pattern != null) p.LinePattern = pattern; }
            if (go is ILineWidth w) { LineWidth width = WidthOf(entity.LineWeight); if (width != null) w.LineWidth = width; }
            // Each application's records go into one ExtendedEntityData stored under XDataKey plus
            // the application name.
            foreach (KeyValuePair<AppId, ExtendedData> item in entity.ExtendedData)
            {
                ExtendedEntityData data = new ExtendedEntityData(item.Key.Name);
                foreach (ExtendedDataRecord record in item.Value.Records)
                {
                    object value;
                    switch (record)
                    {
                        case ExtendedDataString s: value = s.Value; break;
                        // Control strings are kept as the brace characters that open and close a
                        // group.
                        case ExtendedDataControlString cs: value = cs.IsClosing ? "}" : "{"; break;
                        case ExtendedDataBinaryChunk b: value = b.Value; break;
                        case ExtendedDataHandle h: value = h.Value; break;
                        case ExtendedDataReal r: value = r.Value; break;
                        // Coordinates are kept as an array of three doubles, x, y, z.
                        case ExtendedDataCoordinate xyz: value = new[] { xyz.Value.X, xyz.Value.Y, xyz.Value.Z }; break;
                        case ExtendedDataInteger16 i: value = i.Value; break;
                        case ExtendedDataInteger32 i: value = i.Value; break;
                        default: continue; // layer names (1003) are not kept
                    }
                    // A record that Add refuses is dropped, and the remaining records of the same
                    // application are still kept.
                    try { data.Add(record.Code, value); }
                    catch (ArgumentException) { }
                }
                go.UserData[XDataKey + data.ApplicationName] = data;
            }
        }

        /// <summary>The key prefix of the extended data of an object in its UserData (followed by the application name).</summary>
        internal const string XDataKey = "DXF.XData.";

        private IGeoObject ToGeoObject(Cad.Entity entity)
        {
            // Entity types not matched below leave res null, so they are skipped by the callers.
            IGeoObject res = null;
            switch (entity)
            {
                // Line end points are used as world coordinates, with no OCS mapping.
                case Cad.Line l:
                    res = GeoObject.Line.TwoPoints(Point(l.StartPoint), Point(l.EndPoint));
                    break;
                case Cad.Point p:
                    {
                        GeoObject.Point point = GeoObject.Point.Construct();
                        point.Location = Point(p.Location);
                        res = point;
                        break;
                    }
                case Cad.Circle c:
                    {
                        // A circle or arc with a radius of eps or less is dropped.
                        if (c.Radius <= Precision.eps) return null;
                        ObjectAxes(Vector(c.Normal), out GeoVector ax, out GeoVector ay);
                        GeoObject.Ellipse e = GeoObject.Ellipse.Construct();
                        GeoPoint center = Ocs(c.Center, c.Normal);
                        if (c is Cad.Arc a)
                        {
                            // The sweep is brought into (0, 2π]. A start of 350° and an end of 10°
                            // give -340° + 360° = 20°, and equal angles give a full turn. The
                            // angles are measured from ax in the OCS plane.
                            double sweep = a.EndAngle - a.StartAngle;
                            while (sweep <= 0) sweep += 2 * Math.PI;
                            while (sweep > 2 * Math.PI) sweep -= 2 * Math.PI;
                            e.SetEllipseArcCenterAxis(center, c.Radius * ax, c.Radius * ay, a.StartAngle, sweep);
                        }
                        else e.SetEllipseCenterAxis(center, c.Radius * ax, c.Radius * ay);
                        res = e;
                        break;
                    }
                case Cad.Ellipse el:
                    {
                        // The major axis end point is an offset from the centre, so it serves
                        // directly as the axis vector.
                        GeoVector major = Vector(el.MajorAxisEndPoint);
                        GeoVector n = Vector(el.Normal);
                        if (major.IsNullVector() || n.IsNullVector()) return null;
                        // The minor axis is perpendicular to the major axis, counterclockwise
                        // about the normal. For a major axis (2,0,0), normal z and ratio 0.5, it
                        // is (0,1,0).
                        GeoVector minor = el.RadiusRatio * major.Length * (n ^ major).Normalized;
                        GeoObject.Ellipse e = GeoObject.Ellipse.Construct();
                        double sweep = el.EndParameter - el.StartParameter;
                        while (sweep <= 0) sweep += 2 * Math.PI;
                        // Parameters from 0 to 2π, within 1e-9, make a closed ellipse instead of
                        // an arc.
                        if (Math.Abs(sweep - 2 * Math.PI) < 1e-9) e.SetEllipseCenterAxis(Point(el.Center), major, minor);
                        else e.SetEllipseArcCenterAxis(Point(el.Center), major, minor, el.StartParameter, sweep);
                        res = e;
                        break;
                    }
                case Cad.LwPolyline pl:
                    res = PolylineOf(pl.Vertices, pl.IsClosed, pl.Elevation, pl.Normal);
                    break;
                case Cad.Polyline3D p3:
                    {
                        if (p3.Vertices.Count < 2) return null;
                        // a polyline with bulges lies in its plane at the elevation of its vertices: lines and arcs
                        if (p3.Bulges.Any(b => b != 0))
                        {
                            // Each vertex's bulge moves into a lightweight vertex. The z of the
                            // first vertex becomes the elevation of every vertex.
                            res = PolylineOf(p3.Vertices.Select((v, i) => new Cad.LwPolylineVertex { Location = new XY(v.X, v.Y), Bulge = p3.Bulges[i] }).ToList(), p3.IsClosed, p3.Vertices[0].Z, p3.Normal);
                            break;
                        }
                        GeoObject.Polyline polyline = GeoObject.Polyline.Construct();
                        // Without bulges, the vertices are used as world points, and a failed
                        // TrySetPoints drops the entity.
                        if (!polyline.TrySetPoints(p3.Vertices.Select(Point).ToArray(), p3.IsClosed)) return null;
                        res = polyline;
                        break;
                    }
                case Cad.Spline s:
                    res = SplineOf(s);
                    break;
                case Cad.TextEntity t:
                    {
                        // Attribute values attached to inserts are not separate objects;
                        // ReferenceOf copies them onto the block reference.
                        if (t is Cad.AttributeEntity && !(t is Cad.AttributeDefinition)) return null;
                        // Aligned (3) and Fit (5) run from the first point to the second
                        bool fitted = t.HorizontalAlignment == 3 || t.HorizontalAlignment == 5;
                        // A left-aligned baseline text (0,0) and fitted texts are placed at the
                        // insertion point; every other alignment is placed at the alignment point.
                        Text text = TextOf(t.Value, t.HorizontalAlignment == 0 && t.VerticalAlignment == 0 || fitted ? t.InsertPoint : t.AlignmentPoint, t.Height, t.Rotation, t.WidthFactor, t.Normal, t.Style);
                        if (fitted) FitBetween(text, Ocs(t.InsertPoint, t.Normal), Ocs(t.AlignmentPoint, t.Normal), t.HorizontalAlignment == 3);
                        // Horizontal 1 and 4 centre the line, 2 right-aligns it, and every other
                        // value left-aligns it.
                        text.LineAlignment = t.HorizontalAlignment == 1 || t.HorizontalAlignment == 4 ? Text.LineAlignMode.Center : t.HorizontalAlignment == 2 ? Text.LineAlignMode.Right : Text.LineAlignMode.Left;
                        // Horizontal 4 also centres the text vertically. Otherwise the vertical
                        // alignment is clamped to 0..3 before the cast, so a value of 7 becomes 3.
                        text.Alignment = t.HorizontalAlignment == 4 ? Text.AlignMode.Center : (Text.AlignMode)Math.Max(0, Math.Min(3, (int)t.VerticalAlignment));
                        if (t is Cad.AttributeDefinition d) text.SetBlockAttributeDefinition(d.Tag, d.Prompt, d.Value, (BlockAttributeFlags)d.Flags);
                        res = text;
                        break;
                    }
                case Cad.MText m:
                    {
                        // MTEXT loses its formatting codes and uses a width factor of 1.
                        Text text = TextOf(PlainText(m.Value), m.InsertPoint, m.Height, m.Rotation, 1.0, m.Normal, m.Style);
                        // Attachment points 1..9 are clamped and shifted to 0..8. The row is index
                        // / 3 (top, middle, bottom) and the column is index % 3. For attachment 6,
                        // the index is 5: column 2 and row 1, which gives AlignMode.Center.
                        int attachment = Math.Max(1, Math.Min(9, (int)m.AttachmentPoint)) - 1;
                        text.LineAlignment = (Text.LineAlignMode)(attachment % 3);
                        text.Alignment = attachment / 3 == 0 ? Text.AlignMode.Top : attachment / 3 == 1 ? Text.AlignMode.Center : Text.AlignMode.Bottom;
                        res = text;
                        break;
                    }
                case Cad.Dimension d:
                    res = DimensionOf(d);
                    break;
                case Cad.Hatch h:
                    res = HatchOf(h);
                    break;
                case Cad.Insert ins:
                    res = ReferenceOf(ins);
                    break;
                case Cad.Leader leader:
                    {
                        // a leader without text along its vertices: the last one is where its text would stand
                        if (leader.Vertices.Count < 2) return null;
                        Dimension dimension = Dimension.Construct();
                        dimension.DimensionStyle = project.DimensionStyleList.Current;
                        dimension.DimType = Dimension.EDimType.DimLeader;
                        dimension.Normal = Vector(leader.Normal);
                        // Every vertex except the last becomes a point of the leader. The last
                        // vertex becomes DimLineRef, and the empty callout text suppresses any
                        // text.
                        dimension.DimLineDirection = GeoVector.XAxis;
                        foreach (XYZ v in leader.Vertices.Take(leader.Vertices.Count - 1)) dimension.AddPoint(Point(v));
                        dimension.DimLineRef = Point(leader.Vertices[leader.Vertices.Count - 1]);
                        dimension.ExplicitCalloutText = string.Empty;
                        dimension.SuppressTerminalSymbol1 = !leader.ArrowHeadEnabled;
                        res = dimension;
                        break;
                    }
                case Cad.Solid solid:
                    {
                        // a solid filled area of the corners in the order 1, 2, 4, 3 (a triangle when the fourth is the third)
                        Cad.Hatch h = new Cad.Hatch { Normal = solid.Normal, Elevation = solid.FirstCorner.Z };
                        Cad.Hatch.BoundaryPath path = new Cad.Hatch.BoundaryPath();
                        // Distinct removes repeated corners, so a triangle whose fourth corner
                        // equals its third has three vertices. Four equal corners leave no
                        // segment, and HatchOf then returns null.
                        foreach (XYZ c in new[] { solid.FirstCorner, solid.SecondCorner, solid.FourthCorner, solid.ThirdCorner }.Distinct())
                            path.Vertices.Add(new Cad.LwPolylineVertex { Location = new XY(c.X, c.Y) });
                        h.Paths.Add(path);
                        res = HatchOf(h);
                        break;
                    }
                case Cad.Face3D face:
                    {
                        // a plane face through the first three corners, bounded by the corners in their order
                        GeoPoint[] corners = new[] { face.FirstCorner, face.SecondCorner, face.ThirdCorner, face.FourthCorner }.Select(Point).ToArray();
                        // Drops each corner that lies within eps of its cyclic successor. For
                        // corners 1, 2, 3, 3, the third is dropped and 1, 2, 4 remain.
                        corners = corners.Where((c, i) => (c | corners[(i + 1) % corners.Length]) > Precision.eps).ToArray();
                        // Fewer than three distinct corners, or collinear first three corners,
                        // give no face.
                        if (corners.Length < 3 || ((corners[1] - corners[0]) ^ (corners[2] - corners[0])).Length < Precision.eps) return null;
                        Plane plane = new Plane(corners[0], corners[1] - corners[0], corners[2] - corners[0]);
                        // The border is closed by repeating the first corner, and every corner is
                        // projected into the plane's 2D coordinates.
                        res = Face.MakeFace(new PlaneSurface(plane), new SimpleShape(new Border(corners.Concat(new[] { corners[0] }).Select(plane.Project).ToArray())));
                        break;
                    }
            }
            // Layer, colour and extended data come from the original entity. For a SOLID, that is
            // the solid itself and not the temporary hatch.
            if (res != null) Common(entity, res);
            return res;
        }

        /// <summary>The segments of a polyline in its plane: a line to the next vertex, or an arc where the vertex has a bulge (tan(sweep/4)).</summary>
        private static ICurve2D[] Bulged(IList<Cad.LwPolylineVertex> vertices, bool closed)
        {
            List<ICurve2D> segments = new List<ICurve2D>();
            // A closed polyline adds one more segment, from the last vertex back to the first.
            for (int i = 0; i < (closed ? vertices.Count : vertices.Count - 1); i++)
            {
                XY a = vertices[i].Location, b = vertices[(i + 1) % vertices.Count].Location;
                // A bulge is tan(sweep/4), so sweep = 4·atan(bulge). A bulge of 1 is a half
                // circle, and a negative bulge turns clockwise.
                double bulge = vertices[i].Bulge, sweep = 4 * Math.Atan(bulge), dx = b.X - a.X, dy = b.Y - a.Y, chord = Math.Sqrt(dx * dx + dy * dy);
                // Segments between coincident vertices are skipped, with no line or arc.
                if (chord < 1e-12) continue;
                if (bulge == 0) { segments.Add(new Line2D(new GeoPoint2D(a.X, a.Y), new GeoPoint2D(b.X, b.Y))); continue; }
                // For a = (0,0), b = (2,0) and bulge tan(π/8): the sweep is π/2, the radius is
                // 2/(2·sin(π/4)) = √2, and h = √2·cos(π/4) = 1.
                double radius = chord / (2 * Math.Sin(Math.Abs(sweep) / 2));
                double mx = (a.X + b.X) / 2, my = (a.Y + b.Y) / 2, h = radius * Math.Cos(sweep / 2) * Math.Sign(bulge);
                // The centre lies h along the left normal of the chord. In the example that is
                // (1,1), and a counterclockwise quarter turn from (0,0) about it ends at (2,0).
                double cx = mx - dy / chord * h, cy = my + dx / chord * h;
                // The start angle is the direction from the centre to the segment's first vertex.
                segments.Add(new Arc2D(new GeoPoint2D(cx, cy), radius, new Angle(a.X - cx, a.Y - cy), new SweepAngle(sweep)));
            }
            return segments.ToArray();
        }

        /// <summary>The arc of the polyline's plane in the world (a clockwise arc as the counterclockwise one about the reversed minor axis).</summary>
        private static ICurve ArcOf(Arc2D arc, Func<GeoPoint2D, GeoPoint> map)
        {
            GeoPoint center = map(arc.Center);
            // The 2D unit axes, scaled by the radius, are mapped into the world, so the arc
            // follows the plane's orientation.
            GeoVector ax = map(arc.Center + arc.Radius * GeoVector2D.XAxis) - center, ay = map(arc.Center + arc.Radius * GeoVector2D.YAxis) - center;
            double start = arc.StartParameter, sweep = arc.SweepAngle.Radian;
            // Reversing ay and negating start and sweep traces the same points. For example, a
            // start of 90° with a sweep of -90° becomes a start of -90° with a sweep of +90°, and
            // the start point is still +ay.
            if (sweep < 0) { ay = -ay; start = -start; sweep = -sweep; }
            GeoObject.Ellipse e = GeoObject.Ellipse.Construct();
            e.SetEllipseArcCenterAxis(center, ax, ay, start, sweep);
            return e;
        }

        private IGeoObject PolylineOf(IList<Cad.LwPolylineVertex> vertices, bool closed, double elevation, XYZ normal)
        {
            if (vertices.Count < 2) return null;
            // Every 2D vertex gets the elevation as z and is then mapped through the OCS of the
            // normal.
            Func<GeoPoint2D, GeoPoint> map = v => Ocs(new XYZ(v.x, v.y, elevation), normal);
            if (vertices.Any(v => v.Bulge != 0))
            {
                // bulges make a path of lines and true arcs
                GeoObject.Path path = GeoObject.Path.Construct();
                // A failed Set, for example from segments that do not join, gives null.
                return path.Set(Bulged(vertices, closed).Select(c => c is Arc2D arc ? ArcOf(arc, map) : GeoObject.Line.TwoPoints(map(c.StartPoint), map(c.EndPoint))).ToArray()) ? path : null;
            }
            GeoObject.Polyline polyline = GeoObject.Polyline.Construct();
            return polyline.TrySetPoints(vertices.Select(v => map(new GeoPoint2D(v.Location.X, v.Location.Y))).ToArray(), closed) ? polyline : null;
        }

        private static IGeoObject SplineOf(Cad.Spline s)
        {
            // With fewer than two control points, the curve is built from the fit points instead.
            if (s.ControlPoints.Count < 2)
            {
                if (s.FitPoints.Count < 2) return null;
                // given by its fit points only: the curve through them
                BSpline through = BSpline.Construct();
                return through.ThroughPoints(s.FitPoints.Select(Point).ToArray(), s.Degree, false) ? through : null;
            }
            List<double> knots = new List<double>();
            List<int> multiplicities = new List<int>();
            // Repeated knots, within 1e-12, are merged with multiplicities. For example,
            // 0,0,0,0,1,2,2,2,2 becomes knots [0,1,2] with multiplicities [4,1,4].
            foreach (double k in s.Knots)
            {
                if (knots.Count > 0 && Math.Abs(k - knots[knots.Count - 1]) < 1e-12) multiplicities[multiplicities.Count - 1]++;
                else { knots.Add(k); multiplicities.Add(1); }
            }
            BSpline spline = BSpline.Construct();
            // Weights are used only when there is exactly one per control point; otherwise null is
            // passed.
            double[] weights = s.Weights.Count == s.ControlPoints.Count ? s.Weights.ToArray() : null;
            // Bit 2 of the DXF spline flags is the periodic flag.
            if (!spline.SetData(s.Degree, s.ControlPoints.Select(Point).ToArray(), weights, knots.ToArray(), multiplicities.ToArray(), (s.Flags & 2) != 0)) return null;
            return spline;
        }

        private Text TextOf(string value, XYZ location, double height, double rotation, double widthFactor, XYZ normal, string style)
        {
            ObjectAxes(Vector(normal), out GeoVector ax, out GeoVector ay);
            // A missing or negative height is replaced by 1.
            if (height <= 0) height = 1.0;
            Text text = Text.Construct();
            // A style name not in the style table means no style, and the search falls straight
            // through to the configured font.
            TextStyle textStyle = style != null && document.TextStyles.Contains(style) ? document.TextStyles[style] : null;
            // a style that names no installed font gives the substitute font of the settings
            string font = DxfDwgSubstituteFontSetting.FindInstalledFontName(textStyle == null || string.IsNullOrWhiteSpace(textStyle.Filename) ? null : System.IO.Path.GetFileNameWithoutExtension(textStyle.Filename))
                ?? InstalledFontOf(textStyle) ?? DxfDwgSubstituteFontSetting.GetConfiguredFontName();
            // The text line direction is the rotation (in radians) in the OCS plane, and the glyph
            // direction is perpendicular to it. With rotation 0 and normal z, these are the x and
            // y axes.
            GeoVector line = Math.Cos(rotation) * ax + Math.Sin(rotation) * ay, glyph = -Math.Sin(rotation) * ax + Math.Cos(rotation) * ay;
            // The width factor stretches only the line direction; zero or negative factors count
            // as 1.
            line.Length = height * (widthFactor > 0 ? widthFactor : 1.0);
            glyph.Length = height;
            // The text starts at the left baseline, and the callers then set the alignment from
            // the entity.
            text.Set(line, glyph, Ocs(location, normal), font, value ?? string.Empty, System.Drawing.FontStyle.Regular, Text.AlignMode.Baseline, Text.LineAlignMode.Left);
            return text;
        }

        /// <summary>An Aligned text (its height scaled alike) or a Fit text stretched to run from its first point to its second.</summary>
        private static void FitBetween(Text text, GeoPoint first, GeoPoint second, bool aligned)
        {
            // Returns without change when the two points coincide or the text has no length.
            double length = text.Length;
            if ((second | first) < Precision.eps || length <= 0) return;
            double f = (second | first) / length;
            // For a text 10 long between points 20 apart, f = 2. The line direction doubles along
            // first→second, and only Aligned text doubles its glyph height as well.
            text.SetDirections(f * text.LineDirection.Length * (second - first).Normalized, aligned ? f * text.GlyphDirection : text.GlyphDirection);
        }

        /// <summary>The installed family of a style: the family its extended data names (ACAD, first 1000), else the family
        /// of its font file (group 3) found in the font folders; null if neither is installed. Looked up once a style.</summary>
        private string InstalledFontOf(TextStyle style)
        {
            if (style == null) return null;
            // A cached result, including a cached null, is returned without searching again.
            if (styleFonts.TryGetValue(style, out string font)) return font;
            if (style.ExtendedData.TryGet("ACAD", out ExtendedData data) && data.Records.OfType<ExtendedDataString>().FirstOrDefault() is ExtendedDataString family)
                font = DxfDwgSubstituteFontSetting.FindInstalledFontName(family.Value);
            // Only the file name of the style's font file is used; any directory part is ignored.
            string name = System.IO.Path.GetFileName(style.Filename ?? string.Empty);
            // The folders are searched only when the extended data found no family and a file name
            // exists. Missing folders are skipped, and the first file in any subfolder whose name
            // matches case-insensitively wins.
            string file = font != null || name.Length == 0 ? null
                : new[] { Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "/usr/share/fonts", "/usr/local/share/fonts",
                    // the user's own fonts (Linux, and Windows for fonts installed without administrator rights)
                    System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "fonts"),
                    System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "Windows", "Fonts") }.Where(Directory.Exists)
                    .SelectMany(folder => Directory.EnumerateFiles(folder, "*", SearchOption.AllDirectories)).FirstOrDefault(f => string.Equals(System.IO.Path.GetFileName(f), name, StringComparison.OrdinalIgnoreCase));
            if (file != null)
            {
                // Loads the file into a private collection just to read its family name, which
                // must then resolve to an installed font.
                using (System.Drawing.Text.PrivateFontCollection fonts = new System.Drawing.Text.PrivateFontCollection())
                {
                    fonts.AddFontFile(file);
                    font = fonts.Families.Length == 0 ? null : DxfDwgSubstituteFontSetting.FindInstalledFontName(fonts.Families[0].Name);
                }
            }
            // Stores the result, null included, before returning it.
            return styleFonts[style] = font;
        }

        /// <summary>The text of an MTEXT without its formatting codes (paragraphs become line breaks).</summary>
        private static string PlainText(string value)
        {
            if (string.IsNullOrEmpty(value)) return string.Empty;
            // \P is replaced first, because the general code pattern below would otherwise delete
            // it along with the text that follows it.
            string res = value.Replace("\\P", "\n");
            // underline, overline and strike-through switch without a ';'; a stacked text keeps its parts
            res = System.Text.RegularExpressions.Regex.Replace(res, @"\\[LlOoKk]", string.Empty);
            // Runs before the general pattern, which would delete the whole stack. For example,
            // "\S1/2;" becomes "1/2".
            res = System.Text.RegularExpressions.Regex.Replace(res, @"\\S([^;]*);", "$1");
            // Removes codes with a parameter up to ';', such as "\H2.5x;" or "\fArial|b0;".
            res = System.Text.RegularExpressions.Regex.Replace(res, @"\\[A-Za-z][^;\\{}]*;", string.Empty);
            // Braces that group formatting are removed last, after the codes inside them.
            return res.Replace("{", string.Empty).Replace("}", string.Empty);
        }

        private IGeoObject DimensionOf(Cad.Dimension d)
        {
            Dimension dimension = Dimension.Construct();
            // Every dimension gets the project's current style, whatever style the file names.
            dimension.DimensionStyle = project.DimensionStyleList.Current;
            switch (d.DimensionType)
            {
                case Cad.DimensionType.Linear:
                case Cad.DimensionType.Aligned:
                    {
                        GeoPoint p0 = Point(d.FirstPoint), p1 = Point(d.SecondPoint);
                        bool aligned = d.DimensionType == Cad.DimensionType.Aligned;
                        // An aligned dimension needs distinct points to define its direction; a
                        // linear one takes its direction from the rotation.
                        if (aligned && (p1 | p0) < Precision.eps) return null;
                        dimension.DimType = aligned ? Dimension.EDimType.DimParallel : Dimension.EDimType.DimLinear;
                        dimension.DimLineDirection = aligned ? (p1 - p0).Normalized : new GeoVector(Math.Cos(d.Rotation), Math.Sin(d.Rotation), 0);
                        dimension.AddPoint(p0);
                        dimension.AddPoint(p1);
                        // The definition point fixes where the dimension line runs.
                        dimension.DimLineRef = Point(d.DefinitionPoint);
                        break;
                    }
                case Cad.DimensionType.Radius:
                case Cad.DimensionType.Diameter:
                    {
                        GeoPoint a = Point(d.DefinitionPoint), b = Point(d.CurvePoint);
                        bool radius = d.DimensionType == Cad.DimensionType.Radius;
                        dimension.DimType = radius ? Dimension.EDimType.DimRadius : Dimension.EDimType.DimDiameter;
                        dimension.AddPoint(radius ? a : new GeoPoint(a, b));
                        // A radius dimension measures from the centre to the curve point, and a
                        // diameter takes half the distance between the two points.
                        dimension.Radius = radius ? (b | a) : (b | a) / 2;
                        dimension.DimLineRef = Point(d.TextMiddlePoint);
                        break;
                    }
                case Cad.DimensionType.Angular3Point:
                    {
                        // the vertex (15), the legs through 13 and 14 and the arc through 10: the program measures the
                        // counter-clockwise sweep from its first leg to its second, so the legs go in the order whose sweep holds the arc
                        GeoPoint vertex = Point(d.CurvePoint), a = Point(d.FirstPoint), b = Point(d.SecondPoint), place = Point(d.DefinitionPoint);
                        // A leg point that lies on the vertex gives no direction, so the dimension
                        // is dropped.
                        if ((a | vertex) < Precision.eps || (b | vertex) < Precision.eps) return null;
                        dimension.Normal = Vector(d.Normal);
                        dimension.SetAngleLegs(vertex, a, b, place);
                        break;
                    }
                case Cad.DimensionType.Angular:
                    {
                        // the lines 13-14 and 15-10 meet at the vertex; each leg runs along its line to the side of the arc's point (16)
                        GeoPoint s1 = Point(d.FirstPoint), s2 = Point(d.CurvePoint), place = Point(d.ArcPoint);
                        GeoVector u1 = Point(d.SecondPoint) - s1, u2 = Point(d.DefinitionPoint) - s2;
                        GeoPoint vertex = Geometry.IntersectLL(s1, u1, s2, u2);
                        // Parallel lines have no intersection, so the dimension is dropped.
                        if (!vertex.IsValid) return null;
                        GeoVector2D side = Geometry.Dir2D(u1, u2, place - vertex);
                        dimension.Normal = Vector(d.Normal);
                        // Each leg direction is reversed where the matching component of side is
                        // negative, which turns the legs toward the arc point.
                        dimension.SetAngleLegs(vertex, vertex + (side.x < 0 ? -u1 : u1), vertex + (side.y < 0 ? -u2 : u2), place);
                        break;
                    }
                case Cad.DimensionType.Ordinate:
                    {
                        // the distance of the feature (13) from the origin (10) along x or y, its dimension line through the leader's end (14)
                        dimension.DimType = Dimension.EDimType.DimCoord;
                        dimension.DimLineDirection = d.IsOrdinateTypeX ? GeoVector.XAxis : GeoVector.YAxis;
                        // The origin is added first and the feature point second.
                        dimension.AddPoint(Point(d.DefinitionPoint));
                        dimension.AddPoint(Point(d.FirstPoint));
                        dimension.DimLineRef = Point(d.SecondPoint);
                        break;
                    }
                default:
                    return null;
            }
            // "<>" stands for the measured value, so only other, non-empty texts replace the text.
            if (!string.IsNullOrEmpty(d.Text) && d.Text != "<>") dimension.SetDimText(0, d.Text);
            return dimension;
        }

        private IGeoObject HatchOf(Cad.Hatch h)
        {
            // Null means the hatch has no usable boundary.
            if (h == null || h.Paths.Count == 0) return null;
            GeoVector n = Vector(h.Normal);
            if (n.IsNullVector()) n = GeoVector.ZAxis;
            ObjectAxes(n, out GeoVector ax, out GeoVector ay);
            // The hatch plane lies at the elevation along the unit normal and is spanned by the
            // OCS axes.
            Plane plane = new Plane(GeoPoint.Origin + h.Elevation * n.Normalized, ax, ay);
            List<Border> outer = new List<Border>(), holes = new List<Border>();
            foreach (Cad.Hatch.BoundaryPath path in h.Paths)
            {
                // Each path is read as its vertices with bulges, always closed.
                ICurve2D[] segments = Bulged(path.Vertices, true);
                // A boundary needs three segments, or only two when one is an arc. Two half
                // circles, for example, make a closed boundary.
                if (segments.Length < (segments.Any(c => c is Arc2D) ? 2 : 3)) continue;
                Border border = new Border(segments);
                (path.IsOuter ? outer : holes).Add(border);
            }
            // When no path is flagged as outer, the first hole takes its place.
            if (outer.Count == 0 && holes.Count > 0) { outer.Add(holes[0]); holes.RemoveAt(0); }
            if (outer.Count == 0) return null;
            // A single outer border takes every hole. With several, each outer border takes the
            // holes whose start point lies inside it.
            SimpleShape[] shapes = outer.Select((o, i) => new SimpleShape(o, holes.Where(x => i == 0 && outer.Count == 1 || o.GetPosition(x.StartPoint) == Border.Position.Inside).ToArray())).ToArray();
            Hatch hatch = Hatch.Construct();
            hatch.Plane = plane;
            hatch.CompoundShape = new CompoundShape(shapes);
            hatch.HatchStyle = HatchStyleOf(h);
            return hatch;
        }

        private HatchStyle HatchStyleOf(Cad.Hatch h)
        {
            HatchStyle found = null;
            // Takes the first match: any solid style for a solid hatch, otherwise a style with the
            // same name in any case.
            for (int i = 0; i < project.HatchStyleList.Count; i++)
            {
                HatchStyle style = project.HatchStyleList[i];
                if (h.IsSolid ? style is HatchStyleSolid : string.Equals(style.Name, h.PatternName, StringComparison.OrdinalIgnoreCase)) { found = style; break; }
            }
            if (found != null) return found;
            // a pattern the project does not know is drawn with the lines of its first pattern line (at its angle and
            // spacing, the offset across the lines), else solid, under its own name
            Cad.Hatch.PatternLine line = h.IsSolid ? null : h.PatternLines.FirstOrDefault();
            // The spacing is the offset's component across the lines. At 45° with offset (0,1) it
            // is about 0.707, and at 0° with offset (0.5,3) it is 3.
            double spacing = line == null ? 0 : Math.Abs(-Math.Sin(line.Angle) * line.Offset.X + Math.Cos(line.Angle) * line.Offset.Y);
            // No pattern line, or a spacing of eps or less, gives a solid style.
            HatchStyle res = spacing > Precision.eps ? new HatchStyleTripleLines() : (HatchStyle)new HatchStyleSolid();
            if (res is HatchStyleTripleLines lines)
            {
                lines.Init(project);
                lines.LineCount = 1;
                lines.InnerDistance = 0;
                lines.GroupDistance = spacing;
                lines.LineAngle = new Angle(line.Angle);
            }
            res.Name = h.IsSolid ? "SOLID" : h.PatternName;
            // The new style is added under its name, so later hatches with the same pattern find
            // it in the search above.
            project.HatchStyleList.Add(res);
            return res;
        }

        private IGeoObject ReferenceOf(Cad.Insert insert)
        {
            // Inserts of unknown or skipped blocks give no object.
            if (insert.Block == null || !blocks.TryGetValue(insert.Block, out Block block)) return null;
            BlockRef reference = BlockRef.Construct(block);
            // Applied right to left: the block's reference point moves to the origin, then scale,
            // rotation about z (in radians), and translation to the insertion point. A reference
            // point of (1,1), scale 2 and an insertion point of (10,0) take block point (2,1) to
            // (12,0).
            reference.Insertion = ModOp.Translate(Point(insert.InsertPoint) - GeoPoint.Origin) * ModOp.Rotate(GeoVector.ZAxis, new SweepAngle(insert.Rotation))
                * ModOp.Scale(insert.XScale, insert.YScale, insert.ZScale) * ModOp.Translate(GeoPoint.Origin - block.RefPoint);
            for (int i = 0; i < reference.BlockAttributes.Count; i++)
            {
                // Matches the insert's attributes to the block's attributes by tag,
                // case-insensitively. The first match wins, and an attribute with no match keeps
                // its default value.
                Cad.AttributeEntity attribute = insert.Attributes.OfType<Cad.AttributeEntity>().FirstOrDefault(a => string.Equals(a.Tag, reference.BlockAttributes[i].Tag, StringComparison.OrdinalIgnoreCase));
                if (attribute != null) reference.SetAttributeValue(i, attribute.Value);
            }
            if (insert.Block.Source.EvaluationGraph != null) AcadSharpDynamicBlocks.RestoreNameOnlyReference(insert, reference);
            return reference;
        }
    }
}
