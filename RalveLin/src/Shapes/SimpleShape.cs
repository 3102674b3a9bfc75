using System;
using System.Collections.Generic;

namespace RalveLin.Shapes
{
    /// <summary>
    /// A connected region of the plane: a closed counterclockwise outline and closed holes inside it.
    /// </summary>
    [Serializable]
    public class SimpleShape
    {
        private Border outline;
        private Border[] holes;

        public SimpleShape(Border outline, params Border[] holes)
        {
            this.outline = outline;
            this.holes = holes ?? new Border[0];
        }
        /// <summary>
        /// With <paramref name="orient"/> the outline is made counterclockwise and the holes clockwise.
        /// </summary>
        public SimpleShape(Border outline, Border[] holes, bool orient) : this(outline, holes)
        {
            if (!orient) return;
            if (!this.outline.IsCounterClockwise) this.outline.Reverse();
            foreach (Border h in this.holes) if (h.IsCounterClockwise) h.Reverse();
        }
        public SimpleShape(SimpleShape other) : this(other.outline, other.holes)
        {
        }
        public Border Outline => outline;
        public Border[] Holes => holes;
        public int NumHoles => holes.Length;
        public Border Hole(int index)
        {
            return holes[index];
        }
        public bool Empty => outline == null || outline.IsEmpty;
        /// <summary>
        /// The area of the outline less the areas of the holes.
        /// </summary>
        public double Area
        {
            get
            {
                if (Empty) return 0.0;
                double a = outline.Area;
                foreach (Border h in holes) a -= h.Area;
                return a;
            }
        }
        public ICurve2D[] Segments
        {
            get
            {
                List<ICurve2D> res = new List<ICurve2D>(outline.Segments);
                foreach (Border h in holes) res.AddRange(h.Segments);
                return res.ToArray();
            }
        }
        public bool IsCounterClockwise()
        {
            return outline.IsCounterClockwise;
        }
        /// <summary>
        /// True if the borders are closed, don't cross themselves or each other, and the holes lie inside the outline.
        /// </summary>
        public bool CheckTopology()
        {
            if (Empty || !outline.IsClosed || outline.GetSelfIntersection(Precision.eps).Length != 0) return false;
            for (int i = 0; i < holes.Length; i++)
            {
                if (!holes[i].IsClosed || holes[i].GetSelfIntersection(Precision.eps).Length != 0) return false;
                if (holes[i].GetIntersectionPoints(outline, Precision.eps).Length != 0) return false;
                if (outline.GetPosition(holes[i].StartPoint) != Border.Position.Inside) return false;
                for (int j = i + 1; j < holes.Length; j++)
                {
                    if (holes[i].GetIntersectionPoints(holes[j], Precision.eps).Length != 0) return false;
                }
            }
            return true;
        }
        public SimpleShape Clone()
        {
            Border[] h = new Border[holes.Length];
            for (int i = 0; i < h.Length; i++) h[i] = holes[i].Clone();
            return new SimpleShape(outline.Clone(), h);
        }
        public BoundingRect GetExtent()
        {
            return outline.Extent;
        }
        /// <summary>
        /// Moves this shape in place.
        /// </summary>
        public void Move(double dx, double dy)
        {
            SimpleShape moved = GetModified(ModOp2D.Translate(dx, dy));
            outline = moved.outline;
            holes = moved.holes;
        }
        public SimpleShape GetModified(ModOp2D m)
        {
            Border[] h = new Border[holes.Length];
            for (int i = 0; i < h.Length; i++) h[i] = holes[i].GetModified(m);
            return new SimpleShape(outline.GetModified(m), h);
        }
        /// <summary>
        /// Position of the point with respect to the region: on the outline or a hole border, inside, outside.
        /// </summary>
        public Border.Position GetPosition(GeoPoint2D p, double precision)
        {
            Border.Position pos = outline.GetPosition(p, precision);
            if (pos != Border.Position.Inside) return pos;
            foreach (Border h in holes)
            {
                Border.Position hp = h.GetPosition(p, precision);
                if (hp == Border.Position.OnCurve) return Border.Position.OnCurve;
                if (hp == Border.Position.Inside) return Border.Position.Outside;
            }
            return Border.Position.Inside;
        }
        public Border.Position GetPosition(GeoPoint2D p)
        {
            return GetPosition(p, Precision.eps);
        }
        public bool Contains(GeoPoint2D p, bool withBorder)
        {
            Border.Position pos = GetPosition(p);
            return pos == Border.Position.Inside || (withBorder && pos == Border.Position.OnCurve);
        }
        /// <summary>
        /// The distance of the point from the region's borders (0 inside).
        /// </summary>
        public double Distance(GeoPoint2D p)
        {
            if (GetPosition(p) == Border.Position.Inside) return 0.0;
            double d = outline.GetMinDistance(p);
            foreach (Border h in holes) d = Math.Min(d, h.GetMinDistance(p));
            return d;
        }
        public GeoPoint2D GetSomeInnerPoint()
        {
            BoundingRect ext = GetExtent();
            for (int k = 1; k < 16; k++)
            {
                double y = ext.Bottom + ext.Height * (k % 2 == 1 ? 0.5 + 0.43 / k : 0.5 - 0.43 / k);
                Line2D l = new Line2D(new GeoPoint2D(ext.Left - 1.0, y), new GeoPoint2D(ext.Right + 1.0, y));
                double[] inside = Clip(l, true);
                double best = 0.0;
                GeoPoint2D res = GeoPoint2D.Invalid;
                for (int i = 0; i + 1 < inside.Length; i += 2)
                {
                    if (inside[i + 1] - inside[i] > best)
                    {
                        best = inside[i + 1] - inside[i];
                        res = l.PointAt((inside[i] + inside[i + 1]) / 2.0);
                    }
                }
                if (res.IsValid && GetPosition(res) == Border.Position.Inside) return res;
            }
            return outline.SomeInnerPoint;
        }
        /// <summary>
        /// The parts of <paramref name="curve"/> inside (<paramref name="returnInsideParts"/>) or outside the region as
        /// interleaved start and end positions on the curve.
        /// </summary>
        public double[] Clip(ICurve2D curve, bool returnInsideParts)
        {
            List<double> pars = new List<double> { 0.0 };
            pars.AddRange(outline.GetIntersectionParameters(curve));
            foreach (Border h in holes) pars.AddRange(h.GetIntersectionParameters(curve));
            pars.Add(1.0);
            pars.Sort();
            List<double> res = new List<double>();
            for (int i = 1; i < pars.Count; i++)
            {
                if (pars[i] - pars[i - 1] < 1e-10) continue;
                Border.Position pos = GetPosition(curve.PointAt((pars[i] + pars[i - 1]) / 2.0));
                bool take = returnInsideParts ? (pos == Border.Position.Inside || pos == Border.Position.OnCurve) : pos == Border.Position.Outside;
                if (!take) continue;
                if (res.Count > 0 && res[res.Count - 1] == pars[i - 1]) res[res.Count - 1] = pars[i];
                else
                {
                    res.Add(pars[i - 1]);
                    res.Add(pars[i]);
                }
            }
            return res.ToArray();
        }
        /// <summary>
        /// The parts of this shape on both sides of the (open) border that cuts it.
        /// </summary>
        public CompoundShape Split(Border cut)
        {
            return CompoundShape.Split(this, cut, Precision.eps);
        }
        public static CompoundShape Subtract(SimpleShape part1, SimpleShape part2, double precision)
        {
            return CompoundShape.Difference(new CompoundShape(part1), new CompoundShape(part2), precision);
        }
        public static CompoundShape Intersect(SimpleShape part1, SimpleShape part2, double precision)
        {
            return CompoundShape.Intersection(new CompoundShape(part1), new CompoundShape(part2), precision);
        }
        /// <summary>
        /// The region made smaller by <paramref name="d"/> on every border (larger for negative d).
        /// </summary>
        public CompoundShape Shrink(double d)
        {
            return new CompoundShape(this).Shrink(d);
        }
    }
}
