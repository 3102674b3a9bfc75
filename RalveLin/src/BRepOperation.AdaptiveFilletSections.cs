/*
 * Samples fillet cross sections along an existing chain of edges, reconciles the sections where
 * consecutive edges meet, and uses them to build parameter-space curves and to split fillet face
 * boundaries at the joints. Each path curve is sampled into sections that are kept two ways: in a
 * per-edge dictionary, and in one chain-wide list where each joint between edges appears only
 * once. Joint sections of neighbouring edges are then averaged into one shared geometry and their
 * arcs are rebuilt. The chain-wide joint indices then drive splitting of the fillet face's common
 * and other boundary edges, and each split piece's 3D curve is rebuilt from its pcurve. Many
 * helpers catch exceptions and report failure as false, null, zero or double.MaxValue.
 */
namespace RalveLin;

using RalveLin.Curve2D;
using RalveLin.GeoObject;
using Ellipse = GeoObject.Ellipse;
using Line = GeoObject.Line;
using Path = GeoObject.Path;
using Point = GeoObject.Point;

public partial class BRepOperation : OctTree<BRepItem>
{
    /// <summary>
    /// Pairs orderedEdges[i] with path curve i and samples that curve at
    /// PocketFilletSweepSampleCount evenly spaced parameters, building one section per sample
    /// through TryMakeExistingFilletAdaptiveSectionForIxviTo. Any null input, count mismatch, too
    /// few samples, evaluation exception or failed section makes the whole call return false, and
    /// the out collections may already be partly filled at that point.
    /// </summary>
    private static bool TryCollectExistingFilletAdaptiveSectionsForIxviTo(
        Shell shell,
        Face commonFace,
        List<Edge> orderedEdges,
        Path path,
        double radius,
        out List<IxviToAdaptiveFilletSection> sections,
        out Dictionary<Edge, List<IxviToAdaptiveFilletSection>> sectionsByEdge,
        bool skipSolidContainment = false,
        bool trace = false)
    {
        // The out collections are assigned before any early return, so callers always receive
        // non-null, possibly empty, containers.
        sections = new List<IxviToAdaptiveFilletSection>();
        sectionsByEdge = new Dictionary<Edge, List<IxviToAdaptiveFilletSection>>();
        if (shell == null || commonFace == null || orderedEdges == null || path == null)
            return false;
        // Each ordered edge must match exactly one path curve by index, and an empty chain is
        // rejected.
        if (orderedEdges.Count == 0 || orderedEdges.Count != path.CurveCount)
            return false;

        var curves = path.Curves;
        for (int edgeIndex = 0; edgeIndex < curves.Length; edgeIndex++)
        {
            ICurve pathCurve = curves[edgeIndex];
            Edge edge = orderedEdges[edgeIndex];
            if (pathCurve == null || edge == null)
                return false;

            // Fewer than two samples cannot cover both ends of a curve, so this fails the whole
            // chain rather than skipping the edge.
            int sampleCount = PocketFilletSweepSampleCount(pathCurve, radius);
            if (sampleCount < 2)
                return false;

            List<IxviToAdaptiveFilletSection> edgeSections;
            // If the same edge appears twice in orderedEdges, both passes append to the same
            // per-edge list.
            if (!sectionsByEdge.TryGetValue(edge, out edgeSections))
            {
                edgeSections = new List<IxviToAdaptiveFilletSection>();
                sectionsByEdge[edge] = edgeSections;
            }

            for (int sampleIndex = 0; sampleIndex < sampleCount; sampleIndex++)
            {
                // Samples are evenly spaced in curve parameter. For example, 5 samples give
                // positions 0, 0.25, 0.5, 0.75 and 1.
                double position = sampleCount == 1 ? 0.0 : sampleIndex / (double)(sampleCount - 1);
                GeoPoint center;
                GeoVector tangent;
                try
                {
                    center = pathCurve.PointAt(position);
                    tangent = pathCurve.DirectionAt(position);
                }
                catch
                {
                    // The trace write has its own empty catch, so a console failure cannot replace
                    // the evaluation failure that is being reported.
                    if (trace)
                    {
                        try { Console.Error.WriteLine("[RoundEdges existing-chain] adaptive section curve eval failed edge=" + edgeIndex + " sample=" + sampleIndex); } catch { }
                    }
                    return false;
                }

                IxviToAdaptiveFilletSection section;
                // The label string carries edge, sample and full-precision position, so a failing
                // sample can be identified in trace output.
                if (!TryMakeExistingFilletAdaptiveSectionForIxviTo(
                        shell,
                        commonFace,
                        edge,
                        center,
                        tangent,
                        radius,
                        out section,
                        skipSolidContainment,
                        trace,
                        "edge=" + edgeIndex + " sample=" + sampleIndex + "/" + sampleCount + " pos=" + position.ToString("G17")))
                    return false;

                edgeSections.Add(section);
                // The first sample of each later edge stands for the same joint as the previous
                // edge's last sample. It stays in the per-edge list but is left out of the
                // chain-wide list. For example, three edges with 5 samples each give 15 per-edge
                // sections but 5+4+4 = 13 chain-wide ones.
                if (edgeIndex == 0 || sampleIndex != 0)
                    sections.Add(section);
            }
        }

        // Success needs at least two chain-wide sections, which any successful single edge already
        // provides.
        return sections.Count >= 2;
    }

