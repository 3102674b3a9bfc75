using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using Wintellect.PowerCollections;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Adds fillet faces for the path to faces and reports, for each added face, its boundary
        /// on the floor plane and its boundary toward the wall, together with the curves that drove
        /// it. The four out lists are parallel by index: entry k of each belongs to the k-th face
        /// appended here. Returns false if face creation fails, if a new face lacks a floor or wall
        /// edge, or if the counts do not line up.
        /// </summary>
        private static bool AddBossFilletFacesAlongPath(List<Face> faces, Path path, GeoVector floorOutwardDirection, GeoVector bossDirection, double radius, Plane floorPlane,
                                                       out List<ICurve> floorBoundaryCurves, out List<Edge> floorBoundaryEdges, out List<ICurve> wallBoundaryCurves, out List<ICurve> drivingCurves, bool useVariableCrossSections = false)
        {
            floorBoundaryCurves = new List<ICurve>();
            floorBoundaryEdges = new List<Edge>();
            wallBoundaryCurves = new List<ICurve>();
            drivingCurves = new List<ICurve>();
            // Faces already in the list before the call are left out of the scan below; only
            // indices from start onward are the newly added fillet faces.
            int start = faces.Count;
            // In the variable branch the out argument replaces the list created above and supplies
            // the driving curves; in the pocket branch that list stays empty until it is filled
            // with clones of path.Curves.
            bool ok = useVariableCrossSections
                ? AddVariableBossFilletFacesAlongPath(faces, path, floorOutwardDirection, bossDirection, radius, floorPlane, out drivingCurves)
                : AddPocketFilletFacesAlongPath(faces, path, floorOutwardDirection, bossDirection, radius);
            if (!ok) return false;
            if (!useVariableCrossSections)
                drivingCurves.AddRange(path.Curves.Select(curve => curve.Clone()));
            for (int i = start; i < faces.Count; ++i)
            {
                ICurve floorBoundary = null;
                Edge floorBoundaryEdge = null;
                foreach (Edge edge in faces[i].AllEdges)
                {
                    ICurve c3d = edge.Curve3D;
                    if (c3d == null) continue;
                    // An edge counts as the floor boundary when its start, end and parameter-0.5
                    // point each lie within Precision.eps of floorPlane; the first such edge in
                    // AllEdges is used.
                    if (Math.Abs(floorPlane.Distance(c3d.StartPoint)) <= Precision.eps && Math.Abs(floorPlane.Distance(c3d.EndPoint)) <= Precision.eps && Math.Abs(floorPlane.Distance(c3d.PointAt(0.5))) <= Precision.eps)
                    {
                        floorBoundary = c3d;
                        if (useVariableCrossSections)
                        {
                            ICurve2D c2d = edge.Curve2D(faces[i]);
                            if (c2d != null)
                            {
                                // For variable sections the 3D curve is replaced by a curve on the
                                // face surface built from the edge's 2D curve, so later steps work
                                // in the face's own parameterization.
                                ICurve orderedCurve = new SurfaceCurve(faces[i].Surface, c2d.Clone());
                                // The surface curve is reversed when its end is nearer than its
                                // start to the edge's 3D start point, so both run in the same
                                // direction.
                                if ((orderedCurve.StartPoint | c3d.StartPoint) > (orderedCurve.EndPoint | c3d.StartPoint)) orderedCurve.Reverse();
                                floorBoundary = orderedCurve;
                            }
                        }
                        floorBoundaryEdge = edge;
                        break;
                    }
                }
                if (floorBoundary == null) return false;
                ICurve wallBoundary = null;
                // The wall boundary is the remaining edge with the highest score; starting at
                // double.MinValue means any real score beats it.
                double wallBoundaryLength = double.MinValue;
                foreach (Edge edge in faces[i].AllEdges)
                {
                    if (edge == floorBoundaryEdge) continue;
                    ICurve c3d = edge.Curve3D;
                    if (c3d == null) continue;
                    // The flag is true only when start, end and midpoint all lie more than
                    // Precision.eps off the floor plane; such edges get path.Length added to their
                    // score. Example: with a path length of 50, a 10-long edge off the plane
                    // scores 60, while a 30-long edge touching the plane scores 30.
                    bool onFloor = Math.Abs(floorPlane.Distance(c3d.StartPoint)) > Precision.eps && Math.Abs(floorPlane.Distance(c3d.EndPoint)) > Precision.eps && Math.Abs(floorPlane.Distance(c3d.PointAt(0.5))) > Precision.eps;
                    double edgeLength = 0.0;
                    // A curve whose Length throws is scored as length 0 instead of aborting the
                    // scan.
                    try { edgeLength = c3d.Length; } catch { }
                    double score = edgeLength + (onFloor ? path.Length : 0.0);
                    if (score > wallBoundaryLength)
                    {
                        wallBoundaryLength = score;
                        wallBoundary = c3d;
                        if (useVariableCrossSections)
                        {
                            ICurve2D c2d = edge.Curve2D(faces[i]);
                            if (c2d != null)
                            {
                                ICurve orderedCurve = new SurfaceCurve(faces[i].Surface, c2d.Clone());
                                if ((orderedCurve.StartPoint | c3d.StartPoint) > (orderedCurve.EndPoint | c3d.StartPoint)) orderedCurve.Reverse();
                                wallBoundary = orderedCurve;
                            }
                        }
                    }
                }
                if (wallBoundary == null) return false;
                floorBoundaryCurves.Add(floorBoundary);
                floorBoundaryEdges.Add(floorBoundaryEdge);
                wallBoundaryCurves.Add(wallBoundary);
            }

            // Succeeds only when exactly one floor curve, floor edge and wall curve was found per
            // driving curve, that is, when the number of new faces equals the number of driving
            // curves.
            return floorBoundaryCurves.Count == drivingCurves.Count
                && floorBoundaryEdges.Count == drivingCurves.Count
                && wallBoundaryCurves.Count == drivingCurves.Count;
        }

        /// <summary>
        /// Cuts boundary edges into shorter pieces for a planar cap: a lone edge is cut at
        /// parameters 1/3 and 2/3 into three pieces, while each edge of a longer list is cut at 0.5
        /// into two. Returns null for a null or empty input, a null edge or curve, or a failed
        /// split, so the caller gets either all pieces or nothing.
        /// </summary>
        private static Edge[] SplitBoundaryEdgesForStablePlanarCap(IEnumerable<Edge> boundaryEdges, double geometryTolerance)
        {
            List<Edge> source = boundaryEdges != null ? boundaryEdges.ToList() : null;
            if (source == null || source.Count == 0) return null;
            List<Edge> pieces = new List<Edge>();
            int splitCount = source.Count == 1 ? 3 : 2;
            foreach (Edge edge in source)
            {
                if (edge == null || edge.Curve3D == null) return null;
                SortedList<double, Vertex> splitVertices = new SortedList<double, Vertex>();
                for (int i = 1; i < splitCount; ++i)
                {
                    double parameter = i / (double)splitCount;
                    GeoPoint p = edge.Curve3D.PointAt(parameter);
                    // A cut point within geometryTolerance of either end would leave a degenerate
                    // piece, so it is dropped; an edge left with no cut points is passed through
                    // whole.
                    if ((p | edge.Curve3D.StartPoint) <= geometryTolerance || (p | edge.Curve3D.EndPoint) <= geometryTolerance) continue;
                    splitVertices[parameter] = new Vertex(p);
                }
                if (splitVertices.Count == 0)
                {
                    pieces.Add(edge);
                    continue;
                }
                // The split tolerance is never below Precision.eps, even when geometryTolerance is
                // smaller or zero.
                Edge[] split = edge.Split(splitVertices, Math.Max(Precision.eps, geometryTolerance));
                if (split == null || split.Length == 0) return null;
                pieces.AddRange(split);
            }
            return pieces.ToArray();
        }

        /// <summary>
        /// Overload that discards the face lying beyond the found wall end.
        /// </summary>
        private static bool TryGetWallEndCurveOppositeCap(Edge capEdge, Face capFace, GeoVector wallDirection, double wallHeight, double tolerance, out ICurve wallEndCurve)
        {
            Face wallEndFace;
            return TryGetWallEndCurveOppositeCap(capEdge, capFace, wallDirection, wallHeight, tolerance, out wallEndCurve, out wallEndFace);
        }

        /// <summary>
        /// Searches the wall face across capEdge from capFace for the edge at the far end of the
        /// wall. It returns a clone of that edge's curve, oriented like capEdge, and the face on
        /// that edge's other side, which is null if there is none. Heights are dot products with
        /// wallDirection measured from the cap edge's midpoint, so they equal distances only when
        /// wallDirection has unit length. An exact height match is tried first, then a
        /// closest-direction fallback.
        /// </summary>
        private static bool TryGetWallEndCurveOppositeCap(Edge capEdge, Face capFace, GeoVector wallDirection, double wallHeight, double tolerance, out ICurve wallEndCurve, out Face wallEndFace)
        {
            wallEndCurve = null;
            wallEndFace = null;
            if (capEdge == null || capEdge.Curve3D == null || capFace == null) return false;
            Face wallFace = capEdge.OtherFace(capFace);
            if (wallFace == null) return false;
            GeoPoint capMid = capEdge.Curve3D.PointAt(0.5);
            foreach (Edge edge in wallFace.AllEdges)
            {
                if (edge == capEdge || edge.Curve3D == null) continue;
                ICurve c = edge.Curve3D;
                // s, e and m are the heights of the candidate's start, end and midpoint; all three
                // must equal wallHeight within tolerance for the edge to count as the far end.
                double s = (c.StartPoint - capMid) * wallDirection;
                double e = (c.EndPoint - capMid) * wallDirection;
                double m = (c.PointAt(0.5) - capMid) * wallDirection;
                if (Math.Abs(s - wallHeight) <= tolerance && Math.Abs(e - wallHeight) <= tolerance && Math.Abs(m - wallHeight) <= tolerance)
                {
                    wallEndCurve = c.Clone();
                    wallEndFace = edge.OtherFace(wallFace);
                    // Orient wall end to capEdge: reverse if the opposite orientation fits better.
                    GeoVector translation = -wallHeight * wallDirection;
                    // Both orientations are compared after the candidate is shifted back by the
                    // wall height onto the cap. Example: the cap runs from A to B and the
                    // candidate runs from B' to A', where a prime means shifted by the height;
                    // aligned sums |B-A| twice and reversed sums 0, so the clone is reversed.
                    double aligned = (wallEndCurve.StartPoint + translation | capEdge.Curve3D.StartPoint) + (wallEndCurve.EndPoint + translation | capEdge.Curve3D.EndPoint);
                    double reversed = (wallEndCurve.EndPoint + translation | capEdge.Curve3D.StartPoint) + (wallEndCurve.StartPoint + translation | capEdge.Curve3D.EndPoint);
                    if (reversed < aligned) wallEndCurve.Reverse();
                    return true;
                }
            }
            // Fallback when no edge sits exactly at wallHeight: the chosen edge is the one whose
            // endpoints lie most nearly straight ahead of the cap endpoints along wallDirection.
            Edge bestEdge = null;
            bool bestReversed = false;
            double bestPairScore = double.MaxValue;
            // Edges sharing a vertex with capEdge are the wall's side edges, not its far end, so
            // the loop below excludes them.
            bool SharesVertex(Edge first, Edge second)
            {
                if (first == null || second == null) return false;
                if (first.Vertex1 != null && (first.Vertex1 == second.Vertex1 || first.Vertex1 == second.Vertex2)) return true;
                if (first.Vertex2 != null && (first.Vertex2 == second.Vertex1 || first.Vertex2 == second.Vertex2)) return true;
                return false;
            }

            // Measures the lateral distance of toPoint from the line through fromPoint along
            // wallDirection. A target that is not more than tolerance ahead also gets its
            // along-distance plus a penalty of 100 tolerances added, so candidates behind or level
            // with the cap lose to candidates in front of it.
            double DirectionScore(GeoPoint fromPoint, GeoPoint toPoint)
            {
                GeoVector offset = toPoint - fromPoint;
                double along = offset * wallDirection;
                GeoVector lateral = offset - along * wallDirection;
                double score = lateral.Length;
                if (along <= tolerance) score += Math.Abs(along) + tolerance * 100.0;
                return score;
            }

            foreach (Edge edge in wallFace.AllEdges)
            {
                if (edge == capEdge || edge.Curve3D == null || SharesVertex(capEdge, edge)) continue;
                ICurve c = edge.Curve3D;
                // Each orientation pairs the cap's start and end with the candidate's ends; the
                // cheaper pairing decides whether the clone is reversed.
                double aligned = DirectionScore(capEdge.Curve3D.StartPoint, c.StartPoint) + DirectionScore(capEdge.Curve3D.EndPoint, c.EndPoint);
                double reversed = DirectionScore(capEdge.Curve3D.StartPoint, c.EndPoint) + DirectionScore(capEdge.Curve3D.EndPoint, c.StartPoint);
                bool edgeReversed = reversed < aligned;
                double pairScore = edgeReversed ? reversed : aligned;
                if (pairScore < bestPairScore) { bestPairScore = pairScore; bestEdge = edge; bestReversed = edgeReversed; }
            }
            if (bestEdge != null)
            {
                wallEndCurve = bestEdge.Curve3D.Clone();
                wallEndFace = bestEdge.OtherFace(wallFace);
                if (bestReversed) wallEndCurve.Reverse();
                return true;
            }
            return false;
        }
        /// <summary>
        /// Maps a path curve to a wall end curve using pairs whose first curve is compared with the
        /// path and whose second curve is returned. A full match needs both endpoints, in either
        /// order, within tolerance in sum, and the midpoints within tolerance. Otherwise the path
        /// curve may cover part of a first curve, and the second curve is trimmed to match. Returns
        /// null when neither works.
        /// </summary>
        private static ICurve FindWallEndCurveForPathCurve(ICurve pathCurve, IEnumerable<Tuple<ICurve, ICurve>> wallEndCurves, double tolerance)
        {
            if (pathCurve == null || wallEndCurves == null) return null;
            Tuple<ICurve, ICurve> bestTuple = null;
            bool bestReversed = false;
            double bestPairScore = double.MaxValue;
            foreach (Tuple<ICurve, ICurve> tuple in wallEndCurves)
            {
                if (tuple == null || tuple.Item1 == null || tuple.Item2 == null) continue;
                // aligned and reversed are the summed endpoint distances for the two possible
                // pairings; the smaller one becomes the pair's score and tells whether the result
                // must be reversed.
                double aligned = (pathCurve.StartPoint | tuple.Item1.StartPoint) + (pathCurve.EndPoint | tuple.Item1.EndPoint);
                double reversed = (pathCurve.StartPoint | tuple.Item1.EndPoint) + (pathCurve.EndPoint | tuple.Item1.StartPoint);
                bool tupleReversed = reversed < aligned;
                double pairScore = tupleReversed ? reversed : aligned;
                if (pairScore > tolerance) continue;
                // The two halves of a circle share both endpoints; only the midpoint tells them apart.
                if ((pathCurve.PointAt(0.5) | tuple.Item1.PointAt(0.5)) > tolerance) continue;
                // A clearly lower score wins; when scores are equal within Precision.eps, a
                // forward match replaces a reversed one but not the other way round.
                if (pairScore < bestPairScore - Precision.eps || (Math.Abs(pairScore - bestPairScore) <= Precision.eps && bestReversed && !tupleReversed))
                {
                    bestPairScore = pairScore;
                    bestTuple = tuple;
                    bestReversed = tupleReversed;
                }
            }
            if (bestTuple != null)
            {
                ICurve result = bestTuple.Item2.Clone();
                if (bestReversed) result.Reverse();
                return result;
            }

            // Second stage, for a path curve that covers only part of a first curve: its endpoints
            // are located on that curve, and the same parameter range is cut from the second
            // curve.
            double bestPathSplitScore = double.MaxValue;
            ICurve bestPathSplit = null;
            foreach (Tuple<ICurve, ICurve> tuple in wallEndCurves)
            {
                if (tuple == null || tuple.Item1 == null || tuple.Item2 == null) continue;
                try
                {
                    double t0 = tuple.Item1.PositionOf(pathCurve.StartPoint);
                    double t1 = tuple.Item1.PositionOf(pathCurve.EndPoint);
                    if (double.IsNaN(t0) || double.IsNaN(t1)) continue;
                    // Parameters may fall outside 0..1 by about 1e-6 to absorb projection noise;
                    // they are clamped below.
                    if (t0 < -1e-6 || t0 > 1.000001 || t1 < -1e-6 || t1 > 1.000001) continue;
                    GeoPoint p0 = tuple.Item1.PointAt(t0);
                    GeoPoint p1 = tuple.Item1.PointAt(t1);
                    double score = (p0 | pathCurve.StartPoint) + (p1 | pathCurve.EndPoint);
                    // The projected points must coincide with the path endpoints; the limit is at
                    // least Precision.eps*1000, even for a very small tolerance.
                    if (score > Math.Max(tolerance, Precision.eps * 1000.0)) continue;
                    double start = Math.Max(0.0, Math.Min(1.0, t0));
                    double end = Math.Max(0.0, Math.Min(1.0, t1));
                    // Example: t0 = 0.75 and t1 = 0.25 give the range 0.25 to 0.75 with reversed
                    // set, so the trimmed copy is flipped to run from the path start to the path
                    // end. The parameters found on the first curve are applied to the second,
                    // which relies on the two curves of a pair sharing one parameterization.
                    bool reversed = end < start;
                    if (reversed)
                    {
                        double swap = start;
                        start = end;
                        end = swap;
                    }
                    // A zero-width range means both path ends project to the same parameter, so
                    // the pair is skipped.
                    if (Math.Abs(end - start) <= Precision.eps) continue;
                    ICurve trimmed = tuple.Item2.Clone();
                    trimmed.Trim(start, end);
                    if (reversed) trimmed.Reverse();
                    if (score < bestPathSplitScore)
                    {
                        bestPathSplitScore = score;
                        bestPathSplit = trimmed;
                    }
                }
                catch { }
            }
            return bestPathSplit;
        }

        /// <summary>
        /// Splits open edges wherever a vertex of another open edge lies strictly inside them, so
        /// open boundaries that meet at T-junctions get matching vertices. Each pass splits the
        /// first edge that has any valid positions, recalculates the shell's vertices and starts
        /// over with a fresh list of open edges, for at most 16 passes. Returns true if any split
        /// call succeeded.
        /// </summary>
        private static bool TrySplitOpenEdgesAtInteriorVertices(Shell shell, double tolerance, bool useReferenceOpenEdges = false)
        {
            if (shell == null) return false;
            bool changed = false;
            const int maxPasses = 16;
            for (int pass = 0; pass < maxPasses; ++pass)
            {
                // With useReferenceOpenEdges, open edges are found by object reference through
                // IxviToOpenEdgesByReference rather than through the shell's OpenEdges property.
                Edge[] openEdges = useReferenceOpenEdges ? IxviToOpenEdgesByReference(shell) : shell.OpenEdges;
                // With fewer than two open edges there is no other edge to contribute vertices.
                if (openEdges == null || openEdges.Length < 2) break;
                bool passChanged = false;
                // The edge loop stops after the first split, because the split changes the
                // topology from which the openEdges snapshot was taken.
                for (int edgeIndex = 0; edgeIndex < openEdges.Length && !passChanged; ++edgeIndex)
                {
                    Edge edge = openEdges[edgeIndex];
                    if (edge == null || edge.Curve3D == null || edge.PrimaryFace == null || edge.Vertex1 == null || edge.Vertex2 == null) continue;
                    double length = 0.0;
                    try { length = edge.Curve3D.Length; } catch { }
                    if (length <= Precision.eps) continue;
                    // minPos is both the parameter margin kept clear at each end and the width
                    // used to merge close split positions: ten times tolerance divided by length,
                    // clamped to 1e-7..0.001. Example: tolerance 1e-6 and length 10 give 1e-6;
                    // tolerance 0.01 and length 1 give 0.1, which is clamped to 0.001.
                    double minPos = Math.Max(1e-7, Math.Min(0.001, tolerance / length * 10.0));
                    SortedList<double, Vertex> splitVertices = new SortedList<double, Vertex>();
                    for (int otherIndex = 0; otherIndex < openEdges.Length; ++otherIndex)
                    {
                        if (edgeIndex == otherIndex) continue;
                        Edge other = openEdges[otherIndex];
                        if (other == null || other.Vertex1 == null || other.Vertex2 == null) continue;
                        Vertex[] candidates = new Vertex[] { other.Vertex1, other.Vertex2 };
                        foreach (Vertex vertex in candidates)
                        {
                            // The edge's own end vertices are never used as split points.
                            if (vertex == null || vertex == edge.Vertex1 || vertex == edge.Vertex2) continue;
                            if (!IxviToCurveMayContainPoint(edge.Curve3D, vertex.Position, tolerance)) continue;
                            double pos;
                            try { pos = edge.Curve3D.PositionOf(vertex.Position); }
                            catch { continue; }
                            if (double.IsNaN(pos) || pos <= minPos || pos >= 1.0 - minPos) continue;
                            // Besides the parameter margin, a vertex within tolerance of either
                            // endpoint in space is also rejected.
                            if ((vertex.Position | edge.Curve3D.StartPoint) <= tolerance || (vertex.Position | edge.Curve3D.EndPoint) <= tolerance) continue;
                            GeoPoint curvePoint;
                            try { curvePoint = edge.Curve3D.PointAt(pos); }
                            catch { continue; }
                            // A vertex farther than tolerance from its projected point on the
                            // curve does not lie on this edge.
                            if ((curvePoint | vertex.Position) > tolerance) continue;
                            bool duplicate = false;
                            foreach (double existingPos in splitVertices.Keys)
                                if (Math.Abs(existingPos - pos) <= minPos) { duplicate = true; break; }
                            if (!duplicate) splitVertices.Add(pos, vertex);
                        }
                    }
                    if (splitVertices.Count == 0) continue;
                    try
                    {
                        // The return value of Split is not inspected; a call that does not throw
                        // counts as a change.
                        Edge[] split = edge.Split(splitVertices, tolerance);
                        changed = true;
                        passChanged = true;
                        try { shell.RecalcVertices(); } catch { }
                    }
                    catch { }
                }
                if (!passChanged) break;
            }
            return changed;
        }

