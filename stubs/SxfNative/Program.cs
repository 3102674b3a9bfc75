// Stands in for the SXF converter programs SxfReader_p21.exe and SxfReader_sfc.exe that RalveLin's
// SxfNativeReader and SxfNativeWriter start (the originals are not in the repository). Written from the
// protocol the kernel speaks:
//   reading: "SxfReader_xxx.exe input.xxx" in a working folder holding input.xxx; writes result.jsonl
//            (HEADER with Id 1, then one JSON line per TABLE/ASSEMBLY/element record, then DONE whose Id is
//            the number of records);
//   writing: "SxfReader_xxx.exe output.xxx" in a working folder holding write.bin ("SXFW0001", record count,
//            per record Kind, Id, Table, AssemblyType and the fields in the order of SxfSchema.json beside
//            this program; strings and arrays prefixed with a 32-bit count, strings in code page 932).
// The drawing file is an ISO 10303-21 file of SXF feature instances: in .p21 each record is the instance
// "#id=NAME_FEATURE(fields);", in .sfc (feature comment form) it is written as the comment
// "/*SXF\n#id = name_feature(fields)\nSXF*/". Field values are STEP values: integers, reals, 'strings' and
// (lists). Errors go to standard error with exit code 1.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

/// <summary>
/// Main picks the direction from whether write.bin exists in the working folder, after ReadSchema
/// has filled the static schema map that both directions use through Fields. For writing,
/// ReadBinary uses each record's Kind and Table or AssemblyType to find a Features entry, then
/// decodes that struct's fields in schema order, and Write renders them as STEP values with Step.
/// For reading, Read splits the DATA section into instances, finds each feature by its upper-cased
/// name, parses its arguments with Values, checks their count against the schema fields, and then
/// writes each value as JSON typed by its field.
/// </summary>
internal static class Program
{
    private sealed class Record
    {
        public string Kind;
        public int Id, Table, AssemblyType;
        public List<object> Values = new List<object>();
    }

    // Kind, table type or assembly type -> schema struct and feature name
    private static readonly (string kind, int number, string structName, string feature)[] Features =
    {
        ("TABLE", 1, "Layer_Struct", "LAYER_FEATURE"),
        ("TABLE", 2, "Predefined_Colour_Struct", "PRE_DEFINED_COLOUR_FEATURE"),
        ("TABLE", 3, "Userdefined_Colour_Struct", "USER_DEFINED_COLOUR_FEATURE"),
        ("TABLE", 4, "Predefined_Linetype_Struct", "PRE_DEFINED_FONT_FEATURE"),
        ("TABLE", 5, "Userdefined_Linetype_Struct", "USER_DEFINED_FONT_FEATURE"),
        ("TABLE", 6, "Line_Width_Struct", "WIDTH_FEATURE"),
        ("TABLE", 7, "Text_Font_Struct", "TEXT_FONT_FEATURE"),
        ("ASSEMBLY", 1, "Sheet_Struct", "DRAWING_SHEET_FEATURE"),
        ("ASSEMBLY", 2, "Sfigorg_Struct", "SFIG_ORG_FEATURE"),
        ("ASSEMBLY", 3, "Ccurve_Org_Struct", "COMPOSITE_CURVE_ORG_FEATURE"),
        ("LINE", 0, "Line_Struct", "LINE_FEATURE"),
        ("POLYLINE", 0, "Polyline_Struct", "POLYLINE_FEATURE"),
        ("CIRCLE", 0, "Circle_Struct", "CIRCLE_FEATURE"),
        ("ARC", 0, "Arc_Struct", "ARC_FEATURE"),
        ("ELLIPSE", 0, "Ellipse_Struct", "ELLIPSE_FEATURE"),
        ("ELLIPSE_ARC", 0, "Ellipse_Arc_Struct", "ELLIPSE_ARC_FEATURE"),
        ("TEXT", 0, "Text_Struct", "TEXT_STRING_FEATURE"),
        ("SPLINE", 0, "Spline_Struct", "SPLINE_FEATURE"),
        ("POINT_MARKER", 0, "Point_Marker_Struct", "POINT_MARKER_FEATURE"),
        ("SFIG_LOCATE", 0, "Sfigloc_Struct", "SFIG_LOCATE_FEATURE"),
        ("LINEAR_DIMENSION", 0, "LinearDim_Struct", "LINEAR_DIM_FEATURE"),
        ("ANGULAR_DIMENSION", 0, "AngularDim_Struct", "ANGULAR_DIM_FEATURE"),
        ("CURVE_DIMENSION", 0, "CurveDim_Struct", "CURVE_DIM_FEATURE"),
        ("RADIUS_DIMENSION", 0, "RadiusDim_Struct", "RADIUS_DIM_FEATURE"),
        ("DIAMETER_DIMENSION", 0, "DiameterDim_Struct", "DIAMETER_DIM_FEATURE"),
        ("FILL_AREA_STYLE_COLOUR", 0, "Fill_area_style_colour_Struct", "FILL_AREA_STYLE_COLOUR_FEATURE"),
        ("FILL_AREA_STYLE_HATCHING", 0, "Fill_area_style_hatching_Struct", "FILL_AREA_STYLE_HATCHING_FEATURE"),
        ("CLOTHOID", 0, "Clothoid_Struct", "CLOTHOID_FEATURE"),
    };

