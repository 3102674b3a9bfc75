/*
 * Builds an ACadSharp DXF document from a project and writes it to a file. CreateDocument fills
 * the document's tables in a fixed order: line types, layers, block records and then the entities
 * of the active model. ToEntities turns each geometric object into zero or more entities, and
 * Common attaches its layer, colour, weight, line type and extended data. Layers, line types and
 * block records are created on first use and then looked up by name, or by block in the case of
 * block records. The block cache and the anonymous-name counter persist across calls on the same
 * instance.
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
using RalveLin.GeoObject;
using RalveLin.Shapes;
using Cad = ACadSharp.Entities;
using Color = ACadSharp.Color;
using Layer = ACadSharp.Tables.Layer;

namespace RalveLin.DXF
{
    /// <summary>
    /// Writes projects as DXF files (on the ACadSharp document model).
    /// </summary>
    public class Export
    {
        /// <summary>
        /// The document that is currently being built; every helper that looks up or adds tables
        /// reads it.
        /// </summary>
        private CadDocument document;
        private Project project;
        /// <summary>
        /// Each project block maps to the one record made for it, so shared blocks and nested
        /// references are written only once.
        /// </summary>
        private readonly Dictionary<Block, BlockRecord> blocks = new Dictionary<Block, BlockRecord>();
        /// <summary>
        /// Running counter behind the "*D" and "*U" anonymous block names, so the names come out as
        /// *D1, *U2 and so on.
        /// </summary>
        private int anonymous;

        /// <summary>
        /// Writes the objects of the active model of <paramref name="project"/> as the DXF file of a sheet metal
        /// flat pattern; coordinates are in <paramref name="unit"/>, which is written as the drawing unit.
        /// A ".dwg" file name is refused (DWG is not written by this build).
        /// </summary>
        public void WriteFlatPatternFile(Project project, string fileName, Model.Units unit)
        {
            // When the extension is ".dwg" in any letter case, no document is built and nothing
            // further happens here.
            if (string.Equals(System.IO.Path.GetExtension(fileName), ".dwg", StringComparison.OrdinalIgnoreCase))
            {
                DwgWriter.Write(fileName, null);
                return;
            }
            CadDocument doc = CreateDocument(project, unit);
            // The file is created or overwritten before the document is written to it.
            using (FileStream stream = File.Create(fileName)) AcadSharpDxfDynamicData.Write(doc, stream, true);
        }

        /// <summary>
        /// The DXF document of the project: its layers, line patterns, blocks and the objects of the active model.
        /// </summary>
        internal CadDocument CreateDocument(Project project, Model.Units unit)
        {
            this.project = project;
            document = new CadDocument();
            // Sets the DXF unit codes: $INSUNITS 1 means inches and 4 means millimetres, while
            // $MEASUREMENT 0 means imperial and 1 means metric.
            document.Header["$INSUNITS"] = unit == Model.Units.Inches ? 1 : 4;
            document.Header["$MEASUREMENT"] = unit == Model.Units.Inches ? 0 : 1;
            // Tables are filled before any entity, so named line types and layers exist even when
            // no entity uses them.
            foreach (LinePattern pattern in project.LinePatternList) LineTypeName(pattern);
            foreach (Attribute.Layer layer in project.LayerList) LayerOf(layer);
            foreach (IGeoObject go in project.SymbolList) if (go is Block block) RecordOf(block);
            // Blocks were already recorded, so inserts in the model find their records in the
            // cache.
            foreach (IGeoObject go in project.GetActiveModel()) Add(go, document.ModelSpace);
            return document;
        }

        private Layer LayerOf(Attribute.Layer layer)
        {
            // Objects without a layer go to layer "0", which every DXF document has.
            if (layer == null) return document.Layers["0"];
            string name = Clean(layer.Name);
            // A second project layer whose name cleans to the same string shares the first one's
            // DXF layer.
            if (document.Layers.Contains(name)) return document.Layers[name];
            // A layer cannot take ByLayer or ByBlock, so it falls back to index 7. A layer with no
            // width gets weight -3, the DXF default, and the locked state sets flag 4.
            Layer res = new Layer(name)
            {
                Color = ColorOf(layer.ColorDef) is Color c && !c.IsByLayer && !c.IsByBlock ? c : new Color(7),
                LineTypeName = layer.LinePattern == null || layer.LinePattern.Solid ? "Continuous" : LineTypeName(layer.LinePattern),
                LineWeight = layer.LineWidth == null ? (short)-3 : Weight(layer.LineWidth),
                Flags = (short)(layer.Locked ? 4 : 0)
            };
            document.Layers.Add(res);
            return res;
        }

        private static string Clean(string name)
        {
            // Empty or blank names become "0". Each listed character that DXF table names refuse
            // becomes '_', so "A/B" turns into "A_B".
            if (string.IsNullOrWhiteSpace(name)) return "0";
            foreach (char c in "<>/\\\":;?*|=`") name = name.Replace(c, '_');
            return name.Trim();
        }

        private static short Weight(LineWidth width)
        {
            if (width == null || LineWidth.IsByLayer(width)) return -1;
            // The width is given in hundredths, so 0.25 becomes 25; a ByLayer width or a null
            // width gives -1.
            return (short)Math.Round(width.Width * 100.0);
        }

        private string LineTypeName(LinePattern pattern)
        {
            // Solid patterns map to the built-in "Continuous" type, and all other patterns create
            // a named type only on first use.
            if (pattern == null || LinePattern.IsByLayer(pattern)) return "ByLayer";
            if (pattern.Solid) return "Continuous";
            string name = Clean(pattern.Name);
            if (!document.LineTypes.Contains(name))
            {
                LineType lt = new LineType(name) { Description = pattern.Name };
                double[] dashes = pattern.Pattern;
                // the pattern holds dash and gap lengths by turns; DXF writes gaps negative
                for (int i = 0; i < dashes.Length; i++) lt.Segments.Add(i % 2 == 0 ? Math.Abs(dashes[i]) : -Math.Abs(dashes[i]));
                document.LineTypes.Add(lt);
            }
            return name;
        }

        /// <summary>The DXF colour: by layer for no colour, by block for the parent's colour, else the colour index
        /// of the seven basic colours or the true colour.</summary>
        internal static Color ColorOf(ColorDef color)
        {
            // A null colour is written as ByLayer, like an explicit layer colour.
            if (color == null || color.Source == ColorDef.ColorSource.fromLayer) return Color.ByLayer;
            if (color.Source == ColorDef.ColorSource.fromParent) return Color.ByBlock;
            System.Drawing.Color c = color.Color;
            // The CAD foreground colour is written as index 7 whatever its RGB value.
            if (color.IsCadForegroundColor) return new Color(7);
            // An exact RGB match in the importer's basic colour table is written as that index,
            // but only for a match above index 0.
            int index = Array.FindIndex(Import.BasicColors, b => b.R == c.R && b.G == c.G && b.B == c.B);
            if (index > 0) return new Color((short)index);
            // Any other colour is written as a true colour that also carries index 7.
            return new Color(c.R, c.G, c.B) { Index = 7 };
        }

        private static XYZ P(GeoPoint p) => new XYZ(p.x, p.y, p.z);
        private static XYZ V(GeoVector v) => new XYZ(v.x, v.y, v.z);

        private BlockRecord RecordOf(Block block, string anonymousName = null)
        {
            // Cached records are returned as they are, so the anonymousName of a repeated block is
            // ignored.
            if (blocks.TryGetValue(block, out BlockRecord res)) return res;
            string name = anonymousName ?? Clean(string.IsNullOrEmpty(block.Name) ? "Block" : block.Name);
            // Appends _2, _3 and so on to the cleaned block name until the record name is not yet
            // taken.
            for (int i = 2; document.BlockRecords.Contains(name); i++) name = Clean(block.Name) + "_" + i;
            res = new BlockRecord(name) { BasePoint = P(block.RefPoint) };
            // The record is cached before its children are added, so a child that refers back to
            // this block finds the record and does not recurse without end.
            blocks[block] = res;
            foreach (IGeoObject child in block.Children) Add(child, res);
            foreach (BlockAttributeDefinition definition in block.AttributeDefinitions)
            {
                // definitions that are not among the children (as attribute texts) get their own ATTDEF
                if (block.Children.OfType<Text>().Any(t => t.IsBlockAttributeDefinition && t.CreateBlockAttributeDefinition().Tag == definition.Tag)) continue;
                // Definitions that are written separately sit at the block's reference point,
                // unless a text template is given. The value is set again after SetText because
                // SetText overwrites it with the template's text.
                Cad.AttributeDefinition d = new Cad.AttributeDefinition { Tag = definition.Tag, Prompt = definition.Prompt, Value = definition.DefaultValue, Flags = (short)definition.Flags, InsertPoint = P(block.RefPoint) };
                if (definition.TextTemplate != null) SetText(d, definition.TextTemplate);
                d.Value = definition.DefaultValue;
                res.Entities.Add(d);
            }
            // The record enters the document only after its entities, including those of nested
            // blocks, which are added first.
            document.BlockRecords.Add(res);
            return res;
        }

        private void Common(IGeoObject go, Cad.Entity e)
        {
            // Properties the object does not have keep ACadSharp's defaults.
            e.Layer = LayerOf(go.Layer);
            if (go is IColorDef c) e.Color = ColorOf(c.ColorDef);
            if (go is ILineWidth w) e.LineWeight = Weight(w.LineWidth);
            if (go is ILinePattern p) e.LineTypeName = LineTypeName(p.LinePattern);
            // Only user data items of type ExtendedEntityData that name an application are
            // exported. Their AppId entries are created on demand.
            foreach (string key in go.UserData.AllItems)
            {
                if (!(go.UserData[key] is ExtendedEntityData data) || string.IsNullOrEmpty(data.ApplicationName)) continue;
                AppId app = document.AppIds.Contains(data.ApplicationName) ? document.AppIds[data.ApplicationName] : null;
                if (app == null) document.AppIds.Add(app = new AppId(data.ApplicationName));
                // An entity takes at most one extended data block per application, and the first
                // matching item wins. Records whose group code Record does not handle are left
                // out.
                if (!e.ExtendedData.TryGet(app.Name, out _)) e.ExtendedData.Add(app, new ExtendedData(data.Data.Select(Record).Where(r => r != null)));
            }
        }

        private static ExtendedDataRecord Record(KeyValuePair<int, object> item)
        {
            object v = item.Value;
            switch (item.Key)
            {
                case 1000: return new ExtendedDataString(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
                // Group 1002 holds braces: "}" closes a list, and any other value opens one.
                case 1002: return new ExtendedDataControlString(Convert.ToString(v) == "}");
                case 1003: return new ExtendedDataLayer(Convert.ToString(v));
                case 1004: return new ExtendedDataBinaryChunk(v as byte[] ?? new byte[0]);
                // A handle is read as a hexadecimal string, so "1F" becomes 31.
                case 1005: return new ExtendedDataHandle(ulong.Parse(Convert.ToString(v), System.Globalization.NumberStyles.HexNumber));
                case 1010: case 1011: case 1012: case 1013:
                    {
                        double[] t = v as double[];
                        if (t == null && v is GeoPoint gp) t = new[] { gp.x, gp.y, gp.z };
                        if (t == null && v is GeoVector gv) t = new[] { gv.x, gv.y, gv.z };
                        // Coordinate groups accept a double array, a GeoPoint or a GeoVector.
                        // Arrays shorter than three are dropped.
                        return t == null || t.Length < 3 ? null : new ExtendedDataCoordinate(item.Key, new XYZ(t[0], t[1], t[2]));
                    }
                case 1040: case 1041: case 1042: return new ExtendedDataReal(item.Key, Convert.ToDouble(v));
                case 1070: return new ExtendedDataInteger16(Convert.ToInt16(v));
                case 1071: return new ExtendedDataInteger32(Convert.ToInt32(v));
            }
            return null;
        }

        private void Add(IGeoObject go, BlockRecord owner)
        {
            foreach (Cad.Entity e in ToEntities(go))
            {
                // Entities that are attribute entities but not attribute definitions are skipped
                // here; the only ones made are the ATTRIBs that InsertEntity attaches to its
                // insert.
                if (!(e is Cad.AttributeEntity) || e is Cad.AttributeDefinition) owner.Entities.Add(e);
            }
        }

        /// <summary>The DXF entities of one object (none for solids, shells and faces, which DXF does not hold here).</summary>
        private IEnumerable<Cad.Entity> ToEntities(IGeoObject go)
        {
            Cad.Entity e = null;
            switch (go)
            {
                case GeoObject.Line line:
                    e = new Cad.Line { StartPoint = P(line.StartPoint), EndPoint = P(line.EndPoint) };
                    break;
                case GeoObject.Point point:
                    e = new Cad.Point { Location = P(point.Location) };
                    break;
                case GeoObject.Ellipse ellipse:
                    e = EllipseEntity(ellipse);
                    break;
                case GeoObject.Polyline polyline:
                    e = PolylineEntity(polyline.Vertices, polyline.IsClosed);
                    break;
                case BSpline spline:
                    e = SplineEntity(spline);
                    break;
                case Text text when !text.IsBlockAttributeDefinition && text.TextString.Contains('\n'):
                    {
                        // texts of more than one line go out as MTEXT (its paragraphs are "\P")
                        Cad.TextEntity t = new Cad.TextEntity();
                        SetText(t, text);
                        // The attachment point counts row by row from 1, top to bottom, with three
                        // per row. For example, centre alignment (row 1) with a line alignment
                        // value of 2 gives 1*3+2+1 = 6.
                        int row = text.Alignment == Text.AlignMode.Top ? 0 : text.Alignment == Text.AlignMode.Center ? 1 : 2;
                        e = new Cad.MText
                        {
                            Value = text.TextString.Replace("\r\n", "\n").Replace("\n", "\\P"), InsertPoint = t.InsertPoint, Height = t.Height, Rotation = t.Rotation,
                            AttachmentPoint = (short)(row * 3 + (int)text.LineAlignment + 1)
                        };
                        break;
                    }
                case Text text:
                    {
                        // Attribute texts become ATTDEFs that carry the tag, prompt, default value
                        // and flags of their definition.
                        Cad.TextEntity t = text.IsBlockAttributeDefinition ? new Cad.AttributeDefinition() : new Cad.TextEntity();
                        SetText(t, text);
                        if (t is Cad.AttributeDefinition d)
                        {
                            BlockAttributeDefinition definition = text.CreateBlockAttributeDefinition();
                            d.Tag = definition.Tag; d.Prompt = definition.Prompt; d.Value = definition.DefaultValue; d.Flags = (short)definition.Flags;
                        }
                        e = t;
                        break;
                    }
                case Dimension dimension:
                    {
                        // each DIMENSION gets the anonymous block of its drawn geometry (the first holds the whole dimension)
                        GeoObjectList drawn = dimension.Decompose();
                        foreach (Cad.Dimension d in DimensionEntities(dimension))
                        {
                            // Only the first DIMENSION gets the decomposed geometry, because drawn
                            // is cleared afterwards; later ones get empty blocks.
                            BlockRecord geometry = new BlockRecord("*D" + ++anonymous);
                            if (drawn != null) foreach (IGeoObject part in drawn) Add(part, geometry);
                            drawn = null;
                            document.BlockRecords.Add(geometry);
                            d.Block = geometry;
                            Common(go, d);
                            yield return d;
                        }
                        yield break;
                    }
                case Hatch hatch:
                    e = HatchEntity(hatch);
                    break;
                case BlockRef reference:
                    e = InsertEntity(reference);
                    break;
                case GeoObject.Path path:
                    foreach (IGeoObject child in path.SubCurves.OfType<IGeoObject>())
                    {
                        // Sub-curves without their own layer or colour take the path's layer or
                        // colour before conversion. The path's child objects are changed by this.
                        if (child.Layer == null) child.Layer = go.Layer;
                        if (child is IColorDef cc && cc.ColorDef == null && go is IColorDef pc) cc.ColorDef = pc.ColorDef;
                        foreach (Cad.Entity c in ToEntities(child)) yield return c;
                    }
                    yield break;
                case Block block:
                    foreach (IGeoObject child in block.Children) foreach (Cad.Entity c in ToEntities(child)) yield return c;
                    yield break;
            }
            if (e == null) yield break;
            Common(go, e);
            yield return e;
        }

        /// <summary>
        /// True only for a normal along +z, within 1e-10.
        /// </summary>
        private static bool IsZ(GeoVector n) => Math.Abs(n.x) < 1e-10 && Math.Abs(n.y) < 1e-10 && n.z > 0;

        private static Cad.Entity EllipseEntity(GeoObject.Ellipse ellipse)
        {
            bool full = !ellipse.IsArc;
            // A circle becomes a CIRCLE or an ARC when its normal is +z. A full circle with a -z
            // normal also becomes a CIRCLE, because the direction of a full circle does not
            // matter. Other circles and arcs go on as ELLIPSE.
            if (ellipse.IsCircle && IsZ(ellipse.Normal) || ellipse.IsCircle && Math.Abs(ellipse.Normal.z + 1) < 1e-10 && full)
            {
                if (full) return new Cad.Circle { Center = P(ellipse.Center), Radius = ellipse.Radius };
                // DXF arcs run counterclockwise around +z
                GeoPoint from = ellipse.SweepParameter > 0 ? ellipse.StartPoint : ellipse.EndPoint;
                GeoPoint to = ellipse.SweepParameter > 0 ? ellipse.EndPoint : ellipse.StartPoint;
                GeoPoint c = ellipse.Center;
                // The angles are in radians from Atan2, measured from the centre to the start and
                // end points.
                return new Cad.Arc { Center = P(c), Radius = ellipse.Radius, StartAngle = Math.Atan2(from.y - c.y, from.x - c.x), EndAngle = Math.Atan2(to.y - c.y, to.x - c.x) };
            }
            GeoVector major = ellipse.MajorAxis, minor = ellipse.MinorAxis;
            double start = ellipse.StartParameter, sweep = ellipse.SweepParameter;
            // When the minor axis is longer, the old minor axis becomes the major one and the
            // negated old major axis becomes the minor one, so parameter t on the new axes is t +
            // π/2 on the old ones.
            if (minor.Length > major.Length)
            {
                // DXF wants the longer axis as the major one: turn the parameters by a quarter
                GeoVector m = major;
                major = minor;
                minor = -1.0 * m;
                start -= Math.PI / 2;
            }
            // Negative sweeps are turned into positive ones; for example, a start of 1 with a
            // sweep of -0.5 becomes a start of 0.5 with a sweep of 0.5.
            if (sweep < 0) { start += sweep; sweep = -sweep; }
            return new Cad.Ellipse
            {
                Center = P(ellipse.Center), MajorAxisEndPoint = V(major), Normal = V((major ^ minor).Normalized), RadiusRatio = minor.Length / major.Length,
                StartParameter = full ? 0 : start, EndParameter = full ? 2 * Math.PI : start + sweep
            };
        }

        private static Cad.Entity PolylineEntity(GeoPoint[] vertices, bool closed)
        {
            // If every vertex has the same z, the shape becomes an LWPOLYLINE at that elevation;
            // otherwise it becomes a 3D POLYLINE. An empty array takes the first branch with
            // elevation 0.
            if (vertices.All(v => Math.Abs(v.z - vertices[0].z) < 1e-10))
            {
                Cad.LwPolyline res = new Cad.LwPolyline { IsClosed = closed, Elevation = vertices.Length > 0 ? vertices[0].z : 0 };
                foreach (GeoPoint v in vertices) res.Vertices.Add(new Cad.LwPolylineVertex { Location = new XY(v.x, v.y) });
                return res;
            }
            Cad.Polyline3D p3 = new Cad.Polyline3D { IsClosed = closed };
            p3.Vertices.AddRange(vertices.Select(P));
            return p3;
        }

        private static Cad.Entity SplineEntity(BSpline spline)
        {
            GeoPoint[] poles = spline.Poles;
            // Closed splines whose first and last poles differ are sampled 128 times over
            // 0..127/128. The closed flag supplies the last edge, so the start point is not
            // repeated.
            if (spline.IsClosed && poles.Length > 0 && (poles[0] | poles[poles.Length - 1]) > Precision.eps)
            {
                // a periodic spline goes out as the polyline of its points
                return PolylineEntity(Enumerable.Range(0, 128).Select(i => spline.PointAt(i / 128.0)).ToArray(), true);
            }
            // In DXF spline flags, 8 marks a planar spline and 4 marks a rational spline, the
            // latter set only when there are weights.
            Cad.Spline res = new Cad.Spline { Degree = spline.Degree, Flags = (short)(8 | (spline.HasWeights ? 4 : 0)) };
            double[] knots = spline.Knots;
            int[] multiplicities = spline.Multiplicities;
            // Distinct knots are expanded by their multiplicities; for example, knots {0,1} with
            // multiplicities {3,3} become 0,0,0,1,1,1.
            for (int i = 0; i < knots.Length; i++) for (int j = 0; j < multiplicities[i]; j++) res.Knots.Add(knots[i]);
            res.ControlPoints.AddRange(poles.Select(P));
            if (spline.HasWeights) res.Weights.AddRange(spline.Weights);
            return res;
        }

        private static void SetText(Cad.TextEntity t, Text text)
        {
            GeoVector line = text.LineDirection;
            t.Value = text.TextString;
            t.Height = text.TextSize;
            t.Rotation = Math.Atan2(line.y, line.x);
            // The width factor is the length of the line direction divided by the height; for
            // example, 5 / 2.5 gives 2. A zero or negative size keeps 1.
            t.WidthFactor = text.TextSize > 0 ? line.Length / text.TextSize : 1.0;
            t.HorizontalAlignment = (short)text.LineAlignment;
            t.VerticalAlignment = (short)text.Alignment;
            t.InsertPoint = P(text.Location);
            t.AlignmentPoint = P(text.Location);
        }

        private IEnumerable<Cad.Dimension> DimensionEntities(Dimension dimension)
        {
            string text = dimension.GetDimText(0) ?? string.Empty;
            switch (dimension.DimType)
            {
                case Dimension.EDimType.DimRadius:
                case Dimension.EDimType.DimDiameter:
                    {
                        if (dimension.PointCount < 1) yield break;
                        GeoPoint center = dimension.GetPoint(0);
                        // The direction runs from the centre towards the dimension line reference
                        // and falls back to +x if the two coincide.
                        GeoVector dir = dimension.DimLineRef - center;
                        dir = dir.IsNullVector() ? GeoVector.XAxis : dir.Normalized;
                        bool radius = dimension.DimType == Dimension.EDimType.DimRadius;
                        // For a radius, the definition point is the centre; for a diameter, it is
                        // the point opposite the curve point, one radius beyond the centre.
                        yield return new Cad.Dimension
                        {
                            DimensionType = radius ? Cad.DimensionType.Radius : Cad.DimensionType.Diameter,
                            DefinitionPoint = P(radius ? center : center - dimension.Radius * dir), CurvePoint = P(center + dimension.Radius * dir),
                            TextMiddlePoint = P(dimension.DimLineRef), Text = text
                        };
                        break;
                    }
                case Dimension.EDimType.DimLinear:
                case Dimension.EDimType.DimParallel:
                case Dimension.EDimType.DimPoints:
                    {
                        GeoVector dir = dimension.DimLineDirection.IsNullVector() ? GeoVector.XAxis : dimension.DimLineDirection.Normalized;
                        // A dimension with n points gives n-1 DIMENSIONs, one for each consecutive
                        // pair.
                        for (int i = 0; i + 1 < dimension.PointCount; i++)
                        {
                            GeoPoint p0 = dimension.GetPoint(i), p1 = dimension.GetPoint(i + 1);
                            // f0 and f1 are the feet of p0 and p1 on the dimension line through
                            // DimLineRef along dir. The text sits midway between them.
                            GeoPoint f0 = dimension.DimLineRef + ((p0 - dimension.DimLineRef) * dir) * dir;
                            GeoPoint f1 = dimension.DimLineRef + ((p1 - dimension.DimLineRef) * dir) * dir;
                            yield return new Cad.Dimension
                            {
                                DimensionType = dimension.DimType == Dimension.EDimType.DimParallel ? Cad.DimensionType.Aligned : Cad.DimensionType.Linear,
                                FirstPoint = P(p0), SecondPoint = P(p1), DefinitionPoint = P(f1), TextMiddlePoint = P(new GeoPoint(f0, f1)),
                                Rotation = Math.Atan2(dir.y, dir.x), Text = i == 0 ? text : dimension.GetDimText(i) ?? string.Empty
                            };
                        }
                        break;
                    }
            }
        }

        private Cad.Entity HatchEntity(Hatch hatch)
        {
            CompoundShape shape = hatch.CompoundShape;
            if (shape == null) return null;
            Plane plane = hatch.Plane;
            GeoVector n = plane.Normal;
            Import.ObjectAxes(n, out GeoVector ax, out GeoVector ay);
            // The elevation is the plane's distance from the origin along its normal, and the
            // vertices below are expressed in the object axes of that normal.
            Cad.Hatch res = new Cad.Hatch { Normal = V(n), Elevation = (plane.Location - GeoPoint.Origin) * n };
            HatchStyle style = hatch.HatchStyle;
            res.IsSolid = style == null || style is HatchStyleSolid;
            res.PatternName = res.IsSolid ? "SOLID" : Clean(style.Name);
            void AddBorder(Border border, bool outer)
            {
                Cad.Hatch.BoundaryPath path = new Cad.Hatch.BoundaryPath { IsOuter = outer };
                foreach (ICurve2D segment in border.Segments)
                {
                    // Each segment adds only its own start point, or 16 samples if it is not a
                    // line. The next segment supplies the end point, and the path closes back to
                    // its first vertex.
                    int steps = segment is Curve2D.Line2D ? 1 : 16;
                    for (int i = 0; i < steps; i++)
                    {
                        GeoPoint p = plane.ToGlobal(segment.PointAt((double)i / steps));
                        // Projects the global point onto the object axes ax and ay.
                        path.Vertices.Add(new Cad.LwPolylineVertex { Location = new XY(p.x * ax.x + p.y * ax.y + p.z * ax.z, p.x * ay.x + p.y * ay.y + p.z * ay.z) });
                    }
                }
                res.Paths.Add(path);
            }
            foreach (SimpleShape simple in shape.SimpleShapes)
            {
                AddBorder(simple.Outline, true);
                foreach (Border hole in simple.Holes) AddBorder(hole, false);
            }
            return res;
        }

        private Cad.Entity InsertEntity(BlockRef reference)
        {
            Block definition = reference.ReferencedBlock;
            if (definition == null) return null;
            // For a dynamic reference, the insert points to an anonymous "*U" block built from the
            // evaluated definition. The source definition is recorded too.
            AcadSharpDynamicBlockExport dynamic = reference.DynamicSourceDefinition != null ? AcadSharpDynamicBlockExport.TryCreate(reference.DynamicSourceDefinition, out _) : null;
            // the appearance of a dynamic block reference is an anonymous block ("*U")
            BlockRecord record = dynamic != null ? RecordOf(reference.EvaluatedDefinition, "*U" + ++anonymous) : RecordOf(definition);
            ModOp m = reference.Insertion;
            GeoVector x = m * GeoVector.XAxis, y = m * GeoVector.YAxis, z = m * GeoVector.ZAxis;
            // Rotation and scales come from the images of the unit axes. A negative determinant
            // flips the sign of YScale, which represents mirroring.
            Cad.Insert res = new Cad.Insert(record)
            {
                InsertPoint = P(m * definition.RefPoint), Rotation = Math.Atan2(x.y, x.x), XScale = x.Length,
                YScale = m.Determinant < 0 ? -y.Length : y.Length, ZScale = z.Length
            };
            foreach (BlockAttributeInstance attribute in reference.BlockAttributes)
            {
                Cad.AttributeEntity a = new Cad.AttributeEntity { Tag = attribute.Tag };
                if (attribute.TextTemplate != null)
                {
                    // Template texts are cloned and moved by the insertion, so the block's
                    // templates are not changed. Attributes without a template sit at the insert
                    // point.
                    Text placed = (Text)attribute.TextTemplate.Clone();
                    placed.Modify(m);
                    SetText(a, placed);
                }
                else a.InsertPoint = res.InsertPoint;
                a.Value = attribute.Value ?? string.Empty;
                a.Layer = LayerOf(reference.Layer);
                res.Attributes.Add(a);
            }
            if (dynamic != null)
            {
                // The source block is recorded and the insert gets its common properties before
                // the dynamic block state is attached to it.
                BlockRecord source = RecordOf(reference.DynamicSourceDefinition);
                Common(reference, res);
                dynamic.AttachState(document, source, res, reference);
            }
            return res;
        }
    }
}
