namespace RalveLin
{
    public partial class ModelView
    {
        /// <summary>
        /// Switches the view between parallel and perspective projection. The view's projection is parallel only
        /// (<see cref="RalveLin.Projection.IsPerspective"/> is always false): asking for perspective leaves it
        /// parallel, and the caller reads the mode back from the projection.
        /// </summary>
        public void SetPerspectiveMode(bool perspective)
        {
            if (Projection == null || Projection.IsPerspective == perspective) return;
            InvalidateAll();
        }
    }
}
