/*
 * Builds chamfered shells for a planar cap face when only part of its boundary loop is selected,
 * plus the planar-face, path, trimming and edge-repair helpers those builders use. Each of the
 * three TryChamfer builders checks the cap, its owning shell, the distances and the depth along
 * the inward direction. It then makes offset boundary curves or closed paths at the cap, at
 * secondaryDist and at a deeper level, and turns them into ruled faces or ruled solids. Finally it
 * adds a planar top face and sews everything into a new shell. Any failed step, including a thrown
 * exception, makes the builder return null rather than a partial shell.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Svg;
using RalveLin.GeoObject;
using RalveLin.Curve2D;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
    /// <summary>
    /// Accepts a trim of a top-loop segment only when both new endpoints lie on that segment: on
    /// its arc when the segment is an arc, otherwise on the finite line between its start and end
    /// points; a null segment is rejected.
    /// </summary>
    private static bool CanTrimUnselectedTopCurveForOpenPath29NoForcedTrimIxviTo(
            Plane plane,
            IxviToGeneralTangentSegment seg,
            GeoPoint newStart,
            GeoPoint newEnd)
    {
        if (seg == null)
            return false;

        if (seg.IsArc)
        {
            return PointOnArcForOpenPath29NoForcedTrimIxviTo(plane, seg, newStart) &&
                   PointOnArcForOpenPath29NoForcedTrimIxviTo(plane, seg, newEnd);
        }

        return PointOnLineSegmentForOpenPath29NoForcedTrimIxviTo(newStart, seg.StartPoint, seg.EndPoint) &&
               PointOnLineSegmentForOpenPath29NoForcedTrimIxviTo(newEnd, seg.StartPoint, seg.EndPoint);
    }

    /// <summary>
    /// Fallback face builder that replaces every curve of a closed planar path with straight
    /// chords, so the border is a polygon rather than the exact curves. An ellipse contributes 16
    /// chords and any other curve type one chord from start to end; for example a line, a quarter
    /// circle and a closing line give 1 + 16 + 1 chords.
    /// </summary>
    private static RalveLin.GeoObject.Face MakePlanarFaceFromPathApproxOrderedBorderForIxviTo(RalveLin.GeoObject.Path path)
    {
        if (path == null || !path.IsClosed)
            return null;

        try
        {
            RalveLin.GeoObject.ICurve[] curves = path.Curves;
            if (curves == null || curves.Length == 0)
                return null;

            Plane plane;
            if (!RalveLin.GeoObject.Curves.GetCommonPlane(curves, out plane))
                return null;

            List<GeoPoint> vertices = new List<GeoPoint>();

            for (int i = 0; i < curves.Length; i++)
            {
                RalveLin.GeoObject.ICurve curve = curves[i];
                if (curve == null)
                    return null;

                // Ellipses are sampled at 17 positions (0, 1/16, … , 1) so arcs keep their shape
                // roughly, while every other curve contributes only its two endpoints.
                int subdiv = 1;
                if (curve is RalveLin.GeoObject.Ellipse)
                    subdiv = 16;

                for (int j = 0; j <= subdiv; j++)
                {
                    // After the first curve, position 0 is skipped because it repeats the previous
                    // curve's end point in a connected path.
                    if (i > 0 && j == 0)
                        continue;

                    double pos = (double)j / (double)subdiv;
                    GeoPoint p = curve.PointAt(pos);

                    // Consecutive duplicates are dropped so no zero-length chord reaches the
                    // border.
                    if (vertices.Count == 0 || !SamePointForIxviToGeneral(vertices[vertices.Count - 1], p))
                        vertices.Add(p);
                }
            }

            // The path is closed, so the final sample usually equals the first one; removing it
            // stops the wrap-around chord below from having zero length.
            if (vertices.Count > 1 && SamePointForIxviToGeneral(vertices[0], vertices[vertices.Count - 1]))
                vertices.RemoveAt(vertices.Count - 1);

            // Fewer than three distinct points cannot enclose an area, so no face is attempted.
            if (vertices.Count < 3)
                return null;

            RalveLin.GeoObject.PlaneSurface surface = new RalveLin.GeoObject.PlaneSurface(plane);

            RalveLin.Curve2D.ICurve2D[] curves2D = new RalveLin.Curve2D.ICurve2D[vertices.Count];
            for (int i = 0; i < vertices.Count; i++)
            {
                GeoPoint2D p0 = surface.PositionOf(vertices[i]);
                // The modulo closes the polygon by joining the last vertex back to vertex 0.
                GeoPoint2D p1 = surface.PositionOf(vertices[(i + 1) % vertices.Count]);
                curves2D[i] = new RalveLin.Curve2D.Line2D(p0, p1);
            }

            RalveLin.GeoObject.Face face = null;

            try
            {
                RalveLin.Shapes.Border border = new RalveLin.Shapes.Border(curves2D);
                face = RalveLin.GeoObject.Face.MakeFace(
                    surface,
                    new RalveLin.Shapes.SimpleShape(border));
            }
            catch
            {
                face = null;
            }

            // If the plain Border constructor throws or MakeFace returns null, the same chords are
            // retried with Border.FromOrientedList.
            if (face == null)
            {
                RalveLin.Shapes.Border border = RalveLin.Shapes.Border.FromOrientedList(curves2D);
                face = RalveLin.GeoObject.Face.MakeFace(
                    surface,
                    new RalveLin.Shapes.SimpleShape(border));
            }

            return face;
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// Exact face builder: each 3D curve is projected onto the common plane and used unchanged as a
    /// border segment, so arcs stay arcs. The result is accepted only if it passes
    /// CheckConsistency, either as built or after reversing its orientation; otherwise null is
    /// returned.
    /// </summary>
    private static RalveLin.GeoObject.Face MakePlanarFaceFromPathExactOrderedBorderForIxviTo(RalveLin.GeoObject.Path path)
    {
        if (path == null || !path.IsClosed)
            return null;

        try
        {
            RalveLin.GeoObject.ICurve[] curves = path.Curves;
            if (curves == null || curves.Length == 0)
                return null;

            Plane plane;
            if (!RalveLin.GeoObject.Curves.GetCommonPlane(curves, out plane))
                return null;

            RalveLin.GeoObject.PlaneSurface surface = new RalveLin.GeoObject.PlaneSurface(plane);

            // Preserve ICurve -> ICurve2D order. Do not reconstruct orientation from 2D points.
            RalveLin.Curve2D.ICurve2D[] curves2D = new RalveLin.Curve2D.ICurve2D[curves.Length];
            for (int i = 0; i < curves.Length; i++)
            {
                if (curves[i] == null)
                    return null;

                curves2D[i] = curves[i].GetProjectedCurve(plane);
                if (curves2D[i] == null)
                    return null;
            }

            RalveLin.GeoObject.Face face = null;

            try
            {
                RalveLin.Shapes.Border border = new RalveLin.Shapes.Border(curves2D, true, false);
                face = RalveLin.GeoObject.Face.MakeFace(
                    surface.Clone(),
                    new RalveLin.Shapes.SimpleShape(border));
            }
            catch
            {
                face = null;
            }

            if (face == null)
            {
                try
                {
                    RalveLin.Shapes.Border border = RalveLin.Shapes.Border.FromOrientedList(curves2D);
                    face = RalveLin.GeoObject.Face.MakeFace(
                        surface.Clone(),
                        new RalveLin.Shapes.SimpleShape(border));
                }
                catch
                {
                    face = null;
                }
            }

            // An inconsistent face is given one chance with reversed orientation; if that also
            // fails, the face is discarded instead of returned.
            if (face != null && !face.CheckConsistency())
            {
                face.ReverseOrientation();
                if (!face.CheckConsistency())
                    return null;
            }

            return face;
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// Returns a clone of the generated curve cut down to the piece between two points on it; the
    /// source curve is never modified. The points are converted to curve positions, and the request
    /// is rejected when either position is not finite or when the end position is not strictly
    /// after the start position by more than eps, which also rejects reversed point pairs.
    /// </summary>
    private static IxviToGeneratedCurve TrimGeneratedCurveForOpenPathIxviTo(
            IxviToGeneratedCurve source,
            GeoPoint startPoint,
            GeoPoint endPoint)
    {
        if (source == null || source.Curve == null)
            return null;

        try
        {
            RalveLin.GeoObject.ICurve clone = source.Curve.Clone();

            double pStart = clone.PositionOf(startPoint, 0.0);
            double pEnd = clone.PositionOf(endPoint, 1.0);

            if (double.IsNaN(pStart) || double.IsInfinity(pStart) ||
                double.IsNaN(pEnd) || double.IsInfinity(pEnd) ||
                pEnd <= pStart + Precision.eps)
            {
                return null;
            }

            clone.Trim(pStart, pEnd);
            // After Trim the endpoints are set to the requested points, so the caller's join point
            // is reproduced exactly even if the parameter round trip drifted slightly.
            clone.StartPoint = startPoint;
            clone.EndPoint = endPoint;

            IxviToGeneratedCurve result = new IxviToGeneratedCurve();
            result.Curve = clone;
            result.StartPoint = startPoint;
            result.EndPoint = endPoint;
            return result;
        }
        catch
        {
            return null;
        }
    }

    /// <summary>
    /// Wherever a selected boundary segment meets an unselected one, the two neighbouring top
    /// curves are cut back to their common intersection so the chamfered and unchamfered parts of
    /// the top outline join. fullLoop and topCurves must match index for index, and true is
    /// returned only if at least one transition was trimmed. Example: with four segments and
    /// segments 0 and 1 selected, the pairs (1,2) and (3,0) are transitions and trimCount ends at
    /// 2.
    /// </summary>
    private static bool TrimTopCurvesAtSelectionTransitionsForOpenPathIxviTo(Plane topPlane,
            List<IxviToGeneralTangentSegment> fullLoop,
            HashSet<Edge> selectedSet,
            List<IxviToGeneratedCurve> topCurves)
    {
        if (fullLoop == null || selectedSet == null || topCurves == null)
            return false;

        if (fullLoop.Count != topCurves.Count)
            return false;

        int trimCount = 0;

        for (int i = 0; i < fullLoop.Count; i++)
        {
            // The modulo makes the last segment's neighbour segment 0, so the transition across
            // the loop's seam is handled as well.
            int j = (i + 1) % fullLoop.Count;

            bool selI = selectedSet.Contains(fullLoop[i].Edge);
            bool selJ = selectedSet.Contains(fullLoop[j].Edge);

            // Pairs that are both selected or both unselected are left alone; their generated
            // curves have to meet by construction.
            if (selI == selJ)
                continue;

            IxviToGeneratedCurve ci = topCurves[i];
            IxviToGeneratedCurve cj = topCurves[j];

            if (ci == null || ci.Curve == null || cj == null || cj.Curve == null)
                return false;

            // Intersect the already generated top curves directly.
            // No synthetic trim line and no forced smoothing overshoot.
            RalveLin.Curve2D.ICurve2D ci2D = ci.Curve.GetProjectedCurve(topPlane);
            RalveLin.Curve2D.ICurve2D cj2D = cj.Curve.GetProjectedCurve(topPlane);

            if (ci2D == null || cj2D == null)
                return false;

            RalveLin.Curve2D.GeoPoint2DWithParameter[] isects = ci2D.Intersect(cj2D);
            if (isects == null || isects.Length == 0)
                return false;

            // Several intersections can exist (for example a line crossing an arc twice). The
            // chosen one minimises the summed distance to the current end of curve i and the
            // current start of curve j. For instance, a point 0.2 from one end and 0.3 from the
            // other costs 0.5 and beats a point costing 4.0.
            GeoPoint2D prefEnd = ci2D.EndPoint;
            GeoPoint2D prefStart = cj2D.StartPoint;

            int bestIdx = -1;
            double bestCost = double.MaxValue;

            for (int a = 0; a < isects.Length; a++)
            {
                GeoPoint2D p = isects[a].p;

                double cost = (p - prefEnd).Length + (p - prefStart).Length;
                if (double.IsNaN(cost) || double.IsInfinity(cost))
                    continue;

                if (cost < bestCost)
                {
                    bestCost = cost;
                    bestIdx = a;
                }
            }

            if (bestIdx < 0)
                return false;

            GeoPoint2D plus = isects[bestIdx].p;
            GeoPoint joinPoint = topPlane.ToGlobal(plus);

            // Curve i keeps its start and now ends at the join, and curve j now starts at the
            // join. Both must trim successfully, or the whole operation fails without writing back
            // either curve.
            IxviToGeneratedCurve trimmedI =
                TrimGeneratedCurveForOpenPathIxviTo(ci, ci.StartPoint, joinPoint);

            IxviToGeneratedCurve trimmedJ =
                TrimGeneratedCurveForOpenPathIxviTo(cj, joinPoint, cj.EndPoint);

            if (trimmedI == null || trimmedJ == null)
                return false;

            // Writing back in place means a later transition pair that shares segment j works on
            // the already trimmed curve; with wrap-around, segment 0 may be trimmed at its start
            // here and again at its end later.
            topCurves[i] = trimmedI;
            topCurves[j] = trimmedJ;
            trimCount++;
        }

        return trimCount > 0;
    }

    /// <summary>
    /// Builds a path from the generated curves in list order. With addConnectors set, a straight
    /// line is inserted wherever one curve's end does not meet the next curve's start, including
    /// the gap from the last curve back to the first, which forces closure. Without connectors,
    /// gaps are left as they are, and the caller checks whether the result closes.
    /// </summary>
    private static RalveLin.GeoObject.Path MakePathFromGeneratedCurvesForOpenPathIxviTo(
            List<IxviToGeneratedCurve> curves,
            bool addConnectors)
    {
        if (curves == null || curves.Count == 0)
            return null;

        List<RalveLin.GeoObject.ICurve> result = new List<RalveLin.GeoObject.ICurve>();
        IxviToGeneratedCurve prev = null;
        IxviToGeneratedCurve first = null;

        for (int i = 0; i < curves.Count; i++)
        {
            IxviToGeneratedCurve gc = curves[i];
            if (gc == null || gc.Curve == null)
                return null;

            if (prev != null && addConnectors)
            {
                if (!SamePointForIxviToGeneral(prev.EndPoint, gc.StartPoint))
                {
                    result.Add(
                        (RalveLin.GeoObject.ICurve)
                        RalveLin.GeoObject.Line.TwoPoints(prev.EndPoint, gc.StartPoint));
                }
            }

            result.Add(gc.Curve);

            if (first == null)
                first = gc;

            prev = gc;
        }

        if (prev != null && first != null && addConnectors)
        {
            if (!SamePointForIxviToGeneral(prev.EndPoint, first.StartPoint))
            {
                result.Add(
                    (RalveLin.GeoObject.ICurve)
                    RalveLin.GeoObject.Line.TwoPoints(prev.EndPoint, first.StartPoint));
            }
        }

        RalveLin.GeoObject.Path path = RalveLin.GeoObject.Path.Construct();
        path.Set(result.ToArray());
        return path;
    }

    /// <summary>
    /// Succeeds only when exactly one segment of the loop is unselected. The path is then built
    /// from the remaining segments, starting right after the gap. For example, with four segments
    /// and segment 2 unselected, the order is 3, 0, 1. The result must form a valid open path; a
    /// closed one is refused.
    /// </summary>
    private static bool TryMakeSelectedOpenPathFromBoundaryLoopForIxviTo(Plane plane,
            List<IxviToGeneralTangentSegment> fullLoop,
            HashSet<Edge> selectedSet,
            out RalveLin.GeoObject.Path selectedPath)
    {
        selectedPath = null;

        if (fullLoop == null || selectedSet == null || fullLoop.Count < 3)
            return false;

        int unselectedIndex = -1;
        int unselectedCount = 0;

        for (int i = 0; i < fullLoop.Count; i++)
        {
            IxviToGeneralTangentSegment seg = fullLoop[i];
            if (seg == null)
                return false;

            if (!selectedSet.Contains(seg.Edge))
            {
                unselectedIndex = i;
                unselectedCount++;
            }
        }

        // We only reconstruct an open top path when exactly one boundary segment is missing.
        if (unselectedCount != 1)
            return false;

        List<RalveLin.GeoObject.ICurve> curves = new List<RalveLin.GeoObject.ICurve>();

        // Start immediately after the unselected segment and walk the rest of the loop.
        for (int step = 1; step < fullLoop.Count; step++)
        {
            int i = (unselectedIndex + step) % fullLoop.Count;
            IxviToGeneralTangentSegment seg = fullLoop[i];

            // After the count check every other segment is selected, so this guard only fires if
            // the set changes while the walk runs.
            if (!selectedSet.Contains(seg.Edge))
                return false;

            IxviToGeneratedCurve g = MakeTrimmedGeneratedCurveForIxviTo(plane, seg, seg.StartPoint, seg.EndPoint);
            if (g == null || g.Curve == null)
                return false;

            curves.Add(g.Curve);
        }

        RalveLin.GeoObject.Path path = RalveLin.GeoObject.Path.Construct();
        if (!path.Set(curves.ToArray()))
            return false;

        if (path.IsClosed)
            return false;

        selectedPath = path;
        return true;
    }

    /// <summary>
    /// Measures how deep the side faces below the cap boundary reach along the inward direction,
    /// succeeding only when the side band is uniform everywhere. Each boundary edge must lead to
    /// its own four-edge side face. That face must be a plane containing the inward direction (for
    /// a line) or a cylinder whose axis follows inward (for a circle). It must also have one bottom
    /// edge that is the top edge shifted by the same depth, and two end lines of that length along
    /// inward.
    /// </summary>
    private static bool TryGetOpenChamferSideBandDepthForIxviTo(RalveLin.GeoObject.Face cap,
            List<IxviToGeneralTangentSegment> boundary,
            Plane capPlane,
            GeoVector inward,
            out double depth)
    {
        depth = 0.0;

        if (cap == null || boundary == null || boundary.Count == 0 || inward.IsNullVector())
            return false;

        // inward is normalised so that the dot products below are true distances from the cap
        // plane.
        inward.Norm();

        double eps = Precision.eps;
        HashSet<RalveLin.GeoObject.Face> usedSideFaces = new HashSet<RalveLin.GeoObject.Face>();

        foreach (IxviToGeneralTangentSegment test in boundary)
        {
            Edge topEdge = test == null ? null : test.Edge;
            RalveLin.GeoObject.Face side = topEdge == null ? null : topEdge.OtherFace(cap);
            // usedSideFaces.Add returns false for a face already seen, so two boundary segments
            // sharing one side face also reject the band.
            if (side == null || !usedSideFaces.Add(side) || side.AllEdges.Length != 4)
                return false;

            if (topEdge.Curve3D is RalveLin.GeoObject.Line)
            {
                RalveLin.GeoObject.PlaneSurface planeSide = side.Surface as RalveLin.GeoObject.PlaneSurface;
                // A planar side whose normal is perpendicular to inward contains the inward
                // direction, meaning the wall drops straight down from the cap edge.
                if (planeSide == null || Math.Abs(planeSide.Normal * inward) > Precision.epsa)
                    return false;
            }
            else if (topEdge.Curve3D is RalveLin.GeoObject.Ellipse circularTop && circularTop.IsCircle)
            {
                RalveLin.GeoObject.CylindricalSurface cyl = side.Surface as RalveLin.GeoObject.CylindricalSurface;
                if (cyl == null || !Precision.SameDirection(cyl.Axis, inward, false))
                    return false;
            }
            else
            {
                return false;
            }

            Edge bottomEdge = null;
            double segmentDepth = 0.0;
            foreach (Edge candidate in side.AllEdges)
            {
                if (candidate == topEdge || candidate.Curve3D == null)
                    continue;

                if (topEdge.Curve3D is RalveLin.GeoObject.Line && !(candidate.Curve3D is RalveLin.GeoObject.Line))
                    continue;

                if (topEdge.Curve3D is RalveLin.GeoObject.Ellipse &&
                    !(candidate.Curve3D is RalveLin.GeoObject.Ellipse bottomCircle && bottomCircle.IsCircle))
                    continue;

                // h0 and h1 are the depths of the candidate's endpoints below the cap plane.
                // Example: cap at z = 10 with inward (0,0,-1), and a candidate edge at z = 4,
                // gives h0 = h1 = 6. A candidate at the cap level, or one that is tilted, is
                // skipped.
                double h0 = Dot(candidate.Curve3D.StartPoint - capPlane.Location, inward);
                double h1 = Dot(candidate.Curve3D.EndPoint - capPlane.Location, inward);
                if (h0 <= eps || Math.Abs(h0 - h1) > eps)
                    continue;

                // The candidate runs reversed when its end point is closer than its start point to
                // the shifted start of the top edge. Sampling then walks the candidate backwards
                // so the matched points correspond.
                bool reversed = (candidate.Curve3D.EndPoint | (topEdge.Curve3D.StartPoint + h0 * inward)) <
                                (candidate.Curve3D.StartPoint | (topEdge.Curve3D.StartPoint + h0 * inward));
                bool sample = true;
                // Five samples along the edge must all match within eps. This rejects a bottom
                // edge whose endpoints line up but whose shape differs, such as an arc of another
                // radius.
                double[] sampleParams = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
                for (int i = 0; i < sampleParams.Length; i++)
                {
                    GeoPoint pTop = topEdge.Curve3D.PointAt(sampleParams[i]) + h0 * inward;
                    GeoPoint pBottom = candidate.Curve3D.PointAt(reversed ? 1.0 - sampleParams[i] : sampleParams[i]);
                    if ((pTop | pBottom) > eps)
                    {
                        sample = false;
                        break;
                    }
                }

                if (!sample)
                    continue;

                // A second matching candidate makes the bottom edge ambiguous, so the band is
                // rejected rather than picking one.
                if (bottomEdge != null)
                    return false;
                bottomEdge = candidate;
                segmentDepth = h0;
            }

            // Every side face must report the same depth as those already checked, within eps;
            // depth stays 0 until the first segment sets it.
            if (bottomEdge == null || (depth > 0.0 && Math.Abs(depth - segmentDepth) > eps))
                return false;

            // The two remaining edges close the quad, and each must be a straight line along
            // inward whose length equals the band depth.
            foreach (Edge endEdge in side.AllEdges)
            {
                if (endEdge == topEdge || endEdge == bottomEdge)
                    continue;

                RalveLin.GeoObject.Line endLine = endEdge.Curve3D as RalveLin.GeoObject.Line;
                if (endLine == null ||
                    !Precision.SameDirection(endLine.EndPoint - endLine.StartPoint, inward, false) ||
                    Math.Abs(endLine.Length - segmentDepth) > eps)
                {
                    return false;
                }
            }

            depth = segmentDepth;
        }

        return depth > eps;
    }

    /// <summary>
    /// Chamfer variant that keeps the original side faces and replaces only the cap, using the
    /// measured side band instead of a ruled solid. For each boundary segment it makes a curve at
    /// the band bottom, a curve at secondaryDist and a top curve on the cap plane. Only selected
    /// segments are offset by primaryDist. The top curves are trimmed at the selection transitions,
    /// and two ruled faces per segment link the three levels.
    /// </summary>
    private static RalveLin.GeoObject.Shell TryChamferGeneralOpenTangentPrismTopChainPreserveFaces(RalveLin.GeoObject.Face primaryFace,
            Edge[] edges,
            double primaryDist,
            double secondaryDist)
    {
        // At least two edges are required, and a selection covering the whole loop is rejected
        // further down, so the chain is always open.
        if (primaryFace == null || edges == null || edges.Length <= 1)
            return null;

        if (primaryDist <= 0 || secondaryDist <= 0)
            return null;

        RalveLin.GeoObject.Shell shell = primaryFace.Owner as RalveLin.GeoObject.Shell;
        if (shell == null)
            return null;

        Plane plane;
        if (!TryGetPlane(primaryFace, out plane))
            return null;

        List<IxviToGeneralTangentSegment> boundary;
        HashSet<Edge> selectedSet;
        if (!TryOrderFaceBoundaryLoopContainingEdgesForIxviTo(primaryFace, edges, out boundary, out selectedSet))
            return null;

        if (selectedSet.Count >= boundary.Count)
            return null;

        // Every boundary edge ends up in this set, selected or not, so the helper below receives
        // the complete loop.
        HashSet<Edge> selectedSegmentEdgeSet = new HashSet<Edge>();
        for (int i = 0; i < boundary.Count; i++)
        {
            if (boundary[i] != null && boundary[i].Edge != null)
                selectedSegmentEdgeSet.Add(boundary[i].Edge);
        }

        // The sign of the loop's area on the cap plane gives its winding. Offsets use that winding
        // together with faceCenter to decide which side of each segment is inside the cap.
        double loopArea = SignedAreaOnPlaneForIxviToGeneral(plane, boundary);
        if (Math.Abs(loopArea) <= Precision.eps)
            return null;

        bool counterclockwise = loopArea > 0.0;

        GeoVector inward;
        if (!TryGetPrimaryFaceInward(primaryFace, shell, out inward))
            return null;

        GeoPoint faceCenter = CenterOfFaceVertices(primaryFace);

        double sideDepth;
        if (!TryGetOpenChamferSideBandDepthForIxviTo(primaryFace, boundary, plane, inward, out sideDepth))
            return null;
        // The secondary level must lie strictly above the bottom of the side band; otherwise the
        // lower ruled face would have zero or negative height.
        if (sideDepth <= secondaryDist + Precision.eps)
            return null;

        List<RalveLin.GeoObject.Face> result = new List<RalveLin.GeoObject.Face>();

        // Keep every original face except the source cap.
        AddOriginalFacesExceptOpenChamferForIxviTo(result,
                shell,
                primaryFace,
                plane,
                selectedSegmentEdgeSet);

        List<IxviToGeneratedCurve> sideBandCurves1 = new List<IxviToGeneratedCurve>();
        List<IxviToGeneratedCurve> sideBandCurves2 = new List<IxviToGeneratedCurve>();
        List<IxviToGeneratedCurve> finalTopCurves = new List<IxviToGeneratedCurve>();

        for (int i = 0; i < boundary.Count; i++)
        {
            IxviToGeneralTangentSegment seg = boundary[i];
            bool isSelected = selectedSet.Contains(seg.Edge);

            IxviToGeneratedCurve sideFirstBoundaryCurve =
                MakeGeneratedSegmentForIxviTo(plane, seg, sideDepth * inward, 0.0, counterclockwise, faceCenter);

            IxviToGeneratedCurve sideSecondBoundaryCurve =
                MakeGeneratedSegmentForIxviTo(plane, seg, secondaryDist * inward, 0.0, counterclockwise, faceCenter);

            // Only selected segments move inward by primaryDist on the cap plane; unselected top
            // curves stay on the original boundary.
            IxviToGeneratedCurve finalTopCurve =
                MakeGeneratedSegmentForIxviTo(plane, seg, GeoVector.NullVector, isSelected ? primaryDist : 0, counterclockwise, faceCenter);

            if (sideFirstBoundaryCurve == null ||
                sideSecondBoundaryCurve == null ||
                finalTopCurve == null)
            {
                return null;
            }

            sideBandCurves1.Add(sideFirstBoundaryCurve);
            sideBandCurves2.Add(sideSecondBoundaryCurve);
            finalTopCurves.Add(finalTopCurve);
        }

        // A false result, which includes having no transition to trim, aborts the chamfer, because
        // the untrimmed top curves would overlap or leave gaps where the offsets change.
        if (!TrimTopCurvesAtSelectionTransitionsForOpenPathIxviTo(
                plane,
                boundary,
                selectedSet,
                finalTopCurves))
        {
            return null;
        }

        for (int i = 0; i < boundary.Count; i++)
        {
            // For each segment, the first ruled face spans from the band bottom up to the
            // secondary level, and the second spans from that level to the new top curve.
            if (!AddRuledFaceBetweenCurvesForIxviTo(result, sideBandCurves1[i].Curve, sideBandCurves2[i].Curve))
                return null;
            if (!AddRuledFaceBetweenCurvesForIxviTo(result, sideBandCurves2[i].Curve, finalTopCurves[i].Curve))
                return null;
        }

        // No connector lines are added, so the top outline closes only if the trimming above made
        // every neighbouring pair meet.
        RalveLin.GeoObject.Path finalTopPath = MakePathFromGeneratedCurvesForOpenPathIxviTo(finalTopCurves, false);
        if (finalTopPath == null || !finalTopPath.IsClosed)
            return null;

        // The exact-curve face builder is tried first; the chord-approximated builder is used only
        // if it returns null.
        RalveLin.GeoObject.Face finalTopFace = MakePlanarFaceFromPathForIxviTo(finalTopPath);
        if (finalTopFace == null)
            finalTopFace = MakePlanarFaceFromPathApproxOrderedBorderForIxviTo(finalTopPath);
        if (finalTopFace == null)
            return null;
        result.Add(finalTopFace);

        try
        {
            RalveLin.GeoObject.Shell testShell = SewChamferFacesForIxviTo(result, "IxviTo OpenPath Preserve", false);
            if (testShell == null)
                return null;

            return testShell;
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// Chamfer variant that rebuilds the wall below the cap instead of reusing side faces. A ruled
    /// solid is made between a boundary path at the shell's depth under the face centre and a path
    /// at secondaryDist. Its faces on the secondaryDist plane are dropped, and band faces connect
    /// that level to a top outline in which only selected segments are offset by primaryDist.
    /// </summary>
    private static RalveLin.GeoObject.Shell TryChamferGeneralOpenTangentPrismTopChain(
            RalveLin.GeoObject.Face primaryFace,
            Edge[] edges,
            double primaryDist,
            double secondaryDist)
    {
        if (primaryFace == null || edges == null || edges.Length <= 1)
            return null;

        if (primaryDist <= 0 || secondaryDist <= 0)
            return null;

        RalveLin.GeoObject.Shell shell = primaryFace.Owner as RalveLin.GeoObject.Shell;
        if (shell == null)
            return null;

        Plane plane;
        if (!TryGetPlane(primaryFace, out plane))
            return null;

        List<IxviToGeneralTangentSegment> boundary;
        HashSet<Edge> selectedSet;
        if (!TryOrderFaceBoundaryLoopContainingEdgesForIxviTo(primaryFace, edges, out boundary, out selectedSet))
            return null;

        if (selectedSet.Count >= boundary.Count)
            return null;

        double loopArea = SignedAreaOnPlaneForIxviToGeneral(plane, boundary);
        if (Math.Abs(loopArea) <= Precision.eps)
            return null;
        bool counterclockwise = loopArea > 0.0;

        GeoVector inward;
        if (!TryGetPrimaryFaceInward(primaryFace, shell, out inward))
            return null;

        GeoPoint faceCenter = CenterOfFaceVertices(primaryFace);

        double capDepth;
        // capDepth is the shell's thickness along inward, starting at the face centre; the
        // secondary level must lie above it or the ruled solid would collapse or invert.
        if (!TryGetShellDepthAlongDirection(shell, faceCenter, inward, out capDepth))
            return null;

        if (capDepth <= secondaryDist + Precision.eps)
            return null;

        // The two mixed paths below are built with the flag set to true and this one with false;
        // all three must come back closed before any solid is built.
        RalveLin.GeoObject.Path capBoundaryPath = MakeOpenChamferMixedBoundaryPathForIxviTo(plane,
            boundary,
            selectedSet,
            capDepth * inward,
            0.0,
            counterclockwise,
            false,
            faceCenter);

        RalveLin.GeoObject.Path bottomPath = MakeOpenChamferMixedBoundaryPathForIxviTo(plane,
            boundary,
            selectedSet,
            secondaryDist * inward,
            0.0,
            counterclockwise,
            true,
            faceCenter);

        RalveLin.GeoObject.Path topPath = MakeOpenChamferMixedBoundaryPathForIxviTo(plane,
            boundary,
            selectedSet,
            GeoVector.NullVector,
            primaryDist,
            counterclockwise,
            true,
            faceCenter);

        if (capBoundaryPath == null || bottomPath == null || topPath == null)
            return null;
        if (!capBoundaryPath.IsClosed || !bottomPath.IsClosed || !topPath.IsClosed)
            return null;

        try
        {
            RalveLin.GeoObject.Solid totalSolid = RalveLin.GeoObject.Make3D.MakeRuledSolid(capBoundaryPath, bottomPath, null);
            if (totalSolid == null)
                return null;

            // This plane lies at secondaryDist along inward from the cap plane, the level where
            // the ruled solid meets the band faces.
            Plane bottomPlane = new Plane(plane.Location + secondaryDist * inward, plane.DirectionX, plane.DirectionY);

            List<RalveLin.GeoObject.Face> result = new List<RalveLin.GeoObject.Face>();

            // The faces of the ruled solid on the secondary plane are left out, so the solid stays
            // open there and the band faces added next close that level.
            AddFacesExceptPlane(result, totalSolid, bottomPlane);

            if (!AddOpenPathBandFacesForIxviTo(result,
                    plane,
                    boundary,
                    selectedSet,
                    inward,
                    primaryDist,
                    secondaryDist,
                    counterclockwise,
                    faceCenter))
            {
                return null;
            }

            RalveLin.GeoObject.Face topFace = MakePlanarFaceFromPathForIxviTo(topPath);
            if (topFace == null)
                return null;
            result.Add(topFace);

            // At least one face per boundary segment plus two more is required; fewer means part
            // of the wall or band is missing.
            if (result.Count < boundary.Count + 2)
                return null;

            RalveLin.GeoObject.Shell testShell = SewChamferFacesForIxviTo(result, "IxviTo OpenPath", false);
            if (testShell == null)
                return null;

            return testShell;
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// Chamfer for a cap shaped like a capsule with two possibly different end radii.
    /// TryAnalyzeCapsuleTopChain supplies the centres, radii, axis and plane. Both radii shrink by
    /// primaryDist for the top outline. Two stacked ruled solids (depth to secondary, secondary to
    /// top) are joined by dropping their faces on the secondary plane.
    /// </summary>
    private static RalveLin.GeoObject.Shell TryChamferCapsulePrismTopChain(
            RalveLin.GeoObject.Face primaryFace,
            Edge[] edges,
            double primaryDist,
            double secondaryDist)
    {
        // More than two edges are required here, unlike the general variants, which accept two.
        if (primaryFace == null || edges == null || edges.Length <= 2)
            return null;

        if (primaryDist <= 0 || secondaryDist <= 0)
            return null;

        RalveLin.GeoObject.Shell shell = primaryFace.Owner as RalveLin.GeoObject.Shell;
        if (shell == null)
            return null;

        GeoPoint upperCenter;
        GeoPoint lowerCenter;
        double upperRadius;
        double lowerRadius;
        GeoVector axis;
        GeoVector radial;
        Plane topPlane;

        if (!TryAnalyzeCapsuleTopChain(primaryFace, edges, out upperCenter, out lowerCenter, out upperRadius, out lowerRadius, out axis, out radial, out topPlane))
            return null;

        double materialRadius = Math.Min(upperRadius, lowerRadius);
        double capRadius = materialRadius - primaryDist;
        // The smallest allowed shrunken radius is at least 5% of the smaller original radius.
        // Example: radii 10 and 6 with primaryDist 2 give materialRadius 6, a floor of 0.3 unless
        // the eps-based term is larger, and top radii 8 and 4, which pass.
        double minRadius = Math.Max(Precision.eps * 10000.0, materialRadius * 0.05);

        if (capRadius <= minRadius)
            return null;

        GeoVector inward;
        if (!TryGetPrimaryFaceInward(primaryFace, shell, out inward))
            return null;

        GeoPoint faceCenter = CenterOfFaceVertices(primaryFace);
        double capDepth;
        if (!TryGetShellDepthAlongDirection(shell, faceCenter, inward, out capDepth))
            return null;

        if (capDepth <= secondaryDist + Precision.eps)
            return null;

        double topUpperRadius = upperRadius - primaryDist;
        double topLowerRadius = lowerRadius - primaryDist;
        if (topUpperRadius <= minRadius || topLowerRadius <= minRadius)
            return null;

        RalveLin.GeoObject.Path capBoundaryPath = MakeTwoRadiusCapsulePath(
            upperCenter, lowerCenter, upperRadius, lowerRadius, axis, radial, capDepth * inward);

        RalveLin.GeoObject.Path bottomPath = MakeTwoRadiusCapsulePath(
            upperCenter, lowerCenter, upperRadius, lowerRadius, axis, radial, secondaryDist * inward);

        RalveLin.GeoObject.Path topPath = MakeTwoRadiusCapsulePath(
            upperCenter, lowerCenter, topUpperRadius, topLowerRadius, axis, radial, GeoVector.NullVector);

        if (capBoundaryPath == null || bottomPath == null || topPath == null)
            return null;

        if (!capBoundaryPath.IsClosed || !bottomPath.IsClosed || !topPath.IsClosed)
            return null;

        try
        {
            RalveLin.GeoObject.Solid totalSolid = RalveLin.GeoObject.Make3D.MakeRuledSolid(capBoundaryPath, bottomPath, null);
            RalveLin.GeoObject.Solid topSolid = RalveLin.GeoObject.Make3D.MakeRuledSolid(bottomPath, topPath, null);
            if (totalSolid == null || topSolid == null)
                return null;

            Plane bottomPlane = new Plane(topPlane.Location + secondaryDist * inward, topPlane.DirectionX, topPlane.DirectionY);

            List<RalveLin.GeoObject.Face> result = new List<RalveLin.GeoObject.Face>();

            AddFacesExceptPlane(result, totalSolid, bottomPlane);
            // Both solids lose their faces on the shared secondary plane, so the lower solid's
            // walls meet the upper solid's walls directly along that outline.
            AddFacesExceptPlane(result, topSolid, bottomPlane);

            // Fewer than six faces from the two ruled solids means the capsule walls or the top
            // face did not come out as expected.
            if (result.Count < 6)
                return null;

            RalveLin.GeoObject.Shell testShell = SewChamferFacesForIxviTo(result, "IxviTo CapsuleTop", false);
            if (testShell == null)
                return null;

            return testShell;
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// Two curves match when their endpoints coincide in either direction. Each direction takes the
    /// larger of its two endpoint distances, and the better direction must be within tolerance.
    /// Example: start-start 0.5 and end-end 0.4 give 0.5 forward, while start-end 0.01 and
    /// end-start 0.02 give 0.02 reverse, so the curves match if the tolerance is at least 0.02.
    /// </summary>
    private static bool SameUnorderedEndpoints(RalveLin.GeoObject.ICurve first, RalveLin.GeoObject.ICurve second, double tolerance)
    {
        if (first == null || second == null)
            return false;

        double forward = Math.Max(first.StartPoint | second.StartPoint, first.EndPoint | second.EndPoint);
        double reverse = Math.Max(first.StartPoint | second.EndPoint, first.EndPoint | second.StartPoint);
        return Math.Min(forward, reverse) <= tolerance;
    }

    /// <summary>
    /// Finds the face edge whose endpoints match the given boundary curve in either direction. It
    /// returns a clone of that edge's curve, turned to start where the boundary curve starts, and
    /// reports the face on the other side. If no edge matches, it returns a plain clone of the
    /// boundary curve and leaves adjacentFace null.
    /// </summary>
    private static RalveLin.GeoObject.ICurve OrientedCurveForNaturalBoundary(
        RalveLin.GeoObject.Face face, RalveLin.GeoObject.ICurve naturalBoundary, out RalveLin.GeoObject.Face adjacentFace)
    {
        adjacentFace = null;
        if (face == null || naturalBoundary == null)
            return null;

        double scale = 1.0;
        try { scale = Math.Max(scale, face.GetExtent(0.0).Size); } catch { }
        // The tolerance grows with the face size but never drops below 100 × eps. For example, an
        // extent of size 5000 gives 5e-5 when that exceeds 100 × eps. If GetExtent throws, the
        // scale stays at 1.
        double tolerance = Math.Max(Precision.eps * 100.0, scale * 1e-8);

        foreach (Edge edge in face.Edges)
        {
            if (edge?.Curve3D == null || !SameUnorderedEndpoints(edge.Curve3D, naturalBoundary, tolerance))
                continue;

            RalveLin.GeoObject.ICurve oriented = edge.Curve3D.Clone();
            // The clone is reversed when its end point is closer than its start point to the
            // boundary curve's start.
            double forward = oriented.StartPoint | naturalBoundary.StartPoint;
            double reverse = oriented.EndPoint | naturalBoundary.StartPoint;
            if (forward > reverse)
                oriented.Reverse();
            adjacentFace = edge.OtherFace(face);
            return oriented;
        }

        return naturalBoundary.Clone();
    }

    /// <summary>
    /// Repairs a face set by merging pairs of open edges that run between the same two points. It
    /// collects every edge that has a primary face but no secondary face. Each one is paired
    /// greedily with the closest later open edge within tolerance that belongs to a different face.
    /// Where the midpoints also agree, the second edge is replaced by the first in its face. It
    /// returns the number of merges.
    /// </summary>
    private static int ConnectOpenEdgesByEndpointsForGeneralChamfer(List<RalveLin.GeoObject.Face> faces, double tolerance)
    {
        List<Edge> openEdges = new List<Edge>();
        foreach (RalveLin.GeoObject.Face face in faces)
        {
            foreach (Edge edge in face.Edges)
            {
                if (edge != null && edge.PrimaryFace != null && edge.SecondaryFace == null && !openEdges.Contains(edge))
                    openEdges.Add(edge);
            }
        }

        HashSet<Edge> handled = new HashSet<Edge>();
        int repaired = 0;
        for (int i = 0; i < openEdges.Count; i++)
        {
            Edge first = openEdges[i];
            // An edge already merged, or one that gained a secondary face through an earlier
            // ReplaceEdge, is no longer open and is skipped.
            if (first == null || handled.Contains(first) || first.SecondaryFace != null)
                continue;

            int bestIndex = -1;
            double bestDistance = double.MaxValue;
            for (int j = i + 1; j < openEdges.Count; j++)
            {
                Edge candidate = openEdges[j];
                if (candidate == null || handled.Contains(candidate) || candidate.SecondaryFace != null || first.PrimaryFace == candidate.PrimaryFace)
                    continue;

                // Endpoint distance uses the same forward/reverse rule as SameUnorderedEndpoints,
                // but on vertex positions, so edges stored in opposite directions still pair up.
                double forward = Math.Max(first.Vertex1.Position | candidate.Vertex1.Position, first.Vertex2.Position | candidate.Vertex2.Position);
                double reverse = Math.Max(first.Vertex1.Position | candidate.Vertex2.Position, first.Vertex2.Position | candidate.Vertex1.Position);
                double distance = Math.Min(forward, reverse);
                if (distance <= tolerance && distance < bestDistance)
                {
                    bestIndex = j;
                    bestDistance = distance;
                }
            }

            if (bestIndex < 0)
                continue;

            Edge second = openEdges[bestIndex];
            if (first.Curve3D != null && second.Curve3D != null)
            {
                // Only merge edges whose curves also coincide at their midpoints.
                GeoPoint middle1 = first.Curve3D.PointAt(0.5);
                GeoPoint middle2 = second.Curve3D.PointAt(0.5);
                // The midpoint check allows ten times the endpoint tolerance, which lets slightly
                // different parametrisations through while rejecting a line paired with an arc
                // between the same points.
                if ((middle1 | middle2) > tolerance * 10.0)
                    continue;
            }

            RalveLin.GeoObject.Face replaceFace = second.PrimaryFace;
            // The pair counts as repaired only when ReplaceEdge succeeds; otherwise both edges
            // stay unhandled and can still pair with other edges later.
            if (replaceFace != null && replaceFace.ReplaceEdge(second, first, tolerance * 10.0))
            {
                handled.Add(first);
                handled.Add(second);
                repaired++;
            }
        }

        return repaired;
    }
    }
}
