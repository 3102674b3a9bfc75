namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// A face that may be removed to repair overused edges, with the data to rank it.
        /// </summary>
        internal sealed class FaceRemovalCandidate
        {
            public int Index;
            public int OverusedEdges;
            public int EdgeCount;
            public double Area;
            public FaceRemovalCandidate(int index, int overusedEdges, int edgeCount, double area)
            {
                Index = index;
                OverusedEdges = overusedEdges;
                EdgeCount = edgeCount;
                Area = area;
            }
        }
    }
}
