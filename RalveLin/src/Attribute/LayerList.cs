using System;

namespace RalveLin.Attribute
{
    /// <summary>
    /// The project's layers.
    /// </summary>
    [Serializable]
    public class LayerList : AttributeList<Layer>
    {
        /// <summary>Raised when a layer's state (visibility, lock, colour ...) changed.</summary>
        [field: NonSerialized]
        public event Action<LayerList, Layer> LayerStateChangedEvent;

        /// <summary>The layer with this name, or null.</summary>
        public Layer Get(string name) => Find(name);

        /// <summary>The layer with this name; a new one is added when there is none.</summary>
        public Layer CreateOrFind(string name)
        {
            Layer layer = Find(name);
            if (layer == null)
            {
                layer = new Layer(name);
                Add(layer);
            }
            return layer;
        }

        /// <summary>The zero layer ("0"), added when missing.</summary>
        public Layer EnsureZeroLayer() => CreateOrFind(Layer.ZeroLayerName);

        public void OnLayerStateChanged(Layer layer) => LayerStateChangedEvent?.Invoke(this, layer);

        /// <summary>A change of the current layer (also by undo and redo) is a change of the layers' state.</summary>
        protected override void OnCurrentChanged() => OnLayerStateChanged(null);
    }
}
