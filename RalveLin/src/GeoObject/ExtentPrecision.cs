namespace RalveLin.GeoObject
{
    /// <summary>
    /// How exact an extent must be: Raw may be larger than the object, Exact is tight.
    /// </summary>
    public enum ExtentPrecision
    {
        Raw,
        Exact
    }
}
