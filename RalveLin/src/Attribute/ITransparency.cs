namespace RalveLin.Attribute
{
    /// <summary>
    /// An object that can be painted transparent: 0 is opaque, 255 fully transparent.
    /// </summary>
    public interface ITransparency
    {
        int Transparency { get; set; }
    }
}
