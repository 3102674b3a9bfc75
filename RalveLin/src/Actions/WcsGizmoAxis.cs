namespace RalveLin.Actions
{
    /// <summary>
    /// The axis of the coordinate system gizmo under the mouse.
    /// </summary>
    public enum WcsGizmoAxis
    {
        None,
        X,
        Y,
        Z
    }
}
