namespace RalveLin.Attribute
{
    /// <summary>
    /// An object that carries a line width.
    /// </summary>
    public interface ILineWidth
    {
        LineWidth LineWidth { get; set; }
    }
}
