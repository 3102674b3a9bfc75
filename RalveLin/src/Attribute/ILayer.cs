namespace RalveLin.Attribute
{
    /// <summary>
    /// An object that lies on a layer (every GeoObject does).
    /// </summary>
    public interface ILayer
    {
        Layer Layer { get; set; }
    }
}
