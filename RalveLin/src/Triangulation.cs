/*
 * Triangulates a region of a surface's parameter plane bounded by loops. The constructor cleans
 * each loop and orients it, then checks that no boundaries cross. It then splices every hole into
 * a single polygon through a bridge edge. GetSimpleTriangles ear-clips that polygon and maps each
 * vertex to 3D through the surface. innerIntersection is the shared state: it is set by the
 * constructor or by Bridge, and when it is true GetSimpleTriangles returns vertices but no
 * indices.
 */
using System;
using System.Collections.Generic;

namespace RalveLin
{
    /// <summary>
    /// Triangulation of a region of a surface's parameter plane bounded by closed polygons (the first one the outline,
    /// further ones holes): the polygons are joined into one and cut into triangles by ear clipping; the 3D points come
    /// from the surface.
    /// </summary>
    internal class Triangulation
    {
        private readonly List<GeoPoint2D> polygon = new List<GeoPoint2D>();
        private readonly ISurface surface;
        private readonly double precision;
        /// <summary>
        /// True if the bounding polygons cross each other or themselves: then no triangulation is made.
        /// </summary>
        public bool innerIntersection;

        public Triangulation(GeoPoint2D[][] loops, ISurface surface, double precision, Angle maxBend)
        {
            this.surface = surface;
            this.precision = precision;
            List<List<GeoPoint2D>> rings = new List<List<GeoPoint2D>>();
            for (int i = 0; i < loops.Length; i++)
            {
                List<GeoPoint2D> r = new List<GeoPoint2D>();
                foreach (GeoPoint2D p in loops[i])
                {
                    // Consecutive points whose | value is within precision*1e-3 collapse into the
                    // first one; with precision 0.01 the threshold is 1e-5.
                    if (r.Count == 0 || (r[r.Count - 1] | p) > precision * 1e-3) r.Add(p);
                }
                // A closing point that repeats the first is dropped, because the ring is closed
                // implicitly by index wraparound.
                if (r.Count > 1 && (r[0] | r[r.Count - 1]) <= precision * 1e-3) r.RemoveAt(r.Count - 1);
                if (r.Count < 3) continue;
                // outline counterclockwise, holes clockwise
                double a = GeoPoint2D.Area(r.ToArray());
                // The condition holds for the first loop when its area is not positive, and for a
                // later loop when its area is positive; only those loops are reversed.
                if ((i == 0) != (a > 0)) r.Reverse();
                rings.Add(r);
            }
            if (rings.Count == 0) return;
            // Crossings are checked before bridging, because Bridge only tests the bridge segment
            // against edges and cannot untangle crossing boundaries.
            innerIntersection = SelfIntersecting(rings);
            if (innerIntersection) return;
            polygon.AddRange(rings[0]);
            // bridge every hole to the polygon: from its rightmost vertex to the nearest visible polygon vertex
            List<List<GeoPoint2D>> holes = rings.GetRange(1, rings.Count - 1);
            // Holes are sorted by descending rightmost x, so the hole reaching farthest right is
            // bridged first. Later holes then connect to a polygon that already contains it.
            holes.Sort((h1, h2) => MaxX(h2).CompareTo(MaxX(h1)));
            foreach (List<GeoPoint2D> hole in holes) Bridge(hole);
        }
        private static double MaxX(List<GeoPoint2D> r)
        {
            double m = double.MinValue;
            foreach (GeoPoint2D p in r) m = Math.Max(m, p.x);
            return m;
        }
        /// <summary>
        /// Every edge of every ring is tested against every other edge. Pairs that share an exactly
        /// equal endpoint are skipped, so neighbouring edges do not count. Only proper crossings
        /// are reported, meaning both returned parameters lie strictly inside (1e-9, 1-1e-9);
        /// touching at an end is not reported.
        /// </summary>
        private static bool SelfIntersecting(List<List<GeoPoint2D>> rings)
        {
            List<KeyValuePair<GeoPoint2D, GeoPoint2D>> seg = new List<KeyValuePair<GeoPoint2D, GeoPoint2D>>();
            foreach (List<GeoPoint2D> r in rings)
                for (int i = 0; i < r.Count; i++) seg.Add(new KeyValuePair<GeoPoint2D, GeoPoint2D>(r[i], r[(i + 1) % r.Count]));
            for (int i = 0; i < seg.Count; i++)
            {
                for (int j = i + 1; j < seg.Count; j++)
                {
                    if (seg[i].Key == seg[j].Key || seg[i].Key == seg[j].Value || seg[i].Value == seg[j].Key || seg[i].Value == seg[j].Value) continue;
                    if (Line2D.SegmentIntersection(seg[i].Key, seg[i].Value, seg[j].Key, seg[j].Value, out double a, out double b)
                        && a > 1e-9 && a < 1 - 1e-9 && b > 1e-9 && b < 1 - 1e-9) return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Starts from the hole's rightmost vertex h; on ties, the first such vertex wins. Among
        /// the polygon vertices, it keeps the nearest one whose segment to h crosses neither a
        /// polygon edge (other than the two at that vertex) nor a hole edge (other than the two at
        /// h). If no vertex is visible, innerIntersection is set and the hole is left out.
        /// </summary>
        private void Bridge(List<GeoPoint2D> hole)
        {
            int hi = 0;
            for (int i = 1; i < hole.Count; i++) if (hole[i].x > hole[hi].x) hi = i;
            GeoPoint2D h = hole[hi];
            int best = -1;
            double bestDist = double.MaxValue;
            for (int i = 0; i < polygon.Count; i++)
            {
                double d = h | polygon[i];
                // Candidates no closer than the current best are skipped, so on equal distance the
                // earlier index is kept.
                if (d >= bestDist) continue;
                bool visible = true;
                for (int k = 0; k < polygon.Count && visible; k++)
                {
                    GeoPoint2D a = polygon[k], b = polygon[(k + 1) % polygon.Count];
                    if (k == i || (k + 1) % polygon.Count == i) continue;
                    if (Line2D.SegmentIntersection(h, polygon[i], a, b, out double _, out double _)) visible = false;
                }
                for (int k = 0; k < hole.Count && visible; k++)
                {
                    GeoPoint2D a = hole[k], b = hole[(k + 1) % hole.Count];
                    if (k == hi || (k + 1) % hole.Count == hi) continue;
                    if (Line2D.SegmentIntersection(h, polygon[i], a, b, out double _, out double _)) visible = false;
                }
                if (visible)
                {
                    best = i;
                    bestDist = d;
                }
            }
            if (best < 0)
            {
                innerIntersection = true;
                return;
            }
            List<GeoPoint2D> ins = new List<GeoPoint2D>();
            // With a hole of four vertices and hi = 2, ins becomes h2,h3,h0,h1,h2 followed by
            // polygon[best]. The polygon then reads ...P_best,h2,h3,h0,h1,h2,P_best,... so both
            // bridge endpoints appear twice.
            for (int k = 0; k <= hole.Count; k++) ins.Add(hole[(hi + k) % hole.Count]);
            ins.Add(polygon[best]);
            polygon.InsertRange(best + 1, ins);
        }
        /// <summary>
        /// The triangles: parameter points, surface points and three indices per triangle (counterclockwise in the parameter plane).
        /// </summary>
        public void GetSimpleTriangles(out GeoPoint2D[] uvVertices, out GeoPoint[] points, out int[] indices, bool inside)
        {
            uvVertices = polygon.ToArray();
            points = new GeoPoint[uvVertices.Length];
            // Without a surface, each 3D point is built directly from its parameter point.
            for (int i = 0; i < points.Length; i++) points[i] = surface != null ? surface.PointAt(uvVertices[i]) : new GeoPoint(uvVertices[i]);
            List<int> res = new List<int>();
            if (innerIntersection || uvVertices.Length < 3)
            {
                indices = res.ToArray();
                return;
            }
            List<int> idx = new List<int>();
            for (int i = 0; i < uvVertices.Length; i++) idx.Add(i);
            int guard = 0;
            // Each pass either clips one ear, drops one flat vertex or stops, so idx shrinks every
            // pass. The guard caps the passes at 10·n².
            while (idx.Count > 3 && guard < 10 * uvVertices.Length * uvVertices.Length)
            {
                guard++;
                bool clipped = false;
                for (int i = 0; i < idx.Count; i++)
                {
                    int ia = idx[(i + idx.Count - 1) % idx.Count], ib = idx[i], ic = idx[(i + 1) % idx.Count];
                    GeoPoint2D a = uvVertices[ia], b = uvVertices[ib], c = uvVertices[ic];
                    // Cross product of edge a→b with edge b→c. For a=(0,0), b=(1,0), c=(1,1) it is
                    // 1, a left turn, which makes b a convex corner of the counterclockwise
                    // polygon.
                    double cross = (b - a) ^ (c - b);
                    if (cross <= 0.0) continue; // reflex or flat
                    bool empty = true;
                    for (int k = 0; k < idx.Count && empty; k++)
                    {
                        int ik = idx[k];
                        if (ik == ia || ik == ib || ik == ic) continue;
                        GeoPoint2D p = uvVertices[ik];
                        // Bridges duplicate positions under different indices. Skipping points
                        // that equal a corner keeps such a duplicate from blocking every ear at a
                        // bridge.
                        if (p == a || p == b || p == c) continue;
                        // A point inside the triangle or on its boundary (>= 0 on all three sides)
                        // blocks this ear.
                        if (((b - a) ^ (p - a)) >= 0 && ((c - b) ^ (p - b)) >= 0 && ((a - c) ^ (p - c)) >= 0) empty = false;
                    }
                    if (!empty) continue;
                    res.Add(ia);
                    res.Add(ib);
                    res.Add(ic);
                    // Only the ear tip b is removed; a and c stay in idx as neighbours.
                    idx.RemoveAt(i);
                    clipped = true;
                    break;
                }
                if (!clipped)
                {
                    // only flat or degenerate corners are left: drop a flat vertex
                    int flat = -1;
                    for (int i = 0; i < idx.Count && flat < 0; i++)
                    {
                        GeoPoint2D a = uvVertices[idx[(i + idx.Count - 1) % idx.Count]], b = uvVertices[idx[i]], c = uvVertices[idx[(i + 1) % idx.Count]];
                        // Flat means |cross| <= precision²; with precision 0.01 that is 1e-4. The
                        // vertex is removed without emitting a triangle.
                        if (Math.Abs((b - a) ^ (c - b)) <= precision * precision) flat = i;
                    }
                    // If no corner is flat either, clipping stops and the remaining vertices stay
                    // untriangulated.
                    if (flat < 0) break;
                    idx.RemoveAt(flat);
                }
            }
            // The last three vertices become a triangle only if they turn left. A flat or
            // clockwise remainder is discarded.
            if (idx.Count == 3 && ((uvVertices[idx[1]] - uvVertices[idx[0]]) ^ (uvVertices[idx[2]] - uvVertices[idx[1]])) > 0.0)
            {
                res.Add(idx[0]);
                res.Add(idx[1]);
                res.Add(idx[2]);
            }
            indices = res.ToArray();
        }
    }
}