    /// <summary>
    /// Builds an exact 3D curve through the selected section points when the first section's edge
    /// curve is a Line or a circular Ellipse. A Line gives a line from the first to the last point.
    /// A circle gives an arc through the first, middle and last points in the source circle's
    /// plane. Other curve types, an arc request with fewer than three sections, or any exception
    /// return null, so callers fall back to fitting.
    /// </summary>
    private static ICurve MakeExactSectionLocusCurveForIxviTo(
        List<IxviToAdaptiveFilletSection> edgeSections,
        Func<IxviToAdaptiveFilletSection, GeoPoint> pointSelector)
    {
        if (edgeSections == null || edgeSections.Count < 2 || pointSelector == null)
            return null;
        try
        {
            ICurve sourceCurve = edgeSections[0]?.Edge?.Curve3D;
            GeoPoint start = pointSelector(edgeSections[0]);
            GeoPoint end = pointSelector(edgeSections[edgeSections.Count - 1]);
            if (sourceCurve is Line)
            {
                Line line = Line.Construct();
                line.SetTwoPoints(start, end);
                return line;
            }
            if (sourceCurve is Ellipse sourceEllipse && sourceEllipse.IsCircle && edgeSections.Count >= 3)
            {
                // Integer division picks the middle section: 5 sections use index 2, and 4
                // sections also use index 2.
                GeoPoint middle = pointSelector(edgeSections[edgeSections.Count / 2]);
                Ellipse arc = Ellipse.Construct();
                arc.SetArc3Points(start, middle, end, sourceEllipse.Plane);
                return arc;
            }
        }
        catch
        {
        }
        return null;
    }

    /// <summary>
    /// Pairs section i with the curve point at parameter i/(n-1), so it measures how well the
    /// sections match an even parameter spacing along the curve. It returns the largest gap and
    /// sets maximumIndex to the section where that gap occurs. maximumIndex stays -1 when every gap
    /// is zero.
    /// </summary>
    private static double ExactSectionLocusResidualForIxviTo(
        ICurve curve,
        List<IxviToAdaptiveFilletSection> edgeSections,
        Func<IxviToAdaptiveFilletSection, GeoPoint> pointSelector,
        out int maximumIndex)
    {
        maximumIndex = -1;
        if (curve == null || edgeSections == null || edgeSections.Count < 2 || pointSelector == null)
            return double.MaxValue;
        double maximum = 0.0;
        for (int sectionIndex = 0; sectionIndex < edgeSections.Count; sectionIndex++)
        {
            double position = sectionIndex / (double)(edgeSections.Count - 1);
            // The | operator between two points is used as their distance throughout this code,
            // and any non-finite result aborts with double.MaxValue.
            double distance = curve.PointAt(position) | pointSelector(edgeSections[sectionIndex]);
            if (!double.IsFinite(distance))
                return double.MaxValue;
            if (distance > maximum)
            {
                maximum = distance;
                maximumIndex = sectionIndex;
            }
        }
        return maximum;
    }

    /// <summary>
    /// Evaluates the curve at 33 evenly spaced parameters (0, 1/32, up to 1), maps each point to
    /// the surface through PositionOf and back through PointAt, and returns the largest
    /// point-to-surface gap together with the curve parameter where it occurs. Invalid input or a
    /// non-finite distance yields double.MaxValue.
    /// </summary>
    private static double CurveSurfaceLocusResidualForIxviTo(
        ISurface surface,
        ICurve curve,
        out double parameterAtMaximum)
    {
        parameterAtMaximum = 0.0;
        if (surface == null || curve == null)
            return double.MaxValue;

        const int residualSampleCount = 32;
        double maximum = 0.0;
        for (int sampleIndex = 0; sampleIndex <= residualSampleCount; sampleIndex++)
        {
            double position = sampleIndex / (double)residualSampleCount;
            GeoPoint curvePoint = curve.PointAt(position);
            GeoPoint2D parameter = surface.PositionOf(curvePoint);
            double distance = curvePoint | surface.PointAt(parameter);
            if (!double.IsFinite(distance))
                return double.MaxValue;
            if (distance > maximum)
            {
                maximum = distance;
                parameterAtMaximum = position;
            }
        }
        return maximum;
    }

    /// <summary>
    /// Projects an exact 3D curve into the surface's parameter space, orients it from desiredStart
    /// to desiredEnd, and snaps its ends to those points' parameters. Any failure returns null.
    /// </summary>
    private static ICurve2D ProjectExactCurveOnSurfaceForIxviTo(
        ISurface surface,
        ICurve exactCurve,
        GeoPoint desiredStart,
        GeoPoint desiredEnd)
    {
        if (surface == null || exactCurve == null)
            return null;
        try
        {
            ICurve2D projected = surface.GetProjectedCurve(exactCurve, 0.0);
            if (projected == null)
                return null;

            GeoPoint2D start = surface.PositionOf(desiredStart);
            GeoPoint2D end = surface.PositionOf(desiredEnd);
            // Moves end to the periodic copy nearest start, so a curve crossing a seam is not
            // compared against an endpoint one full period away.
            end = IxviToAdjustPeriodicNear(surface, start, end);

            // Summed endpoint distances decide the orientation. If the projection runs from the
            // desired end back to the start, reversed is near zero while direct is about twice the
            // curve's parameter length, so the curve is reversed.
            double direct = (projected.StartPoint | start) + (projected.EndPoint | end);
            double reversed = (projected.StartPoint | end) + (projected.EndPoint | start);
            if (reversed < direct)
                projected.Reverse();
            // Snapping the ends removes projection error, so the 2D curve meets the section
            // points' parameters exactly.
            IxviToForceCurveEndPoints(projected, start, end);
            return projected;
        }
        catch
        {
            return null;
        }
    }

