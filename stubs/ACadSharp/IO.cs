// Stands in for ACadSharp.IO.DxfWriter (ACadSharp is not served here): writes a CadDocument as DXF text
// (AutoCAD 2004 layout: HEADER, CLASSES, TABLES, BLOCKS, ENTITIES, OBJECTS) to a stream.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using ACadSharp.Entities;
using ACadSharp.Objects;
using ACadSharp.Tables;
using ACadSharp.XData;
using CSMath;

namespace ACadSharp.IO
{
    /// <summary>
    /// Options of the DXF writer.
    /// </summary>
    public class DxfWriterConfiguration
    {
        private readonly List<string> headerVariables = new List<string>();

        /// <summary>Whether the evaluation graphs of dynamic blocks are written.</summary>
        public bool WriteDynamicBlockData { get; set; }
        /// <summary>The header variables written besides the required ones.</summary>
        public IReadOnlyList<string> HeaderVariables
        {
            get { return headerVariables; }
        }
        /// <summary>
        /// Adds a header variable (e.g. "$DIMSCALE") to be written.
        /// </summary>
        public void AddHeaderVariable(string name)
        {
            if (!headerVariables.Contains(name)) headerVariables.Add(name);
        }
    }

    /// <summary>
    /// Writes a document as DXF text. Binary DXF is not written.
    /// </summary>
    public class DxfWriter : IDisposable
    {
        private readonly Stream stream;
        private readonly CadDocument document;
        private readonly bool binary;
        private readonly List<KeyValuePair<int, string>> body = new List<KeyValuePair<int, string>>();
        private ulong nextHandle;

        public DxfWriter(Stream stream, CadDocument document, bool binary)
        {
            this.stream = stream ?? throw new ArgumentNullException(nameof(stream));
            this.document = document ?? throw new ArgumentNullException(nameof(document));
            this.binary = binary;
        }
        public DxfWriterConfiguration Configuration { get; } = new DxfWriterConfiguration();

        /// <summary>
        /// Writes the document to the stream.
        /// </summary>
        public void Write()
        {
            // Binary output is refused in this stub with NotSupportedException, unlike ACadSharp,
            // whose DxfWriter writes binary DXF when binary is true.
            if (binary) throw new NotSupportedException("Binary DXF is not written; write DXF text.");
            nextHandle = document.HandleSeed;
            WriteClasses();
            WriteTables();
            WriteBlocks();
            Add(0, "SECTION"); Add(2, "ENTITIES");
            foreach (Entity e in document.ModelSpace.Entities) WriteEntity(e);
            Add(0, "ENDSEC");
            WriteObjects();
            Add(0, "EOF");
            using (StreamWriter w = new StreamWriter(stream, new UTF8Encoding(false), 4096, true))
            {
                w.NewLine = "\r\n";
                List<KeyValuePair<int, string>> header = new List<KeyValuePair<int, string>>();
                void H(int code, string value) { header.Add(new KeyValuePair<int, string>(code, value)); }
                H(0, "SECTION"); H(2, "HEADER");
                // The version is fixed to AC1018 in this stub whatever the document's header says,
                // unlike ACadSharp, which writes the version held by the document.
                H(9, "$ACADVER"); H(1, "AC1018");
                H(9, "$DWGCODEPAGE"); H(3, "ANSI_1252");
                H(9, "$HANDSEED"); H(5, nextHandle.ToString("X", CultureInfo.InvariantCulture));
                foreach (string name in document.Header.Keys.Concat(Configuration.HeaderVariables).Distinct(StringComparer.OrdinalIgnoreCase))
                {
                    if (name == "$ACADVER" || name == "$HANDSEED" || name == "$DWGCODEPAGE") continue;
                    object value = document.Header.TryGetValue(name, out object v) ? v : (name == "$DIMSCALE" ? 1.0 : (object)null);
                    if (value == null) continue;
                    H(9, name);
                    if (value is double d) H(40, Num(d));
                    else if (value is short || value is int) H(70, Convert.ToString(value, CultureInfo.InvariantCulture));
                    else H(1, value.ToString());
                }
                H(0, "ENDSEC");
                foreach (KeyValuePair<int, string> pair in header.Concat(body))
                {
                    w.WriteLine(pair.Key.ToString(CultureInfo.InvariantCulture).PadLeft(3));
                    w.WriteLine(pair.Value);
                }
            }
        }

