/*
 * Exports a block whose user data holds a JSON dynamic-block description into ACadSharp objects.
 * TryCreate parses the JSON, clones its nodes, takes an origin from the base-point parameter, and
 * declines with a reason when Validate or the definition's own check objects. After creation,
 * AttachState tags the appearance block's entities with extended data. It also hangs a
 * representation dictionary on the insert, holding one cached xrecord per parameter and per scale
 * or stretch action. Stored points are shifted by origin, and cached points by the reference's
 * local base point.
 */
using System.Collections.Concurrent;
using System.Drawing;
using System.Globalization;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using ACadSharp;
using ACadSharp.Classes;
using ACadSharp.Entities;
using ACadSharp.Objects;
using ACadSharp.Objects.Evaluations;
using ACadSharp.Tables;
using ACadSharp.XData;
using CSMath;
using RalveLin.GeoObject;
using EvaluationExpression = ACadSharp.Objects.Evaluations.EvaluationExpression;
using EvaluationGraph = ACadSharp.Objects.Evaluations.EvaluationGraph;
using DxfDocument = ACadSharp.CadDocument;
using Block = RalveLin.GeoObject.Block;
using Line = RalveLin.GeoObject.Line;
using Polyline = RalveLin.GeoObject.Polyline;
using Ellipse = RalveLin.GeoObject.Ellipse;
using Path = RalveLin.GeoObject.Path;
namespace RalveLin.DXF;

// CyneVia block → ACad#.
sealed class AcadSharpDynamicBlockExport
{
    /// <summary>
    /// Reflected setters for Node.Data1 to Data4 in that order; LinkGraph fills them with first
    /// input, last input, first output and last output edge indexes.
    /// </summary>
    static readonly PropertyInfo[] nodeLinks = Enumerable.Range(1, 4).Select(i => typeof(EvaluationGraph.Node).GetProperty("Data" + i)!).ToArray();
    /// <summary>
    /// Node kinds Validate accepts; a single node of any other kind rejects the whole block.
    /// </summary>
    static readonly HashSet<string> supported = new()
    { "BlockLinearParameter", "BlockRotationParameter", "BlockVisibilityParameter", "BlockBasePointParameter",
      "BlockStretchAction", "BlockRotationAction", "BlockEditorGrip", "BlockLinearGrip", "BlockRotationGrip",
      "BlockVisibilityGrip", "BlockGripLocationComponent", "BlockScaleAction", "BlockArrayAction",
      "BlockXYParameter", "BlockXYGrip", "BlockPolarParameter", "BlockPolarGrip", "BlockFlipParameter",
      "BlockFlipGrip", "BlockFlipAction", "BlockPolarStretchAction", "BlockLookupParameter", "BlockLookupGrip", "BlockLookupAction" };

    /// <summary>
    /// Nodes are cloned so they stay readable after TryCreate disposes the JsonDocument they came
    /// from.
    /// </summary>
    readonly Block source; readonly JsonElement[] nodes;
    /// <summary>
    /// entityIndexes maps an entity handle string to a child index in source; origin is subtracted
    /// from every point read through Point.
    /// </summary>
    readonly Dictionary<string, int> entityIndexes; readonly XYZ origin;
    /// <summary>
    /// Flip parameter id to grip id; AttachState writes an extra grip xrecord only for parameters
    /// that have an entry here.
    /// </summary>
    readonly Dictionary<int, int> flipGripIds = new();
    /// <summary>
    /// Indexed by source child index; each entry lists the entity numbers of that child's output
    /// entities, consumed in order by TagAppearance.
    /// </summary>
    int[][] nativeEntityIndexes;

    /// <summary>
    /// True when any lookup action has a column whose EditorMatchName text is exactly "False".
    /// </summary>
    internal bool HasNameMatchExclusions =>
        nodes.Any(n => Text(n, "Kind") == "BlockLookupAction" && Items(n, "Columns").Any(c => Text(c, "EditorMatchName") == "False"));

    /// <summary>
    /// True when any lookup column holds an editor expression that is not an invariant-culture
    /// number; "1.5" parses, "A+1" does not.
    /// </summary>
    internal bool HasLookupExpressions =>
        nodes.Any(n => Text(n, "Kind") == "BlockLookupAction" && Items(n, "Columns").Any(c =>
            Items(c, "EditorExpressions").Any(e => !double.TryParse(e.GetString(), NumberStyles.Float, CultureInfo.InvariantCulture, out _))));

