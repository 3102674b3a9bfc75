namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// A pair of boundary paves of two faces that may be joined, with its scores for start and end.
        /// </summary>
        internal sealed class IxviToBoundaryPavePair
        {
            public BRepSectionBoundaryPave First;
            public BRepSectionBoundaryPave Second;
            public double Distance;
            public double StartScore;
            public double EndScore;
        }
    }
}
