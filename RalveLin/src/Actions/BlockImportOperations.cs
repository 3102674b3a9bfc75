/*
 * Copies objects so that every block reference in the copy points at copied block definitions
 * rather than the originals, and adds block definitions to a project under names that don't
 * collide. CloneObject clones an object and then walks the copy through Rebind and
 * CloneDefinition. The definitions map is shared by every call on one instance, so a definition
 * referenced from several places is copied once and the copies stay shared. Register first
 * collects every definition reachable from a root definition or an object list. It then renames
 * and updates the new ones, and adds them only after all are named.
 */
using System;
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Clones imported objects together with the block definitions they reference, and registers block definitions in a project.
    /// </summary>
    internal sealed class BlockImportOperations
    {
        /// <summary>
        /// Maps each source definition to its copy by object identity, so two distinct definitions
        /// with equal names or values still get separate copies.
        /// </summary>
        private readonly Dictionary<Block, Block> definitions = new Dictionary<Block, Block>(ReferenceEqualityComparer.Instance);

        internal IGeoObject CloneObject(IGeoObject source)
        {
            IGeoObject copy = source.Clone();
            Rebind(copy);
            return copy;
        }

        /// <summary>
        /// Returns the copy already made for this source if there is one, so repeated references
        /// share one copy.
        /// </summary>
        private Block CloneDefinition(Block source)
        {
            if (definitions.TryGetValue(source, out Block existing))
                return existing;
            Block copy = (Block)source.Clone();
            // The copy is recorded before its children are rebound, so a reference back to this
            // same definition inside its own children finds the entry and the recursion ends.
            definitions.Add(source, copy);
            Rebind(copy);
            return copy;
        }

        private void Rebind(IGeoObject copy)
        {
            if (copy is BlockRef blockReference)
            {
                // A dynamic reference also carries a source definition, which is copied and shared
                // through the same map.
                blockReference.ReferencedBlock = CloneDefinition(blockReference.ReferencedBlock);
                if (blockReference.DynamicSourceDefinition != null)
                    blockReference.DynamicSourceDefinition = CloneDefinition(blockReference.DynamicSourceDefinition);
            }
            else if (copy is Block block)
            {
                // A plain block is not a definition here; only its children are walked, so
                // references nested inside it are rebound too.
                foreach (IGeoObject child in block.Children)
                    Rebind(child);
            }
        }

        /// <summary>
        /// Tries the requested name, then appends " (2)", " (3)" and so on until neither the
        /// project nor the reserved set has it; a blank request starts from "Block". Example: with
        /// "Door" in the project and "Door (2)" reserved, the result is "Door (3)".
        /// </summary>
        internal static string UniqueName(Project project, string requested, HashSet<string> reserved = null)
        {
            string stem = string.IsNullOrWhiteSpace(requested) ? "Block" : requested;
            string candidate = stem;
            int suffix = 2;
            // A null reserved set makes the null-conditional yield null, which is not true, so
            // only the project is checked.
            while (project.FindBlockDefinition(candidate) != null || reserved?.Contains(candidate) == true)
                candidate = stem + " (" + suffix++ + ")";
            return candidate;
        }

        internal static void RegisterDefinition(Project project, Block definition)
        {
            Register(project, new GeoObjectList(definition), definition);
        }

        internal static void RegisterReferences(Project project, GeoObjectList objects)
        {
            Register(project, objects, null);
        }

        private static void Register(Project project, GeoObjectList objects, Block root)
        {
            List<Block> collected = new List<Block>();
            // One identity set serves both walks, so each object and each definition is handled at
            // most once even in cyclic or shared structures.
            HashSet<IGeoObject> visited = new HashSet<IGeoObject>(ReferenceEqualityComparer.Instance);

            void Definition(Block definition)
            {
                // A null definition is skipped, which covers references without a dynamic source
                // definition.
                if (definition == null || !visited.Add(definition))
                    return;
                // Definitions are collected in discovery order: the root first, then the
                // definitions found depth-first beneath it and beneath the listed objects.
                collected.Add(definition);
                foreach (IGeoObject child in definition.Children)
                    Visit(child);
            }

            void Visit(IGeoObject item)
            {
                if (item == null || !visited.Add(item))
                    return;
                if (item is BlockRef blockReference)
                {
                    Definition(blockReference.ReferencedBlock);
                    Definition(blockReference.DynamicSourceDefinition);
                }
                else if (item is Block block)
                {
                    foreach (IGeoObject child in block.Children)
                        Visit(child);
                }
            }

            if (root != null)
                Definition(root);
            foreach (IGeoObject item in objects)
                Visit(item);

            // Names are compared ignoring case, and names chosen in this batch are reserved
            // because none are in the project yet. The objects of a new definition are pointed at
            // the project's layers and patterns, as those placed in the model are.
            var reserved = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (Block definition in collected)
            {
                // Definitions the project already holds keep their name and are neither renamed
                // nor added again.
                if (!project.SymbolList.Contains(definition))
                {
                    definition.Name = UniqueName(project, definition.Name, reserved);
                    reserved.Add(definition.Name);
                    definition.UpdateAttributes(project);
                }
            }
            // Adding happens in a second pass, once every new definition has its final name and
            // updated attributes.
            foreach (Block definition in collected)
            {
                if (!project.SymbolList.Contains(definition))
                    project.AddBlockDefinition(definition);
            }
        }
    }
}
