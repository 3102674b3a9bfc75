namespace RalveLin
{
    /// <summary>
    /// The drawing context of a 3D painter.
    /// </summary>
    public static class PaintTo3DContext
    {
        /// <summary>
        /// Makes the painter's drawing context the current one of the calling thread before the canvas is shown
        /// again. The painters here draw through System.Drawing into the canvas they are given with each paint and
        /// hold no thread-bound context, so there is nothing to switch.
        /// </summary>
        public static void MakeCurrent(this IPaintTo3D paintTo3D)
        {
        }
    }
}
