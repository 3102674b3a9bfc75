/*
 * Builds a planar face that fills the region between an outer and an inner chain of open edges
 * lying in a plane. There are three routes. The first orders the edges into closed oriented loops
 * and attaches a new face to them as each edge's secondary face. The second builds a ruled
 * four-sided face between two single edges. The third orders cloned curves, projects them into the
 * plane and forms faces from a border with a hole, or from a shape difference. Only the attaching
 * route changes the input edges, so every failure there removes the secondary face again.
 */
using RalveLin.GeoObject;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;

namespace RalveLin {
    namespace GeoObject {
        /// <summary>
        /// Boundary shell, consisting of faces
        /// </summary>
        public partial class Shell : IGeoObjectImpl, System.Runtime.Serialization.ISerializable, RalveLin.Attribute.IColorDef, RalveLin.Attribute.ITransparency, IGetSubShapes, IGeoObjectOwner, System.Runtime.Serialization.IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
        {
            /// <summary>
            /// Returns the smallest distance from the point to the curve. The first candidate is
            /// the foot found by PositionOf; each sample parameter is then evaluated with PointAt.
            /// A null curve or a null sample array gives double.MaxValue.
            /// </summary>
            private static double DistanceToCurveSamples(GeoPoint point, ICurve curve, double[] samples) {
                if (curve == null || samples == null) {
                    return double.MaxValue;
                }
                double dist = double.MaxValue;
                try {
                    // If PositionOf or PointAt throws, dist stays at double.MaxValue, so only the
                    // sampled points decide the result.
                    double pos = curve.PositionOf(point);
                    GeoPoint pp = curve.PointAt(pos);
                    dist = point | pp;
                }
                catch {
                }
                // The samples are curve parameters, in the same space PositionOf returns, and each
                // one only lowers dist when its point is closer.
                for (int i = 0; i < samples.Length; i++) {
                    GeoPoint pp = curve.PointAt(samples[i]);
                    double d = point | pp;
                    if (d < dist) {
                        dist = d;
                    }
                }
                return dist;
            }

            /// <summary>
            /// Builds a four-sided face on a RuledSurface between two single edges. It works on
            /// clones of both curves, pairs them so they run the same way and may trim parallel
            /// lines. It then bounds the face with outer, connector, reversed inner and connector
            /// edges. The plane is used only for the trimming step. Any exception or failed check
            /// returns null.
            /// </summary>
            private static Face MakePlanarRimFaceBetweenEdges(Plane plane, Edge outerEdge, Edge innerEdge, double precision) {
                if (outerEdge?.Curve3D == null || innerEdge?.Curve3D == null) return null;
                try {
                    ICurve outer = outerEdge.Curve3D.Clone();
                    ICurve inner = innerEdge.Curve3D.Clone();
                    // Pairing cost, for example with outer (0,0)-(10,0) and inner (9,1)-(1,1):
                    // direct is about 9.06 + 9.06 = 18.1 and reversed is about 1.41 + 1.41 = 2.83.
                    // The inner curve is therefore reversed so both curves run in the same
                    // direction.
                    double direct = (outer.StartPoint | inner.StartPoint) + (outer.EndPoint | inner.EndPoint);
                    double reversed = (outer.StartPoint | inner.EndPoint) + (outer.EndPoint | inner.StartPoint);
                    if (reversed < direct) {
                        inner.Reverse();
                    }
                    // The trim may replace either curve through ref, so it must run before the
                    // ruled surface and the edges are built from outer and inner.
                    TryTrimMiteredRimLines(ref outer, ref inner, plane, precision);
                    RuledSurface ruled = new RuledSurface(outer.Clone(), inner.Clone());
                    Face planarFace = Face.Construct();
                    ICurve reverseInner = inner.Clone();
                    reverseInner.Reverse();
                    // The four 2D lines walk the unit square of the ruled surface
                    // counterclockwise. The outer curve lies along v=0, the end connector at u=1,
                    // the reversed inner curve along v=1, and the start connector at u=0.
                    Edge forwardOuter = new Edge(planarFace, outer.Clone(), planarFace, new RalveLin.Curve2D.Line2D(new GeoPoint2D(0.0, 0.0), new GeoPoint2D(1.0, 0.0)), true);
                    // After the reversal step, outer.EndPoint and inner.EndPoint are the nearer
                    // pair, so this connector closes that side.
                    Edge innerSide = new Edge(planarFace, Line.MakeLine(outer.EndPoint, inner.EndPoint), planarFace, new RalveLin.Curve2D.Line2D(new GeoPoint2D(1.0, 0.0), new GeoPoint2D(1.0, 1.0)), true);
                    Edge reversedInner = new Edge(planarFace, reverseInner, planarFace, new RalveLin.Curve2D.Line2D(new GeoPoint2D(1.0, 1.0), new GeoPoint2D(0.0, 1.0)), true);
                    Edge outerSide = new Edge(planarFace, Line.MakeLine(inner.StartPoint, outer.StartPoint), planarFace, new RalveLin.Curve2D.Line2D(new GeoPoint2D(0.0, 1.0), new GeoPoint2D(0.0, 0.0)), true);
                    planarFace.Set(ruled, new Edge[] { forwardOuter, innerSide, reversedInner, outerSide }, null, false, true);
                    // A face that fails its consistency check or has a non-manifold boundary is
                    // discarded rather than returned.
                    if (!planarFace.CheckConsistency() || HasNonManifoldFaceBoundary(planarFace)) return null;
                    return planarFace;
                }
                catch {
                    return null;
                }
            }

