namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// The new outline or hole of a face that is trimmed along a virtual boundary.
        /// </summary>
        internal sealed class IxviToVirtualBoundaryTrim
        {
            public Face Face;
            public bool IsOutline;
            public int HoleIndex;
            public Edge[] Outline;
            public Edge[][] Holes;
            public BRepWire2DLoop WireLoop;
        }
    }
}