/// <summary>
/// Joins an open edge of one candidate face to a longer edge of another candidate face that runs
/// along it. The longer edge is split at the open edge's vertices, and the matching piece replaces
/// the open edge in the open edge's face, so the two faces share it. One replacement is made per
/// pass, followed by a vertex recalculation, for at most 12 passes. Returns true if any replacement
/// took effect.
/// </summary>
private bool IxviToSplitContainingCandidateEdgesAtOpenEdges(Shell candidateShell, Set<Face> candidateFaces, double tolerance, string context)
        {
            // With fewer than two candidate faces there is no other face to share an edge with.
            if (candidateShell == null || candidateFaces == null || candidateFaces.Count < 2) return false;
            bool changed = false;
            const int maxPasses = 12;
            for (int pass = 0; pass < maxPasses; ++pass)
            {
                // Face identity is tracked by reference. It ignores any Equals or GetHashCode
                // override on Face.
                HashSet<Face> candidateFaceIds = IxviToGetFaceIdentitySet(candidateFaces);
                // Open and candidate edges are collected again on every pass, because a
                // replacement changes which edges are open.
                Edge[] openEdges = IxviToOpenEdgesByReference(candidateFaces);
                if (openEdges == null || openEdges.Length == 0) break;
                List<Edge> candidateEdges = IxviToCollectCandidateEdges(candidateFaces);
                bool passChanged = false;
                for (int openIndex = 0; openIndex < openEdges.Length && !passChanged; ++openIndex)
                {
                    Edge open = openEdges[openIndex];
                    if (open == null || open.Curve3D == null || open.Vertex1 == null || open.Vertex2 == null) continue;
                    // IxviToDetachNonTrimmedFace runs on each edge before its faces are read, so
                    // the face lookups that follow see the edge as it is after that call.
                    IxviToDetachNonTrimmedFace(open, candidateFaceIds);
                    Face openFace = IxviToCandidateFaceOfEdge(open, candidateFaceIds);
                    if (openFace == null) continue;
                    double openLength = 0.0;
                    try { openLength = open.Curve3D.Length; } catch { }
                    if (openLength <= Precision.eps) continue;

                    // Split the containing edge at both open-edge vertices
                    // and connect the matching piece with the open edge.
                    for (int containerIndex = 0; containerIndex < candidateEdges.Count; ++containerIndex)
                    {
                        Edge container = candidateEdges[containerIndex];
                        if (container == null || object.ReferenceEquals(container, open) || container.Curve3D == null || container.Vertex1 == null || container.Vertex2 == null) continue;
                        // The container must belong to some candidate face but not to the open
                        // edge's face, because sharing an edge with that same face would not join
                        // two faces.
                        if (IxviToEdgeHasFace(container, openFace) || !IxviToEdgeHasCandidateFace(container, candidateFaceIds)) continue;
                        if (!IxviToCurveMayContainPoint(container.Curve3D, open.Vertex1.Position, tolerance) || !IxviToCurveMayContainPoint(container.Curve3D, open.Vertex2.Position, tolerance)) continue;
                        if (!SameOrPartialEdge(open, container, tolerance)) continue;

                        IxviToDetachNonTrimmedFace(container, candidateFaceIds);
                        if (container.PrimaryFace == null) continue;
                        double containerLength = 0.0;
                        try { containerLength = container.Curve3D.Length; } catch { }
                        // A container that is not longer than the open edge by more than tolerance
                        // has nothing to cut off, so it is skipped.
                        if (containerLength <= openLength + tolerance) continue;
                        SortedList<double, Vertex> splitVertices = new SortedList<double, Vertex>();
                        // IxviToTryAddInteriorSplitVertex drops positions near the container's
                        // ends, so when the open edge shares an end with the container, only its
                        // other vertex produces a split.
                        IxviToTryAddInteriorSplitVertex(container, open.Vertex1, tolerance, splitVertices);
                        IxviToTryAddInteriorSplitVertex(container, open.Vertex2, tolerance, splitVertices);
                        if (splitVertices.Count == 0) continue;

                        Edge[] split;
                        try { split = container.Split(splitVertices, tolerance); }
                        catch { continue; }

                        Edge bestPiece = null;
                        bool bestIsPrimary = false;
                        // The first piece that IxviToCanReconnectTrimmedEdges accepts is used; its
                        // out flag gives the direction passed to ReplaceEdgeKnownDirection.
                        for (int pieceIndex = 0; pieceIndex < split.Length; ++pieceIndex)
                        {
                            Edge piece = split[pieceIndex];
                            if (piece == null || piece.Curve3D == null) continue;
                            bool isPrimary;
                            if (!IxviToCanReconnectTrimmedEdges(open, piece, tolerance, out isPrimary)) continue;
                            bestPiece = piece;
                            bestIsPrimary = isPrimary;
                            break;
                        }
                        if (bestPiece == null) continue;
                        IxviToDetachNonTrimmedFace(bestPiece, candidateFaceIds);
                        // A piece already bounding openFace is not used, since it would then bound
                        // that face twice.
                        if (IxviToEdgeHasFace(bestPiece, openFace)) continue;
                        try
                        {
                            openFace.ReplaceEdgeKnownDirection(open, bestPiece, bestIsPrimary, false, double.PositiveInfinity, false, null, true);
                            IxviToEnsureOrientedSharedEdge(bestPiece, openFace);
                            // The change counts only if the piece now bounds openFace and the open
                            // edge no longer does.
                            if (!IxviToEdgeHasFace(bestPiece, openFace) || IxviToEdgeHasFace(open, openFace)) continue;
                            changed = true;
                            passChanged = true;
                            if (IxviToTraceBRepOperationEnabled) IxviToTraceBRepOperation(context + " split containing edge and shared segment open=" + IxviToDescribeBRepEdge(open, openFace) + " piece=" + IxviToDescribeBRepEdge(bestPiece, IxviToCandidateFaceOfEdge(bestPiece, candidateFaceIds)));
                        }
                        catch { }
                    }
                }
                if (!passChanged) break;
                try { candidateShell.RecalcVertices(); } catch { }
            }
            return changed;
        }

