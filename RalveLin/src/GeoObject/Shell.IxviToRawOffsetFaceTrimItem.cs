namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// An open edge of a raw offset face and the section edge that trims it.
        /// </summary>
        internal sealed class IxviToRawOffsetFaceTrimItem
        {
            public Edge OpenEdge;
            public Edge SectionEdge;
            public BRepSectionEdgeCandidate Section;
        }
    }
}
