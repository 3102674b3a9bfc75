namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// A closed loop of open edges in a plane and the planar face that closes it.
        /// </summary>
        internal sealed class PlanarLoopCandidate
        {
            public Face Face;
            public int[] EdgeIndices;
            public double Area;
            public int EdgeCount
            {
                get { return EdgeIndices.Length; }
            }
            public PlanarLoopCandidate(Face face, int[] edgeIndices, double area)
            {
                Face = face;
                EdgeIndices = edgeIndices;
                Area = area;
            }
        }
    }
}