    /// <summary>
    /// These helpers forward to DynamicBlockDefinition so both classes read the JSON the same way.
    /// </summary>
    static JsonElement Get(JsonElement n, string key) => DynamicBlockDefinition.Get(n, key);
    static string Text(JsonElement n, string key) => DynamicBlockDefinition.Text(n, key);
    static double Num(JsonElement n, string key, double fallback = 0) => DynamicBlockDefinition.Number(n, key, fallback);
    static int Id(JsonElement n) => DynamicBlockDefinition.Id(n);
    static JsonElement[] Items(JsonElement n, string key) => DynamicBlockDefinition.Items(n, key);
    /// <summary>
    /// Missing or non-boolean text such as "yes" yields fallback.
    /// </summary>
    static bool Flag(JsonElement n, string key, bool fallback = false) => bool.TryParse(Text(n, key), out var value) ? value : fallback;
    /// <summary>
    /// Example: origin (10,5,0) and a stored point (12,5,0) give (2,0,0).
    /// </summary>
    XYZ Point(JsonElement n, string key) => Coordinates(n, key) - origin;
    static XYZ Coordinates(JsonElement n, string key) { var p = Get(n, key); return new XYZ(Num(p, "X"), Num(p, "Y"), Num(p, "Z")); }

    /// <summary>
    /// Uses the Location of the first base-point parameter when all three coordinates are finite;
    /// otherwise, and on malformed JSON, falls back to RefPoint.
    /// </summary>
    internal static GeoPoint GetBasePoint(Block source)
    {
        if (source.UserData["CyneVia.DynamicBlock.v1"] is string json)
        {
            try
            {
                using var document = JsonDocument.Parse(json);
                var basePoint = Items(document.RootElement, "Nodes").FirstOrDefault(n => Text(n, "Kind") == "BlockBasePointParameter");
                if (Get(basePoint, "Location").ValueKind == JsonValueKind.Object)
                {
                    var location = DynamicBlockDefinition.Point(basePoint, "Location");
                    if (double.IsFinite(location.x) && double.IsFinite(location.y) && double.IsFinite(location.z)) return location;
                }
            }
            catch (JsonException) { }
        }
        return source.RefPoint;
    }

    /// <summary>
    /// Point at the first-to-second distance along +X from the first point; first (1,1,0) and
    /// second (4,5,0) give length 5 and (6,1,0).
    /// </summary>
    XYZ RotationReference(JsonElement n)
    { var first = Point(n, "FirstPoint"); return first + new XYZ((Point(n, "SecondPoint") - first).GetLength(), 0, 0); }

    static EvalConnection Connection(int id, string name) => new() { Id = id, Name = name };

    /// <summary>
    /// Checks connections in this fixed order and returns the first nonzero id, so an action with
    /// several connections is driven by the earliest listed; 0 means none.
    /// </summary>
    static int DriverId(JsonElement action)
    {
        foreach (var connection in new[] { "EndXDeltaConnection", "AngleDeltaConnection", "ScaleConnection", "XConnection", "BaseConnection", "FlipConnection", "BaseXDeltaConnection" })
            if (Id(Get(action, connection)) != 0) return Id(Get(action, connection));
        return 0;
    }

    /// <summary>
    /// A non-object Entities value, a non-integer index or a duplicate handle throws here;
    /// TryCreate catches those exception types.
    /// </summary>
    AcadSharpDynamicBlockExport(Block source, JsonElement root)
    { this.source = source; var b = GetBasePoint(source); origin = new XYZ(b.x, b.y, b.z);
      nodes = Items(root, "Nodes").Select(n => n.Clone()).ToArray();
      entityIndexes = Get(root, "Entities").EnumerateObject().ToDictionary(p => p.Name, p => p.Value.GetInt32()); }

