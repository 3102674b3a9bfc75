namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// A piece of a boundary edge between two split nodes, with the edge it was cut from.
        /// </summary>
        internal sealed class IxviToVirtualBoundaryPiece
        {
            public Edge Edge;
            public Edge Parent;
            public GeoPoint2D StartUv;
            public GeoPoint2D EndUv;
            public int StartNode = -1;
            public int EndNode = -1;
        }
    }
}
