namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// The data of the volume integration over a NURBS face: the surface, its uv bounds, the
        /// Gauss-Legendre nodes and weights, the break points of the inner direction and the state.
        /// </summary>
        private sealed partial class NurbsFaceVolumeIntegration
        {
            private NurbsSurface surface;
            private BoundingRect bounds;
            private double[] breaks;
            private double[] nodes;
            private double[] weights;
            private bool swapAxes;
            private bool converged = true;
            private int evaluations;
        }
    }
}
