using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace RalveLin
{
        /// <summary>
        /// Shared software printing of image labels on surfaces.
        /// </summary>
        public static class SurfaceLabelPrinting
        {
        /// <summary>
        /// Draws the label image mapped onto a triangle given by its printed points and texture coordinates.
        /// </summary>
        public static void DrawTriangle(Graphics graphics, Bitmap image, PointF[] p, GeoPoint2D[] uv)
        {
            // Edge vectors of the triangle in texture space; det is twice its signed uv area.
            double abu = uv[1].x - uv[0].x, abv = uv[1].y - uv[0].y;
            double acu = uv[2].x - uv[0].x, acv = uv[2].y - uv[0].y;
            double det = abu * acv - abv * acu;

            // Maps a texture coordinate to the printed plane through barycentric weights: alpha
            // along p0→p1, beta along p0→p2. Map(uv[1]) gives p[1].
            PointF Map(double u, double v)
            {
                double du = u - uv[0].x, dv = v - uv[0].y;
                double alpha = (du * acv - dv * acu) / det;
                double beta = (abu * dv - abv * du) / det;
                return new PointF(
                    (float)(p[0].X + alpha * (p[1].X - p[0].X) + beta * (p[2].X - p[0].X)),
                    (float)(p[0].Y + alpha * (p[1].Y - p[0].Y) + beta * (p[2].Y - p[0].Y)));
            }

            // Nearly singular projections would otherwise contribute noisy pixels.
            if (Math.Abs(det) < 1e-16) return;

            var state = graphics.Save();
            try
            {
                using var path = new GraphicsPath();
                path.AddPolygon(p);
                // Clipping to the triangle stops the mapped image from covering the rest of its
                // parallelogram; Save/Restore returns the previous clip.
                graphics.SetClip(path, CombineMode.Intersect);
                // DrawImage with three points takes the destinations of the image's upper-left,
                // upper-right and lower-left corners; texture v=1 is the top, so those are (0,1),
                // (1,1), (0,0).
                graphics.DrawImage(image, new[] { Map(0, 1), Map(1, 1), Map(0, 0) });
            }
            finally { graphics.Restore(state); }
        }
    }
}