            /// <summary>
            /// Shortens two nearly parallel lines at both ends by the smaller endpoint gap. For
            /// example, outer (0,0)-(10,0) and inner (1,1)-(9,1) give a gap of about 1.414. Outer
            /// becomes (1.414,0)-(8.586,0) and inner becomes (2.414,1)-(7.586,1). Curves that are
            /// not both lines are left untouched.
            /// </summary>
            private static void TryTrimMiteredRimLines(ref ICurve outerCurve, ref ICurve innerCurve, Plane plane, double precision) {
                // The as-casts serve only as type tests: both curves must be Line instances.
                if (!(outerCurve as Line != null) || !(innerCurve as Line != null)) return;
                try {
                    double outerLength = outerCurve.Length;
                    double innerLength = innerCurve.Length;
                    if (outerLength <= precision || innerLength <= precision) return;
                    GeoVector outerDir = outerCurve.EndPoint - outerCurve.StartPoint;
                    GeoVector innerDir = innerCurve.EndPoint - innerCurve.StartPoint;
                    if (outerDir.Length <= precision || innerDir.Length <= precision) return;
                    outerDir.Norm();
                    innerDir.Norm();
                    // The dot product of the two unit vectors is the cosine of their angle. Taking
                    // its absolute value lets antiparallel lines pass too, and anything beyond
                    // roughly 18 degrees is skipped.
                    if (Math.Abs(outerDir * innerDir) < 0.95) return;
                    // This compares start with start and end with end, so it relies on the caller
                    // having already paired the curves in the same direction.
                    double shorter = Math.Min(outerCurve.StartPoint | innerCurve.StartPoint, outerCurve.EndPoint | innerCurve.EndPoint);
                    // Gaps of ten times the precision or less are treated as already touching, and
                    // nothing is trimmed.
                    if (shorter <= precision * 10.0) return;
                    // The factor 2.2 ensures that at least 0.2 times the gap remains after cutting
                    // the gap off both ends.
                    if (outerLength <= shorter * 2.2) return;
                    GeoPoint outerStart = outerCurve.StartPoint + shorter * outerDir;
                    GeoPoint outerEnd = outerCurve.EndPoint - shorter * outerDir;
                    if ((outerStart | outerEnd) <= precision) return;
                    outerCurve = Line.MakeLine(outerStart, outerEnd);
                    // Outer has already been replaced at this point. An inner line too short to
                    // trim keeps its full length while outer stays trimmed.
                    if (innerLength <= shorter * 2.2) return;
                    GeoPoint innerStart = innerCurve.StartPoint + shorter * innerDir;
                    GeoPoint innerEnd = innerCurve.EndPoint - shorter * innerDir;
                    if ((innerStart | innerEnd) <= precision) return;
                    innerCurve = Line.MakeLine(innerStart, innerEnd);
                }
                catch {
                }
            }

            /// <summary>
            /// Handles exactly two outer and two inner loops. Both lists are sorted by absolute
            /// projected area, largest first, so the larger outer loop pairs with the larger inner
            /// loop. Each pair gets its own attached face. Any other loop count, mismatched edge
            /// counts or a failed pair returns null.
            /// </summary>
            private static List<Face> TryMakeAttachedPlanarRimFacesForMultipleLoops(Plane plane, Edge[] outerEdges, Edge[] innerEdges, double precision) {
                List<OrientedEdgeLoop> outerLoops = SplitOpenEdgesIntoOrientedLoops(outerEdges, precision);
                List<OrientedEdgeLoop> innerLoops = SplitOpenEdgesIntoOrientedLoops(innerEdges, precision);
                if (outerLoops == null || innerLoops == null || outerLoops.Count != 2 || innerLoops.Count != 2) return null;
                PlaneSurface surface = new PlaneSurface(plane);
                // Comparing right to left gives a descending sort.
                outerLoops.Sort(new Comparison<OrientedEdgeLoop>(delegate(OrientedEdgeLoop left, OrientedEdgeLoop right) {
                    return Math.Abs(OrientedLoopProjectedArea(surface, right)).CompareTo(Math.Abs(OrientedLoopProjectedArea(surface, left)));
                }));
                innerLoops.Sort(new Comparison<OrientedEdgeLoop>(delegate(OrientedEdgeLoop left, OrientedEdgeLoop right) {
                    return Math.Abs(OrientedLoopProjectedArea(surface, right)).CompareTo(Math.Abs(OrientedLoopProjectedArea(surface, left)));
                }));
                for (int i = 0; i < outerLoops.Count; i++) {
                    // Each pair must have equal edge counts. This cheap test runs before any edge
                    // is modified.
                    if (outerLoops[i].Edges.Length != innerLoops[i].Edges.Length) return null;
                }
                List<Face> faces = new List<Face>();
                for (int i = 0; i < outerLoops.Count; i++) {
                    Face face = TryMakeAttachedPlanarRimFace(plane, outerLoops[i].Edges, innerLoops[i].Edges, precision);
                    if (face == null) {
                        // Earlier faces are already attached to their edges as secondary faces, so
                        // they are detached before giving up.
                        for (int j = 0; j < faces.Count; j++) {
                            DetachPlanarRimFace(faces[j]);
                        }
                        return null;
                    }
                    faces.Add(face);
                }
                return faces;
            }

