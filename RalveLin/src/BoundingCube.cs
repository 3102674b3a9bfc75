using System;
using System.Collections.Generic;

namespace RalveLin
{
    /// <summary>
    /// An axis-parallel box in 3D space. The empty cube has Xmin > Xmax (all minima +infinity, maxima -infinity).
    /// </summary>
    [Serializable]
    public struct BoundingCube
    {
        public double Xmin, Xmax, Ymin, Ymax, Zmin, Zmax;

        public BoundingCube(double xmin, double xmax, double ymin, double ymax, double zmin, double zmax)
        {
            Xmin = xmin; Xmax = xmax;
            Ymin = ymin; Ymax = ymax;
            Zmin = zmin; Zmax = zmax;
        }
        /// <summary>
        /// The smallest cube containing all the points.
        /// </summary>
        public BoundingCube(params GeoPoint[] points)
        {
            this = EmptyBoundingCube;
            if (points != null) foreach (GeoPoint p in points) MinMax(p);
        }
        /// <summary>
        /// The cube with the given centre and half side length.
        /// </summary>
        public BoundingCube(GeoPoint center, double halfSize)
        {
            Xmin = center.x - halfSize; Xmax = center.x + halfSize;
            Ymin = center.y - halfSize; Ymax = center.y + halfSize;
            Zmin = center.z - halfSize; Zmax = center.z + halfSize;
        }
        public static BoundingCube EmptyBoundingCube => new BoundingCube(double.MaxValue, double.MinValue, double.MaxValue, double.MinValue, double.MaxValue, double.MinValue);
        public static BoundingCube UnitBoundingCube => new BoundingCube(0, 1, 0, 1, 0, 1);
        public bool IsEmpty => Xmin > Xmax || Ymin > Ymax || Zmin > Zmax;
        public bool IsValid => !double.IsNaN(Xmin) && !double.IsNaN(Xmax) && !double.IsNaN(Ymin) && !double.IsNaN(Ymax) && !double.IsNaN(Zmin) && !double.IsNaN(Zmax);
        public double XDiff => Xmax - Xmin;
        public double YDiff => Ymax - Ymin;
        public double ZDiff => Zmax - Zmin;
        /// <summary>
        /// The largest side length (0 for the empty cube).
        /// </summary>
        public double MaxSide => IsEmpty ? 0.0 : Math.Max(XDiff, Math.Max(YDiff, ZDiff));
        /// <summary>
        /// The length of the diagonal (0 for the empty cube).
        /// </summary>
        public double Size => IsEmpty ? 0.0 : Math.Sqrt(XDiff * XDiff + YDiff * YDiff + ZDiff * ZDiff);
        public double DiagonalLength => Size;
        /// <summary>
        /// The eight corners.
        /// </summary>
        public GeoPoint[] Points => new GeoPoint[]
        {
            new GeoPoint(Xmin, Ymin, Zmin), new GeoPoint(Xmax, Ymin, Zmin), new GeoPoint(Xmax, Ymax, Zmin), new GeoPoint(Xmin, Ymax, Zmin),
            new GeoPoint(Xmin, Ymin, Zmax), new GeoPoint(Xmax, Ymin, Zmax), new GeoPoint(Xmax, Ymax, Zmax), new GeoPoint(Xmin, Ymax, Zmax)
        };
        public GeoPoint GetCenter()
        {
            return new GeoPoint((Xmin + Xmax) / 2.0, (Ymin + Ymax) / 2.0, (Zmin + Zmax) / 2.0);
        }
        /// <summary>
        /// The 2D extent of the cube's corners in the (unscaled) projection.
        /// </summary>
        public BoundingRect GetExtent(Projection projection)
        {
            BoundingRect res = BoundingRect.EmptyBoundingRect;
            if (IsEmpty) return res;
            foreach (GeoPoint p in Points) res.MinMax(projection.ProjectUnscaled(p));
            return res;
        }
        public void MinMax(GeoPoint p)
        {
            if (p.x < Xmin) Xmin = p.x;
            if (p.x > Xmax) Xmax = p.x;
            if (p.y < Ymin) Ymin = p.y;
            if (p.y > Ymax) Ymax = p.y;
            if (p.z < Zmin) Zmin = p.z;
            if (p.z > Zmax) Zmax = p.z;
        }
        public void MinMax(BoundingCube c)
        {
            if (c.IsEmpty) return;
            if (c.Xmin < Xmin) Xmin = c.Xmin;
            if (c.Xmax > Xmax) Xmax = c.Xmax;
            if (c.Ymin < Ymin) Ymin = c.Ymin;
            if (c.Ymax > Ymax) Ymax = c.Ymax;
            if (c.Zmin < Zmin) Zmin = c.Zmin;
            if (c.Zmax > Zmax) Zmax = c.Zmax;
        }
        public void MinMax(IEnumerable<RalveLin.GeoObject.IGeoObject> objects)
        {
            foreach (RalveLin.GeoObject.IGeoObject go in objects) MinMax(go.GetBoundingCube());
        }
        /// <summary>
        /// Grows the cube by <paramref name="d"/> on every side.
        /// </summary>
        public void Expand(double d)
        {
            if (IsEmpty) return;
            Xmin -= d; Xmax += d;
            Ymin -= d; Ymax += d;
            Zmin -= d; Zmax += d;
        }
        public bool Contains(GeoPoint p)
        {
            return p.x >= Xmin && p.x <= Xmax && p.y >= Ymin && p.y <= Ymax && p.z >= Zmin && p.z <= Zmax;
        }
        public bool Contains(GeoPoint p, double precision)
        {
            return p.x >= Xmin - precision && p.x <= Xmax + precision && p.y >= Ymin - precision && p.y <= Ymax + precision
                && p.z >= Zmin - precision && p.z <= Zmax + precision;
        }
        public bool Contains(BoundingCube c)
        {
            return c.Xmin >= Xmin && c.Xmax <= Xmax && c.Ymin >= Ymin && c.Ymax <= Ymax && c.Zmin >= Zmin && c.Zmax <= Zmax;
        }
        /// <summary>
        /// True if the two cubes have a common point (touching counts).
        /// </summary>
        public bool Interferes(BoundingCube c)
        {
            return !Disjoint(this, c);
        }
        /// <summary>
        /// True if the plane passes through the cube (touching counts).
        /// </summary>
        public bool Interferes(Plane plane)
        {
            if (IsEmpty) return false;
            bool pos = false, neg = false;
            foreach (GeoPoint p in Points)
            {
                double d = plane.Distance(p);
                if (d >= 0.0) pos = true;
                if (d <= 0.0) neg = true;
            }
            return pos && neg;
        }
        public static bool Disjoint(BoundingCube a, BoundingCube b)
        {
            if (a.IsEmpty || b.IsEmpty) return true;
            return a.Xmax < b.Xmin || b.Xmax < a.Xmin || a.Ymax < b.Ymin || b.Ymax < a.Ymin || a.Zmax < b.Zmin || b.Zmax < a.Zmin;
        }
        public override string ToString()
        {
            return "[" + Xmin + ", " + Xmax + "] [" + Ymin + ", " + Ymax + "] [" + Zmin + ", " + Zmax + "]";
        }
    }
}
