namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// An end of an open wire edge with its uv and 3d position and the number of edges meeting there.
        /// </summary>
        internal sealed class IxviToHistoryBatchWireEndpoint
        {
            public Edge Edge;
            public GeoPoint2D Uv;
            public GeoPoint Point;
            public bool IsStart;
            public int Degree;
        }
    }
}
