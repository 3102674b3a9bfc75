/*
 * Wraps a triangle so that printing draws a bitmap mapped by texture coordinates onto the base
 * class's printed points tp1, tp2 and tp3. The base is given three Z-axis normals, indices 0, 1
 * and 2, and white, and doShading is ignored.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace RalveLin
{
    internal sealed class PrintSurfaceLabel : PrintTriangle
    {
        private readonly Bitmap image;
        private readonly GeoPoint[] vertices;
        private readonly GeoPoint2D[] texture;

        public PrintSurfaceLabel(Bitmap image, GeoPoint[] points, GeoPoint2D[] uv)
            : base(points, new[] { GeoVector.ZAxis, GeoVector.ZAxis, GeoVector.ZAxis }, 0, 1, 2, Color.White)
        {
            this.image = image;
            vertices = points;
            texture = uv;
        }

        public override void Print(Graphics gr, bool doShading)
        {
            SurfaceLabelPrinting.DrawTriangle(gr, image,
                new[] { tp1.ToPointF(), tp2.ToPointF(), tp3.ToPointF() }, texture);
        }

        public override IPrintItemImpl Clone()
        {
            // The clone shares the same bitmap and the same point and texture arrays.
            return new PrintSurfaceLabel(image, vertices, texture);
        }
    }
}
