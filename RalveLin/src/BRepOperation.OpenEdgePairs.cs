/*
 * Joins the open edges of B-rep shells into shared edges so that a set of faces closes up, and
 * reports whether any open edges remain. Open edges are found by object identity relative to a
 * face set. Several pairing strategies are used: an iterative first-match search, a greedy
 * best-cost pass, endpoint-grid bucketing and a geometric reconnection of trimmed boundary edges
 * on swept or cylindrical faces. Every join merges or matches the two edges' vertices, lets the
 * face owning the second edge replace it with the first, and then reorients the shared edge with
 * IxviToEnsureOrientedSharedEdge. The instance method run before shell extraction builds a
 * temporary shell and runs the detach, split, share, recalc and connect steps in a fixed order,
 * tracing an audit between them.
 */
using Wintellect.PowerCollections;
using MathNet.Numerics.LinearAlgebra;
using MathNet.Numerics.LinearAlgebra.Double;
using Svg;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.CompilerServices;
namespace RalveLin
{
    /// <summary>
    /// Diese Klasse stellt die Methoden zur Verfügung, um Schnitte zwischen Flächen, Volumenmodellen oder Faceshells,
    /// vereinigungen, Schnittmengen und differenzen zu machen. Es wird immer eine vollständige Kasade aller Flächen gemacht.
    /// D.h. es wird zuerst geprüft, ob es Schnitte zwischen den Schalen gibt. Anhand der Schnitte werden alle Flächen
    /// in 3D zerschnitten. Anschliessend wird ein optionaler Operator ausgeführt, der zwischen 3D.In, 3D.Tot.In, 3D.Out, 3D-Tot.Out und 3D.ID trennt.
    /// Es entsteht eine neue Shell. Es werden von sämtlichen Flächen die zugehörigen 2D-Kurven so berechnet, dass die Flächen
    /// in 2D korrekt zerschnitten werden. Eine neue Shell enthält dann die Instanzen.
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns, each once by object identity, the edges of the given faces that do not have
        /// both their primary and secondary faces inside the set. An edge with a null secondary
        /// face, or with a partner face outside the set, counts as open. Example: faces A and B
        /// share edge e; for the set {A} e is open, and for {A, B} it is not.
        /// </summary>
        private static Edge[] IxviToOpenEdgesByReference(IEnumerable<Face> faces)
        {
            // Null input gives an empty array, not null, so callers can read Length directly.
            if (faces == null) return new Edge[0];
            List<Face> faceList = new List<Face>();
            // The reference comparer makes membership tests ignore any overridden equality on
            // Face.
            HashSet<Face> faceIds = new HashSet<Face>(ReferenceEqualityComparer.Instance);
            foreach (Face face in faces)
            {
                if (face == null) continue;
                faceList.Add(face);
                faceIds.Add(face);
            }
            Dictionary<Edge, Edge> openEdges = new Dictionary<Edge, Edge>(ReferenceEqualityComparer.Instance);
            foreach (Face face in faceList)
            {
                IEnumerable<Edge> edges = null;
                // A face whose edge enumeration throws is skipped, so the rest of the faces are
                // still collected.
                try { edges = face.AllEdges; }
                catch { edges = null; }
                if (edges == null) continue;
                foreach (Edge edge in edges)
                {
                    if (edge == null) continue;
                    Face primary = edge.PrimaryFace;
                    Face secondary = edge.SecondaryFace;
                    bool primaryInSet = primary != null && faceIds.Contains(primary);
                    bool secondaryInSet = secondary != null && faceIds.Contains(secondary);
                    // Only edges bounded on both sides by faces of the set are closed; every other
                    // edge is kept.
                    if (primaryInSet && secondaryInSet) continue;
                    // The reference-keyed dictionary drops an edge that turns up more than once.
                    if (!openEdges.ContainsKey(edge)) openEdges.Add(edge, edge);
                }
            }
            return openEdges.Values.ToArray();
        }

        /// <summary>
        /// The shell is enumerated as its faces. openEdges is always assigned, even when the result
        /// is false.
        /// </summary>
        private static bool IxviToHasOpenEdgesExceptPolesByReference(Shell shell, out Edge[] openEdges)
        {
            openEdges = IxviToOpenEdgesByReference(shell);
            return IxviToHasOpenEdgesExceptPoles(openEdges);
        }

