using System;
using System.Collections.Generic;
using System.Linq;

using RalveLin.Attribute;
using RalveLin.Shapes;

namespace RalveLin
{
    /// <summary>
    /// A paper sheet of a project: its size, the objects drawn on the paper (PaperModel) and the
    /// patches, each showing a model through a projection inside an area of the paper.
    /// </summary>
    [Serializable]
    public partial class Layout
    {
        internal Project project;
        private readonly List<LayoutPatch> patches = new List<LayoutPatch>();

        public Layout(Project project)
        {
            this.project = project;
            // the paper's objects belong to the project: their changes are its undo steps
            PaperModel = new Model { OwnerProject = project };
            PaperWidth = 297.0;
            PaperHeight = 210.0;
        }

        public string Name { get; set; }

        public double PaperWidth { get; set; }

        public double PaperHeight { get; set; }

        /// <summary>
        /// The objects drawn directly on the paper (frame, annotations, dimensions).
        /// </summary>
        public Model PaperModel { get; }

        public int PatchCount
        {
            get { return patches.Count; }
        }

        public LayoutPatch[] Patches
        {
            get { return patches.ToArray(); }
        }

        /// <summary>
        /// Adds a patch that shows the model with the projection inside the area of the paper.
        /// </summary>
        public LayoutPatch AddPatchAndGet(Model model, Projection projection, Border area, LayoutView view)
        {
            LayoutPatch patch = new LayoutPatch(model, projection, area);
            patches.Add(patch);
            patch.Connect(this, project, view);
            return patch;
        }

        public void AddPatch(Model model, Projection projection, Border area)
        {
            AddPatchAndGet(model, projection, area, null);
        }

        public void AddExistingPatch(LayoutPatch patch, LayoutView view)
        {
            if (patch == null || patches.Contains(patch)) return;
            patches.Add(patch);
            patch.Connect(this, project, view);
        }

        public void RemovePatch(LayoutPatch patch)
        {
            if (patches.Remove(patch)) patch.Disconnect(project);
        }

        public bool ContainsPatch(LayoutPatch patch)
        {
            return patches.Contains(patch);
        }

        /// <summary>
        /// Replaces all patches by the given ones (an earlier state of the layout).
        /// </summary>
        public void RestorePatches(LayoutPatch[] toRestore, LayoutView view)
        {
            patches.Clear();
            if (toRestore == null) return;
            patches.AddRange(toRestore);
            foreach (LayoutPatch patch in toRestore) patch.Connect(this, project, view);
        }

        public void AddVisibleLayer(int patchIndex, Layer layer)
        {
            patches[patchIndex].visibleLayers[layer] = null;
        }

        public void RemoveVisibleLayer(int patchIndex, Layer layer)
        {
            patches[patchIndex].visibleLayers.Remove(layer);
        }
    }
}
