/*
 * Carries dynamic-block data between ACadSharp block records and RalveLin blocks. Attach uses
 * reflection to snapshot each evaluation-graph node's expression into plain dictionaries. It then
 * patches lookup columns from the block record's extended data and stores the JSON under the
 * "CyneVia.DynamicBlock.v1" user-data key of the target block. RestoreNameOnlyReference reads JSON
 * under that same key from a reference's dynamic source definition. Only if every check passes
 * does it point the reference back at that definition and record the chosen lookup names as the
 * reference's dynamic state.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text.Json;
using ACadSharp;
using ACadSharp.Entities;
using ACadSharp.Objects;
using ACadSharp.Objects.Evaluations;
using ACadSharp.Tables;
using ACadSharp.XData;
using RalveLin.GeoObject;
using Block = RalveLin.GeoObject.Block;

namespace RalveLin.DXF
{
    internal static class AcadSharpDynamicBlocks
    {
        /// <summary>
        /// Application name of the block-record extended data that lists lookup columns to mark as
        /// not matching by name; read by RestoreLookupNameMatching.
        /// </summary>
        internal const string LookupNameMatchApp =
            "IXVITO_LOOKUP_NAME_MATCH";

        /// <summary>
        /// Every failed check returns with target untouched; the three assignments at the end run
        /// only after each parameter's stored choice has been read and validated.
        /// </summary>
        internal static void RestoreNameOnlyReference(
            Insert source,
            BlockRef target)
        {
            Block sourceDefinition = target.DynamicSourceDefinition;
            string json = sourceDefinition?.UserData[
                "CyneVia.DynamicBlock.v1"] as string;
            if (json == null) return;
            // Stops when the source graph holds any node whose expression type name ends in Action
            // other than BlockLookupAction, so only lookup-only blocks go further.
            if (source.Block.Source.EvaluationGraph.Nodes
                .Any(n => n.Expression?.GetType().Name.EndsWith("Action") == true
                    && n.Expression.GetType().Name != "BlockLookupAction"))
                return;
            var definition = new DynamicBlockDefinition(sourceDefinition, json);
            if (definition.UnsupportedReason != null) return;
            // Values are built from an empty property map; an empty list ends the method, and so
            // does any value that is not a name-only lookup.
            var allValues = definition.Values(
                new Dictionary<string, string>());
            if (allValues.Count == 0 || allValues.Any(
                    v => !definition.IsNameOnlyLookup(v))) return;
            // Accepts the marker whether the reader produced it as int or long.
            static bool Signature(object value, long expected) =>
                (value is int i && i == expected) ||
                (value is long l && l == expected);
            // The stored definition and the currently referenced block must share a base point
            // within 1e-8.
            if ((sourceDefinition.RefPoint -
                    target.ReferencedBlock.RefPoint).Length > 1e-8)
                return;

            // Per-parameter data sits three dictionaries deep in the insert's extension
            // dictionary; a missing level at any depth ends the method.
            CadDictionary root = source.XDictionary?.GetEntry<CadDictionary>(
                "AcDbBlockRepresentation")?.GetEntry<CadDictionary>(
                "AppDataCache")?.GetEntry<CadDictionary>(
                "ACAD_ENHANCEDBLOCKDATA");
            if (root == null) return;
            var rawProperties = new Dictionary<string, string>();
            foreach (DynamicBlockValue value in allValues)
            {
                // Each parameter's XRecord is keyed by its id written in invariant decimal form.
                XRecord data = root.GetEntry<XRecord>(
                    DynamicBlockDefinition.Id(value.Parameter)
                        .ToString(CultureInfo.InvariantCulture));
                // Leading 280 entries are skipped; what remains must have at least six entries and
                // open with two 1071 records carrying the expected markers.
                var entries = data?.Entries.SkipWhile(
                    e => e.Code == 280).ToArray();
                if (entries == null || entries.Length < 6 ||
                    entries[0].Code != 1071 ||
                    !Signature(entries[0].Value, 0x11BE5FF) ||
                    entries[1].Code != 1071 ||
                    !Signature(entries[1].Value, 0x182519B))
                    return;
                // The first code-1 string is the chosen name and must be among the parameter's
                // choices; one unknown choice aborts the whole restore.
                string choice = entries.FirstOrDefault(
                    e => e.Code == 1)?.Value as string;
                if (choice == null || !value.Choices.Contains(choice)) return;
                rawProperties[value.Key] = choice;
            }
            target.ReferencedBlock = sourceDefinition;
            target.DynamicSourceDefinition = null;
            // State is stored as a JSON object mapping each value's key to its chosen name.
            target.DynamicBlockState = JsonSerializer.Serialize(rawProperties);
        }

        /// <summary>
        /// A null or empty graph leaves target unchanged.
        /// </summary>
        internal static void Attach(
            BlockRecord source,
            Block target,
            Dictionary<ulong, int> entityMap)
        {
            EvaluationGraph graph = source.EvaluationGraph;
            if (graph == null || !graph.Nodes.Any()) return;
            // Nodes without an expression become null, so array positions still follow graph
            // order.
            Dictionary<string, object>[] nodes = graph.Nodes.Select(
                static n => n.Expression == null
                    ? null
                    : CaptureExpression(n.Expression)).ToArray();
            RestoreLookupNameMatching(source, nodes);
            // entityMap keys are written as decimal strings.
            target.UserData["CyneVia.DynamicBlock.v1"] = JsonSerializer.Serialize(
                new { version = 1, nodes, map = entityMap.ToDictionary(
                    p => p.Key.ToString(), p => p.Value) });
        }

        private static void RestoreLookupNameMatching(
            BlockRecord source,
            Dictionary<string, object>[] nodes)
        {
            // Runs only when the block record has this app's extended data and its first record is
            // a 16-bit integer equal to 1.
            if (!source.ExtendedData.TryGet(
                    LookupNameMatchApp, out var metadata) ||
                !(metadata.Records.FirstOrDefault()
                    is ExtendedDataInteger16 ordinal) || ordinal.Value != 1)
                return;
            foreach (string item in metadata.Records.Skip(1)
                .OfType<ExtendedDataString>().Select(static r => r.Value))
            {
                // Each later string record reads actionId:index:nodeId; e.g. "4:2:17" targets
                // column 2 of the lookup action whose Id is 4, and only if that column's NodeId is
                // 17. Malformed or non-matching entries are skipped.
                string[] parts = item.Split(':');
                if (parts.Length != 3 ||
                    !int.TryParse(parts[0], out int actionId) ||
                    !int.TryParse(parts[1], out int index) ||
                    !int.TryParse(parts[2], out int nodeId))
                    continue;
                Dictionary<string, object> action = nodes.FirstOrDefault(n =>
                    n != null && (string)n["Kind"] == "BlockLookupAction" &&
                    Convert.ToInt32(n["Id"]) == actionId);
                // Columns flagged as lookup properties are left alone.
                if (action?["Columns"] is not object[] columns ||
                    index < 0 || index >= columns.Length ||
                    columns[index] is not Dictionary<string, object> column ||
                    Convert.ToInt32(column["NodeId"]) != nodeId ||
                    Convert.ToBoolean(column["IsLookupProperty"]))
                    continue;
                // Stored as the string "False", not a boolean.
                column["EditorMatchName"] = "False";
            }
        }

        /// <summary>
        /// Records the runtime type name under Kind, then every public non-indexed property not
        /// excluded by Skip, captured starting at depth 0.
        /// </summary>
        private static Dictionary<string, object> CaptureExpression(
            object expression)
        {
            var result = new Dictionary<string, object>
            {
                ["Kind"] = expression.GetType().Name
            };
            foreach (PropertyInfo property in expression.GetType().GetProperties())
            {
                if (Skip(property.Name) || property.GetIndexParameters().Length > 0)
                    continue;
                result[property.Name] = Capture(property.GetValue(expression), 0);
            }
            return result;
        }

        /// <summary>
        /// Owner, document, reactor, extension-data and evaluated-value properties are excluded
        /// from every captured level.
        /// </summary>
        private static bool Skip(string name) =>
            name is "Document" or "Owner" or "Reactors" or
                "XDictionary" or "ExtendedData" or "EvaluatedValue";

        private static object Capture(object value, int depth)
        {
            // Anything nested deeper than 8 levels is written as null, which also ends cycles.
            if (value == null || depth > 8) return null;
            Type type = value.GetType();
            // Strings are tested before IEnumerable so they stay scalar instead of becoming
            // character arrays.
            if (value is string || type.IsPrimitive || value is decimal)
                return value;
            // Enums are written as their integer value.
            if (type.IsEnum) return Convert.ToInt32(value);
            // CAD objects are reduced to their handle text rather than walked.
            if (value is CadObject cadObject)
                return new Dictionary<string, object>
                {
                    ["Handle"] = cadObject.Handle.ToString()
                };
            if (value is IEnumerable enumerable)
                return enumerable.Cast<object>()
                    .Select(v => Capture(v, depth + 1)).ToArray();

            var result = new Dictionary<string, object>();
            foreach (PropertyInfo property in type.GetProperties())
            {
                if (Skip(property.Name) ||
                    property.GetIndexParameters().Length > 0) continue;
                result[property.Name] = Capture(property.GetValue(value),
                    depth + 1);
            }
            return result;
        }
    }
}
