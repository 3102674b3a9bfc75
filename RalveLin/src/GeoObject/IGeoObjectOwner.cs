namespace RalveLin.GeoObject
{
    /// <summary>
    /// Owner of GeoObjects (a model, a block, a shell ...).
    /// </summary>
    public interface IGeoObjectOwner
    {
        void Add(IGeoObject toAdd);
        void Remove(IGeoObject toRemove);
    }
}