/// <summary>
/// Makes an open edge of a candidate face share an existing candidate edge along the same curve,
/// without splitting anything. A candidate edge qualifies if it already bounds the open edge's face
/// or bounds another candidate face. It makes one change per pass, recalculates vertices and
/// collects edges again, for at most 16 passes. Returns true if any change was made.
/// </summary>
private bool IxviToShareOpenEdgesWithCandidateBoundaryEdges(Shell candidateShell, Set<Face> candidateFaces, double tolerance, string context)
        {
            if (candidateShell == null || candidateFaces == null || candidateFaces.Count < 2) return false;
            bool changed = false;
            const int maxPasses = 16;
            for (int pass = 0; pass < maxPasses; ++pass)
            {
                HashSet<Face> candidateFaceIds = IxviToGetFaceIdentitySet(candidateFaces);
                Edge[] openEdges = IxviToOpenEdgesByReference(candidateFaces);
                if (openEdges == null || openEdges.Length == 0) break;
                List<Edge> candidateEdges = IxviToCollectCandidateEdges(candidateFaces);
                bool passChanged = false;
                for (int openIndex = 0; openIndex < openEdges.Length && !passChanged; ++openIndex)
                {
                    Edge open = openEdges[openIndex];
                    if (open == null || open.Curve3D == null || open.Vertex1 == null || open.Vertex2 == null) continue;
                    IxviToDetachNonTrimmedFace(open, candidateFaceIds);
                    Face openFace = IxviToCandidateFaceOfEdge(open, candidateFaceIds);
                    if (openFace == null) continue;
                    for (int candidateIndex = 0; candidateIndex < candidateEdges.Count; ++candidateIndex)
                    {
                        Edge candidate = candidateEdges[candidateIndex];
                        if (candidate == null || object.ReferenceEquals(candidate, open) || candidate.Curve3D == null || candidate.Vertex1 == null || candidate.Vertex2 == null) continue;
                        IxviToDetachNonTrimmedFace(candidate, candidateFaceIds);
                        Face otherFace = IxviToOtherCandidateFaceOfEdge(candidate, candidateFaceIds, openFace);
                        bool alreadyOnOpenFace = IxviToEdgeHasFace(candidate, openFace);
                        // An edge that neither lies on openFace nor bounds a second candidate face
                        // cannot close the gap.
                        if (!alreadyOnOpenFace && otherFace == null) continue;
                        bool candidateReversed;
                        // If IxviToCanReconnectTrimmedEdges rejects the pair, an edge already on
                        // openFace is still accepted when IxviToSameBoundedCurveLocus finds the
                        // same bounded curve within the smaller of tolerance and Precision.eps.
                        if (!IxviToCanReconnectTrimmedEdges(open, candidate, tolerance, out candidateReversed) && !(alreadyOnOpenFace && IxviToSameBoundedCurveLocus(open.Curve3D, candidate.Curve3D, Math.Min(tolerance, Precision.eps)))) continue;
                        try
                        {
                            if (alreadyOnOpenFace)
                            {
                                // When the candidate already bounds openFace, only the boundary
                                // reference is swapped, and the open edge is removed from both of
                                // its vertices' edge lists.
                                if (!openFace.IxviToReplaceBoundaryEdgeReference(open, candidate)) continue;
                                if (open.Vertex1 != null) open.Vertex1.RemoveEdge(open);
                                if (open.Vertex2 != null) open.Vertex2.RemoveEdge(open);
                                IxviToEnsureOrientedSharedEdge(candidate, openFace);
                            }
                            else
                            {
                                int candidateUses = IxviToCandidateFaceCount(candidate, candidateFaceIds);
                                // An edge already used by two candidate faces has no free side
                                // left for openFace.
                                if (candidateUses >= 2) continue;
                                openFace.ReplaceEdgeKnownDirection(open, candidate, candidateReversed, false, double.PositiveInfinity, false, null, true);
                                if (!IxviToEdgeHasFace(candidate, openFace)) continue;
                                IxviToEnsureOrientedSharedEdge(candidate, openFace);
                            }
                            changed = true;
                            passChanged = true;
                            if (IxviToTraceBRepOperationEnabled) IxviToTraceBRepOperation(context + " shared candidate boundary edge open=" + IxviToDescribeBRepEdge(open, openFace) + " shared=" + IxviToDescribeBRepEdge(candidate, IxviToCandidateFaceOfEdge(candidate, candidateFaceIds)) + " alreadyOnOpenFace=" + alreadyOnOpenFace.ToString());
                        }
                        catch { }
                    }
                }
                if (!passChanged) break;
                try { candidateShell.RecalcVertices(); } catch { }
            }
            return changed;
        }

