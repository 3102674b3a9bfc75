namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// A loop of edges with the direction in which each edge is used.
        /// </summary>
        internal class OrientedEdgeLoop
        {
            public Edge[] Edges;
            public bool[] Forward;
        }
    }
}
