using RalveLin.Attribute;

namespace RalveLin
{
    /// <summary>
    /// A flat 2D view of a model painted with GDI (no depth), with its own visible layers.
    /// </summary>
    public class GDI2DView : ViewBase
    {
        public GDI2DView(Project project, Model model) : base(model, null)
        {
            Project = project;
            VisibleLayers = new LayerVisibility();
        }

        public Project Project { get; }
        public LayerVisibility VisibleLayers { get; }

        public override bool IsLayerVisible(Layer l)
        {
            return VisibleLayers.IsLayerChecked(l);
        }
    }
}