/// <summary>
/// Gathers the edges of all candidate faces in face order, listing each edge once even when two
/// faces share it. A null face, a null edge, or a face whose AllEdges is null or throws is skipped;
/// a null input gives an empty list.
/// </summary>
private static List<Edge> IxviToCollectCandidateEdges(IEnumerable<Face> candidateFaces)
        {
            List<Edge> edges = new List<Edge>();
            HashSet<Edge> added = new HashSet<Edge>(ReferenceEqualityComparer.Instance);
            if (candidateFaces == null) return edges;
            foreach (Face face in candidateFaces)
            {
                if (face == null) continue;
                IEnumerable<Edge> faceEdges = null;
                try { faceEdges = face.AllEdges; } catch { }
                if (faceEdges == null) continue;
                foreach (Edge edge in faceEdges)
                {
                    if (edge == null) continue;
                    // Edges shared by two faces are listed once. Deduplication is by reference.
                    if (!added.Add(edge)) continue;
                    edges.Add(edge);
                }
            }
            return edges;
        }

/// <summary>
/// Adds vertex as a split position on edge when it projects strictly inside the curve and lies on
/// it within tolerance, using the same clamped minPos as TrySplitOpenEdgesAtInteriorVertices.
/// Returns false and leaves the list unchanged for a null argument, a zero-length curve, a failed
/// projection, a point off the curve, or a position within minPos of either end or of an existing
/// key.
/// </summary>
private static bool IxviToTryAddInteriorSplitVertex(Edge edge, Vertex vertex, double tolerance, SortedList<double, Vertex> splitVertices)
        {
            if (edge == null || edge.Curve3D == null || vertex == null || splitVertices == null) return false;
            double length = 0.0;
            try { length = edge.Curve3D.Length; } catch { }
            if (length <= Precision.eps) return false;
            double minPos = Math.Max(1e-7, Math.Min(0.001, tolerance / length * 10.0));
            double pos;
            try { pos = edge.Curve3D.PositionOf(vertex.Position); }
            catch { return false; }
            if (double.IsNaN(pos) || pos <= minPos || pos >= 1.0 - minPos) return false;
            GeoPoint p;
            try { p = edge.Curve3D.PointAt(pos); }
            catch { return false; }
            if ((p | vertex.Position) > tolerance) return false;
            foreach (double existingPos in splitVertices.Keys)
                if (Math.Abs(existingPos - pos) <= minPos) return false;
            splitVertices.Add(pos, vertex);
            return true;
        }