        public void Dispose()
        {
            stream.Flush();
        }

        private static string Num(double d)
        {
            return d.ToString("R", CultureInfo.InvariantCulture);
        }
        private static string Hex(ulong h)
        {
            return h.ToString("X", CultureInfo.InvariantCulture);
        }
        private static double Degrees(double radians)
        {
            return radians * 180.0 / Math.PI;
        }
        private void Add(int code, string value)
        {
            body.Add(new KeyValuePair<int, string>(code, Escape(value ?? string.Empty)));
        }
        /// <summary>Control characters (a line break would break the group pairs) in DXF's caret form: "^J" for a
        /// line feed, "^ " for a caret.</summary>
        internal static string Escape(string value)
        {
            if (value.All(c => c >= ' ')) return value;
            StringBuilder sb = new StringBuilder();
            foreach (char c in value)
            {
                if (c < ' ') sb.Append('^').Append((char)(c + 64));
                else if (c == '^') sb.Append("^ ");
                else sb.Append(c);
            }
            return sb.ToString();
        }
        private void Add(int code, double value)
        {
            Add(code, Num(value));
        }
        private void Add(int code, int value)
        {
            Add(code, value.ToString(CultureInfo.InvariantCulture));
        }
        private void Add(int code, XYZ p)
        {
            Add(code, p.X); Add(code + 10, p.Y); Add(code + 20, p.Z);
        }
        private ulong HandleOf(CadObject o)
        {
            if (o.Handle == 0) o.Handle = nextHandle++;
            return o.Handle;
        }
        private ulong NewHandle()
        {
            return nextHandle++;
        }

        private void WriteClasses()
        {
            Add(0, "SECTION"); Add(2, "CLASSES");
            foreach (Classes.DxfClass c in document.Classes)
            {
                Add(0, "CLASS"); Add(1, c.DxfName); Add(2, c.CppClassName); Add(3, "ObjectDBX Classes");
                Add(90, (int)c.ProxyFlags); Add(91, 0); Add(280, 0); Add(281, c.IsAnEntity ? 1 : 0);
            }
            Add(0, "ENDSEC");
        }

        private void TableHead(string name, int count, out ulong handle)
        {
            handle = NewHandle();
            Add(0, "TABLE"); Add(2, name); Add(5, Hex(handle)); Add(330, "0"); Add(100, "AcDbSymbolTable"); Add(70, count);
        }
        private void EntryHead(TableEntry entry, ulong table)
        {
            Add(0, entry.ObjectName); Add(5, Hex(HandleOf(entry))); Add(330, Hex(table));
            Add(100, "AcDbSymbolTableRecord"); Add(100, entry.SubclassMarker); Add(2, entry.Name);
        }

