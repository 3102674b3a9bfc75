using System;

namespace RalveLin
{
    /// <summary>
    /// An affine transformation of the plane: a 2x2 matrix and a translation (a 2x3 matrix, row by row).
    /// Applied to a point p: p' = M*p + t; applied to a vector only M is used.
    /// </summary>
    [Serializable]
    public struct ModOp2D
    {
        private double m00, m01, m02;
        private double m10, m11, m12;

        public ModOp2D(double m00, double m01, double m02, double m10, double m11, double m12)
        {
            this.m00 = m00; this.m01 = m01; this.m02 = m02;
            this.m10 = m10; this.m11 = m11; this.m12 = m12;
        }
        /// <summary>
        /// The transformation that maps the unit axes onto <paramref name="dirx"/>, <paramref name="diry"/> and the origin onto <paramref name="loc"/>.
        /// </summary>
        public ModOp2D(GeoVector2D dirx, GeoVector2D diry, GeoPoint2D loc)
        {
            m00 = dirx.x; m01 = diry.x; m02 = loc.x;
            m10 = dirx.y; m11 = diry.y; m12 = loc.y;
        }
        public static ModOp2D Identity => new ModOp2D(1, 0, 0, 0, 1, 0);
        /// <summary>
        /// The transformation that maps everything onto the origin (all zero).
        /// </summary>
        public static ModOp2D Null => new ModOp2D(0, 0, 0, 0, 0, 0);
        public double Determinant => m00 * m11 - m01 * m10;
        public bool IsIdentity(double precision)
        {
            return Math.Abs(m00 - 1) < precision && Math.Abs(m11 - 1) < precision && Math.Abs(m01) < precision
                && Math.Abs(m10) < precision && Math.Abs(m02) < precision && Math.Abs(m12) < precision;
        }
        public ModOp2D GetInverse()
        {
            double det = Determinant;
            if (det == 0.0 || double.IsNaN(det)) throw new ModOpException("ModOp2D.GetInverse: singular matrix", ModOpException.tExceptionType.InversionFailed);
            double i00 = m11 / det, i01 = -m01 / det, i10 = -m10 / det, i11 = m00 / det;
            return new ModOp2D(i00, i01, -(i00 * m02 + i01 * m12), i10, i11, -(i10 * m02 + i11 * m12));
        }
        public static ModOp2D Translate(double dx, double dy)
        {
            return new ModOp2D(1, 0, dx, 0, 1, dy);
        }
        public static ModOp2D Translate(GeoVector2D offset)
        {
            return new ModOp2D(1, 0, offset.x, 0, 1, offset.y);
        }
        /// <summary>
        /// Counterclockwise rotation about the origin.
        /// </summary>
        public static ModOp2D Rotate(SweepAngle angle)
        {
            double c = Math.Cos(angle.Radian), s = Math.Sin(angle.Radian);
            return new ModOp2D(c, -s, 0, s, c, 0);
        }
        public static ModOp2D Scale(double factor)
        {
            return new ModOp2D(factor, 0, 0, 0, factor, 0);
        }
        public static ModOp2D Scale(double fx, double fy)
        {
            return new ModOp2D(fx, 0, 0, 0, fy, 0);
        }
        public static ModOp2D Scale(GeoPoint2D center, double factor)
        {
            GeoVector2D c = center - GeoPoint2D.Origin;
            return Translate(c) * Scale(factor) * Translate(-c);
        }
        /// <summary>
        /// The transformation that maps the points of <paramref name="src"/> onto those of <paramref name="dst"/>.
        /// One point: translation; two points: translation, rotation and (if <paramref name="maxDegree"/>) scaling;
        /// three or more points: the affine map through the first three if <paramref name="maxDegree"/>,
        /// else rotation and uniform scaling fitted to the first two points (reflected if the third point asks for it).
        /// </summary>
        public static ModOp2D Fit(GeoPoint2D[] src, GeoPoint2D[] dst, bool maxDegree)
        {
            if (src.Length != dst.Length || src.Length == 0) throw new ModOpException("ModOp2D.Fit: invalid parameter", ModOpException.tExceptionType.InvalidParameter);
            if (src.Length == 1) return Translate(dst[0] - src[0]);
            GeoVector2D s1 = src[1] - src[0], d1 = dst[1] - dst[0];
            if (src.Length >= 3 && maxDegree)
            {
                GeoVector2D s2 = src[2] - src[0], d2 = dst[2] - dst[0];
                ModOp2D s = new ModOp2D(s1, s2, src[0]);
                ModOp2D d = new ModOp2D(d1, d2, dst[0]);
                return d * s.GetInverse();
            }
            double f = (src.Length == 2 && !maxDegree) ? 1.0 : d1.Length / s1.Length;
            double a = Math.Atan2(s1.x * d1.y - s1.y * d1.x, s1 * d1);
            ModOp2D m = Rotate(new SweepAngle(a)) * Scale(f);
            if (src.Length >= 3)
            {
                GeoVector2D s2 = src[2] - src[0], d2 = dst[2] - dst[0];
                if (((s1 ^ s2) > 0) != ((d1 ^ d2) > 0))
                {
                    // reflect at the line of s1 first
                    double b = Math.Atan2(s1.y, s1.x);
                    ModOp2D refl = new ModOp2D(Math.Cos(2 * b), Math.Sin(2 * b), 0, Math.Sin(2 * b), -Math.Cos(2 * b), 0);
                    m = m * refl;
                }
            }
            return Translate(dst[0] - GeoPoint2D.Origin) * m * Translate(GeoPoint2D.Origin - src[0]);
        }
        public static ModOp2D operator *(ModOp2D a, ModOp2D b)
        {
            return new ModOp2D(
                a.m00 * b.m00 + a.m01 * b.m10, a.m00 * b.m01 + a.m01 * b.m11, a.m00 * b.m02 + a.m01 * b.m12 + a.m02,
                a.m10 * b.m00 + a.m11 * b.m10, a.m10 * b.m01 + a.m11 * b.m11, a.m10 * b.m02 + a.m11 * b.m12 + a.m12);
        }
        public static GeoPoint2D operator *(ModOp2D m, GeoPoint2D p)
        {
            return new GeoPoint2D(m.m00 * p.x + m.m01 * p.y + m.m02, m.m10 * p.x + m.m11 * p.y + m.m12);
        }
        public static GeoVector2D operator *(ModOp2D m, GeoVector2D v)
        {
            return new GeoVector2D(m.m00 * v.x + m.m01 * v.y, m.m10 * v.x + m.m11 * v.y);
        }
        public override string ToString()
        {
            return "[" + m00 + ", " + m01 + ", " + m02 + "; " + m10 + ", " + m11 + ", " + m12 + "]";
        }
    }
}
