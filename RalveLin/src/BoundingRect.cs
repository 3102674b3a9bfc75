using System;
using System.Collections.Generic;

namespace RalveLin
{
    /// <summary>
    /// An axis-parallel rectangle in the plane. The empty rectangle has Left > Right (minima +infinity, maxima -infinity).
    /// </summary>
    [Serializable]
    public struct BoundingRect
    {
        public double Left, Right, Bottom, Top;

        public BoundingRect(double left, double bottom, double right, double top)
        {
            Left = left;
            Bottom = bottom;
            Right = right;
            Top = top;
        }
        /// <summary>
        /// The rectangle with the given centre and half width and half height.
        /// </summary>
        public BoundingRect(GeoPoint2D center, double halfWidth, double halfHeight)
        {
            Left = center.x - halfWidth;
            Right = center.x + halfWidth;
            Bottom = center.y - halfHeight;
            Top = center.y + halfHeight;
        }
        /// <summary>
        /// The smallest rectangle containing all the points.
        /// </summary>
        public BoundingRect(params GeoPoint2D[] points)
        {
            this = EmptyBoundingRect;
            if (points != null) foreach (GeoPoint2D p in points) MinMax(p);
        }
        public static BoundingRect EmptyBoundingRect => new BoundingRect(double.MaxValue, double.MaxValue, double.MinValue, double.MinValue);
        public static BoundingRect UnitBoundingRect => new BoundingRect(0.0, 0.0, 1.0, 1.0);
        public double Width => Right - Left;
        public double Height => Top - Bottom;
        /// <summary>
        /// The length of the diagonal (0 for the empty rectangle).
        /// </summary>
        public double Size => IsEmpty() ? 0.0 : Math.Sqrt(Width * Width + Height * Height);
        public bool IsInfinite => double.IsInfinity(Left) || double.IsInfinity(Right) || double.IsInfinity(Bottom) || double.IsInfinity(Top)
            || Left == double.MinValue || Right == double.MaxValue || Bottom == double.MinValue || Top == double.MaxValue;
        public bool IsInvalid() => double.IsNaN(Left) || double.IsNaN(Right) || double.IsNaN(Bottom) || double.IsNaN(Top);
        public bool IsEmpty()
        {
            return Left > Right || Bottom > Top;
        }
        public GeoPoint2D GetCenter()
        {
            return new GeoPoint2D((Left + Right) / 2.0, (Bottom + Top) / 2.0);
        }
        public GeoPoint2D GetLowerLeft() => new GeoPoint2D(Left, Bottom);
        public GeoPoint2D GetLowerRight() => new GeoPoint2D(Right, Bottom);
        public GeoPoint2D GetUpperLeft() => new GeoPoint2D(Left, Top);
        public GeoPoint2D GetUpperRight() => new GeoPoint2D(Right, Top);
        public void MinMax(GeoPoint2D p)
        {
            if (p.x < Left) Left = p.x;
            if (p.x > Right) Right = p.x;
            if (p.y < Bottom) Bottom = p.y;
            if (p.y > Top) Top = p.y;
        }
        public void MinMax(BoundingRect r)
        {
            if (r.IsEmpty()) return;
            if (r.Left < Left) Left = r.Left;
            if (r.Right > Right) Right = r.Right;
            if (r.Bottom < Bottom) Bottom = r.Bottom;
            if (r.Top > Top) Top = r.Top;
        }
        /// <summary>
        /// Grows the rectangle by <paramref name="d"/> on every side.
        /// </summary>
        public void Inflate(double d)
        {
            Left -= d;
            Right += d;
            Bottom -= d;
            Top += d;
        }
        public void Inflate(double dx, double dy)
        {
            Left -= dx;
            Right += dx;
            Bottom -= dy;
            Top += dy;
        }
        /// <summary>
        /// Replaces the rectangle by the bounding rectangle of its transformed corners.
        /// </summary>
        public void Modify(ModOp2D m)
        {
            if (IsEmpty()) return;
            this = GetModified(m);
        }
        public BoundingRect GetModified(ModOp2D m)
        {
            if (IsEmpty()) return this;
            return new BoundingRect(m * GetLowerLeft(), m * GetLowerRight(), m * GetUpperLeft(), m * GetUpperRight());
        }
        public bool Contains(GeoPoint2D p)
        {
            return p.x >= Left && p.x <= Right && p.y >= Bottom && p.y <= Top;
        }
        public bool Contains(BoundingRect r)
        {
            return r.Left >= Left && r.Right <= Right && r.Bottom >= Bottom && r.Top <= Top;
        }
        /// <summary>
        /// Contains with the rectangle grown by <paramref name="eps"/>.
        /// </summary>
        public bool ContainsEps(GeoPoint2D p, double eps)
        {
            return p.x >= Left - eps && p.x <= Right + eps && p.y >= Bottom - eps && p.y <= Top + eps;
        }
        /// <summary>
        /// True if the two rectangles have a common point (touching counts).
        /// </summary>
        public bool Interferes(BoundingRect r)
        {
            return !Disjoint(this, r);
        }
        public bool Interferes(ref BoundingRect r)
        {
            return !Disjoint(this, r);
        }
        public static bool Disjoint(BoundingRect a, BoundingRect b)
        {
            if (a.IsEmpty() || b.IsEmpty()) return true;
            return a.Right < b.Left || b.Right < a.Left || a.Top < b.Bottom || b.Top < a.Bottom;
        }
        /// <summary>
        /// The outline of the rectangle as a closed counterclockwise border.
        /// </summary>
        public RalveLin.Shapes.Border ToBorder()
        {
            return RalveLin.Shapes.Border.MakeRectangle(Left, Right, Bottom, Top);
        }
        public override string ToString()
        {
            return "[" + Left + ", " + Right + "] [" + Bottom + ", " + Top + "]";
        }
    }
}
