namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// A section edge between the faces of two open edges of a raw offset, created for one source edge.
        /// </summary>
        internal sealed class IxviToRawOffsetSectionCandidate
        {
            public Edge SourceEdge;
            public Edge FirstOpenEdge;
            public Edge SecondOpenEdge;
            public Face FirstFace;
            public Face SecondFace;
            public Edge SectionEdge;
            public BRepSectionEdgeCandidate Section;
        }
    }
}
