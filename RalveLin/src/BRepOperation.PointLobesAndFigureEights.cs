/*
 * Repair helpers for a sewing scope over closed faces. One removes a small three-edge lobe that
 * hangs off a planar face outline at a single point. Others split a cylindrical face whose outline
 * crosses itself into two faces, order open edges into closed chains, compare curves with face
 * boundaries, and re-orient or re-project pcurves. The methods share the scope's open list of
 * (face, edge) pairs, its faces array, pairTolerance, and the assembly's tolerances, radius and
 * trace callback. Mutating steps record what they change and put it back when the final validation
 * rejects the result.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
#nullable enable
using System.Linq;
using System.Numerics;
using System.Runtime.InteropServices;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin;
using RalveLin.Shapes;


namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class ClosedFaceSewingScope
        {
            /// <summary>
            /// Succeeds only when owner is a hole-free planar face and component is exactly three
            /// edges. Those edges must also be the owner's complete set of unmatched edges. Loops
            /// are rebuilt from all owner edges and must come out as two: the lobe (the component)
            /// and the retained remainder. Geometric tests follow, then the outline is replaced by
            /// the retained loop. True means the face now holds only the retained loop and passed
            /// strict validation; false leaves the face unchanged.
            /// </summary>
            internal bool TryRemovePlanarPointLobe(RalveLin.GeoObject.Face owner, Edge[] component, IReadOnlyCollection<Edge>? allUnmatchedOwnerEdges)
            {
                // The abk object gathers the owner, the component and, later, the snapshot fields
                // that RestoreLobeSnapshot reads back.
                BRepOperation.abk state = new BRepOperation.abk();
                state.guh = this;
                state.owner = owner;
                state.component = component;
                // Example: three component edges but four unmatched owner edges means another open
                // gap exists on the face, so nothing is removed.
                if (owner is null || !(owner.Surface is RalveLin.GeoObject.PlaneSurface) || owner.HoleCount != 0 || component is null || component.Length != 3 || allUnmatchedOwnerEdges is null || allUnmatchedOwnerEdges.Count != component.Length || !BRepOperation.IsInOneStoredLoop(owner, component))
                    return false;
                HashSet<Edge> removedSet = new(component);
                // Because the counts already match, set equality here means the component is
                // exactly the unmatched set, order ignored.
                if (!removedSet.SetEquals(allUnmatchedOwnerEdges))
                    return false;
                Edge[] originalOutline = owner.OutlineEdges;
                // The outline must keep at least one edge after removal and must not list any edge
                // twice; the set checks below rely on distinct entries.
                if (originalOutline is null || originalOutline.Length <= component.Length || originalOutline.Length != originalOutline.Distinct().Count())
                    return false;
                HashSet<Edge> originalSet = new(originalOutline);
                if (!removedSet.IsSubsetOf(originalSet))
                    return false;
                for (int i = 0; i < component.Length; i++)
                {
                    Edge? edge = component[i];
                    // Each removed edge must be a complete edge bordered only by owner, as primary
                    // face with a pcurve and no second face, so disconnecting it touches no
                    // neighbour.
                    if (edge?.Curve3D is null || edge.Vertex1 is null || edge.Vertex2 is null || !ReferenceEquals(edge.PrimaryFace, owner) || edge.SecondaryFace is not null || edge.PrimaryCurve2D is null)
                        return false;
                }
                // The rebuild uses pairTolerance, and exactly two loops are required; one loop or
                // three loops means the lobe is not a clean point attachment.
                if (!RalveLin.GeoObject.BRepWireBuilder2D.TryBuildFaceLoops(owner, owner.AllEdges, pairTolerance, out List<RalveLin.GeoObject.BRepWire2DLoop> rebuilt, out RalveLin.GeoObject.BRepFaceLoopValidationReport report) || rebuilt.Count != 2)
                {
                    assembly.trace?.Invoke($"known closed-face planar point-lobe loop rebuild failed: {report?.ToString() ?? "report=null"}");
                    return false;
                }
                RalveLin.GeoObject.BRepWire2DLoop? lobe = null, retained = null;
                // A loop whose edge set equals the removed set becomes the lobe and any other
                // becomes retained; if neither loop matches, lobe stays null and the method
                // rejects.
                for (int i = 0; i < rebuilt.Count; i++)
                {
                    RalveLin.GeoObject.BRepWire2DLoop loop = rebuilt[i];
                    HashSet<Edge> loopEdges = new(loop.Edges);
                    if (loopEdges.Count == removedSet.Count && loopEdges.SetEquals(removedSet))
                        lobe = loop;
                    else
                        retained = loop;
                }
                if (lobe is null || retained is null)
                    return false;
                HashSet<Edge> retainedSet = new(retained.Edges);
                // Retained and removed must partition the original outline. Example: a 7-edge
                // outline with 3 removed edges must leave exactly the other 4 in the retained
                // loop, with none shared.
                if (retainedSet.Overlaps(removedSet) || retainedSet.Count + removedSet.Count != originalSet.Count || !originalSet.SetEquals(retainedSet.Concat(removedSet)))
                    return false;
                // Every retained edge that still lacks a second face must pass gti before the
                // outline is rewritten.
                foreach (Edge candidate in retained.Edges)
                {
                    if (candidate.SecondaryFace is null && !gti(candidate))
                        return false;
                }

                // The removed component must lie outside the retained cycle
                // and the retained cycle outside the removed component.
                try
                {
                    // Each Border is built from a loop's 2D curves. One interior point from each
                    // is tested against the other, so neither loop may contain the other; a lobe
                    // inside the retained loop would be a hole, not a point lobe. Any exception
                    // from Border counts as rejection.
                    Shapes.Border innerBorder = new(lobe.Curves), outerBorder = new(retained.Curves);
                    Shapes.Border.Position innerVersusOuter = outerBorder.GetPosition(innerBorder.SomeInnerPoint);
                    Shapes.Border.Position outerVersusInner = innerBorder.GetPosition(outerBorder.SomeInnerPoint);
                    if (innerVersusOuter != Shapes.Border.Position.Outside ||
                        outerVersusInner != Shapes.Border.Position.Outside)
                        return false;
                }
                catch
                {
                    return false;
                }

                // Collects distinct positions of lobe vertices that are also, by reference,
                // endpoints of retained edges. Example: a triangle lobe touching the outline at V
                // adds V's position from both lobe edges, but the duplicate check keeps the count
                // at 1, which is required.
                List<GeoPoint> lobeVertices = new();
                foreach (Edge edge in lobe.Edges)
                {
                    Vertex?[] endpoints = { edge.Vertex1, edge.Vertex2 };
                    foreach (Vertex? endpoint in endpoints)
                    {
                        if (endpoint is null)
                            return false;
                        bool onRetained = retained.Edges.Any(other => ReferenceEquals(other.Vertex1, endpoint) || ReferenceEquals(other.Vertex2, endpoint));
                        if (onRetained && !lobeVertices.Any(position => position == endpoint.Position))
                            lobeVertices.Add(endpoint.Position);
                    }
                }
                if (lobeVertices.Count != 1)
                    return false;

                // Both areas must be finite and above zeroArea, a squared length tolerance, and
                // the lobe must be under a tenth of the retained area. Example: retainedArea 50
                // allows a lobe up to, but not including, 5.
                double lobeArea = lobe.AbsoluteArea;
                double retainedArea = retained.AbsoluteArea;
                double zeroArea = Math.Max(assembly.endpointTolerance * assembly.endpointTolerance, Precision.eps * Precision.eps * 1.0e6);
                if (!double.IsFinite(lobeArea) || !double.IsFinite(retainedArea) || lobeArea <= zeroArea || retainedArea <= zeroArea || lobeArea >= retainedArea * 0.1)
                    return false;

                // The removed curves must lie on the plane within a bounded region.
                BoundingCube spatialBounds = BoundingCube.EmptyBoundingCube;
                // Each removed 3D curve is sampled at nine parameters 0, 0.125, …, 1. Every sample
                // must lie within surfaceTolerance of the plane, and all samples feed the bounding
                // box.
                double surfaceTolerance = Math.Max(assembly.endpointTolerance, Precision.eps * 1000.0);
                foreach (Edge edge in component)
                {
                    RalveLin.GeoObject.ICurve spatialCurve = edge.Curve3D!;
                    for (int sample = 0; sample <= 8; sample++)
                    {
                        GeoPoint point = spatialCurve.PointAt(sample / 8.0);
                        if (owner.Surface.GetDistance(point) > surfaceTolerance)
                            return false;
                        spatialBounds.MinMax(point);
                    }
                }
                // Limits how large a piece may be discarded. Example: radius 2 and
                // endpointTolerance 1e-4 give max(8, 0.01) = 8, so a sampled box with Size above 8
                // is rejected.
                double maximumRepairMagnitude = Math.Max(Math.Abs(assembly.radius) * 4.0, assembly.endpointTolerance * 100.0);
                if (spatialBounds.IsEmpty || spatialBounds.Size > maximumRepairMagnitude)
                    return false;

                // Snapshot before mutation and restore unless the final closed-face
                // report is valid.
                try
                {
                    // The snapshot holds the surface, a copy of the outline, hole arrays (none
                    // here, since HoleCount was checked to be zero), cloned pcurves, forward flags
                    // and both vertices of each removed edge.
                    state.originalSurface = owner.Surface;
                    state.savedOutline = originalOutline.ToArray();
                    state.savedHoles = new Edge[owner.HoleCount][];
                    for (int i = 0; i < owner.HoleCount; i++)
                        state.savedHoles[i] = owner.HoleEdges(i).ToArray();
                    state.savedCurves = component.Select(edge => edge.PrimaryCurve2D!.Clone()).ToArray();
                    state.savedForward = component.Select(edge => edge.Forward(owner)).ToArray();
                    state.savedVertex1 = component.Select(edge => edge.Vertex1!).ToArray();
                    state.savedVertex2 = component.Select(edge => edge.Vertex2!).ToArray();
                }
                catch (Exception exception)
                {
                    assembly.trace?.Invoke($"known closed-face planar point-lobe snapshot exception={exception.GetType().Name}: {exception.Message}");
                    return false;
                }
                try
                {
                    // Edges are disconnected before Set so that the owner's new outline, built
                    // from the retained edges only, no longer references them. Clearing vertices
                    // and forcing an area recalculation makes the following area reading reflect
                    // the new outline.
                    foreach (Edge edge in component)
                        edge.DisconnectFromFace(owner);
                    owner.Set(owner.Surface, retained.Edges, null, false, true);
                    owner.ClearVertices();
                    owner.ForceAreaRecalc();
                    double ownerArea = Math.Abs(owner.Area.Area);
                    // Accepts only when strict loop validation and CheckConsistency pass and the
                    // new face area matches the retained loop's area. Example: retainedArea 50
                    // allows a difference up to max(zeroArea, 5e-7).
                    if (!RalveLin.GeoObject.BRepDiagnostics.ValidateFaceLoopsStrict(owner, assembly.endpointTolerance, out string? ownerReport) ||
                        !owner.CheckConsistency() || !double.IsFinite(ownerArea) ||
                        Math.Abs(ownerArea - retainedArea) > Math.Max(zeroArea, retainedArea * 1.0e-8))
                    {
                        assembly.trace?.Invoke($"known closed-face planar point-lobe normalization invalid: {ownerReport}");
                        state.RestoreLobeSnapshot();
                        return false;
                    }
                    // ownerFaceIndex is -1 when owner is not in the faces array.
                    assembly.trace?.Invoke($"known closed-face planar point-lobe removed edges={component.Length} lobeArea={lobeArea:G17} retainedArea={retainedArea:G17} ownerFaceIndex={Array.IndexOf(faces, owner)}");
                    return true;
                }
                catch (Exception exception)
                {
                    // Any exception during mutation triggers a restore. An exception thrown by the
                    // restore itself is only traced, so the caller always receives false rather
                    // than an exception.
                    assembly.trace?.Invoke($"known closed-face planar point-lobe exception={exception.GetType().Name}: {exception.Message}");
                    try { state.RestoreLobeSnapshot(); }
                    catch (Exception restoreException) { assembly.trace?.Invoke($"known closed-face planar point-lobe restore exception={restoreException.GetType().Name}: {restoreException.Message}"); }
                    return false;
                }
            }

            /// <summary>
            /// True when the edge at index pairs with at least one other open edge according to
            /// TryMeasureEdgePairDeviation; the measured deviation is discarded.
            /// </summary>
            internal bool HasMatchingOpenEdge(int index)
            {
                for (int other = 0; other < open.Count; other++)
                {
                    if (other == index)
                        continue;
                    if (TryMeasureEdgePairDeviation(open[index].Item2, open[other].Item2, out _))
                        return true;
                }
                return false;
            }

            /// <summary>
            /// Takes the smallest of the four endpoint-to-endpoint distances (the | operator), so
            /// either end of one edge may meet either end of the other. Any missing edge or vertex
            /// gives false.
            /// </summary>
            internal bool EdgesTouch(Edge first, Edge second)
            {
                if (first?.Vertex1 is null || first.Vertex2 is null || second?.Vertex1 is null || second.Vertex2 is null)
                    return false;
                double d = Math.Min(
                    Math.Min(first.Vertex1.Position | second.Vertex1.Position, first.Vertex1.Position | second.Vertex2.Position),
                    Math.Min(first.Vertex2.Position | second.Vertex1.Position, first.Vertex2.Position | second.Vertex2.Position));
                return d <= pairTolerance;
            }

            /// <summary>
            /// Greedily orders open-edge indices into a closed chain. It starts with component[0]
            /// in its stored direction and then repeatedly takes the remaining edge with an
            /// endpoint nearest the current end. reversed[i] is true when that edge attaches by
            /// Vertex2, making its Vertex1 the new end. Example: A(0→1), B(2→1), C(2→0) yields [A,
            /// B, C] with [false, true, false] and closes at 0. An edge with missing vertices is
            /// never picked, so it stays in remaining and the method returns false.
            /// </summary>
            internal bool TryOrderChain(List<int> component, out List<int> ordered, out List<bool> reversed)
            {
                ordered = new List<int>();
                reversed = new List<bool>();
                if (component == null || component.Count < 3)
                    return false;
                HashSet<int> remaining = new HashSet<int>(component);
                int start = component[0];
                var startEdge = open[start].Item2;
                if (startEdge == null || startEdge.Vertex1 == null || startEdge.Vertex2 == null)
                    return false;
                GeoPoint startPoint = startEdge.Vertex1.Position, end = startEdge.Vertex2.Position;
                ordered.Add(start);
                reversed.Add(false);
                remaining.Remove(start);
                while (remaining.Count > 0)
                {
                    int bestIndex = -1;
                    bool bestReversed = false;
                    double bestGap = double.MaxValue;
                    foreach (int candidate in remaining)
                    {
                        Edge candidateEdge = open[candidate].Item2;
                        if (candidateEdge == null || candidateEdge.Vertex1 == null || candidateEdge.Vertex2 == null)
                            continue;
                        double forward = end | candidateEdge.Vertex1.Position;
                        double backward = end | candidateEdge.Vertex2.Position;
                        double localGap = Math.Min(forward, backward);
                        if (localGap < bestGap)
                        {
                            bestGap = localGap;
                            bestIndex = candidate;
                            bestReversed = backward < forward;
                        }
                    }
                    // A gap larger than pairTolerance at any step breaks the chain, and the whole
                    // ordering fails.
                    if (bestIndex < 0 || bestGap > pairTolerance)
                        return false;
                    var next = open[bestIndex].Item2;
                    end = bestReversed ? next.Vertex1.Position : next.Vertex2.Position;
                    ordered.Add(bestIndex);
                    reversed.Add(bestReversed);
                    remaining.Remove(bestIndex);
                }
                // The chain must close back onto the start edge's Vertex1 within pairTolerance.
                return (end | startPoint) <= pairTolerance;
            }

            internal RalveLin.GeoObject.Face OwnerOf(int index)
            {
                return open[index].Item1;
            }

            internal IEnumerable<GeoPoint> EndpointsOf(int index)
            {
                // Returns Vertex1 then Vertex2 positions in the edge's own order, not in the
                // face's traversal order.
                return new[] { open[index].Item2.Vertex1.Position, open[index].Item2.Vertex2.Position };
            }
            internal RalveLin.GeoObject.Face OpenEdgeFace(int index) => open[index].Item1;

            /// <summary>
            /// Returns -1 when owner is null or not in faces.
            /// </summary>
            internal int FaceIndexOf(RalveLin.GeoObject.Face? owner) => Array.IndexOf(faces, owner);

            internal IEnumerable<GeoPoint> OpenEdgeEndpoints(int index) => new[] { open[index].Item2.Vertex1.Position, open[index].Item2.Vertex2.Position };

            /// <summary>
            /// Samples 17 points at parameters i/16 on the 3D curve. Each is compared with the
            /// boundary pcurve mapped through the face surface at the same parameter, and also at
            /// the mirrored parameter. Keeping the smaller of the two maximum distances makes the
            /// test independent of direction. Points are paired by equal normalized parameter, so
            /// two coincident curves with very different parameter spacing can still report a large
            /// residual. A match needs a residual within twice pairTolerance; any exception returns
            /// false with residual left at double.MaxValue.
            /// </summary>
            internal bool CurveMatchesBoundary(RalveLin.GeoObject.ICurve spatialCurve, Edge boundary, RalveLin.GeoObject.Face? boundaryFace, out double residual)
            {
                residual = double.MaxValue;
                if (spatialCurve is null || boundaryFace?.Surface is null)
                    return false;
                RalveLin.Curve2D.ICurve2D? curve2D = boundary.Curve2D(boundaryFace);
                if (curve2D is null)
                    return false;
                double directResidual = 0.0;
                double reverseResidual = 0.0;
                try
                {
                    const int sampleCount = 16;
                    for (int i = 0; i <= sampleCount; i++)
                    {
                        double position = i / (double)sampleCount;
                        GeoPoint spatialPoint = spatialCurve.PointAt(position);
                        GeoPoint directPoint = boundaryFace.Surface.PointAt(curve2D.PointAt(position));
                        GeoPoint reversedPoint = boundaryFace.Surface.PointAt(curve2D.PointAt(1.0 - position));
                        directResidual = Math.Max(directResidual, spatialPoint | directPoint);
                        reverseResidual = Math.Max(reverseResidual, spatialPoint | reversedPoint);
                    }
                }
                catch
                {
                    return false;
                }
                residual = Math.Min(directResidual, reverseResidual);
                return double.IsFinite(residual) && residual <= pairTolerance * 2.0;
            }

            /// <summary>
            /// Walks consecutive edges cyclically, including last to first, in face orientation. An
            /// end vertex and the next start vertex are merged when they are different objects
            /// within pairTolerance.
            /// </summary>
            internal void MergeLoopVertices(RalveLin.GeoObject.Face face, Edge[] loop)
            {
                if (face is null || loop is null)
                    return;
                for (int i = 0; i < loop.Length; i++)
                {
                    Edge edge = loop[i];
                    Edge next = loop[(i + 1) % loop.Length];
                    Vertex? end = edge?.EndVertex(face);
                    Vertex? start = next?.StartVertex(face);
                    if (end != null && start != null && !ReferenceEquals(end, start) && (end.Position | start.Position) <= pairTolerance)
                        end.MergeWith(start);
                }
            }

            /// <summary>
            /// First gives gvg a chance to restore each edge's boundary and traces when it reports
            /// a change. It then maps the pcurve's start and end through the surface and compares
            /// them with the face-oriented start and end vertices, both as given and swapped. Only
            /// when the swapped sum is strictly smaller is a reversed clone written back, with the
            /// unchanged forward flag, into the primary or secondary slot. Example: direct 2.0
            /// against reverse 0.0 reverses the pcurve. Exceptions skip just that edge.
            /// </summary>
            internal void NormalizeLoopPCurveDirections(RalveLin.GeoObject.Face face, Edge[] loop)
            {
                BRepOperation.abv boundaryScope = new BRepOperation.abv();
                boundaryScope.sewingScope = this;
                boundaryScope.face = face;
                if (face?.Surface is null || loop is null)
                    return;
                for (int i = 0; i < loop.Length; i++)
                {
                    Edge edge = loop[i];
                    if (boundaryScope.gvg(edge, out double originalResidual))
                        assembly.trace?.Invoke($"known closed-face generated unit domain boundary restored edge={edge.GetHashCode()} residual={originalResidual:G17}");
                    RalveLin.Curve2D.ICurve2D? curve2D = edge?.Curve2D(face)?.Clone();
                    Vertex? start = edge?.StartVertex(face);
                    Vertex? end = edge?.EndVertex(face);
                    if (curve2D == null || start == null || end == null)
                        continue;
                    try
                    {
                        GeoPoint startPoint = face.Surface.PointAt(curve2D.StartPoint);
                        GeoPoint endPoint = face.Surface.PointAt(curve2D.EndPoint);
                        double directResidual = startPoint | start.Position;
                        directResidual += endPoint | end.Position;
                        double reverseResidual = startPoint | end.Position;
                        reverseResidual += endPoint | start.Position;
                        if (!double.IsFinite(directResidual) || !double.IsFinite(reverseResidual) || reverseResidual >= directResidual)
                            continue;
                        curve2D.Reverse();
                        bool forward = edge!.Forward(face);
                        if (ReferenceEquals(edge.PrimaryFace, face))
                            edge.SetPrimary(face, curve2D, forward);
                        else if (ReferenceEquals(edge.SecondaryFace, face))
                            edge.SetSecondary(face, curve2D, forward);
                        else
                            continue;
                        assembly.trace?.Invoke($"known closed-face final pcurve direction normalized face={face.Surface?.GetType().Name ?? "null"} edge={edge.GetHashCode()} direct={directResidual:G17} reverse={reverseResidual:G17} forward={forward}");
                    }
                    catch
                    {
                    }
                }
            }

            /// <summary>
            /// Splits a hole-free cylindrical face whose outline crosses itself into the original
            /// face plus one new face. A crossing already present as a repeated vertex is handled
            /// first. Otherwise the first interior intersection between the pcurves of two
            /// non-adjacent outline edges is located, both edges are split there at one shared new
            /// vertex, and the repeated-vertex split is tried again. If that still fails, two loops
            /// are built and committed with the larger one kept on the original face.
            /// </summary>
            internal bool TrySplitCylinderFace(RalveLin.GeoObject.Face cylinderFace, int cylinderFaceIndex, out RalveLin.GeoObject.Face[]? expandedFaces)
            {
                BRepOperation.CylinderCrossingSplit split = default;
                split.cylinderFace = cylinderFace;
                split.cylinderFaceIndex = cylinderFaceIndex;
                expandedFaces = null;
                if (!(cylinderFace?.Surface is RalveLin.GeoObject.CylindricalSurface) || cylinderFace.HoleCount != 0)
                    return false;
                Edge[] outline = cylinderFace.OutlineEdges;
                if (outline is null || outline.Length < 4)
                    return false;
                // A figure-eight whose crossing is already represented by a
                // repeated vertex is tried first.
                if (TrySplitFigureEight(out expandedFaces, ref split))
                    return true;
                int firstEdgeIndex = -1, secondEdgeIndex = -1;
                split.crossingUv = GeoPoint2D.Origin;
                double firstParameter = double.NaN, secondParameter = double.NaN;
                // The search stops at the first qualifying crossing, so which crossing is split
                // depends on outline order.
                for (int first = 0; first < outline.Length && firstEdgeIndex < 0; first++)
                {
                    RalveLin.Curve2D.ICurve2D? firstCurve = outline[first]?.Curve2D(cylinderFace);
                    if (firstCurve is null)
                        continue;
                    for (int second = first + 1; second < outline.Length; second++)
                    {
                        // Neighbouring edges, including the wrap-around pair of first and last,
                        // meet at a shared endpoint and are skipped.
                        if (second == first + 1 || (first == 0 && second == outline.Length - 1))
                            continue;
                        RalveLin.Curve2D.ICurve2D? secondCurve = outline[second]?.Curve2D(cylinderFace);
                        if (secondCurve is null)
                            continue;
                        RalveLin.Curve2D.GeoPoint2DWithParameter[] intersections;
                        try { intersections = firstCurve.Intersect(secondCurve); }
                        catch { continue; }
                        if (intersections is null)
                            continue;
                        foreach (RalveLin.Curve2D.GeoPoint2DWithParameter candidate in intersections)
                        {
                            // Example: par1 = 0.5 qualifies, while 0.99999995 counts as the shared
                            // end of the edge.
                            if (candidate.par1 <= 1.0e-7 || candidate.par1 >= 0.9999999 || candidate.par2 <= 1.0e-7 || candidate.par2 >= 0.9999999)
                                continue; // shared endpoints, not an interior split
                            firstEdgeIndex = first;
                            secondEdgeIndex = second;
                            split.crossingUv = candidate.p;
                            firstParameter = candidate.par1;
                            secondParameter = candidate.par2;
                            break;
                        }
                        if (firstEdgeIndex >= 0)
                            break;
                    }
                }
                if (firstEdgeIndex < 0 || outline[firstEdgeIndex]?.Curve3D is null || outline[secondEdgeIndex]?.Curve3D is null)
                    return false;
                try { split.surfacePoint = cylinderFace.Surface.PointAt(split.crossingUv); }
                catch { return false; }
                // The uv crossing is mapped to 3D and projected onto both edges' 3D curves,
                // because Split needs 3D curve parameters rather than the pcurve parameters found
                // above.
                if (!TryProjectOnBoundary(outline[firstEdgeIndex].Curve3D!, split.surfacePoint, out double firstCurveParameter, out GeoPoint firstClosest) ||
                    !TryProjectOnBoundary(outline[secondEdgeIndex].Curve3D!, split.surfacePoint, out double secondCurveParameter, out GeoPoint secondClosest))
                {
                    assembly.trace?.Invoke($"known closed-face cylinder shared split could not locate both 3d parameters faceIndex={cylinderFaceIndex}");
                    return false;
                }
                // Example: radius 10 gives max(eps·1e3, 1e-7) as the tolerance that Split
                // receives.
                double sharedTolerance = Math.Max(Precision.eps * 1.0e3, Math.Abs(assembly.radius) * 1.0e-8);
                double firstResidual = firstClosest | split.surfacePoint, secondResidual = secondClosest | split.surfacePoint;
                double separation = firstClosest | secondClosest;
                // Both projections must land within pairTolerance of the surface point and of each
                // other, at interior 3D parameters. Otherwise the crossing seen in uv has no
                // matching 3D crossing.
                if (separation > pairTolerance || firstResidual > pairTolerance || secondResidual > pairTolerance || firstCurveParameter <= 1.0e-7 || firstCurveParameter >= 0.9999999 || secondCurveParameter <= 1.0e-7 || secondCurveParameter >= 0.9999999)
                {
                    assembly.trace?.Invoke($"known closed-face cylinder shared split rejected faceIndex={cylinderFaceIndex} firstResidual={firstResidual:G17} secondResidual={secondResidual:G17} separation={separation:G17}");
                    return false;
                }
                // One Vertex object is passed to both splits, so afterwards the outline meets
                // itself at a single shared vertex.
                split.crossingVertex = new Vertex(split.surfacePoint);
                BRepOperation.PlaceCrossingVertexOnFaces(outline[firstEdgeIndex]!, firstCurveParameter, firstParameter, ref split);
                BRepOperation.PlaceCrossingVertexOnFaces(outline[secondEdgeIndex]!, secondCurveParameter, secondParameter, ref split);
                Edge[] firstSplit = outline[firstEdgeIndex]!.Split(new SortedList<double, Vertex> { { firstCurveParameter, split.crossingVertex } }, sharedTolerance);
                Edge[] secondSplit = outline[secondEdgeIndex]!.Split(new SortedList<double, Vertex> { { secondCurveParameter, split.crossingVertex } }, sharedTolerance);
                // Each split must return exactly two pieces; any other count rejects the crossing.
                if (firstSplit is null || firstSplit.Length != 2 || secondSplit is null || secondSplit.Length != 2)
                {
                    assembly.trace?.Invoke($"known closed-face cylinder shared edge split failed faceIndex={cylinderFaceIndex}");
                    return false;
                }
                // After the split the crossing exists as a repeated vertex, so the repeated-vertex
                // route is tried on the re-read outline before building loops directly.
                if (TrySplitFigureEight(out expandedFaces, ref split))
                    return true;
                bool loopResult = RalveLin.GeoObject.BRepWireBuilder2D.TryBuildFaceLoops(cylinderFace, cylinderFace.OutlineEdges, assembly.endpointTolerance, out List<RalveLin.GeoObject.BRepWire2DLoop> loops, out RalveLin.GeoObject.BRepFaceLoopValidationReport loopReport);
                string normalizationReport = "not-needed";
                if (!loopResult || loops.Count != 2)
                {
                    // If the split does not yield two loops, normalize the
                    // periodic boundary pcurves and rebuild the loops.
                    cylinderFace.IxviToNormalizePeriodicBoundaryPCurves(pairTolerance, out normalizationReport);
                    loopResult = RalveLin.GeoObject.BRepWireBuilder2D.TryBuildFaceLoops(cylinderFace, cylinderFace.OutlineEdges, assembly.endpointTolerance, out loops, out loopReport);
                }
                if (!loopResult || loops.Count != 2)
                {
                    assembly.trace?.Invoke($"known closed-face cylinder shared split did not form two simple loops faceIndex={cylinderFaceIndex} periodic={normalizationReport} report={loopReport}");
                    return false;
                }
                // Loops are sorted by descending absolute area, so the larger loop stays on the
                // original face and the smaller one moves to the new face.
                loops.Sort((left, right) => right.AbsoluteArea.CompareTo(left.AbsoluteArea));
                if (!TryCommitCylinderSplit(loops[0].Edges, loops[1].Edges, "shared topology split uv=" + split.crossingUv.ToString(), false, out expandedFaces, ref split))
                    return false;
                return true;
            }

            /// <summary>
            /// Checks both candidate cycles with gpe, moves the moved edges onto a new face that
            /// carries a cloned surface and copied attributes, and sets both outlines. Both faces
            /// are then validated. On rejection the moved edges are returned and the original
            /// outline is restored. On success the faces field is left as is, and committedFaces
            /// receives a new array with the new face inserted directly after the original.
            /// </summary>
            internal bool TryCommitCylinderSplit(Edge[] retainedCandidates, Edge[] movedCandidates, string splitKind, bool allowRetainedSelfCrossing, out RalveLin.GeoObject.Face[]? committedFaces, ref BRepOperation.CylinderCrossingSplit split)
            {
                committedFaces = null;
                string? retainedReport = null;
                string? otherReport = null;
                Edge[]? retained = null;
                Edge[]? moved = null;
                bool retainedValid = assembly.gpe(retainedCandidates, out retained, out retainedReport, ref split);
                if (!retainedValid && allowRetainedSelfCrossing)
                {
                    // In the figure-eight case the retained cycle may still
                    // cross itself; it is accepted when closed and split again
                    // afterwards.
                    retained = retainedCandidates == null ? null : retainedCandidates.ToArray();
                    // The fallback needs at least three edges. Each edge's end must meet the next
                    // edge's start, cyclically, either as the same vertex or within pairTolerance.
                    bool closedCandidateCycle = retained != null && retained.Length >= 3;
                    for (int i = 0; closedCandidateCycle && i < retained!.Length; i++)
                    {
                        Edge? first = retained[i];
                        Edge? second = retained[(i + 1) % retained.Length];
                        Vertex? firstEnd = first?.EndVertex(split.cylinderFace);
                        Vertex? secondStart = second?.StartVertex(split.cylinderFace);
                        closedCandidateCycle = firstEnd != null && secondStart != null && (ReferenceEquals(firstEnd, secondStart) || (firstEnd.Position | secondStart.Position) <= pairTolerance);
                    }
                    retainedValid = closedCandidateCycle;
                    if (closedCandidateCycle)
                        retainedReport = "closed inherited cycle awaiting recursive split";
                }
                // Both cycles must be valid and must share no edge, since an edge cannot belong to
                // both faces' outlines.
                if (!retainedValid || !assembly.gpe(movedCandidates, out moved, out otherReport, ref split) || retained!.Intersect(moved).Any())
                {
                    assembly.trace?.Invoke($"known closed-face cylinder {splitKind} produced invalid loop ownership faceIndex={split.cylinderFaceIndex} retained={retainedReport} moved={otherReport}");
                    return false;
                }
                // The orientation flag, the outline and the surface are captured before any Set so
                // that a rejection can restore them.
                bool wasOriented = split.cylinderFace.OrientedOutward;
                Edge[] savedOutline = split.cylinderFace.OutlineEdges.ToArray();
                RalveLin.GeoObject.ISurface retainedSurface = split.cylinderFace.Surface;
                RalveLin.GeoObject.ISurface movedSurface = retainedSurface.Clone();
                RalveLin.GeoObject.Face importedFace = RalveLin.GeoObject.Face.Construct();
                importedFace.CopyAttributes(split.cylinderFace);
                // Each moved edge gets a clone of its pcurve on the cylinder face, remapped onto
                // the new face while its 3D curve is kept. On a failed remap only the first i
                // edges are moved back. Example: failure at i = 2 moves back edges 0 and 1.
                for (int i = 0; i < moved.Length; i++)
                {
                    Edge edge = moved[i];
                    RalveLin.Curve2D.ICurve2D? movedCurve = edge.Curve2D(split.cylinderFace)?.Clone();
                    bool movedForward = edge.Forward(split.cylinderFace);
                    if (movedCurve is null || !edge.RemapFacePreservingCurve3D(split.cylinderFace, importedFace, movedCurve, movedForward))
                    {
                        assembly.trace?.Invoke($"known closed-face cylinder {splitKind} remap failed faceIndex={split.cylinderFaceIndex}");
                        RemapMovedEdgesBack(moved, i, importedFace, split.cylinderFace);
                        return false;
                    }
                }
                split.cylinderFace.Set(retainedSurface, retained, Array.Empty<Edge[]>(), false, true);
                // The orientation flag is reassigned after each Set so that both faces carry the
                // original value.
                split.cylinderFace.OrientedOutward = wasOriented;
                importedFace.Set(movedSurface, moved, Array.Empty<Edge[]>(), false, true);
                importedFace.OrientedOutward = wasOriented;
                bool retainedReportValid = RalveLin.GeoObject.BRepDiagnostics.ValidateFaceLoopsStrict(split.cylinderFace, assembly.endpointTolerance, out string? retainedFaceReport);
                bool movedReportValid = RalveLin.GeoObject.BRepDiagnostics.ValidateFaceLoopsStrict(importedFace, assembly.endpointTolerance, out string? movedFaceReport);
                // A retained face whose only error is an outline
                // self-intersection is accepted so that it can be split again;
                // any other retained error is rejected.
                bool retainedNeedsAnotherSplit = !retainedReportValid && retainedFaceReport is not null && retainedFaceReport.Contains("outline self-intersection", StringComparison.Ordinal) && !retainedFaceReport.Contains("ERROR open", StringComparison.Ordinal) && !retainedFaceReport.Contains("ERROR pcurve", StringComparison.Ordinal) && !retainedFaceReport.Contains("ERROR curve3d", StringComparison.Ordinal);
                // A moved face must validate fully. A retained face may fail only in the single
                // tolerated way described above.
                if (!movedReportValid || (!retainedReportValid && !retainedNeedsAnotherSplit))
                {
                    assembly.trace?.Invoke($"known closed-face cylinder {splitKind} face validation failed retained={retainedFaceReport} moved={movedFaceReport}");
                    // Rejection moves every moved edge back and then restores the saved outline
                    // and orientation on the original face.
                    RemapMovedEdgesBack(moved, moved.Length, importedFace, split.cylinderFace);
                    split.cylinderFace.Set(retainedSurface, savedOutline, Array.Empty<Edge[]>(), false, true);
                    split.cylinderFace.OrientedOutward = wasOriented;
                    return false;
                }
                List<RalveLin.GeoObject.Face> output = faces.ToList();
                // Inserting at cylinderFaceIndex + 1 shifts every later face index up by one in
                // the returned array.
                output.Insert(split.cylinderFaceIndex + 1, importedFace);
                committedFaces = output.ToArray();
                assembly.trace?.Invoke($"known closed-face cylinder {splitKind} faceIndex={split.cylinderFaceIndex} retainedEdges={retained.Length} movedEdges={moved.Length} retainedNeedsAnotherSplit={retainedNeedsAnotherSplit}");
                return true;
            }

            /// <summary>
            /// Moves the first count edges from one face back to another, each with a clone of its
            /// pcurve on the source face; the result of each remap is not checked.
            /// </summary>
            private void RemapMovedEdgesBack(Edge[] edges, int count, RalveLin.GeoObject.Face from, RalveLin.GeoObject.Face to)
            {
                for (int j = 0; j < count; j++)
                {
                    RalveLin.Curve2D.ICurve2D? curve = edges[j].Curve2D(from)?.Clone();
                    if (curve is not null)
                        edges[j].RemapFacePreservingCurve3D(from, to, curve, edges[j].Forward(from));
                }
            }

            /// <summary>
            /// Looks for two outline positions at least three edges apart whose start vertices are
            /// the same object or lie within pairTolerance, and cuts the outline there into two
            /// cycles. Example: with 8 edges, first = 1 and second = 5 give edges 1–4 and edges 5,
            /// 6, 7, 0. That is a 4–4 tie, and the first cycle is kept. The first pair that commits
            /// ends the search.
            /// </summary>
            internal bool TrySplitFigureEight(out RalveLin.GeoObject.Face[]? figureEightFaces, ref BRepOperation.CylinderCrossingSplit split)
            {
                figureEightFaces = null;
                Edge[] outline = split.cylinderFace.OutlineEdges;
                // Six edges is the minimum that gives both cycles at least three edges.
                if (outline is null || outline.Length < 6)
                    return false;
                for (int first = 0; first < outline.Length; first++)
                {
                    Vertex? vertex = outline[first]?.StartVertex(split.cylinderFace);
                    if (vertex is null)
                        continue;
                    for (int second = first + 3; second < outline.Length; second++)
                    {
                        int firstCycleLength = second - first;
                        int secondCycleLength = outline.Length - firstCycleLength;
                        if (firstCycleLength < 3 || secondCycleLength < 3)
                            continue;
                        Vertex? other = outline[second]?.StartVertex(split.cylinderFace);
                        double distance = other == null ? double.MaxValue : vertex.Position | other.Position;
                        if (other == null || (!ReferenceEquals(vertex, other) && distance > pairTolerance))
                            continue;
                        assembly.trace?.Invoke($"known closed-face cylinder repeated vertex candidate faceIndex={split.cylinderFaceIndex} first={first} second={second} distance={distance:G17}");
                        // Near-coincident vertices are merged so that both cycles close on one
                        // shared vertex object.
                        if (!ReferenceEquals(vertex, other))
                            vertex.MergeWith(other);
                        Edge[] firstCycle = outline.Skip(first).Take(firstCycleLength).ToArray();
                        // The second cycle runs from second to the end of the outline and wraps
                        // around to just before first.
                        Edge[] secondCycle = outline.Skip(second).Concat(outline.Take(first)).ToArray();
                        Edge[] retainedCandidates = firstCycle.Length >= secondCycle.Length ? firstCycle : secondCycle;
                        Edge[] movedCandidates = ReferenceEquals(retainedCandidates, firstCycle) ? secondCycle : firstCycle;
                        if (TryCommitCylinderSplit(retainedCandidates, movedCandidates, "shared-vertex figure-eight split", true, out figureEightFaces, ref split))
                            return true;
                    }
                }
                return false;
            }

            /// <summary>
            /// Only edges with a 3D curve whose pcurve on this face is one of the two
            /// ProjectedCurve kinds are considered. An edge whose deviation exceeds repairTolerance
            /// is re-projected from its 3D curve, reversed when the edge runs backward on the face,
            /// and shifted into the periodic domain. The new pcurve is stored only if its own
            /// deviation is finite and within tolerance. Example: pairTolerance 1e-9 gives
            /// tolerance 1e-6, and pairTolerance 1e-5 gives 1e-3.
            /// </summary>
            internal bool RepairProjectedPCurves(RalveLin.GeoObject.Face repairFace)
            {
                BRepOperation.CurveRepairFace faceScope = default;
                faceScope.repairFace = repairFace;
                if (repairFace?.Surface is null)
                    return false;
                bool changed = false;
                double repairTolerance = Math.Max(pairTolerance * 100.0, 1.0e-6);
                IEnumerable<Edge> repairEdges = repairFace.OutlineEdges;
                // Hole loops are appended to the outline so that every boundary edge of the face
                // is checked.
                for (int i = 0; i < repairFace.HoleCount; i++)
                    repairEdges = repairEdges.Concat(repairFace.HoleEdges(i));
                foreach (Edge repairEdge in repairEdges)
                {
                    BRepOperation.CurveRepairEdge edgeScope = default;
                    edgeScope.repairEdge = repairEdge;
                    if (repairEdge?.Curve3D is null)
                        continue;
                    RalveLin.Curve2D.ICurve2D oldCurve = repairEdge.Curve2D(repairFace);
                    if (oldCurve is not ProjectedCurve && oldCurve is not InterpolatedDualSurfaceCurve.ProjectedCurve)
                        continue;
                    BRepOperation.CurveRepairDirection directionScope = default;
                    directionScope.forward = repairEdge.Forward(repairFace);
                    double oldResidual = BRepOperation.PCurveDeviation(oldCurve, ref faceScope, ref edgeScope, ref directionScope);
                    if (oldResidual <= repairTolerance)
                        continue;
                    RalveLin.Curve2D.ICurve2D? projected;
                    try { projected = repairFace.Surface.GetProjectedCurve(repairEdge.Curve3D, pairTolerance); }
                    catch { continue; }
                    if (projected is null)
                        continue;
                    if (!directionScope.forward)
                        projected.Reverse();
                    // Failure to adjust the periodic domain is ignored; the deviation check that
                    // follows decides whether the projection is kept.
                    try { RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(repairFace.Surface, repairFace.Domain, projected); }
                    catch { }
                    double newResidual = BRepOperation.PCurveDeviation(projected, ref faceScope, ref edgeScope, ref directionScope);
                    if (!double.IsFinite(newResidual) || newResidual > repairTolerance)
                        continue;
                    // The new pcurve goes into whichever slot belongs to this face; an edge bound
                    // to neither slot is left alone.
                    if (ReferenceEquals(repairEdge.PrimaryFace, repairFace))
                        repairEdge.PrimaryCurve2D = projected;
                    else if (ReferenceEquals(repairEdge.SecondaryFace, repairFace))
                        repairEdge.SecondaryCurve2D = projected;
                    else
                        continue;
                    changed = true;
                    assembly.trace?.Invoke($"known closed-face repaired projected pcurve edge={repairEdge.GetHashCode()} oldResidual={oldResidual:G17} newResidual={newResidual:G17}");
                }
                // Vertices are cleared only when at least one pcurve changed, so the face rebuilds
                // them from the new curves.
                if (changed)
                    repairFace.ClearVertices();
                return changed;
            }
        }
    }
}