    private static Dictionary<string, List<(string name, string type)>> schema;
    private static readonly Encoding ShiftJis = Encoding.GetEncoding(932);

    private static int Main(string[] args)
    {
        try
        {
            if (args.Length != 1) throw new InvalidDataException("usage: " + AppDomain.CurrentDomain.FriendlyName + " input.p21|input.sfc|output.p21|output.sfc");
            string extension = Path.GetExtension(args[0]).ToLowerInvariant();
            if (extension != ".p21" && extension != ".sfc") throw new InvalidDataException("the file must be .p21 or .sfc");
            schema = ReadSchema(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SxfSchema.json"));
            if (File.Exists("write.bin")) Write(ReadBinary("write.bin"), args[0], extension == ".sfc");
            else Read(args[0], extension == ".sfc");
            return 0;
        }
        catch (Exception ex) when (ex is InvalidDataException || ex is IOException || ex is FormatException || ex is ArgumentException || ex is OverflowException)
        {
            Console.Error.WriteLine("SXF: " + ex.Message);
            return 1;
        }
    }

    private static Dictionary<string, List<(string, string)>> ReadSchema(string file)
    {
        var res = new Dictionary<string, List<(string, string)>>();
        foreach (Match s in Regex.Matches(File.ReadAllText(file), "\"(\\w+)\"\\s*:\\s*\\[(.*?)\\]\\s*[,}]", RegexOptions.Singleline))
            res[s.Groups[1].Value] = Regex.Matches(s.Groups[2].Value, "\\{\\s*\"name\"\\s*:\\s*\"(\\w+)\"\\s*,\\s*\"type\"\\s*:\\s*\"([\\w\\[\\]]+)\"\\s*\\}").Cast<Match>().Select(m => (m.Groups[1].Value, m.Groups[2].Value)).ToList();
        if (res.Count == 0) throw new InvalidDataException("SxfSchema.json holds no structs");
        return res;
    }

    private static (string kind, int number, string structName, string feature) FeatureOf(Record r)
    {
        int number = r.Kind == "TABLE" ? r.Table : r.Kind == "ASSEMBLY" ? r.AssemblyType : 0;
        foreach (var f in Features) if (f.kind == r.Kind && f.number == number) return f;
        throw new InvalidDataException("unknown record " + r.Kind + " " + number);
    }

    private static List<(string name, string type)> Fields(string structName) =>
        schema.TryGetValue(structName, out var fields) ? fields : throw new InvalidDataException("SxfSchema.json has no " + structName);

    // ---- writing: write.bin -> drawing file ----

    private static List<Record> ReadBinary(string file)
    {
        using (BinaryReader reader = new BinaryReader(File.OpenRead(file)))
        {
            if (Encoding.ASCII.GetString(reader.ReadBytes(8)) != "SXFW0001") throw new InvalidDataException("write.bin has no SXFW0001 header");
            int count = reader.ReadInt32();
            List<Record> res = new List<Record>();
            for (int i = 0; i < count; i++)
            {
                Record r = new Record { Kind = String(reader), Id = reader.ReadInt32(), Table = reader.ReadInt32(), AssemblyType = reader.ReadInt32() };
                foreach (var field in Fields(FeatureOf(r).structName))
                {
                    switch (field.type)
                    {
                        case "int": r.Values.Add(reader.ReadInt32()); break;
                        case "double": r.Values.Add(reader.ReadDouble()); break;
                        case "string": r.Values.Add(String(reader)); break;
                        case "int[]": r.Values.Add(Enumerable.Range(0, Count(reader)).Select(_ => (object)reader.ReadInt32()).ToList()); break;
                        case "double[]": r.Values.Add(Enumerable.Range(0, Count(reader)).Select(_ => (object)reader.ReadDouble()).ToList()); break;
                        default: throw new InvalidDataException("unknown field type " + field.type);
                    }
                }
                res.Add(r);
            }
            return res;
        }
    }

    private static int Count(BinaryReader reader)
    {
        int n = reader.ReadInt32();
        if (n < 0 || n > 100000000) throw new InvalidDataException("bad length in write.bin");
        return n;
    }

    private static string String(BinaryReader reader) => ShiftJis.GetString(reader.ReadBytes(Count(reader)));

    private static string Step(object value)
    {
        switch (value)
        {
            case int i: return i.ToString(CultureInfo.InvariantCulture);
            case double d:
                {
                    string s = d.ToString("R", CultureInfo.InvariantCulture);
                    if (s.IndexOf('.') >= 0) return s;
                    int e = s.IndexOf('E');
                    return e < 0 ? s + "." : s.Substring(0, e) + "." + s.Substring(e);
                }
            case string s: return "'" + s.Replace("'", "''") + "'";
            case List<object> list: return "(" + string.Join(",", list.Select(Step)) + ")";
            default: throw new InvalidDataException("unknown value");
        }
    }

    private static void Write(List<Record> records, string file, bool comments)
    {
        StringBuilder text = new StringBuilder();
        text.Append("ISO-10303-21;\nHEADER;\nFILE_DESCRIPTION(('SCADEC level2 feature_mode'),'2;1');\n");
        text.Append("FILE_NAME(" + Step(file) + "," + Step(DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)) + ",(''),(''),'SxfNative','CyneVia','');\n");
        text.Append("FILE_SCHEMA(('ASSOCIATIVE_DRAUGHTING'));\nENDSEC;\nDATA;\n");
        foreach (Record r in records)
        {
            string feature = FeatureOf(r).feature;
            string args = string.Join(",", r.Values.Select(Step));
            if (comments) text.Append("/*SXF\n#" + r.Id + " = " + feature.ToLowerInvariant() + "(" + args + ")\nSXF*/\n");
            else text.Append("#" + r.Id + "=" + feature + "(" + args + ");\n");
        }
        text.Append("ENDSEC;\nEND-ISO-10303-21;\n");
        File.WriteAllBytes(file, ShiftJis.GetBytes(text.ToString()));
    }

