/*
 * Rebuilds one boundary loop of a support face from a list of replacement edges. goh drops
 * point-sized edges and chains the rest in 3D. It asks goi for each edge's pcurve on the face; goi
 * caches these in the SupportPCurveScope passed by ref. goh then stitches the pcurves into one
 * counterclockwise uv loop and splices it into a new SimpleShape as the outline or as the matching
 * hole. Next it tries to build a face that reuses the original Edge objects, undoing the edge
 * rebinding if loop building yields no loops. goj and gok are independent queries: one filters
 * marked rail curves on cylindrical faces, the other picks a neighbouring face at an edge
 * endpoint.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using MathNet.Numerics.LinearAlgebra;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class StripeAssemblyScope
        {
            /// <summary>
            /// On false both outputs are null, and on true replacementArea is always set. False
            /// comes when the inputs are too few, an edge cannot be mapped onto the support face,
            /// or the selected edges on the face do not all fall in one hole or the outline. It
            /// also comes when the chain or its uv loop fails to close within the tolerances used
            /// below. replacementFace is set only when the shared-edge face passes every check;
            /// otherwise it stays null and the caller gets just the shape.
            /// </summary>
            internal bool goh(
        RalveLin.GeoObject.Face supportFace,
        System.Collections.Generic.List<Edge> replacementBoundaryEdges,
        out RalveLin.Shapes.SimpleShape replacementArea,
        out RalveLin.GeoObject.Face replacementFace)
            {
                // The scope holds the support face and the pcurve cache for this call; passing it
                // by ref lets every goi call below read and fill the same cache.
                BRepOperation.SupportPCurveScope areaBuildOutParametersValue = default;
                areaBuildOutParametersValue.supportFace = supportFace;
                replacementArea = null;
                replacementFace = null;
                // Fewer than two edges cannot enclose an area, so the method stops before the
                // cache is even created.
                if (areaBuildOutParametersValue.supportFace == null ||
                    replacementBoundaryEdges == null ||
                    replacementBoundaryEdges.Count < 2)
                    return false;
                // trace is optional; each trace call here and below does nothing when it is null.
                trace?.Invoke("direct replacement begin edges=" +
                    replacementBoundaryEdges.Count.ToString());
                areaBuildOutParametersValue.exactSupportPCurves =
                    new System.Collections.Generic.Dictionary<Edge, RalveLin.Curve2D.ICurve2D>();
                var orderedEdges = new System.Collections.Generic.List<Edge>();
                for (int j = 0; j < replacementBoundaryEdges.Count; j++)
                {
                    Edge edge = replacementBoundaryEdges[j];
                    if (edge?.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null)
                        return false;
                    // The degenerate-edge threshold scales with the blend radius but never drops
                    // below eps*100; for radius 2 the radius term is 2e-8, and the larger of that
                    // and eps*100 is used.
                    double bitangentSegmentEpsilon =
                        System.Math.Max(RalveLin.Precision.eps * 100d,
                        System.Math.Abs(radius) * 1e-8d);
                    // Coincident vertices alone do not prove a degenerate edge, since a closed
                    // curve also starts and ends at one point; the samples at 0, 0.25, 0.5, 0.75
                    // and 1 must also all stay within the threshold of Vertex1.
                    bool pointSizedSegment =
                        (edge.Vertex1.Position | edge.Vertex2.Position) <= bitangentSegmentEpsilon;
                    if (pointSizedSegment)
                    {
                        try
                        {
                            GeoPoint p0 = edge.Vertex1.Position;
                            double[] parameters = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
                            for (int h = 0;
                                pointSizedSegment && h < parameters.Length;
                                h++)
                            {
                                pointSizedSegment =
                                    (edge.Curve3D.PointAt(parameters[h]) | p0) <= bitangentSegmentEpsilon;
                            }
                        }
                        catch
                        {
                            // If PointAt throws, the edge is treated as a real boundary edge and
                            // kept.
                            pointSizedSegment = false;
                        }
                    }
                    if (pointSizedSegment)
                    {
                        trace?.Invoke(
                            "direct replacement point-sized boundary skipped edge=" +
                            edge.GetHashCode().ToString());
                        // Skipped edges never enter orderedEdges, so they take no part in
                        // chaining, the uv loop or the shared-edge matching.
                        continue;
                    }
                    // Each kept edge must have a pcurve on the support face. This call also fills
                    // the scope cache, so the later goi calls for the same edge get a Clone of the
                    // cached curve instead of projecting again.
                    if (!goi(edge, out var pcurve, ref areaBuildOutParametersValue))
                        return false;
                    // An edge listed twice is kept once; the pcurve check above still ran for the
                    // duplicate.
                    if (!orderedEdges.Contains(edge))
                    {
                        orderedEdges.Add(edge);
                        trace?.Invoke("direct replacement boundary edge=" +
                            edge.GetHashCode().ToString() + " type=" +
                            (edge.Curve3D?.GetType().Name ?? "null") + " origin=" +
                            BRepOperation.IxviToGetRailOrigin(edge.Curve3D) + " endpoints=" +
                            edge.Vertex1.Position.ToString() + "->" + edge.Vertex2.Position.ToString());
                    }
                }
                // Counts the selectedEdges, not the replacement edges, that border the support
                // face; these identify which loop of the face is being replaced.
                int replacementEdgeCount = 0;
                for (int i = 0; i < selectedEdges.Length; i++)
                {
                    if (ReferenceEquals(selectedEdges[i].PrimaryFace, areaBuildOutParametersValue.supportFace) ||
                        ReferenceEquals(
                            selectedEdges[i].SecondaryFace,
                            areaBuildOutParametersValue.supportFace))
                    {
                        replacementEdgeCount++;
                    }
                }
                // With fewer than two such edges there is no run of the face boundary to replace.
                if (replacementEdgeCount < 2)
                    return false;
                // Finds the first hole whose edge array contains every selected edge on this face.
                // For example, if three selected edges touch the face and hole 1 holds all three,
                // hole becomes 1; if no hole does, hole stays -1.
                int hole = -1;
                for (int j = 0; j < areaBuildOutParametersValue.supportFace.HoleCount; j++)
                {
                    var holeEdges = areaBuildOutParametersValue.supportFace.HoleEdges(j);
                    int count = 0;
                    for (int i = 0; i < selectedEdges.Length; i++)
                    {
                        if (ReferenceEquals(
                                selectedEdges[i].PrimaryFace,
                                areaBuildOutParametersValue.supportFace) ||
                            ReferenceEquals(
                                selectedEdges[i].SecondaryFace,
                                areaBuildOutParametersValue.supportFace))
                        {
                            if (System.Array.IndexOf(holeEdges, selectedEdges[i]) >= 0)
                                count++;
                        }
                    }
                    if (count == replacementEdgeCount)
                    {
                        hole = j;
                        break;
                    }
                }
                // The outline is tested the same way only when no hole matched, so at most one of
                // hole >= 0 and outlineMatch holds.
                bool outlineMatch = false;
                if (hole < 0)
                {
                    var outlineEdges = areaBuildOutParametersValue.supportFace.OutlineEdges;
                    int count = 0;
                    for (int i = 0; i < selectedEdges.Length; i++)
                    {
                        if (ReferenceEquals(
                                selectedEdges[i].PrimaryFace,
                                areaBuildOutParametersValue.supportFace) ||
                            ReferenceEquals(
                                selectedEdges[i].SecondaryFace,
                                areaBuildOutParametersValue.supportFace))
                        {
                            if (System.Array.IndexOf(outlineEdges, selectedEdges[i]) >= 0)
                                count++;
                        }
                    }
                    outlineMatch = count == replacementEdgeCount;
                }
                if (hole < 0 && !outlineMatch)
                    return false;
                trace?.Invoke("direct replacement source loop matched hole=" +
                    hole.ToString() + " outline=" + outlineMatch.ToString());
                // Greedy chaining starts from the first kept edge in its own direction. It then
                // keeps appending whichever remaining edge has an endpoint nearest the current
                // chain end, recording whether that edge must be walked reversed.
                var ordered = new System.Collections.Generic.List<System.Tuple<Edge, bool>>();
                var remaining = new System.Collections.Generic.List<Edge>(orderedEdges);
                Edge first = remaining[0];
                remaining.RemoveAt(0);
                ordered.Add(new System.Tuple<Edge, bool>(first, false));
                GeoPoint chainEnd = first.Vertex2.Position;
                while (remaining.Count > 0)
                {
                    int bestIndex = -1;
                    bool bestReversed = false;
                    double bestGap = double.MaxValue;
                    for (int i = 0; i < remaining.Count; i++)
                    {
                        // Both endpoints of each candidate are tried, and a later test replaces
                        // the best only if it is strictly closer. Example: chain end (1,0,0),
                        // A.Vertex1 at distance 0.3, B.Vertex2 at distance 0 picks B with reversed
                        // true, and the chain end moves to B.Vertex1.
                        double gap = chainEnd | remaining[i].Vertex1.Position;
                        if (gap < bestGap)
                        {
                            bestGap = gap;
                            bestIndex = i;
                            bestReversed = false;
                        }
                        gap = chainEnd | remaining[i].Vertex2.Position;
                        if (gap < bestGap)
                        {
                            bestGap = gap;
                            bestIndex = i;
                            bestReversed = true;
                        }
                    }
                    // A nearest gap above four times endpointTolerance means the edges do not form
                    // one chain. With endpointTolerance 1e-6, gaps up to 4e-6 are accepted.
                    if (bestIndex < 0 || bestGap > endpointTolerance * 4.0)
                    {
                        trace?.Invoke("direct replacement edge ordering gap=" +
                            bestGap.ToString("G17") + " current=" +
                            chainEnd.ToString() + " candidate=" +
                            (bestIndex >= 0
                                ? (remaining[bestIndex].Curve3D?.GetType().Name ?? "null") + " " +
                                  remaining[bestIndex].Vertex1.Position.ToString() + "->" +
                                  remaining[bestIndex].Vertex2.Position.ToString()
                                : "none"));
                        return false;
                    }
                    Edge chosen = remaining[bestIndex];
                    remaining.RemoveAt(bestIndex);
                    ordered.Add(new System.Tuple<Edge, bool>(chosen, bestReversed));
                    chainEnd = bestReversed
                        ? chosen.Vertex1.Position
                        : chosen.Vertex2.Position;
                }
                // The last edge must also come back to the first edge's Vertex1 within the same
                // tolerance; an open path gives no area.
                GeoPoint chainStart = first.Vertex1.Position;
                if ((chainEnd | chainStart) > endpointTolerance * 4.0)
                    return false;
                trace?.Invoke("direct replacement 3d edge ordering completed count=" +
                    ordered.Count.ToString());
                // Second pass: turns the ordered 3D chain into 2D pcurves in walking order. Each
                // one is oriented, shifted across periodic seams and joined to the previous
                // curve's end, so that rawCorners forms one continuous loop in parameter space.
                var rawCorners = new System.Collections.Generic.List<RalveLin.Curve2D.ICurve2D>();
                GeoPoint2D previousExit = GeoPoint2D.Origin;
                for (int index = 0; index < ordered.Count; index++)
                {
                    Edge edge = ordered[index].Item1;
                    bool reversed = ordered[index].Item2;
                    GeoPoint expectedStart = reversed ? edge.Vertex2.Position : edge.Vertex1.Position;
                    GeoPoint expectedEnd = reversed ? edge.Vertex1.Position : edge.Vertex2.Position;
                    // The return value is not used here; a missing curve is caught by the null
                    // test below instead.
                    goi(edge, out var pcurve, ref areaBuildOutParametersValue);
                    if (pcurve == null)
                    {
                        trace?.Invoke("direct replacement pcurve missing index=" + index.ToString());
                        return false;
                    }
                    // goi orients each pcurve along Curve3D, not along the chain. Mapping its ends
                    // back to 3D and comparing them with the walking direction decides whether it
                    // must be reversed for this loop.
                    GeoPoint actualStart = areaBuildOutParametersValue.supportFace.Surface.PointAt(
                        pcurve.StartPoint);
                    GeoPoint actualEnd = areaBuildOutParametersValue.supportFace.Surface.PointAt(
                        pcurve.EndPoint);
                    double endpointResidual = (actualStart | expectedStart) + (actualEnd | expectedEnd);
                    double reversedEndpointResidual = (actualStart | expectedEnd) + (actualEnd | expectedStart);
                    // Reverses when the swapped pairing fits better, for example a residual of 0.5
                    // as given against 1e-9 swapped.
                    if (reversedEndpointResidual < endpointResidual)
                    {
                        pcurve.Reverse();
                        endpointResidual = reversedEndpointResidual;
                    }
                    if (endpointResidual > endpointTolerance * 4.0)
                    {
                        trace?.Invoke(
                            "direct replacement pcurve endpoint residual index=" +
                            index.ToString() + " residual=" +
                            endpointResidual.ToString("G17"));
                        return false;
                    }
                    // The first curve fixes where the loop sits in uv; every later curve is moved
                    // to meet it.
                    if (index > 0)
                    {
                        double shiftU = 0.0;
                        double shiftV = 0.0;
                        if (areaBuildOutParametersValue.supportFace.Surface.IsUPeriodic &&
                            double.IsFinite(areaBuildOutParametersValue.supportFace.Surface.UPeriod) &&
                            areaBuildOutParametersValue.supportFace.Surface.UPeriod >
                            RalveLin.Precision.eps)
                        {
                            // Shifts by the whole number of periods that brings this start nearest
                            // the previous exit. Example: previous exit u = 6.2, start u = -0.08,
                            // period 6.2832; (6.28 / 6.2832) rounds to 1, so the curve moves by
                            // 6.2832 and starts near u = 6.203.
                            shiftU = System.Math.Round((previousExit.x -
                                pcurve.StartPoint.x) /
                                areaBuildOutParametersValue.supportFace.Surface.UPeriod) *
                                areaBuildOutParametersValue.supportFace.Surface.UPeriod;
                        }
                        if (areaBuildOutParametersValue.supportFace.Surface.IsVPeriodic &&
                            double.IsFinite(areaBuildOutParametersValue.supportFace.Surface.VPeriod) &&
                            areaBuildOutParametersValue.supportFace.Surface.VPeriod >
                            RalveLin.Precision.eps)
                        {
                            shiftV = System.Math.Round((previousExit.y -
                                pcurve.StartPoint.y) /
                                areaBuildOutParametersValue.supportFace.Surface.VPeriod) *
                                areaBuildOutParametersValue.supportFace.Surface.VPeriod;
                        }
                        // The translated curve returned by GetModified replaces pcurve for the
                        // rest of this pass.
                        if (shiftU != 0.0 || shiftV != 0.0)
                            pcurve = (RalveLin.Curve2D.ICurve2D)pcurve.GetModified(
                                ModOp2D.Translate(shiftU, shiftV));
                        // A remaining uv mismatch is judged by the 3D distance between the two
                        // surface points, not by the uv difference.
                        if (!Precision.IsEqual(previousExit, pcurve.StartPoint))
                        {
                            var previousSurfacePoint =
                                areaBuildOutParametersValue.supportFace.Surface.PointAt(previousExit);
                            var actualSurfacePoint =
                                areaBuildOutParametersValue.supportFace.Surface.PointAt(
                                    pcurve.StartPoint);
                            double parameterGap =
                                previousSurfacePoint | actualSurfacePoint;
                            if (parameterGap > endpointTolerance * 4.0)
                            {
                                trace?.Invoke(
                                    "direct replacement pcurve chain gap index=" +
                                    index.ToString() + " distance=" +
                                    parameterGap.ToString("G17"));
                                return false;
                            }
                            // Joining rules, in order. A gap up to 5% of endpointTolerance moves
                            // this curve's start. Otherwise only a BSpline2D end is moved: this
                            // curve's start if it is a spline, else the previous curve's end. Two
                            // non-spline curves with a larger gap cannot be joined, and the method
                            // fails.
                            if (parameterGap <= endpointTolerance * 0.05)
                            {
                                pcurve.StartPoint = previousExit;
                            }
                            else if (pcurve is RalveLin.Curve2D.BSpline2D)
                            {
                                pcurve.StartPoint = previousExit;
                            }
                            else if (rawCorners[rawCorners.Count - 1]
                                is RalveLin.Curve2D.BSpline2D previousSpline)
                            {
                                // previousSpline is already stored in rawCorners, so its end is
                                // edited where it sits in the list.
                                previousSpline.EndPoint = pcurve.StartPoint;
                                previousExit = pcurve.StartPoint;
                            }
                            else
                            {
                                trace?.Invoke(
                                    "direct replacement pcurve unsnappable index=" +
                                    index.ToString() + " previous=" +
                                    rawCorners[rawCorners.Count - 1].GetType().Name + " next=" +
                                    pcurve.GetType().Name + " distance=" +
                                    parameterGap.ToString("G17") + " uv=" +
                                    previousExit.ToString() + "->" +
                                    pcurve.StartPoint.ToString());
                                return false;
                            }
                        }
                    }
                    rawCorners.Add(pcurve);
                    // The next curve is shifted and joined to this end point.
                    previousExit = pcurve.EndPoint;
                    trace?.Invoke("direct replacement pcurve prepared index=" +
                        index.ToString() + " type=" + pcurve.GetType().Name);
                }
                // Closing the loop in uv follows the joint rules above: the 3D gap between the
                // first start and the last end must be within four times endpointTolerance. The
                // choice of which end moves differs: after the small-gap case, the last curve's
                // end is preferred over the first curve's start.
                if (!Precision.IsEqual(rawCorners[0].StartPoint, rawCorners[rawCorners.Count - 1].EndPoint))
                {
                    var first3d = areaBuildOutParametersValue.supportFace.Surface.PointAt(
                        rawCorners[0].StartPoint);
                    var last3d = areaBuildOutParametersValue.supportFace.Surface.PointAt(
                        rawCorners[rawCorners.Count - 1].EndPoint);
                    if ((first3d | last3d) > endpointTolerance * 4.0)
                    {
                        trace?.Invoke(
                            "direct replacement pcurve closure gap=" +
                            (first3d | last3d).ToString("G17"));
                        return false;
                    }
                    var firstCurve = rawCorners[0];
                    var lastCurve = rawCorners[rawCorners.Count - 1];
                    if ((first3d | last3d) <= endpointTolerance * 0.05)
                    {
                        firstCurve.StartPoint = lastCurve.EndPoint;
                    }
                    else if (lastCurve is RalveLin.Curve2D.BSpline2D)
                    {
                        lastCurve.EndPoint = firstCurve.StartPoint;
                    }
                    else if (firstCurve is RalveLin.Curve2D.BSpline2D)
                    {
                        firstCurve.StartPoint = lastCurve.EndPoint;
                    }
                    else
                    {
                        trace?.Invoke(
                            "direct replacement pcurve closure unsnappable first=" +
                            firstCurve.GetType().Name + " last=" +
                            lastCurve.GetType().Name + " distance=" +
                            (first3d | last3d).ToString("G17"));
                        return false;
                    }
                }
                // Doubled signed area by the shoelace formula over the curve start points; a
                // positive value means counterclockwise. Example: unit square
                // (0,0),(1,0),(1,1),(0,1) sums 0 + 1 + 1 + 0 = 2, so signedArea2 = 2.
                double signedArea2 = 0.0;
                var outlinePoints = new System.Collections.Generic.List<RalveLin.GeoPoint2D>();
                for (int i = 0; i < rawCorners.Count; i++)
                    outlinePoints.Add(rawCorners[i].StartPoint);
                for (int i = 0; i < outlinePoints.Count; i++)
                {
                    var a = outlinePoints[i];
                    var b = outlinePoints[(i + 1) % outlinePoints.Count];
                    signedArea2 += a.x * b.y - b.x * a.y;
                }
                // When TryGetExactLineArcArea succeeds, its area replaces the polygon value, and a
                // loop with area at most localPrecision squared is rejected. When it fails, only
                // the sign of the polygon value is used and no size check is made.
                if (RalveLin.Shapes.Border.TryGetExactLineArcArea(
                        rawCorners.ToArray(),
                        out double exactArea))
                {
                    if (System.Math.Abs(exactArea) <= localPrecision * localPrecision)
                        return false;
                    signedArea2 = 2.0 * exactArea;
                }
                // A clockwise loop is flipped by reversing both the list order and each curve, so
                // FromOrientedList always receives a counterclockwise loop.
                if (signedArea2 < 0.0)
                {
                    rawCorners.Reverse();
                    for (int i = 0; i < rawCorners.Count; i++)
                        rawCorners[i].Reverse();
                }
                trace?.Invoke("direct replacement border construction begin signedArea2=" +
                    signedArea2.ToString("G17"));
                // A null border means the curves could not form a border, and the method fails
                // before any output is set.
                var area = RalveLin.Shapes.Border.FromOrientedList(rawCorners.ToArray(), true);
                trace?.Invoke("direct replacement border construction end result=" +
                    (area != null).ToString());
                if (area == null)
                    return false;
                trace?.Invoke("direct replacement source outline clone begin");
                // The other loops of the support face are rebuilt from GetClonedSegments and
                // combined with the new border, which takes the matched hole's slot, or the
                // outline's when hole is -1.
                var sourceArea = areaBuildOutParametersValue.supportFace.Area;
                trace?.Invoke("direct replacement source area acquired holes=" +
                    sourceArea.NumHoles.ToString() + " outlineSegments=" +
                    sourceArea.Outline.Segments.Count().ToString());
                var outline = RalveLin.Shapes.Border.FromOrientedList(
                    sourceArea.Outline.GetClonedSegments(), true);
                trace?.Invoke("direct replacement source outline clone end");
                if (outline == null)
                    return false;
                var holes = sourceArea.Holes;
                for (int i = 0; i < holes.Length; i++)
                {
                    trace?.Invoke("direct replacement source hole clone begin index=" + i.ToString());
                    // holes is the array returned by sourceArea.Holes, and its entries are
                    // replaced in place.
                    holes[i] = i == hole
                        ? area
                        : RalveLin.Shapes.Border.FromOrientedList(holes[i].GetClonedSegments(), true);
                    if (holes[i] == null)
                        return false;
                    trace?.Invoke("direct replacement source hole clone end index=" + i.ToString());
                }
                if (hole < 0)
                    outline = area;
                trace?.Invoke("direct replacement SimpleShape construction begin");
                // From here on the method returns true; the rest only decides whether
                // replacementFace is also set.
                replacementArea = new RalveLin.Shapes.SimpleShape(outline, holes, true);
                trace?.Invoke("direct replacement SimpleShape construction end");
                RalveLin.GeoObject.Face sharedFace = null;
                // Shared-edge attempt: a face is made on a clone of the surface, then its replaced
                // loop is rewired to reuse the original Edge objects from orderedEdges. Any failed
                // check sets margin to null, which ends the attempt without touching
                // replacementArea.
                if (hole < areaBuildOutParametersValue.supportFace.HoleCount)
                {
                    // This validation and the two below are only written to trace; their results
                    // do not change the outcome.
                    bool sourceValidation =
                        RalveLin.GeoObject.BRepDiagnostics.ValidateFaceLoopsStrict(
                            areaBuildOutParametersValue.supportFace,
                            endpointTolerance,
                            out string sourceError);
                    trace?.Invoke("direct replacement source candidate loop validation=" +
                        sourceValidation.ToString() + ": " + sourceError);
                    var margin = RalveLin.GeoObject.Face.MakeFace(
                        areaBuildOutParametersValue.supportFace.Surface.Clone(),
                        replacementArea);
                    if (margin != null)
                    {
                        bool cloneValidation =
                            RalveLin.GeoObject.BRepDiagnostics.ValidateFaceLoopsStrict(
                                margin,
                                endpointTolerance,
                                out string cloneError);
                        trace?.Invoke("direct replacement cloned candidate loop validation=" +
                            cloneValidation.ToString() + ": " + cloneError);
                        // Traces each hole edge of the new face with its direction and uv ends;
                        // nothing is changed.
                        for (int debugHole = 0; debugHole < margin.HoleCount; debugHole++)
                        {
                            var debugEdges = margin.HoleEdges(debugHole);
                            for (int debugEdge = 0;
                                debugEdge < debugEdges.Length;
                                debugEdge++)
                            {
                                var e = debugEdges[debugEdge];
                                var uv = e.Curve2D(margin);
                                trace?.Invoke(
                                    "direct replacement cloned hole=" +
                                    debugHole.ToString() + " edge=" +
                                    debugEdge.ToString() + " forward=" +
                                    e.Forward(margin).ToString() + " vertices=" +
                                    e.Vertex1.Position.ToString() + "->" +
                                    e.Vertex2.Position.ToString() + " uv=" +
                                    uv.StartPoint.ToString() + "->" +
                                    uv.EndPoint.ToString());
                            }
                        }
                    }
                    // Snapshots of the new face's surface and loop arrays, taken before rewiring;
                    // the replaced loop in them is swapped for the original edges further down.
                    var surface = margin?.Surface;
                    var outlineEdges = margin?.OutlineEdges;
                    var holeEdges = margin == null
                        ? null
                        : new RalveLin.GeoObject.Edge[margin.HoleCount][];
                    if (margin != null)
                    {
                        for (int i = 0; i < holeEdges.Length; i++)
                            holeEdges[i] = margin.HoleEdges(i);
                    }
                    // Each original edge can be matched to at most one corner, because matched
                    // edges are removed from unmatchedEdges.
                    var unmatchedEdges = new System.Collections.Generic.List<Edge>(orderedEdges);
                    var plans = new System.Collections.Generic.List<
                        System.Tuple<
                            RalveLin.GeoObject.Edge,
                                RalveLin.Curve2D.ICurve2D,
                                bool,
                                double>>();
                    for (int holePoint = 0; margin != null && holePoint < rawCorners.Count; holePoint++)
                    {
                        // For a hole the corners are walked from last to first and each curve is
                        // cloned reversed, which gives the clockwise form of the counterclockwise
                        // loop built above. For the outline they keep their order and direction.
                        int rawIndex = hole >= 0
                            ? rawCorners.Count - 1 - holePoint
                            : holePoint;
                        trace?.Invoke(
                            "direct replacement exact hole begin index=" +
                            rawIndex.ToString());
                        var holePCurve = hole >= 0
                            ? rawCorners[rawIndex].CloneReverse(true)
                            : (RalveLin.Curve2D.ICurve2D)rawCorners[rawIndex].Clone();
                        trace?.Invoke(
                            "direct replacement exact hole pcurve cloned index=" +
                            rawIndex.ToString());
                        var holeStart = surface.PointAt(holePCurve.StartPoint);
                        var holeEnd = surface.PointAt(holePCurve.EndPoint);
                        trace?.Invoke(
                            "direct replacement exact hole endpoints index=" +
                            rawIndex.ToString());
                        // The edge whose worse endpoint distance is smallest, in either direction,
                        // wins. Example: 1e-7 and 3e-7 as given against 2.0 and 2.0 swapped give a
                        // gap of 3e-7.
                        int matchIndex = -1;
                        double matchGap = double.MaxValue;
                        for (int i = 0; i < unmatchedEdges.Count; i++)
                        {
                            var candidateEdge = unmatchedEdges[i];
                            double forward = System.Math.Max(
                                candidateEdge.Vertex1.Position | holeStart,
                                candidateEdge.Vertex2.Position | holeEnd);
                            double reversed = System.Math.Max(
                                candidateEdge.Vertex1.Position | holeEnd,
                                candidateEdge.Vertex2.Position | holeStart);
                            double gap = System.Math.Min(forward, reversed);
                            if (gap < matchGap)
                            {
                                matchGap = gap;
                                matchIndex = i;
                            }
                        }
                        if (matchIndex < 0 || matchGap > endpointTolerance * 4.0)
                        {
                            margin = null;
                            break;
                        }
                        var edge = unmatchedEdges[matchIndex];
                        unmatchedEdges.RemoveAt(matchIndex);
                        // goi hands back a Clone of the cached support pcurve, already oriented
                        // along Curve3D.
                        goi(edge, out var marginPCurve, ref areaBuildOutParametersValue);
                        if (marginPCurve == null)
                        {
                            margin = null;
                            break;
                        }
                        try
                        {
                            // AdjustPeriodic is asked to place the pcurve relative to the box
                            // spanned by the corner curve's uv ends; if it throws, the curve is
                            // used as it is.
                            RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                                surface,
                                new BoundingRect(new GeoPoint2D[]
                                {
                                    holePCurve.StartPoint,
                                    holePCurve.EndPoint
                                }),
                                marginPCurve);
                        }
                        catch
                        {
                        }
                        var marginStart =
                            surface.PointAt(marginPCurve.StartPoint);
                        var marginEnd =
                            surface.PointAt(marginPCurve.EndPoint);
                        // Orients the edge's pcurve to run with the corner curve. The limit here
                        // is eight times endpointTolerance, looser than the four used for
                        // chaining.
                        double forwardError =
                            (marginStart | holeStart) + (marginEnd | holeEnd);
                        double reversedError =
                            (marginStart | holeEnd) + (marginEnd | holeStart);
                        if (reversedError < forwardError)
                        {
                            marginPCurve.Reverse();
                            var swap = marginStart;
                            marginStart = marginEnd;
                            marginEnd = swap;
                            forwardError = reversedError;
                        }
                        if (forwardError > endpointTolerance * 8.0)
                        {
                            margin = null;
                            break;
                        }
                        // forwardMatch records whether that orientation also runs along Curve3D;
                        // it sets the sampling direction below and becomes the edge's forward flag
                        // on the new face.
                        bool forwardMatch =
                            (marginStart | edge.Curve3D.StartPoint) +
                            (marginEnd | edge.Curve3D.EndPoint) <=
                            (marginStart | edge.Curve3D.EndPoint) +
                            (marginEnd | edge.Curve3D.StartPoint);
                        // Evaluates 17 parameters, 0, 1/16, ..., 1, on both the pcurve and
                        // Curve3D, reversed on Curve3D when forwardMatch is false. It keeps the
                        // largest 3D distance between the surface point and the curve point.
                        double maxCurveError = 0.0;
                        for (int sample = 0; sample <= 16; sample++)
                        {
                            double parameter = sample / 16.0;
                            double p0 =
                                surface.PointAt(marginPCurve.PointAt(parameter)) |
                                edge.Curve3D.PointAt(
                                    forwardMatch ? parameter : 1.0 - parameter);
                            maxCurveError = System.Math.Max(maxCurveError, p0);
                        }
                        // Shape tolerance is twice localPrecision, but never below eps*1000; a NaN
                        // or infinite residual is also rejected.
                        double curveTolerance = System.Math.Max(
                            localPrecision * 2.0,
                            RalveLin.Precision.eps * 1000.0);
                        if (!double.IsFinite(maxCurveError) ||
                            maxCurveError > curveTolerance)
                        {
                            trace?.Invoke(
                                "direct replacement exact shared edge rejected residual=" +
                                maxCurveError.ToString("G17"));
                            margin = null;
                            break;
                        }
                        // The edge must still be bound to the support face, because the commit
                        // step removes exactly that binding.
                        if (!ReferenceEquals(edge.SecondaryFace, areaBuildOutParametersValue.supportFace) &&
                            !ReferenceEquals(edge.PrimaryFace, areaBuildOutParametersValue.supportFace))
                        {
                            margin = null;
                            break;
                        }
                        plans.Add(new System.Tuple<
                            RalveLin.GeoObject.Edge,
                            RalveLin.Curve2D.ICurve2D,
                            bool,
                            double>(
                            edge,
                            marginPCurve,
                            forwardMatch,
                            maxCurveError));
                        trace?.Invoke(
                            "direct replacement exact hole validated shared edge index=" +
                            rawIndex.ToString() + " residual=" +
                            maxCurveError.ToString("G17"));
                    }
                    // Every corner must have produced a plan. Then the exit vertex of each planned
                    // edge (Vertex2 when forward) must lie within four times endpointTolerance of
                    // the next plan's entry vertex, wrapping from the last plan to the first.
                    if (margin != null && plans.Count == rawCorners.Count)
                    {
                        for (int i = 0; i < plans.Count; i++)
                        {
                            var a = plans[i];
                            var b = plans[(i + 1) % plans.Count];
                            var aExit = a.Item3 ? a.Item1.Vertex2 : a.Item1.Vertex1;
                            var bEntry = b.Item3 ? b.Item1.Vertex1 : b.Item1.Vertex2;
                            double joint = aExit.Position | bEntry.Position;
                            trace?.Invoke(
                                "direct replacement exact hole planned joint=" +
                                i.ToString() + " gap=" +
                                joint.ToString("G17"));
                            if (!double.IsFinite(joint) ||
                                joint > endpointTolerance * 4.0)
                            {
                                margin = null;
                                break;
                            }
                        }
                    }
                    if (margin != null &&
                        outlineEdges != null &&
                        holeEdges != null &&
                        plans.Count == rawCorners.Count)
                    {
                        // The old support pcurves and directions are saved before any change, so
                        // the rollback branch can rebind each edge exactly as it was.
                        var oldEdges = new System.Collections.Generic.List<RalveLin.GeoObject.Edge>(
                            plans.Count);
                        var oldSupportCurves = new System.Collections.Generic.List<RalveLin.Curve2D.ICurve2D>(
                            plans.Count);
                        var oldSupportForward = new System.Collections.Generic.List<bool>(plans.Count);
                        trace?.Invoke("direct replacement exact hole commit begin");
                        for (int i = 0; i < plans.Count; i++)
                        {
                            var edge = plans[i].Item1;
                            var marginPCurve = plans[i].Item2;
                            bool forward = plans[i].Item3;
                            oldSupportCurves.Add(edge.Curve2D(areaBuildOutParametersValue.supportFace));
                            oldSupportForward.Add(edge.Forward(areaBuildOutParametersValue.supportFace));
                            // Each edge drops its binding to the support face and takes the new
                            // face in the slot that is then free: primary if the primary slot is
                            // empty, otherwise secondary.
                            if (ReferenceEquals(
                                    edge.SecondaryFace,
                                    areaBuildOutParametersValue.supportFace))
                            {
                                edge.RemoveSecondaryFace();
                            }
                            else
                            {
                                edge.RemovePrimaryFace();
                            }
                            if (edge.PrimaryFace == null)
                                edge.SetPrimary(margin, marginPCurve, forward);
                            else
                                edge.SetSecondary(margin, marginPCurve, forward);
                            oldEdges.Add(edge);
                        }
                        trace?.Invoke("direct replacement exact hole commit completed");
                        trace?.Invoke("direct replacement exact hole merge begin");
                        // Merges the end vertex of each edge with the start vertex of the next,
                        // both taken in the new face's direction and including the joint from last
                        // back to first, so each corner has one vertex.
                        for (int i = 0; i < oldEdges.Count; i++)
                        {
                            var current = oldEdges[i];
                            var next = oldEdges[(i + 1) % oldEdges.Count];
                            var end = current.EndVertex(margin);
                            var start = next.StartVertex(margin);
                            end.MergeWith(start);
                        }
                        // The original edges replace the matched hole's edge array, or the outline
                        // when hole is -1; every other loop keeps the edges MakeFace created.
                        if (hole >= 0)
                            holeEdges[hole] = oldEdges.ToArray();
                        else
                            outlineEdges = oldEdges.ToArray();
                        trace?.Invoke("direct replacement exact hole face set begin");
                        // The face is first set from the snapshot arrays; TryBuildFaceLoops then
                        // works on this state.
                        margin.Set(surface, outlineEdges, holeEdges, false, false);
                        // Loops are reclassified only when they split into more than one. Zero
                        // loops means the face is dropped and the edges are returned to the
                        // support face. Any other result keeps the Set above.
                        if (RalveLin.GeoObject.BRepWireBuilder2D.TryBuildFaceLoops(
                                margin,
                                oldEdges,
                                endpointTolerance,
                                out var candidateLoops,
                                out var candidatePreparation) &&
                            candidateLoops.Count > 1)
                        {
                            margin.Set(surface, candidateLoops.Select(loop => loop.Edges).ToArray(), true);
                            trace?.Invoke("direct replacement exact boundary classified loops=" +
                                candidateLoops.Count.ToString());
                        }
                        else if (candidateLoops != null && candidateLoops.Count == 0)
                        {
                            // Rollback detaches each edge from the new face and calls SetFace on
                            // the support face with the pcurve and direction saved for it before
                            // the commit.
                            trace?.Invoke("direct replacement exact boundary classification failed: " +
                                (candidatePreparation != null ? candidatePreparation.ToString() : null));
                            for (int i = 0; i < oldEdges.Count; i++)
                            {
                                var restoredEdge = oldEdges[i];
                                if (ReferenceEquals(restoredEdge.SecondaryFace, margin))
                                    restoredEdge.RemoveSecondaryFace();
                                else
                                    restoredEdge.RemovePrimaryFace();
                                restoredEdge.SetFace(areaBuildOutParametersValue.supportFace,
                                    oldSupportCurves[i], oldSupportForward[i]);
                            }
                            margin = null;
                        }
                        if (margin != null)
                        {
                            bool marginValidation =
                                RalveLin.GeoObject.BRepDiagnostics.ValidateFaceLoopsStrict(
                                    margin,
                                    endpointTolerance,
                                    out string marginError);
                            trace?.Invoke("direct replacement exact candidate loop validation=" +
                                marginValidation.ToString() + ": " + marginError);
                            // The support face's attributes are copied before the new face is
                            // handed out.
                            margin.CopyAttributes(
                                areaBuildOutParametersValue.supportFace);
                            sharedFace = margin;
                            replacementFace = sharedFace;
                            trace?.Invoke("direct replacement exact hole face set completed");
                        }
                        else
                        {
                            // replacementArea built above is still returned, with true.
                            trace?.Invoke(
                                "direct replacement exact shared-face optimization skipped; SimpleShape fallback retained");
                        }
                    }
                }
                // hole is -1 here when the outline was the loop replaced.
                trace?.Invoke("direct replacement boundary prepared edges=" +
                    orderedEdges.Count.ToString() + " hole=" + hole.ToString());
                return true;
            }

            /// <summary>
            /// Finds edge's pcurve on the scope's support face. A cached entry is handed out as a
            /// Clone. Otherwise SurfaceCurve's own pcurve is tried, then GetProjectedCurve, and the
            /// result is oriented along Curve3D, checked and cached. Returns false when the edge or
            /// surface is missing, no curve is found, the ends stay more than eight times
            /// endpointTolerance off, or a call throws. After the endpoint failure pcurve still
            /// holds the rejected curve, so callers that test only for null can receive it.
            /// </summary>
            internal bool goi(
        Edge edge,
        out RalveLin.Curve2D.ICurve2D pcurve,
        ref BRepOperation.SupportPCurveScope areaBuildOutParametersValue)
            {
                pcurve = null;
                if (edge?.Curve3D == null ||
                    areaBuildOutParametersValue.supportFace.Surface == null)
                    return false;
                // A cache hit skips the endpoint check, which already passed when the entry was
                // stored.
                if (areaBuildOutParametersValue.exactSupportPCurves.TryGetValue(edge, out var cached))
                {
                    pcurve = (RalveLin.Curve2D.ICurve2D)cached.Clone();
                    return true;
                }
                try
                {
                    if (edge.Curve3D is RalveLin.GeoObject.SurfaceCurve surfaceCurve)
                    {
                        surfaceCurve.TryGetPCurveOnSurface(
                            areaBuildOutParametersValue.supportFace.Surface,
                            areaBuildOutParametersValue.supportFace.Domain,
                            out pcurve);
                    }
                    // Projection is the fallback when the curve is not a SurfaceCurve or gave no
                    // pcurve on this surface.
                    if (pcurve == null)
                    {
                        pcurve = areaBuildOutParametersValue.supportFace.Surface.GetProjectedCurve(
                            edge.Curve3D,
                            0.0);
                    }
                    if (pcurve == null)
                    {
                        trace?.Invoke("direct support pcurve unavailable");
                        return false;
                    }
                    try
                    {
                        // AdjustPeriodic is asked to place the pcurve relative to the face area's
                        // extent; if it throws, the curve keeps the position projection gave it.
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(
                            areaBuildOutParametersValue.supportFace.Surface,
                            areaBuildOutParametersValue.supportFace.Area.GetExtent(),
                            pcurve);
                    }
                    catch
                    {
                    }
                    var p1 = areaBuildOutParametersValue.supportFace.Surface.PointAt(
                        pcurve.StartPoint);
                    var p2 = areaBuildOutParametersValue.supportFace.Surface.PointAt(
                        pcurve.EndPoint);
                    // Sums the endpoint distances for both pairings. Example: 0 and 2e-3 as given
                    // (2e-3) against 2e-3 and 2e-3 swapped (4e-3) keeps the current direction.
                    double forward = (p1 | edge.Curve3D.StartPoint) +
                        (p2 | edge.Curve3D.EndPoint);
                    double reversed = (p1 | edge.Curve3D.EndPoint) +
                        (p2 | edge.Curve3D.StartPoint);
                    if (reversed < forward)
                    {
                        pcurve.Reverse();
                        forward = reversed;
                    }
                    if (!double.IsFinite(forward) ||
                        forward > endpointTolerance * 8.0)
                    {
                        trace?.Invoke(
                            "direct support pcurve endpoint error=" +
                            forward.ToString() + " curve=" +
                            pcurve.GetType().Name + " expected=" +
                            edge.Curve3D.StartPoint.ToString() + "->" +
                            edge.Curve3D.EndPoint.ToString() + " actual=" +
                            p1.ToString() + "->" + p2.ToString());
                        return false;
                    }
                    // A Clone is stored and the caller keeps pcurve itself, so later hits hand out
                    // a Clone of the stored curve rather than the one returned here.
                    areaBuildOutParametersValue.exactSupportPCurves[edge] = pcurve.Clone();
                    return true;
                }
                catch (System.Exception ex)
                {
                    trace?.Invoke(
                        "direct support pcurve exception=" + ex.Message);
                    pcurve = null;
                    return false;
                }
            }

            /// <summary>
            /// Only pairs whose first face is cylindrical and whose curve is marked as a physical
            /// curved junction rail are passed on to IsLivePhysicalJunctionRail. Everything else returns false.
            /// </summary>
            internal bool goj(
        System.Collections.Generic.KeyValuePair<Edge, System.Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>> item)
            {
                if (item.Key?.Curve3D != null && item.Value != null)
                {
                    if (item.Value.Item1?.Surface is RalveLin.GeoObject.ICylinder)
                    {
                        // The marker is read from UserData, so a curve that is not an IGeoObject
                        // cannot qualify.
                        var owner = item.Key.Curve3D as RalveLin.GeoObject.IGeoObject;
                        if (owner != null &&
                            owner.UserData.ContainsData(IxviToPhysicalCurvedJunctionRailKey))
                            return IsLivePhysicalJunctionRail(item.Key);
                    }
                }
                return false;
            }

            /// <summary>
            /// Picks a face, other than the edge's own two faces, that touches the given endpoint
            /// of selectedEdge. First it tries a face linked through the edge's raw fillet, then
            /// the plane face most nearly perpendicular to the edge there; it returns null if
            /// neither gives a face.
            /// </summary>
            internal RalveLin.GeoObject.Face gok(Edge selectedEdge, Vertex endpoint)
            {
                // Only with allowMixedOpenSmoothChain and a raw fillet recorded for this edge.
                // Scans knownIntersections for entries whose Item2 is the same object as the
                // fillet's Item2, and returns the first face that is cylindrical, planar, ruled or
                // rolling-ball and contains the endpoint within endpointTolerance. Enumeration
                // order decides between several.
                if (allowMixedOpenSmoothChain &&
                    rawFillets.TryGetValue(selectedEdge,
                        out var exactSelectedFillet))
                {
                    foreach (var known in knownIntersections)
                    {
                        if (!ReferenceEquals(known.Value.Item2, exactSelectedFillet.Item2))
                            continue;
                        var candidate = known.Value.Item1;
                        if (ReferenceEquals(candidate, selectedEdge.PrimaryFace) ||
                            ReferenceEquals(candidate, selectedEdge.SecondaryFace))
                            continue;
                        if (!(candidate.Surface is
                                RalveLin.GeoObject.CylindricalSurface ||
                            candidate.Surface is
                                RalveLin.GeoObject.PlaneSurface ||
                            candidate.Surface is RuledSurface ||
                            candidate.Surface is RollingBallFilletSurface))
                            continue;
                        if (FaceContainsPoint3D(candidate, endpoint.Position,
                                endpointTolerance))
                            return candidate;
                    }
                }
                // Takes StartDirection when endpoint is Vertex1 and EndDirection for any other
                // vertex; a zero tangent gives null.
                var tangent = ReferenceEquals(selectedEdge.Vertex1, endpoint)
                    ? selectedEdge.Curve3D.StartDirection
                    : selectedEdge.Curve3D.EndDirection;
                if (tangent.IsNullVector())
                    return null;
                tangent.Norm();
                RalveLin.GeoObject.Face bestPhysical = null;
                // A threshold of 0.9 on |normal·tangent| accepts planes whose normal lies within
                // about 25.8 degrees of the tangent line, in either sense. A later plane must beat
                // the best so far strictly.
                double bestCos = 0.9;
                foreach (var face in sourceShell.Faces)
                {
                    if (face == null || ReferenceEquals(face, selectedEdge.PrimaryFace) || ReferenceEquals(face, selectedEdge.SecondaryFace))
                        continue;
                    if (!(face.Surface is RalveLin.GeoObject.PlaneSurface) || !FaceContainsPoint3D(face, endpoint.Position, endpointTolerance))
                        continue;
                    // The normal is taken at the endpoint's parameter position on that plane.
                    var normal = face.Surface.GetNormal(face.Surface.PositionOf(endpoint.Position));
                    if (normal.IsNullVector()) continue;
                    normal.Norm();
                    double cos = System.Math.Abs(normal * tangent);
                    if (cos > bestCos)
                    {
                        bestCos = cos;
                        bestPhysical = face;
                    }
                }
                return bestPhysical;
            }
        }
    }
}
