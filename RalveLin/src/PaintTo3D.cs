using System.Drawing;

namespace RalveLin
{
    /// <summary>
    /// Constants of the painting interface.
    /// </summary>
    public static class PaintTo3D
    {
        /// <summary>What IPaintTo3D.PaintFaces lets through: faces, curves or annotations.</summary>
        public enum PaintMode
        {
            All,
            FacesOnly,
            CurvesOnly,
            Annotations
        }

        /// <summary>
        /// The colour the CAD foreground colour is painted with on this background: black on a
        /// light and white on a dark background.
        /// </summary>
        public static Color GetContrastAvoidColor(Color background)
        {
            double brightness = (0.299 * background.R + 0.587 * background.G + 0.114 * background.B) / 255.0;
            return brightness > 0.5 ? Color.Black : Color.White;
        }
    }
}
