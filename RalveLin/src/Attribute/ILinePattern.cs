namespace RalveLin.Attribute
{
    /// <summary>
    /// An object that carries a line pattern.
    /// </summary>
    public interface ILinePattern
    {
        LinePattern LinePattern { get; set; }
    }
}
