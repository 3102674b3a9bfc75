namespace RalveLin.GeoObject
{
    /// <summary>
    /// An object that writes itself into a STEP export; returns the entity number it got.
    /// </summary>
    public interface IExportStep
    {
        int Export(ExportStep export, bool topLevel);
    }
}