        private void WriteTables()
        {
            Add(0, "SECTION"); Add(2, "TABLES");
            ulong t;
            // The VPORT table is written empty here, with count 0, even if the document has
            // viewports, unlike ACadSharp, which writes the document's viewport entries.
            TableHead("VPORT", 0, out t); Add(0, "ENDTAB");
            TableHead("LTYPE", document.LineTypes.Count(), out t);
            foreach (LineType lt in document.LineTypes)
            {
                EntryHead(lt, t); Add(70, 0); Add(3, lt.Description); Add(72, 65); Add(73, lt.Segments.Count);
                Add(40, lt.Segments.Sum(s => Math.Abs(s)));
                foreach (double s in lt.Segments) { Add(49, s); Add(74, 0); }
                WriteXData(lt);
            }
            Add(0, "ENDTAB");
            TableHead("LAYER", document.Layers.Count(), out t);
            foreach (Layer l in document.Layers)
            {
                EntryHead(l, t); Add(70, l.Flags);
                WriteColor(l.Color, !l.IsOn);
                Add(6, l.LineTypeName); Add(370, l.LineWeight);
                WriteXData(l);
            }
            Add(0, "ENDTAB");
            TableHead("STYLE", document.TextStyles.Count(), out t);
            foreach (TextStyle s in document.TextStyles)
            {
                EntryHead(s, t); Add(70, 0); Add(40, s.Height); Add(41, s.Width); Add(50, 0.0); Add(71, 0); Add(42, 2.5); Add(3, s.Filename); Add(4, "");
                WriteXData(s);
            }
            Add(0, "ENDTAB");
            // VIEW and UCS are written as empty tables in this stub, unlike ACadSharp, which
            // writes the document's views and coordinate systems.
            TableHead("VIEW", 0, out t); Add(0, "ENDTAB");
            TableHead("UCS", 0, out t); Add(0, "ENDTAB");
            TableHead("APPID", document.AppIds.Count(), out t);
            foreach (AppId a in document.AppIds) { EntryHead(a, t); Add(70, 0); WriteXData(a); }
            Add(0, "ENDTAB");
            // This stub writes only one fixed "Standard" dimension style and ignores the
            // document's own styles, unlike ACadSharp, which writes every dimension style of the
            // document.
            TableHead("DIMSTYLE", 1, out t); Add(100, "AcDbDimStyleTable"); Add(71, 0);
            Add(0, "DIMSTYLE"); Add(105, Hex(NewHandle())); Add(330, Hex(t)); Add(100, "AcDbSymbolTableRecord"); Add(100, "AcDbDimStyleTableRecord"); Add(2, "Standard"); Add(70, 0);
            Add(0, "ENDTAB");
            TableHead("BLOCK_RECORD", document.BlockRecords.Count(), out t);
            foreach (BlockRecord b in document.BlockRecords) { EntryHead(b, t); WriteXData(b); }
            Add(0, "ENDTAB");
            Add(0, "ENDSEC");
        }

        private void WriteBlocks()
        {
            Add(0, "SECTION"); Add(2, "BLOCKS");
            foreach (BlockRecord b in document.BlockRecords)
            {
                Add(0, "BLOCK"); Add(5, Hex(NewHandle())); Add(330, Hex(HandleOf(b))); Add(100, "AcDbEntity"); Add(8, "0");
                Add(100, "AcDbBlockBegin"); Add(2, b.Name); Add(70, b.Name.StartsWith("*") && !b.IsLayout ? 1 : 0); Add(10, b.BasePoint); Add(3, b.Name); Add(1, "");
                if (!b.IsLayout) foreach (Entity e in b.Entities) WriteEntity(e);
                Add(0, "ENDBLK"); Add(5, Hex(NewHandle())); Add(330, Hex(HandleOf(b))); Add(100, "AcDbEntity"); Add(8, "0"); Add(100, "AcDbBlockEnd");
            }
            Add(0, "ENDSEC");
        }

        private void WriteColor(Color color, bool negative)
        {
            short index = color.Index;
            if (index < 0) index = 7;
            Add(62, negative ? -Math.Max((short)1, index) : index);
            if (color.TrueColor >= 0) Add(420, color.TrueColor);
        }

        private void WriteEntityHead(Entity e, string subclass)
        {
            Add(0, e.ObjectName); Add(5, Hex(HandleOf(e)));
            if (e.XDictionary != null) { Add(102, "{ACAD_XDICTIONARY"); Add(360, Hex(HandleOf(e.XDictionary))); Add(102, "}"); }
            Add(330, e.Owner != null ? Hex(HandleOf(e.Owner)) : "0");
            Add(100, "AcDbEntity"); Add(8, e.Layer?.Name ?? "0");
            if (!string.Equals(e.LineTypeName, "ByLayer", StringComparison.OrdinalIgnoreCase)) Add(6, e.LineTypeName);
            if (!e.Color.IsByLayer) WriteColor(e.Color, false);
            if (e.LineWeight != -1) Add(370, e.LineWeight);
            if (subclass != null) Add(100, subclass);
        }
        private void WriteNormal(Entity e)
        {
            if (e.Normal.X != 0 || e.Normal.Y != 0 || e.Normal.Z != 1) Add(210, e.Normal);
        }

