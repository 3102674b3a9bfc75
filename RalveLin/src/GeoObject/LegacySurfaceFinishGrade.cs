namespace RalveLin.GeoObject
{
    /// <summary>
    /// Finish grade of the legacy (triangle) surface symbols, in the order of the dialog's list: one to four
    /// triangles, then the wave of an unfinished surface.
    /// </summary>
    public enum LegacySurfaceFinishGrade
    {
        Rough,
        Normal,
        Fine,
        Mirror,
        NoFinish
    }
}
