namespace RalveLin.Actions
{
    /// <summary>
    /// The part of the move gizmo under the mouse.
    /// </summary>
    public enum MoveGizmoHandle
    {
        None,
        Origin,
        XAxis,
        YAxis,
        ZAxis,
        XYPlane,
        YZPlane,
        ZXPlane
    }
}
