/*
 * Builds the section edge that joins two open edges, by intersecting the primary faces of the two
 * edges and preparing the result so that it ends on both faces' boundary loops.
 * TryCreateHistoryBatchSection tries three BRepSectionPaveBuilder strategies in turn: direct,
 * guided by the edges' curves, and support projection. It hands each candidate list to
 * TrySelectPreparedHistoryBatchSectionCandidate, which scores and sorts the candidates and walks
 * them best first through boundary pave pairing and a chain of fallbacks, some switched on or off
 * by environment variables. The helpers compute seed points and tolerances, build a straight
 * section from the open edges' endpoints, and reproject a section onto both faces. Failure reasons
 * are joined as strings and passed out, and some fallbacks are chosen by searching those strings.
 */
using System;
using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    public partial class Shell : RalveLin.GeoObject.IGeoObjectImpl, System.Runtime.Serialization.ISerializable, RalveLin.Attribute.IColorDef, RalveLin.Attribute.ITransparency, RalveLin.GeoObject.IGetSubShapes, RalveLin.GeoObject.IGeoObjectOwner, System.Runtime.Serialization.IDeserializationCallback, RalveLin.GeoObject.IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Returns true with section filled in when one of three strategies yields a candidate that
        /// TrySelectPreparedHistoryBatchSectionCandidate can prepare. Each later strategy runs only
        /// when all earlier ones left direct null. On false, reason joins the failures of every
        /// strategy tried, in the form "direct section: ...; guided section: ...; support section:
        /// ...". sourceEdge is stored in the result and is not otherwise read here.
        /// </summary>
        private static bool TryCreateHistoryBatchSection(
            Edge sourceEdge,
            Edge first,
            Edge second,
            double precision,
            out IxviToRawOffsetSectionCandidate section,
            out string reason)
        {
            section = null;
            reason = null;
            // Both open edges are needed, because the faces that get intersected are their primary
            // faces.
            if (first == null || second == null)
            {
                reason = "missing open edge";
                return false;
            }

            Face face1 = first.PrimaryFace;
            Face face2 = second.PrimaryFace;
            // Two edges on the same face give nothing to intersect, so that case is refused like a
            // missing face.
            if (face1 == null || face2 == null || ReferenceEquals(face1, face2))
            {
                reason = "invalid open edge faces";
                return false;
            }

            // One tolerance, computed from both faces, is used for scoring and preparing in all
            // three strategies; the support strategy widens it separately for projection only.
            double tolerance = IxviToReplacementValidationTolerance(face1, face2, precision);
            // The same seed points steer the direct and the support intersections; the guided one
            // uses the edges' curves and pcurves instead.
            List<GeoPoint> seedPoints = CollectHistoryBatchSectionSeedPoints(first, second);
            BRepSectionEdgeCandidate direct = null;
            string directReason = null;
            TraceThickStage("HistoryBatch TryCreate direct start faces=" +
                TraceSurfaceName(face1) + "/" + TraceSurfaceName(face2));
            List<BRepSectionEdgeCandidate> directCandidates;
            // Direct attempt: intersect the faces near the seeds. A failure either in building
            // edges or in selecting one leaves direct null and records why in directReason.
            if (BRepSectionPaveBuilder.TryCreateSectionEdges(
                face1,
                face2,
                precision,
                seedPoints,
                TraceThick,
                out directCandidates,
                out reason))
            {
                TraceThickStage("HistoryBatch TryCreate direct candidates=" +
                    (directCandidates?.Count ?? 0).ToString());
                if (!TrySelectPreparedHistoryBatchSectionCandidate(
                    directCandidates,
                    first,
                    second,
                    tolerance,
                    out direct,
                    out reason))
                {
                    directReason = "direct section: " + reason;
                }
            }
            else
            {
                TraceThickStage("HistoryBatch TryCreate direct failed");
                directReason = "direct section: " + reason;
            }

            // Guided attempt, made only when the direct one produced nothing usable.
            if (direct == null)
            {
                string guidedReason;
                RalveLin.Curve2D.ICurve2D firstPcurve = null;
                RalveLin.Curve2D.ICurve2D secondPcurve = null;
                // Pcurve lookups that throw are ignored and leave that pcurve null; the guided
                // builder is still called with whatever was obtained.
                try
                {
                    firstPcurve = first.Curve2D(face1)?.Clone();
                }
                catch
                {
                }
                try
                {
                    secondPcurve = second.Curve2D(face2)?.Clone();
                }
                catch
                {
                }
                TraceThickStage("HistoryBatch TryCreate guided start pcurves=" +
                    (firstPcurve?.GetType().Name ?? "null") + "/" +
                    (secondPcurve?.GetType().Name ?? "null"));
                List<BRepSectionEdgeCandidate> guidedCandidates;
                if (BRepSectionPaveBuilder.TryCreateGuidedSectionEdges(
                    face1,
                    face2,
                    precision,
                    first.Curve3D,
                    second.Curve3D,
                    firstPcurve,
                    secondPcurve,
                    TraceThick,
                    out guidedCandidates,
                    out guidedReason))
                {
                    TraceThickStage("HistoryBatch TryCreate guided candidates=" +
                        (guidedCandidates?.Count ?? 0).ToString());
                    // directReason is never null here, since every path that leaves direct null
                    // sets it.
                    TraceThick("GetRawOffset history batch using guided section after " + directReason);
                    TraceThickStage("HistoryBatch TryCreate guided select start");
                    if (!TrySelectPreparedHistoryBatchSectionCandidate(
                        guidedCandidates,
                        first,
                        second,
                        tolerance,
                        out direct,
                        out reason))
                    {
                        TraceThickStage("HistoryBatch TryCreate guided select failed");
                        directReason = directReason + "; guided section: " + reason;
                    }
                    else
                    {
                        TraceThickStage("HistoryBatch TryCreate guided select done");
                    }
                }
                else
                {
                    TraceThickStage("HistoryBatch TryCreate guided failed");
                    directReason = directReason + "; guided section: " + guidedReason;
                }
            }

            // Support attempt, the last one: each of its failures returns false at once, carrying
            // the reasons of all three attempts.
            if (direct == null)
            {
                string supportReason;
                // The support builder gets a projection tolerance widened to cover the gap between
                // the two open curves, while candidate selection still uses the plain tolerance.
                double supportTolerance = HistoryBatchSupportProjectionTolerance(first, second, tolerance);
                TraceThickStage("HistoryBatch TryCreate support start");
                List<BRepSectionEdgeCandidate> supportCandidates;
                if (BRepSectionPaveBuilder.TryCreateSupportSectionEdges(
                    face1,
                    face2,
                    precision,
                    seedPoints,
                    supportTolerance,
                    TraceThick,
                    out supportCandidates,
                    out supportReason))
                {
                    TraceThickStage("HistoryBatch TryCreate support candidates=" +
                        (supportCandidates?.Count ?? 0).ToString());
                    TraceThick("GetRawOffset history batch using support section after " + directReason);
                    if (!TrySelectPreparedHistoryBatchSectionCandidate(
                        supportCandidates,
                        first,
                        second,
                        tolerance,
                        out direct,
                        out reason))
                    {
                        TraceThickStage("HistoryBatch TryCreate support select failed");
                        reason = directReason + "; support section: " + reason;
                        return false;
                    }
                    TraceThickStage("HistoryBatch TryCreate support select done");
                }
                else
                {
                    TraceThickStage("HistoryBatch TryCreate support failed");
                    reason = directReason + "; support section: " + supportReason;
                    return false;
                }
            }

            // Reached only with a prepared candidate in direct, from whichever strategy succeeded
            // first; the candidate's edge is also stored separately as SectionEdge.
            section = new IxviToRawOffsetSectionCandidate
            {
                SourceEdge = sourceEdge,
                FirstOpenEdge = first,
                SecondOpenEdge = second,
                FirstFace = face1,
                SecondFace = face2,
                SectionEdge = direct.Edge,
                Section = direct
            };
            return true;
        }

        /// <summary>
        /// Samples the start, parameter 0.5 and end of each open curve, giving up to six points.
        /// Null edges or curves add nothing, and points within Precision.eps*1000 of one already
        /// taken are dropped, so two curves that share both ends give four points: the two shared
        /// ends and the two midpoints.
        /// </summary>
        private static List<GeoPoint> CollectHistoryBatchSectionSeedPoints(Edge first, Edge second)
        {
            List<GeoPoint> points = new List<GeoPoint>();
            AddHistoryBatchSeed(points, first?.Curve3D?.StartPoint);
            AddHistoryBatchSeed(points, first?.Curve3D?.PointAt(0.5));
            AddHistoryBatchSeed(points, first?.Curve3D?.EndPoint);
            AddHistoryBatchSeed(points, second?.Curve3D?.StartPoint);
            AddHistoryBatchSeed(points, second?.Curve3D?.PointAt(0.5));
            AddHistoryBatchSeed(points, second?.Curve3D?.EndPoint);
            return points;
        }

        /// <summary>
        /// Widens tolerance to cover the distance between the two open curves, then caps it by the
        /// size of the faces. Starting at max(3*tolerance, eps*1000), it is raised to 1.35 times
        /// the largest sampled gap plus tolerance, lowered to at most max(6*tolerance, 2% of the
        /// box size), and never returned below 3*tolerance. Example with tolerance 0.01, gap 0.2
        /// and a box of size 10: 0.28 after the gap step, capped to max(0.06, 0.2) = 0.2, returned
        /// as 0.2.
        /// </summary>
        private static double HistoryBatchSupportProjectionTolerance(Edge first, Edge second, double tolerance)
        {
            double required = Math.Max(tolerance * 3.0, Precision.eps * 1000.0);
            // Any exception while sampling keeps the starting value; so does a NaN, infinite or
            // zero gap.
            try
            {
                if (first?.Curve3D != null && second?.Curve3D != null)
                {
                    double maxGap = 0.0;
                    // Each curve is sampled at five parameters and measured against the whole
                    // other curve in both directions, so the gap does not depend on the two curves
                    // running the same way.
                    double[] parameters = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
                    for (int i = 0; i < parameters.Length; i++)
                    {
                        GeoPoint firstPoint = first.Curve3D.PointAt(parameters[i]);
                        GeoPoint secondPoint = second.Curve3D.PointAt(parameters[i]);
                        maxGap = Math.Max(maxGap, second.Curve3D.DistanceTo(firstPoint));
                        maxGap = Math.Max(maxGap, first.Curve3D.DistanceTo(secondPoint));
                    }
                    if (!double.IsNaN(maxGap) && !double.IsInfinity(maxGap) && maxGap > 0.0)
                    {
                        required = Math.Max(required, maxGap * 1.35 + tolerance);
                    }
                }
            }
            catch
            {
            }

            try
            {
                // The box joins both primary faces and the curve ends; an exception here skips the
                // cap and keeps the gap-based value.
                BoundingCube extent = BoundingCube.EmptyBoundingCube;
                if (first?.PrimaryFace != null)
                    extent.MinMax(first.PrimaryFace.GetExtent(0.0));
                if (second?.PrimaryFace != null)
                    extent.MinMax(second.PrimaryFace.GetExtent(0.0));
                if (first?.Curve3D != null)
                {
                    extent.MinMax(first.Curve3D.StartPoint);
                    extent.MinMax(first.Curve3D.EndPoint);
                }
                if (second?.Curve3D != null)
                {
                    extent.MinMax(second.Curve3D.StartPoint);
                    extent.MinMax(second.Curve3D.EndPoint);
                }
                if (!extent.IsEmpty)
                {
                    // Box sizes below 1 count as 1, so the cap is never below 0.02 even for very
                    // small shells.
                    double shellSize = Math.Max(extent.Size, 1.0);
                    double broadLimit = Math.Max(tolerance * 6.0, shellSize * 0.02);
                    required = Math.Min(required, broadLimit);
                }
            }
            catch
            {
            }

            // The cap can undercut both starting floors; this restores the 3*tolerance floor but
            // not the eps-based one.
            return Math.Max(required, tolerance * 3.0);
        }

        /// <summary>
        /// Adds point unless it is null or lies within Precision.eps*1000 of a point already in the
        /// list; the check is a linear scan over at most six seeds.
        /// </summary>
        private static void AddHistoryBatchSeed(List<GeoPoint> points, GeoPoint? point)
        {
            if (points == null || !point.HasValue)
                return;
            GeoPoint candidate = point.Value;
            for (int i = 0; i < points.Count; i++)
            {
                if ((points[i] | candidate) <= Precision.eps * 1000.0)
                    return;
            }
            points.Add(candidate);
        }

        /// <summary>
        /// Picks the lowest-scoring candidate that has a 3D curve, pcurves on both of its own faces
        /// and at least two boundary paves per face. Score is SectionEndpointScore plus 100 times
        /// the surface gap plus 1 when the curve is no longer than tolerance. Example: endpoint
        /// score 0.05, gap 0.002 and a 5-unit curve give 0.05 + 0.2 + 0 = 0.25. Ties keep the
        /// earlier candidate, since only a strictly lower score replaces the current one.
        /// </summary>
        private static BRepSectionEdgeCandidate SelectHistoryBatchSectionCandidate(
            List<BRepSectionEdgeCandidate> candidates,
            Edge first,
            Edge second,
            double tolerance,
            out string reason)
        {
            reason = null;
            if (candidates == null || candidates.Count == 0)
            {
                reason = "no section candidates";
                return null;
            }

            BRepSectionEdgeCandidate selected = null;
            double bestScore = double.PositiveInfinity;
            for (int i = 0; i < candidates.Count; i++)
            {
                BRepSectionEdgeCandidate candidate = candidates[i];
                Edge section = candidate?.Edge;
                if (section?.Curve3D == null)
                    continue;
                Face face1 = candidate.FirstFace;
                Face face2 = candidate.SecondFace;
                // The pcurve check uses the candidate's own faces, not the open edges' faces.
                if (!EdgeHasPCurveOnFace(section, face1) || !EdgeHasPCurveOnFace(section, face2))
                    continue;

                int firstPaves = candidate.FirstBoundaryPaves?.Count ?? 0;
                int secondPaves = candidate.SecondBoundaryPaves?.Count ?? 0;
                if (firstPaves < 2 || secondPaves < 2)
                {
                    TraceThick("GetRawOffset history batch section rejected: insufficient paves first=" +
                        firstPaves.ToString() + " second=" + secondPaves.ToString());
                    continue;
                }

                double endpointScore = SectionEndpointScore(section, first, second);
                // Negative gaps count as zero; the factor 100 lets surface deviation outweigh
                // endpoint distance.
                double surfaceGap = Math.Max(0.0, candidate.MaxSurfaceGap);
                double shortPenalty = 0.0;
                // If the length cannot be computed, the curve gets no short penalty.
                try
                {
                    shortPenalty = section.Curve3D.Length <= tolerance ? 1.0 : 0.0;
                }
                catch
                {
                    shortPenalty = 0.0;
                }
                double score = endpointScore + surfaceGap * 100.0 + shortPenalty;
                if (score < bestScore)
                {
                    bestScore = score;
                    selected = candidate;
                }
            }

            if (selected == null)
            {
                reason = "no section candidate has pcurves and enough boundary paves";
                return null;
            }
            TraceThick("GetRawOffset history batch section selected score=" + bestScore.ToString("R") +
                " paves=" + (selected.FirstBoundaryPaves?.Count ?? 0).ToString() + "/" +
                (selected.SecondBoundaryPaves?.Count ?? 0).ToString() +
                " faces=" + (selected.FirstFace?.Surface?.GetType().Name ?? "null") + "/" +
                (selected.SecondFace?.Surface?.GetType().Name ?? "null"));
            return selected;
        }

        /// <summary>
        /// Turns one strategy's candidates into a prepared section whose ends sit on the boundary
        /// loops of the two open edges' primary faces. Candidates are first cloned, filtered, given
        /// extra endpoint paves and scored. Then, best score first, each is tried with paired
        /// boundary paves and boundary vertices, and on failure with the face-local, open-endpoint
        /// and parameter-trim fallbacks. The first preparation that succeeds is returned; otherwise
        /// reason holds the last candidate's failure.
        /// </summary>
        private static bool TrySelectPreparedHistoryBatchSectionCandidate(
            List<BRepSectionEdgeCandidate> candidates,
            Edge first,
            Edge second,
            double tolerance,
            out BRepSectionEdgeCandidate prepared,
            out string reason)
        {
            prepared = null;
            reason = null;
            Face face1 = first?.PrimaryFace;
            Face face2 = second?.PrimaryFace;
            if (face1 == null || face2 == null)
            {
                reason = "missing open edge faces";
                return false;
            }

            Edge[] firstLoop;
            Edge[] secondLoop;
            bool firstPrimary;
            int firstLoopIndex;
            // Both open edges must lie in a boundary loop of their face; the loops are needed for
            // pairing paves and for the face-local fallback.
            if (!TryGetLoopContainingEdge(face1, first, out firstPrimary, out firstLoopIndex, out firstLoop) ||
                !TryGetLoopContainingEdge(face2, second, out firstPrimary, out firstLoopIndex, out secondLoop))
            {
                reason = "open edge is not on both face boundary loops";
                return false;
            }

            List<KeyValuePair<double, BRepSectionEdgeCandidate>> ranked = new List<KeyValuePair<double, BRepSectionEdgeCandidate>>();
            if (candidates != null)
            {
                for (int i = 0; i < candidates.Count; i++)
                {
                    TraceThickStage("HistoryBatch select candidate[" + i.ToString() + "] clone start");
                    // All later steps act on the value returned by
                    // CloneHistoryBatchSectionCandidate, not on the list entry itself.
                    BRepSectionEdgeCandidate candidate = CloneHistoryBatchSectionCandidate(candidates[i]);
                    TraceThickStage("HistoryBatch select candidate[" + i.ToString() + "] clone done");
                    Edge section = candidate?.Edge;
                    if (section?.Curve3D == null)
                        continue;
                    // Unlike SelectHistoryBatchSectionCandidate, the pcurves must lie on the open
                    // edges' faces, face1 and face2.
                    if (!EdgeHasPCurveOnFace(section, face1) || !EdgeHasPCurveOnFace(section, face2))
                        continue;
                    TraceThickStage("HistoryBatch select candidate[" + i.ToString() + "] augment paves start");
                    // AugmentHistoryBatchSectionEndpointPaves runs before the pave counts are
                    // read, so any paves it adds decide whether the candidate survives.
                    candidate = AugmentHistoryBatchSectionEndpointPaves(candidate, first, second, tolerance);
                    TraceThickStage("HistoryBatch select candidate[" + i.ToString() + "] augment paves done");

                    int firstUsable = candidate.FirstBoundaryPaves?.Count ?? 0;
                    int secondUsable = candidate.SecondBoundaryPaves?.Count ?? 0;
                    // A face with no pave at all rules the candidate out; a single pave is kept
                    // with a penalty, which leaves the endpoint fallbacks a chance.
                    if (firstUsable == 0 || secondUsable == 0)
                    {
                        TraceThick("GetRawOffset history batch section rejected: missing prepared paves first=" +
                            firstUsable.ToString() + " second=" + secondUsable.ToString() +
                            " faces=" + (candidate.FirstFace?.Surface?.GetType().Name ?? "null") + "/" +
                            (candidate.SecondFace?.Surface?.GetType().Name ?? "null"));
                        continue;
                    }
                    if (firstUsable < 2 || secondUsable < 2)
                    {
                        TraceThick("GetRawOffset history batch section will try endpoint fallback: insufficient prepared paves first=" +
                            firstUsable.ToString() + " second=" + secondUsable.ToString() +
                            " faces=" + (candidate.FirstFace?.Surface?.GetType().Name ?? "null") + "/" +
                            (candidate.SecondFace?.Surface?.GetType().Name ?? "null"));
                    }

                    // Each missing pave below two adds 0.25. Example: endpoint score 0.02, gap
                    // 0.001 and paves 1/2 score 0.02 + 0.1 + 0.25 = 0.37; the same candidate with
                    // 2/2 paves scores 0.12 and would be tried first.
                    double insufficientPenalty = Math.Max(0, 2 - firstUsable) + Math.Max(0, 2 - secondUsable);
                    double score = SectionEndpointScore(section, first, second) +
                        Math.Max(0.0, candidate.MaxSurfaceGap) * 100.0 + insufficientPenalty * 0.25;
                    ranked.Add(new KeyValuePair<double, BRepSectionEdgeCandidate>(score, candidate));
                }
            }

            TraceThickStage("HistoryBatch select scored count=" + ranked.Count.ToString());
            // Ascending score; List.Sort is not stable, so candidates with equal scores may be
            // tried in any order.
            ranked.Sort(delegate(KeyValuePair<double, BRepSectionEdgeCandidate> a, KeyValuePair<double, BRepSectionEdgeCandidate> b)
            {
                return a.Key.CompareTo(b.Key);
            });

            // lastReason is overwritten by each attempt, so the final reason reports only the last
            // candidate tried.
            string lastReason = null;
            for (int i = 0; i < ranked.Count; i++)
            {
                BRepSectionEdgeCandidate candidate = ranked[i].Value;
                Edge section = candidate.Edge;
                TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] paired paves start");
                IxviToBoundarySplitPaves usedFirst;
                IxviToBoundarySplitPaves usedSecond;
                // The pairing must choose a start and an end pave on each face loop; usedFirst and
                // usedSecond then feed both the vertex step and the parameter-trim fallback.
                if (!TrySelectPairedBoundarySplitPaves(
                    face1,
                    face2,
                    section,
                    candidate,
                    firstLoop,
                    secondLoop,
                    tolerance,
                    out usedFirst,
                    out usedSecond,
                    out lastReason))
                {
                    TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] paired paves failed");
                    // The face-local fallback is on unless IXVITO_THICK_FACE_LOCAL_SECTION_BATCH
                    // turns it off. It can rebuild the vertices and pcurves of the candidate's own
                    // edge even when it then fails.
                    if (UseHistoryBatchFaceLocalSectionFallback())
                    {
                        TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] face-local fallback start");
                        if (TryPrepareHistoryBatchFaceLocalSectionCandidate(
                            candidate,
                            face1,
                            face2,
                            firstLoop,
                            secondLoop,
                            tolerance,
                            out lastReason))
                        {
                            TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] face-local fallback done");
                            TraceThick("GetRawOffset history batch section selected face-local paves score=" +
                                ranked[i].Key.ToString("R") +
                                " paves=" + (candidate.FirstBoundaryPaves?.Count ?? 0).ToString() + "/" +
                                (candidate.SecondBoundaryPaves?.Count ?? 0).ToString() +
                                " faces=" + (candidate.FirstFace?.Surface?.GetType().Name ?? "null") + "/" +
                                (candidate.SecondFace?.Surface?.GetType().Name ?? "null"));
                            prepared = candidate;
                            return true;
                        }
                        TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] face-local fallback failed");
                    }
                    // When the face-local fallback ran and failed, lastReason holds its reason
                    // rather than the pairing's.
                    TraceThick("GetRawOffset history batch section candidate rejected paired paves: " + lastReason);
                    continue;
                }
                TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] paired paves done");

                // The vertices are prepared on a further clone, so if this fails the fallbacks
                // below start from candidate, whose edge was not handed to
                // TryPrepareBoundarySplitSectionVertices.
                BRepSectionEdgeCandidate vertexCandidate = CloneHistoryBatchSectionCandidate(candidate);
                TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] boundary vertices start");
                if (vertexCandidate != null &&
                    TryPrepareBoundarySplitSectionVertices(
                        vertexCandidate.Edge,
                        face1,
                        face2,
                        usedFirst,
                        usedSecond,
                        tolerance,
                        out lastReason))
                {
                    TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] boundary vertices done");
                    // The returned candidate comes from RemapHistoryBatchSectionCandidatePaves
                    // applied to the prepared clone and the two chosen pave pairs.
                    candidate = RemapHistoryBatchSectionCandidatePaves(vertexCandidate, usedFirst, usedSecond);
                    TraceThick("GetRawOffset history batch section selected score=" + ranked[i].Key.ToString("R") +
                        " paves=" + (candidate.FirstBoundaryPaves?.Count ?? 0).ToString() + "/" +
                        (candidate.SecondBoundaryPaves?.Count ?? 0).ToString() +
                        " faces=" + (candidate.FirstFace?.Surface?.GetType().Name ?? "null") + "/" +
                        (candidate.SecondFace?.Surface?.GetType().Name ?? "null"));
                    prepared = candidate;
                    return true;
                }
                // Both fallback tests below search this reason for fixed phrases, so rewording
                // those messages where they are produced changes which fallback runs.
                string boundaryReason = lastReason;
                TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] boundary vertices failed");
                TraceThick("GetRawOffset history batch section boundary vertices rejected: " + boundaryReason);
                string openEdgeReason = null;
                BRepSectionEdgeCandidate endpointCandidate;
                TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] open endpoint fallback start");
                // The open-endpoint attempt is given only the open edges, faces and tolerance, not
                // the ranked candidate; the candidate matters only through boundaryReason, which
                // decides whether it is attempted.
                if (ShouldTryHistoryBatchOpenEndpointSection(boundaryReason, face1, face2) &&
                    TryPrepareOpenEndpointHistoryBatchSection(
                        first,
                        second,
                        face1,
                        face2,
                        tolerance,
                        out endpointCandidate,
                        out openEdgeReason))
                {
                    TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] open endpoint fallback done");
                    TraceThick("GetRawOffset history batch section selected open-edge endpoint pcurves score=" +
                        ranked[i].Key.ToString("R") +
                        " faces=" + (face1.Surface?.GetType().Name ?? "null") + "/" +
                        (face2.Surface?.GetType().Name ?? "null"));
                    prepared = endpointCandidate;
                    return true;
                }
                TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] open endpoint fallback failed");
                if (!string.IsNullOrEmpty(openEdgeReason))
                {
                    TraceThick("GetRawOffset history batch open-edge endpoint section rejected: " + openEdgeReason);
                }

                BRepSectionEdgeCandidate trimmedCandidate;
                string trimReason = null;
                // The parameter-trim fallback runs only for the degenerate-pcurve message with at
                // least one curved face; it prepares vertices on another clone, using the pave
                // pairs found by the pairing step.
                if (ShouldTryHistoryBatchParameterTrimFallback(boundaryReason, face1, face2))
                {
                    trimmedCandidate = CloneHistoryBatchSectionCandidate(candidate);
                    TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] parameter trim fallback start");
                    if (trimmedCandidate != null &&
                        TryPrepareHistoryBatchSectionVertices(
                            trimmedCandidate.Edge,
                            face1,
                            face2,
                            usedFirst,
                            usedSecond,
                            tolerance,
                            out trimReason))
                    {
                        TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] parameter trim fallback done");
                        candidate = RemapHistoryBatchSectionCandidatePaves(trimmedCandidate, usedFirst, usedSecond);
                        TraceThick("GetRawOffset history batch section selected parameter-trimmed fallback score=" + ranked[i].Key.ToString("R") +
                            " paves=" + (candidate.FirstBoundaryPaves?.Count ?? 0).ToString() + "/" +
                            (candidate.SecondBoundaryPaves?.Count ?? 0).ToString() +
                            " faces=" + (candidate.FirstFace?.Surface?.GetType().Name ?? "null") + "/" +
                            (candidate.SecondFace?.Surface?.GetType().Name ?? "null"));
                        prepared = candidate;
                        return true;
                    }
                    TraceThickStage("HistoryBatch select scored[" + i.ToString() + "] parameter trim fallback failed");
                }
                else
                {
                    trimReason = "not a curved pcurve endpoint fallback";
                }
                // The candidate is rejected with a reason joining the vertex failure and either
                // the trim failure or why the trim was skipped.
                lastReason = boundaryReason + "; parameter trim: " + trimReason;
                TraceThick("GetRawOffset history batch section candidate rejected vertices: " + lastReason);
            }

            // The default applies when no candidate survived scoring, leaving lastReason null.
            reason = lastReason ?? "no section candidate can be prepared on both faces";
            return false;
        }

        /// <summary>
        /// False unless IXVITO_THICK_OPEN_ENDPOINT_FALLBACK is enabled and a reason is given. Then
        /// it is true for the degenerate-endpoint and misaligned-endpoint messages whatever the
        /// surfaces are, and otherwise only when at least one face is not a PlaneSurface, so
        /// between two planes other failures are not retried this way.
        /// </summary>
        private static bool ShouldTryHistoryBatchOpenEndpointSection(string boundaryReason, Face face1, Face face2)
        {
            if (!UseHistoryBatchOpenEndpointFallback())
                return false;
            if (string.IsNullOrEmpty(boundaryReason))
                return false;
            if (boundaryReason.IndexOf("pcurve endpoints are degenerate", StringComparison.OrdinalIgnoreCase) >= 0)
                return true;
            if (boundaryReason.IndexOf("endpoints do not align", StringComparison.OrdinalIgnoreCase) >= 0)
                return true;
            return !(face1?.Surface is PlaneSurface) || !(face2?.Surface is PlaneSurface);
        }

        /// <summary>
        /// Opt-in switch: only "1" or "true" in any letter case enables it; an unset variable or an
        /// exception while reading it gives false.
        /// </summary>
        private static bool UseHistoryBatchOpenEndpointFallback()
        {
            try
            {
                string value = System.Environment.GetEnvironmentVariable("IXVITO_THICK_OPEN_ENDPOINT_FALLBACK");
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Builds a straight section between the midpoints of matching endpoints of the two open
        /// edges, using the ends of their pcurves rather than any surface intersection. The second
        /// edge's ends are paired with the first edge's ends either directly or crosswise,
        /// whichever gives the smaller summed distance. The pairing is refused when that sum
        /// exceeds twice the allowed limit. On success the result carries two paves per face and
        /// has passed TryPrepareBoundarySplitSectionVertices.
        /// </summary>
        private static bool TryPrepareOpenEndpointHistoryBatchSection(
            Edge first,
            Edge second,
            Face face1,
            Face face2,
            double tolerance,
            out BRepSectionEdgeCandidate prepared,
            out string reason)
        {
            prepared = null;
            reason = null;
            if (first?.Curve3D == null || second?.Curve3D == null || face1?.Surface == null || face2?.Surface == null)
            {
                reason = "missing open endpoint inputs";
                return false;
            }

            RalveLin.Curve2D.ICurve2D firstPcurve = null;
            RalveLin.Curve2D.ICurve2D secondPcurve = null;
            // A pcurve lookup that throws counts as a missing pcurve and ends the attempt below.
            try
            {
                firstPcurve = first.Curve2D(face1);
            }
            catch
            {
            }
            try
            {
                secondPcurve = second.Curve2D(face2);
            }
            catch
            {
            }
            if (firstPcurve == null || secondPcurve == null)
            {
                reason = "open edge has no face pcurve";
                return false;
            }

            // The 3D endpoints come from evaluating the pcurve ends on the surfaces, so they
            // follow the face parametrization rather than the edges' 3D curves.
            GeoPoint2D uv0a = firstPcurve.StartPoint;
            GeoPoint2D uv1a = firstPcurve.EndPoint;
            GeoPoint2D uv0b = secondPcurve.StartPoint;
            GeoPoint2D uv1b = secondPcurve.EndPoint;

            GeoPoint face0a;
            GeoPoint face1a;
            GeoPoint face0b;
            GeoPoint face1b;
            try
            {
                face0a = face1.Surface.PointAt(uv0a);
                face1a = face1.Surface.PointAt(uv1a);
                face0b = face2.Surface.PointAt(uv0b);
                face1b = face2.Surface.PointAt(uv1b);
            }
            catch
            {
                reason = "could not evaluate open endpoint pcurves";
                return false;
            }

            // Example: first runs from (0,0,0) to (10,0,0) and second from (10,0,0.1) to
            // (0,0,0.1). The straight pairing sums to about 20.0 and the crosswise one to 0.1 +
            // 0.1 = 0.2, so swapped is true and pairedDistance is 0.2.
            double normalDistance = (face0a | face0b) + (face1a | face1b);
            double swappedDistance = (face0a | face1b) + (face1a | face0b);
            bool swapped = swappedDistance < normalDistance;
            double pairedDistance = Math.Min(normalDistance, swappedDistance);
            // The limit is the larger of the pave fusion tolerance and the support projection
            // tolerance, and the sum of both pair distances may reach twice that limit.
            double limit = Math.Max(
                BoundaryPaveFusionTolerance(tolerance),
                HistoryBatchSupportProjectionTolerance(first, second, tolerance));
            if (pairedDistance > limit * 2.0)
            {
                reason = "open endpoint pairs too far distance=" + pairedDistance.ToString("R") +
                    " allowed=" + limit.ToString("R");
                return false;
            }

            // After the swap the second-edge values are ordered to run with the first edge: uv0b3
            // and face1b0 are the end of second paired with the start of first.
            GeoPoint2D uv0b3 = swapped ? uv1b : uv0b;
            GeoPoint2D uv1b3 = swapped ? uv0b : uv1b;
            GeoPoint face1b0 = swapped ? face1b : face0b;
            GeoPoint face1b1 = swapped ? face0b : face1b;
            // Midpoints of each pair; in the example these are (0,0,0.05) and (10,0,0.05), giving
            // a section of length 10.
            GeoPoint center0 = face0a + 0.5 * (face1b0 - face0a);
            GeoPoint center1 = face1a + 0.5 * (face1b1 - face1a);
            double length = center0 | center1;
            // A section no longer than max(1% of tolerance, eps) is refused as degenerate.
            double minLength = Math.Max(tolerance * 0.01, Precision.eps);
            if (length <= minLength)
            {
                reason = "open endpoint section is degenerate";
                return false;
            }

            // The section is a Line with new vertices at the midpoints; its pcurves are straight
            // Line2D segments between the pcurve ends on each face, whatever the shape of the open
            // edges' own pcurves.
            Line sectionCurve = Line.Construct();
            sectionCurve.SetTwoPoints(center0, center1);
            Edge section = new Edge(null, sectionCurve);
            section.SetVertices(new Vertex(center0), new Vertex(center1));
            section.SetPrimary(face1, new RalveLin.Curve2D.Line2D(uv0a, uv1a), true);
            section.SetSecondary(face2, new RalveLin.Curve2D.Line2D(uv0b3, uv1b3), true);

            // Paves on the first face take parameters 0 and 1 of first. On the second face the
            // fourth argument follows the swap, so the section start refers to the end of second
            // it was paired with.
            BRepSectionBoundaryPave start = new BRepSectionBoundaryPave(face1, first, 0.0, 0.0, uv0a);
            BRepSectionBoundaryPave end = new BRepSectionBoundaryPave(face1, first, 1.0, 1.0, uv1a);
            BRepSectionBoundaryPave secondStart = new BRepSectionBoundaryPave(
                face2,
                second,
                0.0,
                swapped ? 1.0 : 0.0,
                uv0b3);
            BRepSectionBoundaryPave secondEnd = new BRepSectionBoundaryPave(
                face2,
                second,
                1.0,
                swapped ? 0.0 : 1.0,
                uv1b3);

            IxviToBoundarySplitPaves firstUsed = new IxviToBoundarySplitPaves
            {
                StartPave = start,
                EndPave = end
            };
            IxviToBoundarySplitPaves secondUsed = new IxviToBoundarySplitPaves
            {
                StartPave = secondStart,
                EndPave = secondEnd
            };
            // A failure to rebuild the boundary vertices is reported with an "open endpoint dual
            // rebuild" prefix.
            if (!TryPrepareBoundarySplitSectionVertices(
                section,
                face1,
                face2,
                firstUsed,
                secondUsed,
                tolerance,
                out reason))
            {
                reason = "open endpoint dual rebuild " + reason;
                return false;
            }

            // The candidate lists exactly the four paves used, two per face, so it meets the
            // two-pave counts checked elsewhere.
            prepared = new BRepSectionEdgeCandidate(
                face1,
                face2,
                section,
                0.0,
                new List<BRepSectionBoundaryPave> { start, end },
                new List<BRepSectionBoundaryPave> { secondStart, secondEnd });
            return true;
        }

        /// <summary>
        /// Unlike the open-endpoint test, this one requires the degenerate-pcurve message and at
        /// least one non-planar face, and it has no environment switch.
        /// </summary>
        private static bool ShouldTryHistoryBatchParameterTrimFallback(
            string boundaryReason,
            Face face1,
            Face face2)
        {
            if (string.IsNullOrEmpty(boundaryReason))
                return false;
            if (boundaryReason.IndexOf("pcurve endpoints are degenerate", StringComparison.OrdinalIgnoreCase) < 0)
                return false;

            return !(face1?.Surface is PlaneSurface) || !(face2?.Surface is PlaneSurface);
        }

        /// <summary>
        /// Opt-out switch: only "0" or "false" in any letter case disables it; an unset variable,
        /// any other value, or an exception while reading it leaves the fallback on.
        /// </summary>
        private static bool UseHistoryBatchFaceLocalSectionFallback()
        {
            try
            {
                string value = System.Environment.GetEnvironmentVariable("IXVITO_THICK_FACE_LOCAL_SECTION_BATCH");
                if (value == "0" || string.Equals(value, "false", StringComparison.OrdinalIgnoreCase))
                    return false;
                return true;
            }
            catch
            {
                return true;
            }
        }

        /// <summary>
        /// Opt-in switch like the open-endpoint one: on only for "1" or "true" in any letter case,
        /// off for anything else or an exception.
        /// </summary>
        private static bool UseHistoryBatchFaceBridgeFallback()
        {
            try
            {
                string value = System.Environment.GetEnvironmentVariable("IXVITO_THICK_FACE_BRIDGE_FALLBACK");
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Accepts a section that could not be paired with boundary paves, by reprojecting it onto
        /// both faces and checking that it can trim them. It needs at least one usable pave on each
        /// loop. After the reprojection, a face fails only when
        /// HistoryBatchSectionPieceUsableForTrim rejects the section and that face also has fewer
        /// than two usable paves. Because the reprojection changes the section edge before the trim
        /// checks run, a false return can leave the edge with new vertices and pcurves.
        /// </summary>
        private static bool TryPrepareHistoryBatchFaceLocalSectionCandidate(
            BRepSectionEdgeCandidate candidate,
            Face face1,
            Face face2,
            IReadOnlyList<Edge> firstLoop,
            IReadOnlyList<Edge> secondLoop,
            double tolerance,
            out string reason)
        {
            reason = null;
            Edge section = candidate?.Edge;
            if (section?.Curve3D == null || face1 == null || face2 == null)
            {
                reason = "missing face-local section candidate";
                return false;
            }

            int firstUsable = CountUsableBoundaryPaves(candidate.FirstBoundaryPaves, face1, firstLoop);
            int secondUsable = CountUsableBoundaryPaves(candidate.SecondBoundaryPaves, face2, secondLoop);
            if (firstUsable == 0 || secondUsable == 0)
            {
                reason = "face-local section has no usable paves first=" +
                    firstUsable.ToString() + " second=" + secondUsable.ToString();
                return false;
            }
            // Reprojection comes first, so both trim checks run on the rebuilt edge.
            if (!TryPrepareHistoryBatchSectionCurrentEndpoints(
                section,
                face1,
                face2,
                tolerance,
                out reason))
            {
                reason = "face-local endpoints: " + reason;
                return false;
            }

            string firstTrimReason;
            // The trim check is always called, but with two or more usable paves on that face its
            // result is ignored; with exactly one pave it decides.
            if (!HistoryBatchSectionPieceUsableForTrim(
                    face1,
                    section,
                    firstLoop,
                    tolerance,
                    out firstTrimReason) &&
                firstUsable < 2)
            {
                reason = "face-local first trim support: " + firstTrimReason;
                return false;
            }
            string secondTrimReason;
            if (!HistoryBatchSectionPieceUsableForTrim(
                    face2,
                    section,
                    secondLoop,
                    tolerance,
                    out secondTrimReason) &&
                secondUsable < 2)
            {
                reason = "face-local second trim support: " + secondTrimReason;
                return false;
            }
            return true;
        }

        /// <summary>
        /// Rebuilds the section edge from its current 3D curve. It projects the curve onto each
        /// face, checks each projection against the 3D curve within tolerance, then gives the edge
        /// new end vertices and the projected pcurves. The edge must already hold each face as its
        /// primary or secondary face, and the slot it uses is kept.
        /// </summary>
        private static bool TryPrepareHistoryBatchSectionCurrentEndpoints(
            Edge section,
            Face face1,
            Face face2,
            double tolerance,
            out string reason)
        {
            reason = null;
            if (section?.Curve3D == null || face1?.Surface == null || face2?.Surface == null)
            {
                reason = "missing endpoint section inputs";
                return false;
            }
            // Curves no longer than max(1% of tolerance, eps) are refused before any projection;
            // with tolerance 0.01 that limit is 0.0001 unless eps is larger.
            if (section.Curve3D.Length <= Math.Max(tolerance * 0.01, Precision.eps))
            {
                reason = "endpoint section is degenerate";
                return false;
            }

            RalveLin.Curve2D.ICurve2D firstUv =
                ProjectSectionCurveOnFace(face1, section.Curve3D, tolerance);
            RalveLin.Curve2D.ICurve2D secondUv =
                ProjectSectionCurveOnFace(face2, section.Curve3D, tolerance);
            if (firstUv == null || secondUv == null)
            {
                reason = "could not project endpoint section pcurves";
                return false;
            }

            double firstGap;
            if (!IsSectionPcurveConsistentWith3D(section, face1, firstUv, tolerance, out firstGap))
            {
                reason = "face1 endpoint pcurve/3d gap=" + firstGap.ToString("R") +
                    " tolerance=" + tolerance.ToString("R");
                return false;
            }
            double secondGap;
            if (!IsSectionPcurveConsistentWith3D(section, face2, secondUv, tolerance, out secondGap))
            {
                reason = "face2 endpoint pcurve/3d gap=" + secondGap.ToString("R") +
                    " tolerance=" + tolerance.ToString("R");
                return false;
            }

            // Each vertex gets its uv position on both faces from the projected pcurves' ends; an
            // exception while recording a position is ignored and leaves the vertex without that
            // position.
            Vertex start = new Vertex(section.Curve3D.StartPoint);
            Vertex end = new Vertex(section.Curve3D.EndPoint);
            try { start.AddPositionOnFace(face1, firstUv.StartPoint); } catch { }
            try { start.AddPositionOnFace(face2, secondUv.StartPoint); } catch { }
            try { end.AddPositionOnFace(face1, firstUv.EndPoint); } catch { }
            try { end.AddPositionOnFace(face2, secondUv.EndPoint); } catch { }
            // The vertices are replaced before the face checks below, so a false return from those
            // checks still leaves the new vertices on the edge.
            section.SetVertices(start, end);
            // Each pcurve goes into the slot where the edge already holds that face, so the
            // primary and secondary roles stay as they were.
            if (ReferenceEquals(section.PrimaryFace, face1))
                section.SetPrimary(face1, firstUv, true);
            else if (ReferenceEquals(section.SecondaryFace, face1))
                section.SetSecondary(face1, firstUv, true);
            else
            {
                reason = "endpoint section does not own first face";
                return false;
            }

            if (ReferenceEquals(section.PrimaryFace, face2))
                section.SetPrimary(face2, secondUv, true);
            else if (ReferenceEquals(section.SecondaryFace, face2))
                section.SetSecondary(face2, secondUv, true);
            else
            {
                reason = "endpoint section does not own second face";
                return false;
            }
            return true;
        }
    }
}