        private void WriteEntity(Entity e)
        {
            switch (e)
            {
                case Line l:
                    WriteEntityHead(e, e.SubclassMarker); Add(10, l.StartPoint); Add(11, l.EndPoint); break;
                case Entities.Point p:
                    WriteEntityHead(e, e.SubclassMarker); Add(10, p.Location); break;
                case Arc a:
                    WriteEntityHead(e, "AcDbCircle"); Add(10, a.Center); Add(40, a.Radius); WriteNormal(e);
                    Add(100, "AcDbArc"); Add(50, Degrees(a.StartAngle)); Add(51, Degrees(a.EndAngle)); break;
                case Circle c:
                    WriteEntityHead(e, e.SubclassMarker); Add(10, c.Center); Add(40, c.Radius); WriteNormal(e); break;
                case Entities.Ellipse el:
                    WriteEntityHead(e, e.SubclassMarker); Add(10, el.Center); Add(11, el.MajorAxisEndPoint); Add(210, el.Normal);
                    Add(40, el.RadiusRatio); Add(41, el.StartParameter); Add(42, el.EndParameter); break;
                case LwPolyline pl:
                    WriteEntityHead(e, e.SubclassMarker); Add(90, pl.Vertices.Count); Add(70, pl.IsClosed ? 1 : 0); Add(38, pl.Elevation);
                    foreach (LwPolylineVertex v in pl.Vertices) { Add(10, v.Location.X); Add(20, v.Location.Y); if (v.Bulge != 0) Add(42, v.Bulge); }
                    WriteNormal(e); break;
                case Polyline3D p3:
                    {
                        WriteEntityHead(e, "AcDb3dPolyline"); Add(66, 1); Add(10, new XYZ(0, 0, 0)); Add(70, 8 | (p3.IsClosed ? 1 : 0));
                        WriteXData(e);
                        string owner = Hex(HandleOf(e)), layer = e.Layer?.Name ?? "0";
                        foreach (XYZ v in p3.Vertices)
                        {
                            Add(0, "VERTEX"); Add(5, Hex(NewHandle())); Add(330, owner); Add(100, "AcDbEntity"); Add(8, layer);
                            Add(100, "AcDbVertex"); Add(100, "AcDb3dPolylineVertex"); Add(10, v); Add(70, 32);
                        }
                        Add(0, "SEQEND"); Add(5, Hex(NewHandle())); Add(330, owner); Add(100, "AcDbEntity"); Add(8, layer);
                        return;
                    }
                case Spline s:
                    WriteEntityHead(e, e.SubclassMarker); Add(210, s.Normal); Add(70, s.Flags); Add(71, s.Degree);
                    Add(72, s.Knots.Count); Add(73, s.ControlPoints.Count); Add(74, s.FitPoints.Count);
                    foreach (double k in s.Knots) Add(40, k);
                    for (int i = 0; i < s.ControlPoints.Count; i++) { Add(10, s.ControlPoints[i]); if (s.Weights.Count == s.ControlPoints.Count) Add(41, s.Weights[i]); }
                    foreach (XYZ f in s.FitPoints) Add(11, f);
                    break;
                case AttributeEntity at:
                    {
                        WriteEntityHead(e, "AcDbText"); WriteTextBody(at);
                        bool definition = at is AttributeDefinition;
                        Add(100, definition ? "AcDbAttributeDefinition" : "AcDbAttribute");
                        if (definition) Add(3, ((AttributeDefinition)at).Prompt);
                        Add(2, at.Tag); Add(70, at.Flags); Add(74, at.VerticalAlignment);
                        break;
                    }
                case TextEntity t:
                    WriteEntityHead(e, "AcDbText"); WriteTextBody(t); Add(100, "AcDbText"); Add(73, t.VerticalAlignment); break;
                case MText m:
                    {
                        WriteEntityHead(e, e.SubclassMarker); Add(10, m.InsertPoint); Add(40, m.Height); Add(71, m.AttachmentPoint); Add(72, 5);
                        string value = m.Value ?? string.Empty;
                        for (; value.Length > 250; value = value.Substring(250)) Add(3, value.Substring(0, 250));
                        Add(1, value); Add(7, m.Style); WriteNormal(e); Add(50, Degrees(m.Rotation));
                        break;
                    }
                case Dimension d:
                    WriteEntityHead(e, "AcDbDimension");
                    if (d.Block != null) Add(2, d.Block.Name);
                    Add(10, d.DefinitionPoint); Add(11, d.TextMiddlePoint); Add(70, (int)d.DimensionType | (d.Block != null ? 32 : 0)); Add(1, d.Text); Add(3, d.Style);
                    switch (d.DimensionType)
                    {
                        case DimensionType.Linear:
                            Add(100, "AcDbAlignedDimension"); Add(13, d.FirstPoint); Add(14, d.SecondPoint); Add(50, Degrees(d.Rotation)); Add(100, "AcDbRotatedDimension"); break;
                        case DimensionType.Aligned:
                            Add(100, "AcDbAlignedDimension"); Add(13, d.FirstPoint); Add(14, d.SecondPoint); break;
                        case DimensionType.Radius:
                            Add(100, "AcDbRadialDimension"); Add(15, d.CurvePoint); Add(40, 0.0); break;
                        case DimensionType.Diameter:
                            Add(100, "AcDbDiametricDimension"); Add(15, d.CurvePoint); Add(40, 0.0); break;
                        default:
                            Add(100, "AcDb3PointAngularDimension"); Add(13, d.FirstPoint); Add(14, d.SecondPoint); Add(15, d.CurvePoint); break;
                    }
                    break;
                case Hatch h:
                    WriteEntityHead(e, e.SubclassMarker); Add(10, new XYZ(0, 0, h.Elevation)); Add(210, h.Normal);
                    Add(2, h.PatternName); Add(70, h.IsSolid ? 1 : 0); Add(71, 0); Add(91, h.Paths.Count);
                    foreach (Hatch.BoundaryPath path in h.Paths)
                    {
                        Add(92, 2 | (path.IsOuter ? 1 : 0)); Add(72, path.Vertices.Any(v => v.Bulge != 0) ? 1 : 0); Add(73, 1); Add(93, path.Vertices.Count);
                        foreach (LwPolylineVertex v in path.Vertices) { Add(10, v.Location.X); Add(20, v.Location.Y); if (path.Vertices.Any(x => x.Bulge != 0)) Add(42, v.Bulge); }
                        Add(97, 0);
                    }
                    Add(75, 0); Add(76, 1);
                    if (!h.IsSolid) { Add(52, Degrees(h.PatternAngle)); Add(41, h.PatternScale); Add(77, 0); Add(78, 0); }
                    Add(98, 0);
                    break;
                case Insert ins:
                    {
                        WriteEntityHead(e, e.SubclassMarker);
                        if (ins.Attributes.Count > 0) Add(66, 1);
                        Add(2, ins.Block.Name); Add(10, ins.InsertPoint); Add(41, ins.XScale); Add(42, ins.YScale); Add(43, ins.ZScale);
                        Add(50, Degrees(ins.Rotation)); WriteNormal(e); WriteXData(e);
                        if (ins.Attributes.Count == 0) return;
                        foreach (Entity a in ins.Attributes) { a.Owner = ins; WriteEntity(a); }
                        Add(0, "SEQEND"); Add(5, Hex(NewHandle())); Add(330, Hex(HandleOf(e))); Add(100, "AcDbEntity"); Add(8, e.Layer?.Name ?? "0");
                        return;
                    }
                default:
                    // Any entity kind not matched above, such as Leader, Solid or Face3D, is
                    // dropped here without output, unlike ACadSharp, which writes LEADER, SOLID
                    // and 3DFACE records.
                    return;
            }
            WriteXData(e);
        }

