using RalveLin.Attribute;

namespace RalveLin
{
    /// <summary>
    /// A view that plays the animation of a model (its drives and schedules).
    /// </summary>
    public partial class AnimatedView : ViewBase
    {
        private readonly IFrame frame;

        public AnimatedView(Project project, Model model, IFrame frame) : base(model, null)
        {
            Project = project;
            this.frame = frame;
            VisibleLayers = new LayerVisibility();
        }

        public Project Project { get; }
        public LayerVisibility VisibleLayers { get; }
        public AnimationRepeatMode RepeatMode { get; set; }
        public int RepeatCount { get; set; } = 1;
        public double Speed { get; set; } = 1.0;
        public bool IsRunning { get; set; }
        public bool IsPaused { get; set; }

        /// <summary>Takes over changed drives and schedules of the model.</summary>
        public void RefreshConfiguration()
        {
            InvalidateAll();
        }

        public void SetVisible(Layer layer, bool visible)
        {
            VisibleLayers.Set(layer, visible);
            InvalidateAll();
        }

        public override bool IsLayerVisible(Layer l)
        {
            return VisibleLayers.IsLayerChecked(l);
        }
    }
}
