namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// An offset edge and its offset face, created from one source edge.
        /// </summary>
        internal sealed class IxviToRawOffsetEdgeHistoryEntry
        {
            public Edge OffsetEdge;
            public Face OffsetFace;
        }
    }
}
