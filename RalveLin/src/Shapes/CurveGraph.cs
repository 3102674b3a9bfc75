using System;
using System.Collections.Generic;

namespace RalveLin.Shapes
{
    /// <summary>
    /// The curves of a drawing projected into a plane and cracked at their intersections: the graph from which
    /// the closed regions (e.g. for hatching) are found.
    /// </summary>
    internal class CurveGraph
    {
        private readonly List<ICurve2D> pieces;
        private readonly double precision;

        private CurveGraph(List<ICurve2D> pieces, double precision)
        {
            this.pieces = pieces;
            this.precision = precision;
        }
        /// <summary>
        /// Projects the curves into <paramref name="plane"/> and splits them where they meet; with
        /// <paramref name="approximateSplines"/> paths and polylines are taken piece by piece, and curves other than lines and arcs are replaced by polylines.
        /// </summary>
        public static CurveGraph CrackCurves(GeoObjectList curves, Plane plane, double precision, bool approximateSplines)
        {
            List<ICurve2D> c2d = new List<ICurve2D>();
            foreach (IGeoObject go in curves)
            {
                if (!(go is ICurve c)) continue;
                // the pieces of a path or a polyline are taken each on its own
                Stack<ICurve2D> parts = new Stack<ICurve2D>();
                parts.Push(c.GetProjectedCurve(plane));
                while (parts.Count > 0)
                {
                    ICurve2D p = parts.Pop();
                    if (p == null || p.Length <= precision) continue;
                    if (approximateSplines && (p is Path2D || p is Polyline2D))
                    {
                        foreach (ICurve2D part in p is Path2D path ? path.SubCurves : ((Polyline2D)p).GetSubCurves()) parts.Push(part);
                        continue;
                    }
                    // a circle or circular arc projects as an ellipse arc: taken as the arc it is
                    if (approximateSplines && p is EllipseArc2D e && Math.Abs(e.MajorAxis.Length - e.MinorAxis.Length) < Precision.eps && Math.Abs(e.MajorAxis * e.MinorAxis) < Precision.eps * e.MajorAxis.Length)
                    {
                        p = e.IsClosed ? new Circle2D(e.Center, e.MajorAxis.Length) : new Arc2D(e.Center, e.MajorAxis.Length, e.StartPoint, e.EndPoint, (e.MajorAxis ^ e.MinorAxis) * e.Sweep > 0);
                    }
                    if (approximateSplines && !(p is Line2D) && !(p is Circle2D) && p is GeneralCurve2D g)
                    {
                        g.GetTriangulationPoints(out GeoPoint2D[] pts, out double[] _);
                        Polyline2D pl = Polyline2D.MakePolyline2D(pts);
                        if (pl != null) p = pl;
                    }
                    c2d.Add(p);
                }
            }
            // a full circle begins where another curve meets it, so that its own start point is no node of the graph
            for (int i = 0; i < c2d.Count; i++)
            {
                if (!(c2d[i] is Circle2D circle) || !circle.IsClosed) continue;
                List<ICurve2D> pieces = CompoundShape.SplitAt(new List<ICurve2D> { circle }, c2d, precision);
                if (pieces.Count > 1) c2d[i] = new Arc2D(circle.Center, circle.Radius, pieces[0].EndPoint, pieces[0].EndPoint, true);
            }
            return new CurveGraph(CompoundShape.SplitAt(c2d, c2d, precision), precision);
        }
        /// <summary>
        /// The regions of the graph. Without <paramref name="useInnerPoint"/>: all regions, or (mode hull) the outer outlines
        /// of the connected parts. With it: the region around <paramref name="innerPoint"/> (mode excludeHoles: without its
        /// islands; with <paramref name="partInPart"/> the regions lying inside its holes without touching them are added, islands in islands alternating). Null if no region is found.
        /// </summary>
        public CompoundShape CreateCompoundShape(bool useInnerPoint, GeoPoint2D innerPoint, RalveLin.Actions.ConstrHatchInside.HatchMode mode, bool partInPart)
        {
            // every piece in both directions; faces traced with the region on the left, taking the leftmost turn
            List<ICurve2D> rest = new List<ICurve2D>();
            foreach (ICurve2D p in pieces)
            {
                rest.Add(p.Clone());
                rest.Add(p.CloneReverse(true));
            }
            List<Border> faces = new List<Border>();
            List<Border> hulls = new List<Border>();
            while (rest.Count > 0)
            {
                List<ICurve2D> loop = new List<ICurve2D> { rest[0] };
                rest.RemoveAt(0);
                GeoPoint2D start = loop[0].StartPoint;
                while ((loop[loop.Count - 1].EndPoint | start) > precision)
                {
                    ICurve2D last = loop[loop.Count - 1];
                    // directions taken a little inside the pieces: where pieces touch (a circle touching a line), the one that bends away turns less
                    GeoVector2D din = last.DirectionAt(1.0 - 1e-6);
                    int best = -1;
                    double bestTurn = double.MinValue;
                    for (int i = 0; i < rest.Count; i++)
                    {
                        if ((rest[i].StartPoint | last.EndPoint) > precision) continue;
                        // going back along the same piece is the last choice (dead ends)
                        GeoVector2D dout = rest[i].DirectionAt(1e-6);
                        double turn = Math.Atan2(din ^ dout, din * dout);
                        if ((rest[i].EndPoint | last.StartPoint) <= precision && (rest[i].PointAt(0.5) | last.PointAt(0.5)) <= precision) turn = -Math.PI - 1;
                        if (turn > bestTurn)
                        {
                            bestTurn = turn;
                            best = i;
                        }
                    }
                    if (best < 0) break;
                    loop.Add(rest[best]);
                    rest.RemoveAt(best);
                }
                if ((loop[loop.Count - 1].EndPoint | start) > precision) continue;
                double area = Border.SignedArea(loop.ToArray());
                if (Math.Abs(area) <= precision * precision) continue;
                Border b = new Border(loop.ToArray());
                if (area > 0) faces.Add(b);
                else hulls.Add(b);
            }
            if (mode == RalveLin.Actions.ConstrHatchInside.HatchMode.hull && !useInnerPoint)
            {
                List<Border> outlines = new List<Border>();
                foreach (Border h in hulls) outlines.Add(h.CloneReverse(true));
                CompoundShape hullShape = CompoundShape.FromLoops(outlines, precision, true);
                return hullShape.Empty ? null : hullShape;
            }
            List<Border> all = new List<Border>(faces);
            all.AddRange(hulls);
            CompoundShape regions = CompoundShape.FromLoops(all, precision, false);
            if (!useInnerPoint) return regions.Empty ? null : regions;
            SimpleShape found = null;
            foreach (SimpleShape s in regions.SimpleShapes)
            {
                if (s.GetPosition(innerPoint, precision) == Border.Position.Inside)
                {
                    found = s;
                    break;
                }
            }
            if (found == null) return null;
            if (mode == RalveLin.Actions.ConstrHatchInside.HatchMode.hull || mode == RalveLin.Actions.ConstrHatchInside.HatchMode.excludeHoles)
            {
                return new CompoundShape(new SimpleShape(found.Outline));
            }
            List<SimpleShape> res = new List<SimpleShape> { found };
            if (partInPart)
            {
                bool Within(Border inner, Border outer) => Array.TrueForAll(inner.Vertices, v => outer.GetPosition(v, precision) == Border.Position.Inside);
                foreach (SimpleShape s in regions.SimpleShapes)
                {
                    if (s == found) continue;
                    foreach (Border h in found.Holes)
                    {
                        if (Within(s.Outline, h))
                        {
                            // islands in islands alternate: filled where it lies in the holes of an even number of the regions inside h
                            int around = 0;
                            foreach (SimpleShape t in regions.SimpleShapes)
                            {
                                foreach (Border th in t.Holes)
                                {
                                    if (Within(s.Outline, th) && Within(th, h)) around++;
                                }
                            }
                            if (around % 2 == 0) res.Add(s);
                            break;
                        }
                    }
                }
            }
            return new CompoundShape(res.ToArray());
        }
    }
}
