namespace RalveLin.Actions
{
    /// <summary>
    /// The kind of a drawing view in a layout.
    /// </summary>
    public enum LayoutDrawingViewKind
    {
        Base,
        Projected,
        Section
    }
}
