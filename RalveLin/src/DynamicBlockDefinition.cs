/*
 * Turns a JSON definition of a dynamic block (parameters, actions, grips, lookup tables and face
 * operations) into modified copies of the block it belongs to. The state is a dictionary of
 * "id:component" keys mapped to invariant-culture numbers or choice names. The constructor parses
 * the JSON and records an UnsupportedReason when something cannot be handled; otherwise it builds
 * the chain graph that decides whether parameters drive other parameters. Without links, Evaluate
 * applies each action in ActionOrder and tracks a frame per parameter. With links, ChainPlan
 * resolves poses in dependency order, caches the result per state, and EvaluateChained and the
 * chain helpers read from it. Change routes edits through ChangeRaw (limits, increments, value
 * lists, lookups) or ChangeChained, and always returns a new dictionary. Face actions rebuild
 * solids through parametric face editing or hole-history replay.
 */
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// Holds one parsed definition together with the block it modifies; Original itself is never
    /// changed, because evaluation always starts from a clone of it.
    /// </summary>
    internal sealed class DynamicBlockDefinition
    {
        /// <summary>
        /// State last passed to ChainPlan; when a later state has the same keys and values, the
        /// stored plan is returned instead of recomputing it.
        /// </summary>
        private Dictionary<string, string>? cachedChainState;
        /// <summary>
        /// Plan computed for cachedChainState; the two fields are only ever assigned together, at
        /// the end of ChainPlan.
        /// </summary>
        private ChainEvaluation? cachedChainPlan;
        /// <summary>
        /// UserData key on faces holding semicolon-separated identity tags; FaceIds reads it and
        /// Tag merges into it.
        /// </summary>
        internal const string FaceIdentityKey = "CyneVia.DynamicFace.Ids";
        /// <summary>
        /// Built lazily by HasLookupFollower; maps a value key to every lookup rule in which that
        /// key is a matching column.
        /// </summary>
        private Dictionary<string, List<LookupFollowRule>>? lookupFollowRules;
        /// <summary>
        /// Metadata entry removed from every evaluated clone, so the output block no longer carries
        /// the definition.
        /// </summary>
        internal const string MetadataKey = "CyneVia.DynamicBlock.v1";
        internal const string UnavailableKey = "CyneVia.DynamicBlock.Unavailable";
        /// <summary>
        /// UserData key set on each array copy; it records the child index of the entity the copy
        /// was made from.
        /// </summary>
        internal const string ArraySourceIndexKey = "CyneVia.DynamicArray.SourceIndex";
        /// <summary>
        /// Cloned elements, so they stay valid after the JsonDocument is disposed at the end of the
        /// constructor.
        /// </summary>
        private readonly System.Text.Json.JsonElement[] nodes;
        /// <summary>
        /// Maps an entity handle string to its child index in Original; TryIndex also checks that
        /// index against Original.Count.
        /// </summary>
        private readonly Dictionary<string, int> entities;
        /// <summary>
        /// Non-null means evaluation returns an unchanged clone and ChangeRaw/ChangeChained throw
        /// with this message; the last failing check in the constructor decides its text.
        /// </summary>
        internal readonly string? UnsupportedReason;
        internal readonly Block Original;
        /// <summary>
        /// True once InitializeChainGraph finds an action targeting a chain-kind parameter; Values,
        /// Change, Evaluate, grips and drag helpers then switch to the ChainPlan paths.
        /// </summary>
        internal bool UsesParameterLinks { get; private set; }

        /// <summary>
        /// Union of the ParametersIds entries and the StretchNodes NodeIds, with duplicates
        /// removed; for example ParametersIds [3,5] and StretchNodes [{NodeId:5}] give [3,5].
        /// </summary>
        private static int[] ParameterTargets(System.Text.Json.JsonElement action) =>
            Items(action, "ParametersIds").Select(v => (int)Number(v)).Concat(Items(action, "StretchNodes").Select(v => (int)Number(v, "NodeId"))).Distinct().ToArray();

        /// <summary>
        /// Returns an error message, or null on success. Each action becomes edges from its driver
        /// parameter to its target parameters. The parameters are sorted topologically into
        /// chainParameterOrder, then the actions into orderedChainActions so that an action runs
        /// after every action that moves its driver. Problems are checked in a fixed order and the
        /// first one found is reported.
        /// </summary>
        private string? InitializeChainGraph()
        {
            // Keyed by Id, so two parameters with the same id make ToDictionary throw.
            var parameters = nodes.Where(n => Kind(n).EndsWith("Parameter")).ToDictionary(Id);
            // Lookup actions only rewrite values and move no geometry, so they are left out of the
            // graph.
            var actions = nodes.Where(n => Kind(n).EndsWith("Action") && Kind(n) != "BlockLookupAction").ToArray();
            var children = parameters.Keys.ToDictionary(id => id, _ => new HashSet<int>());
            foreach (var action in actions)
            {
                // Driver returns a default element when no connection resolves; Id of that element
                // is 0, which fails the check below unless some parameter carries id 0.
                var drivenId = Id(Driver(action));
                if (!children.ContainsKey(drivenId)) return "動作のパラメーター接続がありません。";
                foreach (var targetId in ParameterTargets(action))
                {
                    // StretchNodes ids pass through this check as well, because ParameterTargets
                    // includes them; the dictionary indexing further down relies on this.
                    if (!parameters.TryGetValue(targetId, out var target)) return "動作が参照するパラメーターがありません。";
                    if (targetId == drivenId) return "チェーンアクションが自身を参照しています。連動先を変更してください。";
                    if (Kind(action) == "BlockArrayAction") return "配列の選択対象にパラメーターを複写する設定には未対応です。";
                    // Allowed targets are the chain kinds plus base point, alignment and flip
                    // parameters; any other parameter kind ends setup.
                    if (!ChainParameterKinds.Contains(Kind(target)) && Kind(target) != "BlockBasePointParameter" && Kind(target) != "BlockAlignmentParameter" && Kind(target) != "BlockFlipParameter") return "この種類のパラメーターを動作の対象にはできません。";
                    // Only chain-kind targets switch chain mode on; actions that target only base
                    // point, alignment or flip parameters leave it off.
                    UsesParameterLinks |= ChainParameterKinds.Contains(Kind(target));
                    children[drivenId].Add(targetId);
                }
                foreach (var binding in Items(action, "StretchNodes"))
                {
                    var target = parameters[(int)Number(binding, "NodeId")];
                    // Point-like parameters have a single vertex index 0, two-point parameters
                    // have indexes 0 and 1.
                    var maximum = Kind(target) is "BlockPointParameter" or "BlockBasePointParameter" ? 0 : 1;
                    var indexes = Items(binding, "PointIndexes");
                    // Each index must be a whole number in that range and at least one must be
                    // given; 0.5 or 2 on a linear parameter are rejected.
                    if (indexes.Length == 0 || indexes.Any(v => Number(v) < 0 || Number(v) > maximum || Number(v) != Math.Truncate(Number(v)))) return "パラメーターのストレッチ対象点に対応していません。";
                    if (!ChainParameterKinds.Contains(Kind(target)) && Kind(target) != "BlockBasePointParameter") return "この種類のパラメーターの部分ストレッチには未対応です。";
                }
            }
            // In-degree per parameter: the number of actions that move it, counted once per
            // action.
            var remaining = parameters.Keys.ToDictionary(id => id, _ => 0);
            foreach (var driven in children.Values) foreach (var id in driven) remaining[id]++;
            // True when some edge reaches a chain-kind parameter whose ChainActions flag is set,
            // meaning its value changes when it is moved.
            bool hasChainChildren = children.Values.Any(c => c.Any(id => ChainParameterKinds.Contains(Kind(parameters[id])) && Text(parameters[id], "ChainActions") == "True"));
            // True when some action partially stretches a chain-kind parameter.
            bool hasChainStretch = actions.Any(a => Items(a, "StretchNodes").Any(n => ChainParameterKinds.Contains(Kind(parameters[(int)Number(n, "NodeId")]))));
            // A SortedSet releases the lowest ready id first, so the order does not depend on node
            // order in the JSON.
            var ready = new SortedSet<int>(remaining.Where(p => p.Value == 0).Select(p => p.Key));
            var ordered = new List<int>();
            var done = new HashSet<int>();
            while (ready.Count > 0)
            {
                // Kahn's algorithm: take the smallest ready id and lower the in-degree of each
                // parameter it drives.
                var id = ready.Min; ready.Remove(id); ordered.Add(id); done.Add(id);
                foreach (var child in children[id])
                    if (--remaining[child] == 0 && !done.Contains(child)) ready.Add(child);
            }
            // Fewer ordered parameters than exist means the graph has a cycle.
            if (ordered.Count != parameters.Count)
            {
                // A cycle that changes no chain value is tolerated: chain mode is switched off and
                // the block is evaluated by the plain Evaluate path.
                if (!hasChainChildren && !hasChainStretch) { UsesParameterLinks = false; return null; }
                // Lists up to eight parameters whose in-degree never reached zero; these include
                // the parameters on the cycle and any parameters downstream of it.
                return "チェーンの対象が相互参照・循環しています：" + string.Join("、", remaining.Where(p => p.Value > 0).Take(8).Select(p => ParameterLabel(p.Key))) + "。連動先を変更してください（配置だけの追従も含みます）。";
            }
            chainParameterOrder = ordered.ToArray();
            var actionsById = actions.ToDictionary(Id);
            // Groups actions by the id of their driver parameter, so each target id can be mapped
            // to the actions it drives.
            var parametersByTarget = actions.ToLookup(a => Id(Driver(a)));
            var followers = actions.ToDictionary(Id, _ => new HashSet<int>());
            var waits = actions.ToDictionary(Id, _ => 0);
            // Edge from action A to action F whenever A targets F's driver, so F waits for A;
            // HashSet.Add counts each predecessor only once.
            foreach (var action in actions)
                foreach (var targetId in ParameterTargets(action))
                    foreach (var follower in parametersByTarget[targetId])
                        if (followers[Id(action)].Add(Id(follower))) waits[Id(follower)]++;
            // The parameter graph is acyclic and self-targeting is rejected, so the action graph
            // is acyclic too and every action is eventually released. Ties are broken by
            // ActionOrder and then by Id.
            var waiting = new SortedSet<(int Order, int Id)>(actions.Where(a => waits[Id(a)] == 0).Select(a => (ActionOrder(a), Id(a))));
            var orderedActions = new List<System.Text.Json.JsonElement>();
            while (waiting.Count > 0)
            {
                var item = waiting.Min; waiting.Remove(item); orderedActions.Add(actionsById[item.Id]);
                foreach (var next in followers[item.Id])
                    if (--waits[next] == 0) waiting.Add((ActionOrder(actionsById[next]), next));
            }
            // All actions are now ordered and the graph is accepted.
            orderedChainActions = orderedActions.ToArray(); return null;

            // Name used in the cycle message: Label, else ElementName, else "#" followed by the
            // id.
            string ParameterLabel(int id)
            {
                var node = parameters[id];
                var label = Text(node, "Label");
                if (label.Length == 0) label = Text(node, "ElementName");
                return label.Length > 0 ? label : "#" + id;
            }
        }

        /// <summary>
        /// Mutable pose of one parameter during ChainPlan. Old* start at the definition's points
        /// and move rigidly with upstream actions. First/Second are the current points.
        /// FirstMap/SecondMap accumulate every upstream map applied to each point. PassiveFrame
        /// accumulates only the maps that moved both points of a passive follower.
        /// </summary>
        private sealed class ParameterPose
        {
            internal System.Text.Json.JsonElement Parameter;
            internal GeoPoint OldFirst, OldSecond, First, Second;
            internal ModOp FirstMap = ModOp.Identity, SecondMap = ModOp.Identity, PassiveFrame = ModOp.Identity;
        }

        /// <summary>
        /// Resolved effect of one action: Operation is the full transform, Delta the translation
        /// part for stretches, Span the driver's current vector, and Frame the driver's
        /// PassiveFrame at the time of this step.
        /// </summary>
        private sealed class ChainStep
        {
            internal System.Text.Json.JsonElement Action;
            internal ModOp Operation;
            internal ModOp Frame;
            internal GeoVector Delta, Span;
        }

        /// <summary>
        /// Outcome of ChainPlan: Values is the input state with every derived chain value written
        /// in, Poses is keyed by parameter id, Steps lists actions in execution order.
        /// </summary>
        private sealed class ChainEvaluation
        {
            internal Dictionary<string, string> Values;
            internal readonly Dictionary<int, ParameterPose> Poses = new();
            internal readonly List<ChainStep> Steps = new();
        }

        /// <summary>
        /// Plays the ordered chain actions over the parameter poses: each action reads its driver
        /// pose, builds a transform, and applies it to the poses of its targets. The final poses
        /// are then written back as values. ChangeChained, EvaluateChained and the grip and drag
        /// helpers all call it, often repeatedly with the same state, hence the cache.
        /// </summary>
        private ChainEvaluation ChainPlan(Dictionary<string, string> state)
        {
            // The cache matches only when both dictionaries have the same count and every key maps
            // to an equal string; "1" and "1.0" count as different.
            if (cachedChainState is not null && cachedChainState.Count == state.Count &&
                cachedChainState.All(p => state.TryGetValue(p.Key, out var value) && p.Value == value)) return cachedChainPlan!;
            var plan = new ChainEvaluation();
            foreach (var node in nodes.Where(n => Kind(n).EndsWith("Parameter")))
            {
                bool point = Kind(node) is "BlockPointParameter" or "BlockBasePointParameter";
                // Point-like parameters store one Location, so both old points start there.
                var pose = new ParameterPose { Parameter = node, OldFirst = Point(node, point ? "Location" : "FirstPoint"), OldSecond = Point(node, point ? "Location" : "SecondPoint") };
                // EndPoints gives where the state alone puts the points, before any upstream
                // action moves them.
                EndPoints(node, state, out pose.First, out pose.Second);
                // A base point never follows its own value and stays at its definition Location.
                if (Kind(node) == "BlockBasePointParameter") pose.First = pose.Second = pose.OldFirst;
                // For a point parameter, the state's X/Y point is the only point that counts.
                if (Kind(node) == "BlockPointParameter") pose.First = pose.Second;
                // Stored chain points written by ChangeChained override the state-derived points.
                // They are pre-image coordinates, so the upstream actions below map them back to
                // where the user placed them.
                if (state.TryGetValue(Key(node, "@ChainFirst"), out var first)) pose.First = ReadStoredPoint(first);
                if (state.TryGetValue(Key(node, "@ChainSecond"), out var second)) pose.Second = ReadStoredPoint(second);
                plan.Poses.Add(Id(node), pose);
            }
            foreach (var action in orderedChainActions)
            {
                var pose = plan.Poses[Id(Driver(action))];
                var parameter = pose.Parameter;
                var kind = Kind(action);
                var first = pose.First;
                var second = pose.Second;
                var oldFirst = pose.OldFirst;
                var oldSecond = pose.OldSecond;
                // Span is captured before the action changes anything, so it reflects the driver
                // as left by upstream actions.
                var step = new ChainStep { Action = action, Operation = ModOp.Identity, Frame = pose.PassiveFrame, Span = second - first };
                // An array works on the span expressed in the driver's unmoved coordinates, so
                // rotating the driver does not change its column count. An array cannot have
                // targets, so the target loop is skipped.
                if (kind == "BlockArrayAction") { step.Span = pose.PassiveFrame.GetInverse() * step.Span; plan.Steps.Add(step); continue; }
                if (kind == "BlockRotationAction")
                {
                    var oldVector = oldSecond - oldFirst;
                    var newVector = second - first;
                    if (oldVector.IsNullVector() || newVector.IsNullVector()) throw new ArgumentException("チェーンの回転方向の長さが0です。");
                    var normal = (pose.PassiveFrame * ParameterPlane(parameter).Normal).Normalized;
                    // Signed angle from the old vector to the new one about the mapped normal; old
                    // (1,0,0) and new (0,1,0) with normal Z give atan2(1,0) = π/2.
                    double angle = Math.Atan2((oldVector ^ newVector) * normal, oldVector * newVector);
                    // Value280 "True" rotates about the driver's current first point; otherwise
                    // the action's BasePoint is used, carried along by the passive frame.
                    step.Operation = ModOp.Rotate(Text(action, "Value280") == "True" ? first : pose.PassiveFrame * Point(action, "BasePoint"), normal, new SweepAngle(angle));
                }
                else if (kind == "BlockScaleAction")
                {
                    var reference = oldSecond - oldFirst;
                    // Scale factor is current span length divided by the old length; old 10 and
                    // new 15 give 1.5. Either length near zero ends the plan.
                    if (reference.Length <= 1e-9 || step.Span.Length <= 1e-9) throw new ArgumentException("チェーンの尺度の基準距離は0より大きい値にしてください。");
                    step.Operation = ModOp.Scale(Text(action, "Value280") == "True" ? first : pose.PassiveFrame * Point(action, "BasePoint"), step.Span.Length / reference.Length);
                }
                else if (kind == "BlockFlipAction")
                {
                    // The flip value is read from the values of this state. The first choice is
                    // the unflipped base state, which skips the action and its targets entirely.
                    var flip = RawValues(state).First(v => Id(v.Parameter) == Id(parameter) && v.Component == "Flip");
                    if (flip.Value == flip.Choices.FirstOrDefault()) continue;
                    // The mirror plane passes through oldFirst and contains the flip line and the
                    // Z axis, so the reflection mirrors across that line in plan view.
                    step.Operation = ModOp.ReflectPlane(new Plane(oldFirst, oldSecond - oldFirst, GeoVector.ZAxis));
                }
                else
                {
                    // The connection's Name decides which point of the driver supplies the
                    // displacement: names starting with "Start" use the first point, others the
                    // second.
                    string binding = Text(Get(action, kind == "BlockStretchAction" ? "EndXDeltaConnection" : kind == "BlockMoveAction" ? "XDeltaConnection" : "BaseXDeltaConnection"), "Name");
                    var global = binding.StartsWith("Start") ? first - oldFirst : second - oldSecond;
                    // The displacement is taken into the driver's local frame, so axis
                    // restriction, AngleOffset and DistanceMultiplier act in the definition's own
                    // orientation.
                    var local = pose.PassiveFrame.GetInverse() * global;
                    // An XY driver restricted to one editor axis drops the other component; for
                    // example axis "X" turns (3,4) into (3,0).
                    if (Kind(parameter) == "BlockXYParameter") { if (Text(action, "EditorAxis") == "X") local.y = 0; if (Text(action, "EditorAxis") == "Y") local.x = 0; }
                    // Back in block coordinates, Delta is the local displacement scaled by
                    // DistanceMultiplier (default 1), rotated by AngleOffset about Z, then mapped
                    // by the frame.
                    step.Delta = pose.PassiveFrame * (ModOp.Rotate(GeoVector.ZAxis, new SweepAngle(Number(action, "AngleOffset"))) * (Number(action, "DistanceMultiplier", 1) * local));
                    step.Operation = ModOp.Translate(step.Delta);
                    // A polar stretch also rotates about oldSecond by the signed plan-view angle
                    // between old and new vectors; the rotation is applied before the translation.
                    if (kind == "BlockPolarStretchAction")
                    {
                        var oldVector = oldSecond - oldFirst;
                        var newVector = second - first;
                        var angle = Math.Atan2(oldVector.x * newVector.y - oldVector.y * newVector.x, oldVector.x * newVector.x + oldVector.y * newVector.y);
                        step.Operation *= ModOp.Rotate(oldSecond, GeoVector.ZAxis, new SweepAngle(angle));
                    }
                }
                plan.Steps.Add(step);
                foreach (var id in ParameterTargets(action))
                {
                    var pose2 = plan.Poses[id];
                    // A target with ChainActions set keeps its Old points fixed, so moving it
                    // changes its measured value; any other target moves its Old points too and
                    // keeps its value.
                    bool chainStretch = ChainParameterKinds.Contains(Kind(pose2.Parameter)) && Text(pose2.Parameter, "ChainActions") == "True";
                    var binding = Items(action, "StretchNodes").FirstOrDefault(n => (int)Number(n, "NodeId") == id);
                    // True when the action has no StretchNodes entry for this target; in that case
                    // both points move.
                    bool hasBinding = binding.ValueKind == System.Text.Json.JsonValueKind.Undefined;
                    bool pointParameter = Kind(pose2.Parameter) is "BlockPointParameter" or "BlockBasePointParameter";
                    var indexes = Items(binding, "PointIndexes").Select(n => (int)Number(n)).ToHashSet();
                    bool moveFirst = hasBinding || indexes.Contains(0);
                    // Point-like parameters have only index 0, which then stands for both points.
                    bool moveSecond = hasBinding || indexes.Contains(pointParameter ? 0 : 1);
                    // Without a StretchNodes entry, polar stretch targets receive only the
                    // translation part, not the rotation.
                    var map = Kind(action) == "BlockPolarStretchAction" && !hasBinding ? ModOp.Translate(step.Delta) : step.Operation;
                    if (moveFirst) { pose2.First = map * pose2.First; pose2.FirstMap = map * pose2.FirstMap; if (!chainStretch) pose2.OldFirst = map * pose2.OldFirst; }
                    if (moveSecond) { pose2.Second = map * pose2.Second; pose2.SecondMap = map * pose2.SecondMap; if (!chainStretch) pose2.OldSecond = map * pose2.OldSecond; }
                    // Only a passive target moved as a whole gains the transform in its frame, so
                    // later local directions turn with it.
                    if (!chainStretch & moveFirst & moveSecond) pose2.PassiveFrame = map * pose2.PassiveFrame;
                }
            }
            // Starts from a copy of the state, so stored chain points and non-chain values pass
            // through unchanged.
            plan.Values = new(state);
            foreach (var pose in plan.Poses.Values)
            {
                var p = pose.Parameter;
                var span = pose.Second - pose.First;
                // Point parameters are skipped here because Put checks each of their coordinates
                // anyway.
                if (ChainParameterKinds.Contains(Kind(p)) && Kind(p) != "BlockPointParameter" && !Finite(pose.First, pose.Second)) throw new ArgumentException("チェーンの計算結果が有限の座標ではありません。");
                void Put(string key, double value) { if (!double.IsFinite(value)) throw new ArgumentException("チェーンの計算結果が有限の数値ではありません。"); plan.Values[Key(p, key)] = Format(value); }
                if (Kind(p) == "BlockPointParameter") { Put("X", pose.Second.x); Put("Y", pose.Second.y); }
                if (Kind(p) == "BlockXYParameter") { Put("X", span.x); Put("Y", span.y); }
                if (Kind(p) is "BlockLinearParameter" or "BlockPolarParameter") Put("Distance", span.Length);
                if (Kind(p) is "BlockRotationParameter" or "BlockPolarParameter")
                {
                    // ParameterAngle returns radians in the parameter's plane; values are kept in
                    // degrees.
                    double degrees = ParameterAngle(p, span) * 180 / Math.PI;
                    double current = ReadNumber(state, p, "Angle");
                    // Chooses the turn nearest the stored angle, so winding is kept: computed -90
                    // with current 270 gives round(360/360) = 1, so 270 is stored.
                    degrees += 360 * Math.Round((current - degrees) / 360);
                    Put("Angle", degrees);
                }
            }
            // The cache keeps a copy of the state, so later changes to the caller's dictionary
            // cannot make it match wrongly.
            cachedChainState = new(state); cachedChainPlan = plan; return plan;
        }

        /// <summary>
        /// In chain mode the poses are already in block coordinates, so frame is not applied;
        /// otherwise the state-derived points go through frame. A base point always reports its
        /// fixed Location.
        /// </summary>
        internal void ExportEndPoints(int parameterId, Dictionary<string, string> state, ModOp frame, out GeoPoint first, out GeoPoint second)
        {
            if (UsesParameterLinks && state.Count > 0)
            {
                var pose = ChainPlan(state).Poses[parameterId];
                first = pose.First; second = pose.Second; return;
            }
            // First throws if no node has this id.
            var parameter = nodes.First(n => Id(n) == parameterId);
            if (Kind(parameter) == "BlockBasePointParameter") first = second = Point(parameter, "Location");
            else EndPoints(parameter, state, out first, out second);
            first = frame * first; second = frame * second;
        }

        private static bool Finite(GeoPoint a, GeoPoint b) => new[] { a.x, a.y, a.z, b.x, b.y, b.z }.All(double.IsFinite);
        /// <summary>
        /// Serialises a point as "x;y;z" with round-trip G17 formatting, for example "1;2.5;0".
        /// </summary>
        private static string StorePoint(GeoPoint p) => Format(p.x) + ";" + Format(p.y) + ";" + Format(p.z);
        private static GeoPoint ReadStoredPoint(string value)
        {
            var parts = value.Split(';');
            // Exactly three finite invariant-culture numbers are required; anything else throws
            // rather than producing a partial point.
            if (parts.Length != 3 || parts.Any(v => !double.TryParse(v, System.Globalization.NumberStyles.Float, invariant, out var n) || !double.IsFinite(n))) throw new ArgumentException("チェーンの配置状態を読み取れません。");
            return new GeoPoint(double.Parse(parts[0], invariant), double.Parse(parts[1], invariant), double.Parse(parts[2], invariant));
        }

        /// <summary>
        /// Validates an edit against the effective chain values, then writes it into the raw state.
        /// A chain-kind parameter also gets stored pre-image points, so the next ChainPlan
        /// reproduces the requested pose after upstream actions are replayed. The resulting
        /// effective values are checked once more before returning.
        /// </summary>
        private Dictionary<string, string> ChangeChained(Dictionary<string, string> state, string key, string input, bool snap)
        {
            if (UnsupportedReason is not null) throw new InvalidOperationException(UnsupportedReason);
            // The edited value's component decides between the lookup path and a single write.
            var edited = RawValues(ChainPlan(state).Values).FirstOrDefault(n => n.Key == key) ?? throw new ArgumentException("パラメーターがありません。");
            // ChangeRaw applies limits, increments, snapping and value lists in effective space;
            // only its output strings are used.
            var next = ChangeRaw(ChainPlan(state).Values, key, input, snap);
            var result = new Dictionary<string, string>(state);
            if (edited.Component == "Lookup")
            {
                var action = nodes.First(n => Kind(n) == "BlockLookupAction" && Items(n, "Columns").Any(c => (int)Number(c, "NodeId") == Id(edited.Parameter) && Text(c, "IsLookupProperty") == "True"));
                // A name-only lookup has no input columns, so its selected name is the only thing
                // to store.
                if (LookupHasOnlyNames(action)) result[key] = next[key];
                // Input columns are written in dependency order, so an upstream parameter is
                // placed before the parameters that follow it; columns whose parameter is not in
                // the order get index -1 and come first.
                foreach (var column in Items(action, "Columns").Where(c => Text(c, "IsLookupProperty") != "True").OrderBy(c => Array.IndexOf(chainParameterOrder, (int)Number(c, "NodeId"))))
                    if (TryLookupInput(column, out var p, out var c)) Put(Key(p, c), next[Key(p, c)]);
            }
            else Put(key, next[key]);
            // The plan of the combined result must still hold valid chain values;
            // ValidateEffectiveChainValues throws otherwise.
            var checkedState = ChainPlan(result).Values;
            ValidateEffectiveChainValues(checkedState);
            return result;

            // Writes one value. For chain kinds it also recomputes the parameter's endpoints from
            // the current pose, undoes the upstream maps, and stores the points.
            void Put(string k, string text)
            {
                // Planned from result, so it already reflects earlier Puts of the same lookup.
                var plan = ChainPlan(result);
                var value = RawValues(plan.Values).First(n => n.Key == k);
                var p = value.Parameter;
                result[k] = text;
                if (!ChainParameterKinds.Contains(Kind(p))) return;
                var pose = plan.Poses[Id(p)];
                var first = pose.First;
                var second = pose.Second;
                double number = double.Parse(text, invariant);
                var vector = second - first;
                if (Kind(p) == "BlockPointParameter")
                {
                    // A point parameter replaces one coordinate of its point and keeps both points
                    // together.
                    if (value.Component == "X") second.x = number; else second.y = number;
                    first = second;
                }
                else
                {
                    var newVector = vector;
                    // Distance keeps the direction and sets the length: vector (3,4) with 10
                    // becomes (6,8). A zero vector has no direction, so it is rejected.
                    if (value.Component == "Distance") { if (vector.IsNullVector()) throw new ArgumentException("チェーンの距離の長さが0です。"); newVector = number * vector.Normalized; }
                    // Angle keeps the length and takes its direction from the parameter plane's
                    // axes, in degrees.
                    if (value.Component == "Angle") { var plane = ParameterPlane(p); newVector = vector.Length * (Math.Cos(number * Math.PI / 180) * plane.DirectionX + Math.Sin(number * Math.PI / 180) * plane.DirectionY); }
                    if (value.Component == "X") newVector.x = number;
                    if (value.Component == "Y") newVector.y = number;
                    // With BaseLocation 1 the midpoint stays put: vector (10,0) becoming (14,0)
                    // moves first back by (2,0) and second forward by the same amount.
                    if (Number(p, "BaseLocation") == 1) first -= 0.5 * (newVector - vector);
                    second = first + newVector;
                }
                // Each point is mapped back through the inverse of everything upstream actions did
                // to it, giving the pre-image that ChainPlan starts from.
                first = pose.FirstMap.GetInverse() * first;
                second = pose.SecondMap.GetInverse() * second;
                if (!Finite(first, second)) throw new ArgumentException("チェーンの変更結果が有限の座標ではありません。");
                result[Key(p, "@ChainFirst")] = StorePoint(first);
                result[Key(p, "@ChainSecond")] = StorePoint(second);
            }
        }

        /// <summary>
        /// Checks every chain-kind value is finite and every Distance exceeds 1e-9. Values with any
        /// limit bits also go through ChangeRaw without snapping, purely to throw when they break
        /// min, max, increment or list rules; its result is discarded.
        /// </summary>
        private void ValidateEffectiveChainValues(Dictionary<string, string> effective)
        {
            foreach (var value in RawValues(effective).Where(v => ChainParameterKinds.Contains(Kind(v.Parameter))))
            {
                double number = double.Parse(value.Value, invariant);
                if (!double.IsFinite(number) || value.Component == "Distance" && number <= 1e-9)
                    throw new ArgumentException("チェーンの距離は0より大きい有限の数値にしてください。");
                if (Number(value.Limits, "Type") != 0)
                    ChangeRaw(effective, value.Key, value.Value, false);
            }
        }

        /// <summary>
        /// Chain-mode counterpart of Evaluate. It clones the original, applies visibility states,
        /// runs face actions in id order using the planned values, then runs the planned steps. It
        /// reports each parameter's SecondMap as its frame.
        /// </summary>
        private Block EvaluateChained(Dictionary<string, string> state, out Dictionary<int, ModOp> frames)
        {
            var plan = ChainPlan(state);
            var block = (Block)Original.Clone();
            block.UserData.RemoveUserData(MetadataKey);
            frames = plan.Poses.ToDictionary(p => p.Key, p => p.Value.SecondMap);
            foreach (var visibility in RawValues(plan.Values).Where(v => v.Component == "Visibility"))
            {
                // First throws when the state names a visibility state the parameter does not
                // define.
                var selected = Items(visibility.Parameter, "States").First(s => Text(s, "Key") == visibility.Value);
                var visible = Items(Get(selected, "Value"), "Entities").Select(e => Text(e, "Handle")).ToHashSet();
                // Only entities listed by the visibility parameter change; each becomes visible
                // exactly when the selected state lists its handle.
                foreach (var entity in Items(visibility.Parameter, "Entities")) if (TryIndex(entity, out var index)) ((IGeoObjectImpl)block.Child(index)).IsVisibleInDocument = visible.Contains(Text(entity, "Handle"));
            }
            foreach (var action in nodes.Where(n => FaceActionKinds.Contains(Kind(n))).OrderBy(Id))
                EvaluateFaceAction(block, action, plan.Values);
            foreach (var step in plan.Steps)
            {
                var action = step.Action;
                string kind = Kind(action);
                // Face actions already ran above, so their planned steps are skipped.
                if (FaceActionKinds.Contains(kind)) continue;
                // Handles that do not resolve to an original child are dropped, and duplicates are
                // removed.
                var indexes = Items(action, "Entities").Select(e => { return TryIndex(e, out var i) ? i : -1; }).Where(i => i >= 0).Distinct().ToArray();
                if (kind == "BlockArrayAction")
                {
                    double spacingX = Number(action, "ColumnOffset"), spacingY = Number(action, "RowOffset");
                    bool xy = Kind(Driver(action)) == "BlockXYParameter";
                    // An XY driver counts columns along |span.x|, other drivers along the span
                    // length. A 1e-9 margin keeps 30/10 computed as 2.9999999 at 3; span 25 with
                    // offset 10 gives 2 columns. A zero offset means one column.
                    double columnsValue = spacingX == 0 ? 1 : Math.Floor((xy ? Math.Abs(step.Span.x) : step.Span.Length) / Math.Abs(spacingX) + 1e-9);
                    // Only XY drivers have a row length; other drivers use 0 here.
                    double rowsValue = spacingY == 0 ? 1 : Math.Floor((xy ? Math.Abs(step.Span.y) : 0) / Math.Abs(spacingY) + 1e-9);
                    if (columnsValue < 1 || rowsValue < 1) continue;
                    // Projected child count is the current count plus one copy per entity for
                    // every cell but the first; for example 20 children, 3×2 cells and 4 entities
                    // give 20 + 5·4 = 40.
                    double projected = block.Count + (Math.Max(1, columnsValue * rowsValue) - 1) * Math.Max(1, indexes.Length);
                    // More than 10,000 children, or a non-finite count, stops evaluation before
                    // any copy is made.
                    if (!double.IsFinite(projected) || projected > 10000) throw new ArgumentException("配列が10,000図形を超えます。距離を小さくしてください。");
                    int columns = (int)columnsValue; int rows = (int)rowsValue;
                    // A non-XY array lays columns along the span direction; an XY array stays
                    // axis-aligned.
                    double direction = xy ? 0 : Math.Atan2(step.Span.y, step.Span.x);
                    // With EditorArrayDirection set, a negative span flips the spacing so copies
                    // go the way the grip was dragged.
                    if (xy && Text(action, "EditorArrayDirection") == "True") { if (step.Span.x < 0) spacingX = -spacingX; if (step.Span.y < 0) spacingY = -spacingY; }
                    for (int row = 0; row < rows; row++) for (int column = 0; column < columns; column++)
                        {
                            // Cell (0,0) is the original entity, so it is not copied.
                            if (row == 0 && column == 0) continue;
                            // Column and row offsets rotated by the array direction; direction 0,
                            // column 2 and spacing 10 give (20,0,0).
                            var local = new GeoVector(column * spacingX * Math.Cos(direction) - row * spacingY * Math.Sin(direction), column * spacingX * Math.Sin(direction) + row * spacingY * Math.Cos(direction), 0);
                            foreach (int entityIndex in indexes)
                            {
                                // Copies are cloned from the children at the original indexes, so
                                // copies made in this step are not copied again.
                                var copy = block.Child(entityIndex).Clone();
                                copy.UserData[ArraySourceIndexKey] = entityIndex;
                                // The local offset is turned by the driver's frame from the plan,
                                // so copies follow an upstream rotation of the driver.
                                copy.Modify(ModOp.Translate(step.Frame * local));
                                block.Add(copy);
                            }
                        }
                    continue;
                }
                var boundIndexes = new HashSet<int>();
                // Stretch bindings move only the listed vertices of their entity by Delta, and
                // those entities are left out of the rigid move.
                if (kind is "BlockStretchAction" or "BlockPolarStretchAction")
                    foreach (var binding in Items(action, "StretchBindings"))
                        if (TryIndex(Get(binding, "Entity"), out var i)) { boundIndexes.Add(i); Stretch(block.Child(i), Items(binding, "PointIndexes").Select(v => (int)Number(v)).ToArray(), step.Delta); }
                foreach (var entityIndex in indexes.Where(i => !boundIndexes.Contains(i))) block.Child(entityIndex).Modify(step.Operation);
            }
            return block;
        }

        /// <summary>
        /// Grip for a chain-kind value, in block coordinates. For XY parameters the X grip sits at
        /// (second.x, first.y) and the Y grip at (first.x, second.y), so each one moves along its
        /// own axis.
        /// </summary>
        private GeoPoint ChainGripPoint(DynamicBlockValue value, Dictionary<string, string> state)
        {
            var pose = ChainPlan(state).Poses[Id(value.Parameter)];
            return Kind(value.Parameter) != "BlockXYParameter" ? pose.Second : value.Component == "X" ? new GeoPoint(pose.Second.x, pose.First.y, pose.Second.z) : new GeoPoint(pose.First.x, pose.Second.y, pose.Second.z);
        }

        /// <summary>
        /// In chain mode, values follow chainParameterOrder, so upstream parameters come before the
        /// parameters they drive.
        /// </summary>
        internal IEnumerable<DynamicBlockValue> ValuesInDependencyOrder(Dictionary<string, string> state) =>
            !UsesParameterLinks ? Values(state) : Values(state).OrderBy(v => Array.IndexOf(chainParameterOrder, Id(v.Parameter)));

        /// <summary>
        /// Reduces a saved state to keys the current definition still understands. Lookup keys stay
        /// only for name-only lookups, because other lookups derive their name from inputs. Stored
        /// chain points are kept for chain-kind parameters. Each editable value is then replayed
        /// without snapping, so an out-of-range saved value throws instead of being clamped.
        /// </summary>
        internal Dictionary<string, string> RetainChainState(Dictionary<string, string> state)
        {
            // Values for an empty state are the definition's defaults and give the set of known
            // keys and choices.
            var defaults = RawValues(new Dictionary<string, string>());
            var allowed = defaults.Where(v => v.Component != "Lookup" || IsNameOnlyLookup(v)).Select(v => v.Key).ToHashSet();
            foreach (var lookup in defaults.Where(IsNameOnlyLookup))
                if (state.TryGetValue(lookup.Key, out var selected) && !lookup.Choices.Contains(selected)) throw new ArgumentException("選択中のルックアップ名が表から削除されています。");
            foreach (var parameter in nodes.Where(p => ChainParameterKinds.Contains(Kind(p))))
            {
                allowed.Add(Key(parameter, "@ChainFirst"));
                allowed.Add(Key(parameter, "@ChainSecond"));
            }
            var retained = state.Where(pair => allowed.Contains(pair.Key)).ToDictionary(pair => pair.Key, pair => pair.Value);
            var effective = ChainPlan(retained).Values;
            // ChangeRaw here is used only for validation; the retained dictionary itself is
            // returned unchanged.
            foreach (var value in RawValues(effective).Where(v => !v.ReadOnly && v.Component != "Lookup"))
                ChangeRaw(effective, value.Key, value.Value, false);
            return retained;
        }

        /// <summary>
        /// Converts a dragged point into a value string using the current planned pose. A point
        /// parameter returns the raw coordinate. Others measure from first, or from the midpoint
        /// when BaseLocation is 1, and double the result in the midpoint case. For example first
        /// (0,0), second (10,0), midpoint base and drag point (8,0) give distance 3·2 = 6.
        /// </summary>
        private string ChainDragValue(DynamicBlockValue value, GeoPoint point, Dictionary<string, string> state)
        {
            var pose = ChainPlan(state).Poses[Id(value.Parameter)];
            if (Kind(value.Parameter) == "BlockPointParameter") return Format(value.Component == "X" ? point.x : point.y);
            bool half = Number(value.Parameter, "BaseLocation") == 1;
            var vector = point - (half ? pose.First + 0.5 * (pose.Second - pose.First) : pose.First);
            // Angles here are not wrapped into 0–360; ChainPlan's unwrapping keeps the stored
            // winding.
            if (value.Component == "Angle") return Format(ParameterAngle(value.Parameter, vector) * 180 / Math.PI);
            // A linear parameter projects the drag onto its current direction, so dragging
            // sideways does not change the distance; a polar parameter uses the full length.
            if (value.Component == "Distance") return Format((Kind(value.Parameter) == "BlockLinearParameter" ? vector * (pose.Second - pose.First).Normalized : vector.Length) * (half ? 2 : 1));
            return Format((value.Component == "X" ? vector.x : vector.y) * (half ? 2 : 1));
        }

        internal bool HasFaceActions => nodes.Any(n => FaceActionKinds.Contains(Kind(n)));
        /// <summary>
        /// Parameter kinds whose values can be recomputed from moved points; only these carry
        /// stored chain points and derived chain values.
        /// </summary>
        internal static readonly HashSet<string> ChainParameterKinds = new()
        {
            "BlockPointParameter", "BlockLinearParameter", "BlockPolarParameter", "BlockXYParameter", "BlockRotationParameter"
        };

        /// <summary>
        /// Precomputed form of one lookup table. Keys are the value keys of its input columns.
        /// Drivers marks the columns used for matching. Initial holds their default values.
        /// Rows[row][column] holds the table numbers in value units, with angles in degrees.
        /// </summary>
        private sealed class LookupFollowRule
        {
            internal string LookupKey = null!;
            internal string[] Names = Array.Empty<string>();
            internal string[] Keys = Array.Empty<string>();
            internal bool[] Drivers = Array.Empty<bool>();
            internal double[] Initial = Array.Empty<double>();
            internal double[][] Rows = Array.Empty<double[]>();
        }

        private bool HasLookupFollower(string key)
        {
            // Built on first use and kept for the object's lifetime, since it depends only on the
            // definition.
            lookupFollowRules ??= BuildLookupFollowRules();
            return lookupFollowRules.ContainsKey(key);
        }

        /// <summary>
        /// Collects lookup tables that can follow numeric edits. A table qualifies with exactly one
        /// editable output column on a lookup parameter, distinct non-blank row names, and every
        /// input column mapping to a known numeric value with a finite number per row. Input keys
        /// must be distinct. Each rule is registered under every driver key.
        /// </summary>
        private Dictionary<string, List<LookupFollowRule>> BuildLookupFollowRules()
        {
            var result = new Dictionary<string, List<LookupFollowRule>>();
            // Defaults keyed by value key; lookup, visibility and flip values are left out because
            // they are not numeric.
            var raw = RawValues(new Dictionary<string, string>()).Where(v => v.Component is not "Lookup" and not "Visibility" and not "Flip").ToDictionary(v => v.Key);
            foreach (var action in nodes.Where(n => Kind(n) == "BlockLookupAction"))
            {
                var columns = Items(action, "Columns");
                var outputs = columns.Where(c => Text(c, "IsLookupProperty") == "True").ToArray();
                if (outputs.Length != 1 || Text(outputs[0], "IsReadOnly") == "True") continue;
                var lookup = nodes.FirstOrDefault(n => Id(n) == (int)Number(outputs[0], "NodeId") && Kind(n) == "BlockLookupParameter");
                if (Kind(lookup) != "BlockLookupParameter") continue;
                var names = Items(outputs[0], "Rows").Select(Text).ToArray();
                // Blank or repeated row names could not identify a row, so such a table is
                // skipped.
                if (names.Length == 0 || names.Any(string.IsNullOrWhiteSpace) || names.Distinct().Count() != names.Length) continue;
                var inputs = columns.Where(c => Text(c, "IsLookupProperty") != "True").ToArray();
                var rule = new LookupFollowRule { LookupKey = Key(lookup, "Lookup"), Names = names, Keys = new string[inputs.Length], Initial = new double[inputs.Length], Rows = names.Select(_ => new double[inputs.Length]).ToArray(), Drivers = new bool[inputs.Length] };
                bool supported = true;
                for (int c = 0; c < inputs.Length && supported; c++)
                {
                    var rows = Items(inputs[c], "Rows");
                    if (!TryLookupInput(inputs[c], out var parameter, out var component) || rows.Length != names.Length || !raw.TryGetValue(Key(parameter, component), out var target)) { supported = false; break; }
                    rule.Keys[c] = target.Key;
                    // A column takes part in matching only when its target value has a value list
                    // and EditorMatchName is not "False".
                    rule.Drivers[c] = target.Choices.Length > 0 && Text(inputs[c], "EditorMatchName") != "False";
                    rule.Initial[c] = double.Parse(target.Value, invariant);
                    for (int r = 0; r < rows.Length; r++)
                    {
                        if (!double.TryParse(Text(rows[r]), System.Globalization.NumberStyles.Float, invariant, out var cell) || !double.IsFinite(cell)) { supported = false; break; }
                        // Angle cells are radians unless EditorLookup is "True"; they are
                        // converted so they compare with degree values.
                        if (component == "Angle" && Text(action, "EditorLookup") != "True") cell *= 180 / Math.PI;
                        rule.Rows[r][c] = cell;
                    }
                }
                if (!supported || rule.Keys.Distinct().Count() != rule.Keys.Length) continue;
                for (int c = 0; c < rule.Keys.Length; c++)
                    if (rule.Drivers[c]) { if (!result.TryGetValue(rule.Keys[c], out var list)) result[rule.Keys[c]] = list = new(); list.Add(rule); }
            }
            return result;
        }

        /// <summary>
        /// Checks whether the requested values match a table row. Within one rule, exactly one row
        /// must match every driver column; two matching rows make that rule count as no match. If
        /// more than one rule matches, nothing is followed and false is returned. Missing driver
        /// values fall back to their defaults.
        /// </summary>
        private bool TryFollowLookup(string key, Dictionary<string, string> requested, out string lookupKey, out string name)
        {
            string? resultLookup = null, resultName = null;
            lookupKey = resultLookup; name = resultName;
            // Only called after HasLookupFollower(key) returned true, so the dictionary exists and
            // holds the key.
            foreach (var rule in lookupFollowRules![key])
            {
                int match = -1;
                for (int r = 0; r < rule.Rows.Length; r++)
                {
                    bool all = true;
                    for (int c = 0; c < rule.Keys.Length; c++)
                    {
                        if (!rule.Drivers[c]) continue;
                        double value = requested.TryGetValue(rule.Keys[c], out var text) ? double.Parse(text, invariant) : rule.Initial[c];
                        if (!LookupNumbersEqual(value, rule.Rows[r][c])) { all = false; break; }
                    }
                    if (!all) continue;
                    // A second matching row makes the table ambiguous, so the rule is abandoned.
                    if (match >= 0) { match = -1; break; }
                    match = r;
                }
                if (match < 0) continue;
                // Two tables matching at once leave no single lookup to select.
                if (lookupKey is not null) { lookupKey = null; name = null; return false; }
                lookupKey = rule.LookupKey;
                name = rule.Names[match];
            }
            return lookupKey is not null;
        }

        /// <summary>
        /// Lists base point and alignment parameters for placement. Blank labels fall back to
        /// ElementName and then to a fixed default. An alignment grip shows only if the parameter
        /// names a nonzero grip id. Direction runs from FirstPoint to SecondPoint for alignment and
        /// is the X axis for a base point.
        /// </summary>
        internal DynamicPlacementParameter[] PlacementParameters => nodes.Where(n =>
            Kind(n) == "BlockBasePointParameter" || Kind(n) == "BlockAlignmentParameter").Select(n =>
        {
            bool alignment = Kind(n) == "BlockAlignmentParameter";
            var label = Text(n, "Label"); if (string.IsNullOrWhiteSpace(label)) label = Text(n, "ElementName");
            bool showGrip = Text(n, "EditorShowGrip") != "False";
            if (alignment) showGrip &= Items(n, "GripIds").Any(v => Number(v) != 0) || Number(n, "GripId") != 0;
            return new DynamicPlacementParameter
            {
                Id = Id(n), Label = string.IsNullOrWhiteSpace(label) ? (alignment ? "位置合わせ" : "基点") : label,
                IsAlignment = alignment, IsPerpendicular = Text(n, "IsPerpendicular") == "True", ShowGrip = showGrip,
                Location = Point(n, alignment ? "FirstPoint" : "Location"),
                Direction = alignment ? Point(n, "SecondPoint") - Point(n, "FirstPoint") : GeoVector.XAxis
            };
        }).ToArray();

        /// <summary>
        /// Only Version 1 is accepted. Nodes and the handle-to-index table are copied out before
        /// the JsonDocument is disposed. Each node is checked against the supported kinds and its
        /// bindings, and any failure records UnsupportedReason. The chain graph is built only when
        /// all checks pass.
        /// </summary>
        internal DynamicBlockDefinition(Block original, string json)
        {
            Original = original;
            using var document = System.Text.Json.JsonDocument.Parse(json);
            var root = document.RootElement;
            if (Number(root, "Version") != 1) throw new NotSupportedException("ダイナミックブロックの保存形式に対応していません。");
            nodes = Items(root, "Nodes").Select(n => n.Clone()).ToArray();
            // GetInt32 throws when an entity index is not an integer.
            entities = Get(root, "Entities").EnumerateObject().ToDictionary(p => p.Name, p => p.Value.GetInt32());
            var supportedParameters = new HashSet<string>
            {
                "BlockBasePointParameter", "BlockAlignmentParameter", "BlockPointParameter",
                "BlockLinearParameter", "BlockPolarParameter", "BlockRotationParameter",
                "BlockFlipParameter", "BlockXYParameter", "BlockVisibilityParameter", "BlockLookupParameter"
            };
            var supportedActions = new HashSet<string>
            {
                "BlockMoveAction", "BlockStretchAction", "BlockPolarStretchAction", "BlockRotationAction",
                "BlockScaleAction", "BlockFlipAction", "BlockArrayAction", "BlockLookupAction"
            };
            // Face actions are supported alongside the listed geometry actions.
            supportedActions.UnionWith(FaceActionKinds);
            foreach (var node in nodes)
            {
                string kind = Kind(node);
                // A null node or a constraint makes the whole definition unsupported, as does any
                // parameter or action kind outside the lists.
                if (node.ValueKind == System.Text.Json.JsonValueKind.Null ||
                    kind.Contains("Constraint") || (kind.EndsWith("Parameter") && !supportedParameters.Contains(kind)) ||
                    (kind.EndsWith("Action") && !supportedActions.Contains(kind)))
                    UnsupportedReason = "テーブル・拘束など未対応の定義が含まれるため、元の形状を保持しています。";
                if (kind.EndsWith("Action"))
                {
                    // Every action entity handle must be in the entity table.
                    foreach (var item in Items(node, "Entities")) if (!entities.ContainsKey(Text(item, "Handle"))) UnsupportedReason = "アクション対象の図形を変換できないため、元の形状を保持しています。";
                    // Each stretch binding must resolve to an original child whose kind and vertex
                    // indexes CanStretch accepts.
                    foreach (var binding in Items(node, "StretchBindings")) if (!TryIndex(Get(binding, "Entity"), out var index) || !CanStretch(original.Child(index), Items(binding, "PointIndexes"))) UnsupportedReason = "このストレッチには未対応の図形または頂点が含まれます。元の形状を保持しています。";
                    // Every non-lookup action needs a driver parameter.
                    if (kind != "BlockLookupAction" && Driver(node).ValueKind == System.Text.Json.JsonValueKind.Undefined) UnsupportedReason = "アクションの接続を解決できないため、元の形状を保持しています。";
                    // Only uniform scale (ScaleType 0) is handled.
                    if (kind == "BlockScaleAction" && Number(node, "ScaleType") != 0) UnsupportedReason = "非均等な尺度アクションには未対応です。元の形状を保持しています。";
                    if (Items(node, "RotateBindings").Length > 0) UnsupportedReason = "極ストレッチの回転専用選択セットには未対応です。元の形状を保持しています。";
                }
            }
            // Chain setup can also fail and reuses the same field for its message.
            if (UnsupportedReason is null) UnsupportedReason = InitializeChainGraph();
        }

        private bool TryIndex(System.Text.Json.JsonElement entity, out int index)
        {
            // Indexes are checked against Original, so children appended by array actions can
            // never be addressed by a handle.
            return entities.TryGetValue(Text(entity, "Handle"), out index) && index >= 0 && index < Original.Count;
        }

        /// <summary>
        /// Highest vertex index per entity kind: a line has 0–1, a polyline one per point, an
        /// all-line path one per curve plus one more when open, and a circle only 0 (its center).
        /// Other kinds get -1 and are refused; an empty index list passes for any stretchable kind.
        /// </summary>
        private static bool CanStretch(IGeoObject entity, System.Text.Json.JsonElement[] indexes)
        {
            int maximum = entity switch
            {
                Line => 1,
                Polyline polyline => polyline.PointCount - 1,
                RalveLin.GeoObject.Path path when path.Curves.All(c => c is Line) => path.Curves.Length - (path.IsClosed ? 1 : 0),
                Ellipse { IsCircle: true } => 0,
                _ => -1
            };
            return maximum >= 0 && indexes.All(i => Number(i) >= 0 && Number(i) <= maximum);
        }

        /// <summary>
        /// In chain mode values come from the plan, so derived values show their current state;
        /// otherwise from the raw state.
        /// </summary>
        internal List<DynamicBlockValue> Values(Dictionary<string, string> state) => RawValues(UsesParameterLinks && UnsupportedReason is null ? ChainPlan(state).Values : state);

        /// <summary>
        /// Builds the editable values of every parameter. Saved state entries override defaults
        /// computed from the definition geometry, and angles are shown in degrees. The limit Type
        /// is a bit set used by ChangeRaw: 1 minimum, 2 maximum, 4 increment, 8 value list.
        /// </summary>
        private List<DynamicBlockValue> RawValues(Dictionary<string, string> state)
        {
            var values = new List<DynamicBlockValue>();
            void Add(System.Text.Json.JsonElement node, string component, string label, double initial, string limitName, bool angle = false)
            {
                var limits = Get(node, limitName);
                // Limits and defaults of angle values are in radians and are converted to degrees.
                double unit = angle ? 180 / Math.PI : 1;
                var value = new DynamicBlockValue
                {
                    Key = Key(node, component), Label = string.IsNullOrWhiteSpace(label) ? component : label, Description = Text(node, "Description"), Parameter = node, Component = component, Limits = limits, IsAngle = angle,
                    Value = state.TryGetValue(Key(node, component), out var current) ? current : Format(initial * unit)
                };
                // With a value list, the stored value is replaced by the equal choice string, so
                // "90.000000001" shows as "90" and compares equal to the list entry.
                if (((int)Number(limits, "Type") & 8) != 0)
                {
                    value.Choices = Items(limits, "AllowedValues").Select(v => Format(Number(v) * unit)).ToArray();
                    if (double.TryParse(value.Value, System.Globalization.NumberStyles.Float, invariant, out var number))
                        foreach (var choice in value.Choices)
                            if (LookupNumbersEqual(number, double.Parse(choice, invariant))) { value.Value = choice; break; }
                }
                values.Add(value);
            }
            // Adds a choice value. It defaults to the first choice; a visibility parameter instead
            // defaults to the first state whose entities are all resolvable and visible in
            // Original. A state listing no entities matches at once.
            DynamicBlockValue Lookup(System.Text.Json.JsonElement node, string component, string label, string[] choices)
            {
                string initial = choices.FirstOrDefault() ?? "";
                if (component == "Visibility")
                {
                    var visible = Items(node, "States").FirstOrDefault(s => Items(Get(s, "Value"), "Entities").All(e => TryIndex(e, out var i) && Original.Child(i).IsVisible));
                    if (visible.ValueKind != System.Text.Json.JsonValueKind.Undefined) initial = Text(visible, "Key");
                }
                var value = new DynamicBlockValue { Key = Key(node, component), Label = label, Parameter = node, Component = component, Choices = choices, Value = state.TryGetValue(Key(node, component), out var current) ? current : initial };
                values.Add(value);
                return value;
            }
            foreach (var n in nodes)
            {
                switch (Kind(n))
                {
                    case "BlockLinearParameter": Add(n, "Distance", Text(n, "Label"), (Point(n, "SecondPoint") - Point(n, "FirstPoint")).Length, "ValueSet"); break;
                    case "BlockRotationParameter": Add(n, "Angle", Text(n, "Label"), ParameterAngle(n, Point(n, "SecondPoint") - Point(n, "FirstPoint")), "ValueSet", true); break;
                    case "BlockPolarParameter":
                        var vector = Point(n, "SecondPoint") - Point(n, "FirstPoint");
                        Add(n, "Distance", Text(n, "Label"), vector.Length, "DistanceValueSet"); Add(n, "Angle", Text(n, "AngleName"), ParameterAngle(n, vector), "AngleValueSet", true); break;
                    case "BlockXYParameter":
                        Add(n, "X", Text(n, "LabelX"), (Point(n, "SecondPoint") - Point(n, "FirstPoint")).x, "ValueSetX"); Add(n, "Y", Text(n, "LabelY"), (Point(n, "SecondPoint") - Point(n, "FirstPoint")).y, "ValueSetY"); break;
                    case "BlockPointParameter":
                        // Point parameters use the Location coordinates as defaults and have no
                        // limits.
                        Add(n, "X", Text(n, "Label") + " X", Point(n, "Location").x, ""); Add(n, "Y", Text(n, "Label") + " Y", Point(n, "Location").y, ""); break;
                    case "BlockFlipParameter": Lookup(n, "Flip", Text(n, "Label"), new[] { Text(n, "BaseStateName"), Text(n, "FlippedStateName") }); break;
                    case "BlockVisibilityParameter": Lookup(n, "Visibility", Text(n, "Label"), Items(n, "States").Select(s => Text(s, "Key")).ToArray()); break;
                    case "BlockLookupParameter":
                        // A lookup value belongs to the action whose lookup-property column points
                        // at this parameter.
                        var action = nodes.FirstOrDefault(a => Kind(a) == "BlockLookupAction" && Items(a, "Columns").Any(c => (int)Number(c, "NodeId") == Id(n) && Text(c, "IsLookupProperty") == "True"));
                        var output = Items(action, "Columns").FirstOrDefault(c => (int)Number(c, "NodeId") == Id(n) && Text(c, "IsLookupProperty") == "True");
                        var lookup = Lookup(n, "Lookup", Text(n, "Label"), Items(output, "Rows").Select(Text).ToArray());
                        lookup.ReadOnly = Text(output, "IsReadOnly") == "True";
                        // The displayed name is recomputed from the current inputs, replacing the
                        // default or saved name.
                        lookup.Value = LookupLabel(action, output, state);
                        break;
                }
            }
            return values;
        }

        /// <summary>
        /// True when every column is a lookup-property column, meaning the table only names rows; a
        /// table without columns is false.
        /// </summary>
        private static bool LookupHasOnlyNames(System.Text.Json.JsonElement action)
        {
            var columns = Items(action, "Columns");
            return columns.Length > 0 && columns.All(c => Text(c, "IsLookupProperty") == "True");
        }

        internal bool IsNameOnlyLookup(DynamicBlockValue value) =>
            value.Component == "Lookup" && nodes.Any(n => Kind(n) == "BlockLookupAction" && LookupHasOnlyNames(n) && Items(n, "Columns").Any(c => (int)Number(c, "NodeId") == Id(value.Parameter)));

        /// <summary>
        /// Finds the lookup name for the current state. A name-only table keeps the saved name if
        /// it is still a row, else uses the first row. Otherwise the first row whose match columns
        /// all equal the current values wins. With no match the output's UnmatchedName is used, or
        /// a fixed label.
        /// </summary>
        private string LookupLabel(System.Text.Json.JsonElement action, System.Text.Json.JsonElement output, Dictionary<string, string> state)
        {
            var columns = Items(action, "Columns");
            var rows = Items(output, "Rows");
            if (LookupHasOnlyNames(action) && rows.Length > 0)
                return state.TryGetValue((int)Number(output, "NodeId") + ":Lookup", out var selected) && rows.Any(r => Text(r) == selected) ? selected : Text(rows[0]);
            var inputs = columns.Where(c => Text(c, "IsLookupProperty") != "True" && Text(c, "EditorMatchName") != "False").ToArray();
            for (int row = 0; row < rows.Length; row++)
            {
                // A table with no match columns never matches a row.
                bool match = inputs.Length > 0;
                foreach (var c in inputs)
                {
                    var expectedRows = Items(c, "Rows");
                    if (row >= expectedRows.Length || !TryLookupInput(c, out var p, out var component) || !double.TryParse(Text(expectedRows[row]), System.Globalization.NumberStyles.Float, invariant, out var expected)) { match = false; break; }
                    double current = ReadNumber(state, p, component);
                    if (component == "Angle" && Text(action, "EditorLookup") != "True") expected *= 180 / Math.PI;
                    if (!LookupNumbersEqual(current, expected)) { match = false; break; }
                }
                if (match) return Text(rows[row]);
            }
            return Text(output, "UnmatchedName") is { Length: > 0 } unmatched ? unmatched : "カスタム";
        }

        /// <summary>
        /// Relative tolerance of 1e-8 for values above 1 in magnitude and absolute 1e-8 below;
        /// expected 1000 accepts differences up to 1e-5. Non-finite values never match.
        /// </summary>
        private static bool LookupNumbersEqual(double actual, double expected) =>
            double.IsFinite(actual) && double.IsFinite(expected) && Math.Abs(actual - expected) <= 1e-8 * Math.Max(1, Math.Abs(expected));

        /// <summary>
        /// Resolves a column to its parameter node and value component from ConnectionName. XY
        /// parameters check X and Y first, then Distance, Angle, X and Y are tried in that order.
        /// Returns false when the node is missing or no component fits.
        /// </summary>
        private bool TryLookupInput(System.Text.Json.JsonElement column, out System.Text.Json.JsonElement parameter, out string component)
        {
            parameter = nodes.FirstOrDefault(n => Id(n) == (int)Number(column, "NodeId"));
            string name = Text(column, "ConnectionName");
            component = Kind(parameter) == "BlockXYParameter" && name.Contains("X") ? "X" :
                Kind(parameter) == "BlockXYParameter" && name.Contains("Y") ? "Y" :
                name.Contains("Distance") ? "Distance" :
                name.Contains("Angle") ? "Angle" :
                name.Contains("X") ? "X" :
                name.Contains("Y") ? "Y" : "";
            return parameter.ValueKind != System.Text.Json.JsonValueKind.Undefined && component.Length > 0;
        }

        /// <summary>
        /// Default value in value units: span length, angle in degrees, or the X/Y of a point's
        /// Location or of the span.
        /// </summary>
        private double Initial(System.Text.Json.JsonElement parameter, string component)
        {
            var vector = Point(parameter, "SecondPoint") - Point(parameter, "FirstPoint");
            return component switch
            {
                "Distance" => vector.Length,
                "Angle" => ParameterAngle(parameter, vector) * 180 / Math.PI,
                "X" => Kind(parameter) == "BlockPointParameter" ? Point(parameter, "Location").x : vector.x,
                "Y" => Kind(parameter) == "BlockPointParameter" ? Point(parameter, "Location").y : vector.y,
                _ => 0,
            };
        }

        /// <summary>
        /// Saved state value if present, otherwise the definition default.
        /// </summary>
        private double ReadNumber(Dictionary<string, string> state, System.Text.Json.JsonElement p, string c) =>
            state.TryGetValue(Key(p, c), out var value) ? double.Parse(value, invariant) : Initial(p, c);

        /// <summary>
        /// Applies one edit. With followLookup and a lookup rule on this key, the edit is first
        /// made in effective space. If the new numbers select exactly one table row, the lookup
        /// name is set instead, which writes every input of that row. Otherwise the plain result is
        /// returned, or in chain mode the edit goes through ChangeChained.
        /// </summary>
        internal Dictionary<string, string> Change(Dictionary<string, string> state, string key, string input, bool snap, bool followLookup = false)
        {
            if (followLookup && HasLookupFollower(key))
            {
                var requested = ChangeRaw(UsesParameterLinks ? ChainPlan(state).Values : state, key, input, snap);
                if (TryFollowLookup(key, requested, out var lookupKey, out var name))
                    return UsesParameterLinks ? ChangeChained(state, lookupKey, name, false) : ChangeRaw(state, lookupKey, name, false);
                if (!UsesParameterLinks) return requested;
            }
            return UsesParameterLinks ? ChangeChained(state, key, input, snap) : ChangeRaw(state, key, input, snap);
        }

        /// <summary>
        /// Validates and stores one value in a copy of the state. Lookups write every input column
        /// of the chosen row via recursive calls without snapping, so each input must satisfy its
        /// own limits. Flip and visibility must be one of their choices. Numbers are checked,
        /// clamped or snapped in this order: positive distance, minimum, maximum, increment, value
        /// list.
        /// </summary>
        private Dictionary<string, string> ChangeRaw(Dictionary<string, string> state, string key, string input, bool snap)
        {
            if (UnsupportedReason is not null) throw new InvalidOperationException(UnsupportedReason);
            var values = RawValues(state);
            var value = values.FirstOrDefault(v => v.Key == key) ?? throw new ArgumentException("パラメーターがありません。", nameof(key));
            if (value.ReadOnly) throw new InvalidOperationException("このルックアップは読み取り専用です。");
            var result = new Dictionary<string, string>(state);
            if (value.Component == "Lookup")
            {
                int row = Array.IndexOf(value.Choices, input);
                if (row < 0) throw new ArgumentException("一覧から値を選んでください。");
                var action = nodes.First(n => Kind(n) == "BlockLookupAction" && Items(n, "Columns").Any(c => (int)Number(c, "NodeId") == Id(value.Parameter) && Text(c, "IsLookupProperty") == "True"));
                if (LookupHasOnlyNames(action)) result[key] = input;
                // Each recursive call returns a new dictionary, which replaces result.
                foreach (var column in Items(action, "Columns").Where(c => Text(c, "IsLookupProperty") != "True")) {
                    // Every input column must map to a parameter and hold a plain number for the
                    // chosen row; range-style cells are rejected.
                    if (!TryLookupInput(column, out var p, out var c) || Items(column, "Rows").Length <= row || !double.TryParse(Text(Items(column, "Rows")[row]), System.Globalization.NumberStyles.Float, invariant, out var number)) throw new InvalidOperationException("範囲指定など、このルックアップの入力形式には未対応です。");
                    if (c == "Angle" && Text(action, "EditorLookup") != "True") number *= 180 / Math.PI;
                    result = ChangeRaw(result, Key(p, c), Format(number), false);
                }
            }
            else if (value.Component is "Flip" or "Visibility")
            {
                if (!value.Choices.Contains(input)) throw new ArgumentException("一覧から値を選んでください。");
                result[key] = input;
            }
            else
            {
                if (!double.TryParse(input, System.Globalization.NumberStyles.Float, invariant, out double number) || !double.IsFinite(number)) throw new ArgumentException("有限の数値を入力してください。");
                double unit = value.IsAngle ? 180 / Math.PI : 1;
                int type = (int)Number(value.Limits, "Type");
                // Limits are stored in radians for angles and converted to degrees.
                double min = Number(value.Limits, "Minimum") * unit;
                double max = Number(value.Limits, "Maximum") * unit;
                if (value.Component == "Distance" && number <= 1e-9)
                {
                    if (!snap) throw new ArgumentException("距離は 0 より大きい値にしてください。");
                    // Snapping replaces a non-positive distance with 1e-6.
                    number = 0.000001;
                }
                if ((type & 1) != 0 && number < min) { if (!snap) throw new ArgumentException("最小値は " + Format(min) + " です。"); number = min; }
                if ((type & 2) != 0 && number > max) { if (!snap) throw new ArgumentException("最大値は " + Format(max) + " です。"); number = max; }
                double increment = Number(value.Limits, "Increment") * unit;
                if ((type & 4) != 0 && increment > 0)
                {
                    // Increments count from the minimum: minimum 0, increment 5 and input 12 give
                    // round(2.4)·5 = 10; without snapping, 12 is rejected.
                    double adjusted = min + Math.Round((number - min) / increment) * increment;
                    if (!snap && !LookupNumbersEqual(number, adjusted)) throw new ArgumentException("増分 " + Format(increment) + " に合わせてください。");
                    number = adjusted;
                    // Rounding to an increment can cross a bound, so the bounds are applied again.
                    if ((type & 1) != 0) number = Math.Max(number, min);
                    if ((type & 2) != 0) number = Math.Min(number, max);
                }
                if (value.Choices.Length > 0)
                {
                    // The nearest list entry wins; on a tie OrderBy keeps list order, so the
                    // earlier entry is chosen.
                    double best = value.Choices.Select(v => double.Parse(v, invariant)).OrderBy(v => Math.Abs(v - number)).First();
                    if (!snap && !LookupNumbersEqual(number, best)) throw new ArgumentException("定義された一覧から値を選んでください。");
                    number = best;
                }
                result[key] = Format(number);
            }
            return result;
        }

        /// <summary>
        /// Finds the parameter driving an action by trying connection properties in a fixed order;
        /// the first connection whose Id names a parameter node wins. When none resolves, a default
        /// element is returned and callers test its ValueKind.
        /// </summary>
        private System.Text.Json.JsonElement Driver(System.Text.Json.JsonElement action)
        {
            foreach (var name in new[] { "AngleDeltaConnection", "ScaleConnection", "FlipConnection", "XDeltaConnection", "EndXDeltaConnection", "BaseXDeltaConnection", "XConnection", "BaseConnection", "EndConnection" })
            {
                int id = Id(Get(action, name));
                var node = nodes.FirstOrDefault(n => Id(n) == id && Kind(n).EndsWith("Parameter"));
                if (node.ValueKind != System.Text.Json.JsonValueKind.Undefined) return node;
            }
            return new System.Text.Json.JsonElement();
        }

        /// <summary>
        /// Computes a parameter's endpoints from the state without any action applied. A point
        /// parameter returns its Location and the (X,Y) point. An XY parameter uses the (X,Y) span.
        /// A linear parameter keeps its direction with the new Distance. A polar parameter uses
        /// Distance and Angle, and a rotation parameter keeps its length with the new Angle.
        /// </summary>
        private void EndPoints(System.Text.Json.JsonElement p, Dictionary<string, string> state, out GeoPoint first, out GeoPoint second)
        {
            first = Point(p, "FirstPoint"); second = Point(p, "SecondPoint");
            var vector = second - first;
            double angle = Math.Atan2(vector.y, vector.x);
            GeoVector newVector = vector;
            string kind = Kind(p);
            if (kind == "BlockPointParameter") { first = Point(p, "Location"); second = new GeoPoint(ReadNumber(state, p, "X"), ReadNumber(state, p, "Y"), first.z); return; }
            if (kind == "BlockXYParameter") newVector = new GeoVector(ReadNumber(state, p, "X"), ReadNumber(state, p, "Y"), vector.z);
            else if (kind is "BlockLinearParameter" or "BlockPolarParameter" or "BlockRotationParameter")
            {
                double length = kind == "BlockRotationParameter" ? vector.Length : ReadNumber(state, p, "Distance");
                if (kind != "BlockLinearParameter") angle = ReadNumber(state, p, "Angle") * Math.PI / 180;
                var plane = ParameterPlane(p);
                newVector = kind == "BlockLinearParameter" ? length * vector.Normalized : length * (Math.Cos(angle) * plane.DirectionX + Math.Sin(angle) * plane.DirectionY);
            }
            // With BaseLocation 1 the midpoint is kept: first (0,0), second (10,0) and Distance 16
            // give first (-3,0) and second (13,0).
            if (Number(p, "BaseLocation") == 1) first -= 0.5 * (newVector - vector);
            second = first + newVector;
        }

        /// <summary>
        /// Applies actions to a clone of the block. An empty state or an unsupported definition
        /// returns the clone unchanged with identity frames. Each parameter's frame gathers the
        /// transforms of actions that target it. Later actions driven by that parameter are
        /// conjugated by the frame, so they act in its moved position.
        /// </summary>
        internal Block Evaluate(Dictionary<string, string> state, out Dictionary<int, ModOp> parameterFrames)
        {
            if (state.Count != 0 && UsesParameterLinks && UnsupportedReason is null) return EvaluateChained(state, out parameterFrames);
            var block = (Block)Original.Clone();
            block.UserData.RemoveUserData(MetadataKey);
            parameterFrames = nodes.Where(n => Kind(n).EndsWith("Parameter")).ToDictionary(Id, _ => ModOp.Identity);
            if (UnsupportedReason is not null || state.Count == 0) return block;
            var frames = parameterFrames;
            foreach (var visibility in Values(state).Where(v => v.Component == "Visibility"))
            {
                var selected = Items(visibility.Parameter, "States").FirstOrDefault(s => Text(s, "Key") == visibility.Value);
                var visible = Items(Get(selected, "Value"), "Entities").Select(e => Text(e, "Handle")).ToHashSet();
                foreach (var entity in Items(visibility.Parameter, "Entities")) if (TryIndex(entity, out var index)) ((IGeoObjectImpl)block.Child(index)).IsVisibleInDocument = visible.Contains(Text(entity, "Handle"));
            }
            // Face actions first, then moves, stretches and scales, then rotations, flips and
            // arrays, with ties broken by id.
            foreach (var action in nodes.Where(n => Kind(n).EndsWith("Action") && Kind(n) != "BlockLookupAction").OrderBy(ActionOrder).ThenBy(Id))
            {
                var parameter = Driver(action);
                if (parameter.ValueKind == System.Text.Json.JsonValueKind.Undefined) throw new InvalidOperationException("アクションのパラメーター接続を解決できません。");
                var frame = frames[Id(parameter)];
                EndPoints(parameter, state, out var first, out var second);
                var oldFirst = Point(parameter, "FirstPoint");
                var oldSecond = Point(parameter, "SecondPoint");
                string kind = Kind(action);
                // Face actions read their value straight from the state and ignore frames.
                if (FaceActionKinds.Contains(kind)) { EvaluateFaceAction(block, action, state); continue; }
                var indexes = Items(action, "Entities").Select(e => TryIndex(e, out var i) ? i : -1).Where(i => i >= 0).Distinct().ToArray();
                var operation = ModOp.Identity;
                if (kind == "BlockArrayAction")
                {
                    // An array is skipped when the state has no value for its parameter and no
                    // earlier action moved that parameter.
                    if (!state.Keys.Any(key => key.StartsWith(Id(parameter) + ":", StringComparison.Ordinal)) && frame.IsIdentity(1e-12)) continue;
                    double spacingX = Number(action, "ColumnOffset"), spacingY = Number(action, "RowOffset");
                    bool xy = Kind(parameter) == "BlockXYParameter";
                    var span = second - first;
                    double lengthX = xy ? Math.Abs(span.x) : span.Length;
                    double lengthY = xy ? Math.Abs(span.y) : 0;
                    // Same counting as the chain path; the 1e-9 margin keeps exact multiples from
                    // losing a column.
                    double columnsValue = spacingX == 0 ? 1 : Math.Floor(lengthX / Math.Abs(spacingX) + 1e-9);
                    double rowsValue = spacingY == 0 ? 1 : Math.Floor(lengthY / Math.Abs(spacingY) + 1e-9);
                    if (columnsValue < 1 || rowsValue < 1) continue;
                    double projected = block.Count + (Math.Max(1, columnsValue * rowsValue) - 1) * Math.Max(1, indexes.Length);
                    if (!double.IsFinite(projected) || projected > 10000) throw new ArgumentException("配列が 10,000 図形を超えます。距離を小さくしてください。");
                    int columns = (int)columnsValue; int rows = (int)rowsValue;
                    double direction = xy ? 0 : Math.Atan2(span.y, span.x);
                    if (xy && Text(action, "EditorArrayDirection") == "True") { if (span.x < 0) spacingX = -spacingX; if (span.y < 0) spacingY = -spacingY; }
                    for (int row = 0; row < rows; row++) for (int column = 0; column < columns; column++)
                        {
                            if (row == 0 && column == 0) continue;
                            var local = new GeoVector(column * spacingX * Math.Cos(direction) - row * spacingY * Math.Sin(direction), column * spacingX * Math.Sin(direction) + row * spacingY * Math.Cos(direction), 0);
                            foreach (int entityIndex in indexes)
                            {
                                var copy = block.Child(entityIndex).Clone();
                                copy.UserData[ArraySourceIndexKey] = entityIndex;
                                copy.Modify(ModOp.Translate(frame * local));
                                block.Add(copy);
                            }
                        }
                    continue;
                }
                if (kind == "BlockRotationAction")
                {
                    // Rotation by the change of the Angle value from its default, converted from
                    // degrees to radians.
                    double angle = (ReadNumber(state, parameter, "Angle") - Initial(parameter, "Angle")) * Math.PI / 180;
                    operation = ModOp.Rotate(ActionBase(action, first), ParameterPlane(parameter).Normal, new SweepAngle(angle));
                }
                else if (kind == "BlockFlipAction")
                {
                    var flip = Values(state).First(v => Id(v.Parameter) == Id(parameter) && v.Component == "Flip");
                    if (flip.Value == flip.Choices.FirstOrDefault()) continue;
                    var axis = oldSecond - oldFirst;
                    // A flip line of zero length defines no mirror plane.
                    if (axis.IsNullVector()) throw new InvalidOperationException("反転軸の長さが 0 です。");
                    operation = ModOp.ReflectPlane(new Plane(oldFirst, axis, GeoVector.ZAxis));
                }
                else if (kind == "BlockScaleAction")
                {
                    double reference = (oldSecond - oldFirst).Length;
                    if (reference <= 1e-12) throw new InvalidOperationException("尺度の基準距離が 0 です。");
                    // Scale by the current span length over the definition's length.
                    operation = ModOp.Scale(ActionBase(action, first), (second - first).Length / reference);
                }
                else
                {
                    string binding = Text(Get(action, kind == "BlockStretchAction" ? "EndXDeltaConnection" : kind == "BlockMoveAction" ? "XDeltaConnection" : "BaseXDeltaConnection"), "Name");
                    var delta = binding.StartsWith("Start") ? first - oldFirst : second - oldSecond;
                    // A point parameter moves by the vector from its Location to the new (X,Y)
                    // point.
                    if (Kind(parameter) == "BlockPointParameter") delta = second - first;
                    if (Kind(parameter) == "BlockXYParameter")
                    {
                        string axis = Text(action, "EditorAxis");
                        if (axis == "X") delta = new GeoVector(delta.x, 0, 0);
                        else if (axis == "Y") delta = new GeoVector(0, delta.y, 0);
                    }
                    // DistanceMultiplier (default 1) scales the displacement, which is then
                    // rotated by AngleOffset about the Z axis.
                    delta = ModOp.Rotate(GeoVector.ZAxis, new SweepAngle(Number(action, "AngleOffset"))) * (Number(action, "DistanceMultiplier", 1) * delta);
                    operation = ModOp.Translate(delta);
                    if (kind is "BlockStretchAction" or "BlockPolarStretchAction")
                    {
                        var bound = new HashSet<int>();
                        foreach (var stretch in Items(action, "StretchBindings"))
                            if (TryIndex(Get(stretch, "Entity"), out var boundIndex)) { bound.Add(boundIndex); Stretch(block.Child(boundIndex), Items(stretch, "PointIndexes").Select(v => (int)Number(v)).ToArray(), frame * delta); }
                        var movement = operation;
                        if (kind == "BlockPolarStretchAction")
                        {
                            var oldVector = oldSecond - oldFirst;
                            var newVector = second - first;
                            double angle = Math.Atan2(oldVector.x * newVector.y - oldVector.y * newVector.x, oldVector.x * newVector.x + oldVector.y * newVector.y);
                            // The polar movement rotates about oldSecond before translating;
                            // targets listed as stretch nodes receive only the translation.
                            movement = operation * ModOp.Rotate(oldSecond, GeoVector.ZAxis, new SweepAngle(angle));
                        }
                        // Conjugating by the frame applies a local operation to the moved
                        // parameter: with a 90° frame, a local +X translation becomes +Y.
                        operation = frame * operation * frame.GetInverse();
                        var framedMovement = frame * movement * frame.GetInverse();
                        foreach (var entityIndex in indexes.Where(i => !bound.Contains(i))) block.Child(entityIndex).Modify(framedMovement);
                        UpdateFrames(action, framedMovement, operation);
                        continue;
                    }
                }
                // Non-stretch actions move all their entities rigidly, and all their targets
                // receive the same transform.
                operation = frame * operation * frame.GetInverse();
                foreach (int entityIndex in indexes) block.Child(entityIndex).Modify(operation);
                UpdateFrames(action, operation, null);
            }
            return block;

            // Composes the action's transform onto the frames of its ParametersIds targets; a
            // target also listed in StretchNodes gets the partial transform when one is given.
            void UpdateFrames(System.Text.Json.JsonElement changedAction, ModOp fullOperation, ModOp? partialOperation)
            {
                foreach (var item in Items(changedAction, "ParametersIds"))
                {
                    int id = (int)Number(item);
                    var map = partialOperation.HasValue && Items(changedAction, "StretchNodes").Any(n => (int)Number(n, "NodeId") == id) ? partialOperation.Value : fullOperation;
                    if (frames.ContainsKey(id)) frames[id] = map * frames[id];
                }
            }
        }

        /// <summary>
        /// Evaluation order rank: face actions 0, rotation 2, flip 3, array 4, all other actions 1.
        /// </summary>
        internal static int ActionOrder(System.Text.Json.JsonElement action) =>
            FaceActionKinds.Contains(Kind(action)) ? 0 : Kind(action) switch
            {
                "BlockArrayAction" => 4,
                "BlockFlipAction" => 3,
                "BlockRotationAction" => 2,
                _ => 1,
            };

        /// <summary>
        /// Value280 "True" uses the parameter's current base point; otherwise the action's own
        /// BasePoint.
        /// </summary>
        private static GeoPoint ActionBase(System.Text.Json.JsonElement action, GeoPoint parameterBase) =>
            Text(action, "Value280") == "True" ? parameterBase : Point(action, "BasePoint");

        private static void Stretch(IGeoObject target, int[] indexes, GeoVector delta)
        {
            var set = indexes.ToHashSet();
            if (target is Line line)
            {
                line.SetTwoPoints(line.StartPoint + (set.Contains(0) ? delta : GeoVector.NullVector), line.EndPoint + (set.Contains(1) ? delta : GeoVector.NullVector));
                return;
            }
            if (target is Polyline polyline)
            {
                polyline.SetPoints(polyline.Vertices.Select((p, i) => p + (set.Contains(i) ? delta : GeoVector.NullVector)).ToArray(), polyline.IsClosed);
                return;
            }
            if (target is RalveLin.GeoObject.Path path)
            {
                // Clones are edited and set back as a whole, so shared vertices stay joined.
                var lines = path.Curves.Select(c => (Line)c.Clone()).ToArray();
                for (int i = 0; i < lines.Length; i++)
                {
                    int next = path.IsClosed ? (i + 1) % lines.Length : i + 1;
                    lines[i].SetTwoPoints(lines[i].StartPoint + (set.Contains(i) ? delta : GeoVector.NullVector), lines[i].EndPoint + (set.Contains(next) ? delta : GeoVector.NullVector));
                }
                path.Set(lines.Cast<ICurve>().ToArray());
                return;
            }
            if (target is Ellipse && set.Contains(0))
            {
                target.Modify(ModOp.Translate(delta));
                return;
            }
            throw new InvalidOperationException("この図形のストレッチには未対応です。");
        }

        /// <summary>
        /// Plane through FirstPoint whose X direction is ParameterXAxis and whose Y direction is
        /// normal × xAxis. A zero normal or axis defaults to Z or X, giving the XY plane since Z ×
        /// X = Y.
        /// </summary>
        internal static Plane ParameterPlane(System.Text.Json.JsonElement p)
        {
            var normal = Point(p, "ParameterNormal") - GeoPoint.Origin;
            var xAxis = Point(p, "ParameterXAxis") - GeoPoint.Origin;
            if (normal.IsNullVector()) normal = GeoVector.ZAxis;
            if (xAxis.IsNullVector()) xAxis = GeoVector.XAxis;
            return new Plane(Point(p, "FirstPoint"), xAxis, normal ^ xAxis);
        }

        /// <summary>
        /// Angle of vector in the parameter plane, in radians from -π to π.
        /// </summary>
        private static double ParameterAngle(System.Text.Json.JsonElement p, GeoVector vector)
        {
            var plane = ParameterPlane(p);
            return Math.Atan2(vector * plane.DirectionY, vector * plane.DirectionX);
        }

        /// <summary>
        /// Missing or non-string tags read as no ids.
        /// </summary>
        internal static IEnumerable<string> FaceIds(Face face) => (face.UserData[FaceIdentityKey] as string ?? "").Split(';', StringSplitOptions.RemoveEmptyEntries);
        /// <summary>
        /// Adds ids to a face, keeping existing ones and removing duplicates.
        /// </summary>
        private static void Tag(Face face, IEnumerable<string> ids) => face.UserData[FaceIdentityKey] = string.Join(";", FaceIds(face).Concat(ids).Distinct());
        internal static readonly HashSet<string> FaceActionKinds = new()
        {
            "BlockFaceMoveAction", "BlockFaceOffsetAction", "BlockFaceRotateAction", "BlockFaceCopyAction", "BlockHoleDiameterAction"
        };

        /// <summary>
        /// Applies one face action to the solids it targets. The delta is (current value − default)
        /// × FaceMultiplier, and a change below 1e-10 leaves the block as is. Targets come from
        /// FaceTargets, or the action itself acts as one target on its first entity. Each solid is
        /// rebuilt and swapped into a copy of the child list. Any failure is rethrown with the
        /// action's label and the inner message.
        /// </summary>
        private void EvaluateFaceAction(Block block, System.Text.Json.JsonElement action, Dictionary<string, string> state)
        {
            string kind = Kind(action);
            var driver = Driver(action);
            string key = kind == "BlockFaceRotateAction" ? "Angle" : "Distance";
            double current = ReadNumber(state, driver, key);
            double delta = (current - Initial(driver, key)) * Number(action, "FaceMultiplier", 1);
            if (!double.IsFinite(delta)) throw new ArgumentException("3D面の寸法が有限の値ではありません。");
            if (Math.Abs(delta) < 1e-10) return;
            try
            {
                var requestedEntities = Items(action, "Entities");
                bool hasTargets = Get(action, "FaceTargets").ValueKind != System.Text.Json.JsonValueKind.Undefined;
                var targets = hasTargets ? Items(action, "FaceTargets") : new[] { action };
                // Targets and entities must match in count and, with explicit targets, in handle
                // set.
                if (targets.Length == 0 || targets.Length != requestedEntities.Length || (hasTargets && !targets.Select(t => Text(Get(t, "Entity"), "Handle")).ToHashSet().SetEquals(requestedEntities.Select(e => Text(e, "Handle"))))) throw new InvalidOperationException("対象ソリッドの面の登録情報が一致しません。動作の対象を設定し直してください。");
                var children = block.Children.Cast<IGeoObject>().ToArray();
                var touched = new HashSet<int>();
                for (int n = 0; n < targets.Length; n++)
                {
                    var entity = hasTargets ? Get(targets[n], "Entity") : requestedEntities[0];
                    // Each target must be a distinct single-shell solid among the block's
                    // children.
                    if (!TryIndex(entity, out var index) || index < 0 || index >= children.Length || !touched.Add(index) || children[index] is not Solid solid || solid.Shells.Length != 1)
                        throw new InvalidOperationException("対象ソリッドが見つからないか、重複しています。");
                    children[index] = EvaluateFaceTarget(solid, action, targets[n], kind, delta, current);
                }
                // The children are replaced in one call, after every target succeeded.
                block.Set(new GeoObjectList(children));
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException(DynamicBlockEditSession.KindLabel(kind) + "を実行できません。元の形状を保持します。\n" + ex.Message, ex);
            }
        }

        /// <summary>
        /// Rebuilds one solid. Faces are found by identity tags, or by hole location for hole
        /// targets. A hole group with a diameter action changes the hole definition, a copy action
        /// duplicates a feature, and move, rotate or offset edit faces. Solids with hole history go
        /// through their baseline and a replay. The result is validated and receives the old
        /// solid's face tags and attributes.
        /// </summary>
        private static Solid EvaluateFaceTarget(Solid solid, System.Text.Json.JsonElement action, System.Text.Json.JsonElement target, string kind, double delta, double value)
        {
            var wanted = Items(target, "FaceIds").Select(Text).ToHashSet();
            var faces = solid.Shells[0].Faces.Where(f => FaceIds(f).Any(wanted.Contains)).ToArray();
            var existing = faces.SelectMany(FaceIds).ToHashSet();
            string groupId = Text(target, "HoleGroup");
            var locationTargets = Items(target, "HoleTargets");
            if (locationTargets.Length > 0)
            {
                var history = HoleEditing.Read(solid) ?? throw new InvalidOperationException("穴の編集情報が失われました。");
                // Hole targets select the faces of single hole locations from the stored history
                // instead of by tag.
                faces = locationTargets.SelectMany(binding =>
                {
                    var group = history.Groups.Single(g => g.Id == Text(binding, "Group"));
                    return HoleEditing.Faces(solid, new HoleGroup { Definition = group.Definition, Locations = new[] { group.Locations[(int)Number(binding, "Location")] } });
                }).Distinct().ToArray();
            }
            // Missing tagged faces mean an earlier face action removed them; hole-group targets
            // skip this check.
            if (groupId.Length == 0 && ((locationTargets.Length == 0 && !wanted.All(existing.Contains)) || faces.Length == 0)) throw new InvalidOperationException("前の面操作で対象面が失われました。対象または動作の順序を見直してください。");
            var direction = Point(action, "FaceDirection") - GeoPoint.Origin;
            // The direction is made unit length so delta is a true distance.
            if (direction.IsNullVector()) throw new InvalidOperationException("動作の方向が0です。"); direction.Norm();
            var origin = Point(action, "FaceOrigin");
            Solid result;
            if (kind == "BlockHoleDiameterAction" && groupId.Length > 0)
            {
                result = ChangeHole(solid, groupId, value);
            }
            else if (kind == "BlockFaceCopyAction")
            {
                result = CopyFaceFeature(solid, faces, ModOp.Translate(delta * direction));
            }
            else
            {
                var hole = HoleEditing.Read(solid);
                // Rotate actions turn about the FaceOrigin axis by delta degrees; other actions
                // translate along the direction.
                var transform = kind == "BlockFaceRotateAction" ? ModOp.Rotate(origin, direction, new SweepAngle(delta * Math.PI / 180)) : ModOp.Translate(delta * direction);
                var moved = HoleEditing.ExpandFeatureFaces(solid, new HashSet<Face>(faces));
                if ((kind == "BlockFaceMoveAction" || kind == "BlockFaceRotateAction") && locationTargets.Length > 0)
                    result = MoveHoleTargets(solid, locationTargets, transform);
                else if ((kind == "BlockFaceMoveAction" || kind == "BlockFaceRotateAction") && HoleEditing.TryPlaceFeature(solid, moved, transform, false, out var holePlacement))
                {
                    result = holePlacement;
                }
                else if (hole is not null)
                {
                    // For a solid with hole history, faces are edited on the baseline body without
                    // holes, then the holes are replayed onto the edited body.
                    string baseline = HoleBaseline(solid, hole);
                    var body = (Solid)JsonSerialize.FromString(baseline);
                    // Each face must match exactly one baseline face; MatchSingleSupport also
                    // copies its tags across.
                    var localFaces = faces.Select(f => MatchSingleSupport(f, body.Shells[0].Faces)).Distinct().ToArray();
                    var copiedBase = ModifyFaces(body, localFaces, kind, delta, value, origin, direction);
                    baseline = HoleEditing.GeometrySnapshot(copiedBase);
                    result = HoleWorkerProcess.Replay(baseline, hole);
                    HoleEditing.Store(result, hole, baseline);
                    TransferFaceTags(copiedBase, result);
                }
                else result = ModifyFaces(solid, faces, kind, delta, value, origin, direction);
            }
            ValidateFaceSolid(result); TransferFaceTags(solid, result);
            // Hole metadata of the result is captured before attributes are copied from the source
            // solid and restored afterwards.
            var metadata = HoleEditing.SnapshotMetadata(result);
            result.CopyAttributes(solid); HoleEditing.RestoreMetadata(result, metadata);
            return result;
        }

        /// <summary>
        /// Finds the one candidate with the same surface geometry and copies the source's identity
        /// tags onto it; zero or several matches throw.
        /// </summary>
        private static Face MatchSingleSupport(Face source, IEnumerable<Face> candidates)
        {
            var matches = candidates.Where(f => source.Surface.SameGeometry(source.Domain, f.Surface, f.Domain, Precision.eps, out _)).ToArray();
            if (matches.Length != 1) throw new InvalidOperationException("穴の基準形状で面を一意に特定できません。穴の面は「穴径」または穴全体の移動・回転を使用してください。");
            Tag(matches[0], FaceIds(source));
            return matches[0];
        }

        /// <summary>
        /// The baseline stored on the solid must agree with its hole history before it is used.
        /// </summary>
        private static string HoleBaseline(Solid solid, HoleHistory history)
        {
            if (solid.UserData["CyneVia.Hole.Base.v1"] is not string baseline || !HoleWorkerProcess.HistoryMatches(solid, history, baseline)) throw new InvalidOperationException("穴の編集情報と形状が一致しません。穴を登録し直してください。");
            return HoleEditing.GeometrySnapshot(HoleEditing.ReadGeometry(solid, baseline));
        }

        /// <summary>
        /// Applies the movement to the position, axis and reference of each targeted hole location
        /// in the history, then replays the holes onto the baseline.
        /// </summary>
        private static Solid MoveHoleTargets(Solid solid, System.Text.Json.JsonElement[] targets, ModOp movement)
        {
            var history = HoleEditing.Read(solid) ?? throw new InvalidOperationException("穴の編集情報がありません。");
            string baseline = HoleBaseline(solid, history);
            foreach (var target in targets)
            {
                var group = history.Groups.Single(g => g.Id == Text(target, "Group"));
                int location = (int)Number(target, "Location");
                var old = group.Locations[location];
                group.Locations[location] = HoleLocation.Create(movement * old.Position, movement * old.Axis, old.Target, movement * old.Reference);
            }
            var result = HoleWorkerProcess.Replay(baseline, history);
            HoleEditing.Store(result, history, baseline);
            return result;
        }

        /// <summary>
        /// Sets a new diameter on a plain hole group, validates it, and replays; threaded holes are
        /// refused.
        /// </summary>
        private static Solid ChangeHole(Solid solid, string groupId, double diameter)
        {
            var history = HoleEditing.Read(solid) ?? throw new InvalidOperationException("穴の編集情報がありません。");
            var group = history.Groups.SingleOrDefault(g => g.Id == groupId) ?? throw new InvalidOperationException("登録した穴要素がありません。");
            if (group.Definition.Thread is not null) throw new InvalidOperationException("ねじ穴はねじ規格の変更を使用してください。");
            string baseline = HoleBaseline(solid, history);
            group.Definition.Diameter = diameter;
            group.Definition.Validate();
            var result = HoleWorkerProcess.Replay(baseline, history);
            HoleEditing.Store(result, history, baseline);
            return result;
        }

        /// <summary>
        /// Edits faces of a single-shell solid with the parametric engine: move or rotate the
        /// faces, offset them, or set the radius to half the value for hole diameters. Tags follow
        /// each original face to its replacement when it survives in the result.
        /// </summary>
        private static Solid ModifyFaces(Solid solid, Face[] faces, string kind, double delta, double value, GeoPoint origin, GeoVector direction)
        {
            var shell = solid.Shells.Single();
            var parametric = new Parametric(shell);
            bool ok = true;
            if (kind == "BlockFaceMoveAction") parametric.MoveFaces(faces.ToDictionary(f => f, _ => delta * direction), delta * direction, false);
            else if (kind == "BlockFaceOffsetAction") ok = parametric.OffsetFacesOriented(faces, delta);
            else if (kind == "BlockHoleDiameterAction") ok = value > 0 && parametric.ModifyRadius(Parametric.ExpandPeriodicOffsetFaces(faces), value / 2);
            else if (kind == "BlockFaceRotateAction") { var transform = ModOp.Rotate(origin, direction, new SweepAngle(delta * Math.PI / 180)); parametric.RotateFaces(faces.ToDictionary(f => f, _ => transform), new Axis(origin, direction), false); }
            else throw new InvalidOperationException("未対応の面操作です。");
            if (!ok || !parametric.Apply()) throw new InvalidOperationException("この寸法では面を接続できません。");
            var replacement = parametric.Result() ?? throw new InvalidOperationException("閉じたソリッドを作成できません。");
            parametric.GetDictionaries(out var old, out _, out _);
            foreach (var pair in old) if (replacement.Faces.Contains(pair.Value)) Tag(pair.Value, FaceIds(pair.Key));
            return Solid.MakeSolid(replacement);
        }

        /// <summary>
        /// Copies a hole or boss by translation. Hole placement is tried first. Otherwise the
        /// feature faces and their outer walls form a closed body. Comparing normals tells whether
        /// it is a hole, which is subtracted, or a boss, which is united.
        /// </summary>
        private static Solid CopyFaceFeature(Solid solid, Face[] faces, ModOp translation)
        {
            var shell = solid.Shells.Single();
            var expanded = HoleEditing.ExpandFeatureFaces(solid, Shell.ConnectedSameGeometryFaces(faces));
            if (HoleEditing.TryPlaceFeature(solid, expanded, translation, true, out var holePlacement)) return holePlacement;
            if (HoleEditing.Read(solid) is not null) throw new InvalidOperationException("穴情報を持つ部品の面コピーでは、コピーする穴を選択してください。");
            if (!shell.FeatureFromFaces(expanded, out var selected, out var outerWalls, out var outwardDirection))
                throw new InvalidOperationException("独立した穴または突起を抽出できません。穴・突起を構成する面を選択してください。");

            // The outer walls are added reversed, closing the feature into its own body.
            var frame = selected.Select(f => (Face)f.Clone()).ToList();
            foreach (var wall in outerWalls)
            {
                var clone = (Face)wall.Clone();
                clone.ReverseOrientation();
                frame.Add(clone);
            }
            Shell.ConnectFaces(frame.ToArray(), Precision.eps * 10, 0);
            var outline = Shell.FromFaces(frame.ToArray());
            outline.AssertOutwardOrientation();
            outline.RecalcVertices();
            outline.RecalcEdges();
            ValidateFaceSolid(Solid.MakeSolid(outline));

            bool? clonedPunchOutward = null;
            foreach (var source in selected)
            {
                var surfacePoint = source.Surface.PointAt(source.Area.GetSomeInnerPoint());
                var clone = outline.Faces.SingleOrDefault(f => source.Surface.SameGeometry(source.Domain, f.Surface, f.Domain, Precision.eps, out _));
                if (clone is null) continue;
                var sourceNormal = source.Surface.GetNormal(source.PositionOf(surfacePoint));
                var cloneNormal = clone.Surface.GetNormal(clone.PositionOf(surfacePoint));
                if (!source.OrientedOutward) sourceNormal.Reverse();
                if (!clone.OrientedOutward) cloneNormal.Reverse();
                // Opposite outward normals on the same surface mean the copied body lies outside
                // the part, so the feature is a hole to subtract.
                bool punchOutward = sourceNormal * cloneNormal < 0;
                if (clonedPunchOutward.HasValue && clonedPunchOutward.Value != punchOutward) throw new InvalidOperationException("穴と突起が混在しています。コピーする形状を1つずつ登録してください。");
                clonedPunchOutward = punchOutward;
            }
            if (!clonedPunchOutward.HasValue) throw new InvalidOperationException("コピーする穴・突起の内外を判定できません。");
            bool punching = clonedPunchOutward.Value;
            // Identity tags are cleared so the copy's faces cannot be mistaken for the source
            // faces.
            foreach (var face in outline.Faces) face.UserData.RemoveUserData(FaceIdentityKey);
            outline.Modify(translation);
            var moved = Solid.MakeSolid(outline);
            if (punching)
            {
                var cut = Solid.Subtract(solid, moved);
                // A hole copy that splits the solid into several pieces is refused.
                if (cut is not { Length: 1 }) throw new InvalidOperationException("穴コピーでソリッドが分離します。");
                return cut[0];
            }
            return Solid.Unite(solid, moved) ?? throw new InvalidOperationException("コピーした突起を接続できません。");
        }

        /// <summary>
        /// Gives each tagged face's ids to the one face in the new solid with the same geometry,
        /// unless some face there already carries one of those ids.
        /// </summary>
        private static void TransferFaceTags(Solid before, Solid after)
        {
            foreach (var face in before.Shells.SelectMany(s => s.Faces))
            {
                var ids = FaceIds(face).ToArray();
                if (ids.Length == 0) continue;
                if (after.Shells.SelectMany(s => s.Faces).Any(f => FaceIds(f).Intersect(ids).Any())) continue;
                var replacements = after.Shells.SelectMany(s => s.Faces).Where(f => face.Surface.SameGeometry(face.Domain, f.Surface, f.Domain, Precision.eps, out _)).ToArray();
                if (replacements.Length == 1) Tag(replacements[0], ids);
            }
        }

        /// <summary>
        /// Requires one closed shell that passes strict validation and a finite volume above eps³;
        /// otherwise throws.
        /// </summary>
        private static void ValidateFaceSolid(Solid? solid)
        {
            if (solid?.Shells?.Length != 1 || solid.Shells[0].OpenEdges.Length != 0 || !BRepDiagnostics.ValidateShellStrict(solid.Shells[0], Precision.eps * 10, out _)) throw new InvalidOperationException("ソリッドの面・稜線の整合性を確認できません。");
            double volume = solid.Volume();
            if (!double.IsFinite(volume) || volume <= Precision.eps * Precision.eps * Precision.eps) throw new InvalidOperationException("面が反対側の面を越えるか、ソリッドの厚みがなくなる寸法です。");
        }

        internal GeoPoint GripPoint(DynamicBlockValue value, Dictionary<string, string> state, ModOp frame)
        {
            // Chain-kind grips come from the planned pose, already in block coordinates.
            if (UsesParameterLinks && ChainParameterKinds.Contains(Kind(value.Parameter)))
                return ChainGripPoint(value, state);
            var p = value.Parameter;
            if (value.Component is "Flip" or "Visibility" or "Lookup")
            {
                // Choice parameters use the first grip node listed in GripIds or GripId; zero ids
                // are ignored, and without a grip the parameter's Location is used.
                var ids = Items(p, "GripIds").Select(i => (int)Number(i)).Append((int)Number(p, "GripId")).Where(i => i != 0).ToHashSet();
                var grip = nodes.FirstOrDefault(n => Kind(n).EndsWith("Grip") && ids.Contains(Id(n)));
                return frame * (grip.ValueKind == System.Text.Json.JsonValueKind.Undefined ? Point(p, "Location") : Point(grip, "Location"));
            }
            EndPoints(p, state, out var first, out var second);
            // Same corner rule as ChainGripPoint: each XY grip moves along its own axis.
            if (Kind(p) == "BlockXYParameter") return frame * (value.Component == "X" ? new GeoPoint(second.x, first.y, second.z) : new GeoPoint(first.x, second.y, second.z));
            return frame * second;
        }

        /// <summary>
        /// Point from which a drag is measured: the first point, or the midpoint when BaseLocation
        /// is 1. A point parameter uses its grip. Chain kinds take their pose in block coordinates,
        /// so frame is not applied.
        /// </summary>
        internal GeoPoint DragBasePoint(DynamicBlockValue value, Dictionary<string, string> state, ModOp frame)
        {
            if (Kind(value.Parameter) == "BlockPointParameter") return GripPoint(value, state, frame);
            GeoPoint first, second;
            if (UsesParameterLinks && ChainParameterKinds.Contains(Kind(value.Parameter)))
            {
                var pose = ChainPlan(state).Poses[Id(value.Parameter)];
                first = pose.First; second = pose.Second;
                frame = ModOp.Identity;
            }
            else
            {
                first = Point(value.Parameter, "FirstPoint");
                second = Point(value.Parameter, "SecondPoint");
            }
            return frame * (Number(value.Parameter, "BaseLocation") == 1 ? first + 0.5 * (second - first) : first);
        }

        /// <summary>
        /// Converts a drag point in the definition's coordinates into a value string, measured from
        /// the definition's points rather than the current ones. Angles are wrapped to 0–360
        /// degrees. A linear distance is the projection onto the definition direction.
        /// Midpoint-based values are doubled; for example first (0,0), second (10,0), midpoint base
        /// and local (8,0) give 6.
        /// </summary>
        internal string DragValue(DynamicBlockValue value, GeoPoint local, Dictionary<string, string> initial)
        {
            if (UsesParameterLinks && ChainParameterKinds.Contains(Kind(value.Parameter))) return ChainDragValue(value, local, initial);
            var p = value.Parameter;
            var first = Point(p, "FirstPoint");
            var second = Point(p, "SecondPoint");
            bool half = Number(p, "BaseLocation") == 1;
            var origin = half ? first + 0.5 * (second - first) : first;
            var vector = local - origin;
            if (value.Component == "Angle") { double degrees = ParameterAngle(p, vector) * 180 / Math.PI; if (degrees < 0) degrees += 360; return Format(degrees); }
            if (value.Component == "Distance")
            {
                double length = vector.Length;
                if (Kind(p) == "BlockLinearParameter") { var dir = second - first; dir.Norm(); length = vector * dir; }
                return Format(length * (half ? 2 : 1));
            }
            return Format(Kind(p) == "BlockPointParameter" ? (value.Component == "X" ? local.x : local.y) : ((value.Component == "X" ? vector.x : vector.y) * (half ? 2 : 1)));
        }

        /// <summary>
        /// Collects parameter ids whose grips the selected visibility states hide; visibility
        /// parameters are removed, so their own grips stay reachable.
        /// </summary>
        internal HashSet<int> HiddenGripParameters(IEnumerable<DynamicBlockValue> values)
        {
            var hidden = new HashSet<int>();
            foreach (var value in values.Where(v => v.Component == "Visibility"))
            {
                var selected = Items(value.Parameter, "States").FirstOrDefault(s => Text(s, "Key") == value.Value);
                foreach (var id in Items(Get(selected, "Value"), "EditorHiddenGripParameterIds")) hidden.Add((int)Number(id));
            }
            hidden.ExceptWith(nodes.Where(n => Kind(n) == "BlockVisibilityParameter").Select(Id));
            return hidden;
        }

        /// <summary>
        /// All numbers are parsed and formatted in the invariant culture, so state strings do not
        /// depend on the machine locale.
        /// </summary>
        private static readonly System.Globalization.CultureInfo invariant = System.Globalization.CultureInfo.InvariantCulture;

        /// <summary>
        /// Returns a default (Undefined) element when value is not an object or lacks the key, so
        /// lookups can be chained without checks.
        /// </summary>
        internal static System.Text.Json.JsonElement Get(System.Text.Json.JsonElement value, string key) =>
            value.ValueKind == System.Text.Json.JsonValueKind.Object && value.TryGetProperty(key, out var result) ? result : default;
        /// <summary>
        /// Strings come back as is; JSON true/false give "True"/"False", so "True" comparisons
        /// accept booleans and strings alike. Missing and null give "".
        /// </summary>
        internal static string? Text(System.Text.Json.JsonElement value) =>
            value.ValueKind == System.Text.Json.JsonValueKind.String ? value.GetString() : value.ValueKind is not System.Text.Json.JsonValueKind.Undefined and not System.Text.Json.JsonValueKind.Null ? value.ToString() : "";
        internal static string? Text(System.Text.Json.JsonElement value, string key) => Text(Get(value, key));
        /// <summary>
        /// Numbers and numeric strings both parse; anything else gives the fallback.
        /// </summary>
        internal static double Number(System.Text.Json.JsonElement value, double fallback = 0) => double.TryParse(Text(value), System.Globalization.NumberStyles.Float, invariant, out var n) ? n : fallback;
        internal static double Number(System.Text.Json.JsonElement value, string key, double fallback = 0) => Number(Get(value, key), fallback);
        /// <summary>
        /// Ids are truncated to int; a missing Id gives 0.
        /// </summary>
        internal static int Id(System.Text.Json.JsonElement value) => (int)Number(value, "Id");
        internal static System.Text.Json.JsonElement[] Items(System.Text.Json.JsonElement value) => value.ValueKind == System.Text.Json.JsonValueKind.Array ? value.EnumerateArray().ToArray() : Array.Empty<System.Text.Json.JsonElement>();
        internal static System.Text.Json.JsonElement[] Items(System.Text.Json.JsonElement value, string key) => Items(Get(value, key));
        internal static GeoPoint Point(System.Text.Json.JsonElement value) => new(Number(value, "X"), Number(value, "Y"), Number(value, "Z"));
        internal static GeoPoint Point(System.Text.Json.JsonElement value, string key) => Point(Get(value, key));
        /// <summary>
        /// G17 round-trips every double, so stored values parse back to the same number.
        /// </summary>
        internal static string Format(double number) => number.ToString("G17", invariant);
        private static string Kind(System.Text.Json.JsonElement node) => Text(node, "Kind")!;
        /// <summary>
        /// Value key form is "id:component", for example "12:Distance".
        /// </summary>
        private static string Key(System.Text.Json.JsonElement node, string component) => Id(node) + ":" + component;
        /// <summary>
        /// Filled by InitializeChainGraph; both stay empty when chain setup stops early.
        /// </summary>
        private System.Text.Json.JsonElement[] orderedChainActions = Array.Empty<System.Text.Json.JsonElement>();
        private int[] chainParameterOrder = Array.Empty<int>();
    }
}