private static bool IxviToEdgeHasCandidateFace(Edge edge, HashSet<Face> candidateFaceIds)
        {
            if (edge == null || candidateFaceIds == null) return false;
            return IxviToCandidateFaceOfEdge(edge, candidateFaceIds) != null;
        }

/// <summary>
/// The primary face is checked first, so when both faces of the edge are candidates, the primary
/// one is returned.
/// </summary>
private static Face IxviToCandidateFaceOfEdge(Edge edge, HashSet<Face> candidateFaceIds)
        {
            if (edge == null || candidateFaceIds == null) return null;
            if (edge.PrimaryFace != null && candidateFaceIds.Contains(edge.PrimaryFace)) return edge.PrimaryFace;
            if (edge.SecondaryFace != null && candidateFaceIds.Contains(edge.SecondaryFace)) return edge.SecondaryFace;
            return null;
        }

/// <summary>
/// Works like IxviToCandidateFaceOfEdge but skips excludedFace, compared by reference; the primary
/// face is again checked first.
/// </summary>
private static Face IxviToOtherCandidateFaceOfEdge(Edge edge, HashSet<Face> candidateFaceIds, Face excludedFace)
        {
            if (edge == null || candidateFaceIds == null) return null;
            if (edge.PrimaryFace != null && !ReferenceEquals(edge.PrimaryFace, excludedFace) && candidateFaceIds.Contains(edge.PrimaryFace)) return edge.PrimaryFace;
            if (edge.SecondaryFace != null && !ReferenceEquals(edge.SecondaryFace, excludedFace) && candidateFaceIds.Contains(edge.SecondaryFace)) return edge.SecondaryFace;
            return null;
        }

