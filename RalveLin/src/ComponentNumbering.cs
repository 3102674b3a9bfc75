/*
 * Keeps a per-model index of parts-list item numbers so balloons and newly inserted components
 * reuse the number already used by components with the same description, and new balloons get a
 * free number. The index for a model is built by scanning the model on the first For call. After
 * that it follows the model's add, remove and change events, and the change events of every block
 * definition that a tracked reference uses. Match, NextNumber and BalloonNumber only read the
 * index. CommitBalloon writes item numbers onto components and then synchronizes their linked
 * callouts.
 */
using RalveLin.Actions;
using RalveLin.GeoObject;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;

namespace RalveLin
{
    internal sealed class ComponentNumbering
    {
        /// <summary>
        /// Snapshot of what was counted for one object, so Remove subtracts exactly what AddEntry
        /// added even after the object itself has changed.
        /// </summary>
        sealed class Entry
        {
            public string Name;
            public string Item;
            public PartsListComponentData Own;
            public Block Definition;
        }
        /// <summary>
        /// Components sharing one trimmed description, compared case-sensitively. Items counts how
        /// many carry each item text (case-insensitive), and Unnumbered holds those with no item.
        /// </summary>
        sealed class Group
        {
            public int Count;
            public readonly Dictionary<string, int> Items = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            public readonly HashSet<IGeoObject> Unnumbered = new HashSet<IGeoObject>();
        }

        /// <summary>
        /// Weak table ties one index to each Model without keeping the model alive.
        /// </summary>
        static readonly ConditionalWeakTable<Model, ComponentNumbering> indexes = new ConditionalWeakTable<Model, ComponentNumbering>();
        readonly Model model;
        readonly Dictionary<IGeoObject, Entry> entries = new Dictionary<IGeoObject, Entry>();
        readonly Dictionary<string, Group> names = new Dictionary<string, Group>(StringComparer.Ordinal);
        readonly Dictionary<string, int> usedItems = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// numberCounts and numbers hold the same numeric items; the sorted set makes Max and the
        /// gap search in NextNumber cheap, and AddEntry keeps both in step.
        /// </summary>
        readonly Dictionary<long, int> numberCounts = new Dictionary<long, int>();
        readonly SortedSet<long> numbers = new SortedSet<long>();
        /// <summary>
        /// A definition is subscribed to once, when its first reference is tracked, and
        /// unsubscribed when its last one goes.
        /// </summary>
        readonly Dictionary<Block, HashSet<BlockRef>> definitions = new Dictionary<Block, HashSet<BlockRef>>();
        long metadataReads;

        internal static bool IsComponent(IGeoObject item) => item is BlockRef || item is Solid;
        internal static Model GetModel(IGeoObject item)
        {
            IGeoObjectOwner owner = item?.Owner;
            // Walks up at most 128 owners; yields null when the chain does not end in a Model.
            for (int i = 0; i < 128 && owner is IGeoObject parent; i++) owner = parent.Owner;
            return owner as Model;
        }
        internal static ComponentNumbering For(Model model) => model is null ? null : indexes.GetValue(model, m => new ComponentNumbering(m));

        private ComponentNumbering(Model model)
        {
            this.model = model;
            foreach (IGeoObject item in model) Refresh(item);
            model.GeoObjectAddedEvent += Refresh;
            model.GeoObjectsAddedEvent += items => { foreach (var item in items) Refresh(item); };
            model.GeoObjectRemovedEvent += Remove;
            model.GeoObjectsRemovedEvent += items => { foreach (var item in items) Remove(item); };
            model.GeoObjectDidChangeEvent += Changed;
        }

        /// <summary>
        /// Untracked objects get a full Refresh. A tracked one is skipped only when the change is
        /// not attribute-only, its own data object and referenced block are the same instances, and
        /// it is not a Dimension.
        /// </summary>
        void Changed(IGeoObject item, GeoObjectChange change)
        {
            if (!entries.TryGetValue(item, out var entry)) { Refresh(item); return; }
            if (!change.OnlyAttributeChanged && ReferenceEquals(entry.Own, PartsListComponentData.GetOwn(item)) && ReferenceEquals(entry.Definition, (item as BlockRef)?.ReferencedBlock) && !(item is Dimension)) return;
            Refresh(item);
        }
        void DefinitionChanged(IGeoObject definition, GeoObjectChange change)
        {
            // Copies the set because Refresh can remove the reference from it, or drop the set,
            // during the loop.
            if (definitions.TryGetValue((Block)definition, out var refs)) foreach (var item in refs.ToArray()) Refresh(item);
        }

