/*
 * Replaces chains of open curves in a selection that meet end to start and share the same styling
 * with single joined curves of the library's own types. Prepare groups the usable curves by
 * AttributeKey. For each group, BuildGroupReplacements clusters endpoints lying within tolerance
 * into a graph, and WalkChain follows that graph into oriented chains. AddNativeReplacements then
 * fuses neighbouring clones pairwise through TryFuseNative. The result holds the new curves, the
 * originals they stand for, and a selection in which each replaced run is swapped for its joined
 * curve.
 */
using System;
using System.Collections.Generic;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>Prepares native joins for same-attribute open-curve chains.</summary>
    public static class CurveJoinOperations
    {
        /// <summary>
        /// Returns the joined curves, the originals they replace, and the selection to show
        /// afterwards. model is used only to accept curves it owns; this method neither adds to it
        /// nor removes from it.
        /// </summary>
        public static CurveJoinResult Prepare(Model model, GeoObjectList selection,
            double endpointTolerance = 0.0)
        {
            var emptyReplacements = new GeoObjectList();
            // A null model or selection, or fewer than two objects, can form no join. Nothing is
            // replaced, and the selected list is a copy of the selection, or empty when the
            // selection is null.
            if (model == null || selection == null || selection.Count < 2)
                return new CurveJoinResult(emptyReplacements, new GeoObjectList(),
                    selection == null ? new GeoObjectList() : new GeoObjectList(selection));

            // A positive finite tolerance is used as given; zero, negative, NaN or infinite values
            // become Precision.eps. The same value drives candidate rejection, endpoint clustering
            // and every fusion check, and it must stay positive because Quantize divides by it.
            double tolerance = endpointTolerance > 0.0 && !double.IsNaN(endpointTolerance)
                && !double.IsInfinity(endpointTolerance)
                ? endpointTolerance
                : Precision.eps;

            // O(n) attribute grouping avoids comparing unrelated styles pairwise.
            var groups = new Dictionary<AttributeKey, List<Candidate>>();
            // Deduplicates by reference identity. A curve listed twice becomes one candidate with
            // the index of its first occurrence. This keeps each original in at most one
            // replacement, so resultByOriginal.Add below never meets a key twice.
            var seenObjects = new HashSet<IGeoObject>(ReferenceEqualityComparer.Instance);
            for (int i = 0; i < selection.Count; i++)
            {
                IGeoObject geoObject = selection[i];
                if (!seenObjects.Add(geoObject) ||
                    !TryCreateCandidate(model, geoObject, i, tolerance, out Candidate candidate))
                    continue;
                // Curves that differ in layer name, colour, line pattern, line width or visibility
                // land in different groups and are never joined with each other.
                AttributeKey key = new AttributeKey(geoObject);
                if (!groups.TryGetValue(key, out List<Candidate> group))
                {
                    group = new List<Candidate>();
                    groups.Add(key, group);
                }
                group.Add(candidate);
            }

            var replacements = new List<Replacement>();
            foreach (List<Candidate> group in groups.Values)
            {
                // A single candidate cannot form a chain, so its group is skipped.
                if (group.Count >= 2)
                    BuildGroupReplacements(group, tolerance, replacements);
            }
            // Orders the joined curves by the earliest selection position among their sources.
            // Each original sits in only one replacement, so these keys are distinct and the
            // unstable sort still gives a fixed order.
            replacements.Sort((left, right) => left.FirstSelectionIndex.CompareTo(right.FirstSelectionIndex));

            var results = new GeoObjectList(replacements.Count);
            var sources = new GeoObjectList();
            var resultByOriginal = new Dictionary<IGeoObject, IGeoObject>(
                ReferenceEqualityComparer.Instance);
            for (int i = 0; i < replacements.Count; i++)
            {
                Replacement replacement = replacements[i];
                results.Add(replacement.Result);
                for (int j = 0; j < replacement.Sources.Count; j++)
                {
                    IGeoObject source = replacement.Sources[j];
                    sources.Add(source);
                    resultByOriginal.Add(source, replacement.Result);
                }
            }

            // Capacity is the selection size minus the consumed sources plus the new results; for
            // example, 5 selected objects with 3 sources joined into 1 result gives 3.
            var selectedObjects = new GeoObjectList(selection.Count - sources.Count + results.Count);
            var addedNativeResults = new HashSet<IGeoObject>(ReferenceEqualityComparer.Instance);
            var addedOriginals = new HashSet<IGeoObject>(ReferenceEqualityComparer.Instance);
            // Rebuilds the selection in its original order. The first source met stands in for its
            // joined curve, later sources of the same run are dropped, and untouched objects keep
            // their place; nulls and repeats are dropped too. For A, B, C where A and C join into
            // R, the result is R, B.
            for (int i = 0; i < selection.Count; i++)
            {
                IGeoObject geoObject = selection[i];
                if (geoObject != null && resultByOriginal.TryGetValue(geoObject, out IGeoObject nativeResult))
                {
                    if (addedNativeResults.Add(nativeResult))
                        selectedObjects.Add(nativeResult);
                }
                else if (geoObject != null && addedOriginals.Add(geoObject))
                {
                    selectedObjects.Add(geoObject);
                }
            }
            return new CurveJoinResult(results, sources, selectedObjects);
        }

        /// <summary>
        /// Accepts only an open, valid Line, Ellipse, Polyline or BSpline owned by model, with
        /// finite endpoints at least tolerance apart. Any exception while reading the curve rejects
        /// that curve instead of aborting the whole join.
        /// </summary>
        private static bool TryCreateCandidate(Model model, IGeoObject geoObject, int selectionIndex,
            double tolerance, out Candidate candidate)
        {
            candidate = null;
            if (geoObject == null || !ReferenceEquals(geoObject.Owner, model)
                || !IsSupportedCurveType(geoObject)
                || !(geoObject is ICurve curve))
                return false;

            try
            {
                if (!geoObject.HasValidData() || curve.IsClosed)
                    return false;
                GeoPoint start = curve.StartPoint;
                GeoPoint end = curve.EndPoint;
                if (!IsFinite(start) || !IsFinite(end) || Geometry.Dist(start, end) < tolerance)
                    return false;
                candidate = new Candidate
                {
                    Original = geoObject,
                    Curve = curve,
                    SelectionIndex = selectionIndex
                };
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Lists the four types that TryFuseNative can merge; any other curve is left out of
        /// grouping.
        /// </summary>
        private static bool IsSupportedCurveType(IGeoObject geoObject)
        {
            return geoObject is Line || geoObject is Ellipse
                || geoObject is Polyline || geoObject is BSpline;
        }

        /// <summary>
        /// True only when no coordinate is NaN or infinite. It is used for endpoints, control
        /// points and points recovered from homogeneous form.
        /// </summary>
        private static bool IsFinite(GeoPoint point)
        {
            return !double.IsNaN(point.x) && !double.IsInfinity(point.x)
                && !double.IsNaN(point.y) && !double.IsInfinity(point.y)
                && !double.IsNaN(point.z) && !double.IsInfinity(point.z);
        }

        // Cells are tolerance-sized, so one endpoint probes only a 27-cell
        // neighborhood; adding chain edges remains near-linear on real CAD input.
        private static void BuildGroupReplacements(List<Candidate> candidates,
            double tolerance, List<Replacement> replacements)
        {
            // Builds an endpoint graph. Each node is a cluster of endpoints lying within tolerance
            // of the endpoint that created it, and each candidate is an edge from its start node
            // to its end node. Edges lists the candidate indices touching a node, so its count is
            // the node's degree.
            var nodes = new List<EndpointNode>();
            var spatialIndex = new Dictionary<CellKey, List<int>>();
            for (int i = 0; i < candidates.Count; i++)
            {
                Candidate candidate = candidates[i];
                candidate.StartNode = FindOrAddNode(candidate.Curve.StartPoint,
                    tolerance, nodes, spatialIndex);
                candidate.EndNode = FindOrAddNode(candidate.Curve.EndPoint,
                    tolerance, nodes, spatialIndex);
                nodes[candidate.StartNode].Edges.Add(i);
                nodes[candidate.EndNode].Edges.Add(i);
            }

            bool[] visited = new bool[candidates.Count];
            // Chains start first at nodes whose degree is not two, which are free ends and branch
            // points. Walks also stop at such nodes, so curves are never joined across a branch.
            // Three lines forming a Y around one shared point give three single-curve chains, and
            // none of them joins.
            for (int nodeIndex = 0; nodeIndex < nodes.Count; nodeIndex++)
            {
                if (nodes[nodeIndex].Edges.Count == 2)
                    continue;
                List<int> edges = nodes[nodeIndex].Edges;
                for (int edgeIndex = 0; edgeIndex < edges.Count; edgeIndex++)
                {
                    int startEdge = edges[edgeIndex];
                    if (!visited[startEdge])
                        AddNativeReplacements(WalkChain(nodeIndex, startEdge,
                            candidates, nodes, visited), tolerance, replacements);
                }
            }

            // A remaining unvisited edge belongs to a closed ring in which every
            // node has exactly two edges, so starting anywhere around it is fine.
            for (int edgeIndex = 0; edgeIndex < candidates.Count; edgeIndex++)
            {
                // The walk starts at the ring curve's own StartNode, so that first curve keeps its
                // direction and the ring closes back at that node.
                if (!visited[edgeIndex])
                    AddNativeReplacements(WalkChain(candidates[edgeIndex].StartNode,
                        edgeIndex, candidates, nodes, visited), tolerance, replacements);
            }
        }

        /// <summary>
        /// Follows edges from startNode, orienting each candidate so it leaves the current node. A
        /// curve whose end lies there is marked Reverse, and its start becomes the next node. Each
        /// taken edge is marked visited. Example: A running p0 to p1 and B running p2 to p1,
        /// started at p0, give A forward, then B reversed.
        /// </summary>
        private static List<OrientedCandidate> WalkChain(int startNode, int firstEdge,
            List<Candidate> candidates, List<EndpointNode> nodes, bool[] visited)
        {
            var chain = new List<OrientedCandidate>();
            int currentNode = startNode;
            int edgeIndex = firstEdge;
            while (edgeIndex >= 0 && !visited[edgeIndex])
            {
                Candidate candidate = candidates[edgeIndex];
                bool reverse;
                int otherNode;
                if (candidate.StartNode == currentNode)
                {
                    reverse = false;
                    otherNode = candidate.EndNode;
                }
                else if (candidate.EndNode == currentNode)
                {
                    reverse = true;
                    otherNode = candidate.StartNode;
                }
                else
                {
                    // Ends the walk without taking an edge that touches neither end of the current
                    // node; that edge stays unvisited.
                    break;
                }

                visited[edgeIndex] = true;
                chain.Add(new OrientedCandidate(candidate, reverse));
                // A free end or a branch point ends the chain after this curve.
                if (nodes[otherNode].Edges.Count != 2)
                    break;

                int nextEdge = -1;
                List<int> incident = nodes[otherNode].Edges;
                for (int i = 0; i < incident.Count; i++)
                {
                    if (!visited[incident[i]])
                    {
                        nextEdge = incident[i];
                        break;
                    }
                }
                // This case is reached when a ring returns to its start node, whose edges are all
                // visited by then.
                if (nextEdge < 0)
                    break;
                currentNode = otherNode;
                edgeIndex = nextEdge;
            }
            return chain;
        }

        /// <summary>
        /// Merges chain members greedily from left to right into runs. A run ends when the next
        /// clone fails or cannot be fused with the running result, and each finished run of two or
        /// more curves becomes one replacement. Example: two lines that fuse, followed by an
        /// ellipse that does not, give one replacement for the lines and leave the ellipse alone.
        /// </summary>
        private static void AddNativeReplacements(List<OrientedCandidate> chain,
            double tolerance, List<Replacement> replacements)
        {
            if (chain == null || chain.Count < 2)
                return;

            // Only clones are extended; the original objects are never mutated.
            ICurve currentCurve = CloneOriented(chain[0]);
            // If the first member cannot be cloned, the whole chain is left unjoined.
            if (currentCurve == null)
                return;
            var currentRun = new List<OrientedCandidate> { chain[0] };

            for (int i = 1; i < chain.Count; i++)
            {
                ICurve nextCurve = CloneOriented(chain[i]);
                // A failed clone closes the current run and leaves currentCurve null. The next
                // member then starts a fresh run instead of being fused across the gap.
                if (nextCurve == null)
                {
                    AddNativeReplacement(currentCurve, currentRun, replacements);
                    currentCurve = null;
                    currentRun.Clear();
                    continue;
                }

                ICurve fused = currentCurve == null
                    ? null
                    : TryFuseNative(currentCurve, nextCurve, tolerance);
                if (fused != null)
                {
                    currentCurve = fused;
                    currentRun.Add(chain[i]);
                    continue;
                }

                // Fusion failed, so the run is closed and a new one starts from the member that
                // could not be added.
                AddNativeReplacement(currentCurve, currentRun, replacements);
                currentCurve = nextCurve;
                currentRun = new List<OrientedCandidate> { chain[i] };
            }
            // Closes the last run; AddNativeReplacement ignores it when it holds fewer than two
            // curves.
            AddNativeReplacement(currentCurve, currentRun, replacements);
        }

        /// <summary>
        /// Returns a reversed clone when the chain passes the curve from end to start, so
        /// consecutive members meet end to start. An invalid clone or any exception yields null.
        /// </summary>
        private static ICurve CloneOriented(OrientedCandidate oriented)
        {
            try
            {
                ICurve curve = oriented.Candidate.Curve.Clone();
                if (oriented.Reverse)
                    curve.Reverse();
                return curve is IGeoObject geoObject && geoObject.HasValidData() ? curve : null;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Gives the joined curve the first original's layer, colour, line pattern and visibility.
        /// It sets a line width only when every member agrees on one. It then records the run's
        /// originals in chain order, together with the lowest selection index among them.
        /// </summary>
        private static void AddNativeReplacement(ICurve combined, List<OrientedCandidate> run,
            List<Replacement> replacements)
        {
            // Runs of fewer than two curves change nothing, so a lone curve is never replaced by a
            // copy of itself.
            if (!(combined is IGeoObject geoObject) || run == null || run.Count < 2
                || !geoObject.HasValidData())
                return;

            IGeoObject firstOriginal = run[0].Candidate.Original;

            // Carry the shared styling of the first original over to the result.
            geoObject.Layer = firstOriginal.Layer;
            if (geoObject is IColorDef resultColored)
                resultColored.ColorDef = (firstOriginal as IColorDef)?.ColorDef;
            if (geoObject is ILinePattern resultPatterned)
                resultPatterned.LinePattern = (firstOriginal as ILinePattern)?.LinePattern;
            if (geoObject is ILineWidth resultWidth
                && TryGetUniformLineWidth(run, out LineWidth lineWidth))
                resultWidth.LineWidth = lineWidth;
            geoObject.IsVisible = firstOriginal.IsVisible;

            var sources = new List<IGeoObject>(run.Count);
            // Starts at int.MaxValue so the first Math.Min always takes the member's index.
            int firstSelectionIndex = int.MaxValue;
            for (int i = 0; i < run.Count; i++)
            {
                sources.Add(run[i].Candidate.Original);
                firstSelectionIndex = Math.Min(firstSelectionIndex,
                    run[i].Candidate.SelectionIndex);
            }
            replacements.Add(new Replacement
            {
                Result = geoObject,
                Sources = sources,
                FirstSelectionIndex = firstSelectionIndex
            });
        }

        /// <summary>
        /// Merges two curves only when the first ends within tolerance of where the second starts
        /// and both share a supported type; mixed pairs such as a Line and a Polyline return null.
        /// For lines and ellipses, the Curves.Combine result is kept only if it has the input type,
        /// so a result of any other type counts as failure.
        /// </summary>
        internal static ICurve TryFuseNative(ICurve first, ICurve second, double tolerance)
        {
            if (first == null || second == null || Geometry.Dist(first.EndPoint, second.StartPoint) >= tolerance)
                return null;

            // Curves.Combine is given clones so the inputs stay untouched.
            try
            {
                if (first is Line && second is Line)
                {
                    ICurve result = Curves.Combine(first.Clone(), second.Clone(), tolerance);
                    return result is Line ? result : null;
                }
                if (first is Ellipse && second is Ellipse)
                {
                    ICurve result = Curves.Combine(first.Clone(), second.Clone(), tolerance);
                    return result is Ellipse ? result : null;
                }
                // Polylines and B-splines are merged here directly instead of through
                // Curves.Combine.
                if (first is Polyline firstPolyline && second is Polyline secondPolyline)
                    return FusePolylines(firstPolyline, secondPolyline, tolerance);
                if (first is BSpline firstSpline && second is BSpline secondSpline)
                    return FuseBSplines(firstSpline, secondSpline, tolerance);
            }
            catch
            {
                return null;
            }
            return null;
        }

        /// <summary>
        /// Concatenates the vertex lists and drops the second polyline's first vertex, which
        /// matches the first polyline's last vertex within tolerance; [a, b] and [b, c] give [a, b,
        /// c]. Both inputs must be open and have at least two vertices.
        /// </summary>
        private static Polyline FusePolylines(Polyline first, Polyline second, double tolerance)
        {
            if (first.IsClosed || second.IsClosed)
                return null;
            GeoPoint[] firstVertices = first.Vertices;
            GeoPoint[] secondVertices = second.Vertices;
            if (firstVertices.Length < 2 || secondVertices.Length < 2
                || Geometry.Dist(firstVertices[firstVertices.Length - 1], secondVertices[0]) >= tolerance)
                return null;

            var vertices = new List<GeoPoint>(firstVertices.Length + secondVertices.Length - 1);
            vertices.AddRange(firstVertices);
            for (int i = 1; i < secondVertices.Length; i++)
                vertices.Add(secondVertices[i]);

            // If the joined path ends where it began, the last vertex is snapped exactly onto the
            // first and the polyline is built closed.
            bool closes = Geometry.Dist(vertices[vertices.Count - 1], vertices[0]) < tolerance;
            if (closes)
                vertices[vertices.Count - 1] = vertices[0];

            var combined = Polyline.Construct();
            combined.SetPoints(vertices.ToArray(), closes);
            return combined;
        }

        /// <summary>
        /// Rewrites both splines as Bezier pieces, raises every piece to the higher of the two
        /// degrees, and rebuilds one spline. The result is closed when the second spline ends where
        /// the first one starts.
        /// </summary>
        private static BSpline FuseBSplines(BSpline first, BSpline second, double tolerance)
        {
            if (first.IsClosed || second.IsClosed
                || !TryGetBezierPieces(first, out var firstPieces)
                || !TryGetBezierPieces(second, out var secondPieces))
                return null;

            var allPieces = new List<BezierPiece>(firstPieces.Count + secondPieces.Count);
            allPieces.AddRange(firstPieces);
            allPieces.AddRange(secondPieces);
            int degree = Math.Max(first.Degree, second.Degree);
            bool closes = Geometry.Dist(((ICurve)second).EndPoint, ((ICurve)first).StartPoint) < tolerance;
            return BuildBSplineFromBezierPieces(allPieces, degree, closes, tolerance);
        }

        /// <summary>
        /// Split a clamped B-spline into single-span Bezier pieces with
        /// homogeneous (weighted) control points.
        /// </summary>
        private static bool TryGetBezierPieces(BSpline source, out List<BezierPiece> pieces)
        {
            pieces = new List<BezierPiece>();
            if (source == null || source.IsClosed)
                return false;
            BSpline remaining = source.Clone() as BSpline;
            if (remaining == null)
                return false;

            int guard = 0;
            // Each pass gives Split the first span's share of the knot range, so knots 0, 1, 3
            // give 1/3. The head must then pass TryCreateBezierPiece's single-span check, or the
            // whole conversion fails.
            while (remaining.Knots.Length > 2)
            {
                // Caps the iterations, so the loop ends even if splitting stops shrinking the knot
                // list.
                if (++guard > 100000)
                    return false;
                double[] knots = remaining.Knots;
                double length = knots[knots.Length - 1] - knots[0];
                // Written as !(x > 0) so that a NaN length fails along with zero and negative
                // ones. Likewise, the fraction must lie strictly inside 0 and 1 for a split to
                // make progress.
                if (!(length > 0.0))
                    return false;
                double fraction = (knots[1] - knots[0]) / length;
                if (!(fraction > 0.0) || !(fraction < 1.0))
                    return false;

                ICurve[] split = ((ICurve)remaining).Split(fraction);
                if (split == null || split.Length != 2
                    || !(split[0] is BSpline head) || !(split[1] is BSpline tail)
                    || !TryCreateBezierPiece(head, out BezierPiece piece))
                    return false;
                pieces.Add(piece);
                remaining = tail;
            }
            // The tail left after the last split becomes the final piece.
            if (!TryCreateBezierPiece(remaining, out BezierPiece finalPiece))
                return false;
            pieces.Add(finalPiece);
            return pieces.Count > 0;
        }

        /// <summary>
        /// Accepts only a single span: exactly two knot values, and degree + 1 control points with
        /// the same number of weights. Each point is stored premultiplied by its weight, so (1, 2,
        /// 0) with weight 2 becomes (2, 4, 0, 2). A near-zero or non-finite weight, or a non-finite
        /// point, rejects the piece.
        /// </summary>
        private static bool TryCreateBezierPiece(BSpline source, out BezierPiece piece)
        {
            piece = null;
            source.GetData(out int degree, out GeoPoint[] cvs, out double[] weights,
                out double[] knots, out int[] mults);
            if (degree < 1 || cvs == null || cvs.Length != degree + 1
                || weights == null || weights.Length != cvs.Length
                || knots == null || knots.Length != 2 || mults == null || mults.Length != 2)
                return false;
            var homogeneous = new HomogeneousPoint[cvs.Length];
            for (int i = 0; i < cvs.Length; i++)
            {
                double weight = weights[i];
                if (!IsFinite(cvs[i]) || double.IsNaN(weight) || double.IsInfinity(weight)
                    || Math.Abs(weight) <= 1e-15)
                    return false;
                homogeneous[i] = new HomogeneousPoint(cvs[i].x * weight, cvs[i].y * weight,
                    cvs[i].z * weight, weight);
            }
            piece = new BezierPiece(homogeneous);
            return true;
        }

        /// <summary>
        /// Raises the degree one step at a time with Q_i = i/(p+1) P_(i-1) + (1 - i/(p+1)) P_i,
        /// keeping both end poles. Working in homogeneous form keeps rational shapes intact. A line
        /// piece P0, P1 raised to degree two gives P0, (P0 + P1)/2, P1. A piece already at
        /// targetDegree comes back as a copy.
        /// </summary>
        private static BezierPiece ElevateBezier(BezierPiece source, int targetDegree)
        {
            var current = (HomogeneousPoint[])source.Poles.Clone();
            for (int currentDegree = source.Degree; currentDegree < targetDegree; currentDegree++)
            {
                var next = new HomogeneousPoint[currentDegree + 2];
                next[0] = current[0];
                next[next.Length - 1] = current[current.Length - 1];
                for (int i = 1; i <= currentDegree; i++)
                {
                    double firstFactor = i / (double)(currentDegree + 1);
                    next[i] = HomogeneousPoint.Blend(current[i - 1], current[i], firstFactor);
                }
                current = next;
            }
            return new BezierPiece(current);
        }

        /// <summary>
        /// Chains the elevated pieces into one clamped spline of targetDegree. Neighbouring pieces
        /// share their joining pole, so k pieces of degree p give k*p + 1 poles. The knots run
        /// 0..k, with multiplicity p + 1 at both ends and p inside.
        /// </summary>
        private static BSpline BuildBSplineFromBezierPieces(List<BezierPiece> sourcePieces,
            int targetDegree, bool closes, double tolerance)
        {
            if (sourcePieces == null || sourcePieces.Count == 0 || targetDegree < 1)
                return null;
            var homogeneousPoles = new List<HomogeneousPoint>();
            for (int pieceIndex = 0; pieceIndex < sourcePieces.Count; pieceIndex++)
            {
                BezierPiece elevated = ElevateBezier(sourcePieces[pieceIndex], targetDegree);
                HomogeneousPoint[] poles = elevated.Poles;

                // The first piece is scaled so its first weight is 1, since scaling all
                // homogeneous poles by one nonzero factor leaves the curve unchanged; weights 2, 4
                // become 1, 2.
                if (pieceIndex == 0)
                {
                    if (Math.Abs(poles[0].W) <= 1e-15)
                        return null;
                    double normalizer = 1.0 / poles[0].W;
                    for (int i = 0; i < poles.Length; i++)
                        poles[i] = poles[i].Scaled(normalizer);
                    homogeneousPoles.AddRange(poles);
                    continue;
                }

                // Each later piece must start where the previous one ended, within tolerance, or
                // the whole build fails.
                HomogeneousPoint previous = homogeneousPoles[homogeneousPoles.Count - 1];
                if (!previous.TryGetPoint(out GeoPoint previousPoint)
                    || !poles[0].TryGetPoint(out GeoPoint firstPoint)
                    || Geometry.Dist(previousPoint, firstPoint) >= tolerance
                    || Math.Abs(poles[0].W) <= 1e-15)
                    return null;

                // Preserve rational C0 continuity without losing the first
                // piece's exact start. poles[0] and previous are the same point.
                double factor = previous.W / poles[0].W;
                // Scaling by previous.W / poles[0].W makes this piece's first weight equal the
                // last weight already stored, so the shared pole can be taken from the previous
                // piece. With a last weight of 2 and a first weight of 4, the factor is 0.5.
                for (int i = 0; i < poles.Length; i++)
                    poles[i] = poles[i].Scaled(factor);
                poles[0] = previous;
                for (int i = 1; i < poles.Length; i++)
                    homogeneousPoles.Add(poles[i]);
            }

            if (!homogeneousPoles[0].TryGetPoint(out GeoPoint start)
                || !homogeneousPoles[homogeneousPoles.Count - 1].TryGetPoint(out GeoPoint end))
                return null;
            // For a closed result, the last pole is moved exactly onto the start point while
            // keeping its own weight, so the ends coincide instead of merely lying within
            // tolerance.
            if (closes)
            {
                if (Geometry.Dist(start, end) >= tolerance)
                    return null;
                HomogeneousPoint closing = homogeneousPoles[homogeneousPoles.Count - 1];
                homogeneousPoles[homogeneousPoles.Count - 1] = new HomogeneousPoint(
                    start.x * closing.W, start.y * closing.W, start.z * closing.W, closing.W);
            }

            int count = homogeneousPoles.Count;
            var controlPoints = new GeoPoint[count];
            var controlWeights = new double[count];
            // Converts back to Cartesian poles with separate weights, the form SetData takes; a
            // weight near zero aborts the build.
            for (int i = 0; i < count; i++)
            {
                if (!homogeneousPoles[i].TryGetPoint(out controlPoints[i]))
                    return null;
                controlWeights[i] = homogeneousPoles[i].W;
            }

            int interiorKnotCount = sourcePieces.Count;
            var knots = new double[interiorKnotCount + 1];
            var multiplicities = new int[interiorKnotCount + 1];
            for (int i = 0; i <= interiorKnotCount; i++)
            {
                knots[i] = i;
                // Example: 3 pieces of degree 2 give knots 0, 1, 2, 3 with multiplicities 3, 2, 2,
                // 3. Their sum, 10, equals 7 poles plus degree plus 1.
                multiplicities[i] = i == 0 || i == interiorKnotCount
                    ? targetDegree + 1
                    : targetDegree;
            }

            var combined = BSpline.Construct();
            // The spline is returned only if SetData accepts the data and the result reports valid
            // data; otherwise null ends the fusion.
            if (!combined.SetData(targetDegree, controlPoints, controlWeights,
                    knots, multiplicities, closes)
                || !combined.HasValidData())
                return null;
            return combined;
        }

        /// <summary>
        /// Succeeds when every original in the run has an equivalent width, returning the first
        /// one. If no original has a width, it succeeds with null. A single mismatch returns false,
        /// and AddNativeReplacement then leaves the result's width as it is.
        /// </summary>
        private static bool TryGetUniformLineWidth(List<OrientedCandidate> chain,
            out LineWidth lineWidth)
        {
            lineWidth = (chain[0].Candidate.Original as ILineWidth)?.LineWidth;
            for (int i = 1; i < chain.Count; i++)
            {
                LineWidth candidateWidth = (chain[i].Candidate.Original as ILineWidth)?.LineWidth;
                if (!EquivalentLineWidth(lineWidth, candidateWidth))
                {
                    lineWidth = null;
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Matches the same instance, or two present widths with equal Scale and Width. Unlike
        /// AttributeKey, it does not compare the name.
        /// </summary>
        private static bool EquivalentLineWidth(LineWidth first, LineWidth second)
        {
            if (ReferenceEquals(first, second))
                return true;
            if (first == null || second == null)
                return false;
            return first.Scale == second.Scale && first.Width.Equals(second.Width);
        }

        /// <summary>
        /// Returns the index of the nearest node strictly closer than tolerance, or creates a node
        /// at this point. Cells are tolerance wide, so any such node lies in this cell or one of
        /// its 26 neighbours. With tolerance 0.1, x = 0.25 falls in cell 2, and a node at x = 0.31
        /// in cell 3 is found at distance 0.06.
        /// </summary>
        private static int FindOrAddNode(GeoPoint point, double tolerance,
            List<EndpointNode> nodes, Dictionary<CellKey, List<int>> spatialIndex)
        {
            CellKey cell = GetCell(point, tolerance);
            int best = -1;
            double bestDistance = tolerance;
            for (int dx = -1; dx <= 1; dx++)
            for (int dy = -1; dy <= 1; dy++)
            for (int dz = -1; dz <= 1; dz++)
            {
                var neighbour = new CellKey(cell.X + dx, cell.Y + dy, cell.Z + dz);
                if (!spatialIndex.TryGetValue(neighbour, out List<int> indices))
                    continue;
                for (int i = 0; i < indices.Count; i++)
                {
                    int nodeIndex = indices[i];
                    double distance = Geometry.Dist(point, nodes[nodeIndex].Point);
                    if (distance < bestDistance)
                    {
                        bestDistance = distance;
                        best = nodeIndex;
                    }
                }
            }

            // A node keeps the position of the endpoint that created it; endpoints that join it
            // later do not move it.
            if (best >= 0)
                return best;

            int index = nodes.Count;
            nodes.Add(new EndpointNode { Point = point });
            if (!spatialIndex.TryGetValue(cell, out List<int> bucket))
            {
                bucket = new List<int>();
                spatialIndex.Add(cell, bucket);
            }
            bucket.Add(index);
            return index;
        }

        private static CellKey GetCell(GeoPoint point, double tolerance)
        {
            return new CellKey(Quantize(point.x, tolerance), Quantize(point.y, tolerance),
                Quantize(point.z, tolerance));
        }

        /// <summary>
        /// Floors coordinate / tolerance to a cell number, clamped one short of the long range.
        /// This keeps the cast from overflowing and keeps the plus-or-minus-one neighbour
        /// arithmetic in FindOrAddNode inside long.
        /// </summary>
        private static long Quantize(double coordinate, double tolerance)
        {
            double value = Math.Floor(coordinate / tolerance);
            if (value <= long.MinValue)
                return long.MinValue + 1;
            if (value >= long.MaxValue)
                return long.MaxValue - 1;
            return (long)value;
        }

        /// <summary>
        /// One usable curve of a group. Original is the selected object and Curve is the same
        /// object as ICurve. SelectionIndex is its first position in the selection. StartNode and
        /// EndNode are node indices set by BuildGroupReplacements.
        /// </summary>
        private sealed class Candidate
        {
            internal IGeoObject Original;
            internal ICurve Curve;
            internal int SelectionIndex;
            internal int StartNode;
            internal int EndNode;
        }

        /// <summary>
        /// A cluster of endpoints. Edges holds indices into the group's candidate list, one entry
        /// per attached curve end, and its count is the degree used to find chain ends and branch
        /// points.
        /// </summary>
        private sealed class EndpointNode
        {
            internal GeoPoint Point;
            internal readonly List<int> Edges = new List<int>();
        }

        /// <summary>
        /// An integer grid cell, used as a dictionary key compared by value.
        /// </summary>
        private readonly struct CellKey : IEquatable<CellKey>
        {
            internal readonly long X;
            internal readonly long Y;
            internal readonly long Z;

            internal CellKey(long x, long y, long z)
            {
                X = x;
                Y = y;
                Z = z;
            }

            public bool Equals(CellKey other)
            {
                return X == other.X && Y == other.Y && Z == other.Z;
            }

            public override bool Equals(object obj)
            {
                return obj is CellKey other && Equals(other);
            }

            public override int GetHashCode()
            {
                return HashCode.Combine(X, Y, Z);
            }
        }

        /// <summary>
        /// A snapshot of an object's styling taken at construction, with the hash computed once.
        /// Two objects group together only when all of these match: layer name, colour source and
        /// ARGB value, line pattern name, scale and values, line width name, scale and value, and
        /// visibility.
        /// </summary>
        internal sealed class AttributeKey : IEquatable<AttributeKey>
        {
            private readonly string layerName;
            private readonly bool hasColor;
            private readonly ColorDef.ColorSource colorSource;
            private readonly int colorArgb;
            private readonly bool hasLinePattern;
            private readonly string linePatternName;
            private readonly LinePattern.Scaling linePatternScale;
            private readonly double[] linePattern;
            private readonly bool hasLineWidth;
            private readonly string lineWidthName;
            private readonly LineWidth.Scaling lineWidthScale;
            private readonly double lineWidth;
            private readonly bool isVisible;
            private readonly int hashCode;

            internal AttributeKey(IGeoObject geoObject)
            {
                layerName = geoObject.Layer?.Name;
                ColorDef colorDef = (geoObject as IColorDef)?.ColorDef;
                hasColor = colorDef != null;
                if (hasColor)
                {
                    colorSource = colorDef.Source;
                    colorArgb = colorDef.Color.ToArgb();
                }

                LinePattern pattern = (geoObject as ILinePattern)?.LinePattern;
                hasLinePattern = pattern != null;
                if (hasLinePattern)
                {
                    linePatternName = pattern.Name;
                    linePatternScale = pattern.Scale;
                    // The pattern values are copied, so the key keeps the values seen at
                    // construction.
                    linePattern = (double[])pattern.Pattern.Clone();
                }
                else
                {
                    linePattern = Array.Empty<double>();
                }

                LineWidth width = (geoObject as ILineWidth)?.LineWidth;
                hasLineWidth = width != null;
                if (hasLineWidth)
                {
                    lineWidthName = width.Name;
                    lineWidthScale = width.Scale;
                    lineWidth = width.Width;
                }
                isVisible = geoObject.IsVisible;

                var hash = new HashCode();
                // Ordinal string handling matches the ordinal comparison in Equals. An object without
                // a layer (a section's cutting-line annotation) hashes as the empty name: the net48
                // HashCode, unlike .NET's, hands null to the comparer, which throws.
                hash.Add(layerName ?? string.Empty, StringComparer.Ordinal);
                // Fields of an absent attribute are left out of the hash, just as Equals skips
                // them, so their default values never matter.
                hash.Add(hasColor);
                if (hasColor)
                {
                    hash.Add(colorSource);
                    hash.Add(colorArgb);
                }
                hash.Add(hasLinePattern);
                if (hasLinePattern)
                {
                    hash.Add(linePatternName, StringComparer.Ordinal);
                    hash.Add(linePatternScale);
                    for (int i = 0; i < linePattern.Length; i++)
                        hash.Add(linePattern[i]);
                }
                hash.Add(hasLineWidth);
                if (hasLineWidth)
                {
                    hash.Add(lineWidthName, StringComparer.Ordinal);
                    hash.Add(lineWidthScale);
                    hash.Add(lineWidth);
                }
                hash.Add(isVisible);
                hashCode = hash.ToHashCode();
            }

            /// <summary>
            /// Cheap flag and layer-name checks come first, and attribute values are compared only
            /// when present on both sides.
            /// </summary>
            public bool Equals(AttributeKey other)
            {
                if (other == null || !string.Equals(layerName, other.layerName, StringComparison.Ordinal)
                    || hasColor != other.hasColor
                    || hasLinePattern != other.hasLinePattern
                    || hasLineWidth != other.hasLineWidth
                    || isVisible != other.isVisible)
                    return false;
                if (hasColor && (colorSource != other.colorSource || colorArgb != other.colorArgb))
                    return false;
                if (hasLinePattern)
                {
                    if (!string.Equals(linePatternName, other.linePatternName, StringComparison.Ordinal)
                        || linePatternScale != other.linePatternScale
                        || linePattern.Length != other.linePattern.Length)
                        return false;
                    for (int i = 0; i < linePattern.Length; i++)
                    {
                        if (!linePattern[i].Equals(other.linePattern[i]))
                            return false;
                    }
                }
                if (hasLineWidth && (!string.Equals(lineWidthName, other.lineWidthName,
                        StringComparison.Ordinal)
                    || lineWidthScale != other.lineWidthScale
                    || !lineWidth.Equals(other.lineWidth)))
                    return false;
                return true;
            }

            public override bool Equals(object obj)
            {
                return Equals(obj as AttributeKey);
            }

            public override int GetHashCode()
            {
                return hashCode;
            }
        }

        /// <summary>
        /// A chain member. Reverse is true when the chain passes through the curve from end to
        /// start, so its clone must be reversed before fusing.
        /// </summary>
        private readonly struct OrientedCandidate
        {
            internal readonly Candidate Candidate;
            internal readonly bool Reverse;

            internal OrientedCandidate(Candidate candidate, bool reverse)
            {
                Candidate = candidate;
                Reverse = reverse;
            }
        }

        /// <summary>
        /// One joined curve, its originals in chain order, and the lowest selection index among
        /// them, which Prepare uses for sorting.
        /// </summary>
        private sealed class Replacement
        {
            internal IGeoObject Result;
            internal List<IGeoObject> Sources;
            internal int FirstSelectionIndex;
        }

        /// <summary>
        /// Homogeneous control point (X = w x, Y = w y, Z = w z). Positive
        /// homogeneous scales represent the same rational curve.
        /// </summary>
        private readonly struct HomogeneousPoint
        {
            internal readonly double X;
            internal readonly double Y;
            internal readonly double Z;
            internal readonly double W;

            internal HomogeneousPoint(double x, double y, double z, double w)
            {
                X = x;
                Y = y;
                Z = z;
                W = w;
            }

            /// <summary>
            /// Multiplying all four coordinates by the same nonzero factor still represents the
            /// same point.
            /// </summary>
            internal HomogeneousPoint Scaled(double factor)
            {
                return new HomogeneousPoint(X * factor, Y * factor, Z * factor, W * factor);
            }

            /// <summary>
            /// Mixes firstFactor * first + (1 - firstFactor) * second in all four coordinates; a
            /// factor of 0.25 takes a quarter of first and three quarters of second.
            /// </summary>
            internal static HomogeneousPoint Blend(HomogeneousPoint first, HomogeneousPoint second,
                double firstFactor)
            {
                double secondFactor = 1.0 - firstFactor;
                return new HomogeneousPoint(
                    firstFactor * first.X + secondFactor * second.X,
                    firstFactor * first.Y + secondFactor * second.Y,
                    firstFactor * first.Z + secondFactor * second.Z,
                    firstFactor * first.W + secondFactor * second.W);
            }

            /// <summary>
            /// Divides by W to recover the Cartesian point. A NaN, infinite or near-zero weight, or
            /// a non-finite result, returns false, with point left at or set to the origin only in
            /// the weight case.
            /// </summary>
            internal bool TryGetPoint(out GeoPoint point)
            {
                point = GeoPoint.Origin;
                if (double.IsNaN(W) || double.IsInfinity(W) || Math.Abs(W) <= 1e-15)
                    return false;
                double inverse = 1.0 / W;
                point = new GeoPoint(X * inverse, Y * inverse, Z * inverse);
                return IsFinite(point);
            }
        }

        /// <summary>
        /// One single-span rational Bezier segment held as homogeneous poles; its degree is one
        /// less than the pole count.
        /// </summary>
        private sealed class BezierPiece
        {
            internal HomogeneousPoint[] Poles;

            internal BezierPiece(HomogeneousPoint[] poles)
            {
                Poles = poles;
            }

            internal int Degree => Poles.Length - 1;
        }
    }
}
