namespace RalveLin.GeoObject
{
    /// <summary>
    /// Which way the rows of a parts list table grow from its insertion point. The forms use the
    /// names <see cref="StartingEnd"/> and <see cref="EndingStart"/> for the same two directions.
    /// </summary>
    public enum PartsListGrowthDirection
    {
        Up,
        BottomUp,
        StartingEnd = Up,
        EndingStart = BottomUp
    }
}