    /// <summary>
    /// Returns null with a null reason when the block has no JSON, null with a reason when checks
    /// fail, and the exporter with a null reason on success.
    /// </summary>
    internal static AcadSharpDynamicBlockExport? TryCreate(Block source, out string? reason)
    {
        reason = null;
        if (source.UserData["CyneVia.DynamicBlock.v1"] is not string json) return null;
        try
        {
            using var document = JsonDocument.Parse(json);
            var exporter = new AcadSharpDynamicBlockExport(source, document.RootElement);
            // The definition's own unsupported check runs only when Validate passes, so Validate's
            // reason wins.
            reason = exporter.Validate() ?? new DynamicBlockDefinition(source, json).UnsupportedReason;
            return reason is null ? exporter : null;
        }
        catch (Exception exception) when (exception is JsonException or InvalidOperationException or ArgumentException)
        { reason = "パラメーター情報を読み取れません。"; return null; }
    }

    /// <summary>
    /// Returns the first failing check's user-facing reason in a fixed order, or null when
    /// everything can be exported.
    /// </summary>
    string? Validate()
    {
        var unsupported = nodes.Where(n => DynamicBlockDefinition.FaceActionKinds.Contains(Text(n, "Kind")))
            .Select(n => DynamicBlockEditSession.KindLabel(Text(n, "Kind"))).Distinct().ToArray();
        if (unsupported.Length > 0) return string.Join("・", unsupported) + "はJDC専用です。DWG/DXFでは現在の形状を保存し、このブロックの動作情報を除外します。";
        // A parameter counts as planar only when both points have Z and the normal has X and Y
        // within 1e-8 of zero.
        if (nodes.Any(n => Text(n, "Kind").EndsWith("Parameter") && (Math.Abs(Num(Get(n, "FirstPoint"), "Z")) > 1.0e-8 || Math.Abs(Num(Get(n, "SecondPoint"), "Z")) > 1.0e-8 || Math.Abs(Num(Get(n, "ParameterNormal"), "X")) > 1.0e-8 || Math.Abs(Num(Get(n, "ParameterNormal"), "Y")) > 1.0e-8)))
            return "3D作業平面のパラメーターはJDC専用です。DWG/DXFでは現在の形状で保存します。";
        if (nodes.Any(n => n.ValueKind != JsonValueKind.Object || string.IsNullOrEmpty(Text(n, "Kind")))) return "読み取れていない設定が含まれるため、現在の形状で保存します。";
        if (nodes.Length == 0 || nodes.Any(n => !supported.Contains(Text(n, "Kind")))) return "この動作はDWG/DXFへの動作付き保存の対象外です。";
        // Ids must be positive and unique because AttachState names xrecords by id and actions
        // find their drivers by id.
        if (nodes.Select(Id).Distinct().Count() != nodes.Length || nodes.Any(n => Id(n) <= 0)) return "パラメーターの識別情報が不正です。";
        // Rejects a rotation driven by a different parameter that does not list the array's driver
        // in ParametersIds yet shares an entity handle with the array.
        foreach (var array in nodes.Where(n => Text(n, "Kind") == "BlockArrayAction"))
            if (nodes.Any(n => Text(n, "Kind") == "BlockRotationAction" && DriverId(n) != DriverId(array) &&
                !Items(n, "ParametersIds").Any(p => (int)DynamicBlockDefinition.Number(p) == DriverId(array)) &&
                Items(n, "Entities").Any(e => Items(array, "Entities").Any(a => Text(a, "Handle") == Text(e, "Handle")))))
                return "同じ図形への独立した回転・配列の組み合わせは、現在の形状で保存します。回転対象に配列のパラメーターを含めてください。";
        foreach (var node in nodes)
        {
            var kind = Text(node, "Kind");
            // Raw coordinates are compared; shifting by origin would not change the outcome.
            if (kind == "BlockXYParameter" && (Coordinates(node, "SecondPoint").X < Coordinates(node, "FirstPoint").X || Coordinates(node, "SecondPoint").Y < Coordinates(node, "FirstPoint").Y))
                return "負方向のXYパラメーターは現在の形状で保存します。";
            if (kind == "BlockVisibilityParameter" && Items(node, "States").Length == 0)
                return "可視状態が未登録です。";
            if (kind == "BlockVisibilityParameter" &&
                Items(node, "States").Any(s => Items(Get(s, "Value"), "Expressions").Length != 0))
                return "パラメーター自体の表示を切り替える可視状態は、現在の形状で保存します。";
            // Every action except lookup must be driven by a parameter of a matching kind, per the
            // switch below.
            if (kind.EndsWith("Action") && kind != "BlockLookupAction")
            {
                var driver = DriverId(node); var driverNode = nodes.FirstOrDefault(v => Id(v) == driver); var dk = Text(driverNode, "Kind");
                bool ok = kind switch { "BlockStretchAction" => dk == "BlockLinearParameter", "BlockRotationAction" => dk == "BlockRotationParameter", "BlockScaleAction" => dk == "BlockLinearParameter" || dk == "BlockPolarParameter", "BlockArrayAction" => dk == "BlockLinearParameter" || dk == "BlockPolarParameter" || dk == "BlockXYParameter", "BlockFlipAction" => dk == "BlockFlipParameter", "BlockPolarStretchAction" => dk == "BlockPolarParameter", _ => false };
                if (!ok) return "動作とパラメーターの組み合わせが保存対象外です。";
                if (kind == "BlockScaleAction" && Num(node, "ScaleType") != 0) return "方向別の尺度変更は現在の形状で保存します。";
                // An XY-driven array needs strictly positive column and row offsets.
                if (kind == "BlockArrayAction" && dk == "BlockXYParameter" && (Num(node, "ColumnOffset") <= 0 || Num(node, "RowOffset") <= 0))
                    return "行・列いずれかの間隔が0のXY配列は現在の形状で保存します。両方向の間隔を正の数にしてください。";
                // Each stretch binding must resolve to a valid child; only lines, polylines, paths
                // made solely of lines, and circles whose point indexes are all 0 pass.
                foreach (var b in Items(node, "StretchBindings"))
                {
                    if (!entityIndexes.TryGetValue(Text(Get(b, "Entity"), "Handle"), out var i) || i < 0 || i >= source.Count) return "ストレッチ対象の図形がありません。";
                    if (source.Child(i) is not Line && source.Child(i) is not Polyline &&
                        !(source.Child(i) is Ellipse ellipse && ellipse.IsCircle && Items(b, "PointIndexes").All(v => DynamicBlockDefinition.Number(v) == 0)) &&
                        !(source.Child(i) is Path path && path.Curves.All(c => c is Line)))
                        return "曲線の部分ストレッチはDWG/DXFへの動作付き保存の対象外です。";
                }
            }
        }
        return null;
    }

