/*
 * Edits a dynamic block definition away from the destination drawing. It copies the destination's
 * layers and the block's children (or a selection) into a fresh working project, and holds the
 * definition graph as a JSON string. Each graph edit parses that string through Root(), changes
 * the parsed tree, often checks it with DynamicBlockDefinition, and writes it back through the
 * GraphJson setter, which records an undo step. If a check throws, the parsed tree is dropped and
 * the stored graph stays as it was. Geometry is tied to graph references by string entity IDs kept
 * in each object's UserData and cached in entityIdentities. BuildDefinition and PrepareSave turn
 * geometry plus graph into a Block and a save plan.
 */
namespace RalveLin;

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.Json.Nodes;

using Attr = Attribute;
using Ent = GeoObject;

/// <summary>JSONとEntityIDで定義を持つ、隔離された動的ブロック定義編集セッション。</summary>
public sealed partial class DynamicBlockEditSession
{
    /// <summary>
    /// UserData key under which each working object carries its entity ID. BuildDefinition strips
    /// it from the clones it saves, so it exists only inside the editor.
    /// </summary>
    private const string EntityKey = "CyneVia.DynamicEditor.Entity";
    /// <summary>
    /// Model the selection came from; PrepareSave passes it to the save plan only when not saving
    /// under a new name.
    /// </summary>
    private readonly Model? sourceModel;
    /// <summary>ブロック内に保存する非表示エディタ格子の対象パラメータ一覧。</summary>
    internal const string HiddenGripParametersKey = "EditorHiddenGripParameterIds";
    /// <summary>
    /// Project whose layers are copied at construction and whose block table PrepareSave checks for
    /// name clashes.
    /// </summary>
    private readonly Project destination;
    /// <summary>
    /// Definition being edited, or null for a new block; drives IsNew and the rename rules in
    /// PrepareSave.
    /// </summary>
    private readonly Ent.Block? original;
    /// <summary>
    /// Objects the new block was started from, kept separately from their working copies and handed
    /// to the save plan.
    /// </summary>
    private readonly Ent.GeoObjectList sourceSelection;
    /// <summary>
    /// Clone of the original block, or an empty block, used by BuildDefinition as the base whose
    /// children are replaced on each build; also supplies the unit symbol.
    /// </summary>
    private readonly Ent.Block template;
    /// <summary>
    /// Serialized graph. It is only ever replaced as a whole, and every reader reparses it, so
    /// parsed trees handed around are independent of the stored state.
    /// </summary>
    private string graphJson;
    private string name;
    private GeoPoint basePoint;
    /// <summary>動作の対象に指定できるパラメーター一覧。</summary>
    public DynamicParameterTargetOption[] ActionParameterOptions(int sourceParameterId) => [.. Nodes(Root()).Where(n => Id(n) != sourceParameterId && DynamicBlockDefinition.ChainParameterKinds.Contains(Str(n, "Kind"))).Select(n => new DynamicParameterTargetOption
    {
        Id = Id(n),
        Label = (string.IsNullOrEmpty(Str(n, "Label")) ? KindLabel(Str(n, "Kind")) : Str(n, "Label")) + " [#" + Id(n) + "]",
        SinglePoint = Str(n, "Kind") == "BlockPointParameter",
        ChainActions = Flag(n, "ChainActions")
    })];

    /// <summary>
    /// Rebuilds the chained-parameter targets of an action. IDs from ParametersIds and NodeIds from
    /// StretchNodes are merged, deduplicated, and filtered to chain kinds. Each then gets a Part
    /// from its StretchNodes binding: one point index 0 gives First, one other index gives Second,
    /// and no binding or several indexes give Both. Example: StretchNodes [{NodeId 5, PointIndexes
    /// [1]}] plus ParametersIds [5, 9] gives 5 as Second and 9 as Both. Node throws for an ID that
    /// no longer exists in the graph.
    /// </summary>
    private static DynamicActionParameterTarget[] ReadActionParameterTargets(JsonObject root, JsonObject action)
    {
        // Elements must be JSON integers; GetValue<int> throws on any other value.
        IEnumerable<int> child = (action["ParametersIds"] as JsonArray)?.Select(n => n!.GetValue<int>()) ?? [];
        // NodeId is read as a double through Num and truncated; a missing NodeId becomes 0.
        IEnumerable<int> managed = ((action["StretchNodes"] as JsonArray)?.Select(n => (int)Num(n, "NodeId")) ?? []);
        return [.. child.Concat(managed).Distinct().Where(id => DynamicBlockDefinition.ChainParameterKinds.Contains(Str(Node(root, id), "Kind"))).Select(id =>
        {
            // Only the first binding for a parameter counts if several name the same NodeId.
            JsonNode? binding = (action["StretchNodes"] as JsonArray)?.FirstOrDefault(n => Num(n, "NodeId") == id);
            int[]? points = (binding?["PointIndexes"] as JsonArray)?.Select(n => n!.GetValue<int>()).ToArray();
            return new DynamicActionParameterTarget
            {
                ParameterId = id,
                Part = points?.Length == 1 ? (points[0] == 0 ? DynamicParameterTargetPart.First : DynamicParameterTargetPart.Second) : DynamicParameterTargetPart.Both
            };
        })];
    }
    /// <summary>
    /// Replaces the chained-parameter targets of an action and leaves its other parameter links
    /// alone. A null targets array leaves the action untouched, and an empty one removes every
    /// chained target. All targets are checked before anything is written, so a rejected list
    /// changes nothing in the action.
    /// </summary>
    private static void WriteActionParameterTargets(JsonObject root, JsonObject action, JsonObject driver, DynamicActionParameterTarget[]? targets)
    {
        if (targets is null) return;
        // Duplicate parameter IDs are rejected because each ID can hold only one Part.
        if (targets.Select(t => t.ParameterId).Distinct().Count() != targets.Length) throw new ArgumentException("対象パラメーターが重複しています。");
        // Only linear and polar stretch actions can move just one end of a target parameter.
        bool stretchAction = Str(action, "Kind") == "BlockStretchAction" || Str(action, "Kind") == "BlockPolarStretchAction";
        // An array action takes no chained targets at all; an empty list still passes here.
        if (targets.Length != 0 && Str(action, "Kind") == "BlockArrayAction") throw new ArgumentException("配列には対象パラメーターを指定できません。");
        foreach (DynamicActionParameterTarget target in targets)
        {
            // Node throws if the ID is not in the graph, so a target must name an existing node.
            JsonObject parameter = Node(root, target.ParameterId);
            if (Id(parameter) == Id(driver)) throw new ArgumentException("動作を起こすパラメーター自身は対象に指定できません。");
            if (!DynamicBlockDefinition.ChainParameterKinds.Contains(Str(parameter, "Kind"))) throw new ArgumentException("位置・距離・XY・極方向・回転のパラメーターを指定してください。");
            // The operators group as: Part is not a defined enum value, or (the action is not a
            // stretch and Part is not Both).
            if (!Enum.IsDefined(target.Part) || !stretchAction && target.Part != DynamicParameterTargetPart.Both) throw new ArgumentException("始点・終点の指定はストレッチで使用してください。");
            // A point parameter has only one point, index 0, so it cannot be targeted as Second.
            if (Str(parameter, "Kind") == "BlockPointParameter" && target.Part == DynamicParameterTargetPart.Second) throw new ArgumentException("位置パラメーターには終点がありません。");
        }
        // Keeps the IDs whose kind is not a chain kind, so links such as a base point written by
        // WriteActionSettings survive the rewrite.
        IEnumerable<int> childParameters = (action["ParametersIds"] as JsonArray)?.Select(n => n!.GetValue<int>()).Where(id => !DynamicBlockDefinition.ChainParameterKinds.Contains(Str(Node(root, id), "Kind"))) ?? [];
        // Chain targets are appended after the kept IDs; Distinct stops an ID from appearing
        // twice.
        action["ParametersIds"] = new JsonArray([.. childParameters.Concat(targets.Select(t => t.ParameterId)).Distinct().Select(id => JsonValue.Create(id))]);
        // Entries for non-chain nodes are kept as deep clones, because a JsonNode cannot be added
        // to a second parent while it still belongs to the old array.
        JsonArray nodes = new((action["StretchNodes"] as JsonArray)?.Where(n => !DynamicBlockDefinition.ChainParameterKinds.Contains(Str(Node(root, (int)Num(n, "NodeId")), "Kind"))).Select(n => n!.DeepClone()).ToArray() ?? []);
        // Both targets get no StretchNodes entry, because a missing binding already reads back as
        // Both. First is stored as point index 0 and Second as index 1.
        foreach (DynamicActionParameterTarget target in targets.Where(t => t.Part != DynamicParameterTargetPart.Both))
            nodes.Add(new JsonObject { ["NodeId"] = target.ParameterId, ["PointIndexes"] = new JsonArray(JsonValue.Create(target.Part == DynamicParameterTargetPart.First ? 0 : 1)) });
        action["StretchNodes"] = nodes;
    }

    /// <summary>
    /// Checks that the parameter and action structure of a graph is supported without needing any
    /// geometry. It works on a deep copy, clears the top-level Entities map and every action's
    /// Entities and StretchBindings, then builds a DynamicBlockDefinition on an empty block. Any
    /// UnsupportedReason is thrown as ArgumentException. The caller's tree is not changed.
    /// </summary>
    private static void ValidateChainGraph(JsonObject root)
    {
        JsonObject candidate = root.DeepClone().AsObject();
        candidate["Entities"] = new JsonObject();
        // Actions are found by the Kind suffix; OfType skips null entries in the Nodes array.
        foreach (JsonObject action in Nodes(candidate).OfType<JsonObject>().Where(n => Str(n, "Kind").EndsWith("Action")))
        { action["Entities"] = new JsonArray(); action["StretchBindings"] = new JsonArray(); }
        string? reason = new DynamicBlockDefinition(Ent.Block.Construct(), candidate.ToJsonString()).UnsupportedReason;
        if (reason is not null) throw new ArgumentException(reason);
    }

    /// <summary>編集中の定義専用プロジェクト。CyneViaのModel APIで図形を追加・変更する。</summary>
    public Project WorkingProject { get; }
    /// <summary>編集中の図形。Model.Add等の検証済みAPIのみで更新する。</summary>
    public Model Geometry => WorkingProject.GetActiveModel();
    /// <summary>定義図形と格子の長さ単位。</summary>
    public string DefinitionUnitSymbol => template.DefinitionUnitSymbol;

    /// <summary>ブロック名。</summary>
    public string Name
    {
        // Returns the raw value; trimming and the name rules are applied only in BuildDefinition
        // and PrepareSave.
        get => name;
        // An undo step holding the old name is pushed before the change; setting the same name
        // records nothing.
        set { if (name != value) { WorkingProject.Undo.AddUndoStep(new ReversibleChange(this, nameof(Name), name)); name = value; WorkingProject.IsModified = true; } }
    }
    /// <summary>挿入・回転の基点。</summary>
    public GeoPoint BasePoint
    {
        get => basePoint;
        // Moves shorter than 1e-12 are ignored, so they leave no undo step and do not mark the
        // project modified.
        set { if ((basePoint - value).Length >= 1e-12) { WorkingProject.Undo.AddUndoStep(new ReversibleChange(this, nameof(BasePoint), basePoint)); basePoint = value; WorkingProject.IsModified = true; } }
    }
    /// <summary>新規作成中かどうか。</summary>
    public bool IsNew => original is null;

    /// <summary>
    /// Cache from working object to its entity ID, filled at construction and by EntityIds.
    /// </summary>
    private readonly Dictionary<Ent.IGeoObject, string> entityIdentities = [];
    /// <summary>
    /// Every ID handed out in this session. EntityIds uses it to spot an object whose UserData ID
    /// is already taken and give that object a new ID.
    /// </summary>
    private readonly HashSet<string> allocatedEntityIds = [];

