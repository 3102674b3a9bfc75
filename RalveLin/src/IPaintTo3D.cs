using System.Drawing;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// The painting target the GeoObjects paint themselves into (screen, bitmap, print, display
    /// list recording). Coordinates are world coordinates; the target projects them.
    /// </summary>
    public interface IPaintTo3D
    {
        bool PaintSurfaces { get; }
        bool PaintEdges { get; }
        bool PaintSurfaceEdges { get; set; }
        bool UseLineWidth { get; set; }
        bool SelectMode { get; set; }
        Color SelectColor { get; set; }
        bool TriangulateText { get; }
        /// <summary>The length in world units of one pixel.</summary>
        double PixelToWorld { get; }
        /// <summary>The colour of what is painted next; Color.Empty is the target's foreground colour (the contrast to its background).</summary>
        void SetColor(Color color, int lockColor = 0);
        void SetLineWidth(LineWidth lineWidth);
        void SetLinePattern(LinePattern pattern, int lockLinePattern = 0);
        void Polyline(params GeoPoint[] points);
        /// <summary>A line in window coordinates (pixels), not projected.</summary>
        void Line2D(int sx, int sy, int ex, int ey);
        void Line2D(PointF p1, PointF p2);
        void Points(GeoPoint[] points, float size, PointSymbol pointSymbol);
        void Triangle(GeoPoint[] vertex, GeoVector[] normals, int[] indextriples);
        /// <summary>
        /// Paints the bitmap into the parallelogram at <paramref name="location"/> (its lower left corner) spanned by
        /// <paramref name="directionWidth"/> (along its rows of pixels) and <paramref name="directionHeight"/> (up its columns).
        /// </summary>
        void RectangularBitmap(Bitmap bitmap, GeoPoint location, GeoVector directionWidth, GeoVector directionHeight);
        void PreparePointSymbol(PointSymbol pointSymbol);
        void PaintFaces(PaintTo3D.PaintMode paintMode);
        void UseZBuffer(bool use);
        void WriteToZBuffer(bool write);
        void Blending(bool on);
        void PushState();
        void PopState();
        void OpenList(string name = null);
        IPaintTo3DList CloseList();
        void List(IPaintTo3DList paintThisList);
    }
}
