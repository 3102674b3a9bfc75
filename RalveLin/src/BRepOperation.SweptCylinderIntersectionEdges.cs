/*
 * Registers contact points between a cylinder face and a swept-curve face. It also builds
 * intersection edges along the traced intersection curves, then reconciles which faces each
 * intersection edge is listed under. Boundary hits become intersection vertices plus split
 * requests on the nearest boundary edge, stored in intersectionVertices and edgesToSplit.
 * Consecutive discovered points on each track become trimmed edges with one pcurve per face,
 * stored in faceToIntersectionEdges with find-or-create end vertices.
 * IxviToSynchronizeSectionEdgeImages runs over whatever faceToIntersectionEdges holds when it is
 * called. For each edge it keeps it, repairs it with a face-local copy or drops it, checking owner
 * faces first and then faces the octree finds nearby.
 */
using System;
using System.Collections.Generic;
using Wintellect.PowerCollections;

namespace RalveLin {
    /// <summary>
    /// Class to perform boolean operations between solids.
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem> {
        /// <summary>
        /// A boundary intersection produces one 3-D contact point, but each
        /// BRep face owns an independent edge using that face's parameter
        /// space.  Register split points on the curve-bounded faces as well as
        /// on the 2-D-bounded plane face so adjacent faces do not retain the
        /// original boundary edge.
        ///
        /// When FindEdges(uv) finds no edge, fall back to the closest edge
        /// of the boundary face near the known 3-D contact point.
        /// </summary>
        private bool IxviToAddSweptCylinderBoundaryVertex(
            RalveLin.GeoObject.Face face1,
            RalveLin.GeoObject.Face face2,
            RalveLin.GeoObject.Face boundaryFace,
            Vertex vertex,
            GeoPoint2D uvOnBoundaryFace,
            bool edgeIsOn1,
            ref int splitRefs,
            double fallbackTolerance = 0.0) {
            // Checked against the vertex position as passed in, before the projection further down
            // may move it; only border vertices on the same side (edgeIsOn1) count as already
            // known.
            bool alreadyKnown = IxviToHasIntersectionVertexForPair(face1, face2, vertex.Position, edgeIsOn1);
            // In both branches every non-null edge of the boundary face becomes a candidate. When
            // FindEdges returns edges, they come first in the list, so they win exact distance
            // ties in the scan below.
            var owningEdges = boundaryFace.FindEdges(uvOnBoundaryFace);
            bool usedCloseScanFallback = false;
            // No edge at the uv: all edges of the face are scanned instead, and
            // usedCloseScanFallback is only reported in the trace.
            if (owningEdges == null || owningEdges.Count == 0) {
                owningEdges = new List<Edge>();
                try {
                    var allEdges = boundaryFace.AllEdges;
                    foreach (var current in allEdges) {
                        if (current != null) {
                            owningEdges.Add(current);
                        }
                    }
                    usedCloseScanFallback = true;
                } catch {
                    // Any exception while enumerating the face's edges aborts without registering
                    // a vertex or a split.
                    return false;
                }
            } else {
                try {
                    var allEdges = boundaryFace.AllEdges;
                    foreach (var current in allEdges) {
                        if (current != null && !owningEdges.Contains(current)) {
                            owningEdges.Add(current);
                        }
                    }
                } catch {
                    // Same as the fallback branch: a failure to list the edges leaves all shared
                    // state untouched.
                    return false;
                }
            }

            Edge bestEdge = null;
            double bestParameter = 0.0;
            double bestDistance = double.MaxValue;
            GeoPoint bestPosition = vertex.Position;
            // Picks the edge whose closest curve point lies nearest the contact point; with strict
            // '<', the first edge found keeps a tie.
            for (int edgeIndex = 0; edgeIndex < owningEdges.Count; ++edgeIndex) {
                Edge edge = owningEdges[edgeIndex];
                if (edge == null || edge.Curve3D == null) {
                    continue;
                }

                // PositionOf gives the curve parameter nearest the point. Parameters more than a
                // tiny margin outside 0..1 mean the projection fell beyond the edge's ends, so
                // that edge is skipped.
                double u = edge.Curve3D.PositionOf(vertex.Position);
                if (!IxviToIsValidCurveParameter(u) || u < -1e-8 || u > 1.00000001) {
                    continue;
                }

                GeoPoint curvePoint = edge.Curve3D.PointAt(u);
                // The '|' operator gives the distance between two points, here the gap between the
                // contact point and its projection.
                double distance = curvePoint | vertex.Position;
                if (distance < bestDistance) {
                    bestDistance = distance;
                    bestEdge = edge;
                    bestParameter = u;
                    bestPosition = curvePoint;
                }
            }

            // No edge had a usable projection, for example when every candidate lacks a 3-D curve.
            if (bestEdge == null) {
                return false;
            }

            // A positive fallbackTolerance replaces the computed pair tolerance. Either one is
            // then capped, so it can only tighten the test. With precision 1e-6 the cap is
            // max(1.2e-5, 1e-5) = 1.2e-5, and a fallback of 1e-3 becomes 1.2e-5.
            double boundaryTolerance = fallbackTolerance > 0.0
                ? fallbackTolerance
                : IxviToSweptCylinderBoundaryTolerance(face1, face2);
            boundaryTolerance = Math.Min(boundaryTolerance,
                                         Math.Max(precision * 12.0, 1e-5));
            if (bestDistance > boundaryTolerance) {
                return false;
            }

            // Within eps the vertex is left unchanged. Beyond it, the vertex object itself is
            // moved, so every holder of this Vertex sees the snapped position.
            if (bestDistance > Precision.eps) {
                // Splitting compares exact curve parameters.  A discovered hole
                // point can lie a few epsilon away even though it is the same
                // authoritative boundary hit, so project it onto the curve
                // before registering it.
                vertex.Position = bestPosition;
                // A failure to compute or store the uv is ignored; the 3-D position stays snapped
                // either way.
                try {
                    GeoPoint2D projectedUv = boundaryFace.Surface.PositionOf(bestPosition);
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                        boundaryFace.Surface, boundaryFace.Domain, ref projectedUv);
                    vertex.AddPositionOnFace(boundaryFace, projectedUv);
                } catch { }
            }

            bool changed = false;
            // A new intersection vertex is created only when no matching border vertex exists; a
            // split can still be requested below for a known one.
            if (!alreadyKnown) {
                IntersectionVertex iv = new IntersectionVertex();
                iv.v = vertex;
                iv.edge = bestEdge;
                // The vertex is attributed to the face opposite the one carrying the edge: face2
                // when the edge lies on face1, otherwise face1.
                iv.face = edgeIsOn1 ? face2 : face1;
                iv.uOnEdge = bestParameter;
                iv.edgeIsOn1 = edgeIsOn1;
                iv.isOnFaceBorder = true;
                AddFacesToIntersectionVertices(face1, face2, iv);
                intersectionVertices.Add(iv);
                changed = true;
            }

            bool splitChanged = false;
            // Converts the distance precision into a parameter margin. For an edge of length 10
            // and precision 1e-6 the margin is 1e-7, so only parameters in (1e-7, 1 - 1e-7) split.
            // A degenerate edge no longer than eps uses precision itself.
            double edgeParameterTolerance = bestEdge.Curve3D.Length > Precision.eps
                ? precision / bestEdge.Curve3D.Length
                : precision;
            // A hit within that margin of either end requests no split; the intersection vertex is
            // still registered above.
            bool splittableEdge = bestParameter > edgeParameterTolerance &&
                                  bestParameter < 1.0 - edgeParameterTolerance;
            if (IxviToTraceBRepOperationEnabled) {
                bool accepted = bestDistance <= Math.Max(boundaryTolerance, precision * 1000.0) ||
                                !splittableEdge;
                if (accepted) {
                    IxviToTraceBRepOperation(
                        "boundary pave split candidate boundary=" + IxviToDescribeBRepFace(boundaryFace) +
                        " f1=" + IxviToDescribeBRepFace(face1) + " f2=" + IxviToDescribeBRepFace(face2) +
                        " edgeIsOn1=" + edgeIsOn1 +
                        " hasSideIv=" + alreadyKnown +
                        " edge=" + IxviToDescribeBRepEdge(bestEdge, boundaryFace) +
                        " u=" + bestParameter.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                        " edgePrec=" + edgeParameterTolerance.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                        " dist=" + bestDistance.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                        " fallback=" + usedCloseScanFallback);
                }
            }
            if (splittableEdge) {
                List<Vertex> splitVertices;
                // The split list for an edge is created on first use.
                if (!edgesToSplit.TryGetValue(bestEdge, out splitVertices)) {
                    splitVertices = new List<Vertex>();
                    edgesToSplit[bestEdge] = splitVertices;
                }

                // Rejects a second split request within max(100 * precision, 1e-7) of one already
                // queued for this edge, so two faces reporting the same contact do not split the
                // edge twice.
                bool includesVertex = false;
                for (int splitIndex = 0; splitIndex < splitVertices.Count; ++splitIndex) {
                    if ((splitVertices[splitIndex].Position | vertex.Position) <
                        Math.Max(precision * 100.0, 1e-7)) {
                        includesVertex = true;
                        break;
                    }
                }

                if (!includesVertex) {
                    // splitRefs counts only requests actually handed to IxviToAddEdgeToSplit.
                    IxviToAddEdgeToSplit(bestEdge, vertex, bestParameter);
                    ++splitRefs;
                    splitChanged = true;
                }
            }

            // False means nothing new was recorded: the vertex was known and no new split was
            // queued, or the split was skipped as a duplicate or end hit.
            return changed || splitChanged;
        }

