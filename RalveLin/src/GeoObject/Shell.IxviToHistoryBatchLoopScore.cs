namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// The rating of a wire loop of the history batch: section, kept, removed and unknown boundary.
        /// </summary>
        internal sealed class IxviToHistoryBatchLoopScore
        {
            public double Area;
            public int SectionCount;
            public double SectionLength;
            public int KeptBoundaryCount;
            public double KeptBoundaryLength;
            public int RemovedBoundaryCount;
            public double RemovedBoundaryLength;
            public int UnknownBoundaryCount;
            public double UnknownBoundaryLength;
            public double Value;
        }
    }
}