        /// <summary>
        /// Returns true if any edge has two different vertex objects. Edges that start and end at
        /// the same vertex object are not counted, so a null or empty array, or one holding only
        /// such edges, gives false.
        /// </summary>
        private static bool IxviToHasOpenEdgesExceptPoles(Edge[] openEdges)
        {
            if (openEdges == null) return false;
            for (int i = 0; i < openEdges.Length; ++i)
            {
                Edge edge = openEdges[i];
                if (edge != null && edge.Vertex1 != edge.Vertex2)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Pairs open edges of the shell and replaces each matched pair by one shared edge,
        /// returning whether no open edges remain. With recalcVertices false the work goes entirely
        /// to the endpoint-bucket routine. Otherwise passes repeat: each pass finds the first
        /// matching pair in the current OpenEdges, joins it and starts over, until no pair joins or
        /// the pass guard stops the loop. splitInteriorVertices only takes effect together with
        /// recalcVertices.
        /// </summary>
        private static bool TryConnectOpenEdgePairsWithTolerance(Shell shell,
                                                                double tolerance,
                                                                bool recalcVertices = true,
                                                                Edge[] openEdges = null,
                                                                bool splitInteriorVertices = false,
                                                                bool allowSameFaceSeams = true,
                                                                bool allowDifferentParameterization = false)
        {
            if (shell == null) return false;
            if (recalcVertices)
            {
                // Exceptions are swallowed so a failed vertex recomputation does not stop the
                // joining attempt.
                try { shell.RecalcVertices(); }
                catch { }
            }
            // Splitting open edges at vertices that lie inside them lets one long edge pair
            // piecewise with shorter opposite edges. Vertices are recomputed again because
            // splitting creates new edges.
            if (recalcVertices && splitInteriorVertices)
            {
                TrySplitOpenEdgesAtInteriorVertices(shell, tolerance, false);
                try { shell.RecalcVertices(); }
                catch { }
            }
            // This is the path the before-shell-extraction caller takes, since it passes false.
            if (!recalcVertices) return TryConnectOpenEdgePairsByEndpointOnly(shell, tolerance, openEdges, allowSameFaceSeams);
            bool changed;
            int passCount = 0;
            do
            {
                changed = false;
                // The list is re-read each pass because a join removes open edges and makes the
                // indices of the previous array stale.
                Edge[] candidates = shell.OpenEdges;
                if (candidates.Length == 0) break;
                passCount++;
                // Guard: the loop stops once the pass count exceeds one more than the current
                // number of open edges, and at least one pass is always allowed.
                if (passCount > Math.Max(1, candidates.Length + 1)) break;
                // The !changed condition stops the scan right after one join, so the next pass
                // works on fresh data.
                for (int i = 0; i < candidates.Length && !changed; ++i)
                {
                    Edge edge1 = candidates[i];
                    // An edge without a 3D curve or a primary face can be neither compared nor
                    // reattached.
                    if (edge1.Curve3D == null || edge1.PrimaryFace == null)
                    {
                        continue;
                    }
                    for (int k = i + 1; k < candidates.Length; ++k)
                    {
                        Edge edge2 = candidates[k];
                        if (edge2.Curve3D == null || edge2.PrimaryFace == null)
                        {
                            continue;
                        }
                        // When same-face seams are not allowed, two open edges of one face are
                        // never joined.
                        if (!allowSameFaceSeams && edge1.PrimaryFace == edge2.PrimaryFace) continue;
                        // The first test is vertex identity in either order. direct and reversed
                        // record which order matched.
                        bool verticesMatch = (edge1.Vertex1 == edge2.Vertex1 && edge1.Vertex2 == edge2.Vertex2) ||
                                             (edge1.Vertex1 == edge2.Vertex2 && edge1.Vertex2 == edge2.Vertex1);
                        bool direct = edge1.Vertex1 == edge2.Vertex1 && edge1.Vertex2 == edge2.Vertex2;
                        bool reversed = edge1.Vertex1 == edge2.Vertex2 && edge1.Vertex2 == edge2.Vertex1;
                        bool chainDirect = false;
                        bool chainReversed = false;
                        // If the vertex objects differ, endpoint positions within tolerance in the
                        // same or the opposite order are accepted instead. The | operator gives a
                        // point distance here. Such chained pairs need their vertices merged
                        // before the join.
                        if (!verticesMatch && edge1.Vertex1 != null && edge1.Vertex2 != null &&
                            edge2.Vertex1 != null && edge2.Vertex2 != null)
                        {
                            chainDirect = (edge1.Vertex1.Position | edge2.Vertex1.Position) <= tolerance &&
                                          (edge1.Vertex2.Position | edge2.Vertex2.Position) <= tolerance;
                            chainReversed = (edge1.Vertex1.Position | edge2.Vertex2.Position) <= tolerance &&
                                            (edge1.Vertex2.Position | edge2.Vertex1.Position) <= tolerance;
                            verticesMatch = chainDirect || chainReversed;
                        }
                        if (!verticesMatch) continue;
                        // recalcVertices is true here, because false returned earlier, so the
                        // curves are always sampled. edge1 at t = 0.25, 0.5 and 0.75 is compared
                        // with edge2 at the same t when the orientation is direct, or at 1 − t
                        // otherwise. Example: in the reversed case, edge1 at 0.25 is compared with
                        // edge2 at 0.75. Any distance above tolerance rejects the pair.
                        bool geometricMatch = !recalcVertices;
                        if (recalcVertices)
                        {
                            geometricMatch = true;
                            bool adjacentDirect = direct || chainDirect;
                            double[] parameters = { 0.25, 0.5, 0.75 };
                            foreach (double t in parameters)
                            {
                                double steelT = adjacentDirect ? t : 1.0 - t;
                                if ((edge1.Curve3D.PointAt(t) | edge2.Curve3D.PointAt(steelT)) > tolerance)
                                {
                                    geometricMatch = false;
                                    break;
                                }
                            }
                        }
                        bool projectedFromTrueCurve = false;
                        // Fallback for when parameter-matched samples disagree: if the caller
                        // allows it and one curve is a SurfaceCurve, the loci are compared without
                        // regard to parameterization. A pair accepted this way then needs a newly
                        // projected 2D curve.
                        if (!geometricMatch && allowDifferentParameterization &&
                            (edge1.Curve3D is SurfaceCurve || edge2.Curve3D is SurfaceCurve))
                        {
                            geometricMatch = IxviToSameBoundedCurveLocus(edge1.Curve3D, edge2.Curve3D, tolerance);
                            projectedFromTrueCurve = geometricMatch;
                        }
                        if (!geometricMatch) continue;
                        ICurve2D projected = null;
                        if (projectedFromTrueCurve)
                        {
                            // The projection goes onto edge2's face surface, because after the
                            // swap edge1 bounds that face and needs a parameter-space curve there.
                            // A failed projection skips the pair.
                            projected = edge2.PrimaryFace.Surface.GetProjectedCurve(edge1.Curve3D, tolerance);
                            if (projected == null) continue;
                        }
                        // Only chained pairs have distinct vertex objects. Each vertex of edge2 is
                        // merged with the vertex of edge1 found to lie at the same position.
                        if (!direct && !reversed)
                        {
                            if (chainDirect)
                            {
                                edge2.Vertex1.MergeWith(edge1.Vertex1);
                                edge2.Vertex2.MergeWith(edge1.Vertex2);
                            }
                            else if (chainReversed)
                            {
                                edge2.Vertex1.MergeWith(edge1.Vertex2);
                                edge2.Vertex2.MergeWith(edge1.Vertex1);
                            }
                        }
                        // The face that owned edge2 takes edge1 in its place, so edge1 is now
                        // shared between its original face and this one.
                        Face newlyAttachedFace = edge2.PrimaryFace;
                        newlyAttachedFace.ReplaceEdge(edge2, edge1);
                        if (projectedFromTrueCurve)
                        {
                            // The projected curve is shifted into the face's periodic domain and
                            // turned to follow edge1's direction in this face. It is then stored
                            // on whichever side, primary or secondary, this face now occupies on
                            // edge1.
                            SurfaceHelper.AdjustPeriodic(newlyAttachedFace.Surface, newlyAttachedFace.Domain, projected);
                            if (!edge1.Forward(newlyAttachedFace)) projected.Reverse();
                            if (edge1.PrimaryFace == newlyAttachedFace) edge1.SetPrimary(newlyAttachedFace, projected, edge1.Forward(newlyAttachedFace));
                            else edge1.SetSecondary(newlyAttachedFace, projected, edge1.Forward(newlyAttachedFace));
                            IxviToTraceBRepRepair("joined reparameterized section edge tolerance=" + tolerance.ToString("R"));
                        }
                        // Reverses the edge in the newly attached face if the two faces traverse
                        // it inconsistently.
                        IxviToEnsureOrientedSharedEdge(edge1, newlyAttachedFace);
                        // If the open-edge count did not drop below the count at the start of the
                        // pass, the pass ends without setting changed, which ends the loop.
                        int openCount = shell.OpenEdges.Length;
                        if (openCount >= candidates.Length) break;
                        changed = true;
                        break;
                    }
                }
            } while (changed);
            return shell.OpenEdges.Length == 0;
        }

        /// <summary>
        /// Tests whether two curves trace the same bounded path, checking each curve against the
        /// other in turn. 33 points of the source at i/32 are located on the other curve. Each
        /// position must lie in [0, 1] with slight slack, the point there must be within tolerance,
        /// and positions must run monotonically in the expected direction. Checking both ways
        /// rejects a curve that covers only part of the other.
        /// </summary>
        private static bool IxviToSameBoundedCurveLocus(ICurve first, ICurve second, double tolerance)
        {
            for (int directionIndex = 0; directionIndex < 2; ++directionIndex)
            {
                ICurve source = directionIndex == 0 ? first : second;
                ICurve locus = directionIndex == 0 ? second : first;
                double previous = double.NaN;
                // The expected direction is +1 if the locus start is nearer the source start than
                // the locus end is, otherwise −1.
                double expected = (source.StartPoint | locus.StartPoint) < (source.StartPoint | locus.EndPoint) ? 1.0 : -1.0;
                for (int i = 0; i <= 32; ++i)
                {
                    GeoPoint p = source.PointAt(i / 32.0);
                    // The end samples are pinned rather than projected: i = 0 maps to 0 and i = 32
                    // to 1 for the same direction, and to 1 and 0 for the opposite one. Inner
                    // samples use PositionOf.
                    double position = i == 32 ? expected > 0.0 ? 1.0 : 0.0 : i == 0 ? expected > 0.0 ? 0.0 : 1.0 : locus.PositionOf(p);
                    if (!double.IsFinite(position) || position < -1e-7 || position > 1.0000001) return false;
                    double error = p | locus.PointAt(position);
                    if (!double.IsFinite(error) || error > tolerance) return false;
                    // Monotonic check. Example: with expected −1, a step from 0.5 to 0.6 gives
                    // −0.1 < −1e-7 and fails.
                    if (i > 0 && expected * (position - previous) < -1e-7) return false;
                    previous = position;
                }
            }
            return true;
        }

        /// <summary>
        /// Tests whether section lies along a piece of boundary and covers that piece in both
        /// directions. a and b are the boundary parameters of the section's endpoints. A non-finite
        /// value or a span under 1e-12 fails. Each of 33 section samples must project into [0, 1],
        /// lie within tolerance and advance in the sign of b − a. Each of 33 boundary samples
        /// evenly spaced from a to b must project back onto the section within tolerance.
        /// </summary>
        private static bool IxviToBoundedCurveIsOnBoundary(ICurve section, ICurve boundary, double tolerance)
        {
            double a = boundary.PositionOf(section.StartPoint);
            double b = boundary.PositionOf(section.EndPoint);
            if (!double.IsFinite(a) || !double.IsFinite(b) || Math.Abs(b - a) < 1e-12) return false;
            double expected = Math.Sign(b - a);
            // previous starts at a, so the first sample, at the section start, is compared against
            // a.
            double previous = a;
            for (int i = 0; i <= 32; ++i)
            {
                GeoPoint p = section.PointAt(i / 32.0);
                double position = boundary.PositionOf(p);
                if (!double.IsFinite(position) || position < -1e-10 || position > 1.0000000001) return false;
                if ((p | boundary.PointAt(position)) > tolerance || expected * (position - previous) < -1e-10) return false;
                previous = position;
                // Example: with a = 0.2 and b = 0.6, the boundary is sampled at 0.2, 0.2125, … up
                // to 0.6.
                GeoPoint q = boundary.PointAt(a + (b - a) * i / 32.0);
                double sectionPosition = section.PositionOf(q);
                if (!double.IsFinite(sectionPosition) || sectionPosition < -1e-7 || sectionPosition > 1.0000001 ||
                    (q | section.PointAt(sectionPosition)) > tolerance) return false;
            }
            return true;
        }

        /// <summary>
        /// Greedy best-first pairing over at most 4 passes. Each pass collects every open-edge pair
        /// whose endpoint cost and curve deviation fit the tolerances, sorts the pairs by cost, and
        /// joins disjoint pairs cheapest first. Unlike the first-match routine, several pairs can
        /// join in one pass, and vertices are always merged.
        /// </summary>
        private static bool TryConnectBestOpenEdgePairsWithTolerance(Shell shell,
                                                                    double endpointTolerance,
                                                                    double curveTolerance,
                                                                    string diagnosticName,
                                                                    bool allowSameFaceSeams = false)
        {
            if (shell == null) return false;
            // Tolerance floors: the endpoint tolerance is at least 1000·eps, and the curve
            // tolerance is never below the endpoint tolerance.
            endpointTolerance = Math.Max(endpointTolerance, Precision.eps * 1000.0);
            curveTolerance = Math.Max(curveTolerance, endpointTolerance);
            try { shell.RecalcVertices(); }
            catch { }

            int totalConnected = 0;
            for (int pass = 0; pass < 4; ++pass)
            {
                Edge[] edges = shell.OpenEdges;
                if (edges.Length == 0) return true;
                List<(double cost, int first, int second, bool reversed)> candidates = new List<(double cost, int first, int second, bool reversed)>();
                for (int i = 0; i < edges.Length; ++i)
                {
                    Edge e1 = edges[i];
                    if (e1 == null || e1.PrimaryFace == null || e1.Vertex1 == null || e1.Vertex2 == null || e1.Curve3D == null) continue;
                    for (int j = i + 1; j < edges.Length; ++j)
                    {
                        Edge e2 = edges[j];
                        if (e2 == null || e2.PrimaryFace == null || e2.Vertex1 == null || e2.Vertex2 == null || e2.Curve3D == null) continue;
                        bool sameFace = e2.PrimaryFace == e1.PrimaryFace;
                        if (sameFace && !allowSameFaceSeams) continue;
                        // The endpoint cost is the sum of both endpoint distances for each
                        // pairing, and the smaller sum is kept. Example: direct 0.3 + 0.4 = 0.7
                        // against reversed 0.001 + 0.002 = 0.003 picks reversed with a cost of
                        // 0.003. The tolerance bounds this sum, not each endpoint.
                        double direct = (e1.Vertex1.Position | e2.Vertex1.Position) + (e1.Vertex2.Position | e2.Vertex2.Position);
                        double reversed = (e1.Vertex1.Position | e2.Vertex2.Position) + (e1.Vertex2.Position | e2.Vertex1.Position);
                        bool isReversed = reversed < direct;
                        double endpointCost = isReversed ? reversed : direct;
                        if (endpointCost > endpointTolerance) continue;
                        double[] parameters = { 0.25, 0.5, 0.75 };
                        double curveCost = 0.0;
                        bool curveOk = true;
                        // edge2 is sampled at 0.25, 0.5 and 0.75 (mirrored when reversed), and
                        // DistanceTo measures each point against edge1's whole curve, so differing
                        // parameterizations still pass. An evaluation that throws leaves the
                        // distance at MaxValue and rejects the pair. The curve cost is the largest
                        // distance.
                        foreach (double t in parameters)
                        {
                            double steelT = isReversed ? 1.0 - t : t;
                            double distance = double.MaxValue;
                            try
                            {
                                GeoPoint p2 = e2.Curve3D.PointAt(steelT);
                                distance = e1.Curve3D.DistanceTo(p2);
                            }
                            catch { }
                            if (distance > curveTolerance)
                            {
                                curveOk = false;
                                break;
                            }
                            curveCost = Math.Max(curveCost, distance);
                        }
                        if (!curveOk) continue;
                        // Same-face pairs carry an extra half curve tolerance, so they lose to a
                        // different-face pair of similar cost. Example: a curve tolerance of 0.01
                        // adds 0.005.
                        candidates.Add((endpointCost + curveCost + (sameFace ? curveTolerance * 0.5 : 0.0),
                                       i,
                                       j,
                                       isReversed));
                    }
                }
                if (candidates.Count == 0) break;
                candidates.Sort((left, right) => left.cost.CompareTo(right.cost));
                // used marks the edges joined in this pass, so each edge joins at most once. The
                // indices refer to this pass's edges array.
                bool[] used = new bool[edges.Length];
                int connected = 0;
                for (int c = 0; c < candidates.Count; ++c)
                {
                    var candidate = candidates[c];
                    if (used[candidate.first] || used[candidate.second]) continue;
                    Edge first = edges[candidate.first];
                    Edge second = edges[candidate.second];
                    // Both edges are checked again to still be one-sided, because earlier joins in
                    // this pass may have changed them.
                    if (first == null || second == null || first.PrimaryFace == null || second.PrimaryFace == null ||
                        first.SecondaryFace != null || second.SecondaryFace != null) continue;
                    try
                    {
                        if (candidate.reversed)
                        {
                            second.Vertex1.MergeWith(first.Vertex2);
                            second.Vertex2.MergeWith(first.Vertex1);
                        }
                        else
                        {
                            second.Vertex1.MergeWith(first.Vertex1);
                            second.Vertex2.MergeWith(first.Vertex2);
                        }
                        Face owner = second.PrimaryFace;
                        owner.ReplaceEdge(second, first);
                        IxviToEnsureOrientedSharedEdge(first, owner);
                        used[candidate.first] = true;
                        used[candidate.second] = true;
                        ++connected;
                    }
                    catch
                    {
                    }
                }
                if (connected == 0) break;
                totalConnected += connected;
                try { shell.RecalcVertices(); } catch { }
                int remainingCount = shell.OpenEdges.Length;
                if (remainingCount == 0) return true;
                // The loop stops when a pass brings no net reduction in open edges.
                if (remainingCount >= edges.Length) break;
            }
            if (totalConnected > 0) { try { shell.RecalcVertices(); } catch { } }
            return shell.OpenEdges.Length == 0;
        }

        /// <summary>
        /// Endpoint-bucket joining. Endpoints are rounded to a grid of keyTolerance, open edges
        /// with the same unordered endpoint key are grouped, and in each bucket the head edge is
        /// paired with the first compatible later edge. Returns whether the shell has no open edges
        /// left afterwards.
        /// </summary>
        private static bool TryConnectOpenEdgePairsByEndpointOnly(Shell shell,
                                                                 double tolerance,
                                                                 Edge[] openEdges,
                                                                 bool allowSameFaceSeams)
        {
            if (shell == null) return false;
            // A null openEdges falls back to the shell's open edges. An empty set counts as
            // already closed.
            if (openEdges == null) openEdges = shell.OpenEdges;
            if (openEdges.Length == 0) return true;

            double keyTolerance = Math.Max(tolerance, Precision.eps * 1000.0);
            // Example: with keyTolerance 0.001, x = 0.0123 and x = 0.01249 both round to 12, while
            // 0.01251 gives 13.
            string PointKey(GeoPoint point)
            {
                long x = (long)Math.Round(point.x / keyTolerance);
                long y = (long)Math.Round(point.y / keyTolerance);
                long z = (long)Math.Round(point.z / keyTolerance);
                return x.ToString() + "," + y.ToString() + "," + z.ToString();
            }
            // The smaller key by ordinal order comes first, so edges running A→B and B→A get the
            // same bucket key.
            string EdgeKey(Edge edge)
            {
                string a = PointKey(edge.Vertex1.Position);
                string b = PointKey(edge.Vertex2.Position);
                return string.CompareOrdinal(a, b) <= 0 ? a + "|" + b : b + "|" + a;
            }

            Dictionary<string, List<Edge>> buckets = new Dictionary<string, List<Edge>>();
            for (int i = 0; i < openEdges.Length; ++i)
            {
                Edge edge = openEdges[i];
                // Edges without a primary face or a vertex go into no bucket.
                if (edge?.PrimaryFace == null || edge.Vertex1 == null || edge.Vertex2 == null) continue;
                string key = EdgeKey(edge);
                List<Edge> bucket;
                if (!buckets.TryGetValue(key, out bucket))
                {
                    bucket = new List<Edge>();
                    buckets[key] = bucket;
                }
                bucket.Add(edge);
            }

            int connected = 0;
            foreach (List<Edge> bucket in buckets.Values)
            {
                // Each iteration either joins the head with a partner and removes both, removes
                // the partner when the replacement fails, or removes the head when it has no
                // partner. The bucket shrinks every time, so the loop ends.
                while (bucket.Count >= 2)
                {
                    Edge first = bucket[0];
                    int matchIndex = -1;
                    bool reversed = false;
                    ICurve2D curveOnSecondary = null;
                    for (int j = 1; j < bucket.Count; ++j)
                    {
                        Edge second = bucket[j];
                        if (!allowSameFaceSeams && second.PrimaryFace == first.PrimaryFace) continue;
                        // The first test is IxviToCanReconnectTrimmedEdges at the given tolerance,
                        // which also sets reversed.
                        if (IxviToCanReconnectTrimmedEdges(first, second, tolerance, out reversed))
                        {
                            matchIndex = j;
                            break;
                        }
                        // The second test applies when either curve is surface-based. The loci
                        // must agree at the tight tolerance min(tolerance, eps), and the endpoints
                        // must match in one of two orders at that tolerance. Here reversed marks
                        // the Vertex1-to-Vertex1 order, in the flag sense
                        // IxviToCanReconnectTrimmedEdges uses.
                        if ((first.Curve3D is InterpolatedDualSurfaceCurve || first.Curve3D is SurfaceCurve ||
                             second.Curve3D is InterpolatedDualSurfaceCurve || second.Curve3D is SurfaceCurve) &&
                            IxviToSameBoundedCurveLocus(first.Curve3D, second.Curve3D, Math.Min(tolerance, Precision.eps)))
                        {
                            double geometricVertexTolerance = Math.Min(tolerance, Precision.eps);
                            reversed = (first.Vertex1.Position | second.Vertex1.Position) <= geometricVertexTolerance &&
                                       (first.Vertex2.Position | second.Vertex2.Position) <= geometricVertexTolerance;
                            bool swapped = (first.Vertex1.Position | second.Vertex2.Position) <= geometricVertexTolerance &&
                                           (first.Vertex2.Position | second.Vertex1.Position) <= geometricVertexTolerance;
                            if (!reversed && !swapped) continue;
                            Face secondaryFace = second.PrimaryFace;
                            // first's curve is projected into the parameter space of second's face
                            // and shifted into its periodic domain. Then 33 samples mapped back
                            // through the surface must match first's curve at the same parameter
                            // within the tight tolerance.
                            ICurve2D projected = secondaryFace.Surface.GetProjectedCurve(first.Curve3D, geometricVertexTolerance);
                            if (projected == null) continue;
                            SurfaceHelper.AdjustPeriodic(secondaryFace.Surface, secondaryFace.Domain, projected);
                            bool curveMatches = true;
                            for (int sample = 0; sample <= 32; ++sample)
                            {
                                double error = secondaryFace.Surface.PointAt(projected.PointAt(sample / 32.0)) |
                                               first.Curve3D.PointAt(sample / 32.0);
                                if (!double.IsFinite(error) || error > geometricVertexTolerance) { curveMatches = false; break; }
                            }
                            if (!curveMatches) continue;
                            // The projected curve is kept as is when reversed is set and second
                            // runs forward in its face, or when the endpoints are swapped and
                            // second runs backward; otherwise it is reversed.
                            bool sameDirection = reversed ? second.Forward(secondaryFace) : !second.Forward(secondaryFace);
                            if (!sameDirection) projected.Reverse();
                            curveOnSecondary = projected;
                            matchIndex = j;
                            break;
                        }
                    }
                    // With no partner, the head is dropped and the next edge becomes the head.
                    if (matchIndex < 0)
                    {
                        bucket.RemoveAt(0);
                        continue;
                    }

                    Edge secondStored = bucket[matchIndex];
                    Face owner = secondStored.PrimaryFace;
                    // The owner face replaces the partner with first, passing the reversed flag.
                    // When a projected curve was found, it also passes the tight tolerance and
                    // that curve; otherwise it passes the caller's tolerance.
                    bool replaced = owner.ReplaceEdgeKnownDirection(secondStored, first, reversed, curveOnSecondary != null,
                                                                    curveOnSecondary != null ? Math.Min(tolerance, Precision.eps) : tolerance,
                                                                    curveOnSecondary != null, curveOnSecondary, true);
                    // A failed replacement removes only the partner, so the head may still try the
                    // other edges.
                    if (!replaced)
                    {
                        bucket.RemoveAt(matchIndex);
                        continue;
                    }
                    IxviToEnsureOrientedSharedEdge(first, owner);
                    ++connected;
                    bucket.RemoveAt(matchIndex);
                    bucket.RemoveAt(0);
                }
            }

            // The result is counted from the shell's faces by identity, so edges that never
            // entered a bucket count as open too.
            Edge[] remaining = IxviToOpenEdgesByReference(shell);
            return remaining == null || remaining.Length == 0;
        }

        /// <summary>
        /// Makes a two-sided edge consistently oriented between its faces. It returns false at once
        /// if the edge lacks either face or is already oriented. Otherwise it reverses the edge in
        /// the newly attached face, or in the secondary face when the given face is neither side.
        /// It then returns whether the orientation holds, and an exception gives false.
        /// </summary>
        private static bool IxviToEnsureOrientedSharedEdge(Edge sharedEdge, Face newlyAttachedFace)
        {
            if (sharedEdge == null || sharedEdge.PrimaryFace == null || sharedEdge.SecondaryFace == null || sharedEdge.IsOrientedConnection) return false;
            Face reorientedFace = newlyAttachedFace;
            if (reorientedFace != sharedEdge.PrimaryFace && reorientedFace != sharedEdge.SecondaryFace) reorientedFace = sharedEdge.SecondaryFace;
            if (reorientedFace == null) return false;
            try { sharedEdge.Reverse(reorientedFace); return sharedEdge.IsOrientedConnection; }
            catch { return false; }
        }

        /// <summary>
        /// Builds a temporary shell from at least two candidate faces and tries to close it in a
        /// fixed order: detach outside faces from open edges, split containing edges, share with
        /// boundary edges, split at interior vertices, recalc vertices, then run the endpoint-only
        /// pair connect. If that does not close the shell, sharing runs once more. Returns true if
        /// the shell closed or has fewer open edges than at the start. Any exception is traced and
        /// gives false.
        /// </summary>
        private bool IxviToConnectCandidateOpenEdgesBeforeShellExtraction(Set<Face> candidateFaces, string context)
        {
            if (candidateFaces == null || candidateFaces.Count < 2) return false;
            try
            {
                IxviToTraceFaceSetAudit(context + " stage before temporary shell", candidateFaces, shell1, shell2);
                Shell temporaryShell = Shell.MakeShell(candidateFaces.ToArray(), false);
                IxviToTraceFaceSetAudit(context + " stage after temporary shell", candidateFaces, shell1, shell2);
                // The tolerance is the largest of 20·precision, 2e-6 times the size of
                // GetExtent(0), and 1e-5. Example: precision 1e-6 and size 100 give max(2e-5,
                // 2e-4, 1e-5) = 2e-4.
                double connectTolerance = Math.Max(Math.Max(precision * 20.0,
                                                            temporaryShell.GetExtent(0).Size * 2e-6),
                                                   1e-5);
                Edge[] originalOpenEdges = IxviToOpenEdgesByReference(temporaryShell);
                // With fewer than two open edges there is nothing to pair.
                if (originalOpenEdges == null || originalOpenEdges.Length < 2) return false;
                HashSet<Face> candidateFaceIds = IxviToGetFaceIdentitySet(candidateFaces);
                // Edges with one face inside and one outside the set lose the outside face, so
                // they become open edges of the candidate set.
                IxviToDetachFacesOutsideSetFromOpenEdges(originalOpenEdges, candidateFaceIds);
                IxviToTraceFaceSetAudit(context + " stage after outside-face detach", candidateFaces, shell1, shell2);
                IxviToSplitContainingCandidateEdgesAtOpenEdges(temporaryShell, candidateFaces, connectTolerance, context);
                IxviToTraceFaceSetAudit(context + " stage after containing-edge split", candidateFaces, shell1, shell2);
                IxviToShareOpenEdgesWithCandidateBoundaryEdges(temporaryShell, candidateFaces, connectTolerance, context);
                IxviToTraceFaceSetAudit(context + " stage after boundary-edge share", candidateFaces, shell1, shell2);
                TrySplitOpenEdgesAtInteriorVertices(temporaryShell, connectTolerance, true);
                IxviToTraceFaceSetAudit(context + " stage after interior-vertex split", candidateFaces, shell1, shell2);
                try { temporaryShell.RecalcVertices(); }
                catch { }
                IxviToTraceFaceSetAudit(context + " stage after vertex recalc", candidateFaces, shell1, shell2);
                Edge[] openEdges = IxviToOpenEdgesByReference(temporaryShell);
                // Passing false for recalcVertices sends this call to the endpoint-bucket routine
                // with the open edges collected just above. Interior-vertex splitting and
                // same-face seams are both off.
                bool closed = TryConnectOpenEdgePairsWithTolerance(temporaryShell,
                                                                   connectTolerance,
                                                                   false,
                                                                   openEdges,
                                                                   false,
                                                                   false);
                if (!closed)
                {
                    IxviToShareOpenEdgesWithCandidateBoundaryEdges(temporaryShell, candidateFaces, connectTolerance, context);
                }
                IxviToTraceFaceSetAudit(context + " stage after open-edge pair connect", candidateFaces, shell1, shell2);
                Edge[] openEdgesAfterConnectPass = IxviToOpenEdgesByReference(temporaryShell);
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation(context + " candidate open-edge connect before=" + originalOpenEdges.Length.ToString() +
                                              " after=" + (openEdgesAfterConnectPass == null ? 0 : openEdgesAfterConnectPass.Length).ToString() +
                                              " closed=" + closed.ToString() +
                                              " tol=" + connectTolerance.ToString(System.Globalization.CultureInfo.InvariantCulture));
                    IxviToTraceBRepOperation(context + " candidate connectivity after connect " + IxviToConnectivityInfo(candidateFaces, 80));
                }
                // Partial progress, meaning fewer open edges than before, also counts as success.
                return closed || (openEdgesAfterConnectPass != null && openEdgesAfterConnectPass.Length < originalOpenEdges.Length);
            }
            catch (Exception ex)
            {
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation(context + " candidate open-edge connect failed: " + ex.GetType().Name + " " + ex.Message);
                }
                return false;
            }
        }

