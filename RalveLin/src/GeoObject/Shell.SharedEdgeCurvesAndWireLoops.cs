/*
 * Repairs shared edges and rebuilds face boundary loops by changing Edge, Vertex and Face objects
 * in place and reporting each step through TraceThick. One group of methods brings geometry into
 * agreement: it rebuilds an edge's 3D curve from the pcurves stored on its two faces, compares
 * fallback 3D curves by how close their ends come to the edge's vertices, and moves vertices or
 * pcurve endpoints so that the surface points and the vertex positions match. A second group trims
 * a face boundary. TryTrimFaceBoundaryPathToSection finds the loop that holds the open edges and
 * orders it, then tries a wire-builder rebuild with the section edge. When an environment switch
 * allows it, a failed rebuild falls back to splicing a path between the section's vertices. The
 * remaining helpers only find loops, walk paths, orient edges, compare vertices or write
 * diagnostic text.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using RalveLin.Curve2D;

namespace RalveLin.GeoObject
{
	public partial class Shell : IGeoObjectImpl, ISerializable, RalveLin.Attribute.IColorDef, RalveLin.Attribute.ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
	{
        /// <summary>
        /// Builds a new 3D curve for an edge shared by two faces out of the two pcurves the edge
        /// already stores. The edge's Curve3D and both pcurves are written only after the rebuilt
        /// curve's ends pass the endpoint gap check. Every failure returns false and sets reason,
        /// and that includes exceptions from the curve builder.
        /// </summary>
        static bool TryRebuildSharedEdge3DCurveFromStoredPCurves(Edge edge, double maxAdjustment, double pcurvePairAllowed, out string reason)
        {
            reason = null;
            Face face1 = edge?.PrimaryFace;
            Face face2 = edge?.SecondaryFace;
            // Both faces need a surface, and both vertices must exist, because the endpoint check
            // further down measures against Vertex1 and Vertex2.
            if (face1?.Surface == null || face2?.Surface == null || edge.Vertex1 == null || edge.Vertex2 == null)
            {
                reason = "shared edge has incomplete face context";
                return false;
            }
            try
            {
                // The pcurves are cloned so that the reversals below do not alter the curves the
                // edge stores until the rebuild succeeds.
                ICurve2D primaryPCurve = edge.Curve2D(face1)?.Clone();
                ICurve2D secondaryPCurve = edge.Curve2D(face2)?.Clone();
                if (primaryPCurve == null || secondaryPCurve == null)
                {
                    reason = "shared edge missing stored pcurves";
                    return false;
                }
                bool primaryForward = edge.Forward(face1);
                bool secondaryForward = edge.Forward(face2);
                // A pcurve is reversed when the edge runs backwards on its face, so that both
                // curves run the same way before they are paired.
                if (!primaryForward) primaryPCurve.Reverse();
                if (!secondaryForward) secondaryPCurve.Reverse();
                // A positive pcurvePairAllowed is used as given. Otherwise the tolerance is the
                // larger of twice maxAdjustment and the consistency tolerance at 1000·eps. For
                // example, pcurvePairAllowed 0 and maxAdjustment 0.05 give at least 0.1.
                double pairAllowed = pcurvePairAllowed > 0.0
                    ? pcurvePairAllowed
                    : Math.Max(maxAdjustment * 2.0, PcurveSurfaceConsistencyTolerance(Precision.eps * 1000.0));
                ICurve rebuilt;
                ICurve2D aligned1;
                ICurve2D aligned2;
                if (!BRepOffsetTrim.TryBuildCanonicalCurveFromStoredPCurves(
                    face1,
                    primaryPCurve,
                    face2,
                    secondaryPCurve,
                    pairAllowed,
                    out rebuilt,
                    out aligned1,
                    out aligned2,
                    out reason))
                    return false;

                // Each gap adds the two endpoint-to-vertex distances for one pairing. Ends lying
                // 0.001 from Vertex1 and 0.002 from Vertex2 give a gap of 0.003, while the swapped
                // pairing might give 20, and then the curve is kept as built.
                double gap = (rebuilt.StartPoint | edge.Vertex1.Position) + (rebuilt.EndPoint | edge.Vertex2.Position);
                double reversedGap = (rebuilt.StartPoint | edge.Vertex2.Position) + (rebuilt.EndPoint | edge.Vertex1.Position);
                // The eps margin keeps the built direction when both pairings score the same, as
                // happens when Vertex1 and Vertex2 are the same point.
                if (reversedGap + Precision.eps < gap)
                {
                    rebuilt.Reverse();
                    gap = reversedGap;
                }
                // The better pairing must still lie within the same tolerance that was used to
                // pair the pcurves, or the edge is left unchanged.
                if (gap > pairAllowed)
                {
                    reason = "dual pcurve rebuild endpoint gap too large=" + gap.ToString("R") +
                        " allowed=" + pairAllowed.ToString("R");
                    return false;
                }

                edge.Curve3D = rebuilt;
                ICurve2D storedPrimary = aligned1;
                ICurve2D storedSecondary = aligned2;
                // The aligned pcurves come back in the common direction, so each one is flipped
                // back wherever the edge runs backwards on that face before it is stored with the
                // same forward flag.
                if (!primaryForward) storedPrimary.Reverse();
                if (!secondaryForward) storedSecondary.Reverse();
                edge.SetPrimary(face1, storedPrimary, primaryForward);
                edge.SetSecondary(face2, storedSecondary, secondaryForward);
                TraceThick("shared edge rebuilt from stored pcurves gap=" + gap.ToString("R"));
                return true;
            }
            catch (Exception ex)
            {
                // An exception is turned into reason text so that callers can go on with other
                // edges.
                reason = ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Improves a fallback 3D curve for an edge, keeping whichever candidate has the smallest
        /// sum of distances from its start to Vertex1 and from its end to Vertex2. Two candidates
        /// are tried in turn: the surface image of a straight uv segment, then a sampled spline.
        /// Each one is compared with the gap as already updated, so the result is the best of the
        /// incoming curve and both candidates. A candidate replaces the current one only when it is
        /// strictly closer, and a candidate that throws is ignored.
        /// </summary>
        static void TryPreferEndpointLineSurfaceCurve(Face face, ICurve2D curve2D, Edge edge, ref ICurve rebuilt, ref double gap)
        {
            if (face?.Surface == null || curve2D == null || edge?.Vertex1 == null || edge.Vertex2 == null)
                return;

            try
            {
                // The straight line runs between the pcurve's endpoints in parameter space and is
                // mapped onto the surface. On a plane this is a straight 3D segment. On a curved
                // surface it follows the surface.
                var lineCurve = new SurfaceCurve(face.Surface, new RalveLin.Curve2D.Line2D(curve2D.StartPoint, curve2D.EndPoint));
                double lineGap = (lineCurve.StartPoint | edge.Vertex1.Position) + (lineCurve.EndPoint | edge.Vertex2.Position);
                if (lineGap < gap)
                {
                    rebuilt = lineCurve;
                    gap = lineGap;
                }
            }
            catch
            {
                // The pcurve may not map to a useful surface line.
            }

            try
            {
                ICurve samplingCurve;
                // The sampled curve begins at Vertex1 and normally ends at Vertex2, so its gap is
                // usually close to zero whenever it can be built.
                if (TryCreateEndpointSynchronizedSurfaceSampleCurve(face, curve2D, edge, out samplingCurve))
                {
                    double sampleGap = (samplingCurve.StartPoint | edge.Vertex1.Position) + (samplingCurve.EndPoint | edge.Vertex2.Position);
                    if (sampleGap < gap)
                    {
                        rebuilt = samplingCurve;
                        gap = sampleGap;
                    }
                }
            }
            catch
            {
                // Keep the previous fallback if surface sampling fails.
            }
        }

        /// <summary>
        /// Builds a 3D curve through nine points taken at pcurve parameters 0 to 1 in steps of
        /// 0.125. The first and last points are the vertex positions themselves, and the seven
        /// inner points are surface points at the pcurve. It returns false when there are too few
        /// distinct points, when the spline cannot be built, or when the spline strays too far from
        /// the surface samples.
        /// </summary>
        static bool TryCreateEndpointSynchronizedSurfaceSampleCurve(Face face, ICurve2D curve2D, Edge edge, out ICurve curve)
        {
            curve = null;
            if (face?.Surface == null || curve2D == null || edge?.Vertex1 == null || edge.Vertex2 == null)
                return false;

            List<GeoPoint> samplePoints = new List<GeoPoint>();
            double[] spans = new double[] { 0.0, 0.125, 0.25, 0.375, 0.5, 0.625, 0.75, 0.875, 1.0 };
            for (int i = 0; i < spans.Length; i++)
            {
                GeoPoint point;
                if (i == 0)
                    point = edge.Vertex1.Position;
                else if (i == spans.Length - 1)
                    point = edge.Vertex2.Position;
                else
                    point = face.Surface.PointAt(curve2D.PointAt(spans[i]));

                // A point within 100·eps of the previous kept point is dropped so that the
                // interpolation never receives consecutive duplicates. On a very short edge most
                // inner samples can collapse onto Vertex1, and even Vertex2 can be dropped if it
                // sits next to the last inner sample.
                if (samplePoints.Count == 0 || (samplePoints[samplePoints.Count - 1] | point) > Precision.eps * 100.0)
                    samplePoints.Add(point);
            }

            // Fewer than two distinct points, or a first point that coincides with the last, gives
            // no curve.
            if (samplePoints.Count < 2 || (samplePoints[0] | samplePoints[samplePoints.Count - 1]) <= Precision.eps * 100.0)
                return false;

            // With only two distinct points the curve is a straight line between them.
            if (samplePoints.Count == 2)
            {
                curve = Line.TwoPoints(samplePoints[0], samplePoints[1]);
                return true;
            }

            BSpline bspline = BSpline.Construct();
            // The degree is 3 but is lowered to one less than the point count. For example, three
            // points give degree 2.
            int degree = Math.Min(3, samplePoints.Count - 1);
            bool made = bspline.ThroughPoints(samplePoints.ToArray(), degree, false, null);
            if (!made)
                return false;

            // The seven inner surface points are measured again against the spline, including any
            // that were dropped as duplicates. The largest distance decides whether the spline is
            // accepted.
            double maxDeviation = 0.0;
            for (int i = 1; i < spans.Length - 1; i++)
            {
                GeoPoint samplePoint = face.Surface.PointAt(curve2D.PointAt(spans[i]));
                double distance = ((ICurve)bspline).DistanceTo(samplePoint);
                if (distance > maxDeviation)
                    maxDeviation = distance;
            }

            double edgeSpan = edge.Vertex1.Position | edge.Vertex2.Position;
            // The allowed deviation is 1e-4 of the edge span, with the span floored at 1, and
            // never less than 1000·eps. A span of 250 allows 0.025. A span of 0.3 is treated as 1
            // and allows 1e-4.
            double allowed = Math.Max(Precision.eps * 1000.0, Math.Max(edgeSpan, 1.0) * 0.0001);
            if (maxDeviation > allowed)
            {
                TraceThick("surface sample curve rejected deviation=" + maxDeviation.ToString("R") +
                    " allowed=" + allowed.ToString("R") + " face=" + (face.Surface?.GetType().Name ?? "null"));
                return false;
            }

            curve = bspline;
            return true;
        }

        /// <summary>
        /// Returns an independent copy of a pcurve made by BRepOffsetTrim at 100·eps. If that
        /// throws, it returns a plain Clone. If cloning also throws, it returns the source object
        /// itself, so in that last case the caller shares the instance. Null gives null.
        /// </summary>
        static ICurve2D MakeIndependentHistoryBatchPCurve(ICurve2D source)
        {
            if (source == null)
                return null;

            try
            {
                return BRepOffsetTrim.MakeIndependentStoredPCurve(source, Precision.eps * 100.0);
            }
            catch
            {
                try
                {
                    return source.Clone();
                }
                catch
                {
                    return source;
                }
            }
        }

        /// <summary>
        /// Gives the largest endpoint move allowed for an edge: the larger of 100 times the
        /// consistency tolerance and 1% of the distance between the edge's vertices. That distance
        /// is floored at 1, so vertices 40 apart allow 0.4 and vertices 0.2 apart allow 0.01,
        /// unless the tolerance term is larger.
        /// </summary>
        static double MaxCurveEndpointAdjustmentDistance(Edge edge, double tolerance)
        {
            double edgeSpan = 1.0;
            try
            {
                if (edge?.Vertex1 != null && edge.Vertex2 != null)
                    edgeSpan = Math.Max(edge.Vertex1.Position | edge.Vertex2.Position, 1.0);
            }
            catch
            {
                // fall back to tolerance-scaled limit
            }

            // Math.Max passes a NaN through, so a NaN or infinite span is replaced with 1 here. A
            // span that could not be measured stays at its starting value of 1.
            if (edgeSpan <= Precision.eps || double.IsNaN(edgeSpan) || double.IsInfinity(edgeSpan))
                edgeSpan = 1.0;
            return Math.Max(PcurveSurfaceConsistencyTolerance(tolerance) * 100.0, edgeSpan * 0.01);
        }

        /// <summary>
        /// Moves the vertex at the start or end of the edge, taken in the face's direction, onto
        /// the surface point at the matching pcurve endpoint. adjustedGap stays infinite on every
        /// early return. The method returns true only when the final gap is smaller than the gap it
        /// started with.
        /// </summary>
        static bool TryAdjustEdgeEndpointVertexToFacePcurve(Face face, Edge edge, ICurve2D curve, bool start, double tolerance, string context, out double adjustedGap)
        {
            adjustedGap = double.PositiveInfinity;
            if (face?.Surface == null || edge?.Curve3D == null || curve == null)
                return false;

            Vertex vertex = start ? edge.StartVertex(face) : edge.EndVertex(face);
            if (vertex == null)
                return false;

            try
            {
                GeoPoint2D endpoint = start ? curve.StartPoint : curve.EndPoint;
                GeoPoint current = face.Surface.PointAt(endpoint);
                double gap = current | vertex.Position;
                double maxAdjustment = MaxPcurveVertexAdjustmentDistance(face, tolerance);
                // A gap within the sync tolerance needs no move. A gap larger than the face-scaled
                // limit from MaxPcurveVertexAdjustmentDistance is treated as too far to snap. In
                // both cases the vertex is left alone.
                if (gap <= PcurveVertexSyncTolerance(tolerance) || gap > maxAdjustment)
                {
                    TraceThick(context + " vertex adjust skipped gap=" + gap.ToString("R") +
                        " max=" + maxAdjustment.ToString("R"));
                    return false;
                }

                // The edge itself is excluded, so the check before moving covers only the vertex's
                // other edges on this face.
                HashSet<Edge> excluded = new HashSet<Edge>();
                excluded.Add(edge);
                if (!CanSynchronizeSharedVertexFromFacePCurves(vertex, face, current, excluded, tolerance, context))
                    return false;

                adjustedGap = gap;
                double allowed = PcurveVertexSyncTolerance(tolerance);
                // Each pass up to 12 sets the vertex to the target point, records the uv position
                // on the face and measures the gap again. The loop ends once the gap is within
                // tolerance.
                for (int iteration = 0; iteration < 12 && adjustedGap > allowed; iteration++)
                {
                    double previousGap = adjustedGap;
                    vertex.AdjustCoordinate(current);
                    try
                    {
                        // A failure to record the uv position is ignored, because the 3D move has
                        // already happened.
                        vertex.AddPositionOnFace(face, endpoint);
                    }
                    catch
                    {
                    }
                    adjustedGap = face.Surface.PointAt(endpoint) | vertex.Position;
                    // The loop stops early when a pass fails to shrink the gap by more than eps.
                    if (adjustedGap >= previousGap - Precision.eps)
                        break;
                }

                TraceThick(context + " vertex adjusted gap=" + gap.ToString("R") + " -> " + adjustedGap.ToString("R"));
                return adjustedGap < gap;
            }
            catch (Exception ex)
            {
                TraceThick(context + " vertex adjust failed: " + ex.GetType().Name + ": " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Estimates the size of a face by mapping the four corners of its uv extent to 3D and
        /// taking the largest of the six distances between them. The limit is then the larger of
        /// 100 times the consistency tolerance and 1% of that size. A planar face whose uv extent
        /// is 30 by 40 has a diagonal of 50 and allows 0.5.
        /// </summary>
        static double MaxPcurveVertexAdjustmentDistance(Face face, double tolerance)
        {
            double faceSpan = 1.0;
            try
            {
                BoundingRect rect = face.Area.GetExtent();
                // The corners come from the bounding rectangle and can lie outside the trimmed
                // face. On a full cylinder parametrized by angle and height, the corners at angle
                // 0 and at the full turn map to the same point, so the span comes from the height.
                GeoPoint[] corners = new GeoPoint[]
                {
                    face.Surface.PointAt(new GeoPoint2D(rect.Left, rect.Bottom)),
                    face.Surface.PointAt(new GeoPoint2D(rect.Right, rect.Bottom)),
                    face.Surface.PointAt(new GeoPoint2D(rect.Right, rect.Top)),
                    face.Surface.PointAt(new GeoPoint2D(rect.Left, rect.Top))
                };
                // The span is reset to 0 only after all four corners have been evaluated, so an
                // exception while evaluating them leaves the fallback value of 1.
                faceSpan = 0.0;
                for (int i = 0; i < corners.Length; i++)
                {
                    for (int j = i + 1; j < corners.Length; j++)
                        faceSpan = Math.Max(faceSpan, corners[i] | corners[j]);
                }
            }
            catch
            {
                // fall back to tolerance-scaled limit
            }

            if (faceSpan <= Precision.eps || double.IsNaN(faceSpan) || double.IsInfinity(faceSpan))
                faceSpan = 1.0;
            return Math.Max(PcurveSurfaceConsistencyTolerance(tolerance) * 100.0, faceSpan * 0.01);
        }

        /// <summary>
        /// Replaces the face's pcurve for the edge with a copy whose endpoints are the projections
        /// of the edge's start and end vertices, taken in the face's direction. The copy is then
        /// fitted to the surface period and written back on the side of the edge that belongs to
        /// this face. The returned gaps are the remaining distances between the surface at the new
        /// endpoints and the vertices, and they are nonzero wherever the projection is not exact.
        /// </summary>
        static bool TrySynchronizeEdgePCurveEndpoints(Face face, Edge edge, double tolerance, string context, out double startGap, out double endGap)
        {
            startGap = double.PositiveInfinity;
            endGap = double.PositiveInfinity;
            if (face?.Surface == null || edge?.Curve3D == null)
                return false;

            try
            {
                ICurve2D current = edge.Curve2D(face);
                Vertex startVertex = edge.StartVertex(face);
                Vertex endVertex = edge.EndVertex(face);
                if (current == null || startVertex == null || endVertex == null)
                    return false;

                GeoPoint2D startUV = ProjectPointOnFace(face, startVertex.Position);
                GeoPoint2D endUV = ProjectPointOnFace(face, endVertex.Position);
                // When both vertices project to the same uv point, within the larger of 1% of the
                // sync tolerance and eps, the method gives up. A closed edge is one example, since
                // its pcurve cannot be pinned by two coincident endpoints.
                if ((startUV | endUV) <= Math.Max(PcurveVertexSyncTolerance(tolerance) * 0.01, Precision.eps))
                    return false;

                // A clone is edited so that the stored pcurve is swapped out whole rather than
                // changed while the edge still refers to it.
                ICurve2D adjusted = current.Clone();
                adjusted.StartPoint = startUV;
                adjusted.EndPoint = endUV;
                try
                {
                    // AdjustPeriodic moves the curve into the face's uv extent on periodic
                    // surfaces. If it fails, the unadjusted endpoints are kept.
                    SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), adjusted);
                }
                catch
                {
                }

                bool forward = edge.Forward(face);
                // The side is matched by reference. A face that is neither the primary nor the
                // secondary face of the edge makes the method return false before anything is
                // written.
                if (object.ReferenceEquals(edge.PrimaryFace, face))
                    edge.SetPrimary(face, adjusted, forward);
                else if (object.ReferenceEquals(edge.SecondaryFace, face))
                    edge.SetSecondary(face, adjusted, forward);
                else
                    return false;

                ICurve2D synchronized = edge.Curve2D(face);
                if (synchronized == null)
                    return false;

                // The gaps are measured on the pcurve as read back from the edge, so they show
                // what is actually stored.
                startGap = face.Surface.PointAt(synchronized.StartPoint) | edge.StartVertex(face).Position;
                endGap = face.Surface.PointAt(synchronized.EndPoint) | edge.EndVertex(face).Position;
                TraceThick(context + " synchronized pcurve endpoints startGap=" + startGap.ToString("R") +
                    " endGap=" + endGap.ToString("R"));
                return true;
            }
            catch (Exception ex)
            {
                TraceThick(context + " pcurve endpoint synchronization skipped: " + ex.GetType().Name + ": " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Traces the endpoint state of the outline and of each hole of a face, tagging every line
        /// with the loop it came from. It changes no geometry.
        /// </summary>
        static void TraceFaceLoopEndpointState(Face face, string context)
        {
            if (face == null)
                return;

            TraceFaceLoopEndpointState(face, face.OutlineEdges, context + " outline");
            for (int iHole = 0; iHole < face.HoleCount; iHole++)
                TraceFaceLoopEndpointState(face, face.HoleEdges(iHole), context + " hole[" + iHole + "]");
        }

        /// <summary>
        /// Writes one trace line per edge with its curve and pcurve types, its orientation, its uv
        /// endpoints and the distances from the surface at those endpoints to the face-oriented
        /// vertices. Missing data appears as null or as an infinite gap. An exception on one edge
        /// is traced, and the loop goes on to the next edge.
        /// </summary>
        static void TraceFaceLoopEndpointState(Face face, Edge[] loop, string context)
        {
            if (face == null || loop == null)
                return;

            for (int iEdge = 0; iEdge < loop.Length; iEdge++)
            {
                Edge edge = loop[iEdge];
                if (edge == null)
                {
                    TraceThick(context + " edge[" + iEdge + "] null");
                    continue;
                }

                try
                {
                    ICurve2D curve = edge.Curve2D(face);
                    Vertex startVertex = edge.StartVertex(face);
                    Vertex endVertex = edge.EndVertex(face);
                    double startGap = curve != null && startVertex != null && face.Surface != null ?
                        (face.Surface.PointAt(curve.StartPoint) | startVertex.Position) :
                        double.PositiveInfinity;
                    double endGap = curve != null && endVertex != null && face.Surface != null ?
                        (face.Surface.PointAt(curve.EndPoint) | endVertex.Position) :
                        double.PositiveInfinity;
                    TraceThick(context + " edge[" + iEdge + "] curve=" + (edge.Curve3D?.GetType().Name ?? "null") +
                        " pcurve=" + (curve?.GetType().Name ?? "null") +
                        " forward=" + edge.Forward(face) +
                        " startUv=" + (curve != null ? curve.StartPoint.x.ToString("R") + "," + curve.StartPoint.y.ToString("R") : "null") +
                        " endUv=" + (curve != null ? curve.EndPoint.x.ToString("R") + "," + curve.EndPoint.y.ToString("R") : "null") +
                        " startGap=" + startGap.ToString("R") +
                        " endGap=" + endGap.ToString("R") +
                        " startVertex=" + (startVertex != null ? startVertex.Position.ToString() : "null") +
                        " endVertex=" + (endVertex != null ? endVertex.Position.ToString() : "null"));
                }
                catch (Exception ex)
                {
                    TraceThick(context + " edge[" + iEdge + "] exception=" + ex.GetType().Name + ": " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Walks the loop cyclically and compares each edge's end vertex with the next edge's start
        /// vertex, with the last edge wrapping to the first. It reports the first join that uses
        /// two different vertex objects more than eps apart, plus the largest join distance with
        /// its index and the edge count. For three edges where join 1 is 0.02 apart, the text
        /// begins with index=1 and gap=0.02 and ends with maxIndex=1 count=3. When every join is
        /// zero, maxIndex stays at -1.
        /// </summary>
        static string DescribeLoopJoinGaps(Face face, Edge[] loop)
        {
            if (face == null || loop == null || loop.Length == 0)
                return "loop=<empty>";

            double maxGap = 0.0;
            int maxIndex = -1;
            string firstGap = null;
            for (int iEdge = 0; iEdge < loop.Length; iEdge++)
            {
                Edge current = loop[iEdge];
                Edge next = loop[(iEdge + 1) % loop.Length];
                if (current == null || next == null)
                    return "null edge at index=" + iEdge;

                Vertex endVertex = current.EndVertex(face);
                Vertex startVertex = next.StartVertex(face);
                if (endVertex == null || startVertex == null)
                    return "null vertex at index=" + iEdge;

                double gap = endVertex.Position | startVertex.Position;
                if (gap > maxGap)
                {
                    maxGap = gap;
                    maxIndex = iEdge;
                }
                if (firstGap == null && !object.ReferenceEquals(endVertex, startVertex) && gap > Precision.eps)
                {
                    firstGap = "firstGap index=" + iEdge + " gap=" + gap.ToString("R") +
                        " edge=" + (current.Curve3D?.GetType().Name ?? "null") +
                        " next=" + (next.Curve3D?.GetType().Name ?? "null");
                }
            }

            return (firstGap ?? "all vertex refs differ only within eps") +
                " maxGap=" + maxGap.ToString("R") + " maxIndex=" + maxIndex + " count=" + loop.Length;
        }

        /// <summary>
        /// Applies the per-edge reversal flags of a wire-builder loop to its edges on the face by
        /// delegating to ApplyWireLoopOrientation.
        /// </summary>
        static void ReverseWireLoopOrientation(Face face, BRepWire2DLoop loop)
        {
            ApplyWireLoopOrientation(face, loop);
        }

        /// <summary>
        /// Replaces the part of a face boundary loop that contains openEdges with the section edge
        /// that runs between sectionStart and sectionEnd. The face is changed in place. Orientation
        /// changes made to edges before a later failure are not undone.
        /// </summary>
        static bool TryTrimFaceBoundaryPathToSection(
            Face face,
            System.Collections.Generic.IReadOnlyList<Edge> openEdges,
            Edge section,
            Vertex sectionStart,
            Vertex sectionEnd,
            double tolerance,
            string context,
            out string reason)
        {
            reason = null;
            if (face == null || openEdges == null || openEdges.Count == 0 || section == null || sectionStart == null || sectionEnd == null)
            {
                reason = "missing face, edge, or vertex";
                return false;
            }

            bool isOutline;
            int holeIndex;
            Edge[] sourceLoop;
            // The first open edge found on any loop selects the loop and tells whether it is the
            // outline or which hole it is.
            if (!TryGetLoopContainingAnyEdge(face, openEdges, out isOutline, out holeIndex, out sourceLoop))
            {
                reason = "open edge is not on a face boundary loop";
                return false;
            }

            Edge[] ordered;
            bool[] forward;
            if (!TryOrderLoopOnFace(face, sourceLoop, out ordered, out forward))
            {
                reason = "could not order source loop";
                return false;
            }
            // The loop is ordered and oriented once, and that result serves both the wire-builder
            // attempt and the path-collection fallback.
            ApplyLoopOrientation(face, ordered, forward);

            if (TryTrimFaceBoundaryLoopWithWireBuilder(
                face,
                ordered,
                openEdges,
                section,
                isOutline,
                holeIndex,
                tolerance,
                context,
                out reason))
            {
                return true;
            }
            TraceThick(context + " wire loop rebuild failed: " + reason);
            // The path-collection fallback runs only when AllowLegacyBoundaryPathTrim is true.
            // Otherwise the wire builder's reason is returned.
            if (!AllowLegacyBoundaryPathTrim())
            {
                reason = "wire loop rebuild failed: " + reason;
                return false;
            }

            // The forward path runs from sectionStart to sectionEnd and the backward path runs
            // from sectionEnd to sectionStart, both following the loop order.
            System.Collections.Generic.List<Edge> forwardPath;
            string forwardReason;
            if (!TryCollectPathOnLoop(face, ordered, sectionStart, sectionEnd, tolerance, out forwardPath, out forwardReason))
            {
                reason = "forward path failed: " + forwardReason;
                return false;
            }

            System.Collections.Generic.List<Edge> backwardPath;
            string backwardReason;
            if (!TryCollectPathOnLoop(face, ordered, sectionEnd, sectionStart, tolerance, out backwardPath, out backwardReason))
            {
                reason = "backward path failed: " + backwardReason;
                return false;
            }

            bool forwardContainsOpen = PathContainsAnyEdge(forwardPath, openEdges);
            bool backwardContainsOpen = PathContainsAnyEdge(backwardPath, openEdges);
            System.Collections.Generic.List<Edge> selectedPath;
            // The kept path is the one without open edges, and it must run from sectionStart to
            // sectionEnd. The backward path runs the other way, so the order of its list is
            // reversed and each of its edges is reversed on the face.
            if (forwardContainsOpen && !backwardContainsOpen)
            {
                selectedPath = backwardPath;
                selectedPath.Reverse();
                for (int i = 0; i < selectedPath.Count; i++)
                    selectedPath[i].Reverse(face);
            }
            else if (!forwardContainsOpen && backwardContainsOpen)
            {
                selectedPath = forwardPath;
            }
            else
            {
                // When both paths or neither contains an open edge, the path with fewer edges is
                // kept, and a tie goes to the forward path. The backward list is copied before it
                // is reversed, and the fallback is traced.
                selectedPath = forwardPath.Count <= backwardPath.Count ? forwardPath : backwardPath;
                if (object.ReferenceEquals(selectedPath, backwardPath))
                {
                    selectedPath = new System.Collections.Generic.List<Edge>(selectedPath);
                    selectedPath.Reverse();
                    for (int i = 0; i < selectedPath.Count; i++)
                        selectedPath[i].Reverse(face);
                }
                TraceThick(context + " boundary split path fallback forwardContainsOpen=" +
                    forwardContainsOpen + " backwardContainsOpen=" + backwardContainsOpen);
            }

            // The section is oriented from sectionEnd back to sectionStart so that it closes a
            // path that begins at sectionStart and ends at sectionEnd.
            if (!EnsureEdgeDirectionOnFace(section, face, sectionEnd, sectionStart, tolerance))
            {
                reason = "could not orient section edge on face";
                return false;
            }

            System.Collections.Generic.List<Edge> newLoop = new System.Collections.Generic.List<Edge>(selectedPath);
            newLoop.Add(section);
            // Adjacent vertices in the new loop are joined with ten times the tolerance. The same
            // factor is used by SameVertexOnFace.
            if (!MergeAdjacentLoopVertices(face, newLoop.ToArray(), tolerance * 10.0))
            {
                reason = "new loop vertices do not join";
                return false;
            }

            // All hole loops are copied, so only the loop that held the open edges is replaced.
            Edge[][] holes = new Edge[face.HoleCount][];
            for (int i = 0; i < holes.Length; i++)
                holes[i] = face.HoleEdges(i);

            if (isOutline)
            {
                face.Set(face.Surface, newLoop.ToArray(), holes, false, true);
            }
            else
            {
                holes[holeIndex] = newLoop.ToArray();
                face.Set(face.Surface, face.OutlineEdges, holes, false, true);
            }
            TryRepairFaceLoopOrder(face);

            int repairedVertices;
            BRepFaceLoopValidationReport repairReport;
            // A failure to synchronize vertex uv positions is only traced and does not stop the
            // trim.
            if (BRepFaceLoopValidator.TrySynchronizeFaceVertexUvFromPCurves(face, tolerance, out repairedVertices, out repairReport))
            {
                if (repairedVertices != 0)
                    TraceThick(context + " synchronized vertex uv from pcurves count=" + repairedVertices);
            }
            else
            {
                TraceThick(context + " vertex uv synchronization warning: " + repairReport.ToString());
            }

            try
            {
                // An empty area makes the method return false, but the face has already been given
                // the new loop by then.
                if (face.Area == null || face.Area.Empty)
                {
                    reason = "trimmed face area is empty";
                    return false;
                }
            }
            catch (Exception ex)
            {
                reason = "trimmed face area exception=" + ex.GetType().Name + ": " + ex.Message;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Reads an environment variable on every call. It returns true only for the value 1 or for
        /// true in any letter case. An unset variable, any other value or a failed read gives
        /// false.
        /// </summary>
        static bool AllowLegacyBoundaryPathTrim()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_ALLOW_LEGACY_BOUNDARY_PATH_TRIM");
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Rebuilds the trimmed loop in the face's uv space from the loop's edges minus the open
        /// edges, with the section edge added. From the loops the builder returns, the largest one
        /// that contains the section edge is kept, and it replaces the outline or the given hole.
        /// </summary>
        static bool TryTrimFaceBoundaryLoopWithWireBuilder(
            Face face,
            Edge[] sourceLoop,
            System.Collections.Generic.IReadOnlyList<Edge> openEdges,
            Edge section,
            bool isOutline,
            int holeIndex,
            double tolerance,
            string context,
            out string reason)
        {
            reason = null;
            if (face == null || sourceLoop == null || sourceLoop.Length == 0 || openEdges == null || section == null)
            {
                reason = "missing face-local loop rebuild inputs";
                return false;
            }

            // Null entries are skipped and duplicates collapse, so an open edge listed twice
            // counts once.
            System.Collections.Generic.HashSet<Edge> removed = new System.Collections.Generic.HashSet<Edge>();
            for (int i = 0; i < openEdges.Count; i++)
            {
                if (openEdges[i] != null)
                    removed.Add(openEdges[i]);
            }
            if (removed.Count == 0)
            {
                reason = "no open edge pieces to remove";
                return false;
            }

            System.Collections.Generic.List<Edge> candidates = new System.Collections.Generic.List<Edge>();
            for (int i = 0; i < sourceLoop.Length; i++)
            {
                Edge edge = sourceLoop[i];
                if (edge != null && !removed.Contains(edge))
                    candidates.Add(edge);
            }
            // The section is added only if it is not already among the remaining loop edges.
            if (!candidates.Contains(section))
                candidates.Add(section);
            // Fewer than two edges cannot form a closed loop.
            if (candidates.Count < 2)
            {
                reason = "candidate edge set is too small";
                return false;
            }

            System.Collections.Generic.List<BRepWire2DLoop> rebuiltLoops;
            BRepFaceLoopValidationReport report;
            // The builder with local splits runs only when the plain build fails. The reason text
            // uses the report from the last attempt.
            if (!BRepWireBuilder2D.TryBuildFaceLoops(face, candidates, tolerance, out rebuiltLoops, out report) &&
                !BRepWireBuilder2D.TryBuildFaceLoopsWithLocalSplits(face, candidates, tolerance, out rebuiltLoops, out report))
            {
                reason = "wire builder rejected candidate edges: " + report.ToString();
                return false;
            }

            BRepWire2DLoop rebuilt = SelectWireLoopContainingSection(rebuiltLoops, section, tolerance);
            if (rebuilt == null)
            {
                reason = "wire builder produced no loop containing the section edge";
                return false;
            }
            if (rebuilt.Edges == null || rebuilt.Edges.Length < 2)
            {
                reason = "selected wire loop is degenerate";
                return false;
            }

            // newLoop is a separate array holding the same Edge objects, so the orientation
            // applied next affects the edges in it as well.
            Edge[] newLoop = rebuilt.Edges.Clone() as Edge[];
            ApplyWireLoopOrientation(face, rebuilt);
            if (!MergeAdjacentLoopVertices(face, newLoop, tolerance * 10.0))
            {
                reason = "wire-builder loop vertices do not join";
                return false;
            }

            Edge[][] holes = new Edge[face.HoleCount][];
            for (int i = 0; i < holes.Length; i++)
                holes[i] = face.HoleEdges(i);

            if (isOutline)
            {
                face.Set(face.Surface, newLoop, holes, false, true);
            }
            else
            {
                // The hole index is checked here because this method can be called apart from the
                // loop lookup that supplies it.
                if (holeIndex < 0 || holeIndex >= holes.Length)
                {
                    reason = "invalid hole index";
                    return false;
                }
                holes[holeIndex] = newLoop;
                face.Set(face.Surface, face.OutlineEdges, holes, false, true);
            }
            TryRepairFaceLoopOrder(face);

            int repairedVertices;
            BRepFaceLoopValidationReport repairReport;
            if (BRepFaceLoopValidator.TrySynchronizeFaceVertexUvFromPCurves(face, tolerance, out repairedVertices, out repairReport))
            {
                if (repairedVertices != 0)
                    TraceThick(context + " wire loop synchronized vertex uv from pcurves count=" + repairedVertices);
            }
            else
            {
                TraceThick(context + " wire loop vertex uv synchronization warning: " + repairReport.ToString());
            }

            try
            {
                if (face.Area == null || face.Area.Empty)
                {
                    reason = "wire-builder trimmed face area is empty";
                    return false;
                }
            }
            catch (Exception ex)
            {
                reason = "wire-builder trimmed face area exception=" + ex.GetType().Name + ": " + ex.Message;
                return false;
            }

            TraceThick(context + " trimmed with wire loop rebuild edges=" + newLoop.Length);
            return true;
        }

        /// <summary>
        /// Among loops that contain the section edge by reference, returns the one with the largest
        /// AbsoluteArea. A loop's area must be above tolerance squared, so a tolerance of 1e-3
        /// excludes areas up to 1e-6. It returns null when no loop qualifies.
        /// </summary>
        static BRepWire2DLoop SelectWireLoopContainingSection(System.Collections.Generic.List<BRepWire2DLoop> loops, Edge section, double tolerance)
        {
            if (loops == null || section == null)
                return null;

            BRepWire2DLoop best = null;
            double bestArea = double.MinValue;
            for (int iLoop = 0; iLoop < loops.Count; iLoop++)
            {
                BRepWire2DLoop loop = loops[iLoop];
                if (loop == null || loop.Edges == null)
                    continue;

                bool containsSection = false;
                for (int iEdge = 0; iEdge < loop.Edges.Length; iEdge++)
                {
                    if (object.ReferenceEquals(loop.Edges[iEdge], section))
                    {
                        containsSection = true;
                        break;
                    }
                }
                if (!containsSection)
                    continue;

                double area = loop.AbsoluteArea;
                if (area > tolerance * tolerance && area > bestArea)
                {
                    bestArea = area;
                    best = loop;
                }
            }

            return best;
        }

        /// <summary>
        /// Reverses each edge on the face whose Reversed flag is set. When the two arrays differ in
        /// length, only the shorter count is used.
        /// </summary>
        static void ApplyWireLoopOrientation(Face face, BRepWire2DLoop loop)
        {
            if (face == null || loop == null || loop.Edges == null || loop.Reversed == null)
                return;

            int count = Math.Min(loop.Edges.Length, loop.Reversed.Length);
            for (int iEdge = 0; iEdge < count; iEdge++)
            {
                if (loop.Edges[iEdge] != null && loop.Reversed[iEdge])
                    loop.Edges[iEdge].Reverse(face);
            }
        }

        /// <summary>
        /// Returns the first loop that holds any of the edges, in list order, and does not check
        /// the remaining edges.
        /// </summary>
        static bool TryGetLoopContainingAnyEdge(
            Face face,
            System.Collections.Generic.IReadOnlyList<Edge> edges,
            out bool isOutline,
            out int holeIndex,
            out Edge[] loop)
        {
            isOutline = true;
            holeIndex = -1;
            loop = null;
            if (edges == null)
                return false;

            for (int i = 0; i < edges.Count; i++)
            {
                if (TryGetLoopContainingEdge(face, edges[i], out isOutline, out holeIndex, out loop))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// List.Contains is used to look for each non-null edge in the path. It returns true at the
        /// first edge that is found.
        /// </summary>
        static bool PathContainsAnyEdge(System.Collections.Generic.List<Edge> path, System.Collections.Generic.IReadOnlyList<Edge> edges)
        {
            if (path == null || edges == null)
                return false;

            for (int i = 0; i < edges.Count; i++)
            {
                if (edges[i] != null && path.Contains(edges[i]))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// The outline is searched before the holes. A match on the outline reports isOutline true
        /// and holeIndex -1. A match on a hole reports false with the hole's index.
        /// </summary>
        static bool TryGetLoopContainingEdge(
            Face face,
            Edge edge,
            out bool isOutline,
            out int holeIndex,
            out Edge[] loop)
        {
            isOutline = true;
            holeIndex = -1;
            loop = null;
            if (face == null || edge == null)
                return false;

            Edge[] outline = face.OutlineEdges;
            if (outline != null && Array.IndexOf(outline, edge) >= 0)
            {
                loop = outline;
                return true;
            }

            for (int i = 0; i < face.HoleCount; i++)
            {
                Edge[] hole = face.HoleEdges(i);
                if (hole != null && Array.IndexOf(hole, edge) >= 0)
                {
                    isOutline = false;
                    holeIndex = i;
                    loop = hole;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Starts at the first edge whose start vertex matches start, then walks forward
        /// cyclically, adding edges until one ends at end. On a loop e0 to e3, starting at the
        /// start of e2 with end at the end of e0 gives e2, e3, e0. The guard allows at most one
        /// full turn. On failure the partial path is returned with the reason.
        /// </summary>
        static bool TryCollectPathOnLoop(
            Face face,
            Edge[] ordered,
            Vertex start,
            Vertex end,
            double tolerance,
            out System.Collections.Generic.List<Edge> path,
            out string reason)
        {
            path = new System.Collections.Generic.List<Edge>();
            reason = null;
            if (face == null || ordered == null || ordered.Length == 0 || start == null || end == null)
            {
                reason = "missing loop or vertices";
                return false;
            }

            int startIndex = -1;
            for (int i = 0; i < ordered.Length; i++)
            {
                if (SameVertexOnFace(ordered[i].StartVertex(face), start, tolerance))
                {
                    startIndex = i;
                    break;
                }
            }
            if (startIndex < 0)
            {
                reason = "start vertex not found";
                return false;
            }

            int iEdge = startIndex;
            for (int guard = 0; guard < ordered.Length; guard++)
            {
                Edge edge = ordered[iEdge];
                path.Add(edge);
                if (SameVertexOnFace(edge.EndVertex(face), end, tolerance))
                    return true;
                iEdge++;
                if (iEdge >= ordered.Length)
                    iEdge = 0;
            }

            reason = "end vertex not reached";
            return false;
        }

        /// <summary>
        /// Leaves an edge that already runs from desiredStart to desiredEnd on the face unchanged
        /// and reverses one that runs the other way. It returns false without a change when neither
        /// pairing matches.
        /// </summary>
        static bool EnsureEdgeDirectionOnFace(Edge edge, Face face, Vertex desiredStart, Vertex desiredEnd, double tolerance)
        {
            if (edge == null || face == null || desiredStart == null || desiredEnd == null)
                return false;

            Vertex start = edge.StartVertex(face);
            Vertex end = edge.EndVertex(face);
            if (SameVertexOnFace(start, desiredStart, tolerance) && SameVertexOnFace(end, desiredEnd, tolerance))
                return true;
            if (SameVertexOnFace(start, desiredEnd, tolerance) && SameVertexOnFace(end, desiredStart, tolerance))
            {
                edge.Reverse(face);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Treats two vertices as the same when they are one object or when their 3D positions lie
        /// within ten times the tolerance. A tolerance of 1e-4 therefore accepts 1e-3. A null
        /// vertex, or a failure while reading a position, gives false.
        /// </summary>
        static bool SameVertexOnFace(Vertex first, Vertex second, double tolerance)
        {
            if (first == null || second == null)
                return false;
            if (object.ReferenceEquals(first, second))
                return true;
            try
            {
                return (first.Position | second.Position) <= tolerance * 10.0;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Orients the shared edge on the primary face of first and then on the primary face of
        /// second, using a tolerance derived from both faces. It stops at the first failure, so the
        /// orientation on the first face remains if the second one fails.
        /// </summary>
        static bool TryOrientSharedEdgeForReplacement(Edge shared, Edge first, Edge second, double precision, string context)
        {
            if (shared == null || first == null || second == null)
            {
                TraceThick(context + " rejected: missing edge for orientation");
                return false;
            }

            double localPrecision = IxviToReplacementValidationTolerance(first.PrimaryFace, second.PrimaryFace, precision);
            if (!TryOrientSharedEdgeOnFace(shared, first.PrimaryFace, first, localPrecision, context + " face1"))
                return false;
            if (!TryOrientSharedEdgeOnFace(shared, second.PrimaryFace, second, localPrecision, context + " face2"))
                return false;
            return true;
        }

    }
}
