using System;

namespace RalveLin.GeoObject
{
    public partial class Face
    {
        /// <summary>
        /// Projection of a point onto a surface by Levenberg-Marquardt iteration, a fallback for the Newton projection.
        /// </summary>
        private static class BoxedSurfaceExtension
        {
            /// <summary>
            /// Starts at <paramref name="uv"/> and returns the found uv position and the squared distance to <paramref name="point"/>.
            /// </summary>
            internal static bool PositionOfLM(ISurface surface, GeoPoint point, ref GeoPoint2D uv, out double squaredDistance)
            {
                throw new NotImplementedException();
            }
        }
    }
}
