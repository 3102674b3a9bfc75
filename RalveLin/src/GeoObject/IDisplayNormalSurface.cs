namespace RalveLin.GeoObject
{
    /// <summary>
    /// A surface that gives its own normals for shaded display.
    /// </summary>
    internal interface IDisplayNormalSurface
    {
        GeoVector GetDisplayNormal(GeoPoint2D uv);
    }
}