    /// <param name="definition">null の場合は新しい動的ブロックを作る。</param>
    public DynamicBlockEditSession(Project destination, Ent.Block? definition = null, Ent.GeoObjectList? selected = null, Model? selectedModel = null)
    {
        // A destination is required because its layers and block table are used below and in
        // PrepareSave.
        this.destination = destination ?? throw new ArgumentNullException(nameof(destination));
        original = definition;

        // A definition that already carries a graph is rejected here if DynamicBlockDefinition
        // cannot support it, before any working state is built.
        if (definition?.UserData["CyneVia.DynamicBlock.v1"] is string definitionGraph)
        {
            string? reason = new DynamicBlockDefinition(definition, definitionGraph).UnsupportedReason;
            if (reason is not null) throw new InvalidOperationException(reason);
        }
        // A definition marked as unavailable stores the reason text, which is thrown as is.
        if (definition?.UserData["CyneVia.DynamicBlock.Unavailable"] is string unsupported) throw new InvalidOperationException(unsupported);

        // The working project is separate from the destination, so edits never touch the caller's
        // drawing until a save plan is applied.
        WorkingProject = Project.CreateSimpleProject();
        // Millimetres per definition unit; a new block uses 1. The display unit is then derived
        // from this factor.
        Geometry.DefinitionCoordinateUnitFactor = definition?.DefinitionMillimetersPerUnit ?? 1;
        Geometry.DisplayLengthUnit = DrawingUnits.DisplayUnitForFactor(Geometry.DefinitionCoordinateUnitFactor);
        // Copies each destination layer into the working project so copied geometry keeps its
        // layer look. The attributes the layer needs come first.
        foreach (Attr.Layer layer in destination.LayerList)
        {
            Attr.Layer? existingLayer = WorkingProject.LayerList.Find(layer.Name);
            // A same-named layer that already exists in the working project is left alone, except
            // the zero layer, which is updated below.
            if (existingLayer is not null && !layer.IsZeroLayer) continue;
            // Line widths and patterns that are not ByLayer are cloned in by name when missing, so
            // the cloned layer has something to point at.
            if (layer.LineWidth is not null && !Attr.LineWidth.IsByLayer(layer.LineWidth) && WorkingProject.LineWidthList.Find(layer.LineWidth.Name) is null)
                WorkingProject.LineWidthList.Add(layer.LineWidth.Clone());
            if (layer.LinePattern is not null && !Attr.LinePattern.IsByLayer(layer.LinePattern) && WorkingProject.LinePatternList.Find(layer.LinePattern.Name) is null)
                WorkingProject.LinePatternList.Add(layer.LinePattern.Clone());
            Attr.Layer editorLayer = layer.Clone();
            if (existingLayer is null) WorkingProject.LayerList.Add(editorLayer);
            else
            {
                // The clone's attribute references are settled against the working project before
                // its values are copied onto the existing zero layer.
                editorLayer.EnsureAttributeReferences(WorkingProject);
                existingLayer.ColorDef = editorLayer.ColorDef;
                existingLayer.LineWidth = editorLayer.LineWidth;
                existingLayer.LinePattern = editorLayer.LinePattern;
                existingLayer.DisplayOrder = layer.DisplayOrder;
                existingLayer.Transparency = layer.Transparency;
                existingLayer.Locked = layer.Locked;
            }
        }
        // A clone keeps the caller's definition unchanged while BuildDefinition reuses its
        // properties.
        template = definition is null ? Ent.Block.Construct() : (Ent.Block)definition.Clone();
        // New blocks get a unique name from the destination; existing ones keep theirs.
        name = definition?.Name ?? destination.GetUniqueBlockName();
        basePoint = definition?.RefPoint ?? GeoPoint.Origin;
        // The selection is copied into a new list so later changes to the caller's list do not
        // reach the session.
        sourceSelection = selected is null ? new Ent.GeoObjectList() : new Ent.GeoObjectList((Ent.IGeoObject[])selected);
        sourceModel = selectedModel;

        // Empty graph for a new block: no nodes, no entity map.
        string storedGraph = definition?.UserData["CyneVia.DynamicBlock.v1"] as string ?? """
{"Version":1,"Nodes":[],"Entities":{}}
""";
        JsonObject root = JsonNode.Parse(storedGraph)!.AsObject();
        // For an existing definition, each visibility parameter's state shown by a fresh reference
        // to it is moved to the front. BuildDefinition treats the first state as the initial one,
        // so a save without edits keeps the state the block currently shows.
        if (definition is not null)
        {
            foreach (DynamicBlockValue value in Ent.BlockRef.Construct(definition).DynamicBlockValues.Where(v => v.Component == "Visibility"))
            {
                // Node throws if the value names a parameter that is not in the graph.
                JsonArray states = Node(root, DynamicBlockDefinition.Id(value.Parameter))["States"]!.AsArray();
                JsonNode? current = states.FirstOrDefault(s => Str(s, "Key") == value.Value);
                if (current is not null) { states.Remove(current); states.Insert(0, current); }
            }
        }
        // The stored map runs from entity ID to child index; it is inverted so copies can take
        // back their saved IDs by position. Two IDs with the same index would make ToDictionary
        // throw.
        Dictionary<int, string> savedIds = root["Entities"]!.AsObject().ToDictionary(p => p.Value!.GetValue<int>(), p => p.Key);
        // A new block is built from the selection, an existing one from its own children.
        Ent.IGeoObject[] originals = definition is null ? [.. sourceSelection.Cast<Ent.IGeoObject>()] : [.. definition.Children.Cast<Ent.IGeoObject>()];
        // 呼出元のブロック定義を共有しないよう、ブロック参照・ブロック定義は深く複製する。
        Dictionary<Ent.Block, Ent.Block> clonedDefinitions = [];
        // Clones an object for the working project. Block references get their referenced and
        // dynamic source definitions replaced by deep clones, and blocks get recursively cloned
        // children. The shared dictionary makes two references to one definition share one cloned
        // definition.
        static Ent.IGeoObject Clone(Ent.IGeoObject source, Dictionary<Ent.Block, Ent.Block> definitions)
        {
            static Ent.Block Definition(Ent.Block source, Dictionary<Ent.Block, Ent.Block> definitions)
            {
                // The clone is stored before its children are cloned, so a definition reached
                // again during its own cloning returns the same clone instead of recursing.
                if (definitions.TryGetValue(source, out Ent.Block? cloned)) return cloned;
                Ent.Block block = (Ent.Block)source.Clone(); definitions.Add(source, block);
                block.Set(new Ent.GeoObjectList([.. source.Children.Cast<Ent.IGeoObject>().Select(child => Clone(child, definitions))]));
                return block;
            }
            Ent.IGeoObject target = source.Clone();
            if (target is Ent.BlockRef reference) { reference.ReferencedBlock = Definition(reference.ReferencedBlock, definitions); if (reference.DynamicSourceDefinition is not null) reference.DynamicSourceDefinition = Definition(reference.DynamicSourceDefinition, definitions); }
            else if (target is Ent.Block block) block.Set(new Ent.GeoObjectList([.. ((Ent.Block)source).Children.Cast<Ent.IGeoObject>().Select(child => Clone(child, definitions))]));
            return target;
        }
        for (int index = 0; index < originals.Length; index++)
        {
            // When creating a new block, a selected block reference is flattened so its contents
            // are copied rather than nested; children of an edited definition are copied as they
            // are.
            Ent.IGeoObject source = definition is null && originals[index] is Ent.BlockRef selectedReference ? selectedReference.Flattened : originals[index];
            Ent.IGeoObject copy = Clone(source, clonedDefinitions);
            copy.UpdateAttributes(WorkingProject);
            // Child number index gets the ID saved for that index; otherwise a new GUID in "N"
            // form (32 hex digits, no hyphens).
            copy.UserData[EntityKey] = savedIds.TryGetValue(index, out string? entityId) ? entityId : Guid.NewGuid().ToString("N");
            // Dictionary.Add throws if the same object were added twice.
            entityIdentities.Add(copy, (string)copy.UserData[EntityKey]!);
            allocatedEntityIds.Add((string)copy.UserData[EntityKey]!);
            ((Ent.IGeoObjectImpl)copy).IsVisibleInDocument = true;
            Geometry.Add(copy);
        }
        // Written straight to the field so the reordering above leaves no undo step.
        graphJson = root.ToJsonString();
        // Every working layer is made visible in the projected model.
        foreach (Attr.Layer layer in WorkingProject.LayerList) WorkingProject.GetProjectedModel().AddVisibleLayer(layer);
        // The setup above is cleared from undo and from the modified flag, so a fresh session
        // starts unchanged.
        WorkingProject.Undo.Clear();
        WorkingProject.IsModified = false;
    }

    /// <summary>定義グラフ（テストと編集UI用のJSON文字列）。返す値を編集しても反映されない。</summary>
    public string GraphJson
    {
        // The getter returns the stored string; changing it does nothing until it is assigned
        // back.
        get => graphJson; set
        {
            // Assigning the same text records no undo step.
            if (value == graphJson) return;
            // The parse result is thrown away; it only rejects text that is not a JSON object
            // before anything is stored.
            JsonNode.Parse(value)!.AsObject();
            // The old text is saved for undo before the field changes.
            WorkingProject.Undo.AddUndoStep(new ReversibleChange(this, nameof(GraphJson), graphJson));
            graphJson = value;
            WorkingProject.IsModified = true;
        }
    }

