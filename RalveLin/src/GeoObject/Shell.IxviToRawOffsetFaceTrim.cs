namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// The new loops of a raw offset face that is trimmed by section edges, with its old loops to restore them.
        /// </summary>
        internal sealed class IxviToRawOffsetFaceTrim
        {
            public Face Face;
            public Edge[] OldOutline;
            public Edge[][] OldHoles;
            public Edge[] NewOutline;
            public Edge[][] NewHoles;
            public BRepWire2DLoop WireLoop;
        }
    }
}