    /// <summary>
    /// Rejects a placement when an XY parameter's X or Y value parses negative; a non-numeric value
    /// makes double.Parse throw.
    /// </summary>
    internal string? ValidateState(BlockRef reference)
    {
        // AutoCAD's XY distance must never be negative.
        var xyParameters = nodes.Where(node => Text(node, "Kind") == "BlockXYParameter").Select(Id).ToHashSet();
        if (reference.DynamicBlockValues.Any(v => xyParameters.Contains(Id(v.Parameter)) &&
            (v.Component == "X" || v.Component == "Y") && double.Parse(v.Value, CultureInfo.InvariantCulture) < 0))
            return "負のXY距離を持つ配置は現在の形状で保存します。AutoCADのXY距離は負の値を受け付けません。";
        return null;
    }

    /// <summary>
    /// Missing fields read as 0 through Num; the set type is the integer Type cast to the enum.
    /// </summary>
    static ParameterValueSet Limits(JsonElement n, string key = "ValueSet") { var v = Get(n,key); var s = new ParameterValueSet { Type=(ParameterValueSetType)(int)Num(v,"Type"), Minimum=Num(v,"Minimum"), Maximum=Num(v,"Maximum"), Increment=Num(v,"Increment") }; s.AllowedValues.AddRange(Items(v,"AllowedValues").Select(x=>DynamicBlockDefinition.Number(x))); return s; }

