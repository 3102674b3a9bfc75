namespace RalveLin.GeoObject
{
    /// <summary>
    /// Finish grade of the legacy (triangle) surface symbols.
    /// </summary>
    public enum LegacySurfaceFinishGrade
    {
        Normal,
        NoFinish
    }
}