            /// <summary>
            /// Groups the edges into connected components, where two edges are connected if their
            /// endpoints lie within tolerance. Each component is then ordered into a closed
            /// oriented loop. For precision 1e-6 the tolerance is 2e-5, unless eps*100 is larger.
            /// If any component cannot close, the whole call returns null. Edges without a curve
            /// are ignored.
            /// </summary>
            private static List<OrientedEdgeLoop> SplitOpenEdgesIntoOrientedLoops(Edge[] edges, double precision) {
                if (edges == null || edges.Length == 0) return null;
                double tolerance = Math.Max(precision * 20.0, Precision.eps * 100.0);
                bool[] used = new bool[edges.Length];
                List<OrientedEdgeLoop> loops = new List<OrientedEdgeLoop>();
                for (int start = 0; start < edges.Length; start++) {
                    if (used[start] || edges[start]?.Curve3D == null) continue;
                    List<Edge> component = new List<Edge>();
                    List<int> stack = new List<int>();
                    stack.Add(start);
                    used[start] = true;
                    // The list works as a queue. k advances while new indices are appended behind
                    // it, so the loop ends once the component has no more reachable edges.
                    for (int k = 0; k < stack.Count; k++) {
                        int index = stack[k];
                        Edge edge = edges[index];
                        component.Add(edge);
                        // Each dequeued edge is compared with every unclaimed edge, so the
                        // grouping is quadratic in the edge count.
                        for (int other = 0; other < edges.Length; other++) {
                            if (used[other] || edges[other]?.Curve3D == null) continue;
                            if (!OpenEdgesShareEndpoint(edge, edges[other], tolerance)) continue;
                            used[other] = true;
                            stack.Add(other);
                        }
                    }
                    OrientedEdgeLoop loop = OrderOpenEdgesForOrientedLoop(component.ToArray(), precision);
                    // A single component that cannot be closed rejects the whole split rather than
                    // being dropped.
                    if (loop == null) return null;
                    loops.Add(loop);
                }
                return loops.Count == 0 ? null : loops;
            }

            /// <summary>
            /// Returns true when any of the four start/end pairings lies within tolerance, whatever
            /// the direction of either curve.
            /// </summary>
            private static bool OpenEdgesShareEndpoint(Edge first, Edge second, double tolerance) {
                if (first?.Curve3D == null || second?.Curve3D == null) return false;
                return (first.Curve3D.StartPoint | second.Curve3D.StartPoint) <= tolerance ||
                    (first.Curve3D.StartPoint | second.Curve3D.EndPoint) <= tolerance ||
                    (first.Curve3D.EndPoint | second.Curve3D.StartPoint) <= tolerance ||
                    (first.Curve3D.EndPoint | second.Curve3D.EndPoint) <= tolerance;
            }

            /// <summary>
            /// Removes this face from every edge that holds it as the secondary face. Primary
            /// references, and edges whose secondary face is another face, are left as they are.
            /// </summary>
            private static void DetachPlanarRimFace(Face face) {
                if (face == null) return;
                Edge[] edges = face.AllEdges;
                for (int i = 0; i < edges.Length; i++) {
                    if (edges[i]?.SecondaryFace == face) {
                        edges[i].RemoveSecondaryFace();
                    }
                }
            }

            /// <summary>
            /// Orders both edge sets into oriented loops, then tries four orientation combinations
            /// in turn. The order is outer with inner, outer with reversed inner, reversed outer
            /// with inner, then both reversed. The first face built is returned. Each failed
            /// candidate undoes its own attachments, so the next attempt starts with free edges.
            /// </summary>
            private static Face TryMakeAttachedPlanarRimFace(Plane plane, Edge[] outerEdges, Edge[] innerEdges, double precision) {
                OrientedEdgeLoop outer = OrderOpenEdgesForOrientedLoop(outerEdges, precision);
                OrientedEdgeLoop inner = OrderOpenEdgesForOrientedLoop(innerEdges, precision);
                if (outer == null || inner == null) return null;
                OrientedEdgeLoop[] outerLoops = new OrientedEdgeLoop[] { outer, ReverseLoop(outer) };
                OrientedEdgeLoop[] innerLoops = new OrientedEdgeLoop[] { inner, ReverseLoop(inner) };
                for (int oi = 0; oi < outerLoops.Length; oi++) {
                    for (int ii = 0; ii < innerLoops.Length; ii++) {
                        Face face = TryMakeAttachedPlanarRimFaceCandidate(plane, outerLoops[oi], innerLoops[ii]);
                        if (face != null) return face;
                    }
                }
                return null;
            }