    // ---- reading: drawing file -> result.jsonl ----

    private static void Read(string file, bool comments)
    {
        string text = ShiftJis.GetString(File.ReadAllBytes(file));
        if (!text.TrimStart().StartsWith("ISO-10303-21;", StringComparison.Ordinal)) throw new InvalidDataException("the file does not start with ISO-10303-21;");
        int data = text.IndexOf("DATA;", StringComparison.Ordinal), end = text.LastIndexOf("ENDSEC;", StringComparison.Ordinal);
        if (data < 0 || end < data) throw new InvalidDataException("the file has no DATA section");
        text = text.Substring(data + 5, end - data - 5);
        List<string> instances = new List<string>();
        if (comments)
        {
            foreach (Match m in Regex.Matches(text, @"/\*SXF\s*(.*?)\s*SXF\*/", RegexOptions.Singleline)) instances.Add(m.Groups[1].Value);
            if (Regex.Replace(text, @"/\*SXF.*?SXF\*/", "", RegexOptions.Singleline).Trim().Length != 0) throw new InvalidDataException("text outside the SXF feature comments");
        }
        else
        {
            // instances end with a semicolon outside quotes
            StringBuilder current = new StringBuilder();
            bool quoted = false;
            foreach (char c in Regex.Replace(text, @"/\*.*?\*/", "", RegexOptions.Singleline))
            {
                current.Append(c);
                if (c == '\'') quoted = !quoted;
                else if (c == ';' && !quoted) { instances.Add(current.ToString().Trim()); current.Clear(); }
            }
            if (current.ToString().Trim().Length != 0) instances.Add(current.ToString().Trim());
        }
        StringBuilder json = new StringBuilder();
        json.Append("{\"Kind\":\"HEADER\",\"Id\":1,\"Data\":{\"version\":\"3.1\"}}\n");
        foreach (string instance in instances)
        {
            Match m = Regex.Match(instance, @"^#(\d+)\s*=\s*(\w+)\s*\((.*)\)\s*" + (comments ? "" : ";") + @"\s*$", RegexOptions.Singleline);
            if (!m.Success) throw new InvalidDataException("malformed feature: " + Shorten(instance));
            string name = m.Groups[2].Value.ToUpperInvariant();
            var f = Features.FirstOrDefault(x => x.feature == name);
            if (f.feature == null) throw new InvalidDataException("unknown feature " + name);
            int pos = 0;
            List<object> values = Values(m.Groups[3].Value, ref pos);
            var fields = Fields(f.structName);
            if (values.Count != fields.Count) throw new InvalidDataException(name + " needs " + fields.Count + " values, found " + values.Count);
            json.Append("{\"Kind\":\"" + f.kind + "\",\"Id\":" + m.Groups[1].Value);
            if (f.kind == "TABLE") json.Append(",\"Table\":" + f.number);
            if (f.kind == "ASSEMBLY") json.Append(",\"AssemblyType\":" + f.number);
            json.Append(",\"Data\":{");
            for (int i = 0; i < fields.Count; i++)
            {
                if (i > 0) json.Append(',');
                json.Append(Json(fields[i].name)).Append(':').Append(Json(values[i], fields[i].type, name));
            }
            json.Append("}}\n");
        }
        json.Append("{\"Kind\":\"DONE\",\"Id\":" + instances.Count + "}\n");
        File.WriteAllText("result.jsonl", json.ToString(), new UTF8Encoding(false));
    }

