namespace RalveLin.Actions
{
    /// <summary>
    /// First or third angle projection of the projected views.
    /// </summary>
    public enum LayoutProjectionMethod
    {
        ThirdAngle,
        FirstAngle
    }
}
