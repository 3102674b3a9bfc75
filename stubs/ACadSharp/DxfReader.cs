// Stands in for ACadSharp.IO.DxfReader and the DWG reader/writer (ACadSharp is not served here): reads DXF
// text into a CadDocument (header, tables, blocks, entities, dictionaries, XRecords, extended data).
// DWG is a binary format this stand-in does not read or write: DwgReader and DwgWriter refuse.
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
    /// Reads a DXF text file. A file that is not DXF text (a group code that is no number, a missing value,
    /// no SECTION) is refused with an InvalidDataException.
    /// </summary>
    public class DxfReader : IDisposable
    {
        private readonly Stream stream;
        private readonly Dictionary<ulong, CadObject> byHandle = new Dictionary<ulong, CadObject>();
        private readonly List<Action> fixups = new List<Action>();
        private CadDocument document;

        public DxfReader(Stream stream)
        {
            this.stream = stream ?? throw new ArgumentNullException(nameof(stream));
        }
        public DxfReader(string fileName)
            : this(File.OpenRead(fileName))
        {
        }

        public static CadDocument Read(string fileName)
        {
            using (DxfReader reader = new DxfReader(fileName)) return reader.Read();
        }

        /// <summary>A group code and its value text.</summary>
        private struct Pair
        {
            public int Code;
            public string Value;
            public double Double { get { return double.Parse(Value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture); } }
            public int Int { get { return (int)long.Parse(Value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture); } }
            public ulong Handle { get { return ulong.Parse(Value.Trim(), NumberStyles.HexNumber, CultureInfo.InvariantCulture); } }
        }

        /// <summary>
        /// Reads the whole stream into a document.
        /// </summary>
        public CadDocument Read()
        {
            // Only text DXF is read here. A binary DXF file does not start with a number on its
            // first line, so ReadPairs refuses it with an InvalidDataException, whereas
            // ACadSharp's DxfReader also reads binary DXF.
            List<Pair> pairs = ReadPairs();
            if (pairs.Count == 0 || pairs[0].Code != 0 || pairs[0].Value.Trim() != "SECTION")
                throw new InvalidDataException("The file is not a DXF text file: it does not begin with a SECTION.");
            // split into records, each starting at a group 0
            List<List<Pair>> records = new List<List<Pair>>();
            foreach (Pair p in pairs)
            {
                if (p.Code == 0) records.Add(new List<Pair>());
                records[records.Count - 1].Add(p);
            }
            document = new CadDocument();
            string section = null;
            BlockRecord block = null;
            for (int i = 0; i < records.Count; i++)
            {
                List<Pair> r = records[i];
                string type = r[0].Value.Trim();
                try
                {
                    if (type == "SECTION") { section = Str(r, 2); if (section == "HEADER") ReadHeader(r); continue; }
                    if (type == "ENDSEC") { section = null; continue; }
                    if (type == "EOF") break;
                    // There is no case for the CLASSES section, so its records are skipped and
                    // document.Classes is not filled from the file, whereas ACadSharp reads the
                    // CLASSES section into the document's class collection.
                    switch (section)
                    {
                        case "TABLES": ReadTableEntry(type, r); break;
                        case "BLOCKS":
                            if (type == "BLOCK")
                            {
                                string name = Str(r, 2);
                                block = document.BlockRecords.Contains(name) ? document.BlockRecords[name] : AddBlockRecord(name);
                                block.BasePoint = Xyz(r, 10);
                            }
                            else if (type == "ENDBLK") block = null;
                            else i = ReadEntity(records, i, block);
                            break;
                        case "ENTITIES":
                            i = ReadEntity(records, i, Int(r, 67, 0) == 1 ? document.BlockRecords[BlockRecord.PaperSpaceName] : document.ModelSpace);
                            break;
                        case "OBJECTS": ReadObject(type, r); break;
                    }
                }
                catch (FormatException ex)
                {
                    throw new InvalidDataException("DXF record " + type + " has a value that is not a number: " + ex.Message, ex);
                }
                catch (ArgumentException ex)
                {
                    throw new InvalidDataException("DXF record " + type + " cannot be read: " + ex.Message, ex);
                }
            }
            foreach (Action a in fixups) a();
            return document;
        }

        public void Dispose()
        {
            stream.Dispose();
        }

        private List<Pair> ReadPairs()
        {
            List<Pair> res = new List<Pair>();
            using (StreamReader sr = new StreamReader(stream, Encoding.UTF8, true, 4096, true))
            {
                string line;
                int lineNumber = 0;
                while ((line = sr.ReadLine()) != null)
                {
                    lineNumber++;
                    if (line.Trim().Length == 0 && sr.Peek() < 0) break;
                    if (!int.TryParse(line.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out int code))
                        throw new InvalidDataException("DXF line " + lineNumber + ": \"" + line.Trim() + "\" is not a group code.");
                    string value = sr.ReadLine();
                    lineNumber++;
                    if (value == null) throw new InvalidDataException("DXF line " + lineNumber + ": the value of group " + code + " is missing.");
                    res.Add(new Pair { Code = code, Value = value.IndexOf('^') >= 0 ? Unescape(value) : value });
                    if (code == 0 && value.Trim() == "EOF") break;
                }
            }
            return res;
        }

        /// <summary>The caret form of control characters ("^J") back to the characters; "^ " is a caret.</summary>
        private static string Unescape(string value)
        {
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < value.Length; i++)
            {
                if (value[i] == '^' && i + 1 < value.Length && (value[i + 1] == ' ' || (value[i + 1] >= '@' && value[i + 1] <= '_')))
                {
                    sb.Append(value[i + 1] == ' ' ? '^' : (char)(value[i + 1] - 64));
                    i++;
                }
                else sb.Append(value[i]);
            }
            return sb.ToString();
        }

        private static string Str(List<Pair> r, int code, string fallback = null)
        {
            foreach (Pair p in r) if (p.Code == code) return p.Value;
            return fallback;
        }
        private static double Dbl(List<Pair> r, int code, double fallback = 0)
        {
            foreach (Pair p in r) if (p.Code == code) return p.Double;
            return fallback;
        }
        private static int Int(List<Pair> r, int code, int fallback = 0)
        {
            foreach (Pair p in r) if (p.Code == code) return p.Int;
            return fallback;
        }
        private static XYZ Xyz(List<Pair> r, int code, XYZ fallback = default(XYZ))
        {
            if (!r.Any(p => p.Code == code)) return fallback;
            return new XYZ(Dbl(r, code), Dbl(r, code + 10), Dbl(r, code + 20));
        }
        private static double Radians(double degrees)
        {
            return degrees * Math.PI / 180.0;
        }

        private BlockRecord AddBlockRecord(string name)
        {
            BlockRecord b = new BlockRecord(name);
            document.BlockRecords.Add(b);
            return b;
        }

        private void Remember(CadObject o, List<Pair> r)
        {
            string h = Str(r, 5) ?? (o is Dimension ? null : Str(r, 105));
            if (h == null) return;
            ulong handle = new Pair { Value = h }.Handle;
            byHandle[handle] = o;
            o.Handle = handle;
            document.Register(o);
            int x = r.FindIndex(p => p.Code == 102 && p.Value.Trim() == "{ACAD_XDICTIONARY");
            if (x >= 0 && x + 1 < r.Count && r[x + 1].Code == 360)
            {
                ulong dh = r[x + 1].Handle;
                fixups.Insert(0, () => { if (byHandle.TryGetValue(dh, out CadObject d) && d is CadDictionary cd) { o.XDictionary = cd; cd.Owner = o; } });
            }
        }

        private void ReadHeader(List<Pair> r)
        {
            for (int i = 0; i < r.Count; i++)
            {
                if (r[i].Code != 9 || i + 1 >= r.Count) continue;
                Pair v = r[i + 1];
                object value;
                if (v.Code >= 10 && v.Code < 60) value = v.Double;
                else if (v.Code >= 60 && v.Code < 100) value = v.Int;
                else value = v.Value;
                document.Header[r[i].Value.Trim()] = value;
            }
        }

        private Color ReadColor(List<Pair> r, Color fallback)
        {
            Color c = fallback;
            if (r.Any(p => p.Code == 62)) c = new Color((short)Math.Abs(Int(r, 62)));
            if (r.Any(p => p.Code == 420)) { int t = Int(r, 420); c = new Color((byte)(t >> 16), (byte)(t >> 8), (byte)t) { Index = c.Index }; }
            return c;
        }

        private void ReadTableEntry(string type, List<Pair> r)
        {
            string name = Str(r, 2);
            switch (type)
            {
                case "LAYER":
                    {
                        Layer l = document.Layers.Contains(name) ? document.Layers[name] : Add(document.Layers, new Layer(name));
                        l.Color = ReadColor(r, new Color(7)); l.IsOn = Int(r, 62, 7) >= 0; l.Flags = (short)Int(r, 70);
                        l.LineTypeName = Str(r, 6, "Continuous"); l.LineWeight = (short)Int(r, 370, -3);
                        Finish(l, r);
                        break;
                    }
                case "LTYPE":
                    {
                        LineType lt = document.LineTypes.Contains(name) ? document.LineTypes[name] : Add(document.LineTypes, new LineType(name));
                        lt.Description = Str(r, 3, string.Empty);
                        lt.Segments.Clear();
                        lt.Segments.AddRange(r.Where(p => p.Code == 49).Select(p => p.Double));
                        Finish(lt, r);
                        break;
                    }
                case "STYLE":
                    {
                        if (string.IsNullOrEmpty(name)) break;
                        TextStyle s = document.TextStyles.Contains(name) ? document.TextStyles[name] : Add(document.TextStyles, new TextStyle(name));
                        s.Filename = Str(r, 3, "txt"); s.Height = Dbl(r, 40); s.Width = Dbl(r, 41, 1.0);
                        Finish(s, r);
                        break;
                    }
                case "APPID":
                    Finish(document.AppIds.Contains(name) ? document.AppIds[name] : Add(document.AppIds, new AppId(name)), r);
                    break;
                case "BLOCK_RECORD":
                    Finish(document.BlockRecords.Contains(name) ? document.BlockRecords[name] : AddBlockRecord(name), r);
                    break;
            }
        }

        private static T Add<T>(Table<T> table, T entry) where T : TableEntry
        {
            table.Add(entry);
            return entry;
        }

        private void Finish(CadObject o, List<Pair> r)
        {
            Remember(o, r);
            ReadXData(o, r);
        }

        private Layer LayerOf(List<Pair> r)
        {
            string name = Str(r, 8, "0").Trim();
            if (name.Length == 0) name = "0";
            return document.Layers.Contains(name) ? document.Layers[name] : Add(document.Layers, new Layer(name));
        }

        /// <summary>Reads the entity of records[i] (and its VERTEX/ATTRIB records up to SEQEND) into the block; returns the last record used.</summary>
        private int ReadEntity(List<List<Pair>> records, int i, BlockRecord owner)
        {
            List<Pair> r = records[i];
            string type = r[0].Value.Trim();
            Entity e = null;
            switch (type)
            {
                case "LINE": e = new Line { StartPoint = Xyz(r, 10), EndPoint = Xyz(r, 11) }; break;
                case "POINT": e = new Entities.Point { Location = Xyz(r, 10) }; break;
                case "CIRCLE": e = new Circle { Center = Xyz(r, 10), Radius = Dbl(r, 40) }; break;
                case "ARC": e = new Arc { Center = Xyz(r, 10), Radius = Dbl(r, 40), StartAngle = Radians(Dbl(r, 50)), EndAngle = Radians(Dbl(r, 51)) }; break;
                case "ELLIPSE":
                    e = new Entities.Ellipse { Center = Xyz(r, 10), MajorAxisEndPoint = Xyz(r, 11), RadiusRatio = Dbl(r, 40, 1), StartParameter = Dbl(r, 41), EndParameter = Dbl(r, 42, 2 * Math.PI) };
                    break;
                case "LWPOLYLINE":
                    {
                        LwPolyline pl = new LwPolyline { IsClosed = (Int(r, 70) & 1) != 0, Elevation = Dbl(r, 38) };
                        foreach (Pair p in r)
                        {
                            if (p.Code == 10) pl.Vertices.Add(new LwPolylineVertex { Location = new XY(p.Double, 0) });
                            else if (p.Code == 20 && pl.Vertices.Count > 0) { LwPolylineVertex v = pl.Vertices.Last(); v.Location = new XY(v.Location.X, p.Double); }
                            else if (p.Code == 42 && pl.Vertices.Count > 0) pl.Vertices.Last().Bulge = p.Double;
                        }
                        e = pl;
                        break;
                    }
                case "POLYLINE":
                    {
                        // Every POLYLINE becomes a Polyline3D here, and the face records of meshes
                        // are skipped. ACadSharp instead picks a 2D polyline, 3D polyline,
                        // polyface mesh or polygon mesh by the flags in group 70.
                        Polyline3D pl = new Polyline3D { IsClosed = (Int(r, 70) & 1) != 0 };
                        while (i + 1 < records.Count && records[i + 1][0].Value.Trim() == "VERTEX")
                        {
                            i++;
                            // mesh/face records (flag 128 without a location) are not vertices of the line
                            if ((Int(records[i], 70) & 128) == 0) { pl.Vertices.Add(Xyz(records[i], 10)); pl.Bulges.Add(Dbl(records[i], 42)); }
                        }
                        if (i + 1 < records.Count && records[i + 1][0].Value.Trim() == "SEQEND") i++;
                        e = pl;
                        break;
                    }
                case "SPLINE":
                    {
                        Spline s = new Spline { Degree = Int(r, 71, 3), Flags = (short)Int(r, 70) };
                        s.Knots.AddRange(r.Where(p => p.Code == 40).Select(p => p.Double));
                        s.Weights.AddRange(r.Where(p => p.Code == 41).Select(p => p.Double));
                        s.ControlPoints.AddRange(Points(r, 10));
                        s.FitPoints.AddRange(Points(r, 11));
                        e = s;
                        break;
                    }
                case "TEXT":
                case "ATTRIB":
                case "ATTDEF":
                    {
                        TextEntity t = type == "TEXT" ? new TextEntity() : type == "ATTRIB" ? new AttributeEntity() : new AttributeDefinition();
                        t.InsertPoint = Xyz(r, 10); t.AlignmentPoint = Xyz(r, 11, t.InsertPoint); t.Height = Dbl(r, 40, 1); t.Value = Str(r, 1, string.Empty);
                        t.Rotation = Radians(Dbl(r, 50)); t.WidthFactor = Dbl(r, 41, 1); t.Style = Str(r, 7, "Standard");
                        t.HorizontalAlignment = (short)Int(r, 72); t.VerticalAlignment = (short)Int(r, type == "TEXT" ? 73 : 74);
                        if (t is AttributeEntity a) { a.Tag = Str(r, 2, string.Empty); a.Flags = (short)Int(r, 70); }
                        if (t is AttributeDefinition d) d.Prompt = Str(r, 3, string.Empty);
                        e = t;
                        break;
                    }
                case "MTEXT":
                    {
                        MText m = new MText { InsertPoint = Xyz(r, 10), Height = Dbl(r, 40, 1), AttachmentPoint = (short)Int(r, 71, 1), Style = Str(r, 7, "Standard") };
                        m.Value = string.Concat(r.Where(p => p.Code == 3).Select(p => p.Value)) + Str(r, 1, string.Empty);
                        m.Rotation = r.Any(p => p.Code == 50) ? Radians(Dbl(r, 50)) : Math.Atan2(Dbl(r, 21), Dbl(r, 11, 1));
                        e = m;
                        break;
                    }
                case "DIMENSION":
                    {
                        Dimension d = new Dimension
                        {
                            DimensionType = (DimensionType)(Int(r, 70) & 7), DefinitionPoint = Xyz(r, 10), TextMiddlePoint = Xyz(r, 11),
                            FirstPoint = Xyz(r, 13), SecondPoint = Xyz(r, 14), CurvePoint = Xyz(r, 15), ArcPoint = Xyz(r, 16), Rotation = Radians(Dbl(r, 50)),
                            Text = Str(r, 1, string.Empty), Style = Str(r, 3, "Standard"), IsOrdinateTypeX = (Int(r, 70) & 64) != 0
                        };
                        string blockName = Str(r, 2);
                        if (blockName != null) fixups.Add(() => { if (document.BlockRecords.Contains(blockName)) d.Block = document.BlockRecords[blockName]; });
                        e = d;
                        break;
                    }
                case "HATCH":
                    e = ReadHatch(r);
                    if (e == null) return i; // a hatch whose boundary cannot be read (spline edges, cut off) is left out
                    break;
                case "LEADER":
                    {
                        Leader leader = new Leader { ArrowHeadEnabled = Int(r, 71, 1) != 0 };
                        leader.Vertices.AddRange(Points(r, 10));
                        e = leader;
                        break;
                    }
                case "SOLID":
                    e = new Solid { FirstCorner = Xyz(r, 10), SecondCorner = Xyz(r, 11), ThirdCorner = Xyz(r, 12), FourthCorner = Xyz(r, 13, Xyz(r, 12)) };
                    break;
                case "3DFACE":
                    e = new Face3D { FirstCorner = Xyz(r, 10), SecondCorner = Xyz(r, 11), ThirdCorner = Xyz(r, 12), FourthCorner = Xyz(r, 13, Xyz(r, 12)) };
                    break;
                case "INSERT":
                    {
                        Insert ins = new Insert(null) { InsertPoint = Xyz(r, 10), XScale = Dbl(r, 41, 1), YScale = Dbl(r, 42, 1), ZScale = Dbl(r, 43, 1), Rotation = Radians(Dbl(r, 50)) };
                        string blockName = Str(r, 2);
                        ins.Block = document.BlockRecords.Contains(blockName) ? document.BlockRecords[blockName] : AddBlockRecord(blockName);
                        while (i + 1 < records.Count && records[i + 1][0].Value.Trim() == "ATTRIB")
                        {
                            i++;
                            ReadEntity(records, i, null);
                            ins.Attributes.Add(lastAttribute);
                        }
                        if (Int(r, 66) == 1 && i + 1 < records.Count && records[i + 1][0].Value.Trim() == "SEQEND") i++;
                        e = ins;
                        break;
                    }
                default:
                    // Entity types not listed above are dropped along with their data, whereas
                    // ACadSharp reads many more kinds, such as viewports, multilines and meshes.
                    return i;
            }
            e.Layer = LayerOf(r);
            e.Color = ReadColor(r, Color.ByLayer);
            e.LineTypeName = Str(r, 6, "ByLayer").Trim();
            e.LineWeight = (short)Int(r, 370, -1);
            e.Normal = Xyz(r, 210, new XYZ(0, 0, 1));
            Remember(e, r);
            ReadXData(e, r);
            if (owner != null) owner.Entities.Add(e);
            else lastAttribute = e;
            return i;
        }

        private Entity lastAttribute;
        private bool rootRead;

        private static IEnumerable<XYZ> Points(List<Pair> r, int code)
        {
            for (int k = 0; k < r.Count; k++)
            {
                if (r[k].Code != code) continue;
                double x = r[k].Double, y = 0, z = 0;
                if (k + 1 < r.Count && r[k + 1].Code == code + 10) y = r[k + 1].Double;
                if (k + 2 < r.Count && r[k + 2].Code == code + 20) z = r[k + 2].Double;
                yield return new XYZ(x, y, z);
            }
        }

        private static Hatch ReadHatch(List<Pair> r)
        {
            Hatch h = new Hatch { PatternName = Str(r, 2, "SOLID"), IsSolid = Int(r, 70) == 1, Elevation = Dbl(r, 30) };
            int k = r.FindIndex(p => p.Code == 91);
            int count = k >= 0 ? r[k].Int : 0;
            k++;
            int Next(int code) { while (k < r.Count && r[k].Code != code) k++; return k < r.Count ? r[k++].Int : 0; }
            double D(int code) { while (k < r.Count && r[k].Code != code) k++; return k < r.Count ? r[k++].Double : 0; }
            for (int n = 0; n < count; n++)
            {
                int flags = Next(92);
                Hatch.BoundaryPath path = new Hatch.BoundaryPath { IsOuter = (flags & 1) != 0 || n == 0 };
                if ((flags & 2) != 0)
                {
                    int bulge = Next(72); Next(73); int vertices = Next(93);
                    for (int v = 0; v < vertices; v++)
                    {
                        LwPolylineVertex vertex = new LwPolylineVertex { Location = new XY(D(10), D(20)) };
                        if (bulge != 0 && k < r.Count && r[k].Code == 42) vertex.Bulge = r[k++].Double;
                        path.Vertices.Add(vertex);
                    }
                }
                else
                {
                    int edges = Next(93);
                    for (int v = 0; v < edges; v++)
                    {
                        // Line, arc and ellipse edges are flattened into polyline vertices here,
                        // with ellipse arcs as 16 straight points, and a spline edge drops the
                        // whole hatch. ACadSharp keeps each edge as its own line, arc, ellipse or
                        // spline edge type and reads spline edges.
                        int edge = Next(72);
                        if (edge == 1) { path.Vertices.Add(new LwPolylineVertex { Location = new XY(D(10), D(20)) }); D(11); D(21); }
                        else if (edge == 2 || edge == 3)
                        {
                            double cx = D(10), cy = D(20);
                            double mx = 0, my = 0, ratio = 1, radius;
                            if (edge == 3) { mx = D(11); my = D(21); ratio = D(40); radius = Math.Sqrt(mx * mx + my * my); }
                            else radius = D(40);
                            double start = Radians(D(50)), end = Radians(D(51));
                            bool ccw = Next(73) != 0;
                            if (!ccw) { start = -start; end = -end; }
                            double sweep = end - start;
                            if (ccw && sweep <= 0) sweep += 2 * Math.PI;
                            if (!ccw && sweep >= 0) sweep -= 2 * Math.PI;
                            double rot = edge == 3 ? Math.Atan2(my, mx) : 0;
                            XY At(double a) { double x = radius * Math.Cos(a), y = radius * ratio * Math.Sin(a); return new XY(cx + x * Math.Cos(rot) - y * Math.Sin(rot), cy + x * Math.Sin(rot) + y * Math.Cos(rot)); }
                            // a full circle goes in as two half arcs (one vertex with its bulge would close on itself)
                            int halves = Math.Abs(sweep) > 2 * Math.PI - 1e-9 ? 2 : 1;
                            if (edge == 2) for (int s = 0; s < halves; s++) path.Vertices.Add(new LwPolylineVertex { Location = At(start + sweep * s / halves), Bulge = Math.Tan(sweep / halves / 4) });
                            else for (int s = 0; s < 16; s++) path.Vertices.Add(new LwPolylineVertex { Location = At(start + sweep * s / 16) });
                        }
                        else return null; // spline edges are not read
                    }
                }
                h.Paths.Add(path);
            }
            // the pattern's lines (group 78), each with its angle, base point, offset and dashes
            int lines = h.IsSolid ? 0 : Next(78);
            for (int n = 0; n < lines; n++)
            {
                Hatch.PatternLine line = new Hatch.PatternLine { Angle = Radians(D(53)), BasePoint = new XY(D(43), D(44)), Offset = new XY(D(45), D(46)) };
                for (int dashes = Next(79); line.DashLengths.Count < dashes; ) line.DashLengths.Add(D(49));
                h.PatternLines.Add(line);
            }
            h.PatternAngle = Radians(Dbl(r, 52));
            h.PatternScale = Dbl(r, 41, 1);
            return h;
        }

        private void ReadObject(string type, List<Pair> r)
        {
            NonGraphicalObject o;
            switch (type)
            {
                case "DICTIONARY":
                    {
                        CadDictionary d = !rootRead && Str(r, 330, "0").Trim() == "0" ? document.RootDictionary : new CadDictionary();
                        rootRead = true;
                        List<(string, ulong)> entries = new List<(string, ulong)>();
                        for (int k = 0; k + 1 < r.Count; k++)
                            if (r[k].Code == 3 && (r[k + 1].Code == 350 || r[k + 1].Code == 360)) entries.Add((r[k].Value, r[k + 1].Handle));
                        fixups.Add(() =>
                        {
                            foreach ((string name, ulong handle) in entries)
                                if (byHandle.TryGetValue(handle, out CadObject entry) && entry is NonGraphicalObject ng && !d.Contains(ng))
                                {
                                    ng.Name = name;
                                    if (d.GetEntry<NonGraphicalObject>(name) == null) d.Add(ng);
                                }
                        });
                        o = d;
                        break;
                    }
                case "XRECORD":
                    {
                        XRecord x = new XRecord();
                        int start = r.FindIndex(p => p.Code == 100 && p.Value.Trim() == "AcDbXrecord") + 1;
                        if (start > 0 && start < r.Count && r[start].Code == 280) start++;
                        for (int k = start; k > 0 && k < r.Count; k++) x.CreateEntry(r[k].Code, Value(r[k]));
                        o = x;
                        break;
                    }
                case "ACDB_BLOCKREPRESENTATION_DATA":
                    {
                        BlockRepresentationData b = new BlockRepresentationData { Version = (short)Int(r, 70, 1) };
                        if (r.Any(p => p.Code == 340)) { ulong h = r.First(p => p.Code == 340).Handle; fixups.Add(() => { if (byHandle.TryGetValue(h, out CadObject c)) b.Block = c as BlockRecord; }); }
                        o = b;
                        break;
                    }
                default:
                    // Object types other than dictionaries, XRecords and block representation data
                    // are dropped, whereas ACadSharp also reads layouts, groups, multiline styles
                    // and other objects.
                    return;
            }
            Finish(o, r);
        }

        /// <summary>The value of a pair by the type its group code has in DXF.</summary>
        private static object Value(Pair p)
        {
            int c = p.Code;
            if ((c >= 10 && c < 60) || (c >= 110 && c < 150) || (c >= 210 && c < 240) || (c >= 460 && c < 470) || (c >= 1010 && c < 1060)) return p.Double;
            if ((c >= 60 && c < 80) || (c >= 170 && c < 180) || (c >= 270 && c < 300) || (c >= 400 && c < 410) || (c >= 1060 && c < 1071)) return (short)p.Int;
            if ((c >= 90 && c < 100) || (c >= 420 && c < 430) || (c >= 440 && c < 460) || c == 1071) return p.Int;
            return p.Value;
        }

        private void ReadXData(CadObject o, List<Pair> r)
        {
            ExtendedData data = null;
            for (int k = 0; k < r.Count; k++)
            {
                Pair p = r[k];
                if (p.Code == 1001)
                {
                    string name = p.Value.Trim();
                    AppId app = document.AppIds.Contains(name) ? document.AppIds[name] : Add(document.AppIds, new AppId(name));
                    data = new ExtendedData();
                    if (!o.ExtendedData.TryGet(name, out _)) o.ExtendedData.Add(app, data);
                    continue;
                }
                if (data == null || p.Code < 1000) continue;
                switch (p.Code)
                {
                    case 1000: data.Records.Add(new ExtendedDataString(p.Value)); break;
                    case 1002: data.Records.Add(new ExtendedDataControlString(p.Value.Trim() == "}")); break;
                    case 1003: data.Records.Add(new ExtendedDataLayer(p.Value)); break;
                    case 1004:
                        {
                            string hex = p.Value.Trim();
                            byte[] bytes = new byte[hex.Length / 2];
                            for (int b = 0; b < bytes.Length; b++) bytes[b] = byte.Parse(hex.Substring(2 * b, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                            data.Records.Add(new ExtendedDataBinaryChunk(bytes));
                            break;
                        }
                    case 1005: data.Records.Add(new ExtendedDataHandle(p.Handle)); break;
                    case 1010: case 1011: case 1012: case 1013:
                        {
                            double y = k + 1 < r.Count && r[k + 1].Code == p.Code + 10 ? r[++k].Double : 0;
                            double z = k + 1 < r.Count && r[k + 1].Code == p.Code + 20 ? r[++k].Double : 0;
                            data.Records.Add(new ExtendedDataCoordinate(p.Code, new XYZ(p.Double, y, z)));
                            break;
                        }
                    case 1040: case 1041: case 1042: data.Records.Add(new ExtendedDataReal(p.Code, p.Double)); break;
                    case 1070: data.Records.Add(new ExtendedDataInteger16((short)p.Int)); break;
                    case 1071: data.Records.Add(new ExtendedDataInteger32(p.Int)); break;
                }
            }
        }
    }

    /// <summary>
    /// Stands in for the DWG reader: DWG is a binary format that this replacement does not read.
    /// </summary>
    public class DwgReader : IDisposable
    {
        /// <summary>The message with which DWG files are refused.</summary>
        public const string NotSupportedMessage = "DWG files cannot be read or written by this build (DWG is a binary format no available library handles here); save the drawing as DXF instead.";

        /// <summary>
        /// The stream is ignored and never disposed, unlike ACadSharp's DwgReader, which reads the
        /// DWG data from it.
        /// </summary>
        public DwgReader(Stream stream)
        {
        }
        public static CadDocument Read(string fileName)
        {
            // This always throws, whereas ACadSharp's DwgReader reads DWG files.
            throw new NotSupportedException(NotSupportedMessage);
        }
        public CadDocument Read()
        {
            // This always throws, whereas ACadSharp's DwgReader reads the document from the stream
            // it was given.
            throw new NotSupportedException(NotSupportedMessage);
        }
        public void Dispose()
        {
        }
    }

    /// <summary>
    /// Stands in for the DWG writer: DWG is a binary format that this replacement does not write.
    /// </summary>
    public class DwgWriter : IDisposable
    {
        /// <summary>
        /// Both arguments are ignored, while ACadSharp's DwgWriter writes the document to the
        /// stream as DWG.
        /// </summary>
        public DwgWriter(Stream stream, CadDocument document)
        {
        }
        public static void Write(string fileName, CadDocument document)
        {
            // This always throws, whereas ACadSharp's DwgWriter writes the document to the named
            // file as DWG.
            throw new NotSupportedException(DwgReader.NotSupportedMessage);
        }
        public void Write()
        {
            throw new NotSupportedException(DwgReader.NotSupportedMessage);
        }
        public void Dispose()
        {
        }
    }
}
