namespace RalveLin
{
    /// <summary>
    /// The painting layers of a view.
    /// </summary>
    public static class PaintBuffer
    {
        /// <summary>
        /// The aspects a view paints in this order: the background, the model, the selection
        /// (Select), the active feedback of an action (Active, Action), special and user interface overlays.
        /// </summary>
        public enum DrawingAspect
        {
            Background,
            Drawing,
            Select,
            Active,
            Action,
            Special,
            UserInterface,
            All
        }
    }
}