            /// <summary>
            /// Makes a fresh face the secondary face of every edge in both loops and sets its
            /// boundary on the plane. It then checks that the area is not empty, that the loop
            /// order is valid, that orientation agrees with the neighbouring faces, and that the
            /// face is consistent and manifold. Every failure, thrown or not, ends in the detach
            /// loop below and returns null.
            /// </summary>
            private static Face TryMakeAttachedPlanarRimFaceCandidate(Plane plane, OrientedEdgeLoop outer, OrientedEdgeLoop inner) {
                if (outer == null || inner == null) return null;
                if (outer.Edges == null || inner.Edges == null || outer.Edges.Length == 0 || inner.Edges.Length == 0) return null;
                Face face = Face.Construct();
                List<Edge> attached = new List<Edge>();
                try {
                    PlaneSurface surface = new PlaneSurface(plane);
                    double outerArea = OrientedLoopProjectedArea(surface, outer);
                    double innerArea = OrientedLoopProjectedArea(surface, inner);
                    OrientedEdgeLoop outerBorder = outer;
                    OrientedEdgeLoop innerBorder = inner;
                    // Whichever loop encloses the larger absolute area becomes the outer boundary,
                    // regardless of which argument it came in.
                    if (Math.Abs(innerArea) > Math.Abs(outerArea)) {
                        outerBorder = inner;
                        innerBorder = outer;
                    }
                    // Throwing on a failed attach sends every failure into the same catch and
                    // cleanup path.
                    if (!AttachLoopToPlanarRimFace(face, surface, outerBorder, attached)) throw new ApplicationException("outer loop attach failed");
                    if (!AttachLoopToPlanarRimFace(face, surface, innerBorder, attached)) throw new ApplicationException("inner loop attach failed");
                    face.Set(surface, outerBorder.Edges, new Edge[][] { innerBorder.Edges }, false, true);
                    RalveLin.Shapes.SimpleShape area = face.Area;
                    if (area == null || area.Empty) throw new ApplicationException("empty planar rim");
                    if (!PlanarRimFaceHasValidLoopOrder(face)) throw new ApplicationException("planar rim loop order invalid");
                    // For each attached edge, the flags record whether its direction as seen by
                    // the new face matches its direction as seen by the existing face. Uniform
                    // results in either direction are accepted, but a mix means the two loops
                    // disagree and the candidate is rejected.
                    bool sameDirection = false;
                    bool oppositeDirection = false;
                    for (int i = 0; i < attached.Count; i++) {
                        Face other = attached[i].OtherFace(face);
                        // Edges that have no face other than the new one do not count toward the
                        // orientation test.
                        if (other == null) continue;
                        if (attached[i].Forward(face) == attached[i].Forward(other)) sameDirection = true;
                        else oppositeDirection = true;
                    }
                    if (sameDirection && oppositeDirection) throw new ApplicationException("inconsistent rim loop orientation");
                    if (face.CheckConsistency() && !HasNonManifoldFaceBoundary(face)) return face;
                    // Reaching this point means the final checks failed without an exception, so
                    // control falls through to the cleanup.
                    TraceThick("MakeThick rim outer-plane attached candidate rejected");
                }
                catch (Exception ex) {
                    TraceThick("MakeThick rim outer-plane attached candidate exception=" + ex.GetType().Name + ": " + ex.Message);
                }
                // Only secondary references that still point at this face are removed, so edges
                // that were never attached are left alone.
                for (int i = 0; i < attached.Count; i++) {
                    if (attached[i].SecondaryFace == face) attached[i].RemoveSecondaryFace();
                }
                return null;
            }

            /// <summary>
            /// Projects each edge curve into the plane's parameter space and reverses the pieces
            /// whose flag is false. It builds a Border from them and returns its Area. Callers
            /// compare Math.Abs of this value. Null input, a missing curve, a failed projection or
            /// an exception all return 0, so a broken loop ranks as the smallest.
            /// </summary>
            private static double OrientedLoopProjectedArea(PlaneSurface surface, OrientedEdgeLoop loop) {
                if (surface == null || loop == null || loop.Edges == null || loop.Forward == null) return 0.0;
                try {
                    RalveLin.Curve2D.ICurve2D[] border = new RalveLin.Curve2D.ICurve2D[loop.Edges.Length];
                    for (int i = 0; i < loop.Edges.Length; i++) {
                        Edge edge = loop.Edges[i];
                        if (edge == null || edge.Curve3D == null) return 0.0;
                        RalveLin.Curve2D.ICurve2D projected = surface.GetProjectedCurve(edge.Curve3D, 0.0);
                        if (projected == null) return 0.0;
                        // Reversing the backward edges keeps the 2D pieces joined head to tail in
                        // loop order before the Border is built.
                        if (!loop.Forward[i]) projected.Reverse();
                        border[i] = projected;
                    }
                    RalveLin.Shapes.Border b = new RalveLin.Shapes.Border(border, true, true);
                    return b.Area;
                }
                catch {
                    return 0.0;
                }
            }