/// <summary>
/// The result is 0, 1 or 2: one count for each side of the edge whose face is a candidate.
/// </summary>
private static int IxviToCandidateFaceCount(Edge edge, HashSet<Face> candidateFaceIds)
        {
            if (edge == null || candidateFaceIds == null) return 0;
            int count = 0;
            if (edge.PrimaryFace != null && candidateFaceIds.Contains(edge.PrimaryFace)) ++count;
            if (edge.SecondaryFace != null && candidateFaceIds.Contains(edge.SecondaryFace)) ++count;
            return count;
        }

/// <summary>
/// Faces are compared by reference, so an Equals override on Face has no effect here.
/// </summary>
private static bool IxviToEdgeHasFace(Edge edge, Face face)
        {
            return edge != null && face != null && (ReferenceEquals(edge.PrimaryFace, face) || ReferenceEquals(edge.SecondaryFace, face));
        }

/// <summary>
/// Returns true at the first face with a GeneralSweptCurve or ICylinder surface; returns false for
/// a null shell, a null face array, or when no face has such a surface.
/// </summary>
private static bool IxviToShellContainsSweptOrPipeFaces(Shell shell)
        {
            if (shell == null) return false;
            Face[] faces = shell.Faces;
            if (faces == null) return false;
            for (int i = 0; i < faces.Length; ++i)
            {
                Face face = faces[i];
                if (face == null) continue;
                if (face.Surface is GeneralSweptCurve || face.Surface is ICylinder)
                    return true;
            }
            return false;
        }

