namespace RalveLin.GeoObject
{
    public partial class Solid
    {
        public partial class InterferenceCheckResult
        {
            /// <summary>The number of solid pairs whose check failed (no result for that pair).</summary>
            public int FailedPairCount { get; set; }
        }
    }
}
