/*
 * Finds the silhouette curves of a model's curved faces under a projection and wraps each one with
 * its layer, source face, projection and a per-face branch number. Build walks the model through
 * block references, blocks, solids and shells down to faces. Along the way it inherits layers,
 * filters by visibility, and uses one shared visited set so each face is handled once. For each
 * face, contours are found in the surface's (u,v) parameter space in one of three ways: an
 * analytic torus case, the surface's own tangent curves for cylinders and cones in parallel
 * projection, or marching squares over the sign of a tangency value. These parameter curves are
 * clipped to the face area and turned into 3D curves. BuildCircularDimensionContours later
 * rebuilds torus faces with the analytic variant, which tags each line with a branch key.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace RalveLin {
    internal static class DrawingSilhouetteBuilder {
        /// <summary>
        /// A null model or projection gives an empty list, and a null isLayerVisible shows every
        /// layer. Top-level objects start with no inherited layer.
        /// </summary>
        internal static List<DrawingSilhouetteCurve> Build(Model model, Projection projection, Func<Attribute.Layer, bool> isLayerVisible) {
            var result = new List<DrawingSilhouetteCurve>(); if (model == null || projection == null) return result;
            var visited = new HashSet<GeoObject.Face>();
            foreach (GeoObject.IGeoObject geoObject in model) AddObject(geoObject, null, projection, isLayerVisible, visited, result);
            return result;
        }

        /// <summary>
        /// An object's own layer wins over the inherited one, and a hidden object or hidden layer
        /// prunes its whole subtree. A block reference is descended through its Flattened object
        /// with the reference's layer passed on. Objects of any other type add nothing.
        /// </summary>
        private static void AddObject(GeoObject.IGeoObject geoObject, Attribute.Layer inheritedLayer, Projection projection, Func<Attribute.Layer, bool> isLayerVisible, HashSet<GeoObject.Face> visited, List<DrawingSilhouetteCurve> result) {
            if (geoObject == null || !geoObject.IsVisible) return;
            Attribute.Layer layer = geoObject.Layer ?? inheritedLayer;
            if (layer != null && isLayerVisible != null && !isLayerVisible.Invoke(layer)) return;
            if (geoObject is GeoObject.BlockRef reference) { AddObject(reference.Flattened, layer, projection, isLayerVisible, visited, result); return; }
            if (geoObject is GeoObject.Block block) { for (int i = 0; i < block.Count; ++i) AddObject(block.Item(i), layer, projection, isLayerVisible, visited, result); return; }
            if (geoObject is GeoObject.Solid solid) { foreach (GeoObject.Shell shell in solid.Shells) AddShell(shell, layer, projection, isLayerVisible, visited, result); return; }
            if (geoObject is GeoObject.Shell singleShell) { AddShell(singleShell, layer, projection, isLayerVisible, visited, result); return; }
            if (geoObject is GeoObject.Face face) AddFace(face, layer, projection, isLayerVisible, visited, result);
        }

        /// <summary>
        /// Same visibility and layer rule as AddObject, applied to shells reached directly or
        /// through a solid.
        /// </summary>
        private static void AddShell(GeoObject.Shell shell, Attribute.Layer inheritedLayer, Projection projection, Func<Attribute.Layer, bool> isLayerVisible, HashSet<GeoObject.Face> visited, List<DrawingSilhouetteCurve> result) {
            if (shell == null || !shell.IsVisible) return;
            Attribute.Layer layer = shell.Layer ?? inheritedLayer;
            if (layer != null && isLayerVisible != null && !isLayerVisible.Invoke(layer)) return;
            foreach (GeoObject.Face face in shell.Faces) AddFace(face, layer, projection, isLayerVisible, visited, result);
        }

        private static void AddFace(GeoObject.Face face, Attribute.Layer inheritedLayer, Projection projection, Func<Attribute.Layer, bool> isLayerVisible, HashSet<GeoObject.Face> visited, List<DrawingSilhouetteCurve> result) {
            // visited.Add runs before the layer check, so a face reached along two paths is
            // decided by the first path, even if its layer was hidden there.
            if (face == null || !face.IsVisible || !visited.Add(face)) return;
            Attribute.Layer layer = face.Layer ?? inheritedLayer;
            if (layer != null && isLayerVisible != null && !isLayerVisible.Invoke(layer)) return;
            // branch numbers this face's non-null curves 0, 1, 2 in order. An exception ends this
            // face's curves but keeps those already added.
            try { int branch = 0; foreach (GeoObject.ICurve curve in BuildFaceCurves(face, projection)) if (curve != null) result.Add(new DrawingSilhouetteCurve(layer, curve, face, projection, branch++)); } catch { }
        }

        /// <summary>
        /// Curves from non-toroidal faces pass through in order. Each toroidal face is rebuilt once
        /// with analyticTorus set, using the layer of the first curve seen for it; later curves
        /// from an already rebuilt torus face are dropped.
        /// </summary>
        internal static List<DrawingSilhouetteCurve> BuildCircularDimensionContours(IEnumerable<DrawingSilhouetteCurve> displayed, Projection projection) {
            var result = new List<DrawingSilhouetteCurve>(); var faces = new HashSet<GeoObject.Face>();
            foreach (DrawingSilhouetteCurve curve in displayed) {
                if (!(curve.SourceFace.Surface is GeoObject.ToroidalSurface)) { result.Add(curve); continue; }
                if (!faces.Add(curve.SourceFace)) continue;
                try { int branch = 0; foreach (GeoObject.ICurve c in BuildFaceCurves(curve.SourceFace, projection, analyticTorus: true)) result.Add(new DrawingSilhouetteCurve(curve.Layer, c, curve.SourceFace, projection, branch++)); } catch { }
            }
            return result;
        }

        private static IEnumerable<GeoObject.ICurve> BuildFaceCurves(GeoObject.Face face, Projection projection, bool analyticTorus = false) {
            // Planes and faces without a surface yield no silhouette curves.
            var result = new List<GeoObject.ICurve>(); var surface = face.Surface; if (surface == null || surface is GeoObject.PlaneSurface) return result;
            // The face's parameter extent bounds the contour search; a non-finite or
            // near-zero-size extent returns no curves.
            BoundingRect domain = face.Area.GetExtent(); if (!IsFinite(domain.Left) || !IsFinite(domain.Right) || !IsFinite(domain.Bottom) || !IsFinite(domain.Top) || domain.Width <= Precision.eps || domain.Height <= Precision.eps) return result;
            Curve2D.ICurve2D[] contours = GetContourCurves(surface, domain, projection, analyticTorus);
            foreach (Curve2D.ICurve2D c2 in contours) {
                if (c2 == null) continue;
                // Clip gives parameter pairs along c2 where it lies inside the face area. A
                // failing clip skips only this contour.
                double[] spans; try { spans = face.Area.Clip(c2, true); } catch { continue; }
                for (int i = 0; i + 1 < spans.Length; i += 2) {
                    // Spans are clamped to [0,1] and those of 1e-9 or less are dropped. Example:
                    // spans {-0.1, 0.4, 0.7, 1.2} give pieces [0,0.4] and [0.7,1].
                    double t0 = Math.Max(0.0, spans[i]), t1 = Math.Min(1.0, spans[i + 1]); if (t1 - t0 <= 1e-9) continue;
                    // A span covering the whole curve within 1e-12 is cloned rather than trimmed,
                    // so the full contour is kept as is.
                    Curve2D.ICurve2D part = t0 <= 1e-12 && t1 >= 1.0 - 1e-12 ? c2.Clone() : c2.Trim(t0, t1); if (part == null) continue;
                    // Near-straight pieces become lines, with a tolerance of 2e-6 times
                    // domain.Size.
                    part = SimplifyStraightPart(part, domain.Size * 2e-6);
                    // Line pieces go through Make3dCurve; other pieces become a SurfaceCurve on a
                    // copy. Analytic torus line contours get a key naming the fixed parameter (u
                    // for a vertical line, else v), its value wrapped into [0, 2π) and printed to
                    // nine decimals in invariant culture, and the span index i/2. Example: v =
                    // -π/2 wraps to 3π/2 ≈ 4.712388980. Failures drop only this piece.
                    try { GeoObject.ICurve curve3d = part is Curve2D.Line2D ? surface.Make3dCurve(part) : new GeoObject.SurfaceCurve(surface, part.Clone()); if (curve3d != null) { if (analyticTorus && surface is GeoObject.ToroidalSurface && c2 is Curve2D.Line2D) { GeoObject.IGeoObject resultObject = curve3d as GeoObject.IGeoObject; if (resultObject != null) { bool u = Math.Abs(c2.StartPoint.x - c2.EndPoint.x) < 1e-12; double p = u ? c2.StartPoint.x : c2.StartPoint.y; p = ((p % (2.0 * Math.PI)) + 2.0 * Math.PI) % (2.0 * Math.PI); if (Math.Abs(p - 2.0 * Math.PI) < 1e-9) p = 0.0; resultObject.UserData.Add("RalveLin.DrawingSilhouette.AnalyticBranch", string.Format(CultureInfo.InvariantCulture, "torus-v1/{0}/{1:F9}/{2}", u ? "u" : "v", p, i / 2)); } } result.Add(curve3d); } } catch { }
                }
            }
            return result;
        }

        private static Curve2D.ICurve2D[] GetContourCurves(GeoObject.ISurface surface, BoundingRect bounds, Projection projection, bool analyticTorus = false) {
            // The analytic torus path is used only when requested, in parallel projection, and
            // when the direction is aligned as TryGetAxialTorusContours requires; otherwise the
            // general routes run.
            if (analyticTorus && !projection.IsPerspective && surface is GeoObject.ToroidalSurface torus && TryGetAxialTorusContours(torus, bounds, projection.Direction, out Curve2D.ICurve2D[] axialContours)) return axialContours;
            // Cylinders and cones in parallel projection ask the surface directly. A null result
            // means no contours, while an exception falls back to tracing.
            if (!projection.IsPerspective && (surface is GeoObject.CylindricalSurface || surface is GeoObject.CylindricalSurfaceNP || surface is GeoObject.ConicalSurface || surface is GeoObject.ConicalSurfaceNP)) {
                try { return surface.GetTangentCurves(projection.Direction, bounds.Left, bounds.Right, bounds.Bottom, bounds.Top) ?? System.Array.Empty<Curve2D.ICurve2D>(); } catch { }
            }
            return TraceContours(surface, bounds, projection);
        }

        private static bool TryGetAxialTorusContours(GeoObject.ToroidalSurface torus, BoundingRect bounds, GeoVector direction, out Curve2D.ICurve2D[] contours) {
            contours = null;
            // Transforms the view direction into the torus' unit frame, where the tests below
            // compare it with local z.
            GeoVector local = torus.ToUnit * direction; double length = local.Length;
            if (!IsFinite(length) || length <= Precision.eps) return false;
            // With a relative tolerance of 1e-10, uIsolines means the direction has no local x/y
            // part and vIsolines means it has no local z part. Any other direction returns false.
            bool uIsolines = Math.Sqrt(local.x * local.x + local.y * local.y) <= length * 1e-10;
            bool vIsolines = Math.Abs(local.z) <= length * 1e-10;
            if (!uIsolines && !vIsolines) return false;
            var result = new List<Curve2D.ICurve2D>();
            // Adds one line for every integer k with root + kπ inside [min,max]. With fixedU the
            // line has constant first parameter and spans bottom to top; otherwise it has constant
            // second parameter and spans left to right. Example: min 0, max 2π, root 0 give first
            // 0 and last 2, so lines at 0, π and 2π. The 1e-10 slack keeps roots on the boundary.
            // More than 33 lines, or |first| above 1e8, aborts.
            bool AddRoots(bool fixedU, double root) {
                double min = fixedU ? bounds.Left : bounds.Bottom, max = fixedU ? bounds.Right : bounds.Top;
                double first = Math.Ceiling((min - root) / Math.PI - 1e-10), last = Math.Floor((max - root) / Math.PI + 1e-10);
                if (!IsFinite(first) || !IsFinite(last) || last - first > 32.0 || Math.Abs(first) > 1e8) return false;
                for (int i = 0; i <= (int)(last - first); ++i) {
                    // Clamping pulls a root admitted by the slack back onto the boundary.
                    double p = Math.Max(min, Math.Min(max, root + (first + i) * Math.PI));
                    result.Add(fixedU ? new Curve2D.Line2D(new GeoPoint2D(p, bounds.Bottom), new GeoPoint2D(p, bounds.Top))
                                      : new Curve2D.Line2D(new GeoPoint2D(bounds.Left, p), new GeoPoint2D(bounds.Right, p)));
                }
                return true;
            }
            // For a direction along local z, lines of constant second parameter are placed at kπ.
            // For a direction in the local x/y plane, lines of constant first parameter go at
            // atan2(y,x) + π/2 + kπ and lines of constant second parameter at π/2 + kπ. A failed
            // AddRoots rejects the whole analytic result.
            if (uIsolines) { if (!AddRoots(false, 0.0)) return false; }
            else if (!AddRoots(true, Math.Atan2(local.y, local.x) + Math.PI / 2.0) || !AddRoots(false, Math.PI / 2.0)) return false;
            contours = result.ToArray(); return true;
        }

        private static Curve2D.ICurve2D SimplifyStraightPart(Curve2D.ICurve2D curve, double tolerance) {
            // Samples seven interior points at t = 1/8 … 7/8 and finds each one's distance to the
            // chord as |cross product| / chord length. If all are within tolerance, the piece
            // becomes a Line2D with the same endpoints. A near-zero chord, such as a closed loop,
            // is left unchanged.
            GeoPoint2D a = curve.StartPoint, b = curve.EndPoint; GeoVector2D ab = b - a; double d = ab.Length; if (d <= Precision.eps) return curve;
            for (int i = 1; i < 8; ++i) { GeoVector2D ap = curve.PointAt(i / 8.0) - a; double err = Math.Abs(ap.x * ab.y - ap.y * ab.x) / d; if (err > tolerance) return curve; }
            return new Curve2D.Line2D(a, b);
        }

        /// <summary>
        /// Runs marching squares over TangencyValue, whose zero set is the silhouette.
        /// </summary>
        private static Curve2D.ICurve2D[] TraceContours(GeoObject.ISurface surface, BoundingRect bounds, Projection projection) {
            double[] uSteps = null, vSteps = null;
            // Safe steps are optional extra grid lines; if the surface throws, the uniform grid
            // alone is used.
            try { surface.GetSafeParameterSteps(bounds.Left, bounds.Right, bounds.Bottom, bounds.Top, out uSteps, out vSteps); } catch { }
            double[] u = BuildGrid(bounds.Left, bounds.Right, uSteps, 28), v = BuildGrid(bounds.Bottom, bounds.Top, vSteps, 28);
            if (u.Length < 2 || v.Length < 2) return System.Array.Empty<Curve2D.ICurve2D>();
            var values = new double[u.Length, v.Length];
            for (int i = 0; i < u.Length; ++i) for (int j = 0; j < v.Length; ++j) values[i, j] = TangencyValue(surface, new GeoPoint2D(u[i], v[j]), projection);
            // edgePoints shares each edge's root between the two cells touching it, so adjacent
            // segments meet at the same point and the graph can join them.
            var edgePoints = new Dictionary<GridEdgeKey, GeoPoint2D>(); var graph = new ContourGraph(bounds);
            for (int i = 0; i < u.Length - 1; ++i) for (int j = 0; j < v.Length - 1; ++j) {
                // A cell with any non-finite corner is skipped, which leaves a gap in the contour
                // there.
                double f0 = values[i, j], f1 = values[i + 1, j], f2 = values[i + 1, j + 1], f3 = values[i, j + 1]; if (!IsFinite(f0) || !IsFinite(f1) || !IsFinite(f2) || !IsFinite(f3)) continue;
                // Bit k is set when corner pk is non-negative. Cells whose corners all share a
                // sign contain no crossing.
                int mask = (f0 >= 0 ? 1 : 0) | (f1 >= 0 ? 2 : 0) | (f2 >= 0 ? 4 : 0) | (f3 >= 0 ? 8 : 0); if (mask == 0 || mask == 15) continue;
                GeoPoint2D p0 = new GeoPoint2D(u[i], v[j]), p1 = new GeoPoint2D(u[i + 1], v[j]), p2 = new GeoPoint2D(u[i + 1], v[j + 1]), p3 = new GeoPoint2D(u[i], v[j + 1]);
                // Edges are numbered 0 bottom p0–p1, 1 right p1–p2, 2 top p3–p2 and 3 left p0–p3.
                // Keys use orientation 0 for edges along u and 1 for edges along v, indexed by the
                // edge's start grid point, so neighbouring cells produce equal keys.
                GeoPoint2D Root(int edge) {
                    switch (edge) {
                    case 0: return GetRootPoint(new GridEdgeKey(0, i, j), p0, p1, f0, f1, surface, projection, edgePoints);
                    case 1: return GetRootPoint(new GridEdgeKey(1, i + 1, j), p1, p2, f1, f2, surface, projection, edgePoints);
                    case 2: return GetRootPoint(new GridEdgeKey(0, i, j + 1), p3, p2, f3, f2, surface, projection, edgePoints);
                    default: return GetRootPoint(new GridEdgeKey(1, i, j), p0, p3, f0, f3, surface, projection, edgePoints);
                    }
                }
                void Segment(int first, int second) { graph.Add(Root(first), Root(second)); }
                switch (mask) {
                // Each case joins the two edges whose corners differ in sign, and a mask and its
                // complement give the same segment. Example: mask 1 (only p0 non-negative) joins
                // the left and bottom edges.
                case 1: case 14: Segment(3, 0); break; case 2: case 13: Segment(0, 1); break; case 3: case 12: Segment(3, 1); break; case 4: case 11: Segment(1, 2); break;
                // In saddle cells, opposite corners share a sign, so the cell-centre value decides
                // the pairing. For mask 5 with a non-negative centre, p0 and p2 stay connected and
                // the cuts isolate p1 and p3.
                case 5: case 10: { double center = TangencyValue(surface, new GeoPoint2D((u[i] + u[i + 1]) * 0.5, (v[j] + v[j + 1]) * 0.5), projection); bool big = IsFinite(center) && center >= 0.0; if ((mask == 5 && big) || (mask == 10 && !big)) { Segment(0, 1); Segment(2, 3); } else { Segment(3, 0); Segment(1, 2); } break; }
                case 6: Segment(0, 2); break; case 7: Segment(3, 2); break; case 8: Segment(2, 3); break; case 9: Segment(0, 2); break;
                }
            }
            return graph.MakeCurves();
        }

        private static GeoPoint2D GetRootPoint(GridEdgeKey key, GeoPoint2D first, GeoPoint2D second, double firstValue, double secondValue, GeoObject.ISurface surface, Projection projection, Dictionary<GridEdgeKey, GeoPoint2D> cache) {
            // A root already solved by the neighbouring cell is reused. An endpoint value of
            // exactly zero is taken as the root. Otherwise 22 bisection steps keep the sign change
            // inside [low, high], shrinking the edge about 4.2 million times; a non-finite
            // midpoint value stops early. The midpoint of the final bracket is cached and
            // returned.
            if (cache.TryGetValue(key, out GeoPoint2D cached)) return cached;
            GeoPoint2D low = first, high = second; double lowValue = firstValue, highValue = secondValue;
            if (lowValue == 0.0) high = low; else if (highValue == 0.0) low = high;
            else { for (int iteration = 0; iteration < 22; ++iteration) { GeoPoint2D middle = new GeoPoint2D((low.x + high.x) * 0.5, (low.y + high.y) * 0.5); double value = TangencyValue(surface, middle, projection); if (!IsFinite(value)) break; if ((lowValue >= 0.0) == (value >= 0.0)) { low = middle; lowValue = value; } else { high = middle; highValue = value; } } }
            GeoPoint2D result = new GeoPoint2D((low.x + high.x) * 0.5, (low.y + high.y) * 0.5); cache.Add(key, result); return result;
        }

        private static double TangencyValue(GeoObject.ISurface surface, GeoPoint2D uv, Projection projection) {
            // Parallel projection uses normal·direction and perspective uses normal·(point −
            // centre); either is zero where the view grazes the surface. A null normal or any
            // exception gives NaN, which makes callers skip the cell or stop bisecting.
            try { GeoVector normal = surface.GetNormal(uv); if (Precision.IsNullVector(normal)) return double.NaN; if (projection.IsPerspective) { GeoPoint p = surface.PointAt(uv); return normal * (p - projection.PerspectiveCenter); } return normal * projection.Direction; } catch { return double.NaN; }
        }

        /// <summary>
        /// Starts from targetIntervals equal steps (29 values for 28), adds finite safe steps
        /// strictly inside the range, sorts, and drops neighbours within the tolerance. An invalid
        /// or empty range gives an empty array, and TraceContours then returns nothing.
        /// </summary>
        private static double[] BuildGrid(double minimum, double maximum, double[] safeSteps, int targetIntervals) {
            if (!IsFinite(minimum) || !IsFinite(maximum) || maximum <= minimum) return System.Array.Empty<double>();
            var values = new List<double>(targetIntervals + 8);
            for (int i = 0; i <= targetIntervals; ++i) values.Add(minimum + (maximum - minimum) * i / targetIntervals);
            if (safeSteps != null) foreach (double value in safeSteps) if (IsFinite(value) && value > minimum && value < maximum) values.Add(value);
            values.Sort(); double tolerance = Math.Max((maximum - minimum) * 1e-10, 1e-12);
            for (int i = values.Count - 1; i > 0; --i) if (Math.Abs(values[i] - values[i - 1]) <= tolerance) values.RemoveAt(i);
            // Caps the grid at 49 values by picking evenly spaced indices, keeping the first and
            // last. Example: 61 values use index round(60·i/48), so i = 24 takes index 30.
            if (values.Count > 49) { var distributed = new List<double>(49); for (int i = 0; i < 49; ++i) { int index = (int)Math.Round((values.Count - 1) * i / 48.0); distributed.Add(values[index]); } values = distributed; }
            return values.ToArray();
        }
        private static bool IsFinite(double value) => !double.IsNaN(value) && !double.IsInfinity(value);

        /// <summary>
        /// Identifies a grid edge by orientation and start grid index; used as the edgePoints cache
        /// key.
        /// </summary>
        private struct GridEdgeKey : IEquatable<GridEdgeKey> {
            internal readonly byte Orientation; internal readonly int I, J;
            internal GridEdgeKey(byte orientation, int i, int j) { Orientation = orientation; I = i; J = j; }
            public bool Equals(GridEdgeKey other) => Orientation == other.Orientation && I == other.I && J == other.J;
            public override bool Equals(object obj) => obj is GridEdgeKey other && Equals(other);
            public override int GetHashCode() => (Orientation * 397 ^ I) * 397 ^ J;
        }

        private struct PointKey : IEquatable<PointKey> {
            internal readonly long X, Y;
            /// <summary>
            /// Quantises a point to a lattice of step tolerance anchored at the bounds' lower-left
            /// corner. Points rounding to the same lattice cell become one graph node.
            /// </summary>
            internal PointKey(GeoPoint2D point, BoundingRect bounds, double tolerance) { X = (long)Math.Round((point.x - bounds.Left) / tolerance); Y = (long)Math.Round((point.y - bounds.Bottom) / tolerance); }
            public bool Equals(PointKey other) => X == other.X && Y == other.Y;
            public override bool Equals(object obj) => obj is PointKey other && Equals(other);
            public override int GetHashCode() => X.GetHashCode() * 397 ^ Y.GetHashCode();
        }

        private struct Segment { internal readonly int A, B; internal Segment(int a, int b) { A = a; B = b; } }

        private sealed class ContourGraph {
            /// <summary>
            /// Collects marching-squares segments as an undirected graph with merged nodes, then
            /// chains them into curves.
            /// </summary>
            private readonly BoundingRect bounds; private readonly double mergeTolerance; private readonly Dictionary<PointKey, int> nodeByPoint = new Dictionary<PointKey, int>();
            private readonly HashSet<long> segmentKeys = new HashSet<long>();
            internal readonly List<GeoPoint2D> Points = new List<GeoPoint2D>(); internal readonly List<Segment> Segments = new List<Segment>();
            /// <summary>
            /// The 1e-11 floor keeps the PointKey divisor nonzero for a zero-size bound.
            /// </summary>
            internal ContourGraph(BoundingRect bounds) { this.bounds = bounds; mergeTolerance = Math.Max(bounds.Size * 1e-8, 1e-11); }
            private int GetNode(GeoPoint2D point) { var key = new PointKey(point, bounds, mergeTolerance); if (nodeByPoint.TryGetValue(key, out int existing)) return existing; int index = Points.Count; Points.Add(point); nodeByPoint.Add(key, index); return index; }
            /// <summary>
            /// Segments whose ends merge into one node are dropped. The key packs the smaller index
            /// high and the larger low, so a segment added in either direction is stored only once.
            /// </summary>
            internal void Add(GeoPoint2D first, GeoPoint2D second) { int a = GetNode(first), b = GetNode(second); if (a == b) return; int low = Math.Min(a, b), high = Math.Max(a, b); long key = ((long)low << 32) | (uint)high; if (segmentKeys.Add(key)) Segments.Add(new Segment(a, b)); }
            internal Curve2D.ICurve2D[] MakeCurves() {
                if (Segments.Count == 0) return System.Array.Empty<Curve2D.ICurve2D>();
                var incident = new List<int>[Points.Count]; for (int i = 0; i < incident.Length; ++i) incident[i] = new List<int>(2);
                for (int s = 0; s < Segments.Count; ++s) { incident[Segments[s].A].Add(s); incident[Segments[s].B].Add(s); }
                var used = new bool[Segments.Count]; var result = new List<Curve2D.ICurve2D>();
                // Open chains are traced first from degree-1 nodes, so each starts at an end and
                // stays whole. Segments still unused afterwards form loops and are traced from
                // their first node.
                for (int node = 0; node < incident.Length; ++node) if (incident[node].Count == 1) { var curve = Trace(node, incident, used); if (curve != null) result.Add(curve); }
                for (int s = 0; s < Segments.Count; ++s) if (!used[s]) { var curve = Trace(Segments[s].A, incident, used); if (curve != null) result.Add(curve); }
                return result.ToArray();
            }
            private Curve2D.ICurve2D Trace(int startNode, List<int>[] incident, bool[] used) {
                var points = new List<GeoPoint2D>(); int node = startNode, guard = Segments.Count + 2; points.Add(Points[node]);
                while (guard-- > 0) {
                    // Takes the first unused segment at the node. The guard bounds the walk by the
                    // segment count, and returning to the start node ends a loop.
                    int selected = -1; foreach (int seg in incident[node]) if (!used[seg]) { selected = seg; break; } if (selected < 0) break;
                    used[selected] = true; Segment segment = Segments[selected]; node = segment.A == node ? segment.B : segment.A; points.Add(Points[node]); if (node == startNode) break;
                }
                RemoveDuplicateNeighbours(points); if (points.Count < 2) return null;
                // A chain whose ends coincide within mergeTolerance is closed, and its repeated
                // end point is removed.
                bool closed = (points[0] | points[points.Count - 1]) <= mergeTolerance; if (closed) points.RemoveAt(points.Count - 1); if (points.Count < 2) return null;
                // Open chains within 2e-6 of domain size from their chord become one line.
                // Otherwise a B-spline of degree up to 3 is built from the points, periodic only
                // when closed with more points than the degree. A failing construction returns
                // null and drops the chain.
                if (!closed) { if (IsStraight(points, bounds.Size * 2e-6)) return new Curve2D.Line2D(points[0], points[points.Count - 1]); }
                try { int degree = Math.Min(3, points.Count - 1); return new Curve2D.BSpline2D(points.ToArray(), degree, closed && points.Count > degree); } catch { return null; }
            }
            /// <summary>
            /// Scans backwards so RemoveAt does not shift points that are still to be compared.
            /// </summary>
            private void RemoveDuplicateNeighbours(List<GeoPoint2D> points) { for (int i = points.Count - 1; i > 0; --i) if ((points[i] | points[i - 1]) <= mergeTolerance) points.RemoveAt(i); }
            /// <summary>
            /// Applies the same chord-distance test as SimplifyStraightPart, but to every interior
            /// point; a near-zero chord counts as not straight.
            /// </summary>
            private static bool IsStraight(List<GeoPoint2D> points, double tolerance) { GeoVector2D ab = points[points.Count - 1] - points[0]; double length = ab.Length; if (length <= Precision.eps) return false; for (int i = 1; i < points.Count - 1; ++i) { GeoVector2D ap = points[i] - points[0]; double err = Math.Abs(ap.x * ab.y - ap.y * ab.x) / length; if (err > tolerance) return false; } return true; }
        }
    }
}