            /// <summary>
            /// Treats the first UV outline polygon as the outer loop. That polygon must have more
            /// than two points and an area above eps. No later polygon may enclose more area than
            /// it: for example, an outer area of 100 with a hole of 36 passes, but a hole of 120
            /// fails. Exceptions return false.
            /// </summary>
            private static bool PlanarRimFaceHasValidLoopOrder(Face face) {
                if (face == null) return false;
                try {
                    GeoPoint2D[][] outline = face.GetUVOutline(Precision.eps);
                    if (outline == null || outline.Length == 0) return false;
                    double outerArea = (outline[0] != null && outline[0].Length > 2) ? Math.Abs(GeoPoint2D.Area(outline[0])) : 0.0;
                    if (outerArea <= Precision.eps) return false;
                    for (int i = 1; i < outline.Length; i++) {
                        // Polygons with two or fewer points count as area 0 and never fail this
                        // test.
                        double hole = (outline[i] != null && outline[i].Length > 2) ? Math.Abs(GeoPoint2D.Area(outline[i])) : 0.0;
                        if (hole > outerArea) return false;
                    }
                    return true;
                }
                catch {
                    return false;
                }
            }

            /// <summary>
            /// Makes the face the secondary face of each loop edge, passing the edge's projected 2D
            /// curve, reversed when the loop runs against the edge. An edge that already has a
            /// secondary face stops the attach. Each edge is added to attached right after
            /// SetSecondary, so the caller can undo exactly the edges that were changed even on an
            /// early return.
            /// </summary>
            private static bool AttachLoopToPlanarRimFace(Face face, PlaneSurface surface, OrientedEdgeLoop loop, List<Edge> attached) {
                for (int i = 0; i < loop.Edges.Length; i++) {
                    Edge edge = loop.Edges[i];
                    if (edge == null || edge.Curve3D == null) return false;
                    if (edge.SecondaryFace != null) return false;
                    RalveLin.Curve2D.ICurve2D projected = surface.GetProjectedCurve(edge.Curve3D, 0.0);
                    if (projected == null) return false;
                    if (!loop.Forward[i]) projected.Reverse();
                    edge.SetSecondary(face, projected, loop.Forward[i]);
                    attached.Add(edge);
                }
                return true;
            }

            /// <summary>
            /// Reverses the edge order and flips each direction flag, which walks the same loop the
            /// other way. For example, [A+, B+, C-] becomes [C+, B-, A-].
            /// </summary>
            private static OrientedEdgeLoop ReverseLoop(OrientedEdgeLoop loop) {
                if (loop == null || loop.Edges == null || loop.Forward == null) return null;
                OrientedEdgeLoop res = new OrientedEdgeLoop();
                int n = loop.Edges.Length;
                res.Edges = new Edge[n];
                res.Forward = new bool[n];
                for (int i = 0; i < n; i++) {
                    int from = n - 1 - i;
                    res.Edges[i] = loop.Edges[from];
                    res.Forward[i] = !loop.Forward[from];
                }
                return res;
            }

            /// <summary>
            /// Chains the edges greedily. Each edge is tried as the start in both directions. The
            /// chain then repeatedly takes the unused edge whose start or end is nearest the
            /// current free end, within tolerance. It succeeds when every edge is used and the last
            /// free end returns to the first point. Any edge without a curve leaves a slot
            /// unfilled, so the result is null. The cost is cubic in the edge count.
            /// </summary>
            private static OrientedEdgeLoop OrderOpenEdgesForOrientedLoop(Edge[] edges, double precision) {
                if (edges == null || edges.Length == 0) return null;
                double tolerance = Math.Max(precision * 20.0, Precision.eps * 100.0);
                for (int start = 0; start < edges.Length; start++) {
                    for (int startForward = 0; startForward < 2; startForward++) {
                        if (edges[start]?.Curve3D == null) continue;
                        OrientedEdgeLoop ordered = new OrientedEdgeLoop();
                        ordered.Edges = new Edge[edges.Length];
                        ordered.Forward = new bool[edges.Length];
                        bool[] used = new bool[edges.Length];
                        bool forward = startForward == 0;
                        ordered.Edges[0] = edges[start];
                        ordered.Forward[0] = forward;
                        used[start] = true;
                        // first is the fixed start of the loop and currentEnd is the free end that
                        // the next edge must meet.
                        GeoPoint first = forward ? edges[start].Curve3D.StartPoint : edges[start].Curve3D.EndPoint;
                        GeoPoint currentEnd = forward ? edges[start].Curve3D.EndPoint : edges[start].Curve3D.StartPoint;
                        bool failed = false;
                        for (int outPos = 1; outPos < edges.Length; outPos++) {
                            int bestIndex = -1;
                            bool bestForward = true;
                            double bestDist = double.MaxValue;
                            for (int other = 0; other < edges.Length; other++) {
                                if (used[other] || edges[other]?.Curve3D == null) continue;
                                double ds = currentEnd | edges[other].Curve3D.StartPoint;
                                // The strict comparisons mean ties go to the lower index, and to
                                // an edge's start point over its end point.
                                if (ds < bestDist) { bestDist = ds; bestIndex = other; bestForward = true; }
                                double de = currentEnd | edges[other].Curve3D.EndPoint;
                                if (de < bestDist) { bestDist = de; bestIndex = other; bestForward = false; }
                            }
                            // A gap larger than the tolerance abandons this start and direction,
                            // and the next combination is tried.
                            if (bestIndex < 0 || bestDist > tolerance) {
                                failed = true;
                                break;
                            }
                            Edge next = edges[bestIndex];
                            ordered.Edges[outPos] = next;
                            ordered.Forward[outPos] = bestForward;
                            used[bestIndex] = true;
                            currentEnd = bestForward ? next.Curve3D.EndPoint : next.Curve3D.StartPoint;
                        }
                        // All edges have been placed, and the chain must close back onto its first
                        // point to count as a loop.
                        if (!failed && (currentEnd | first) <= tolerance) return ordered;
                    }
                }
                return null;
            }

