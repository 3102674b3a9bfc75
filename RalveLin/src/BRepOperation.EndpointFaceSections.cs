/*
 * Rebuilds an endpoint face of a fillet by cutting the corner where two of its boundary edges meet
 * and splicing a section curve into the outline, builds a closed prism shell by extruding an
 * endpoint face, and supplies geometric tests used around fillet construction.
 * RebuildEndpointFaceWithSection orders the face's boundary loop, trims the two selected segments,
 * inserts the projected section between them, closes every join and then builds a Border and a
 * Face. MakeEndpointPrism relies on IsSelectedCurveStraight as a gate and on FindSourceFaceForSide
 * to pick attributes for each side face. These methods share the extendedScope fields (radius,
 * traceLocal, toRound, commonFace) and the scope's endFace0, endFace1 and selectedCurve.
 * OppositeFilletPlaneContext measures depths along an inward vector from a plane, and
 * FilletStripesState carries shared fillet state, filtered tracing and the choice of a fillet
 * face's two tangent boundary lines.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class FilletEndpointScope
        {
            /// <summary>
            /// Returns a new face on a clone of endFace's surface whose outline replaces the corner
            /// between commonBoundaryEdge and otherBoundaryEdge with sectionCurve. Each failure
            /// returns the value of extendedScope.RejectWire with a reason string. Only an
            /// exception takes the separate path in the outer catch.
            /// </summary>
            internal Face RebuildEndpointFaceWithSection(
                Face endFace,
                Edge commonBoundaryEdge,
                Edge otherBoundaryEdge,
                GeoPoint corner,
                GeoPoint commonPoint,
                GeoPoint otherPoint,
                ICurve sectionCurve,
                string label)
            {
                // details is declared without new and then has a field assigned, so it is a
                // struct; it is passed by ref to every RejectWire and trace call so they all
                // report the same label.
                TraceLabelScope details;
                details.label = label;
                // Any missing input rejects at once, before any loop or curve work starts.
                if (endFace == null || endFace.Surface == null || commonBoundaryEdge == null
                    || otherBoundaryEdge == null || sectionCurve == null)
                {
                    return extendedScope.RejectWire("missing input", ref details);
                }

                try
                {
                    List<IxviToGeneralTangentSegment> loop;
                    HashSet<Edge> preservedEdges;
                    // loop receives the face boundary loop that holds both edges, as segments in
                    // loop order; when no such loop is found the method stops here.
                    if (!TryOrderFaceBoundaryLoopContainingEdgesForIxviTo(
                        endFace, new Edge[] { commonBoundaryEdge, otherBoundaryEdge },
                        out loop, out preservedEdges))
                    {
                        if (extendedScope.traceLocal)
                        {
                            Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint wire "
                                + details.label + " loop order failed");
                        }
                        return extendedScope.RejectWire("loop order failed", ref details);
                    }
                    int count = loop.Count;
                    // Two selected segments plus at least one other are needed, so that adding a
                    // section gives the rebuilt loop the four or more curves required further
                    // down.
                    if (count < 3) { return extendedScope.RejectWire("loop count " + count.ToString(), ref details); }

                    // These four arrays run parallel to loop: the 2D curve for each segment,
                    // whether it follows a selected edge, and whether its start or end lies on the
                    // corner.
                    ICurve2D[] original = new ICurve2D[count];
                    bool[] selected = new bool[count];
                    bool[] startTouches = new bool[count];
                    bool[] endTouches = new bool[count];
                    // Corner-touch tolerance, the larger of radius·1e-4 and Precision.eps·1e4; for
                    // example radius 5 gives 0.0005 unless the eps floor is larger.
                    double uvTol = System.Math.Max(extendedScope.radius * 0.0001, Precision.eps * 10000.0);
                    for (int i = 0; i < count; i++)
                    {
                        IxviToGeneralTangentSegment segment = loop[i];
                        if (segment == null || segment.Edge == null)
                        {
                            return extendedScope.RejectWire("null segment " + i.ToString(), ref details);
                        }
                        // A segment counts as selected when it follows either boundary edge; if it
                        // follows both, matchesCommon wins below and commonPoint is used as its
                        // cut point.
                        bool matchesCommon = SegmentFollowsBoundaryEdge(
                            endFace, segment, commonBoundaryEdge);
                        bool matchesOther = SegmentFollowsBoundaryEdge(
                            endFace, segment, otherBoundaryEdge);
                        selected[i] = matchesCommon || matchesOther;
                        ICurve2D source = CloneBoundaryCurve2DForSegmentForIxviTo(endFace, segment);
                        if (source == null)
                        {
                            return extendedScope.RejectWire("missing pcurve " + i.ToString(), ref details);
                        }
                        if (selected[i])
                        {
                            GeoPoint selectedPoint = matchesCommon ? commonPoint : otherPoint;
                            // Both ends may touch the corner, as on a very short segment, and then
                            // both flags are set and both are passed to the trim.
                            startTouches[i] = (segment.StartPoint | corner) <= uvTol;
                            endTouches[i] = (segment.EndPoint | corner) <= uvTol;
                            if (!startTouches[i] && !endTouches[i])
                            {
                                return extendedScope.RejectWire("selected segment does not touch corner " + i.ToString(), ref details);
                            }
                            // The same target point is passed for both ends, and the touch flags
                            // decide which end or ends are cut back to it; unselected segments
                            // keep their full curve.
                            ICurve2D trimmed = TrimBoundaryCurve2DAtFilletTransitionForIxviTo(
                                endFace, source,
                                startTouches[i], selectedPoint,
                                endTouches[i], selectedPoint,
                                localPrecision, "IxviTo PlaneLinearExtendedLocal endpoint " + details.label);
                            if (trimmed == null)
                            {
                                return extendedScope.RejectWire("trim failed " + i.ToString(), ref details);
                            }
                            source = trimmed;
                        }
                        original[i] = source;
                    }

                    List<ICurve2D> rebuilt = new List<ICurve2D>();
                    bool insertedSection = false;
                    // Second pass: each curve is copied in loop order, and after curve i a section
                    // is added whenever i and its successor are both selected and the corner lies
                    // at i's end and at the successor's start; nextIndex wraps, so with count 5
                    // and i = 4 the successor is index 0.
                    for (int i = 0; i < count; i++)
                    {
                        ICurve2D stage = original[i];
                        if (stage == null)
                        {
                            return extendedScope.RejectWire("null rebuilt source curve " + i.ToString(), ref details);
                        }
                        rebuilt.Add(stage);
                        int nextIndex = (i + 1) % count;
                        if (selected[i] && selected[nextIndex] && endTouches[i] && startTouches[nextIndex])
                        {
                            // The 3D ends of the gap left by trimming come from the trimmed
                            // parameter curves evaluated on the surface.
                            GeoPoint endPoint = endFace.Surface.PointAt(stage.EndPoint);
                            GeoPoint nextPoint = endFace.Surface.PointAt(original[nextIndex].StartPoint);

                            ICurve section = null;
                            // The distances start at MaxValue so that the trace below still prints
                            // values when an exception stops their calculation.
                            double sameStart = double.MaxValue, sameEnd = double.MaxValue;
                            double reverseStart = double.MaxValue, reverseEnd = double.MaxValue;
                            // Looser than uvTol, for sections and joins: radius 2 gives max(0.01,
                            // Precision.eps·1e4).
                            double acceptedTol = Math.Max(extendedScope.radius * 0.005, Precision.eps * 10000.0);
                            try
                            {
                                GeoPoint fixedStart = sectionCurve.StartPoint;
                                GeoPoint fixedEnd = sectionCurve.EndPoint;
                                sameStart = fixedStart | endPoint;
                                sameEnd = fixedEnd | nextPoint;
                                reverseStart = fixedEnd | endPoint;
                                reverseEnd = fixedStart | nextPoint;
                                // Each orientation is judged by its worse end. For example
                                // sameStart 0.001 and sameEnd 0.002 give 0.002, reverseStart 0.5
                                // and reverseEnd 0.4 give 0.5, so the curve keeps its direction
                                // with error 0.002.
                                bool reversed = Math.Max(reverseStart, reverseEnd) < Math.Max(sameStart, sameEnd);
                                double sectionError = reversed
                                    ? Math.Max(reverseStart, reverseEnd)
                                    : Math.Max(sameStart, sameEnd);
                                // The section is used only when both of its ends lie within
                                // acceptedTol of the gap ends, and Reverse is applied to the
                                // result of Clone, not to sectionCurve itself.
                                if (sectionError <= acceptedTol)
                                {
                                    section = sectionCurve.Clone();
                                    if (section != null && reversed) section.Reverse();
                                }
                            }
                            catch
                            {
                                section = null;
                            }
                            if (section == null)
                            {
                                if (extendedScope.traceLocal)
                                {
                                    Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint wire "
                                        + details.label + " section orient distances at " + i.ToString()
                                        + " sameStart=" + sameStart.ToString("G17", CultureInfo.InvariantCulture)
                                        + " sameEnd=" + sameEnd.ToString("G17", CultureInfo.InvariantCulture)
                                        + " reverseStart=" + reverseStart.ToString("G17", CultureInfo.InvariantCulture)
                                        + " reverseEnd=" + reverseEnd.ToString("G17", CultureInfo.InvariantCulture)
                                        + " tolerance=" + acceptedTol.ToString("G17", CultureInfo.InvariantCulture));
                                }
                                return extendedScope.RejectWire("section orient failed at " + i.ToString(), ref details);
                            }
                            // The 3D section is mapped into endFace's parameter space so it can
                            // join the loop's 2D curves.
                            ICurve2D projected = endFace.Surface.GetProjectedCurve(section, 0.0);
                            if (projected == null)
                            {
                                return extendedScope.RejectWire("section projection failed at " + i.ToString(), ref details);
                            }
                            try
                            {
                                // AdjustPeriodicStartPoint is run against stage.EndPoint both
                                // before and after the direction check, because a Reverse changes
                                // which end is the start; failures of these steps are ignored.
                                SurfaceHelper.AdjustPeriodicStartPoint(
                                    endFace.Surface, stage.EndPoint, projected);
                            }
                            catch { }
                            try
                            {
                                GeoPoint projectedStart =
                                    endFace.Surface.PointAt(projected.StartPoint);
                                GeoPoint projectedEnd =
                                    endFace.Surface.PointAt(projected.EndPoint);
                                // Projection may flip the direction, so the summed end distances
                                // decide; for example 0.3 same against 0.01 reverse leads to a
                                // Reverse.
                                double sameDistance =
                                    (projectedStart | endPoint) + (projectedEnd | nextPoint);
                                double reverseDistance =
                                    (projectedEnd | endPoint) + (projectedStart | nextPoint);
                                if (reverseDistance < sameDistance) projected.Reverse();
                            }
                            catch { }
                            try
                            {
                                SurfaceHelper.AdjustPeriodicStartPoint(
                                    endFace.Surface, stage.EndPoint, projected);
                            }
                            catch { }
                            // The section's start has to meet the end of the trimmed curve before
                            // it within acceptedTol, checked through ParameterPointsJoin on
                            // endFace.
                            if (!ParameterPointsJoin(endFace, stage.EndPoint, projected.StartPoint, acceptedTol))
                            {
                                return extendedScope.RejectWire("section start gap at " + i.ToString(), ref details);
                            }
                            try
                            {
                                // The next segment is adjusted against the section's end, which is
                                // the point it now has to join.
                                SurfaceHelper.AdjustPeriodicStartPoint(
                                    endFace.Surface, projected.EndPoint, original[nextIndex]);
                            }
                            catch { }
                            if (!ParameterPointsJoin(endFace, projected.EndPoint, original[nextIndex].StartPoint, acceptedTol))
                            {
                                return extendedScope.RejectWire("section end gap at " + i.ToString(), ref details);
                            }

                            // This runs only after both gaps have passed the tolerance, with the
                            // exact parameter ends of the neighbouring curves.
                            IxviToForceCurveEndPoints(projected, stage.EndPoint, original[nextIndex].StartPoint);
                            rebuilt.Add(projected);
                            insertedSection = true;
                        }
                    }
                    // At least one section is required; with three or more segments plus one
                    // section, rebuilt has at least four curves.
                    if (!insertedSection || rebuilt.Count < 4)
                    {
                        return extendedScope.RejectWire("no section inserted count=" + rebuilt.Count.ToString(), ref details);
                    }
                    // Closing pass over the rebuilt loop: curve i is checked against its
                    // predecessor, and index 0 pairs with the last curve.
                    for (int i = 0; i < rebuilt.Count; i++)
                    {
                        ICurve2D previous = rebuilt[(i + rebuilt.Count - 1) % rebuilt.Count];
                        ICurve2D current = rebuilt[i];
                        if (previous == null || current == null)
                        {
                            return extendedScope.RejectWire("null final curve " + i.ToString(), ref details);
                        }
                        try
                        {
                            SurfaceHelper.AdjustPeriodicStartPoint(endFace.Surface, previous.EndPoint, current);
                        }
                        catch { }
                        // When fxt returns false for the predecessor's end and this curve's start,
                        // the wire is rejected as a final join gap.
                        if (!fxt(endFace, previous.EndPoint, current.StartPoint))
                        {
                            if (extendedScope.traceLocal)
                            {
                                Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint wire " + details.label + " gap at segment " + i.ToString());
                            }
                            return extendedScope.RejectWire("final join gap at " + i.ToString(), ref details);
                        }
                        // Setting StartPoint to the predecessor's EndPoint makes each join exact
                        // before the border is built.
                        current.StartPoint = previous.EndPoint;
                    }

                    extendedScope.TraceEndpointWireCurves("pre-border", rebuilt, ref details);
                    // Three ways to build the border are tried in turn: FromOrientedList, then
                    // FromOrientedList with true, then FromUnorientedList with true; the first
                    // non-null result is kept.
                    Border border = Border.FromOrientedList(rebuilt.ToArray());
                    if (border == null)
                    {
                        border = Border.FromOrientedList(rebuilt.ToArray(), true);
                    }
                    if (border == null)
                    {
                        border = Border.FromUnorientedList(rebuilt.ToArray(), true);
                    }
                    if (border == null)
                    {
                        return extendedScope.RejectWire("border build failed", ref details);
                    }
                    try
                    {
                        extendedScope.TraceEndpointWireCurves("post-border", border.AsPath().SubCurves, ref details);
                    }
                    catch { }

                    // The face is made on a clone of endFace's surface, with the new border as its
                    // only outline.
                    Face replacement = Face.MakeFace(endFace.Surface.Clone(), new SimpleShape(border));
                    if (replacement == null)
                    {
                        return extendedScope.RejectWire("face make failed", ref details);
                    }
                    // A face that fails CheckConsistency is reversed once and checked again;
                    // failing twice rejects it.
                    if (!replacement.CheckConsistency())
                    {
                        replacement.ReverseOrientation();
                        if (!replacement.CheckConsistency()) { return extendedScope.RejectWire("face consistency failed", ref details); }
                    }
                    try
                    {
                        // Attributes are taken from the original end face, and a failure here does
                        // not stop the rebuild.
                        replacement.CopyAttributes(endFace);
                    }
                    catch { }
                    // Trace only: the outline edges' 2D curves on the new face are gathered so
                    // they can be compared with the pre-border and post-border dumps.
                    if (extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint wire " + details.label + " rebuilt curves=" + rebuilt.Count.ToString());
                        try
                        {
                            List<ICurve2D> working = new List<ICurve2D>();
                            foreach (Edge edge in replacement.OutlineEdges)
                            {
                                if (edge == null) continue;
                                ICurve2D source2d = edge.Curve2D(replacement);
                                if (source2d != null) working.Add(source2d);
                            }
                            extendedScope.TraceEndpointWireCurves("post-face", working, ref details);
                        }
                        catch { }
                    }
                    return replacement;
                }
                catch (Exception exception)
                {
                    if (extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint wire " + details.label
                            + " failed " + exception.GetType().Name + ": " + exception.Message);
                    }
                    // An exception yields null directly and does not go through extendedScope.RejectWire.
                    return null;
                }
            }

            /// <summary>
            /// A Line counts as straight at once. Any other curve must stay within tolerance of its
            /// chord at parameters 1/4, 1/2 and 3/4 and have start and end directions that
            /// Precision.SameDirection accepts. Any exception gives false.
            /// </summary>
            internal bool IsSelectedCurveStraight()
            {
                try
                {
                    if (selectedCurve is Line) return true;
                    GeoPoint start = selectedCurve.StartPoint;
                    GeoPoint end = selectedCurve.EndPoint;
                    GeoVector direction = end - start;
                    // A closed or zero-length curve has no chord to measure against and is
                    // reported as not straight.
                    if (direction.Length <= Precision.eps) return false;

                    // Example: radius 3 gives max(3e-5, Precision.eps·1000).
                    double tolerance =
                        Math.Max(extendedScope.radius * 1e-5, Precision.eps * 1000.0);
                    for (int i = 1; i <= 3; i++)
                    {
                        GeoPoint sample =
                            selectedCurve.PointAt(i / 4.0);
                        // par locates the foot of the perpendicular from the sample on the chord
                        // line, and onChord is that point, so the distance measures how far the
                        // curve strays from the chord.
                        double par =
                            Geometry.LinePar(start, direction, sample);
                        GeoPoint onChord = start + par * direction;
                        if ((onChord | sample) > tolerance) return false;
                    }
                    GeoVector startDirection =
                        selectedCurve.StartDirection;
                    GeoVector endDirection =
                        selectedCurve.EndDirection;
                    if (startDirection.IsNullVector()
                        || endDirection.IsNullVector()) return false;
                    return Precision.SameDirection(
                        startDirection, endDirection, false);
                }
                catch { return false; }
            }

            /// <summary>
            /// The probe is the base curve's midpoint shifted by half the extrusion, which for a
            /// straight root lies in the middle of the extruded side face. The nearest face of
            /// toRound, other than the two endpoint faces, is returned only when its surface lies
            /// within tol of the probe. sideFace is checked for null only.
            /// </summary>
            internal Face FindSourceFaceForSide(Face sideFace, ICurve baseCurve, GeoVector extrusion)
            {
                if (sideFace == null || baseCurve == null) return null;
                try
                {
                    GeoPoint probe =
                        baseCurve.PointAt(0.5) + 0.5 * extrusion;
                    Face best = null;
                    double bestDistance = double.MaxValue;
                    double tol = Math.Max(
                        extendedScope.radius * 0.0001,
                        Precision.eps * 10000.0);
                    foreach (Face candidate in extendedScope.toRound.Faces)
                    {
                        if (candidate == null || candidate == endFace0
                            || candidate == endFace1) continue;
                        // NaN or infinite distances are skipped; on equal distances the face found
                        // first is kept.
                        double distance = candidate.Surface.GetDistance(probe);
                        if (!double.IsNaN(distance) && !double.IsInfinity(distance)
                            && distance < bestDistance)
                        {
                            best = candidate;
                            bestDistance = distance;
                        }
                    }
                    // Example: radius 2 gives tol max(0.0002, Precision.eps·1e4), so a nearest
                    // face 0.01 away gives null.
                    return best != null && bestDistance <= tol ? best : null;
                }
                catch { return null; }
            }

            /// <summary>
            /// Builds a closed shell from baseEndpoint, a copy translated by extrusion, and one
            /// extruded side per edge of the base. It returns null unless the selected curve is
            /// straight, the extrusion has length and the resulting volume passes the check against
            /// toRound.
            /// </summary>
            internal Shell MakeEndpointPrism(
                Face baseEndpoint, Face oppositeEndpoint,
                GeoVector extrusion, string label)
            {
                if (baseEndpoint == null || oppositeEndpoint == null
                    || extrusion.Length <= Precision.eps || !IsSelectedCurveStraight()) return null;
                try
                {
                    // Both caps start as clones of the base face; only cap1 is moved, and it takes
                    // the attributes of the opposite endpoint face.
                    Face cap0 = baseEndpoint.Clone() as Face;
                    Face cap1 = baseEndpoint.Clone() as Face;
                    if (cap0 == null || cap1 == null) return null;
                    cap1.Modify(ModOp.Translate(extrusion));
                    try { cap1.CopyAttributes(oppositeEndpoint); } catch { }

                    List<Face> faces = new List<Face>();
                    Edge[] endContour = cap0.AllEdges;
                    // Starts at the extrusion length and shrinks to the shortest non-degenerate
                    // edge, bounding the sewing tolerance by the smallest feature.
                    double commonFaceLength = extrusion.Length;
                    for (int i = 0; i < endContour.Length; i++)
                    {
                        Edge edge = endContour[i];
                        // An edge with no 3D curve aborts the whole prism, while zero-length edges
                        // are only skipped.
                        if (edge == null || edge.Curve3D == null) return null;
                        ICurve root = edge.Curve3D.Clone();
                        if (root == null || root.Length <= Precision.eps) continue;
                        commonFaceLength = Math.Min(commonFaceLength, root.Length);
                        // Each side is the edge curve swept along a straight line of the extrusion
                        // length, starting at the edge's start point.
                        Face side =
                            Make3D.ExtrudeCurveToFace(
                                root, Line.TwoPoints(
                                    root.StartPoint, root.StartPoint + extrusion));
                        if (side == null) return null;
                        // Side attributes come from the matching face of toRound when
                        // FindSourceFaceForSide finds one, and from commonFace otherwise.
                        Face preferred = FindSourceFaceForSide(side, root, extrusion);
                        if (preferred != null)
                            { try { side.CopyAttributes(preferred); } catch { } }
                        else
                        {
                            try { side.CopyAttributes(extendedScope.commonFace); } catch { }
                        }
                        faces.Add(side);
                    }
                    faces.Add(cap0);
                    faces.Add(cap1);

                    // Example: shortest edge 0.5, extrusion 2, radius 2 gives max(0.5·1e-5 = 5e-6,
                    // max(2e-6, Precision.eps·1e4)).
                    double sewTolerance = Math.Max(
                        Math.Min(commonFaceLength, extrusion.Length) * 1e-5,
                        Math.Max(
                            extendedScope.radius * 1e-6,
                            Precision.eps * 10000.0));
                    // Sewing is tried with true first and repeated with false only when the first
                    // call gives no shells.
                    Shell[] sewn =
                        Make3D.SewFaces(faces.ToArray(), sewTolerance, true);
                    if (sewn == null || sewn.Length == 0)
                        sewn = Make3D.SewFaces(faces.ToArray(), sewTolerance, false);
                    Shell best = null;
                    double bestVolume = 0.0;
                    // Each sewn shell gets a try at closing open edges, vertex recalculation and
                    // outward orientation. It is kept only if it has no open edges, is closed,
                    // passes CheckConsistency and has a larger positive volume than the best so
                    // far.
                    for (int i = 0; sewn != null && i < sewn.Length; i++)
                    {
                        Shell candidate = sewn[i];
                        if (candidate == null) continue;
                        try
                        {
                            if (candidate.OpenEdges.Length != 0)
                            {
                                candidate.TryConnectOpenEdges();
                                TryConnectOpenEdgePairsWithTolerance(
                                    candidate, sewTolerance, true, null, true, false, false);
                                candidate.ClearEdgeCache();
                            }
                            candidate.RecalcVertices();
                            candidate.AssertOutwardOrientation();
                        }
                        catch { }
                        // int.MaxValue is the default so that a shell whose OpenEdges cannot be
                        // read counts as open and is skipped.
                        int openCount = int.MaxValue;
                        try { openCount = candidate.OpenEdges.Length; } catch { }
                        if (openCount != 0 || !candidate.IsClosed) continue;
                        try { if (!candidate.CheckConsistency()) continue; }
                        catch { continue; }
                        double volume = 0.0;
                        try { volume = Math.Abs(candidate.Volume(Precision.eps)); }
                        catch { }
                        if (volume <= Precision.eps || volume <= bestVolume) continue;
                        best = candidate; bestVolume = volume;
                    }
                    if (best == null) return null;
                    double originalVolume = 0.0;
                    try { originalVolume = Math.Abs(extendedScope.toRound.Volume(Precision.eps)); }
                    catch { }
                    // The prism must be smaller than toRound by more than volumeGain and at least
                    // half its volume. With original volume 100, a result of 80 passes, 40 is too
                    // small, and one within the small margin below 100 is rejected. The check is
                    // skipped when toRound's volume could not be computed.
                    if (originalVolume > Precision.eps && bestVolume > Precision.eps)
                    {
                        double volumeGain = Math.Max(
                            originalVolume * 1.0e-8,
                            Precision.eps * 100000.0);
                        if (bestVolume >= originalVolume - volumeGain
                            || bestVolume < originalVolume * 0.5)
                        {
                            if (extendedScope.traceLocal)
                            {
                                Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint prism "
                                    + label + " rejected volume original=" + originalVolume.ToString("G17")
                                    + " result=" + bestVolume.ToString("G17"));
                            }
                            return null;
                        }
                    }
                    if (extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint prism " + label
                            + " succeeded faces=" + best.Faces.Length.ToString()
                            + " volume=" + bestVolume.ToString("G17"));
                    }
                    return best;
                }
                catch (Exception exception)
                {
                    if (extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint prism " + label
                            + " failed " + exception.GetType().Name + ": " + exception.Message);
                    }
                    return null;
                }
            }

            /// <summary>
            /// Only planar candidates can match; the method is true when EndFaceInCandidatePlane
            /// accepts either endpoint face for the candidate's plane.
            /// </summary>
            internal bool MatchesEndpointPlane(Face candidateFace)
            {
                // detail is a struct assigned field by field and passed by ref to each
                // EndFaceInCandidatePlane call.
                CandidatePlaneScope detail;
                detail.candidatePlane =
                    candidateFace?.Surface as PlaneSurface;
                if (detail.candidatePlane == null) return false;
                return extendedScope.EndFaceInCandidatePlane(endFace0, ref detail) || extendedScope.EndFaceInCandidatePlane(endFace1, ref detail);
            }
        }

        /// <summary>
        /// Holds a reference plane, an inward vector, a tolerance and a radius, and measures how
        /// deep points, edges and faces lie along inward from the plane's location.
        /// </summary>
        private sealed class OppositeFilletPlaneContext
        {
            public Plane plane;
            public GeoVector inward;
            public double precision;
            public Action<string> trace;
            public double radius;
            public Func<Vertex, double> vertexDepthSelector;
            public Func<Edge, bool> edgeAtRadiusPredicate;

            /// <summary>
            /// Depth is the dot product of the offset from plane.Location with inward, so it equals
            /// a true distance only when inward has unit length; points on the inward side give
            /// positive values.
            /// </summary>
            internal double DepthOf(GeoPoint point)
            {
                return Dot(point - plane.Location, inward);
            }

            /// <summary>
            /// Samples nine points at parameters 0, 1/8, …, 1; every sample must be finite and
            /// within precision of depth, so an edge that dips between samples can still pass.
            /// </summary>
            internal bool EdgeLiesAtDepth(Edge edge, double depth)
            {
                if (edge?.Curve3D == null) return false;
                for (int i = 0; i <= 8; i++)
                {
                    double sampleDepth = DepthOf(edge.Curve3D.PointAt(i / 8.0));
                    if (!double.IsFinite(sampleDepth) || Math.Abs(sampleDepth - depth) > precision) return false;
                }
                return true;
            }

            /// <summary>
            /// Returns null after tracing, so callers can reject with a single return statement.
            /// </summary>
            internal Shell Reject(string reason)
            {
                trace?.Invoke("opposite full-thickness fillet rejected: " + reason);
                return null;
            }

            internal double VertexDepth(Vertex v)
            {
                return DepthOf(v.Position);
            }

            /// <summary>
            /// Only ruled or Coons-boundary faces qualify, and only when every edge is at radius
            /// depth; the predicate is created on first use and cached in edgeAtRadiusPredicate,
            /// and a delegate already stored there is used instead.
            /// </summary>
            internal bool IsRuledFaceAtRadius(Face face)
            {
                if (face.Surface is RuledSurface || face.Surface is CoonsBoundarySurface)
                {
                    return face.AllEdges.All(edgeAtRadiusPredicate ?? (edgeAtRadiusPredicate = new Func<Edge, bool>(IsEdgeAtRadius)));
                }
                return false;
            }

            /// <summary>
            /// An edge without a 3D curve is judged by the depth of Vertex1 alone; otherwise all
            /// sampled points must lie at radius depth.
            /// </summary>
            internal bool IsEdgeAtRadius(Edge edge)
            {
                return edge.Curve3D == null
                    ? Math.Abs(DepthOf(edge.Vertex1.Position) - radius) <= precision
                    : EdgeLiesAtDepth(edge, radius);
            }
        }

        private sealed partial class FilletStripesState
        {
            /// <summary>
            /// Fillet radius shared by the methods below; IsFilletSurfaceFace compares cylinder
            /// radii against it.
            /// </summary>
            public double radius;
            public bool traceRoundEdges;
            public string traceRoundEdgesFilter;
            /// <summary>
            /// Supplies the elapsed time in Trace; if it is null the write throws and the catch
            /// there drops the message.
            /// </summary>
            public Stopwatch roundEdgesStopwatch;
            public Edge[] edges;
            public Shell toRound;
            public bool allInward;
            public List<ICurve> roundEdgesConstructionRails;
            public HashSet<Edge> roundEdgesCalculationEdges;
            public Dictionary<Edge, Tuple<Face, Face>> tangentialIntersectionEdges;
            public Dictionary<Edge, Tuple<ICurve, Face>> rawFillets;
            public Dictionary<Edge, IxviToFilletStripeData> filletStripes;
            public Dictionary<Edge, Edge> collapsedTerminalBoundarySources;
            public Dictionary<Edge, GeoPoint> degenerateFilletCenters;
            public Dictionary<Vertex, List<Edge>> joiningVertices;
            public Dictionary<Vertex, int> selectedVertexUseCount;
            public Dictionary<Edge, Tuple<bool, bool>> solvedStationEndpoints;
            public bool mixedConvexConcavePlanarPerimeterCandidate;
            public Edge mixedConvexConcaveInwardEndpointEdge;
            public Dictionary<Tuple<Edge, Vertex>, GeoVector2D> collapsedMixedDirectionOriginalRailDirections;
            public Dictionary<(Face, Vertex), GeoPoint> rollingSetbackPoints;
            public bool exactClosedSmoothSelectedChain;
            public Face collapsedCommonFace;
            public Dictionary<Tuple<Edge, Vertex>, ICurve> collapsedMixedDirectionOriginalSections;
            public Dictionary<Vertex, (Face, Edge)> rollingCappedOpenEnds;
            public List<Face> fillets;
            public Dictionary<Edge, List<double>> trihedralJunctionAxialParameters;
            public IxviToFilletStripeData boundedStripe;
            /// <summary>
            /// Delegate fields are cached on first use; here only filletSurfaceFacePredicate is
            /// filled in, by TouchesFilletSurface.
            /// </summary>
            public Func<Face, bool> filletSurfaceFacePredicate;
            public Func<(Edge, Vertex), bool> edgeVertexPredicate;
            public Func<Edge, bool> edgePredicate;
            public Func<Vertex, bool> vertexPredicate;
            public Func<Face, double> faceScore;

            /// <summary>
            /// True when any face around the vertex is a fillet surface face as judged by
            /// IsFilletSurfaceFace.
            /// </summary>
            internal bool TouchesFilletSurface(Vertex v)
            {
                return v.Faces.Any(filletSurfaceFacePredicate ?? (filletSurfaceFacePredicate = new Func<Face, bool>(IsFilletSurfaceFace)));
            }

            /// <summary>
            /// Any toroidal face counts, and so does a cylinder whose RadiusX is within
            /// Precision.eps·100 of radius; a cylinder of radius 2.5 with radius 2 does not.
            /// </summary>
            internal bool IsFilletSurfaceFace(Face f)
            {
                if (!(f.Surface is ToroidalSurface))
                {
                    CylindricalSurface cylinder = f.Surface as CylindricalSurface;
                    return cylinder != null && Math.Abs(cylinder.RadiusX - radius) <= Precision.eps * 100.0;
                }
                return true;
            }

            /// <summary>
            /// Messages are printed only when tracing is on and, if a filter is set, only when they
            /// contain it, ignoring case; a null message is dropped when a filter is set.
            /// </summary>
            internal void Trace(string message)
            {
                if (!traceRoundEdges) return;
                if (!string.IsNullOrEmpty(traceRoundEdgesFilter))
                {
                    if (message == null || message.IndexOf(traceRoundEdgesFilter, StringComparison.OrdinalIgnoreCase) < 0) return;
                }
                try
                {
                    Console.Error.WriteLine("[RoundEdges trace +" + roundEdgesStopwatch.ElapsedMilliseconds.ToString() + "ms] " + message);
                }
                catch { }
            }

            /// <summary>
            /// Picks two opposite sides of the fillet face's parameter rectangle as the boundary
            /// lines tangent to the primary and secondary faces. On success the out curves are the
            /// two Line2D sides, assigned to primary and secondary.
            /// </summary>
            internal bool TryFindTangentBoundaryPair(
                Face fillet, Face primaryFace, Face secondaryFace, ICurve sectionCurve,
                out ICurve2D primaryCurve, out ICurve2D secondaryCurve)
            {
                // context is a value passed by ref into the helper tests, carrying the faces, the
                // v range and the rolling surface.
                RollingFilletBoundaryContext context = default;
                context.fillet = fillet;
                context.primaryFace = primaryFace;
                context.secondaryFace = secondaryFace;
                primaryCurve = null;
                secondaryCurve = null;
                if (context.fillet?.Surface == null || context.primaryFace?.Surface == null
                    || context.secondaryFace?.Surface == null || sectionCurve == null)
                {
                    return false;
                }
                BoundingRect domain;
                try
                {
                    domain = context.fillet.Domain;
                    // An empty or infinite domain, or one that throws, falls back to the unit
                    // rectangle so the four side lines are still finite.
                    if (domain.IsEmpty() || domain.IsInfinite) domain = BoundingRect.UnitBoundingRect;
                }
                catch
                {
                    domain = BoundingRect.UnitBoundingRect;
                }
                double u0 = domain.Left;
                double u1 = domain.Right;
                context.v0 = domain.Bottom;
                context.v1 = domain.Top;
                // A rectangle with no width or no height cannot give two distinct opposite sides.
                if (Math.Abs(u1 - u0) <= Precision.eps || Math.Abs(context.v1 - context.v0) <= Precision.eps) return false;
                // The u lines run along v at fixed u, and the v lines run along u at fixed v; for
                // domain [0,1]×[0,2], uStart goes from (0,0) to (0,2).
                ICurve2D uStart = new Line2D(new GeoPoint2D(u0, context.v0), new GeoPoint2D(u0, context.v1));
                ICurve2D uEnd = new Line2D(new GeoPoint2D(u1, context.v0), new GeoPoint2D(u1, context.v1));
                ICurve2D vStart = new Line2D(new GeoPoint2D(u0, context.v0), new GeoPoint2D(u1, context.v0));
                ICurve2D vEnd = new Line2D(new GeoPoint2D(u0, context.v1), new GeoPoint2D(u1, context.v1));
                context.rolling = context.fillet.Surface as RollingBallFilletSurface;
                if (context.rolling != null)
                {
                    // For a rolling-ball surface, the constant-u sides are tried first in both
                    // assignments, and the first pairing that IsConstantUBoundaryOnSurface accepts
                    // on both faces is returned without scoring.
                    if (IsConstantUBoundaryOnSurface(u0, context.primaryFace.Surface, ref context) && IsConstantUBoundaryOnSurface(u1, context.secondaryFace.Surface, ref context))
                    {
                        primaryCurve = uStart;
                        secondaryCurve = uEnd;
                        return true;
                    }
                    if (IsConstantUBoundaryOnSurface(u1, context.primaryFace.Surface, ref context) && IsConstantUBoundaryOnSurface(u0, context.secondaryFace.Surface, ref context))
                    {
                        primaryCurve = uEnd;
                        secondaryCurve = uStart;
                        return true;
                    }
                }
                double uScore, vScore;
                bool uPrimaryFirst, vPrimaryFirst;
                // cwe reports for each pair whether a match was found, a score, and whether the
                // primary face goes with the first line.
                bool uFound = cwe(uStart, uEnd, out uScore, out uPrimaryFirst, ref context);
                bool vFound = cwe(vStart, vEnd, out vScore, out vPrimaryFirst, ref context);
                if (!uFound && !vFound) return false;
                // The lower score wins, and u wins ties; for example u 0.1 and v 0.05, both found,
                // select the v sides.
                bool useU = uFound && (!vFound || uScore <= vScore);
                ICurve2D first = useU ? uStart : vStart;
                ICurve2D second = useU ? uEnd : vEnd;
                bool primaryFirst = useU ? uPrimaryFirst : vPrimaryFirst;
                if (primaryFirst)
                {
                    primaryCurve = first;
                    secondaryCurve = second;
                }
                else
                {
                    primaryCurve = second;
                    secondaryCurve = first;
                }
                Trace("swept tangent boundary pair=" + (useU ? "constant-u" : "constant-v")
                    + " scores=" + uScore.ToString("G17") + "/" + vScore.ToString("G17"));
                return true;
            }
        }
    }
}
