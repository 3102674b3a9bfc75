/*
 * Builds and maintains parts-list tables that are stored as Blocks. It walks models and counts
 * component shapes and unlinked balloon or marker callouts into rows, keyed case-insensitively by
 * item. It merges those counts with rows already saved in a table and draws the table as lines and
 * text. Table data is kept as JSON in the block's UserData, and IsPartsList, ReadData and
 * ApplyToBlock are the read and write path the rest goes through. Execute and Edit run the user
 * flow: aggregate, show the dialog, then start a placement action or rewrite the existing block in
 * place. Variable renaming and callout synchronization each walk every model and layout paper
 * model, sharing one visited set per call.
 */
using System.Globalization;
using System.Text.Json;
using RalveLin.Actions;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// 部品表ブロックとテーブル図形を生成する
    /// </summary>
    public static class PartsListOperations
    {
        /// <summary>
        /// UserData keys for the stored table. IsPartsList recognizes a block only when the
        /// VersionKey entry equals Version exactly (ordinal), so changing Version makes ReadData
        /// ignore existing blocks.
        /// </summary>
        private const string VersionKey = "RalveLin.PartsList.Version";
        private const string DataKey = "RalveLin.PartsList.Data";
        private const string Version = "1";
        /// <summary>
        /// Shared by ReadData and ApplyToBlock; property names are matched case-insensitively when
        /// reading JSON back.
        /// </summary>
        private static readonly JsonSerializerOptions JsonOptions = new JsonSerializerOptions
        {
            PropertyNameCaseInsensitive = true
        };

        /// <summary>
        /// モデル内の部品ブロックからQty集計行を作成する
        /// </summary>
        public static List<PartsListRow> Aggregate(Model? model)
        {
            // Uses the default column set, so only the component variables of those default
            // columns are collected into rows.
            return Aggregate(model, PartsListVariables.CreateDefaultColumns());
        }

        /// <summary>
        /// Renames a custom variable across the whole project: component data, callout attribute
        /// names, block reference attribute tags, attribute definitions, and the columns and rows
        /// stored in table blocks.
        /// </summary>
        internal static void RenameCustomVariableValues(
            Project project,
            string oldVariable,
            string newVariable)
        {
            // Both names are normalized before checking. A null result, or a built-in name on
            // either side, returns with nothing changed, so built-in variables are never renamed
            // and nothing is renamed to a built-in name.
            oldVariable = PartsListVariables.NormalizeVariableName(oldVariable);
            newVariable = PartsListVariables.NormalizeVariableName(newVariable);
            if (project == null || oldVariable == null || newVariable == null ||
                PartsListVariables.IsBuiltIn(oldVariable) ||
                PartsListVariables.IsBuiltIn(newVariable))
            {
                return;
            }

            // A single visited set spans all models and layouts, so a block reached from several
            // references or layouts is rewritten only once.
            var visited = new HashSet<IGeoObject>();
            for (var i = 0; i < project.GetModelCount(); ++i)
            {
                var model = project.GetModel(i);
                // The model is passed twice: once as the traversal root and once as the geometry
                // model whose scale is used when a table block is redrawn.
                RenameCustomVariableValues(
                    model,
                    model,
                    oldVariable,
                    newVariable,
                    visited);
            }

            for (var i = 0; i < project.LayoutCount; ++i)
            {
                // For layouts, the paper model is the geometry model, so tables found there are
                // redrawn at the paper model's scale.
                var paperModel = project.GetLayout(i).PaperModel;
                RenameCustomVariableValues(
                    paperModel,
                    paperModel,
                    oldVariable,
                    newVariable,
                    visited);
            }
        }

        private static void RenameCustomVariableValues(
            Model? model,
            Model geometryModel,
            string oldVariable,
            string newVariable,
            ISet<IGeoObject> visited)
        {
            // A null model is skipped; otherwise each top-level object is visited in order.
            if (model == null)
            {
                return;
            }

            for (var i = 0; i < model.Count; ++i)
            {
                RenameCustomVariableValues(model[i], geometryModel, oldVariable, newVariable, visited);
            }
        }

        private static void RenameCustomVariableValues(
            IGeoObject? geoObject,
            Model geometryModel,
            string oldVariable,
            string newVariable,
            ISet<IGeoObject> visited)
        {
            // visited.Add returns false for an object already seen. This stops cycles through
            // block references and keeps an object from being renamed twice.
            if (geoObject == null || !visited.Add(geoObject))
            {
                return;
            }

            // Works on a clone of the object's own component data and writes it back only when
            // RenameCustomValue reports a change, so untouched objects are not rewritten.
            var component = PartsListComponentData.GetOwn(geoObject)?.Clone();
            if (component?.RenameCustomValue(oldVariable, newVariable) == true)
            {
                PartsListComponentData.Set(geoObject, component);
            }

            if (geoObject is Dimension dimension && dimension.CalloutAttributeCount > 0)
            {
                // SetCalloutAttributes replaces the whole list, so names and values are gathered
                // in parallel arrays. Only names equal to the old variable (ignoring case) change,
                // and values keep their positions.
                var names = new string[dimension.CalloutAttributeCount];
                var values = new string[dimension.CalloutAttributeCount];
                var changed = false;
                for (var j = 0; j < names.Length; ++j)
                {
                    names[j] = dimension.GetCalloutAttributeName(j);
                    values[j] = dimension.GetCalloutAttributeValue(j);
                    if (string.Equals(names[j], oldVariable, StringComparison.OrdinalIgnoreCase))
                    {
                        names[j] = newVariable;
                        changed = true;
                    }
                }

                if (changed)
                {
                    dimension.SetCalloutAttributes(names, values);
                }
            }

            if (geoObject is BlockRef blockRef)
            {
                // Attributes are cloned before their tags are changed, and the list is written
                // back only if at least one tag matched.
                var attributes = blockRef.BlockAttributes
                    .Select(attribute => attribute.Clone())
                    .ToList();
                var changed = false;
                foreach (var attribute in attributes)
                {
                    if (string.Equals(attribute.Tag, oldVariable, StringComparison.OrdinalIgnoreCase))
                    {
                        attribute.Tag = newVariable;
                        changed = true;
                    }
                }

                if (changed)
                {
                    blockRef.SetBlockAttributes(attributes);
                }
            }

            if (geoObject is Block block)
            {
                // For a parts-list block, only its stored data is renamed, and its child geometry
                // is not walked because ApplyToBlock rebuilds it from the data.
                var data = ReadData(block);
                if (data != null)
                {
                    foreach (var column in data.Columns)
                    {
                        if (string.Equals(column.Variable, oldVariable, StringComparison.OrdinalIgnoreCase))
                        {
                            // A header is renamed only when it was identical to the variable name;
                            // a header the user changed to other text is kept.
                            if (string.Equals(column.Header, column.Variable, StringComparison.Ordinal))
                            {
                                column.Header = newVariable;
                            }
                            column.Variable = newVariable;
                        }
                    }

                    foreach (var row in data.Rows)
                    {
                        row.RenameCustomValue(oldVariable, newVariable);
                    }

                    // Re-serializes the renamed data and regenerates the table lines and text in
                    // the same step.
                    ApplyToBlock(block, data, geometryModel);
                }
                else
                {
                    // For an ordinary block, attribute definitions are renamed in place. A prompt
                    // follows the tag only when it was exactly the tag.
                    foreach (var definition in block.AttributeDefinitions)
                    {
                        if (string.Equals(definition.Tag, oldVariable, StringComparison.OrdinalIgnoreCase))
                        {
                            if (string.Equals(definition.Prompt, definition.Tag, StringComparison.Ordinal))
                            {
                                definition.Prompt = newVariable;
                            }
                            definition.Tag = newVariable;
                        }
                    }

                    // Then the block's children are walked, so nested components and callouts are
                    // renamed too.
                    for (var i = 0; i < block.Count; ++i)
                    {
                        RenameCustomVariableValues(
                            block.Item(i),
                            geometryModel,
                            oldVariable,
                            newVariable,
                            visited);
                    }
                }
            }
            else if (geoObject is BlockRef referencedBlockRef &&
                referencedBlockRef.ReferencedBlock != null)
            {
                // A block reference leads into its block definition; the shared visited set
                // ensures that definition is processed once however many references exist.
                RenameCustomVariableValues(
                    referencedBlockRef.ReferencedBlock,
                    geometryModel,
                    oldVariable,
                    newVariable,
                    visited);
            }
        }

        /// <summary>
        /// モデル内の部品ブロックからQty集計行を作成する
        /// </summary>
        public static List<PartsListRow> Aggregate(
            Model? model,
            IEnumerable<PartsListColumnDefinition>? columns)
        {
            // The model is enumerated as IGeoObject; a null model yields an empty list.
            return AggregateObjects(model == null ? null : model.Cast<IGeoObject>(), columns);
        }

        /// <summary>
        /// Rows are held in a dictionary with a case-insensitive comparer, so items "a1" and "A1"
        /// fall into one row, and that row keeps the spelling seen first.
        /// </summary>
        internal static List<PartsListRow> AggregateObjects(
            IEnumerable<IGeoObject>? objects,
            IEnumerable<PartsListColumnDefinition>? columns)
        {
            var rows = new Dictionary<string, PartsListRow>(StringComparer.OrdinalIgnoreCase);
            if (objects == null)
            {
                return new List<PartsListRow>();
            }

            // The component variables are resolved once and shared by every object visited.
            var variables = PartsListVariables.GetComponentVariables(columns);
            foreach (var geoObject in objects)
            {
                // Each top-level object gets a fresh path set. The recursion guard therefore
                // tracks only the current branch, so two references to the same block both count.
                AggregateObject(
                    geoObject,
                    rows,
                    new HashSet<Block>(),
                    variables);
            }

            var result = rows.Values.ToList();
            // Integer items come first in numeric order, followed by the other items as text; see
            // CompareRows.
            result.Sort(CompareRows);
            return result;
        }

        /// <summary>
        /// Synchronizes balloon/marker callouts linked to the changed part/block component.
        /// Manual callouts are not linked and are left unchanged.
        /// </summary>
        public static void SynchronizeLinkedCallouts(Project project, IGeoObject changedComponent)
        {
            // A null project or component does nothing; a single component is wrapped in a set for
            // the shared walker.
            if (project == null || changedComponent == null)
            {
                return;
            }

            SynchronizeLinkedCalloutsForComponents(
                project,
                new HashSet<IGeoObject> { changedComponent });
        }

        internal static void SynchronizeLinkedCalloutsForComponents(
            Project project,
            ISet<IGeoObject> changedComponents)
        {
            if (project == null || changedComponents == null || changedComponents.Count == 0)
            {
                return;
            }

            // The visited set is shared across all models and layouts. Variables come from the
            // project's configured columns, not from the defaults.
            var visited = new HashSet<IGeoObject>();
            var variables = PartsListVariables.GetComponentVariables(project.PartsListColumns);
            for (var i = 0; i < project.GetModelCount(); ++i)
            {
                SynchronizeLinkedCallouts(
                    project.GetModel(i),
                    changedComponents,
                    visited,
                    variables);
            }

            for (var i = 0; i < project.LayoutCount; ++i)
            {
                SynchronizeLinkedCallouts(
                    project.GetLayout(i).PaperModel,
                    changedComponents,
                    visited,
                    variables);
            }
        }

        private static void SynchronizeLinkedCallouts(
            Model? model,
            ISet<IGeoObject> changedComponents,
            ISet<IGeoObject> visited,
            IReadOnlyCollection<string> variables)
        {
            // A null model is skipped; each top-level object is passed to the object walker.
            if (model == null)
            {
                return;
            }

            for (var i = 0; i < model.Count; ++i)
            {
                SynchronizeLinkedCalloutObject(model[i], changedComponents, visited, variables);
            }
        }

        private static void SynchronizeLinkedCalloutObject(
            IGeoObject? geoObject,
            ISet<IGeoObject> changedComponents,
            ISet<IGeoObject> visited,
            IReadOnlyCollection<string> variables)
        {
            // Each object is handled once per synchronization, even when it is reachable through
            // several block references.
            if (geoObject == null || !visited.Add(geoObject))
            {
                return;
            }

            // Only location dimensions drawn as balloon or marker count as callouts. The linked
            // component is read from the callout's UserData under the LinkedComponent key.
            if (geoObject is Dimension dimension &&
                dimension.DimType == Dimension.EDimType.DimLocation &&
                (dimension.LocationSymbolType == Dimension.ELocationSymbolType.Balloon ||
                 dimension.LocationSymbolType == Dimension.ELocationSymbolType.Marker))
            {
                // A callout matches when its linked object changed itself, or when it links a
                // BlockRef whose referenced block changed. Editing a block definition therefore
                // updates callouts on every reference to it.
                if (dimension.UserData.GetData("RalveLin.PartsList.LinkedComponent") is IGeoObject component &&
                    (changedComponents.Contains(component) ||
                     (component is BlockRef blockRef && changedComponents.Contains(blockRef.ReferencedBlock))))
                {
                    SynchronizeLinkedCallout(dimension, component, variables);
                }
            }

            // Block contents and referenced blocks are also walked, so callouts placed inside
            // blocks are found.
            if (geoObject is Block block)
            {
                for (var i = 0; i < block.Count; ++i)
                {
                    SynchronizeLinkedCalloutObject(
                        block.Item(i),
                        changedComponents,
                        visited,
                        variables);
                }
            }
            else if (geoObject is BlockRef blockRef)
            {
                SynchronizeLinkedCalloutObject(
                    blockRef.ReferencedBlock,
                    changedComponents,
                    visited,
                    variables);
            }
        }

        internal static void SynchronizeLinkedCallout(
            Dimension dimension,
            IGeoObject component)
        {
            // This overload uses the full component variable list instead of the project's
            // configured columns.
            SynchronizeLinkedCallout(
                dimension,
                component,
                PartsListComponentData.ComponentVariables);
        }

        internal static void SynchronizeLinkedCallout(
            Dimension dimension,
            IGeoObject component,
            IEnumerable<string>? configuredVariables)
        {
            if (dimension == null || component == null)
            {
                return;
            }

            // Blank names are dropped, and so is Quantity. Names that differ only in case are
            // collapsed, keeping the first spelling.
            var variables = configuredVariables?
                .Where(variable => !string.IsNullOrWhiteSpace(variable) &&
                    !string.Equals(variable, "Quantity", StringComparison.OrdinalIgnoreCase))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();
            // Only a null list falls back to all component variables; a list that filters down to
            // empty stays empty.
            if (variables == null)
            {
                variables = PartsListComponentData.ComponentVariables.ToList();
            }

            var componentData = PartsListComponentData.GetEffective(component, variables);
            // If the component has no values for these variables, the callout is left completely
            // unchanged, including its text.
            if (!componentData.HasValuesFor(variables))
            {
                return;
            }

            // The first text becomes the item from GetComponentItem: Item, then PartNumber, then
            // the solid or block name, and "?" when all are blank.
            dimension.SetDimText(0, GetComponentItem(component, componentData));
            // Existing attributes are copied first so unrelated entries keep their order and
            // values. For example, [Material, Note] with variables [Material, Mass] becomes
            // [Material(new), Note, Mass(new)].
            var names = new List<string>();
            var values = new List<string>();
            for (var i = 0; i < dimension.CalloutAttributeCount; ++i)
            {
                names.Add(dimension.GetCalloutAttributeName(i));
                values.Add(dimension.GetCalloutAttributeValue(i));
            }

            foreach (var variable in variables)
            {
                var value = componentData.GetValue(variable);
                var index = names.FindIndex(name =>
                    string.Equals(name, variable, StringComparison.OrdinalIgnoreCase));
                if (index < 0)
                {
                    names.Add(variable);
                    values.Add(value);
                }
                else
                {
                    // Whatever GetValue returns is written over the existing value, so a cleared
                    // component value replaces the attribute's old text.
                    values[index] = value;
                }
            }

            dimension.SetCalloutAttributes(names.ToArray(), values.ToArray());
        }

        /// <summary>
        /// 保存済み入力は維持し、現在モデルから新規に検出した部品だけを追加する
        /// </summary>
        public static List<PartsListRow> MergeAggregatedRows(
            IEnumerable<PartsListRow>? currentRows,
            IEnumerable<PartsListRow>? aggregatedRows)
        {
            // With no columns given, the default column set defines which variables are merged.
            return MergeAggregatedRows(currentRows, aggregatedRows, null);
        }

        /// <summary>
        /// 保存済み入力は維持し、現在モデルから新規に検出した部品だけを追加する
        /// </summary>
        public static List<PartsListRow> MergeAggregatedRows(
            IEnumerable<PartsListRow>? currentRows,
            IEnumerable<PartsListRow>? aggregatedRows,
            IEnumerable<PartsListColumnDefinition>? columns)
        {
            // Null inputs become empty lists, and null rows are dropped from both lists.
            var oldRows = currentRows?.Where(row => row != null).ToList() ?? new List<PartsListRow>();
            var newRows = aggregatedRows?.Where(row => row != null).ToList() ?? new List<PartsListRow>();
            // The variable list starts from the column variables and then takes every custom-value
            // key found in old or new rows. This keeps values for variables that are not shown as
            // columns through the merge.
            var mergedVariables = PartsListVariables.GetComponentVariables(
                columns ?? PartsListVariables.CreateDefaultColumns());
            var mergedVariableSet = new HashSet<string>(mergedVariables, StringComparer.OrdinalIgnoreCase);
            foreach (var row in oldRows.Concat(newRows))
            {
                if (row.CustomValues == null)
                {
                    continue;
                }

                foreach (var variable in row.CustomValues.Keys)
                {
                    if (mergedVariableSet.Add(variable))
                    {
                        mergedVariables.Add(variable);
                    }
                }
            }

            // Only the first saved row per item (ignoring case) is used as the source of saved
            // input.
            var oldByItem = new Dictionary<string, PartsListRow>(StringComparer.OrdinalIgnoreCase);
            foreach (var row in oldRows)
            {
                var item = row.Item ?? string.Empty;
                if (!oldByItem.ContainsKey(item))
                {
                    oldByItem[item] = row;
                }
            }

            var result = new List<PartsListRow>();
            // Each aggregated row is cloned. When a saved row has the same item, its non-blank
            // values overwrite the fresh ones for every merged variable except Item. For example,
            // aggregated Material "" and saved Material "Steel" gives "Steel", while a blank saved
            // value keeps the aggregated one.
            foreach (var row in newRows)
            {
                var clone = row.Clone();
                var item = clone.Item ?? string.Empty;
                if (oldByItem.TryGetValue(item, out var saved))
                {
                    foreach (var variable in mergedVariables)
                    {
                        if (variable == "Item")
                        {
                            continue;
                        }

                        var savedValue = saved.GetValue(variable);
                        if (!string.IsNullOrWhiteSpace(savedValue))
                        {
                            clone.SetValue(variable, savedValue);
                        }
                    }
                }
                // Rows coming from the model are always marked automatic.
                clone.IsManual = false;
                result.Add(clone);
            }

            // A saved row is dropped only if it was automatic and its item was found again.
            // Automatic rows whose part left the model survive as manual rows, and manual rows are
            // kept even when an automatic row has the same item.
            var autoItems = new HashSet<string>(
                result.Select(row => row.Item ?? string.Empty),
                StringComparer.OrdinalIgnoreCase);
            foreach (var row in oldRows)
            {
                var item = row.Item ?? string.Empty;
                if (!row.IsManual && autoItems.Contains(item))
                {
                    continue;
                }

                var clone = row.Clone();
                clone.IsManual = true;
                result.Add(clone);
            }

            // Re-sorted because saved manual rows were appended after the aggregated ones.
            result.Sort(CompareRows);
            return result;
        }

        /// <summary>
        /// Blockが部品表かどうかを判定する
        /// </summary>
        public static bool IsPartsList(Block? block)
        {
            // A block without UserData, or whose version entry is missing or different, is not
            // treated as a parts list.
            if (block?.UserData == null)
            {
                return false;
            }

            return string.Equals(block.UserData.GetData(VersionKey) as string, Version, StringComparison.Ordinal);
        }

        /// <summary>
        /// Block UserDataから部品表データを読み込む
        /// </summary>
        public static PartsListData? ReadData(Block? block)
        {
            if (!IsPartsList(block))
            {
                return null;
            }

            // IsPartsList has already confirmed that the block and its UserData are not null.
            var json = block!.UserData!.GetData(DataKey) as string;
            if (string.IsNullOrWhiteSpace(json))
            {
                return null;
            }

            // Any deserialization error returns null, the same result as missing data. EnsureValid
            // normalizes the data before it is handed out.
            try
            {
                var data = JsonSerializer.Deserialize<PartsListData>(json, JsonOptions);
                data?.EnsureValid();
                return data;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// 指定した部品表データからBlockを作成する
        /// </summary>
        public static Block CreateBlock(PartsListData? data, Model? model)
        {
            // The name falls back to 部品表 when there is no title, and null data is replaced by a
            // new PartsListData.
            var block = Block.Construct();
            block.Name = data?.Title ?? "部品表";
            ApplyToBlock(block, data ?? new PartsListData(), model);
            return block;
        }

        /// <summary>
        /// 部品表Blockの図形と保存データを更新する
        /// </summary>
        public static void ApplyToBlock(Block? block, PartsListData? data, Model? model)
        {
            if (block == null || data == null)
            {
                return;
            }

            // EnsureValid runs first so the name, reference point, geometry and stored JSON all
            // reflect the normalized data.
            data.EnsureValid();
            block.Name = string.IsNullOrWhiteSpace(data.Title) ? "部品表" : data.Title;
            block.RefPoint = data.GetOrigin();
            // The block's contents are replaced by the regenerated table. The JSON is written
            // afterward, so it matches what was drawn.
            block.Set(CreateTableGeometry(data, model));
            block.UserData!.Add(VersionKey, Version);
            block.UserData.Add(DataKey, JsonSerializer.Serialize(data, JsonOptions));
        }

        /// <summary>
        /// 部品表を挿入開始する
        /// </summary>
        public static void Execute(IFrame frame)
        {
            if (frame == null)
            {
                return;
            }

            // Uses the active view's model, falling back to the project's active model; with
            // neither, nothing happens.
            var model = frame.ActiveView?.Model ?? frame.Project?.GetActiveModel();
            if (model == null)
            {
                return;
            }

            // If the selection contains a parts-list block, the first one found is edited instead
            // of inserting a new table.
            Block? selectedBlock = null;
            var selectedObjects = frame.SelectedObjects;
            if (selectedObjects != null)
            {
                foreach (var geoObject in selectedObjects)
                {
                    if (geoObject is Block block && IsPartsList(block))
                    {
                        selectedBlock = block;
                        break;
                    }
                }
            }
            if (selectedBlock != null)
            {
                Edit(frame, selectedBlock);
                return;
            }

            // The project's columns are used when present, otherwise the default columns.
            var columns = frame.Project?.PartsListColumns ??
                PartsListVariables.CreateDefaultColumns();
            var rows = Aggregate(model, columns);
            // The rows are cloned into the data, so edits to them do not change the aggregated
            // list passed to the dialog separately.
            var data = new PartsListData
            {
                Rows = rows.Select(row => row.Clone()).ToList(),
                Columns = columns
            };

            var dialogData = new PartsListDialogData(data, rows);
            if (!frame.UIService.ShowPartsListDialog(dialogData))
            {
                return;
            }

            // Only when the dialog is confirmed does its data go to a new ConstrPartsList action.
            frame.SetAction(new ConstrPartsList(dialogData.Data));
        }

        /// <summary>
        /// 既存の部品表を編集する
        /// </summary>
        public static bool Edit(IFrame frame, Block? block)
        {
            if (frame == null || !IsPartsList(block))
            {
                return false;
            }

            var model = frame.ActiveView?.Model ?? frame.Project?.GetActiveModel();
            if (model == null)
            {
                return false;
            }

            var columns = frame.Project?.PartsListColumns ??
                PartsListVariables.CreateDefaultColumns();
            // The model is aggregated before reading the block. If the stored data cannot be read,
            // the edit fails with false and no dialog is shown.
            var aggregatedRows = Aggregate(model, columns);
            var data = ReadData(block!);
            if (data == null)
            {
                return false;
            }

            // The stored columns are replaced by the project's current columns before merging, so
            // column changes in the project apply on edit.
            RefreshColumnsFromProject(data, frame.Project);

            // Only tables set to synchronize with callouts get merged rows. Otherwise the stored
            // rows are kept as they are, though the aggregated rows still go to the dialog.
            if (data.SynchronizeWithCallouts)
            {
                data.Rows = MergeAggregatedRows(data.Rows, aggregatedRows, data.Columns);
            }

            var dialogData = new PartsListDialogData(data, aggregatedRows);
            if (!frame.UIService.ShowPartsListDialog(dialogData))
            {
                return false;
            }

            // The same block is rewritten in place and the view is redrawn; true is returned only
            // after a confirmed dialog.
            ApplyToBlock(block!, dialogData.Data, model);
            frame.ActiveView?.InvalidateAll();
            return true;
        }

        internal static void RefreshColumnsFromProject(PartsListData data, Project project)
        {
            // Does nothing when either argument is null; otherwise the stored columns are replaced
            // as a whole.
            if (data == null || project == null)
            {
                return;
            }

            data.Columns = project.PartsListColumns;
        }

        private static void AggregateObject(
            IGeoObject? geoObject,
            IDictionary<string, PartsListRow> rows,
            ISet<Block> referencedBlockPath,
            IReadOnlyCollection<string> variables)
        {
            // The order of the checks matters: component data wins over callout handling, which
            // wins over descending into blocks.
            if (geoObject == null)
            {
                return;
            }

            // 直接置いた部品形状は図形1個を1部品として数え、部品番号を行キーにする。
            if (geoObject is Solid || geoObject is BlockRef || geoObject is Block)
            {
                // A Solid, BlockRef or Block with values for the variables counts once and its
                // children are not visited. A component block is one part, not the sum of its
                // contents.
                var ownComponentData = PartsListComponentData.GetEffective(
                    geoObject,
                    variables);
                if (ownComponentData.HasValuesFor(variables))
                {
                    AddComponentRow(geoObject, ownComponentData, rows, variables);
                    return;
                }
            }

            if (geoObject is Dimension callout &&
                callout.DimType == Dimension.EDimType.DimLocation &&
                (callout.LocationSymbolType == Dimension.ELocationSymbolType.Balloon ||
                 callout.LocationSymbolType == Dimension.ELocationSymbolType.Marker))
            {
                var linked = callout.UserData.GetData("RalveLin.PartsList.LinkedComponent") as IGeoObject;
                if (PartsListComponentData.GetEffective(linked, variables).HasValuesFor(variables))
                {
                    // 連携済みの通常指示線は前の分岐で部品として集計しているため二重計上しない。
                    return;
                }

                // 連携のない手動指示線は指示線文字列を1個として集計し、同じ値は行にまとめる。
                var item = (callout.GetDimText(0) ?? string.Empty).Trim();
                // When the text is blank, prefix plus postfix is used; for example, prefix "A" and
                // postfix "-1" give item "A-1". If both are blank, the item is "?".
                if (string.IsNullOrEmpty(item))
                {
                    item = ((callout.GetPrefix(0) ?? string.Empty) + (callout.GetPostfix(0) ?? string.Empty)).Trim();
                }
                if (string.IsNullOrEmpty(item))
                {
                    item = "?";
                }
                // The dictionary's case-insensitive comparer merges callouts whose texts differ
                // only in case.
                if (!rows.TryGetValue(item, out var row))
                {
                    row = new PartsListRow { Item = item, Quantity = 0, IsManual = false };
                    rows[item] = row;
                }
                row.Quantity += 1;
                // Callout attributes fill only empty row values, for canonical names among the
                // configured variables other than Item and Quantity. The first callout that
                // supplies a non-blank value for a variable wins.
                for (var i = 0; i < callout.CalloutAttributeCount; ++i)
                {
                    var name = callout.GetCalloutAttributeName(i);
                    var value = callout.GetCalloutAttributeValue(i);
                    if (string.IsNullOrWhiteSpace(value))
                    {
                        continue;
                    }
                    var variable = PartsListVariables.CanonicalName(name);
                    if (variable == null || !variables.Contains(variable, StringComparer.OrdinalIgnoreCase) ||
                        variable == "Item" ||
                        variable == "Quantity" ||
                        !string.IsNullOrWhiteSpace(row.GetValue(variable)))
                    {
                        continue;
                    }
                    row.SetValue(variable, value);
                }
                return;
            }

            // A block reference without component data is opened. Its block stays on the path only
            // while its children are aggregated.
            if (geoObject is BlockRef blockRef && blockRef.ReferencedBlock != null)
            {
                var childBlock = blockRef.ReferencedBlock;
                if (!referencedBlockPath.Add(childBlock))
                {
                    // Pathごとに再帰防止し、同じ部品を持つ別枝の集計は止めない。
                    return;
                }

                for (var i = 0; i < childBlock.Count; ++i)
                {
                    AggregateObject(childBlock.Item(i), rows, referencedBlockPath, variables);
                }
                // Removing the block after its children lets sibling branches that reference the
                // same block be counted again.
                referencedBlockPath.Remove(childBlock);
                return;
            }

            // A plain Block is walked without the path guard; cycles are caught only where a
            // BlockRef is followed.
            if (geoObject is Block block)
            {
                for (var i = 0; i < block.Count; ++i)
                {
                    AggregateObject(block.Item(i), rows, referencedBlockPath, variables);
                }
            }
        }

        private static void AddComponentRow(
            IGeoObject geoObject,
            PartsListComponentData component,
            IDictionary<string, PartsListRow> rows,
            IEnumerable<string> variables)
        {
            // Rows are keyed by item, so components with the same item share one row and each adds
            // 1 to Quantity.
            var item = GetComponentItem(geoObject, component);
            if (!rows.TryGetValue(item, out var row))
            {
                row = new PartsListRow { Item = item, Quantity = 0, IsManual = false };
                rows[item] = row;
            }

            row.Quantity += 1;

            // Only empty row values are filled, so the first component with a non-blank value
            // wins. For example, two solids with item "12", the first with a blank Material and
            // the second with "Steel", give Quantity 2 and Material "Steel".
            foreach (var variable in variables)
            {
                if (variable == "Item")
                {
                    continue;
                }

                var value = component.GetValue(variable);
                if (!string.IsNullOrWhiteSpace(value) && string.IsNullOrWhiteSpace(row.GetValue(variable)))
                {
                    row.SetValue(variable, value);
                }
            }
        }

        private static string GetComponentItem(
            IGeoObject geoObject,
            PartsListComponentData? component)
        {
            // Priority: Item, then PartNumber, then the solid's name, the block's name or the
            // referenced block's name.
            var partNumber = (component?.Item ?? string.Empty).Trim();
            if (string.IsNullOrEmpty(partNumber))
            {
                partNumber = (component?.PartNumber ?? string.Empty).Trim();
            }
            if (string.IsNullOrEmpty(partNumber))
            {
                partNumber = geoObject is Solid solid
                    ? solid.NameOrEmpty
                    : geoObject is Block block
                        ? block.Name
                        : geoObject is BlockRef blockRef
                            ? blockRef.ReferencedBlock?.Name
                            : null;
            }

            // A null or whitespace-only result becomes "?"; any other name is returned trimmed.
            return string.IsNullOrWhiteSpace(partNumber) ? "?" : partNumber.Trim();
        }

        internal static GeoObjectList CreateTableGeometry(PartsListData data, Model? model)
        {
            // The table starts at the origin: columns run along xAxis and rows along rowDirection,
            // with cell sizes given in paper units.
            data.EnsureValid();

            var result = new GeoObjectList();
            var origin = data.GetOrigin();
            var xAxis = data.GetXAxis();
            var yAxis = data.GetYAxis();

            // Paper size is model-space world-size multiplied by the scale, so
            // divide by the scale to convert fixed paper lengths back to drawing lengths.
            var defaultScale = model?.DefaultScale ?? 1.0;
            // A scale close to zero is treated as 1 so the division below cannot blow up.
            if (Math.Abs(defaultScale) < Precision.eps)
            {
                defaultScale = 1.0;
            }
            // For example, DefaultScale 0.5 gives worldPerPaper 2, so a paper text height of 3.5
            // becomes 7 drawing units.
            var worldPerPaper = 1.0 / Math.Abs(defaultScale);
            // Text height has a floor of 0.1 paper units, and row height is at least 1.4 times the
            // text height. For example, text 3.5 with row 4 gives a row of 4.9.
            var textHeight = Math.Max(0.1, data.PaperTextHeight) * worldPerPaper;
            var rowHeight = Math.Max(data.PaperTextHeight * 1.4, data.PaperRowHeight) * worldPerPaper;
            var columns = PartsListVariables.ActiveColumns(data.Columns);
            var widths = columns.Select(column => column.PaperWidth * worldPerPaper).ToArray();
            var tableWidth = widths.Sum();
            // The row count is the title row (if shown), the header row and the data rows. For
            // example, a title and 3 rows give 5 rows and 6 horizontal lines.
            var headerRows = (data.ShowTitle != false) ? 1 : 0;
            var rowCount = headerRows + 1 + data.Rows.Count;
            var tableHeight = rowCount * rowHeight;
            // BottomUp grows along yAxis; any other direction grows opposite to it, down from the
            // origin.
            var rowDirection = data.GrowthDirection == PartsListGrowthDirection.BottomUp ? yAxis : -yAxis;

            for (var r = 0; r <= rowCount; ++r)
            {
                var y = origin + (r * rowHeight) * rowDirection;
                AddLine(result, y, y + tableWidth * xAxis);
            }

            // The two outer vertical lines span the full height, including the title row.
            AddLine(result, origin, origin + tableHeight * rowDirection);
            AddLine(result, origin + tableWidth * xAxis, origin + tableWidth * xAxis + tableHeight * rowDirection);

            var headerHeight = headerRows * rowHeight;
            var accumulated = 0.0;
            // Inner separators start below the title row so the title spans the whole width. There
            // are widths.Length minus 1 of them, and none when there is only one column.
            for (var c = 0; c < widths.Length - 1; ++c)
            {
                accumulated += widths[c];
                var x = origin + accumulated * xAxis + headerHeight * rowDirection;
                AddLine(result, x, x + (tableHeight - headerHeight) * rowDirection);
            }

            var row = 0;
            // The title is centered in the first row at 1.2 times the text height, falling back to
            // 部品表 when the title is blank.
            if (data.ShowTitle)
            {
                AddText(result, string.IsNullOrWhiteSpace(data.Title) ? "部品表" : data.Title,
                    origin + tableWidth * 0.5 * xAxis + rowHeight * 0.5 * rowDirection, xAxis, yAxis,
                    textHeight * 1.2, Text.LineAlignMode.Center);
                row++;
            }

            var headers = columns.Select(column => column.Header).ToArray();
            // The header row comes next, then one row per data row, with each cell filled by that
            // row's value for the column's variable.
            AddRowText(result, headers, row, origin, xAxis, yAxis, rowDirection, widths, rowHeight, textHeight, true);
            row++;

            foreach (var dataRow in data.Rows)
            {
                var values = columns
                    .Select(column => dataRow.GetValue(column.Variable))
                    .ToArray();
                AddRowText(result, values, row, origin, xAxis, yAxis, rowDirection, widths, rowHeight, textHeight, false);
                row++;
            }
            return result;
        }

        private static void AddRowText(
            GeoObjectList result,
            IReadOnlyList<string> values,
            int row,
            GeoPoint origin,
            GeoVector xAxis,
            GeoVector yAxis,
            GeoVector rowDirection,
            IReadOnlyList<double> widths,
            double rowHeight,
            double textHeight,
            bool header)
        {
            // The header row and the first and last columns are centered in their cells. Other
            // data cells are left-aligned, inset by 0.6 text heights. For example, widths [10, 40,
            // 10] with text height 3 put the middle cell's text at x 11.8. Text sits vertically at
            // the middle of the row.
            var x = 0.0;
            for (var c = 0; c < widths.Count; ++c)
            {
                var width = widths[c];
                var center = header || c == 0 || c == widths.Count - 1;
                var textX = center ? x + width * 0.5 : x + textHeight * 0.6;
                var alignMode = center ? Text.LineAlignMode.Center : Text.LineAlignMode.Left;
                // values must have at least as many entries as widths; both are built from the
                // same active columns.
                AddText(result, values[c] ?? string.Empty,
                    origin + textX * xAxis + (row + 0.5) * rowHeight * rowDirection,
                    xAxis, yAxis, textHeight, alignMode);
                x += width;
            }
        }

        private static void AddLine(GeoObjectList target, GeoPoint start, GeoPoint end)
        {
            // Lines and text take their color from the parent, so the table follows the block's
            // color.
            var line = Line.Construct();
            line.SetTwoPoints(start, end);
            (line as IColorDef)!.ColorDef = ColorDef.CDfromParent;
            target.Add(line);
        }

        private static void AddText(GeoObjectList target, string value, GeoPoint location,
            GeoVector xAxis, GeoVector yAxis, double textHeight, Text.LineAlignMode lineAlignment)
        {
            var text = Text.Construct();
            // Every text uses the MS Gothic font. Its size comes from the axis vectors scaled by
            // the text height, with vertical center alignment.
            text.Set(textHeight * xAxis, textHeight * yAxis, location, "MS Gothic",
                value ?? string.Empty, System.Drawing.FontStyle.Regular,
                Text.AlignMode.Center, lineAlignment);
            (text as IColorDef)!.ColorDef = ColorDef.CDfromParent;
            target.Add(text);
        }

        internal static int CompareRows(PartsListRow left, PartsListRow right)
        {
            // A null row is treated as an empty item. Items that both parse as invariant integers
            // compare numerically, so "2" comes before "10".
            var leftItem = left?.Item ?? string.Empty;
            var rightItem = right?.Item ?? string.Empty;
            var leftIsNumber = long.TryParse(leftItem, NumberStyles.Integer, CultureInfo.InvariantCulture, out var leftNumber);
            var rightIsNumber = long.TryParse(rightItem, NumberStyles.Integer, CultureInfo.InvariantCulture, out var rightNumber);
            if (leftIsNumber && rightIsNumber)
            {
                return leftNumber.CompareTo(rightNumber);
            }
            // An integer item always sorts before a non-integer item.
            if (leftIsNumber)
            {
                return -1;
            }
            if (rightIsNumber)
            {
                return 1;
            }

            // Two non-integer items compare as text in the current culture, ignoring case.
            return StringComparer.CurrentCultureIgnoreCase.Compare(leftItem, rightItem);
        }
    }
}
