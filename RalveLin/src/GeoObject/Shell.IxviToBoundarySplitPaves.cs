using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// The two paves where a section splits an open boundary edge, and the pieces of the split.
        /// </summary>
        internal sealed class IxviToBoundarySplitPaves
        {
            public BRepSectionBoundaryPave StartPave;
            public BRepSectionBoundaryPave EndPave;
            public Vertex StartVertex;
            public Vertex EndVertex;
            public List<Edge> OpenEdgePieces;
        }
    }
}
