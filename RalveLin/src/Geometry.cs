using System;

namespace RalveLin
{
    /// <summary>
    /// Elementary constructions with points and (infinite) lines in 2D and 3D: feet, distances, line parameters,
    /// intersections, circle fitting. A line is given by a point and a direction, or by two points.
    /// </summary>
    public static class Geometry
    {
        public static double Dist(GeoPoint p1, GeoPoint p2)
        {
            return p1 | p2;
        }
        public static double Dist(GeoPoint2D p1, GeoPoint2D p2)
        {
            return p1 | p2;
        }
        /// <summary>
        /// The parameter t of the foot of <paramref name="p"/> on the line: foot = linePoint + t * lineDir.
        /// </summary>
        public static double LinePar(GeoPoint linePoint, GeoVector lineDir, GeoPoint p)
        {
            double l2 = lineDir * lineDir;
            if (l2 == 0.0) return 0.0;
            return ((p - linePoint) * lineDir) / l2;
        }
        /// <summary>
        /// The foot of the perpendicular from <paramref name="p"/> on the line.
        /// </summary>
        public static GeoPoint DropPL(GeoPoint p, GeoPoint linePoint, GeoVector lineDir)
        {
            return linePoint + LinePar(linePoint, lineDir, p) * lineDir;
        }
        /// <summary>
        /// The distance of <paramref name="p"/> from the line.
        /// </summary>
        public static double DistPL(GeoPoint p, GeoPoint linePoint, GeoVector lineDir)
        {
            if (lineDir.IsNullVector()) return p | linePoint;
            return p | DropPL(p, linePoint, lineDir);
        }
        /// <summary>
        /// The distance of <paramref name="p"/> from the line through <paramref name="lineStart"/> and <paramref name="lineEnd"/>.
        /// </summary>
        public static double DistPL(GeoPoint p, GeoPoint lineStart, GeoPoint lineEnd)
        {
            return DistPL(p, lineStart, lineEnd - lineStart);
        }
        public static double DistPL(GeoPoint p, Axis axis)
        {
            return DistPL(p, axis.Location, axis.Direction);
        }
        public static double DistPL(GeoPoint2D p, GeoPoint2D lineStart, GeoPoint2D lineEnd)
        {
            GeoVector2D d = lineEnd - lineStart;
            if (d.IsNullVector()) return p | lineStart;
            return Math.Abs(d ^ (p - lineStart)) / d.Length;
        }
        /// <summary>
        /// The distance of the two lines; <paramref name="par1"/>, <paramref name="par2"/> are the line parameters of the
        /// closest points (for parallel lines those of the foot of the second line's point on the first).
        /// </summary>
        public static double DistLL(GeoPoint p1, GeoVector d1, GeoPoint p2, GeoVector d2, out double par1, out double par2)
        {
            GeoVector r = p2 - p1;
            double a = d1 * d1, b = d1 * d2, c = d2 * d2, d = d1 * r, e = d2 * r;
            double den = a * c - b * b;
            if (Math.Abs(den) <= 1e-14 * a * c)
            {
                par1 = a == 0.0 ? 0.0 : d / a;
                par2 = 0.0;
            }
            else
            {
                par1 = (d * c - b * e) / den;
                par2 = (b * d - a * e) / den;
            }
            return (p1 + par1 * d1) | (p2 + par2 * d2);
        }
        /// <summary>
        /// The intersection of two lines in space: the middle of their shortest connection (invalid for parallel lines).
        /// </summary>
        public static GeoPoint IntersectLL(GeoPoint p1, GeoVector d1, GeoPoint p2, GeoVector d2)
        {
            GeoVector r = p2 - p1;
            double a = d1 * d1, b = d1 * d2, c = d2 * d2, d = d1 * r, e = d2 * r;
            double den = a * c - b * b;
            if (Math.Abs(den) <= 1e-14 * a * c || den == 0.0) return GeoPoint.Invalid;
            double t1 = (d * c - b * e) / den;
            double t2 = (b * d - a * e) / den;
            return new GeoPoint(p1 + t1 * d1, p2 + t2 * d2);
        }
        /// <summary>
        /// The intersection of the line through <paramref name="s1"/>, <paramref name="e1"/> with the line through
        /// <paramref name="s2"/>, <paramref name="e2"/>; false for parallel lines.
        /// </summary>
        public static bool IntersectLL(GeoPoint2D s1, GeoPoint2D e1, GeoPoint2D s2, GeoPoint2D e2, out GeoPoint2D ip)
        {
            if (Line2D.IntersectLines(s1, e1, s2, e2, out double par1, out double _))
            {
                ip = s1 + par1 * (e1 - s1);
                return true;
            }
            ip = GeoPoint2D.Invalid;
            return false;
        }
        /// <summary>
        /// The 2D components (x, y) with x * <paramref name="dirX"/> + y * <paramref name="dirY"/> closest to <paramref name="v"/>
        /// (least squares), e.g. the parameter step of a surface whose derivatives are dirX and dirY.
        /// </summary>
        public static GeoVector2D Dir2D(GeoVector dirX, GeoVector dirY, GeoVector v)
        {
            double a = dirX * dirX, b = dirX * dirY, c = dirY * dirY, d = dirX * v, e = dirY * v;
            double den = a * c - b * b;
            if (den == 0.0) return GeoVector2D.NullVector;
            return new GeoVector2D((d * c - b * e) / den, (a * e - b * d) / den);
        }
        /// <summary>
        /// The least squares circle through the points (algebraic fit); returns the sum of the absolute radial deviations.
        /// </summary>
        public static double CircleFitLs(GeoPoint2D[] points, out GeoPoint2D center, out double radius)
        {
            int n = points.Length;
            GeoPoint2D c = new GeoPoint2D(points);
            // x^2 + y^2 + D x + E y + F = 0 in coordinates relative to the centroid
            var a = MathNet.Numerics.LinearAlgebra.Matrix<double>.Build.Dense(n, 3);
            var b = MathNet.Numerics.LinearAlgebra.Vector<double>.Build.Dense(n);
            for (int i = 0; i < n; i++)
            {
                double x = points[i].x - c.x, y = points[i].y - c.y;
                a[i, 0] = x;
                a[i, 1] = y;
                a[i, 2] = 1.0;
                b[i] = -(x * x + y * y);
            }
            var s = a.Solve(b);
            center = new GeoPoint2D(c.x - s[0] / 2.0, c.y - s[1] / 2.0);
            double r2 = (s[0] * s[0] + s[1] * s[1]) / 4.0 - s[2];
            radius = r2 > 0.0 ? Math.Sqrt(r2) : 0.0;
            double err = 0.0;
            for (int i = 0; i < n; i++) err += Math.Abs((points[i] | center) - radius);
            if (double.IsNaN(err)) err = double.MaxValue;
            return err;
        }
    }
}