    /// <summary>
    /// Each call parses a fresh tree, so a method's edits stay private until written back through
    /// GraphJson.
    /// </summary>
    private JsonObject Root() => JsonNode.Parse(graphJson)!.AsObject();
    /// <summary>
    /// A missing node or Id gives 0. NextId never hands out 0, so 0 means none; a non-integer Id
    /// makes GetValue throw.
    /// </summary>
    private static int Id(JsonNode? n) => n?["Id"]?.GetValue<int>() ?? 0;
    /// <summary>
    /// JsonNode.ToString gives a string value's text and a number's or boolean's JSON text; a
    /// missing key gives an empty string.
    /// </summary>
    private static string Str(JsonNode? n, string key) => n?[key]?.ToString() ?? "";
    /// <summary>
    /// Compares with "True" ignoring case, so both the string "True" and a JSON true (text "true")
    /// count as set.
    /// </summary>
    private static bool Flag(JsonNode? n, string key) =>
        string.Equals(Str(n, key), true.ToString(), StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Parses with the invariant culture; a missing or non-numeric value gives the fallback, e.g.
    /// Num(node, "DistanceMultiplier", 1) is 1 when the key is absent.
    /// </summary>
    private static double Num(JsonNode? n, string key, double fallback = 0) =>
        double.TryParse(Str(n, key), NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : fallback;

    /// <summary>
    /// Points and vectors are stored as {X, Y, Z} objects; vectors are written as the point at
    /// origin plus vector.
    /// </summary>
    private static JsonObject Point(GeoPoint p) => new() { ["X"] = p.x, ["Y"] = p.y, ["Z"] = p.z };
    private static GeoPoint Point(JsonNode? n) => new(Num(n, "X"), Num(n, "Y"), Num(n, "Z"));
    private static JsonArray Array(IEnumerable<string> values) => new([.. values.Select(v => JsonValue.Create(v))]);
    /// <summary>
    /// Wraps each entity ID as {"Handle": id}, the one-property form that BuildDefinition's
    /// ValidateReferences treats as a geometry reference.
    /// </summary>
    private static JsonArray References(IEnumerable<string> values) =>
        new([.. values.Select(v => (JsonNode)new JsonObject { ["Handle"] = v })]);

    /// <summary>
    /// Expects the root to hold a Nodes array.
    /// </summary>
    private static JsonArray Nodes(JsonObject root) => root["Nodes"]!.AsArray();
    /// <summary>
    /// Returns the first node with the ID and throws ArgumentException when none matches.
    /// </summary>
    private static JsonObject Node(JsonObject root, int id) => Nodes(root).FirstOrDefault(n => Id(n) == id)?.AsObject()
        ?? throw new ArgumentException("設定項目が見つかりません。");

    /// <summary>
    /// Highest Id plus one, or 1 for an empty list. Example: IDs 3 and 9 give 10. A removed highest
    /// ID can be handed out again.
    /// </summary>
    private static int NextId(JsonObject root) => Nodes(root).Select(Id).DefaultIfEmpty().Max() + 1;

    /// <summary>編集画面で作成・編集できる対象。</summary>
    private static readonly Dictionary<DynamicParameterKind, string> ParameterKinds = new()
    {
        [DynamicParameterKind.Distance] = "BlockLinearParameter",
        [DynamicParameterKind.Rotation] = "BlockRotationParameter",
        [DynamicParameterKind.Flip] = "BlockFlipParameter",
        [DynamicParameterKind.Visibility] = "BlockVisibilityParameter",
        [DynamicParameterKind.XY] = "BlockXYParameter",
        [DynamicParameterKind.Polar] = "BlockPolarParameter",
        [DynamicParameterKind.Lookup] = "BlockLookupParameter",
        [DynamicParameterKind.BasePoint] = "BlockBasePointParameter",
        [DynamicParameterKind.Alignment] = "BlockAlignmentParameter",
        [DynamicParameterKind.Point] = "BlockPointParameter"
    };
    /// <summary>
    /// Reverse lookup on the values, so only graph kinds the editor maps to a DynamicParameterKind
    /// are editable.
    /// </summary>
    private static bool SupportedParameter(string kind) => ParameterKinds.ContainsValue(kind);

    /// <summary>現在の設定項目。</summary>
    public IReadOnlyList<DynamicDefinitionItem> Items =>
        [.. Nodes(Root()).Where(n => Str(n, "Kind").EndsWith("Parameter") || Str(n, "Kind").EndsWith("Action")).Select(n => new DynamicDefinitionItem
        {
            Id = Id(n),
            Kind = Str(n, "Kind"),
            Editable = SupportedParameter(Str(n, "Kind")),
            Label = (Str(n, "Kind").EndsWith("Action") ? "  └ " : "") + (string.IsNullOrWhiteSpace(Str(n, "Label")) ? KindLabel(Str(n, "Kind")) : Str(n, "Label"))
        })];
    /// <summary>定義編集ツリーに表示する項目名。</summary>
    public static string KindLabel(string kind) => kind switch
    {
        "BlockFaceMoveAction" => "3D 面の移動",
        "BlockFaceOffsetAction" => "3D 面のオフセット",
        "BlockFaceRotateAction" => "3D 面の回転",
        "BlockFaceCopyAction" => "3D 面コピー（穴・突起）",
        "BlockHoleDiameterAction" => "3D 穴径の変更",
        "BlockLinearParameter" => "距離",
        "BlockRotationParameter" => "回転",
        "BlockFlipParameter" => "反転",
        "BlockVisibilityParameter" => "可視性",
        "BlockMoveAction" => "移動",
        "BlockStretchAction" => "ストレッチ",
        "BlockRotationAction" => "回転動作",
        "BlockFlipAction" => "反転動作",
        "BlockPolarParameter" => "極方向",
        "BlockXYParameter" => "XY距離",
        "BlockPointParameter" => "位置",
        "BlockBasePointParameter" => "基点",
        "BlockLookupParameter" => "ルックアップ",
        "BlockArrayAction" => "配列",
        "BlockScaleAction" => "尺度",
        "BlockPolarStretchAction" => "極ストレッチ",
        "BlockLookupAction" => "ルックアップ動作",
        "BlockAlignmentParameter" => "位置合わせ",
        _ => kind
    };

    /// <summary>保存済み定義項目の設定値。</summary>
    public DynamicParameterSettings GetParameter(int id)
    {
        // Reads one parameter node back into editor units. Rotation limits are stored in radians
        // and come back in degrees.
        JsonObject root = Root(), n = Node(root, id);
        string kind = Str(n, "Kind");
        // Only kinds in ParameterKinds can be edited.
        if (!SupportedParameter(kind)) throw new ArgumentException("この種類の定義編集は次の段階で対応します。");
        // XY and polar parameters keep their first-component limits under their own keys; every
        // other kind uses ValueSet.
        JsonNode limits = n[kind == "BlockXYParameter" ? "ValueSetX" : kind == "BlockPolarParameter" ? "DistanceValueSet" : "ValueSet"]!;
        // Type is a bit set: 1 Minimum, 2 Maximum, 4 Increment, 8 AllowedValues. Example: Type 5
        // with Minimum 0 and Increment 0.2618 on a rotation gives minimum 0°, increment about 15°
        // and no maximum.
        int type = (int)Num(limits, "Type"); double unit = kind == "BlockRotationParameter" ? 180.0 / Math.PI : 1;
        DynamicParameterSettings settings = new()
        {
            Id = id, Kind = ParameterKinds.First(p => p.Value == kind).Key,
            Label = Str(n, kind == "BlockXYParameter" ? "LabelX" : "Label"), Description = Str(n, "Description"),
            First = Point(n["FirstPoint"] ?? n["Location"]), Second = Point(n["SecondPoint"]),
            Minimum = (type & 1) == 0 ? null : Num(limits, "Minimum") * unit,
            Maximum = (type & 2) == 0 ? null : Num(limits, "Maximum") * unit,
            Increment = (type & 4) == 0 ? null : Num(limits, "Increment") * unit,
            Choices = (type & 8) == 0 ? [] : [.. limits["AllowedValues"]!.AsArray().Select(v => v!.GetValue<double>() * unit)],
            ShowInProperties = Str(n, "ShowProperties") is not "false" and not "False",
            ShowGrip = Num(n, "GripId") == 0 ? (n["GripIds"] as JsonArray)?.Any(v => v!.GetValue<int>() != 0) == true : true,
            BaseStateName = Str(n, "BaseStateName"), FlippedStateName = Str(n, "FlippedStateName"),
            ChainActions = Flag(n, "ChainActions")
        };
        // Fills the second component for polar and XY parameters.
        ReadSecondarySettings(n, settings);
        // Plane normal and X axis are stored as points from the origin and turned back into
        // vectors.
        if (n["ParameterNormal"] is not null) settings.PlaneNormal = Point(n["ParameterNormal"]!) - GeoPoint.Origin;
        if (n["ParameterXAxis"] is not null) settings.PlaneXAxis = Point(n["ParameterXAxis"]!) - GeoPoint.Origin;
        // A point parameter has one point, so Second mirrors First.
        if (settings.Kind == DynamicParameterKind.Point) settings.Second = settings.First;
        // Base point and alignment labels fall back to ElementName, then to the kind label.
        if (settings.Kind is DynamicParameterKind.BasePoint or DynamicParameterKind.Alignment)
        {
            if (string.IsNullOrWhiteSpace(settings.Label)) settings.Label = string.IsNullOrWhiteSpace(Str(n, "ElementName")) ? KindLabel(kind) : Str(n, "ElementName");
            // A base point uses Location and its own grip flag, which overrides the grip value
            // read above; it stays on unless EditorShowGrip is "False".
            if (settings.Kind == DynamicParameterKind.BasePoint) { settings.First = Point(n["Location"]); settings.Second = settings.First; settings.ShowGrip = !string.Equals(Str(n, "EditorShowGrip"), false.ToString(), StringComparison.OrdinalIgnoreCase); }
            settings.IsPerpendicular = Flag(n, "IsPerpendicular");
        }
        return settings;
    }

    /// <summary>設定値を更新し、新規なら採番したIDを返す。</summary>
    public int PutParameter(DynamicParameterSettings settings)
    {
        // A label is required; it is trimmed when written.
        if (string.IsNullOrWhiteSpace(settings.Label)) throw new ArgumentException("表示名を入力してください。");
        // Missing limits are replaced by neutral values (0, and 1 for the increment) so that only
        // the values actually given are tested for finiteness.
        double[] explicitValues = [settings.First.x, settings.First.y, settings.First.z,
            settings.Second.x, settings.Second.y, settings.Second.z, settings.Minimum ?? 0, settings.Maximum ?? 0, settings.Increment ?? 1];
        var numbers = explicitValues.Concat(settings.Choices);
        if (numbers.Any(v => !double.IsFinite(v))) throw new ArgumentException("有限の数値を入力してください。");
        // The working plane needs finite, valid axes that are not parallel, since their cross
        // product gives the plane's Y direction.
        if (new[] { settings.PlaneNormal.x, settings.PlaneNormal.y, settings.PlaneNormal.z, settings.PlaneXAxis.x, settings.PlaneXAxis.y, settings.PlaneXAxis.z }.Any(v => !double.IsFinite(v))
            || !settings.PlaneNormal.IsValid() || !settings.PlaneXAxis.IsValid() || (settings.PlaneNormal ^ settings.PlaneXAxis).IsNullVector()) throw new ArgumentException("作業平面の方向を確認してください。");
        // A normal parallel to Z in either sign snaps to the plain XY plane, normal +Z and X axis
        // +X, so a normal of -Z is stored as +Z as well.
        if ((settings.PlaneNormal ^ GeoVector.ZAxis).Length < 1e-10) { settings.PlaneNormal = GeoVector.ZAxis; settings.PlaneXAxis = GeoVector.XAxis; }
        // Only distance, rotation, base point and lookup parameters may have points off the
        // block's XY plane.
        if (settings.Kind is not DynamicParameterKind.Distance and not DynamicParameterKind.Rotation and not DynamicParameterKind.BasePoint and not DynamicParameterKind.Lookup &&
            (Math.Abs(settings.First.z) > 1e-8 || Math.Abs(settings.Second.z) > 1e-8)) throw new ArgumentException("この種類のパラメーターはブロックのXY平面に配置してください。3Dでは距離・回転を使用してください。");
        // Distance, rotation, flip, polar and alignment parameters need two distinct points.
        if (settings.Kind is not DynamicParameterKind.Visibility and not DynamicParameterKind.Lookup and not DynamicParameterKind.BasePoint and not DynamicParameterKind.Point and not DynamicParameterKind.XY && (settings.Second - settings.First).Length < 1e-8)
            throw new ArgumentException("異なる2点を指定してください。");
        // Polar and XY per-component checks; this may also fill in a default secondary label.
        ValidateExtendedParameter(settings);
        // With nullable values these comparisons are false when either side is null, so only the
        // limits that are given are compared.
        if (settings.Minimum > settings.Maximum || settings.Increment <= 0 || settings.Choices.Distinct().Count() != settings.Choices.Length)
            throw new ArgumentException("最小値・最大値・刻み・候補の重複を確認してください。");
        // Distances need a minimum of at least 0 and a maximum and choices above 0.
        if (settings.Kind == DynamicParameterKind.Distance &&
            (settings.Minimum < 0 || settings.Maximum <= 0 || settings.Choices.Any(v => v <= 0))) throw new ArgumentException("距離の最小値は0以上、最大値・候補値は正の数にしてください。");
        // Bounds are checked with a tolerance of 1e-8.
        bool InRange(double value) => (settings.Minimum is null || value >= settings.Minimum.Value - 1e-8) && (settings.Maximum is null || value <= settings.Maximum.Value + 1e-8);
        // Steps count from Minimum, or from 0 when there is none. Example: minimum 10, increment
        // 5, value 22.5 gives 2.5 steps; Math.Round rounds to even, giving 2, so the value is off
        // step by 0.5.
        bool OnStep(double value) => settings.Increment is null || Math.Abs((value - (settings.Minimum ?? 0)) / settings.Increment.Value - Math.Round((value - (settings.Minimum ?? 0)) / settings.Increment.Value)) < 1e-8;
        if (settings.Kind is DynamicParameterKind.Distance or DynamicParameterKind.Rotation)
        {
            GeoVector delta = settings.Second - settings.First;
            Plane plane = new(settings.First, settings.PlaneXAxis, settings.PlaneNormal ^ settings.PlaneXAxis);
            // The initial value comes from the two points: a distance is their length; a rotation
            // is the angle of the delta in the plane's X and Y directions, in degrees. Example:
            // (0,0,0) to (0,1,0) in the XY plane gives 90.
            double initial = settings.Kind == DynamicParameterKind.Distance ? delta.Length : Math.Atan2(delta * plane.DirectionY, delta * plane.DirectionX) * 180 / Math.PI;
            // The initial value and every choice must fit the range and step; if there is a choice
            // list, the initial value must match one of its entries.
            if (!InRange(initial) || !OnStep(initial) || settings.Choices.Any(v => !InRange(v) || !OnStep(v))
                || settings.Choices.Length != 0 && !settings.Choices.Any(v => Math.Abs(v - initial) < 1e-8))
                throw new ArgumentException("2点から決まる初期値・候補値が、最小値・最大値・刻み・候補一覧に合っていません。");
        }
        // A flip needs two different, non-blank state names.
        if (settings.Kind == DynamicParameterKind.Flip &&
            (string.IsNullOrWhiteSpace(settings.BaseStateName) || string.IsNullOrWhiteSpace(settings.FlippedStateName) ||
             settings.BaseStateName == settings.FlippedStateName)) throw new ArgumentException("反転前後に異なる状態名を指定してください。");

        JsonObject root = Root(); JsonArray nodes = Nodes(root);
        // Id 0 means a new parameter, which gets the next free ID.
        int id = settings.Id == 0 ? NextId(root) : settings.Id;
        JsonObject n = settings.Id == 0 ? new JsonObject { ["Id"] = id, ["Kind"] = ParameterKinds[settings.Kind] } : Node(root, id);
        // The EditorParameter mark makes BuildDefinition require a lookup table for lookups
        // created here.
        if (settings.Id == 0) n["EditorParameter"] = "True";
        // An existing node's kind cannot change.
        if (Str(n, "Kind") != ParameterKinds[settings.Kind]) throw new ArgumentException("既存パラメーターの種類は変更できません。");
        // Only one visibility parameter and one base point parameter may exist.
        if (settings.Id == 0 && settings.Kind == DynamicParameterKind.Visibility && nodes.Any(v => Str(v, "Kind") == "BlockVisibilityParameter"))
            throw new ArgumentException("可視性パラメーターは1つです。既存の状態を編集してください。");
        if (settings.Id == 0 && settings.Kind == DynamicParameterKind.BasePoint && nodes.Any(v => Str(v, "Kind") == "BlockBasePointParameter"))
            throw new ArgumentException("基点パラメーターは1つです。既存の基点を編集してください。");
        n["Label"] = settings.Label.Trim(); n["Description"] = settings.Description;
        // First fills both the point pair and Location, so readers of either layout see the same
        // position.
        n["FirstPoint"] = Point(settings.First); n["SecondPoint"] = Point(settings.Second); n["Location"] = Point(settings.First);
        // Axes are stored normalized.
        n["ParameterNormal"] = Point(GeoPoint.Origin + settings.PlaneNormal.Normalized);
        n["ParameterXAxis"] = Point(GeoPoint.Origin + settings.PlaneXAxis.Normalized);
        n["ShowProperties"] = settings.ShowInProperties ? "True" : "False";
        // ChainActions is stored only for kinds that can be chained.
        if (DynamicBlockDefinition.ChainParameterKinds.Contains(Str(n, "Kind"))) n["ChainActions"] = settings.ChainActions ? "True" : "False";
        // Base point and alignment also store the label as ElementName and their own grip flag;
        // only alignment stores IsPerpendicular.
        if (settings.Kind is DynamicParameterKind.Alignment or DynamicParameterKind.BasePoint) { n["ElementName"] = settings.Label.Trim(); n["EditorShowGrip"] = settings.ShowGrip ? "True" : "False"; if (settings.Kind == DynamicParameterKind.Alignment) n["IsPerpendicular"] = settings.IsPerpendicular ? "True" : "False"; }
        n["BaseStateName"] = settings.BaseStateName; n["FlippedStateName"] = settings.FlippedStateName;
        // Rotation limits are stored in radians, e.g. 90° is stored as about 1.5708.
        double unit = settings.Kind == DynamicParameterKind.Rotation ? Math.PI / 180.0 : 1.0;
        n["ValueSet"] = new JsonObject
        {
            ["Type"] = (settings.Minimum.HasValue ? 1 : 0) | (settings.Maximum.HasValue ? 2 : 0) |
                (settings.Increment.HasValue ? 4 : 0) | (settings.Choices.Length != 0 ? 8 : 0),
            ["Minimum"] = (settings.Minimum ?? 0) * unit, ["Maximum"] = (settings.Maximum ?? 0) * unit, ["Increment"] = (settings.Increment ?? 0) * unit,
            ["AllowedValues"] = new JsonArray([.. settings.Choices.Select(v => (JsonNode)JsonValue.Create(v * unit))])
        };
        // Polar and XY copy the ValueSet just written into their first-component keys, so this
        // must follow the ValueSet write.
        WriteExtendedParameter(n, settings);
        // Only a new node is appended; an existing one was changed in place in the tree.
        if (settings.Id == 0) nodes.Add(n);

        // An existing grip is reused: GripId if set, otherwise the first nonzero GripIds entry.
        int gripId = Num(n, "GripId") == 0 ? (n["GripIds"] as JsonArray)?.Select(v => v!.GetValue<int>()).FirstOrDefault(v => v != 0) ?? 0 : (int)Num(n, "GripId");
        // For a new parameter the node is already in the list, so the grip gets the next ID after
        // it, e.g. parameter 5 gets grip 6.
        if (gripId == 0) gripId = NextId(root);
        JsonNode? grip = nodes.FirstOrDefault(v => Id(v) == gripId);
        // A missing grip node is created as a BlockEditorGrip.
        if (grip is null) { grip = new JsonObject { ["Id"] = gripId, ["Kind"] = "BlockEditorGrip" }; nodes.Add(grip); }
        // The grip moves to First. When the grip is hidden, the parameter's references are set to
        // 0 and the grip node stays in the graph.
        grip["Location"] = Point(settings.First); n["GripId"] = settings.ShowGrip ? gripId : 0; n["GripIds"] = new JsonArray(JsonValue.Create(settings.ShowGrip ? gripId : 0));
        // Checks the whole graph before it is stored.
        ValidateChainGraph(root);
        GraphJson = root.ToJsonString();
        return id;
    }

    /// <summary>編集画面の図形ごとの編集用ID。未登録の図形には新しいIDを割り当てる。</summary>
    private Dictionary<Ent.IGeoObject, string> EntityIds()
    {
        // Returns an ID for every object now in Geometry. Cached IDs are reused; new objects get
        // one here, and the ID is also written to their UserData.
        Dictionary<Ent.IGeoObject, string> ids = [];
        foreach (Ent.IGeoObject entity in Geometry)
        {
            if (!entityIdentities.TryGetValue(entity, out string? id))
            {
                id = entity.UserData[EntityKey] as string;
                // An object with no ID, or whose UserData ID is already allocated (for example one
                // that carries another object's entry), gets a new GUID.
                if (id is null || !allocatedEntityIds.Add(id)) { id = Guid.NewGuid().ToString("N"); allocatedEntityIds.Add(id); }
                entityIdentities.Add(entity, id);
                entity.UserData[EntityKey] = id;
            }
            ids.Add(entity, id);
        }
        return ids;
    }

    /// <summary>
    /// Maps a selection to entity IDs in selection order, after removing duplicates; an empty
    /// selection gives an empty array.
    /// </summary>
    private string[] SelectedIds(IEnumerable<Ent.IGeoObject> selection)
    {
        Dictionary<Ent.IGeoObject, string> ids = EntityIds();
        Ent.IGeoObject[] selected = [.. selection.Distinct()];
        // Every object must belong to the working geometry.
        if (selected.Any(o => !ids.ContainsKey(o))) throw new ArgumentException("編集画面の図形を選択してください。");
        return [.. selected.Select(o => ids[o])];
    }

    /// <summary>可視性パラメーターの状態名一覧。</summary>
    public string[] VisibilityStates(int id) => Node(Root(), id)["States"] is JsonArray states ? [.. states.Select(s => Str(s, "Key"))] : [];

    /// <summary>可視状態を追加・更新する。previousName を指定すると名前を変更する。</summary>
    public void SetVisibilityState(int id, string name, IEnumerable<Ent.IGeoObject> visible, string? previousName = null)
    {
        // Adds, renames or updates a state's object list. The name is trimmed before use.
        if (string.IsNullOrWhiteSpace(name)) throw new ArgumentException("状態名を入力してください。");
        JsonObject root = Root(), n = Node(root, id);
        if (Str(n, "Kind") != "BlockVisibilityParameter") throw new ArgumentException("可視性パラメーターを選択してください。");
        string[] ids = SelectedIds(visible);
        name = name.Trim();
        // A States array is created when missing and attached to the node only at the end.
        JsonArray states = n["States"] as JsonArray ?? [];
        // Looks up the state to change by previousName when renaming, or by name otherwise; no
        // match adds a new state.
        JsonNode? current = states.FirstOrDefault(s => Str(s, "Key") == (previousName ?? name));
        // A rename may not take a name another state already uses.
        if (previousName is not null && previousName != name && states.Any(s => Str(s, "Key") == name)) throw new ArgumentException("同じ状態名が既にあります。");
        // Other parts of the old Value, such as the hidden-grip list, are kept; only Entities is
        // replaced.
        JsonObject value = current?["Value"]?.DeepClone().AsObject() ?? new JsonObject();
        value["Entities"] = References(ids);
        JsonObject state = new() { ["Key"] = name, ["Value"] = value };
        // An existing state keeps its position, so the first (default) state stays first.
        if (current is null) states.Add(state); else states[states.IndexOf(current)] = state;
        if (n["States"] is null) n["States"] = states;
        // The parameter's Entities lists every object present now, so all of them come under
        // visibility control; BuildDefinition hides those missing from the first state.
        n["Entities"] = References(EntityIds().Values);
        GraphJson = root.ToJsonString();
    }

    /// <summary>可視状態で表示する図形。</summary>
    public Ent.GeoObjectList GetVisibilitySelection(int id, string name)
    {
        // An unknown state name gives an empty list; IDs of objects no longer in Geometry are
        // dropped.
        HashSet<string> handles = Node(Root(), id)["States"]?.AsArray().FirstOrDefault(s => Str(s, "Key") == name)?["Value"]?["Entities"]?.AsArray().Select(e => Str(e, "Handle")).ToHashSet() ?? [];
        return new Ent.GeoObjectList([.. EntityIds().Where(p => handles.Contains(p.Value)).Select(p => p.Key)]);
    }

    /// <summary>
    /// Removes a state; at least one must stay. An unknown name changes nothing once the count
    /// check passes. Removing the first state makes the next one the default.
    /// </summary>
    public void RemoveVisibilityState(int id, string name)
    {
        JsonObject root = Root();
        JsonArray states = Node(root, id)["States"]?.AsArray() ?? throw new ArgumentException("状態がありません。");
        // The count is checked before the name is looked up.
        if (states.Count <= 1) throw new ArgumentException("状態は1つ以上必要です。");
        JsonNode? state = states.FirstOrDefault(s => Str(s, "Key") == name);
        if (state is null) return;
        states.Remove(state);
        GraphJson = root.ToJsonString();
    }

    /// <summary>指定した可視状態を先頭（初期表示）にする。</summary>
    public void SetDefaultVisibility(int id, string name)
    {
        // Moves a state to the front so BuildDefinition shows it first.
        JsonObject root = Root();
        JsonArray states = Node(root, id)["States"]!.AsArray();
        // First throws InvalidOperationException when no state has the name.
        JsonNode state = states.First(s => Str(s, "Key") == name)!;
        states.Remove(state); states.Insert(0, state);
        GraphJson = root.ToJsonString();
    }

    /// <summary>選択図形へ動作を追加し、replaceId を指定すると既存の動作の対象を置き換える。</summary>
    public int AddAction(int parameterId, DynamicActionKind kind, IEnumerable<Ent.IGeoObject> selection, BoundingRect? stretchWindow = null, int replaceId = 0, DynamicActionSettings? settings = null)
    {
        // Duplicates are removed once here, so ids below stays aligned by index with objects; the
        // stretch loop relies on that.
        Ent.IGeoObject[] objects = [.. selection.Distinct()];
        string[] ids = SelectedIds(objects);
        // Without explicit settings, a new action uses defaults and a replacement keeps its saved
        // settings, so a target-only change keeps its chained targets.
        DynamicActionSettings current = settings ?? (replaceId == 0 ? new DynamicActionSettings() : GetActionSettings(replaceId));
        // An action may move only parameters, a base point or chained targets, with no geometry.
        bool targetsParameters = current.IncludeBasePoint || current.ParameterTargets?.Length > 0;
        if (ids.Length == 0 && !targetsParameters) throw new ArgumentException("動かす図形または対象パラメーターを選択してください。");
        JsonObject root = Root(), parameter = Node(root, parameterId);
        // AllowedActions limits which action kinds each parameter kind can drive.
        if (!AllowedActions(Str(parameter, "Kind")).Contains(kind)) throw new ArgumentException("選択したパラメーターにはこの動作を設定できません。");
        int id = replaceId == 0 ? NextId(root) : replaceId;
        string actionKind = ActionKindName(kind);
        // Property name that ties the action to its parameter; Flip uses the default branch.
        string connection = kind switch
        {
            DynamicActionKind.Move => "XDeltaConnection",
            DynamicActionKind.Stretch => "EndXDeltaConnection",
            DynamicActionKind.Rotate => "AngleDeltaConnection",
            DynamicActionKind.Scale => "ScaleConnection",
            DynamicActionKind.Array => "XConnection",
            DynamicActionKind.PolarStretch => "BaseXDeltaConnection",
            _ => "FlipConnection"
        };
        // A replacement starts from a deep copy of the old node, keeping its connection and
        // settings; a new node gets default multiplier, offset and Value280.
        JsonObject action = replaceId != 0 ? Node(root, replaceId).DeepClone().AsObject() : new JsonObject
        {
            ["Id"] = id, ["Kind"] = actionKind,
            [connection] = new JsonObject { ["Id"] = parameterId, ["Name"] = "EndX" },
            ["Value280"] = "True", ["DistanceMultiplier"] = 1, ["AngleOffset"] = 0
        };
        // A replacement must keep its action kind and driving parameter.
        if (Str(action, "Kind") != actionKind || replaceId != 0 && GetActionParameter(replaceId) != parameterId)
            throw new ArgumentException("対象の変更では動作の種類と関連パラメーターを維持してください。別の動作は「動作を追加」で設定できます。");
        // Stretch actions overwrite this list below with only the objects the window reaches.
        action["Entities"] = References(ids);
        // Settings are written for a new action or when given; a replacement without settings
        // keeps the copied values. WriteActionSettings may throw.
        if (settings is not null || replaceId == 0) WriteActionSettings(root, action, parameter, settings ?? new DynamicActionSettings());
        if (kind is DynamicActionKind.Stretch or DynamicActionKind.PolarStretch)
        {
            // A window with both width and height over 1e-8 is required.
            if (stretchWindow is null || stretchWindow.Value.Width <= 1e-8 || stretchWindow.Value.Height <= 1e-8) throw new ArgumentException("伸縮範囲を対角2点で指定してください。");
            BoundingRect rect = stretchWindow.Value;
            JsonArray bindings = new();
            List<string> stretched = [];
            // Edges count as inside; Z is ignored.
            bool Inside(GeoPoint point) => point.x >= rect.Left && point.x <= rect.Right && point.y >= rect.Bottom && point.y <= rect.Top;
            for (int index = 0; index < objects.Length; index++)
            {
                Ent.IGeoObject entity = objects[index];
                BoundingCube box = entity.GetBoundingCube();
                // An object whose XY box lies wholly inside the window moves as a whole, with no
                // point binding.
                if (Inside(new GeoPoint(box.Xmin, box.Ymin, 0)) && Inside(new GeoPoint(box.Xmax, box.Ymax, 0))) { stretched.Add(ids[index]); continue; }
                GeoPoint[]? vertices = entity switch
                {
                    Ent.Line line => new[] { line.StartPoint, line.EndPoint },
                    Ent.Polyline polyline => polyline.Vertices,
                    Ent.Path path when path.Curves.All(c => c is Ent.Line) => path.Curves.Select(c => c.StartPoint).Concat(path.IsClosed ? System.Array.Empty<GeoPoint>() : new[] { path.Curves.Last().EndPoint }).ToArray(),
                    _ => null
                };
                // Curves cannot be partly stretched: one whose box crosses the window is rejected,
                // and one wholly outside is skipped.
                if (vertices is null)
                {
                    if (box.Xmax >= rect.Left && box.Xmin <= rect.Right && box.Ymax >= rect.Bottom && box.Ymin <= rect.Top)
                        throw new ArgumentException("範囲をまたぐ曲線の部分ストレッチは未対応です。線分・直線ポリラインを使うか、曲線全体を範囲内に入れてください。");
                    continue;
                }
                // Example: a line (0,0)-(10,0) with the window spanning x 5 to 15 gives [1], so
                // only the end point moves.
                int[] inside = [.. vertices.Select((v, i) => (v, i)).Where(p => Inside(p.v)).Select(p => p.i)];
                if (inside.Length == 0) continue;
                stretched.Add(ids[index]);
                bindings.Add(new JsonObject { ["Entity"] = new JsonObject { ["Handle"] = ids[index] }, ["PointIndexes"] = new JsonArray([.. inside.Select(i => (JsonNode)JsonValue.Create(i))]) });
            }
            // An empty result is allowed only when the action also moves parameters.
            if (stretched.Count == 0 && !targetsParameters) throw new ArgumentException("伸縮範囲内に対象の端点または図形がありません。");
            action["Entities"] = References(stretched);
            action["StretchBindings"] = bindings;
            // The window is saved as left, bottom, right, top.
            action["EditorWindow"] = new JsonArray(JsonValue.Create(rect.Left), JsonValue.Create(rect.Bottom), JsonValue.Create(rect.Right), JsonValue.Create(rect.Top));
        }
        // A replacement stays at the old node's index so the node order does not change.
        if (replaceId == 0) Nodes(root).Add(action); else { JsonObject old = Node(root, replaceId); Nodes(root)[Nodes(root).IndexOf(old)] = action; }
        ValidateChainGraph(root);
        GraphJson = root.ToJsonString();
        return id;
    }

    /// <summary>動作の対象図形。</summary>
    public Ent.GeoObjectList GetActionSelection(int id)
    {
        // Handles in the action's Entities, matched to objects still in Geometry.
        HashSet<string> handles = Node(Root(), id)["Entities"]?.AsArray().Select(e => Str(e, "Handle")).ToHashSet() ?? [];
        return new Ent.GeoObjectList([.. EntityIds().Where(p => handles.Contains(p.Value)).Select(p => p.Key)]);
    }

    /// <summary>動作を起こすパラメーターのID。見つからない場合は0。</summary>
    public int GetActionParameter(int id)
    {
        // A lookup action is driven by the parameter of its first column marked IsLookupProperty;
        // with none, Num gives 0.
        JsonObject root = Root(), n = Node(root, id);
        if (Str(n, "Kind") == "BlockLookupAction") return (int)Num(n["Columns"]?.AsArray().FirstOrDefault(c => Flag(c, "IsLookupProperty")), "NodeId");
        // Connection keys are tried in this fixed order, and the first one pointing at an existing
        // node whose Kind ends in Parameter wins.
        foreach (string key in new[] { "AngleDeltaConnection", "ScaleConnection", "FlipConnection", "XDeltaConnection", "EndXDeltaConnection", "BaseXDeltaConnection", "XConnection", "BaseConnection", "EndConnection" })
            if (n[key] is JsonObject connection && Nodes(root).Any(p => Id(p) == Id(connection) && Str(p, "Kind").EndsWith("Parameter"))) return Id(connection);
        return 0;
    }

    /// <summary>設定項目を削除する。パラメーターを削除すると、それに接続した動作も削除する。</summary>
    public void RemoveItem(int id)
    {
        // Removes a node; removing a parameter also removes the actions tied to it through any
        // Connection property.
        JsonObject root = Root(), item = Node(root, id);
        JsonArray nodes = Nodes(root);
        if (Str(item, "Kind").EndsWith("Parameter"))
        {
            // A parameter still named by a lookup column or a ParametersIds list cannot be removed
            // until those actions are deleted.
            if (nodes.Any(n => (n?["Columns"] as JsonArray)?.Any(c => Num(c, "NodeId") == id) == true || (n?["ParametersIds"] as JsonArray)?.Any(v => v!.GetValue<int>() == id) == true))
                throw new ArgumentException("ルックアップ・連鎖動作から参照されています。先に関連する動作を削除してください。");
            // ToArray takes a snapshot first, because the loop removes from the same array.
            foreach (JsonNode? action in nodes.Where(n => n is JsonObject o && o.Any(p => p.Key.EndsWith("Connection") && Id(p.Value) == id)).ToArray()) nodes.Remove(action);
        }
        // The ID is also dropped from every state's hidden-grip list.
        RemoveVisibilityGripParameter(root, id);
        nodes.Remove(item);
        GraphJson = root.ToJsonString();
    }

    /// <summary>編集用格子に数値入力欄を表示する対象。アクション項目は含めない。</summary>
    public IReadOnlyList<DynamicDefinitionItem> VisibilityGripParameters => [.. Items.Where(p => p.Editable && p.Kind.EndsWith("Parameter") && p.Kind != "BlockVisibilityParameter")];

    /// <summary>
    /// Returns the Value object of a named state, throwing when the node is not a visibility
    /// parameter or the state does not exist.
    /// </summary>
    private static JsonObject VisibilityStateValue(JsonObject root, int id, string name)
    {
        JsonObject n = Node(root, id);
        if (Str(n, "Kind") != "BlockVisibilityParameter") throw new ArgumentException("可視性パラメーターを選択してください。");
        return n["States"]?.AsArray().FirstOrDefault(s => Str(s, "Key") == name)?["Value"]?.AsObject()
            ?? throw new ArgumentException("可視状態が見つかりません。");
    }

    /// <summary>格子を表示する寸法・角度パラメータ。</summary>
    public int[] GetVisibilityGripParameters(int id, string name)
    {
        // Grip parameters not hidden in the state; hidden IDs of removed parameters do not matter.
        JsonObject state = VisibilityStateValue(Root(), id, name);
        HashSet<int> hidden = state[HiddenGripParametersKey]?.AsArray().Select(v => v!.GetValue<int>()).ToHashSet() ?? [];
        return [.. VisibilityGripParameters.Where(p => !hidden.Contains(p.Id)).Select(p => p.Id)];
    }

    /// <summary>可視状態にだけ適用するエディタ格子の表示パラメータを保存する。</summary>
    public void SetVisibilityGripParameters(int id, string name, IEnumerable<int> visibleParameterIds)
    {
        // Stores the complement: every listed grip parameter not chosen becomes hidden. Example:
        // all {3,5,8}, visible {5} gives hidden [3,8]. Parameters added later are not in any
        // hidden list, so they start visible.
        if (visibleParameterIds is null) throw new ArgumentNullException(nameof(visibleParameterIds));
        JsonObject root = Root();
        JsonObject state = VisibilityStateValue(root, id, name);
        HashSet<int> all = VisibilityGripParameters.Select(p => p.Id).ToHashSet();
        HashSet<int> visible = visibleParameterIds.ToHashSet();
        // Only parameters from VisibilityGripParameters may be chosen.
        if (!visible.IsSubsetOf(all)) throw new ArgumentException("表示するパラメーターを一覧から選択してください。");
        state[HiddenGripParametersKey] = new JsonArray([.. all.Except(visible).OrderBy(i => i).Select(i => (JsonNode)JsonValue.Create(i))]);
        GraphJson = root.ToJsonString();
    }

    private static void RemoveVisibilityGripParameter(JsonObject root, int id)
    {
        foreach (JsonNode? visibility in Nodes(root).Where(n => Str(n, "Kind") == "BlockVisibilityParameter"))
        {
            JsonArray states = visibility!["States"]?.AsArray() ?? [];
            foreach (JsonNode? state in states)
                if (state?["Value"]?[HiddenGripParametersKey] is JsonArray hidden)
                    foreach (JsonNode? child in hidden.Where(v => v!.GetValue<int>() == id).ToArray()) hidden.Remove(child);
        }
    }

    /// <summary>
    /// Reduces a lookup column's ConnectionName to the first of Angle, X, Y, Distance it contains,
    /// in that order, or an empty string. Example: "DistanceY" gives "Y", because Y is tested
    /// before Distance. The result forms the "nodeId:part" input keys.
    /// </summary>
    internal static string CanonicalDistanceOrAngle(JsonNode? c)
    {
        string name = Str(c, "ConnectionName");
        return new[] { "Angle", "X", "Y", "Distance" }.FirstOrDefault(name.Contains) ?? "";
    }

    /// <summary>定義保存時の単位・動的値を無変更で検証できる内容から作る。</summary>
    public Ent.Block BuildDefinition(string? name = null)
    {
        // An explicit name overrides Name; both are trimmed.
        string? blockName = (name ?? Name)?.Trim();
        // The name must not be blank and must not start with '*'.
        if (string.IsNullOrWhiteSpace(blockName) || blockName.StartsWith("*")) throw new ArgumentException("ブロック名を入力してください（先頭の * は使用できません）。");
        if (!double.IsFinite(BasePoint.x) || !double.IsFinite(BasePoint.y) || !double.IsFinite(BasePoint.z)) throw new ArgumentException("基点には有限の座標を指定してください。");
        // A definition needs at least one object.
        if (Geometry.Count == 0) throw new ArgumentException("図形を作成してください。");
        JsonObject root = Root();
        // Any new working objects get IDs here, before the entity map is built.
        Dictionary<Ent.IGeoObject, string> ids = EntityIds();
        JsonObject entities = new();
        // Children are emptied and refilled from the working geometry.
        Ent.Block definition = (Ent.Block)template.Clone();
        definition.Set(new Ent.GeoObjectList());
        definition.Name = blockName;
        definition.RefPoint = BasePoint;
        // 可視性は先頭の状態を初期表示にする。
        JsonNode? visibility = Nodes(root).FirstOrDefault(n => Str(n, "Kind") == "BlockVisibilityParameter");
        // A null set means there is no visibility parameter.
        HashSet<string>? visible = null;
        if (visibility is not null)
        {
            // A visibility parameter needs at least one state; the first state's handles decide
            // what starts visible.
            if (visibility["States"] is not JsonArray stateArray || stateArray.Count == 0) throw new ArgumentException("可視性の状態を1つ以上登録してください。");
            visible = stateArray[0]!["Value"]!["Entities"]!.AsArray().Select(e => Str(e, "Handle")).ToHashSet();
        }
        // Only objects listed in the parameter's Entities are under visibility control.
        HashSet<string> controlled = visibility?["Entities"]?.AsArray().Select(e => Str(e, "Handle")).ToHashSet() ?? [];
        // Walks the graph; any one-property object holding a Handle must name an ID in the new
        // entity map, so graph references to deleted objects are rejected. It runs after the map
        // is filled.
        void ValidateReferences(JsonNode? n) { if (n is JsonObject o) { if (o.Count == 1 && o["Handle"] is not null && !entities.ContainsKey(o["Handle"]!.ToString())) throw new ArgumentException("削除した図形が動作または可視状態に登録されています。対象図形を設定し直してください。"); foreach (var p in o) ValidateReferences(p.Value); } else if (n is JsonArray e) foreach (JsonNode? v in e) ValidateReferences(v); }
        foreach (var item in ids)
        {
            // Each ID maps to the child index the clone will take, the same index the constructor
            // reads back.
            entities[item.Value] = definition.Count;
            Ent.IGeoObject geometry = item.Key.Clone();
            // The editor ID key does not go into the saved definition.
            geometry.UserData.RemoveUserData(EntityKey);
            ((Ent.IGeoObjectImpl)geometry).IsVisibleInDocument = visible is null || !controlled.Contains(item.Value) || visible.Contains(item.Value);
            definition.Add(geometry);
        }
        // The saved map replaces whatever entity map the working graph held.
        root["Entities"] = entities;
        ValidateReferences(root["Nodes"]);
        // A lookup created in the editor must have a lookup action, and an editor-made lookup
        // table is checked again against the current parameters.
        foreach (JsonNode? parameter in Nodes(root).Where(n => Str(n, "Kind") == "BlockLookupParameter"))
        {
            JsonNode? action = Nodes(root).FirstOrDefault(n => Str(n, "Kind") == "BlockLookupAction" && (n!["Columns"] as JsonArray)?.Any(c => Num(c, "NodeId") == Id(parameter) && Flag(c, "IsLookupProperty")) == true);
            if (action is null) { if (Str(parameter, "EditorParameter") == "True") throw new ArgumentException("ルックアップ表を登録してください。使わないルックアップは削除できます。"); }
            else if (Str(action, "EditorLookup") == "True") ValidateLookupSettings(GetLookup(Id(parameter)), root);
        }
        // The finished graph travels with the block in its UserData.
        definition.UserData["CyneVia.DynamicBlock.v1"] = root.ToJsonString();
        // The built definition is checked, then each writable non-lookup value is fed through
        // Change and the state evaluated, so a definition that fails there throws before a block
        // is returned.
        DynamicBlockDefinition checked1 = new(definition, root.ToJsonString());
        if (checked1.UnsupportedReason is not null) throw new ArgumentException(checked1.UnsupportedReason);
        IReadOnlyList<DynamicBlockValue> values = checked1.Values([])!;
        Dictionary<string, string> state = [];
        foreach (DynamicBlockValue value in values.Where(v => !v.ReadOnly && v.Component != "Lookup")) state = checked1.Change(state, value.Key, value.Value, false);
        checked1.Evaluate(state, out _);
        return definition;
    }
    private void ValidateLookupSettings(DynamicLookupSettings s, JsonObject root)
    {
        // Checks a lookup table against a graph holding only the numeric parameters, whose value
        // keys are the allowed input keys.
        DynamicBlockDefinition numericDefinition = NumericDefinition(root);
        HashSet<string> keys = numericDefinition.Values([])!.Select(v => v.Key).ToHashSet();
        // A table with no input columns only lists names.
        bool editValuesOnly = s.InputKeys.Length == 0;
        if (s.InputKeys.Distinct().Count() != s.InputKeys.Length || s.InputKeys.Any(k => !keys.Contains(k))) throw new ArgumentException("寸法・角度の入力項目を重複せず選択してください。");
        // Match keys default to all inputs; they must be distinct, drawn from the inputs, and not
        // empty unless there are no inputs.
        string[] matchInputs = s.NameMatchKeys ?? s.InputKeys;
        if ((!editValuesOnly && matchInputs.Length == 0) || matchInputs.Distinct().Count() != matchInputs.Length || matchInputs.Any(k => !s.InputKeys.Contains(k))) throw new ArgumentException("名称の判定に使う寸法・角度を、入力項目から1つ以上選択してください。");
        // Column positions of the match keys inside each row.
        int[] matchColumns = matchInputs.Select(k => System.Array.IndexOf(s.InputKeys, k)).ToArray();
        // There must be one row per name, one value per input in each row, and no blank name.
        if (s.Names.Length == 0 || s.Rows.Length != s.Names.Length || s.Rows.Any(r => r.Length != s.InputKeys.Length) || s.Names.Any(string.IsNullOrWhiteSpace)) throw new ArgumentException("各行に名前とすべての寸法・角度を入力してください。");
        string[] names = s.Names.Select(n => n.Trim()).ToArray();
        // Names must be unique when the list can be chosen from: with no inputs, or when not
        // read-only. A read-only table with inputs may repeat names.
        if (editValuesOnly || !s.ReadOnly) { if (names.Distinct().Count() != names.Length) throw new ArgumentException("一覧から選択する名前は重複できません。"); }
        for (int row = 0; row < s.Rows.Length; row++)
        {
            // Each cell goes through Change on an empty state and the result is thrown away, so
            // any exception Change raises for a value rejects the table.
            for (int col = 0; col < s.InputKeys.Length; col++) numericDefinition.Change([], s.InputKeys[col], s.Rows[row][col].ToString("G17", CultureInfo.InvariantCulture), false);
            // Each row is compared with all earlier rows on the match columns, with a tolerance of
            // 1e-8 times max(1, |earlier value|). Example: 100 and 100.0000005 differ by 5e-7,
            // under 1e-6, so they count as equal.
            if (!editValuesOnly && s.Rows.Take(row).Any(previous => matchColumns.All(col => Math.Abs(previous[col] - s.Rows[row][col]) <= 1e-8 * Math.Max(1, Math.Abs(previous[col]))))) throw new ArgumentException("名称の判定に使う寸法・角度の組み合わせが重複しています。判定対象を増やすか、重複する行を修正してください。");
        }
    }
    /// <summary>ブロック定義を変更する前の検証と、後から失敗しない保存情報を返す。</summary>
    public DynamicBlockSavePlan PrepareSave(string? name = null, bool saveAs = false)
    {
        // BuildDefinition runs first, so every content check happens before any name check.
        Ent.Block block = BuildDefinition(name); Ent.Block? same = destination.FindBlockDefinition(block.Name);
        // A same-named block is allowed only when saving in place over the original.
        if (same is not null && (saveAs || !ReferenceEquals(same, original))) throw new ArgumentException("同じ名前のブロックが既にあります。");
        // Renaming an existing definition needs save-as.
        if (!saveAs && original is not null && block.Name != original.Name) throw new ArgumentException("名前を変える場合は「別名で保存」を使ってください。");
        // Save-as drops the link to the original definition, the source model and the selection.
        return new(destination, saveAs ? null : original, block, saveAs ? null : sourceModel, saveAs ? new Ent.GeoObjectList() : sourceSelection);
    }

    /// <summary>
    /// Encodes limits with the same Type bits GetParameter reads; unit converts editor values into
    /// stored units.
    /// </summary>
    private static JsonObject Limits(double? min, double? max, double? step, double[] choices, double unit = 1) => new()
    {
        ["Type"] = (min.HasValue ? 1 : 0) | (max.HasValue ? 2 : 0) | (step.HasValue ? 4 : 0) | (choices.Length != 0 ? 8 : 0),
        ["Minimum"] = (min ?? 0) * unit, ["Maximum"] = (max ?? 0) * unit, ["Increment"] = (step ?? 0) * unit,
        ["AllowedValues"] = new JsonArray([.. choices.Select(v => JsonValue.Create(v * unit))])
    };

    /// <summary>
    /// Reads the second component: a polar angle (stored in radians, returned in degrees) or the Y
    /// component of an XY parameter.
    /// </summary>
    private static void ReadSecondarySettings(JsonObject n, DynamicParameterSettings settings)
    {
        if (settings.Kind is not DynamicParameterKind.Polar and not DynamicParameterKind.XY) return;
        bool isPolar = settings.Kind == DynamicParameterKind.Polar;
        settings.SecondaryLabel = Str(n, isPolar ? "AngleName" : "LabelY");
        JsonNode limits = n[isPolar ? "AngleValueSet" : "ValueSetY"]!;
        int type = (int)Num(limits, "Type"); double unit = isPolar ? 180.0 / Math.PI : 1;
        settings.SecondaryMinimum = (type & 1) == 0 ? null : Num(limits, "Minimum") * unit;
        settings.SecondaryMaximum = (type & 2) == 0 ? null : Num(limits, "Maximum") * unit;
        settings.SecondaryIncrement = (type & 4) == 0 ? null : Num(limits, "Increment") * unit;
        settings.SecondaryChoices = (type & 8) == 0 ? [] : [.. limits["AllowedValues"]!.AsArray().Select(v => v!.GetValue<double>() * unit)];
    }

    /// <summary>
    /// Checks both components of polar and XY parameters from the two points. Example: (0,0) to
    /// (3,4) gives polar distance 5 and angle about 53.13°, or X 3 and Y 4 for an XY parameter.
    /// </summary>
    private static void ValidateExtendedParameter(DynamicParameterSettings s)
    {
        void Validate(double initial, double? min, double? max, double? step, double[] choices, bool distance)
        {
            IEnumerable<double> values = new[] { initial, min ?? 0, max ?? 0, step ?? 1 }.Concat(choices);
            // Null limits make these comparisons false, so only the limits given are checked.
            if (values.Any(v => !double.IsFinite(v)) || min > max || step <= 0 || choices.Distinct().Count() != choices.Length)
                throw new ArgumentException("両方の成分の最小値・最大値・刻み・候補を確認してください。");
            // Only the polar distance must be positive; XY components and the angle may be
            // negative.
            if (distance && (min < 0 || max <= 0 || choices.Any(v => v <= 0))) throw new ArgumentException("距離の候補・最大値は正の数、最小値は0以上にしてください。");
            // Same range and step rule as PutParameter: tolerance 1e-8, steps counted from the
            // minimum or 0.
            bool steps(double v) => (min is null || v >= min.Value - 1e-8) && (max is null || v <= max.Value + 1e-8) && (step is null || Math.Abs((v - (min ?? 0)) / step.Value - Math.Round((v - (min ?? 0)) / step.Value)) < 1e-8);
            if (!steps(initial) || choices.Any(v => !steps(v)) || choices.Length != 0 && !choices.Any(v => Math.Abs(v - initial) < 1e-8))
                throw new ArgumentException("2点から決まる初期値と候補値を、両方の成分の制限に合わせてください。");
        }
        if (s.Kind is not DynamicParameterKind.Polar and not DynamicParameterKind.XY) return;
        bool isPolar = s.Kind == DynamicParameterKind.Polar;
        GeoVector delta = s.Second - s.First;
        Validate(isPolar ? delta.Length : delta.x, s.Minimum, s.Maximum, s.Increment, s.Choices, isPolar);
        // The polar angle is taken in the world X and Y axes, not in the parameter's plane.
        Validate(isPolar ? Math.Atan2(delta.y, delta.x) * 180 / Math.PI : delta.y, s.SecondaryMinimum, s.SecondaryMaximum, s.SecondaryIncrement, s.SecondaryChoices, false);
        if (string.IsNullOrWhiteSpace(s.SecondaryLabel)) s.SecondaryLabel = isPolar ? "角度" : "Y距離";
    }

    private static void WriteExtendedParameter(JsonObject n, DynamicParameterSettings s)
    {
        if (s.Kind == DynamicParameterKind.Polar)
        {
            // Copies the ValueSet that PutParameter has just written; the angle limits are stored
            // in radians.
            n["DistanceValueSet"] = n["ValueSet"]!.DeepClone();
            n["AngleName"] = s.SecondaryLabel;
            n["AngleValueSet"] = Limits(s.SecondaryMinimum, s.SecondaryMaximum, s.SecondaryIncrement, s.SecondaryChoices, Math.PI / 180.0);
        }
        else if (s.Kind == DynamicParameterKind.XY)
        {
            // The X label mirrors Label, because GetParameter reads LabelX for XY parameters.
            n["LabelX"] = s.Label; n["LabelY"] = s.SecondaryLabel;
            n["ValueSetX"] = n["ValueSet"]!.DeepClone();
            n["ValueSetY"] = Limits(s.SecondaryMinimum, s.SecondaryMaximum, s.SecondaryIncrement, s.SecondaryChoices, 1);
        }
    }

    /// <summary>
    /// PolarStretch and any value not listed map to the polar stretch kind.
    /// </summary>
    public static string ActionKindName(DynamicActionKind kind) => kind switch
    {
        DynamicActionKind.FaceMove => "BlockFaceMoveAction",
        DynamicActionKind.FaceOffset => "BlockFaceOffsetAction",
        DynamicActionKind.FaceRotate => "BlockFaceRotateAction",
        DynamicActionKind.FaceCopy => "BlockFaceCopyAction",
        DynamicActionKind.HoleDiameter => "BlockHoleDiameterAction",
        DynamicActionKind.Move => "BlockMoveAction",
        DynamicActionKind.Stretch => "BlockStretchAction",
        DynamicActionKind.Rotate => "BlockRotationAction",
        DynamicActionKind.Flip => "BlockFlipAction",
        DynamicActionKind.Scale => "BlockScaleAction",
        DynamicActionKind.Array => "BlockArrayAction",
        _ => "BlockPolarStretchAction"
    };

    /// <summary>
    /// Kinds not listed (visibility, lookup, base point, alignment) allow no actions, so AddAction
    /// rejects them.
    /// </summary>
    public static DynamicActionKind[] AllowedActions(string parameterKind) => parameterKind switch
    {
        "BlockLinearParameter" => [DynamicActionKind.Stretch, DynamicActionKind.Move, DynamicActionKind.Scale, DynamicActionKind.Array, DynamicActionKind.FaceMove, DynamicActionKind.FaceOffset, DynamicActionKind.FaceCopy, DynamicActionKind.HoleDiameter],
        "BlockXYParameter" => [DynamicActionKind.Stretch, DynamicActionKind.Move, DynamicActionKind.Array],
        "BlockPolarParameter" => [DynamicActionKind.PolarStretch, DynamicActionKind.Move, DynamicActionKind.Rotate, DynamicActionKind.Scale, DynamicActionKind.Array],
        "BlockRotationParameter" => [DynamicActionKind.Rotate, DynamicActionKind.FaceRotate],
        "BlockFlipParameter" => [DynamicActionKind.Flip],
        "BlockPointParameter" => [DynamicActionKind.Move, DynamicActionKind.Stretch],
        _ => []
    };

    /// <summary>動作設定を図形IDに戻す。</summary>
    public DynamicActionSettings GetActionSettings(int id)
    {
        // Missing values give defaults: axis XY, multiplier 1, offset 0; the angle offset is
        // turned from radians to degrees.
        JsonObject root = Root(), n = Node(root, id);
        DynamicActionSettings settings = new() { Axis = string.IsNullOrEmpty(Str(n, "EditorAxis")) ? "XY" : Str(n, "EditorAxis"), ColumnOffset = Num(n, "ColumnOffset"), RowOffset = Num(n, "RowOffset"), DistanceMultiplier = Num(n, "DistanceMultiplier", 1), AngleOffset = Num(n, "AngleOffset") * 180 / Math.PI, UseParameterBase = Flag(n, "Value280"), BasePoint = Point(n["BasePoint"]) };
        // The base point counts as included when any ParametersIds entry is a base point
        // parameter.
        settings.IncludeBasePoint = n["ParametersIds"] is JsonArray ids && Nodes(root).Any(p => Str(p, "Kind") == "BlockBasePointParameter" && ids.Any(v => v!.GetValue<int>() == Id(p)));
        settings.ParameterTargets = ReadActionParameterTargets(root, n);
        return settings;
    }

    /// <summary>
    /// Writes an action's settings into its node. Values are checked after some writes, but all of
    /// this happens in a parsed tree that the caller drops on a throw.
    /// </summary>
    private static void WriteActionSettings(JsonObject root, JsonObject n, JsonObject parameter, DynamicActionSettings s)
    {
        int[] baseIds = Nodes(root).Where(p => Str(p, "Kind") == "BlockBasePointParameter").Select(Id).ToArray();
        // Following the base point needs an existing base point parameter, and array actions
        // cannot follow it.
        if (s.IncludeBasePoint && baseIds.Length == 0) throw new ArgumentException("先に基点パラメーターを追加してください。");
        if (s.IncludeBasePoint && Str(n, "Kind") == "BlockArrayAction") throw new ArgumentException("配列には基点の追従を設定できません。");
        // Base point IDs are removed and added back only when requested, keeping every other
        // linked ID.
        List<int> ids = (n["ParametersIds"] as JsonArray)?.Select(v => v!.GetValue<int>()).Where(id => !baseIds.Contains(id)).ToList() ?? [];
        if (s.IncludeBasePoint) ids.AddRange(baseIds);
        n["ParametersIds"] = new JsonArray(ids.Select(id => (JsonNode)JsonValue.Create(id)).ToArray());
        // When the base point is dropped, its stretch bindings are dropped too.
        if (!s.IncludeBasePoint && n["StretchNodes"] is JsonArray stretchNodes) n["StretchNodes"] = new JsonArray([.. stretchNodes.Where(p => !baseIds.Contains((int)Num(p, "NodeId"))).Select(p => p!.DeepClone())]);
        // Chained targets are rewritten after the base point handling.
        WriteActionParameterTargets(root, n, parameter, s.ParameterTargets);
        if (new[] { s.ColumnOffset, s.RowOffset, s.DistanceMultiplier, s.AngleOffset, s.BasePoint.x, s.BasePoint.y, s.BasePoint.z }.Any(v => !double.IsFinite(v))) throw new ArgumentException("有限の数値を入力してください。");
        if (!new[] { "X", "Y", "XY" }.Contains(s.Axis)) throw new ArgumentException("移動方向はX・Y・XYから選択してください。");
        if (Math.Abs(s.BasePoint.z) > 1e-8) throw new ArgumentException("動作の基点はXY平面に指定してください。");
        if (Str(n, "Kind") == "BlockArrayAction")
        {
            // Array spacing: neither may be negative, and at least one must be positive.
            if (s.ColumnOffset < 0 || s.RowOffset < 0 || s.ColumnOffset == 0 && s.RowOffset == 0) throw new ArgumentException("配列間隔は0以上、少なくとも一方を正の数にしてください。0の方向は複写しません。");
            // Arrays driven by anything but an XY parameter copy only along columns.
            if (Str(parameter, "Kind") != "BlockXYParameter" && (s.RowOffset != 0 || s.ColumnOffset <= 0)) throw new ArgumentException("距離・極方向の配列は列間隔を正の数、行間隔を0にしてください。");
            n["ColumnOffset"] = s.ColumnOffset; n["RowOffset"] = s.RowOffset; n["EditorArrayDirection"] = "True";
        }
        // The axis is stored only for XY parameters.
        if (Str(parameter, "Kind") == "BlockXYParameter") n["EditorAxis"] = s.Axis;
        // The offset is stored in radians, e.g. 45° is stored as about 0.7854.
        n["DistanceMultiplier"] = s.DistanceMultiplier; n["AngleOffset"] = s.AngleOffset * Math.PI / 180;
        n["Value280"] = s.UseParameterBase ? "True" : "False"; n["BasePoint"] = Point(s.BasePoint);
    }
    /// <summary>既存の動作設定を更新する。</summary>
    public void PutActionSettings(int id, DynamicActionSettings settings)
    {
        JsonObject root = Root(), n = Node(root, id);
        // Only actions that move geometry qualify; lookup actions are excluded.
        if (!Str(n, "Kind").EndsWith("Action") || Str(n, "Kind") == "BlockLookupAction") throw new ArgumentException("図形を動かす動作を選択してください。");
        // Node throws if the action has no driving parameter, since GetActionParameter then
        // returns 0.
        WriteActionSettings(root, n, Node(root, GetActionParameter(id)), settings);
        ValidateChainGraph(root);
        GraphJson = root.ToJsonString();
    }

    /// <summary>
    /// Builds a definition from copies of the numeric parameters alone, with no geometry, so lookup
    /// input keys and labels can be listed and checked.
    /// </summary>
    private DynamicBlockDefinition NumericDefinition(JsonObject root) =>
        new(Ent.Block.Construct(), new JsonObject
        {
            ["Version"] = 1,
            ["Entities"] = new JsonObject(),
            ["Nodes"] = new JsonArray([.. Nodes(root).Where(n => new[] { "BlockLinearParameter", "BlockRotationParameter", "BlockPolarParameter", "BlockXYParameter", "BlockPointParameter" }.Contains(Str(n, "Kind"))).Select(n => (JsonNode)n!.DeepClone())])
        }.ToJsonString());

    /// <summary>ルックアップ表の設定に使う数値入力欄。</summary>
    public DynamicLookupInput[] LookupInputs => [.. NumericDefinition(Root()).Values([])!.Select(v => new DynamicLookupInput { Key = v.Key, Label = v.Label + (v.IsAngle ? " (度)" : "") })];
    public DynamicLookupSettings GetLookup(int parameterId)
    {
        // The ID must name a lookup parameter.
        JsonObject root = Root(); if (Str(Node(root, parameterId), "Kind") != "BlockLookupParameter") throw new ArgumentException("ルックアップを選択してください。");
        // The action is the lookup whose output column points at this parameter.
        JsonNode? action = Nodes(root).FirstOrDefault(n => Str(n, "Kind") == "BlockLookupAction" && (n!["Columns"] as JsonArray)?.Any(c => Num(c, "NodeId") == parameterId && Flag(c, "IsLookupProperty")) == true);
        // No table yet gives empty settings with ActionId 0, which PutLookup treats as new.
        if (action is null) return new DynamicLookupSettings { ParameterId = parameterId };
        JsonArray columns = action["Columns"]!.AsArray();
        JsonNode?[] outputs = [.. columns.Where(c => Flag(c, "IsLookupProperty"))];
        // Exactly one output column can be edited.
        if (outputs.Length != 1) throw new ArgumentException("複数の出力を持つルックアップは編集できません。元の設定を保持します。");
        JsonNode?[] inputs = [.. columns.Where(c => !Flag(c, "IsLookupProperty"))];
        DynamicLookupSettings settings = new()
        {
            ActionId = Id(action), ParameterId = parameterId, Names = [.. outputs[0]!["Rows"]!.AsArray().Select(v => v!.ToString())],
            ReadOnly = Flag(outputs[0], "IsReadOnly"), UnmatchedName = Str(outputs[0], "UnmatchedName"),
            InputKeys = [.. inputs.Select(c => Num(c, "NodeId") + ":" + CanonicalDistanceOrAngle(c))]
        };
        // Inputs marked EditorMatchName "False" are left out of name matching.
        settings.NameMatchKeys = [.. inputs.Select((c, i) => (c, i)).Where(v => Str(v.c, "EditorMatchName") != "False").Select(v => settings.InputKeys[v.i])];
        settings.Rows = [.. settings.Names.Select((_, row) => inputs.Select(c =>
        {
            JsonArray? values = c!["Rows"] as JsonArray;
            // Every cell must be a finite invariant-culture number; ranges or wildcards fail to
            // parse and stop editing.
            if (values is null || values.Count != settings.Names.Length || !double.TryParse(values[row]?.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, out double v) || !double.IsFinite(v)) throw new ArgumentException("範囲・ワイルドカードを含むルックアップは編集できません。元の設定を保持します。");
            // Angle cells of tables made outside the editor are turned from radians into degrees;
            // cells written by PutLookup are returned as stored.
            return CanonicalDistanceOrAngle(c) == "Angle" && !Flag(action, "EditorLookup") ? v * 180 / Math.PI : v;
        }).ToArray())];
        // Expressions are built only if some input column stores them; a missing or wrong-length
        // column shows its number instead.
        if (inputs.Any(c => c!["EditorExpressions"] is JsonArray))
        {
            // First throws if a key has no matching input.
            string[] labels = [.. settings.InputKeys.Select(k => LookupInputs.First(i => i.Key == k).Label)];
            settings.Expressions = [.. settings.Names.Select((_, row) => inputs.Select((c, col) =>
            {
                JsonArray? values = c!["EditorExpressions"] as JsonArray;
                return DynamicLookupExpressions.Display(values is not null && values.Count == settings.Names.Length ? values[row]?.ToString() : settings.Rows[row][col].ToString("G17", CultureInfo.InvariantCulture), settings.InputKeys, labels);
            }).ToArray())];
        }
        return settings;
    }
    /// <summary>
    /// Writes a lookup table and returns its action ID; the output column is rebuilt from scratch
    /// each time.
    /// </summary>
    public int PutLookup(DynamicLookupSettings s)
    {
        JsonObject root = Root(); if (Str(Node(root, s.ParameterId), "Kind") != "BlockLookupParameter") throw new ArgumentException("ルックアップを選択してください。");
        // 開いている間に別の操作でIDが変わった場合は、上書きせずに拒否する。
        DynamicLookupSettings existing = GetLookup(s.ParameterId);
        // ActionId must match what GetLookup finds now, so a table opened before another edit
        // cannot overwrite a different one.
        if (existing.ActionId != s.ActionId) throw new ArgumentException("編集中のルックアップが変更されています。開き直してください。");
        string[][]? expressions = null;
        if (s.Expressions is not null)
        {
            string[] labels = [.. s.InputKeys.Select(k => LookupInputs.FirstOrDefault(i => i.Key == k)?.Label ?? k)];
            // With expressions, the numeric rows are recalculated from them before checking.
            s.Rows = DynamicLookupExpressions.Calculate(s.Expressions, labels, s.InputKeys, out expressions);
        }
        // All checks run before the graph is touched.
        ValidateLookupSettings(s, root);
        string[] names = [.. s.Names.Select(n => n.Trim())];
        JsonArray inputColumns = [];
        HashSet<string> matchInputs = (s.NameMatchKeys ?? s.InputKeys).ToHashSet();
        for (int col = 0; col < s.InputKeys.Length; col++)
        {
            // Splits a "nodeId:part" key back into the column's NodeId and ConnectionName.
            string[] p = s.InputKeys[col].Split(':');
            inputColumns.Add(new JsonObject { ["NodeId"] = int.Parse(p[0], CultureInfo.InvariantCulture), ["ConnectionName"] = p[1], ["IsLookupProperty"] = "False", ["IsReadOnly"] = "False", ["Rows"] = Array(s.Rows.Select(r => r[col].ToString("G17", CultureInfo.InvariantCulture))) });
            // Only non-matching inputs get the EditorMatchName mark, which GetLookup reads back.
            if (!matchInputs.Contains(s.InputKeys[col])) inputColumns[col]!["EditorMatchName"] = "False";
            if (expressions is not null) inputColumns[col]!["EditorExpressions"] = Array(expressions.Select(r => r[col]));
        }
        // The output is read-only only when it has inputs; a blank unmatched name gets a default.
        inputColumns.Add(new JsonObject { ["NodeId"] = s.ParameterId, ["IsLookupProperty"] = "True", ["IsReadOnly"] = s.InputKeys.Length != 0 && s.ReadOnly ? "True" : "False", ["UnmatchedName"] = string.IsNullOrWhiteSpace(s.UnmatchedName) ? "カスタム" : s.UnmatchedName.Trim(), ["Rows"] = Array(names) });
        int id = s.ActionId == 0 ? NextId(root) : s.ActionId;
        JsonObject n = s.ActionId == 0 ? new JsonObject { ["Id"] = id, ["Kind"] = "BlockLookupAction" } : Node(root, id);
        // Columns are replaced as a whole; EditorLookup marks the table as editor-made for
        // BuildDefinition and GetLookup.
        n["Columns"] = inputColumns; n["EditorLookup"] = "True"; if (s.ActionId == 0) Nodes(root).Add(n);
        GraphJson = root.ToJsonString();
        return id;
    }

    /// <summary>
    /// Face kinds come from DynamicBlockDefinition.FaceActionKinds.
    /// </summary>
    public static bool IsFaceAction(string kind) => DynamicBlockDefinition.FaceActionKinds.Contains(kind);

    /// <summary>
    /// Missing values give origin (0,0,0), a zero direction and multiplier 1.
    /// </summary>
    public DynamicFaceActionSettings GetFaceActionSettings(int id)
    {
        JsonObject n = Node(Root(), id);
        return new()
        {
            Origin = Point(n["FaceOrigin"]),
            Direction = Point(n["FaceDirection"]) - GeoPoint.Origin,
            Multiplier = Num(n, "FaceMultiplier", 1)
        };
    }

    /// <summary>保存済み3D面アクションの複数対象を編集画面上のソリッド面として返す。</summary>
    public Ent.Face[] GetFaceActionSelection(int id)
    {
        // Supports two stored forms: several solids under FaceTargets, or one solid with FaceIds
        // on the action itself.
        JsonObject n = Node(Root(), id);
        if (n["FaceTargets"] is JsonArray targets)
        {
            Dictionary<string, Ent.IGeoObject> entities = EntityIds().ToDictionary(p => p.Value, p => p.Key);
            return [.. targets.SelectMany(target =>
            {
                // A face is chosen when any of its face IDs is in the target's list; targets whose
                // solid is gone add nothing.
                HashSet<string> wanted = target!["FaceIds"]?.AsArray().Select(v => v!.ToString()).ToHashSet() ?? [];
                return entities.TryGetValue(Str(target["Entity"], "Handle"), out Ent.IGeoObject? entity) && entity is Ent.Solid solid
                    ? solid.Shells.SelectMany(s => s.Faces).Where(f => DynamicBlockDefinition.FaceIds(f).Any(wanted.Contains))
                    : Enumerable.Empty<Ent.Face>();
            }).Distinct()];
        }
        HashSet<string> ids = n["FaceIds"]?.AsArray().Select(v => v!.ToString()).ToHashSet() ?? [];
        return [.. GetActionSelection(id).OfType<Ent.Solid>().SelectMany(s => s.Shells).SelectMany(s => s.Faces).Where(f => DynamicBlockDefinition.FaceIds(f).Any(ids.Contains))];
    }

    /// <summary>
    /// Settings are checked before the graph is parsed.
    /// </summary>
    public void PutFaceActionSettings(int id, DynamicFaceActionSettings settings)
    {
        ValidateFaceSettings(settings);
        JsonObject root = Root(); JsonObject n = Node(root, id);
        if (!IsFaceAction(Str(n, "Kind"))) throw new ArgumentException("3D面の動作を選択してください。");
        WriteFaceSettings(n, settings);
        GraphJson = root.ToJsonString();
    }
    private static void ValidateFaceSettings(DynamicFaceActionSettings s)
    {
        // Also rejects null settings; direction and multiplier must be nonzero.
        if (s is null || new[] { s.Origin.x, s.Origin.y, s.Origin.z, s.Direction.x, s.Direction.y, s.Direction.z, s.Multiplier }.Any(v => !double.IsFinite(v)) || s.Direction.IsNullVector() || s.Multiplier == 0) throw new ArgumentException("基点・方向・倍率に有限の数値を指定し、方向と倍率を0以外にしてください。");
    }
    private static void WriteFaceSettings(JsonObject n, DynamicFaceActionSettings s)
    {
        // The direction is stored normalized.
        n["FaceOrigin"] = Point(s.Origin); n["FaceDirection"] = Point(GeoPoint.Origin + s.Direction.Normalized); n["FaceMultiplier"] = s.Multiplier;
    }

    /// <summary>
    /// Adds or replaces a face action over faces of solids in this block. One action may span
    /// several solids.
    /// </summary>
    public int AddFaceAction(int parameterId, DynamicActionKind kind, IEnumerable<Ent.Face>? selection, DynamicFaceActionSettings settings, int replaceId = 0)
    {
        ValidateFaceSettings(settings);
        string a = ActionKindName(kind); if (!IsFaceAction(a)) throw new ArgumentException("3D面の動作を指定してください。");
        JsonObject root = Root(); JsonObject parameter = Node(root, parameterId);
        if (!AllowedActions(Str(parameter, "Kind")).Contains(kind)) throw new ArgumentException("距離または回転パラメーターを選択してください。");
        // At least one distinct face is required.
        Ent.Face[] faces = selection?.Distinct().ToArray() ?? [];
        if (faces.Length == 0) throw new ArgumentException("ソリッドの面を選択してください。");
        // Faces are grouped by their owning solid through the shell; faces without one get a null
        // key and are rejected below.
        var groups = faces.GroupBy(f => f?.Owner is Ent.Shell s ? s.Owner as Ent.Solid : null).ToArray();
        // ブロック定義の外で図形を増やさないよう、このブロック内のソリッドの面だけを保存する。
        if (groups.Any(g => g.Key is not { } solid || !ReferenceEquals(solid.Owner, Geometry) || solid.Shells.Length != 1)) throw new ArgumentException("このブロック内のソリッドの面を選択してください。入れ子の部品は、そのブロックを開いて設定してください。");
        // A replacement keeps its ID but must keep its kind and driving parameter.
        int id = replaceId == 0 ? NextId(root) : replaceId;
        if (replaceId != 0 && (Str(Node(root, id), "Kind") != a || GetActionParameter(id) != parameterId)) throw new ArgumentException("対象の変更では動作とパラメーターを維持してください。");
        // Group keys are distinct, so these IDs line up with groups by index.
        string[] ids = SelectedIds(groups.Select(g => g.Key!));
        JsonArray targets = new();
        for (int index = 0; index < groups.Length; index++)
        {
            JsonObject target = CreateFaceTarget(groups[index].Key!, [.. groups[index]], kind, parameter);
            target["Entity"] = new JsonObject { ["Handle"] = ids[index] };
            targets.Add(target);
        }
        // The node is built fresh, so a replacement keeps only what is written here; every face
        // action links through XDeltaConnection.
        JsonObject action = new() { ["Id"] = id, ["Kind"] = a, ["XDeltaConnection"] = new JsonObject { ["Id"] = parameterId, ["Name"] = "EndX" }, ["Entities"] = References(ids) };
        // With one solid its target fields are copied onto the action; with several they go into
        // FaceTargets. GetFaceActionSelection reads both forms.
        if (targets.Count == 1) foreach (var property in targets[0]!.AsObject().Where(p => p.Key != "Entity")) action[property.Key] = property.Value?.DeepClone();
        else action["FaceTargets"] = targets;
        WriteFaceSettings(action, settings);
        // A replacement stays at the old node's index.
        if (replaceId == 0) Nodes(root).Add(action); else { JsonObject old = Node(root, id); Nodes(root)[Nodes(root).IndexOf(old)] = action; }
        ValidateChainGraph(root); GraphJson = root.ToJsonString();
        return id;
    }
}
