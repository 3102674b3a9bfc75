/*
 * Matches edges, orients and trims curves, and builds faces and outlines for an operation between
 * two shells whose edges and faces sit in an octree. Static helpers compare edges by vertex
 * identity, endpoint distance or sampled points along their curves. Instance members read shared
 * state such as `shell1`, `precision`, the `overlappingFaces`/`oppositeFaces` key sets,
 * `edgesToSplit` and `knownSupportPCurves`. Many helpers receive their inputs through a scope
 * struct passed by ref. The path search and the distance cache also keep mutable state in that
 * scope, so the caller must set it up before the first call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using Wintellect.PowerCollections;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Compares vertices by reference in either orientation, so two distinct vertex objects at
        /// the same position never count as a connection; an empty sequence yields false.
        /// </summary>
        private static bool EdgesContainConnection(IEnumerable<Edge> edges, Vertex v1, Vertex v2)
        {
            foreach (Edge edge in edges)
            {
                if (edge.Vertex1 == v1 && edge.Vertex2 == v2) return true;
                if (edge.Vertex1 == v2 && edge.Vertex2 == v1) return true;
            }
            return false;
        }
        /// <summary>
        /// Requires the same two vertex objects in either order and also agreement of the geometry
        /// through SameEdge at the given precision; null entries in the sequence are skipped and a
        /// null candidate is never matched.
        /// </summary>
        private static bool EdgesContainSameGeometry(IEnumerable<Edge> edges, Edge candidate, double precision)
        {
            if (candidate == null) return false;
            foreach (Edge edge in edges)
            {
                if (edge == null) continue;
                bool sharesVertices = (edge.Vertex1 == candidate.Vertex1 && edge.Vertex2 == candidate.Vertex2) ||
                    (edge.Vertex1 == candidate.Vertex2 && edge.Vertex2 == candidate.Vertex1);
                if (sharesVertices && SameEdge(edge, candidate, precision))
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Collects every face paired with face1 in the keys of both the overlapping and the
        /// opposite face maps, whichever slot face1 occupies; the set removes duplicates when a
        /// partner appears in both maps.
        /// </summary>
        private Set<GeoObject.Face> findOverlappingPartner(GeoObject.Face face1)
        {
            Set<GeoObject.Face> partners = new();
            foreach (DoubleFaceKey key in overlappingFaces.Keys)
            {
                if (key.face1 == face1)
                    partners.Add(key.face2);
                if (key.face2 == face1)
                    partners.Add(key.face1);
            }
            foreach (DoubleFaceKey key in oppositeFaces.Keys)
            {
                if (key.face1 == face1)
                    partners.Add(key.face2);
                if (key.face2 == face1)
                    partners.Add(key.face1);
            }
            return partners;
        }
        /// <summary>
        /// Builds a border from the outline's 2D curves on the face and tests only the start point
        /// of the hole's first edge, so the answer assumes the hole lies entirely on one side; an
        /// empty hole list throws on indexing.
        /// </summary>
        private bool ContainesHole(GeoObject.Face face, List<Edge> outline, List<Edge> hole)
        {
            Curve2D.ICurve2D[] parameterCurves = new Curve2D.ICurve2D[outline.Count];
            for (int i = 0; i < parameterCurves.Length; i++)
            {
                parameterCurves[i] = outline[i].Curve2D(face);
            }
            Shapes.Border border = new(parameterCurves);
            return border.GetPosition(hole[0].Curve2D(face).StartPoint) == Border.Position.Inside;
        }
        /// <summary>
        /// An outline whose first start and last end are farther apart than precision is open and
        /// never a hole; a closed one is a hole when its parameter-space curves run clockwise.
        /// </summary>
        private bool IsHole(GeoObject.Face face, List<Edge> outline)
        {
            GeoPoint startPoint = outline[0].StartVertex(face).Position;
            GeoPoint endPoint = outline[outline.Count - 1].EndVertex(face).Position;
            if ((startPoint | endPoint) > precision) return false;
            Curve2D.ICurve2D[] parameterCurves = new Curve2D.ICurve2D[outline.Count];
            for (int i = 0; i < parameterCurves.Length; i++)
            {
                parameterCurves[i] = outline[i].Curve2D(face);
            }
            return !Border.CounterClockwise(parameterCurves);
        }
        /// <summary>
        /// Returning true makes the octree subdivide the node before adding objectToAdd; with the
        /// flat-tree flag set, nodes are never split.
        /// </summary>
        protected override bool SplitNode(Node<BRepItem> node, BRepItem objectToAdd)
        {
            if (ixvitoUseFlatOctTreeForSmallSweptPair)
            {
                return false;
            }

            // Shallow nodes (depth 0 to 2) split as soon as they hold more than three items, and
            // nodes deeper than 8 never split, which bounds the tree depth.
            if (node.deepth < 3 && node.list.Count > 3) return true;
            if (node.deepth > 8) return false;
            // An edge triggers a split only when the node already holds another edge and at least
            // one of the two is flagged as an intersection edge.
            if (objectToAdd.Type == BRepItem.ItemType.Edge)
            {
                foreach (BRepItem item in node.list)
                {
                    if (item.Type == BRepItem.ItemType.Edge)
                    {
                        if (item.isIntersection || objectToAdd.isIntersection)
                        {
                            return true;
                        }
                    }
                }
            }
            else if (objectToAdd.Type == BRepItem.ItemType.Face)
            {
                int count1 = 0;
                int count2 = 0;
                if (objectToAdd.face.Owner == shell1)
                    ++count1;
                else
                    ++count2;
                foreach (BRepItem item in node.list)
                {
                    if (item.Type == BRepItem.ItemType.Face)
                    {
                        if (item.face.Owner == shell1)
                            ++count1;
                        else
                            ++count2;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Reports the position of the first vertex found in any non-empty split list, in the
        /// dictionary's enumeration order; when no edge has pending split vertices the out value is
        /// the origin and the result is false.
        /// </summary>
        public bool Intersect(out GeoPoint anyIntersectionPoint)
        {
            if (edgesToSplit.Count > 0)
            {
                foreach (List<Vertex> list in edgesToSplit.Values)
                {
                    if (list.Count > 0)
                    {
                        anyIntersectionPoint = list[0].Position;
                        return true;
                    }
                }
            }
            anyIntersectionPoint = GeoPoint.Origin;
            return false;
        }
        /// <summary>
        /// Builds a display list: each edge to split contributes its 3D curve drawn in blue, and
        /// each pending split vertex a red cross at its position.
        /// </summary>
        public GeoObject.GeoObjectList DebugEdgesToSplit
        {
            get
            {
                GeoObject.GeoObjectList res = new();
                ColorDef pointColor = new("point", System.Drawing.Color.Red);
                ColorDef edgeColor = new("edge", System.Drawing.Color.Blue);
                foreach (KeyValuePair<Edge, List<Vertex>> kv in edgesToSplit)
                {
                    if (kv.Key.Curve3D != null)
                    {
                        (kv.Key.Curve3D as IGeoObject as IColorDef).ColorDef = edgeColor;
                        res.Add(kv.Key.Curve3D as IGeoObject);
                    }
                    foreach (Vertex v in kv.Value)
                    {
                        GeoObject.Point point = GeoObject.Point.Construct();
                        point.Location = v.Position;
                        point.Symbol = PointSymbol.Cross;
                        point.ColorDef = pointColor;
                        res.Add(point);
                    }
                }
                return res;
            }
        }

        /// <summary>
        /// Samples the candidate's curve at five parameters (0, 0.25, 0.5, 0.75, 1), projects each
        /// point onto the selected edge's curve and returns the largest gap; double.MaxValue
        /// signals that either curve is missing.
        /// </summary>
        private static double MaxDeviationFromSelectedEdge(Edge candidate, ref SelectedEdgeScope scope)
        {
            if (candidate?.Curve3D == null || scope.selectedEdge?.Curve3D == null) return double.MaxValue;
            double deviation = 0.0;
            double[] samples = { 0.0, 0.25, 0.5, 0.75, 1.0 };
            for (int index = 0; index < samples.Length; ++index)
            {
                GeoPoint point = candidate.Curve3D.PointAt(samples[index]);
                double parameter = scope.selectedEdge.Curve3D.PositionOf(point);
                GeoPoint projected = scope.selectedEdge.Curve3D.PointAt(parameter);
                deviation = Math.Max(deviation, point|projected);
            }
            return deviation;
        }

        internal static bool IsCalculationRail(Edge rail)
        {
            return rail?.Curve3D != null && IxviToIsCalculationRail(rail.Curve3D);
        }

        /// <summary>
        /// Curves already marked as physical curved junction rails keep that status and are not
        /// re-marked as calculation rails.
        /// </summary>
        internal static void MarkCalculationRail(Edge rail)
        {
            if (rail?.Curve3D == null) return;
            if (IxviToIsPhysicalCurvedJunctionRail(rail.Curve3D)) return;
            IxviToMarkCalculationRail(rail.Curve3D);
        }

        /// <summary>
        /// Fails on a null curve, a non-finite bound, or a span of at most 1e-12; the full range
        /// 0..1 (each bound within 1e-12) is cloned instead of trimmed, and an exception from Trim
        /// becomes a false result.
        /// </summary>
        internal static bool TryTrimOrCloneCurve2D(Curve2D.ICurve2D curve, double startParameter, double endParameter, out Curve2D.ICurve2D trimmed)
        {
            trimmed = null;
            if (curve == null || !double.IsFinite(startParameter) || !double.IsFinite(endParameter) || Math.Abs(endParameter - startParameter) <= 1e-12)
            {
                return false;
            }
            if (Math.Abs(startParameter) <= 1e-12 && Math.Abs(endParameter - 1.0) <= 1e-12)
            {
                trimmed = curve.Clone();
                return trimmed != null;
            }
            try
            {
                trimmed = curve.Trim(startParameter, endParameter);
            }
            catch
            {
                trimmed = null;
            }
            return trimmed != null;
        }

        /// <summary>
        /// Among the four endpoint pairings of the outline edge and the neighbour, returns the
        /// outline endpoint of the closest pair; with a strict comparison, ties keep the earlier
        /// outline point.
        /// </summary>
        private static GeoPoint NearestOutlineEndpoint(Edge neighbour, ref OutlineEdgeScope scope)
        {
            GeoPoint[] outlinePoints = { scope.outlineEdge.Vertex1.Position, scope.outlineEdge.Vertex2.Position };
            GeoPoint[] neighbourPoints = { neighbour.Vertex1.Position, neighbour.Vertex2.Position };
            GeoPoint endpoint = outlinePoints[0];
            double endpointDistance = double.MaxValue;
            for (int outlineIndex = 0; outlineIndex < outlinePoints.Length; ++outlineIndex)
            {
                for (int neighbourIndex = 0; neighbourIndex < neighbourPoints.Length; ++neighbourIndex)
                {
                    double distance = outlinePoints[outlineIndex] | neighbourPoints[neighbourIndex];
                    if (distance < endpointDistance)
                    {
                        endpointDistance = distance;
                        endpoint = outlinePoints[outlineIndex];
                    }
                }
            }
            return endpoint;
        }
        /// <summary>
        /// Distance from p to whichever vertex of the start section is nearer.
        /// </summary>
        private static double DistanceToSectionAtStart(GeoPoint p, ref SectionScope scope)
        {
            return Math.Min(p|scope.sectionAtStart.Vertex1.Position,p|scope.sectionAtStart.Vertex2.Position);
        }

        /// <summary>
        /// Same guards as TryTrimOrCloneCurve2D but always trims, even for the full 0..1 range; a
        /// reversed range (end before start) is passed to Trim unchanged.
        /// </summary>
        internal static bool TryTrimCurve2D(Curve2D.ICurve2D curve, double startParameter, double endParameter, out Curve2D.ICurve2D trimmed)
        {
            trimmed = null;
            if (curve == null || !double.IsFinite(startParameter) || !double.IsFinite(endParameter) || Math.Abs(endParameter - startParameter) <= 1e-12)
            {
                return false;
            }
            try
            {
                trimmed = curve.Trim(startParameter, endParameter);
            }
            catch
            {
                trimmed = null;
            }
            return trimmed != null;
        }

        /// <summary>
        /// Null faces and area calculations that throw both yield 0, so callers can compare areas
        /// without their own exception handling.
        /// </summary>
        internal static double AbsoluteFaceArea(GeoObject.Face face)
        {
            if (face == null) return 0.0;
            try
            {
                return Math.Abs(face.Area.Area);
            }
            catch
            {
                return 0.0;
            }
        }

        /// <summary>
        /// Positions are outline-wide parameters: the integer part selects the segment and the
        /// fraction is the local parameter on it. Values within 1e-10 of an integer are snapped so
        /// segment boundaries are not split into slivers.
        /// </summary>
        private static List<Curve2D.ICurve2D> OutlineSegmentsBetween(double start, double end, ref ReplacementScope scope)
        {
            Curve2D.ICurve2D[] outlineSegments = scope.outline.Segments;
            int edgeCount = outlineSegments.Length;
            double roundedStart = Math.Round(start);
            if (Math.Abs(start - roundedStart) <= 1e-10)
            {
                start = roundedStart;
            }
            double roundedEnd = Math.Round(end);
            if (Math.Abs(end - roundedEnd) <= 1e-10)
            {
                end = roundedEnd;
            }
            // Both ends are wrapped into [0, edgeCount); if end is not beyond start, the range
            // wraps past the last segment. Example with 4 segments, start 3.5 and end 1.25: end
            // becomes 5.25.
            while (start < 0.0)
            {
                start += edgeCount;
            }
            while (start >= edgeCount)
            {
                start -= edgeCount;
            }
            while (end < 0.0)
            {
                end += edgeCount;
            }
            while (end >= edgeCount)
            {
                end -= edgeCount;
            }
            if (end <= start + 1e-12)
            {
                end += edgeCount;
            }

            List<Curve2D.ICurve2D> result = new List<Curve2D.ICurve2D>();
            double cursor = start;
            // Tracing 3.5 to 5.25: segment 3 trimmed 0.5..1, segment 0 (index 4 mod 4) full 0..1,
            // segment 1 trimmed 0..0.25. The safety counter caps the walk at edgeCount+2 pieces.
            for (int safety = 0; cursor < end - 1e-12 && safety <= edgeCount + 1; ++safety)
            {
                double roundedCursor = Math.Round(cursor);
                if (Math.Abs(cursor - roundedCursor) <= 1e-10)
                {
                    cursor = roundedCursor;
                }
                int edgeIndex = (int)Math.Floor(cursor);
                int modular = edgeIndex % edgeCount;
                double localStart = cursor - edgeIndex;
                double localEnd = Math.Min(end, edgeIndex + 1.0);
                double roundedLocalEnd = Math.Round(localEnd);
                if (Math.Abs(localEnd - roundedLocalEnd) <= 1e-10)
                {
                    localEnd = roundedLocalEnd;
                }
                double trimEnd = localEnd - edgeIndex;
                if (trimEnd > localStart + 1e-12)
                {
                    // Trims a clone of the outline segment, and pieces no longer than
                    // Precision.eps are dropped.
                    Curve2D.ICurve2D part = outlineSegments[modular].Clone();
                    part = part?.Trim(localStart, trimEnd);
                    if (part != null && part.Length > Precision.eps)
                    {
                        result.Add(part);
                    }
                }
                // Stops when the cursor cannot advance, which prevents an endless loop on
                // rounding.
                if (localEnd <= cursor + 1e-14)
                {
                    break;
                }
                cursor = localEnd;
            }
            return result;
        }

        /// <summary>
        /// Closes the open boundary path with a copy of the rail curve and returns a face on a
        /// clone of the replacement surface; a null path, rail copy, border or face gives null.
        /// </summary>
        private static GeoObject.Face MakeFaceFromBoundaryPath(List<Curve2D.ICurve2D> boundaryPath, ref ReplacementScope scope)
        {
            if (boundaryPath == null || boundaryPath.Count == 0) return null;
            Curve2D.ICurve2D closing = scope.railCurve.Clone();
            if (closing == null) return null;
            GeoPoint pathStart = scope.currentReplacement.Surface.PointAt(boundaryPath[0].StartPoint);
            GeoPoint pathEnd = scope.currentReplacement.Surface.PointAt(boundaryPath[boundaryPath.Count - 1].EndPoint);
            GeoPoint closingStart = scope.currentReplacement.Surface.PointAt(closing.StartPoint);
            GeoPoint closingEnd = scope.currentReplacement.Surface.PointAt(closing.EndPoint);
            // Chooses the closing direction by comparing 3D gaps on the surface: the direct
            // pairing sums closing start to path end and closing end to path start, and the rail
            // copy is reversed when the swapped pairing is smaller.
            double direct = (closingStart | pathEnd) + (closingEnd | pathStart);
            double reversed = (closingEnd | pathEnd) + (closingStart | pathStart);
            if (reversed < direct) closing.Reverse();
            // After orientation, the closing endpoints are set exactly to the path ends so the
            // border is closed in parameter space.
            closing.StartPoint = boundaryPath[boundaryPath.Count - 1].EndPoint;
            closing.EndPoint = boundaryPath[0].StartPoint;
            boundaryPath.Add(closing);
            Border border = Border.FromOrientedList(boundaryPath.ToArray());
            if (border == null) return null;
            GeoObject.Face face = GeoObject.Face.MakeFace(scope.currentReplacement.Surface.Clone(), new SimpleShape(border));
            if (face == null) return null;
            // The new face takes attributes and outward orientation from the source support face.
            face.CopyAttributes(scope.sourceSupport);
            face.OrientedOutward = scope.sourceSupport.OrientedOutward;
            return face;
        }

        /// <summary>
        /// Samples five points (parameters 0, 0.25, 0.5, 0.75, 1) on each remaining rail except the
        /// junction rail and counts those whose projection lies inside the candidate, so the result
        /// ranges from 0 to 5 times the rail count.
        /// </summary>
        private static int CountRailContainment(GeoObject.Face candidate, ref ReplacementScope scope)
        {
            if (candidate?.Surface == null || scope.railsWhichMustRemain == null || scope.railsWhichMustRemain.Count == 0) return 0;
            int containmentCount = 0;
            foreach (Edge rail in scope.railsWhichMustRemain)
            {
                if (rail?.Curve3D == null || ReferenceEquals(rail, scope.junctionRail)) continue;
                for (int step = 0; step <= 4; ++step)
                {
                    try
                    {
                        GeoPoint point = rail.Curve3D.PointAt(step / 4.0);
                        GeoPoint2D uv = candidate.Surface.PositionOf(point);
                        if (candidate.Contains(ref uv, true))
                        {
                            ++containmentCount;
                        }
                    }
                    catch
                    {
                        // A projection failure is treated as no evidence of containment.
                    }
                }
            }
            return containmentCount;
        }

        /// <summary>
        /// Compares endpoint positions, not vertex identity, in either orientation; the larger
        /// endpoint gap of the better pairing must be within sourceMatchTolerance.
        /// </summary>
        private static bool MatchesSourceRail(Edge edge, ref RailPathScope scope)
        {
            GeoPoint start1 = edge.Vertex1.Position;
            GeoPoint end1 = edge.Vertex2.Position;
            GeoPoint start2 = scope.sourceRail.Vertex1.Position;
            GeoPoint end2 = scope.sourceRail.Vertex2.Position;
            double direct = Math.Max(start1 | start2, end1 | end2);
            double reversed = Math.Max(start1 | end2, end1 | start2);
            return Math.Min(direct, reversed) <= scope.sourceMatchTolerance;
        }

        /// <summary>
        /// Sums eight chords between nine evenly spaced parameter points, which never exceeds the
        /// true arc length; if evaluation throws, the straight distance between the two vertices is
        /// used.
        /// </summary>
        internal static double ApproximateEdgeLength(Edge edge)
        {
            try
            {
                const int sampleCount = 8;
                double length = 0.0;
                GeoPoint previous = edge.Curve3D.PointAt(0.0);
                for (int step = 1; step <= sampleCount; ++step)
                {
                    GeoPoint point = edge.Curve3D.PointAt(step / (double)sampleCount);
                    length += previous | point;
                    previous = point;
                }
                return length;
            }
            catch
            {
                return edge.Vertex1.Position | edge.Vertex2.Position;
            }
        }

        /// <summary>
        /// Depth-first search with backtracking over the boundary edges from current to
        /// secondContact; scope.used, currentPath and bestLength must be initialised by the caller,
        /// and bestPath is replaced only by shorter paths.
        /// </summary>
        private static void SearchShortestPath(GeoPoint current, double length, bool includesSourceRail, ref RailPathScope scope)
        {
            // The non-empty path check keeps a start point that already lies at secondContact from
            // counting as a zero-length result; paths that never touch the source rail are not
            // recorded.
            if (scope.currentPath.Count > 0 && (current | scope.secondContact) <= scope.connectionTolerance)
            {
                if (includesSourceRail && length < scope.bestLength)
                {
                    scope.bestLength = length;
                    scope.bestPath = new List<Tuple<Edge, bool>>(scope.currentPath);
                }
                return;
            }
            // Prunes when the path already holds as many edges as exist, or when it can no longer
            // beat the best length.
            if (scope.currentPath.Count >= scope.boundaryEdges.Length || length >= scope.bestLength) return;
            foreach (Edge candidate in scope.boundaryEdges)
            {
                if (scope.used.Contains(candidate)) continue;
                double fromStart = current | candidate.Vertex1.Position;
                double fromEnd = current | candidate.Vertex2.Position;
                if (Math.Min(fromStart, fromEnd) > scope.connectionTolerance) continue;
                // The edge is entered from whichever vertex is nearer to the current point, and
                // the walk continues from its other vertex; the Tuple's bool records that
                // direction.
                bool forwardTraversal = fromStart <= fromEnd;
                GeoPoint next = forwardTraversal ? candidate.Vertex2.Position : candidate.Vertex1.Position;
                scope.used.Add(candidate);
                scope.currentPath.Add(Tuple.Create(candidate, forwardTraversal));
                SearchShortestPath(next, length + ApproximateEdgeLength(candidate), includesSourceRail || MatchesSourceRail(candidate, ref scope), ref scope);
                // Undoing the additions after the recursive call restores the shared scope state
                // for the next candidate.
                scope.currentPath.RemoveAt(scope.currentPath.Count - 1);
                scope.used.Remove(candidate);
            }
        }

        /// <summary>
        /// Larger endpoint gap for the better pairing of the boundary's ends with the two contacts.
        /// Example: gaps 0.1 and 0.3 directly, 2 and 2.5 swapped give 0.3; a null boundary gives
        /// double.MaxValue.
        /// </summary>
        internal static double BoundaryContactDeviation(GeoObject.ICurve boundary, GeoPoint firstContact, GeoPoint secondContact)
        {
            if (boundary == null) return double.MaxValue;
            double direct = Math.Max(boundary.StartPoint | firstContact, boundary.EndPoint | secondContact);
            double reversed = Math.Max(boundary.StartPoint | secondContact, boundary.EndPoint | firstContact);
            return Math.Min(direct, reversed);
        }
        /// <summary>
        /// Reverses the curve in place when swapping its ends lowers the summed endpoint gap; ties
        /// leave it unchanged.
        /// </summary>
        internal static void OrientCurve(GeoObject.ICurve curve, GeoPoint start, GeoPoint end)
        {
            double direct = (curve.StartPoint | start) + (curve.EndPoint | end);
            double reversed = (curve.StartPoint | end) + (curve.EndPoint | start);
            if (reversed < direct) curve.Reverse();
        }

        /// <summary>
        /// Uses the fixed tolerance 100·Precision.eps: the endpoints must match in one orientation,
        /// then all 33 samples along both curves must agree in that orientation; non-finite
        /// distances count as a mismatch.
        /// </summary>
        internal static bool EdgesCoincide(Edge first, Edge second)
        {
            double direct = Math.Max(first.Vertex1.Position | second.Vertex1.Position,
                first.Vertex2.Position | second.Vertex2.Position);
            double reversed = Math.Max(first.Vertex1.Position | second.Vertex2.Position,
                first.Vertex2.Position | second.Vertex1.Position);
            double tolerance = Precision.eps * 100.0;
            bool forward = direct <= reversed;
            if (Math.Min(direct, reversed) > tolerance) return false;
            const int sampleCount = 32;
            for (int step = 0; step <= sampleCount; ++step)
            {
                double t = step / (double)sampleCount;
                double value = first.Curve3D.PointAt(t) | second.Curve3D.PointAt(forward ? t : 1.0 - t);
                if (!double.IsFinite(value) || value > tolerance) return false;
            }
            return true;
        }

        /// <summary>
        /// Here `forward` is true when the swapped endpoint pairing is closer, and then the second
        /// curve is sampled from its end; 17 samples must stay within cancellationTolerance, and
        /// any exception means no cancellation.
        /// </summary>
        private static bool EdgesCancel(Edge first, Edge second, ref CancellationScope scope)
        {
            if (first?.Curve3D == null || second?.Curve3D == null || first.Vertex1 == null || first.Vertex2 == null || second.Vertex1 == null || second.Vertex2 == null) return false;
            double direct = Math.Max(first.Vertex1.Position | second.Vertex1.Position,
                first.Vertex2.Position | second.Vertex2.Position);
            double reversed = Math.Max(first.Vertex1.Position | second.Vertex2.Position,
                first.Vertex2.Position | second.Vertex1.Position);
            bool forward = reversed < direct;
            if (Math.Min(direct, reversed) > scope.cancellationTolerance) return false;
            const int sampleCount = 16;
            try
            {
                for (int step = 0; step <= sampleCount; ++step)
                {
                    double parameter = step / (double)sampleCount;
                    double deviation = first.Curve3D.PointAt(parameter) | second.Curve3D.PointAt(forward ? 1.0 - parameter : parameter);
                    if (deviation > scope.cancellationTolerance) return false;
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Coarse samples (33 per curve) are cached in scope.coarsePoints, so repeated queries on
        /// the same curve evaluate only the refinement step.
        /// </summary>
        private static double DistanceToCurve(GeoObject.ICurve target, GeoPoint point, ref CoarsePointScope scope)
        {
            if (!scope.coarsePoints.TryGetValue(target, out GeoPoint[] coarse))
            {
                coarse = new GeoPoint[33];
                for (int i = 0; i <= 32; i++) coarse[i] = target.PointAt(i / 32.0);
                scope.coarsePoints.Add(target, coarse);
            }
            double best = double.MaxValue;
            int bestIndex = 0;
            for (int i = 0; i <= 32; i++)
            {
                double d = coarse[i] | point;
                if (d < best)
                {
                    best = d;
                    bestIndex = i;
                }
            }
            // The bracket spans the neighbouring samples around the nearest one, clipped to 0..1;
            // 40 golden-section steps shrink it to about 4e-9 of its width, and best keeps the
            // smallest distance evaluated.
            double left = Math.Max(0.0, (bestIndex - 1) / 32.0);
            double right = Math.Min(1.0, (bestIndex + 1) / 32.0);
            const double inverseGolden = 0.6180339887498949;
            double m1 = right - inverseGolden * (right - left);
            double m2 = left + inverseGolden * (right - left);
            double f1 = target.PointAt(m1) | point;
            double f2 = target.PointAt(m2) | point;
            for (int iteration = 0; iteration < 40; iteration++)
            {
                best = Math.Min(best, Math.Min(f1, f2));
                if (f1 <= f2)
                {
                    right = m2;
                    m2 = m1;
                    f2 = f1;
                    m1 = right - inverseGolden * (right - left);
                    f1 = target.PointAt(m1) | point;
                }
                else
                {
                    left = m1;
                    m1 = m2;
                    f1 = f2;
                    m2 = left + inverseGolden * (right - left);
                    f2 = target.PointAt(m2) | point;
                }
            }
            return best;
        }

        /// <summary>
        /// True when every edge of the component lies in the outline loop or in a single hole loop;
        /// edges spread over several loops do not count.
        /// </summary>
        internal static bool FaceLoopContainsComponent(GeoObject.Face owner, Edge[] component)
        {
            ComponentScope scope = default;
            scope.component = component;
            if (owner == null || scope.component == null) return false;
            scope.componentSet = new HashSet<Edge>(scope.component);
            if (LoopContainsComponent(owner.OutlineEdges, ref scope)) return true;
            for (int index = 0; index < owner.HoleCount; ++index)
            {
                if (LoopContainsComponent(owner.HoleEdges(index), ref scope)) return true;
            }
            return false;
        }

        private static bool LoopContainsComponent(Edge[] loop, ref ComponentScope scope)
        {
            // The length check rejects loops shorter than the component array; an empty component
            // is contained in any non-null loop.
            if (loop == null || loop.Length < scope.component.Length) return false;
            var loopSet = new HashSet<Edge>(loop);
            foreach (Edge required in scope.componentSet)
            {
                if (!loopSet.Contains(required)) return false;
            }
            return true;
        }

        /// <summary>
        /// Measures the larger of the 17 sample gaps between the rolling boundary's 3D curve and
        /// the candidate mapped onto the receiving surface, in both directions; the better one must
        /// be finite and within tolerance.
        /// </summary>
        private static bool TryPrepareRollingBoundaryCurve(Curve2D.ICurve2D candidate, out Curve2D.ICurve2D prepared, out double residual, ref RollingBoundaryScope scope)
        {
            prepared = null;
            residual = double.MaxValue;
            if (candidate == null) return false;
            double direct = 0.0;
            double reversed = 0.0;
            for (int step = 0; step <= 16; step++)
            {
                double t = step / 16.0;
                GeoPoint boundary = scope.rollingBoundary.Curve3D.PointAt(t);
                direct = Math.Max(direct, boundary | scope.receivingFace.Surface.PointAt(candidate.PointAt(t)));
                reversed = Math.Max(reversed, boundary | scope.receivingFace.Surface.PointAt(candidate.PointAt(1.0 - t)));
            }
            residual = Math.Min(direct, reversed);
            if (!double.IsFinite(residual) || residual > scope.rollingBoundaryTolerance) return false;
            prepared = candidate;
            // The prepared curve is the candidate itself, reversed when the reversed orientation
            // matched more closely.
            if (reversed < direct) prepared.Reverse();
            return true;
        }

        /// <summary>
        /// Clamps each coordinate independently, e.g. (1.2, -0.3) becomes (1, 0).
        /// </summary>
        internal static GeoPoint2D ClampToUnitSquare(GeoPoint2D point)
        {
            return new GeoPoint2D(Math.Max(0.0, Math.Min(1.0, point.x)), Math.Max(0.0, Math.Min(1.0, point.y)));
        }

        /// <summary>
        /// Registers the crossing vertex's uv on each distinct face of the edge. The HashSet skips
        /// a face that appears as both primary and secondary.
        /// </summary>
        private static void AddCrossingPositions(Edge edge, double curve3DParameter, double cylinderCurve2DParameter, ref CrossingScope scope)
        {
            GeoObject.Face[] edgeFaces = { edge.PrimaryFace, edge.SecondaryFace };
            HashSet<GeoObject.Face> representedFaces = new HashSet<GeoObject.Face>();
            for (int faceIndex = 0; faceIndex < edgeFaces.Length; ++faceIndex)
            {
                GeoObject.Face face = edgeFaces[faceIndex];
                if (face == null || !representedFaces.Add(face)) continue;
                GeoPoint2D uv;
                // On the cylinder face the uv comes from the edge's 2D curve at the given
                // parameter, falling back to the stored crossing uv; other faces use a projection
                // of the surface point and are skipped if it throws.
                if (ReferenceEquals(face, scope.cylinderFace))
                {
                    Curve2D.ICurve2D curve2D = edge.Curve2D(scope.cylinderFace);
                    uv = curve2D != null ? curve2D.PointAt(cylinderCurve2DParameter) : scope.crossingUv;
                }
                else
                {
                    try { uv = face.PositionOf(scope.surfacePoint); }
                    catch { continue; }
                }
                scope.crossingVertex.AddPositionOnFace(face, uv);
            }
        }

        /// <summary>
        /// Largest gap over nine samples between the curve mapped onto the repair face's surface
        /// and the repair edge's 3D curve, sampled backwards when not forward; positive infinity
        /// marks a null curve or a failed evaluation.
        /// </summary>
        private static double RepairCurveDeviation(Curve2D.ICurve2D curve, ref RepairFaceScope faceScope, ref RepairEdgeScope edgeScope, ref RepairDirectionScope directionScope)
        {
            if (curve == null) return double.PositiveInfinity;
            double maxD = 0.0;
            try
            {
                for (int s = 0; s <= 8; ++s)
                {
                    double t = s / 8.0;
                    GeoPoint s3 = faceScope.repairFace.Surface.PointAt(curve.PointAt(t));
                    GeoPoint b3 = edgeScope.repairEdge.Curve3D.PointAt(directionScope.forward ? t : 1 - t);
                    maxD = Math.Max(maxD, s3 | b3);
                }
            }
            catch
            {
                return double.PositiveInfinity;
            }
            return maxD;
        }
        /// <summary>
        /// Accepts projection parameters up to 1e-8 outside 0..1 and clamps them, e.g. 1+5e-9
        /// becomes 1; the point on the curve at that parameter must then lie within Precision.eps
        /// of the input.
        /// </summary>
        internal static bool TryGetCurveParameter(GeoObject.ICurve curve, GeoPoint point, out double t)
        { t=curve.PositionOf(point); if(!double.IsFinite(t)||t<-1e-8||t>1+1e-8)return false; t=Math.Max(0,Math.Min(1,t)); return (curve.PointAt(t)|point)<=Precision.eps;}
        /// <summary>
        /// Stores a 2D curve and direction for the cloned edge on the cloned face, copied from the
        /// original edge on the original face; nothing happens if the clone already has a curve
        /// there or the source has none.
        /// </summary>
        private void RecordSupportPCurve(GeoObject.Face originalFace, GeoObject.Face clonedFace, ref EdgeItemScope itemScope, ref ClonedEdgeScope cloneScope)
        {
            if (cloneScope.clonedEdge.Curve2D(clonedFace) != null) return;
            Curve2D.ICurve2D source2D = itemScope.item.Key.Curve2D(originalFace);
            if (source2D == null) return;
            Curve2D.ICurve2D clone2D = source2D.Clone();
            bool forward = itemScope.item.Key.Forward(originalFace);
            GeoObject.Face otherOriginal = itemScope.item.Key.OtherFace(originalFace);
            // Applies when the other face is a rolling-ball fillet, the edge belongs to that
            // face's edge list but not to the owner's, and the two surface normals at the curve
            // midpoints are nearly parallel (dot product above 1-1e-6, under about 0.08 degrees
            // apart).
            if (otherOriginal?.Surface is RollingBallFilletSurface &&
                !originalFace.AllEdges.Contains(itemScope.item.Key) && otherOriginal.AllEdges.Contains(itemScope.item.Key))
            {
                GeoVector ownerNormal = originalFace.Surface.GetNormal(source2D.PointAt(0.5));
                GeoVector otherSupportNormal = otherOriginal.Surface.GetNormal(itemScope.item.Key.Curve2D(otherOriginal).PointAt(0.5));
                if (!ownerNormal.IsNullVector() && !otherSupportNormal.IsNullVector() &&
                    ownerNormal.Normalized * otherSupportNormal.Normalized > 1.0 - 1e-6)
                {
                    // The stored orientation is then the opposite of the edge's direction on the
                    // fillet face, and the 2D clone is reversed when that differs from its own
                    // direction.
                    bool supportForward = !itemScope.item.Key.Forward(otherOriginal);
                    if (supportForward != forward) clone2D.Reverse();
                    forward = supportForward;
                }
            }
            // Entries are keyed by cloned edge and then by cloned face; a later record for the
            // same pair overwrites the earlier one.
            if (!knownSupportPCurves.TryGetValue(cloneScope.clonedEdge, out var faceCurves))
            {
                knownSupportPCurves[cloneScope.clonedEdge] = faceCurves = new Dictionary<GeoObject.Face, (Curve2D.ICurve2D curve2D, bool forward)>();
            }
            faceCurves[clonedFace] = (clone2D, forward);
        }

        /// <summary>
        /// Without a stopwatch in the scope nothing is traced; otherwise a message of operation,
        /// stage and elapsed milliseconds goes to the stage or operation trace, and the planar
        /// intersection vertices are traced for the stage either way.
        /// </summary>
        private void TraceStage(string stage, ref OperationScope operationScope, ref TraceWatchScope watchScope)
        {
            if (watchScope.ixvitoTraceWatch == null) return;
            string message = operationScope.operation.ToString() + " " + stage + " ms=" + watchScope.ixvitoTraceWatch.ElapsedMilliseconds.ToString();
            if (IxviToTraceBRepStagesEnabled)
                IxviToTraceBRepStage(message);
            else
                IxviToTraceBRepOperation(message);
            IxviToTracePlanarIntersectionVertices(stage);
        }
    }
}