            /// <summary>
            /// Uses the same greedy chaining as the oriented version, but returns only the edge
            /// order without direction flags. Each start edge is tried only from its end point. The
            /// tolerance is precision*20 with no eps floor. The direction of each following edge is
            /// implied by whichever of its endpoints was nearer.
            /// </summary>
            private static Edge[] OrderOpenEdgesForLoop(Edge[] edges, double precision) {
                if (edges == null || edges.Length == 0) return null;
                for (int start = 0; start < edges.Length; start++) {
                    Edge[] ordered = new Edge[edges.Length];
                    bool[] used = new bool[edges.Length];
                    Edge first = edges[start];
                    if (first?.Curve3D == null) continue;
                    ordered[0] = first;
                    used[start] = true;
                    GeoPoint currentEnd = first.Curve3D.EndPoint;
                    bool failed = false;
                    for (int j = 1; j < edges.Length; j++) {
                        int bestIndex = -1;
                        double bestDist = double.MaxValue;
                        for (int i = 0; i < edges.Length; i++) {
                            if (used[i] || edges[i]?.Curve3D == null) continue;
                            double dMin = currentEnd | edges[i].Curve3D.StartPoint;
                            double dMax = currentEnd | edges[i].Curve3D.EndPoint;
                            double d = Math.Min(dMin, dMax);
                            if (d < bestDist) {
                                bestDist = d;
                                bestIndex = i;
                            }
                        }
                        if (bestIndex < 0 || bestDist > precision * 20.0) {
                            failed = true;
                            break;
                        }
                        ordered[j] = edges[bestIndex];
                        used[bestIndex] = true;
                        // The two distances are recomputed to learn which end was matched, so the
                        // chain continues from the opposite end.
                        double a = currentEnd | edges[bestIndex].Curve3D.StartPoint;
                        double b = currentEnd | edges[bestIndex].Curve3D.EndPoint;
                        currentEnd = a <= b ? edges[bestIndex].Curve3D.EndPoint : edges[bestIndex].Curve3D.StartPoint;
                    }
                    // Closure is accepted only at the start of the first edge, because the chain
                    // began at its end point.
                    if (!failed && (currentEnd | first.Curve3D.StartPoint) <= precision * 20.0) {
                        return ordered;
                    }
                }
                return null;
            }

            /// <summary>
            /// Projects the outer curves into the plane. For each inner curve it tests the start
            /// point, the end point and the point at parameter 0.5. Any of them within clearance of
            /// an outer curve returns false. For precision 1e-4 the clearance is 1e-3, unless
            /// eps*100 is larger. Exceptions also return false.
            /// </summary>
            private static bool ArePlanarRimLoopsSeparated(Plane plane, ICurve[] outerCurves, ICurve[] innerCurves, double precision) {
                try {
                    PlaneSurface surface = new PlaneSurface(plane);
                    RalveLin.Curve2D.ICurve2D[] outerProjected = new RalveLin.Curve2D.ICurve2D[outerCurves.Length];
                    for (int i = 0; i < outerCurves.Length; i++) {
                        outerProjected[i] = surface.GetProjectedCurve(outerCurves[i], 0.0);
                    }
                    double clearance = Math.Max(precision * 10.0, Precision.eps * 100.0);
                    for (int i = 0; i < innerCurves.Length; i++) {
                        GeoPoint2D p0 = surface.PositionOf(innerCurves[i].StartPoint);
                        GeoPoint2D p1 = surface.PositionOf(innerCurves[i].EndPoint);
                        GeoPoint2D pm = surface.PositionOf(innerCurves[i].PointAt(0.5));
                        if (DistanceToCurveSet2D(p0, outerProjected) <= clearance) return false;
                        if (DistanceToCurveSet2D(p1, outerProjected) <= clearance) return false;
                        if (DistanceToCurveSet2D(pm, outerProjected) <= clearance) return false;
                    }
                    return true;
                }
                catch {
                    return false;
                }
            }

            /// <summary>
            /// Returns the smallest distance from the point to any of the curves. Each curve
            /// contributes its start, its end, its point at parameter 0.5 and every perpendicular
            /// foot. Null curves are skipped, and if none remain the result is double.MaxValue.
            /// </summary>
            private static double DistanceToCurveSet2D(GeoPoint2D point, RalveLin.Curve2D.ICurve2D[] curves) {
                double res = double.MaxValue;
                for (int i = 0; i < curves.Length; i++) {
                    RalveLin.Curve2D.ICurve2D curve = curves[i];
                    if (curve == null) continue;
                    double d = point | curve.StartPoint;
                    if (d < res) res = d;
                    d = point | curve.EndPoint;
                    if (d < res) res = d;
                    d = point | curve.PointAt(0.5);
                    if (d < res) res = d;
                    // A throwing PerpendicularFoot is ignored, so the three sampled points still
                    // count for that curve.
                    try {
                        GeoPoint2D[] foot = curve.PerpendicularFoot(point);
                        if (foot != null) {
                            for (int j = 0; j < foot.Length; j++) {
                                d = point | foot[j];
                                if (d < res) res = d;
                            }
                        }
                    }
                    catch {
                    }
                }
                return res;
            }