        /// <summary>
        /// For each edge with exactly one face in the set, removes the other face. Edges with both
        /// faces or neither face in the set are left alone, and an exception affects only its own
        /// edge.
        /// </summary>
        private static void IxviToDetachFacesOutsideSetFromOpenEdges(IEnumerable<Edge> openEdges, HashSet<Face> faceIds)
        {
            if (openEdges == null || faceIds == null) return;
            foreach (Edge edge in openEdges)
            {
                if (edge == null) continue;
                Face primary = edge.PrimaryFace;
                Face secondary = edge.SecondaryFace;
                bool primaryInSet = primary != null && faceIds.Contains(primary);
                bool secondaryInSet = secondary != null && faceIds.Contains(secondary);
                if (primaryInSet == secondaryInSet) continue;
                try
                {
                    if (!primaryInSet && primary != null) edge.RemoveFace(primary);
                    else if (!secondaryInSet && secondary != null) edge.RemoveFace(secondary);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Runs only when the operation involves a swept or pipe shell. It does up to 64 passes;
        /// each collects the trimmed boundary edges and joins the first geometrically matching pair
        /// in which at least one face is swept or cylindrical. A pass restarts after one join
        /// because the boundary set has changed. Returns whether any join happened.
        /// </summary>
        private bool IxviToReconnectDuplicateTrimmedEdgesByGeometry(Set<Face> trimmedFaces, VertexConnectionSet nonManifoldEdges, double tolerance)
        {
            if (trimmedFaces == null || trimmedFaces.Count < 2) return false;
            if (!IxviToOperationHasSweptOrPipeShell()) return false;
            tolerance = Math.Max(tolerance, Precision.eps * 1000.0);
            bool globalChanged = false;
            int guard = 0;
            while (++guard <= 64)
            {
                // The identity set is rebuilt each pass from the current trimmed faces.
                HashSet<Face> faceIds = IxviToGetFaceIdentitySet(trimmedFaces);
                List<Edge> boundary = IxviToCollectTrimmedBoundaryEdges(trimmedFaces, faceIds, nonManifoldEdges);
                bool passChanged = false;
                for (int i = 0; i < boundary.Count && !passChanged; ++i)
                {
                    Edge first = boundary[i];
                    if (first == null || first.PrimaryFace == null || first.Curve3D == null) continue;
                    for (int j = i + 1; j < boundary.Count; ++j)
                    {
                        Edge second = boundary[j];
                        if (second == null || second.PrimaryFace == null || second.Curve3D == null) continue;
                        if (ReferenceEquals(first, second) || first.PrimaryFace == second.PrimaryFace) continue;
                        if (!IxviToFaceHasSweptOrPipeSurface(first.PrimaryFace) && !IxviToFaceHasSweptOrPipeSurface(second.PrimaryFace)) continue;
                        bool reversed;
                        if (!IxviToCanReconnectTrimmedEdges(first, second, tolerance, out reversed)) continue;
                        // Detaching the non-trimmed faces makes both edges one-sided. An edge that
                        // still has a secondary face afterwards has both faces trimmed and is
                        // skipped.
                        IxviToDetachNonTrimmedFace(first, faceIds);
                        IxviToDetachNonTrimmedFace(second, faceIds);
                        if (first.SecondaryFace != null || second.SecondaryFace != null) continue;
                        try
                        {
                            // The vertex merge here uses the reversed flag the opposite way from
                            // the other join routines. It follows the convention returned by
                            // IxviToCanReconnectTrimmedEdges.
                            if (reversed)
                            {
                                second.Vertex1.MergeWith(first.Vertex1);
                                second.Vertex2.MergeWith(first.Vertex2);
                            }
                            else
                            {
                                second.Vertex1.MergeWith(first.Vertex2);
                                second.Vertex2.MergeWith(first.Vertex1);
                            }
                            Face owner = second.PrimaryFace;
                            // double.PositiveInfinity goes in as the tolerance argument, because
                            // IxviToCanReconnectTrimmedEdges already accepted the geometry.
                            owner.ReplaceEdgeKnownDirection(second, first, reversed, false, double.PositiveInfinity, false, null, true);
                            IxviToEnsureOrientedSharedEdge(first, owner);
                            globalChanged = true;
                            passChanged = true;
                            if (IxviToTraceBRepOperationEnabled)
                            {
                                IxviToTraceBRepOperation("reconnected duplicate trimmed edge op=" + operation.ToString() +
                                                          " " + IxviToFaceBrief(first.PrimaryFace) +
                                                          " <-> " + IxviToFaceBrief(second.PrimaryFace));
                            }
                            // After a join, passChanged ends the scan and a fresh pass starts on
                            // the updated boundary.
                            break;
                        }
                        catch
                        {
                            // A failed join moves on to the next candidate partner.
                            continue;
                        }
                    }
                }
                if (!passChanged) break;
            }
            return globalChanged;
        }

        /// <summary>
        /// Faces are identified by object identity, through ReferenceEquals, and not by any
        /// overridden equality.
        /// </summary>
        private static HashSet<Face> IxviToGetFaceIdentitySet(IEnumerable<Face> faces)
        {
            HashSet<Face> ids = new HashSet<Face>(ReferenceEqualityComparer.Instance);
            // Null input gives an empty set, never null. Null entries are skipped.
            if (faces == null) return ids;
            foreach (Face face in faces)
            {
                if (face == null) continue;
                ids.Add(face);
            }
            return ids;
        }

        /// <summary>
        /// Collects, each once by identity, the edges with exactly one side on a trimmed face. That
        /// includes an edge of a trimmed face with no secondary face. Edges missing a vertex or a
        /// 3D curve, and edges that nonManifoldEdges contains at precision, are left out.
        /// </summary>
        private List<Edge> IxviToCollectTrimmedBoundaryEdges(IEnumerable<Face> faces, HashSet<Face> trimmedFaceIds, VertexConnectionSet nonManifoldEdges)
        {
            List<Edge> result = new List<Edge>();
            HashSet<Edge> seen = new HashSet<Edge>(ReferenceEqualityComparer.Instance);
            if (faces == null || trimmedFaceIds == null) return result;
            foreach (Face face in faces)
            {
                if (face == null) continue;
                IEnumerable<Edge> edges = null;
                try { edges = face.AllEdges; }
                catch { }
                if (edges == null) continue;
                foreach (Edge edge in edges)
                {
                    if (edge == null || edge.Vertex1 == null || edge.Vertex2 == null || edge.Curve3D == null) continue;
                    if (!seen.Add(edge)) continue;
                    if (nonManifoldEdges != null && nonManifoldEdges.Contains(edge, precision)) continue;
                    bool primaryTrimmed = edge.PrimaryFace != null && trimmedFaceIds.Contains(edge.PrimaryFace);
                    bool secondaryTrimmed = edge.SecondaryFace != null && trimmedFaceIds.Contains(edge.SecondaryFace);
                    if (primaryTrimmed != secondaryTrimmed) result.Add(edge);
                }
            }
            return result;
        }

        /// <summary>
        /// For an edge with two faces, exactly one of them trimmed, removes the other face. Edges
        /// without a secondary face, and edges whose faces are both trimmed or both untrimmed, are
        /// left as they are.
        /// </summary>
        private static void IxviToDetachNonTrimmedFace(Edge edge, HashSet<Face> trimmedFaceIds)
        {
            if (edge == null || trimmedFaceIds == null || edge.SecondaryFace == null) return;
            bool primaryTrimmed = edge.PrimaryFace != null && trimmedFaceIds.Contains(edge.PrimaryFace);
            bool secondaryTrimmed = edge.SecondaryFace != null && trimmedFaceIds.Contains(edge.SecondaryFace);
            try
            {
                if (primaryTrimmed && !secondaryTrimmed) edge.RemoveFace(edge.SecondaryFace);
                else if (!primaryTrimmed && secondaryTrimmed) edge.RemoveFace(edge.PrimaryFace);
            }
            catch
            {
            }
        }

        private static bool IxviToFaceHasSweptOrPipeSurface(Face face)
        {
            // True for faces whose surface is a GeneralSweptCurve or an ICylinder, the surfaces
            // the trimmed-edge reconnection looks for.
            return face != null && (face.Surface is GeneralSweptCurve || face.Surface is ICylinder);
        }

        private static bool IxviToNeedsRobustUnionHoleAssignment(Face face)
        {
            // Also true for surfaces periodic in u or v. An exception from the periodicity query
            // gives false.
            if (face?.Surface == null) return false;
            if (face.Surface is GeneralSweptCurve || face.Surface is ICylinder) return true;
            try { return face.Surface.IsUPeriodic || face.Surface.IsVPeriodic; }
            catch { return false; }
        }
    }
}
