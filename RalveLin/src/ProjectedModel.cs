using System.Collections.Generic;
using RalveLin.Attribute;

namespace RalveLin
{
    /// <summary>
    /// A model as seen through one projection: the model, the projection and the layers that
    /// are visible in that view.
    /// </summary>
    [System.Serializable]
    public class ProjectedModel
    {
        private readonly HashSet<Layer> visibleLayers = new HashSet<Layer>();

        public ProjectedModel(Model model, Projection projection)
        {
            Model = model;
            Projection = projection;
        }

        public Model Model { get; }
        public Projection Projection { get; set; }
        public string Name { get; set; }

        /// <summary>False until the visible layers were set once; until then every layer counts as visible.</summary>
        public bool LayerVisibilityInitialized { get; private set; }

        public void AddVisibleLayer(Layer layer)
        {
            LayerVisibilityInitialized = true;
            if (layer != null) visibleLayers.Add(layer);
        }

        public void RemoveVisibleLayer(Layer layer)
        {
            LayerVisibilityInitialized = true;
            if (layer != null) visibleLayers.Remove(layer);
        }

        /// <summary>Objects without a layer, and every layer before the visibility was set, are visible.</summary>
        public bool IsLayerVisible(Layer layer)
        {
            return layer == null || !LayerVisibilityInitialized || visibleLayers.Contains(layer);
        }

        public Layer[] GetVisibleLayers()
        {
            Layer[] res = new Layer[visibleLayers.Count];
            visibleLayers.CopyTo(res);
            return res;
        }
    }
}
