/*
 * Adds intersection vertices where face-to-face intersection curves meet the edges of either face,
 * and records them on the intersection vertex list and, through
 * IxviToAddSweptCylinderBoundaryVertex, against the face edges. The swept-surface/cylinder methods
 * build their own tracks or reuse existing vertices, snap points that land near a face edge onto
 * that edge, and register them. The general path clips each intersection curve against both face
 * areas, merges crossings found from either side into one IxviToBoundaryPave, and appends them to
 * the caller's data. Shared helpers snap a 3D point to the nearest edge curve within a tolerance,
 * swap a vertex for a nearby edge endpoint, and detect parameters already present. Parameter
 * matrices use double.MinValue for empty cells, and the matrices, uv arrays, points and
 * usedVertices grow together, so column or index i refers to the same point in each.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;
using RalveLin.Curve2D;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns how many candidate points led to at least one new registration for this face
        /// pair; splitRefs is passed through to IxviToAddSweptCylinderBoundaryVertex and
        /// accumulates across calls. Returns 0 when cylinderFace's surface is not an ICylinder,
        /// when sweptFace's surface is not a GeneralSweptCurve, or when no tracks could be built.
        /// </summary>
        int IxviToRegisterSweptCylinderBoundaryIntersections(GeoObject.Face face1, GeoObject.Face face2, bool face1Cylinder, List<Vertex> sharedVertices, ref int splitRefs)
        {
            // face1Cylinder decides the roles; the as-casts below yield null rather than throwing
            // when the surfaces do not fit those roles.
            GeoObject.Face cylinderFace = face1Cylinder ? face1 : face2;
            GeoObject.Face sweptFace = face1Cylinder ? face2 : face1;
            GeoObject.ICylinder cylinder = cylinderFace.Surface as GeoObject.ICylinder;
            GeneralSweptCurve sweptCurve = sweptFace.Surface as GeneralSweptCurve;

            if (cylinder == null || sweptCurve == null)
                return 0;

            var points = new List<GeoPoint>();
            GeoObject.ICurve[] curves3d;
            ICurve2D[] curvesOnFace1;
            ICurve2D[] curvesOnFace2;
            double[,] params3d;
            double[,] params2dFace1;
            double[,] params2dFace2;
            GeoPoint2D[] paramsuvsurf1;
            GeoPoint2D[] paramsuvsurf2;
            // Track building fills points and the per-point uv arrays paramsuvsurf1 and
            // paramsuvsurf2 in parallel, so index i names the same intersection point in all
            // three.
            if (!IxviToTryBuildSweptCylinderTracks(face1, face2, face1Cylinder, cylinderFace, sweptFace,
                    cylinder, sweptCurve, points, null, out curves3d, out curvesOnFace1, out curvesOnFace2,
                    out params3d, out params2dFace1, out params2dFace2, out paramsuvsurf1, out paramsuvsurf2, precision))
            {
                return 0;
            }

            int added = 0;
            for (int i = 0; i < points.Count; i++)
            {
                GeoPoint2D uv1 = paramsuvsurf1[i];
                GeoPoint2D uv2 = paramsuvsurf2[i];
                // Points clearly outside either face are dropped, while points inside or on the
                // border pass. The tolerance is the larger of a precision term and a domain-size
                // term: with precision 1e-6 and a domain size of 10, max(1e-4, 1e-7) gives 1e-4 in
                // uv units.
                if (face1.Area.GetPosition(uv1, Math.Max(precision * 100.0, face1.Domain.Size * 1e-8)) == Shapes.Border.Position.Outside
                    || face2.Area.GetPosition(uv2, Math.Max(precision * 100.0, face2.Domain.Size * 1e-8)) == Shapes.Border.Position.Outside)
                {
                    continue;
                }

                double boundaryTolerance = IxviToSweptCylinderBoundaryTolerance(face1, face2);
                GeoPoint paveCandidate = points[i];
                // searchAllBoundaryEdges is true, so each point is tested against every edge of
                // the face, not only those FindEdges reports at its uv, using the shared
                // boundaryTolerance.
                bool face1CandidateOnBoundary = IxviToTrySnapToFaceBoundary(face1, uv1, paveCandidate, precision, boundaryTolerance, true, out GeoPoint face1BoundaryPoint, out double face1BoundaryDistance);
                bool face2CandidateOnBoundary = IxviToTrySnapToFaceBoundary(face2, uv2, paveCandidate, precision, boundaryTolerance, true, out GeoPoint face2BoundaryPoint, out double face2BoundaryDistance);
                double paveSnapDistance = IxviToSweptCylinderPaveTolerance(precision);
                // A face counts as a boundary hit only when its nearest edge also lies within the
                // pave tolerance. A point that is eligible on neither face is not a boundary pave
                // and is skipped.
                bool face1BoundaryEligible = face1CandidateOnBoundary && face1BoundaryDistance <= paveSnapDistance;
                bool face2BoundaryEligible = face2CandidateOnBoundary && face2BoundaryDistance <= paveSnapDistance;
                if (!face1BoundaryEligible && !face2BoundaryEligible)
                {
                    continue;
                }

                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation(
                        "targeted swept/cylinder boundary input i=" + i.ToString()
                        + " f1=" + IxviToDescribeBRepFace(face1)
                        + " f2=" + IxviToDescribeBRepFace(face2)
                        + " uv1=" + uv1.ToString()
                        + " uv2=" + uv2.ToString()
                        + " on1=" + face1BoundaryEligible.ToString()
                        + " on2=" + face2BoundaryEligible.ToString()
                        + " p=" + paveCandidate.ToString());
                }

                // v starts at the raw track point. Face1's snapped point replaces it whenever
                // face1 found one, and face2's point replaces that only when face1 had none or
                // face2's is strictly nearer, so ties go to face1.
                GeoPoint v = paveCandidate;
                bool boundaryCandidateFound = false;
                double boundaryCandidateDistance = double.MaxValue;
                if (face1CandidateOnBoundary)
                {
                    v = face1BoundaryPoint;
                    boundaryCandidateDistance = face1BoundaryDistance;
                    boundaryCandidateFound = true;
                }
                else if (face1BoundaryEligible && IxviToTrySnapToFaceBoundary(face1, uv1, v, precision, out GeoPoint candidateBoundaryPoint1, out double candidateBoundaryDistance1))
                {
                    v = candidateBoundaryPoint1;
                    boundaryCandidateDistance = candidateBoundaryDistance1;
                    boundaryCandidateFound = true;
                }

                if (face2CandidateOnBoundary && (!boundaryCandidateFound || face2BoundaryDistance < boundaryCandidateDistance))
                {
                    v = face2BoundaryPoint;
                    boundaryCandidateDistance = face2BoundaryDistance;
                    boundaryCandidateFound = true;
                }
                else if (face2BoundaryEligible && IxviToTrySnapToFaceBoundary(face2, uv2, v, precision, out GeoPoint candidateBoundaryPoint2, out double candidateBoundaryDistance2))
                {
                    if (!boundaryCandidateFound || candidateBoundaryDistance2 < boundaryCandidateDistance)
                    {
                        v = candidateBoundaryPoint2;
                        boundaryCandidateDistance = candidateBoundaryDistance2;
                        boundaryCandidateFound = true;
                    }
                }

                // After v moves onto an edge, both uv positions are recomputed from v so that the
                // vertex's face positions match the snapped 3D point. Swept surfaces use a
                // refinement seeded with the previous uv, other surfaces a direct projection, and
                // AdjustPeriodic is then applied with the face domain.
                if (boundaryCandidateFound)
                {
                    uv1 = face1.Surface is GeneralSweptCurve
                        ? IxviToRefineSurfacePositionNear(face1, v, uv1)
                        : face1.Surface.PositionOf(v);
                    GeoObject.SurfaceHelper.AdjustPeriodic(face1.Surface, face1.Domain, ref uv1);
                    uv2 = face2.Surface is GeneralSweptCurve
                        ? IxviToRefineSurfacePositionNear(face2, v, uv2)
                        : face2.Surface.PositionOf(v);
                    GeoObject.SurfaceHelper.AdjustPeriodic(face2.Surface, face2.Domain, ref uv2);

                    points[i] = v;
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation(
                            "targeted swept/cylinder boundary snapped i=" + i.ToString()
                            + " uv1=" + uv1.ToString()
                            + " uv2=" + uv2.ToString()
                            + " p=" + v.ToString());
                    }
                }

                // The pave tolerance that decided eligibility is also the distance passed to
                // IxviToFindOrCreateIntersectionVertex for reusing an entry of sharedVertices.
                Vertex vertex = IxviToFindOrCreateIntersectionVertex(sharedVertices, v, paveSnapDistance);
                vertex.AddPositionOnFace(face1, uv1);
                vertex.AddPositionOnFace(face2, uv2);

                // The |= operator on bool does not short-circuit, so both boundary registrations
                // run even after an earlier call reported a change. A point counts once in added,
                // however many of its registrations changed something.
                bool changed = IxviToAddSweptCylinderFaceIntersectionVertex(face1, face2, vertex);
                if (face1BoundaryEligible)
                {
                    changed |= IxviToAddSweptCylinderBoundaryVertex(face1, face2, face1, vertex, uv1, true, ref splitRefs);
                }
                if (face2BoundaryEligible)
                {
                    changed |= IxviToAddSweptCylinderBoundaryVertex(face1, face2, face2, vertex, uv2, false, ref splitRefs);
                }
                if (changed)
                {
                    added++;
                }
            }

            if (IxviToTraceBRepOperationEnabled)
            {
                IxviToTraceBRepOperation(
                    "targeted swept/cylinder boundary pair " + IxviToDescribeBRepFace(face1)
                    + " x " + IxviToDescribeBRepFace(face2)
                    + " points=" + points.Count.ToString()
                    + " added=" + added.ToString());
            }

            return added;
        }

        /// <summary>
        /// Returns true when FindEdges reports at least one edge at uv. A null face, a null result
        /// and any exception all read as "not on the boundary", so callers treat failures as
        /// interior points.
        /// </summary>
        static bool IxviToIsOnFaceBoundary(GeoObject.Face face, GeoPoint2D uv)
        {
            if (face == null)
                return false;

            try
            {
                List<Edge> edges = face.FindEdges(uv);
                return edges != null && edges.Count > 0;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Acts as a cheap pre-filter for the snapping loops. It returns false only when a valid,
        /// finite bounding cube of the curve, checked with tolerance, excludes the point. Empty,
        /// invalid or non-finite extents and exceptions return true, so such curves still get the
        /// exact projection test instead of being skipped.
        /// </summary>
        static bool IxviToCurveMayContainPoint(GeoObject.ICurve curve, GeoPoint point, double tolerance)
        {
            try
            {
                BoundingCube extent = curve.GetExtent();
                if (!extent.IsValid || extent.IsEmpty)
                {
                    return true;
                }
                if (!double.IsFinite(extent.Xmin) || !double.IsFinite(extent.Xmax)
                    || !double.IsFinite(extent.Ymin) || !double.IsFinite(extent.Ymax)
                    || !double.IsFinite(extent.Zmin) || !double.IsFinite(extent.Zmax))
                {
                    return true;
                }
                return extent.Contains(point, tolerance);
            }
            catch
            {
                return true;
            }
        }

        /// <summary>
        /// In this short form, toleranceOverride 0 makes the callee compute its own tolerance, and
        /// only the edges that FindEdges returns at uv are searched.
        /// </summary>
        static bool IxviToTrySnapToFaceBoundary(GeoObject.Face face, GeoPoint2D uv, GeoPoint point, double precision, out GeoPoint snappedPoint, out double distance)
        {
            return IxviToTrySnapToFaceBoundary(face, uv, point, precision, 0.0, false, out snappedPoint, out distance);
        }

        /// <summary>
        /// Projects point onto each candidate edge's 3D curve and keeps the nearest foot point. On
        /// success, snappedPoint is that foot and distance is its gap to point. On failure,
        /// snappedPoint stays equal to point. distance stays double.MaxValue unless an edge was
        /// found but lay beyond tolerance, in which case it still holds that nearest gap, which
        /// callers read.
        /// </summary>
        static bool IxviToTrySnapToFaceBoundary(GeoObject.Face face, GeoPoint2D uv, GeoPoint point, double precision, double toleranceOverride, bool searchAllBoundaryEdges, out GeoPoint snappedPoint, out double distance)
        {
            snappedPoint = point;
            distance = double.MaxValue;
            if (face == null)
            {
                return false;
            }
            List<Edge> edges;
            try
            {
                edges = searchAllBoundaryEdges ? face.AllEdges.ToList() : face.FindEdges(uv);
            }
            catch
            {
                return false;
            }
            if (edges == null || edges.Count == 0)
            {
                return false;
            }

            // A failed extent evaluation leaves faceExtent at 0. This drops the size term from the
            // tolerance rather than aborting.
            double faceExtent = 0.0;
            try
            {
                faceExtent = face.GetExtent(0.0).Size;
            }
            catch
            {
            }
            // Without an override, the tolerance is the largest of three terms. For precision 1e-6
            // and a face extent of 200, max(5e-3, 2e-4, 1e-5) gives 5e-3. The 1e-5 floor applies
            // when both other terms are smaller.
            double tolerance = toleranceOverride > 0.0
                ? toleranceOverride
                : Math.Max(Math.Max(precision * 5000.0, faceExtent * 1e-6), 1e-5);

            Edge nearestEdge = null;
            GeoPoint bestPoint = point;
            for (int i = 0; i < edges.Count; ++i)
            {
                Edge edge = edges[i];
                if (edge?.Curve3D == null || !IxviToCurveMayContainPoint(edge.Curve3D, point, tolerance))
                {
                    continue;
                }
                double parameter = edge.Curve3D.PositionOf(point);
                // Edge curve parameters are checked against the range 0 to 1. Projections falling
                // off either end by more than 1e-8 are rejected, so only foot points on the edge
                // itself count.
                if (!IxviToIsValidCurveParameter(parameter) || parameter < -1e-8 || parameter > 1.0 + 1e-8)
                {
                    continue;
                }
                GeoPoint candidatePoint = edge.Curve3D.PointAt(parameter);
                double candidateDistance = candidatePoint | point;
                if (candidateDistance < distance)
                {
                    distance = candidateDistance;
                    nearestEdge = edge;
                    bestPoint = candidatePoint;
                }
            }

            if (nearestEdge == null)
            {
                return false;
            }
            if (distance > tolerance)
            {
                return false;
            }

            snappedPoint = bestPoint;
            return true;
        }

        /// <summary>
        /// Adds a face-pair intersection vertex with no edge or face attached, unless
        /// IxviToHasIntersectionVertexForPair already reports one at this position. Returns whether
        /// the list grew, which callers fold into their change counts.
        /// </summary>
        bool IxviToAddSweptCylinderFaceIntersectionVertex(GeoObject.Face face1, GeoObject.Face face2, Vertex vertex)
        {
            if (vertex == null)
                return false;

            if (IxviToHasIntersectionVertexForPair(face1, face2, vertex.Position))
                return false;

            IntersectionVertex iv = new IntersectionVertex();
            iv.v = vertex;
            iv.edge = null;
            iv.face = null;
            iv.uOnEdge = 0.0;
            iv.edgeIsOn1 = false;
            iv.isOnFaceBorder = false;
            AddFacesToIntersectionVertices(face1, face2, iv);
            intersectionVertices.Add(iv);
            return true;
        }

        /// <summary>
        /// Re-examines vertices already assigned to intersection points and registers those lying
        /// on a face edge as boundary vertices, with vertexTolerance as the fixed snap tolerance.
        /// usedVertices, points and both uv arrays are indexed alike, and count is the shortest of
        /// them so index i is valid for all. Returns how many vertices led to a change; points and
        /// the uv arrays are updated in place.
        /// </summary>
        int IxviToRegisterExistingSweptCylinderBoundaryVertices(GeoObject.Face face1, GeoObject.Face face2, List<Vertex> usedVertices, List<GeoPoint> points, double[,] params3d, GeoPoint2D[] paramsuvsurf1, GeoPoint2D[] paramsuvsurf2, double vertexTolerance, int pairIndex)
        {
            if (face1 == null || face2 == null || usedVertices == null || points == null || params3d == null)
            {
                return 0;
            }
            if (paramsuvsurf1 == null || paramsuvsurf2 == null)
            {
                return 0;
            }

            int splitRefs = 0;
            int addedBoundary = 0;
            int count = Math.Min(Math.Min(usedVertices.Count, points.Count), Math.Min(paramsuvsurf1.Length, paramsuvsurf2.Length));
            for (int i = 0; i < count; ++i)
            {
                Vertex vertex = usedVertices[i];
                // Null entries are left untouched. So are points that
                // IxviToPointIsOnIntersectionCurve rejects for column i of params3d.
                if (vertex == null || !IxviToPointIsOnIntersectionCurve(params3d, i))
                {
                    continue;
                }

                bool onFace1Boundary = IxviToTrySnapToFaceBoundary(face1, paramsuvsurf1[i], vertex.Position, precision, vertexTolerance, true, out GeoPoint face1BoundaryPoint, out double face1BoundaryDistance);
                bool onFace2Boundary = IxviToTrySnapToFaceBoundary(face2, paramsuvsurf2[i], vertex.Position, precision, vertexTolerance, true, out GeoPoint face2BoundaryPoint, out double face2BoundaryDistance);
                if (!onFace1Boundary && !onFace2Boundary)
                {
                    continue;
                }

                IxviToAddIntersectionVertexFacePositions(vertex, face1, face2);

                bool changed = false;
                if (onFace1Boundary)
                {
                    changed |= IxviToAddSweptCylinderBoundaryVertex(face1, face2, face1, vertex, paramsuvsurf1[i], true, ref splitRefs, vertexTolerance);
                }
                if (onFace2Boundary)
                {
                    changed |= IxviToAddSweptCylinderBoundaryVertex(face1, face2, face2, vertex, paramsuvsurf2[i], false, ref splitRefs, vertexTolerance);
                }

                if (onFace1Boundary || onFace2Boundary)
                {
                    // The vertex position becomes the point's position. Both uv entries are then
                    // recomputed from it and added to the vertex, so the arrays agree with the
                    // vertex that now represents index i. An exception during projection leaves
                    // whatever had been written so far.
                    points[i] = vertex.Position;
                    try
                    {
                        paramsuvsurf1[i] = face1.Surface.PositionOf(vertex.Position);
                        paramsuvsurf2[i] = face2.Surface.PositionOf(vertex.Position);
                        GeoObject.SurfaceHelper.AdjustPeriodic(face1.Surface, face1.Domain, ref paramsuvsurf1[i]);
                        GeoObject.SurfaceHelper.AdjustPeriodic(face2.Surface, face2.Domain, ref paramsuvsurf2[i]);
                        vertex.AddPositionOnFace(face1, paramsuvsurf1[i]);
                        vertex.AddPositionOnFace(face2, paramsuvsurf2[i]);
                    }
                    catch
                    {
                    }
                }

                if (changed)
                {
                    addedBoundary++;
                }
            }

            if (IxviToTraceBRepOperationEnabled)
            {
                if (addedBoundary > 0 || splitRefs > 0)
                {
                    IxviToTraceBRepOperation("createNewEdges pair " + pairIndex.ToString()
                        + " existing swept/cylinder boundary vertices=" + addedBoundary.ToString()
                        + " splitRefs=" + splitRefs.ToString());
                }
            }

            return addedBoundary;
        }

        /// <summary>
        /// Appends one point to the caller's parallel structures for each boundary crossing of the
        /// intersection curves with either face: an entry in usedVertices and points, a new column
        /// in each parameter matrix and a new entry in each uv array. The matrices and uv arrays
        /// are passed by ref because expansion replaces them with larger arrays. Missing inputs or
        /// no crossings leave everything unchanged.
        /// </summary>
        void IxviToAddFaceBoundaryPaves(GeoObject.Face face1, GeoObject.Face face2, List<Vertex> usedVertices, List<GeoPoint> points, List<Vertex> sharedVertices, double vertexTolerance, ref double[,] params3d, ref double[,] params2dFace1, ref double[,] params2dFace2, ref GeoPoint2D[] paramsuvsurf1, ref GeoPoint2D[] paramsuvsurf2, GeoObject.ICurve[] curves3d, ICurve2D[] curvesOnFace1, ICurve2D[] curvesOnFace2, int pairIndex)
        {
            if (face1 == null || face2 == null || usedVertices == null || points == null)
            {
                return;
            }
            if (curves3d == null || curvesOnFace1 == null || curvesOnFace2 == null)
            {
                return;
            }
            if (params3d == null || params2dFace1 == null || params2dFace2 == null)
            {
                return;
            }

            // Both faces are scanned for each curve, so one point can be reported as a face1
            // boundary and as a face2 boundary. IxviToFindBoundaryPave merges these into one
            // pave carrying both flags.
            var boundaryPaves = new List<IxviToBoundaryPave>();
            for (int i = 0; i < curves3d.Length; ++i)
            {
                IxviToCollectBoundaryPavesForFace(face1, face2, i, true, curves3d, curvesOnFace1, curvesOnFace2, params3d, boundaryPaves, vertexTolerance);
                IxviToCollectBoundaryPavesForFace(face1, face2, i, false, curves3d, curvesOnFace1, curvesOnFace2, params3d, boundaryPaves, vertexTolerance);
            }
            if (boundaryPaves.Count == 0)
            {
                return;
            }

            // All five arrays are grown once, to the final size, before filling. New matrix cells
            // hold double.MinValue, so curves other than a pave's own curve show no parameter in
            // its column. Example: 6 existing points and 3 paves give 9 columns, and the paves use
            // columns 6, 7 and 8.
            int oldCount = points.Count;
            int newCount = oldCount + boundaryPaves.Count;
            params3d = IxviToExpandParameterMatrix(params3d, newCount);
            params2dFace1 = IxviToExpandParameterMatrix(params2dFace1, newCount);
            params2dFace2 = IxviToExpandParameterMatrix(params2dFace2, newCount);
            paramsuvsurf1 = IxviToExpandUvArray(paramsuvsurf1, newCount);
            paramsuvsurf2 = IxviToExpandUvArray(paramsuvsurf2, newCount);

            int added = 0;
            int splitRefs = 0;
            for (int pave = 0; pave < boundaryPaves.Count; ++pave)
            {
                IxviToBoundaryPave boundary = boundaryPaves[pave];
                int parameterIndex = oldCount + added;
                // A new or shared vertex is found at the pave point. For each face whose border
                // the pave lies on, that vertex may be replaced by an existing edge endpoint close
                // enough to it, so a crossing at an edge corner reuses the corner vertex. The
                // face2 step runs on the result of the face1 step.
                Vertex vertex = IxviToFindOrCreateIntersectionVertex(sharedVertices, boundary.point, vertexTolerance);
                if (boundary.onFace1Boundary)
                {
                    vertex = IxviToCanonicalizeBoundaryVertex(face1, vertex, boundary.uvOnFace1, vertexTolerance);
                }
                if (boundary.onFace2Boundary)
                {
                    vertex = IxviToCanonicalizeBoundaryVertex(face2, vertex, boundary.uvOnFace2, vertexTolerance);
                }
                IxviToAddIntersectionVertexFacePositions(vertex, face1, face2);
                usedVertices.Add(vertex);
                // points takes the vertex position, not boundary.point, so the point list matches
                // the stored vertex even when it was swapped for an endpoint.
                points.Add(vertex.Position);
                // Only the pave's own curve row gets values in this column. The uv entries are the
                // pave's recorded positions, computed from the curve point, and may differ
                // slightly from a canonical endpoint's position.
                params3d[boundary.curveIndex, parameterIndex] = boundary.parameter3d;
                params2dFace1[boundary.curveIndex, parameterIndex] = boundary.parameterOnFace1;
                params2dFace2[boundary.curveIndex, parameterIndex] = boundary.parameterOnFace2;
                paramsuvsurf1[parameterIndex] = boundary.uvOnFace1;
                paramsuvsurf2[parameterIndex] = boundary.uvOnFace2;
                if (boundary.onFace1Boundary)
                {
                    IxviToAddSweptCylinderBoundaryVertex(face1, face2, face1, vertex, boundary.uvOnFace1, true, ref splitRefs, vertexTolerance);
                }
                if (boundary.onFace2Boundary)
                {
                    IxviToAddSweptCylinderBoundaryVertex(face1, face2, face2, vertex, boundary.uvOnFace2, false, ref splitRefs, vertexTolerance);
                }
                // added equals the pave index plus one at every step, so parameterIndex walks the
                // new columns in order. Unlike the swept/cylinder methods, this method does not
                // count the results of the boundary registrations.
                added++;
            }

            if (IxviToTraceBRepOperationEnabled && added > 0)
            {
                IxviToTraceBRepOperation("createNewEdges pair " + pairIndex.ToString()
                    + " boundary paves added=" + added.ToString()
                    + " splitRefs=" + splitRefs.ToString());
            }
        }

        /// <summary>
        /// Returns an existing edge endpoint in place of vertex when vertex lies within tolerance
        /// of one of boundaryFace's edges and that edge's nearer endpoint is also within tolerance;
        /// otherwise it returns vertex unchanged. Edges found at the uv position are tried first,
        /// and every edge of the face is tried when none is found there.
        /// </summary>
        Vertex IxviToCanonicalizeBoundaryVertex(GeoObject.Face boundaryFace, Vertex vertex, GeoPoint2D uvOnBoundaryFace, double vertexTolerance)
        {
            if (boundaryFace == null || vertex == null)
            {
                return vertex;
            }

            List<Edge> edges = boundaryFace.FindEdges(uvOnBoundaryFace);
            if (edges == null)
            {
                edges = new List<Edge>();
            }
            if (edges.Count == 0)
            {
                try
                {
                    foreach (Edge candidate in boundaryFace.AllEdges)
                    {
                        if (candidate != null)
                        {
                            edges.Add(candidate);
                        }
                    }
                }
                catch
                {
                    return vertex;
                }
            }

            Edge nearestEdge = null;
            double nearestDistance = double.MaxValue;
            for (int i = 0; i < edges.Count; ++i)
            {
                Edge edge = edges[i];
                if (edge?.Curve3D == null)
                {
                    continue;
                }
                double parameter = edge.Curve3D.PositionOf(vertex.Position);
                if (!IxviToIsValidCurveParameter(parameter) || parameter < -1e-8 || parameter > 1.0 + 1e-8)
                {
                    continue;
                }
                GeoPoint candidatePoint = edge.Curve3D.PointAt(parameter);
                double candidateDistance = candidatePoint | vertex.Position;
                if (candidateDistance < nearestDistance)
                {
                    nearestDistance = candidateDistance;
                    nearestEdge = edge;
                }
            }

            if (nearestEdge == null)
            {
                return vertex;
            }

            // Precision.eps acts as a floor, so a zero or tiny vertexTolerance still allows
            // matching. Example with a resulting tolerance of 1e-6: an edge 3e-7 away whose
            // endpoints are 2e-7 and 0.4 away yields the first endpoint. An edge 3e-7 away whose
            // endpoints are both 0.1 away leaves vertex as it was.
            double tolerance = Math.Max(vertexTolerance, Precision.eps);
            if (nearestDistance > tolerance)
            {
                return vertex;
            }

            Vertex endpoint1 = nearestEdge.Vertex1;
            Vertex endpoint2 = nearestEdge.Vertex2;
            double distance1 = endpoint1 == null ? double.MaxValue : endpoint1.Position | vertex.Position;
            double distance2 = endpoint2 == null ? double.MaxValue : endpoint2.Position | vertex.Position;
            // On equal distances Vertex1 wins. A null endpoint counts as infinitely far, so the
            // other endpoint is used if it qualifies.
            Vertex canonicalVertex = distance1 <= distance2 ? endpoint1 : endpoint2;
            double canonicalDistance = Math.Min(distance1, distance2);
            if (canonicalVertex != null && canonicalDistance <= tolerance)
            {
                if (IxviToTraceBRepOperationEnabled && !ReferenceEquals(canonicalVertex, vertex))
                {
                    IxviToTraceBRepOperation(
                        "boundary pave canonical endpoint face=" + IxviToDescribeBRepFace(boundaryFace)
                        + " oldVertex=" + vertex.GetHashCode().ToString()
                        + " endpoint=" + canonicalVertex.GetHashCode().ToString()
                        + " distance=" + canonicalDistance.ToString("R", CultureInfo.InvariantCulture));
                }
                return canonicalVertex;
            }

            return vertex;
        }

        /// <summary>
        /// Finds where one intersection curve crosses the border of one face, and adds or merges a
        /// IxviToBoundaryPave for each crossing. Any exception while clipping ends the scan for
        /// this curve and face with no paves added.
        /// </summary>
        void IxviToCollectBoundaryPavesForFace(GeoObject.Face face1, GeoObject.Face face2, int curveIndex, bool collectFace1Boundary, GeoObject.ICurve[] curves3d, ICurve2D[] curvesOnFace1, ICurve2D[] curvesOnFace2, double[,] params3d, List<IxviToBoundaryPave> paves, double vertexTolerance)
        {
            // collectFace1Boundary swaps the roles. The boundary face is the one whose border is
            // clipped; the other face only supplies the matching 2D parameter and the position
            // check.
            GeoObject.ICurve curve3d = curves3d[curveIndex];
            ICurve2D curveOnBoundaryFace = collectFace1Boundary ? curvesOnFace1[curveIndex] : curvesOnFace2[curveIndex];
            ICurve2D curveOnOtherFace = collectFace1Boundary ? curvesOnFace2[curveIndex] : curvesOnFace1[curveIndex];
            GeoObject.Face boundaryFace = collectFace1Boundary ? face1 : face2;
            GeoObject.Face otherFace = collectFace1Boundary ? face2 : face1;
            if (curve3d == null || curveOnBoundaryFace == null || curveOnOtherFace == null)
            {
                return;
            }
            if (boundaryFace?.Area == null || otherFace?.Area == null)
            {
                return;
            }

            double[] parameters;
            try
            {
                parameters = boundaryFace.Area.Clip(curveOnBoundaryFace, true);
                // Collects the edges of boundaryFace whose face on the other side has the same
                // surface geometry as otherFace, compared within Precision.eps.
                Edge[] coincidentBoundaries = boundaryFace.AllEdges
                    .Where(e =>
                    {
                        if (e.Curve3D == null)
                        {
                            return false;
                        }
                        GeoObject.Face neighbourFace = e.OtherFace(boundaryFace);
                        return neighbourFace != null
                            && neighbourFace.Surface.SameGeometry(neighbourFace.Domain, otherFace.Surface, otherFace.Domain, Precision.eps, out _);
                    }).ToArray();
                if (coincidentBoundaries.Length > 0)
                {
                    // Drops crossings lying strictly inside such an edge, meaning the edge
                    // parameter is between 1e-8 and 1 - 1e-8 and the point is within 10 *
                    // Precision.eps of the edge. Crossings at an edge's ends are kept.
                    parameters = (parameters ?? Array.Empty<double>()).Where(t => !coincidentBoundaries.Any(e =>
                    {
                        GeoPoint p = boundaryFace.Surface.PointAt(curveOnBoundaryFace.PointAt(t));
                        double t2 = e.Curve3D.PositionOf(p);
                        return double.IsFinite(t2) && t2 > 1e-8 && t2 < 1-1e-8 && (e.Curve3D.PointAt(t2) | p) < Precision.eps * 10;
                    })).ToArray();
                }
                // For NURBS boundary surfaces, and whenever coincident edges were found, the 2D
                // start and end points of every edge of the face become extra candidates when the
                // curve passes within Precision.eps of them in 3D. Distinct removes only exactly
                // equal parameters; near duplicates are merged later by IxviToFindBoundaryPave.
                if (boundaryFace.Surface is GeoObject.NurbsSurface || coincidentBoundaries.Length > 0)
                {
                    var ts = new List<double>(parameters ?? Array.Empty<double>());
                    foreach (Edge edge in boundaryFace.AllEdges)
                    {
                        ICurve2D edgeOnFace = edge.Curve2D(boundaryFace);
                        if (edgeOnFace != null)
                        {
                            foreach (GeoPoint2D endPoint in new[] { edgeOnFace.StartPoint, edgeOnFace.EndPoint })
                            {
                                double parameterOnBoundary = curveOnBoundaryFace.PositionOf(endPoint);
                                if (IxviToIsValidCurveParameter(parameterOnBoundary) && curveOnBoundaryFace.IsParameterOnCurve(parameterOnBoundary))
                                {
                                    GeoPoint p = boundaryFace.Surface.PointAt(endPoint);
                                    GeoPoint q = boundaryFace.Surface.PointAt(curveOnBoundaryFace.PointAt(parameterOnBoundary));
                                    if ((p | q) <= Precision.eps)
                                    {
                                        ts.Add(parameterOnBoundary);
                                    }
                                }
                            }
                        }
                    }
                    parameters = ts.Distinct().ToArray();
                }
            }
            catch
            {
                return;
            }

            if (parameters == null || parameters.Length == 0)
            {
                return;
            }

            // Sets the uv tolerances for the area position tests, one per face, each from its own
            // domain. For precision 1e-6 on a face whose domain size is 5, max(1e-3, 5e-8, 1e-8)
            // gives 1e-3.
            double uvTolerance = Math.Max(Math.Max(precision * 1000.0, boundaryFace.Domain.Size * 1e-8), 1e-8);
            double otherUvTolerance = Math.Max(Math.Max(precision * 1000.0, otherFace.Domain.Size * 1e-8), 1e-8);

            for (int ti = 0; ti < parameters.Length; ++ti)
            {
                double parameterOnBoundary = parameters[ti];
                if (!IxviToIsValidCurveParameter(parameterOnBoundary))
                {
                    continue;
                }

                GeoPoint2D uvOnBoundaryFace;
                try
                {
                    uvOnBoundaryFace = curveOnBoundaryFace.PointAt(parameterOnBoundary);
                }
                catch
                {
                    continue;
                }
                // A parameter is kept only when its uv lies on the area border or FindEdges finds
                // an edge there. The corner candidates added above pass through this same test.
                if (boundaryFace.Area.GetPosition(uvOnBoundaryFace, uvTolerance) != Shapes.Border.Position.OnCurve && !IxviToIsOnFaceBoundary(boundaryFace, uvOnBoundaryFace))
                {
                    continue;
                }
                GeoPoint point = boundaryFace.Surface.PointAt(uvOnBoundaryFace);
                // The 3D parameter comes from projecting the surface point onto curve3d, not from
                // the 2D parameter.
                double parameter3d = curve3d.PositionOf(point);
                if (!IxviToIsValidCurveParameter(parameter3d))
                {
                    continue;
                }
                // Open curves accept parameters up to 1e-6 outside 0 to 1 and clamp them:
                // 1.0000005 becomes 1.0, while 1.00001 is rejected. Closed curves wrap instead:
                // 1.25 becomes 0.25, and -0.25 becomes 0.75.
                if (!curve3d.IsClosed)
                {
                    if (parameter3d < -1e-6 || parameter3d > 1.0 + 1e-6)
                    {
                        continue;
                    }
                    parameter3d = Math.Max(0.0, Math.Min(1.0, parameter3d));
                }
                else
                {
                    parameter3d -= Math.Floor(parameter3d);
                    if (parameter3d < 0.0)
                    {
                        parameter3d += 1.0;
                    }
                }

                // Skips a crossing already present on this curve, either by parameter within 1e-7
                // or by point within vertexTolerance, so an existing intersection point does not
                // gain a duplicate boundary pave.
                if (IxviToHasCurveParameter(params3d, curveIndex, parameter3d, point, curves3d, null, vertexTolerance))
                {
                    continue;
                }
                GeoPoint curvePoint = curve3d.PointAt(parameter3d);
                // The projection must land close to the surface point. With vertexTolerance 1e-5
                // and precision 1e-6, the limit is max(1e-4, 1e-3) = 1e-3. The curve point then
                // replaces the surface point, so the pave lies on curve3d.
                if ((curvePoint | point) > Math.Max(vertexTolerance * 10.0, precision * 1000.0))
                {
                    continue;
                }
                point = curvePoint;

                GeoPoint2D uvOnFace1;
                GeoPoint2D uvOnFace2;
                double parameterOnFace1;
                double parameterOnFace2;
                // The boundary face keeps the clip uv and parameter directly. The other face's uv
                // comes from projecting the 3D point, and its 2D curve parameter comes from
                // projecting that uv.
                if (collectFace1Boundary)
                {
                    uvOnFace1 = uvOnBoundaryFace;
                    uvOnFace2 = face2.Surface.PositionOf(point);
                    GeoObject.SurfaceHelper.AdjustPeriodic(face2.Surface, face2.Domain, ref uvOnFace2);
                    parameterOnFace1 = parameterOnBoundary;
                    parameterOnFace2 = curveOnOtherFace.PositionOf(uvOnFace2);
                }
                else
                {
                    uvOnFace1 = face1.Surface.PositionOf(point);
                    GeoObject.SurfaceHelper.AdjustPeriodic(face1.Surface, face1.Domain, ref uvOnFace1);
                    uvOnFace2 = uvOnBoundaryFace;
                    parameterOnFace1 = curveOnOtherFace.PositionOf(uvOnFace1);
                    parameterOnFace2 = parameterOnBoundary;
                }

                if (!IxviToIsValidCurveParameter(parameterOnFace1) || !IxviToIsValidCurveParameter(parameterOnFace2))
                {
                    continue;
                }
                // Both 2D parameters must fall within their own curves, whichever face produced
                // them.
                if (!curvesOnFace1[curveIndex].IsParameterOnCurve(parameterOnFace1) || !curvesOnFace2[curveIndex].IsParameterOnCurve(parameterOnFace2))
                {
                    continue;
                }

                // The ternaries give each face its own tolerance according to its role. The pave
                // is dropped if it falls outside either face, so only crossings on the common part
                // of both faces are recorded.
                Shapes.Border.Position position1 = face1.Area.GetPosition(uvOnFace1, collectFace1Boundary ? uvTolerance : otherUvTolerance);
                Shapes.Border.Position position2 = face2.Area.GetPosition(uvOnFace2, collectFace1Boundary ? otherUvTolerance : uvTolerance);
                if (position1 == Shapes.Border.Position.Outside || position2 == Shapes.Border.Position.Outside)
                {
                    continue;
                }

                // The two flags are set independently, so a pave can lie on both borders, for
                // instance where edges of both faces meet.
                bool onFace1Boundary = position1 == Shapes.Border.Position.OnCurve || IxviToIsOnFaceBoundary(face1, uvOnFace1);
                bool onFace2Boundary = position2 == Shapes.Border.Position.OnCurve || IxviToIsOnFaceBoundary(face2, uvOnFace2);
                // A pave found earlier for this curve, whether from the other face's scan or from
                // another parameter, is updated rather than duplicated. Flags only ever turn on,
                // and the matching uv and 2D parameter are overwritten with this scan's values.
                IxviToBoundaryPave existing = IxviToFindBoundaryPave(paves, curveIndex, parameter3d, point, vertexTolerance);
                if (existing != null)
                {
                    if (onFace1Boundary)
                    {
                        existing.onFace1Boundary = true;
                        existing.uvOnFace1 = uvOnFace1;
                        existing.parameterOnFace1 = parameterOnFace1;
                    }
                    if (onFace2Boundary)
                    {
                        existing.onFace2Boundary = true;
                        existing.uvOnFace2 = uvOnFace2;
                        existing.parameterOnFace2 = parameterOnFace2;
                    }
                    continue;
                }

                IxviToBoundaryPave pave = new IxviToBoundaryPave();
                pave.curveIndex = curveIndex;
                pave.parameter3d = parameter3d;
                pave.parameterOnFace1 = parameterOnFace1;
                pave.parameterOnFace2 = parameterOnFace2;
                pave.point = point;
                pave.uvOnFace1 = uvOnFace1;
                pave.uvOnFace2 = uvOnFace2;
                pave.onFace1Boundary = onFace1Boundary;
                pave.onFace2Boundary = onFace2Boundary;
                paves.Add(pave);
            }
        }

        /// <summary>
        /// Rejects NaN, the infinities, and the double.MinValue and double.MaxValue sentinels.
        /// MinValue marks an empty matrix cell after IxviToExpandParameterMatrix.
        /// </summary>
        static bool IxviToIsValidCurveParameter(double parameter)
        {
            return !double.IsNaN(parameter) && !double.IsInfinity(parameter) && parameter != double.MinValue && parameter != double.MaxValue;
        }

        /// <summary>
        /// Checks row curveIndex for a column holding nearly the same parameter (within 1e-7) or a
        /// curve point within tolerance of point. Empty cells are skipped, and an out-of-range row
        /// index returns false.
        /// </summary>
        bool IxviToHasCurveParameter(double[,] parameters, int curveIndex, double parameter, GeoPoint point, GeoObject.ICurve[] curves3d, List<GeoPoint> points, double tolerance)
        {
            if (parameters == null || curveIndex < 0 || curveIndex >= parameters.GetLength(0))
            {
                return false;
            }

            const double parameterTolerance = 1e-7;
            for (int i = 0; i < parameters.GetLength(1); ++i)
            {
                double otherParameter = parameters[curveIndex, i];
                if (otherParameter == double.MinValue)
                {
                    continue;
                }
                if (Math.Abs(otherParameter - parameter) <= parameterTolerance)
                {
                    return true;
                }
                if (curves3d != null && curveIndex < curves3d.Length && curves3d[curveIndex] != null)
                {
                    // The 3D test catches matches the parameter test misses, for example on a
                    // closed curve where parameters 0.0 and 1.0 give the same point.
                    GeoPoint otherPoint = curves3d[curveIndex].PointAt(otherParameter);
                    if ((otherPoint | point) <= tolerance)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Returns the first pave on the same curve that matches by parameter within 1e-7 or by
        /// point within tolerance. Paves on other curves never match, even at the same point.
        /// </summary>
        static IxviToBoundaryPave IxviToFindBoundaryPave(List<IxviToBoundaryPave> paves, int curveIndex, double parameter, GeoPoint point, double tolerance)
        {
            for (int i = 0; i < paves.Count; ++i)
            {
                IxviToBoundaryPave existing = paves[i];
                if (existing.curveIndex != curveIndex)
                {
                    continue;
                }
                if (Math.Abs(existing.parameter3d - parameter) <= 1e-7 || (existing.point | point) <= tolerance)
                {
                    return existing;
                }
            }
            return null;
        }

        /// <summary>
        /// Grows each row to newColumnCount columns and keeps the old values in place. New cells
        /// get double.MinValue, which IxviToHasCurveParameter skips as "no parameter on this
        /// curve". Zero-filled cells would instead read as a real parameter 0.0. If newColumnCount
        /// is not larger, the same array is returned, so callers must use the return value either
        /// way.
        /// </summary>
        static double[,] IxviToExpandParameterMatrix(double[,] source, int newColumnCount)
        {
            int rows = source.GetLength(0);
            int oldColumnCount = source.GetLength(1);
            if (newColumnCount <= oldColumnCount)
            {
                return source;
            }

            double[,] expanded = new double[rows, newColumnCount];
            for (int row = 0; row < rows; ++row)
            {
                for (int column = 0; column < newColumnCount; ++column)
                {
                    expanded[row, column] = double.MinValue;
                }
            }
            for (int row = 0; row < rows; ++row)
            {
                for (int column = 0; column < oldColumnCount; ++column)
                {
                    expanded[row, column] = source[row, column];
                }
            }
            return expanded;
        }

        /// <summary>
        /// A null source yields a new array of default points. A source that is already long enough
        /// is returned as it is, so callers must assign the result.
        /// </summary>
        static GeoPoint2D[] IxviToExpandUvArray(GeoPoint2D[] source, int newLength)
        {
            if (source == null)
            {
                return new GeoPoint2D[newLength];
            }
            if (newLength <= source.Length)
            {
                return source;
            }

            GeoPoint2D[] expanded = new GeoPoint2D[newLength];
            Array.Copy(source, expanded, source.Length);
            return expanded;
        }
    }
}
