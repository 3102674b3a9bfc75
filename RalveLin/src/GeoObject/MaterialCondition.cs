namespace RalveLin.GeoObject
{
    /// <summary>
    /// The material condition modifier of a tolerance value or datum reference: none, maximum (MMC, Ⓜ),
    /// least (LMC, Ⓛ) or regardless of feature size (RFS, Ⓢ).
    /// </summary>
    public enum MaterialCondition
    {
        None,
        MMC,
        LMC,
        RFS
    }
}