        /// <summary>
        /// Null or empty keys are ignored, and a key is removed when its count reaches zero, so
        /// Keys lists only values in use.
        /// </summary>
        static void Count(Dictionary<string, int> values, string key, int delta)
        {
            if (string.IsNullOrEmpty(key)) return;
            values.TryGetValue(key, out int old);
            if (old + delta == 0) values.Remove(key); else values[key] = old + delta;
        }
        void AddEntry(IGeoObject item, Entry entry, int delta)
        {
            // Only named components join a description group; dimensions and unnamed components
            // still count toward usedItems and numbers.
            if (IsComponent(item) && entry.Name.Length > 0)
            {
                if (!names.TryGetValue(entry.Name, out var group)) names[entry.Name] = group = new Group();
                group.Count += delta;
                if (entry.Item.Length == 0)
                {
                    if (delta > 0) group.Unnumbered.Add(item); else group.Unnumbered.Remove(item);
                }
                else Count(group.Items, entry.Item, delta);
                if (group.Count == 0) names.Remove(entry.Name);
            }
            Count(usedItems, entry.Item, delta);
            // Numeric parsing means "007" counts as 7 in numbers while usedItems keeps "007".
            if (long.TryParse(entry.Item, NumberStyles.Integer, CultureInfo.InvariantCulture, out long number))
            {
                numberCounts.TryGetValue(number, out int old);
                if (old + delta == 0) { numberCounts.Remove(number); numbers.Remove(number); }
                else { numberCounts[number] = old + delta; numbers.Add(number); }
            }
        }
        void Refresh(IGeoObject item)
        {
            // Objects not owned directly by the model, such as removed ones, are dropped from the
            // index.
            if (item?.Owner != model) { Remove(item); return; }
            if (!IsComponent(item) && !(item is Dimension)) return;
            metadataReads++;
            string name = "", callout = "";
            if (IsComponent(item))
            {
                // Numbering follows the same effective value the balloon uses.
                var data = PartsListComponentData.GetEffective(item);
                name = data.Description?.Trim() ?? "";
                callout = data.Item?.Trim() ?? "";
            }
            else if (item is Dimension dimension && dimension.DimType == Dimension.EDimType.DimLocation &&
                     (dimension.LocationSymbolType == Dimension.ELocationSymbolType.Balloon || dimension.LocationSymbolType == Dimension.ELocationSymbolType.Marker))
                callout = dimension.ExplicitCalloutText.Trim();
            Entry next = new Entry { Name = name, Item = callout, Own = PartsListComponentData.GetOwn(item), Definition = (item as BlockRef)?.ReferencedBlock };
            // With unchanged name, item and definition, only the stored entry is replaced, so the
            // new Own reference is kept without recounting.
            if (entries.TryGetValue(item, out var old) && old.Name == name && old.Item == callout && ReferenceEquals(old.Definition, next.Definition)) { entries[item] = next; return; }
            // The old entry is subtracted before the new one is added, so counts never include
            // both.
            Remove(item); entries[item] = next; AddEntry(item, next, 1);
            if (next.Definition != null)
            {
                if (!definitions.TryGetValue(next.Definition, out var refs)) { definitions[next.Definition] = refs = new HashSet<BlockRef>(); next.Definition.DidChangeEvent += DefinitionChanged; }
                refs.Add((BlockRef)item);
            }
        }
        void Remove(IGeoObject item)
        {
            if (item is null || !entries.Remove(item, out var old)) return;
            AddEntry(item, old, -1);
            if (old.Definition != null && definitions.TryGetValue(old.Definition, out var refs))
            {
                refs.Remove((BlockRef)item);
                if (refs.Count == 0) { definitions.Remove(old.Definition); old.Definition.DidChangeEvent -= DefinitionChanged; }
            }
        }
        internal string Match(string name)
        {
            name = name?.Trim() ?? "";
            // Returns an item only when every numbered component with this description uses the
            // same one: {"3"} gives "3", while {"3","4"} or no numbered member gives null.
            return name.Length > 0 && names.TryGetValue(name, out var group) && group.Items.Count == 1 ? group.Items.Keys.First() : null;
        }
        internal static void MatchUnsetItem(IGeoObject item, PartsListComponentData data, Model model = null)
        {
            // Acts only when neither the given data nor the item's effective data has an item.
            if (!IsComponent(item) || data is null || !string.IsNullOrWhiteSpace(data.Item) || !string.IsNullOrWhiteSpace(PartsListComponentData.GetEffective(item).Item)) return;
            // The matching group may belong to another model, so callers pass the
            // destination model; the item's own model is only a fallback.
            string match = For(model ?? GetModel(item))?.Match(data.Description);
            if (match != null) data.Item = match;
        }
        internal static void PrepareInsertion(Model model, IEnumerable<IGeoObject> items)
        {
            foreach (var item in items)
            {
                if (!IsComponent(item)) continue;
                // Initialize a block reference's name before resolving it, so inserted
                // parts without attributes match the existing numbering.
                if (item is BlockRef namedReference) PartsListComponentData.InitializeBlockReferenceName(namedReference);
                var data = PartsListComponentData.GetEffective(item);
                if (!string.IsNullOrWhiteSpace(data.Item)) continue;
                // Edits a copy of the own data, or fresh data when there is none, and stores it
                // only when a match is found.
                var own = PartsListComponentData.GetOwn(item)?.Clone() ?? new PartsListComponentData();
                string match = ComponentNumbering.For(model)?.Match(data.Description);
                if (match != null) { own.Item = match; PartsListComponentData.Set(item, own); }
            }
        }
        /// <summary>
        /// Sequential gives one past the largest numeric item, so numbers {1,2,5} give "6".
        /// Alphabetic asks ConstrDimensionCallout for the next value. If the result is empty or
        /// already used, the smallest missing positive integer is used instead: "3" for {1,2,5}.
        /// </summary>
        internal string NextNumber(Dimension.ECalloutSequenceType sequence, string configured)
        {
            configured = configured?.Trim() ?? "";
            if (sequence == Dimension.ECalloutSequenceType.Sequential && numbers.Count > 0 && numbers.Max < long.MaxValue) configured = (numbers.Max + 1).ToString(CultureInfo.InvariantCulture);
            else if (sequence == Dimension.ECalloutSequenceType.Alphabetic) configured = ConstrDimensionCallout.GetNextAvailableValue(usedItems.Keys, sequence, configured);
            if (configured.Length > 0 && !usedItems.ContainsKey(configured)) return configured;
            long value = 1;
            while (numbers.Contains(value)) value++;
            return value.ToString(CultureInfo.InvariantCulture);
        }
        internal string BalloonNumber(IGeoObject item, Dimension.ECalloutSequenceType sequence, string configured)
        {
            var data = PartsListComponentData.GetEffective(item);
            if (!string.IsNullOrWhiteSpace(data.Item)) return data.Item;
            // A block reference without a description is matched under its default name.
            string name = string.IsNullOrWhiteSpace(data.Description) && item is BlockRef reference ? PartsListComponentData.DefaultBlockReferenceName(reference) : data.Description;
            return Match(name) ?? NextNumber(sequence, configured);
        }
        internal void CommitBalloon(IGeoObject item, Dimension dimension, string configured)
        {
            if (!IsComponent(item) || item.Owner != model) return;
            if (item is BlockRef reference) PartsListComponentData.InitializeBlockReferenceName(reference);
            string number = BalloonNumber(item, dimension.CalloutSequenceType, configured);
            string name = PartsListComponentData.GetEffective(item).Description?.Trim() ?? "";
            var changed = new HashSet<IGeoObject> { item };
            // Unnumbered components with the same description get the number too, but only if the
            // group has no item yet or its only item is this number.
            if (name.Length > 0 && names.TryGetValue(name, out var group) && (group.Items.Count == 0 || (group.Items.Count == 1 && group.Items.ContainsKey(number)))) changed.UnionWith(group.Unnumbered);
            var items = new HashSet<IGeoObject>();
            foreach (var candidate in changed)
            {
                // Candidates that already show an effective item keep it.
                if (!string.IsNullOrWhiteSpace(PartsListComponentData.GetEffective(candidate).Item)) continue;
                var own = PartsListComponentData.GetOwn(candidate)?.Clone() ?? new PartsListComponentData(); own.Item = number; PartsListComponentData.Set(candidate, own); items.Add(candidate);
            }
            // Linked callouts of every newly numbered component are updated first, then the
            // balloon's own dimension, using the project's columns or default columns.
            PartsListOperations.SynchronizeLinkedCalloutsForComponents(model.OwnerProject, items);
            PartsListOperations.SynchronizeLinkedCallout(dimension, item, PartsListVariables.GetComponentVariables(model.OwnerProject?.PartsListColumns ?? PartsListVariables.CreateDefaultColumns()));
        }
    }
}
