/*
 * Strings sub curves together and gives each one an equal share of the position range regardless
 * of its length, so the path is not parametrized by arc length. Locate turns a path position into
 * a sub curve index and a local position, and PositionOf, Intersect and Trim map local results
 * back through (i + t)/n. The constructor copies only the array, so the curves passed in stay
 * shared, and setting StartPoint or EndPoint edits those shared objects. Clone, GetModified and
 * Copy build new sub curve objects instead. Parallel offsets every sub curve separately and then
 * repairs each joint by cutting, extending or bridging.
 */
using System;
using System.Collections.Generic;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// A chain of connected 2D curves. The i-th of n sub curves covers the positions i/n .. (i+1)/n.
    /// </summary>
    [Serializable]
    public class Path2D : GeneralCurve2D
    {
        private ICurve2D[] subCurves;

        public Path2D(ICurve2D[] subCurves)
        {
            // The array is copied shallowly: the sub curve objects still belong to the caller, and
            // edits through them affect this path.
            this.subCurves = (ICurve2D[])subCurves.Clone();
        }
        public ICurve2D[] SubCurves => (ICurve2D[])subCurves.Clone();
        public int SubCurvesCount => subCurves.Length;
        /// <summary>
        /// Replaces sub curves that are paths themselves by their sub curves.
        /// </summary>
        public void Flatten()
        {
            List<ICurve2D> res = new List<ICurve2D>();
            foreach (ICurve2D c in subCurves)
            {
                if (c is Path2D p)
                {
                    // Nested paths are flattened first, so any depth collapses to one level; the
                    // nested path itself is changed in place too.
                    p.Flatten();
                    res.AddRange(p.subCurves);
                }
                else res.Add(c);
            }
            // Flattening changes n, and with it the position of most points along the path.
            subCurves = res.ToArray();
            ClearTriangulation();
        }
        private void Locate(double Position, out int index, out double t)
        {
            int n = subCurves.Length;
            // With n = 4, position 0.6 gives s = 2.4, index 2 and t = 0.4; position 1 gives s = 4,
            // clamped to index 3 with t = 1, so the end point lies on the last curve.
            double s = Position * n;
            index = (int)Math.Floor(s);
            // Positions before 0 or after 1 are clamped to the first or last sub curve but keep t
            // outside 0..1: −0.1 with n = 4 gives index 0 and t = −0.4, which extrapolates that
            // curve.
            if (index < 0) index = 0;
            if (index >= n) index = n - 1;
            t = s - index;
        }
        public override GeoPoint2D PointAt(double Position)
        {
            Locate(Position, out int i, out double t);
            return subCurves[i].PointAt(t);
        }
        public override GeoVector2D DirectionAt(double Position)
        {
            Locate(Position, out int i, out double t);
            // By the chain rule, the local position runs n times as fast as the path position, so
            // the sub curve derivative is scaled by n.
            return subCurves.Length * subCurves[i].DirectionAt(t);
        }
        public override GeoPoint2D StartPoint
        {
            get { return subCurves[0].StartPoint; }
            set
            {
                subCurves[0].StartPoint = value;
                ClearTriangulation();
            }
        }
        public override GeoPoint2D EndPoint
        {
            get { return subCurves[subCurves.Length - 1].EndPoint; }
            set
            {
                subCurves[subCurves.Length - 1].EndPoint = value;
                ClearTriangulation();
            }
        }
        public override GeoVector2D StartDirection => subCurves[0].StartDirection;
        public override GeoVector2D EndDirection => subCurves[subCurves.Length - 1].EndDirection;
        public override double Length
        {
            get
            {
                double l = 0.0;
                foreach (ICurve2D c in subCurves) l += c.Length;
                return l;
            }
        }
        public override BoundingRect GetExtent()
        {
            BoundingRect res = BoundingRect.EmptyBoundingRect;
            foreach (ICurve2D c in subCurves) res.MinMax(c.GetExtent());
            return res;
        }
        public override double GetArea()
        {
            double a = 0.0;
            foreach (ICurve2D c in subCurves) a += c.GetArea();
            return a;
        }
        public override double PositionOf(GeoPoint2D p)
        {
            double best = double.MaxValue, res = 0.0;
            for (int i = 0; i < subCurves.Length; i++)
            {
                // Each sub curve's position is clamped to its own range, so the nearest point on
                // the path is found even when a sub curve reports a position on its extension.
                double t = Math.Max(0.0, Math.Min(1.0, subCurves[i].PositionOf(p)));
                double d = p | subCurves[i].PointAt(t);
                if (d < best)
                {
                    best = d;
                    // The best t on sub curve i of n maps to (i + t)/n; on equal distances the
                    // earlier sub curve is kept.
                    res = (i + t) / subCurves.Length;
                }
            }
            return res;
        }
        public override GeoPoint2DWithParameter[] Intersect(ICurve2D IntersectWith)
        {
            List<GeoPoint2DWithParameter> res = new List<GeoPoint2DWithParameter>();
            for (int i = 0; i < subCurves.Length; i++)
            {
                foreach (GeoPoint2DWithParameter ip in subCurves[i].Intersect(IntersectWith))
                {
                    // Hits beyond the ends of a sub curve lie on its extension, not on the path,
                    // and are skipped.
                    if (ip.par1 < -1e-8 || ip.par1 > 1.0 + 1e-8) continue;
                    double par = (i + ip.par1) / subCurves.Length;
                    bool dupl = false;
                    // A point within Precision.eps of one already found is dropped, so a crossing
                    // at the joint of two sub curves is reported once, with its position on the
                    // earlier curve; par2 passes through unchanged.
                    foreach (GeoPoint2DWithParameter r in res) if ((r.p | ip.p) < Precision.eps) dupl = true;
                    if (!dupl) res.Add(new GeoPoint2DWithParameter(ip.p, par, ip.par2));
                }
            }
            return res.ToArray();
        }
        /// <summary>
        /// The parallel path: each sub curve moved by <paramref name="Dist"/> to its left; where neighbours overlap
        /// (inner corner) both are cut at their crossing, where they part (outer corner) lines are extended to their
        /// crossing and other curves joined by an arc around the original corner.
        /// </summary>
        public override ICurve2D Parallel(double Dist, bool approxSpline, double precision, double roundAngle)
        {
            List<ICurve2D> moved = new List<ICurve2D>();
            List<GeoPoint2D> corners = new List<GeoPoint2D>();
            foreach (ICurve2D sub in subCurves)
            {
                // Sub curves of no length are left out, as is any whose offset is null. corners
                // keeps the original end point of each kept curve, which is the corner it shares
                // with the next.
                ICurve2D parallel = sub.Length > Precision.eps ? sub.Parallel(Dist, approxSpline, precision, roundAngle) : null;
                if (parallel == null) continue;
                moved.Add(parallel);
                corners.Add(sub.EndPoint);
            }
            if (moved.Count == 0) return null;
            double tolerance = Math.Max(precision, Precision.eps);
            // A single offset curve has no joint with itself, so it stays open even on a closed
            // path.
            bool closed = moved.Count > 1 && IsClosed;
            List<ICurve2D> res = new List<ICurve2D>();
            // A closed path has one more joint, from the last curve back to the first.
            int joints = closed ? moved.Count : moved.Count - 1;
            List<ICurve2D>[] between = new List<ICurve2D>[moved.Count];
            for (int i = 0; i < joints; i++)
            {
                // Joints are handled in order and edit moved in place, so the curve one joint has
                // trimmed at its start is the one whose end the next joint works on. On a closed
                // path, the final joint trims the already shortened first curve.
                int j = (i + 1) % moved.Count;
                ICurve2D a = moved[i], b = moved[j];
                // Offset curves that still meet within tolerance, as at a smooth joint, need no
                // repair.
                if ((a.EndPoint | b.StartPoint) <= tolerance) continue;
                if (a is Line2D && b is Line2D)
                {
                    // a and b are the objects held in moved, so setting their points changes the
                    // list directly. Both lines get the one crossing point, which cuts an inner
                    // corner and extends an outer one.
                    if (Geometry.IntersectLL(a.StartPoint, a.EndPoint, b.StartPoint, b.EndPoint, out GeoPoint2D ip))
                    {
                        a.EndPoint = ip;
                        b.StartPoint = ip;
                    }
                    else (between[i] = new List<ICurve2D>()).Add(new Line2D(a.EndPoint, b.StartPoint));
                    continue;
                }
                GeoPoint2DWithParameter best = default(GeoPoint2DWithParameter);
                bool found = false;
                foreach (GeoPoint2DWithParameter x in a.Intersect(b))
                {
                    // Only crossings inside both curves count. Of those, the one nearest the
                    // original corner is kept, since it belongs to this joint.
                    if (x.par1 < -1e-9 || x.par1 > 1 + 1e-9 || x.par2 < -1e-9 || x.par2 > 1 + 1e-9) continue;
                    if (!found || (x.p | corners[i]) < (best.p | corners[i])) best = x;
                    found = true;
                }
                if (found)
                {
                    // a keeps its part before the crossing and b its part after it.
                    moved[i] = a.Trim(0.0, best.par1);
                    moved[j] = b.Trim(best.par2, 1.0);
                }
                else (between[i] = new List<ICurve2D>()).Add(new Arc2D(corners[i], Math.Abs(Dist), a.EndPoint, b.StartPoint, Dist < 0.0));
            }
            for (int i = 0; i < moved.Count; i++)
            {
                res.Add(moved[i]);
                if (between[i] != null) res.AddRange(between[i]);
            }
            // A single result is returned on its own rather than wrapped in a path.
            return res.Count == 1 ? res[0] : new Path2D(res.ToArray());
        }
        public override ICurve2D Clone()
        {
            ICurve2D[] c = new ICurve2D[subCurves.Length];
            for (int i = 0; i < c.Length; i++) c[i] = subCurves[i].Clone();
            return new Path2D(c);
        }
        public override void Copy(ICurve2D toCopyFrom)
        {
            // Cloning first means this path shares no sub curve objects with the source; the cast
            // requires the source to be a Path2D.
            Path2D p = (Path2D)toCopyFrom.Clone();
            subCurves = p.subCurves;
            ClearTriangulation();
        }
        public override void Reverse()
        {
            // Reversing the order and each sub curve maps path position p to 1 − p, because every
            // curve keeps its equal share.
            Array.Reverse(subCurves);
            foreach (ICurve2D c in subCurves) c.Reverse();
            ClearTriangulation();
        }
        public override ICurve2D GetModified(ModOp2D m)
        {
            ICurve2D[] c = new ICurve2D[subCurves.Length];
            for (int i = 0; i < c.Length; i++) c[i] = subCurves[i].GetModified(m);
            return new Path2D(c);
        }
        public override void Move(double x, double y)
        {
            foreach (ICurve2D c in subCurves) c.Move(x, y);
            ClearTriangulation();
        }
        public override ICurve2D Trim(double StartPos, double EndPos)
        {
            if (StartPos == EndPos) return null;
            bool rev = StartPos > EndPos;
            double a = Math.Min(StartPos, EndPos), b = Math.Max(StartPos, EndPos);
            // With n = 2 and positions 0.25 and 0.75, Locate gives curve 0 at t = 0.5 and curve 1
            // at t = 0.5, so the result is the second half of curve 0 followed by the first half
            // of curve 1.
            Locate(a, out int i0, out double t0);
            Locate(b, out int i1, out double t1);
            List<ICurve2D> res = new List<ICurve2D>();
            for (int i = i0; i <= i1; i++)
            {
                double s = i == i0 ? t0 : 0.0, e = i == i1 ? t1 : 1.0;
                // A bound exactly on a joint, such as 0.5 with n = 2, is located at t = 0 on the
                // next curve and would give an empty piece, so such pieces are skipped.
                if (e - s <= 1e-12) continue;
                // Whole sub curves are cloned rather than trimmed, and either way the result
                // shares no objects with this path.
                res.Add(s == 0.0 && e == 1.0 ? subCurves[i].Clone() : subCurves[i].Trim(s, e));
            }
            if (res.Count == 0) return null;
            ICurve2D r = res.Count == 1 ? res[0] : new Path2D(res.ToArray());
            // Swapped positions are handled by trimming in ascending order and then reversing the
            // result.
            if (rev) r.Reverse();
            return r;
        }
        public override IGeoObject MakeGeoObject(Plane p)
        {
            List<ICurve> curves = new List<ICurve>();
            foreach (ICurve2D c in subCurves)
            {
                // Sub curves whose 3D object is not a curve are left out of the path.
                if (c.MakeGeoObject(p) is ICurve c3) curves.Add(c3);
            }
            Path res = Path.Construct();
            res.Set(curves.ToArray());
            return res;
        }
    }
}
