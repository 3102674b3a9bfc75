/*
 * Checks and bookkeeping for fillet candidates built from the shell being rounded (toRound) at a
 * fixed radius. ValidateSinglePlanePlaneCandidate and ValidateClosedCandidate rebuild a
 * candidate's vertices, repair the boundary parameter curves of its cylinder faces and their
 * neighbours, and run the strict shell validator. RunOnTransactionClone passes an operation a
 * clone of toRound with the selected edges mapped onto it. IsSharedHoleFloorGroup,
 * IsNarrowCornerFloor and HasObliqueEndPlane compare the selected edges' geometry with the radius.
 * Construction rails and calculation edges are tracked in shared lists, and DeleteCalculationEdge
 * moves every registry reference from a calculation edge to its physical replacement before
 * detaching it.
 */
using RalveLin.GeoObject;
using MathNet.Numerics.LinearAlgebra.Double;
using MathNet.Numerics.LinearAlgebra.Solvers;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class FilletStripesState
        {
            /// <summary>
            /// Accepts a candidate only after, in order: topology recalculation, per-cylinder
            /// periodic and orientation repair, boundary residual checks on the cylinders and their
            /// neighbours, a second recalculation, strict validation, a check that a new cylinder
            /// of the fillet radius appears, and a check that the source sharp edge is gone. Any
            /// failure returns false, usually with a trace; the candidate's faces may already have
            /// been modified by then.
            /// </summary>
            internal bool ValidateSinglePlanePlaneCandidate(Shell candidate, string sourceName, ref SourceLineScope line)
            {
                if (candidate is null)
                {
                    return false;
                }

                CandidateCheckScope pending = default;
                // The tolerance scales with the radius but has a floor. For radius 2 the radius
                // term is 2e-7, and that value is used whenever it exceeds eps*100.
                pending.strictTolerance = Math.Max(Precision.eps * 100.0, radius * 1e-7);
                try
                {
                    // Cached edges and vertices are rebuilt first so the face and edge walks below
                    // see the candidate's current topology. An exception here means the topology
                    // cannot be built, so the candidate is rejected.
                    candidate.ClearEdgeCache();
                    candidate.RecalcVertices();
                }
                catch
                {
                    WriteTrace("single plane-plane " + sourceName + " rejected while recalculating topology");
                    return false;
                }

                // Collects every face sharing an edge with a cylinder face. Reversing or
                // reprojecting a cylinder's boundary can move shared edges, so these neighbours
                // are rechecked after the cylinder loop. The set keeps each face once even when it
                // touches several cylinder edges.
                HashSet<Face> geometryDependentFaces = new();
                foreach (Face contractFace in candidate.Faces)
                {
                    if (contractFace?.Surface is ICylinder)
                    {
                        foreach (Edge edge in contractFace.AllEdges)
                        {
                            Face other = edge?.OtherFace(contractFace);
                            if (other?.Surface is not null)
                            {
                                geometryDependentFaces.Add(other);
                            }
                        }

                        // Periodic boundary curves on the cylinder are normalized before the
                        // orientation and residual checks, because both checks read those curves.
                        if (!contractFace.IxviToNormalizePeriodicBoundaryPCurves(pending.strictTolerance, out string normalizeReason))
                        {
                            WriteTrace("single plane-plane " + sourceName + " periodic reject: " + normalizeReason);
                            return false;
                        }

                        // Counts edges where the cylinder normal and the neighbour's normal,
                        // sampled at the edge's curve midpoint, are nearly parallel (dot >= 0.98)
                        // or nearly opposite (dot <= -0.98). Edges between these bounds, and edges
                        // whose evaluation throws, are ignored.
                        int positive = 0, negative = 0;
                        foreach (Edge edge in contractFace.AllEdges)
                        {
                            Face other = edge?.OtherFace(contractFace);
                            if (edge?.Curve3D is null || other?.Surface is null) continue;
                            try
                            {
                                GeoPoint position = edge.Curve3D.PointAt(0.5);
                                GeoVector a = contractFace.Surface.GetNormal(contractFace.Surface.PositionOf(position)).Normalized;
                                GeoVector b = other.Surface.GetNormal(other.Surface.PositionOf(position)).Normalized;
                                double dot = a * b;
                                if (dot >= 0.98) positive++;
                                else if (dot <= -0.98) negative++;
                            }
                            catch { }
                        }
                        // A cylinder whose normal opposes at least two neighbours and agrees with
                        // none is treated as inside-out. One agreeing edge is enough to leave the
                        // orientation unchanged.
                        if (negative >= 2 && positive == 0)
                        {
                            string reason = null;
                            string normalReason = null;
                            bool reversed = contractFace.IxviToReverseSurfaceNormalKeepingValidatedTopology(out reason);
                            // Reversing the surface normal changes the (u,v) encoding used by the
                            // selected outer boundary.  Rebuild the directed parametric trim
                            // immediately, before the global strict validator observes the
                            // topology with an orientation/boundary mismatch and falls back.
                            bool normalized = reversed && contractFace.IxviToNormalizePeriodicBoundaryPCurves(pending.strictTolerance, out normalReason);
                            if (!reversed || !normalized)
                            {
                                WriteTrace("single plane-plane " + sourceName + " cylinder orientation reject: " + (reason ?? normalReason));
                                return false;
                            }
                        }

                        // Measures how far the boundary's 3D edges and its parameter-space trims
                        // disagree. A non-finite residual skips the repair below rather than
                        // rejecting.
                        double maxResidual = IxviToBoundaryPcurveResidual(contractFace);
                        double radiusAbs = Math.Abs(((ICylinder)contractFace.Surface).Radius);
                        // For cylinder faces the limit is the larger of 100 times the strict
                        // tolerance and half the radius. With radius 2 the limit is usually 1, so
                        // only a gross mismatch triggers reprojection.
                        double residualLimit = Math.Max(pending.strictTolerance * 100.0, radiusAbs * 0.5);
                        if (double.IsFinite(maxResidual) && maxResidual > residualLimit)
                        {
                            // Reprojection is tried on a clone first. The live face is reprojected
                            // only if the clone's residual falls below a tenth of the current one.
                            // Example: a residual of 3.0 needs the clone to reach under 0.3.
                            Face direct = contractFace.Clone() as Face;
                            if (direct is null || !IxviToReprojectBoundaryPCurves(direct, pending.strictTolerance))
                            {
                                return false;
                            }
                            double directResidual = IxviToBoundaryPcurveResidual(direct);
                            if (!double.IsFinite(directResidual)
                                || directResidual >= maxResidual * 0.1
                                || !IxviToReprojectBoundaryPCurves(contractFace, pending.strictTolerance))
                            {
                                return false;
                            }
                        }
                    }
                }

                // Revalidate only the neighbouring faces' 3D↔UV boundary contract.
                foreach (Face incidentFace in geometryDependentFaces)
                {
                    // Neighbouring faces get the tighter limit of 100 times the strict tolerance,
                    // with no radius term. Otherwise the clone-then-commit reprojection is the
                    // same as for the cylinder faces.
                    double maxResidual = IxviToBoundaryPcurveResidual(incidentFace);
                    double residualLimit = pending.strictTolerance * 100.0;
                    if (double.IsFinite(maxResidual) && maxResidual > residualLimit)
                    {
                        Face direct = incidentFace.Clone() as Face;
                        if (direct is null || !IxviToReprojectBoundaryPCurves(direct, pending.strictTolerance))
                        {
                            return false;
                        }
                        double directResidual = IxviToBoundaryPcurveResidual(direct);
                        if (!double.IsFinite(directResidual)
                            || directResidual >= maxResidual * 0.1
                            || !IxviToReprojectBoundaryPCurves(incidentFace, pending.strictTolerance))
                        {
                            return false;
                        }
                    }
                }

                try
                {
                    // Reversal and reprojection changed edges and trims, so the caches are rebuilt
                    // again before the strict validator reads them.
                    candidate.ClearEdgeCache();
                    candidate.RecalcVertices();
                }
                catch
                {
                    WriteTrace("single plane-plane " + sourceName + " rejected after periodic normalization");
                    return false;
                }

                if (!BRepDiagnostics.ValidateShellStrict(candidate, pending.strictTolerance, out string strictReason))
                {
                    WriteTrace("single plane-plane " + sourceName + " strict reject: " + strictReason);
                    return false;
                }

                // CountMatchingCylinders reads sourceDirection from the scope, so this unit
                // direction of the source edge must be set before either count is taken. A
                // zero-length source edge rejects the candidate without a trace.
                pending.sourceDirection = line.edge.Vertex2.Position - line.edge.Vertex1.Position;
                if (pending.sourceDirection.IsNullVector())
                {
                    return false;
                }
                pending.sourceDirection.Norm();

                // Comparing with the input shell means a cylinder of the fillet radius that
                // already existed does not count. The candidate must add at least one new matching
                // cylinder.
                int inputCylinders = CountMatchingCylinders(toRound, ref pending);
                int outputCylinders = CountMatchingCylinders(candidate, ref pending);
                if (outputCylinders <= inputCylinders)
                {
                    WriteTrace("single plane-plane " + sourceName + " rejected: exact R cylinder was not added");
                    return false;
                }

                // Any candidate edge whose endpoints coincide with the source edge's endpoints, in
                // either direction, within max(radius*1e-6, eps*1000), means the sharp edge was
                // not replaced. Only endpoints are compared, not the curve between them.
                double collinearityTolerance = Math.Max(radius * 1e-6, Precision.eps * 1000.0);
                GeoPoint sourceStart = line.edge.Vertex1.Position;
                GeoPoint sourceEnd = line.edge.Vertex2.Position;
                foreach (Edge edge in candidate.Edges)
                {
                    if (edge?.Vertex1 is null || edge.Vertex2 is null)
                    {
                        continue;
                    }

                    GeoPoint start = edge.Vertex1.Position;
                    GeoPoint end = edge.Vertex2.Position;
                    bool sameOrientation =
                        (start | sourceStart) <= collinearityTolerance
                        && (end | sourceEnd) <= collinearityTolerance;
                    bool oppositeOrientation =
                        (start | sourceEnd) <= collinearityTolerance
                        && (end | sourceStart) <= collinearityTolerance;
                    if (sameOrientation || oppositeOrientation)
                    {
                        WriteTrace("single plane-plane " + sourceName + " rejected: original sharp edge remains");
                        return false;
                    }
                }

                WriteTrace("single plane-plane " + sourceName + " accepted faces=" + candidate.Faces.Length + " cylinders=" + outputCylinders);
                return true;
            }

            /// <summary>
            /// Counts faces that are cylinders, or linear extrusions whose canonical form is a
            /// cylinder, with the fillet radius and an axis parallel to pending.sourceDirection.
            /// Extrusions whose conversion throws are skipped.
            /// </summary>
            internal int CountMatchingCylinders(Shell shell, ref CandidateCheckScope pending)
            {
                int count = 0;
                foreach (Face face in shell.Faces)
                {
                    ICylinder cylinder = face?.Surface as ICylinder;
                    if (cylinder is null && face?.Surface is SurfaceOfLinearExtrusion extrusion)
                    {
                        try
                        {
                            cylinder = extrusion.GetCanonicalForm(pending.strictTolerance, face.GetUVBounds()) as ICylinder;
                        }
                        catch
                        {
                            cylinder = null;
                        }
                    }

                    if (cylinder is null)
                    {
                        continue;
                    }

                    // The radius must match within max(radius*1e-6, strict tolerance). For radius
                    // 2 with a strict tolerance of 2e-7 this allows 2e-6.
                    double radiusTolerance = Math.Max(radius * 1e-6, pending.strictTolerance);
                    if (Math.Abs(cylinder.Radius - radius) > radiusTolerance)
                    {
                        continue;
                    }

                    GeoVector axis = cylinder.Axis.Direction;
                    if (axis.IsNullVector())
                    {
                        continue;
                    }
                    axis.Norm();
                    // The axis counts as parallel when the absolute cosine to the source direction
                    // is within 1e-6 of 1, so axes pointing either way along the edge match.
                    if (Math.Abs(Math.Abs(axis * pending.sourceDirection) - 1.0) <= 1e-6)
                    {
                        count++;
                    }
                }
                return count;
            }

            /// <summary>
            /// Returns true when an endpoint of the source edge lies on a planar face of toRound,
            /// other than the edge's two adjacent faces, whose normal is neither perpendicular nor
            /// parallel to the edge direction.
            /// </summary>
            internal bool HasObliqueEndPlane(ref SourceLineScope line)
            {
                GeoPoint[] endpointVertices = new GeoPoint[] { line.edge.Vertex1.Position, line.edge.Vertex2.Position };
                Face[] peerFaces = toRound.Faces;
                // Point containment uses a looser tolerance than the validators, max(radius*1e-4,
                // eps*1000), so an endpoint lying on an end plane within that distance is found.
                double tolerance = Math.Max(radius * 1e-4, Precision.eps * 1000.0);
                for (int i = 0; i < endpointVertices.Length; i++)
                {
                    for (int j = 0; j < peerFaces.Length; j++)
                    {
                        Face face = peerFaces[j];
                        if (face is null || ReferenceEquals(face, line.edge.PrimaryFace) || ReferenceEquals(face, line.edge.SecondaryFace))
                        {
                            continue;
                        }

                        if (face.Surface is not PlaneSurface || !FaceContainsPoint3D(face, endpointVertices[i], tolerance))
                        {
                            continue;
                        }

                        GeoVector faceNormal = face.Surface.GetNormal(face.Surface.PositionOf(endpointVertices[i]));
                        if (faceNormal.IsNullVector())
                        {
                            continue;
                        }
                        faceNormal.Norm();
                        // The absolute cosine of the face normal against line.edgeDirection is
                        // used. An end plane square to the edge gives cosine 1, a plane containing
                        // the edge direction gives 0, and both are excluded. A 45-degree plane
                        // gives about 0.707 and counts as oblique.
                        double cosine = Math.Abs(faceNormal * line.edgeDirection);
                        if (cosine > 1e-6 && cosine < 0.9999)
                        {
                            return true;
                        }
                    }
                }
                return false;
            }

            /// <summary>
            /// Validates a closed result. Open edges other than poles, or a failed consistency
            /// check, reject at once. A strict failure is tolerated only when toRound itself fails
            /// the strict check and cxc, called with the input's reason and the candidate's reason,
            /// returns true. Any exception is traced and returns false.
            /// </summary>
            internal bool ValidateClosedCandidate(Shell candidate, string sourceName)
            {
                if (candidate is null)
                {
                    return false;
                }

                try
                {
                    candidate.ClearEdgeCache();
                    candidate.RecalcVertices();
                    if (candidate.OpenEdgesExceptPoles.Length != 0 || !candidate.CheckConsistency())
                    {
                        WriteTrace(sourceName + " rejected by closed-shell consistency validation");
                        return false;
                    }

                    double tolerance = Math.Max(Precision.eps * 100.0, radius * 1e-7);
                    if (!BRepDiagnostics.ValidateShellStrict(candidate, tolerance, out string reason))
                    {
                        bool inputAcceptedStrict = BRepDiagnostics.ValidateShellStrict(
                            toRound,
                            tolerance,
                            out string inputReason);
                        // If the input passes the strict check, every strict failure of the
                        // candidate is a rejection. The cxc comparison is consulted only for an
                        // input that already fails it.
                        if (inputAcceptedStrict || !cxc(inputReason, reason))
                        {
                            WriteTrace(sourceName + " strict reject: " + reason);
                            return false;
                        }
                        WriteTrace(sourceName + " accepted without increasing pre-existing strict BRep errors");
                    }
                    return true;
                }
                catch (Exception ex)
                {
                    WriteTrace(sourceName + " validation exception: " + ex.GetType().Name);
                    return false;
                }
            }

            /// <summary>
            /// Runs the operation on a clone of toRound, so the operation receives cloned topology,
            /// the selected edges translated into that clone, and the radius. Returns the
            /// operation's shell, or null on a missing operation, a failed mapping, or any
            /// exception, which is traced.
            /// </summary>
            internal Shell RunOnTransactionClone(
                Func<Shell, Edge[], double, Shell?> operation,
                string sourceName)
            {
                if (operation is null)
                {
                    return null;
                }

                try
                {
                    Dictionary<Edge, Edge> generatedEdges = new();
                    Dictionary<Vertex, Vertex> vertexMap = new();
                    Dictionary<Face, Face> faceMap = new();
                    // Clone fills the three maps from original to cloned edges, vertices and
                    // faces. The edge map is what translates the selected edges below.
                    Shell transactionShell = toRound.Clone(generatedEdges, vertexMap, faceMap);
                    // A face map smaller or larger than the face count means some face was not
                    // paired with its copy, so the clone is rejected.
                    if (transactionShell is null || faceMap.Count != toRound.Faces.Length)
                    {
                        WriteTrace(sourceName + " transactional clone rejected");
                        return null;
                    }

                    Edge[] transactionEdges = new Edge[edges.Length];
                    // Every selected edge must map to a non-null cloned edge. One null or missing
                    // mapping aborts the whole run, so the operation never sees a partial edge
                    // set.
                    for (int index = 0; index < edges.Length; index++)
                    {
                        if (edges[index] is null
                            || !generatedEdges.TryGetValue(edges[index], out Edge mapped)
                            || mapped is null)
                        {
                            WriteTrace(sourceName + " transactional edge mapping rejected");
                            return null;
                        }
                        transactionEdges[index] = mapped;
                    }

                    return operation(transactionShell, transactionEdges, radius);
                }
                catch (Exception ex)
                {
                    WriteTrace(sourceName + " transactional exception: " + ex.GetType().Name);
                    return null;
                }
            }

            /// <summary>
            /// True when the selected edges form exactly one hole loop of a shared planar floor,
            /// every wall along the hole is a plane, cylinder or linear extrusion, and the radius
            /// reaches at least the shallowest wall depth.
            /// </summary>
            internal bool IsSharedHoleFloorGroup()
            {
                // Fewer than two edges, no common planar face, or a floor without holes rule the
                // group out.
                if (edges.Length < 2
                    || !TryGetCommonPlanarFace(edges, out Face floorFace, out PlaneSurface supportPlane)
                    || floorFace.HoleCount == 0)
                {
                    return false;
                }

                HashSet<Edge> selected = new HashSet<Edge>(edges);
                bool selectedEdgesAreSharedHole = false;
                for (int hole = 0; hole < floorFace.HoleCount; hole++)
                {
                    Edge[] holeEdges = floorFace.HoleEdges(hole);
                    // The selection must equal the hole loop exactly. The set removes duplicate
                    // selections first, so the length test compares distinct edges.
                    if (holeEdges is not null && holeEdges.Length == selected.Count && selected.SetEquals(holeEdges))
                    {
                        selectedEdgesAreSharedHole = true;
                        break;
                    }
                }
                if (!selectedEdgesAreSharedHole)
                {
                    return false;
                }

                // Each wall's depth is the largest distance of its vertices from the floor plane.
                // floorDepth keeps the smallest of these. A wall with zero, near-zero or
                // non-finite depth rejects the group.
                double floorDepth = double.MaxValue;
                foreach (Edge edge in edges)
                {
                    Face other = edge?.OtherFace(floorFace);
                    if (other is null || ((other.Surface as PlaneSurface) is null && (other.Surface as ICylinder) is null && (other.Surface as SurfaceOfLinearExtrusion) is null))
                    {
                        return false;
                    }

                    double offset = 0.0;
                    foreach (Vertex vertex in other.Vertices)
                    {
                        offset = Math.Max(offset, Math.Abs(supportPlane.Plane.Distance(vertex.Position)));
                    }
                    if (double.IsFinite(offset) && offset > Precision.eps)
                    {
                        floorDepth = Math.Min(floorDepth, offset);
                    }
                    else
                    {
                        return false;
                    }
                }

                double distanceTolerance = Math.Max(Precision.eps * 1000.0, floorDepth * 1e-8);
                // Example: walls 3 and 5 deep give floorDepth 3. Radius 3 passes, as does any
                // radius within the small tolerance below 3, while radius 2.5 fails.
                return double.IsFinite(floorDepth) && Math.Abs(radius) >= floorDepth - distanceTolerance;
            }

            /// <summary>
            /// Single throws unless exactly one selected edge has v as an endpoint, so v must be an
            /// end of exactly one selected edge.
            /// </summary>
            internal bool HasTangentFacesAt(Vertex v)
            {
                Edge edge = edges.Single(e =>
                    ReferenceEquals(e.Vertex1, v) || ReferenceEquals(e.Vertex2, v));
                // The two faces count as tangent at v when their unit normals there have a dot
                // product above 0.9999999999, meaning normals pointing the same way. Opposite
                // normals give a dot near -1 and return false.
                return edge.PrimaryFace.Surface.GetNormal(edge.PrimaryFace.Surface.PositionOf(v.Position)).Normalized *
                    edge.SecondaryFace.Surface.GetNormal(edge.SecondaryFace.Surface.PositionOf(v.Position)).Normalized
                    > 0.9999999999;
            }

            /// <summary>
            /// Recognizes three straight selected edges on one planar face bounded by exactly four
            /// edges, chained as side, middle, side, with the middle square to two parallel sides.
            /// It returns true when the fillet diameter covers the middle edge's length. Any group
            /// flagged allInward is excluded at once.
            /// </summary>
            internal bool IsNarrowCornerFloor()
            {
                if (allInward || edges.Length != 3 || !TryGetCommonPlanarFace(edges, out Face commonFace, out PlaneSurface commonPlaneSurface))
                {
                    return false;
                }

                if (commonFace is null || commonFace.AllEdges is null || commonFace.AllEdges.Length != 4)
                {
                    return false;
                }

                Dictionary<Vertex, List<Edge>> vertexEdgeMap = new Dictionary<Vertex, List<Edge>>();
                foreach (Edge edge in edges)
                {
                    if (edge is null || edge.Vertex1 is null || edge.Vertex2 is null || edge.Curve3D is not Line || edge.PrimaryFace is null || edge.SecondaryFace is null)
                    {
                        return false;
                    }

                    // Normals of both adjacent faces are sampled at the edge midpoint, and their
                    // cross product is compared with the edge direction.
                    GeoPoint sampleAt = edge.Curve3D.PointAt(0.5);
                    GeoVector n1 = edge.PrimaryFace.Surface.GetNormal(edge.PrimaryFace.Surface.PositionOf(sampleAt));
                    GeoVector n2 = edge.SecondaryFace.Surface.GetNormal(edge.SecondaryFace.Surface.PositionOf(sampleAt));
                    GeoVector edgeVector = edge.Curve3D.DirectionAt(0.5);
                    if (n1.IsNullVector() || n2.IsNullVector() || edgeVector.IsNullVector())
                    {
                        return false;
                    }

                    n1.Norm();
                    n2.Norm();
                    edgeVector.Norm();

                    GeoVector cross = n1 ^ n2;
                    double signedComparison = edgeVector * cross;
                    // Tangent faces or an edge perpendicular to the normals' cross product leave
                    // the side undefined, so the group is rejected.
                    if (cross.Length < 1e-8 || Math.Abs(signedComparison) < 1e-8)
                    {
                        return false;
                    }

                    // Combines the sign of the cross-product test with the edge's direction on its
                    // primary face. Every selected edge must give true, so the whole chain has to
                    // turn the same way.
                    bool primaryIsInside = edge.Forward(edge.PrimaryFace) == (signedComparison > 0);
                    if (!primaryIsInside)
                    {
                        return false;
                    }

                    // Records, for each vertex, the selected edges that use it. A three-edge chain
                    // has two end vertices used once and two inner vertices used twice.
                    if (!vertexEdgeMap.TryGetValue(edge.Vertex1, out List<Edge> edgesV))
                    {
                        vertexEdgeMap[edge.Vertex1] = edgesV = new List<Edge>();
                    }
                    edgesV.Add(edge);

                    if (!vertexEdgeMap.TryGetValue(edge.Vertex2, out List<Edge> edgesV2))
                    {
                        vertexEdgeMap[edge.Vertex2] = edgesV2 = new List<Edge>();
                    }
                    edgesV2.Add(edge);
                }

                int valence1Count = 0;
                int valence2Count = 0;

                foreach (KeyValuePair<Vertex, List<Edge>> kvp in vertexEdgeMap)
                {
                    int faceEdgeCount = kvp.Value.Count;

                    // A vertex shared by three edges, as in a closed triangle or a star, falls
                    // into the else branch and rejects the group.
                    if (faceEdgeCount == 1)
                    {
                        valence1Count++;
                    }
                    else if (faceEdgeCount == 2)
                    {
                        valence2Count++;
                    }
                    else
                    {
                        return false;
                    }
                }

                // Exactly two ends and two inner vertices are required. Two disjoint pieces fail
                // here, since they produce four ends.
                if (valence1Count != 2 || valence2Count != 2)
                {
                    return false;
                }

                Edge middleEdge = null;
                List<Edge> sideEdges = new List<Edge>();
                for (int i = 0; i < edges.Length; i++)
                {
                    Edge edge = edges[i];
                    bool startIsValence2 = vertexEdgeMap[edge.Vertex1].Count == 2;
                    bool endIsValence2 = vertexEdgeMap[edge.Vertex2].Count == 2;

                    // The edge whose both vertices are inner is the middle of the chain. A second
                    // such edge rejects the group, and the other edges become the sides.
                    if (startIsValence2 && endIsValence2)
                    {
                        if (middleEdge is not null)
                        {
                            return false;
                        }

                        middleEdge = edge;
                    }
                    else
                    {
                        sideEdges.Add(edge);
                    }
                }

                if (middleEdge is null || sideEdges.Count != 2)
                {
                    return false;
                }

                GeoVector middleDirection = middleEdge.Vertex2.Position - middleEdge.Vertex1.Position;
                GeoVector side1Direction = sideEdges[0].Vertex2.Position - sideEdges[0].Vertex1.Position;
                GeoVector side2Direction = sideEdges[1].Vertex2.Position - sideEdges[1].Vertex1.Position;

                if (middleDirection.IsNullVector() || side1Direction.IsNullVector() || side2Direction.IsNullVector())
                {
                    return false;
                }

                middleDirection.Norm();
                side1Direction.Norm();
                side2Direction.Norm();

                // The middle must be perpendicular to both sides within 1e-6, and the sides
                // parallel within an absolute cosine of 0.999999. Sides pointing the same way or
                // opposite ways both qualify.
                if (Math.Abs(middleDirection * side1Direction) > 1e-6 || Math.Abs(middleDirection * side2Direction) > 1e-6)
                {
                    return false;
                }

                if (Math.Abs(side1Direction * side2Direction) < 0.999999)
                {
                    return false;
                }

                double middleLength = middleEdge.Vertex1.Position | middleEdge.Vertex2.Position;
                double middleLengthTolerance = Math.Max(middleLength * 1e-9, Precision.eps * 1000.0);
                // Example: a middle edge of length 4 with radius 2 passes, since 2*2 >= 4 minus a
                // small tolerance, while radius 1.9 gives 3.8 and fails.
                return 2.0 * Math.Abs(radius) >= middleLength - middleLengthTolerance;
            }

            /// <summary>
            /// Supplies the parameter curve where a fillet of the given radius touches the support
            /// face. For non-conical surfaces the clone of the offset curve is used unchanged. For
            /// cones the center curve is projected onto the surface and checked at sample points.
            /// </summary>
            internal bool TryGetContactPCurve(
                Face supportFace,
                ICurve centerCurve,
                Curve2D.ICurve2D offsetPCurve,
                double expectedRadius,
                out Curve2D.ICurve2D contactPCurve)
            {
                // contactPCurve is set before any check. A false return can therefore still leave
                // the clone of offsetPCurve in it, and it is replaced only on a successful cone
                // projection.
                contactPCurve = offsetPCurve is null ? null : (Curve2D.ICurve2D)offsetPCurve.Clone();
                if (supportFace?.Surface is null || centerCurve is null || contactPCurve is null)
                {
                    return false;
                }
                if (supportFace.Surface is not ConicalSurface)
                {
                    return true;
                }
                try
                {
                    Curve2D.ICurve2D projected = supportFace.Surface.GetProjectedCurve(centerCurve, 0.0);
                    if (projected is null)
                    {
                        return false;
                    }
                    // Nine parameters from 0 to 1 in steps of 1/8 are sampled. At each one the
                    // projected contact point must lie |expectedRadius| from the center within
                    // max(|r|*1e-4, eps*1000). For r = 5 that allows 5e-4.
                    double residualTolerance = Math.Max(Math.Abs(expectedRadius) * 1e-4, Precision.eps * 1000.0);
                    for (int sample = 0; sample <= 8; sample++)
                    {
                        double parameter = sample / 8.0;
                        GeoPoint center = centerCurve.PointAt(parameter);
                        GeoPoint contact = supportFace.Surface.PointAt(projected.PointAt(parameter));
                        if (Math.Abs((contact | center) - Math.Abs(expectedRadius)) > residualTolerance)
                        {
                            return false;
                        }
                    }
                    contactPCurve = projected;
                    return true;
                }
                catch (Exception ex)
                {
                    WriteTrace("conical contact projection threw " + ex.GetType().Name + ": " + ex.Message);
                    return false;
                }
            }

            internal void RegisterConstructionRail(ICurve curve)
            {
                if (curve is null)
                {
                    return;
                }
                // The curve is marked as a construction-only rail even when it is already listed.
                // It is added to roundEdgesConstructionRails only when cxe returns false for the
                // list and the curve.
                IxviToMarkConstructionOnlyRail(curve);
                if (!cxe(roundEdgesConstructionRails, curve))
                {
                    roundEdgesConstructionRails.Add(curve);
                }
            }

            /// <summary>
            /// A calculation edge's curve is marked as a calculation rail and also registered as a
            /// construction rail, which DeleteCalculationEdge relies on when it retires the curve.
            /// The edge itself is appended with no duplicate check.
            /// </summary>
            internal void RegisterCalculationEdge(Edge edge)
            {
                if (edge?.Curve3D is null)
                {
                    return;
                }
                IxviToMarkCalculationRail(edge.Curve3D);
                roundEdgesCalculationEdges.Add(edge);
                RegisterConstructionRail(edge.Curve3D);
            }

            internal void RetireConstructionRail(ICurve curve, string stage)
            {
                if (curve is null)
                {
                    return;
                }
                // Walks backwards so RemoveAt does not shift entries still to be visited. Every
                // reference-equal entry is removed, not just the first. The trace is written even
                // when nothing matched.
                for (int index = roundEdgesConstructionRails.Count - 1; index >= 0; index--)
                {
                    if (ReferenceEquals(roundEdgesConstructionRails[index], curve))
                    {
                        roundEdgesConstructionRails.RemoveAt(index);
                    }
                }
                WriteTrace("construction rail retired stage=" + (stage ?? "unknown") + " type=" + curve.GetType().Name);
            }

            internal void ReleaseConstructionRails(string stage)
            {
                // Empties the construction-rail list from last to first, writing one trace per
                // curve, including null entries.
                for (int index = roundEdgesConstructionRails.Count - 1; index >= 0; index--)
                {
                    ICurve curve = roundEdgesConstructionRails[index];
                    roundEdgesConstructionRails.RemoveAt(index);
                    WriteTrace("construction rail released stage=" + (stage ?? "unknown") + " type=" + (curve?.GetType().Name ?? "null"));
                }
            }

            /// <summary>
            /// Removes a tracked calculation edge once its faces no longer use it. Registry entries
            /// keyed by or pointing at the edge are first redirected to physicalReplacement, or
            /// cleared when that is null. The method then detaches the edge and returns true only
            /// when no face, vertex, registry or rail list still refers to it. A null edge counts
            /// as already deleted.
            /// </summary>
            internal bool DeleteCalculationEdge(Edge calculationEdge, Edge physicalReplacement, IEnumerable<Face> facesToAudit, string stage)
            {
                if (calculationEdge is null)
                {
                    return true;
                }
                // Only edges registered through RegisterCalculationEdge whose curve still carries
                // the calculation-rail mark may be deleted.
                if (!roundEdgesCalculationEdges.Contains(calculationEdge)
                    || calculationEdge.Curve3D is null
                    || !IxviToIsCalculationRail(calculationEdge.Curve3D))
                {
                    WriteTrace("refused deletion of untracked calculation edge stage=" + (stage ?? "unknown") + " edge=" + calculationEdge.GetHashCode());
                    return false;
                }

                // A replacement that is the edge itself, or shares its 3D curve, would be detached
                // or retired with it, so the call is refused before any registry changes.
                if (ReferenceEquals(calculationEdge, physicalReplacement)
                    || (physicalReplacement?.Curve3D is not null
                        && ReferenceEquals(calculationEdge.Curve3D, physicalReplacement.Curve3D)))
                {
                    WriteTrace("refused calculation edge self-promotion stage=" + (stage ?? "unknown"));
                    return false;
                }

                // Support faces and raw fillet data move to the replacement only when the
                // replacement has no entry of its own. An existing entry wins, and with a null
                // replacement the data is dropped.
                if (tangentialIntersectionEdges.TryGetValue(calculationEdge, out Tuple<Face, Face> supports))
                {
                    tangentialIntersectionEdges.Remove(calculationEdge);
                    if (physicalReplacement is not null && !tangentialIntersectionEdges.ContainsKey(physicalReplacement))
                    {
                        tangentialIntersectionEdges[physicalReplacement] = supports;
                    }
                }
                if (rawFillets.TryGetValue(calculationEdge, out Tuple<ICurve, Face> raw))
                {
                    rawFillets.Remove(calculationEdge);
                    if (physicalReplacement is not null && !rawFillets.ContainsKey(physicalReplacement))
                    {
                        rawFillets[physicalReplacement] = raw;
                    }
                }
                // Stripe references are overwritten unconditionally, so a null replacement clears
                // the matching stripe fields to null.
                foreach (IxviToFilletStripeData stripe in filletStripes.Values)
                {
                    if (stripe is null)
                    {
                        continue;
                    }
                    if (ReferenceEquals(stripe.TangentRailOnSupport1, calculationEdge))
                    {
                        stripe.TangentRailOnSupport1 = physicalReplacement;
                    }
                    if (ReferenceEquals(stripe.TangentRailOnSupport2, calculationEdge))
                    {
                        stripe.TangentRailOnSupport2 = physicalReplacement;
                    }
                    if (ReferenceEquals(stripe.SectionEdge1, calculationEdge))
                    {
                        stripe.SectionEdge1 = physicalReplacement;
                    }
                    if (ReferenceEquals(stripe.SectionEdge2, calculationEdge))
                    {
                        stripe.SectionEdge2 = physicalReplacement;
                    }
                }
                // An entry whose source is the edge itself moves to the replacement with the
                // replacement as its own source. Other sources move unchanged.
                if (collapsedTerminalBoundarySources.TryGetValue(calculationEdge, out Edge collapsedSource))
                {
                    collapsedTerminalBoundarySources.Remove(calculationEdge);
                    if (physicalReplacement is not null)
                    {
                        collapsedTerminalBoundarySources[physicalReplacement] =
                            ReferenceEquals(collapsedSource, calculationEdge) ? physicalReplacement : collapsedSource;
                    }
                }
                // Keys are copied with ToArray because the loop changes the dictionary. Entries
                // whose source is the deleted edge are redirected, or removed when there is no
                // replacement.
                foreach (Edge key in collapsedTerminalBoundarySources.Keys.Where(key => ReferenceEquals(collapsedTerminalBoundarySources[key], calculationEdge)).ToArray())
                {
                    if (physicalReplacement is null)
                    {
                        collapsedTerminalBoundarySources.Remove(key);
                    }
                    else
                    {
                        collapsedTerminalBoundarySources[key] = physicalReplacement;
                    }
                }
                if (degenerateFilletCenters.TryGetValue(calculationEdge, out GeoPoint degenerateCenter))
                {
                    degenerateFilletCenters.Remove(calculationEdge);
                    if (physicalReplacement is not null)
                    {
                        degenerateFilletCenters[physicalReplacement] = degenerateCenter;
                    }
                }
                // Each occurrence is replaced at the same index, keeping the list order, unless
                // the replacement is already listed. In that case the occurrence is only removed.
                foreach (List<Edge> edgeList in joiningVertices.Values)
                {
                    if (edgeList is null)
                    {
                        continue;
                    }
                    for (int index = edgeList.Count - 1; index >= 0; index--)
                    {
                        if (ReferenceEquals(edgeList[index], calculationEdge))
                        {
                            edgeList.RemoveAt(index);
                            if (physicalReplacement is not null && !edgeList.Contains(physicalReplacement))
                            {
                                edgeList.Insert(index, physicalReplacement);
                            }
                        }
                    }
                }

                // Faces to audit are the caller's distinct non-null faces plus the edge's own
                // primary and secondary faces. A null facesToAudit leaves just those two.
                List<Face> affectedFaces = facesToAudit?
                    .Where(face => face is not null)
                    .Distinct()
                    .ToList() ?? new List<Face>();
                if (calculationEdge.PrimaryFace is not null && !affectedFaces.Contains(calculationEdge.PrimaryFace))
                {
                    affectedFaces.Add(calculationEdge.PrimaryFace);
                }
                if (calculationEdge.SecondaryFace is not null && !affectedFaces.Contains(calculationEdge.SecondaryFace))
                {
                    affectedFaces.Add(calculationEdge.SecondaryFace);
                }

                // Deletion is refused while any audited face still lists the edge among its edges.
                // The faces must be rebuilt without it first, and registry changes made above
                // remain in place.
                foreach (Face face in affectedFaces)
                {
                    if (face.AllEdges.Any(edge => ReferenceEquals(edge, calculationEdge)))
                    {
                        WriteTrace("calculation edge survived face replacement stage=" + (stage ?? "unknown") + " edge=" + calculationEdge.GetHashCode() + " face=" + face.GetHashCode());
                        return false;
                    }
                }

                // Only the edge's own faces are disconnected. Vertex links, the construction rail
                // and the calculation-edge tracking are removed next, in that order.
                foreach (Face face in affectedFaces)
                {
                    if (ReferenceEquals(calculationEdge.PrimaryFace, face)
                        || ReferenceEquals(calculationEdge.SecondaryFace, face))
                    {
                        calculationEdge.DisconnectFromFace(face);
                    }
                }
                calculationEdge.DisconnectFromVertices();
                RetireConstructionRail(calculationEdge.Curve3D, stage);
                roundEdgesCalculationEdges.Remove(calculationEdge);

                // After disconnecting, this rechecks face links, vertex edge lists, every registry
                // and the rail list. Any surviving reference makes the result false, and each flag
                // is written to the trace.
                bool anyFaceStillUsesEdge = calculationEdge.PrimaryFace is not null
                    || calculationEdge.SecondaryFace is not null
                    || affectedFaces.Any(face => face.AllEdges.Any(edge => ReferenceEquals(edge, calculationEdge)));
                bool anyVertexStillUsesEdge = calculationEdge.Vertex1?.Edges.Any(edge => ReferenceEquals(edge, calculationEdge)) == true
                    || calculationEdge.Vertex2?.Edges.Any(edge => ReferenceEquals(edge, calculationEdge)) == true;
                bool anyRegistryStillUsesEdge = tangentialIntersectionEdges.ContainsKey(calculationEdge)
                    || rawFillets.ContainsKey(calculationEdge)
                    || collapsedTerminalBoundarySources.ContainsKey(calculationEdge)
                    || degenerateFilletCenters.ContainsKey(calculationEdge)
                    || collapsedTerminalBoundarySources.Values.Any(edge => ReferenceEquals(edge, calculationEdge))
                    || joiningVertices.Values.Any(list => list?.Any(edge => ReferenceEquals(edge, calculationEdge)) == true)
                    || filletStripes.Values.Any(stripe => stripe is not null && (
                        ReferenceEquals(stripe.TangentRailOnSupport1, calculationEdge)
                        || ReferenceEquals(stripe.TangentRailOnSupport2, calculationEdge)
                        || ReferenceEquals(stripe.SectionEdge1, calculationEdge)
                        || ReferenceEquals(stripe.SectionEdge2, calculationEdge)));
                bool curveStillOwnedByRoundEdge = cxe(roundEdgesConstructionRails, calculationEdge.Curve3D);
                WriteTrace("consumed calculation edge deleted stage=" + (stage ?? "unknown")
                    + " edge=" + calculationEdge.GetHashCode()
                    + " survivedFace=" + anyFaceStillUsesEdge
                    + " survivedVertex=" + anyVertexStillUsesEdge
                    + " survivedRegistry=" + anyRegistryStillUsesEdge
                    + " survivedCurveList=" + curveStillOwnedByRoundEdge);
                return !anyFaceStillUsesEdge && !anyVertexStillUsesEdge && !anyRegistryStillUsesEdge && !curveStillOwnedByRoundEdge;
            }

            /// <summary>
            /// Returns the first boundary curve of the face that is marked construction-only or
            /// calculation rail, or for which cxe returns true on roundEdgesConstructionRails.
            /// Edges without a 3D curve are skipped, and a null face gives false.
            /// </summary>
            internal bool TryFindHelperCurve(Face face, out ICurve helper)
            {
                helper = null;
                if (face is null)
                {
                    return false;
                }
                foreach (Edge edge in face.AllEdges)
                {
                    ICurve curve = edge?.Curve3D;
                    if (curve is null)
                    {
                        continue;
                    }
                    if (IxviToIsConstructionOnlyRail(curve) || IxviToIsCalculationRail(curve) || cxe(roundEdgesConstructionRails, curve))
                    {
                        helper = curve;
                        return true;
                    }
                }
                return false;
            }
        }
    }
}
