/*
 * Repairs face boundary loops and sews loose faces into a shell, using static helpers that report
 * failure by returning false or null and swallow most exceptions. For a face that fails its
 * consistency check, each loop is rechained by nearest vertices, edges are flipped and nearby
 * vertices merged, and then the face is reset with the new loops. SewFacesTopology runs three
 * passes in order: it splits line and ellipse edges at vertices lying inside them, it connects
 * faces, and it repeatedly pairs open edges from different faces whose ends match, before building
 * a shell. The planar helpers project coplanar faces to 2D shapes and either trim overlaps, with
 * smaller shapes claiming area first, or unite chains of overlapping faces. An imprint loop
 * re-sews the faces and splits a planar face along an open edge, up to 24 times.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization; // SerializationInfo, StreamingContext, ISerializable, IDeserializationCallback

// 加算定義ファイル

namespace RalveLin.GeoObject
{
    public partial class Shell : IGeoObjectImpl, ISerializable, Attribute.IColorDef, Attribute.ITransparency, IGetSubShapes
        , IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Builds a 2D curve in the face's parameter space for source, trying three sources in
        /// turn. First it clones the edge's own 2D curve, used only when the edge already bounds
        /// this face, with its Forward flag. Next it projects the 3D curve onto the surface. Last
        /// it draws a straight (u,v) line between the projected endpoints. The two fallbacks follow
        /// the 3D curve's direction, so forward is true for them. Returns false only for null
        /// inputs or when all three sources fail.
        /// </summary>
        private static bool TryMakeCurve2DForFaceBoundary(Face face, Edge source, out Curve2D.ICurve2D curve2D, out bool forward)
        {
            curve2D = null;
            forward = true;
            if (face == null || face.Surface == null || source == null || source.Curve3D == null)
            {
                return false;
            }

            try
            {
                if (ReferenceEquals(source.PrimaryFace, face) || ReferenceEquals(source.SecondaryFace, face))
                {
                    Curve2D.ICurve2D existing = source.Curve2D(face);
                    if (existing != null)
                    {
                        // The stored curve is cloned so the periodic shift applied further down
                        // works on a separate object from the edge's own curve.
                        curve2D = existing.Clone();
                        forward = source.Forward(face);
                    }
                }
            }
            catch
            {
                // A failure while reading the existing curve falls through to the projection
                // fallbacks with the outputs reset to their defaults.
                curve2D = null;
                forward = true;
            }

            if (curve2D == null)
            {
                try
                {
                    // The fallback is built from the 3D curve, so its direction follows the 3D
                    // curve and forward is reset to true.
                    curve2D = face.Surface.GetProjectedCurve(source.Curve3D, Precision.eps);
                    forward = true;
                }
                catch
                {
                    curve2D = null;
                }
            }

            if (curve2D == null)
            {
                try
                {
                    // The last resort is a chord in parameter space between the endpoints' surface
                    // positions. It matches the edge exactly only where the edge maps to a
                    // straight (u,v) line, such as a line on a plane.
                    curve2D = new Curve2D.Line2D(
                        face.Surface.PositionOf(source.Curve3D.StartPoint),
                        face.Surface.PositionOf(source.Curve3D.EndPoint));
                    forward = true;
                }
                catch
                {
                    curve2D = null;
                }
            }

            if (curve2D == null)
            {
                return false;
            }

            try
            {
                // On a periodic surface the curve is shifted into the face's domain. A failure
                // here is ignored, and the unshifted curve is still returned as success.
                if (face.Surface.IsUPeriodic || face.Surface.IsVPeriodic)
                {
                    SurfaceHelper.AdjustPeriodic(face.Surface, face.Domain, curve2D);
                }
            }
            catch
            {
            }

            return true;
        }


        /// <summary>
        /// Visits every non-null face and attempts a repair only where the consistency check fails.
        /// The result is only traced, so a face that cannot be repaired is left as it is.
        /// </summary>
        private static void RepairFaceLoopOrders(Face[] faces)
        {
            if (faces == null)
            {
                return;
            }
            for (int faceIndex = 0; faceIndex < faces.Length; faceIndex++)
            {
                Face face = faces[faceIndex];
                if (face == null)
                {
                    continue;
                }
                // This starts as true, so a face whose CheckConsistency throws is treated as
                // broken and gets a repair attempt.
                bool needsRepair = true;
                try
                {
                    needsRepair = !face.CheckConsistency();
                }
                catch
                {
                }
                if (needsRepair && TryRepairFaceLoopOrder(face))
                {
                    TraceThick("RepairFaceLoopOrders face repaired surface=" + (face.Surface?.GetType().Name ?? "null"));
                }
            }
        }
        /// <summary>
        /// First orders the outline and every hole without changing the face, so a loop that cannot
        /// be closed aborts before any edit. Then it flips the flagged edges, merges end/start
        /// vertices that touch, and installs the ordered loops with Set. Success is decided by the
        /// final consistency check, and any exception is traced and reported as false.
        /// </summary>
        private static bool TryRepairFaceLoopOrder(Face face)
        {
            try
            {
                if (face == null || face.Surface == null)
                {
                    return false;
                }
                Edge[] outline = face.OutlineEdges;
                Edge[] orderedOutline;
                bool[] outlineReverse;
                if (!TryOrderLoopOnFace(face, outline, out orderedOutline, out outlineReverse))
                {
                    return false;
                }

                // Each hole gets its own ordered array and reverse flags, indexed in parallel with
                // HoleEdges(i). If any hole fails, the whole repair stops.
                Edge[][] orderedHoles = new Edge[face.HoleCount][];
                bool[][] holeReverse = new bool[face.HoleCount][];
                for (int i = 0; i < face.HoleCount; i++)
                {
                    if (!TryOrderLoopOnFace(face, face.HoleEdges(i), out orderedHoles[i], out holeReverse[i]))
                    {
                        return false;
                    }
                }

                // Reversal comes before merging because MergeAdjacentLoopVertices reads
                // StartVertex and EndVertex relative to the face, and these must already reflect
                // each edge's new direction.
                ApplyLoopOrientation(face, orderedOutline, outlineReverse);
                for (int i = 0; i < orderedHoles.Length; i++)
                {
                    ApplyLoopOrientation(face, orderedHoles[i], holeReverse[i]);
                }

                BoundingCube extent = face.GetExtent(0.0);
                // The gap tolerance is 1e-7 of the face size, with the size floored at 1, unless
                // 1000·Precision.eps is larger. An extent of 500 gives 5e-5, and an extent of 0.2
                // is floored to 1, giving 1e-7.
                double tolerance = Math.Max(Precision.eps * 1000.0, (extent.IsEmpty ? 1.0 : Math.Max(extent.Size, 1.0)) * 1e-7);
                if (!MergeAdjacentLoopVertices(face, orderedOutline, tolerance))
                {
                    return false;
                }
                for (int i = 0; i < orderedHoles.Length; i++)
                {
                    if (!MergeAdjacentLoopVertices(face, orderedHoles[i], tolerance))
                    {
                        return false;
                    }
                }

                // The face's loops are replaced by the reordered arrays. Holes are passed in the
                // same order as HoleEdges.
                face.Set(face.Surface, orderedOutline, orderedHoles, false, true);
                return face.CheckConsistency();
            }
            catch (Exception ex)
            {
                TraceThick("RepairFaceLoopOrders exception=" + ex.GetType().Name + ": " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Chains a loop greedily. Every edge is tried as the start edge, in both directions. From
        /// the current tail, the method takes the unused edge whose start or end vertex is nearest,
        /// sets reverse when that edge's end vertex matched, and moves the tail to the edge's far
        /// end. An attempt fails on a gap above tolerance, and it succeeds when the last tail comes
        /// back to the head. Example: edges A(p→q), B(r→q) and C(r→p) give [A,B,C] with reverse
        /// [F,T,F].
        /// </summary>
        private static bool TryOrderLoopOnFace(Face face, Edge[] loop, out Edge[] ordered, out bool[] reverse)
        {
            ordered = null;
            reverse = null;
            if (face == null || loop == null || loop.Length == 0)
            {
                return false;
            }
            // A single-edge loop is accepted unchanged, with no closure check and no reversal.
            if (loop.Length == 1)
            {
                ordered = loop.Clone() as Edge[];
                reverse = new bool[1];
                return true;
            }

            BoundingCube extent = face.GetExtent(0.0);
            // This uses the same size-relative tolerance formula as TryRepairFaceLoopOrder, so the
            // chaining and the later merging agree on what counts as touching.
            double tolerance = Math.Max(Precision.eps * 1000.0, (extent.IsEmpty ? 1.0 : Math.Max(extent.Size, 1.0)) * 1e-7);

            for (int start = 0; start < loop.Length; start++)
            {
                for (int startDirection = 0; startDirection < 2; startDirection++)
                {
                    Edge startEdge = loop[start];
                    if (startEdge == null)
                    {
                        continue;
                    }

                    // The arrays are reallocated for each start and direction, so a failed attempt
                    // leaves nothing behind in the next one.
                    ordered = new Edge[loop.Length];
                    reverse = new bool[loop.Length];
                    bool[] used = new bool[loop.Length];
                    bool firstReverse = startDirection != 0;
                    ordered[0] = startEdge;
                    reverse[0] = firstReverse;
                    used[start] = true;

                    Vertex head = firstReverse ? startEdge.EndVertex(face) : startEdge.StartVertex(face);
                    Vertex tail = firstReverse ? startEdge.StartVertex(face) : startEdge.EndVertex(face);
                    if (head == null || tail == null)
                    {
                        // A start edge with a missing vertex on this face cannot anchor a chain,
                        // so the next start or direction is tried.
                        continue;
                    }

                    bool ok = true;
                    for (int n = 1; n < loop.Length; n++)
                    {
                        int next = -1;
                        bool nextReverse = false;
                        double best = double.MaxValue;
                        for (int i = 0; i < loop.Length; i++)
                        {
                            if (used[i] || loop[i] == null)
                            {
                                continue;
                            }
                            Vertex sv = loop[i].StartVertex(face);
                            Vertex ev = loop[i].EndVertex(face);
                            if (sv != null)
                            {
                                double d = tail.Position | sv.Position;
                                // A vertex that is the same object as the tail is forced to
                                // distance 0, so it cannot lose to a separate vertex that merely
                                // lies close by.
                                if (ReferenceEquals(sv, tail))
                                {
                                    d = 0.0;
                                }
                                if (d < best)
                                {
                                    best = d;
                                    next = i;
                                    nextReverse = false;
                                }
                            }
                            // The end-vertex test runs after the start-vertex test and needs a
                            // strictly smaller distance, so on a tie the edge keeps its forward
                            // orientation.
                            if (ev != null)
                            {
                                double d = tail.Position | ev.Position;
                                if (ReferenceEquals(ev, tail))
                                {
                                    d = 0.0;
                                }
                                if (d < best)
                                {
                                    best = d;
                                    next = i;
                                    nextReverse = true;
                                }
                            }
                        }
                        // If no candidate is within tolerance, this start and direction are
                        // abandoned, and the outer loops try the next combination.
                        if (next < 0 || best > tolerance)
                        {
                            ok = false;
                            break;
                        }
                        Edge e = loop[next];
                        ordered[n] = e;
                        reverse[n] = nextReverse;
                        used[next] = true;
                        // The new tail is the far end in traversal direction: the start vertex
                        // when the edge is reversed, otherwise the end vertex.
                        tail = nextReverse ? e.StartVertex(face) : e.EndVertex(face);
                        if (tail == null)
                        {
                            ok = false;
                            break;
                        }
                    }
                    // A loop closes when the final tail is the head vertex itself or lies within
                    // tolerance of it. The first combination that closes is returned.
                    if (ok && (ReferenceEquals(tail, head) || (tail.Position | head.Position) <= tolerance))
                    {
                        return true;
                    }
                }
            }

            ordered = null;
            reverse = null;
            return false;
        }

        /// <summary>
        /// Checks every joint, including the wrap from the last edge to the first. The end vertex
        /// of one edge and the start vertex of the next must be the same object or lie within
        /// tolerance, and close distinct vertices are merged. A null or a larger gap returns false,
        /// and merges already done by then stay in place.
        /// </summary>
        private static bool MergeAdjacentLoopVertices(Face face, Edge[] loop, double tolerance)
        {
            if (face == null || loop == null || loop.Length == 0)
            {
                return false;
            }
            for (int i = 0; i < loop.Length; i++)
            {
                Edge eCur = loop[i];
                Edge eNext = loop[(i + 1) % loop.Length];
                if (eCur == null || eNext == null)
                {
                    return false;
                }
                Vertex a = eCur.EndVertex(face);
                Vertex b = eNext.StartVertex(face);
                if (a == null || b == null)
                {
                    return false;
                }
                if (ReferenceEquals(a, b))
                {
                    continue;
                }
                if ((a.Position | b.Position) > tolerance)
                {
                    return false;
                }
                // After merging, both edges refer to a single vertex at this joint, which is what
                // the face's consistency check relies on.
                a.MergeWith(b);
            }
            return true;
        }

        /// <summary>
        /// Reverses every edge flagged true, relative to the given face. The loop stops at the
        /// shorter of the two arrays.
        /// </summary>
        private static void ApplyLoopOrientation(Face face, Edge[] loop, bool[] reverse)
        {
            if (face == null || loop == null || reverse == null)
            {
                return;
            }
            for (int i = 0; i < loop.Length && i < reverse.Length; i++)
            {
                if (reverse[i])
                {
                    loop[i].Reverse(face);
                }
            }
        }

        /// <summary>
        /// A null edge or a missing curve counts as degenerate. Distinct vertices with endpoints
        /// farther apart than tolerance are rejected at once. Otherwise points at 0.25, 0.5, 0.75
        /// and 1.0 are sampled, and the edge is degenerate only if all of them stay within
        /// tolerance of the start. A full circle on one vertex is therefore kept, because its
        /// quarter points move away.
        /// </summary>
        private static bool IsGeometricallyDegenerateEdge(Edge edge, double tolerance)
        {
            if (edge == null || edge.Curve3D == null)
            {
                return true;
            }
            if (!ReferenceEquals(edge.Vertex1, edge.Vertex2) && (edge.Curve3D.StartPoint | edge.Curve3D.EndPoint) > tolerance)
            {
                return false;
            }
            try
            {
                GeoPoint p0 = edge.Curve3D.StartPoint;
                double[] parameters = new double[] { 0.25, 0.5, 0.75, 1.0 };
                for (int i = 0; i < parameters.Length; i++)
                {
                    GeoPoint p = edge.Curve3D.PointAt(parameters[i]);
                    if ((p0 | p) > tolerance)
                    {
                        return false;
                    }
                }
                return true;
            }
            catch
            {
                // If sampling throws, the result falls back to whether both ends are the same
                // vertex object.
                return ReferenceEquals(edge.Vertex1, edge.Vertex2);
            }
        }

        /// <summary>
        /// Removes degenerate edges from every face and returns how many were removed. Removals
        /// that throw are skipped and not counted.
        /// </summary>
        private static int RemoveDegenerateEdgesFromFaces(Face[] faces, double precision)
        {
            if (faces == null)
            {
                return 0;
            }
            // The tolerance is 100 times the larger of precision and Precision.eps. For example, a
            // precision of 1e-6 gives 1e-4.
            double tolerance = Math.Max(precision * 100.0, Precision.eps * 100.0);
            int removed = 0;
            for (int iFace = 0; iFace < faces.Length; iFace++)
            {
                Face face = faces[iFace];
                if (face == null)
                {
                    continue;
                }
                Edge[] edges;
                try
                {
                    // AllEdges is read once before any removal, so removing an edge does not
                    // disturb the iteration. A face whose edges cannot be read is skipped.
                    edges = face.AllEdges;
                }
                catch
                {
                    continue;
                }
                for (int iEdge = 0; iEdge < edges.Length; iEdge++)
                {
                    Edge edge = edges[iEdge];
                    if (edge == null || !IsGeometricallyDegenerateEdge(edge, tolerance))
                    {
                        continue;
                    }
                    try
                    {
                        face.RemoveEdge(edge, true);
                        removed++;
                    }
                    catch
                    {
                    }
                }
            }
            if (removed > 0)
            {
                TraceThick("RemoveDegenerateEdgesFromFaces removed=" + removed);
            }
            return removed;
        }

        /// <summary>
        /// Works in repeated passes. Each pass collects the open edges and tests pairs from
        /// different primary faces whose endpoints match, then tries to replace one edge of a pair
        /// with the other. After the first success the pass ends, because the edge list is now
        /// stale, and a fresh pass starts. The method returns once a whole pass makes no
        /// replacement.
        /// </summary>
        private static void ConnectOpenEdgesSharingVertices(Face[] faces, double precision, double explicitReplacementTolerance = 0.0)
        {
            if (faces == null || faces.Length == 0)
            {
                return;
            }
            // The base tolerance is 100·precision, floored at 1e-8. It is used for the
            // intersection fallback and as the floor in the edge tolerance.
            double tolerance = Math.Max(precision * 100.0, 1e-8);
            bool merged = false;
            do
            {
                List<Edge> openEdges = CollectOpenEdgesForConnection(faces);
                // Rejections hold only for the current pass. A pair rejected before a successful
                // merge is tested again in the next pass.
                HashSet<string> rejectedPairs = new HashSet<string>();
                merged = false;
                for (int i = 0; i < openEdges.Count && !merged; i++)
                {
                    Edge edge1 = openEdges[i];
                    if (edge1 == null || edge1.SecondaryFace != null || edge1.Curve3D == null)
                    {
                        continue;
                    }
                    for (int j = i + 1; j < openEdges.Count; j++)
                    {
                        Edge edge2 = openEdges[j];
                        if (edge2 == null || edge2.SecondaryFace != null || edge2.Curve3D == null || ReferenceEquals(edge1.PrimaryFace, edge2.PrimaryFace))
                        {
                            continue;
                        }
                        string rejectedKey = null;
                        // Pairs are skipped by key only when TryMakeThickIntersectionPairKey
                        // yields one. Pairs without a key are always evaluated.
                        if (TryMakeThickIntersectionPairKey(edge1, edge2, out rejectedKey) && rejectedPairs.Contains(rejectedKey))
                        {
                            continue;
                        }
                        // The endpoint tolerance is never below 0.002 model units. For example, a
                        // precision of 1e-6 gives a base of 1e-4 but an edgeTolerance of 0.002,
                        // and an explicit tolerance of 0.01 raises it to 0.01.
                        double edgeTolerance = Math.Max(Math.Max(tolerance, explicitReplacementTolerance), 0.002);
                        if (!EdgesUseSameEndVertices(edge1, edge2, edgeTolerance))
                        {
                            continue;
                        }
                        double curveTolerance = edgeTolerance;
                        double curveCoincidenceDistance;
                        bool curvesCoincident = OpenEdge3DCurvesCoincident(edge1, edge2, edgeTolerance, out curveCoincidenceDistance);
                        if (curvesCoincident)
                        {
                            curveTolerance = Math.Max(curveTolerance, Math.Min(edgeTolerance, Math.Max(curveCoincidenceDistance * 4.0, tolerance)));
                        }
                        double pcurveDistance;
                        // When the 2D curve measure exceeds edgeTolerance, the pair is rejected
                        // unless the 3D curves coincide. In that case the pair goes on to the
                        // replacement step.
                        if (TryOpenEdgePcurveDistance(edge1, edge2, out pcurveDistance) && pcurveDistance > edgeTolerance)
                        {
                            TraceOpenEdgePcurveDistanceCandidate(
                                "ConnectOpenEdgesSharingVertices",
                                edge1,
                                edge2,
                                pcurveDistance,
                                edgeTolerance,
                                curvesCoincident,
                                curveCoincidenceDistance);
                            if (!curvesCoincident)
                            {
                                TraceThick("ConnectOpenEdgesSharingVertices skipped pcurve-distant pair distance=" + pcurveDistance.ToString("R") + " tol=" + edgeTolerance.ToString("R"));
                                if (rejectedKey != null)
                                {
                                    rejectedPairs.Add(rejectedKey);
                                }
                                continue;
                            }
                            TraceThick("ConnectOpenEdgesSharingVertices pcurve-distant but 3d-coincident; trying pcurve rebuild pcurveDistance=" + pcurveDistance.ToString("R") + " curveDistance=" + curveCoincidenceDistance.ToString("R"));
                        }
                        // The distance from edge2's midpoint (parameter 0.5) to edge1 picks the
                        // branch. Within curveTolerance, a direct replacement is tried first and
                        // the intersection-based one second. Up to 1.5 times that, only the
                        // intersection-based one is tried, with the base tolerance. Beyond that
                        // the pair is skipped. For example, with a tolerance of 0.002, a distance
                        // of 0.0025 takes the second branch and 0.004 is skipped.
                        double midpointDistance = edge1.Curve3D.DistanceTo(edge2.Curve3D.PointAt(0.5));
                        bool replaced = false;
                        if (midpointDistance <= curveTolerance)
                        {
                            // edge2 is replaced by edge1 on edge2's primary face. The
                            // intersection-based attempt runs only when the checked replacement
                            // returns false.
                            replaced = TryReplaceFaceEdgeChecked(edge2.PrimaryFace, edge2, edge1, curveTolerance, "ConnectOpenEdgesSharingVertices", Math.Max(explicitReplacementTolerance, curveTolerance))
                                || TryReplaceOpenEdgePairWithIntersection(edge2, edge1, curveTolerance, "ConnectOpenEdgesSharingVertices");
                        }
                        else if (midpointDistance <= curveTolerance * 1.5)
                        {
                            replaced = TryReplaceOpenEdgePairWithIntersection(edge2, edge1, tolerance, "ConnectOpenEdgesSharingVertices section midpointDistance=" + midpointDistance.ToString("R"));
                        }
                        else
                        {
                            TraceThick("ConnectOpenEdgesSharingVertices section skipped: midpointDistance=" + midpointDistance.ToString("R") + " tolerance=" + curveTolerance.ToString("R"));
                            // A midpoint miss is skipped without recording a rejection key.
                            continue;
                        }
                        if (replaced)
                        {
                            merged = true;
                            break;
                        }
                        // Failed attempts are recorded by key, so later pairs in this pass that
                        // yield the same key are skipped.
                        if (rejectedKey != null)
                        {
                            rejectedPairs.Add(rejectedKey);
                        }
                    }
                }
            }
            while (merged);
        }

        /// <summary>
        /// Collects each edge that has a 3D curve and no secondary face exactly once, in face
        /// order. The HashSet drops edges shared by two faces in the array.
        /// </summary>
        private static List<Edge> CollectOpenEdgesForConnection(Face[] faces)
        {
            List<Edge> edges = new List<Edge>();
            if (faces == null)
            {
                return edges;
            }

            HashSet<Edge> added = new HashSet<Edge>();
            for (int iFace = 0; iFace < faces.Length; iFace++)
            {
                Face face = faces[iFace];
                if (face == null)
                {
                    continue;
                }
                foreach (Edge edge in face.Edges)
                {
                    if (edge == null || edge.Curve3D == null || edge.SecondaryFace != null || added.Contains(edge))
                    {
                        continue;
                    }
                    edges.Add(edge);
                    added.Add(edge);
                }
            }
            return edges;
        }

        /// <summary>
        /// Compares vertex positions, not vertex identity, and accepts both the same and the
        /// opposite direction. For example, p→q against q'→p' passes when p'≈p and q'≈q within
        /// tolerance.
        /// </summary>
        private static bool EdgesUseSameEndVertices(Edge edge1, Edge edge2, double tolerance)
        {
            if (edge1?.Vertex1 == null || edge1.Vertex2 == null || edge2?.Vertex1 == null || edge2.Vertex2 == null)
            {
                return false;
            }
            GeoPoint p1a = edge1.Vertex1.Position;
            GeoPoint p1b = edge1.Vertex2.Position;
            GeoPoint p2a = edge2.Vertex1.Position;
            GeoPoint p2b = edge2.Vertex2.Position;
            return ((p1a | p2a) <= tolerance && (p1b | p2b) <= tolerance)
                || ((p1a | p2b) <= tolerance && (p1b | p2a) <= tolerance);
        }

        /// <summary>
        /// Collects every distinct edge with a curve across all faces. For each line or ellipse
        /// edge, it gathers the vertices of all other edges that lie inside it, sorted by curve
        /// parameter. Splitting happens only after all vertices are gathered.
        /// </summary>
        private static void SplitLinearTJunctionEdges(Face[] faces, double precision)
        {
            if (faces == null || faces.Length == 0)
            {
                return;
            }

            // The tolerance is the largest of 100·precision, 1000·Precision.eps and 1e-8, capped
            // at 1e-4. For example, a precision of 1e-3 gives 0.1, which is capped to 1e-4.
            double tolerance = Math.Max(Math.Max(precision * 100.0, Precision.eps * 1000.0), 1e-8);
            tolerance = Math.Min(tolerance, 1e-4);
            HashSet<Edge> edgeSet = new HashSet<Edge>();
            for (int iFace = 0; iFace < faces.Length; iFace++)
            {
                if (faces[iFace] == null)
                    continue;
                Edge[] edges = faces[iFace].AllEdges;
                if (edges == null)
                    continue;
                for (int i = 0; i < edges.Length; i++)
                {
                    if (edges[i] != null && edges[i].Curve3D != null)
                        edgeSet.Add(edges[i]);
                }
            }

            // The edge set is copied to an array, so the split edges are exactly those present
            // before any split.
            Edge[] allEdges = Extensions.ToArray<Edge>(edgeSet);
            Dictionary<Edge, System.Collections.Generic.SortedList<double, Vertex>> splitVertices = new Dictionary<Edge, System.Collections.Generic.SortedList<double, Vertex>>();
            for (int iSplit = 0; iSplit < allEdges.Length; iSplit++)
            {
                Edge splitEdge = allEdges[iSplit];
                ICurve splitCurve = splitEdge.Curve3D;
                if (!IsFastLinearTJunctionSplitCurve(splitCurve))
                {
                    continue;
                }
                // The chord length is used. A closed ellipse whose start point equals its end
                // point has a chord of 0 and is skipped.
                double splitLength = splitCurve.StartPoint | splitCurve.EndPoint;
                if (splitLength <= tolerance)
                {
                    continue;
                }

                for (int iCandidate = 0; iCandidate < allEdges.Length; iCandidate++)
                {
                    if (iSplit == iCandidate)
                    {
                        continue;
                    }
                    Edge candidateEdge = allEdges[iCandidate];
                    TryAddSplitVertex(splitEdge, splitCurve, candidateEdge.Vertex1, tolerance, splitVertices);
                    TryAddSplitVertex(splitEdge, splitCurve, candidateEdge.Vertex2, tolerance, splitVertices);
                }
            }

            foreach (KeyValuePair<Edge, System.Collections.Generic.SortedList<double, Vertex>> item in splitVertices)
            {
                if (item.Value.Count == 0)
                {
                    continue;
                }
                try
                {
                    // A split that throws is ignored, and that edge is left whole.
                    item.Key.Split(item.Value, tolerance);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// The order matters. T-junction splits run first so edge ends line up, then ConnectFaces
        /// joins the faces, and then the remaining open edges with matching ends are connected
        /// before the shell is made. Null or empty input returns null.
        /// </summary>
        internal static Shell SewFacesTopology(Face[] faces, double precision)
        {
            if (faces == null || faces.Length == 0)
            {
                return null;
            }

            SplitLinearTJunctionEdges(faces, precision);
            ConnectFaces(faces, precision, 0.0);
            ConnectOpenEdgesSharingVertices(faces, precision);
            return MakeShell(faces, false);
        }

        /// <summary>
        /// Only lines and ellipses are split here. Other curve types never receive split vertices.
        /// </summary>
        private static bool IsFastLinearTJunctionSplitCurve(ICurve curve)
        {
            return curve is Line || curve is Ellipse;
        }

        /// <summary>
        /// Records candidateVertex as a split point of edgeToSplit. The vertex must lie within
        /// tolerance of the curve and not at either end, and it must not be within
        /// parameterTolerance of a point already recorded, so near duplicates keep the first vertex
        /// found. Before the vertex is stored, its 2D positions on the edge's faces are registered.
        /// </summary>
        private static void TryAddSplitVertex(
            Edge edgeToSplit,
            ICurve splitCurve,
            Vertex candidateVertex,
            double tolerance,
            Dictionary<Edge, System.Collections.Generic.SortedList<double, Vertex>> splitVertices)
        {
            if (edgeToSplit == null || splitCurve == null || candidateVertex == null)
            {
                return;
            }

            GeoPoint candidatePoint = candidateVertex.Position;
            if (splitCurve.DistanceTo(candidatePoint) > tolerance)
            {
                return;
            }
            double params_ = splitCurve.PositionOf(candidatePoint);
            // The parameter tolerance is the distance tolerance divided by the chord length,
            // clamped to [1e-8, 1e-4]. For example, a tolerance of 1e-4 and a chord of 10 give
            // 1e-5, so a vertex at parameter 0.3 is accepted while one at 0.000005 is treated as
            // the start.
            double parameterTolerance = Math.Min(1e-4, Math.Max(1e-8, tolerance / Math.Max(splitCurve.StartPoint | splitCurve.EndPoint, tolerance)));
            if (params_ <= parameterTolerance || params_ >= 1.0 - parameterTolerance)
            {
                return;
            }

            System.Collections.Generic.SortedList<double, Vertex> list;
            if (!splitVertices.TryGetValue(edgeToSplit, out list))
            {
                list = new System.Collections.Generic.SortedList<double, Vertex>();
                splitVertices[edgeToSplit] = list;
            }
            for (int i = 0; i < list.Count; i++)
            {
                if (Math.Abs(list.Keys[i] - params_) <= parameterTolerance)
                {
                    return;
                }
            }
            TryAddVertexPositionFromEdgePcurve(edgeToSplit, candidateVertex, params_);
            // Exact duplicate keys cannot reach this point, because the loop above rejects any key
            // within parameterTolerance.
            list[params_] = candidateVertex;
        }

        /// <summary>
        /// For the primary and secondary faces, evaluates the edge's 2D curve at the 3D parameter,
        /// using 1 − t when the edge runs backward on that face and clamping to [0,1]. The point is
        /// registered as the vertex's position on that face. A failure on one face does not stop
        /// the other.
        /// </summary>
        private static void TryAddVertexPositionFromEdgePcurve(Edge edge, Vertex vertex, double curveParameter)
        {
            if (edge == null || vertex == null)
            {
                return;
            }
            Face[] faces = new Face[] { edge.PrimaryFace, edge.SecondaryFace };
            for (int i = 0; i < faces.Length; i++)
            {
                Face face = faces[i];
                if (face == null || face.Surface == null)
                {
                    continue;
                }
                try
                {
                    Curve2D.ICurve2D curve2D = edge.Curve2D(face);
                    if (curve2D == null)
                    {
                        continue;
                    }
                    double localParameter = edge.Forward(face) ? curveParameter : 1.0 - curveParameter;
                    if (localParameter < 0.0)
                        localParameter = 0.0;
                    if (localParameter > 1.0)
                        localParameter = 1.0;
                    vertex.AddPositionOnFace(face, curve2D.PointAt(localParameter));
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Finds groups of planar faces on the same plane as the group's first face and projects
        /// them to 2D shapes. If any two shapes share a noticeable area, the whole group is
        /// rebuilt. Shapes are processed from smallest area up, each minus the area already taken,
        /// and every leftover part becomes a new face. Returns null when nothing was trimmed or any
        /// step fails, so null means keep the input.
        /// </summary>
        private static List<Face> TryTrimOverlappingCoplanarPlanarFaces(List<Face> faces)
        {
            if (faces == null || faces.Count == 0)
            {
                return null;
            }

            BoundingCube extent = BoundingCube.EmptyBoundingCube;
            for (int i = 0; i < faces.Count; i++)
            {
                if (faces[i] == null)
                {
                    return null;
                }
                extent.MinMax(faces[i].GetExtent(0.0));
            }

            // The tolerance is 1e-7 of the combined extent, at least Precision.eps. For example,
            // an extent of 200 gives 2e-5.
            double tolerance = extent.IsEmpty ? Precision.eps : Math.Max(Precision.eps, extent.Size * 1e-7);
            Plane[] planes = new Plane[faces.Count];
            bool[] hasPlane = new bool[faces.Count];
            for (int i = 0; i < faces.Count; i++)
            {
                hasPlane[i] = TryGetPlanarFacePlane(faces[i], tolerance, out planes[i]);
            }

            bool[] consumed = new bool[faces.Count];
            bool trimmed = false;
            List<Face> cleaned = new List<Face>();
            for (int i = 0; i < faces.Count; i++)
            {
                if (consumed[i])
                {
                    continue;
                }
                if (!hasPlane[i])
                {
                    cleaned.Add(faces[i]);
                    consumed[i] = true;
                    continue;
                }

                List<int> group = new List<int>();
                // The scan starts at i, so face i is included. Membership is tested only against
                // face i's plane, so grouping is not transitive.
                for (int j = i; j < faces.Count; j++)
                {
                    if (!consumed[j] && hasPlane[j] && SamePlanarGeometry(planes[i], planes[j], tolerance))
                    {
                        group.Add(j);
                    }
                }
                if (group.Count < 2)
                {
                    cleaned.Add(faces[i]);
                    consumed[i] = true;
                    continue;
                }

                Plane groupPlane = GetAreaWeightedGroupPlane(planes[i], faces, group, tolerance);
                List<Tuple<int, RalveLin.Shapes.SimpleShape, double>> shapes = new List<Tuple<int, RalveLin.Shapes.SimpleShape, double>>();
                bool projected = true;
                for (int g = 0; g < group.Count; g++)
                {
                    RalveLin.Shapes.SimpleShape shape;
                    if (!TryProjectFaceToPlaneShape(faces[group[g]], groupPlane, tolerance, out shape))
                    {
                        projected = false;
                        break;
                    }
                    shapes.Add(new Tuple<int, RalveLin.Shapes.SimpleShape, double>(group[g], shape, Math.Abs(shape.Area)));
                }
                if (!projected)
                {
                    // One unprojectable face aborts the whole cleanup, so no group is half
                    // processed.
                    return null;
                }

                bool hasSharedArea = false;
                for (int a = 0; a < shapes.Count && !hasSharedArea; a++)
                {
                    for (int b = a + 1; b < shapes.Count; b++)
                    {
                        RalveLin.Shapes.CompoundShape inter = RalveLin.Shapes.CompoundShape.Intersection(
                            new RalveLin.Shapes.CompoundShape(shapes[a].Item2),
                            new RalveLin.Shapes.CompoundShape(shapes[b].Item2),
                            tolerance);
                        // The overlap threshold is the larger of 100·tol² and 1e-5 of the smaller
                        // area. For example, tol 2e-5 and a smaller area of 50 give max(4e-8,
                        // 5e-4) = 5e-4.
                        double interTolerance = Math.Max(tolerance * tolerance * 100.0, Math.Min(shapes[a].Item3, shapes[b].Item3) * 1e-5);
                        if (inter != null && Math.Abs(inter.Area) > interTolerance)
                        {
                            hasSharedArea = true;
                            break;
                        }
                    }
                }
                // Coplanar faces that only touch or lie apart pass through unchanged.
                if (!hasSharedArea)
                {
                    for (int g = 0; g < group.Count; g++)
                    {
                        cleaned.Add(faces[group[g]]);
                        consumed[group[g]] = true;
                    }
                    continue;
                }

                trimmed = true;
                // Sorting by ascending area lets smaller faces keep their full area while larger
                // ones lose the overlap. Equal areas fall back to the original index, so the
                // result is deterministic.
                shapes.Sort(delegate(Tuple<int, RalveLin.Shapes.SimpleShape, double> a, Tuple<int, RalveLin.Shapes.SimpleShape, double> b)
                {
                    int c = a.Item3.CompareTo(b.Item3);
                    if (c != 0)
                    {
                        return c;
                    }
                    return a.Item1.CompareTo(b.Item1);
                });

                List<RalveLin.Shapes.SimpleShape> occupied = new List<RalveLin.Shapes.SimpleShape>();
                PlaneSurface outSurface = new PlaneSurface(groupPlane);
                for (int s = 0; s < shapes.Count; s++)
                {
                    // Each shape starts from a clone of its projection and has every occupied
                    // region it overlaps subtracted from it.
                    RalveLin.Shapes.CompoundShape remaining = new RalveLin.Shapes.CompoundShape(shapes[s].Item2.Clone());
                    for (int o = 0; o < occupied.Count; o++)
                    {
                        RalveLin.Shapes.CompoundShape occupiedShape = new RalveLin.Shapes.CompoundShape(occupied[o]);
                        RalveLin.Shapes.CompoundShape inter = RalveLin.Shapes.CompoundShape.Intersection(remaining, occupiedShape, tolerance);
                        double interTolerance = Math.Max(tolerance * tolerance * 100.0, Math.Min(Math.Abs(remaining.Area), Math.Abs(occupiedShape.Area)) * 1e-5);
                        if (inter != null && Math.Abs(inter.Area) > interTolerance)
                        {
                            remaining = RalveLin.Shapes.CompoundShape.Difference(remaining, occupiedShape, tolerance);
                        }
                    }

                    for (int p = 0; p < remaining.SimpleShapes.Length; p++)
                    {
                        RalveLin.Shapes.SimpleShape part = remaining.SimpleShapes[p];
                        // Parts with an area at or below 10·tol² are dropped as slivers and never
                        // occupy space.
                        if (part == null || part.Empty || Math.Abs(part.Area) <= tolerance * tolerance * 10.0)
                        {
                            continue;
                        }
                        occupied.Add(part);
                        Face newFace = Face.MakeFace((ISurface)(outSurface.Clone() as PlaneSurface), part.Clone());
                        // Any new face that fails the consistency or manifold-boundary check
                        // aborts the whole cleanup with null.
                        if (newFace == null || !newFace.CheckConsistency() || HasNonManifoldFaceBoundary(newFace))
                        {
                            return null;
                        }
                        cleaned.Add(newFace);
                    }
                }

                for (int g = 0; g < group.Count; g++)
                {
                    consumed[group[g]] = true;
                }
            }

            if (!trimmed)
            {
                return null;
            }
            return cleaned;
        }

        /// <summary>
        /// For each unconsumed planar face, grows a group of later coplanar faces whose projections
        /// overlap the running union beyond the area threshold, uniting them as it goes. A group of
        /// one is kept as it is. A larger group is replaced by one face per simple shape of the
        /// union, on the area-weighted plane. Returns the input for null or empty input, and null
        /// on any projection or face failure.
        /// </summary>
        private static List<Face> TryMergeOverlappingCoplanarPlanarFaces(List<Face> faces)
        {
            if (faces == null || faces.Count == 0)
            {
                return faces;
            }

            BoundingCube extent = BoundingCube.EmptyBoundingCube;
            for (int i = 0; i < faces.Count; i++)
            {
                if (faces[i] == null)
                {
                    return null;
                }
                extent.MinMax(faces[i].GetExtent(0.0));
            }
            double tolerance = extent.IsEmpty ? Precision.eps : Math.Max(Precision.eps, extent.Size * 1e-7);
            bool[] consumed = new bool[faces.Count];
            Plane[] planes = new Plane[faces.Count];
            bool[] hasPlane = new bool[faces.Count];
            for (int i = 0; i < faces.Count; i++)
            {
                hasPlane[i] = TryGetPlanarFacePlane(faces[i], tolerance, out planes[i]);
            }
            List<Face> merged = new List<Face>();
            for (int i = 0; i < faces.Count; i++)
            {
                if (consumed[i])
                {
                    continue;
                }
                if (!hasPlane[i])
                {
                    merged.Add(faces[i]);
                    consumed[i] = true;
                    continue;
                }
                Plane groupPlane = planes[i];
                RalveLin.Shapes.SimpleShape accumulated;
                if (!TryProjectFaceToPlaneShape(faces[i], groupPlane, tolerance, out accumulated))
                {
                    return null;
                }
                RalveLin.Shapes.CompoundShape accumulatedShape = new RalveLin.Shapes.CompoundShape(accumulated);
                List<int> group = new List<int>();
                group.Add(i);
                bool[] localConsumed = new bool[faces.Count];
                localConsumed[i] = true;
                bool groupChanged;
                // The scan repeats until nothing is added, because a face skipped early can
                // overlap the union once it has grown, so chains of overlapping faces end up in
                // one group.
                do
                {
                    groupChanged = false;
                    for (int j = i + 1; j < faces.Count; j++)
                    {
                        if (consumed[j] || localConsumed[j] || !hasPlane[j] || !SamePlanarGeometry(groupPlane, planes[j], tolerance))
                        {
                            continue;
                        }
                        RalveLin.Shapes.SimpleShape other;
                        if (!TryProjectFaceToPlaneShape(faces[j], groupPlane, tolerance, out other))
                        {
                            return null;
                        }
                        RalveLin.Shapes.CompoundShape otherShape = new RalveLin.Shapes.CompoundShape(other);
                        RalveLin.Shapes.CompoundShape intersection = RalveLin.Shapes.CompoundShape.Intersection(accumulatedShape, otherShape, tolerance);
                        double intersectionTolerance = Math.Max(tolerance * tolerance * 100.0, Math.Min(Math.Abs(accumulatedShape.Area), Math.Abs(otherShape.Area)) * 1e-5);
                        if (intersection == null || Math.Abs(intersection.Area) <= intersectionTolerance)
                        {
                            continue;
                        }
                        accumulatedShape = RalveLin.Shapes.CompoundShape.Union(accumulatedShape, otherShape, tolerance);
                        group.Add(j);
                        localConsumed[j] = true;
                        groupChanged = true;
                    }
                } while (groupChanged);

                // A face that overlapped nothing is kept as the original object, not rebuilt.
                if (group.Count == 1)
                {
                    merged.Add(faces[i]);
                    consumed[i] = true;
                    continue;
                }

                for (int g = 0; g < group.Count; g++)
                {
                    consumed[group[g]] = true;
                }

                // Membership is tested against face i's plane, but the output faces use the
                // area-weighted plane of the whole group.
                Plane outputPlane = GetAreaWeightedGroupPlane(groupPlane, faces, group, tolerance);
                PlaneSurface outSurface = new PlaneSurface(outputPlane);
                for (int s = 0; s < accumulatedShape.SimpleShapes.Length; s++)
                {
                    RalveLin.Shapes.SimpleShape shape = accumulatedShape.SimpleShapes[s];
                    if (shape == null || shape.Empty || Math.Abs(shape.Area) <= tolerance * tolerance * 10.0)
                    {
                        continue;
                    }
                    Face newFace = Face.MakeFace((ISurface)(outSurface.Clone() as PlaneSurface), shape.Clone());
                    if (newFace == null || !newFace.CheckConsistency() || HasNonManifoldFaceBoundary(newFace))
                    {
                        return null;
                    }
                    merged.Add(newFace);
                }
            }

            return merged.Count == 0 ? null : merged;
        }

        /// <summary>
        /// Runs up to 24 rounds. Each round sews working copies of the current faces into a
        /// temporary shell and looks for the first open edge whose 3D curve splits some other face
        /// through TrySplitPlanarFaceByInternalCurve. The current list then becomes the other shell
        /// faces plus the replacement pieces. Returns the latest list if any split happened,
        /// otherwise null.
        /// </summary>
        private static List<Face> TryImprintOpenEdgesIntoPlanarFaces(List<Face> faces)
        {
            if (faces == null || faces.Count == 0)
            {
                return null;
            }

            List<Face> current = new List<Face>(faces);
            bool changed = false;
            for (int iter = 0; iter < 24; iter++)
            {
                // Sewing runs on the array from CloneConsistentFaces, and current changes only
                // after a successful split. A null from the cloning ends everything with null.
                Face[] working = CloneConsistentFaces(current);
                if (working == null)
                {
                    return null;
                }
                Shell shell;
                try
                {
                    SplitLinearTJunctionEdges(working, Precision.eps);
                    ConnectFaces(working, Precision.eps, 0.0);
                    ConnectOpenEdgesSharingVertices(working, Precision.eps);
                    shell = MakeShell(working, false);
                }
                catch
                {
                    // A sewing failure ends the search, keeping the splits already made, if any.
                    return changed ? current : null;
                }
                if (shell == null)
                {
                    return changed ? current : null;
                }
                Edge[] openEdges = shell.OpenEdges;
                // A closed shell means nothing is left to imprint, so the result depends only on
                // earlier rounds.
                if (openEdges.Length == 0)
                {
                    return changed ? current : null;
                }
                BoundingCube bc = shell.GetExtent(0.0);
                // The split tolerance is 1e-7 of the temporary shell's extent, at least
                // Precision.eps.
                double tolerance = Math.Max(Precision.eps, (bc.IsEmpty ? 1.0 : bc.Size) * 1e-7);
                bool actedThisIteration = false;
                for (int i = 0; i < openEdges.Length; i++)
                {
                    Edge edge = openEdges[i];
                    if (edge == null || edge.Curve3D == null)
                    {
                        continue;
                    }
                    Face sourceFace = edge.PrimaryFace;
                    Face[] shellFaces = shell.Faces;
                    for (int j = 0; j < shellFaces.Length; j++)
                    {
                        Face target = shellFaces[j];
                        // The face that owns the open edge is never split by its own edge.
                        if (target == null || ReferenceEquals(target, sourceFace))
                        {
                            continue;
                        }
                        List<Face> replacements;
                        if (!TrySplitPlanarFaceByInternalCurve(target, edge.Curve3D, tolerance, out replacements))
                        {
                            continue;
                        }
                        List<Face> rebuilt = new List<Face>(shellFaces.Length + replacements.Count);
                        for (int k = 0; k < shellFaces.Length; k++)
                        {
                            if (!ReferenceEquals(shellFaces[k], target))
                            {
                                // The rebuilt list holds clones of the shell faces. Faces whose
                                // Clone is not a Face are dropped.
                                Face cloneOfKept = shellFaces[k].Clone() as Face;
                                if (cloneOfKept != null)
                                {
                                    rebuilt.Add(cloneOfKept);
                                }
                            }
                        }
                        for (int k = 0; k < replacements.Count; k++)
                        {
                            Face cloned = replacements[k].Clone() as Face;
                            if (cloned != null)
                            {
                                rebuilt.Add(cloned);
                            }
                        }
                        current = rebuilt;
                        changed = true;
                        actedThisIteration = true;
                        // Only one split is made per round, because the split changes the edges,
                        // and the next round re-sews from scratch.
                        break;
                    }
                    if (actedThisIteration)
                    {
                        break;
                    }
                }
                // A round with open edges but no split ends the loop, since repeating it would
                // find the same result.
                if (!actedThisIteration)
                {
                    break;
                }
            }

            return changed ? current : null;
        }
    }
}