        private void WriteTextBody(TextEntity t)
        {
            Add(10, t.InsertPoint); Add(40, t.Height); Add(1, t.Value); Add(50, Degrees(t.Rotation)); Add(41, t.WidthFactor); Add(7, t.Style);
            Add(72, t.HorizontalAlignment);
            if (t.HorizontalAlignment != 0 || t.VerticalAlignment != 0) Add(11, t.AlignmentPoint);
            WriteNormal(t);
        }

        private void WriteXData(CadObject o)
        {
            foreach (KeyValuePair<AppId, ExtendedData> entry in o.ExtendedData)
            {
                Add(1001, entry.Key.Name);
                foreach (ExtendedDataRecord r in entry.Value.Records)
                {
                    switch (r)
                    {
                        case ExtendedDataString s: Add(1000, s.Value); break;
                        case ExtendedDataControlString c: Add(1002, c.IsClosing ? "}" : "{"); break;
                        case ExtendedDataLayer l: Add(1003, l.Value); break;
                        case ExtendedDataBinaryChunk b: Add(1004, string.Concat(b.Value.Select(x => x.ToString("X2")))); break;
                        case ExtendedDataHandle h: Add(1005, Hex(h.Value)); break;
                        case ExtendedDataReal d: Add(d.Code, d.Value); break;
                        case ExtendedDataCoordinate p: Add(p.Code, p.Value); break;
                        case ExtendedDataInteger16 i: Add(1070, i.Value); break;
                        case ExtendedDataInteger32 i: Add(1071, i.Value); break;
                    }
                }
            }
        }