    private static string Shorten(string s) => s.Length > 60 ? s.Substring(0, 60) + "..." : s;

    /// <summary>The comma separated values up to the closing bracket (or the end).</summary>
    private static List<object> Values(string s, ref int i)
    {
        List<object> res = new List<object>();
        while (true)
        {
            while (i < s.Length && char.IsWhiteSpace(s[i])) i++;
            if (i >= s.Length || s[i] == ')') { i++; return res; }
            if (s[i] == '(') { i++; res.Add(Values(s, ref i)); }
            else if (s[i] == '\'')
            {
                StringBuilder b = new StringBuilder();
                for (i++; ; i++)
                {
                    if (i >= s.Length) throw new InvalidDataException("the string is not closed");
                    if (s[i] == '\'') { if (i + 1 < s.Length && s[i + 1] == '\'') { b.Append('\''); i++; } else { i++; break; } }
                    else b.Append(s[i]);
                }
                res.Add(b.ToString());
            }
            else
            {
                int start = i;
                while (i < s.Length && s[i] != ',' && s[i] != ')') i++;
                string number = s.Substring(start, i - start).Trim();
                if (!double.TryParse(number, NumberStyles.Float, CultureInfo.InvariantCulture, out double d)) throw new InvalidDataException("not a number: " + Shorten(number));
                res.Add(d);
            }
            while (i < s.Length && char.IsWhiteSpace(s[i])) i++;
            if (i < s.Length && s[i] == ',') i++;
        }
    }

    private static string Json(string s)
    {
        StringBuilder b = new StringBuilder("\"");
        foreach (char c in s)
        {
            if (c == '"' || c == '\\') b.Append('\\').Append(c);
            else if (c < ' ') b.Append("\\u").Append(((int)c).ToString("x4"));
            else b.Append(c);
        }
        return b.Append('"').ToString();
    }

    private static string Json(object value, string type, string feature)
    {
        switch (type)
        {
            case "string": return Json(value as string ?? throw new InvalidDataException(feature + ": a string expected"));
            case "int": return ((int)Number(value, feature)).ToString(CultureInfo.InvariantCulture);
            case "double": return Number(value, feature).ToString("R", CultureInfo.InvariantCulture);
            default:
                List<object> list = value as List<object> ?? throw new InvalidDataException(feature + ": a list expected");
                return "[" + string.Join(",", list.Select(v => type == "int[]" ? ((int)Number(v, feature)).ToString(CultureInfo.InvariantCulture) : Number(v, feature).ToString("R", CultureInfo.InvariantCulture))) + "]";
        }
    }

    private static double Number(object value, string feature)
    {
        if (value is double d && !double.IsNaN(d) && !double.IsInfinity(d)) return d;
        throw new InvalidDataException(feature + ": a number expected");
    }
}
