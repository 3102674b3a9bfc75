namespace RalveLin.Actions
{
    /// <summary>
    /// What moving faces does: resize the solid or move a surface feature.
    /// </summary>
    public enum FaceMoveOperation
    {
        ResizeSolid,
        MoveSurfaceFeature
    }
}
