using System.Drawing;

namespace RalveLin
{
    /// <summary>
    /// A painting target that can paint a bitmap mapped onto triangles (surface labels).
    /// </summary>
    public interface ISurfaceLabelPainter
    {
        void SurfaceLabel(Bitmap pixels, GeoPoint[] points, GeoPoint2D[] textureCoordinates, int[] indices);
    }
}
