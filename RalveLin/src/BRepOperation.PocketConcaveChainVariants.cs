/*
 * Builds fillet geometry for boolean rounding: it rounds concave pocket edge chains and creates
 * the faces of fillets that run along a boss. A closed chain of plane-to-plane edges is split at
 * its all-planar edges into open segment paths. Each segment gets a closed wedge shell, and the
 * wedges are unioned one by one into the shell being rounded. Other helpers order edge curves into
 * one closed tangent-continuous path, find the face or plane shared by an edge set, and derive
 * side-face sweep directions. The variable boss fillet lofts section arcs into one NURBS face per
 * path curve, and SynchronizeVariableFilletSideBoundariesForIxviTo then makes the fillet's
 * boundary edges match the adjoining extrusion faces.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Drawing.Drawing2D;
using System.Drawing.Printing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.AccessControl;
using System.Timers;
using RalveLin;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using MathNet.Numerics;
using MathNet.Numerics.Statistics;
using Path = RalveLin.GeoObject.Path;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns null when any reference argument is null or either void direction has zero
        /// length; otherwise it makes a single attempt through TryCandidate with the edges, path
        /// and directions as given.
        /// </summary>
        static Shell TryRebuildPocketConcaveOpenBoundaryChainVariants(Shell toRound, Face floorFace, List<Edge> orderedEdges, Path path, double radius, GeoVector primaryVoidDirection, GeoVector secondaryVoidDirection)
        {
            // Forwards the candidate edges, path and directions to
            // TryRebuildPocketConcaveOpenBoundaryChain, together with the captured shell, floor
            // face and radius.
            Shell TryCandidate(List<Edge> candidateEdges, Path candidatePath, GeoVector candidatePrimary, GeoVector candidateSecondary, bool reversed, bool flipPrimary, bool flipSecondary)
            {
                return TryRebuildPocketConcaveOpenBoundaryChain(toRound, floorFace, candidateEdges, candidatePath, radius, candidatePrimary, candidateSecondary);
            }

            if (toRound == null || floorFace == null || orderedEdges == null || path == null) return null;
            if (primaryVoidDirection.IsNullVector() || secondaryVoidDirection.IsNullVector()) return null;

            return TryCandidate(orderedEdges, path, primaryVoidDirection, secondaryVoidDirection, false, false, false);
        }

        /// <summary>
        /// Rounds a closed chain by splitting it at the edges whose two faces are both planar. Each
        /// segment runs from the midpoint of one such line, through the curves that follow it, to
        /// the midpoint of the next such line. A wedge shell built along that segment is unioned
        /// into the result. Any failing step returns null for the whole chain, and no partly
        /// rounded shell is returned.
        /// </summary>
        static Shell TryRoundPocketConcaveClosedEdgeChainBySegmentedUnion(Shell toRound, List<Edge> orderedEdges, Path path, double radius)
        {
            ICurve[] curves = path.Curves;
            // One path curve per edge is required, because path indices are used to look up edges;
            // chains of fewer than three curves are rejected.
            if (curves.Length != orderedEdges.Count || curves.Length < 3) return null;

            List<int> planeEdgeIndices = new List<int>();
            for (int i = 0; i < orderedEdges.Count; ++i) {
                var edge = orderedEdges[i];
                if (edge.PrimaryFace?.Surface is not PlaneSurface) continue;
                if (edge.SecondaryFace?.Surface is PlaneSurface) planeEdgeIndices.Add(i);
            }
            // With exactly two plane-plane edges, the modulo below gives the two segments 0→1 and
            // 1→0, which together cover the whole loop.
            if (planeEdgeIndices.Count < 2) return null;

            var result = toRound;
            List<int> segmentOrder = new List<int>();
            // Even list positions come first, then odd ones. With four plane edges the order is
            // 0,2,1,3, so the segments 0→1 and 2→3 are unioned before 1→2 and 3→0. When the count
            // is even, the first pass therefore unions segments that share no plane edge.
            for (int i = 0; i < planeEdgeIndices.Count; i += 2) segmentOrder.Add(i);
            for (int i = 1; i < planeEdgeIndices.Count; i += 2) segmentOrder.Add(i);
            for (int orderIndex = 0; orderIndex < segmentOrder.Count; ++orderIndex) {
                int firstPlaneListIndex = segmentOrder[orderIndex];
                int firstEdgeIndex = planeEdgeIndices[firstPlaneListIndex];
                // The last plane edge pairs with the first one, which closes the loop of segments.
                int secondEdgeIndex = planeEdgeIndices[(firstPlaneListIndex + 1) % planeEdgeIndices.Count];
                // Segment ends are split at their midpoints, so both end curves must be lines.
                if (curves[firstEdgeIndex] is not Line firstLine || curves[secondEdgeIndex] is not Line secondLine) {
                    return null;
                }

                List<ICurve> path3dCurves = new List<ICurve>();
                // The segment starts at the midpoint of the first line, so a neighbouring segment
                // can cover that line's other half.
                path3dCurves.Add(Line.TwoPoints(firstLine.PointAt(0.5), firstLine.EndPoint));
                int curve_index = (firstEdgeIndex + 1) % curves.Length;
                // Walks forward with wrap-around. The loop count caps the walk at one full turn of
                // the chain.
                for (int loop = 0; loop < curves.Length && curve_index != secondEdgeIndex; ++loop) {
                    path3dCurves.Add(curves[curve_index].Clone());
                    curve_index = (curve_index + 1) % curves.Length;
                }
                // Stopping before the second plane edge means the walk did not reach it within one
                // turn.
                if (curve_index != secondEdgeIndex) return null;
                path3dCurves.Add(Line.TwoPoints(secondLine.StartPoint, secondLine.PointAt(0.5)));
                // A segment must contain at least its two half-lines and cannot have more curves
                // than the whole chain.
                if (path3dCurves.Count < 2 || path3dCurves.Count > curves.Length) return null;

                var path2d = Path.Construct();
                // The segment must form a valid path and must stay open; a closed result would
                // mean the two halves met.
                if (!path2d.Set(path3dCurves.ToArray()) || path2d.IsClosed) return null;

                var firstEdge = orderedEdges[firstEdgeIndex];
                // The start direction of the segment is the direction of the first line, and it
                // orients the inward directions taken on both faces.
                var profileDirection = path2d.StartDirection;
                if (profileDirection.IsNullVector()) return null;
                profileDirection.Norm();
                var firstBoundaryMid = firstEdge.Curve3D.PointAt(0.5);
                // All four tests use the first edge's midpoint. They get the inward direction on
                // each face, confirm that the faces meet concavely at the given radius, and derive
                // the two void directions the wedge is built from.
                if (!TryGetInwardDirectionOnFace(firstEdge.PrimaryFace, firstEdge, firstBoundaryMid, profileDirection, out var primaryInward) ||
                    !TryGetInwardDirectionOnFace(firstEdge.SecondaryFace, firstEdge, firstBoundaryMid, profileDirection, out var secondaryInward) ||
                    !IsConcavePlanePlaneEdge(toRound, firstBoundaryMid, primaryInward, radius, secondaryInward, radius) ||
                    !TryGetPocketVoidDirections(toRound, firstBoundaryMid, primaryInward, radius, secondaryInward, radius, out var primaryVoidDirection, out var secondaryVoidDirection, out _)) {
                    return null;
                }

                var wedge = MakePocketFilletAddWedgeShellAlongPath(path2d, primaryVoidDirection, secondaryVoidDirection, radius);
                // Only a closed wedge (no open edges) is passed to the union.
                if (wedge == null || wedge.OpenEdges.Length != 0) return null;

                // Each union takes the previous result as input, so a failure in any later segment
                // discards the earlier unions too.
                result = TryUnionPocketWedge(result, wedge);
                if (result == null) return null;
            }

            return result;
        }

        /// <summary>
        /// Chains the edge curves greedily. It starts with the first edge's curve and repeatedly
        /// takes the first remaining curve whose start or end coincides with the current end,
        /// reversing the curve when its end matched. It works on the curves returned by Clone,
        /// which are the ones reversed and put into the path. Every joint, including the closing
        /// one, must be tangent-continuous.
        /// </summary>
        static bool TryOrderClosedSmoothCurvePathByGeometry(Edge[] edges, out Path path, bool allowPersistedLooseTangency = false)
        {
            path = null;
            if (edges == null || edges.Length == 0) return false;

            List<ICurve> remaining = new List<ICurve>();
            for (int i = 0; i < edges.Length; ++i) {
                var curve = edges[i]?.Curve3D;
                // Any edge without a 3D curve makes ordering impossible.
                if (curve == null) return false;
                remaining.Add(curve.Clone());
            }

            List<ICurve> ordered = new List<ICurve>() { remaining[0] };
            remaining.RemoveAt(0);
            while (remaining.Count > 0) {
                var current = ordered[ordered.Count - 1];
                int bestIndex = -1;
                bool bestReverse = false;
                for (int i = 0; i < remaining.Count; ++i) {
                    // For each candidate, a start match is tested before an end match, and the
                    // first candidate that matches either way wins. At a point where three curves
                    // meet, the choice depends on list order.
                    if (Precision.IsEqual(current.EndPoint, remaining[i].StartPoint)) {
                        bestIndex = i;
                        break;
                    }
                    if (Precision.IsEqual(current.EndPoint, remaining[i].EndPoint)) {
                        bestIndex = i;
                        bestReverse = true;
                        break;
                    }
                }
                // No curve continues from the current end, so there is a gap or the chain is not a
                // single loop.
                if (bestIndex < 0) return false;

                var next = remaining[bestIndex];
                remaining.RemoveAt(bestIndex);
                if (bestReverse) next.Reverse();

                var currentDirection = current.EndDirection.Normalized;
                var nextDirection = next.StartDirection.Normalized;
                bool sameDirection = Precision.SameDirection(currentDirection, nextDirection, false);
                if (!sameDirection && allowPersistedLooseTangency) {
                    // Loose mode accepts a joint whose unit tangents have a dot product of at
                    // least 0.999, which is about 2.6 degrees. A joint with a dot of 0.9995 can
                    // pass here after failing SameDirection.
                    sameDirection = currentDirection * nextDirection >= 0.999;
                }
                if (!sameDirection) return false;
                ordered.Add(next);
            }

            var startDirection = ordered[ordered.Count - 1].EndDirection.Normalized;
            var endDirection = ordered[0].StartDirection.Normalized;
            bool closedDirection = Precision.SameDirection(startDirection, endDirection, false);
            if (!closedDirection && allowPersistedLooseTangency) {
                closedDirection = startDirection * endDirection >= 0.999;
            }
            // The last curve must end at the first curve's start, and the tangent must also be
            // continuous across that closing joint.
            if (!Precision.IsEqual(ordered[ordered.Count - 1].EndPoint, ordered[0].StartPoint) || !closedDirection) {
                return false;
            }

            path = Path.Construct();
            return path.Set(ordered.ToArray()) && path.IsClosed;
        }

        /// <summary>
        /// Counts, for each face, how many of the given edges it borders. The HashSet makes an edge
        /// count once even when its primary and secondary face are the same. A face whose count
        /// equals the number of edges borders every edge. If two faces qualify, for example when
        /// all edges lie between the same two faces, either one may be returned.
        /// </summary>
        static bool TryGetCommonFace(Edge[] edges, out Face commonFace)
        {
            commonFace = null;
            if (edges == null || edges.Length == 0) return false;

            Dictionary<Face, int> faceCounts = new Dictionary<Face, int>();
            for (int i = 0; i < edges.Length; ++i) {
                var edge = edges[i];
                // Edges with only one face (open edges) make the search fail.
                if (edge?.PrimaryFace == null || edge.SecondaryFace == null) return false;
                HashSet<Face> edgeFaces = new HashSet<Face>() { edge.PrimaryFace, edge.SecondaryFace };
                foreach (var face in edgeFaces) {
                    if (!faceCounts.TryGetValue(face, out int count)) count = 0;
                    faceCounts[face] = count + 1;
                }
            }

            foreach (var pair in faceCounts)
            {
                if (pair.Value != edges.Length) continue;
                commonFace = pair.Key;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Puts the same-domain union marker into the face's user data. A null face or null user
        /// data is ignored, and any exception from the store is swallowed, so marking never throws.
        /// </summary>
        static void IxviToMarkPlanarSameDomainUnionFace(Face face)
        {
            if (face == null || face.UserData == null) return;
            try {
                face.UserData[IxviToBRepPlanarSameDomainUnionKey] = true;
            } catch {
            }
        }

        /// <summary>
        /// Tests for the marker with ContainsData and falls back to Contains only when ContainsData
        /// throws. A false answer from ContainsData is returned as is. If both calls throw, the
        /// result is false.
        /// </summary>
        static bool IxviToIsPlanarSameDomainUnionFace(Face face)
        {
            if (face == null || face.UserData == null) return false;
            try {
                return face.UserData.ContainsData(IxviToBRepPlanarSameDomainUnionKey);
            } catch {
            }
            try {
                return face.UserData.Contains(IxviToBRepPlanarSameDomainUnionKey);
            } catch {
            }
            return false;
        }

        /// <summary>
        /// Works like TryGetCommonFace, but only planar faces are counted. An edge with one planar
        /// face still counts toward that face, while an edge with no planar face fails the search.
        /// It returns the shared face and its PlaneSurface.
        /// </summary>
        static bool TryGetCommonPlanarFace(Edge[] edges, out Face planeFace, out PlaneSurface planeSurface)
        {
            planeFace = null;
            planeSurface = null;
            if (edges == null || edges.Length == 0) return false;

            Dictionary<Face, int> faceCounts = new Dictionary<Face, int>();
            for (int i = 0; i < edges.Length; ++i) {
                var edge = edges[i];
                if (edge == null) return false;

                HashSet<Face> edgeFaces = new HashSet<Face>();
                if (edge.PrimaryFace?.Surface is PlaneSurface) edgeFaces.Add(edge.PrimaryFace);
                if (edge.SecondaryFace?.Surface is PlaneSurface) edgeFaces.Add(edge.SecondaryFace);
                if (edgeFaces.Count == 0) return false;

                foreach (var face in edgeFaces) {
                    if (!faceCounts.TryGetValue(face, out int count)) count = 0;
                    faceCounts[face] = count + 1;
                }
            }

            foreach (var pair in faceCounts)
            {
                if (pair.Value != edges.Length) continue;
                planeFace = pair.Key;
                planeSurface = planeFace.Surface as PlaneSurface;
                return planeSurface != null;
            }

            return false;
        }

        /// <summary>
        /// Only a linear extrusion surface gives a direction, and that direction is normalized. Any
        /// other surface, or a zero-length extrusion direction, returns false with the null vector.
        /// </summary>
        static bool TryGetSideFaceLinearDirection(Face sideFace, out GeoVector direction)
        {
            direction = GeoVector.NullVector;
            if (sideFace == null || sideFace.Surface == null) return false;

            if (sideFace.Surface is SurfaceOfLinearExtrusion extrusion) {
                direction = extrusion.Direction;
            }

            if (direction.IsNullVector()) return false;
            direction.Norm();
            return true;
        }

        /// <summary>
        /// Tries the edge-aware overload first, which handles extrusion, ruled and swept faces. For
        /// a planar side face it uses the edge tangent at the edge midpoint crossed with the plane
        /// normal. That vector lies in the plane and is perpendicular to the edge, and its sign
        /// follows the edge and normal orientation. A cylinder gives its axis direction.
        /// </summary>
        static bool TryGetTopBossSideFaceLinearDirection(Edge boundaryEdge, Face sideFace, out GeoVector direction)
        {
            if (TryGetSideFaceLinearDirection(boundaryEdge, sideFace, out direction)) return true;

            direction = GeoVector.NullVector;

            if (sideFace?.Surface is PlaneSurface planeSurface) {
                if (boundaryEdge?.Curve3D != null) {
                    var planeTangent = boundaryEdge.Curve3D.DirectionAt(0.5);
                    var planeNormal = planeSurface.Plane.Normal;
                    if (!planeTangent.IsNullVector() && !planeNormal.IsNullVector()) {
                        planeTangent.Norm();
                        planeNormal.Norm();
                        direction = planeTangent ^ planeNormal;
                        if (!direction.IsNullVector()) {
                            direction.Norm();
                            return true;
                        }
                    }
                }
                // Clears any partial value before the cylinder test. A planar face that fails here
                // can never match the cylinder test, so it returns false.
                direction = GeoVector.NullVector;
            }

            if (sideFace?.Surface is ICylinder cylinder) {
                direction = cylinder.Axis.Direction;
                if (direction.IsNullVector()) return false;
                direction.Norm();
                return true;
            }

            return false;
        }

        /// <summary>
        /// True for faces on a ruled surface or a general swept curve, which the edge-aware
        /// direction lookup samples.
        /// </summary>
        static bool IsRuledOrGeneralSweptFaceForIxviTo(Face face)
        {
            return face?.Surface is RuledSurface || face?.Surface is GeneralSweptCurve;
        }

        static bool ContainsRuledOrGeneralSweptFaceForIxviTo(Shell shell)
        {
            if (shell == null) return false;

            foreach (var face in shell.Faces) {
                if (IsRuledOrGeneralSweptFaceForIxviTo(face)) return true;
            }

            return false;
        }

        /// <summary>
        /// Extrusion faces are handled by the face-only overload. For ruled or general swept faces
        /// it samples the edge at 0.25, 0.5 and 0.75, projects each point to the surface and takes
        /// the V-direction there. All samples must be parallel within an absolute dot product of
        /// 0.9999, about 0.8 degrees. The returned direction is the first sample's normalized
        /// V-direction.
        /// </summary>
        static bool TryGetSideFaceLinearDirection(Edge boundaryEdge, Face sideFace, out GeoVector direction)
        {
            direction = GeoVector.NullVector;
            if (TryGetSideFaceLinearDirection(sideFace, out direction)) return true;
            if (boundaryEdge?.Curve3D == null || sideFace?.Surface == null) return false;
            if (!(sideFace.Surface is RuledSurface) && !(sideFace.Surface is GeneralSweptCurve)) return false;

            var candidate = GeoVector.NullVector;
            bool candidateSet = false;
            var samples = new[] { 0.25, 0.5, 0.75 };
            for (int i = 0; i < samples.Length; ++i) {
                var point3d = boundaryEdge.Curve3D.PointAt(samples[i]);
                var point2d = sideFace.Surface.PositionOf(point3d);
                var parallel = sideFace.Surface.VDirection(point2d);
                if (parallel.IsNullVector()) return false;
                // V-directions at points whose v parameter exceeds 0.5 are negated. Because the
                // check below uses the absolute dot, samples that point opposite ways still count
                // as parallel.
                if (point2d.y > 0.5) parallel = -parallel;
                if (parallel.IsNullVector()) return false;
                parallel.Norm();
                if (!candidateSet) {
                    candidate = parallel;
                    candidateSet = true;
                    continue;
                }
                var dot = candidate * parallel;
                if (Math.Abs(dot) < 0.9999) return false;
                if (dot < 0 ) parallel = -parallel;
            }

            if (!candidateSet || candidate.IsNullVector()) return false;
            candidate.Norm();
            direction = candidate;
            return true;
        }

        /// <summary>
        /// Adds one side face's direction to a shared axis. A face without a direction leaves the
        /// axis unchanged and returns true. The first direction found sets the axis. Every later
        /// direction must be parallel to it within an absolute dot of 0.99999, about 0.26 degrees,
        /// and opposite directions are accepted. The edge-aware lookup is used only when a boundary
        /// edge is given.
        /// </summary>
        static bool TryMergeSideFaceDirection(Face sideFace, ref GeoVector extrusionAxis, ref bool extrusionAxisSet, Edge boundaryEdge = null)
        {
            bool hasDirection = boundaryEdge == null
                ? TryGetSideFaceLinearDirection(sideFace, out var direction)
                : TryGetSideFaceLinearDirection(boundaryEdge, sideFace, out direction);
            if (!hasDirection) return true;
            if (!extrusionAxisSet) {
                extrusionAxis = direction;
                extrusionAxisSet = true;
                return true;
            }

            // Side faces from Sweep may have inconsistent normal/parallel orientation on each side.
            // Only different directions are invalid.
            var dot = extrusionAxis * direction;
            if (Math.Abs(dot) < 0.99999) return false;
            if (dot < 0.0) direction = -direction;
            return true;
        }

        /// <summary>
        /// Forwards to the six-output overload and drops the floor boundary edges and the wall
        /// boundary curves.
        /// </summary>
        static bool AddBossFilletFacesAlongPath(List<Face> faces, RalveLin.GeoObject.Path path,
                                                GeoVector floorOutwardDirection, GeoVector bossDirection,
                                                double radius, Plane floorPlane,
                                                out List<RalveLin.GeoObject.ICurve> floorBoundaryCurves)
        {
            return AddBossFilletFacesAlongPath(faces, path, floorOutwardDirection, bossDirection, radius, floorPlane,
                                               out floorBoundaryCurves, out List<Edge> floorBoundaryEdges, out List<RalveLin.GeoObject.ICurve> wallBoundaryCurves);
        }

        /// <summary>
        /// Forwards to the six-output overload and drops the wall boundary curves.
        /// </summary>
        static bool AddBossFilletFacesAlongPath(List<Face> faces, RalveLin.GeoObject.Path path,
                                                GeoVector floorOutwardDirection, GeoVector bossDirection,
                                                double radius, Plane floorPlane,
                                                out List<RalveLin.GeoObject.ICurve> floorBoundaryCurves,
                                                out List<Edge> floorBoundaryEdges)
        {
            return AddBossFilletFacesAlongPath(faces, path, floorOutwardDirection, bossDirection, radius, floorPlane,
                                               out floorBoundaryCurves, out floorBoundaryEdges, out List<RalveLin.GeoObject.ICurve> wallBoundaryCurves);
        }

        /// <summary>
        /// Lofts one NURBS surface through the section arcs. Each arc is converted to a BSpline,
        /// and all sections must share degree, pole count, weights, knots and multiplicities within
        /// 1e-12. Poles with the same index are then interpolated across the sections at the given
        /// parameters. The sweep degree is min(3, sections-1), so two sections give a linear loft
        /// and five give a cubic loft.
        /// </summary>
        static bool TryCreateExactSectionArcLoftForIxviTo(
            RalveLin.GeoObject.Ellipse[] sectionArcs,
            double[] sectionParameters,
            out RalveLin.GeoObject.NurbsSurface surface,
            out BoundingRect parameterBounds)
        {
            surface = null;
            parameterBounds = BoundingRect.EmptyBoundingRect;
            if (sectionArcs == null || sectionParameters == null || sectionArcs.Length < 2 || sectionArcs.Length != sectionParameters.Length) return false;

            var bsplines = new RalveLin.GeoObject.BSpline[sectionArcs.Length];
            var sectionPoints = new GeoPoint[sectionArcs.Length][];
            var sectionWeights = new double[sectionArcs.Length][];
            double[] sectionKnots = null;
            int[] sectionMultiplicities = null;
            int sectionDegree = 0;
            for (int i = 0; i < sectionArcs.Length; ++i) {
                var bspline = sectionArcs[i]?.ToBSpline();
                if (bspline == null) return false;
                bspline.GetData(out int degree, out var poles, out var weights, out var knots, out var multiplicities);
                if (poles == null || weights == null || knots == null || multiplicities == null ||
                    poles.Length < 2 || poles.Length != weights.Length) {
                    return false;
                }
                // The first section sets the degree, knots and multiplicities the others are
                // checked against. Its poles and weights are stored at the end of this iteration,
                // so later iterations can compare with them.
                if (i == 0) {
                    sectionDegree = degree;
                    sectionKnots = knots;
                    sectionMultiplicities = multiplicities;
                }
                else {
                    if (degree != sectionDegree || poles.Length != sectionPoints[0].Length ||
                        knots.Length != sectionKnots.Length || multiplicities.Length != sectionMultiplicities.Length) {
                        return false;
                    }
                    for (int k = 0; k < knots.Length; ++k) {
                        if (Math.Abs(knots[k] - sectionKnots[k]) > 1e-12 || multiplicities[k] != sectionMultiplicities[k]) return false;
                    }
                    for (int k = 0; k < weights.Length; ++k) {
                        if (Math.Abs(weights[k] - sectionWeights[0][k]) > 1e-12) return false;
                    }
                }
                bsplines[i] = bspline;
                sectionPoints[i] = poles;
                sectionWeights[i] = weights;
            }

            // Transposes the sections so that each row holds one pole index across all sections;
            // each row becomes one interpolation problem in the sweep direction.
            int poleColumnCount = sectionPoints[0].Length;
            var poleRows = new GeoPoint[poleColumnCount][];
            for (int column = 0; column < poleColumnCount; ++column) {
                poleRows[column] = new GeoPoint[sectionArcs.Length];
                for (int section = 0; section < sectionArcs.Length; ++section)
                    poleRows[column][section] = sectionPoints[section][column];
            }

            // Interpolation must give back one pole row per section pole, each with at least two
            // poles.
            if (!RalveLin.GeoObject.BSpline.InterpolateSharedNonPeriodicBasis(
                    poleRows,
                    Math.Min(3, sectionArcs.Length - 1),
                    sectionParameters,
                    out var sweepPoles,
                    out var sweepKnots,
                    out var sweepMultiplicities,
                    out int sweepDegree) || sweepPoles == null || sweepPoles.Length != poleColumnCount ||
                sweepPoles[0] == null || sweepPoles[0].Length < 2) {
                return false;
            }

            int sweepPoleCount = sweepPoles[0].Length;
            var surfacePoles = new GeoPoint[poleColumnCount, sweepPoleCount];
            var surfaceWeights = new double[poleColumnCount, sweepPoleCount];
            for (int column = 0; column < poleColumnCount; ++column) {
                if (sweepPoles[column] == null || sweepPoles[column].Length != sweepPoleCount) return false;
                for (int row = 0; row < sweepPoleCount; ++row) {
                    surfacePoles[column, row] = sweepPoles[column][row];
                    // Weights are equal in every section, so each column reuses the first
                    // section's weight for every sweep row.
                    surfaceWeights[column, row] = sectionWeights[0][column];
                }
            }

            var loft = new RalveLin.GeoObject.NurbsSurface(surfacePoles, surfaceWeights,
                                                              sectionKnots, sweepKnots,
                                                              sectionMultiplicities, sweepMultiplicities,
                                                              sectionDegree, sweepDegree,
                                                              false, false);
            loft.GetNaturalBounds(out double uMin, out double uMax, out double vMin, out double vMax);
            // The tolerance is 1e-9 times the largest arc radius, with a floor of 1.0 as the
            // radius. Radii of 0.5 give 1e-9 and a radius of 20 gives 2e-8. Nine points per
            // section are compared with the surface at that section's v parameter.
            double maximumRadius = 1.0;
            for (int section = 0; section < sectionArcs.Length; ++section) {
                maximumRadius = Math.Max(maximumRadius, sectionArcs[section].Radius);
                const int samples = 8;
                for (int step = 0; step <= samples; ++step) {
                    double scaled = (double)step / samples;
                    double u = uMin + scaled * (uMax - uMin);
                    var curvePoint = ((ICurve)bsplines[section]).PointAt(scaled);
                    var surfacePoint = loft.PointAt(new GeoPoint2D(u, sectionParameters[section]));
                    if ((curvePoint | surfacePoint) > maximumRadius * 1e-9) return false;
                }
            }
            parameterBounds = new BoundingRect(uMin, vMin, uMax, vMax);
            surface = loft;
            return true;
        }

        /// <summary>
        /// Looks at each edge between a NURBS fillet face and a linear extrusion side face. It
        /// rebuilds the edge's 3D curve from its 2D curve on the fillet. If that curve lies within
        /// tolerance of the side surface, it becomes the edge curve and the side face's 2D curve is
        /// recomputed. The tolerance is max(eps, |radius|·1e-7), for example 5e-7 for radius 5.
        /// Trace lines go to standard error when the environment variable is set to "1".
        /// </summary>
        static void SynchronizeVariableFilletSideBoundariesForIxviTo(Shell shell, double radius)
        {
            if (shell == null) return;
            bool trace = string.Equals(
                Environment.GetEnvironmentVariable("IXVITO_TRACE_VARIABLE_FILLET_BOUNDARY"),
                "1",
                StringComparison.OrdinalIgnoreCase);
            if (trace) Console.Error.WriteLine("[VariableFilletBoundary] begin edges=" + shell.Edges.Length.ToString());
            double tolerance = Math.Max(Precision.eps, Math.Abs(radius) * 1e-7);
            foreach (var edge in shell.Edges) {
                // Edges with only one face have no pair to synchronize.
                if (edge?.Curve3D == null || edge.SecondaryFace == null) continue;
                if (trace) Console.Error.WriteLine("[VariableFilletBoundary] pair=" +
                                                   edge.PrimaryFace?.Surface?.GetType().Name + "/" +
                                                   edge.SecondaryFace?.Surface?.GetType().Name);
                Face fillet = null;
                Face side = null;
                if (edge.PrimaryFace?.Surface is RalveLin.GeoObject.NurbsSurface && edge.SecondaryFace?.Surface is SurfaceOfLinearExtrusion) {
                    fillet = edge.PrimaryFace;
                    side = edge.SecondaryFace;
                }
                else if (edge.SecondaryFace?.Surface is RalveLin.GeoObject.NurbsSurface && edge.PrimaryFace?.Surface is SurfaceOfLinearExtrusion) {
                    fillet = edge.SecondaryFace;
                    side = edge.PrimaryFace;
                }
                if (fillet == null || side == null) continue;
                var curve2D = edge.Curve2D(fillet);
                if (curve2D == null) continue;
                ICurve projected = new SurfaceCurve(fillet.Surface, curve2D.Clone());
                ICurve original = edge.Curve3D;
                // Reverses the rebuilt curve when its start is farther from the old start than its
                // end is, so both curves run the same way.
                if ((projected.StartPoint | original.StartPoint) > (projected.EndPoint | original.StartPoint)) projected.Reverse();

                double maximumGap = 0.0;
                // Checks 21 evenly spaced points by projecting each to the side surface and
                // measuring the distance to it.
                for (int sample = 0; sample <= 20; ++sample) {
                    var point = projected.PointAt(sample / 20.0);
                    var point2D = side.Surface.PositionOf(point);
                    var onSide = side.Surface.PointAt(point2D);
                    maximumGap = Math.Max(maximumGap, point | onSide);
                }
                // A large gap between the fillet boundary and the side surface means
                // this surface pair does not own the edge; the edge is left unchanged.
                if (trace) Console.Error.WriteLine("[VariableFilletBoundary] fillet=" +
                                                   fillet.Surface.GetType().Name +
                                                   " side=" + side.Surface.GetType().Name +
                                                   " gap=" + maximumGap.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                                   " limit=" + tolerance.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                if (maximumGap > tolerance) continue;
                edge.Curve3D = projected;
                // Only the side face's 2D curve is recomputed; the fillet's 2D curve is the one
                // the new 3D curve was built from.
                edge.RecalcCurve2D(side);
                if (trace) Console.Error.WriteLine("[VariableFilletBoundary] synchronized");
            }
        }

        /// <summary>
        /// Normalizes the inputs and fixes one orientation sign for the section frame. For each
        /// path curve it builds section arcs at evenly spaced parameters and lofts them into one
        /// face. Faces added before a failure remain in the list. drivingCurves receives a clone of
        /// each curve that produced a face, in path order.
        /// </summary>
        static bool AddVariableBossFilletFacesAlongPath(
            List<Face> faces, RalveLin.GeoObject.Path path,
            GeoVector floorOutwardDirection, GeoVector bossDirection, double radius,
            Plane floorPlane,
            out List<RalveLin.GeoObject.ICurve> drivingCurves)
        {
            drivingCurves = new List<RalveLin.GeoObject.ICurve>();
            if (faces == null || path == null) return false;
            if (floorOutwardDirection.IsNullVector() || bossDirection.IsNullVector()) return false;
            var floorNormal = floorPlane.Normal;
            if (floorNormal.IsNullVector()) return false;
            floorNormal.Norm();
            floorOutwardDirection.Norm();
            bossDirection.Norm();

            var curves = path.Curves;
            if (curves == null || curves.Length == 0) return false;

            // The orientation of the section frame is taken from the first curve where
            // the floor normal crossed with the tangent has a clear component along the
            // outward floor direction.
            double orientationSign = 1.0;
            bool frameOrientationResolved = false;
            for (int sample = 0; sample < curves.Length && !frameOrientationResolved; ++sample) {
                var tangent = curves[sample].DirectionAt(0.5);
                if (tangent.IsNullVector()) continue;
                tangent.Norm();
                var radialNormal = floorNormal ^ tangent;
                if (radialNormal.IsNullVector()) continue;
                radialNormal.Norm();
                double cross = radialNormal * floorOutwardDirection;
                // Skips curves where floorNormal × tangent is almost perpendicular to the outward
                // direction (|dot| ≤ 1e-6), because the sign there cannot be trusted.
                if (Math.Abs(cross) <= 1e-6) continue;
                orientationSign = cross >= 0.0 ? 1.0 : -1.0;
                frameOrientationResolved = true;
            }
            if (!frameOrientationResolved) return false;

            // Recorded so the final check can confirm that each driving curve added exactly one
            // face.
            int expectedFaceCount = faces.Count;
            for (int curveIndex = 0; curveIndex < curves.Length; ++curveIndex) {
                var curve = curves[curveIndex];
                if (curve == null) return false;
                // bossDirection and floorNormal are passed by reference, so any change the call
                // makes also applies to the following curves and sections.
                int intervalCount = PathCurveFilletIntervalCountForIxviTo(curve, ref bossDirection, ref floorNormal, radius, orientationSign);
                var sectionArcs = new RalveLin.GeoObject.Ellipse[intervalCount];
                var sectionParameters = new double[intervalCount];
                for (int interval = 0; interval < intervalCount; ++interval) {
                    // Sections are spaced evenly over [0,1]; with five intervals, t is 0, 0.25,
                    // 0.5, 0.75 and 1.
                    double sectionT = (double)interval / (double)(intervalCount - 1);
                    if (!BuildVariablePathFilletSectionArc(
                            curve, sectionT, radius, floorOutwardDirection, bossDirection, floorNormal,
                            orientationSign, out sectionArcs[interval])) return false;
                    sectionParameters[interval] = sectionT;
                }

                // One lofted surface per driving curve, through all section arcs.
                try {
                    if (!TryCreateExactSectionArcLoftForIxviTo(
                            sectionArcs, sectionParameters, out var toroidalSurface, out var parameterBounds)) {
                        return false;
                    }
                    // The face is trimmed by the loft's full parameter rectangle.
                    var toroidalFace = RalveLin.GeoObject.Face.MakeFace(
                        toroidalSurface,
                        new SimpleShape(Border.MakeRectangle(parameterBounds.Left, parameterBounds.Right,
                                                             parameterBounds.Bottom, parameterBounds.Top)));
                    if (toroidalFace == null) return false;
                    // A face that fails the consistency check is reversed once and checked again;
                    // if it still fails, the whole call fails.
                    if (!toroidalFace.CheckConsistency()) {
                        toroidalFace.ReverseOrientation();
                        if (!toroidalFace.CheckConsistency()) return false;
                    }
                    faces.Add(toroidalFace);
                    drivingCurves.Add(curve.Clone());
                } catch (Exception) {
                    return false;
                }
            }

            return faces.Count == expectedFaceCount + drivingCurves.Count;
        }

        /// <summary>
        /// Forwards to the fullest overload with false as the last argument and drops its extra
        /// output.
        /// </summary>
        static bool AddBossFilletFacesAlongPath(List<Face> faces, RalveLin.GeoObject.Path path,
                                                GeoVector floorOutwardDirection, GeoVector bossDirection,
                                                double radius, Plane floorPlane,
                                                out List<RalveLin.GeoObject.ICurve> floorBoundaryCurves,
                                                out List<Edge> floorBoundaryEdges,
                                                out List<RalveLin.GeoObject.ICurve> wallBoundaryCurves)
        {
            return AddBossFilletFacesAlongPath(faces, path, floorOutwardDirection, bossDirection, radius, floorPlane,
                                               out floorBoundaryCurves, out floorBoundaryEdges,
                                               out wallBoundaryCurves, out _, false);
        }
    }
}
