/*
 * Triangulates a planar face with two or more holes whose circular hole edges touch from outside.
 * Tangent points between circles of different hole wires are inserted into both edges' samples, so
 * the touching rings share a vertex. A vertical sweep then cuts the region into strips between
 * consecutive vertex x values and splits each strip span into two triangles. The result is kept
 * only if the triangle area matches the signed ring area. Otherwise, or on any exception, it
 * returns false with null outputs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// Exact triangulation for planar faces whose holes consist only of disjoint
    /// circles and whose wires may touch at isolated points.
    /// </summary>
    internal static class TouchingHoleTriangulation
    {
        /// <summary>
        /// The quadtree hit test compares bounding boxes only, so queries yield candidates that are
        /// then checked exactly.
        /// </summary>
        private sealed class CircularBoundary : IQuadTreeInsertable
        {
            internal Edge Edge;
            internal Circle2D Curve;
            internal int Wire, Index;
            public BoundingRect GetExtent() { return Curve.GetExtent(); }
            public bool HitTest(ref BoundingRect rect, bool includeControlPoints)
            { var extent = Curve.GetExtent(); return rect.Interferes(ref extent); }
            public object ReferencedObject { get { return this.Edge; } }
        }
        private sealed class TriangulationWorkspace
        {
            /// <summary>
            /// Shared across the steps: contact points per edge, the distance tolerance, sweep
            /// segments, and output vertices and indices with their running area.
            /// </summary>
            public Dictionary<Edge, System.Collections.Generic.List<GeoPoint2D>> contacts;
            public double tolerance;
            public System.Collections.Generic.List<(GeoPoint2D, GeoPoint2D)> segments;
            public System.Collections.Generic.List<GeoPoint2D> output;
            public System.Collections.Generic.List<int> triangles;
            public double area;
            internal void add(Edge edge, GeoPoint2D point)
            {
                if (!contacts.TryGetValue(edge, out var values))
                    contacts[edge] = values = new System.Collections.Generic.List<GeoPoint2D>();
                // A point within tolerance of a stored one is skipped, so a tangent found from
                // both circles is kept once.
                if (!values.Any(p => (p | point) <= tolerance)) values.Add(point);
            }
            internal double left(int i) { return segments[i].Item1.x; }
            internal double right(int i) { return segments[i].Item2.x; }
            internal double y(int i, double x)
            {
                var (a, b) = segments[i];
                // Segments are stored with Item1.x < Item2.x, and vertical ones are never stored,
                // so the divisor is nonzero.
                return a.y + (b.y - a.y) * ((x - a.x) / (b.x - a.x));
            }
            internal void triangle(GeoPoint2D a, GeoPoint2D b, GeoPoint2D c)
            {
                // Half the cross product is the triangle's area. Clockwise or degenerate triangles
                // are dropped, and each kept one gets three new, unshared vertices.
                double twiceArea = ((b.x - a.x) * (c.y - a.y) - (b.y - a.y) * (c.x - a.x)) * 0.5;
                if (twiceArea <= 0) return;
                int i = output.Count;
                output.Add(a); output.Add(b); output.Add(c);
                triangles.Add(i); triangles.Add(i + 1); triangles.Add(i + 2);
                area += twiceArea;
            }
        }
        internal static bool TryCreate(
            Face face,
            double precision,
            out GeoPoint2D[] uv,
            out GeoPoint[] points,
            out int[] indices)
        {
            uv = null; points = null; indices = null;
            // NaN precision also fails the negated test.
            if (!(face.Surface is PlaneSurface) || face.HoleCount < 2 ||
                !(precision > 0.0)) return false;
            try
            {
                var workspace = new TriangulationWorkspace();
                var wires = new System.Collections.Generic.List<Edge[]> { face.OutlineEdges };
                for (int i = 0; i < face.HoleCount; i++)
                    wires.Add(face.HoleEdges(i));
                workspace.contacts = new Dictionary<Edge, System.Collections.Generic.List<GeoPoint2D>>();
                var extent = face.Area.GetExtent();
                // The tolerance scales with face size, with a floor of 1e-12. A face 100 units
                // wide gives 1e-9.
                workspace.tolerance = Math.Max(
                    1e-12,
                    Math.Max(extent.Width, extent.Height) * 1e-11);
                var circles = new System.Collections.Generic.List<CircularBoundary>();
                var tree = new QuadTree<CircularBoundary>(extent);
                // Only hole wires (index 1 and up) are searched, so outline edges never receive
                // contacts.
                for (int i = 1; i < wires.Count; i++)
                    foreach (var edge in wires[i])
                        if (edge.Curve2D(face) is Circle2D c)
                        {
                            var boundary = new CircularBoundary
                            {
                                Edge = edge,
                                Curve = c,
                                Wire = i,
                                Index = circles.Count
                            };
                            circles.Add(boundary);
                            tree.AddObject(boundary);
                        }
                foreach (var first in circles)
                {
                    var search = first.GetExtent();
                    search.Inflate(workspace.tolerance);
                    foreach (var second in tree.GetObjectsFromRect(search))
                    {
                        // Each pair is tested once, by index order, and circles of the same wire
                        // are skipped.
                        if (second.Index <= first.Index || first.Wire == second.Wire) continue;
                        Circle2D a = first.Curve, b = second.Curve;
                        double d = a.Center | b.Center;
                        // Concentric circles are skipped before dividing by d. Only outer tangency
                        // counts: centre distance must equal the sum of radii.
                        if (d <= workspace.tolerance || Math.Abs(d - a.Radius - b.Radius) > workspace.tolerance) continue;
                        // The point lies on the centre line at a's radius. For example, a at (0,0)
                        // with r 1 and b at (3,0) with r 2 give d 3 and p (1,0). It must also fall
                        // within both arcs' parameter ranges.
                        GeoPoint2D p = a.Center + a.Radius / d * (b.Center - a.Center);
                        double ua = a.PositionOf(p), ub = b.PositionOf(p);
                        if (ua < -1e-10 || ua > 1 + 1e-10 || ub < -1e-10 || ub > 1 + 1e-10) continue;
                        workspace.add(first.Edge, p);
                        workspace.add(second.Edge, p);
                    }
                }
                // Faces without touching circles are left to other methods.
                if (workspace.contacts.Count == 0) return false;
                var closed = new System.Collections.Generic.List<GeoPoint2D[]>();
                for (int w = 0; w < wires.Count; w++)
                {
                    var values = new System.Collections.Generic.List<GeoPoint2D>();
                    foreach (var edge in wires[w])
                    {
                        var curve = edge.Curve2D(face);
                        var sampled = edge.GetTriangulationBasis(
                            face,
                            precision,
                            curve).ToList();
                        if (workspace.contacts.TryGetValue(edge, out var endpoints))
                            sampled.AddRange(endpoints);
                        // Samples and contact points are ordered by curve parameter, and points
                        // within tolerance of the last kept one are merged.
                        foreach (var p in sampled.OrderBy(curve.PositionOf))
                            if (values.Count == 0 || (values[values.Count - 1] | p) > workspace.tolerance)
                                values.Add(p);
                    }
                    // The closing duplicate is removed. Rings with fewer than 3 points fail.
                    if (values.Count > 1 && (values[0] | values[values.Count - 1]) <= workspace.tolerance)
                        values.RemoveAt(values.Count - 1);
                    if (values.Count < 3) return false;
                    var ring = values.ToArray();
                    // The outline is made counterclockwise and holes clockwise, so summing the
                    // ring areas gives the region area.
                    if ((GeoPoint2D.Area(ring) > 0) != (w == 0)) System.Array.Reverse(ring);
                    closed.Add(ring);
                }
                workspace.segments = new System.Collections.Generic.List<(GeoPoint2D, GeoPoint2D)>();
                foreach (var ring in closed)
                    for (int i = 0; i < ring.Length; i++)
                    {
                        GeoPoint2D a = ring[i], b = ring[(i + 1) % ring.Length];
                        // Segments run left to right; vertical ones add no width to a strip and
                        // are left out.
                        if (a.x < b.x) workspace.segments.Add((a, b));
                        else if (b.x < a.x) workspace.segments.Add((b, a));
                    }
                // No ring vertex lies strictly inside a strip between consecutive event x values.
                // The two sorted index lists add and remove active segments as the strip midpoint
                // advances.
                var events = closed.SelectMany(ring => ring).Select(p => p.x).Distinct().OrderBy(x => x).ToArray();
                var starts = Enumerable.Range(0, workspace.segments.Count).OrderBy(workspace.left).ToArray();
                var ends = Enumerable.Range(0, workspace.segments.Count).OrderBy(workspace.right).ToArray();
                var active = new System.Collections.Generic.HashSet<int>();
                int a0 = 0, e0 = 0;
                workspace.output = new System.Collections.Generic.List<GeoPoint2D>();
                workspace.triangles = new System.Collections.Generic.List<int>();
                workspace.area = 0;
                for (int ei = 0; ei + 1 < events.Length; ei++)
                {
                    double x0 = events[ei], x1 = events[ei + 1];
                    double middle = x0 + (x1 - x0) * 0.5;
                    // Skips strips too narrow for the midpoint to fall strictly between its ends.
                    if (!(middle > x0 && middle < x1)) continue;
                    while (a0 < starts.Length && workspace.segments[starts[a0]].Item1.x <= middle) active.Add(starts[a0++]);
                    while (e0 < ends.Length && workspace.segments[ends[e0]].Item2.x <= middle) active.Remove(ends[e0++]);
                    // Sorted by height at the midpoint, segments pair off bottom/top as interior
                    // spans by even-odd. An odd count means the rings are inconsistent.
                    int[] span = active.OrderBy(i => workspace.y(i, middle)).ToArray();
                    if (span.Length % 2 != 0) return false;
                    for (int j = 0; j < span.Length; j += 2)
                    {
                        int bottom = span[j], top = span[j + 1];
                        var p00 = new GeoPoint2D(x0, workspace.y(bottom, x0));
                        var p10 = new GeoPoint2D(x1, workspace.y(bottom, x1));
                        var p11 = new GeoPoint2D(x1, workspace.y(top, x1));
                        var p01 = new GeoPoint2D(x0, workspace.y(top, x0));
                        // Each trapezoid is cut along the p00–p11 diagonal. A bottom edge above
                        // its top beyond tolerance fails the whole run.
                        if (p00.y > p01.y + workspace.tolerance || p10.y > p11.y + workspace.tolerance) return false;
                        workspace.triangle(p00, p10, p11);
                        workspace.triangle(p00, p11, p01);
                    }
                }
                double wireArea = closed.Sum(GeoPoint2D.Area);
                // The allowed gap is the larger of 1e-9 of the ring area and the tolerance times
                // width plus height.
                if (wireArea <= 0 || !double.IsFinite(workspace.area) ||
                    Math.Abs(workspace.area - wireArea) > Math.Max(wireArea * 1e-9, workspace.tolerance * (extent.Width + extent.Height))) return false;
                uv = workspace.output.ToArray();
                // 3D points come from mapping each uv vertex through the plane surface.
                points = uv.Select(face.Surface.PointAt).ToArray();
                indices = workspace.triangles.ToArray();
                return indices.Length != 0;
            }
#pragma warning disable CA1031
            catch
            {
                // Any exception resets all outputs to null and reports failure.
                uv = null; points = null; indices = null;
                return false;
            }
#pragma warning restore CA1031
        }
    }
}
