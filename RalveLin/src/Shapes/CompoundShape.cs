/*
 * Represents a region of the plane as a set of simple shapes and provides boolean operations,
 * splitting, offsetting and polyline approximation on it. The boolean operations orient every
 * border so the region lies on its left (OrientedCurves), cut each shape's curves where they meet
 * the other's (SplitAt), and classify each piece by its midpoint against the other shape
 * (Classify). The kept pieces are then joined into closed loops (Assemble), and FromLoops sorts
 * those loops into outlines and holes. Split and Shrink reuse SplitAt and Assemble with a cut line
 * or offset curves. Approximate replaces entries of the shared simpleShapes array in place, while
 * the other operations return new shapes.
 */
using System;
using System.Collections.Generic;

namespace RalveLin.Shapes
{
    /// <summary>
    /// A region of the plane made of disjoint <see cref="SimpleShape"/>s.
    /// </summary>
    [Serializable]
    public class CompoundShape
    {
        /// <summary>
        /// The array is stored as given, without a copy, and SimpleShapes hands out the same array,
        /// so every holder sees changes made by Approximate.
        /// </summary>
        private SimpleShape[] simpleShapes;

        public CompoundShape(params SimpleShape[] simpleShapes)
        {
            // A null argument becomes an empty array, so Empty, Area and the loops below never
            // meet null.
            this.simpleShapes = simpleShapes ?? new SimpleShape[0];
        }
        public SimpleShape[] SimpleShapes => simpleShapes;
        public bool Empty => simpleShapes.Length == 0;
        public double Area
        {
            get
            {
                double a = 0.0;
                // The areas are simply added: the simple shapes are taken to be disjoint, so no
                // overlap is subtracted.
                foreach (SimpleShape s in simpleShapes) a += s.Area;
                return a;
            }
        }
        public CompoundShape Clone()
        {
            SimpleShape[] s = new SimpleShape[simpleShapes.Length];
            for (int i = 0; i < s.Length; i++) s[i] = simpleShapes[i].Clone();
            return new CompoundShape(s);
        }
        public BoundingRect GetExtent()
        {
            BoundingRect res = BoundingRect.EmptyBoundingRect;
            // Starting from the empty rectangle, an empty shape returns EmptyBoundingRect.
            foreach (SimpleShape s in simpleShapes) res.MinMax(s.GetExtent());
            return res;
        }
        public CompoundShape GetModified(ModOp2D m)
        {
            SimpleShape[] s = new SimpleShape[simpleShapes.Length];
            for (int i = 0; i < s.Length; i++) s[i] = simpleShapes[i].GetModified(m);
            return new CompoundShape(s);
        }
        /// <summary>
        /// The shape projected from one plane into another (through 3D).
        /// </summary>
        public CompoundShape Project(Plane fromPlane, Plane toPlane)
        {
            // The projection is an affine map built from three projected points, so it can reuse
            // GetModified.
            return GetModified(Border.ProjectionModOp(fromPlane, toPlane));
        }
        public bool Contains(GeoPoint2D p, bool acceptOnCurve)
        {
            // The first simple shape that contains the point decides. A point on a border counts
            // only when acceptOnCurve is true, because that flag is passed on unchanged.
            foreach (SimpleShape s in simpleShapes) if (s.Contains(p, acceptOnCurve)) return true;
            return false;
        }
        /// <summary>
        /// The parts of <paramref name="curve"/> inside or outside the shape as interleaved start and end positions.
        /// </summary>
        public double[] Clip(ICurve2D curve, bool returnInsideParts)
        {
            if (simpleShapes.Length == 1) return simpleShapes[0].Clip(curve, returnInsideParts);
            // inside parts of all simple shapes (they are disjoint), merged and sorted
            List<double> inside = new List<double>();
            foreach (SimpleShape s in simpleShapes) inside.AddRange(s.Clip(curve, true));
            List<KeyValuePair<double, double>> iv = new List<KeyValuePair<double, double>>();
            // Pairs the interleaved values into (start, end) intervals. For example, shape A
            // giving [0.6, 0.8] and shape B giving [0.1, 0.3] sort to (0.1, 0.3), (0.6, 0.8).
            for (int i = 0; i + 1 < inside.Count; i += 2) iv.Add(new KeyValuePair<double, double>(inside[i], inside[i + 1]));
            iv.Sort((a, b) => a.Key.CompareTo(b.Key));
            List<double> res = new List<double>();
            if (returnInsideParts)
            {
                foreach (KeyValuePair<double, double> kv in iv)
                {
                    res.Add(kv.Key);
                    res.Add(kv.Value);
                }
                return res.ToArray();
            }
            // The outside parts are the gaps between the sorted inside intervals. With the example
            // above, this adds 0..0.1 and then 0.3..0.6, and the tail 0.8..1.0 is added after the
            // loop. Math.Max keeps last from moving back when an interval ends before an earlier
            // one.
            double last = 0.0;
            foreach (KeyValuePair<double, double> kv in iv)
            {
                if (kv.Key > last)
                {
                    res.Add(last);
                    res.Add(kv.Key);
                }
                last = Math.Max(last, kv.Value);
            }
            if (last < 1.0)
            {
                res.Add(last);
                res.Add(1.0);
            }
            return res.ToArray();
        }
        /// <summary>
        /// The shape bounded by the closed loops that the curves form (chained by their end points): loops inside an odd
        /// number of other loops are holes.
        /// </summary>
        public static CompoundShape CreateFromList(ICurve2D[] curves, double precision)
        {
            // Null curves are dropped. The chains hold clones, so the caller's curves are never
            // reversed or snapped.
            List<ICurve2D> rest = new List<ICurve2D>();
            foreach (ICurve2D c in curves) if (c != null) rest.Add(c);
            List<Border> loops = new List<Border>();
            while (rest.Count > 0)
            {
                List<ICurve2D> chain = new List<ICurve2D> { rest[0].Clone() };
                rest.RemoveAt(0);
                bool found = true;
                // A chain grows only at its end, and only until it closes within precision or no
                // remaining curve fits. Within that loop, the first fitting curve in list order is
                // taken, reversed when its end point is the one that meets.
                while (found && (chain[0].StartPoint | chain[chain.Count - 1].EndPoint) > precision)
                {
                    found = false;
                    GeoPoint2D end = chain[chain.Count - 1].EndPoint;
                    for (int i = 0; i < rest.Count; i++)
                    {
                        if ((rest[i].StartPoint | end) <= precision)
                        {
                            chain.Add(rest[i].Clone());
                        }
                        else if ((rest[i].EndPoint | end) <= precision)
                        {
                            chain.Add(rest[i].CloneReverse(true));
                        }
                        else continue;
                        rest.RemoveAt(i);
                        found = true;
                        break;
                    }
                }
                // A chain that doesn't close, or that encloses almost no area (|area| ≤
                // precision², e.g. 1e-4 for precision 0.01), is dropped. Its curves have already
                // left rest, so they are not tried again.
                if ((chain[0].StartPoint | chain[chain.Count - 1].EndPoint) <= precision && Math.Abs(Border.SignedArea(chain.ToArray())) > precision * precision)
                {
                    // The joints are snapped, but orientation is left alone because FromLoops
                    // fixes it by nesting.
                    loops.Add(new Border(chain.ToArray(), true, false));
                }
            }
            return FromLoops(loops, precision, true);
        }
        /// <summary>
        /// Makes simple shapes of closed loops: with <paramref name="byNesting"/> a loop inside an odd number of others is a
        /// hole (loops are reoriented), else counterclockwise loops are outlines and clockwise loops holes.
        /// </summary>
        internal static CompoundShape FromLoops(List<Border> loops, double precision, bool byNesting)
        {
            int n = loops.Count;
            double[] area = new double[n];
            bool[] isHole = new bool[n];
            // Each signed area is computed once. When a loop is reversed below, only the sign of
            // its area is flipped to match.
            for (int i = 0; i < n; i++) area[i] = Border.SignedArea(loops[i].Segments);
            for (int i = 0; i < n; i++)
            {
                if (byNesting)
                {
                    // Depth counts the loops of larger absolute area that contain the test point.
                    // Example: an outer square of area 100, a hole of area 25 in it, and an island
                    // of area 4 in the hole. The hole has depth 1 and becomes a hole; the island
                    // has depth 2 and becomes an outline.
                    int depth = 0;
                    GeoPoint2D p = InnerTestPoint(loops[i]);
                    for (int j = 0; j < n; j++)
                    {
                        if (i != j && Math.Abs(area[j]) > Math.Abs(area[i]) && loops[j].GetPosition(p, precision) == Border.Position.Inside) depth++;
                    }
                    isHole[i] = depth % 2 == 1;
                    // Makes outlines counterclockwise (positive area) and holes clockwise. This
                    // reverses the Border objects in the caller's list.
                    if (isHole[i] == (area[i] > 0))
                    {
                        loops[i].Reverse();
                        area[i] = -area[i];
                    }
                }
                else isHole[i] = area[i] < 0;
            }
            List<int> outlines = new List<int>();
            for (int i = 0; i < n; i++) if (!isHole[i]) outlines.Add(i);
            Dictionary<int, List<Border>> holesOf = new Dictionary<int, List<Border>>();
            foreach (int o in outlines) holesOf[o] = new List<Border>();
            // Each hole goes to the smallest larger outline that contains its test point. A hole
            // with no such outline is left out of the result.
            for (int i = 0; i < n; i++)
            {
                if (!isHole[i]) continue;
                GeoPoint2D p = InnerTestPoint(loops[i]);
                int best = -1;
                foreach (int o in outlines)
                {
                    // only a larger loop holds a hole: a loop of the same size is the hole's own outline traced the other way
                    if (Math.Abs(area[o]) <= Math.Abs(area[i]) + precision * precision) continue;
                    if (loops[o].GetPosition(p, precision) != Border.Position.Inside) continue;
                    if (best < 0 || Math.Abs(area[o]) < Math.Abs(area[best])) best = o;
                }
                if (best >= 0) holesOf[best].Add(loops[i]);
            }
            List<SimpleShape> res = new List<SimpleShape>();
            foreach (int o in outlines) res.Add(new SimpleShape(loops[o], holesOf[o].ToArray()));
            return new CompoundShape(res.ToArray());
        }
        /// <summary>
        /// A point close to the border used to decide in which other border it lies (the middle of its first segment).
        /// </summary>
        private static GeoPoint2D InnerTestPoint(Border b)
        {
            // The point lies on b itself. If it is within precision of another loop, GetPosition
            // gives OnCurve, so that loop is not counted as containing b.
            return b.Segments[0].PointAt(0.5);
        }
        private enum BooleanOperation
        {
            Union,
            Intersection,
            Difference,
            Split
        }
        /// <summary>
        /// The borders of the simple shapes with the region on the left: outlines counterclockwise, holes clockwise.
        /// </summary>
        private List<ICurve2D> OrientedCurves()
        {
            List<ICurve2D> res = new List<ICurve2D>();
            foreach (SimpleShape s in simpleShapes)
            {
                // Both outline and holes are copied by GetClonedSegments, so later trimming and
                // reversing never touches this shape.
                Border o = s.Outline.IsCounterClockwise ? s.Outline : s.Outline.CloneReverse(true);
                res.AddRange(o.GetClonedSegments());
                foreach (Border h in s.Holes)
                {
                    Border hh = h.IsCounterClockwise ? h.CloneReverse(true) : h;
                    res.AddRange(hh.GetClonedSegments());
                }
            }
            return res;
        }
        /// <summary>
        /// The curves split where they meet any of the <paramref name="others"/> (crossings and the ends of common parts).
        /// </summary>
        internal static List<ICurve2D> SplitAt(List<ICurve2D> curves, List<ICurve2D> others, double precision)
        {
            List<ICurve2D> res = new List<ICurve2D>();
            foreach (ICurve2D c in curves)
            {
                // Parameters 0 and 1 are always present, so the pieces cover the whole curve. len
                // turns parameter spans into approximate lengths for the minimum piece size.
                List<double> pars = new List<double> { 0.0, 1.0 };
                double len = Math.Max(c.Length, precision);
                foreach (ICurve2D o in others)
                {
                    // The bounding-box test skips curves that can't meet; the other box is grown
                    // by precision so touching curves are still examined.
                    if (!c.GetExtent().Interferes(Inflated(o.GetExtent(), precision))) continue;
                    foreach (GeoPoint2DWithParameter ip in c.Intersect(o))
                    {
                        // Only interior positions of c split it. The small tolerance on o's
                        // parameter keeps crossings at o's own ends.
                        if (ip.par1 > 0.0 && ip.par1 < 1.0 && ip.par2 >= -1e-9 && ip.par2 <= 1.0 + 1e-9) pars.Add(ip.par1);
                    }
                    // End points of o that lie on c also split c. This cuts c where a common
                    // overlapping stretch begins or ends, which yields no crossing point.
                    foreach (GeoPoint2D ep in new GeoPoint2D[] { o.StartPoint, o.EndPoint })
                    {
                        double t = c.PositionOf(ep);
                        if (t > 0.0 && t < 1.0 && (c.PointAt(t) | ep) <= precision) pars.Add(t);
                    }
                }
                pars.Sort();
                for (int i = 1; i < pars.Count; i++)
                {
                    // Skips duplicates and pieces no longer than precision. Example: with len 10
                    // and precision 0.001, spans up to 1e-4 in parameter are dropped.
                    if ((pars[i] - pars[i - 1]) * len <= precision) continue;
                    // An uncut curve is cloned whole instead of being trimmed.
                    ICurve2D piece = (pars[i - 1] == 0.0 && pars[i] == 1.0) ? c.Clone() : c.Trim(pars[i - 1], pars[i]);
                    if (piece != null) res.Add(piece);
                }
            }
            return res;
        }
        private static BoundingRect Inflated(BoundingRect r, double d)
        {
            r.Inflate(d);
            return r;
        }
        /// <summary>
        /// Where the piece lies relative to the shape: 1 inside, -1 outside, 2 on the border in the same direction,
        /// -2 on the border in the opposite direction.
        /// </summary>
        private static int Classify(ICurve2D piece, CompoundShape shape, List<ICurve2D> shapeCurves, double precision)
        {
            // The midpoint stands for the whole piece, since pieces were split at every meeting
            // with the other shape's curves.
            GeoPoint2D m = piece.PointAt(0.5);
            foreach (SimpleShape s in shape.simpleShapes)
            {
                Border.Position pos = s.GetPosition(m, precision);
                if (pos == Border.Position.Inside) return 1;
                // On a shared border, the direction of the nearest border curve tells whether both
                // regions lie on the same side. A positive dot product means the same direction.
                if (pos == Border.Position.OnCurve)
                {
                    ICurve2D nearest = null;
                    double best = double.MaxValue;
                    foreach (ICurve2D c in shapeCurves)
                    {
                        double d = c.MinDistance(m);
                        if (d < best)
                        {
                            best = d;
                            nearest = c;
                        }
                    }
                    // PositionOf is clamped so DirectionAt is asked within the curve.
                    double t = Math.Max(0.0, Math.Min(1.0, nearest.PositionOf(m)));
                    return piece.DirectionAt(0.5) * nearest.DirectionAt(t) > 0 ? 2 : -2;
                }
            }
            return -1;
        }
        private static CompoundShape Boolean(CompoundShape part1, CompoundShape part2, BooleanOperation op, double precision)
        {
            // A non-positive precision is replaced by Precision.eps.
            if (precision <= 0.0) precision = Precision.eps;
            List<ICurve2D> c1 = part1.OrientedCurves(), c2 = part2.OrientedCurves();
            List<ICurve2D> p1 = SplitAt(c1, c2, precision), p2 = SplitAt(c2, c1, precision);
            List<ICurve2D> keep = new List<ICurve2D>();
            foreach (ICurve2D p in p1)
            {
                int k = Classify(p, part2, c2, precision);
                switch (op)
                {
                    // Shared border parts in the same direction are kept only from part1. The
                    // second loop below keeps only outside pieces of part2, so no border is
                    // doubled.
                    case BooleanOperation.Union: if (k == -1 || k == 2) keep.Add(p); break;
                    case BooleanOperation.Intersection: if (k == 1 || k == 2) keep.Add(p); break;
                    // Shared border parts in opposite directions are where the two regions touch
                    // from opposite sides. Those parts of part1 stay as the edge of the
                    // difference.
                    case BooleanOperation.Difference: if (k == -1 || k == -2) keep.Add(p); break;
                }
            }
            foreach (ICurve2D p in p2)
            {
                int k = Classify(p, part1, c1, precision);
                switch (op)
                {
                    case BooleanOperation.Union: if (k == -1) keep.Add(p); break;
                    case BooleanOperation.Intersection: if (k == 1) keep.Add(p); break;
                    // Pieces of part2 inside part1 become the new edge of the difference. They are
                    // reversed so that the remaining region lies on their left.
                    case BooleanOperation.Difference: if (k == 1) keep.Add(p.CloneReverse(true)); break;
                }
            }
            return Assemble(keep, precision);
        }
        /// <summary>
        /// Joins pieces (region on their left) into closed loops, at branch points taking the leftmost turn, and makes
        /// shapes of them.
        /// </summary>
        private static CompoundShape Assemble(List<ICurve2D> pieces, double precision)
        {
            List<ICurve2D> rest = new List<ICurve2D>(pieces);
            List<Border> loops = new List<Border>();
            while (rest.Count > 0)
            {
                List<ICurve2D> loop = new List<ICurve2D> { rest[0] };
                rest.RemoveAt(0);
                GeoPoint2D start = loop[0].StartPoint;
                // Follows pieces from the loop's start until the walk returns to that start point.
                while ((loop[loop.Count - 1].EndPoint | start) > precision)
                {
                    ICurve2D last = loop[loop.Count - 1];
                    GeoVector2D din = last.EndDirection;
                    int best = -1;
                    double bestTurn = double.MinValue;
                    for (int i = 0; i < rest.Count; i++)
                    {
                        if ((rest[i].StartPoint | last.EndPoint) > precision) continue;
                        GeoVector2D dout = rest[i].StartDirection;
                        // The signed turn lies in (−π, π] and is positive to the left. Example:
                        // din (1,0) and dout (0,1) give cross product 1 and dot product 0, so the
                        // turn is π/2. The leftmost turn keeps the smallest loop with the region
                        // on its left.
                        double turn = Math.Atan2(din ^ dout, din * dout);
                        // going back the way it came (a cut walked both ways) is the last choice, not a left turn
                        if (turn > Math.PI - 1e-6) turn = -Math.PI;
                        if (turn > bestTurn)
                        {
                            bestTurn = turn;
                            best = i;
                        }
                    }
                    // At a dead end the loop is abandoned. Its pieces are already removed from
                    // rest and are lost.
                    if (best < 0) break;
                    loop.Add(rest[best]);
                    rest.RemoveAt(best);
                }
                if ((loop[loop.Count - 1].EndPoint | start) <= precision && Math.Abs(Border.SignedArea(loop.ToArray())) > precision * precision)
                {
                    loops.Add(new Border(loop.ToArray(), true, false));
                }
            }
            // Orientation alone decides here: counterclockwise loops become outlines and clockwise
            // loops become holes.
            return FromLoops(loops, precision, false);
        }
        public static CompoundShape Union(CompoundShape part1, CompoundShape part2, double precision)
        {
            return Boolean(part1, part2, BooleanOperation.Union, precision);
        }
        public static CompoundShape Difference(CompoundShape part1, CompoundShape part2, double precision)
        {
            return Boolean(part1, part2, BooleanOperation.Difference, precision);
        }
        public static CompoundShape Intersection(CompoundShape part1, CompoundShape part2, double precision)
        {
            return Boolean(part1, part2, BooleanOperation.Intersection, precision);
        }
        /// <summary>
        /// The region cut into its parts by the (open) border <paramref name="cut"/>.
        /// </summary>
        internal static CompoundShape Split(SimpleShape shape, Border cut, double precision)
        {
            CompoundShape cs = new CompoundShape(shape);
            // All border pieces are kept, each in its region-on-the-left orientation.
            List<ICurve2D> c1 = cs.OrientedCurves();
            List<ICurve2D> cutCurves = new List<ICurve2D>(cut.GetClonedSegments());
            List<ICurve2D> p1 = SplitAt(c1, cutCurves, precision);
            List<ICurve2D> p2 = SplitAt(cutCurves, c1, precision);
            List<ICurve2D> keep = new List<ICurve2D>(p1);
            foreach (ICurve2D p in p2)
            {
                // Cut pieces on the shape's border or outside it are dropped. Inside pieces are
                // kept in both directions, so the regions on either side each get the cut as an
                // edge.
                if (shape.GetPosition(p.PointAt(0.5), precision) != Border.Position.Inside) continue;
                keep.Add(p);
                keep.Add(p.CloneReverse(true));
            }
            return Assemble(keep, precision);
        }
        /// <summary>
        /// The region made smaller by <paramref name="d"/> on every border (larger for negative d): the points of the region
        /// (of the outside for negative d) at least |d| away from its borders.
        /// </summary>
        public CompoundShape Shrink(double d)
        {
            // Zero distance returns a copy, never the same object.
            if (d == 0.0) return Clone();
            // Precision scales with the distance: for d = 100 it is 1e-5, unless Precision.eps is
            // larger.
            double precision = Math.Max(Precision.eps, Math.Abs(d) * 1e-7);
            List<ICurve2D> borderCurves = OrientedCurves();
            // the offset of every border, the gaps at the corners closed by arcs about the corner
            List<ICurve2D> raw = new List<ICurve2D>();
            foreach (SimpleShape s in simpleShapes)
            {
                Border o = s.Outline.IsCounterClockwise ? s.Outline : s.Outline.CloneReverse(true);
                // With the region on the left, offsetting to the left by a positive d moves into
                // the region.
                raw.AddRange(OffsetLoop(o.Segments, d, precision));
                foreach (Border h in s.Holes)
                {
                    Border hh = h.IsCounterClockwise ? h.CloneReverse(true) : h;
                    raw.AddRange(OffsetLoop(hh.Segments, d, precision));
                }
            }
            // split at all crossings and keep the pieces that are far enough from the borders on the right side
            List<ICurve2D> pieces = SplitAt(raw, raw, precision);
            List<ICurve2D> keep = new List<ICurve2D>();
            // Pieces whose midpoint is closer than about |d| to an original border come from
            // overlapping offsets and are dropped. The factor 1 − 1e-6 and the subtracted
            // precision keep true offset pieces, which lie exactly |d| away.
            double minDist = Math.Abs(d) * (1 - 1e-6) - precision;
            foreach (ICurve2D p in pieces)
            {
                GeoPoint2D m = p.PointAt(0.5);
                double dist = double.MaxValue;
                foreach (ICurve2D c in borderCurves) dist = Math.Min(dist, c.MinDistance(m));
                if (dist < minDist) continue;
                bool inside = Contains(m, false);
                // A positive d keeps pieces inside the original region; a negative d keeps pieces
                // outside it.
                if (inside != d > 0) continue;
                keep.Add(p);
            }
            return Assemble(keep, precision);
        }
        /// <summary>
        /// The parallel curves of a closed loop at distance <paramref name="d"/> to the left, with arcs of radius |d| about
        /// the corners where neighbouring parallels don't meet.
        /// </summary>
        internal static List<ICurve2D> OffsetLoop(ICurve2D[] loop, double d, double precision)
        {
            List<ICurve2D> res = new List<ICurve2D>();
            int n = loop.Length;
            ICurve2D[] off = new ICurve2D[n];
            // A null parallel is skipped, and the corners on either side of it get no arc.
            for (int i = 0; i < n; i++) off[i] = loop[i].Parallel(d, false, precision, 0.0);
            for (int i = 0; i < n; i++)
            {
                if (off[i] != null) res.Add(off[i]);
                // The modulo joins the last offset back to the first one, closing the loop.
                ICurve2D a = off[i], b = off[(i + 1) % n];
                if (a == null || b == null) continue;
                GeoPoint2D v = loop[i].EndPoint;
                GeoPoint2D p1 = a.EndPoint, p2 = b.StartPoint;
                if ((p1 | p2) <= precision) continue;
                GeoVector2D r1 = p1 - v, r2 = p2 - v;
                // The signed angle from r1 to r2 becomes the arc's sweep about the original
                // vertex, with radius |d|. Example: r1 = (1,0) and r2 = (0,1) give a
                // counterclockwise sweep of π/2.
                double sweep = Math.Atan2(r1 ^ r2, r1 * r2);
                res.Add(new Arc2D(v, Math.Abs(d), new Angle(r1.x, r1.y), new SweepAngle(sweep)));
            }
            return res;
        }
        /// <summary>
        /// Replaces the borders by polylines that deviate at most <paramref name="precision"/> from them.
        /// </summary>
        public void Approximate(bool linesOnly, double precision)
        {
            for (int i = 0; i < simpleShapes.Length; i++)
            {
                // The new shapes replace entries of the shared array, so every holder of
                // SimpleShapes sees the change.
                SimpleShape s = simpleShapes[i];
                Border[] h = new Border[s.NumHoles];
                for (int j = 0; j < h.Length; j++) h[j] = ApproximateBorder(s.Hole(j), precision);
                simpleShapes[i] = new SimpleShape(ApproximateBorder(s.Outline, precision), h);
            }
        }
        private static Border ApproximateBorder(Border b, double precision)
        {
            List<ICurve2D> res = new List<ICurve2D>();
            foreach (ICurve2D c in b.Segments)
            {
                // Lines are already exact and are only copied.
                if (c is Line2D)
                {
                    res.Add(c.Clone());
                    continue;
                }
                List<GeoPoint2D> pts = new List<GeoPoint2D> { c.StartPoint };
                // Starting with 4 intervals lets curves whose midpoint falls on the chord still be
                // sampled, such as a full circle whose ends coincide.
                int n = 4;
                for (int i = 0; i < n; i++) ApproximateCurve(c, (double)i / n, (double)(i + 1) / n, precision, 0, pts);
                for (int i = 1; i < pts.Count; i++) res.Add(new Line2D(pts[i - 1], pts[i]));
            }
            return new Border(res.ToArray());
        }
        private static void ApproximateCurve(ICurve2D c, double t0, double t1, double precision, int depth, List<GeoPoint2D> pts)
        {
            GeoPoint2D a = c.PointAt(t0), b = c.PointAt(t1);
            double tm = (t0 + t1) / 2.0;
            // Halves the interval until the curve's midpoint lies within precision of the chord,
            // or the depth reaches 16. That caps each quarter at 2^16 segments.
            if (depth < 16 && Geometry.DistPL(c.PointAt(tm), a, b) > precision)
            {
                ApproximateCurve(c, t0, tm, precision, depth + 1, pts);
                ApproximateCurve(c, tm, t1, precision, depth + 1, pts);
                return;
            }
            // Only the end point is appended. The start is already in the list, so the points form
            // one continuous chain.
            pts.Add(b);
        }
    }
}
