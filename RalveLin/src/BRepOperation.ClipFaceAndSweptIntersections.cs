/*
 * Splits faces where they meet another shell and adds intersection edges for face pairs that the
 * general surface/surface pass can miss: cylinder against swept-curve faces, and plane against
 * circular-pipe swept faces. ClipFace runs a full BRepOperation and breaks the result shells into
 * loose faces. prepare fills the octree with both shells' edges and faces, computes the
 * intersection vertices and edges, then calls the targeted passes after createNewEdges and before
 * combineEdges, so they can see and reuse the vertices and edges already made. The helpers share
 * the fields shell1, shell2, precision, faceToIntersectionEdges and intersectionVertices, and they
 * write trace lines only when IxviToTraceBRepOperationEnabled is set.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Wintellect.PowerCollections;
using RalveLin.GeoObject;
using RalveLin.Curve2D;

namespace RalveLin
{
    /// <summary>
    /// It is used to perform Boolean operations on two B-Rep entities (shell, face).
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Clips a face against a shell and returns the pieces as separate faces, with the shell
        /// structure dropped. A null result from Result() gives an empty array, not null.
        /// </summary>
        public static RalveLin.GeoObject.Face[] ClipFace(RalveLin.GeoObject.Face toClip, RalveLin.GeoObject.Shell clipBy)
        {
            // The constructor receives the face and the shell. The operation it runs and all of
            // the intersection work happen inside Result().
            BRepOperation brepOp = new BRepOperation(toClip, clipBy);
            Shell[] resulting = brepOp.Result();
            List<RalveLin.GeoObject.Face> facesResulting = new List<RalveLin.GeoObject.Face>();
            if (resulting != null)
            {
                for (int i = 0; i < resulting.Length; ++i)
                {
                    // Decompose splits each result shell into its parts. Only Face objects are
                    // kept, and any other kind of object in the list is ignored.
                    RalveLin.GeoObject.GeoObjectList gol = resulting[i].Decompose();
                    foreach (RalveLin.GeoObject.IGeoObject item in gol)
                    {
                        RalveLin.GeoObject.Face f = item as RalveLin.GeoObject.Face;
                        if (f != null)
                        {
                            facesResulting.Add(f);
                        }
                    }
                }
            }
            return facesResulting.ToArray();
        }
        /// <summary>
        /// Determines whether open Shells are allowed as a result. This is true, if the Boolean operation is applied to face and a boundary curve.
        /// a boundary edge may be left unchanged, but inner intersection edges must be processed. This results in edges adjacent to only one Face.
        /// If this property is set to true, these open shells are allowed.
        /// </summary>
        public bool AllowOpenEdges
        {
            // Setter only. The value is stored in allowOpenEdges, which is read by the operation's
            // later steps.
            set
            {
                allowOpenEdges = value;
            }
        }

        /// <summary>
        /// Setter only. It writes the dontCombineConnectedFaces field for the later steps to read.
        /// </summary>
        public bool DontCombineConnectedFaces
        {
            set
            {
                dontCombineConnectedFaces = value;
            }
        }

        /// <summary>
        /// Performs the initial steps for the boolean operation: determines overlapping faces, computes surface/surface intersections and sorts them
        /// per face. A 3D intersection curve can spread over many faces and it is very efficient to process all surfaces (faces) in an order that
        /// at least locally has many intersections avaliable. This reduces the iteration steps to achieve the final optimum.
        /// </summary>
        private void prepare()
        {
            // The octree must cover both shells, so the two extents are merged and then grown by a
            // millionth of their size. For a size of 100, each side grows by 1e-4, which keeps
            // items lying exactly on the border inside the tree.
            BoundingCube ext1 = shell1.GetExtent(0.0);
            BoundingCube ext2 = shell2.GetExtent(0.0);
            BoundingCube ext = ext1;
            ext.MinMax(ext2);
            ext.Expand(ext.Size * 1e-6);
            // This runs before Initialize, so whatever it configures is already in effect when the
            // octree is set up with the merged extent.
            IxviToConfigureSmallSweptPairOctTree();
            this.Initialize(ext, ext.Size * 1e-6);
            foreach (Edge e in shell1.Edges)
            {
                this.AddObject(new BRepItem(this, e));
            }
            foreach (Edge e in shell2.Edges)
            {
                this.AddObject(new BRepItem(this, e));
            }
            foreach (RalveLin.GeoObject.Face f in shell1.Faces)
            {
                this.AddObject(new BRepItem(this, f));
            }
            foreach (RalveLin.GeoObject.Face f in shell2.Faces)
            {
                this.AddObject(new BRepItem(this, f));
            }
            // The split and intersection collections are created fresh here because
            // findOverlappingFaces and createEdgeFaceIntersections fill them in the next two
            // calls.
            edgesToSplit = new Dictionary<Edge, List<Vertex>>();
            edgeSplitParameters = new Dictionary<Edge, Dictionary<Vertex, double>>();
            intersectionVertices = new HashSet<IntersectionVertex>();
            facesToIntersectionVertices = new Dictionary<DoubleFaceKey, List<IntersectionVertex>>();
            findOverlappingFaces(); // create multipleFaces, faceToInressectionEdges, intersectionVertices
            createEdgeFaceIntersections(); // create all missing intersections (e.g. edges with faces)
            // With testonly, the work stops after the intersections are found, and no edge is
            // split and no new edge is created.
            if (operation != Operation.testonly)
            {
                splitEdges();
                combineVertices(); // two or more IntersectionVertex close to a vertex are made identical with the first found vertex
                removeIdenticalOppositeFaces(); // if two faces have same surface and identical edge, but opposite orientation, the faces are removed
                createNewEdges(); // based on the intersctionVertices: if an edge has two IntersectionVertices, create a new edge and add it to edgesToSplit
                // Both targeted passes run after createNewEdges has filled
                // faceToIntersectionEdges. The swept/cylinder pass skips face pairs that already
                // have an intersection edge, and both passes take part in the combineEdges step
                // that follows.
                IxviToCreateSweptCylinderInnerIntersections();
                IxviToCreatePlaneSweptBoundaryIntersections();
                // The generic inner-intersection pass runs only for union, and only when this
                // environment variable is "1" or "true" (any letter case). Otherwise it is
                // skipped.
                string enabledInnerIntersectionEnv = Environment.GetEnvironmentVariable("IXVITO_ENABLE_GENERIC_INNER_INTERSECTIONS_FOR_SWEPT_UNION");
                if (operation == Operation.union && (string.Equals(enabledInnerIntersectionEnv, "1", StringComparison.OrdinalIgnoreCase) || string.Equals(enabledInnerIntersectionEnv, "true", StringComparison.OrdinalIgnoreCase)))
                {
                    createInnerFaceIntersections();
                }
                combineEdges(); // where two faces have an edge joint with identical start and end points and identical curve segment, the edges are made identical
            }
        }

        /// <summary>
        /// Adds intersection edges inside the faces for each cylinder/swept-curve face pair. It
        /// returns early when the shortcut is disabled or when the shells or the intersection map
        /// are missing.
        /// </summary>
        private void IxviToCreateSweptCylinderInnerIntersections()
        {
            if (IxviToDisableSweptCylinderShortcut)
            {
                return;
            }
            if (faceToIntersectionEdges == null)
            {
                return;
            }
            if (shell1 == null || shell2 == null)
            {
                return;
            }

            Face[] faces1 = shell1.Faces;
            Face[] faces2 = shell2.Faces;
            if (faces1 == null || faces2 == null)
            {
                return;
            }

            // One vertex list is collected before the loops and handed to every pair, so all pairs
            // draw from the same pool of existing vertices.
            List<Vertex> sharedVertices = IxviToCollectIntersectionVertices();
            int createdTotal = 0;
            int pairCount = 0;
            // The stopwatch is created only when tracing, so the timing summary at the end costs
            // nothing otherwise.
            Stopwatch stopwatch = IxviToTraceBRepOperationEnabled ? Stopwatch.StartNew() : null;
            for (int index1 = 0; index1 < faces1.Length; ++index1)
            {
                Face face1 = faces1[index1];
                if (face1 == null)
                {
                    continue;
                }
                for (int index2 = 0; index2 < faces2.Length; ++index2)
                {
                    Face face2 = faces2[index2];
                    if (face2 == null)
                    {
                        continue;
                    }
                    // Exactly one of these two flags can be true for a valid pair. The flag passed
                    // on tells the helper which of face1 and face2 is the cylinder: true means
                    // face1 is the cylinder.
                    bool pairIsCylinderSwept = (face1.Surface is RalveLin.GeoObject.ICylinder && face2.Surface is GeneralSweptCurve);
                    bool pairIsSweptCylinder = (face2.Surface is RalveLin.GeoObject.ICylinder && face1.Surface is GeneralSweptCurve);
                    if (!pairIsCylinderSwept && !pairIsSweptCylinder)
                    {
                        continue;
                    }
                    // A cheap bounding-box test drops pairs that cannot touch before any surface
                    // work is done.
                    BoundingCube extent1 = face1.GetExtent(0.0);
                    BoundingCube extent2 = face2.GetExtent(0.0);
                    if (!extent1.Interferes(extent2))
                    {
                        continue;
                    }
                    // Pairs that already have an intersection edge, from the general pass, are
                    // left alone so that no second edge is made along the same section.
                    if (IxviToHasIntersectionEdgeForFacePair(face1, face2))
                    {
                        if (IxviToTraceBRepOperationEnabled)
                        {
                            IxviToTraceBRepOperation("skip swept/cylinder inner intersection: boundary section already exists f1=" + face1.GetHashCode() + " f2=" + face2.GetHashCode());
                        }
                        continue;
                    }
                    pairCount++;
                    createdTotal += IxviToAddSweptCylinderInnerIntersections(face1, face2, pairIsCylinderSwept, sharedVertices);
                }
            }
            if (stopwatch != null)
            {
                if (pairCount > 0 || createdTotal > 0)
                {
                    IxviToTraceBRepOperation("targeted swept/cylinder inner intersections pairs=" + pairCount + " createdEdges=" + createdTotal + " ms=" + stopwatch.ElapsedMilliseconds);
                }
            }
        }

        /// <summary>
        /// Gathers every vertex the operation may reuse: the vertices of both shells' faces and of
        /// multipleFaces, the ends of each intersection edge, and the vertex of each
        /// IntersectionVertex. The hash set drops repeats, and the order of the returned list
        /// follows the set's enumeration.
        /// </summary>
        private List<Vertex> IxviToCollectIntersectionVertices()
        {
            HashSet<Vertex> vertices = new HashSet<Vertex>();
            if (shell1 != null)
            {
                foreach (Face face in shell1.Faces)
                {
                    if (face != null)
                    {
                        foreach (Vertex vertex in face.Vertices)
                        {
                            vertices.Add(vertex);
                        }
                    }
                }
            }
            if (shell2 != null)
            {
                foreach (Face face in shell2.Faces)
                {
                    if (face != null)
                    {
                        foreach (Vertex vertex in face.Vertices)
                        {
                            vertices.Add(vertex);
                        }
                    }
                }
            }
            if (multipleFaces != null)
            {
                foreach (Face face in multipleFaces)
                {
                    if (face != null)
                    {
                        foreach (Vertex vertex in face.Vertices)
                        {
                            vertices.Add(vertex);
                        }
                    }
                }
            }
            if (faceToIntersectionEdges != null)
            {
                foreach (Set<Edge> edges in faceToIntersectionEdges.Values)
                {
                    foreach (Edge edge in edges)
                    {
                        if (edge.Vertex1 != null)
                        {
                            vertices.Add(edge.Vertex1);
                        }
                        if (edge.Vertex2 != null)
                        {
                            vertices.Add(edge.Vertex2);
                        }
                    }
                }
            }
            if (intersectionVertices != null)
            {
                foreach (IntersectionVertex intersectionVertex in intersectionVertices)
                {
                    if (intersectionVertex?.v != null)
                    {
                        vertices.Add(intersectionVertex.v);
                    }
                }
            }
            return new List<Vertex>(vertices);
        }

        /// <summary>
        /// For each plane face paired with a circular-pipe swept face, finds the known vertices
        /// lying on both faces. It intersects the two surfaces through those points and links
        /// vertices that are neighbours along an intersection curve with a new boundary edge.
        /// </summary>
        private void IxviToCreatePlaneSweptBoundaryIntersections()
        {
            if (faceToIntersectionEdges == null || shell1 == null || shell2 == null)
            {
                return;
            }

            List<Vertex> sharedVertices = IxviToCollectIntersectionVertices();
            int pairCount = 0;
            int createdCount = 0;
            foreach (Face face1 in shell1.Faces)
            {
                if (face1 == null)
                {
                    continue;
                }
                foreach (Face face2 in shell2.Faces)
                {
                    if (face2 == null)
                    {
                        continue;
                    }
                    // The plane may be on either side. Checking face1 first for both roles means
                    // that a plane face1 with a swept face2, or a swept face1 with a plane face2,
                    // both resolve correctly.
                    Face planeFace = face1.Surface is RalveLin.GeoObject.PlaneSurface ? face1 : face2.Surface is RalveLin.GeoObject.PlaneSurface ? face2 : null;
                    Face sweptFace = face1.Surface is GeneralSweptCurve ? face1 : face2.Surface is GeneralSweptCurve ? face2 : null;
                    if (planeFace == null || sweptFace == null)
                    {
                        continue;
                    }
                    // Only swept faces that IxviToIsCircularPipeSide accepts are handled. Other
                    // swept faces are left to the general intersection code.
                    if (!IxviToIsCircularPipeSide(sweptFace))
                    {
                        continue;
                    }
                    if (!face1.GetExtent(0.0).Interferes(face2.GetExtent(0.0)))
                    {
                        continue;
                    }

                    List<IxviToPlaneSweptBoundaryCandidate> candidates = new List<IxviToPlaneSweptBoundaryCandidate>();
                    for (int vertexIndex = 0; vertexIndex < sharedVertices.Count; ++vertexIndex)
                    {
                        Vertex vertex = sharedVertices[vertexIndex];
                        if (vertex == null)
                        {
                            continue;
                        }
                        GeoPoint point = vertex.Position;
                        GeoPoint2D planeRaw;
                        GeoPoint2D sweptRaw;
                        // A projection or periodic adjustment that throws simply drops this vertex
                        // as a candidate for the pair.
                        try
                        {
                            planeRaw = planeFace.Surface.PositionOf(point);
                            sweptRaw = sweptFace.Surface.PositionOf(point);
                            // The raw swept-surface projection is refined near the 3D point, and
                            // both results are then moved into the face's periodic domain, so the
                            // later containment test compares against the right period.
                            sweptRaw = IxviToRefineSurfacePositionNear(sweptFace, point, sweptRaw);
                            SurfaceHelper.AdjustPeriodic(planeFace.Surface, planeFace.Domain, ref planeRaw);
                            SurfaceHelper.AdjustPeriodic(sweptFace.Surface, sweptFace.Domain, ref sweptRaw);
                        }
                        catch
                        {
                            continue;
                        }

                        // For example, a precision of 1e-8 gives max(1e-5, 1e-5) = 1e-5, while a
                        // precision of 1e-6 gives 1e-3. A vertex must lie within this distance of
                        // both surfaces.
                        double surfaceTolerance = Math.Max(precision * 1000.0, 1e-5);
                        if ((planeFace.Surface.PointAt(planeRaw) | point) > surfaceTolerance ||
                            (sweptFace.Surface.PointAt(sweptRaw) | point) > surfaceTolerance)
                        {
                            continue;
                        }
                        // The vertex must also be inside both trimmed faces and not just on the
                        // untrimmed surfaces.
                        if (!IxviToFaceContainsUv(planeFace, planeRaw, precision) ||
                            !IxviToFaceContainsUv(sweptFace, sweptRaw, precision))
                        {
                            continue;
                        }

                        // The candidate stores its uv in face1/face2 order rather than plane/swept
                        // order, because Surfaces.Intersect and the new Edge are both called with
                        // face1 first.
                        GeoPoint2D uvFace1 = (face1 == planeFace ? planeRaw : sweptRaw);
                        GeoPoint2D uvFace2 = (face2 == planeFace ? planeRaw : sweptRaw);
                        candidates.Add(new IxviToPlaneSweptBoundaryCandidate()
                        {
                            Vertex = vertex,
                            UvFace1 = uvFace1,
                            UvFace2 = uvFace2
                        });
                        if (IxviToTraceBRepOperationEnabled)
                        {
                            IxviToTraceBRepOperation("plane/swept candidate vertex=" + vertex.GetHashCode() + " p=" + point + " planeUv=" + planeRaw + " sweptUv=" + sweptRaw);
                        }
                    }

                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("plane/swept candidate pair plane=" + IxviToDescribeBRepFace(planeFace) + " swept=" + IxviToDescribeBRepFace(sweptFace) + " vertices=" + candidates.Count);
                    }

                    // An edge needs two ends, so a pair with fewer than two candidate vertices
                    // produces nothing.
                    if (candidates.Count < 2)
                    {
                        continue;
                    }
                    pairCount++;

                    List<GeoPoint> spatialPoints = new List<GeoPoint>(candidates.Count);
                    for (int candidateIndex = 0; candidateIndex < candidates.Count; ++candidateIndex)
                    {
                        spatialPoints.Add(candidates[candidateIndex].Vertex.Position);
                    }

                    ICurve[] curves3D;
                    ICurve2D[] curvesOnFace1;
                    ICurve2D[] curvesOnFace2;
                    double[,] parametersOnFace1;
                    double[,] parametersOnFace2;
                    double[,] parameters;
                    GeoPoint2D[] uvOnFace1;
                    GeoPoint2D[] uvOnFace2;
                    // The candidate positions are passed as seed points. On return,
                    // parameters[curve, point] is each point's position on each 3D curve, and the
                    // two parametersOnFace arrays give the matching pcurve parameters.
                    // double.MinValue marks a point that is not on that curve.
                    if (!Surfaces.Intersect(face1.Surface, face1.Area.GetExtent(), face2.Surface, face2.Area.GetExtent(), spatialPoints, out curves3D, out curvesOnFace1, out curvesOnFace2, out parameters, out parametersOnFace1, out parametersOnFace2, out uvOnFace1, out uvOnFace2, precision) ||
                        curves3D == null || curvesOnFace1 == null || curvesOnFace2 == null)
                    {
                        continue;
                    }

                    for (int curveIndex = 0; curveIndex < curves3D.Length; ++curveIndex)
                    {
                        // Polyline results are approximations and are not used to build boundary
                        // edges.
                        if (curves3D[curveIndex] == null || curves3D[curveIndex] is RalveLin.GeoObject.Polyline)
                        {
                            continue;
                        }
                        // Sorting the points by curve parameter gives their order along the curve.
                        // For example, parameters 0.8, 0.1 and 0.4 for points 0, 1 and 2 give the
                        // order 1, 2, 0, so the edges created are 1–2 and 2–0.
                        SortedDictionary<double, int> sortedParameters = new SortedDictionary<double, int>();
                        for (int pointIndex = 0; pointIndex < candidates.Count; ++pointIndex)
                        {
                            double parameter = parameters[curveIndex, pointIndex];
                            if (parameter == double.MinValue)
                            {
                                continue;
                            }
                            // Two points with the same parameter would overwrite each other as
                            // keys. The later point is pushed forward by precision until its key
                            // is free, so both points stay in the order.
                            while (sortedParameters.ContainsKey(parameter))
                            {
                                parameter += precision;
                            }
                            sortedParameters[parameter] = pointIndex;
                        }
                        if (sortedParameters.Count < 2)
                        {
                            continue;
                        }
                        List<int> sortedPointIndices = new List<int>(sortedParameters.Values);
                        for (int index = 0; index < sortedPointIndices.Count - 1; ++index)
                        {
                            int pointIndex1 = sortedPointIndices[index];
                            int pointIndex2 = sortedPointIndices[index + 1];
                            if (IxviToCreatePlaneSweptBoundaryEdge(
                                face1,
                                face2,
                                planeFace,
                                curvesOnFace1[curveIndex],
                                curvesOnFace2[curveIndex],
                                parametersOnFace1[curveIndex, pointIndex1],
                                parametersOnFace1[curveIndex, pointIndex2],
                                parametersOnFace2[curveIndex, pointIndex1],
                                parametersOnFace2[curveIndex, pointIndex2],
                                candidates[pointIndex1],
                                candidates[pointIndex2]))
                            {
                                createdCount++;
                            }
                        }
                    }
                }
            }
            if (IxviToTraceBRepOperationEnabled)
            {
                if (pairCount > 0 || createdCount > 0)
                {
                    IxviToTraceBRepOperation("targeted plane/swept boundary intersections pairs=" + pairCount + " createdEdges=" + createdCount);
                }
            }
        }

        /// <summary>
        /// Builds one intersection edge between two consecutive candidates. It rejects the edge if
        /// trimming, the periodic fix, the endpoint fit, duplication, sampled containment or
        /// orientation fails, and it traces the reason for each rejection.
        /// </summary>
        private bool IxviToCreatePlaneSweptBoundaryEdge(
            Face face1,
            Face face2,
            Face planeFace,
            RalveLin.Curve2D.ICurve2D sourceOnFace1,
            RalveLin.Curve2D.ICurve2D sourceOnFace2,
            double uFace1Start,
            double uFace1End,
            double uFace2Start,
            double uFace2End,
            IxviToPlaneSweptBoundaryCandidate start,
            IxviToPlaneSweptBoundaryCandidate end)
        {
            if (sourceOnFace1 == null || sourceOnFace2 == null || start?.Vertex == null || end?.Vertex == null)
            {
                IxviToTracePlaneSweptEdgeSkip(face1, face2, "null source/candidate");
                return false;
            }
            if (start.Vertex == end.Vertex)
            {
                IxviToTracePlaneSweptEdgeSkip(face1, face2, "same vertex");
                return false;
            }
            // double.MinValue is the marker for "not on the curve" in the parameter tables, so an
            // edge cannot be trimmed when any end lacks a real parameter.
            if (uFace1Start == double.MinValue || uFace1End == double.MinValue || uFace2Start == double.MinValue || uFace2End == double.MinValue)
            {
                IxviToTracePlaneSweptEdgeSkip(face1, face2, "missing pcurve parameter");
                return false;
            }

            RalveLin.Curve2D.ICurve2D face1Pcurve;
            RalveLin.Curve2D.ICurve2D face2Pcurve;
            try
            {
                // Each pcurve is trimmed with its own face's parameters, because the same point
                // sits at different parameters on the two 2D curves.
                face1Pcurve = sourceOnFace1.Trim(uFace1Start, uFace1End);
                face2Pcurve = sourceOnFace2.Trim(uFace2Start, uFace2End);
            }
            catch
            {
                IxviToTracePlaneSweptEdgeSkip(face1, face2, "trim exception");
                return false;
            }
            if (face1Pcurve == null || face2Pcurve == null || face1Pcurve is RalveLin.Curve2D.Polyline2D || face2Pcurve is RalveLin.Curve2D.Polyline2D)
            {
                IxviToTracePlaneSweptEdgeSkip(face1, face2, "null or polyline pcurve");
                return false;
            }

            try
            {
                // The periodic adjustment comes first, and then the ends are snapped to the
                // candidates' stored uv. This keeps the ends equal to the vertex positions that
                // are registered on the faces further down.
                SurfaceHelper.AdjustPeriodic(face1.Surface, face1.Domain, face1Pcurve);
                SurfaceHelper.AdjustPeriodic(face2.Surface, face2.Domain, face2Pcurve);
                IxviToForceCurveEndPoints(face1Pcurve, start.UvFace1, end.UvFace1);
                IxviToForceCurveEndPoints(face2Pcurve, start.UvFace2, end.UvFace2);
            }
            catch
            {
                IxviToTracePlaneSweptEdgeSkip(face1, face2, "periodic/endpoints exception");
                return false;
            }

            // The 3D curve is built from the plane's pcurve lying on the plane surface, not from
            // the intersection's own 3D curve. A clone is used so that the later Reverse of the
            // pcurve does not change it.
            RalveLin.Curve2D.ICurve2D planePcurve = (planeFace == face1 ? face1Pcurve : face2Pcurve);
            ICurve curve3D;
            try
            {
                curve3D = new RalveLin.GeoObject.SurfaceCurve(planeFace.Surface, planePcurve.Clone());
            }
            catch
            {
                IxviToTracePlaneSweptEdgeSkip(face1, face2, "surface curve exception");
                return false;
            }
            if (curve3D == null || curve3D is RalveLin.GeoObject.Polyline)
            {
                IxviToTracePlaneSweptEdgeSkip(face1, face2, "null or polyline 3d curve");
                return false;
            }

            double endpointTolerance = Math.Max(precision * 1000.0, 1e-5);
            // Both ends of the rebuilt 3D curve must meet their vertices within
            // max(precision·1000, 1e-5). A larger gap means the pcurve does not run between these
            // two vertices.
            if ((curve3D.StartPoint | start.Vertex.Position) > endpointTolerance ||
                (curve3D.EndPoint | end.Vertex.Position) > endpointTolerance)
            {
                IxviToTracePlaneSweptEdgeSkip(face1, face2, "endpoint gap");
                return false;
            }
            // An edge with the same face pair and the same end positions is already there, so a
            // second one would duplicate the section.
            if (IxviToHasSameIntersectionEdge(face1, face2, start.Vertex.Position, end.Vertex.Position))
            {
                IxviToTracePlaneSweptEdgeSkip(face1, face2, "duplicate");
                return false;
            }

            double sectionTolerance = IxviToPlaneSweptSectionTolerance(precision);
            // The edge is sampled at 9 points, t = 0, 0.125, … 1. Every sample must lie inside
            // both faces and on both surfaces within the section tolerance, which catches pcurves
            // that leave the face between valid ends.
            for (int sampleIndex = 0; sampleIndex <= 8; ++sampleIndex)
            {
                double t = sampleIndex / 8.0;
                GeoPoint p = curve3D.PointAt(t);
                GeoPoint2D uv1 = face1Pcurve.PointAt(t);
                GeoPoint2D uv2 = face2Pcurve.PointAt(t);
                if (!IxviToFaceContainsUv(face1, uv1, precision) || !IxviToFaceContainsUv(face2, uv2, precision))
                {
                    IxviToTracePlaneSweptEdgeSkip(face1, face2, "sample outside face at " + t.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                    return false;
                }
                if ((face1.Surface.PointAt(uv1) | p) > sectionTolerance ||
                    (face2.Surface.PointAt(uv2) | p) > sectionTolerance)
                {
                    double gap1 = face1.Surface.PointAt(uv1) | p;
                    double gap2 = face2.Surface.PointAt(uv2) | p;
                    IxviToTracePlaneSweptEdgeSkip(face1, face2, "sample surface gap at " + t.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + " gaps=" + gap1.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + "/" + gap2.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + " tol=" + sectionTolerance.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                    return false;
                }
            }

            bool reverseFace1;
            try
            {
                // The cross product of the two surface normals points along the intersection. If
                // it is near zero at the start, where the faces may be tangent, the midpoint is
                // tried. If it is still near zero there, the edge is rejected because its
                // direction cannot be set.
                GeoVector cross = face1.Surface.GetNormal(start.UvFace1) ^ face2.Surface.GetNormal(start.UvFace2);
                if (cross.Length < Precision.eps)
                {
                    GeoPoint2D mid1 = face1Pcurve.PointAt(0.5);
                    GeoPoint2D mid2 = face2Pcurve.PointAt(0.5);
                    cross = face1.Surface.GetNormal(mid1) ^ face2.Surface.GetNormal(mid2);
                    if (cross.Length < Precision.eps)
                    {
                        IxviToTracePlaneSweptEdgeSkip(face1, face2, "parallel normals");
                        return false;
                    }
                    // A positive dot product means the curve runs along normal1×normal2. In that
                    // case face2's pcurve is reversed, and otherwise face1's is, so exactly one
                    // face uses the edge against the curve direction.
                    reverseFace1 = (cross * curve3D.DirectionAt(0.5) > 0.0);
                }
                else
                {
                    reverseFace1 = (cross * curve3D.StartDirection > 0.0);
                }
            }
            catch
            {
                IxviToTracePlaneSweptEdgeSkip(face1, face2, "orientation exception");
                return false;
            }

            if (reverseFace1)
            {
                face2Pcurve.Reverse();
            }
            else
            {
                face1Pcurve.Reverse();
            }

            // Each end vertex records its uv on both faces, so the edge's vertices can be located
            // in either face's parameter space.
            start.Vertex.AddPositionOnFace(face1, start.UvFace1);
            start.Vertex.AddPositionOnFace(face2, start.UvFace2);
            end.Vertex.AddPositionOnFace(face1, end.UvFace1);
            end.Vertex.AddPositionOnFace(face2, end.UvFace2);
            // The two orientation flags are always opposite, which matches the single pcurve
            // reversal above and gives the two faces opposite senses along the shared edge.
            Edge newEdge = new Edge(
                face1,
                curve3D,
                face1,
                face1Pcurve,
                reverseFace1,
                face2,
                face2Pcurve,
                !reverseFace1);
            // Marking the edge as an intersection edge and adding it to both faces' lists lets it
            // take part in the same later steps as the edges from the general intersection pass.
            newEdge.edgeInfo = new EdgeInfo(newEdge);
            newEdge.edgeInfo.isIntersection = true;
            newEdge.Vertex1 = start.Vertex;
            newEdge.Vertex2 = end.Vertex;
            IxviToAddIntersectionEdgeToFace(face1, newEdge);
            IxviToAddIntersectionEdgeToFace(face2, newEdge);
            if (IxviToTraceBRepOperationEnabled)
            {
                IxviToTraceBRepOperation("targeted plane/swept boundary edge " + IxviToDescribeBRepFace(face1) + " / " + IxviToDescribeBRepFace(face2) + " " + IxviToDescribeBRepEdge(newEdge, face1));
            }
            return true;
        }

        /// <summary>
        /// Checks whether a shared 3D curve between two periodic faces has grown far longer than
        /// the original edge curves. If so, it replaces the shared curve with the shortest original
        /// curve whose ends match, re-projects it onto both faces, and accepts the result only if
        /// the projections fit.
        /// </summary>
        private static bool IxviToPreventPeriodicSharedCurveInflationForIxviTo(IxviToFaceEdgeRef first, IxviToFaceEdgeRef second, bool reverseSecond, double tolerance, ref RalveLin.GeoObject.ICurve sharedCurve3D, ref RalveLin.Curve2D.ICurve2D curveOnFirst, ref RalveLin.Curve2D.ICurve2D curveOnSecond, out string reason)
        {
            reason = null;
            if (sharedCurve3D == null || first?.Face?.Surface == null || second?.Face?.Surface == null)
            {
                reason = "missing periodic shared-curve context";
                return false;
            }

            double recomputedLength;
            try
            {
                // If the length cannot be computed, everything is left unchanged and the method
                // reports success. A length that is infinite or NaN is rejected with a reason
                // instead.
                recomputedLength = sharedCurve3D.Length;
            }
            catch
            {
                return true;
            }
            if (!double.IsFinite(recomputedLength))
            {
                reason = "SameParameter curve has non-finite length";
                return false;
            }

            RalveLin.GeoObject.ICurve replacementCurve = null;
            double replacementLength = double.PositiveInfinity;
            RalveLin.GeoObject.ICurve[] sourceCurves = new RalveLin.GeoObject.ICurve[] { first.Edge?.Curve3D, second.Edge?.Curve3D };
            // The endpoint tolerance is max(|tolerance|·100, Precision.eps·10000). A source curve
            // qualifies when its two end gaps to first's ends add up to no more than twice that,
            // in either direction.
            double endpointTolerance = Math.Max(Math.Abs(tolerance) * 100.0, Precision.eps * 10000.0);
            for (int index = 0; index < sourceCurves.Length; ++index)
            {
                RalveLin.GeoObject.ICurve candidateCurve = sourceCurves[index];
                if (candidateCurve == null)
                {
                    continue;
                }
                try
                {
                    double forwardGap = (candidateCurve.StartPoint | first.StartPoint) + (candidateCurve.EndPoint | first.EndPoint);
                    double reversedGap = (candidateCurve.StartPoint | first.EndPoint) + (candidateCurve.EndPoint | first.StartPoint);
                    if (Math.Min(forwardGap, reversedGap) > endpointTolerance * 2.0)
                    {
                        continue;
                    }
                    double candidateLength = candidateCurve.Length;
                    // Among the qualifying source curves, the shortest one with a finite length
                    // above the endpoint tolerance wins. A candidate that throws is skipped.
                    if (!double.IsFinite(candidateLength) || candidateLength <= endpointTolerance || candidateLength >= replacementLength)
                    {
                        continue;
                    }
                    replacementCurve = candidateCurve;
                    replacementLength = candidateLength;
                }
                catch
                {
                }
            }

            if (replacementCurve == null)
            {
                return true;
            }

            double firstEndpointGap = (first.StartPoint | first.EndPoint);
            // For example, with a replacement length of 10, an end-to-end gap of 2 and an endpoint
            // tolerance of 1e-4, the limit is max(30, max(12, 10.002)) = 30. A shared curve of 35
            // is therefore replaced, while one of 25 is kept.
            double inflationLimit = Math.Max(replacementLength * 3.0, Math.Max(firstEndpointGap * 6.0, replacementLength + endpointTolerance * 20.0));
            if (recomputedLength <= inflationLimit)
            {
                return true;
            }

            try
            {
                RalveLin.GeoObject.ICurve repairedCurve = replacementCurve.Clone();
                double forwardGap = (repairedCurve.StartPoint | first.StartPoint) + (repairedCurve.EndPoint | first.EndPoint);
                double reversedGap = (repairedCurve.StartPoint | first.EndPoint) + (repairedCurve.EndPoint | first.StartPoint);
                // The clone is turned around when that direction fits first's endpoints better, so
                // the projected pcurves start at first's start point.
                if (reversedGap < forwardGap)
                {
                    repairedCurve.Reverse();
                }
                RalveLin.Curve2D.ICurve2D projectedOnFirst = first.Face.Surface.GetProjectedCurve(repairedCurve, 0.0);
                RalveLin.Curve2D.ICurve2D projectedOnSecond = second.Face.Surface.GetProjectedCurve(repairedCurve, 0.0);
                if (projectedOnFirst == null || projectedOnSecond == null)
                {
                    reason = "periodic shared-curve projection failed";
                    return false;
                }
                double validationTolerance = Math.Max(endpointTolerance, 1e-6);
                double firstResidual = IxviToMaxSurfacePCurveToCurveGapForIxviTo(first.Face, projectedOnFirst, repairedCurve);
                double secondResidual = IxviToMaxSurfacePCurveToCurveGapForIxviTo(second.Face, projectedOnSecond, repairedCurve);
                // Each projection must reproduce the 3D curve within max(endpointTolerance, 1e-6)
                // at the sampled points. Otherwise the repair is refused and the ref arguments are
                // left unchanged.
                if (!double.IsFinite(firstResidual) || !double.IsFinite(secondResidual) || firstResidual > validationTolerance || secondResidual > validationTolerance)
                {
                    reason = "periodic shared-curve projection residual=" + firstResidual.ToString("G17") + "/" + secondResidual.ToString("G17");
                    return false;
                }
                sharedCurve3D = repairedCurve;
                curveOnFirst = projectedOnFirst;
                // The second face's pcurve is reversed when reverseSecond is set, so that it
                // matches the orientation the caller gives that face.
                curveOnSecond = (reverseSecond ? projectedOnSecond.CloneReverse(true) : projectedOnSecond);
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("pcurve-authoritative periodic inflation repaired length=" + recomputedLength.ToString("G17") + " -> " + replacementLength.ToString("G17") + " surfaces=" + first.Face.Surface.GetType().Name + "/" + second.Face.Surface.GetType().Name);
                }
                return true;
            }
            catch (Exception ex)
            {
                reason = "periodic shared-curve repair failed " + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Returns the largest distance between the surface point under the pcurve and the 3D curve
        /// at 7 shared parameters from 0 to 1. Missing input or any exception gives positive
        /// infinity, which fails every tolerance test.
        /// </summary>
        private static double IxviToMaxSurfacePCurveToCurveGapForIxviTo(RalveLin.GeoObject.Face face, RalveLin.Curve2D.ICurve2D pcurve, RalveLin.GeoObject.ICurve curve3D)
        {
            if (face?.Surface == null || pcurve == null || curve3D == null)
            {
                return double.PositiveInfinity;
            }
            try
            {
                double maxGap = 0.0;
                double[] parameters = new double[] { 0.0, 0.125, 0.25, 0.5, 0.75, 0.875, 1.0 };
                for (int index = 0; index < parameters.Length; ++index)
                {
                    GeoPoint fromPcurve = face.Surface.PointAt(pcurve.PointAt(parameters[index]));
                    GeoPoint fromCurve = curve3D.PointAt(parameters[index]);
                    maxGap = Math.Max(maxGap, fromPcurve | fromCurve);
                }
                return maxGap;
            }
            catch
            {
                return double.PositiveInfinity;
            }
        }

        private static void IxviToTracePlaneSweptEdgeSkip(Face face1, Face face2, string reason)
        {
            if (!IxviToTraceBRepOperationEnabled)
            {
                return;
            }
            IxviToTraceBRepOperation("skip plane/swept boundary edge reason=" + reason + " f1=" + IxviToDescribeBRepFace(face1) + " f2=" + IxviToDescribeBRepFace(face2));
        }

        /// <summary>
        /// Uses a default match distance of max(precision·100, 1e-7). For example, a precision of
        /// 1e-8 gives 1e-6.
        /// </summary>
        private Vertex IxviToFindOrCreateIntersectionVertex(List<Vertex> sharedVertices, GeoPoint point)
        {
            return IxviToFindOrCreateIntersectionVertex(sharedVertices, point, Math.Max(precision * 100.0, 1e-7));
        }

        /// <summary>
        /// Returns the nearest vertex in the list if it lies within the tolerance. Otherwise it
        /// creates a vertex at the point and appends it to the list, so later lookups with the same
        /// list find it.
        /// </summary>
        private Vertex IxviToFindOrCreateIntersectionVertex(List<Vertex> sharedVertices, GeoPoint point, double tolerance)
        {
            double best = double.MaxValue;
            Vertex bestVertex = null;
            for (int index = 0; index < sharedVertices.Count; ++index)
            {
                Vertex vertex = sharedVertices[index];
                if (vertex == null)
                {
                    continue;
                }
                double distance = vertex.Position | point;
                if (distance < best)
                {
                    best = distance;
                    bestVertex = vertex;
                }
            }
            if (bestVertex != null && best <= tolerance)
            {
                return bestVertex;
            }

            Vertex result = new Vertex(point);
            sharedVertices.Add(result);
            return result;
        }

        /// <summary>
        /// Returns true if the point has a real parameter on at least one curve, meaning an entry
        /// other than double.MinValue in its column. A null table counts as on the curve, and an
        /// index outside the columns counts as off it.
        /// </summary>
        private bool IxviToPointIsOnIntersectionCurve(double[,] parameters, int pointIndex)
        {
            if (parameters == null)
            {
                return true;
            }
            if (pointIndex < 0 || pointIndex >= parameters.GetLength(1))
            {
                return false;
            }
            for (int curveIndex = 0; curveIndex < parameters.GetLength(0); ++curveIndex)
            {
                if (parameters[curveIndex, pointIndex] != double.MinValue)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Reads the vertex's uv on each face, moves it into that face's periodic domain and stores
        /// it back. This keeps the stored position in the same period as the face's bounds.
        /// </summary>
        private void IxviToAddIntersectionVertexFacePositions(Vertex vertex, Face face1, Face face2)
        {
            if (vertex == null || face1 == null || face2 == null)
            {
                return;
            }
            GeoPoint2D uv1 = vertex.GetPositionOnFace(face1);
            SurfaceHelper.AdjustPeriodic(face1.Surface, face1.Domain, ref uv1);
            GeoPoint2D uv2 = vertex.GetPositionOnFace(face2);
            SurfaceHelper.AdjustPeriodic(face2.Surface, face2.Domain, ref uv2);
            vertex.AddPositionOnFace(face1, uv1);
            vertex.AddPositionOnFace(face2, uv2);
        }

        /// <summary>
        /// The boundary tolerance grows with the larger face extent but is always between 0.005 and
        /// 0.02. For example, a precision of 1e-8 and a size of 100 give max(5e-4, 0.01) = 0.01,
        /// and a size of 1000 gives 0.1, which is clamped to 0.02.
        /// </summary>
        private static double IxviToSweptCylinderBoundaryTolerance(Face face1, Face face2, double precision)
        {
            double size = 0.0;
            try
            {
                if (face1 != null)
                {
                    size = Math.Max(size, face1.GetExtent(0.0).Size);
                }
            }
            catch
            {
            }
            try
            {
                if (face2 != null)
                {
                    size = Math.Max(size, face2.GetExtent(0.0).Size);
                }
            }
            catch
            {
            }
            // An extent that throws counts as size 0, so the tolerance then depends only on
            // precision and the clamp.
            return Math.Min(Math.Max(Math.Max(precision * 50000.0, size * 0.0001), 0.005), 0.02);
        }

        private static double IxviToSweptCylinderPaveTolerance(double precision)
        {
            // The pave tolerance is precision·12, held between 1e-5 and 0.004. A precision of 1e-8
            // gives 1e-5, and a precision of 1e-3 gives 0.004.
            return Math.Min(Math.Max(precision * 12.0, 1e-5), 0.004);
        }

        private double IxviToSweptCylinderBoundaryTolerance(Face face1, Face face2)
        {
            return IxviToSweptCylinderBoundaryTolerance(face1, face2, precision);
        }

        /// <summary>
        /// Goes through each cylinder/swept-curve face pair whose boxes overlap and registers
        /// boundary intersection vertices and edge-split references for it. It uses one shared
        /// vertex pool and returns early if the split maps or shells are not set.
        /// </summary>
        private void IxviToRegisterSweptCylinderBoundaryIntersections()
        {
            if (facesToIntersectionVertices == null || edgesToSplit == null)
            {
                return;
            }
            if (shell1 == null || shell2 == null)
            {
                return;
            }

            Face[] faces1 = shell1.Faces;
            Face[] faces2 = shell2.Faces;
            if (faces1 == null || faces2 == null)
            {
                return;
            }

            List<Vertex> sharedVertices = IxviToCollectIntersectionVertices();
            int pairCount = 0;
            int addedVertexCount = 0;
            int splitRegistrationCount = 0;
            Stopwatch stopwatch = IxviToTraceBRepOperationEnabled ? Stopwatch.StartNew() : null;
            for (int index1 = 0; index1 < faces1.Length; ++index1)
            {
                Face face1 = faces1[index1];
                if (face1 == null)
                {
                    continue;
                }
                for (int index2 = 0; index2 < faces2.Length; ++index2)
                {
                    Face face2 = faces2[index2];
                    if (face2 == null)
                    {
                        continue;
                    }
                    bool pairIsCylinderSwept = (face1.Surface is RalveLin.GeoObject.ICylinder && face2.Surface is GeneralSweptCurve);
                    bool pairIsSweptCylinder = (face2.Surface is RalveLin.GeoObject.ICylinder && face1.Surface is GeneralSweptCurve);
                    if (!pairIsCylinderSwept && !pairIsSweptCylinder)
                    {
                        continue;
                    }
                    BoundingCube extent1 = face1.GetExtent(0.0);
                    BoundingCube extent2 = face2.GetExtent(0.0);
                    if (!extent1.Interferes(extent2))
                    {
                        continue;
                    }
                    pairCount++;
                    // The per-pair overload returns the number of vertices it added and increases
                    // splitRegistrationCount through the ref argument. Both counts feed the trace
                    // summary below.
                    addedVertexCount += IxviToRegisterSweptCylinderBoundaryIntersections(face1, face2, pairIsCylinderSwept, sharedVertices, ref splitRegistrationCount);
                }
            }
            if (stopwatch != null)
            {
                if (pairCount > 0 || addedVertexCount > 0 || splitRegistrationCount > 0)
                {
                    IxviToTraceBRepOperation("targeted swept/cylinder boundary vertices pairs=" + pairCount + " addedVertices=" + addedVertexCount + " splitRefs=" + splitRegistrationCount + " ms=" + stopwatch.ElapsedMilliseconds);
                }
            }
        }
    }
}
