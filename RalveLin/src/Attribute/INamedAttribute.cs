namespace RalveLin.Attribute
{
    /// <summary>
    /// An attribute with a name that lives in one of the project's attribute lists (layer, colour,
    /// line width, line pattern, hatch style, dimension style, style).
    /// </summary>
    public interface INamedAttribute
    {
        string Name { get; set; }
    }
}
