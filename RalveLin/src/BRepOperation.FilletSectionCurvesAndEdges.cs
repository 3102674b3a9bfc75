/*
 * Turns fillet section data into parameter-space curves and edges, and keeps the edges shared by a
 * fillet face and its support faces consistent. Section points or exact section arcs become uv
 * point lists, and then 2D curves. Those curves either become new fillet-face edges or are
 * attached to existing boundary edges. For an attach,
 * BRepOffsetTrim.TryBuildCanonicalCurveFromStoredPCurves rebuilds one 3D curve plus both pcurves,
 * which are then oriented to the edge's Vertex1→Vertex2 and written back through
 * SetPrimary/SetSecondary with forward flags. Further helpers merge near-coincident outline
 * vertices, pin pcurve ends to vertex positions, realign pcurves when a face stores its outline
 * reversed, and report the first consistency problem of a face as a string. Most methods catch
 * every exception and return null, false or 0. Trace output goes to Console.Error only when a
 * trace flag or environment variable is set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using MathNet.Numerics;
using MathNet.Numerics.LinearAlgebra.Double;
using MathNet.Numerics.Optimization;
using MathNet.Numerics.RootFinding;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin
{
    public partial class BRepOperation
    {
        /// <summary>
        /// Maps one selected 3D point per section into the surface's uv space with PositionOf, in
        /// section order. Each uv after the first goes through IxviToAdjustPeriodicNear together
        /// with the uv added just before it. The comparison is always against the previous point,
        /// so the adjustment can accumulate along the list. Any exception clears the out list and
        /// returns false, so callers never get a partial list.
        /// </summary>
        private static bool TryBuildSectionUvListOnSurfaceForIxviTo(RalveLin.GeoObject.ISurface surface, List<IxviToAdaptiveFilletSection> sections, Func<IxviToAdaptiveFilletSection, GeoPoint> pointSelector, out List<GeoPoint2D> uvPoints)
        {
            uvPoints = null;
            // At least two sections are required, because MakeCurve2DFromUvRangeForIxviTo and the
            // other curve builders here need two or more points.
            if (surface == null || sections == null || sections.Count < 2 || pointSelector == null)
            {
                return false;
            }
            try
            {
                uvPoints = new List<GeoPoint2D>(sections.Count);
                for (int i = 0; i < sections.Count; i++)
                {
                    GeoPoint2D uv = surface.PositionOf(pointSelector(sections[i]));
                    if (uvPoints.Count > 0)
                    {
                        uv = IxviToAdjustPeriodicNear(surface, uvPoints[uvPoints.Count - 1], uv);
                    }
                    uvPoints.Add(uv);
                }
                return uvPoints.Count == sections.Count;
            }
            catch
            {
                uvPoints = null;
                return false;
            }
        }

        /// <summary>
        /// Builds a 2D curve through the inclusive index range from..to of uvPoints. For example,
        /// from=2 and to=5 uses four points, before duplicate removal. A negative start, a reversed
        /// range or an end past the list returns null.
        /// </summary>
        private static RalveLin.Curve2D.ICurve2D MakeCurve2DFromUvRangeForIxviTo(IList<GeoPoint2D> uvPoints, int from, int to)
        {
            if (uvPoints == null || from < 0 || to < from || to >= uvPoints.Count)
            {
                return null;
            }
            try
            {
                List<GeoPoint2D> pts = new List<GeoPoint2D>();
                for (int i = from; i <= to; i++)
                {
                    // Drops a point only when it lies within Precision.eps of the last kept point.
                    // For A, A', B with |A−A'| ≤ eps, the result is A, B. A later point that
                    // returns to an earlier, non-adjacent position is still kept.
                    if (pts.Count == 0 || !((pts[pts.Count - 1] | uvPoints[i]) <= Precision.eps))
                    {
                        pts.Add(uvPoints[i]);
                    }
                }
                // When from equals to, or every point in the range collapses onto one location,
                // fewer than two points remain and no curve is made.
                if (pts.Count < 2)
                {
                    return null;
                }
                RalveLin.Curve2D.ICurve2D c2d = IxviToMakeCurve2D(pts);
                if (c2d == null)
                {
                    return null;
                }
                // The fitted curve's ends are forced to the first and last kept uv points, so
                // neighbouring ranges that share an index meet at the same parameter point.
                IxviToForceCurveEndPoints(c2d, pts[0], pts[pts.Count - 1]);
                return c2d;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Produces the uv curve of one section's cross arc on the given surface. commonToOther
        /// chooses the direction: true runs from CommonTangent to OtherTangent, false runs the
        /// other way. The exact ArcCurve is tried first by projection. When there is no ArcCurve,
        /// the clone fails or the projection returns null, the sampled ArcPoints are used instead.
        /// </summary>
        private static RalveLin.Curve2D.ICurve2D MakeSectionArcCurve2DOnSurfaceForIxviTo(RalveLin.GeoObject.ISurface surface, IxviToAdaptiveFilletSection section, bool commonToOther)
        {
            if (surface == null || section == null)
            {
                return null;
            }
            try
            {
                if (section.ArcCurve != null)
                {
                    // Reverse is applied to a clone, so section.ArcCurve keeps its stored
                    // direction for later calls with the opposite commonToOther.
                    RalveLin.GeoObject.ICurve exactArc = section.ArcCurve.Clone();
                    if (exactArc != null)
                    {
                        GeoPoint desiredStart = commonToOther ? section.CommonTangent : section.OtherTangent;
                        GeoPoint desiredEnd = commonToOther ? section.OtherTangent : section.CommonTangent;
                        // The stored arc is treated as running from CommonTangent to OtherTangent,
                        // so only the other-to-common request reverses the clone, matching the
                        // swapped desiredStart/desiredEnd above.
                        if (!commonToOther)
                        {
                            exactArc.Reverse();
                        }
                        RalveLin.Curve2D.ICurve2D arc = ProjectExactCurveOnSurfaceForIxviTo(surface, exactArc, desiredStart, desiredEnd);
                        if (arc != null)
                        {
                            return arc;
                        }
                    }
                }
                // The sampled fallback needs at least two arc points. An exact projection that
                // returned null ends up here as well.
                if (section.ArcPoints == null || section.ArcPoints.Length < 2)
                {
                    return null;
                }
                List<GeoPoint2D> uvs = new List<GeoPoint2D>();
                int n = section.ArcPoints.Length;
                for (int i = 0; i < n; i++)
                {
                    // Walks the samples backwards when commonToOther is false. With n=4, i=0..3
                    // reads indices 3, 2, 1, 0.
                    int idx = commonToOther ? i : n - 1 - i;
                    GeoPoint2D uv = surface.PositionOf(section.ArcPoints[idx]);
                    if (uvs.Count > 0)
                    {
                        uv = IxviToAdjustPeriodicNear(surface, uvs[uvs.Count - 1], uv);
                    }
                    uvs.Add(uv);
                }
                RalveLin.Curve2D.ICurve2D arc2d = IxviToMakeCurve2D(uvs);
                if (arc2d == null)
                {
                    return null;
                }
                IxviToForceCurveEndPoints(arc2d, uvs[0], uvs[uvs.Count - 1]);
                return arc2d;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Decides which pairing of the edge's vertices to the desired endpoints fits better, using
        /// the sum of the two distances. If Vertex1 sits on desiredEnd and Vertex2 on desiredStart,
        /// the reverse sum is near 0 and the flag becomes false. A tie keeps the vertex order. The
        /// limit is tolerance×2 because two distances are added. The out flag stays true when the
        /// edge or a vertex is null.
        /// </summary>
        private static bool TryGetEdgeVerticesForDesiredDirectionForIxviTo(Edge edge, GeoPoint desiredStart, GeoPoint desiredEnd, double tolerance, out bool vertexDirectionMatchesDesired)
        {
            vertexDirectionMatchesDesired = true;
            if (edge == null || edge.Vertex1 == null || edge.Vertex2 == null)
            {
                return false;
            }
            double sameDistance = (edge.Vertex1.Position | desiredStart) + (edge.Vertex2.Position | desiredEnd);
            double reverseDistance = (edge.Vertex1.Position | desiredEnd) + (edge.Vertex2.Position | desiredStart);
            vertexDirectionMatchesDesired = sameDistance <= reverseDistance;
            return Math.Min(sameDistance, reverseDistance) <= tolerance * 2.0;
        }

        /// <summary>
        /// Makes an existing edge the shared boundary between a support face and a fillet face. It
        /// gets the support pcurve from the edge, or by projecting Curve3D, and clones both pcurves
        /// into the orientation used for the rebuild. BRepOffsetTrim then rebuilds a canonical 3D
        /// curve with matching pcurves. The result is flipped to run Vertex1→Vertex2 and written
        /// into the edge. Every failure path returns false, and only the success branch assigns to
        /// the edge.
        /// </summary>
        private static bool AttachSharedFilletBoundaryEdgeForIxviTo(Edge edge, RalveLin.GeoObject.Face supportFace, RalveLin.GeoObject.Face filletFace, RalveLin.Curve2D.ICurve2D filletCurveDesired, GeoPoint desiredStart, GeoPoint desiredEnd, double precision, bool trace, string label)
        {
            // Local reject helper: logs the reason only when trace is on, swallows any console
            // failure, and always returns false, so each failure site can write return
            // RejectAttach(...).
            bool RejectAttach(string reason)
            {
                if (trace)
                {
                    try
                    {
                        Console.Error.WriteLine("[RoundEdges existing-chain] shared boundary attach rejected " + label + ": " + reason);
                    }
                    catch
                    {
                    }
                }
                return false;
            }
            if (edge == null || supportFace == null || supportFace.Surface == null || filletFace == null || filletCurveDesired == null)
            {
                return RejectAttach("invalid input");
            }
            try
            {
                // Vertex matching tolerance is 1000 times the larger of precision and
                // Precision.eps. For precision 1e-6 this gives 1e-3, unless Precision.eps×1000 is
                // larger.
                double tolerance = Math.Max(precision * 1000.0, Precision.eps * 1000.0);
                bool vertexDirectionMatchesDesired;
                if (!TryGetEdgeVerticesForDesiredDirectionForIxviTo(edge, desiredStart, desiredEnd, tolerance, out vertexDirectionMatchesDesired))
                {
                    if (trace)
                    {
                        try
                        {
                            // These sums repeat the helper's computation only so the trace line
                            // can show both values. The helper returned just a boolean.
                            double sameDistance = (edge.Vertex1.Position | desiredStart) + (edge.Vertex2.Position | desiredEnd);
                            double reverseDistance = (edge.Vertex1.Position | desiredEnd) + (edge.Vertex2.Position | desiredStart);
                            Console.Error.WriteLine("[RoundEdges existing-chain] shared boundary vertex mismatch " + label + " same=" + sameDistance.ToString("G17") + " reverse=" + reverseDistance.ToString("G17") + " v1=" + edge.Vertex1.Position.ToString() + " v2=" + edge.Vertex2.Position.ToString() + " desiredStart=" + desiredStart.ToString() + " desiredEnd=" + desiredEnd.ToString());
                        }
                        catch
                        {
                        }
                    }
                    return RejectAttach("vertex direction mismatch");
                }
                RalveLin.Curve2D.ICurve2D supportCurveDesired = null;
                try
                {
                    // The edge's existing pcurve on the support face is preferred and cloned. An
                    // exception here leaves the value null, so the projection of Curve3D below is
                    // tried next.
                    supportCurveDesired = edge.Curve2D(supportFace)?.Clone();
                }
                catch
                {
                }
                if (supportCurveDesired == null && edge.Curve3D != null)
                {
                    try
                    {
                        supportCurveDesired = supportFace.Surface.GetProjectedCurve(edge.Curve3D, precision);
                    }
                    catch
                    {
                    }
                }
                if (supportCurveDesired == null)
                {
                    return RejectAttach("support pcurve missing");
                }
                // If Forward throws, the support side is treated as forward.
                bool supportForward = true;
                try
                {
                    supportForward = edge.Forward(supportFace);
                }
                catch
                {
                }
                // Both inputs to the rebuild are clones, so reversing them never changes the
                // pcurve still stored in the edge or the caller's filletCurveDesired.
                RalveLin.Curve2D.ICurve2D supportCurveStored = supportCurveDesired.Clone();
                if (supportCurveStored == null)
                {
                    return RejectAttach("support pcurve clone failed");
                }
                if (!supportForward)
                {
                    supportCurveStored.Reverse();
                }
                RalveLin.Curve2D.ICurve2D filletCurveStored = filletCurveDesired.Clone();
                if (filletCurveStored == null)
                {
                    return RejectAttach("fillet pcurve clone failed");
                }
                // filletCurveDesired is given from desiredStart to desiredEnd. When Vertex1 lies
                // at desiredEnd instead, the clone is reversed so it starts at the Vertex1 end.
                if (!vertexDirectionMatchesDesired)
                {
                    filletCurveStored.Reverse();
                }
                RalveLin.GeoObject.ICurve rebuiltCurve = null;
                RalveLin.Curve2D.ICurve2D rebuiltSupport = null;
                RalveLin.Curve2D.ICurve2D rebuiltFillet = null;
                string rejectReason = null;
                // Rebuild fidelity tolerance has a floor of 1e-5. Precision 1e-8 gives 1e-4, while
                // precision 1e-10 gives 1e-5 unless Precision.eps×1000 is larger.
                double fidelityTolerance = Math.Max(precision * 10000.0, Math.Max(Precision.eps * 1000.0, 1e-5));
                // The && short-circuits, so no rebuild is attempted without a fillet surface. The
                // reason is then overwritten just below to say so.
                bool rebuilt = filletFace.Surface != null && RalveLin.GeoObject.BRepOffsetTrim.TryBuildCanonicalCurveFromStoredPCurves(supportFace, supportCurveStored, filletFace, filletCurveStored, fidelityTolerance, out rebuiltCurve, out rebuiltSupport, out rebuiltFillet, out rejectReason);
                if (filletFace.Surface == null)
                {
                    rejectReason = "fillet face surface pending";
                }
                if (rebuilt && rebuiltCurve != null && rebuiltSupport != null && rebuiltFillet != null)
                {
                    // The rebuild may return its curve in either direction. The closer of the two
                    // endpoint pairings decides, and all three curves are reversed together so the
                    // 3D curve and both pcurves keep the same parameter direction. A tie keeps the
                    // rebuilt direction.
                    double sameDirectionDistance = (rebuiltCurve.StartPoint | edge.Vertex1.Position) + (rebuiltCurve.EndPoint | edge.Vertex2.Position);
                    double reverseDirectionDistance = (rebuiltCurve.StartPoint | edge.Vertex2.Position) + (rebuiltCurve.EndPoint | edge.Vertex1.Position);
                    if (reverseDirectionDistance < sameDirectionDistance)
                    {
                        rebuiltCurve.Reverse();
                        rebuiltSupport.Reverse();
                        rebuiltFillet.Reverse();
                    }
                    edge.Curve3D = rebuiltCurve;
                    // The support pcurve goes back into whichever slot the support face already
                    // holds. A forward edge gets the rebuilt pcurve as is with true. A non-forward
                    // edge gets a reversed clone with false, which restores the support face's
                    // original orientation relation.
                    if (supportForward)
                    {
                        if (object.ReferenceEquals(edge.PrimaryFace, supportFace))
                        {
                            edge.SetPrimary(supportFace, rebuiltSupport.Clone(), true);
                        }
                        else
                        {
                            edge.SetSecondary(supportFace, rebuiltSupport.Clone(), true);
                        }
                    }
                    else
                    {
                        RalveLin.Curve2D.ICurve2D rebuiltSupportReversed = rebuiltSupport.Clone();
                        rebuiltSupportReversed.Reverse();
                        if (object.ReferenceEquals(edge.PrimaryFace, supportFace))
                        {
                            edge.SetPrimary(supportFace, rebuiltSupportReversed, false);
                        }
                        else
                        {
                            edge.SetSecondary(supportFace, rebuiltSupportReversed, false);
                        }
                    }
                    // The fillet pcurve is always written to the secondary slot, unlike the
                    // support side. Its forward flag is the vertex-direction result found at the
                    // start.
                    if (vertexDirectionMatchesDesired)
                    {
                        edge.SetSecondary(filletFace, rebuiltFillet.Clone(), true);
                    }
                    else
                    {
                        RalveLin.Curve2D.ICurve2D rebuiltFilletReversed = rebuiltFillet.Clone();
                        rebuiltFilletReversed.Reverse();
                        edge.SetSecondary(filletFace, rebuiltFilletReversed, false);
                    }
                }
                else
                {
                    // Reaching this branch means the edge has not been modified.
                    return RejectAttach("canonical curve rebuild failed: " + (rejectReason ?? "<none>"));
                }
                return true;
            }
            catch (Exception ex)
            {
                // Exceptions are logged with full text, including the stack trace, only under
                // trace.
                if (trace)
                {
                    try
                    {
                        Console.Error.WriteLine("[RoundEdges existing-chain] shared boundary failed " + label + " " + ex.ToString());
                    }
                    catch
                    {
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Creates a new edge lying only on the fillet face. The 3D curve comes from
        /// surface.Make3dCurve of the given pcurve. The edge is constructed with filletFace, that
        /// 3D curve and curveOnFillet marked forward, and its vertices are set start then end. Null
        /// input, a null 3D curve or any exception gives null.
        /// </summary>
        private static Edge MakeFilletFaceEdgeFromPCurveForIxviTo(RalveLin.GeoObject.Face filletFace, RalveLin.GeoObject.ISurface surface, RalveLin.Curve2D.ICurve2D curveOnFillet, Vertex startVertex, Vertex endVertex)
        {
            if (filletFace == null || surface == null || curveOnFillet == null || startVertex == null || endVertex == null)
            {
                return null;
            }
            try
            {
                RalveLin.GeoObject.ICurve filletCurve3d = surface.Make3dCurve(curveOnFillet);
                if (filletCurve3d == null)
                {
                    return null;
                }
                // The 3D curve's ends are forced onto the vertex positions, so the new edge meets
                // its vertices exactly rather than wherever Make3dCurve ends.
                IxviToForceCurveEndPoints(filletCurve3d, startVertex.Position, endVertex.Position);
                Edge edge = new Edge(filletFace, filletCurve3d, filletFace, curveOnFillet, true);
                edge.SetVertices(startVertex, endVertex);
                return edge;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Walks the outline cyclically and compares each edge's end vertex, as seen from the
        /// fillet face, with the next edge's start vertex. Distinct vertices within tolerance are
        /// merged. With four edges, i=3 compares edge 3's end with edge 0's start. Null edges and
        /// vertex lookups that throw are skipped. The count covers only merges that completed
        /// without an exception.
        /// </summary>
        private static int MergeCloseFilletOutlineVerticesForIxviTo(RalveLin.GeoObject.Face filletFace, IList<Edge> outline, double tolerance, bool trace)
        {
            if (filletFace == null || outline == null || outline.Count < 2)
            {
                return 0;
            }
            int merges = 0;
            for (int i = 0; i < outline.Count; i++)
            {
                int next = (i + 1) % outline.Count;
                Edge thisEdge = outline[i];
                Edge nextEdge = outline[next];
                if (thisEdge == null || nextEdge == null)
                {
                    continue;
                }
                Vertex thisEnd = null;
                Vertex nextStart = null;
                try
                {
                    thisEnd = thisEdge.EndVertex(filletFace);
                }
                catch
                {
                }
                try
                {
                    nextStart = nextEdge.StartVertex(filletFace);
                }
                catch
                {
                }
                // The vertex is already shared, or one side could not be resolved, so there is
                // nothing to merge.
                if (thisEnd == null || nextStart == null || object.ReferenceEquals(thisEnd, nextStart))
                {
                    continue;
                }
                double distance = thisEnd.Position | nextStart.Position;
                if (distance > tolerance)
                {
                    continue;
                }
                try
                {
                    // nextStart is merged into thisEnd, so later lookups on this outline see one
                    // vertex at the junction.
                    thisEnd.MergeWith(nextStart);
                    merges++;
                    if (trace)
                    {
                        try
                        {
                            Console.Error.WriteLine("[RoundEdges existing-chain] shared outline merged vertex[" + i.ToString() + "->" + next.ToString() + "] distance=" + distance.ToString("G17"));
                        }
                        catch
                        {
                        }
                    }
                }
                catch
                {
                }
            }
            return merges;
        }

        /// <summary>
        /// Forces the edge's pcurve on one face to start and end at the uv positions of its
        /// face-oriented start and end vertices. The pcurve is then written back with its existing
        /// forward flag through the slot the face occupies. Missing data or any exception returns
        /// silently, leaving whatever was already done in place.
        /// </summary>
        private static void SyncEdgePCurveEndpointsToVerticesForIxviTo(Edge edge, RalveLin.GeoObject.Face face)
        {
            if (edge == null || face == null || face.Surface == null)
            {
                return;
            }
            try
            {
                RalveLin.Curve2D.ICurve2D pcurve = edge.Curve2D(face);
                if (pcurve == null)
                {
                    return;
                }
                Vertex start = edge.StartVertex(face);
                Vertex end = edge.EndVertex(face);
                if (start == null || end == null)
                {
                    return;
                }
                GeoPoint2D desiredStart = face.Surface.PositionOf(start.Position);
                GeoPoint2D desiredEnd = face.Surface.PositionOf(end.Position);
                // Each target uv is passed to IxviToAdjustPeriodicNear against the pcurve's own
                // current endpoint, so the raw PositionOf result is compared with the existing
                // curve rather than used directly.
                desiredStart = IxviToAdjustPeriodicNear(face.Surface, pcurve.StartPoint, desiredStart);
                desiredEnd = IxviToAdjustPeriodicNear(face.Surface, pcurve.EndPoint, desiredEnd);
                IxviToForceCurveEndPoints(pcurve, desiredStart, desiredEnd);
                // Writing back through SetPrimary/SetSecondary stores the edited pcurve. A face
                // that is neither primary nor secondary on the edge gets no write-back.
                bool isForward = edge.Forward(face);
                if (object.ReferenceEquals(edge.PrimaryFace, face))
                {
                    edge.SetPrimary(face, pcurve, isForward);
                }
                else if (object.ReferenceEquals(edge.SecondaryFace, face))
                {
                    edge.SetSecondary(face, pcurve, isForward);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Rebuilds an edge already shared by a support face and a fillet face into one canonical
        /// 3D curve with matching pcurves, treating both faces the same way. The order of steps is:
        /// sync pcurve ends to vertices, clone, orient by forward flags, rebuild, orient the result
        /// to Vertex1→Vertex2, pin the 3D ends, then store each pcurve back with its original
        /// forward flag in the slot its face holds. Any failure, including exceptions, goes through
        /// RejectCanonical with a reason.
        /// </summary>
        private static bool CanonicalizeSharedFilletBoundaryEdgeForIxviTo(Edge edge, RalveLin.GeoObject.Face supportFace, RalveLin.GeoObject.Face filletFace, double precision, bool trace, string label)
        {
            bool RejectCanonical(string reason)
            {
                if (trace)
                {
                    try
                    {
                        Console.Error.WriteLine("[RoundEdges existing-chain] shared boundary canonical rejected " + label + ": " + reason);
                    }
                    catch
                    {
                    }
                }
                return false;
            }
            if (edge == null || supportFace == null || supportFace.Surface == null || filletFace == null || filletFace.Surface == null)
            {
                return RejectCanonical("invalid input");
            }
            try
            {
                // Endpoints are synced before the clones are taken, so the rebuild works from
                // pcurves whose ends already sit on the current vertices.
                SyncEdgePCurveEndpointsToVerticesForIxviTo(edge, supportFace);
                SyncEdgePCurveEndpointsToVerticesForIxviTo(edge, filletFace);
                RalveLin.Curve2D.ICurve2D supportCurveDesired = edge.Curve2D(supportFace)?.Clone();
                RalveLin.Curve2D.ICurve2D filletCurveDesired = edge.Curve2D(filletFace)?.Clone();
                if (supportCurveDesired == null || filletCurveDesired == null)
                {
                    return RejectCanonical("pcurve missing");
                }
                bool supportForward = edge.Forward(supportFace);
                bool filletForward = edge.Forward(filletFace);
                // Both clones are reversed by the same rule, each by its own face's forward flag,
                // so they enter the rebuild under one common convention.
                if (!supportForward)
                {
                    supportCurveDesired.Reverse();
                }
                if (!filletForward)
                {
                    filletCurveDesired.Reverse();
                }
                double fidelityTolerance = Math.Max(precision * 10000.0, Math.Max(Precision.eps * 1000.0, 1e-5));
                RalveLin.GeoObject.ICurve rebuiltCurve;
                RalveLin.Curve2D.ICurve2D rebuiltSupport;
                RalveLin.Curve2D.ICurve2D rebuiltFillet;
                string rejectReason;
                if (!RalveLin.GeoObject.BRepOffsetTrim.TryBuildCanonicalCurveFromStoredPCurves(supportFace, supportCurveDesired, filletFace, filletCurveDesired, fidelityTolerance, out rebuiltCurve, out rebuiltSupport, out rebuiltFillet, out rejectReason) || rebuiltCurve == null || rebuiltSupport == null || rebuiltFillet == null)
                {
                    return RejectCanonical(rejectReason ?? "canonical rebuild failed");
                }
                double sameDirectionDistance = (rebuiltCurve.StartPoint | edge.Vertex1.Position) + (rebuiltCurve.EndPoint | edge.Vertex2.Position);
                double reverseDirectionDistance = (rebuiltCurve.StartPoint | edge.Vertex2.Position) + (rebuiltCurve.EndPoint | edge.Vertex1.Position);
                if (reverseDirectionDistance < sameDirectionDistance)
                {
                    rebuiltCurve.Reverse();
                    rebuiltSupport.Reverse();
                    rebuiltFillet.Reverse();
                }
                // Unlike the attach path, the rebuilt 3D curve's ends are also pinned to Vertex1
                // and Vertex2 after orientation.
                IxviToForceCurveEndPoints(rebuiltCurve, edge.Vertex1.Position, edge.Vertex2.Position);
                edge.Curve3D = rebuiltCurve;
                // Each face's pcurve is stored back with the forward flag it had before. A
                // non-forward face receives a reversed clone, undoing the reversal applied before
                // the rebuild.
                if (supportForward)
                {
                    if (object.ReferenceEquals(edge.PrimaryFace, supportFace))
                    {
                        edge.SetPrimary(supportFace, rebuiltSupport.Clone(), true);
                    }
                    else
                    {
                        edge.SetSecondary(supportFace, rebuiltSupport.Clone(), true);
                    }
                }
                else
                {
                    RalveLin.Curve2D.ICurve2D rebuiltSupportReversed = rebuiltSupport.Clone();
                    rebuiltSupportReversed.Reverse();
                    if (object.ReferenceEquals(edge.PrimaryFace, supportFace))
                    {
                        edge.SetPrimary(supportFace, rebuiltSupportReversed, false);
                    }
                    else
                    {
                        edge.SetSecondary(supportFace, rebuiltSupportReversed, false);
                    }
                }
                if (filletForward)
                {
                    if (object.ReferenceEquals(edge.PrimaryFace, filletFace))
                    {
                        edge.SetPrimary(filletFace, rebuiltFillet.Clone(), true);
                    }
                    else
                    {
                        edge.SetSecondary(filletFace, rebuiltFillet.Clone(), true);
                    }
                }
                else
                {
                    RalveLin.Curve2D.ICurve2D rebuiltFilletReversed = rebuiltFillet.Clone();
                    rebuiltFilletReversed.Reverse();
                    if (object.ReferenceEquals(edge.PrimaryFace, filletFace))
                    {
                        edge.SetPrimary(filletFace, rebuiltFilletReversed, false);
                    }
                    else
                    {
                        edge.SetSecondary(filletFace, rebuiltFilletReversed, false);
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                // The exception type and message become the rejection reason, so a traced failure
                // shows what threw.
                return RejectCanonical(ex.GetType().Name + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Moves a cap edge's pcurve on the fillet face so it runs exactly from startUv to endUv.
        /// It then regenerates Curve3D from that pcurve, pins the 3D ends to the face-oriented
        /// vertices, and stores the pcurve back with its forward flag. The pcurve is edited before
        /// Make3dCurve so the new 3D curve follows the new ends. Returns true only when every step
        /// ran.
        /// </summary>
        private static bool SyncFilletCapEdgeToPCurveEndsForIxviTo(Edge capEdge, RalveLin.GeoObject.Face filletFace, GeoPoint2D startUv, GeoPoint2D endUv)
        {
            if (capEdge == null || filletFace == null || filletFace.Surface == null)
            {
                return false;
            }
            try
            {
                RalveLin.Curve2D.ICurve2D pcurve = capEdge.Curve2D(filletFace);
                if (pcurve == null)
                {
                    return false;
                }
                IxviToForceCurveEndPoints(pcurve, startUv, endUv);
                RalveLin.GeoObject.ICurve make3d = filletFace.Surface.Make3dCurve(pcurve);
                if (make3d == null)
                {
                    return false;
                }
                Vertex v0 = capEdge.StartVertex(filletFace);
                Vertex v1 = capEdge.EndVertex(filletFace);
                if (v0 == null || v1 == null)
                {
                    return false;
                }
                IxviToForceCurveEndPoints(make3d, v0.Position, v1.Position);
                capEdge.Curve3D = make3d;
                bool forward = capEdge.Forward(filletFace);
                if (object.ReferenceEquals(capEdge.PrimaryFace, filletFace))
                {
                    capEdge.SetPrimary(filletFace, pcurve, forward);
                }
                else if (object.ReferenceEquals(capEdge.SecondaryFace, filletFace))
                {
                    capEdge.SetSecondary(filletFace, pcurve, forward);
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Pins the edge's pcurve on the face to the uv positions of desiredStart and desiredEnd,
        /// then chooses the forward flag from the vertices. The flag is true when Vertex1/Vertex2
        /// sit nearer desiredStart/desiredEnd than the swapped pairing. For example, Vertex1 at
        /// desiredEnd and Vertex2 at desiredStart gives a reverse sum near 0, so forward is false.
        /// Returns false when the face is on neither side of the edge.
        /// </summary>
        private static bool SetEdgePCurveInFaceDirectionForIxviTo(Edge edge, RalveLin.GeoObject.Face face, Vertex desiredStart, Vertex desiredEnd)
        {
            if (edge == null || face == null || face.Surface == null || desiredStart == null || desiredEnd == null)
            {
                return false;
            }
            try
            {
                RalveLin.Curve2D.ICurve2D pcurve = edge.Curve2D(face);
                if (pcurve == null)
                {
                    return false;
                }
                GeoPoint2D desiredStartUv = face.Surface.PositionOf(desiredStart.Position);
                GeoPoint2D desiredEndUv = face.Surface.PositionOf(desiredEnd.Position);
                desiredStartUv = IxviToAdjustPeriodicNear(face.Surface, pcurve.StartPoint, desiredStartUv);
                desiredEndUv = IxviToAdjustPeriodicNear(face.Surface, pcurve.EndPoint, desiredEndUv);
                IxviToForceCurveEndPoints(pcurve, desiredStartUv, desiredEndUv);
                double sameDirectionDistance = (edge.Vertex1.Position | desiredStart.Position) + (edge.Vertex2.Position | desiredEnd.Position);
                double reverseDirectionDistance = (edge.Vertex1.Position | desiredEnd.Position) + (edge.Vertex2.Position | desiredStart.Position);
                bool forward = sameDirectionDistance <= reverseDirectionDistance;
                if (object.ReferenceEquals(edge.PrimaryFace, face))
                {
                    edge.SetPrimary(face, pcurve, forward);
                }
                else if (object.ReferenceEquals(edge.SecondaryFace, face))
                {
                    edge.SetSecondary(face, pcurve, forward);
                }
                else
                {
                    return false;
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Checks a face's topology in a fixed order and returns the first problem found, or "ok".
        /// The checks are: the outline exists, and each outline edge's GetNextEdge is its cyclic
        /// successor; the same for every hole; every edge names this face as primary or secondary;
        /// every edge has a pcurve and is oriented positively against the surface. The result is
        /// meant for trace messages.
        /// </summary>
        private static string DiagnoseFaceConsistencyForIxviTo(RalveLin.GeoObject.Face face)
        {
            if (face == null)
            {
                return "face null";
            }
            Edge[] outline = null;
            try
            {
                outline = face.OutlineEdges;
            }
            catch (Exception ex)
            {
                return "outline exception " + ex.GetType().Name;
            }
            if (outline == null)
            {
                return "outline null";
            }
            for (int i = 0; i < outline.Length; i++)
            {
                if (outline[i] == null)
                {
                    return "outline[" + i.ToString() + "] null";
                }
                // The modulo makes the last edge's expected successor the first, so the outline is
                // checked as a closed loop.
                int next = (i + 1) % outline.Length;
                if (outline[next] == null)
                {
                    return "outline next[" + next.ToString() + "] null";
                }
                Edge nextByFace = null;
                try
                {
                    nextByFace = face.GetNextEdge(outline[i]);
                }
                catch (Exception ex)
                {
                    return "GetNextEdge[" + i.ToString() + "] exception " + ex.GetType().Name;
                }
                if (!object.ReferenceEquals(nextByFace, outline[next]))
                {
                    // Array.IndexOf gives -1 when GetNextEdge returned an edge that is not in the
                    // outline at all.
                    return "GetNextEdge[" + i.ToString() + "] expected=" + next.ToString() + " actual=" + Array.IndexOf(outline, nextByFace).ToString();
                }
            }
            try
            {
                int holeCount = face.HoleCount;
                // Unlike the outline loop, hole problems are reported with fixed short messages,
                // and every exception here is caught by the single handler below.
                for (int hi = 0; hi < holeCount; hi++)
                {
                    Edge[] hole = face.HoleEdges(hi);
                    if (hole == null)
                    {
                        return "hole[" + hi.ToString() + "] null";
                    }
                    for (int i = 0; i < hole.Length; i++)
                    {
                        if (hole[i] == null)
                        {
                            return "hole[" + hi.ToString() + "][" + i.ToString() + "] null";
                        }
                        int next = (i + 1) % hole.Length;
                        if (hole[next] == null)
                        {
                            return "hole next null";
                        }
                        Edge nextByFace = face.GetNextEdge(hole[i]);
                        if (!object.ReferenceEquals(nextByFace, hole[next]))
                        {
                            return "hole GetNextEdge mismatch";
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                return "hole exception " + ex.GetType().Name;
            }
            try
            {
                foreach (Edge edge in face.Edges)
                {
                    // An edge listed on the face but holding it in neither face slot fails here,
                    // before any orientation test runs.
                    if (!object.ReferenceEquals(edge.PrimaryFace, face) && !object.ReferenceEquals(edge.SecondaryFace, face))
                    {
                        return "edge face membership mismatch";
                    }
                }
                foreach (Edge edge in face.Edges)
                {
                    RalveLin.Curve2D.ICurve2D pcurve = edge.Curve2D(face);
                    if (pcurve == null)
                    {
                        return "edge c2d null";
                    }
                    GeoPoint p;
                    GeoVector du;
                    GeoVector dv;
                    // DerivationAt gives the surface point and partial derivatives at the pcurve's
                    // start. Their cross product is the surface normal used as the third frame
                    // axis.
                    face.Surface.DerivationAt(pcurve.StartPoint, out p, out du, out dv);
                    GeoVector n = du ^ dv;
                    // A near-zero normal, as at a degenerate surface point, or a missing 3D curve
                    // skips the sign test for that edge instead of failing it.
                    if (n.Length > Precision.eps && edge.Curve3D != null)
                    {
                        int index = Array.IndexOf(outline, edge);
                        ModOp m = new ModOp(du, dv, n, p);
                        GeoVector d1 = m * new GeoVector(pcurve.StartDirection);
                        // On a non-forward edge, traversal on this face starts at the 3D curve's
                        // end, so the negated end direction is the direction to compare.
                        GeoVector dr = edge.Forward(face) ? edge.Curve3D.StartDirection : -edge.Curve3D.EndDirection;
                        // This sign test maps the pcurve start direction through the surface frame
                        // and compares it with the 3D edge direction on this face. A negative
                        // value reports that edge as facing the wrong way. The index is -1 for
                        // edges in holes.
                        double d = d1 * dr;
                        if (d < 0.0)
                        {
                            return "edge orientation negative index=" + index.ToString() + " d=" + d.ToString("G17");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                return "edge orientation exception " + ex.GetType().Name + ": " + ex.Message;
            }
            return "ok";
        }

        /// <summary>
        /// Stores a reversed clone of the edge's pcurve on the face with the forward flag inverted.
        /// Forward true becomes a reversed pcurve with false. Calling it twice restores both the
        /// original direction and the original flag. Returns false if the face is on neither side
        /// or anything throws.
        /// </summary>
        private static bool ReverseEdgePCurveOnFaceForIxviTo(Edge edge, RalveLin.GeoObject.Face face)
        {
            if (edge == null || face == null)
            {
                return false;
            }
            try
            {
                RalveLin.Curve2D.ICurve2D pcurve = edge.Curve2D(face)?.Clone();
                if (pcurve == null)
                {
                    return false;
                }
                pcurve.Reverse();
                bool forwardIndicator = !edge.Forward(face);
                if (object.ReferenceEquals(edge.PrimaryFace, face))
                {
                    edge.SetPrimary(face, pcurve, forwardIndicator);
                }
                else if (object.ReferenceEquals(edge.SecondaryFace, face))
                {
                    edge.SetSecondary(face, pcurve, forwardIndicator);
                }
                else
                {
                    return false;
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Handles a face whose stored outline is the exact reverse of the intended edge order by
        /// reversing every stored edge's pcurve on that face. Intended [a,b,c] with stored [c,b,a]
        /// reverses three pcurves. Stored [a,b,c] needs nothing. Stored [b,c,a], a rotation, is
        /// neither case and changes nothing. The return value counts reversals that succeeded.
        /// </summary>
        private static int AlignPCurvesToStoredFaceOutlineForIxviTo(RalveLin.GeoObject.Face face, IList<Edge> intendedOutline, bool trace, string label)
        {
            if (face == null || intendedOutline == null || intendedOutline.Count == 0)
            {
                return 0;
            }
            try
            {
                Edge[] stored = face.OutlineEdges;
                // A different edge count means the two lists cannot describe the same loop, so
                // nothing is touched.
                if (stored == null || stored.Length != intendedOutline.Count)
                {
                    return 0;
                }
                bool exactSameOrder = true;
                for (int i = 0; i < stored.Length; i++)
                {
                    if (!object.ReferenceEquals(stored[i], intendedOutline[i]))
                    {
                        exactSameOrder = false;
                        break;
                    }
                }
                if (exactSameOrder)
                {
                    return 0;
                }
                bool exactReverseOrder = true;
                int last = stored.Length - 1;
                for (int i = 0; i < stored.Length; i++)
                {
                    if (!object.ReferenceEquals(stored[i], intendedOutline[last - i]))
                    {
                        exactReverseOrder = false;
                        break;
                    }
                }
                // Only a full reversal is handled. Any other reordering is reported under trace
                // and left as is.
                if (!exactReverseOrder)
                {
                    if (trace)
                    {
                        try
                        {
                            Console.Error.WriteLine("[RoundEdges existing-chain] " + label + " stored outline differs from intended order but is not exact reverse");
                        }
                        catch
                        {
                        }
                    }
                    return 0;
                }
                int changed = 0;
                for (int i = 0; i < stored.Length; i++)
                {
                    if (ReverseEdgePCurveOnFaceForIxviTo(stored[i], face))
                    {
                        changed++;
                    }
                }
                if (trace)
                {
                    try
                    {
                        Console.Error.WriteLine("[RoundEdges existing-chain] " + label + " aligned pcurves to reversed stored outline count=" + changed.ToString());
                    }
                    catch
                    {
                    }
                }
                return changed;
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// Returns a clone of the section arc, oriented from CommonTangent to OtherTangent, but
        /// only when the arc is an Ellipse or an InterpolatedDualSurfaceCurve and both of its ends
        /// lie within tolerance of those points. A null section has no source and returns null.
        /// </summary>
        private static RalveLin.GeoObject.ICurve CloneExactAdaptiveSectionArcForIxviTo(IxviToAdaptiveFilletSection section, double tolerance)
        {
            RalveLin.GeoObject.ICurve source = section != null ? section.ArcCurve : null;
            bool isExactRailCurve = source is RalveLin.GeoObject.Ellipse || source is InterpolatedDualSurfaceCurve;
            if (!isExactRailCurve)
            {
                return null;
            }
            try
            {
                RalveLin.GeoObject.ICurve exact = source.Clone();
                if (exact == null)
                {
                    return null;
                }
                // The orientation is chosen by sum of endpoint distances, and a tie keeps the
                // stored direction.
                double sameDirection = (exact.StartPoint | section.CommonTangent) + (exact.EndPoint | section.OtherTangent);
                double reverseDirection = (exact.StartPoint | section.OtherTangent) + (exact.EndPoint | section.CommonTangent);
                if (reverseDirection < sameDirection)
                {
                    exact.Reverse();
                }
                // Acceptance uses the worse of the two endpoint errors. Errors of 0.001 and 0.003
                // with tolerance 0.002 give residual 0.003, so the arc is rejected. A NaN residual
                // is rejected as well.
                double residual = Math.Max(exact.StartPoint | section.CommonTangent, exact.EndPoint | section.OtherTangent);
                return double.IsFinite(residual) && residual <= tolerance ? exact : null;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Finds the uv curve for an exact 3D boundary curve on a face, in the parameter branch the
        /// face already uses. First it picks the face edge whose vertices best match the curve's
        /// ends. If that edge's own pcurve, oriented to the curve, fits within tolerance, it is
        /// reused. Otherwise the exact curve is projected, the better orientation is kept, and the
        /// result is shifted by whole periods to start in the existing pcurve's branch. reason is
        /// set on every null return.
        /// </summary>
        private static RalveLin.Curve2D.ICurve2D MakeExactBoundaryPCurveOnExistingBranchForIxviTo(RalveLin.GeoObject.Face face, RalveLin.GeoObject.ICurve exactCurve, double tolerance, out string reason)
        {
            reason = null;
            if (face?.Surface == null || exactCurve == null)
            {
                reason = "missing face, surface, or exact curve";
                return null;
            }
            try
            {
                Edge boundaryEdge = null;
                double bestResidual = double.MaxValue;
                Edge[] edges = face.AllEdges;
                for (int i = 0; i < edges.Length; i++)
                {
                    Edge candidate = edges[i];
                    if (candidate?.Vertex1 == null || candidate.Vertex2 == null)
                    {
                        continue;
                    }
                    // Each candidate is scored by the worse of its two vertex distances, taking
                    // the better of the two orientations. Distances of 0.1 and 0.0 score 0.1, so a
                    // single far vertex disqualifies an edge even when the other matches exactly.
                    double sameDirection = Math.Max(candidate.Vertex1.Position | exactCurve.StartPoint, candidate.Vertex2.Position | exactCurve.EndPoint);
                    double reverseDirection = Math.Max(candidate.Vertex1.Position | exactCurve.EndPoint, candidate.Vertex2.Position | exactCurve.StartPoint);
                    double candidateResidual = Math.Min(sameDirection, reverseDirection);
                    if (candidateResidual < bestResidual)
                    {
                        bestResidual = candidateResidual;
                        boundaryEdge = candidate;
                    }
                }
                if (boundaryEdge == null || bestResidual > tolerance)
                {
                    // Setting the environment variable to "1" dumps the expected endpoints and
                    // every face edge, to show why no edge matched.
                    if (Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_CHAIN") == "1")
                    {
                        Console.Error.WriteLine("[RoundEdges boundary] expected " + exactCurve.StartPoint.ToString() + " -> " + exactCurve.EndPoint.ToString());
                        foreach (Edge edge in edges)
                        {
                            Console.Error.WriteLine("[RoundEdges boundary] actual " + edge.Curve3D?.GetType().Name + " " + edge.Vertex1.Position.ToString() + " -> " + edge.Vertex2.Position.ToString() + " pc=" + edge.Curve2D(face).GetType().Name);
                        }
                    }
                    reason = "matching boundary edge not found residual=" + bestResidual.ToString("G17");
                    return null;
                }

                RalveLin.Curve2D.ICurve2D reusablePCurve = boundaryEdge.Curve2D(face)?.Clone();
                if (reusablePCurve != null)
                {
                    // The reused pcurve is oriented by evaluating the surface at its ends and
                    // comparing them with the exact curve's ends. The reversal acts on a clone, so
                    // the edge's stored pcurve is unchanged.
                    double sameDirectionResidual = (face.Surface.PointAt(reusablePCurve.StartPoint) | exactCurve.StartPoint) + (face.Surface.PointAt(reusablePCurve.EndPoint) | exactCurve.EndPoint);
                    double reverseDirectionResidual = (face.Surface.PointAt(reusablePCurve.StartPoint) | exactCurve.EndPoint) + (face.Surface.PointAt(reusablePCurve.EndPoint) | exactCurve.StartPoint);
                    if (reverseDirectionResidual < sameDirectionResidual)
                    {
                        reusablePCurve.Reverse();
                    }
                    double existingResidual = IxviToCurvePCurveResidual(exactCurve, reusablePCurve, face.Surface);
                    if (double.IsFinite(existingResidual) && existingResidual <= tolerance)
                    {
                        return reusablePCurve;
                    }
                    // A rejected existing pcurve is only traced. Control then falls through to
                    // projection.
                    IxviToTraceFillet("[BRepFillet] exact boundary existing pcurve rejected surface=" + face.Surface.GetType().Name + " pcurve=" + reusablePCurve.GetType().Name + " curve3d=" + exactCurve.GetType().Name + " residual=" + existingResidual.ToString("G17") + " tolerance=" + tolerance.ToString("G17"));
                }

                RalveLin.Curve2D.ICurve2D exactPCurve = face.Surface.GetProjectedCurve(exactCurve, tolerance);
                IxviToTraceFillet("[BRepFillet] exact boundary projected pcurve surface=" + face.Surface.GetType().Name + " pcurve=" + (exactPCurve?.GetType().Name ?? "null") + " curve3d=" + exactCurve.GetType().Name);
                if (exactPCurve == null)
                {
                    reason = "exact curve projection failed";
                    return null;
                }

                RalveLin.Curve2D.ICurve2D reversedPCurve = exactPCurve.Clone();
                if (reversedPCurve != null)
                {
                    reversedPCurve.Reverse();
                }
                // Both orientations of the projection are scored against the exact curve, and the
                // reversed one wins only when strictly better.
                double forwardResidual = IxviToCurvePCurveResidual(exactCurve, exactPCurve, face.Surface);
                double reverseResidual = IxviToCurvePCurveResidual(exactCurve, reversedPCurve, face.Surface);
                if (reverseResidual < forwardResidual)
                {
                    exactPCurve = reversedPCurve;
                }

                // Shifting by whole periods keeps the 3D image of the pcurve the same while moving
                // it next to the existing pcurve. With UPeriod 2π, an existing start u of 6.2 and
                // a projected start u of −0.05, the ratio 6.25/6.283 rounds to 1, so du becomes
                // 2π. A direction without a finite period larger than Precision.eps is never
                // shifted.
                if (reusablePCurve != null)
                {
                    double du = 0.0;
                    double dv = 0.0;
                    if (face.Surface.IsUPeriodic && double.IsFinite(face.Surface.UPeriod) && face.Surface.UPeriod > Precision.eps)
                    {
                        du = Math.Round((reusablePCurve.StartPoint.x - exactPCurve.StartPoint.x) / face.Surface.UPeriod) * face.Surface.UPeriod;
                    }
                    if (face.Surface.IsVPeriodic && double.IsFinite(face.Surface.VPeriod) && face.Surface.VPeriod > Precision.eps)
                    {
                        dv = Math.Round((reusablePCurve.StartPoint.y - exactPCurve.StartPoint.y) / face.Surface.VPeriod) * face.Surface.VPeriod;
                    }
                    if (du != 0.0 || dv != 0.0)
                    {
                        exactPCurve = exactPCurve.GetModified(ModOp2D.Translate(du, dv));
                    }
                }

                // The final check is made after any shift, so the returned pcurve is the one that
                // passed.
                double residual = IxviToCurvePCurveResidual(exactCurve, exactPCurve, face.Surface);
                if (!double.IsFinite(residual) || residual > tolerance)
                {
                    reason = "exact pcurve residual=" + residual.ToString("G17");
                    return null;
                }
                return exactPCurve;
            }
            catch (Exception ex)
            {
                reason = "exact pcurve construction failed " + ex.GetType().Name + ": " + ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Builds the exact-boundary pcurve and then hands it to IxviToSetBoundaryCurve, with this
        /// face as the only candidate. Success needs the boundary to land on this same face with a
        /// finite residual within tolerance. On the two later failures, boundaryEdge keeps whatever
        /// IxviToSetBoundaryCurve wrote, so callers should rely on it only when true is returned.
        /// </summary>
        private static bool PrepareExactBoundaryOnFaceForIxviTo(RalveLin.GeoObject.Face face, RalveLin.GeoObject.ICurve exactCurve, double tolerance, out Edge boundaryEdge, out string reason)
        {
            boundaryEdge = null;
            RalveLin.Curve2D.ICurve2D exactPCurve = MakeExactBoundaryPCurveOnExistingBranchForIxviTo(face, exactCurve, tolerance, out reason);
            if (exactPCurve == null)
            {
                return false;
            }
            RalveLin.GeoObject.Face assigned;
            double residual;
            if (!IxviToSetBoundaryCurve(new RalveLin.GeoObject.Face[] { face }, exactCurve, face.Surface, exactPCurve, tolerance, out boundaryEdge, out assigned, out residual, out reason))
            {
                return false;
            }
            if (!object.ReferenceEquals(assigned, face))
            {
                reason = "exact boundary was assigned to a different face";
                return false;
            }
            if (!double.IsFinite(residual) || residual > tolerance)
            {
                reason = "prepared exact boundary residual=" + residual.ToString("G17");
                return false;
            }
            return true;
        }
    }
}
