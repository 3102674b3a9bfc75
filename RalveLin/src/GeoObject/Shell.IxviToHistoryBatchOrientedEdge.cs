namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// An edge with its 2d curve, in the direction in which the wire uses it.
        /// </summary>
        internal sealed class IxviToHistoryBatchOrientedEdge
        {
            public Edge Edge;
            public ICurve2D Curve;
            public bool Reversed;
        }
    }
}