        /// <summary>
        /// Matches any recorded vertex of the face pair within max(100 * precision, 1e-7) of the
        /// point, whatever its side or border flag.
        /// </summary>
        private bool IxviToHasIntersectionVertexForPair(
            RalveLin.GeoObject.Face face1,
            RalveLin.GeoObject.Face face2,
            GeoPoint point) {
            var key = new DoubleFaceKey(face1, face2);
            List<IntersectionVertex> known;
            if (!facesToIntersectionVertices.TryGetValue(key, out known)) {
                return false;
            }

            double tolerance = Math.Max(precision * 100.0, 1e-7);
            for (int index = 0; index < known.Count; ++index) {
                var iv = known[index];
                // Entries with no vertex are skipped rather than treated as matches.
                if (iv?.v != null && (iv.v.Position | point) <= tolerance) {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Stricter overload: only border vertices recorded with the same edgeIsOn1 value match, so
        /// a hit on face1's boundary does not hide the same point on face2's boundary.
        /// </summary>
        private bool IxviToHasIntersectionVertexForPair(
            RalveLin.GeoObject.Face face1,
            RalveLin.GeoObject.Face face2,
            GeoPoint point,
            bool edgeIsOn1) {
            var key = new DoubleFaceKey(face1, face2);
            List<IntersectionVertex> known;
            if (!facesToIntersectionVertices.TryGetValue(key, out known)) {
                return false;
            }

            double tolerance = Math.Max(precision * 100.0, 1e-7);
            for (int index = 0; index < known.Count; ++index) {
                var iv = known[index];
                if (iv?.v != null && iv.isOnFaceBorder && iv.edgeIsOn1 == edgeIsOn1 &&
                    (iv.v.Position | point) <= tolerance) {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Assigns the cylinder and swept roles from face1Cylinder, builds the intersection tracks
        /// and returns how many edges were created. It returns 0 when either surface is not of the
        /// expected kind or no tracks could be built.
        /// </summary>
        private int IxviToAddSweptCylinderInnerIntersections(
            RalveLin.GeoObject.Face face1,
            RalveLin.GeoObject.Face face2,
            bool face1Cylinder,
            List<Vertex> sharedVertices) {
            var cylinderFace = face1Cylinder ? face1 : face2;
            var sweptFace = face1Cylinder ? face2 : face1;
            var cylinder = cylinderFace.Surface as RalveLin.GeoObject.ICylinder;
            var swept = sweptFace.Surface as GeneralSweptCurve;
            if (cylinder == null || swept == null) {
                return 0;
            }

            var discoveredPoints = new List<GeoPoint>();
            RalveLin.GeoObject.ICurve[] tracks;
            RalveLin.Curve2D.ICurve2D[] cylinderTracks;
            RalveLin.Curve2D.ICurve2D[] sweptTracks;
            double[,] curveParameters;
            double[,] face1Parameters;
            double[,] face2Parameters;
            GeoPoint2D[] cylinderUvs;
            GeoPoint2D[] sweptUvs;
            // Fills the track curves, their pcurves on both faces, and the parameter tables
            // indexed [track, point]. discoveredPoints is filled here too, and it sets the second
            // dimension of every table.
            if (!IxviToTryBuildSweptCylinderTracks(
                    face1, face2, face1Cylinder,
                    cylinderFace, sweptFace, cylinder, swept,
                    discoveredPoints,
                    null,
                    out tracks,
                    out cylinderTracks,
                    out sweptTracks,
                    out curveParameters,
                    out face1Parameters,
                    out face2Parameters,
                    out cylinderUvs,
                    out sweptUvs,
                    precision)) {
                return 0;
            }

            if (IxviToTraceBRepOperationEnabled) {
                IxviToTraceBRepOperation(
                    "swept/cylinder inner tracks curves=" + (tracks == null ? 0 : tracks.Length) +
                    " points=" + discoveredPoints.Count +
                    " f1=" + IxviToDescribeBRepFace(face1) +
                    " f2=" + IxviToDescribeBRepFace(face2));
            }

            int createdEdges = 0;
            for (int trackIndex = 0; trackIndex < tracks.Length; ++trackIndex) {
                // A fresh ordering per track maps curve parameter to point index, so points are
                // visited in order along that track.
                SortedDictionary<double, int> byParameter = new SortedDictionary<double, int>();
                for (int pointIndex = 0; pointIndex < discoveredPoints.Count; ++pointIndex) {
                    // double.MinValue marks a point that has no parameter on this track.
                    if (curveParameters[trackIndex, pointIndex] == double.MinValue) {
                        continue;
                    }

                    double key = curveParameters[trackIndex, pointIndex];
                    // Equal parameters are nudged by precision so neither point is lost. Two
                    // points at 0.4 get keys 0.4 and 0.4 + precision. Edges use the stored
                    // parameters, so the nudge only affects order.
                    while (byParameter.ContainsKey(key)) {
                        key += precision;
                    }
                    byParameter[key] = pointIndex;
                }

                // At least two points are needed to bound a segment.
                if (byParameter.Count < 2) {
                    continue;
                }

                List<int> orderedIndices = new List<int>(byParameter.Values);
                // Each gap between neighbours becomes a candidate edge. Points at 0.1, 0.5 and 0.9
                // give the segments [0.1, 0.5] and [0.5, 0.9]. Segments that leave either face are
                // rejected by the midpoint test in the callee.
                for (int orderIndex = 0; orderIndex < orderedIndices.Count - 1; ++orderIndex) {
                    int firstIndex = orderedIndices[orderIndex];
                    int secondIndex = orderedIndices[orderIndex + 1];
                    if (IxviToCreateSweptCylinderIntersectionEdge(
                            face1, face2,
                            tracks[trackIndex],
                            cylinderTracks[trackIndex],
                            sweptTracks[trackIndex],
                            curveParameters[trackIndex, firstIndex],
                            curveParameters[trackIndex, secondIndex],
                            face1Parameters[trackIndex, firstIndex],
                            face1Parameters[trackIndex, secondIndex],
                            face2Parameters[trackIndex, firstIndex],
                            face2Parameters[trackIndex, secondIndex],
                            cylinderUvs[firstIndex],
                            cylinderUvs[secondIndex],
                            sweptUvs[firstIndex],
                            sweptUvs[secondIndex],
                            sharedVertices)) {
                        // Only segments that pass every check are counted.
                        ++createdEdges;
                    }
                }
            }

            if (IxviToTraceBRepOperationEnabled) {
                IxviToTraceBRepOperation(
                    "swept/cylinder inner createdEdges=" + createdEdges +
                    " f1=" + IxviToDescribeBRepFace(face1) +
                    " f2=" + IxviToDescribeBRepFace(face2));
            }

            return createdEdges;
        }

        /// <summary>
        /// Builds one intersection edge from the span [u1, u2] of a shared track. It trims clones
        /// of the curves, checks containment and duplicates, and orients the pcurves. It attaches
        /// shared end vertices and registers the edge on both faces. Every rejection is traced with
        /// its reason and returns false.
        /// </summary>
        private bool IxviToCreateSweptCylinderIntersectionEdge(
            RalveLin.GeoObject.Face face1,
            RalveLin.GeoObject.Face face2,
            RalveLin.GeoObject.ICurve source3d,
            RalveLin.Curve2D.ICurve2D sourceOnFace1,
            RalveLin.Curve2D.ICurve2D sourceOnFace2,
            double u1,
            double u2,
            double uFace1Start,
            double uFace1End,
            double uFace2Start,
            double uFace2End,
            GeoPoint2D uvFace1Start,
            GeoPoint2D uvFace1End,
            GeoPoint2D uvFace2Start,
            GeoPoint2D uvFace2End,
            List<Vertex> sharedVertices) {
            if (source3d == null || sourceOnFace1 == null || sourceOnFace2 == null) {
                IxviToTraceSweptCylinderEdgeSkip(face1, face2, "null source curve");
                return false;
            }

            // double.MinValue is the marker for a point absent from the track.
            if (u1 == double.MinValue || u2 == double.MinValue) {
                IxviToTraceSweptCylinderEdgeSkip(face1, face2, "missing curve parameter");
                return false;
            }

            // Rejects a zero-length span, which would give an edge with coincident ends.
            if (Math.Abs(u2 - u1) < Precision.eps) {
                IxviToTraceSweptCylinderEdgeSkip(face1, face2, "zero curve parameter span");
                return false;
            }

            // The 3-D track is cloned because Trim is applied to it in place. That keeps the
            // shared track whole for the other segments cut from it. The 2-D Trim calls return new
            // curves.
            RalveLin.GeoObject.ICurve curve3d = source3d.Clone();
            RalveLin.Curve2D.ICurve2D curveOnFace1 = sourceOnFace1.Trim(uFace1Start, uFace1End);
            RalveLin.Curve2D.ICurve2D curveOnFace2 = sourceOnFace2.Trim(uFace2Start, uFace2End);
            curve3d.Trim(u1, u2);

            if (curve3d == null || curveOnFace1 == null || curveOnFace2 == null) {
                IxviToTraceSweptCylinderEdgeSkip(face1, face2, "trim failed");
                return false;
            }

            // Checks the middle of the segment on each face. Spans between discovered points can
            // run through regions outside a trimmed face.
            GeoPoint2D middleOnFace1 = curveOnFace1.PointAt(0.5);
            GeoPoint2D middleOnFace2 = curveOnFace2.PointAt(0.5);
            if (!IxviToFaceContainsUv(face1, middleOnFace1, precision) ||
                !IxviToFaceContainsUv(face2, middleOnFace2, precision)) {
                IxviToTraceSweptCylinderEdgeSkip(face1, face2, "midpoint outside face");
                return false;
            }

            // An edge already registered for this face pair with the same end points is not
            // created again.
            if (IxviToHasSameIntersectionEdge(face1, face2, curve3d.StartPoint, curve3d.EndPoint)) {
                IxviToTraceSweptCylinderEdgeSkip(face1, face2, "duplicate edge");
                return false;
            }

            bool changeOrientation;
            // The cross product of the two face normals points along the intersection. Its sign
            // against the curve direction decides the orientation.
            GeoVector normalsAtStart = face1.Surface.GetNormal(uvFace1Start) ^
                                       face2.Surface.GetNormal(uvFace2Start);
            GeoVector normalsAtEnd = face1.Surface.GetNormal(uvFace1End) ^
                                     face2.Surface.GetNormal(uvFace2End);
            // Both end normal pairs are nearly parallel, as at tangential contact, so the midpoint
            // is tried. Still parallel there, the edge cannot be oriented and is dropped.
            if (normalsAtStart.Length < Precision.eps && normalsAtEnd.Length < Precision.eps) {
                GeoPoint middle = curve3d.PointAt(0.5);
                GeoVector middleNormals = face1.Surface.GetNormal(face1.Surface.PositionOf(middle)) ^
                                          face2.Surface.GetNormal(face2.Surface.PositionOf(middle));
                if (middleNormals.Length < Precision.eps) {
                    IxviToTraceSweptCylinderEdgeSkip(face1, face2, "parallel normals");
                    return false;
                }
                changeOrientation = (middleNormals * curve3d.DirectionAt(0.5)) > 0.0;
            } else if (normalsAtStart.Length > normalsAtEnd.Length) {
                changeOrientation = (normalsAtStart * curve3d.StartDirection) > 0.0;
            } else {
                changeOrientation = (normalsAtEnd * curve3d.EndDirection) > 0.0;
            }

            // Exactly one pcurve is reversed. That matches the opposite forward flags given for
            // face1 and face2 in the Edge constructor below.
            if (changeOrientation) {
                curveOnFace2.Reverse();
            } else {
                curveOnFace1.Reverse();
            }

            // For periodic surfaces the pcurve is shifted into the face's domain, since a reversed
            // or trimmed piece may lie a period away.
            RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                face1.Surface, face1.Domain, curveOnFace1);
            RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                face2.Surface, face2.Domain, curveOnFace2);

            // Looking up vertices in sharedVertices lets neighbouring segments of a track meet in
            // the same Vertex object.
            Vertex startVertex = IxviToFindOrCreateIntersectionVertex(sharedVertices, curve3d.StartPoint);
            Vertex endVertex = IxviToFindOrCreateIntersectionVertex(sharedVertices, curve3d.EndPoint);
            // Both ends resolving to one vertex means a closed or too short segment; it is not
            // turned into an edge.
            if (ReferenceEquals(startVertex, endVertex)) {
                IxviToTraceSweptCylinderEdgeSkip(face1, face2, "same start/end vertex");
                return false;
            }

            Edge intersectionEdge = new Edge((RalveLin.GeoObject.IGeoObject)face1,
                                             curve3d,
                                             face1, curveOnFace1, changeOrientation,
                                             face2, curveOnFace2, !changeOrientation);
            // Marking the edge as an intersection distinguishes it from original boundary edges in
            // later steps.
            intersectionEdge.edgeInfo = new BRepOperation.EdgeInfo(intersectionEdge);
            intersectionEdge.edgeInfo.isIntersection = true;
            intersectionEdge.Vertex1 = startVertex;
            intersectionEdge.Vertex2 = endVertex;

            // The edge is listed under both faces. Synchronization below checks each of these
            // listings again.
            IxviToAddIntersectionEdgeToFace(face1, intersectionEdge);
            IxviToAddIntersectionEdgeToFace(face2, intersectionEdge);

            if (IxviToTraceBRepOperationEnabled) {
                IxviToTraceBRepOperation(
                    "targeted swept/cylinder edge " +
                    IxviToDescribeBRepFace(face1) + " / " + IxviToDescribeBRepFace(face2) + " " +
                    IxviToDescribeBRepEdge(intersectionEdge, face1));
            }
            return true;
        }

        /// <summary>
        /// Traces why a candidate swept/cylinder edge was skipped; does nothing when tracing is
        /// off.
        /// </summary>
        private static void IxviToTraceSweptCylinderEdgeSkip(
            RalveLin.GeoObject.Face face1,
            RalveLin.GeoObject.Face face2,
            string reason) {
            if (!IxviToTraceBRepOperationEnabled) {
                return;
            }
            IxviToTraceBRepOperation(
                "skip swept/cylinder edge reason=" + reason +
                " f1=" + IxviToDescribeBRepFace(face1) +
                " f2=" + IxviToDescribeBRepFace(face2));
        }

        /// <summary>
        /// Creates the face's edge set on first use; adding an edge that is already there leaves a
        /// single entry.
        /// </summary>
        private void IxviToAddIntersectionEdgeToFace(
            RalveLin.GeoObject.Face face,
            Edge edge) {
            Set<Edge> faceEdges;
            if (!faceToIntersectionEdges.TryGetValue(face, out faceEdges)) {
                faceEdges = new Set<Edge>();
                faceToIntersectionEdges[face] = faceEdges;
            }
            faceEdges.Add(edge);
        }

        /// <summary>
        /// True only when the face is one of the edge's two declared faces and the edge counts as
        /// usable there. The pcurve on the face must also trace the 3-D curve within tolerance and
        /// stay inside the face at five samples. Any exception yields false.
        /// </summary>
        private bool IxviToIntersectionEdgeBelongsToFace(Edge edge,
                                                          RalveLin.GeoObject.Face face) {
            if (edge == null || face == null) {
                return false;
            }

            if (!ReferenceEquals(edge.PrimaryFace, face) &&
                !ReferenceEquals(edge.SecondaryFace, face)) {
                return false;
            }

            if (!IxviToEdgeIsUsableOnFace(edge, face)) {
                if (IxviToTraceBRepOperationEnabled &&
                    IxviToIsPlaneSweptSectionEdge(edge)) {
                    IxviToTraceBRepOperation(
                        "plane/swept owner pcurve rejected unusable edge=" + edge.GetHashCode() +
                        " face=" + IxviToDescribeBRepFace(face));
                }
                return false;
            }

            try {
                RalveLin.Curve2D.ICurve2D pcurve = edge.Curve2D(face);
                if (pcurve == null || edge.Curve3D == null || face.Area == null) {
                    return false;
                }

                // The pcurve and the 3-D curve are separate representations,
                // so the spatial check allows a small tolerance.
                double spatialTolerance = Math.Max(precision * 10.0, 1e-7);
                // Section edges between swept and cylinder faces, or plane and swept faces, get
                // the wider of the base and the pair-specific tolerance.
                if (IxviToIsSweptCylinderSectionEdge(edge)) {
                    spatialTolerance = Math.Max(
                        spatialTolerance,
                        IxviToSweptCylinderBoundaryTolerance(edge.PrimaryFace,
                                                              edge.SecondaryFace,
                                                              precision));
                } else if (IxviToIsPlaneSweptSectionEdge(edge)) {
                    spatialTolerance = Math.Max(
                        spatialTolerance,
                        IxviToPlaneSweptSectionTolerance(precision));
                }

                // Border-test tolerance scaled to the face's parameter domain. For a domain of
                // size 100 the first term is 1e-6, with 100 * eps as the floor.
                double boundaryInsetTolerance = Math.Max(
                    face.Domain.Size * 1e-8,
                    Precision.eps * 100.0);

                // When the edge runs backward on this face, 3-D sample s is compared with pcurve
                // parameter 1 - s. For example, 0.25 pairs with 0.75.
                bool forward = edge.Forward(face);
                double[] samples = { 0.0, 0.25, 0.5, 0.75, 1.0 };
                for (int sampleIndex = 0; sampleIndex < samples.Length; ++sampleIndex) {
                    double sourceParameter = samples[sampleIndex];
                    double pcurveParameter = forward ? sourceParameter : 1.0 - sourceParameter;
                    GeoPoint point = edge.Curve3D.PointAt(sourceParameter);
                    GeoPoint2D uv = pcurve.PointAt(pcurveParameter);
                    try {
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                            face.Surface, face.Domain, ref uv);
                    } catch { }

                    // Maps the pcurve point back to 3-D and measures its distance from the 3-D
                    // curve's sample.
                    double spatialGap = face.Surface.PointAt(uv) | point;
                    if (spatialGap > spatialTolerance) {
                        if (IxviToTraceBRepOperationEnabled &&
                            IxviToIsSweptCylinderSectionEdge(edge)) {
                            // The gap at the mirrored pcurve parameter is computed only for the
                            // trace, to show whether the direction flag looks reversed.
                            double oppositeParameter = forward ? 1.0 - sourceParameter : sourceParameter;
                            GeoPoint2D opposite = pcurve.PointAt(oppositeParameter);
                            try {
                                RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                                    face.Surface, face.Domain, ref opposite);
                            } catch { }
                            double oppositeGap = face.Surface.PointAt(opposite) | point;
                            IxviToTraceBRepOperation(
                                "swept/cylinder owner pcurve rejected by spatial gap edge=" +
                                edge.GetHashCode() +
                                " face=" + IxviToDescribeBRepFace(face) +
                                " sample=" + sourceParameter.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                " forward=" + forward +
                                " gap=" + spatialGap.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                " oppositeGap=" + oppositeGap.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                " tolerance=" + spatialTolerance.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                        }
                        if (IxviToTraceBRepOperationEnabled &&
                            IxviToIsPlaneSweptSectionEdge(edge)) {
                            double oppositeParameter = forward ? 1.0 - sourceParameter : sourceParameter;
                            GeoPoint2D opposite = pcurve.PointAt(oppositeParameter);
                            try {
                                RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                                    face.Surface, face.Domain, ref opposite);
                            } catch { }
                            double oppositeGap = face.Surface.PointAt(opposite) | point;
                            IxviToTraceBRepOperation(
                                "plane/swept owner pcurve rejected spatial edge=" +
                                edge.GetHashCode() +
                                " face=" + IxviToDescribeBRepFace(face) +
                                " sample=" + sourceParameter.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                " forward=" + forward +
                                " gap=" + spatialGap.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                " oppositeGap=" + oppositeGap.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                " tolerance=" + spatialTolerance.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                        }
                        return false;
                    }

                    // Only Outside rejects the edge, so samples on the face border within the
                    // inset tolerance are accepted.
                    var position = face.Area.GetPosition(uv, boundaryInsetTolerance);
                    if (position == RalveLin.Shapes.Border.Position.Outside) {
                        if (IxviToTraceBRepOperationEnabled &&
                            IxviToIsSweptCylinderSectionEdge(edge)) {
                            IxviToTraceBRepOperation(
                                "swept/cylinder owner pcurve rejected outside face edge=" +
                                edge.GetHashCode() +
                                " face=" + IxviToDescribeBRepFace(face) +
                                " sample=" + sourceParameter.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                " forward=" + forward +
                                " uv=(" + uv.x.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                "," + uv.y.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                ") tolerance=" + boundaryInsetTolerance.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                        }
                        if (IxviToTraceBRepOperationEnabled &&
                            IxviToIsPlaneSweptSectionEdge(edge)) {
                            IxviToTraceBRepOperation(
                                "plane/swept owner pcurve rejected outside edge=" + edge.GetHashCode() +
                                " face=" + IxviToDescribeBRepFace(face) +
                                " sample=" + sourceParameter.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                " forward=" + forward +
                                " uv=(" + uv.x.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                "," + uv.y.ToString("R", System.Globalization.CultureInfo.InvariantCulture) +
                                ") tolerance=" + boundaryInsetTolerance.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                        }
                        return false;
                    }
                }

                // All five samples passed the gap and position checks.
                return true;
            } catch {
                return false;
            }
        }

        /// <summary>
        /// Adds the edge to the face's intersection edges when it validly
        /// belongs to that face and is not registered there yet.
        /// </summary>
        private void IxviToEnsureIntersectionEdgeOnFace(Edge edge,
                                                          RalveLin.GeoObject.Face face,
                                                          ref int added) {
            // added is raised only for a new registration, never for one that already existed.
            if (!IxviToIntersectionEdgeBelongsToFace(edge, face)) {
                return;
            }

            Set<Edge> faceEdges;
            if (!faceToIntersectionEdges.TryGetValue(face, out faceEdges)) {
                faceEdges = new Set<Edge>();
                faceToIntersectionEdges[face] = faceEdges;
            }

            if (faceEdges.Contains(edge)) {
                return;
            }

            faceEdges.Add(edge);
            ++added;
            if (IxviToTraceBRepOperationEnabled) {
                IxviToTraceBRepOperation(
                    "section edge sync added " + IxviToDescribeBRepEdge(edge, face) +
                    " face=" + IxviToDescribeBRepFace(face));
            }
        }

        /// <summary>
        /// Checks the 3-D curve against any face, without requiring declared ownership. A pcurve is
        /// used when one exists and agrees with the 3-D point. Otherwise the point is projected
        /// onto the surface. Every sample must map back within tolerance and not fall Outside the
        /// face.
        /// </summary>
        private bool IxviToIntersectionEdgeGeometryBelongsToFace(
                Edge edge,
                RalveLin.GeoObject.Face face) {
            if (edge == null || edge.Curve3D == null || face == null ||
                face.Surface == null || face.Area == null) {
                return false;
            }

            double tolerance = Math.Max(precision * 10.0, 1e-7);
            double boundaryInset = Math.Max(face.Domain.Size * 1e-8,
                                            Precision.eps * 100.0);
            double[] samples = { 0.0, 0.25, 0.5, 0.75, 1.0 };
            try {
                for (int sampleIndex = 0; sampleIndex < samples.Length; ++sampleIndex) {
                    GeoPoint point = edge.Curve3D.PointAt(samples[sampleIndex]);
                    RalveLin.Curve2D.ICurve2D pcurve = edge.Curve2D(face);
                    // With no pcurve for this face, the uv comes from projecting the 3-D point.
                    GeoPoint2D uv = pcurve == null
                        ? face.Surface.PositionOf(point)
                        : pcurve.PointAt(edge.Forward(face)
                              ? samples[sampleIndex]
                              : 1.0 - samples[sampleIndex]);
                    // A pcurve that misses the 3-D point by more than tolerance is replaced by
                    // projection, so a wrong pcurve alone does not reject the geometry.
                    if (pcurve != null &&
                        (face.Surface.PointAt(uv) | point) > tolerance) {
                        uv = face.Surface.PositionOf(point);
                    }
                    try {
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                            face.Surface, face.Domain, ref uv);
                    } catch { }
                    GeoPoint reconstructed = face.Surface.PointAt(uv);
                    // After projection the reconstructed point must still match. This rejects
                    // faces whose surface does not pass through the curve at all.
                    if ((reconstructed | point) > tolerance ||
                        face.Area.GetPosition(uv, boundaryInset) ==
                            RalveLin.Shapes.Border.Position.Outside) {
                        // Trace-only diagnostics for spherical faces; they do not affect the
                        // result.
                        if (IxviToTraceBRepOperationEnabled &&
                            face.Surface is RalveLin.GeoObject.SphericalSurface) {
                            GeoPoint2D alternate = new GeoPoint2D(
                                uv.x + System.Math.PI,
                                System.Math.PI - uv.y);
                            RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                                face.Surface, face.Domain, ref alternate);
                            IxviToTraceBRepOperation(
                                $"sphere section rejected sample={samples[sampleIndex]:R} gap={(reconstructed | point):R} uv={uv.x:R},{uv.y:R} bounds={face.Domain.Left:R},{face.Domain.Right:R},{face.Domain.Bottom:R},{face.Domain.Top:R} alternate={alternate.x:R},{alternate.y:R} altInside={face.Area.GetPosition(alternate, boundaryInset)} pc={pcurve?.GetType().Name}");
                        }
                        return false;
                    }
                }
                return true;
            } catch {
                return false;
            }
        }

        /// <summary>
        /// Removes the edge from every face's intersection set.
        /// </summary>
        private void IxviToRemoveIntersectionEdgeFromAllFaces(Edge edge) {
            if (edge == null || faceToIntersectionEdges == null) {
                return;
            }
            foreach (var pair in faceToIntersectionEdges.Values) {
                if (pair != null) {
                    pair.Remove(edge);
                }
            }
        }

        /// <summary>
        /// Removes the edge only from the given face's set; unknown faces are ignored.
        /// </summary>
        private void IxviToRemoveIntersectionEdgeFromFace(RalveLin.GeoObject.Face face,
                                                          Edge edge) {
            if (face == null || edge == null || faceToIntersectionEdges == null) {
                return;
            }
            Set<Edge> edges;
            if (faceToIntersectionEdges.TryGetValue(face, out edges) && edges != null) {
                edges.Remove(edge);
            }
        }

        /// <summary>
        /// A null face or edge returns true, so callers treat it as already present and create
        /// nothing. Otherwise it checks identity first, then SameEdge within the tolerance. A
        /// SameEdge exception counts as not the same.
        /// </summary>
        private bool IxviToFaceHasSameIntersectionEdge(RalveLin.GeoObject.Face face,
                                                        Edge source,
                                                        double tolerance) {
            if (face == null || source == null) {
                return true;
            }
            Set<Edge> edges;
            if (!faceToIntersectionEdges.TryGetValue(face, out edges) || edges == null) {
                return false;
            }
            foreach (Edge edge in edges) {
                if (edge == null) {
                    continue;
                }
                if (Object.ReferenceEquals(edge, source)) {
                    return true;
                }
                try {
                    if (SameEdge(edge, source, tolerance)) {
                        return true;
                    }
                } catch { }
            }
            return false;
        }

        /// <summary>
        /// Creates a face-local copy of a section edge whose geometry lies
        /// on the given face.
        /// </summary>
        private Edge IxviToCreateFaceLocalIntersectionEdge(RalveLin.GeoObject.Face face,
                                                             Edge source,
                                                             double tolerance) {
            // Returns null when the source curve does not lie on the face.
            if (!IxviToIntersectionEdgeGeometryBelongsToFace(source, face)) {
                return null;
            }

            // Gathers the source's end vertices and every vertex on the face's edges as reusable
            // vertices for the copy. If enumerating the face's edges fails, only the source's
            // vertices are passed on.
            Set<Vertex> existingVertices = new Set<Vertex>();
            if (source.Vertex1 != null) {
                existingVertices.Add(source.Vertex1);
            }
            if (source.Vertex2 != null) {
                existingVertices.Add(source.Vertex2);
            }
            try {
                var faceEdges = face.AllEdges;
                foreach (var edge in faceEdges) {
                    if (edge?.Vertex1 != null) {
                        existingVertices.Add(edge.Vertex1);
                    }
                    if (edge?.Vertex2 != null) {
                        existingVertices.Add(edge.Vertex2);
                    }
                }
            } catch { }

            Edge repaired = IxviToCreateFaceLocalBoundaryEdge(
                face, source, existingVertices, tolerance);
            if (repaired == null) {
                return null;
            }
            // The copy is marked as an intersection edge, like the edges built above.
            repaired.edgeInfo = new BRepOperation.EdgeInfo(repaired);
            repaired.edgeInfo.isIntersection = true;
            return repaired;
        }

        /// <summary>
        /// Decides how an edge appears on one face and returns whether it is now represented there.
        /// There are three outcomes. A valid owner keeps its registration. Geometry that misses the
        /// face is dropped from it. Geometry that lies on the face without a valid pcurve is
        /// replaced by an existing equivalent or a new face-local copy.
        /// </summary>
        private bool IxviToEnsureSectionEdgeImageOnCandidateFace(
                Edge edge,
                RalveLin.GeoObject.Face face,
                ref int added) {
            if (edge == null || face == null) {
                return false;
            }

            bool declaredOwner = ReferenceEquals(edge.PrimaryFace, face) ||
                                 ReferenceEquals(edge.SecondaryFace, face);
            // Declared owner with a valid pcurve: the only case where the original edge is kept on
            // the face.
            if (declaredOwner && IxviToIntersectionEdgeBelongsToFace(edge, face)) {
                IxviToEnsureIntersectionEdgeOnFace(edge, face, ref added);
                return true;
            }

            if (!IxviToIntersectionEdgeGeometryBelongsToFace(edge, face)) {
                // A non-owner face needs no cleanup, since the edge is left off it.
                if (declaredOwner) {
                    IxviToRemoveIntersectionEdgeFromFace(face, edge);
                    if (IxviToTraceBRepOperationEnabled) {
                        IxviToTraceBRepOperation(
                            "section edge rejected only on owner face " +
                            IxviToDescribeBRepEdge(edge, null) +
                            " face=" + IxviToDescribeBRepFace(face));
                    }
                }
                return false;
            }

            // The original is removed first. The duplicate check that follows then finds only
            // other edges, never this one by identity.
            IxviToRemoveIntersectionEdgeFromFace(face, edge);
            double tolerance = Math.Max(precision * 100.0, 1e-7);
            if (IxviToFaceHasSameIntersectionEdge(face, edge, tolerance)) {
                return true;
            }

            Edge repaired = IxviToCreateFaceLocalIntersectionEdge(face, edge, tolerance);
            if (repaired == null) {
                return false;
            }
            IxviToAddIntersectionEdgeToFace(face, repaired);
            ++added;
            if (IxviToTraceBRepOperationEnabled) {
                IxviToTraceBRepOperation(
                    (declaredOwner
                     ? "section edge owner image repaired "
                     : "section edge image added ") +
                    IxviToDescribeBRepEdge(repaired, face) +
                    " from=" + IxviToDescribeBRepEdge(edge, null) +
                    " face=" + IxviToDescribeBRepFace(face));
            }
            return true;
        }

        /// <summary>
        /// Re-validates every intersection edge currently listed under any face. Owner faces are
        /// tried first, then faces found near the edge's curve through the octree. An edge that no
        /// face accepts is removed everywhere.
        /// </summary>
        private void IxviToSynchronizeSectionEdgeImages() {
            if (faceToIntersectionEdges == null || faceToIntersectionEdges.Count == 0) {
                return;
            }

            // Edges are copied into a separate set first, because the loop adds to and removes
            // from the face sets it would otherwise be enumerating. Copies created during the loop
            // are not revisited in this pass.
            Set<Edge> candidates = new Set<Edge>();
            foreach (var pair in faceToIntersectionEdges.Values) {
                if (pair == null) {
                    continue;
                }
                foreach (Edge edge in pair) {
                    if (edge != null) {
                        candidates.Add(edge);
                    }
                }
            }

            int added = 0;
            foreach (Edge edge in candidates) {
                bool changed = false;
                var ownerFace1 = edge.PrimaryFace;
                var ownerFace2 = edge.SecondaryFace;
                bool owner1Ok = false;
                bool owner2Ok = false;

                if (ownerFace1 != null) {
                    owner1Ok = IxviToEnsureSectionEdgeImageOnCandidateFace(
                        edge, ownerFace1, ref added);
                    changed |= owner1Ok;
                }
                if (ownerFace2 != null && !ReferenceEquals(ownerFace2, ownerFace1)) {
                    owner2Ok = IxviToEnsureSectionEdgeImageOnCandidateFace(
                        edge, ownerFace2, ref added);
                    changed |= owner2Ok;
                }

                // Both owners accepted the edge, or it has a single owner that accepted it, so no
                // neighbour search is needed.
                if (owner1Ok &&
                    (ownerFace2 == null || ReferenceEquals(ownerFace2, ownerFace1) ||
                     owner2Ok)) {
                    continue;
                }

                // Only a curve the octree can bound is used to query nearby faces. Otherwise an
                // edge rejected by its owners is discarded below.
                var box = edge.Curve3D as IOctTreeInsertable;
                if (box != null) {
                    // The nearby items may include the owner faces again; trying them twice only
                    // repeats the same checks.
                    var nearby = GetObjectsCloseTo(box);
                    foreach (BRepItem item in nearby) {
                        var candidateFace = item?.face;
                        if (candidateFace == null) {
                            continue;
                        }
                        changed |= IxviToEnsureSectionEdgeImageOnCandidateFace(
                            edge, candidateFace, ref added);
                    }
                }

                // No owner or nearby face accepted the edge, so it is removed from every face's
                // set.
                if (!changed) {
                    IxviToRemoveIntersectionEdgeFromAllFaces(edge);
                    if (IxviToTraceBRepOperationEnabled) {
                        IxviToTraceBRepOperation(
                            "section edge discarded outside all candidate faces " +
                            IxviToDescribeBRepEdge(edge, null));
                    }
                }
            }

            // The total counts new registrations and face-local copies added in this pass.
            if (added > 0 && IxviToTraceBRepOperationEnabled) {
                IxviToTraceBRepOperation("section edge sync total added=" + added);
            }
        }

    }
}