        private void WriteObjects()
        {
            Add(0, "SECTION"); Add(2, "OBJECTS");
            WriteObject(document.RootDictionary);
            foreach (CadObject o in document.BlockRecords.SelectMany(b => b.Entities.Cast<CadObject>().Concat(b.Entities.OfType<Insert>().SelectMany(i => i.Attributes))))
                if (o.XDictionary != null) WriteObject(o.XDictionary);
            Add(0, "ENDSEC");
        }

        private void WriteObject(NonGraphicalObject o)
        {
            Add(0, o.ObjectName); Add(5, Hex(HandleOf(o)));
            if (o.XDictionary != null) { Add(102, "{ACAD_XDICTIONARY"); Add(360, Hex(HandleOf(o.XDictionary))); Add(102, "}"); }
            Add(330, o.Owner != null ? Hex(HandleOf(o.Owner)) : "0"); Add(100, o.SubclassMarker);
            switch (o)
            {
                case CadDictionary d:
                    Add(281, 1);
                    foreach (NonGraphicalObject entry in d) { Add(3, entry.Name); Add(350, Hex(HandleOf(entry))); }
                    break;
                case XRecord x:
                    Add(280, 1);
                    foreach (XRecord.Entry entry in x.Entries)
                    {
                        object v = entry.Value;
                        if (v is double dv) Add(entry.Code, dv);
                        else if (v is XYZ p) Add(entry.Code, p);
                        else if (v is CadObject c) Add(entry.Code, Hex(HandleOf(c)));
                        else Add(entry.Code, Convert.ToString(v, CultureInfo.InvariantCulture));
                    }
                    break;
                case BlockRepresentationData r:
                    Add(70, r.Version); if (r.Block != null) Add(340, Hex(HandleOf(r.Block)));
                    break;
            }
            WriteXData(o);
            if (o is CadDictionary dictionary) foreach (NonGraphicalObject entry in dictionary) WriteObject(entry);
            if (o.XDictionary != null) WriteObject(o.XDictionary);
        }
    }
}
