namespace RalveLin.GeoObject
{
    /// <summary>
    /// Collects display lists sorted by layer and kind (faces, curves, annotations ...) while the
    /// objects of a model paint themselves.
    /// </summary>
    public interface ICategorizedDislayLists
    {
        void Add(Attribute.Layer layer, bool addToFace, bool addToLinear, IGeoObject toAdd);
        void AddAnnotation(Attribute.Layer layer, IGeoObject toAdd);
    }
}