    /// <summary>
    /// Adds one edge per link, with the link's value as TrackedCount, then threads each node's
    /// input and output edges into doubly linked lists. A link to an unknown expression id throws,
    /// and so do duplicate expression ids.
    /// </summary>
    static void LinkGraph(EvaluationGraph graph, Dictionary<(int From,int To),int> links)
    {
        var map = graph.Nodes.ToDictionary(n=>n.Expression.Id,n=>n.Index);
        foreach (var link in links)
            graph.Edges.Add(new EvaluationGraph.Edge { Index=graph.Edges.Count, FromNodeIndex=map[link.Key.From], ToNodeIndex=map[link.Key.To], TrackedCount=link.Value, Data1=-1,Data2=-1,Data3=-1,Data4=-1,Data5=-1 });
        foreach (var node in graph.Nodes)
        {
            var inputs = graph.Edges.Where(e=>e.ToNodeIndex==node.Index).ToArray();
            var outputs = graph.Edges.Where(e=>e.FromNodeIndex==node.Index).ToArray();
            // Example: a node with input edges 2 and 5 and no outputs gets heads (2,5,-1,-1).
            var heads = new[] { inputs.FirstOrDefault()?.Index ?? -1, inputs.LastOrDefault()?.Index ?? -1, outputs.FirstOrDefault()?.Index ?? -1, outputs.LastOrDefault()?.Index ?? -1 };
            for (int i=0;i<heads.Length;i++) nodeLinks[i].SetValue(node,heads[i]);
            // Data1/Data2 hold previous/next among a node's inputs and Data3/Data4 among its
            // outputs; inputs 2 and 5 give edge 2 (-1,5) and edge 5 (2,-1), while Data5 stays -1.
            for (int i=0;i<inputs.Length;i++) { inputs[i].Data1 = i==0 ? -1 : inputs[i-1].Index; inputs[i].Data2 = i+1==inputs.Length ? -1 : inputs[i+1].Index; }
            for (int i=0;i<outputs.Length;i++) { outputs[i].Data3 = i==0 ? -1 : outputs[i-1].Index; outputs[i].Data4 = i+1==outputs.Length ? -1 : outputs[i+1].Index; }
        }
    }

    /// <summary>
    /// Adds a class once per object name; rotation actions get an explicit class name, every other
    /// object uses its subclass marker.
    /// </summary>
    static void RegisterClass(CadDocument document, CadObject value)
    {
        if (document.Classes.Contains(value.ObjectName)) return;
        document.Classes.Add(new DxfClass { DxfName = value.ObjectName,
            CppClassName = value is BlockRotationAction ? "AcDbBlockRotateAction" : value.SubclassMarker,
            IsAnEntity = false,
            ProxyFlags = ProxyFlags.EraseAllowed | ProxyFlags.CloningAllowed | ProxyFlags.DisablesProxyWarningDialog,
            DwgVersion = ACadVersion.AC1018 });
    }

