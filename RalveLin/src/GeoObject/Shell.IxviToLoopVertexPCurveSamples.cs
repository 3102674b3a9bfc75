using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// The 3d points and uv positions that the pcurves of a loop give for one vertex.
        /// </summary>
        internal sealed class IxviToLoopVertexPCurveSamples
        {
            public List<GeoPoint> Points = new List<GeoPoint>();
            public List<GeoPoint2D> Uvs = new List<GeoPoint2D>();
        }
    }
}
