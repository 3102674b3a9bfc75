using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// For each source edge the edges (and faces) that the raw offset created from it.
        /// </summary>
        internal sealed class IxviToRawOffsetEdgeHistory
        {
            public Dictionary<Edge, List<IxviToRawOffsetEdgeHistoryEntry>> BySourceEdge = new Dictionary<Edge, List<IxviToRawOffsetEdgeHistoryEntry>>();
            public int SourceEdgeCount
            {
                get { return BySourceEdge.Count; }
            }
            public int EntryCount
            {
                get
                {
                    int res = 0;
                    foreach (List<IxviToRawOffsetEdgeHistoryEntry> entries in BySourceEdge.Values) res += entries.Count;
                    return res;
                }
            }
        }
    }
}