    /// <summary>
    /// Tries the exact line or arc projection first. The fallback fits a 2D curve through every
    /// section's surface parameter, shifting each one periodically toward the previous point so the
    /// sequence stays continuous across a seam.
    /// </summary>
    private static ICurve2D MakeSectionCurve2DOnFaceForIxviTo(
        Face face,
        List<IxviToAdaptiveFilletSection> edgeSections,
        Func<IxviToAdaptiveFilletSection, GeoPoint> pointSelector)
    {
        if (face == null || face.Surface == null || edgeSections == null || edgeSections.Count < 2 || pointSelector == null)
            return null;

        try
        {
            ICurve exactCurve = MakeExactSectionLocusCurveForIxviTo(edgeSections, pointSelector);
            if (exactCurve != null)
            {
                ICurve2D exactCurve2D = ProjectExactCurveOnSurfaceForIxviTo(
                    face.Surface,
                    exactCurve,
                    pointSelector(edgeSections[0]),
                    pointSelector(edgeSections[edgeSections.Count - 1]));
                if (exactCurve2D != null)
                    return exactCurve2D;
            }

            List<GeoPoint2D> points = new List<GeoPoint2D>();
            for (int sectionIndex = 0; sectionIndex < edgeSections.Count; sectionIndex++)
            {
                GeoPoint point = pointSelector(edgeSections[sectionIndex]);
                GeoPoint2D parameter = face.Surface.PositionOf(point);
                // Each point is adjusted relative to the last accepted point, not the first, so a
                // locus that winds steadily around a periodic direction keeps increasing.
                if (points.Count > 0)
                    parameter = IxviToAdjustPeriodicNear(face.Surface, points[points.Count - 1], parameter);
                points.Add(parameter);
            }

            ICurve2D curve = IxviToMakeCurve2D(points);
            if (curve == null)
                return null;
            // The fitted curve's ends are pinned to the first and last section parameters.
            IxviToForceCurveEndPoints(curve, points[0], points[points.Count - 1]);
            return curve;
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// Midpoint of the two points, written as start plus half the difference vector.
    /// </summary>
    private static GeoPoint AveragePointForIxviTo(GeoPoint first, GeoPoint second)
    {
        return first + 0.5 * (second - first);
    }

    /// <summary>
    /// Rebuilds the section's arc as a circular arc of the given radius around Center, sweeping
    /// from CommonTangent toward OtherTangent in the plane of the two center-to-tangent vectors.
    /// The sweep angle is the angle between those vectors. Zero vectors, parallel vectors, or an
    /// angle of 0 or π return false before the section is changed.
    /// </summary>
    private static bool TryRebuildAdaptiveFilletSectionArcForIxviTo(IxviToAdaptiveFilletSection section, double radius)
    {
        if (section == null || radius <= Precision.eps)
            return false;
        try
        {
            GeoVector first = section.CommonTangent - section.Center;
            GeoVector second = section.OtherTangent - section.Center;
            if (first.IsNullVector() || second.IsNullVector())
                return false;
            GeoVector normal = first ^ second;
            if (normal.IsNullVector())
                return false;
            normal.Norm();
            // (first×second)×first equals the part of second perpendicular to first, scaled by
            // |first|², so increasing angle from first turns toward second.
            GeoVector binormal = normal ^ first;
            if (binormal.IsNullVector())
                return false;
            binormal.Norm();
            // The dot product is clamped to [-1, 1] so that rounding just past 1 cannot make Acos
            // return NaN.
            double aperture = Math.Acos(Math.Max(-1.0, Math.Min(1.0, first.Normalized * second.Normalized)));
            if (aperture <= Precision.eps || aperture >= Math.PI)
                return false;

            Plane arcPlane = new Plane(section.Center, first, binormal);
            Ellipse arc = Ellipse.Construct();
            arc.SetArcPlaneCenterRadiusAngles(arcPlane, section.Center, radius, 0.0, aperture);
            // Keeps the existing number of arc points with a minimum of 2, or uses 9 when the
            // section has none yet.
            int pointCount = section.ArcPoints != null ? Math.Max(2, section.ArcPoints.Length) : 9;
            GeoPoint[] points = new GeoPoint[pointCount];
            for (int pointIndex = 0; pointIndex < pointCount; pointIndex++)
                points[pointIndex] = arc.PointAt(pointIndex / (double)(pointCount - 1));
            // The end samples are set to the tangent points themselves. If radius differs from
            // their distance to Center, these two points need not lie exactly on ArcCurve.
            points[0] = section.CommonTangent;
            points[pointCount - 1] = section.OtherTangent;
            section.ArcCurve = arc;
            section.ArcPoints = points;
            return true;
        }
        catch
        {
            return false;
        }
    }

    /// <summary>
    /// Finds the point on the edge nearest nearPoint by collecting candidates and keeping the
    /// closest. Candidates from the face pcurve come from projection, perpendicular feet, both ends
    /// and 15 interior samples, each mapped through the surface. Candidates from the 3D curve come
    /// from projection and both ends. Each source is guarded separately, so one failing call does
    /// not stop the others.
    /// </summary>
    private static bool TryClosestPointOnEdgeForIxviTo(Edge edge, Face face, GeoPoint nearPoint, double maxDistance, out GeoPoint pointOnEdge)
    {
        // On failure pointOnEdge is left equal to nearPoint.
        pointOnEdge = nearPoint;
        if (edge == null || face == null || face.Surface == null)
            return false;

        double bestDistance = double.MaxValue;
        GeoPoint bestPoint = nearPoint;
        const int FallbackSampleCount = 16;

        void TestPoint(GeoPoint candidate)
        {
            double distance = candidate | nearPoint;
            if (distance < bestDistance)
            {
                bestDistance = distance;
                bestPoint = candidate;
            }
        }

        try
        {
            ICurve2D curveOnFace = edge.Curve2D(face);

            void TestCurvePosition(double position)
            {
                if (double.IsNaN(position) || double.IsInfinity(position))
                    return;
                // Clamping keeps every candidate within the edge's own pcurve range, even if
                // projection returned a parameter beyond an end.
                position = IxviToClamp(position, 0.0, 1.0);
                TestPoint(face.Surface.PointAt(curveOnFace.PointAt(position)));
            }

            if (curveOnFace != null)
            {
                GeoPoint2D nearPoint2D = face.Surface.PositionOf(nearPoint);
                try { TestCurvePosition(curveOnFace.PositionOf(nearPoint2D)); } catch { }
                try
                {
                    GeoPoint2D[] feetPoint2D = curveOnFace.PerpendicularFoot(nearPoint2D);
                    if (feetPoint2D != null)
                        for (int feetIndex = 0; feetIndex < feetPoint2D.Length; feetIndex++)
                            try { TestCurvePosition(curveOnFace.PositionOf(feetPoint2D[feetIndex])); } catch { }
                }
                catch
                {
                }

                TestCurvePosition(0.0);
                TestCurvePosition(1.0);
                // Together with the two ends this gives 17 evenly spaced positions, a coarse net
                // for cases where projection and perpendicular feet miss the nearest point.
                for (int sampleIndex = 1; sampleIndex < FallbackSampleCount; sampleIndex++)
                    TestCurvePosition(sampleIndex / (double)FallbackSampleCount);
            }
        }
        catch
        {
        }

        try
        {
            if (edge.Curve3D != null)
            {
                double position = edge.Curve3D.PositionOf(nearPoint);
                if (!double.IsNaN(position) && !double.IsInfinity(position))
                {
                    position = IxviToClamp(position, 0.0, 1.0);
                    TestPoint(edge.Curve3D.PointAt(position));
                }
                TestPoint(edge.Curve3D.StartPoint);
                TestPoint(edge.Curve3D.EndPoint);
            }
        }
        catch
        {
        }

        // bestDistance stays double.MaxValue when no candidate was tested, so that case also
        // returns false.
        if (bestDistance > maxDistance)
            return false;
        pointOnEdge = bestPoint;
        return true;
    }

    /// <summary>
    /// Looks at every edge of firstFace that borders secondFace, checked through
    /// PrimaryFace/SecondaryFace and then OtherFace. It returns the point nearest nearPoint found
    /// on any such edge, within maxDistance. A null face or the same face twice fails immediately.
    /// </summary>
    private static bool TryFindSharedBoundaryPointForIxviTo(Face firstFace, Face secondFace, GeoPoint nearPoint, double maxDistance, out GeoPoint sharedPoint)
    {
        sharedPoint = nearPoint;
        if (firstFace == null || secondFace == null || firstFace == secondFace)
            return false;
        try
        {
            IEnumerable<Edge> edges = firstFace.Edges;
            if (edges == null)
                return false;

            double bestDistance = double.MaxValue;
            GeoPoint bestPoint = nearPoint;
            foreach (Edge edge in edges)
            {
                if (edge == null)
                    continue;
                bool touchesSecondFace = false;
                try { touchesSecondFace = edge.PrimaryFace == secondFace || edge.SecondaryFace == secondFace; } catch { }
                if (!touchesSecondFace)
                {
                    try { touchesSecondFace = edge.OtherFace(firstFace) == secondFace; } catch { }
                }
                if (!touchesSecondFace)
                    continue;
                GeoPoint pointOnEdge;
                // Edges whose nearest point lies beyond maxDistance are skipped rather than
                // failing the search.
                if (!TryClosestPointOnEdgeForIxviTo(edge, firstFace, nearPoint, maxDistance, out pointOnEdge))
                    continue;
                double distance = pointOnEdge | nearPoint;
                if (distance < bestDistance)
                {
                    bestDistance = distance;
                    bestPoint = pointOnEdge;
                }
            }

            if (bestDistance > maxDistance)
                return false;
            sharedPoint = bestPoint;
            return true;
        }
        catch
        {
            return false;
        }
    }

    /// <summary>
    /// Takes the midpoint of the two points and pulls it back onto the face surface through
    /// PositionOf and PointAt. When there is no surface or the projection throws, the plain
    /// midpoint is returned.
    /// </summary>
    private static GeoPoint ProjectAverageToFaceForIxviTo(Face face, GeoPoint first, GeoPoint second)
    {
        GeoPoint average = AveragePointForIxviTo(first, second);
        if (face == null || face.Surface == null)
            return average;

        try
        {
            GeoPoint2D parameter = face.Surface.PositionOf(average);
            return face.Surface.PointAt(parameter);
        }
        catch
        {
            return average;
        }
    }

    /// <summary>
    /// For each consecutive pair of edges, compares the current edge's last section with the next
    /// edge's first section, the two copies of one joint. If corner, center, common tangent and
    /// other tangent all agree within limit, both copies get shared averaged values and both arcs
    /// are rebuilt. Sections are changed in place, and TryCollect put the same objects into the
    /// chain-wide list, so the changes show there too. The count returned covers only joints where
    /// both rebuilds succeeded.
    /// </summary>
    private static int CanonicalizeExistingFilletChainJointsForIxviTo(
        Face commonFace,
        List<Edge> orderedEdges,
        Dictionary<Edge, List<IxviToAdaptiveFilletSection>> sectionsByEdge,
        double radius,
        double precision,
        bool trace)
    {
        if (commonFace == null || orderedEdges == null || sectionsByEdge == null)
            return 0;

        int canonicalized = 0;
        // For precision 1e-6, radius 2 gives max(0.01, max(0.04, 0.02)) = 0.04, and radius 0.5
        // gives 0.02.
        double limit = Math.Max(precision * 10000.0, Math.Max(radius * 0.02, 0.02));
        for (int edgeIndex = 0; edgeIndex < orderedEdges.Count - 1; edgeIndex++)
        {
            List<IxviToAdaptiveFilletSection> currentSections;
            List<IxviToAdaptiveFilletSection> nextSections;
            if (!sectionsByEdge.TryGetValue(orderedEdges[edgeIndex], out currentSections) ||
                !sectionsByEdge.TryGetValue(orderedEdges[edgeIndex + 1], out nextSections) ||
                currentSections == null || nextSections == null ||
                currentSections.Count == 0 || nextSections.Count == 0)
                continue;

            IxviToAdaptiveFilletSection currentJoint = currentSections[currentSections.Count - 1];
            IxviToAdaptiveFilletSection nextJoint = nextSections[0];
            if (currentJoint == null || nextJoint == null)
                continue;

            // This block runs only when tracing. It compares the two arc point lists in the same
            // order and in reverse, which shows whether the two joint arcs run in the same
            // direction, and measures how far each arc's points lie from its own ArcCurve.
            if (trace && currentJoint.ArcPoints != null && nextJoint.ArcPoints != null &&
                currentJoint.ArcPoints.Length == nextJoint.ArcPoints.Length &&
                currentJoint.ArcPoints.Length >= 2)
            {
                try
                {
                    double directMaximum = 0.0;
                    double directRms = 0.0;
                    double reverseMaximum = 0.0;
                    double reverseRms = 0.0;
                    double currentArcResidualMaximum = 0.0;
                    double nextArcResidualMaximum = 0.0;
                    int arcPointCount = currentJoint.ArcPoints.Length;
                    for (int pointIndex = 0; pointIndex < arcPointCount; pointIndex++)
                    {
                        double direct = currentJoint.ArcPoints[pointIndex] | nextJoint.ArcPoints[pointIndex];
                        double reverse = currentJoint.ArcPoints[pointIndex] | nextJoint.ArcPoints[arcPointCount - 1 - pointIndex];
                        directMaximum = Math.Max(directMaximum, direct);
                        reverseMaximum = Math.Max(reverseMaximum, reverse);
                        directRms += direct * direct;
                        reverseRms += reverse * reverse;
                        // Equal-length arc point lists of at least two points are guaranteed
                        // above, so traceParameter runs from 0 to 1.
                        double traceParameter = arcPointCount == 1
                            ? 0.0
                            : pointIndex / (double)(arcPointCount - 1);
                        if (currentJoint.ArcCurve != null)
                            currentArcResidualMaximum = Math.Max(
                                currentArcResidualMaximum,
                                currentJoint.ArcPoints[pointIndex] | currentJoint.ArcCurve.PointAt(traceParameter));
                        if (nextJoint.ArcCurve != null)
                            nextArcResidualMaximum = Math.Max(
                                nextArcResidualMaximum,
                                nextJoint.ArcPoints[pointIndex] | nextJoint.ArcCurve.PointAt(traceParameter));
                    }
                    Console.Error.WriteLine(
                        "[RoundEdges existing-chain] joint-geometry[" + edgeIndex +
                        "] directMax=" + directMaximum.ToString("G17") +
                        " directRms=" + Math.Sqrt(directRms / arcPointCount).ToString("G17") +
                        " reverseMax=" + reverseMaximum.ToString("G17") +
                        " reverseRms=" + Math.Sqrt(reverseRms / arcPointCount).ToString("G17") +
                        " firstArcResidual=" + currentArcResidualMaximum.ToString("G17") +
                        " secondArcResidual=" + nextArcResidualMaximum.ToString("G17") +
                        " firstOther=" + (currentJoint.OtherFace?.Surface?.GetType().Name ?? "<null>") +
                        " secondOther=" + (nextJoint.OtherFace?.Surface?.GetType().Name ?? "<null>"));
                }
                catch (Exception ex)
                {
                    Console.Error.WriteLine("[RoundEdges existing-chain] joint-geometry[" + edgeIndex + "] trace exception " + ex.GetType().Name + ": " + ex.Message);
                }
            }

            double cornerGap = currentJoint.Corner | nextJoint.Corner;
            double centerGap = currentJoint.Center | nextJoint.Center;
            double commonGap = currentJoint.CommonTangent | nextJoint.CommonTangent;
            double otherGap = currentJoint.OtherTangent | nextJoint.OtherTangent;
            // Joint copies farther apart than limit on any of the four points are not treated as
            // one joint and are left unchanged.
            if (cornerGap > limit || centerGap > limit || commonGap > limit || otherGap > limit)
            {
                if (trace)
                {
                    try { Console.Error.WriteLine("[RoundEdges existing-chain] joint[" + edgeIndex + "] canonicalize skipped cornerGap=" + cornerGap.ToString("G17") + " centerGap=" + centerGap.ToString("G17") + " commonGap=" + commonGap.ToString("G17") + " otherGap=" + otherGap.ToString("G17") + " limit=" + limit.ToString("G17")); } catch { }
                }
                continue;
            }

            GeoPoint sharedCorner = AveragePointForIxviTo(currentJoint.Corner, nextJoint.Corner);
            GeoPoint sharedCenter = AveragePointForIxviTo(currentJoint.Center, nextJoint.Center);
            // The averaged common tangent point is put back onto the common face so that it stays
            // on that surface.
            GeoPoint sharedCommon = ProjectAverageToFaceForIxviTo(
                commonFace,
                currentJoint.CommonTangent,
                nextJoint.CommonTangent);
            GeoPoint sharedOther;
            // When both sections touch the same other face, the midpoint is projected onto it.
            // When the faces differ, the joint should lie where they meet, so a point on their
            // shared boundary near the midpoint is preferred, with the plain midpoint as the last
            // resort.
            if (currentJoint.OtherFace == nextJoint.OtherFace)
                sharedOther = ProjectAverageToFaceForIxviTo(
                    currentJoint.OtherFace,
                    currentJoint.OtherTangent,
                    nextJoint.OtherTangent);
            else if (!TryFindSharedBoundaryPointForIxviTo(
                         currentJoint.OtherFace,
                         nextJoint.OtherFace,
                         AveragePointForIxviTo(currentJoint.OtherTangent, nextJoint.OtherTangent),
                         limit,
                         out sharedOther))
                sharedOther = AveragePointForIxviTo(currentJoint.OtherTangent, nextJoint.OtherTangent);

            // Both copies receive identical values so adjacent edges share exactly one joint
            // geometry. If a rebuild fails, the new points stay but the joint is not counted, and
            // the first section's arc may already have been rebuilt.
            currentJoint.Corner = sharedCorner;
            nextJoint.Corner = sharedCorner;
            currentJoint.Center = sharedCenter;
            nextJoint.Center = sharedCenter;
            currentJoint.CommonTangent = sharedCommon;
            nextJoint.CommonTangent = sharedCommon;
            currentJoint.OtherTangent = sharedOther;
            nextJoint.OtherTangent = sharedOther;
            if (TryRebuildAdaptiveFilletSectionArcForIxviTo(currentJoint, radius) &&
                TryRebuildAdaptiveFilletSectionArcForIxviTo(nextJoint, radius))
            {
                canonicalized++;
                if (trace)
                {
                    try { Console.Error.WriteLine("[RoundEdges existing-chain] joint[" + edgeIndex + "] canonicalized cornerGap=" + cornerGap.ToString("G17") + " centerGap=" + centerGap.ToString("G17") + " commonGap=" + commonGap.ToString("G17") + " otherGap=" + otherGap.ToString("G17")); } catch { }
                }
            }
        }
        return canonicalized;
    }

    /// <summary>
    /// Returns the chain-wide index of each edge's last section for every edge except the final
    /// one. This uses the same numbering as TryCollect, where later edges add Count-1 sections
    /// each. The scan stops at the first edge that has no sections.
    /// </summary>
    private static List<int> ExistingFilletChainJointSectionIndicesForIxviTo(
        List<Edge> orderedEdges,
        Dictionary<Edge, List<IxviToAdaptiveFilletSection>> sectionsByEdge)
    {
        List<int> indices = new List<int>();
        if (orderedEdges == null || sectionsByEdge == null)
            return indices;

        int globalIndex = -1;
        for (int edgeIndex = 0; edgeIndex < orderedEdges.Count; edgeIndex++)
        {
            List<IxviToAdaptiveFilletSection> sections;
            if (!sectionsByEdge.TryGetValue(orderedEdges[edgeIndex], out sections) || sections == null || sections.Count == 0)
                break;
            // For example, three edges with 5 sections each give globalIndex 4, 8 and 12, so the
            // result is [4, 8].
            globalIndex += edgeIndex == 0 ? sections.Count : sections.Count - 1;
            if (edgeIndex < orderedEdges.Count - 1)
                indices.Add(globalIndex);
        }
        return indices;
    }

    /// <summary>
    /// Among the face's outline edges, or all its edges when there is no outline, finds the one
    /// whose 3D start and end points best match start and end in either order. Null is returned if
    /// the smallest summed endpoint error exceeds tolerance.
    /// </summary>
    private static Edge FindFaceBoundaryEdgeByEndpointsForIxviTo(Face face, GeoPoint start, GeoPoint end, double tolerance)
    {
        if (face == null)
            return null;
        try
        {
            IEnumerable<Edge> edges = face.OutlineEdges;
            if (edges == null)
                edges = face.Edges;
            if (edges == null)
                return null;

            Edge best = null;
            double bestError = double.MaxValue;
            foreach (Edge edge in edges)
            {
                if (edge == null)
                    continue;
                GeoPoint edgeStart;
                GeoPoint edgeEnd;
                try
                {
                    if (edge.Curve3D == null)
                        continue;
                    edgeStart = edge.Curve3D.StartPoint;
                    edgeEnd = edge.Curve3D.EndPoint;
                }
                catch
                {
                    continue;
                }
                double directError = (edgeStart | start) + (edgeEnd | end);
                double reverseError = (edgeStart | end) + (edgeEnd | start);
                // Taking the smaller of the two orientations lets an edge match whichever
                // direction it runs.
                double error = Math.Min(directError, reverseError);
                if (error < bestError)
                {
                    bestError = error;
                    best = edge;
                }
            }

            if (bestError > tolerance)
                return null;
            return best;
        }
        catch
        {
            return null;
        }
    }

    /// <summary>
    /// Splits a boundary edge of the fillet face at the joint points chosen by pointSelector. Each
    /// joint's edge parameter comes from TryFindSplitParameterFromFacePcurveForIxviTo. Joints at
    /// either edge end or within 1e-7 of an earlier split are skipped. Each accepted joint gets a
    /// vertex with its position on the face, then Edge.Split cuts the edge and the pieces' 3D
    /// curves are rebuilt. Returns the number of split points, or 0 on any failure.
    /// </summary>
    private static int SplitFilletFaceBoundaryEdgeForIxviTo(
        Face filletFace,
        Edge boundaryEdge,
        List<IxviToAdaptiveFilletSection> sections,
        List<int> jointSectionIndices,
        Func<IxviToAdaptiveFilletSection, GeoPoint> pointSelector,
        double precision,
        string label,
        bool trace)
    {
        if (filletFace == null || filletFace.Surface == null || boundaryEdge == null ||
            sections == null || jointSectionIndices == null || pointSelector == null)
            return 0;
        try
        {
            SortedList<double, Vertex> paves = new SortedList<double, Vertex>();
            const double endpointTolerance = 1.0e-7;
            for (int jointIndex = 0; jointIndex < jointSectionIndices.Count; jointIndex++)
            {
                int sectionIndex = jointSectionIndices[jointIndex];
                // The first and last chain-wide sections are the chain's ends, not joints, so only
                // strictly interior indices are used.
                if (sectionIndex <= 0 || sectionIndex >= sections.Count - 1)
                    continue;
                IxviToAdaptiveFilletSection section = sections[sectionIndex];
                if (section == null)
                    continue;
                GeoPoint point = pointSelector(section);
                GeoPoint2D parameter;
                try { parameter = filletFace.Surface.PositionOf(point); }
                catch { continue; }

                double edgeParameter;
                GeoPoint edgePoint;
                if (!TryFindSplitParameterFromFacePcurveForIxviTo(
                        boundaryEdge,
                        filletFace,
                        parameter,
                        point,
                        precision,
                        out edgeParameter,
                        out edgePoint))
                    continue;
                // A parameter within 1e-7 of 0 or 1 would leave an almost zero-length piece.
                if (edgeParameter <= endpointTolerance || edgeParameter >= 1.0 - endpointTolerance)
                    continue;

                // This tolerance check also keeps SortedList.Add from throwing on an exactly
                // repeated key.
                bool duplicate = false;
                foreach (double key in paves.Keys)
                    if (Math.Abs(key - edgeParameter) <= endpointTolerance)
                    {
                        duplicate = true;
                        break;
                    }
                if (duplicate)
                    continue;
                Vertex vertex = new Vertex(edgePoint);
                try
                {
                    RalveLin.Curve2D.ICurve2D sourcePcurve = boundaryEdge.Curve2D(filletFace);
                    if (sourcePcurve != null)
                    {
                        bool sourceForward = true;
                        try { sourceForward = boundaryEdge.Forward(filletFace); } catch { }
                        // edgeParameter runs along the edge. When the edge runs against its pcurve
                        // on this face, the pcurve parameter is mirrored, so 0.3 becomes 0.7.
                        double pcurveParameter = sourceForward ? edgeParameter : 1.0 - edgeParameter;
                        vertex.AddPositionOnFace(filletFace, sourcePcurve.PointAt(IxviToClamp(pcurveParameter, 0.0, 1.0)));
                    }
                }
                catch
                {
                }
                // SortedList keeps the split points ordered by edge parameter for Split.
                paves.Add(edgeParameter, vertex);
            }

            if (paves.Count == 0)
                return 0;

            Edge[] parts = boundaryEdge.Split(paves, precision);
            SynchronizeEdges3DFromFacePCurveForIxviTo(filletFace, parts, trace, label);
            if (trace)
            {
                try { Console.Error.WriteLine("[RoundEdges existing-chain] split chain fillet " + label + " paves=" + paves.Count + " pieces=" + (parts == null ? 0 : parts.Length)); }
                catch { }
            }
            return paves.Count;
        }
        catch (Exception ex)
        {
            if (trace)
            {
                try { Console.Error.WriteLine("[RoundEdges existing-chain] split chain fillet " + label + " failed " + ex.ToString()); }
                catch { }
            }
            return 0;
        }
    }

    /// <summary>
    /// For each edge piece, resets its pcurve endpoints from the vertex positions, stores the
    /// pcurve back on whichever side of the edge the face occupies, and derives a fresh 3D curve
    /// from the surface. If the surface's own 3D curve misses either vertex by more than 1000·eps,
    /// a SurfaceCurve is used instead, and the ends are finally snapped to the vertices. Pieces
    /// that fail are skipped; the return value counts those updated.
    /// </summary>
    private static int SynchronizeEdges3DFromFacePCurveForIxviTo(Face face, Edge[] edges, bool trace, string label)
    {
        if (face == null || face.Surface == null || edges == null)
            return 0;

        int synchronized = 0;
        for (int edgeIndex = 0; edgeIndex < edges.Length; edgeIndex++)
        {
            Edge edge = edges[edgeIndex];
            if (edge == null || edge.Vertex1 == null || edge.Vertex2 == null)
                continue;
            try
            {
                ICurve2D sourcePcurve = edge.Curve2D(face);
                if (sourcePcurve == null)
                    continue;

                bool isForward = true;
                try { isForward = edge.Forward(face); } catch { }

                ICurve2D pcurve = sourcePcurve.Clone();
                if (pcurve == null)
                    continue;

                // Refresh both curve-space endpoints from the face-space topology
                // before rebuilding the 3D geometry.
                GeoPoint2D start;
                // If projecting a vertex onto the surface fails, the parameter stored on the
                // vertex for this face is used instead.
                try { start = face.Surface.PositionOf(edge.Vertex1.Position); }
                catch { start = edge.Vertex1.GetPositionOnFace(face); }
                GeoPoint2D end;
                try { end = face.Surface.PositionOf(edge.Vertex2.Position); }
                catch { end = edge.Vertex2.GetPositionOnFace(face); }
                try
                {
                    // Each vertex parameter is moved to the periodic copy nearest the pcurve end
                    // it belongs to. Vertex1 sits at the pcurve start when the edge is forward and
                    // at the pcurve end when it is reversed.
                    start = IxviToAdjustPeriodicNear(face.Surface, isForward ? pcurve.StartPoint : pcurve.EndPoint, start);
                    end = IxviToAdjustPeriodicNear(face.Surface, isForward ? pcurve.EndPoint : pcurve.StartPoint, end);
                }
                catch
                {
                }
                // In stored pcurve order a reversed edge runs from Vertex2 to Vertex1, so the
                // endpoints are swapped to match.
                if (isForward)
                {
                    pcurve.StartPoint = start;
                    pcurve.EndPoint = end;
                }
                else
                {
                    pcurve.StartPoint = end;
                    pcurve.EndPoint = start;
                }
                if (edge.PrimaryFace == face)
                    edge.SetPrimary(face, pcurve, isForward);
                else if (edge.SecondaryFace == face)
                    edge.SetSecondary(face, pcurve, isForward);

                // The oriented copy runs from Vertex1 to Vertex2, so the derived 3D curve follows
                // the edge's own direction.
                ICurve2D oriented = pcurve.Clone();
                if (oriented == null)
                    continue;
                if (!isForward)
                    oriented.Reverse();

                ICurve curve = face.Surface.Make3dCurve(oriented);
                if (curve == null ||
                    (curve.StartPoint | edge.Vertex1.Position) > Precision.eps * 1000.0 ||
                    (curve.EndPoint | edge.Vertex2.Position) > Precision.eps * 1000.0)
                {
                    curve = new SurfaceCurve(face.Surface, oriented.Clone());
                }
                if (curve == null)
                    continue;
                IxviToForceCurveEndPoints(curve, edge.Vertex1.Position, edge.Vertex2.Position);

                edge.Curve3D = curve;
                synchronized++;
            }
            catch
            {
            }
        }

        if (trace && synchronized > 0)
        {
            try { Console.Error.WriteLine("[RoundEdges existing-chain] synchronized split 3d from pcurve " + label + " count=" + synchronized); }
            catch { }
        }
        return synchronized;
    }

    /// <summary>
    /// Locates the chain fillet face's two boundaries: one between the first and last common
    /// tangent points, and one between the first and last other tangent points. Each found boundary
    /// is split at the joints. With precision 1e-6 and radius 3 the tolerance is max(0.01,
    /// max(0.03, 0.02)) = 0.03. Returns the total number of split points on both boundaries.
    /// </summary>
    private static int SplitExistingFilletChainFaceBoundariesForIxviTo(
        Face chainFilletFace,
        List<IxviToAdaptiveFilletSection> sections,
        List<int> jointSectionIndices,
        double radius,
        double precision,
        bool trace)
    {
        if (chainFilletFace == null || sections == null || sections.Count < 2 ||
            jointSectionIndices == null || jointSectionIndices.Count == 0)
            return 0;

        double topologyTolerance = Math.Max(precision * 10000.0, Math.Max(radius * 0.01, 0.02));
        IxviToAdaptiveFilletSection firstSection = sections[0];
        IxviToAdaptiveFilletSection lastSection = sections[sections.Count - 1];
        if (firstSection == null || lastSection == null)
            return 0;

        int split = 0;
        Edge commonBoundary = FindFaceBoundaryEdgeByEndpointsForIxviTo(
            chainFilletFace,
            firstSection.CommonTangent,
            lastSection.CommonTangent,
            topologyTolerance);
        // When a boundary is not found, that side is left unsplit and the other side is still
        // tried.
        if (commonBoundary != null)
        {
            split += SplitFilletFaceBoundaryEdgeForIxviTo(
                chainFilletFace,
                commonBoundary,
                sections,
                jointSectionIndices,
                delegate(IxviToAdaptiveFilletSection section) { return section.CommonTangent; },
                precision,
                "common",
                trace);
        }
        else if (trace)
        {
            try
            {
                Console.Error.WriteLine("[RoundEdges existing-chain] split chain fillet common boundary not found");
            }
            catch { }
        }
        Edge otherBoundary = FindFaceBoundaryEdgeByEndpointsForIxviTo(
            chainFilletFace,
            firstSection.OtherTangent,
            lastSection.OtherTangent,
            topologyTolerance);
        if (otherBoundary != null)
        {
            split += SplitFilletFaceBoundaryEdgeForIxviTo(
                chainFilletFace,
                otherBoundary,
                sections,
                jointSectionIndices,
                delegate(IxviToAdaptiveFilletSection section) { return section.OtherTangent; },
                precision,
                "other",
                trace);
        }
        else if (trace)
        {
            try
            {
                Console.Error.WriteLine("[RoundEdges existing-chain] split chain fillet other boundary not found");
            }
            catch { }
        }
        return split;
    }

    /// <summary>
    /// Fits a 2D curve through the selected section points' parameters on a bare surface, adjusting
    /// each point periodically toward its predecessor. It makes no exact line or arc attempt, pins
    /// the fitted ends to the first and last parameters, and returns null on failure.
    /// </summary>
    private static ICurve2D MakeSectionCurve2DOnSurfaceForIxviTo(
        ISurface surface,
        List<IxviToAdaptiveFilletSection> edgeSections,
        Func<IxviToAdaptiveFilletSection, GeoPoint> pointSelector)
    {
        if (surface == null || edgeSections == null || edgeSections.Count < 2 || pointSelector == null)
            return null;

        try
        {
            List<GeoPoint2D> points = new List<GeoPoint2D>();
            for (int sectionIndex = 0; sectionIndex < edgeSections.Count; sectionIndex++)
            {
                GeoPoint point = pointSelector(edgeSections[sectionIndex]);
                GeoPoint2D parameter = surface.PositionOf(point);
                if (points.Count > 0)
                    parameter = IxviToAdjustPeriodicNear(surface, points[points.Count - 1], parameter);
                points.Add(parameter);
            }

            ICurve2D curve = IxviToMakeCurve2D(points);
            if (curve == null)
                return null;
            IxviToForceCurveEndPoints(curve, points[0], points[points.Count - 1]);
            return curve;
        }
        catch
        {
            return null;
        }
    }
}