    /// <summary>
    /// Does nothing when the insert uses the definition itself, since there is then no separate
    /// appearance block to tag or cache.
    /// </summary>
    internal void AttachState(CadDocument document, BlockRecord definition, Insert insert, BlockRef reference)
    {
        BlockRecord appearance = insert.Block; if (appearance == definition) return;
        var tag = GetApp(document, "AcDbBlockRepETag");
        TagAppearance(document, appearance, reference.EvaluatedDefinition, tag);
        // The appearance block's tag carries the definition's handle, linking it back to the
        // definition.
        SetData(appearance, GetApp(document, "AcDbBlockRepBTag"), new ExtendedDataInteger16(1), new ExtendedDataHandle(definition.Handle));
        var repData = new BlockRepresentationData { Name = "AcDbRepData", Block = definition, Version = 1 };
        // Nesting: insert extended dictionary, then AcDbBlockRepresentation holding AcDbRepData
        // and AppDataCache, then ACAD_ENHANCEDBLOCKDATA holding the xrecords.
        var rep = new CadDictionary("AcDbBlockRepresentation"); insert.CreateExtendedDictionary().Add(rep); rep.Add(repData);
        var cache = new CadDictionary("AppDataCache"); rep.Add(cache); var data = new CadDictionary("ACAD_ENHANCEDBLOCKDATA"); cache.Add(data);
        // Keys are the parameter id plus a suffix, such as "7:Visibility"; a missing key read
        // later throws KeyNotFoundException.
        var values = reference.DynamicBlockValues.ToDictionary(v => v.Key, v => v.Value);
        // Cached points are relative to the reference's local base point, not to origin.
        XYZ cacheOrigin = new(reference.DynamicLocalBasePoint.x, reference.DynamicLocalBasePoint.y, reference.DynamicLocalBasePoint.z);
        foreach (var node in nodes.Where(n => Text(n, "Kind").EndsWith("Parameter")))
        {
            string kind = Text(node, "Kind");
            // Each kind gets a fixed integer pair; unlisted kinds take the default pair, and
            // lookup parameters are overridden just below.
            int qun = kind switch
            {
                "BlockBasePointParameter" => 82437801,
                "BlockFlipParameter" => 6887019,
                "BlockLinearParameter" => 18597260,
                "BlockRotationParameter" => 50242585,
                "BlockXYParameter" => 2550941,
                "BlockPolarParameter" => 11323277,
                _ => 135625452
            };
            int legacy = kind switch
            {
                "BlockBasePointParameter" => 112294725,
                "BlockFlipParameter" => 9372877,
                "BlockLinearParameter" => 25303744,
                "BlockRotationParameter" => 68333042,
                "BlockXYParameter" => 3467982,
                "BlockPolarParameter" => 15401870,
                _ => 184556386
            };
            if (kind == "BlockLookupParameter") { qun = 18605567; legacy = 25317787; }
            int id = Id(node);
            // The xrecord is named by the parameter id, which Validate has made unique.
            var xr = new XRecord(id.ToString(CultureInfo.InvariantCulture)); data.Add(xr);
            // Two 1071 integers followed by 70 values 25 and 104 form the header that action
            // records repeat too.
            xr.CreateEntry(1071, qun); xr.CreateEntry(1071, legacy); xr.CreateEntry(70, (short)25); xr.CreateEntry(70, (short)104);
            // Visibility and lookup parameters store their location and current state text instead
            // of endpoints.
            if (kind == "BlockVisibilityParameter" || kind == "BlockLookupParameter")
            {
                xr.CreateEntry(10, Coordinates(node,"Location") - cacheOrigin);
                xr.CreateEntry(1, values[id + (kind == "BlockLookupParameter" ? ":Lookup" : ":Visibility")]);
            }
            else
            {
                // Other kinds store the reference's current endpoints shifted into cache space.
                reference.DynamicExportEndPoints(id, out var op, out var ep);
                XYZ first = new XYZ(op.x, op.y, op.z) - cacheOrigin;
                XYZ second = new XYZ(ep.x, ep.y, ep.z) - cacheOrigin;
                var frame = reference.DynamicParameterFrame(id);
                // Adds origin back to reach source coordinates, applies the parameter frame, then
                // shifts by cacheOrigin; with an identity frame, origin (10,0,0), cacheOrigin
                // (0,0,0) and point (2,0,0) give (12,0,0).
                XYZ Transformed(XYZ point)
                {
                    var p = frame * new GeoPoint(point.X + origin.X, point.Y + origin.Y, point.Z + origin.Z);
                    return new XYZ(p.x, p.y, p.z) - cacheOrigin;
                }
                if (kind == "BlockBasePointParameter") xr.CreateEntry(10, first);
                else
                {
                    // Both endpoints, then the fixed (0,0,-1) vector.
                    xr.CreateEntry(10, first); xr.CreateEntry(10, second); xr.CreateEntry(10, new XYZ(0,0,-1));
                    // Rotation adds its transformed reference point; polar adds the first point
                    // offset 10 along X.
                    if (kind == "BlockRotationParameter") xr.CreateEntry(10, Transformed(RotationReference(node)));
                    if (kind == "BlockPolarParameter") xr.CreateEntry(10, Transformed(Point(node, "FirstPoint") + new XYZ(10, 0, 0)));
                    if (kind == "BlockFlipParameter")
                    {
                        // 0 when the current flip state equals BaseStateName, otherwise 1.
                        short flip = (short)(values[id + ":Flip"] == Text(node, "BaseStateName") ? 0 : 1);
                        xr.CreateEntry(70, flip);
                        // The grip record repeats the same flip value twice after its header.
                        if (flipGripIds.TryGetValue(id, out var grip))
                        {
                            var gripState = new XRecord(grip.ToString(CultureInfo.InvariantCulture)); data.Add(gripState);
                            gripState.CreateEntry(1071, 575085); gripState.CreateEntry(1071, 763560);
                            gripState.CreateEntry(70, (short)25); gripState.CreateEntry(70, (short)104);
                            gripState.CreateEntry(70, flip); gripState.CreateEntry(70, flip);
                        }
                    }
                }
            }
        }
        // Second pass: scale, stretch and polar stretch actions each get an xrecord named by the
        // action id.
        foreach (var action in nodes.Where(n => Text(n, "Kind") == "BlockScaleAction" || Text(n, "Kind") == "BlockStretchAction" || Text(n, "Kind") == "BlockPolarStretchAction"))
        {
            string kind = Text(action, "Kind");
            bool scale = kind == "BlockScaleAction", polar = kind == "BlockPolarStretchAction";
            int id = Id(action);
            var xr = new XRecord(id.ToString(CultureInfo.InvariantCulture)); data.Add(xr);
            xr.CreateEntry(1071, scale ? 2551693 : polar ? 82519608 : 6895636);
            xr.CreateEntry(1071, scale ? 3435815 : polar ? 111249311 : 9291323);
            xr.CreateEntry(70, (short)25); xr.CreateEntry(70, (short)104);
            // Scale stores the driver's first endpoint by default; when Value280 parses false, it
            // uses the action's BasePoint through the driver's frame instead, and a missing
            // Value280 keeps the endpoint.
            if (scale)
            {
                reference.DynamicExportEndPoints(DriverId(action), out var p0, out var p1);
                if (!Flag(action, "Value280", true)) p0 = reference.DynamicParameterFrame(DriverId(action)) * DynamicBlockDefinition.Point(action,"BasePoint");
                xr.CreateEntry(10, new XYZ(p0.x, p0.y, p0.z) - cacheOrigin);
            }
            else xr.CreateEntry(40, Num(action, "AngleOffset"));
        }
        // Registered last; RegisterClass skips it when the class already exists.
        RegisterClass(document, repData);
    }
    /// <summary>
    /// Adds the app id on first use and otherwise returns the existing one.
    /// </summary>
    static AppId GetApp(CadDocument document, string name)
    { if (!document.AppIds.Contains(name)) document.AppIds.Add(new AppId(name)); return document.AppIds[name]; }
    /// <summary>
    /// Walks evaluated children, mapping array copies beyond source.Count back to their source
    /// child. Each child's entity numbers are matched in order against appearance entities, and
    /// leftover entities get numbers following all listed ones.
    /// </summary>
    void TagAppearance(CadDocument document, BlockRecord appearance, Block evaluated, AppId tag)
    {
        int x = 0; var entities = appearance.Entities.ToArray();
        for (int i = 0; i < evaluated.Count; i++)
        {
            // A copy without an int SourceIndex keeps i, which is at least source.Count and is
            // then range-checked against nativeEntityIndexes.
            bool repeated = i >= source.Count; int sourceIndex = repeated && evaluated.Child(i).UserData["CyneVia.DynamicArray.SourceIndex"] is int j ? j : i;
            if (sourceIndex < 0 || sourceIndex >= nativeEntityIndexes.Length) throw new InvalidOperationException("配列図形の元図形を特定できません。");
            foreach (int entity in nativeEntityIndexes[sourceIndex])
            {
                // Throws when the appearance has fewer entities than the groups require.
                if (x >= entities.Length) throw new InvalidOperationException("配列図形の対応情報が不正です。");
                var e = entities[x++];
                SetData(e, tag, new ExtendedDataInteger16(1), new ExtendedDataInteger32(entity), new ExtendedDataHandle(e.Handle));
                // Array copies also get the array-action tag.
                if (repeated) SetData(e, GetApp(document, "AcDbBlockArrayActionTag"), new ExtendedDataInteger16(1));
            }
        }
        // Example: groups of sizes 2 and 3 number leftover entities 5, 6 and onward.
        int entityId = nativeEntityIndexes.Sum(group => group.Length);
        while (x < entities.Length)
        {
            SetData(entities[x], tag, new ExtendedDataInteger16(1), new ExtendedDataInteger32(entityId), new ExtendedDataHandle(entities[x].Handle));
            x++; entityId++;
        }
    }
    /// <summary>
    /// Replaces records for an app already present instead of adding a second entry.
    /// </summary>
    static void SetData(CadObject target, AppId app, params ExtendedDataRecord[] records)
    { if (target.ExtendedData.TryGet(app.Name, out var data)) { data.Records.Clear(); data.Records.AddRange(records); } else target.ExtendedData.Add(app, new ExtendedData(records)); }
}
