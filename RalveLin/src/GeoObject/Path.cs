/*
 * Models a composite curve as an array of sub-curves, each starting within Precision.eps of where
 * the previous one ends; Set and Add check this before they store anything. The position range
 * 0..1 is split into equal shares, one per sub-curve, and Segment turns a position into a
 * sub-curve index and a local position for PointAt, DirectionAt and Trim. The static builders
 * chain loose curves greedily by matching end points, reversing curves where needed. Changes to
 * the array run inside Changing blocks. Clone and CopyGeometry copy the sub-curves deeply, whereas
 * Set, Add and FromSegments store the given curve objects themselves.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A chain of curves, each starting where the previous one ends. Each curve takes the same share
    /// of the position range 0..1.
    /// </summary>
    [Serializable]
    public partial class Path : GeneralCurve, ICurve, ISerializable
    {
        /// <summary>
        /// How SetPoint moves the neighbouring curves of a vertex.
        /// </summary>
        public enum ModificationMode
        {
            keepAngle,
            keepDirection
        }

        /// <summary>
        /// Starts as an empty array; the per-curve position share is 1 / Length.
        /// </summary>
        private ICurve[] subCurves = new ICurve[0];

        protected Path() { }
        /// <summary>
        /// The path of straight lines through the points.
        /// </summary>
        public Path(GeoPoint[] points)
        {
            // n points give n - 1 lines, and zero or one point give an empty path instead of a
            // negative array length.
            subCurves = new ICurve[Math.Max(0, points.Length - 1)];
            for (int i = 0; i < subCurves.Length; ++i) subCurves[i] = Line.MakeLine(points[i], points[i + 1]);
        }
        public static Path Construct() => new Path();
        /// <summary>
        /// A path of the given segments (in this order); null if they are not connected.
        /// </summary>
        public static Path FromSegments(IEnumerable<ICurve> segments, bool allowReorder)
        {
            // Only the references are copied: the curves go into the path as they are, and the
            // reordering branch may reverse them in place.
            ICurve[] curves = new List<ICurve>(segments).ToArray();
            Path res = Construct();
            // First try the segments exactly in the given order and orientation.
            if (res.Set(curves)) return res;
            if (!allowReorder) return null;
            // the segments may come in any order and orientation: they must form exactly one chain
            Path[] chains = FromSegments(curves);
            // With reordering, the segments must all end up in one chain, otherwise null.
            return chains.Length == 1 ? chains[0] : null;
        }
        /// <summary>
        /// Connects the segments to paths: each path is a maximal chain of segments meeting at their ends
        /// (segments are reversed where needed).
        /// </summary>
        public static Path[] FromSegments(IEnumerable<ICurve> segments)
        {
            // Greedy chaining: take the first open segment, repeatedly look for any segment
            // touching either end of the chain (reversing it if needed), and close the chain when
            // none fits. For example A(0→1), B(2→1), C(2→3) become A, reversed B (1→2), C.
            List<ICurve> open = new List<ICurve>(segments);
            List<Path> res = new List<Path>();
            while (open.Count > 0)
            {
                List<ICurve> chain = new List<ICurve> { open[0] };
                open.RemoveAt(0);
                bool found = true;
                while (found)
                {
                    found = false;
                    for (int i = 0; i < open.Count; ++i)
                    {
                        ICurve c = open[i];
                        // Recomputed on every try because the chain may have grown at either end.
                        GeoPoint end = chain[chain.Count - 1].EndPoint, start = chain[0].StartPoint;
                        if ((c.StartPoint | end) < Precision.eps) chain.Add(c);
                        else if ((c.EndPoint | end) < Precision.eps) { c.Reverse(); chain.Add(c); }
                        else if ((c.EndPoint | start) < Precision.eps) chain.Insert(0, c);
                        else if ((c.StartPoint | start) < Precision.eps) { c.Reverse(); chain.Insert(0, c); }
                        else continue;
                        open.RemoveAt(i);
                        found = true;
                        // After RemoveAt the indices have shifted, so the scan starts over with
                        // the updated chain ends.
                        break;
                    }
                }
                Path p = Construct();
                p.Set(chain.ToArray());
                res.Add(p);
            }
            return res.ToArray();
        }
        /// <summary>
        /// The path of <paramref name="startWith"/> and the accepted curves of the model that connect to it end to end
        /// (copies, reversed where needed; <paramref name="flatten"/> looks into blocks and paths); null without a start curve.
        /// </summary>
        public static Path CreateFromModel(ICurve startWith, Model model, bool flatten, Func<IGeoObject, bool> accept)
        {
            // Collect gathers candidate curves, skipping startWith itself by reference and
            // recursing into blocks and paths only when flatten is set; accept filters the single
            // curves, and null accepts all of them.
            if (startWith == null) return null;
            List<ICurve> pool = new List<ICurve>();
            void Collect(IGeoObject go)
            {
                if (ReferenceEquals(go, startWith)) return;
                if (flatten && go is Block block)
                {
                    foreach (IGeoObject child in block.Children) Collect(child);
                    return;
                }
                if (flatten && go is Path path)
                {
                    foreach (ICurve sub in path.SubCurves) Collect(sub);
                    return;
                }
                if (go is ICurve curve && (accept == null || accept(go))) pool.Add(curve);
            }
            if (model != null) foreach (IGeoObject go in model) Collect(go);
            // startWith and each matched model curve are cloned, so reversing during chaining
            // leaves the model objects untouched.
            List<ICurve> chain = new List<ICurve> { startWith.Clone() };
            bool found = true;
            // Growing stops once the chain closes on itself (start meets end) or a full scan
            // attaches nothing.
            while (found && (chain[0].StartPoint | chain[chain.Count - 1].EndPoint) > Precision.eps)
            {
                found = false;
                GeoPoint start = chain[0].StartPoint, end = chain[chain.Count - 1].EndPoint;
                for (int i = 0; i < pool.Count; ++i)
                {
                    ICurve c = pool[i].Clone();
                    if ((c.StartPoint | end) < Precision.eps) chain.Add(c);
                    else if ((c.EndPoint | end) < Precision.eps) { c.Reverse(); chain.Add(c); }
                    else if ((c.EndPoint | start) < Precision.eps) chain.Insert(0, c);
                    else if ((c.StartPoint | start) < Precision.eps) { c.Reverse(); chain.Insert(0, c); }
                    else continue;
                    pool.RemoveAt(i);
                    found = true;
                    break;
                }
            }
            Path res = Construct();
            // Null if the collected chain does not pass the connection check of Set.
            return res.Set(chain.ToArray()) ? res : null;
        }

        /// <summary>
        /// Sets the curves; false (and nothing changed) if one does not start where the previous ends.
        /// </summary>
        public bool Set(ICurve[] curves)
        {
            // An empty array passes and gives an empty path; every junction must be within
            // Precision.eps.
            if (curves == null) return false;
            for (int i = 1; i < curves.Length; ++i)
            {
                if ((curves[i - 1].EndPoint | curves[i].StartPoint) > Precision.eps) return false;
            }
            using (new Changing(this))
            {
                // Only the array is cloned; the path keeps the caller's curve objects.
                subCurves = (ICurve[])curves.Clone();
                InvalidateSecondaryData();
            }
            return true;
        }
        /// <summary>
        /// Appends the curve; false (and nothing changed) if it does not start where the path ends.
        /// </summary>
        public bool Add(ICurve curve)
        {
            // An empty path accepts any curve.
            if (subCurves.Length > 0 && (subCurves[subCurves.Length - 1].EndPoint | curve.StartPoint) > Precision.eps) return false;
            ICurve[] c = new ICurve[subCurves.Length + 1];
            subCurves.CopyTo(c, 0);
            c[subCurves.Length] = curve;
            using (new Changing(this))
            {
                subCurves = c;
            }
            return true;
        }
        /// <summary>
        /// A copy of the array, though the curves in it are the path's own; Curve(index) returns
        /// one of them directly.
        /// </summary>
        public ICurve[] Curves => (ICurve[])subCurves.Clone();
        public int CurveCount => subCurves.Length;
        public int Count => subCurves.Length;
        public ICurve Curve(int index) => subCurves[index];
        public override ICurve[] SubCurves => Curves;
        public override bool IsComposed => true;
        /// <summary>
        /// An empty path is never closed; a single curve whose start meets its end makes the path
        /// closed.
        /// </summary>
        public override bool IsClosed => subCurves.Length > 0 && (subCurves[0].StartPoint | subCurves[subCurves.Length - 1].EndPoint) < Precision.eps;
        public GeoPoint[] Vertices
        {
            get
            {
                List<GeoPoint> res = new List<GeoPoint>();
                if (subCurves.Length == 0) return res.ToArray();
                res.Add(subCurves[0].StartPoint);
                foreach (ICurve c in subCurves) res.Add(c.EndPoint);
                // A closed path would otherwise list its start twice, e.g. a triangle of three
                // lines gives 3 vertices instead of 4.
                if (IsClosed) res.RemoveAt(res.Count - 1);
                return res.ToArray();
            }
        }
        /// <summary>
        /// Moves vertex <paramref name="index"/>; the curves meeting there follow.
        /// </summary>
        public void SetPoint(int index, GeoPoint p, ModificationMode mode)
        {
            using (new Changing(this))
            {
                // Vertex index is the start of curve index and the end of curve index - 1; index
                // == Count moves only the end of the last curve.
                if (index < subCurves.Length) subCurves[index].StartPoint = p;
                if (index > 0) subCurves[index - 1].EndPoint = p;
                else if (IsClosed) subCurves[subCurves.Length - 1].EndPoint = p;
            }
        }
        /// <summary>
        /// Moves the end point of curve <paramref name="endOfCurve"/> and the start point of curve
        /// <paramref name="startOfCurve"/> to <paramref name="p"/> (-1: no such curve).
        /// </summary>
        public void SetPoint(int endOfCurve, int startOfCurve, GeoPoint p)
        {
            using (new Changing(this))
            {
                // -1 skips that side, so a single curve end can be moved alone.
                if (endOfCurve >= 0) subCurves[endOfCurve].EndPoint = p;
                if (startOfCurve >= 0) subCurves[startOfCurve].StartPoint = p;
            }
        }
        /// <summary>
        /// Replaces sub-paths by their curves and polylines by their lines.
        /// </summary>
        public void Flatten()
        {
            List<ICurve> res = new List<ICurve>();
            foreach (ICurve c in subCurves)
            {
                if (c is Path p)
                {
                    // Nested paths are flattened recursively (changing them in place) and their
                    // curves taken over.
                    p.Flatten();
                    res.AddRange(p.subCurves);
                }
                else if (c is Polyline polyline)
                {
                    GeoPoint[] v = polyline.Vertices;
                    for (int i = 0; i < (polyline.IsClosed ? v.Length : v.Length - 1); ++i)
                    {
                        // Polyline edges of zero length are dropped; a closed polyline also yields
                        // its closing edge through the modulo.
                        if ((v[i] | v[(i + 1) % v.Length]) > Precision.eps) res.Add(Line.TwoPoints(v[i], v[(i + 1) % v.Length]));
                    }
                }
                else res.Add(c);
            }
            using (new Changing(this))
            {
                subCurves = res.ToArray();
            }
        }
        /// <summary>
        /// A closed path starts with curve <paramref name="n"/> afterwards.
        /// </summary>
        public void CyclicalPermutation(int n)
        {
            int count = subCurves.Length;
            if (count == 0) return;
            // n is brought into 0..count-1, so negative values work, e.g. count 4 and n = -1 give
            // 3.
            n = ((n % count) + count) % count;
            ICurve[] res = new ICurve[count];
            for (int i = 0; i < count; ++i) res[i] = subCurves[(i + n) % count];
            using (new Changing(this))
            {
                subCurves = res;
            }
        }
        /// <summary>
        /// Turns a closed path so that its start vertex is the one closest to the start of <paramref name="reference"/>.
        /// </summary>
        public bool BestCyclicalPosition(Path reference)
        {
            if (!IsClosed || reference == null || reference.CurveCount == 0 || subCurves.Length == 0) return false;
            GeoPoint start = reference.StartPoint;
            int best = 0;
            double bestDist = double.MaxValue;
            for (int i = 0; i < subCurves.Length; ++i)
            {
                // Distance from each curve start to the reference start; on ties the earlier curve
                // is kept.
                double d = subCurves[i].StartPoint | start;
                if (d < bestDist) { bestDist = d; best = i; }
            }
            CyclicalPermutation(best);
            return true;
        }

        protected override double[] GetBasePoints()
        {
            // One base position per curve boundary, e.g. 3 curves give {0, 1/3, 2/3, 1}; an empty
            // path gives {0, 1}.
            int n = Math.Max(1, subCurves.Length);
            double[] res = new double[n + 1];
            for (int i = 0; i <= n; ++i) res[i] = (double)i / n;
            return res;
        }
        private int Segment(double position, out double local)
        {
            int n = subCurves.Length;
            // The index is clamped to 0..n-1, so position 1 falls into the last curve with local
            // 1. For n = 4, position 0.6 gives curve 2 at local 0.4. Positions outside 0..1 give
            // local values outside 0..1, e.g. 1.1 gives curve 3 at local 1.4.
            int i = Math.Max(0, Math.Min(n - 1, (int)Math.Floor(position * n)));
            local = position * n - i;
            return i;
        }
        public override GeoPoint PointAt(double position)
        {
            int i = Segment(position, out double t);
            return subCurves[i].PointAt(t);
        }
        public override GeoVector DirectionAt(double position)
        {
            int i = Segment(position, out double t);
            // Chain rule: local = position * n - i, so the derivative with respect to the path
            // position is n times that of the sub-curve.
            return subCurves.Length * subCurves[i].DirectionAt(t);
        }
        public override GeoPoint StartPoint
        {
            // An empty path has no curve 0, so the getter throws IndexOutOfRangeException.
            get => subCurves[0].StartPoint;
            // Going through SetPoint means a closed path also moves the end of its last curve.
            set => SetPoint(0, value, ModificationMode.keepAngle);
        }
        public override GeoPoint EndPoint
        {
            get => subCurves[subCurves.Length - 1].EndPoint;
            set
            {
                using (new Changing(this))
                {
                    // Only the last curve moves, even on a closed path.
                    subCurves[subCurves.Length - 1].EndPoint = value;
                }
            }
        }
        public override double Length
        {
            get
            {
                double l = 0.0;
                foreach (ICurve c in subCurves) l += c.Length;
                return l;
            }
        }
        public override double PositionOf(GeoPoint p)
        {
            double best = 0.0, bestDist = double.MaxValue;
            for (int i = 0; i < subCurves.Length; ++i)
            {
                // The local position is clamped to the curve so that only points on the path are
                // compared; the winner maps to (i + t) / n, e.g. curve 1 of 2 at t = 0.5 gives
                // 0.75.
                double t = Math.Max(0.0, Math.Min(1.0, subCurves[i].PositionOf(p)));
                double d = p | subCurves[i].PointAt(t);
                if (d < bestDist) { bestDist = d; best = (i + t) / subCurves.Length; }
            }
            return best;
        }
        public override void Reverse()
        {
            // The same curve objects are reordered and each is reversed in place.
            ICurve[] res = new ICurve[subCurves.Length];
            for (int i = 0; i < res.Length; ++i)
            {
                res[i] = subCurves[subCurves.Length - 1 - i];
                res[i].Reverse();
            }
            using (new Changing(this))
            {
                subCurves = res;
            }
        }
        public override void Trim(double startPos, double endPos)
        {
            // For n = 4, Trim(0.1, 0.6) keeps curve 0 from local 0.4, curve 1 whole and curve 2 up
            // to local 0.4; when both ends fall in one curve it is trimmed once from t0 to t1.
            int i0 = Segment(startPos, out double t0), i1 = Segment(endPos, out double t1);
            List<ICurve> res = new List<ICurve>();
            for (int i = i0; i <= i1; ++i)
            {
                // Clones keep trimming away from curve objects that might be shared with other
                // paths or callers.
                ICurve c = subCurves[i].Clone();
                double s = i == i0 ? t0 : 0.0, e = i == i1 ? t1 : 1.0;
                if (s > 0.0 || e < 1.0) c.Trim(s, e);
                res.Add(c);
            }
            using (new Changing(this))
            {
                subCurves = res.ToArray();
            }
        }
        public override ICurve[] Split(double position)
        {
            // Positions at or beyond the ends give a single copy instead of an empty piece.
            if (position <= 0.0 || position >= 1.0) return new ICurve[] { (ICurve)Clone() };
            Path p1 = (Path)Clone(), p2 = (Path)Clone();
            p1.Trim(0.0, position);
            p2.Trim(position, 1.0);
            return new ICurve[] { p1, p2 };
        }
        public override PlanarState GetPlanarState()
        {
            Plane? common = null;
            foreach (ICurve c in subCurves)
            {
                PlanarState ps = c.GetPlanarState();
                // Any non-planar piece decides at once; the planar pieces must all lie in the
                // plane of the first one.
                if (ps == PlanarState.NonPlanar) return PlanarState.NonPlanar;
                if (ps == PlanarState.Planar)
                {
                    if (common == null) common = c.GetPlane();
                    else if (!c.IsInPlane(common.Value)) return PlanarState.NonPlanar;
                }
            }
            if (common == null) return base.GetPlanarState(); // only lines: planar if their points lie in one plane
            // Pieces that are neither planar nor non-planar, such as lines, must lie in that
            // common plane too.
            foreach (ICurve c in subCurves)
            {
                if (!c.IsInPlane(common.Value)) return PlanarState.NonPlanar;
            }
            return PlanarState.Planar;
        }
        public override Plane GetPlane()
        {
            foreach (ICurve c in subCurves)
            {
                // The plane of the first planar piece is taken without checking the other pieces.
                if (c.GetPlanarState() == PlanarState.Planar) return c.GetPlane();
            }
            return base.GetPlane(); // only lines: the plane fitted through their points
        }
        public override bool IsInPlane(Plane p)
        {
            foreach (ICurve c in subCurves) if (!c.IsInPlane(p)) return false;
            return true;
        }
        public override ICurve2D GetProjectedCurve(Plane p)
        {
            ICurve2D[] c2d = new ICurve2D[subCurves.Length];
            for (int i = 0; i < c2d.Length; ++i) c2d[i] = subCurves[i].GetProjectedCurve(p);
            // Each sub-curve is projected on its own and the results are joined in the same order.
            return new Path2D(c2d);
        }
        /// <summary>The sub-curves (copies) with the attributes of the path.</summary>
        public override GeoObjectList Decompose()
        {
            GeoObjectList res = new GeoObjectList();
            foreach (ICurve c in subCurves)
            {
                IGeoObject part = (IGeoObject)c.Clone();
                part.CopyAttributes(this);
                res.Add(part);
            }
            return res;
        }
        public override IGeoObject Clone()
        {
            // A deep copy: the clone shares no sub-curve objects, and no Changing block is needed
            // for the new object.
            Path res = Construct();
            res.subCurves = new ICurve[subCurves.Length];
            for (int i = 0; i < subCurves.Length; ++i) res.subCurves[i] = subCurves[i].Clone();
            res.CopyAttributes(this);
            return res;
        }
        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            // Deep copy of the other path's curves; attributes are left as they are.
            Path o = (Path)toCopyFrom;
            ICurve[] c = new ICurve[o.subCurves.Length];
            for (int i = 0; i < c.Length; ++i) c[i] = o.subCurves[i].Clone();
            using (new Changing(this))
            {
                subCurves = c;
            }
        }
        public override void Modify(ModOp m)
        {
            using (new Changing(this))
            {
                // All curves are transformed within one Changing block, so the change is reported
                // once.
                foreach (ICurve c in subCurves) c.Modify(m);
            }
        }
        public override BoundingCube GetBoundingCube()
        {
            // Starts empty and grows with the extent of each sub-curve, so an empty path gives an
            // empty cube.
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            foreach (ICurve c in subCurves) res.MinMax(c.GetExtent());
            return res;
        }

        protected Path(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            // Restored under the same key that GetObjectData writes.
            subCurves = (ICurve[])info.GetValue("SubCurves", typeof(ICurve[]));
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("SubCurves", subCurves);
        }
    }
}
