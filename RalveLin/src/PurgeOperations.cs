/*
 * Finds block and attribute definitions in a project that nothing uses, and deletes the ones a
 * caller picks from that report. GetUnusedItems first collects every block reachable through
 * BlockRef objects in the models. It then builds a protected set of attributes from model objects,
 * the current entry of each list, the layer from EnsureZeroLayer and the reachable blocks. That
 * set is widened by following attribute-typed properties through reflection, and everything
 * outside it is reported. RemoveUnused repeats the check against the project as it is at call
 * time, with protection computed from what the caller did not select. Every set compares by object
 * reference, so two distinct definitions never count as one, even when they share a name or
 * compare equal.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// Describes an unused definition that can be removed by PURGE.
    /// </summary>
    public sealed class PurgeItem
    {
        /// <summary>
        /// Name is stored as an empty string when null, so the Name property never returns null.
        /// </summary>
        internal PurgeItem(PurgeItemKind kind, string name, object definition)
        {
            Kind = kind;
            Name = name ?? string.Empty;
            Definition = definition;
        }

        /// <summary>
        /// Gets the display/category kind for the unused definition.
        /// </summary>
        public PurgeItemKind Kind { get; }

        /// <summary>
        /// Gets the display name for the unused definition.
        /// </summary>
        public string Name { get; }

        /// <summary>
        /// Holds the actual Block or INamedAttribute object. RemoveUnused matches on this
        /// reference, never on Name, so an item can only remove the exact object it was created
        /// for.
        /// </summary>
        internal object Definition { get; }
    }

    /// <summary>
    /// Summarizes the result of removing purgeable definitions.
    /// </summary>
    public sealed class PurgeResult
    {
        /// <summary>
        /// A selected definition whose type matches none of the purge kinds is counted in neither
        /// total.
        /// </summary>
        internal PurgeResult(int removedCount, int skippedCount)
        {
            RemovedCount = removedCount;
            SkippedCount = skippedCount;
        }

        /// <summary>
        /// Gets the number of definitions removed.
        /// </summary>
        public int RemovedCount { get; }

        /// <summary>
        /// Gets the number of requested definitions skipped because they were invalid or still used.
        /// </summary>
        public int SkippedCount { get; }
    }

    /// <summary>
    /// Implements AutoCAD-style purgeable block and attribute cleanup for IxviTo projects.
    /// </summary>
    public static class PurgeOperations
    {
        /// <summary>
        /// Gets unused block and attribute definitions.
        /// A block is unused when it is not referenced by any
        /// BlockRef reachable from a model. Attributes are protected transitively from
        /// model objects, current attributes, and attributes owned by protected definitions.
        /// </summary>
        public static IReadOnlyList<PurgeItem> GetUnusedItems(Project project)
        {
            if (project == null)
            {
                throw new ArgumentNullException(nameof(project));
            }

            // Blocks are resolved before attributes because the attributes used by objects inside
            // reachable blocks must also be protected.
            HashSet<Block> reachableBlocks = GetModelReachableBlocks(project);
            HashSet<INamedAttribute> protectedAttributes = GetModelAttributeClosure(project, reachableBlocks);
            List<PurgeItem> result = new List<PurgeItem>();

            foreach (IGeoObject symbol in project.SymbolList)
            {
                if (symbol is Block block && !reachableBlocks.Contains(block))
                {
                    result.Add(new PurgeItem(PurgeItemKind.Block, block.Name, block));
                }
            }

            foreach (AttributeListInfo info in GetAttributeLists(project))
            {
                // A list with fewer than two entries reports nothing, so a list holding a single
                // unused entry is never emptied.
                if (info.List == null || info.List.Count < 2)
                {
                    continue;
                }

                INamedAttribute current = info.List.Current;
                for (int index = 0; index < info.List.Count; index++)
                {
                    INamedAttribute attribute = info.List.Item(index);
                    // The current entry is never reported, whether or not any object uses it. The
                    // test is by reference, so a different entry with the same name can still be
                    // reported.
                    if (attribute == null || ReferenceEquals(attribute, current) || protectedAttributes.Contains(attribute))
                    {
                        continue;
                    }

                    result.Add(new PurgeItem(info.Kind, attribute.Name, attribute));
                }
            }

            // Orders by the enum value of Kind, then by name ignoring case under the current
            // culture. Within one kind, "b" and "A" come out as "A", "b".
            result.Sort(delegate(PurgeItem first, PurgeItem second) {
                int compare = first.Kind.CompareTo(second.Kind);
                return compare == 0
                    ? string.Compare(first.Name, second.Name, StringComparison.CurrentCultureIgnoreCase)
                    : compare;
            });
            return result;
        }

        /// <summary>
        /// Removes selected unused definitions, revalidating each item against the current project state.
        /// Selected but still-used definitions are skipped.
        /// </summary>
        public static PurgeResult RemoveUnused(Project project, IEnumerable<PurgeItem> selectedItems)
        {
            if (project == null)
            {
                throw new ArgumentNullException(nameof(project));
            }

            if (selectedItems == null)
            {
                return new PurgeResult(0, 0);
            }

            // A reference-keyed set merges duplicate items for the same definition, so each is
            // handled and counted once. Items with a null Definition are dropped.
            HashSet<object> selected = new HashSet<object>(ReferenceComparer<object>.Instance);
            foreach (PurgeItem item in selectedItems)
            {
                if (item?.Definition != null)
                {
                    selected.Add(item.Definition);
                }
            }

            if (selected.Count == 0)
            {
                return new PurgeResult(0, 0);
            }

            // Protection is computed once, before any removal. A selected block left out of this
            // set contributes no attributes, so attributes used only by such blocks can be purged
            // in the same call. A selected block that turns out to be protected still protects its
            // attributes.
            HashSet<Block> protectedBlocks = GetBlocksProtectedFromSelection(project, selected);
            // Any list entry the caller did not select is protected, together with everything it
            // depends on. An attribute still needed by a kept definition is therefore skipped, not
            // removed.
            HashSet<INamedAttribute> protectedByOtherDefinitions = GetAttributesProtectedFromSelection(project, selected, protectedBlocks);
            int removed = 0;
            int skipped = 0;

            // The kinds are processed in this fixed sequence, so every block is removed before any
            // attribute. Each definition is acted on only in the pass whose kind its type matches.
            PurgeItemKind[] removalOrder = new PurgeItemKind[] {
                PurgeItemKind.Block,
                PurgeItemKind.Style,
                PurgeItemKind.DimensionStyle,
                PurgeItemKind.HatchStyle,
                PurgeItemKind.Layer,
                PurgeItemKind.Color,
                PurgeItemKind.LinePattern,
                PurgeItemKind.LineWidth
            };

            foreach (PurgeItemKind kind in removalOrder)
            {
                foreach (object definition in selected)
                {
                    if (!MatchesKind(kind, definition))
                    {
                        continue;
                    }

                    if (definition is Block block)
                    {
                        // A block must still be in SymbolList and must not be protected. For
                        // example, a selected block A that is referenced by an unselected block B
                        // is in protectedBlocks, so A is skipped.
                        if (project.SymbolList.Contains(block) && !protectedBlocks.Contains(block))
                        {
                            project.RemoveBlockDefinition(block);
                            removed++;
                        }
                        else
                        {
                            skipped++;
                        }

                        continue;
                    }

                    // Protected attributes are skipped here, before their list is even looked up.
                    if (!(definition is INamedAttribute attribute) || protectedByOtherDefinitions.Contains(attribute))
                    {
                        skipped++;
                        continue;
                    }

                    // The list is fetched again and the rules of GetUnusedItems are checked
                    // against the live list: at least two entries, not the current entry, and
                    // still present by reference. With entries C (current), X and Y, selecting X
                    // and Y removes X (three entries become two), then Y, leaving only C.
                    AttributeListInfo info = FindList(project, kind);
                    if (info == null || info.List.Count < 2 || ReferenceEquals(info.List.Current, attribute) || !ContainsReference(info.List, attribute))
                    {
                        skipped++;
                        continue;
                    }

                    RemoveAttribute(project, kind, attribute);
                    // Success is judged by whether the reference is gone from the list afterward,
                    // not by what the remove call does. An entry still present counts as skipped.
                    if (ContainsReference(info.List, attribute))
                    {
                        skipped++;
                    }
                    else
                    {
                        removed++;
                    }
                }
            }

            if (removed > 0)
            {
                // The project is marked modified only when at least one definition was actually
                // removed.
                project.IsModified = true;
            }

            return new PurgeResult(removed, skipped);
        }

        /// <summary>
        /// Builds a fresh pairing of each attribute kind with the project's current list on every
        /// call. Blocks are not included, so looking up the Block kind finds nothing.
        /// </summary>
        private static List<AttributeListInfo> GetAttributeLists(Project project)
        {
            return new List<AttributeListInfo>
            {
                new AttributeListInfo(PurgeItemKind.Layer, project.LayerList),
                new AttributeListInfo(PurgeItemKind.Color, project.ColorList),
                new AttributeListInfo(PurgeItemKind.LinePattern, project.LinePatternList),
                new AttributeListInfo(PurgeItemKind.LineWidth, project.LineWidthList),
                new AttributeListInfo(PurgeItemKind.HatchStyle, project.HatchStyleList),
                new AttributeListInfo(PurgeItemKind.DimensionStyle, project.DimensionStyleList),
                new AttributeListInfo(PurgeItemKind.Style, project.StyleList)
            };
        }

        /// <summary>
        /// A linear search over the seven lists. It returns null for any kind without an attribute
        /// list, such as Block.
        /// </summary>
        private static AttributeListInfo FindList(Project project, PurgeItemKind kind)
        {
            foreach (AttributeListInfo info in GetAttributeLists(project))
            {
                if (info.Kind == kind)
                {
                    return info;
                }
            }

            return null;
        }

        private static HashSet<Block> GetModelReachableBlocks(Project project)
        {
            HashSet<Block> blocks = new HashSet<Block>(ReferenceComparer<Block>.Instance);
            // Walks the top-level objects of every model. CollectReferencedBlocks descends into
            // their children and into the blocks they reference.
            foreach (Model model in project)
            {
                foreach (IGeoObject geoObject in model)
                {
                    CollectReferencedBlocks(geoObject, blocks);
                }
            }

            return blocks;
        }

        private static HashSet<Block> GetBlocksProtectedFromSelection(Project project, HashSet<object> selected)
        {
            // Starts from the blocks the models reach, then adds every unselected block together
            // with whatever it references. If unselected B references C, then B and C are both
            // protected, and a selection of C is skipped.
            HashSet<Block> blocks = GetModelReachableBlocks(project);
            foreach (IGeoObject symbol in project.SymbolList)
            {
                if (symbol is Block block && !selected.Contains(block))
                {
                    CollectBlockAndReferences(block, blocks);
                }
            }

            return blocks;
        }

        private static void CollectReferencedBlocks(IGeoObject geoObject, HashSet<Block> blocks)
        {
            if (geoObject == null)
            {
                return;
            }

            // The referenced block is collected, and the BlockRef's own children are still walked
            // afterward.
            if (geoObject is BlockRef reference)
            {
                CollectBlockAndReferences(reference.ReferencedBlock, blocks);
            }

            for (int index = 0; index < geoObject.NumChildren; index++)
            {
                CollectReferencedBlocks(geoObject.Child(index), blocks);
            }
        }

        private static void CollectBlockAndReferences(Block block, HashSet<Block> blocks)
        {
            // When Add returns false the block was already visited, so recursion stops there. This
            // also ends cycles of blocks that reference each other, and a null referenced block is
            // ignored.
            if (block == null || !blocks.Add(block))
            {
                return;
            }

            for (int index = 0; index < block.NumChildren; index++)
            {
                CollectReferencedBlocks(block.Child(index), blocks);
            }
        }

        /// <summary>
        /// Produces the attribute set that GetUnusedItems treats as in use. Anything in a list with
        /// two or more entries that is outside this set gets reported.
        /// </summary>
        private static HashSet<INamedAttribute> GetModelAttributeClosure(Project project, HashSet<Block> reachableBlocks)
        {
            HashSet<INamedAttribute> attributes = NewAttributeSet();
            CollectModelAttributes(project, attributes);
            AddCurrentAttributes(project, attributes);

            foreach (Block block in reachableBlocks)
            {
                AddObjectAttributes(block, attributes);
            }

            ExpandAttributeDependencies(attributes);
            return attributes;
        }

        private static HashSet<INamedAttribute> GetAttributesProtectedFromSelection(Project project, HashSet<object> selected, HashSet<Block> protectedBlocks)
        {
            HashSet<INamedAttribute> attributes = NewAttributeSet();
            CollectModelAttributes(project, attributes);
            AddCurrentAttributes(project, attributes);

            foreach (Block block in protectedBlocks)
            {
                AddObjectAttributes(block, attributes);
            }

            // Here, unlike the report, every unselected entry is protected, so that the
            // dependencies of kept attributes survive the purge.
            foreach (AttributeListInfo info in GetAttributeLists(project))
            {
                for (int index = 0; index < info.List.Count; index++)
                {
                    INamedAttribute attribute = info.List.Item(index);
                    if (attribute != null && !selected.Contains(attribute))
                    {
                        attributes.Add(attribute);
                    }
                }
            }

            ExpandAttributeDependencies(attributes);
            return attributes;
        }

        private static HashSet<INamedAttribute> NewAttributeSet()
        {
            return new HashSet<INamedAttribute>(ReferenceComparer<INamedAttribute>.Instance);
        }

        private static void CollectModelAttributes(Project project, HashSet<INamedAttribute> attributes)
        {
            foreach (Model model in project)
            {
                foreach (IGeoObject geoObject in model)
                {
                    AddObjectAttributes(geoObject, attributes);
                }
            }
        }

        /// <summary>
        /// Children are visited before the object's own attributes. A null Attributes array and
        /// null entries in it add nothing.
        /// </summary>
        private static void AddObjectAttributes(IGeoObject geoObject, HashSet<INamedAttribute> attributes)
        {
            if (geoObject == null)
            {
                return;
            }

            for (int index = 0; index < geoObject.NumChildren; index++)
            {
                AddObjectAttributes(geoObject.Child(index), attributes);
            }

            INamedAttribute[] objectAttributes = geoObject.Attributes;
            if (objectAttributes == null)
            {
                return;
            }

            foreach (INamedAttribute attribute in objectAttributes)
            {
                if (attribute != null)
                {
                    attributes.Add(attribute);
                }
            }
        }

        private static void AddCurrentAttributes(Project project, HashSet<INamedAttribute> attributes)
        {
            // The layer returned by EnsureZeroLayer is always protected, in both the report and
            // the removal.
            attributes.Add(project.LayerList.EnsureZeroLayer());

            foreach (AttributeListInfo info in GetAttributeLists(project))
            {
                if (info.List?.Current != null)
                {
                    attributes.Add(info.List.Current);
                }
            }
        }

        private static void ExpandAttributeDependencies(HashSet<INamedAttribute> attributes)
        {
            // A breadth-first walk over the set. Only newly added dependencies are queued, so
            // chains are followed to their end and cycles stop. If A exposes B and B exposes C,
            // all three end up protected.
            Queue<INamedAttribute> pending = new Queue<INamedAttribute>(attributes);
            while (pending.Count > 0)
            {
                INamedAttribute owner = pending.Dequeue();
                PropertyInfo[] properties = owner.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public);
                foreach (PropertyInfo property in properties)
                {
                    // Only readable, non-indexed public properties whose declared type is an
                    // INamedAttribute are followed. An attribute held behind a property declared
                    // as object is not found.
                    if (!property.CanRead ||
                        property.GetIndexParameters().Length > 0 ||
                        !typeof(INamedAttribute).IsAssignableFrom(property.PropertyType))
                    {
                        continue;
                    }

                    INamedAttribute dependency;
                    try
                    {
                        dependency = property.GetValue(owner, null) as INamedAttribute;
                    }
                    catch
                    {
                        // A getter that throws is ignored, and the walk continues with the next
                        // property.
                        continue;
                    }

                    if (dependency != null && attributes.Add(dependency))
                    {
                        pending.Enqueue(dependency);
                    }
                }
            }
        }

        /// <summary>
        /// Matches by reference only, so a different entry with an equal name or value is not a
        /// match.
        /// </summary>
        private static bool ContainsReference(IAttributeList list, INamedAttribute attribute)
        {
            for (int index = 0; index < list.Count; index++)
            {
                if (ReferenceEquals(list.Item(index), attribute))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Returns the position of the first entry that is this exact object, or -1 when there is
        /// none.
        /// </summary>
        private static int IndexOfReference(IAttributeList list, INamedAttribute attribute)
        {
            for (int index = 0; index < list.Count; index++)
            {
                if (ReferenceEquals(list.Item(index), attribute))
                {
                    return index;
                }
            }

            return -1;
        }

        /// <summary>
        /// Maps each kind to its concrete definition type. An unknown kind matches nothing, so a
        /// definition of that kind is never removed or counted.
        /// </summary>
        private static bool MatchesKind(PurgeItemKind kind, object definition)
        {
            switch (kind)
            {
                case PurgeItemKind.Block:
                    return definition is Block;
                case PurgeItemKind.Layer:
                    return definition is RalveLin.Attribute.Layer;
                case PurgeItemKind.Color:
                    return definition is ColorDef;
                case PurgeItemKind.LinePattern:
                    return definition is LinePattern;
                case PurgeItemKind.LineWidth:
                    return definition is LineWidth;
                case PurgeItemKind.HatchStyle:
                    return definition is HatchStyle;
                case PurgeItemKind.DimensionStyle:
                    return definition is DimensionStyle;
                case PurgeItemKind.Style:
                    return definition is RalveLin.Attribute.Style;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Removes through each list's own Remove method. Block has no case, so passing that kind
        /// does nothing.
        /// </summary>
        private static void RemoveAttribute(Project project, PurgeItemKind kind, INamedAttribute attribute)
        {
            switch (kind)
            {
                case PurgeItemKind.Layer:
                    project.LayerList.Remove((RalveLin.Attribute.Layer)attribute);
                    break;
                case PurgeItemKind.Color:
                    // Colors are removed by position, located by reference so that a same-named
                    // color elsewhere in the list is left in place.
                    int colorIndex = IndexOfReference(project.ColorList, attribute);
                    // A missing color yields index -1, and the list is then left unchanged.
                    if (colorIndex >= 0 && colorIndex < project.ColorList.Count)
                    {
                        project.ColorList.RemoveAt(colorIndex);
                    }
                    break;
                case PurgeItemKind.LinePattern:
                    project.LinePatternList.Remove((LinePattern)attribute);
                    break;
                case PurgeItemKind.LineWidth:
                    project.LineWidthList.Remove((LineWidth)attribute);
                    break;
                case PurgeItemKind.HatchStyle:
                    project.HatchStyleList.Remove((HatchStyle)attribute);
                    break;
                case PurgeItemKind.DimensionStyle:
                    project.DimensionStyleList.Remove((DimensionStyle)attribute);
                    break;
                case PurgeItemKind.Style:
                    project.StyleList.Remove((RalveLin.Attribute.Style)attribute);
                    break;
            }
        }

        /// <summary>
        /// Pairs a purge kind with the project list that holds definitions of that kind.
        /// </summary>
        private sealed class AttributeListInfo
        {
            internal AttributeListInfo(PurgeItemKind kind, IAttributeList list)
            {
                Kind = kind;
                List = list;
            }

            internal PurgeItemKind Kind { get; }
            internal IAttributeList List { get; }
        }

        /// <summary>
        /// Makes the hash sets compare by identity. RuntimeHelpers.GetHashCode ignores any
        /// GetHashCode override, which keeps it consistent with ReferenceEquals. One shared
        /// instance exists per type argument.
        /// </summary>
        private sealed class ReferenceComparer<T> : IEqualityComparer<T>
            where T : class
        {
            internal static readonly ReferenceComparer<T> Instance = new ReferenceComparer<T>();

            public bool Equals(T x, T y)
            {
                return ReferenceEquals(x, y);
            }

            public int GetHashCode(T obj)
            {
                return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj);
            }
        }
    }
}