            /// <summary>
            /// Appends three points per edge, in the order start, parameter 0.5, end. Edges without
            /// a curve add nothing.
            /// </summary>
            private static void AddEdgePlanePoints(Edge[] edges, List<GeoPoint> points) {
                for (int i = 0; i < edges.Length; i++) {
                    if (edges[i]?.Curve3D != null) {
                        points.Add(edges[i].Curve3D.StartPoint);
                        points.Add(edges[i].Curve3D.PointAt(0.5));
                        points.Add(edges[i].Curve3D.EndPoint);
                    }
                }
            }

            /// <summary>
            /// Greedy chaining like the oriented ordering, but it returns clones that are reversed
            /// where needed so each curve runs head to tail. The input curves are never reversed.
            /// The tolerance is precision*10 for both the links and the closure.
            /// </summary>
            private static ICurve[] OrderOpenEdgeCurves(Edge[] edges, double precision) {
                for (int start = 0; start < edges.Length; start++) {
                    for (int reverseStart = 0; reverseStart < 2; reverseStart++) {
                        ICurve[] ordered = new ICurve[edges.Length];
                        bool[] used = new bool[edges.Length];
                        ICurve first = edges[start].Curve3D?.Clone();
                        if (first == null) continue;
                        if (reverseStart != 0) first.Reverse();
                        ordered[0] = first;
                        used[start] = true;
                        GeoPoint startPoint = first.StartPoint;
                        GeoPoint currentEnd = first.EndPoint;
                        bool failed = false;
                        for (int j = 1; j < edges.Length; j++) {
                            int bestIndex = -1;
                            bool bestReverse = false;
                            double bestDist = double.MaxValue;
                            for (int i = 0; i < edges.Length; i++) {
                                if (used[i] || edges[i].Curve3D == null) continue;
                                double ds = currentEnd | edges[i].Curve3D.StartPoint;
                                // A start point within the same distance as the end point wins,
                                // because the end is only taken when it is strictly nearer.
                                if (ds < bestDist) { bestDist = ds; bestIndex = i; bestReverse = false; }
                                double de = currentEnd | edges[i].Curve3D.EndPoint;
                                if (de < bestDist) { bestDist = de; bestIndex = i; bestReverse = true; }
                            }
                            if (bestIndex < 0 || bestDist > precision * 10.0) {
                                failed = true;
                                break;
                            }
                            ICurve next = edges[bestIndex].Curve3D.Clone();
                            if (bestReverse) next.Reverse();
                            ordered[j] = next;
                            used[bestIndex] = true;
                            currentEnd = next.EndPoint;
                        }
                        // The closure is measured against the start of the first clone after its
                        // optional reversal.
                        if (!failed && (currentEnd | startPoint) <= precision * 10.0) return ordered;
                    }
                }
                return null;
            }

            /// <summary>
            /// Projects both curve loops into the plane and swaps them if the inner loop encloses
            /// more absolute area. It normalizes the outer and inner orientations, then tries the
            /// shape difference, which may yield several faces. If that gives nothing, it falls
            /// back to one face with a hole. Exceptions and failed checks return null.
            /// </summary>
            private static List<Face> MakePlanarRimFacesFromCurves(Plane plane, ICurve[] outerCurves, ICurve[] innerCurves, double precision) {
                try {
                    PlaneSurface surface = new PlaneSurface(plane);
                    RalveLin.Curve2D.ICurve2D[] outer2d = new RalveLin.Curve2D.ICurve2D[outerCurves.Length];
                    for (int i = 0; i < outerCurves.Length; i++) {
                        outer2d[i] = surface.GetProjectedCurve(outerCurves[i], 0.0);
                    }
                    RalveLin.Curve2D.ICurve2D[] inner2d = new RalveLin.Curve2D.ICurve2D[innerCurves.Length];
                    for (int i = 0; i < innerCurves.Length; i++) {
                        inner2d[i] = surface.GetProjectedCurve(innerCurves[i], 0.0);
                    }
                    RalveLin.Shapes.Border outerBorder = new RalveLin.Shapes.Border(outer2d, true, true);
                    RalveLin.Shapes.Border innerBorder = new RalveLin.Shapes.Border(inner2d, true, true);
                    RalveLin.Shapes.Border outerB = outerBorder;
                    RalveLin.Shapes.Border innerB = innerBorder;
                    if (Math.Abs(innerBorder.Area) > Math.Abs(outerBorder.Area)) {
                        outerB = innerBorder;
                        innerB = outerBorder;
                    }
                    outerB = NormalizeBorderOrientation(outerB, true);
                    innerB = NormalizeBorderOrientation(innerB, false);
                    // A null result from the difference only triggers the fallback below. It does
                    // not end the method.
                    List<Face> multi = MakePlanarRimDifferenceFaces(surface, outerB, innerB, precision);
                    if (multi != null) return multi;
                    Face face = Face.MakeFace(surface, new RalveLin.Shapes.SimpleShape(outerB, new RalveLin.Shapes.Border[] { innerB }));
                    if (face == null || !face.CheckConsistency() || HasNonManifoldFaceBoundary(face)) return null;
                    List<Face> res = new List<Face>();
                    res.Add(face);
                    return res;
                }
                catch {
                    return null;
                }
            }