/// <summary>
/// Merges connected planar faces in a clone of source. The clone is returned only if at least one
/// face was merged, no open edges remain apart from poles, and the consistency check passes. In
/// every other case, including an exception, source is returned and combinedFaceCount is reset to
/// 0.
/// </summary>
private static Shell IxviToTryCombinePlanarFacesOnly(Shell source, out int combinedFaceCount)
        {
            combinedFaceCount = 0;
            if (source == null) return source;
            try
            {
                Shell trial = source.Clone(new Dictionary<Edge, Edge>(), null, null);
                combinedFaceCount = trial.CombineConnectedFaces(face => face != null && face.Surface is PlaneSurface);
                if (combinedFaceCount <= 0) return source;
                Edge[] openEdges;
                if (IxviToHasOpenEdgesExceptPolesByReference(trial, out openEdges) || !trial.CheckConsistency())
                {
                    combinedFaceCount = 0;
                    return source;
                }
                return trial;
            }
            catch
            {
                combinedFaceCount = 0;
                return source;
            }
        }

        /// <summary>
        /// A null shell yields an empty array; otherwise open edges are found by reference over the
        /// shell's faces.
        /// </summary>
        private static Edge[] IxviToOpenEdgesByReference(Shell shell)
        {
            if (shell == null) return new Edge[0];
            return IxviToOpenEdgesByReference(shell.Faces);
        }
    }
}
