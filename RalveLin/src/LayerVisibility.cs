/*
 * Keeps a set of layers marked visible, which is changed one layer at a time through Set and
 * queried through IsLayerChecked.
 */
using System.Collections.Generic;
using RalveLin.Attribute;

namespace RalveLin
{
    /// <summary>
    /// The layers checked as visible in a view.
    /// </summary>
    public class LayerVisibility
    {
        private readonly HashSet<Layer> checkedLayers = new HashSet<Layer>();

        public bool IsLayerChecked(Layer layer)
        {
            // A null layer always counts as checked, but an empty set hides every other layer.
            return layer == null || checkedLayers.Contains(layer);
        }

        public void Set(Layer layer, bool visible)
        {
            // Null is ignored, so the set never holds null.
            if (layer == null) return;
            if (visible) checkedLayers.Add(layer);
            else checkedLayers.Remove(layer);
        }
    }
}