            /// <summary>
            /// Same projection, swap and orientation steps as MakePlanarRimFacesFromCurves, without
            /// the difference attempt. It returns a list holding one face, or null.
            /// </summary>
            private static List<Face> MakePlanarRimSingleFaceFromCurves(Plane plane, ICurve[] outerCurves, ICurve[] innerCurves) {
                try {
                    PlaneSurface surface = new PlaneSurface(plane);
                    RalveLin.Curve2D.ICurve2D[] outer2d = new RalveLin.Curve2D.ICurve2D[outerCurves.Length];
                    for (int i = 0; i < outerCurves.Length; i++) {
                        outer2d[i] = surface.GetProjectedCurve(outerCurves[i], 0.0);
                    }
                    RalveLin.Curve2D.ICurve2D[] inner2d = new RalveLin.Curve2D.ICurve2D[innerCurves.Length];
                    for (int i = 0; i < innerCurves.Length; i++) {
                        inner2d[i] = surface.GetProjectedCurve(innerCurves[i], 0.0);
                    }
                    RalveLin.Shapes.Border outerBorder = new RalveLin.Shapes.Border(outer2d, true, true);
                    RalveLin.Shapes.Border innerBorder = new RalveLin.Shapes.Border(inner2d, true, true);
                    RalveLin.Shapes.Border outerB = outerBorder;
                    RalveLin.Shapes.Border innerB = innerBorder;
                    if (Math.Abs(innerBorder.Area) > Math.Abs(outerBorder.Area)) {
                        outerB = innerBorder;
                        innerB = outerBorder;
                    }
                    outerB = NormalizeBorderOrientation(outerB, true);
                    innerB = NormalizeBorderOrientation(innerB, false);
                    Face face = Face.MakeFace(surface, new RalveLin.Shapes.SimpleShape(outerB, new RalveLin.Shapes.Border[] { innerB }));
                    if (face == null || !face.CheckConsistency() || HasNonManifoldFaceBoundary(face)) return null;
                    List<Face> res = new List<Face>();
                    res.Add(face);
                    return res;
                }
                catch {
                    return null;
                }
            }

            /// <summary>
            /// Clones the curves in reverse order and reverses each clone, so [a, b, c] becomes
            /// [c', b', a']. A null entry stays null at the mirrored position.
            /// </summary>
            private static ICurve[] ReverseCurveLoop(ICurve[] curves) {
                if (curves == null) return null;
                ICurve[] res = new ICurve[curves.Length];
                for (int i = 0; i < curves.Length; i++) {
                    ICurve c = curves[curves.Length - 1 - i]?.Clone();
                    if (c != null) {
                        c.Reverse();
                    }
                    res[i] = c;
                }
                return res;
            }

            /// <summary>
            /// Subtracts the inner shape from the outer shape, working on clones of both borders.
            /// The result may be split into several pieces, and each piece becomes a face. Pieces
            /// at or below minArea are skipped. A piece that yields an invalid face rejects the
            /// whole result, and no surviving piece returns null.
            /// </summary>
            private static List<Face> MakePlanarRimDifferenceFaces(PlaneSurface surface, RalveLin.Shapes.Border outer, RalveLin.Shapes.Border inner, double precision) {
                if (surface == null || outer == null || inner == null) return null;
                try {
                    RalveLin.Shapes.SimpleShape outerShape = new RalveLin.Shapes.SimpleShape(outer.Clone());
                    RalveLin.Shapes.SimpleShape innerShape = new RalveLin.Shapes.SimpleShape(inner.Clone());
                    CompoundShape difference = RalveLin.Shapes.CompoundShape.Difference(new CompoundShape(new RalveLin.Shapes.SimpleShape[] { outerShape }), new CompoundShape(new RalveLin.Shapes.SimpleShape[] { innerShape }), precision);
                    if (difference == null || difference.Empty || difference.SimpleShapes == null || difference.SimpleShapes.Length == 0) return null;
                    List<Face> faces = new List<Face>();
                    // For precision 1e-3 the threshold is 1e-6 * 100 = 1e-4, unless Precision.eps
                    // is larger.
                    double minArea = Math.Max(precision * precision * 100.0, Precision.eps);
                    for (int i = 0; i < difference.SimpleShapes.Length; i++) {
                        RalveLin.Shapes.SimpleShape shape = difference.SimpleShapes[i];
                        if (shape == null || shape.Empty) continue;
                        if (Math.Abs(shape.Area) <= minArea) continue;
                        // Each face gets its own cloned surface and shape rather than sharing the
                        // method's instances.
                        Face face = Face.MakeFace(surface.Clone() as PlaneSurface, shape.Clone());
                        if (face == null || !face.CheckConsistency() || HasNonManifoldFaceBoundary(face)) return null;
                        faces.Add(face);
                    }
                    return faces.Count == 0 ? null : faces;
                }
                catch {
                    return null;
                }
            }
        }
    }
}
