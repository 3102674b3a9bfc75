/*
 * Fills one triangle of a print with a flat colour, optionally darkened by how far its surface
 * turns away from the Z axis. Project turns the 3D corners into window coordinates and must run
 * before Print. Print draws only the projected corners.
 */
using System.Drawing;

namespace RalveLin
{
    /// <summary>
    /// A shaded triangle of a print. tp1..tp3 are the projected corners (set by the print
    /// before Print is called).
    /// </summary>
    public class PrintTriangle : IPrintItemImpl
    {
        protected GeoPoint p1, p2, p3;
        protected GeoVector n1, n2, n3;
        protected Color color;
        protected GeoPoint2D tp1, tp2, tp3;

        public PrintTriangle(GeoPoint[] points, GeoVector[] normals, int i1, int i2, int i3, Color color)
        {
            p1 = points[i1];
            p2 = points[i2];
            p3 = points[i3];
            // The modulo lets a shorter normals array wrap around, for example a single normal
            // shared by every corner. An empty array throws on the division.
            n1 = normals[i1 % normals.Length];
            n2 = normals[i2 % normals.Length];
            n3 = normals[i3 % normals.Length];
            this.color = color;
        }

        /// <summary>Sets the projected corners from a projection.</summary>
        public void Project(Projection projection)
        {
            tp1 = projection.WorldToWindow(p1);
            tp2 = projection.WorldToWindow(p2);
            tp3 = projection.WorldToWindow(p3);
        }

        public virtual void Print(Graphics gr, bool doShading)
        {
            Color fill = color;
            if (doShading)
            {
                // The sum of the corner normals gives the triangle's mean orientation. Its length
                // does not matter because it is normalized below.
                GeoVector n = n1 + n2 + n3;
                // The factor lies between 0.5 and 1. A normal along ±Z gives 1 (full colour), one
                // lying in the XY plane gives 0.5 (half brightness), and a zero sum gives no
                // shading.
                double light = n.IsNullVector() ? 1.0 : 0.5 + 0.5 * System.Math.Abs(n.Normalized * GeoVector.ZAxis);
                // Alpha is kept, and only RGB is scaled.
                fill = Color.FromArgb(color.A, (int)(color.R * light), (int)(color.G * light), (int)(color.B * light));
            }
            using (SolidBrush brush = new SolidBrush(fill))
            {
                gr.FillPolygon(brush, new PointF[] { tp1.PointF, tp2.PointF, tp3.PointF });
            }
        }

        public virtual IPrintItemImpl Clone()
        {
            // A shallow copy: the clone starts with the same corners, normals, colour and
            // projected corners as the original.
            PrintTriangle clone = (PrintTriangle)MemberwiseClone();
            return clone;
        }
    }
}
