/*
 * Builds candidate section edges where two faces meet. It finds or fits a 3D intersection curve,
 * gives it a parameter curve (pcurve) on each face, and cuts it to the stretch that lies inside
 * both face domains or spans the given support seeds. Each accepted piece becomes an Edge inside a
 * BRepSectionEdgeCandidate, together with the boundary paves where it crosses each face's boundary
 * edges. The three entry points (plain, support and guided) differ only in how the curve is
 * seeded; most paths then share GetSectionPCurves, TryTrimSectionWithFacePCurves, a surface-gap
 * check and a pcurve usability check before an edge orientation is chosen from the face normals.
 * Several fallbacks and extra traces run only when an environment variable switch is set.
 */
using System;
using System.Collections.Generic;
using RalveLin.Curve2D;
using static RalveLin.Shapes.Border;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Stateless helper: every member is static and no fields are shared, so calls do not depend on
    /// each other's order. Results are appended to caller-owned candidate lists, and each Try
    /// method reports failure through a bool plus a reason string instead of throwing.
    /// </summary>
    internal static class BRepSectionPaveBuilder
    {
        /// <summary>
        /// Convenience overload for callers with no extra seed points; it passes null, and
        /// CollectSeedPoints then uses only the seeds found on the two faces.
        /// </summary>
        internal static bool TryCreateSectionEdges(Face firstFace, Face secondFace, double precision, Action<string> trace,
            out List<BRepSectionEdgeCandidate> candidates, out string reason)
        {
            return TryCreateSectionEdges(firstFace, secondFace, precision, null, trace, out candidates, out reason);
        }

        /// <summary>
        /// Plain section: returns true only when at least one clipped candidate exists, and sets
        /// reason whenever it returns false. The steps run in a fixed order: validate, collect
        /// seeds, try the exact plane/plane shortcut, run the general surface intersection, repair
        /// each curve's pcurves, then clip every curve against both face domains.
        /// </summary>
        internal static bool TryCreateSectionEdges(Face firstFace, Face secondFace, double precision,
            IEnumerable<GeoPoint> extraSeedPoints, Action<string> trace,
            out List<BRepSectionEdgeCandidate> candidates, out string reason)
        {
            candidates = new List<BRepSectionEdgeCandidate>();
            reason = null;
            // Every tolerance below is a multiple of this value, so a NaN, infinite, zero or
            // negative precision is replaced by Precision.eps rather than allowed to turn every
            // comparison false.
            precision = NormalizePrecision(precision);

            // Intersecting a face with itself is refused by reference identity; two distinct Face
            // objects over the same surface still pass this check.
            if (firstFace == null || secondFace == null || ReferenceEquals(firstFace, secondFace))
            {
                reason = "invalid face pair";
                return false;
            }
            if (firstFace.Surface == null || secondFace.Surface == null)
            {
                reason = "missing surface";
                return false;
            }

            if (trace != null)
                trace("section collect seeds start faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            // Seeds are gathered before the try block, and their outcome does not depend on the
            // intersection. They feed two uses: widening the parameter domains handed to the
            // intersector, and later acting as split parameters when curves are clipped.
            List<GeoPoint> seedPoints = CollectSeedPoints(firstFace, secondFace, precision, extraSeedPoints, trace);
            if (trace != null)
                trace("section collect seeds done count=" + seedPoints.Count + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            try
            {
                // The plane/plane shortcut returns early only when it produced a candidate. It
                // falls through to the general intersection when either surface is not a
                // PlaneSurface, when the planes report no intersection line, or when the clipped
                // line lies outside the faces.
                if (TryAddPlanePlaneSectionEdges(firstFace, secondFace, precision, trace, candidates))
                    return true;

                // Each domain is the face's own UV extent, grown to cover the seeds' UV positions
                // and then padded by 5 percent on each axis. This lets the intersector reach seeds
                // that lie slightly outside the trimmed area.
                BoundingRect domain1 = IntersectionDomain(firstFace, seedPoints, precision);
                BoundingRect domain2 = IntersectionDomain(secondFace, seedPoints, precision);
                if (trace != null)
                    trace("section surface intersect start faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name + " seeds=" + seedPoints.Count);
                ICurve[] curves;
                ICurve2D[] curvesOnFirst;
                ICurve2D[] curvesOnSecond;
                double[,] parametersOnFirst;
                double[,] parametersOnSecond;
                double[,] curveParameters;
                GeoPoint2D[] surfacePoints1;
                GeoPoint2D[] surfacePoints2;
                bool ok = Surfaces.Intersect(firstFace.Surface, domain1, secondFace.Surface, domain2, seedPoints,
                    out curves, out curvesOnFirst, out curvesOnSecond, out parametersOnFirst, out parametersOnSecond,
                    out curveParameters, out surfacePoints1, out surfacePoints2, precision);
                // The fallback is tried only when its environment switch is set. Without the
                // switch, a failed intersection ends the call with a reason and no candidates.
                if (!ok)
                {
                    if (trace != null)
                        trace("section surface intersect failed faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                    if (UseInterpolatedSectionFallback() &&
                        TryAddInterpolatedFallbackSectionEdges(firstFace, secondFace, seedPoints, precision, trace, candidates))
                        return true;
                    reason = "surface intersection failed";
                    return false;
                }
                if (trace != null)
                    trace("section surface intersect done curves=" + (curves != null ? curves.Length : 0) + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);

                // Curves are handled one by one. An exception part way through lands in the catch
                // below, which keeps whatever earlier curves already produced.
                for (Int32 i = 0; i < curves.Length; ++i)
                {
                    if (trace != null)
                        trace("section candidate build start index=" + i + " curve=" + (curves[i]?.GetType().Name ?? "null") + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                    // The pcurve arrays may be null or shorter than curves, so a missing entry
                    // becomes null instead of raising an index error.
                    ICurve2D pcurveOnFirst = curvesOnFirst != null && i < curvesOnFirst.Length ? curvesOnFirst[i] : null;
                    ICurve2D pcurveOnSecond = curvesOnSecond != null && i < curvesOnSecond.Length ? curvesOnSecond[i] : null;
                    // For dual-surface curves, the intersector's pcurves are replaced by
                    // ProjectedCurve views of the same curve. TryTrimSectionWithFacePCurves can
                    // take its CloneTrimmed path only when the 3D curve and both pcurves are of
                    // these dual types.
                    if (curves[i] is InterpolatedDualSurfaceCurve)
                    {
                        if (trace != null)
                            trace("section candidate pcurve from dual start index=" + i);
                        GetSectionPCurves(firstFace, secondFace, curves[i], precision, out pcurveOnFirst, out pcurveOnSecond);
                        if (trace != null)
                            trace("section candidate pcurve from dual done index=" + i + " pcurves=" + (pcurveOnFirst?.GetType().Name ?? "null") + "/" + (pcurveOnSecond?.GetType().Name ?? "null"));
                    }
                    // Any other curve that is missing either pcurve gets both rebuilt by
                    // projection. A null curve keeps its null pcurves, and AddClippedCandidates
                    // then skips it.
                    if (pcurveOnFirst == null || pcurveOnSecond == null)
                    {
                        if (curves[i] != null)
                        {
                            if (trace != null)
                                trace("section candidate pcurve project start index=" + i);
                            GetSectionPCurves(firstFace, secondFace, curves[i], precision, out pcurveOnFirst, out pcurveOnSecond);
                            if (trace != null)
                                trace("section candidate pcurve project done index=" + i + " pcurves=" + (pcurveOnFirst?.GetType().Name ?? "null") + "/" + (pcurveOnSecond?.GetType().Name ?? "null"));
                        }
                    }
                    // AddClippedCandidates returns silently on any null input, so a curve that
                    // could not get pcurves simply adds nothing here.
                    AddClippedCandidates(firstFace, secondFace, curves[i], pcurveOnFirst, pcurveOnSecond, seedPoints, precision, trace, candidates);
                    if (trace != null)
                        trace("section candidate build done index=" + i + " candidates=" + candidates.Count + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                }
            }
            catch (Exception e)
            {
                // Candidates already built from earlier curves stay valid.
                if (candidates.Count > 0)
                    return true;
                // Reached only when nothing was built before the throw. The stack trace is folded
                // onto one line by replacing newlines with " | ", so the reason stays one line in
                // a log.
                reason = "surface intersection threw " + e.GetType().Name + ": " + e.Message;
                if (!String.IsNullOrEmpty(e.StackTrace))
                    reason += " stack=" + e.StackTrace.Replace(Environment.NewLine, " | ");
                return false;
            }

            // A successful intersection can still end here, when every curve was clipped away or
            // rejected by the gap and usability checks.
            if (candidates.Count == 0)
            {
                reason = "no clipped section edge inside both face domains";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Environment switch: only the value "1" or a case-insensitive "true" turns it on. Any
        /// error while reading the variable is treated as off. The other Use* and Trace* switches
        /// in this class follow the same pattern.
        /// </summary>
        private static bool UseInterpolatedSectionFallback()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_SECTION_INTERPOLATED_FALLBACK");
                return value == "1" || String.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Overload with a zero support projection tolerance. FilterSectionSeedPoints uses that
        /// tolerance only when it is positive and finite, so zero leaves its own size-based
        /// tolerance in place.
        /// </summary>
        internal static bool TryCreateSupportSectionEdges(Face firstFace, Face secondFace, double precision, IEnumerable<GeoPoint> extraSeedPoints, Action<string> trace,
            out List<BRepSectionEdgeCandidate> candidates, out string reason)
        {
            return TryCreateSupportSectionEdges(firstFace, secondFace, precision, extraSeedPoints,
                0.0, trace, out candidates, out reason);
        }

        /// <summary>
        /// Support section: unlike the plain path, candidates are trimmed to the span covered by
        /// the support seeds rather than clipped to the face domains. The resulting edges may
        /// therefore run outside the trimmed faces. Several kinds of candidate may be appended for
        /// the same face pair: direct curves, one projected curve and, when needed, pairwise
        /// interpolations.
        /// </summary>
        internal static bool TryCreateSupportSectionEdges(Face firstFace, Face secondFace, double precision, IEnumerable<GeoPoint> extraSeedPoints,
            double supportProjectionTolerance, Action<string> trace,
            out List<BRepSectionEdgeCandidate> candidates, out string reason)
        {
            candidates = new List<BRepSectionEdgeCandidate>();
            reason = null;
            precision = NormalizePrecision(precision);

            if (firstFace == null || secondFace == null || ReferenceEquals(firstFace, secondFace))
            {
                reason = "invalid face pair";
                return false;
            }
            if (firstFace.Surface == null || secondFace.Surface == null)
            {
                reason = "missing surface";
                return false;
            }

            // Explicit seeds take priority. Only when fewer than two distinct explicit seeds exist
            // does the full face-derived collection run; that collection also includes the extra
            // seeds again, and passes no trace.
            List<GeoPoint> seedPoints = CollectExplicitSeedPoints(extraSeedPoints, precision);
            if (seedPoints.Count < 2)
                seedPoints = CollectSeedPoints(firstFace, secondFace, precision, extraSeedPoints, null);
            // Filtering keeps seeds already on both surfaces, moves seeds that are merely close
            // onto the intersection, and drops the rest. At least two must survive, because a
            // single seed cannot define a trim span.
            List<GeoPoint> supportSeedPoints = FilterSectionSeedPoints(
                firstFace, secondFace, seedPoints, precision, supportProjectionTolerance, trace);
            if (supportSeedPoints.Count < 2)
            {
                reason = "not enough support seeds";
                return false;
            }

            try
            {
                // The plane/plane support shortcut returns early only if it appended a candidate;
                // otherwise the general intersection below still runs.
                if (TryAddPlanePlaneSupportSectionEdges(firstFace, secondFace, supportSeedPoints, precision, trace, candidates))
                    return true;

                BoundingRect domain1 = IntersectionDomain(firstFace, supportSeedPoints, precision);
                BoundingRect domain2 = IntersectionDomain(secondFace, supportSeedPoints, precision);
                ICurve[] curves;
                ICurve2D[] curvesOnFirst;
                ICurve2D[] curvesOnSecond;
                double[,] parametersOnFirst;
                double[,] parametersOnSecond;
                double[,] curveParameters;
                GeoPoint2D[] surfacePoints1;
                GeoPoint2D[] surfacePoints2;
                bool ok = Surfaces.Intersect(firstFace.Surface, domain1, secondFace.Surface, domain2, supportSeedPoints,
                    out curves, out curvesOnFirst, out curvesOnSecond, out parametersOnFirst, out parametersOnSecond,
                    out curveParameters, out surfacePoints1, out surfacePoints2, precision);
                // When the intersector fails there is no early exit: the projected and
                // interpolated builders below do not need its curves.
                if (ok)
                {
                    for (Int32 i = 0; i < curves.Length; ++i)
                    {
                        // The pcurve arrays may be null or shorter than curves. A missing entry
                        // becomes null, and AddSupportCandidate then skips that curve.
                        AddSupportCandidate(firstFace, secondFace, curves[i],
                            curvesOnFirst != null && i < curvesOnFirst.Length ? curvesOnFirst[i] : null,
                            curvesOnSecond != null && i < curvesOnSecond.Length ? curvesOnSecond[i] : null,
                            supportSeedPoints, precision, trace, candidates);
                    }
                }

                // This count is used only in the trace below, to report interpolated candidates
                // that were added on top of direct ones.
                int directCandidateCount = candidates.Count;
                // The projected edge is attempted even when direct candidates exist, so the list
                // can hold alternatives for the same seeds and the caller chooses among them.
                TryAddProjectedSupportSectionEdge(firstFace, secondFace, supportSeedPoints, precision, trace, candidates);
                // Pairwise interpolation is costly, so it runs only when nothing has been built
                // yet, unless its environment switch forces it every time.
                if (candidates.Count == 0 || UseExpensiveSupportInterpolation())
                {
                    int beforeInterpolated = candidates.Count;
                    TryAddInterpolatedSupportSectionEdges(firstFace, secondFace, supportSeedPoints, precision, trace, candidates);
                    if (candidates.Count > beforeInterpolated && directCandidateCount > 0 && trace != null)
                        trace("support section added interpolated alternatives=" + (candidates.Count - beforeInterpolated)
                            + " after existing candidates=" + directCandidateCount
                            + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                }
            }
            catch (Exception e)
            {
                // Unlike the plain path, an exception returns false even when candidates were
                // already appended. The caller still finds those objects in the out list but
                // receives false.
                reason = "support surface intersection threw " + e.GetType().Name + ": " + e.Message;
                return false;
            }

            if (candidates.Count == 0)
            {
                reason = "no support section edge from extended face domains";
                return false;
            }

            if (trace != null)
                trace("support section candidates=" + candidates.Count + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            return true;
        }

        /// <summary>
        /// Guided section: both guide curves are sampled at matching normalized parameters, and
        /// each pair's midpoint is projected onto the true surface intersection. A dual-surface
        /// curve is fitted through the projected points. Candidates are tried in order: clipped to
        /// the face domains, then trimmed to the points' span, then (for a plane/offset pair only)
        /// the unclipped projected curve, and each later step runs only while the earlier ones
        /// added nothing.
        /// </summary>
        internal static bool TryCreateGuidedSectionEdges(Face firstFace, Face secondFace, double precision,
            ICurve firstGuide, ICurve secondGuide, ICurve2D firstGuidePCurve, ICurve2D secondGuidePCurve, Action<string> trace,
            out List<BRepSectionEdgeCandidate> candidates, out string reason)
        {
            candidates = new List<BRepSectionEdgeCandidate>();
            reason = null;
            precision = NormalizePrecision(precision);

            if (firstFace == null || secondFace == null || ReferenceEquals(firstFace, secondFace))
            {
                reason = "invalid face pair";
                return false;
            }
            if (firstFace.Surface == null || secondFace.Surface == null || firstGuide == null || secondGuide == null)
            {
                reason = "missing guided section input";
                return false;
            }

            List<GeoPoint> points = new List<GeoPoint>();
            List<GeoPoint2D> uvOnFirst = new List<GeoPoint2D>();
            List<GeoPoint2D> uvOnSecond = new List<GeoPoint2D>();
            // Distance below which a new projected point counts as a repeat of the previous one;
            // for example, a precision of 1e-6 gives 1e-4.
            double tol = Math.Max(precision * 100.0, 1.0e-6);
            // Decides whether the second guide runs opposite to the first, so that the paired
            // samples cross the section from the same end.
            bool reversedPairing = UseReversedGuidePairing(firstFace, secondFace, firstGuide, secondGuide, firstGuidePCurve, secondGuidePCurve);
            // Plane/offset pairs get 33 samples instead of 11. With 11 samples, t steps by 0.1
            // from 0 to 1; the count must be at least 2 for the division below.
            int sampleCount = IsPlaneOffsetSurfacePair(firstFace, secondFace) ? 33 : 11;
            int projected = 0;
            int projectionFailed = 0;
            int duplicate = 0;
            int firstPCurveUsed = 0;
            int secondPCurveUsed = 0;

            TraceGuidedSectionStage("start faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name
                + " guides=" + firstGuide.GetType().Name + "/" + secondGuide.GetType().Name
                + " pcurves=" + (firstGuidePCurve?.GetType().Name ?? "null") + "/" + (secondGuidePCurve?.GetType().Name ?? "null"));

            TraceGuidedSectionStage("pairing start");

            for (int i = 0; i < sampleCount; ++i)
            {
                // Normalized guide parameter in [0, 1]; both guides and their pcurves are
                // evaluated with the same convention.
                double t = (double)i / (double)(sampleCount - 1);
                try
                {
                    TraceGuidedSectionStage("sample[" + i + "] start t=" + t.ToString("R"));
                    // With reversed pairing, sample t on the first guide is paired with 1 - t on
                    // the second, so t = 0.2 meets the second guide at 0.8.
                    double u2 = reversedPairing ? 1.0 - t : t;
                    GeoPoint2D currentUvOnFirst = GeoPoint2D.Origin;
                    GeoPoint2D currentUvOnSecond = GeoPoint2D.Origin;
                    bool hasCurrentUvOnFirst = false;
                    bool hasCurrentUvOnSecond = false;

                    TraceGuidedSectionStage("sample[" + i + "] first guide point start");
                    GeoPoint p1 = firstGuide.PointAt(t);
                    TraceGuidedSectionStage("sample[" + i + "] first guide point done");
                    TraceGuidedSectionStage("sample[" + i + "] second guide point start");
                    GeoPoint p2 = secondGuide.PointAt(u2);
                    TraceGuidedSectionStage("sample[" + i + "] second guide point done");
                    // When a guide pcurve is given, the 3D sample is recomputed on the face
                    // surface from that pcurve, and its uv is kept as a start point for
                    // projection. The plane/offset projector cannot start without the uv on the
                    // offset side, so a missing pcurve there makes every sample fail.
                    if (firstGuidePCurve != null)
                    {
                        TraceGuidedSectionStage("sample[" + i + "] first pcurve seed start");
                        GeoPoint2D uv = firstGuidePCurve.PointAt(t);
                        TraceGuidedSectionStage("sample[" + i + "] first surface point start");
                        p1 = firstFace.Surface.PointAt(uv);
                        TraceGuidedSectionStage("sample[" + i + "] first surface point done");
                        currentUvOnFirst = uv;
                        hasCurrentUvOnFirst = true;
                        ++firstPCurveUsed;
                    }
                    if (secondGuidePCurve != null)
                    {
                        TraceGuidedSectionStage("sample[" + i + "] second pcurve seed start");
                        GeoPoint2D uv = secondGuidePCurve.PointAt(u2);
                        TraceGuidedSectionStage("sample[" + i + "] second surface point start");
                        p2 = secondFace.Surface.PointAt(uv);
                        TraceGuidedSectionStage("sample[" + i + "] second surface point done");
                        currentUvOnSecond = uv;
                        hasCurrentUvOnSecond = true;
                        ++secondPCurveUsed;
                    }

                    // The midpoint between the two guide samples is only a hint. The projection
                    // below moves it onto the curve where both surfaces meet.
                    GeoPoint hint = p1 + 0.5 * (p2 - p1);
                    TraceGuidedSectionStage("sample[" + i + "] project start");
                    GeoPoint point;
                    GeoPoint2D uv1;
                    GeoPoint2D uv2;
                    // A failed projection skips only this sample; the loop goes on and the failure
                    // is counted for the reason text.
                    bool projectedOnIntersection = TryProjectToSurfaceIntersection(
                        firstFace, secondFace, hint, precision, out point, out uv1, out uv2,
                        currentUvOnFirst, hasCurrentUvOnFirst,
                        currentUvOnSecond, hasCurrentUvOnSecond);
                    if (!projectedOnIntersection)
                    {
                        TraceGuidedSectionStage("sample[" + i + "] project failed");
                        ++projectionFailed;
                        continue;
                    }
                    TraceGuidedSectionStage("sample[" + i + "] project done");

                    // Only the last kept point is compared, so a point repeated after a different
                    // one is still kept.
                    if (points.Count > 0 && (points[points.Count - 1] | point) <= tol)
                    {
                        ++duplicate;
                        continue;
                    }

                    points.Add(point);
                    uvOnFirst.Add(uv1);
                    uvOnSecond.Add(uv2);
                    ++projected;
                }
                catch
                {
                    // An exception inside one sample is counted like a projection failure and does
                    // not stop the remaining samples.
                    ++projectionFailed;
                }
            }

            // At least two distinct points are needed to fit a curve. The reason string carries
            // every counter so a failure can be diagnosed from the message alone.
            if (points.Count < 2)
            {
                TraceGuidedSectionStage("not enough points count=" + points.Count);
                reason = "not enough guided section points"
                    + " points=" + points.Count
                    + " projected=" + projected
                    + " projectionFailed=" + projectionFailed
                    + " duplicate=" + duplicate
                    + " firstPCurve=" + (firstGuidePCurve?.GetType().Name ?? "null")
                    + " secondPCurve=" + (secondGuidePCurve?.GetType().Name ?? "null")
                    + " firstUvSeeds=" + firstPCurveUsed
                    + " secondUvSeeds=" + secondPCurveUsed
                    + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name;
                return false;
            }

            try
            {
                TraceGuidedSectionStage("dual curve build start points=" + points.Count);
                // The fitted curve passes through the projected points and their uv pairs, with
                // parameter domains taken from those same points.
                ICurve curve3D = new InterpolatedDualSurfaceCurve(firstFace.Surface,
                    IntersectionDomain(firstFace, points, precision),
                    secondFace.Surface,
                    IntersectionDomain(secondFace, points, precision),
                    points,
                    uvOnFirst,
                    uvOnSecond,
                    false);
                TraceGuidedSectionStage("dual curve build done");

                TraceGuidedSectionStage("pcurves build start");
                ICurve2D curveOnFirst;
                ICurve2D curveOnSecond;
                GetSectionPCurves(firstFace, secondFace, curve3D, precision, out curveOnFirst, out curveOnSecond);
                TraceGuidedSectionStage("pcurves build done " + (curveOnFirst?.GetType().Name ?? "null") + "/" + (curveOnSecond?.GetType().Name ?? "null"));
                // Used to tell whether each later stage added anything, because the three
                // candidate steps are meant as alternatives rather than additions.
                int before = candidates.Count;
                TraceGuidedSectionStage("clipped candidates start");
                AddClippedCandidates(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond, points, precision, trace, candidates);
                TraceGuidedSectionStage("clipped candidates done count=" + candidates.Count);
                // Support trimming uses the span of the guided points instead of the face domains.
                // It is tried only when clipping produced nothing.
                if (candidates.Count == before)
                {
                    TraceGuidedSectionStage("support candidate start");
                    AddSupportCandidate(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond, points, precision, trace, candidates);
                    TraceGuidedSectionStage("support candidate done count=" + candidates.Count);
                }
                // The unclipped projected candidate is the last resort, and only for a
                // plane/offset pair.
                if (candidates.Count == before && IsPlaneOffsetSurfacePair(firstFace, secondFace))
                {
                    TraceGuidedSectionStage("projected candidate start");
                    AddGuidedProjectedCandidate(firstFace, secondFace, points, uvOnFirst, uvOnSecond, precision, trace, candidates);
                    TraceGuidedSectionStage("projected candidate done count=" + candidates.Count);
                }
            }
            catch (Exception e)
            {
                TraceGuidedSectionStage("exception " + e.GetType().Name);
                reason = "guided section threw " + e.GetType().Name + ": " + e.Message;
                return false;
            }

            if (candidates.Count == 0)
            {
                reason = "guided section produced no usable candidates";
                return false;
            }

            if (trace != null)
                trace("guided section candidates=" + candidates.Count + " points=" + points.Count + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            return true;
        }

        /// <summary>
        /// Stage trace for the guided path: writes to standard error only when its switch is on,
        /// reads the variable again on each call, and swallows every error so tracing cannot change
        /// a result.
        /// </summary>
        private static void TraceGuidedSectionStage(string message)
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_TRACE_THICK_STAGE");
                if (value == "1" || String.Equals(value, "true", StringComparison.OrdinalIgnoreCase))
                    Console.Error.WriteLine("[GuidedSectionStage] " + message);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Builds one candidate straight from the guided points, with no clipping or trimming: a
        /// dual curve over the full face extents, with its own projected pcurves. It is accepted
        /// only when both pcurves pass the usability check and the largest surface gap is within
        /// max(100 x precision, 1e-6). Each failure is reported through trace only.
        /// </summary>
        private static void AddGuidedProjectedCandidate(Face firstFace, Face secondFace,
            List<GeoPoint> curvePoints, List<GeoPoint2D> uvOnFirst, List<GeoPoint2D> uvOnSecond,
            double precision, Action<string> trace, List<BRepSectionEdgeCandidate> candidates)
        {
            if (firstFace?.Surface == null || secondFace?.Surface == null)
                return;
            if (curvePoints == null || uvOnFirst == null || uvOnSecond == null)
                return;
            // The three lists must have matching lengths because the dual curve pairs points[i]
            // with the two uvs at index i.
            if (curvePoints.Count < 2 || uvOnFirst.Count != curvePoints.Count || uvOnSecond.Count != curvePoints.Count)
                return;

            try
            {
                InterpolatedDualSurfaceCurve dual = new InterpolatedDualSurfaceCurve(firstFace.Surface,
                    firstFace.Area.GetExtent(), secondFace.Surface, secondFace.Area.GetExtent(),
                    curvePoints, uvOnFirst, uvOnSecond, false);
                ICurve2D pcurveOnFirst = new InterpolatedDualSurfaceCurve.ProjectedCurve(dual, true);
                ICurve2D pcurveOnSecond = new InterpolatedDualSurfaceCurve.ProjectedCurve(dual, false);

                // A curve no longer than the precision could not form an edge; it is dropped
                // without tracing.
                if (dual.Length <= precision)
                    return;

                double usableTol = Math.Max(precision * 100.0, 1.0e-6);
                double gap = MaxSurfaceGap(firstFace, secondFace, dual, pcurveOnFirst, pcurveOnSecond);
                string reasonFirst = TrimmedSectionPCurveUsabilityReason(firstFace, dual, pcurveOnFirst, precision);
                string reasonSecond = TrimmedSectionPCurveUsabilityReason(secondFace, dual, pcurveOnSecond, precision);
                if (reasonFirst != null || reasonSecond != null || gap > usableTol)
                {
                    if (trace != null)
                        trace("guided projected section rejected: first=" + (reasonFirst ?? "ok")
                            + " second=" + (reasonSecond ?? "ok") + " maxGap=" + gap.ToString("R")
                            + " allowed=" + usableTol.ToString("R")
                            + " points=" + curvePoints.Count
                            + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                    return;
                }

                // The two sides get opposite orientation flags, so the edge runs forward on
                // exactly one face.
                bool forwardOnFirst = IsForwardOnFirstFace(firstFace, secondFace, dual, pcurveOnFirst, pcurveOnSecond);
                Edge edge = new Edge(null, dual);
                edge.SetVertices(new Vertex(dual.StartPoint), new Vertex(dual.EndPoint));
                edge.SetPrimary(firstFace, pcurveOnFirst, forwardOnFirst);
                edge.SetSecondary(secondFace, pcurveOnSecond, !forwardOnFirst);
                // Boundary paves are gathered over the whole curve, since this candidate is not
                // cut to a sub-interval.
                candidates.Add(new BRepSectionEdgeCandidate(firstFace, secondFace, edge, gap,
                    CollectFaceBoundaryPaves(firstFace, pcurveOnFirst, dual, precision),
                    CollectFaceBoundaryPaves(secondFace, pcurveOnSecond, dual, precision)));
                if (trace != null)
                    trace("guided projected section added points=" + curvePoints.Count + " gap=" + gap.ToString("R")
                        + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            }
            catch (Exception e)
            {
                if (trace != null)
                    trace("guided projected section failed: " + e.GetType().Name + ": " + e.Message
                        + " faces=" + (firstFace?.Surface?.GetType().Name ?? "null") + "/" + (secondFace?.Surface?.GetType().Name ?? "null"));
            }
        }

        /// <summary>
        /// Endpoint pairing test: compares the summed start-start and end-end distances with the
        /// crossed sums. Guides A to B and B' to A', with B' near B, give a smaller crossed sum, so
        /// the answer is reversed. Any exception leaves the pairing direct.
        /// </summary>
        private static bool UseReversedGuidePairing(ICurve firstGuide, ICurve secondGuide)
        {
            try
            {
                double direct = (firstGuide.StartPoint | secondGuide.StartPoint)
                    + (firstGuide.EndPoint | secondGuide.EndPoint);
                double reversed = (firstGuide.StartPoint | secondGuide.EndPoint)
                    + (firstGuide.EndPoint | secondGuide.StartPoint);
                return reversed < direct;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Prefers endpoints taken from the guide pcurves on their faces over the raw guide curves.
        /// It decides only when the direct and crossed sums differ by more than a small tolerance;
        /// ties and failures fall back to the 3D guide endpoints.
        /// </summary>
        private static bool UseReversedGuidePairing(Face firstFace, Face secondFace, ICurve firstGuide, ICurve secondGuide,
            ICurve2D firstGuidePCurve, ICurve2D secondGuidePCurve)
        {
            if (firstFace?.Surface != null && secondFace?.Surface != null && firstGuidePCurve != null && secondGuidePCurve != null)
            {
                try
                {
                    GeoPoint firstStart = firstFace.Surface.PointAt(firstGuidePCurve.StartPoint);
                    GeoPoint firstEnd = firstFace.Surface.PointAt(firstGuidePCurve.EndPoint);
                    GeoPoint secondStart = secondFace.Surface.PointAt(secondGuidePCurve.StartPoint);
                    GeoPoint secondEnd = secondFace.Surface.PointAt(secondGuidePCurve.EndPoint);
                    double direct = (firstStart | secondStart)
                        + (firstEnd | secondEnd);
                    double reversed = (firstStart | secondEnd)
                        + (firstEnd | secondStart);
                    if (IsFiniteParameter(direct) && IsFiniteParameter(reversed))
                    {
                        // Tie tolerance: at least 100 x eps, or one billionth of the smaller sum
                        // for large models.
                        double tol = Math.Max(Precision.eps * 100.0, Math.Min(direct, reversed) * 1.0e-9);
                        if (Math.Abs(direct - reversed) > tol)
                            return reversed < direct;
                    }
                }
                catch
                {
                }
            }

            return UseReversedGuidePairing(firstGuide, secondGuide);
        }

        private static bool UseExpensiveSupportInterpolation()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_SECTION_SUPPORT_INTERPOLATE_ALL");
                return value == "1" || String.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Exact section of two planes: a straight line through the plane intersection, long enough
        /// to cover both faces, which is then clipped to the face domains like any other curve.
        /// </summary>
        private static bool TryAddPlanePlaneSectionEdges(Face firstFace, Face secondFace, double precision,
            Action<string> trace, List<BRepSectionEdgeCandidate> candidates)
        {
            PlaneSurface firstPlane = firstFace.Surface as PlaneSurface;
            PlaneSurface secondPlane = secondFace.Surface as PlaneSurface;
            if (firstPlane == null || secondPlane == null)
                return false;

            GeoPoint location;
            GeoVector direction;
            if (!firstPlane.Plane.Intersect(secondPlane.Plane, out location, out direction))
                return false;

            // Computed before the direction check, but used only once that check has passed.
            double length = SectionLineLength(firstFace, secondFace);
            if (direction.Length <= Precision.eps)
                return false;

            direction.Length = length;
            ICurve line = Line.TwoPoints(location - direction, location + direction);
            ICurve2D pcurveOnFirst = firstFace.Surface.GetProjectedCurve(line, precision);
            ICurve2D pcurveOnSecond = secondFace.Surface.GetProjectedCurve(line, precision);
            // No seeds are passed, so the line is split only at boundary paves and at
            // inside/outside transitions found by sampling.
            AddClippedCandidates(firstFace, secondFace, line, pcurveOnFirst, pcurveOnSecond, null,
                precision, trace, candidates);
            // This counts every candidate in the list. The plain path passes an empty list, so
            // here it means that this call added at least one.
            return candidates.Count > 0;
        }

        /// <summary>
        /// Support variant of the plane/plane shortcut: the same long line, but trimmed to the span
        /// of the support seeds instead of clipped to the face domains.
        /// </summary>
        private static bool TryAddPlanePlaneSupportSectionEdges(Face firstFace, Face secondFace,
            List<GeoPoint> seedPoints, double precision, Action<string> trace, List<BRepSectionEdgeCandidate> candidates)
        {
            PlaneSurface firstPlane = firstFace.Surface as PlaneSurface;
            PlaneSurface secondPlane = secondFace.Surface as PlaneSurface;
            if (firstPlane == null || secondPlane == null)
                return false;

            GeoPoint location;
            GeoVector direction;
            if (!firstPlane.Plane.Intersect(secondPlane.Plane, out location, out direction))
                return false;

            if (direction.Length <= Precision.eps)
                return false;

            double length = SectionLineLength(firstFace, secondFace);
            direction.Length = length;
            ICurve line = Line.TwoPoints(location - direction, location + direction);
            ICurve2D pcurveOnFirst = firstFace.Surface.GetProjectedCurve(line, precision);
            ICurve2D pcurveOnSecond = secondFace.Surface.GetProjectedCurve(line, precision);
            int before = candidates.Count;
            AddSupportCandidate(firstFace, secondFace, line, pcurveOnFirst, pcurveOnSecond, seedPoints, precision, trace, candidates);
            return candidates.Count > before;
        }

        /// <summary>
        /// Fits a dual-surface curve between pairs of seeds, taken only from the first eight, and
        /// capped by the attempt limit. Pairs closer than max(100 x precision, 1e-6) are skipped
        /// without using an attempt. For example, with four seeds and the default limit of 2, only
        /// pairs (0,1) and (0,2) are tried.
        /// </summary>
        private static bool TryAddInterpolatedSupportSectionEdges(Face firstFace, Face secondFace,
            List<GeoPoint> seedPoints, double precision, Action<string> trace, List<BRepSectionEdgeCandidate> candidates)
        {
            if (seedPoints == null || seedPoints.Count < 2)
                return false;

            int before = candidates.Count;
            int attempts = 0;
            int maxSeedCount = Math.Min(seedPoints.Count, 8);
            int maxAttempts = GetInterpolatedSeedPairAttemptLimit();
            for (int i = 0; i < maxSeedCount; ++i)
            {
                for (int j = i + 1; j < maxSeedCount; ++j)
                {
                    if (attempts >= maxAttempts)
                    {
                        if (trace != null)
                            trace("section pair fallback attempt limit reached attempts=" + attempts
                                + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                        // This leaves only the inner loop; the check after it ends the outer loop
                        // as well.
                        break;
                    }
                    if ((seedPoints[i] | seedPoints[j]) <= Math.Max(precision * 100.0, 1.0e-6))
                        continue;
                    ++attempts;
                    try
                    {
                        ICurve curve3D = new InterpolatedDualSurfaceCurve(firstFace.Surface,
                            IntersectionDomain(firstFace, seedPoints, precision),
                            secondFace.Surface,
                            IntersectionDomain(secondFace, seedPoints, precision),
                            seedPoints[i], seedPoints[j]);
                        // Exceptions from one pair are caught below and traced, so the next pair
                        // is still tried.
                        if (curve3D == null || curve3D.Length <= precision)
                            continue;
                        ICurve2D curveOnFirst;
                        ICurve2D curveOnSecond;
                        GetSectionPCurves(firstFace, secondFace, curve3D, precision, out curveOnFirst, out curveOnSecond);
                        AddSupportCandidate(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond,
                            seedPoints, precision, trace, candidates);
                    }
                    catch (Exception e)
                    {
                        if (trace != null)
                            trace("support section pair failed: " + e.GetType().Name + ": " + e.Message);
                    }
                }
                if (attempts >= maxAttempts)
                    break;
            }

            if (candidates.Count > before)
            {
                if (trace != null)
                    trace("support section pair created candidates=" + (candidates.Count - before)
                        + " attempts=" + attempts + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                return true;
            }
            if (trace != null)
                trace("support section pair found no candidates attempts=" + attempts
                    + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            return false;
        }

        /// <summary>
        /// Builds one support edge by projecting every seed onto the intersection and taking the
        /// two projections that lie farthest apart. Nine points spaced along the straight chord
        /// between them are projected onto the intersection, and a dual-surface curve is fitted
        /// through the points that succeed.
        /// </summary>
        private static bool TryAddProjectedSupportSectionEdge(Face firstFace, Face secondFace,
            List<GeoPoint> seedPoints, double precision, Action<string> trace, List<BRepSectionEdgeCandidate> candidates)
        {
            if (seedPoints == null || seedPoints.Count < 2)
                return false;

            const int sampleCount = 9;
            double tol = Math.Max(precision * 100.0, 1.0e-6);
            List<GeoPoint> projectedSeeds = new List<GeoPoint>();
            for (int i = 0; i < seedPoints.Count; ++i)
            {
                GeoPoint projected;
                if (TryProjectToSurfaceIntersection(firstFace, secondFace, seedPoints[i], precision, out projected))
                    AddUniquePoint(projectedSeeds, projected, tol);
            }
            if (projectedSeeds.Count < 2)
                return false;

            // The farthest pair is found by checking every pair, so the span covers all projected
            // seeds.
            int startIndex = 0;
            int endIndex = 1;
            double maxDistance = projectedSeeds[0] | projectedSeeds[1];
            for (int i = 0; i < projectedSeeds.Count; ++i)
            {
                for (int j = i + 1; j < projectedSeeds.Count; ++j)
                {
                    double d = projectedSeeds[i] | projectedSeeds[j];
                    if (d > maxDistance)
                    {
                        maxDistance = d;
                        startIndex = i;
                        endIndex = j;
                    }
                }
            }
            // If every projected seed collapses to one spot there is no span to follow.
            if (maxDistance <= tol)
                return false;

            GeoPoint start = projectedSeeds[startIndex];
            GeoPoint end = projectedSeeds[endIndex];
            GeoVector span = end - start;
            List<GeoPoint> projectedPoints = new List<GeoPoint>();
            List<GeoPoint2D> firstUvSeeds = new List<GeoPoint2D>();
            List<GeoPoint2D> secondUvSeeds = new List<GeoPoint2D>();
            for (int i = 0; i < sampleCount; ++i)
            {
                double u = (double)i / (double)(sampleCount - 1);
                // On a curved intersection the chord leaves the true curve, and the projection
                // pulls each hint back onto it. Hints that fail to project are skipped and leave
                // gaps in the sampling.
                GeoPoint hint = start + u * span;
                GeoPoint projected;
                if (!TryProjectToSurfaceIntersection(firstFace, secondFace, hint, precision, out projected))
                    continue;
                if (projectedPoints.Count > 0 && (projectedPoints[projectedPoints.Count - 1] | projected) <= tol)
                    continue;
                // The point and both uv seeds are added together only after both projections
                // succeed, so the three lists stay the same length for the curve constructor.
                try
                {
                    GeoPoint2D projectedOnFirst = ProjectPoint(firstFace, projected);
                    GeoPoint2D projectedOnSecond = ProjectPoint(secondFace, projected);
                    projectedPoints.Add(projected);
                    firstUvSeeds.Add(projectedOnFirst);
                    secondUvSeeds.Add(projectedOnSecond);
                }
                catch
                {
                }
            }
            if (projectedPoints.Count < 2)
                return false;

            try
            {
                ICurve curve3D = new InterpolatedDualSurfaceCurve(firstFace.Surface,
                    IntersectionDomain(firstFace, projectedPoints, precision),
                    secondFace.Surface,
                    IntersectionDomain(secondFace, projectedPoints, precision),
                    projectedPoints, firstUvSeeds, secondUvSeeds, false);
                ICurve2D curveOnFirst;
                ICurve2D curveOnSecond;
                GetSectionPCurves(firstFace, secondFace, curve3D, precision, out curveOnFirst, out curveOnSecond);
                int before = candidates.Count;
                AddSupportCandidate(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond,
                    projectedPoints, precision, trace, candidates);
                if (candidates.Count > before)
                {
                    if (trace != null)
                        trace("projected support section created points=" + projectedPoints.Count
                            + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                    return true;
                }
            }
            catch (Exception e)
            {
                if (trace != null)
                    trace("projected support section failed: " + e.GetType().Name + ": " + e.Message);
            }

            return false;
        }

        /// <summary>
        /// Gives a section curve one pcurve per face. A dual-surface curve gets two ProjectedCurve
        /// views of itself, which share its parameterization. Any other curve is projected onto
        /// each surface, and each projection is replaced by a rebuilt one when it does not match
        /// the 3D curve at equal parameters.
        /// </summary>
        private static void GetSectionPCurves(Face firstFace, Face secondFace, ICurve curve3D, double precision,
            out ICurve2D curveOnFirst, out ICurve2D curveOnSecond)
        {
            InterpolatedDualSurfaceCurve dual = curve3D as InterpolatedDualSurfaceCurve;
            if (dual != null)
            {
                curveOnFirst = new InterpolatedDualSurfaceCurve.ProjectedCurve(dual, true);
                curveOnSecond = new InterpolatedDualSurfaceCurve.ProjectedCurve(dual, false);
                return;
            }

            curveOnFirst = firstFace.Surface.GetProjectedCurve(curve3D, precision);
            curveOnSecond = secondFace.Surface.GetProjectedCurve(curve3D, precision);
            PreferSameParameterProjectedPCurve(firstFace, curve3D, precision, ref curveOnFirst);
            PreferSameParameterProjectedPCurve(secondFace, curve3D, precision, ref curveOnSecond);
        }

        /// <summary>
        /// Support candidate: trims the curve to the parameter span of the seeds lying on it, not
        /// to the face domains. The tolerance on the surface gap is looser than in clipping:
        /// max(1000 x precision, 1e-6 x face-pair size). The whole curve's boundary paves are
        /// attached without interval filtering.
        /// </summary>
        private static void AddSupportCandidate(Face firstFace, Face secondFace, ICurve curve3D,
            ICurve2D curveOnFirst, ICurve2D curveOnSecond, List<GeoPoint> seedPoints,
            double precision, Action<string> trace, List<BRepSectionEdgeCandidate> candidates)
        {
            if (curve3D == null || curveOnFirst == null || curveOnSecond == null)
                return;

            double supportFrom;
            double supportTo;
            // Fails when fewer than two seeds lie close enough to the curve to have a parameter on
            // it.
            if (!TryGetSupportTrimInterval(curve3D, seedPoints, precision, out supportFrom, out supportTo))
                return;
            // A span no wider than the parameter tolerance would give a degenerate edge.
            if (supportTo - supportFrom <= ParameterTolerance(curve3D, precision))
                return;

            ICurve trimmed3D;
            ICurve2D trimmedOnFirst;
            ICurve2D trimmedOnSecond;
            if (!TryTrimSectionWithFacePCurves(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond,
                supportFrom, supportTo, precision, trace, out trimmed3D, out trimmedOnFirst, out trimmedOnSecond))
            {
                return;
            }
            if (trimmed3D == null || trimmed3D.Length <= precision)
                return;

            // Periodic adjustment shifts the pcurve into the face's parameter period; any error is
            // ignored and the pcurve is used unchanged.
            try { SurfaceHelper.AdjustPeriodic(firstFace.Surface, firstFace.Area.GetExtent(), trimmedOnFirst); } catch { }
            try { SurfaceHelper.AdjustPeriodic(secondFace.Surface, secondFace.Area.GetExtent(), trimmedOnSecond); } catch { }

            // The gap is measured first because RebuildTrimmedSectionPCurvesIfBetter keeps new
            // pcurves only when they do not raise it by more than its tolerance.
            double gap = MaxSurfaceGap(firstFace, secondFace, trimmed3D, trimmedOnFirst, trimmedOnSecond);
            RebuildTrimmedSectionPCurvesIfBetter(firstFace, secondFace, trimmed3D, precision, trace,
                ref trimmedOnFirst, ref trimmedOnSecond, ref gap);

            // For example, precision 1e-6 with a face-pair size of 100 gives max(1e-3, 1e-4) =
            // 1e-3.
            double supportTol = Math.Max(precision * 1000.0, FacePairSize(firstFace, secondFace) * 1.0e-6);
            string reasonFirst = TrimmedSectionPCurveUsabilityReason(firstFace, trimmed3D, trimmedOnFirst, precision);
            string reasonSecond = TrimmedSectionPCurveUsabilityReason(secondFace, trimmed3D, trimmedOnSecond, precision);
            if (reasonFirst != null || reasonSecond != null)
            {
                if (trace != null)
                    trace("support section rejected: unusable trimmed pcurve faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name
                          + " first=" + (reasonFirst ?? "ok") + " second=" + (reasonSecond ?? "ok")
                          + " curve=" + (trimmed3D?.GetType().Name ?? "null") + " pcurves=" + (trimmedOnFirst?.GetType().Name ?? "null") + "/" + (trimmedOnSecond?.GetType().Name ?? "null"));
                return;
            }
            if (gap > supportTol)
            {
                if (trace != null)
                    trace("support section rejected: pcurve surface gap=" + gap.ToString("R") + " tolerance=" + supportTol.ToString("R"));
                return;
            }

            // The orientation is set from the surface normals at the start of the edge; the second
            // face gets the opposite flag.
            bool forwardOnFirst = IsForwardOnFirstFace(firstFace, secondFace, trimmed3D, trimmedOnFirst, trimmedOnSecond);
            Edge edge = new Edge(null, trimmed3D);
            edge.SetVertices(new Vertex(trimmed3D.StartPoint), new Vertex(trimmed3D.EndPoint));
            edge.SetPrimary(firstFace, trimmedOnFirst, forwardOnFirst);
            edge.SetSecondary(secondFace, trimmedOnSecond, !forwardOnFirst);

            List<BRepSectionBoundaryPave> firstPaves = CollectFaceBoundaryPaves(firstFace, trimmedOnFirst, trimmed3D, precision);
            List<BRepSectionBoundaryPave> secondPaves = CollectFaceBoundaryPaves(secondFace, trimmedOnSecond, trimmed3D, precision);
            candidates.Add(new BRepSectionEdgeCandidate(firstFace, secondFace, edge, gap, firstPaves, secondPaves));
        }

        /// <summary>
        /// Parameter span of the seeds that lie on the curve, widened by the parameter tolerance
        /// and clamped to [0, 1]. For example, seeds at 0.2 and 0.7 with a tolerance of 1e-4 give
        /// [0.1999, 0.7001]. Seeds that lie off the curve or cannot be located are ignored, and the
        /// method fails when none remain.
        /// </summary>
        private static bool TryGetSupportTrimInterval(ICurve curve3D, List<GeoPoint> seedPoints,
            double precision, out double from, out double to)
        {
            from = Double.MaxValue;
            to = Double.MinValue;
            if (curve3D == null || seedPoints == null || seedPoints.Count < 2)
                return false;

            // Acceptance distance: max(1000 x precision, 1e-4 x max(length, 1)). A 50-unit curve
            // accepts seeds within 5e-3.
            double projectionTol = Math.Max(precision * 1000.0, Math.Max(curve3D.Length, 1.0) * 0.0001);
            for (int i = 0; i < seedPoints.Count; ++i)
            {
                try
                {
                    GeoPoint p = seedPoints[i];
                    if (curve3D.DistanceTo(p) > projectionTol)
                        continue;
                    double t = curve3D.PositionOf(p);
                    if (!IsFiniteParameter(t))
                        continue;
                    from = Math.Min(from, t);
                    to = Math.Max(to, t);
                }
                catch
                {
                }
            }

            // When no seed is accepted, from and to keep their MaxValue and MinValue start values,
            // which IsFiniteParameter rejects.
            if (!IsFiniteParameter(from) || !IsFiniteParameter(to) || from == Double.MaxValue || to == Double.MinValue)
                return false;

            double tol = ParameterTolerance(curve3D, precision);
            from = Clamp01(from - tol);
            to = Clamp01(to + tol);
            // With a single accepted seed the span is two tolerances wide (less where clamped),
            // which still passes this test.
            return to - from > tol;
        }

        /// <summary>
        /// Half-length of the plane/plane line: four times the size of the two faces' combined
        /// bounding cube, at least 1, or 1000 when neither extent can be read.
        /// </summary>
        private static double SectionLineLength(Face firstFace, Face secondFace)
        {
            BoundingCube cube = BoundingCube.EmptyBoundingCube;
            try { cube.MinMax(firstFace.GetExtent(0.0)); } catch { }
            try { cube.MinMax(secondFace.GetExtent(0.0)); } catch { }
            if (cube.IsEmpty)
                return 1000.0;
            return Math.Max(cube.Size * 4.0, 1.0);
        }

        /// <summary>
        /// UV domain for the intersector: the face's own extent, grown to include each seed's UV
        /// position, then padded on each axis by max(5 percent, 100 x precision). For example, an
        /// extent of [0,10] x [0,2] is padded by 0.5 in u and 0.1 in v.
        /// </summary>
        private static BoundingRect IntersectionDomain(Face face, IEnumerable<GeoPoint> seedPoints, double precision)
        {
            BoundingRect result = face.Area.GetExtent();
            if (face?.Surface == null)
                return result;

            if (seedPoints != null)
            {
                // Each uv is shifted into the period of the extent built so far before it is
                // added, so seeds on periodic surfaces do not stretch the domain across a whole
                // period. Seeds that fail to project are skipped.
                foreach (GeoPoint wire in seedPoints)
                {
                    try
                    {
                        GeoPoint2D uv = face.Surface.PositionOf(wire);
                        SurfaceHelper.AdjustPeriodic(face.Surface, result, ref uv);
                        result.MinMax(uv);
                    }
                    catch
                    {
                    }
                }
            }

            double width = Math.Abs(result.Right - result.Left);
            double height = Math.Abs(result.Top - result.Bottom);
            double pad = Math.Max(width * 0.05, precision * 100.0);
            double vpad = Math.Max(height * 0.05, precision * 100.0);
            if (pad > 0.0 && vpad > 0.0)
            {
                result.Left -= pad;
                result.Right += pad;
                result.Bottom -= vpad;
                result.Top += vpad;
            }

            return result;
        }

        /// <summary>
        /// Clipping pipeline for one section curve. Boundary paves are found on the whole curve,
        /// the curve is split into intervals that lie inside both faces, and each interval is
        /// trimmed, repaired and tested. An interval becomes a candidate only if both pcurves are
        /// usable and the surface gap is at most max(100 x precision, 1e-6). Each candidate carries
        /// only its own interval's paves, remapped to the trimmed parameter, plus paves at its two
        /// ends.
        /// </summary>
        private static void AddClippedCandidates(Face firstFace, Face secondFace, ICurve curve3D,
            ICurve2D curveOnFirst, ICurve2D curveOnSecond, IEnumerable<GeoPoint> seedPoints,
            double precision, Action<string> trace, List<BRepSectionEdgeCandidate> candidates)
        {
            if (curve3D == null || curveOnFirst == null || curveOnSecond == null)
                return;

            if (trace != null)
                trace("section clip collect paves start faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name
                    + " curve=" + curve3D.GetType().Name + " pcurves=" + curveOnFirst.GetType().Name + "/" + curveOnSecond.GetType().Name);
            // The paves are gathered on the full curve, so that their section parameters can serve
            // as split points for the interval search.
            List<BRepSectionBoundaryPave> firstBoundaryPaves = CollectFaceBoundaryPaves(firstFace, curveOnFirst, curve3D, precision);
            List<BRepSectionBoundaryPave> secondBoundaryPaves = CollectFaceBoundaryPaves(secondFace, curveOnSecond, curve3D, precision);
            if (trace != null)
                trace("section clip collect paves done first=" + firstBoundaryPaves.Count + " second=" + secondBoundaryPaves.Count
                    + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            if (trace != null)
                trace("section clip intervals start faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            List<Interval> intervals = FindInsideIntervals(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond,
                seedPoints, firstBoundaryPaves, secondBoundaryPaves, precision, trace);
            if (trace != null)
                trace("section clip intervals done count=" + intervals.Count + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            // Optional fallback: when no interval passes the inside test, the span between each
            // face's outermost boundary paves is used instead, and the two spans are intersected.
            if (intervals.Count == 0 && UseThickIntersectionJoinPaveIntervals())
            {
                intervals = FindBoundaryPaveSpanIntervals(
                    firstBoundaryPaves, secondBoundaryPaves, curve3D, precision);
                if (intervals.Count > 0 && trace != null)
                    trace("section edge clipped by boundary paves outside face domains: firstPaves=" + firstBoundaryPaves.Count
                        + " secondPaves=" + secondBoundaryPaves.Count
                        + " intervals=" + intervals.Count
                        + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            }
            if (intervals.Count == 0)
            {
                if (trace != null)
                    trace("section edge clipped away: no intervals inside both face domains faces="
                        + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name
                        + " curve=" + curve3D.GetType().Name + " firstPaves=" + firstBoundaryPaves.Count
                        + " secondPaves=" + secondBoundaryPaves.Count);
                return;
            }
            // A closed section (a circle wholly inside both faces) is cut in halves, since a closed
            // result cannot become an edge.
            for (int n = intervals.Count - 1; n >= 0; --n)
            {
                // The loop runs backwards, so inserting the second half after index n never shifts
                // an interval that has not been visited yet. For example, [0, 1] on a full circle
                // becomes [0, 0.5] and [0.5, 1].
                Interval closed = intervals[n];
                // An interval counts as closed when its end points coincide within 100 x
                // precision; TrimmedSectionPCurveUsabilityReason would reject such a piece as
                // degenerate.
                if ((curve3D.PointAt(closed.From) | curve3D.PointAt(closed.To)) > precision * 100.0)
                    continue;
                intervals[n] = new Interval(closed.From, 0.5 * (closed.From + closed.To));
                intervals.Insert(n + 1, new Interval(0.5 * (closed.From + closed.To), closed.To));
            }

            for (int n = 0; n < intervals.Count; ++n)
            {
                Interval interval = intervals[n];
                // Intervals no wider than 1e-7 in parameter are too small to trim.
                if (interval.To - interval.From <= 1.0e-7)
                    continue;

                if (trace != null)
                    trace("section clip trim start interval=" + interval.From.ToString("R") + "-" + interval.To.ToString("R") + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                ICurve trimmed3D;
                ICurve2D trimmedOnFirst;
                ICurve2D trimmedOnSecond;
                // Trimming returns new curves; the full curve and its pcurves stay untouched for
                // the remaining intervals.
                if (!TryTrimSectionWithFacePCurves(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond,
                    interval.From, interval.To, precision, trace,
                    out trimmed3D, out trimmedOnFirst, out trimmedOnSecond))
                {
                    if (trace != null)
                        trace("section edge skipped: could not build same-parameter pcurve trim faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name
                              + " interval=" + interval.From.ToString("R") + "-" + interval.To.ToString("R")
                              + " curve=" + (curve3D?.GetType().Name ?? "null")
                              + " pcurves=" + (curveOnFirst?.GetType().Name ?? "null") + "/" + (curveOnSecond?.GetType().Name ?? "null"));
                    continue;
                }
                if (trace != null)
                    trace("section clip trim done interval=" + interval.From.ToString("R") + "-" + interval.To.ToString("R")
                        + " trimmed=" + (trimmed3D?.GetType().Name ?? "null") + " pcurves=" + (trimmedOnFirst?.GetType().Name ?? "null") + "/" + (trimmedOnSecond?.GetType().Name ?? "null") + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                if (trimmed3D == null || trimmed3D.Length <= precision)
                    continue;

                try { SurfaceHelper.AdjustPeriodic(firstFace.Surface, firstFace.Area.GetExtent(), trimmedOnFirst); } catch { }
                try { SurfaceHelper.AdjustPeriodic(secondFace.Surface, secondFace.Area.GetExtent(), trimmedOnSecond); } catch { }

                double gap = MaxSurfaceGap(firstFace, secondFace, trimmed3D, trimmedOnFirst, trimmedOnSecond);
                RebuildTrimmedSectionPCurvesIfBetter(firstFace, secondFace, trimmed3D, precision, trace,
                    ref trimmedOnFirst, ref trimmedOnSecond, ref gap);
                // Same tolerance as for the final acceptance below, so reprojection is attempted
                // only for pieces that would otherwise be rejected.
                double gapTol = Math.Max(precision * 100.0, 1.0e-6);
                // Reprojection runs only behind its environment switch, and it replaces the
                // pcurves only when it strictly lowers the gap.
                if (gap > gapTol && UseThickIntersectionJoinPaveIntervals())
                    TryReprojectSectionPCurves(firstFace, secondFace, trimmed3D, precision,
                        ref trimmedOnFirst, ref trimmedOnSecond, ref gap);
                string reasonFirst = TrimmedSectionPCurveUsabilityReason(firstFace, trimmed3D, trimmedOnFirst, precision);
                string reasonSecond = TrimmedSectionPCurveUsabilityReason(secondFace, trimmed3D, trimmedOnSecond, precision);
                if (reasonFirst != null || reasonSecond != null)
                {
                    if (trace != null)
                        trace("section edge rejected: unusable trimmed pcurve faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name
                              + " interval=" + interval.From.ToString("R") + "-" + interval.To.ToString("R")
                              + " first=" + (reasonFirst ?? "ok") + " second=" + (reasonSecond ?? "ok")
                              + " curve=" + (trimmed3D?.GetType().Name ?? "null") + " pcurves=" + (trimmedOnFirst?.GetType().Name ?? "null") + "/" + (trimmedOnSecond?.GetType().Name ?? "null"));
                    continue;
                }
                // This gap is checked after usability, so a piece with unusable pcurves is
                // reported as unusable even when its gap is also too large.
                if (gap > gapTol)
                {
                    if (trace != null)
                        trace("section edge rejected: pcurve surface gap=" + gap.ToString("R"));
                    continue;
                }

                bool forwardOnFirst = IsForwardOnFirstFace(firstFace, secondFace, trimmed3D, trimmedOnFirst, trimmedOnSecond);
                Edge edge = new Edge(null, trimmed3D);
                edge.SetVertices(new Vertex(trimmed3D.StartPoint), new Vertex(trimmed3D.EndPoint));
                edge.SetPrimary(firstFace, trimmedOnFirst, forwardOnFirst);
                edge.SetSecondary(secondFace, trimmedOnSecond, !forwardOnFirst);
                // Paves are narrowed to this interval and their section parameters are remapped to
                // the trimmed curve's own [0, 1] range before they are attached.
                List<BRepSectionBoundaryPave> firstBoundaryPavesForEdge = new List<BRepSectionBoundaryPave>(BoundaryPavesInInterval(
                    firstBoundaryPaves, interval, ParameterTolerance(curve3D, precision), trimmed3D, trimmedOnFirst, firstFace, precision));
                List<BRepSectionBoundaryPave> secondBoundaryPavesForEdge = new List<BRepSectionBoundaryPave>(BoundaryPavesInInterval(
                    secondBoundaryPaves, interval, ParameterTolerance(curve3D, precision), trimmed3D, trimmedOnSecond, secondFace, precision));
                // An edge end that sits on a face boundary gets a pave even if no crossing was
                // found there. AddBoundaryPave drops any that repeat a pave already in the list.
                AddEndpointBoundaryPave(firstBoundaryPavesForEdge, firstFace, trimmed3D, trimmedOnFirst, 0.0, precision);
                AddEndpointBoundaryPave(firstBoundaryPavesForEdge, firstFace, trimmed3D, trimmedOnFirst, 1.0, precision);
                AddEndpointBoundaryPave(secondBoundaryPavesForEdge, secondFace, trimmed3D, trimmedOnSecond, 0.0, precision);
                AddEndpointBoundaryPave(secondBoundaryPavesForEdge, secondFace, trimmed3D, trimmedOnSecond, 1.0, precision);
                candidates.Add(new BRepSectionEdgeCandidate(firstFace, secondFace, edge, gap,
                    firstBoundaryPavesForEdge,
                    secondBoundaryPavesForEdge));
            }
        }

        /// <summary>
        /// Replaces trimmed pcurves with fresh projections of the trimmed 3D curve when that helps.
        /// A usable dual-curve trio is kept as it is. Both faces must project successfully, or
        /// nothing changes. New pcurves are taken when the old ones were unusable, or when their
        /// gap is no worse than the old gap plus a tolerance; maxSurfaceGap is updated with them.
        /// </summary>
        private static void RebuildTrimmedSectionPCurvesIfBetter(Face firstFace, Face secondFace,
            ICurve trimmed3D, double precision, Action<string> trace,
            ref ICurve2D curveOnFirst, ref ICurve2D curveOnSecond, ref double maxSurfaceGap)
        {
            if (trimmed3D == null)
                return;

            bool oldUsable = IsUsableTrimmedSectionPCurve(firstFace, trimmed3D, curveOnFirst, precision)
                && IsUsableTrimmedSectionPCurve(secondFace, trimmed3D, curveOnSecond, precision);
            if (oldUsable && IsDualSectionWithFacePCurves(trimmed3D, curveOnFirst, curveOnSecond))
                return;

            ICurve2D rebuiltFirst;
            ICurve2D rebuiltSecond;
            if (!TryProjectTrimmedSectionPCurve(firstFace, trimmed3D, precision, out rebuiltFirst) ||
                !TryProjectTrimmedSectionPCurve(secondFace, trimmed3D, precision, out rebuiltSecond))
            {
                return;
            }

            double rebuiltGap = MaxSurfaceGap(firstFace, secondFace, trimmed3D, rebuiltFirst, rebuiltSecond);
            // For example, precision 1e-6 and a face-pair size of 1000 give max(1e-4, 1e-4) =
            // 1e-4.
            double tol = Math.Max(precision * 100.0, FacePairSize(firstFace, secondFace) * 1.0e-7);
            if (!oldUsable || rebuiltGap <= maxSurfaceGap + tol)
            {
                curveOnFirst = rebuiltFirst;
                curveOnSecond = rebuiltSecond;
                maxSurfaceGap = rebuiltGap;
                if (trace != null)
                    trace("section pcurves rebuilt from trimmed 3d faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name
                        + " usableBefore=" + oldUsable + " gap=" + rebuiltGap.ToString("R"));
            }
        }

        /// <summary>
        /// Trims a section curve to the normalized range [from, to] in three stages. First, a dual
        /// curve with dual pcurves is cloned and trimmed, and kept only if both pcurves are usable.
        /// Second, a new dual curve is rebuilt from the trimmed pcurves. Third, behind a switch,
        /// the 3D curve is trimmed and the pcurves are cut at its projected ends. All outputs are
        /// null on failure.
        /// </summary>
        private static bool TryTrimSectionWithFacePCurves(Face firstFace, Face secondFace, ICurve curve3D,
            ICurve2D curveOnFirst, ICurve2D curveOnSecond, double from, double to, double precision,
            Action<string> trace, out ICurve trimmed3D, out ICurve2D trimmedOnFirst, out ICurve2D trimmedOnSecond)
        {
            trimmed3D = null;
            trimmedOnFirst = null;
            trimmedOnSecond = null;

            try
            {
                InterpolatedDualSurfaceCurve dual = curve3D as InterpolatedDualSurfaceCurve;
                InterpolatedDualSurfaceCurve.ProjectedCurve projectedFirst = curveOnFirst as InterpolatedDualSurfaceCurve.ProjectedCurve;
                InterpolatedDualSurfaceCurve.ProjectedCurve projectedSecond = curveOnSecond as InterpolatedDualSurfaceCurve.ProjectedCurve;
                if (dual != null && projectedFirst != null && projectedSecond != null)
                {
                    InterpolatedDualSurfaceCurve dualTrimmed = dual.CloneTrimmed(from, to, projectedFirst, projectedSecond,
                        out trimmedOnFirst, out trimmedOnSecond);
                    if (dualTrimmed != null && trimmedOnFirst != null && trimmedOnSecond != null
                        && IsUsableTrimmedSectionPCurve(firstFace, dualTrimmed, trimmedOnFirst, precision)
                        && IsUsableTrimmedSectionPCurve(secondFace, dualTrimmed, trimmedOnSecond, precision))
                    {
                        trimmed3D = dualTrimmed;
                        return true;
                    }
                    if (trace != null)
                        trace("section dual clone trim rejected: " + (TrimmedSectionPCurveUsabilityReason(firstFace, dualTrimmed, trimmedOnFirst, precision) ?? "first ok")
                            + " / " + (TrimmedSectionPCurveUsabilityReason(secondFace, dualTrimmed, trimmedOnSecond, precision) ?? "second ok"));
                    // CloneTrimmed may have filled the out values before being rejected, so they
                    // are cleared before the next stage tries to fill them.
                    trimmed3D = null;
                    trimmedOnFirst = null;
                    trimmedOnSecond = null;
                }

                InterpolatedDualSurfaceCurve rebuiltDual;
                if (TryBuildTrimmedSectionFromPCurves(firstFace, secondFace, curveOnFirst, curveOnSecond,
                    from, to, precision, trace, out rebuiltDual, out trimmedOnFirst, out trimmedOnSecond))
                {
                    trimmed3D = rebuiltDual;
                    return true;
                }

                if (!UseLegacySection3DTrimFallback())
                    return false;

                return TryTrimSectionWithProjected3DFallback(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond,
                    from, to, out trimmed3D, out trimmedOnFirst, out trimmedOnSecond);
            }
            catch (Exception e)
            {
                if (trace != null)
                    trace("section trim failed with exception: " + e.GetType().Name + ": " + e.Message
                          + " faces=" + (firstFace?.Surface?.GetType().Name ?? "null") + "/" + (secondFace?.Surface?.GetType().Name ?? "null")
                          + " curve=" + (curve3D?.GetType().Name ?? "null")
                          + " pcurves=" + (curveOnFirst?.GetType().Name ?? "null") + "/" + (curveOnSecond?.GetType().Name ?? "null")
                          + " interval=" + from.ToString("R") + "-" + to.ToString("R"));
                trimmed3D = null;
                trimmedOnFirst = null;
                trimmedOnSecond = null;
                return false;
            }
        }

        /// <summary>
        /// Rebuilds a trimmed section from the pcurves alone. The first pcurve is trimmed to [from,
        /// to], and up to four versions of the second are paired with it: cut by matched surface
        /// end points, trimmed directly, trimmed and reversed, and a pair anchored on the second
        /// instead. Each pair is sampled, and the pair with the smallest surface gap within
        /// tolerance gives the points for a new dual-surface curve.
        /// </summary>
        private static bool TryBuildTrimmedSectionFromPCurves(Face firstFace, Face secondFace,
            ICurve2D curveOnFirst, ICurve2D curveOnSecond, double from, double to, double precision,
            Action<string> trace, out InterpolatedDualSurfaceCurve rebuiltDual,
            out ICurve2D rebuiltOnFirst, out ICurve2D rebuiltOnSecond)
        {
            rebuiltDual = null;
            rebuiltOnFirst = null;
            rebuiltOnSecond = null;

            if (firstFace?.Surface == null || secondFace?.Surface == null || curveOnFirst == null || curveOnSecond == null)
                return false;
            if (!IsFiniteParameter(from) || !IsFiniteParameter(to))
                return false;

            double span = Math.Abs(to - from);
            if (span <= 1e-12)
                return false;

            ICurve2D trimmedFirst;
            if (!TryTrimPCurveNormalized(curveOnFirst, from, to, false, out trimmedFirst))
            {
                if (trace != null)
                    trace("section pcurve first trim failed: curve=" + (curveOnFirst?.GetType().Name ?? "null")
                          + " interval=" + from.ToString("R") + "-" + to.ToString("R")
                          + " span=" + SafePCurveSpan(curveOnFirst, from, to).ToString("R")
                          + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                return false;
            }

            // The allowed gap is at least 1000 x precision, 1000 x eps, and 1e-7 of the face-pair
            // size.
            double tol = Math.Max(
                Math.Max(precision * 1000.0, Precision.eps * 1000.0),
                FacePairSize(firstFace, secondFace) * 1.0e-7);

            List<PCurvePairCandidate> pairCandidates = new List<PCurvePairCandidate>();
            ICurve2D firstSurfaceAdjusted;
            // The second pcurve is cut at the parameters where its surface comes closest to the 3D
            // end points of the trimmed first pcurve. This copes with a second pcurve that has a
            // different parameterization from the first.
            if (TryTrimCounterpartPCurveBySurfaceEndpoints(firstFace, trimmedFirst, secondFace, curveOnSecond,
                from, to, precision, out firstSurfaceAdjusted))
            {
                pairCandidates.Add(new PCurvePairCandidate(trimmedFirst, firstSurfaceAdjusted));
            }

            ICurve2D normalizedSecondDirect;
            if (TryTrimPCurveNormalized(curveOnSecond, from, to, false, out normalizedSecondDirect))
                pairCandidates.Add(new PCurvePairCandidate(trimmedFirst, normalizedSecondDirect));

            ICurve2D normalizedSecondReversed;
            // The reversed version covers a second pcurve that runs opposite to the first.
            if (TryTrimPCurveNormalized(curveOnSecond, from, to, true, out normalizedSecondReversed))
                pairCandidates.Add(new PCurvePairCandidate(trimmedFirst, normalizedSecondReversed));

            ICurve2D normalizedSecond;
            ICurve2D firstSurfaceAdjustedReversed;
            // The mirrored pairing keeps the second pcurve's direct trim and re-cuts the first to
            // match its end points.
            if (TryTrimPCurveNormalized(curveOnSecond, from, to, false, out normalizedSecond)
                && TryTrimCounterpartPCurveBySurfaceEndpoints(secondFace, normalizedSecond, firstFace, curveOnFirst,
                    from, to, precision, out firstSurfaceAdjustedReversed))
            {
                pairCandidates.Add(new PCurvePairCandidate(firstSurfaceAdjustedReversed, normalizedSecond));
            }

            // Only traced: the loop below then finds nothing, and the method returns false after
            // its own trace.
            if (pairCandidates.Count == 0)
            {
                if (trace != null)
                    trace("section pcurve pair has no candidates: firstSpan=" + SafePCurveSpan(curveOnFirst, from, to).ToString("R")
                          + " secondSpan=" + SafePCurveSpan(curveOnSecond, from, to).ToString("R")
                          + " interval=" + from.ToString("R") + "-" + to.ToString("R")
                          + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            }

            List<GeoPoint> points = null;
            List<GeoPoint2D> uvOnFirst = null;
            List<GeoPoint2D> uvOnSecond = null;
            double bestGap = double.PositiveInfinity;
            double closestGap = double.PositiveInfinity;
            int evaluated = 0;
            for (int i = 0; i < pairCandidates.Count; ++i)
            {
                PCurvePairCandidate candidate = pairCandidates[i];
                if (candidate.First == null || candidate.Second == null)
                    continue;

                List<GeoPoint> candidatePoints;
                List<GeoPoint2D> candidateUvOnFirst;
                List<GeoPoint2D> candidateUvOnSecond;
                double gap;
                // An unlimited allowed gap makes every pair fully evaluated; the tolerance is
                // applied afterwards, so the closest rejected gap can be reported.
                if (!TryEvaluateSectionPCurvePair(firstFace, candidate.First, secondFace, candidate.Second,
                    Double.PositiveInfinity,
                    out candidatePoints, out candidateUvOnFirst, out candidateUvOnSecond, out gap))
                {
                    continue;
                }

                ++evaluated;
                // closestGap records the best rejected value, for the trace only.
                if (gap > tol)
                {
                    if (gap < closestGap)
                        closestGap = gap;
                    continue;
                }
                // A later pair must beat the current best by more than eps, so on ties the earlier
                // pairing in the list wins.
                if (gap + Precision.eps < bestGap)
                {
                    bestGap = gap;
                    points = candidatePoints;
                    uvOnFirst = candidateUvOnFirst;
                    uvOnSecond = candidateUvOnSecond;
                }
            }

            if (points == null || uvOnFirst == null || uvOnSecond == null)
            {
                if (trace != null)
                    trace("section pcurve pair rejected: candidates=" + pairCandidates.Count
                          + " evaluated=" + evaluated
                          + " bestGap=" + closestGap.ToString("R")
                          + " allowed=" + tol.ToString("R")
                          + " interval=" + from.ToString("R") + "-" + to.ToString("R")
                          + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                return false;
            }

            // The rebuilt curve uses the full face extents as its domains and the sampled uvs as
            // its anchors.
            rebuiltDual = new InterpolatedDualSurfaceCurve(firstFace.Surface,
                firstFace.Area.GetExtent(), secondFace.Surface, secondFace.Area.GetExtent(),
                points, uvOnFirst, uvOnSecond, false);
            rebuiltOnFirst = new InterpolatedDualSurfaceCurve.ProjectedCurve(rebuiltDual, true);
            rebuiltOnSecond = new InterpolatedDualSurfaceCurve.ProjectedCurve(rebuiltDual, false);

            string reasonFirst = TrimmedSectionPCurveUsabilityReason(firstFace, rebuiltDual, rebuiltOnFirst, precision);
            string reasonSecond = TrimmedSectionPCurveUsabilityReason(secondFace, rebuiltDual, rebuiltOnSecond, precision);
            if (reasonFirst != null || reasonSecond != null)
            {
                if (trace != null)
                    trace("section rebuilt pcurve rejected: first=" + (reasonFirst ?? "ok") + " second=" + (reasonSecond ?? "ok")
                          + " bestGap=" + bestGap.ToString("R") + " allowed=" + tol.ToString("R")
                          + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Cuts the target pcurve where its surface points lie nearest the anchor pcurve's surface
        /// end points. The search prefers parameters near the normalized from and to, and both end
        /// points must match within max(1000 x precision, 1000 x eps, 1e-6 x face-pair size).
        /// </summary>
        private static bool TryTrimCounterpartPCurveBySurfaceEndpoints(Face anchorFace, ICurve2D anchorTrimmed,
            Face targetFace, ICurve2D targetSource, double preferredFrom, double preferredTo, double precision,
            out ICurve2D targetTrimmed)
        {
            targetTrimmed = null;
            if (anchorFace?.Surface == null || targetFace?.Surface == null || anchorTrimmed == null || targetSource == null)
                return false;

            try
            {
                GeoPoint start = anchorFace.Surface.PointAt(anchorTrimmed.StartPoint);
                GeoPoint end = anchorFace.Surface.PointAt(anchorTrimmed.EndPoint);
                double startParameter;
                double startDistance;
                if (!TrySurfaceClosestParameterOnPCurve(targetFace, targetSource, start, preferredFrom,
                    out startParameter, out startDistance))
                    return false;
                double endParameter;
                double endDistance;
                if (!TrySurfaceClosestParameterOnPCurve(targetFace, targetSource, end, preferredTo,
                    out endParameter, out endDistance))
                    return false;

                double tol = Math.Max(Math.Max(precision * 1000.0, Precision.eps * 1000.0),
                    FacePairSize(anchorFace, targetFace) * 1.0e-6);
                if (Math.Max(startDistance, endDistance) > tol)
                    return false;

                // If the match for the start lies after the match for the end, the result is
                // reversed, so it runs in the anchor's direction.
                return TryTrimPCurveByOrientedParameters(targetSource, startParameter, endParameter, out targetTrimmed);
            }
            catch
            {
                targetTrimmed = null;
                return false;
            }
        }

        /// <summary>
        /// Trims to two parameters given in travel order. Projected dual pcurves are sampled into a
        /// polyline first; other curves use Trim on the ordered range and then Reverse when start
        /// &gt; end. Sampling from start to end already keeps that order, so it passes no reverse
        /// flag. On an exception it falls back to sampling.
        /// </summary>
        private static bool TryTrimPCurveByOrientedParameters(ICurve2D source, double startParameter, double endParameter,
            out ICurve2D trimmed)
        {
            trimmed = null;
            if (source == null)
                return false;
            if (!IsFiniteParameter(startParameter) || !IsFiniteParameter(endParameter))
                return false;

            startParameter = Clamp01(startParameter);
            endParameter = Clamp01(endParameter);
            if (Math.Abs(endParameter - startParameter) <= 1e-12)
                return false;

            try
            {
                bool reverse = startParameter > endParameter;
                if (source is InterpolatedDualSurfaceCurve.ProjectedCurve && TrySampleTrimmedPCurve(source,
                    startParameter, endParameter, false, out trimmed))
                    return true;

                trimmed = source.Trim(Math.Min(startParameter, endParameter), Math.Max(startParameter, endParameter));
                if (trimmed == null)
                    return false;
                if (reverse)
                    trimmed.Reverse();
                return true;
            }
            catch
            {
                return TrySampleTrimmedPCurve(source, startParameter, endParameter, false, out trimmed);
            }
        }

        /// <summary>
        /// Trims to the normalized [from, to] and optionally reverses. Projected dual pcurves are
        /// always sampled into a polyline first; other curves use Trim, and fall back to sampling
        /// if Trim throws.
        /// </summary>
        private static bool TryTrimPCurveNormalized(ICurve2D source, double from, double to, bool reverse,
            out ICurve2D trimmed)
        {
            trimmed = null;
            if (source == null)
                return false;

            try
            {
                double a = Clamp01(from);
                double b = Clamp01(to);
                if (Math.Abs(b - a) <= 1e-12)
                    return false;

                if (source is InterpolatedDualSurfaceCurve.ProjectedCurve &&
                    TrySampleTrimmedPCurve(source, a, b, reverse, out trimmed))
                {
                    return true;
                }

                trimmed = source.Trim(a, b);
                if (trimmed == null)
                    return false;

                if (reverse)
                    trimmed.Reverse();

                return true;
            }
            catch
            {
                double a = Clamp01(from);
                double b = Clamp01(to);
                return TrySampleTrimmedPCurve(source, a, b, reverse, out trimmed);
            }
        }

        /// <summary>
        /// Approximates a pcurve segment by a polyline through 33 points, evenly spaced in
        /// parameter from start to end; the end points are exact samples of the source.
        /// </summary>
        private static bool TrySampleTrimmedPCurve(ICurve2D source, double start, double end, bool reverse, out ICurve2D trimmed)
        {
            trimmed = null;
            if (source == null)
                return false;

            try
            {
                GeoPoint2D[] points = new GeoPoint2D[33];
                for (int i = 0; i < points.Length; ++i)
                {
                    double u = (double)i / (double)(points.Length - 1);
                    double p = start + u * (end - start);
                    points[i] = source.PointAt(Clamp01(p));
                }

                Polyline2D polyline = Polyline2D.MakePolyline2D(points);
                if (polyline == null)
                    return false;

                trimmed = polyline;
                if (reverse)
                    trimmed.Reverse();
                return true;
            }
            catch
            {
                trimmed = null;
                return false;
            }
        }

        /// <summary>
        /// Trace-only size measure: the larger uv distance of start-to-mid and mid-to-end. It
        /// returns infinity when the curve is null or cannot be evaluated.
        /// </summary>
        private static double SafePCurveSpan(ICurve2D curve, double from, double to)
        {
            if (curve == null)
                return Double.PositiveInfinity;

            try
            {
                double a = Clamp01(from);
                double b = Clamp01(to);
                GeoPoint2D p0 = curve.PointAt(a);
                GeoPoint2D pm = curve.PointAt((a + b) * 0.5);
                GeoPoint2D p1 = curve.PointAt(b);
                return Math.Max(p0 | pm, pm | p1);
            }
            catch
            {
                return Double.PositiveInfinity;
            }
        }

        /// <summary>
        /// Samples a pcurve pair at nine parameters (step 0.125). Each point on the first surface
        /// is matched to the closest point reachable on the second pcurve, and the worst match
        /// distance is returned as maxGap. A sample whose gap exceeds allowedGap stops the
        /// evaluation. Fails on any evaluation error, when fewer than two distinct points remain,
        /// or when the first and last points coincide.
        /// </summary>
        private static bool TryEvaluateSectionPCurvePair(Face firstFace, ICurve2D firstCurve, Face secondFace,
            ICurve2D secondCurve, double allowedGap, out List<GeoPoint> points, out List<GeoPoint2D> firstUvs,
            out List<GeoPoint2D> secondUvs, out double maxGap)
        {
            points = null;
            firstUvs = null;
            secondUvs = null;
            maxGap = Double.PositiveInfinity;

            if (firstFace?.Surface == null || secondFace?.Surface == null || firstCurve == null || secondCurve == null)
                return false;

            try
            {
                const int sampleCount = 9;
                points = new List<GeoPoint>(sampleCount);
                firstUvs = new List<GeoPoint2D>(sampleCount);
                secondUvs = new List<GeoPoint2D>(sampleCount);
                maxGap = 0.0;
                GeoPoint previous = GeoPoint.Origin;
                bool hasPrevious = false;
                // Points closer than this to the previously kept point are dropped as repeats.
                double keepTol = Math.Max(Precision.eps * 100.0, FacePairSize(firstFace, secondFace) * 1.0e-10);

                for (int i = 0; i < sampleCount; ++i)
                {
                    double t = (double)i / (double)(sampleCount - 1);
                    GeoPoint2D firstUv = firstCurve.PointAt(t);
                    GeoPoint firstPoint = firstFace.Surface.PointAt(firstUv);
                    double secondParameter;
                    double secondGap;
                    // The same normalized t is passed as the preferred parameter on the second
                    // pcurve, which helps when both share a parameterization.
                    if (!TrySurfaceClosestParameterOnPCurve(secondFace, secondCurve, firstPoint, t, out secondParameter, out secondGap))
                        return false;

                    GeoPoint2D secondUv = secondCurve.PointAt(secondParameter);
                    GeoPoint secondPoint = secondFace.Surface.PointAt(secondUv);
                    if (secondGap > maxGap)
                        maxGap = secondGap;
                    if (secondGap > allowedGap)
                        return false;

                    // Both surface points are combined into the single point stored for the fitted
                    // curve, and each keeps its own uv.
                    GeoPoint averagePoint = new GeoPoint(firstPoint, secondPoint);
                    // The last sample is always kept, so the fitted points reach the far end even
                    // when it lies close to the previous point.
                    if (!hasPrevious || (averagePoint | previous) > keepTol || i == sampleCount - 1)
                    {
                        points.Add(averagePoint);
                        firstUvs.Add(firstUv);
                        secondUvs.Add(secondUv);
                        previous = averagePoint;
                        hasPrevious = true;
                    }
                }

                // A pair whose first and last points coincide would describe a closed or
                // degenerate curve and is refused.
                if (points.Count < 2 || (points[0] | points[points.Count - 1]) <= keepTol)
                    return false;
                return true;
            }
            catch
            {
                points = null;
                firstUvs = null;
                secondUvs = null;
                maxGap = Double.PositiveInfinity;
                return false;
            }
        }

        /// <summary>
        /// Finds the pcurve parameter whose surface point is nearest to target. It samples 65
        /// evenly spaced parameters, then tries the preferred parameter, then runs 20
        /// ternary-search steps in a window of plus or minus 1/64 around the best. Each step keeps
        /// two thirds of the window, so the final window is about 9.4e-6 wide.
        /// </summary>
        private static bool TrySurfaceClosestParameterOnPCurve(Face face, ICurve2D curve, GeoPoint target,
            double preferred, out double parameter, out double distance)
        {
            parameter = Double.NaN;
            distance = Double.PositiveInfinity;
            if (face?.Surface == null || curve == null)
                return false;

            // Points that fail to evaluate return infinity and never replace the best; the method
            // fails when every sample failed.
            for (int i = 0; i <= 64; ++i)
            {
                double u = (double)i / 64.0;
                double candidateDistance = SurfacePCurveDistanceAt(face, curve, target, u);
                if (candidateDistance < distance)
                {
                    distance = candidateDistance;
                    parameter = u;
                }
            }

            if (IsFiniteParameter(preferred))
            {
                double preferredParameter = Clamp01(preferred);
                double preferredDistance = SurfacePCurveDistanceAt(face, curve, target, preferredParameter);
                if (preferredDistance < distance)
                {
                    distance = preferredDistance;
                    parameter = preferredParameter;
                }
            }

            if (!IsFiniteParameter(parameter))
                return false;

            double a = Math.Max(0.0, parameter - 1.0 / 64.0);
            double b = Math.Min(1.0, parameter + 1.0 / 64.0);
            for (int i = 0; i < 20; ++i)
            {
                double m1 = a + (b - a) / 3.0;
                double m2 = b - (b - a) / 3.0;
                double f1 = SurfacePCurveDistanceAt(face, curve, target, m1);
                double f2 = SurfacePCurveDistanceAt(face, curve, target, m2);
                if (f1 < f2)
                {
                    b = m2;
                    if (f1 < distance)
                    {
                        distance = f1;
                        parameter = m1;
                    }
                }
                else
                {
                    a = m1;
                    if (f2 < distance)
                    {
                        distance = f2;
                        parameter = m2;
                    }
                }
            }

            parameter = Clamp01(parameter);
            return IsFiniteParameter(distance);
        }

        /// <summary>
        /// Distance from target to the surface point of the pcurve at a clamped parameter, or
        /// infinity when either evaluation throws.
        /// </summary>
        private static double SurfacePCurveDistanceAt(Face face, ICurve2D curve, GeoPoint target, double parameter)
        {
            try
            {
                GeoPoint2D uv = curve.PointAt(Clamp01(parameter));
                GeoPoint point = face.Surface.PointAt(uv);
                return point | target;
            }
            catch
            {
                return Double.PositiveInfinity;
            }
        }

        /// <summary>
        /// Fallback used only behind its switch: the 3D curve is cloned and trimmed, and each
        /// pcurve is cut at the parameters of the trimmed curve's projected end points. When a
        /// projection cannot be located, the normalized from and to are used instead.
        /// </summary>
        private static bool TryTrimSectionWithProjected3DFallback(Face firstFace, Face secondFace, ICurve curve3D,
            ICurve2D curveOnFirst, ICurve2D curveOnSecond, double from, double to,
            out ICurve trimmed3D, out ICurve2D trimmedOnFirst, out ICurve2D trimmedOnSecond)
        {
            trimmed3D = null;
            trimmedOnFirst = null;
            trimmedOnSecond = null;

            try
            {
                trimmed3D = curve3D.Clone() as ICurve;
                trimmed3D.Trim(from, to);
                if (trimmed3D == null)
                    return false;

                GeoPoint start = trimmed3D.StartPoint;
                GeoPoint end = trimmed3D.EndPoint;
                double firstFrom = Curve2DPositionOf(curveOnFirst, ProjectPoint(firstFace, start), from);
                double firstTo = Curve2DPositionOf(curveOnFirst, ProjectPoint(firstFace, end), to);
                double secondFrom = Curve2DPositionOf(curveOnSecond, ProjectPoint(secondFace, start), from);
                double secondTo = Curve2DPositionOf(curveOnSecond, ProjectPoint(secondFace, end), to);
                trimmedOnFirst = curveOnFirst.Trim(firstFrom, firstTo);
                trimmedOnSecond = curveOnSecond.Trim(secondFrom, secondTo);
                return trimmedOnFirst != null && trimmedOnSecond != null;
            }
            catch
            {
                trimmed3D = null;
                trimmedOnFirst = null;
                trimmedOnSecond = null;
                return false;
            }
        }

        private static bool UseLegacySection3DTrimFallback()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_SECTION_LEGACY_3D_TRIM");
                return value == "1" || String.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// True when the 3D curve and both pcurves are the dual curve and its projected views, the
        /// combination that CloneTrimmed and the usable-as-is shortcut rely on.
        /// </summary>
        private static bool IsDualSectionWithFacePCurves(ICurve curve3D, ICurve2D curveOnFirst, ICurve2D curveOnSecond)
        {
            return curve3D is InterpolatedDualSurfaceCurve &&
                   curveOnFirst is InterpolatedDualSurfaceCurve.ProjectedCurve &&
                   curveOnSecond is InterpolatedDualSurfaceCurve.ProjectedCurve;
        }

        /// <summary>
        /// Projects a trimmed 3D curve onto one face. When the surface returns no projection, a
        /// standalone ProjectedCurve (not the dual curve's nested view) is built. The result is
        /// shifted into the face's period and returned only if it passes the usability check.
        /// </summary>
        private static bool TryProjectTrimmedSectionPCurve(Face face, ICurve trimmed3D, double precision, out ICurve2D projected)
        {
            projected = null;
            if (face?.Surface == null || trimmed3D == null)
                return false;

            try
            {
                ICurve2D candidate = face.Surface.GetProjectedCurve(trimmed3D, precision);
                PreferSameParameterProjectedPCurve(face, trimmed3D, precision, ref candidate);
                if (candidate == null)
                    candidate = new ProjectedCurve(trimmed3D, face.Surface, true, face.Area.GetExtent(), precision);

                try { SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), candidate); } catch { }
                if (!IsUsableTrimmedSectionPCurve(face, trimmed3D, candidate, precision))
                    return false;
                projected = candidate;
                return true;
            }
            catch
            {
                return false;
            }
        }

        private static bool IsUsableTrimmedSectionPCurve(Face face, ICurve curve3D, ICurve2D curve2D, double precision)
        {
            return TrimmedSectionPCurveUsabilityReason(face, curve3D, curve2D, precision) == null;
        }

        /// <summary>
        /// Returns null when a pcurve is usable with its 3D curve on this face, otherwise a short
        /// reason. The tests are: the 3D length exceeds the tolerance, both pcurve ends map onto
        /// the 3D ends, the ends are distinct, and seven samples agree at equal parameters. The
        /// tolerance is max(100 x precision, 1e-7 x face size); for example, precision 1e-6 and
        /// face size 500 give 1e-4.
        /// </summary>
        private static string TrimmedSectionPCurveUsabilityReason(Face face, ICurve curve3D, ICurve2D curve2D, double precision)
        {
            if (face?.Surface == null)
                return "missing face surface";
            if (curve3D == null)
                return "missing 3d curve";
            if (curve2D == null)
                return "missing pcurve";

            double tol = Math.Max(precision * 100.0, FaceSize(face) * 1.0e-7);
            try
            {
                if (curve3D.Length <= tol)
                    return "3d length=" + curve3D.Length.ToString("R") + "<=tol=" + tol.ToString("R");

                GeoPoint s = face.Surface.PointAt(curve2D.StartPoint);
                GeoPoint e = face.Surface.PointAt(curve2D.EndPoint);
                double startGap = s | curve3D.StartPoint;
                double endGap = e | curve3D.EndPoint;
                if (startGap > tol)
                    return "startGap=" + startGap.ToString("R") + ">tol=" + tol.ToString("R");
                if (endGap > tol)
                    return "endGap=" + endGap.ToString("R") + ">tol=" + tol.ToString("R");

                double surfaceSpan = s | e;
                // Closed or collapsed pcurves fail here. That is why AddClippedCandidates splits
                // closed intervals in half before trimming.
                if (surfaceSpan <= tol)
                    return "surface endpoints degenerate=" + surfaceSpan.ToString("R") + "<=tol=" + tol.ToString("R");

                // Same-parameter test: the 3D point at p must match the surface point of the
                // pcurve at that same p, so a correct pcurve with a different parameterization
                // still fails.
                double[] checks = new double[] { 0.0, 0.125, 0.25, 0.5, 0.75, 0.875, 1.0 };
                for (int i = 0; i < checks.Length; ++i)
                {
                    double p = checks[i];
                    GeoPoint surfacePoint = face.Surface.PointAt(curve2D.PointAt(p));
                    GeoPoint curvePoint = curve3D.PointAt(p);
                    double curveGap = curvePoint | surfacePoint;
                    if (curveGap > tol)
                        return "curveDistance t=" + p.ToString("R") + " gap=" + curveGap.ToString("R") + ">tol=" + tol.ToString("R");
                    // Offset surfaces are excluded from the distance-to-surface test, as in
                    // MaxSurfaceGap and FilterSectionSeedPoints' callers; only the pcurve-based
                    // gap applies to them.
                    if (!(face.Surface is OffsetSurface))
                    {
                        double surfaceGap = face.Surface.GetDistance(curvePoint);
                        if (surfaceGap > tol)
                            return "surfaceDistance t=" + p.ToString("R") + " gap=" + surfaceGap.ToString("R") + ">tol=" + tol.ToString("R");
                    }
                }
                return null;
            }
            catch (Exception e)
            {
                // An exception becomes a reason, so callers simply treat the pcurve as unusable.
                return e.GetType().Name + ": " + e.Message;
            }
        }

        /// <summary>
        /// Replaces both pcurves with fresh projections of the trimmed curve only when the
        /// resulting gap is strictly smaller; any failure leaves the inputs untouched.
        /// </summary>
        private static bool TryReprojectSectionPCurves(Face firstFace, Face secondFace, ICurve trimmed3D, double precision,
            ref ICurve2D curveOnFirst, ref ICurve2D curveOnSecond, ref double maxSurfaceGap)
        {
            try
            {
                ICurve2D projectedFirst = firstFace.Surface.GetProjectedCurve(trimmed3D, precision);
                ICurve2D projectedSecond = secondFace.Surface.GetProjectedCurve(trimmed3D, precision);
                PreferSameParameterProjectedPCurve(firstFace, trimmed3D, precision, ref projectedFirst);
                PreferSameParameterProjectedPCurve(secondFace, trimmed3D, precision, ref projectedSecond);
                if (projectedFirst == null || projectedSecond == null)
                    return false;

                try { SurfaceHelper.AdjustPeriodic(firstFace.Surface, firstFace.Area.GetExtent(), projectedFirst); } catch { }
                try { SurfaceHelper.AdjustPeriodic(secondFace.Surface, secondFace.Area.GetExtent(), projectedSecond); } catch { }
                double projectedGap = MaxSurfaceGap(firstFace, secondFace, trimmed3D, projectedFirst, projectedSecond);
                if (projectedGap >= maxSurfaceGap)
                    return false;

                curveOnFirst = projectedFirst;
                curveOnSecond = projectedSecond;
                maxSurfaceGap = projectedGap;
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Keeps the given pcurve when it already matches the 3D curve at equal parameters within
        /// max(100 x precision, 1e-7 x face size). Otherwise it builds a standalone ProjectedCurve
        /// and takes it if the original was null or the rebuilt gap is smaller by more than eps.
        /// </summary>
        private static void PreferSameParameterProjectedPCurve(Face face, ICurve curve3D, double precision, ref ICurve2D curve2D)
        {
            if (face?.Surface == null || curve3D == null)
                return;

            double currentGap = SameParameterSurfaceGap(face, curve3D, curve2D);
            double tol = Math.Max(precision * 100.0, FaceSize(face) * 1.0e-7);
            if (curve2D != null && currentGap <= tol)
                return;

            try
            {
                ICurve2D rebuilt = new ProjectedCurve(curve3D, face.Surface, true, face.Area.GetExtent(), precision);
                try { SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), rebuilt); } catch { }
                double rebuiltGap = SameParameterSurfaceGap(face, curve3D, rebuilt);
                if (curve2D == null || rebuiltGap + Precision.eps < currentGap)
                    curve2D = rebuilt;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Worst mismatch over seven parameters. At each one it takes the larger of the
        /// 3D-to-pcurve distance at equal parameter and the 3D point's distance from the surface.
        /// Any failure returns MaxValue, so a failing pcurve never compares as better.
        /// </summary>
        private static double SameParameterSurfaceGap(Face face, ICurve curve3D, ICurve2D curve2D)
        {
            if (face?.Surface == null || curve3D == null || curve2D == null)
                return Double.MaxValue;

            double max = 0.0;
            double[] checks = new double[] { 0.0, 0.125, 0.25, 0.5, 0.75, 0.875, 1.0 };
            for (int i = 0; i < checks.Length; ++i)
            {
                try
                {
                    GeoPoint p3 = curve3D.PointAt(checks[i]);
                    GeoPoint2D uv = curve2D.PointAt(checks[i]);
                    GeoPoint pSurface = face.Surface.PointAt(uv);
                    double gap = p3 | pSurface;
                    gap = Math.Max(gap, face.Surface.GetDistance(p3));
                    if (gap > max)
                        max = gap;
                }
                catch
                {
                    return Double.MaxValue;
                }
            }

            return max;
        }

        /// <summary>
        /// Size of the face's bounding cube, at least 1, or 1 when the extent is empty or cannot be
        /// read; tolerances scaled by it never become zero.
        /// </summary>
        private static double FaceSize(Face face)
        {
            try
            {
                BoundingCube extent = face.GetExtent(0.0);
                if (!extent.IsEmpty)
                    return Math.Max(extent.Size, 1.0);
            }
            catch
            {
            }
            return 1.0;
        }

        private static bool UseThickIntersectionJoinPaveIntervals()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_THICK_INTERSECTION_JOIN");
                return value == "1" || String.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Fallback clip range: the overlap of each face's outermost pave span. For example, first
        /// paves spanning [0.1, 0.8] and second paves spanning [0.3, 0.9] give [0.3, 0.8]. It
        /// returns nothing when either side has fewer than two valid paves or the overlap is too
        /// narrow.
        /// </summary>
        private static List<Interval> FindBoundaryPaveSpanIntervals(IReadOnlyList<BRepSectionBoundaryPave> firstPaves,
            IReadOnlyList<BRepSectionBoundaryPave> secondPaves, ICurve curve3D, double precision)
        {
            List<Interval> intervals = new List<Interval>();
            double parameterTolerance = ParameterTolerance(curve3D, precision);

            double firstFrom;
            double firstTo;
            bool firstOk = TryPaveParameterSpan(firstPaves, parameterTolerance, out firstFrom, out firstTo);

            double secondFrom;
            double secondTo;
            bool secondOk = TryPaveParameterSpan(secondPaves, parameterTolerance, out secondFrom, out secondTo);
            if (firstOk && secondOk)
            {
                double from = Math.Max(firstFrom, secondFrom);
                double to = Math.Min(firstTo, secondTo);
                if (to - from > parameterTolerance)
                    intervals.Add(new Interval(from, to));
            }
            return intervals;
        }

        /// <summary>
        /// Smallest and largest section parameter among paves that have a boundary edge and lie in
        /// [0, 1] within the tolerance. At least two paves are needed, and the span must be wider
        /// than the tolerance.
        /// </summary>
        private static bool TryPaveParameterSpan(IReadOnlyList<BRepSectionBoundaryPave> paves, double parameterTolerance,
            out double from, out double to)
        {
            from = Double.PositiveInfinity;
            to = Double.NegativeInfinity;
            if (paves == null || paves.Count < 2)
                return false;

            for (int i = 0; i < paves.Count; ++i)
            {
                BRepSectionBoundaryPave pave = paves[i];
                if (pave == null || pave.BoundaryEdge == null)
                    continue;

                double p = pave.SectionParameter;
                if (!IsUnitParameter(p, parameterTolerance))
                    continue;
                p = Clamp01(p);
                if (p < from)
                    from = p;
                if (p > to)
                    to = p;
            }

            return IsFiniteParameter(from) && IsFiniteParameter(to) && to - from > parameterTolerance;
        }

        /// <summary>
        /// Fallback for the plain path, used only behind its switch. Filtered seeds feed a
        /// single-curve surface intersection, and the result is clipped like any other curve. When
        /// that yields nothing, or throws, pairwise seed interpolation is tried.
        /// </summary>
        private static bool TryAddInterpolatedFallbackSectionEdges(Face firstFace, Face secondFace,
            List<GeoPoint> seedPoints, double precision, Action<string> trace, List<BRepSectionEdgeCandidate> candidates)
        {
            List<GeoPoint> supportSeedPoints = FilterSectionSeedPoints(firstFace, secondFace, seedPoints, precision, trace);
            if (supportSeedPoints.Count < 2)
            {
                if (trace != null)
                    trace("section fallback skipped: filtered seeds=" + supportSeedPoints.Count
                        + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                return false;
            }

            try
            {
                ICurve curve3D = Surfaces.Intersect(firstFace.Surface, IntersectionDomain(firstFace, supportSeedPoints, precision),
                    secondFace.Surface, IntersectionDomain(secondFace, supportSeedPoints, precision), supportSeedPoints);
                if (curve3D == null || curve3D.Length <= precision)
                {
                    if (trace != null)
                        trace("section fallback failed: no usable interpolated curve faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name
                            + " seeds=" + supportSeedPoints.Count);
                    return TryAddInterpolatedSeedPairSectionEdges(firstFace, secondFace, supportSeedPoints, precision, trace, candidates);
                }

                ICurve2D curveOnFirst;
                ICurve2D curveOnSecond;
                GetSectionPCurves(firstFace, secondFace, curve3D, precision, out curveOnFirst, out curveOnSecond);
                int before = candidates.Count;
                AddClippedCandidates(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond,
                    supportSeedPoints, precision, trace, candidates);
                if (candidates.Count > before)
                {
                    if (trace != null)
                        trace("section fallback created interpolated curve faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name
                            + " seeds=" + supportSeedPoints.Count);
                    return true;
                }

                if (trace != null)
                    trace("section fallback clipped away interpolated curve faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name
                        + " seeds=" + supportSeedPoints.Count);
                return TryAddInterpolatedSeedPairSectionEdges(firstFace, secondFace, supportSeedPoints, precision, trace, candidates);
            }
            catch (Exception e)
            {
                if (trace != null)
                    trace("section fallback failed: " + e.GetType().Name + ": " + e.Message);
                return TryAddInterpolatedSeedPairSectionEdges(firstFace, secondFace, supportSeedPoints, precision, trace, candidates);
            }
        }

        /// <summary>
        /// Clipped variant of the pairwise seed interpolation: the same pair selection and attempt
        /// limit as TryAddInterpolatedSupportSectionEdges, but each curve is clipped to the face
        /// domains instead of trimmed to the seed span.
        /// </summary>
        private static bool TryAddInterpolatedSeedPairSectionEdges(Face firstFace, Face secondFace,
            List<GeoPoint> seedPoints, double precision, Action<string> trace, List<BRepSectionEdgeCandidate> candidates)
        {
            if (seedPoints == null || seedPoints.Count < 2)
                return false;

            int before = candidates.Count;
            int attempts = 0;
            int maxSeedCount = Math.Min(seedPoints.Count, 8);
            int maxAttempts = GetInterpolatedSeedPairAttemptLimit();
            for (int i = 0; i < maxSeedCount; ++i)
            {
                for (int j = i + 1; j < maxSeedCount; ++j)
                {
                    if (attempts >= maxAttempts)
                    {
                        if (trace != null)
                            trace("section pair fallback attempt limit reached attempts=" + attempts
                                + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                        break;
                    }
                    if ((seedPoints[i] | seedPoints[j]) <= Math.Max(precision * 100.0, 1.0e-6))
                        continue;
                    ++attempts;

                    try
                    {
                        ICurve curve3D = new InterpolatedDualSurfaceCurve(firstFace.Surface,
                            IntersectionDomain(firstFace, seedPoints, precision),
                            secondFace.Surface,
                            IntersectionDomain(secondFace, seedPoints, precision),
                            seedPoints[i], seedPoints[j]);
                        if (curve3D == null || curve3D.Length <= precision)
                            continue;

                        ICurve2D curveOnFirst;
                        ICurve2D curveOnSecond;
                        GetSectionPCurves(firstFace, secondFace, curve3D, precision, out curveOnFirst, out curveOnSecond);
                        AddClippedCandidates(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond,
                            seedPoints, precision, trace, candidates);
                    }
                    catch (Exception e)
                    {
                        if (trace != null)
                            trace("section pair fallback failed: " + e.GetType().Name + ": " + e.Message);
                    }
                }
                if (attempts >= maxAttempts)
                    break;
            }

            if (candidates.Count > before)
            {
                if (trace != null)
                    trace("section pair fallback created candidates=" + (candidates.Count - before)
                        + " attempts=" + attempts + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
                return true;
            }

            if (trace != null)
                trace("section pair fallback found no clipped candidates attempts=" + attempts
                    + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            return false;
        }

        /// <summary>
        /// Default of two pairs. An environment value is clamped to [0, 12]; 0 disables pair
        /// attempts, and 12 is well below the 28 pairs possible among eight seeds.
        /// </summary>
        private static int GetInterpolatedSeedPairAttemptLimit()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_SECTION_PAIR_FALLBACK_ATTEMPTS");
                int parsed;
                if (!String.IsNullOrWhiteSpace(value) && Int32.TryParse(value, out parsed))
                {
                    if (parsed < 0)
                        return 0;
                    if (parsed > 12)
                        return 12;
                    return parsed;
                }
            }
            catch
            {
            }

            return 2;
        }

        /// <summary>
        /// Overload with no extra support tolerance; a zero value leaves the size-based tolerance
        /// unchanged.
        /// </summary>
        private static List<GeoPoint> FilterSectionSeedPoints(Face firstFace, Face secondFace,
            List<GeoPoint> seedPoints, double precision, Action<string> trace)
        {
            return FilterSectionSeedPoints(firstFace, secondFace, seedPoints, precision, 0.0, trace);
        }

        /// <summary>
        /// Keeps seeds lying on both surfaces within projectionTol. Seeds within the looser
        /// supportTol of both are moved onto the intersection first, and farther seeds are dropped.
        /// Seeds outside a face's trimmed area are still kept and only counted for the trace, so
        /// support curves may run beyond the faces. The results are deduplicated at projectionTol.
        /// </summary>
        private static List<GeoPoint> FilterSectionSeedPoints(Face firstFace, Face secondFace,
            List<GeoPoint> seedPoints, double precision, double supportProjectionTolerance, Action<string> trace)
        {
            List<GeoPoint> result = new List<GeoPoint>();
            if (firstFace?.Surface == null || secondFace?.Surface == null || seedPoints == null)
                return result;

            // For example, precision 1e-6 gives projectionTol 2.5e-4, and a face-pair size of 100
            // gives supportTol max(2.5e-4, 0.2) = 0.2.
            double projectionTol = Math.Max(precision * 250.0, 1.0e-5);
            double supportTol = Math.Max(projectionTol, FacePairSize(firstFace, secondFace) * 0.002);
            if (supportProjectionTolerance > 0.0 &&
                !Double.IsNaN(supportProjectionTolerance) &&
                !Double.IsInfinity(supportProjectionTolerance))
            {
                supportTol = Math.Max(supportTol, supportProjectionTolerance);
            }
            int projected = 0;
            int outsideFaceDomain = 0;
            for (int i = 0; i < seedPoints.Count; ++i)
            {
                GeoPoint p = seedPoints[i];
                try
                {
                    double d1 = firstFace.Surface.GetDistance(p);
                    double d2 = secondFace.Surface.GetDistance(p);
                    if (d1 > projectionTol || d2 > projectionTol)
                    {
                        if (Math.Max(d1, d2) > supportTol)
                            continue;
                        GeoPoint projectedPoint;
                        if (!TryProjectToSurfaceIntersection(firstFace, secondFace, p, precision, out projectedPoint))
                            continue;
                        p = projectedPoint;
                        ++projected;
                    }

                    GeoPoint2D uv1 = ProjectPoint(firstFace, p);
                    GeoPoint2D uv2 = ProjectPoint(secondFace, p);
                    // These containment checks only feed the outsideFaceDomain count; they never
                    // drop a seed.
                    bool inFirst = firstFace.Area.Contains(uv1, true);
                    bool inSecond = secondFace.Area.Contains(uv2, true);
                    if (!inFirst || !inSecond)
                        ++outsideFaceDomain;
                    AddUniquePoint(result, p, projectionTol);
                }
                catch
                {
                }
            }

            if ((projected > 0 || outsideFaceDomain > 0) && result.Count > 0)
            {
                if (trace != null)
                    trace("section fallback support seeds=" + result.Count + " looseProjected=" + projected
                        + " outsideFaceDomain=" + outsideFaceDomain
                        + " faces=" + firstFace.Surface.GetType().Name + "/" + secondFace.Surface.GetType().Name);
            }

            return result;
        }

        /// <summary>
        /// Overload without uv seeds. For a plane/offset pair the projector needs a uv on the
        /// offset side, so this overload returns false for such pairs.
        /// </summary>
        private static bool TryProjectToSurfaceIntersection(Face firstFace, Face secondFace,
            GeoPoint seed, double precision, out GeoPoint projected)
        {
            GeoPoint2D uv1;
            GeoPoint2D uv2;
            return TryProjectToSurfaceIntersection(firstFace, secondFace, seed, precision, out projected,
                out uv1, out uv2, GeoPoint2D.Origin, false, GeoPoint2D.Origin, false);
        }

        /// <summary>
        /// Moves a seed onto the curve where both surfaces meet. At each step the tangent planes at
        /// both footpoints are intersected into a line, the current point is dropped onto that
        /// line, and both footpoints are re-projected. A step is kept only if the distance between
        /// the two footpoints shrinks, with at most 20 steps. It succeeds when that distance is at
        /// most max(100 x precision, 1e-5).
        /// </summary>
        private static bool TryProjectToSurfaceIntersection(Face firstFace, Face secondFace,
            GeoPoint seed, double precision, out GeoPoint projected, out GeoPoint2D uvOnFirst, out GeoPoint2D uvOnSecond,
            GeoPoint2D firstUvSeed, bool hasFirstUvSeed, GeoPoint2D secondUvSeed, bool hasSecondUvSeed)
        {
            projected = seed;
            uvOnFirst = GeoPoint2D.Origin;
            uvOnSecond = GeoPoint2D.Origin;
            if (firstFace?.Surface == null || secondFace?.Surface == null)
                return false;

            // Plane/offset pairs use a dedicated Newton solve on the offset surface's uv instead
            // of the tangent-plane iteration.
            if (IsPlaneOffsetSurfacePair(firstFace, secondFace))
                return TryProjectPlaneOffsetSurfaceIntersection(firstFace, secondFace, seed, precision,
                    out projected, out uvOnFirst, out uvOnSecond,
                    firstUvSeed, hasFirstUvSeed, secondUvSeed, hasSecondUvSeed);

            BoundingRect firstDomain = firstFace.Area.GetExtent();
            BoundingRect secondDomain = secondFace.Area.GetExtent();
            double tol = Math.Max(precision * 100.0, 1.0e-5);
            try
            {
                GeoPoint current = seed;
                GeoPoint2D uv1 = ProjectPoint(firstFace, current);
                GeoPoint2D uv2 = ProjectPoint(secondFace, current);

                // The error is the distance between the two surface footpoints, not the distance
                // to the seed: a point far from the seed is fine as long as both surfaces agree
                // there.
                double error = firstFace.Surface.PointAt(uv1) | secondFace.Surface.PointAt(uv2);
                for (int i = 0; i < 20 && error > tol; ++i)
                {
                    Plane plane1 = new Plane(firstFace.Surface.PointAt(uv1), firstFace.Surface.GetNormal(uv1));
                    Plane plane2 = new Plane(secondFace.Surface.PointAt(uv2), secondFace.Surface.GetNormal(uv2));
                    GeoPoint location;
                    GeoVector direction;
                    // Parallel tangent planes give no line to move toward, so the iteration stops
                    // with the current error.
                    if (!plane1.Intersect(plane2, out location, out direction) || direction.Length <= Precision.eps)
                        break;

                    GeoPoint next = Geometry.DropPL(current, location, direction);
                    GeoPoint2D nextUv1 = ProjectPoint(firstFace, next);
                    GeoPoint2D nextUv2 = ProjectPoint(secondFace, next);
                    double nextError = firstFace.Surface.PointAt(nextUv1) | secondFace.Surface.PointAt(nextUv2);
                    // A step that does not reduce the error ends the loop, so the result never
                    // gets worse than the seed's own footpoints.
                    if (nextError >= error)
                        break;

                    current = next;
                    uv1 = nextUv1;
                    uv2 = nextUv2;
                    error = nextError;
                }

                if (error > tol)
                    return false;

                projected = current;
                uvOnFirst = uv1;
                uvOnSecond = uv2;
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// True for a PlaneSurface paired with an OffsetSurface, in either order.
        /// </summary>
        private static bool IsPlaneOffsetSurfacePair(Face firstFace, Face secondFace)
        {
            return (firstFace?.Surface is PlaneSurface && secondFace?.Surface is OffsetSurface)
                || (firstFace?.Surface is OffsetSurface && secondFace?.Surface is PlaneSurface);
        }

        /// <summary>
        /// Solves for the uv on the offset surface whose point has zero signed distance to the
        /// plane, using Newton steps with backtracking. The start uv must be the seed for the
        /// offset side, or the method fails. When 16 steps do not reach tolerance, a sign-change
        /// bracket search runs from the original seed and then from the last uv. The plane uv is
        /// obtained by projecting the final point.
        /// </summary>
        private static bool TryProjectPlaneOffsetSurfaceIntersection(Face firstFace, Face secondFace,
            GeoPoint seed, double precision, out GeoPoint projected, out GeoPoint2D uvOnFirst, out GeoPoint2D uvOnSecond,
            GeoPoint2D firstUvSeed, bool hasFirstUvSeed, GeoPoint2D secondUvSeed, bool hasSecondUvSeed)
        {
            projected = seed;
            uvOnFirst = GeoPoint2D.Origin;
            uvOnSecond = GeoPoint2D.Origin;

            PlaneSurface plane = null;
            OffsetSurface offsetSurface = null;
            bool reversed = false;
            if (firstFace?.Surface is PlaneSurface planeFirst && secondFace?.Surface is OffsetSurface offsetSecond)
            {
                plane = planeFirst;
                offsetSurface = offsetSecond;
            }
            else if (firstFace?.Surface is OffsetSurface offsetFirst && secondFace?.Surface is PlaneSurface planeSecond)
            {
                plane = planeSecond;
                offsetSurface = offsetFirst;
                reversed = true;
            }
            else
                return false;

            // Tolerance on the signed distance to the plane: max(100 x precision, 1e-6).
            double tol = Math.Max(precision * 100.0, 1.0e-6);
            try
            {
                GeoPoint2D start;
                if (reversed && hasFirstUvSeed)
                    start = firstUvSeed;
                else if (!reversed && hasSecondUvSeed)
                    start = secondUvSeed;
                else
                    return false;
                if (!Finite(start))
                    return false;

                // The original seed is kept, so the bracket search can restart from it if Newton
                // wanders off.
                GeoPoint2D otherUv = start;
                double bestAbs = Double.MaxValue;
                for (int i = 0; i < 16; ++i)
                {
                    GeoPoint onOffset = offsetSurface.PointAt(start);
                    if (!Finite(onOffset))
                    {
                        TracePlaneOffsetProjection("nonfinite point uv=" + FormatUv(start));
                        return false;
                    }

                    double distance = plane.Plane.Distance(onOffset);
                    double absDistance = Math.Abs(distance);
                    if (absDistance <= tol)
                    {
                        projected = onOffset;
                        GeoPoint2D planeUv = plane.PositionOf(onOffset);
                        if (reversed)
                        {
                            uvOnFirst = start;
                            uvOnSecond = planeUv;
                        }
                        else
                        {
                            uvOnFirst = planeUv;
                            uvOnSecond = start;
                        }
                        return true;
                    }

                    // Divergence guard: a distance more than four times the best so far stops the
                    // solve. For example, a best of 0.01 followed by 0.05 fails, since 0.05 >
                    // 0.04.
                    if (absDistance > bestAbs * 4.0)
                    {
                        TracePlaneOffsetProjection("diverged distance=" + absDistance.ToString("R") + " last=" + bestAbs.ToString("R") + " uv=" + FormatUv(start));
                        return false;
                    }
                    bestAbs = absDistance;

                    GeoVector gu = offsetSurface.UDirection(start);
                    GeoVector gv = offsetSurface.VDirection(start);
                    // A and B are the rates at which the signed distance changes along u and v,
                    // since the plane normal is dotted with the surface tangents.
                    double A = plane.Normal * gu;
                    double B = plane.Normal * gv;
                    double denom = A * A + B * B;
                    if (denom <= 1.0e-24 || Double.IsNaN(denom) || Double.IsInfinity(denom))
                    {
                        TracePlaneOffsetProjection("degenerate derivative distance=" + distance.ToString("R") + " denom=" + denom.ToString("R") + " gu=" + A.ToString("R") + " gv=" + B.ToString("R") + " uv=" + FormatUv(start));
                        return false;
                    }

                    // Minimum-norm Newton step for one equation in two unknowns. For example,
                    // distance 0.2 with A = 1 and B = 0 gives a step of (0.2, 0), which is
                    // subtracted from uv and to first order brings the distance to zero.
                    double step1 = distance * A / denom;
                    double step2 = distance * B / denom;
                    bool improved = false;
                    GeoPoint2D improvedUv = start;
                    double improvedDistance = distance;
                    double improvedAbs = absDistance;
                    for (int backtrack = 0; backtrack < 8; ++backtrack)
                    {
                        // Backtracking tries scales 1, 1/2, ..., 1/128 and takes the first one
                        // that lowers the absolute distance.
                        double scale = 1.0 / (1 << backtrack);
                        GeoPoint2D candidateUv = new GeoPoint2D(start.x - scale * step1, start.y - scale * step2);
                        if (!Finite(candidateUv))
                            continue;
                        GeoPoint candidateOnOffset = offsetSurface.PointAt(candidateUv);
                        if (!Finite(candidateOnOffset))
                            continue;
                        double candidateDistance = plane.Plane.Distance(candidateOnOffset);
                        double candidateAbs = Math.Abs(candidateDistance);
                        if (candidateAbs < improvedAbs)
                        {
                            improved = true;
                            improvedUv = candidateUv;
                            improvedDistance = candidateDistance;
                            improvedAbs = candidateAbs;
                            break;
                        }
                    }
                    // When no scale helps, the loop ends and the checks after it decide.
                    if (!improved)
                        break;

                    start = improvedUv;
                    if (!Finite(start))
                    {
                        TracePlaneOffsetProjection("nonfinite next uv");
                        return false;
                    }
                    distance = improvedDistance;
                    if (improvedAbs <= tol)
                    {
                        projected = offsetSurface.PointAt(start);
                        GeoPoint2D planeUv = plane.PositionOf(projected);
                        if (reversed)
                        {
                            uvOnFirst = start;
                            uvOnSecond = planeUv;
                        }
                        else
                        {
                            uvOnFirst = planeUv;
                            uvOnSecond = start;
                        }
                        return true;
                    }
                }

                // A final point within five tolerances is accepted as converged; otherwise the
                // bracket search looks for a true root.
                projected = offsetSurface.PointAt(start);
                if (!Finite(projected) || Math.Abs(plane.Plane.Distance(projected)) > tol * 5.0)
                {
                    GeoPoint2D root;
                    if (!TryBracketPlaneOffsetIntersection(plane, offsetSurface, otherUv, tol, out root) &&
                        !TryBracketPlaneOffsetIntersection(plane, offsetSurface, start, tol, out root))
                    {
                        TracePlaneOffsetProjection("not converged finalDistance=" + (Finite(projected) ? Math.Abs(plane.Plane.Distance(projected)).ToString("R") : "nonfinite") + " tolerance=" + tol.ToString("R") + " uv=" + FormatUv(start));
                        return false;
                    }
                    start = root;
                    projected = offsetSurface.PointAt(start);
                }

                GeoPoint2D otherUvAtProjection = plane.PositionOf(projected);
                if (reversed)
                {
                    uvOnFirst = start;
                    uvOnSecond = otherUvAtProjection;
                }
                else
                {
                    uvOnFirst = otherUvAtProjection;
                    uvOnSecond = start;
                }
                return true;
            }
            catch
            {
                TracePlaneOffsetProjection("exception");
                return false;
            }
        }

        /// <summary>
        /// Looks for a sign change of the plane distance by stepping from the seed uv along the
        /// unit gradient direction. It tries first the side that should reduce the distance, then
        /// the other. Step lengths grow by 1.6 each time for up to 36 steps, so the last step is
        /// roughly 1.4e7 times the first. The first sign change is handed to bisection, and a step
        /// landing within tolerance returns at once.
        /// </summary>
        private static bool TryBracketPlaneOffsetIntersection(PlaneSurface plane, OffsetSurface offsetSurface,
            GeoPoint2D uvSeed, double tolerance, out GeoPoint2D uv)
        {
            uv = uvSeed;
            if (plane == null || offsetSurface == null || !Finite(uvSeed))
                return false;

            try
            {
                double distance = plane.Plane.Distance(offsetSurface.PointAt(uvSeed));
                double absDistance = Math.Abs(distance);
                if (absDistance <= tolerance)
                    return true;

                GeoVector gu = offsetSurface.UDirection(uvSeed);
                GeoVector gv = offsetSurface.VDirection(uvSeed);
                double A = plane.Normal * gu;
                double B = plane.Normal * gv;
                double norm = Math.Sqrt(A * A + B * B);
                if (norm <= 1.0e-12 || Double.IsNaN(norm) || Double.IsInfinity(norm))
                    return false;

                double nu = A / norm;
                double nv = B / norm;
                double baseStep = Math.Abs(distance) / norm;
                if (Double.IsNaN(baseStep) || Double.IsInfinity(baseStep) || baseStep <= 1.0e-8)
                    baseStep = 1.0e-4;
                // The first step is the Newton estimate |d| / |gradient|, held between 1e-5 and 1
                // in uv units.
                baseStep = Math.Max(1.0e-5, Math.Min(1.0, baseStep));

                // For a positive distance the first side moves against the gradient, where the
                // distance should fall.
                int firstSign = distance > 0.0 ? -1 : 1;
                for (int side = 0; side < 2; ++side)
                {
                    int sign = side == 0 ? firstSign : -firstSign;
                    // The low end stays at the seed for the whole side, so every bracket spans
                    // from the seed to the latest step.
                    GeoPoint2D lowUv = uvSeed;
                    double lowDistance = distance;
                    for (int i = 0; i < 36; ++i)
                    {
                        double step = baseStep * Math.Pow(1.6, i);
                        GeoPoint2D highUv = new GeoPoint2D(uvSeed.x + sign * step * nu, uvSeed.y + sign * step * nv);
                        if (!Finite(highUv))
                            break;

                        GeoPoint highPoint = offsetSurface.PointAt(highUv);
                        if (!Finite(highPoint))
                            break;

                        double highDistance = plane.Plane.Distance(highPoint);
                        if (Math.Abs(highDistance) <= tolerance)
                        {
                            uv = highUv;
                            return true;
                        }

                        if ((lowDistance < 0.0 && highDistance > 0.0)
                            || (lowDistance > 0.0 && highDistance < 0.0))
                        {
                            return BisectPlaneOffsetIntersection(plane, offsetSurface, lowUv, lowDistance,
                                highUv, highDistance, tolerance, out uv);
                        }
                    }
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Bisection between two uvs whose plane distances have opposite signs. It returns as soon
        /// as a midpoint is within tolerance. After 60 halvings the final midpoint is accepted only
        /// within twice the tolerance.
        /// </summary>
        private static bool BisectPlaneOffsetIntersection(PlaneSurface plane, OffsetSurface offsetSurface,
            GeoPoint2D lowUv, double lowDistance, GeoPoint2D highUv, double highDistance, double tolerance,
            out GeoPoint2D uv)
        {
            uv = lowUv;
            for (int i = 0; i < 60; ++i)
            {
                GeoPoint2D midUv = new GeoPoint2D(0.5 * (lowUv.x + highUv.x), 0.5 * (lowUv.y + highUv.y));
                if (!Finite(midUv))
                    return false;
                GeoPoint midPoint = offsetSurface.PointAt(midUv);
                if (!Finite(midPoint))
                    return false;
                double midDistance = plane.Plane.Distance(midPoint);
                if (Math.Abs(midDistance) <= tolerance)
                {
                    uv = midUv;
                    return true;
                }

                if ((lowDistance < 0.0 && midDistance > 0.0) || (lowDistance > 0.0 && midDistance < 0.0))
                {
                    highUv = midUv;
                    highDistance = midDistance;
                }
                else
                {
                    lowUv = midUv;
                    lowDistance = midDistance;
                }
            }

            uv = new GeoPoint2D(0.5 * (lowUv.x + highUv.x), 0.5 * (lowUv.y + highUv.y));
            try
            {
                return Math.Abs(plane.Plane.Distance(offsetSurface.PointAt(uv))) <= tolerance * 2.0;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Plane/offset projection trace: written to standard error only when its switch is on,
        /// with every error swallowed.
        /// </summary>
        private static void TracePlaneOffsetProjection(string message)
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_TRACE_SECTION_PROJECT");
                if (value == "1" || String.Equals(value, "true", StringComparison.OrdinalIgnoreCase))
                    Console.Error.WriteLine("[SectionProject] plane-offset " + message);
            }
            catch
            {
            }
        }

        private static string FormatUv(GeoPoint2D uv)
        {
            return uv.x.ToString("R") + "," + uv.y.ToString("R");
        }

        /// <summary>
        /// Finite means neither NaN nor infinite. Unlike IsFiniteParameter, it accepts MinValue and
        /// MaxValue.
        /// </summary>
        private static bool Finite(double value)
        {
            return !Double.IsNaN(value) && !Double.IsInfinity(value);
        }

        private static bool Finite(GeoPoint point)
        {
            return Finite(point.x) && Finite(point.y) && Finite(point.z);
        }

        private static bool Finite(GeoPoint2D point)
        {
            return Finite(point.x) && Finite(point.y);
        }

        /// <summary>
        /// Size of the bounding cube around both faces, at least 1, or 1 when neither extent can be
        /// read; used to scale tolerances to the model.
        /// </summary>
        private static double FacePairSize(Face firstFace, Face secondFace)
        {
            BoundingCube cube = BoundingCube.EmptyBoundingCube;
            try { cube.MinMax(firstFace.GetExtent(0.0)); } catch { }
            try { cube.MinMax(secondFace.GetExtent(0.0)); } catch { }
            if (cube.IsEmpty)
                return 1.0;
            return Math.Max(cube.Size, 1.0);
        }

        /// <summary>
        /// Finds the parameter ranges where the curve lies inside both faces. The split points are
        /// 0, 1, seed positions on the curve, both faces' boundary pave parameters, and refined
        /// inside/outside transitions from sampling. Each span between neighbouring splits is
        /// tested at its midpoint, and inside spans are merged. If no span is inside, a pure
        /// sampling search is the fallback.
        /// </summary>
        private static List<Interval> FindInsideIntervals(Face firstFace, Face secondFace, ICurve curve3D,
            ICurve2D curveOnFirst, ICurve2D curveOnSecond,
            IEnumerable<GeoPoint> seedPoints,
            List<BRepSectionBoundaryPave> firstBoundaryPaves,
            List<BRepSectionBoundaryPave> secondBoundaryPaves,
            double precision, Action<string> trace)
        {
            List<Interval> result = new List<Interval>();
            List<double> parameters = new List<double>();
            parameters.Add(0.0);
            parameters.Add(1.0);
            AddSeedPointPaves(curve3D, seedPoints, precision, parameters);
            AddBoundaryPaveParameters(firstBoundaryPaves, precision, parameters);
            AddBoundaryPaveParameters(secondBoundaryPaves, precision, parameters);
            if (trace != null)
                trace("section intervals add sample transitions start");
            AddSampleTransitionPaves(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond, precision,
                parameters, trace);
            if (trace != null)
                trace("section intervals add sample transitions done paves=" + parameters.Count);

            double parameterTolerance = ParameterTolerance(curve3D, precision);
            // Sorting and merging near-equal values gives spans that are not degenerate, with 0
            // and 1 guaranteed present.
            List<double> orderedParameters = UniqueSortedParameters(parameters, parameterTolerance);
            for (int i = 1; i < orderedParameters.Count; ++i)
            {
                double a = orderedParameters[i - 1];
                double b = orderedParameters[i];
                if (b - a <= parameterTolerance)
                    continue;
                // The midpoint test assumes a span does not change inside/outside state between
                // two consecutive split points.
                double sample = 0.5 * (a + b);
                if (IsInsideBoth(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond, sample, precision))
                    result.Add(new Interval(a, b));
            }

            if (result.Count > 0)
            {
                if (trace != null)
                    trace("section edge clipped by paves: paves=" + orderedParameters.Count + " intervals=" + result.Count);
                return MergeAdjacentIntervals(result, parameterTolerance);
            }

            // Reached only when no span midpoint was inside. It catches short inside stretches
            // that the split-point approach missed.
            return FindInsideIntervalsBySampling(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond, precision);
        }

        /// <summary>
        /// Samples 97 parameters (t = i/96). Each change of state is bisected to a boundary, and an
        /// interval is opened on entering and closed on leaving. A curve that starts inside opens
        /// at 0, and one still inside at the end closes at 1.
        /// </summary>
        private static List<Interval> FindInsideIntervalsBySampling(Face firstFace, Face secondFace, ICurve curve3D,
            ICurve2D curveOnFirst, ICurve2D curveOnSecond, double precision)
        {
            List<Interval> result = new List<Interval>();
            bool previousInside = IsInsideBoth(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond, 0.0, precision);
            double interval = previousInside ? 0.0 : Double.NaN;
            double lastT = 0.0;
            const int samples = 96;
            for (int i = 1; i <= samples; ++i)
            {
                double t = (double)i / (double)samples;
                bool inside = IsInsideBoth(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond, t, precision);
                if (inside != previousInside)
                {
                    double boundary = RefineBoundary(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond,
                        lastT, t, previousInside, inside, precision);
                    if (inside)
                    {
                        // The refined boundary is the parameter on the inside side of the change,
                        // so the interval does not reach outside the faces.
                        interval = boundary;
                    }
                    else if (!Double.IsNaN(interval))
                    {
                        result.Add(new Interval(interval, boundary));
                        interval = Double.NaN;
                    }
                }
                previousInside = inside;
                lastT = t;
            }

            if (previousInside && !Double.IsNaN(interval))
                result.Add(new Interval(interval, 1.0));
            return result;
        }

        /// <summary>
        /// Adds a refined split point for every state change between 97 samples (t = i/96),
        /// deduplicated at 1e-7. An inside stretch shorter than 1/96 that both starts and ends
        /// between two samples is not seen.
        /// </summary>
        private static void AddSampleTransitionPaves(Face firstFace, Face secondFace, ICurve curve3D,
            ICurve2D curveOnFirst, ICurve2D curveOnSecond, double precision, List<double> parameters,
            Action<string> trace = null)
        {
            bool detailed = TraceSectionIntervalSamples();
            if (detailed && trace != null) trace("section interval sample before t=0");
            bool previousInside = IsInsideBoth(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond, 0.0, precision, trace, detailed);
            if (detailed && trace != null) trace("section interval sample after t=0 inside=" + previousInside);
            double lastT = 0.0;
            const int samples = 96;
            for (int i = 1; i <= samples; ++i)
            {
                double t = (double)i / (double)samples;
                if (detailed && trace != null) trace("section interval sample before t=" + t.ToString("R"));
                bool inside = IsInsideBoth(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond, t, precision, trace, detailed);
                if (detailed && trace != null) trace("section interval sample after t=" + t.ToString("R") + " inside=" + inside);
                if (inside != previousInside)
                    AddParameter(parameters, RefineBoundary(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond,
                        lastT, t, previousInside, inside, precision), 1e-7);
                previousInside = inside;
                lastT = t;
            }
        }

        /// <summary>
        /// Overload without a 3D curve: the 3D-based pave checks and the 3D intersection pass are
        /// skipped.
        /// </summary>
        private static List<BRepSectionBoundaryPave> CollectFaceBoundaryPaves(Face face, ICurve2D sectionCurve, double precision)
        {
            return CollectFaceBoundaryPaves(face, sectionCurve, null, precision);
        }

        /// <summary>
        /// Finds where the section pcurve crosses each boundary edge's pcurve on this face.
        /// Projected dual pcurves and offset faces use sampled segment intersection; other curves
        /// use analytic 2D intersection followed by a 3D curve/curve pass. A closest-approach pass
        /// is added behind a switch. Edges with no pcurve on this face, or that throw, are skipped.
        /// </summary>
        private static List<BRepSectionBoundaryPave> CollectFaceBoundaryPaves(Face face, ICurve2D sectionCurve, ICurve sectionCurve3D, double precision)
        {
            List<BRepSectionBoundaryPave> paves = new List<BRepSectionBoundaryPave>();
            if (face == null || sectionCurve == null)
                return paves;

            Edge[] edges;
            try { edges = face.AllEdges; }
            catch { return paves; }
            if (edges == null)
                return paves;

            double uvTol = UvTolerance(face, precision);
            for (int i = 0; i < edges.Length; ++i)
            {
                Edge edge = edges[i];
                if (edge == null)
                    continue;
                ICurve2D boundaryCurve = null;
                try { boundaryCurve = edge.Curve2D(face); }
                catch { }
                if (boundaryCurve == null)
                    continue;

                bool boundedPCurve = UseBoundedPCurveBoundaryPaves(face, sectionCurve, boundaryCurve);
                if (boundedPCurve)
                {
                    AddBoundaryPavesFromSampled2DIntersections(paves, face, edge, boundaryCurve,
                        sectionCurve, sectionCurve3D, precision);
                }
                else
                {
                    GeoPoint2DWithParameter[] intersections;
                    try { intersections = sectionCurve.Intersect(boundaryCurve); }
                    catch { continue; }
                    if (intersections == null)
                        continue;

                    for (int j = 0; j < intersections.Length; ++j)
                    {
                        double p1 = intersections[j].par1;
                        double p2 = intersections[j].par2;
                        // Here the uv tolerance is also used as the slack on both curve parameters
                        // outside [0, 1].
                        if (!IsUnitParameter(p1, uvTol) || !IsUnitParameter(p2, uvTol))
                            continue;
                        p1 = Clamp01(p1);
                        p2 = Clamp01(p2);

                        GeoPoint2D sectionPoint;
                        GeoPoint2D boundaryPoint;
                        try
                        {
                            sectionPoint = sectionCurve.PointAt(p1);
                            boundaryPoint = boundaryCurve.PointAt(p2);
                            // An intersection is accepted only when both curves really meet there
                            // in uv, within the uv tolerance.
                            if ((sectionPoint | boundaryPoint) > uvTol)
                                continue;
                        }
                        catch { continue; }

                        AddBoundaryPave(paves, new BRepSectionBoundaryPave(face, edge, p1, p2, boundaryPoint),
                            uvTol, ParameterTolerance(null, precision));
                    }
                }

                // The 3D pass runs only for edges that did not take the sampled path, which
                // already covers projected and offset cases.
                if (!boundedPCurve)
                    AddBoundaryPavesFrom3DIntersections(paves, face, edge, boundaryCurve, sectionCurve, sectionCurve3D, precision);
                if (UseRobust2DBoundaryPaves())
                    AddBoundaryPavesFrom2DClosestApproach(paves, face, edge, boundaryCurve, sectionCurve, sectionCurve3D, precision);
            }
            return paves;
        }

        /// <summary>
        /// Projected dual pcurves and offset surfaces take the sampled 2D path instead of the
        /// analytic intersection.
        /// </summary>
        private static bool UseBoundedPCurveBoundaryPaves(Face face, ICurve2D sectionCurve, ICurve2D boundaryCurve)
        {
            return face?.Surface is OffsetSurface
                || sectionCurve is InterpolatedDualSurfaceCurve.ProjectedCurve
                || boundaryCurve is InterpolatedDualSurfaceCurve.ProjectedCurve;
        }

        /// <summary>
        /// Intersects every segment of a 48-segment sampling of the section pcurve with every
        /// segment of the boundary pcurve: 2304 pairs per edge. A hit's local segment parameter is
        /// mapped back to the curve; for example, segment 12 at 0.5 gives (12 + 0.5) / 48, about
        /// 0.2604.
        /// </summary>
        private static void AddBoundaryPavesFromSampled2DIntersections(List<BRepSectionBoundaryPave> paves,
            Face face, Edge boundaryEdge, ICurve2D boundaryCurve, ICurve2D sectionCurve,
            ICurve sectionCurve3D, double precision)
        {
            if (paves == null || face == null || boundaryEdge == null || boundaryCurve == null || sectionCurve == null)
                return;

            double robustUvTol = RobustBoundaryPaveUvTolerance(face, precision);
            double parameterTolerance = ParameterTolerance(sectionCurve3D, precision);
            const int samples = 48;
            GeoPoint2D[] sectionPoints = SamplePCurve(sectionCurve, samples);
            GeoPoint2D[] boundaryPoints = SamplePCurve(boundaryCurve, samples);
            if (sectionPoints == null || boundaryPoints == null)
                return;

            for (int sectionSample = 0; sectionSample < samples; ++sectionSample)
            {
                double sectionStartParameter = (double)sectionSample / (double)samples;
                double sectionEndParameter = (double)(sectionSample + 1) / (double)samples;
                for (int boundarySample = 0; boundarySample < samples; ++boundarySample)
                {
                    double boundaryStartParameter = (double)boundarySample / (double)samples;
                    double boundaryEndParameter = (double)(boundarySample + 1) / (double)samples;
                    double sectionLocal;
                    double boundaryLocal;
                    if (!TryIntersectPCurveSegments(
                        sectionPoints[sectionSample],
                        sectionPoints[sectionSample + 1],
                        boundaryPoints[boundarySample],
                        boundaryPoints[boundarySample + 1],
                        robustUvTol,
                        out sectionLocal,
                        out boundaryLocal))
                    {
                        continue;
                    }

                    double sectionParameter = Clamp01(
                        sectionStartParameter + (sectionEndParameter - sectionStartParameter) * sectionLocal);
                    double boundaryParameter = Clamp01(
                        boundaryStartParameter + (boundaryEndParameter - boundaryStartParameter) * boundaryLocal);
                    AddSampledBoundaryPave(paves, face, boundaryEdge, boundaryCurve, sectionCurve, sectionCurve3D,
                        sectionParameter, boundaryParameter, robustUvTol, parameterTolerance, precision);
                }
            }
        }

        private static bool TraceSectionIntervalSamples()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_TRACE_SECTION_INTERVAL_SAMPLES");
                return value == "1" || String.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns samples + 1 evenly spaced points from 0 to 1, or null if any evaluation fails,
        /// so the caller skips that edge entirely.
        /// </summary>
        private static GeoPoint2D[] SamplePCurve(ICurve2D curve, int samples)
        {
            if (curve == null || samples < 1)
                return null;

            GeoPoint2D[] points = new GeoPoint2D[samples + 1];
            try
            {
                for (int i = 0; i <= samples; ++i)
                    points[i] = curve.PointAt((double)i / (double)samples);
                return points;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Intersects two uv segments using 2D cross products. Nearly parallel segments are
        /// refused, as are hits more than max(0.01, tolerance) beyond either segment's ends. After
        /// clamping both local parameters into [0, 1], the two resulting points must lie within
        /// max(10 x tolerance, 100 x eps) of each other.
        /// </summary>
        private static bool TryIntersectPCurveSegments(GeoPoint2D sectionStart, GeoPoint2D sectionEnd,
            GeoPoint2D boundaryStart, GeoPoint2D boundaryEnd, double tolerance,
            out double sectionParameter, out double boundaryParameter)
        {
            sectionParameter = 0.0;
            boundaryParameter = 0.0;
            GeoVector2D sectionVector = sectionEnd - sectionStart;
            GeoVector2D boundaryVector = boundaryEnd - boundaryStart;
            double sectionLengthSq = sectionVector * sectionVector;
            double boundaryLengthSq = boundaryVector * boundaryVector;
            if (sectionLengthSq <= Precision.eps || boundaryLengthSq <= Precision.eps)
                return false;

            GeoVector2D difference = boundaryStart - sectionStart;
            double denominator = Cross2D(sectionVector, boundaryVector);
            // The denominator equals |a| x |b| x sin(angle), so this refuses segments whose angle
            // has a sine no larger than the tolerance.
            if (Math.Abs(denominator) <= Math.Max(tolerance * Math.Sqrt(sectionLengthSq * boundaryLengthSq), Precision.eps))
                return false;

            // s is the local parameter along the section segment and t the local parameter along
            // the boundary segment.
            double s = Cross2D(difference, boundaryVector) / denominator;
            double t = Cross2D(difference, sectionVector) / denominator;
            double slack = Math.Max(0.01, tolerance);
            if (s < -slack || s > 1.0 + slack || t < -slack || t > 1.0 + slack)
                return false;

            sectionParameter = Clamp01(s);
            boundaryParameter = Clamp01(t);
            return ((sectionStart + sectionParameter * sectionVector) |
                (boundaryStart + boundaryParameter * boundaryVector)) <= Math.Max(tolerance * 10.0, Precision.eps * 100.0);
        }

        /// <summary>
        /// z-component of the 2D cross product; its sign gives the turn direction from a to b.
        /// </summary>
        private static double Cross2D(GeoVector2D a, GeoVector2D b)
        {
            return a.x * b.y - a.y * b.x;
        }

        /// <summary>
        /// Records a sampled crossing. Both parameters must lie within ten parameter tolerances of
        /// [0, 1], and the two uv points must be within ten uv tolerances. When a 3D curve is
        /// known, the pcurve's surface point must also agree with the 3D curve at the same
        /// parameter.
        /// </summary>
        private static void AddSampledBoundaryPave(List<BRepSectionBoundaryPave> paves, Face face,
            Edge boundaryEdge, ICurve2D boundaryCurve, ICurve2D sectionCurve, ICurve sectionCurve3D,
            double sectionParameter, double boundaryParameter, double uvTolerance, double parameterTolerance,
            double precision)
        {
            try
            {
                if (!IsUnitParameter(sectionParameter, parameterTolerance * 10.0) ||
                    !IsUnitParameter(boundaryParameter, parameterTolerance * 10.0))
                {
                    return;
                }
                sectionParameter = Clamp01(sectionParameter);
                boundaryParameter = Clamp01(boundaryParameter);

                GeoPoint2D sectionPoint = sectionCurve.PointAt(sectionParameter);
                GeoPoint2D boundaryPoint = boundaryCurve.PointAt(boundaryParameter);
                if ((sectionPoint | boundaryPoint) > uvTolerance * 10.0)
                    return;

                if (sectionCurve3D != null)
                {
                    GeoPoint surfaceSectionPoint = face.Surface.PointAt(sectionPoint);
                    GeoPoint curvePoint = sectionCurve3D.PointAt(sectionParameter);
                    double consistencyTol = SectionPcurveConsistencyTolerance(face, sectionCurve3D, precision);
                    if ((surfaceSectionPoint | curvePoint) > consistencyTol)
                        return;
                }

                AddBoundaryPave(paves, new BRepSectionBoundaryPave(face, boundaryEdge, sectionParameter,
                        boundaryParameter, boundaryPoint),
                    uvTolerance, parameterTolerance);
            }
            catch
            {
            }
        }

        private static bool UseRobust2DBoundaryPaves()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_SECTION_2D_CLOSEST_PAVES");
                return value == "1" || String.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Closest-approach pave search: 33 section samples are projected onto the boundary pcurve
        /// and 33 boundary samples onto the section pcurve. Each pair is refined and kept only if
        /// the curves truly touch in uv and in model space.
        /// </summary>
        private static void AddBoundaryPavesFrom2DClosestApproach(List<BRepSectionBoundaryPave> paves, Face face,
            Edge boundaryEdge, ICurve2D boundaryCurve, ICurve2D sectionCurve, ICurve sectionCurve3D, double precision)
        {
            if (paves == null || face?.Surface == null || boundaryEdge == null || boundaryCurve == null || sectionCurve == null)
                return;

            double uvTol = RobustBoundaryPaveUvTolerance(face, precision);
            double modelTol = ModelBoundaryPaveTolerance(face, sectionCurve3D, boundaryEdge.Curve3D, precision);
            double parameterTolerance = ParameterTolerance(sectionCurve3D, precision);

            const int samples = 32;
            for (int i = 0; i <= samples; ++i)
            {
                double sectionParameter = (double)i / (double)samples;
                TryAddClosestBoundaryPaveFromSection(paves, face, boundaryEdge, boundaryCurve, sectionCurve, sectionCurve3D,
                    sectionParameter, uvTol, modelTol, parameterTolerance, precision);

                double boundaryParameter = (double)i / (double)samples;
                TryAddClosestBoundaryPaveFromBoundary(paves, face, boundaryEdge, boundaryCurve, sectionCurve, sectionCurve3D,
                    boundaryParameter, uvTol, modelTol, parameterTolerance, precision);
            }
        }

        /// <summary>
        /// Starts a closest-approach refinement from one sampled section parameter, using its
        /// projection onto the boundary pcurve; the projected parameter must be near [0, 1].
        /// </summary>
        private static bool TryAddClosestBoundaryPaveFromSection(List<BRepSectionBoundaryPave> paves, Face face,
            Edge boundaryEdge, ICurve2D boundaryCurve, ICurve2D sectionCurve, ICurve sectionCurve3D,
            double sectionParameter, double uvTolerance, double modelTolerance, double parameterTolerance, double precision)
        {
            try
            {
                if (!IsUnitParameter(sectionParameter, parameterTolerance))
                    return false;

                sectionParameter = Clamp01(sectionParameter);
                GeoPoint2D sectionPoint = sectionCurve.PointAt(sectionParameter);
                double boundaryParameter = boundaryCurve.PositionOf(sectionPoint);
                if (!IsUnitParameter(boundaryParameter, parameterTolerance * 10.0))
                    return false;

                boundaryParameter = Clamp01(boundaryParameter);
                return TryAddClosestBoundaryPave(paves, face, boundaryEdge, boundaryCurve, sectionCurve, sectionCurve3D,
                    sectionParameter, boundaryParameter, uvTolerance, modelTolerance, parameterTolerance, precision);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Mirror of the previous method: starts from a sampled boundary parameter and its
        /// projection onto the section pcurve.
        /// </summary>
        private static bool TryAddClosestBoundaryPaveFromBoundary(List<BRepSectionBoundaryPave> paves, Face face,
            Edge boundaryEdge, ICurve2D boundaryCurve, ICurve2D sectionCurve, ICurve sectionCurve3D,
            double boundaryParameter, double uvTolerance, double modelTolerance, double parameterTolerance, double precision)
        {
            try
            {
                if (!IsUnitParameter(boundaryParameter, parameterTolerance))
                    return false;

                boundaryParameter = Clamp01(boundaryParameter);
                GeoPoint2D boundaryPoint = boundaryCurve.PointAt(boundaryParameter);
                double sectionParameter = sectionCurve.PositionOf(boundaryPoint);
                if (!IsUnitParameter(sectionParameter, parameterTolerance * 10.0))
                    return false;

                sectionParameter = Clamp01(sectionParameter);
                return TryAddClosestBoundaryPave(paves, face, boundaryEdge, boundaryCurve, sectionCurve, sectionCurve3D,
                    sectionParameter, boundaryParameter, uvTolerance, modelTolerance, parameterTolerance, precision);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Refines a pair of parameters to the closest uv approach and then checks it. The uv
        /// distance must be within the uv tolerance, both parameters within ten parameter
        /// tolerances of [0, 1], and the two surface points within the model tolerance. When a 3D
        /// curve is known, it must also agree with the section pcurve at that parameter.
        /// </summary>
        private static bool TryAddClosestBoundaryPave(List<BRepSectionBoundaryPave> paves, Face face,
            Edge boundaryEdge, ICurve2D boundaryCurve, ICurve2D sectionCurve, ICurve sectionCurve3D,
            double sectionParameter, double boundaryParameter, double uvTolerance, double modelTolerance,
            double parameterTolerance, double precision)
        {
            try
            {
                double distance;
                if (!TryRefineClosestBoundaryPave(sectionCurve, boundaryCurve, ref sectionParameter, ref boundaryParameter, out distance))
                    return false;
                if (distance > uvTolerance)
                    return false;
                if (!IsUnitParameter(sectionParameter, parameterTolerance * 10.0) ||
                    !IsUnitParameter(boundaryParameter, parameterTolerance * 10.0))
                {
                    return false;
                }
                sectionParameter = Clamp01(sectionParameter);
                boundaryParameter = Clamp01(boundaryParameter);

                GeoPoint2D sectionPoint = sectionCurve.PointAt(sectionParameter);
                GeoPoint2D boundaryPoint = boundaryCurve.PointAt(boundaryParameter);
                GeoPoint surfaceSectionPoint = face.Surface.PointAt(sectionPoint);
                GeoPoint surfaceBoundaryPoint = face.Surface.PointAt(boundaryPoint);
                double surfaceGap = surfaceSectionPoint | surfaceBoundaryPoint;
                double robustModelTol = SectionPaveModelTolerance(face, sectionCurve3D, boundaryEdge.Curve3D,
                    precision, modelTolerance);
                if (surfaceGap > robustModelTol)
                    return false;

                if (sectionCurve3D != null)
                {
                    GeoPoint curvePoint = sectionCurve3D.PointAt(sectionParameter);
                    double consistencyTol = SectionPcurveConsistencyTolerance(face, sectionCurve3D, precision);
                    if ((curvePoint | surfaceSectionPoint) > consistencyTol)
                        return false;
                }

                AddBoundaryPave(paves, new BRepSectionBoundaryPave(face, boundaryEdge, sectionParameter,
                        boundaryParameter, boundaryPoint),
                    uvTolerance, parameterTolerance);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Alternating projection: the section point is projected onto the boundary, then the
        /// boundary point back onto the section. Each move is kept only if it lowers the distance
        /// by more than 1e-12. It stops after 10 rounds or a round with no gain.
        /// </summary>
        private static bool TryRefineClosestBoundaryPave(ICurve2D sectionCurve, ICurve2D boundaryCurve,
            ref double sectionParameter, ref double boundaryParameter, out double distance)
        {
            distance = Double.PositiveInfinity;
            if (sectionCurve == null || boundaryCurve == null)
                return false;
            if (!IsFiniteParameter(sectionParameter) || !IsFiniteParameter(boundaryParameter))
                return false;

            sectionParameter = Clamp01(sectionParameter);
            boundaryParameter = Clamp01(boundaryParameter);
            double originalSection = sectionParameter;
            double originalBoundary = boundaryParameter;
            double current = ClosestBoundaryPaveDistance(sectionCurve, boundaryCurve, sectionParameter, boundaryParameter);
            for (int iteration = 0; iteration < 10; ++iteration)
            {
                bool improved = false;
                try
                {
                    GeoPoint2D currentSectionPoint = sectionCurve.PointAt(originalSection);
                    double projectedBoundary = boundaryCurve.PositionOf(currentSectionPoint);
                    if (IsFiniteParameter(projectedBoundary))
                    {
                        projectedBoundary = Clamp01(projectedBoundary);
                        double d = ClosestBoundaryPaveDistance(sectionCurve, boundaryCurve, originalSection, projectedBoundary);
                        if (d + 1e-12 < current)
                        {
                            current = d;
                            originalBoundary = projectedBoundary;
                            improved = true;
                        }
                    }
                }
                catch
                {
                }

                try
                {
                    GeoPoint2D currentBoundaryPoint = boundaryCurve.PointAt(originalBoundary);
                    double projectedSection = sectionCurve.PositionOf(currentBoundaryPoint);
                    if (IsFiniteParameter(projectedSection))
                    {
                        projectedSection = Clamp01(projectedSection);
                        double d = ClosestBoundaryPaveDistance(sectionCurve, boundaryCurve, projectedSection, originalBoundary);
                        if (d + 1e-12 < current)
                        {
                            current = d;
                            originalSection = projectedSection;
                            improved = true;
                        }
                    }
                }
                catch
                {
                }

                if (!improved)
                    break;
            }

            sectionParameter = originalSection;
            boundaryParameter = originalBoundary;
            distance = current;
            return IsFiniteParameter(distance);
        }

        /// <summary>
        /// uv distance between the two curves at clamped parameters, or infinity when either
        /// evaluation fails.
        /// </summary>
        private static double ClosestBoundaryPaveDistance(ICurve2D sectionCurve, ICurve2D boundaryCurve,
            double sectionParameter, double boundaryParameter)
        {
            try
            {
                GeoPoint2D sectionPoint = sectionCurve.PointAt(Clamp01(sectionParameter));
                GeoPoint2D boundaryPoint = boundaryCurve.PointAt(Clamp01(boundaryParameter));
                return sectionPoint | boundaryPoint;
            }
            catch
            {
                return Double.PositiveInfinity;
            }
        }

        /// <summary>
        /// Robust uv tolerance: max(20 x UvTolerance, 1e-6), then held between 1e-5 x domain size
        /// and max(1e-3 x size, 1e-4). For example, domain size 10 and precision 1e-6 give
        /// UvTolerance 1e-4, then 2e-3, which lies inside [1e-4, 1e-2].
        /// </summary>
        private static double RobustBoundaryPaveUvTolerance(Face face, double precision)
        {
            double tolerance = Math.Max(UvTolerance(face, precision) * 20.0, 1.0e-6);
            try
            {
                BoundingRect area = face.Area.GetExtent();
                double size = Math.Max(Math.Abs(area.Width), Math.Abs(area.Height));
                if (size > 0.0)
                {
                    tolerance = Math.Max(tolerance, size * 1.0e-5);
                    tolerance = Math.Min(tolerance, Math.Max(size * 1.0e-3, 1.0e-4));
                }
            }
            catch
            {
            }
            return tolerance;
        }

        /// <summary>
        /// Model tolerance for pave checks: max(20 x modelTolerance, 1000 x precision), held
        /// between 1e-5 and 1e-3 of the combined size of the face and both curve ends. The upper
        /// bound is applied last, so it wins if the two conflict. The result is at least 1000 x
        /// eps.
        /// </summary>
        private static double SectionPaveModelTolerance(Face face, ICurve sectionCurve3D, ICurve boundaryCurve3D,
            double precision, double modelTolerance)
        {
            double tolerance = Math.Max(modelTolerance * 20.0, precision * 1000.0);
            try
            {
                BoundingCube extent = BoundingCube.EmptyBoundingCube;
                if (face != null)
                    extent.MinMax(face.GetExtent(0.0));
                if (sectionCurve3D != null)
                {
                    extent.MinMax(sectionCurve3D.StartPoint);
                    extent.MinMax(sectionCurve3D.EndPoint);
                }
                if (boundaryCurve3D != null)
                {
                    extent.MinMax(boundaryCurve3D.StartPoint);
                    extent.MinMax(boundaryCurve3D.EndPoint);
                }
                if (!extent.IsEmpty)
                {
                    double size = Math.Max(extent.Size, 1.0);
                    tolerance = Math.Max(tolerance, size * 1.0e-5);
                    tolerance = Math.Min(tolerance, size * 1.0e-3);
                }
            }
            catch
            {
            }
            return Math.Max(tolerance, Precision.eps * 1000.0);
        }

        /// <summary>
        /// Tolerance for a pcurve agreeing with its 3D curve: max(1000 x precision, 1e-5), held
        /// between 1e-5 and 2e-3 of the size of the face and the section's ends, and at least 1000
        /// x eps.
        /// </summary>
        private static double SectionPcurveConsistencyTolerance(Face face, ICurve sectionCurve3D, double precision)
        {
            double tolerance = Math.Max(precision * 1000.0, 1.0e-5);
            try
            {
                BoundingCube extent = BoundingCube.EmptyBoundingCube;
                if (face != null)
                    extent.MinMax(face.GetExtent(0.0));
                if (sectionCurve3D != null)
                {
                    extent.MinMax(sectionCurve3D.StartPoint);
                    extent.MinMax(sectionCurve3D.EndPoint);
                }
                if (!extent.IsEmpty)
                {
                    double size = Math.Max(extent.Size, 1.0);
                    tolerance = Math.Max(tolerance, size * 1.0e-5);
                    tolerance = Math.Min(tolerance, size * 2.0e-3);
                }
            }
            catch
            {
            }
            return Math.Max(tolerance, Precision.eps * 1000.0);
        }

        /// <summary>
        /// Adds paves where the section's 3D curve meets the boundary edge's 3D curve. It also
        /// probes the four end points: boundary start and end with boundary hints 0 and 1, and
        /// section start and end with section hints 0 and 1. This catches touches at the ends that
        /// an intersection can miss.
        /// </summary>
        private static void AddBoundaryPavesFrom3DIntersections(List<BRepSectionBoundaryPave> paves, Face face,
            Edge boundaryEdge, ICurve2D boundaryCurve, ICurve2D sectionCurve, ICurve sectionCurve3D, double precision)
        {
            if (paves == null || face?.Surface == null || boundaryEdge?.Curve3D == null || boundaryCurve == null ||
                sectionCurve == null || sectionCurve3D == null)
            {
                return;
            }

            double modelTol = ModelBoundaryPaveTolerance(face, sectionCurve3D, boundaryEdge.Curve3D, precision);
            double parameterTolerance = ParameterTolerance(sectionCurve3D, precision);
            try
            {
                double[] sectionHints;
                double[] boundaryHints;
                GeoPoint[] intersections;
                if (Curves.Intersect(sectionCurve3D, boundaryEdge.Curve3D, out sectionHints, out boundaryHints, out intersections) > 0 &&
                    intersections != null)
                {
                    for (int i = 0; i < intersections.Length; ++i)
                    {
                        double sectionHint = sectionHints != null && i < sectionHints.Length ? sectionHints[i] : Double.NaN;
                        double boundaryHint = boundaryHints != null && i < boundaryHints.Length ? boundaryHints[i] : Double.NaN;
                        TryAddBoundaryPaveFrom3DPoint(paves, face, boundaryEdge, boundaryCurve, sectionCurve, sectionCurve3D,
                            intersections[i], sectionHint, boundaryHint, modelTol, parameterTolerance, precision);
                    }
                }
            }
            catch
            {
            }

            TryAddBoundaryPaveFrom3DPoint(paves, face, boundaryEdge, boundaryCurve, sectionCurve, sectionCurve3D,
                boundaryEdge.Curve3D.StartPoint, Double.NaN, 0.0, modelTol, parameterTolerance, precision);
            TryAddBoundaryPaveFrom3DPoint(paves, face, boundaryEdge, boundaryCurve, sectionCurve, sectionCurve3D,
                boundaryEdge.Curve3D.EndPoint, Double.NaN, 1.0, modelTol, parameterTolerance, precision);
            TryAddBoundaryPaveFrom3DPoint(paves, face, boundaryEdge, boundaryCurve, sectionCurve, sectionCurve3D,
                sectionCurve3D.StartPoint, 0.0, Double.NaN, modelTol, parameterTolerance, precision);
            TryAddBoundaryPaveFrom3DPoint(paves, face, boundaryEdge, boundaryCurve, sectionCurve, sectionCurve3D,
                sectionCurve3D.EndPoint, 1.0, Double.NaN, modelTol, parameterTolerance, precision);
        }

        /// <summary>
        /// Turns a 3D point into a pave. The point must lie within the model tolerance of both 3D
        /// curves. Its section parameter comes from the face uv, and its boundary parameter from
        /// the hint or from projection. Both pcurves' surface points must land on the point, and
        /// the section's uv match must be within ten robust uv tolerances.
        /// </summary>
        private static bool TryAddBoundaryPaveFrom3DPoint(List<BRepSectionBoundaryPave> paves, Face face,
            Edge boundaryEdge, ICurve2D boundaryCurve, ICurve2D sectionCurve, ICurve sectionCurve3D,
            GeoPoint point, double sectionParameterHint, double boundaryParameterHint,
            double modelTolerance, double parameterTolerance, double precision)
        {
            if (paves == null || face?.Surface == null || boundaryEdge?.Curve3D == null || boundaryCurve == null ||
                sectionCurve == null || sectionCurve3D == null)
            {
                return false;
            }

            try
            {
                if (sectionCurve3D.DistanceTo(point) > modelTolerance)
                    return false;
                if (boundaryEdge.Curve3D.DistanceTo(point) > modelTolerance)
                    return false;

                GeoPoint2D facePoint = ProjectPoint(face, point);
                double sectionParameter;
                double sectionUvDistance;
                sectionParameter = SectionParameterFromPCurve(sectionCurve, facePoint, sectionParameterHint,
                    parameterTolerance, out sectionUvDistance);
                if (!IsUnitParameter(sectionParameter, parameterTolerance * 10.0))
                    return false;
                sectionParameter = Clamp01(sectionParameter);

                GeoPoint2D sectionPoint = sectionCurve.PointAt(sectionParameter);
                GeoPoint surfaceSectionPoint = face.Surface.PointAt(sectionPoint);
                if ((surfaceSectionPoint | point) > modelTolerance)
                    return false;
                if (sectionUvDistance > RobustBoundaryPaveUvTolerance(face, precision) * 10.0)
                    return false;

                double boundaryParameter = boundaryParameterHint;
                // A hint outside [0, 1] (including NaN) is replaced by projecting the face uv onto
                // the boundary pcurve.
                if (!IsUnitParameter(boundaryParameter, parameterTolerance))
                {
                    try { boundaryParameter = boundaryCurve.PositionOf(facePoint); }
                    catch { boundaryParameter = Double.NaN; }
                }
                if (!IsUnitParameter(boundaryParameter, parameterTolerance))
                    return false;
                boundaryParameter = Clamp01(boundaryParameter);

                GeoPoint2D boundaryPoint = boundaryCurve.PointAt(boundaryParameter);
                GeoPoint surfaceBoundaryPoint = face.Surface.PointAt(boundaryPoint);
                if ((surfaceBoundaryPoint | point) > modelTolerance)
                    return false;

                try
                {
                    GeoPoint2D trimmedPoint = sectionCurve.PointAt(sectionParameter);
                    GeoPoint curvePoint = face.Surface.PointAt(trimmedPoint);
                    if ((curvePoint | point) > modelTolerance)
                        return false;
                }
                catch
                {
                    return false;
                }

                AddBoundaryPave(paves, new BRepSectionBoundaryPave(face, boundaryEdge, sectionParameter,
                        boundaryParameter, boundaryPoint),
                    UvTolerance(face, precision), parameterTolerance);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Section pcurve parameter for a face uv. PositionOf is tried first, then a closest-point
        /// search replaces it when nearer, and finally the hint is used if neither lies near [0,
        /// 1]. uvDistance reports how far the chosen parameter's point lies from facePoint; NaN
        /// means no usable parameter.
        /// </summary>
        private static double SectionParameterFromPCurve(ICurve2D sectionCurve, GeoPoint2D facePoint,
            double parameterHint, double parameterTolerance, out double uvDistance)
        {
            uvDistance = Double.PositiveInfinity;
            if (sectionCurve == null)
                return Double.NaN;

            double result = Double.NaN;
            try
            {
                double positionParameter = sectionCurve.PositionOf(facePoint);
                if (IsUnitParameter(positionParameter, parameterTolerance * 10.0))
                {
                    positionParameter = Clamp01(positionParameter);
                    GeoPoint2D positionPoint = sectionCurve.PointAt(positionParameter);
                    uvDistance = positionPoint | facePoint;
                    result = positionParameter;
                }
            }
            catch
            {
            }

            double closestParameter;
            double closestDistance;
            if (TryCurve2DClosestParameter(sectionCurve, facePoint, out closestParameter, out closestDistance) &&
                closestDistance < uvDistance)
            {
                result = closestParameter;
                uvDistance = closestDistance;
            }

            if (IsUnitParameter(result, parameterTolerance * 10.0))
                return Clamp01(result);

            if (IsUnitParameter(parameterHint, parameterTolerance * 10.0))
            {
                try
                {
                    double clamped = Clamp01(parameterHint);
                    GeoPoint2D hintPoint = sectionCurve.PointAt(clamped);
                    uvDistance = hintPoint | facePoint;
                    return clamped;
                }
                catch
                {
                }
            }

            return Double.NaN;
        }

        /// <summary>
        /// Model tolerance for boundary paves: max(1000 x precision, 1e-6), held between 1e-7 and
        /// 1e-5 of the size of the face and the curves' ends, and at least 1000 x eps. For example,
        /// precision 1e-6 with size 100 gives 1e-3.
        /// </summary>
        private static double ModelBoundaryPaveTolerance(Face face, ICurve sectionCurve3D, ICurve boundaryCurve3D,
            double precision)
        {
            double tolerance = Math.Max(precision * 1000.0, 1.0e-6);
            try
            {
                BoundingCube extent = BoundingCube.EmptyBoundingCube;
                if (face != null)
                    extent.MinMax(face.GetExtent(0.0));
                if (sectionCurve3D != null)
                {
                    extent.MinMax(sectionCurve3D.StartPoint);
                    extent.MinMax(sectionCurve3D.EndPoint);
                }
                if (boundaryCurve3D != null)
                {
                    extent.MinMax(boundaryCurve3D.StartPoint);
                    extent.MinMax(boundaryCurve3D.EndPoint);
                }
                if (!extent.IsEmpty)
                {
                    double size = Math.Max(extent.Size, 1.0);
                    tolerance = Math.Max(tolerance, size * 1.0e-7);
                    tolerance = Math.Min(tolerance, size * 1.0e-5);
                }
            }
            catch
            {
            }
            return Math.Max(tolerance, Precision.eps * 1000.0);
        }

        /// <summary>
        /// Adds every pave's section parameter as a split point, with a parameter tolerance that
        /// ignores curve length.
        /// </summary>
        private static void AddBoundaryPaveParameters(List<BRepSectionBoundaryPave> boundaryPaves, double precision,
            List<double> parameters)
        {
            if (boundaryPaves == null || parameters == null)
                return;

            double tol = ParameterTolerance(null, precision);
            for (int i = 0; i < boundaryPaves.Count; ++i)
                AddParameter(parameters, boundaryPaves[i].SectionParameter, tol);
        }

        /// <summary>
        /// Keeps the paves whose section parameter lies in the interval, widened by the tolerance,
        /// and remaps them to the trimmed curve. The linear estimate (p - from) / span is replaced
        /// by the closest parameter of the pave's uv on the trimmed pcurve. Paves too far from that
        /// pcurve, or whose surface points disagree with the trimmed 3D curve, are dropped. New
        /// pave objects are returned, so the inputs stay unchanged.
        /// </summary>
        private static IReadOnlyList<BRepSectionBoundaryPave> BoundaryPavesInInterval(List<BRepSectionBoundaryPave> boundaryPaves,
            Interval interval, double parameterTolerance, ICurve trimmedSectionCurve3D, ICurve2D trimmedSectionCurve, Face face, double precision)
        {
            if (boundaryPaves == null || boundaryPaves.Count == 0)
                return Array.Empty<BRepSectionBoundaryPave>();

            List<BRepSectionBoundaryPave> result = new List<BRepSectionBoundaryPave>();
            double span = interval.To - interval.From;
            if (span <= parameterTolerance)
                return result;

            for (int i = 0; i < boundaryPaves.Count; ++i)
            {
                BRepSectionBoundaryPave pave = boundaryPaves[i];
                double p = pave.SectionParameter;
                if (p < interval.From - parameterTolerance || p > interval.To + parameterTolerance)
                    continue;
                // Linear remap: for the interval [0.2, 0.6] a pave at 0.5 becomes 0.75.
                double localParameter = Clamp01((p - interval.From) / span);
                if (trimmedSectionCurve != null)
                {
                    double foundParameter;
                    // If neither the closest-point search nor PositionOf yields a distance, it
                    // stays infinite and the pave is dropped below.
                    double foundDistance = Double.PositiveInfinity;
                    if (TryCurve2DClosestParameter(trimmedSectionCurve, pave.FacePoint, out foundParameter, out foundDistance))
                    {
                        localParameter = Clamp01(foundParameter);
                    }
                    else
                    {
                        try
                        {
                            double trimmedParameter = trimmedSectionCurve.PositionOf(pave.FacePoint);
                            if (IsUnitParameter(trimmedParameter, parameterTolerance * 10.0))
                            {
                                localParameter = Clamp01(trimmedParameter);
                                foundDistance = trimmedSectionCurve.PointAt(localParameter) | pave.FacePoint;
                            }
                        }
                        catch
                        {
                        }
                    }
                    double uvTol = face == null ? Math.Max(precision * 100.0, 1.0e-6) : RobustBoundaryPaveUvTolerance(face, precision) * 10.0;
                    if (foundDistance > uvTol)
                        continue;
                }
                if (trimmedSectionCurve3D != null && trimmedSectionCurve != null && face?.Surface != null)
                {
                    try
                    {
                        GeoPoint curveSectionPoint = trimmedSectionCurve3D.PointAt(localParameter);
                        GeoPoint surfaceSectionPoint = face.Surface.PointAt(trimmedSectionCurve.PointAt(localParameter));
                        GeoPoint surfacePavePoint = face.Surface.PointAt(pave.FacePoint);
                        double modelTol = ModelBoundaryPaveTolerance(face, trimmedSectionCurve3D, pave.BoundaryEdge?.Curve3D, precision);
                        double sectionModelTol = SectionPaveModelTolerance(face, trimmedSectionCurve3D,
                            pave.BoundaryEdge?.Curve3D, precision, modelTol);
                        if ((curveSectionPoint | surfaceSectionPoint) > sectionModelTol)
                            continue;
                        if ((curveSectionPoint | surfacePavePoint) > sectionModelTol)
                            continue;
                    }
                    catch
                    {
                        continue;
                    }
                }
                result.Add(new BRepSectionBoundaryPave(pave.Face, pave.BoundaryEdge, localParameter,
                    pave.BoundaryParameter, pave.FacePoint));
            }
            return result;
        }

        /// <summary>
        /// Appends a pave unless one already exists on the same boundary edge (by reference) with a
        /// section parameter within parameterTolerance and a uv within uvTolerance. The first pave
        /// recorded wins.
        /// </summary>
        private static void AddBoundaryPave(List<BRepSectionBoundaryPave> paves, BRepSectionBoundaryPave pave,
            double uvTolerance, double parameterTolerance)
        {
            if (paves == null || pave == null)
                return;

            for (int i = 0; i < paves.Count; ++i)
            {
                if (Math.Abs(paves[i].SectionParameter - pave.SectionParameter) <= parameterTolerance &&
                    ReferenceEquals(paves[i].BoundaryEdge, pave.BoundaryEdge) &&
                    (paves[i].FacePoint | pave.FacePoint) <= uvTolerance)
                {
                    return;
                }
            }
            paves.Add(pave);
        }

        /// <summary>
        /// Adds a pave at one end of a trimmed edge (parameter 0 or 1) when that end lies on a
        /// boundary edge of the face. The surface points of the end and of the nearest boundary
        /// point must agree within the section pave tolerance.
        /// </summary>
        private static void AddEndpointBoundaryPave(List<BRepSectionBoundaryPave> paves, Face face, ICurve sectionCurve3D,
            ICurve2D sectionCurve, double sectionParameter, double precision)
        {
            if (paves == null || face == null || sectionCurve == null)
                return;

            GeoPoint2D point;
            try { point = sectionCurve.PointAt(sectionParameter); }
            catch { return; }

            Edge boundaryEdge;
            double boundaryParameter;
            GeoPoint2D boundaryPoint;
            if (!TryFindBoundaryPave(face, point, precision, out boundaryEdge, out boundaryParameter, out boundaryPoint))
                return;
            try
            {
                GeoPoint surfaceSectionPoint = face.Surface.PointAt(point);
                GeoPoint surfaceBoundaryPoint = face.Surface.PointAt(boundaryPoint);
                double modelTol = ModelBoundaryPaveTolerance(face, sectionCurve3D, boundaryEdge?.Curve3D, precision);
                double sectionModelTol = SectionPaveModelTolerance(face, sectionCurve3D, boundaryEdge?.Curve3D,
                    precision, modelTol);
                if ((surfaceSectionPoint | surfaceBoundaryPoint) > sectionModelTol)
                    return;
            }
            catch
            {
                return;
            }
            AddBoundaryPave(paves, new BRepSectionBoundaryPave(face, boundaryEdge, sectionParameter, boundaryParameter, boundaryPoint),
                UvTolerance(face, precision), ParameterTolerance(null, precision));
        }

        /// <summary>
        /// Nearest boundary edge of the face to a uv point, judged by the closest point on each
        /// edge's pcurve for this face. It fails when no pcurve is available or the best distance
        /// exceeds max(10 x uv tolerance, 1e-6).
        /// </summary>
        private static bool TryFindBoundaryPave(Face face, GeoPoint2D point, double precision,
            out Edge boundaryEdge, out double boundaryParameter, out GeoPoint2D boundaryPoint)
        {
            boundaryEdge = null;
            boundaryParameter = 0.0;
            boundaryPoint = point;

            Edge[] edges;
            try { edges = face.AllEdges; }
            catch { return false; }
            if (edges == null)
                return false;

            double uvTol = UvTolerance(face, precision);
            double maxDistance = Math.Max(uvTol * 10.0, 1.0e-6);
            double bestDistance = Double.MaxValue;
            double bestParameter = 0.0;
            GeoPoint2D bestPoint = point;
            Edge bestEdge = null;

            for (int i = 0; i < edges.Length; ++i)
            {
                Edge edge = edges[i];
                if (edge == null)
                    continue;
                ICurve2D curve2D = null;
                try { curve2D = edge.Curve2D(face); }
                catch { }
                if (curve2D == null)
                    continue;
                try
                {
                    double parameter;
                    double d;
                    GeoPoint2D projected;
                    if (TryCurve2DClosestParameter(curve2D, point, out parameter, out d))
                    {
                        parameter = Clamp01(parameter);
                    }
                    else
                    {
                        parameter = Clamp01(curve2D.PositionOf(point));
                        GeoPoint2D projectedByParameter = curve2D.PointAt(parameter);
                        d = projectedByParameter | point;
                    }
                    // The distance is always recomputed at the clamped parameter, so both search
                    // branches are compared on the same basis.
                    projected = curve2D.PointAt(parameter);
                    d = projected | point;
                    if (d < bestDistance)
                    {
                        bestDistance = d;
                        bestParameter = parameter;
                        bestPoint = projected;
                        bestEdge = edge;
                    }
                }
                catch
                {
                }
            }

            if (bestEdge == null || bestDistance > maxDistance)
                return false;
            boundaryEdge = bestEdge;
            boundaryParameter = bestParameter;
            boundaryPoint = bestPoint;
            return true;
        }

        /// <summary>
        /// Adds the curve parameter of each seed lying within max(100 x precision, 1e-6) of the
        /// curve; seeds that cannot be located are skipped.
        /// </summary>
        private static void AddSeedPointPaves(ICurve curve3D, IEnumerable<GeoPoint> seedPoints, double precision,
            List<double> parameters)
        {
            if (curve3D == null || seedPoints == null || parameters == null)
                return;

            double projectionTol = Math.Max(precision * 100.0, 1.0e-6);
            double parameterTolerance = ParameterTolerance(curve3D, precision);
            foreach (GeoPoint wire in seedPoints)
            {
                try
                {
                    if (curve3D.DistanceTo(wire) > projectionTol)
                        continue;
                    AddParameter(parameters, curve3D.PositionOf(wire), parameterTolerance);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Filters to finite parameters near [0, 1], clamps, sorts, drops values within tolerance
        /// of the previous kept one, and makes sure 0 and 1 are present. For example, [0.5,
        /// 0.50000001, 1.00000005, -5] with tolerance 1e-7 becomes [0, 0.5, 1].
        /// </summary>
        private static List<double> UniqueSortedParameters(List<double> parameters, double tolerance)
        {
            List<double> values = new List<double>();
            if (parameters == null)
                return values;
            for (int i = 0; i < parameters.Count; ++i)
            {
                double p = parameters[i];
                if (IsFiniteParameter(p) && IsUnitParameter(p, tolerance))
                    values.Add(Clamp01(p));
            }
            values.Sort();

            List<double> unique = new List<double>();
            for (int i = 0; i < values.Count; ++i)
            {
                if (unique.Count == 0 || Math.Abs(values[i] - unique[unique.Count - 1]) > tolerance)
                    unique.Add(values[i]);
            }

            if (unique.Count == 0 || unique[0] > tolerance)
                unique.Insert(0, 0.0);
            if (unique[unique.Count - 1] < 1.0 - tolerance)
                unique.Add(1.0);
            return unique;
        }

        /// <summary>
        /// Merges consecutive intervals whose gap is at most the tolerance; the input must already
        /// be in ascending order. For example, [0.1,0.3], [0.3,0.5] and [0.7,0.9] become [0.1,0.5]
        /// and [0.7,0.9].
        /// </summary>
        private static List<Interval> MergeAdjacentIntervals(List<Interval> intervals, double tolerance)
        {
            if (intervals == null || intervals.Count < 2)
                return intervals ?? new List<Interval>();

            List<Interval> result = new List<Interval>();
            Interval current = intervals[0];
            for (int i = 1; i < intervals.Count; ++i)
            {
                Interval next = intervals[i];
                if (next.From - current.To <= tolerance)
                {
                    current = new Interval(current.From, next.To);
                    continue;
                }
                result.Add(current);
                current = next;
            }
            result.Add(current);
            return result;
        }

        /// <summary>
        /// Appends a clamped parameter unless it is non-finite, outside [0, 1] beyond the
        /// tolerance, or within tolerance of a value already in the list; a linear scan suffices
        /// for these short lists.
        /// </summary>
        private static void AddParameter(List<double> parameters, double parameter, double tolerance)
        {
            if (!IsFiniteParameter(parameter))
                return;
            if (!IsUnitParameter(parameter, tolerance))
                return;
            parameter = Clamp01(parameter);
            for (int i = 0; i < parameters.Count; ++i)
                if (Math.Abs(parameters[i] - parameter) <= tolerance)
                    return;
            parameters.Add(parameter);
        }

        /// <summary>
        /// Bisects between a sample with state inside0 and one with state inside1; they must
        /// differ. After 24 halvings a 1/96 bracket shrinks to about 6.2e-10. a always keeps
        /// inside0's state and b the other state, so returning b when inside1 is true (otherwise a)
        /// gives the endpoint on the inside side.
        /// </summary>
        private static double RefineBoundary(Face firstFace, Face secondFace, ICurve curve3D, ICurve2D curveOnFirst,
            ICurve2D curveOnSecond,
            double t0, double t1, bool inside0, bool inside1, double precision)
        {
            double a = t0;
            double b = t1;
            bool insideA = inside0;
            for (int i = 0; i < 24; ++i)
            {
                double t = 0.5 * (a + b);
                bool insideT = IsInsideBoth(firstFace, secondFace, curve3D, curveOnFirst, curveOnSecond, t, precision);
                if (insideT == insideA)
                {
                    a = t;
                    insideA = insideT;
                }
                else
                {
                    b = t;
                }
            }
            return inside1 ? b : a;
        }

        /// <summary>
        /// Tests a curve parameter against both faces. The pcurves are evaluated, shifted into each
        /// face's period, and checked for not lying outside the face area; the boundary itself
        /// counts as inside. If the pcurves throw, the 3D point is projected onto each face
        /// instead, and any further failure counts as outside.
        /// </summary>
        private static bool IsInsideBoth(Face firstFace, Face secondFace, ICurve curve3D, ICurve2D curveOnFirst, ICurve2D curveOnSecond,
            double parameter, double precision, Action<string> trace = null, bool traceDetail = false)
        {
            double tol = Math.Max(precision, Precision.eps * 1000.0);
            try
            {
                if (traceDetail && trace != null)
                    trace("section inside pointat start t=" + parameter.ToString("R") + " pcurves=" + (curveOnFirst?.GetType().Name ?? "null") + "/" + (curveOnSecond?.GetType().Name ?? "null"));
                GeoPoint2D uv1 = curveOnFirst.PointAt(parameter);
                GeoPoint2D uv2 = curveOnSecond.PointAt(parameter);
                if (traceDetail && trace != null)
                    trace("section inside pointat done t=" + parameter.ToString("R") + " uv1=" + uv1.x.ToString("R") + "," + uv1.y.ToString("R") + " uv2=" + uv2.x.ToString("R") + "," + uv2.y.ToString("R"));
                if (traceDetail && trace != null)
                    trace("section inside adjust start t=" + parameter.ToString("R"));
                SurfaceHelper.AdjustPeriodic(firstFace.Surface, firstFace.Area.GetExtent(), ref uv1);
                SurfaceHelper.AdjustPeriodic(secondFace.Surface, secondFace.Area.GetExtent(), ref uv2);
                if (traceDetail && trace != null)
                    trace("section inside adjust done t=" + parameter.ToString("R") + " uv1=" + uv1.x.ToString("R") + "," + uv1.y.ToString("R") + " uv2=" + uv2.x.ToString("R") + "," + uv2.y.ToString("R"));
                if (traceDetail && trace != null)
                    trace("section inside area1 start t=" + parameter.ToString("R"));
                bool inside1 = IsInsideFaceArea(firstFace, uv1, tol);
                if (traceDetail && trace != null)
                    trace("section inside area1 done t=" + parameter.ToString("R") + " inside=" + inside1);
                // The second face is not evaluated once the first already says outside.
                if (!inside1)
                    return false;
                if (traceDetail && trace != null)
                    trace("section inside area2 start t=" + parameter.ToString("R"));
                bool inside2 = IsInsideFaceArea(secondFace, uv2, tol);
                if (traceDetail && trace != null)
                    trace("section inside area2 done t=" + parameter.ToString("R") + " inside=" + inside2);
                return inside2;
            }
            catch
            {
                try
                {
                    if (traceDetail && trace != null)
                        trace("section inside fallback pointat start t=" + parameter.ToString("R"));
                    GeoPoint p = curve3D.PointAt(parameter);
                    GeoPoint2D uv1 = ProjectPoint(firstFace, p);
                    GeoPoint2D uv2 = ProjectPoint(secondFace, p);
                    return IsInsideFaceArea(firstFace, uv1, tol) && IsInsideFaceArea(secondFace, uv2, tol);
                }
                catch
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Treats both inside and on-boundary as inside. The tolerance is scaled again by
        /// UvTolerance for this face. If GetPosition throws, the lenient Contains check decides.
        /// </summary>
        private static bool IsInsideFaceArea(Face face, GeoPoint2D uv, double precision)
        {
            if (face?.Area == null)
                return false;

            try
            {
                double tol = UvTolerance(face, precision);
                Position position = face.Area.GetPosition(uv, tol);
                return position != Position.Outside;
            }
            catch
            {
                try { return face.Area.Contains(uv, true); }
                catch { return false; }
            }
        }

        /// <summary>
        /// Besides NaN and infinities, MinValue and MaxValue are rejected because this class uses
        /// them as "no value yet" markers, for example in TryGetSupportTrimInterval.
        /// </summary>
        private static bool IsFiniteParameter(double parameter)
        {
            return !Double.IsNaN(parameter) && !Double.IsInfinity(parameter) &&
                   parameter != Double.MinValue && parameter != Double.MaxValue;
        }

        /// <summary>
        /// Accepts parameters in [-tolerance, 1 + tolerance]; callers clamp them afterwards.
        /// </summary>
        private static bool IsUnitParameter(double parameter, double tolerance)
        {
            if (!IsFiniteParameter(parameter))
                return false;
            return parameter >= -tolerance && parameter <= 1.0 + tolerance;
        }

        private static double Clamp01(double parameter)
        {
            if (parameter < 0.0)
                return 0.0;
            if (parameter > 1.0)
                return 1.0;
            return parameter;
        }

        /// <summary>
        /// Normalized parameter tolerance equal to 10 x precision divided by the curve length, held
        /// in [1e-7, 1e-4]. For example, precision 1e-6 on a 50-unit curve gives 2e-7. A null, very
        /// short or failing curve keeps 1e-7.
        /// </summary>
        private static double ParameterTolerance(ICurve curve3D, double precision)
        {
            double tol = 1.0e-7;
            try
            {
                if (curve3D != null && curve3D.Length > precision)
                    tol = Math.Max(tol, Math.Min(1.0e-4, precision * 10.0 / curve3D.Length));
            }
            catch
            {
            }
            return tol;
        }

        /// <summary>
        /// uv tolerance: max(100 x precision, 1e-7), raised to 1e-8 of the larger side of the
        /// face's parameter extent.
        /// </summary>
        private static double UvTolerance(Face face, double precision)
        {
            double tol = Math.Max(precision * 100.0, 1.0e-7);
            try
            {
                BoundingRect extent = face.Area.GetExtent();
                double size = Math.Max(Math.Abs(extent.Width), Math.Abs(extent.Height));
                if (size > 0.0)
                    tol = Math.Max(tol, size * 1.0e-8);
            }
            catch
            {
            }
            return tol;
        }

        /// <summary>
        /// Surface projection shifted into the face's period and then refined by Gauss-Newton. A
        /// failed refinement keeps the unrefined uv, but a failure in the first projection or
        /// adjustment reaches the caller.
        /// </summary>
        private static GeoPoint2D ProjectPoint(Face face, GeoPoint point)
        {
            GeoPoint2D result = face.Surface.PositionOf(point);
            SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), ref result);
            try
            {
                result = RefineProjectedPoint(face, point, result);
                SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), ref result);
            }
            catch
            {
            }
            return result;
        }

        /// <summary>
        /// Gauss-Newton refinement of a surface projection. It solves the 2x2 normal equations [uu
        /// uv; uv vv] (du, dv) = (-e.u, -e.v), limits each step to a quarter of the domain span (at
        /// least 0.25), clamps the result into the domain, and stops as soon as a step does not
        /// reduce the distance. At most 12 iterations.
        /// </summary>
        private static GeoPoint2D RefineProjectedPoint(Face face, GeoPoint point, GeoPoint2D start)
        {
            if (face?.Surface == null)
                return start;

            BoundingRect domain = face.Area.GetExtent();
            GeoPoint2D current = start;
            double currentDistance;
            try
            {
                currentDistance = face.Surface.PointAt(current) | point;
            }
            catch
            {
                return start;
            }

            GeoPoint2D candidate = current;
            const int maximumIterations = 12;
            for (int iteration = 0; iteration < maximumIterations; ++iteration)
            {
                GeoPoint surfacePoint;
                GeoVector u;
                GeoVector v;
                try
                {
                    face.Surface.DerivationAt(candidate, out surfacePoint, out u, out v);
                }
                catch
                {
                    break;
                }

                GeoVector error = surfacePoint - point;
                double uu = u * u;
                double uv = u * v;
                double vv = v * v;
                double right1 = -(error * u);
                double right2 = -(error * v);
                double denominator = uu * vv - uv * uv;
                if (Math.Abs(denominator) <= Precision.eps)
                    break;

                double du = (right1 * vv - uv * right2) / denominator;
                double dv = (uu * right2 - uv * right1) / denominator;
                if (Double.IsNaN(du) || Double.IsNaN(dv) || Double.IsInfinity(du) || Double.IsInfinity(dv))
                    break;

                double spanU = Math.Abs(domain.Right - domain.Left);
                double spanV = Math.Abs(domain.Top - domain.Bottom);
                double maximumStepU = Math.Max(spanU, 1.0) * 0.25;
                double maximumStepV = Math.Max(spanV, 1.0) * 0.25;
                if (Math.Abs(du) > maximumStepU)
                    du = Math.Sign(du) * maximumStepU;
                if (Math.Abs(dv) > maximumStepV)
                    dv = Math.Sign(dv) * maximumStepV;
                if (Math.Abs(du) <= 1.0e-12 && Math.Abs(dv) <= 1.0e-12)
                    break;

                GeoPoint2D nextCandidate = new GeoPoint2D(candidate.x + du, candidate.y + dv);
                try { SurfaceHelper.AdjustPeriodic(face.Surface, domain, ref nextCandidate); }
                catch { }
                // Clamping is skipped on an axis whose domain is degenerate, where it would pin
                // every step to a single value.
                if (spanU > Precision.eps)
                {
                    if (nextCandidate.x < domain.Left) nextCandidate.x = domain.Left;
                    if (nextCandidate.x > domain.Right) nextCandidate.x = domain.Right;
                }
                if (spanV > Precision.eps)
                {
                    if (nextCandidate.y < domain.Bottom) nextCandidate.y = domain.Bottom;
                    if (nextCandidate.y > domain.Top) nextCandidate.y = domain.Top;
                }

                double nextDistance;
                try { nextDistance = face.Surface.PointAt(nextCandidate) | point; }
                catch { break; }
                if (nextDistance + Precision.eps >= currentDistance)
                    break;

                current = nextCandidate;
                currentDistance = nextDistance;
                candidate = nextCandidate;
            }

            return current;
        }

        /// <summary>
        /// Closest parameter on a 2D curve to a point. PositionOf is accepted at once when its
        /// point coincides with the target (distance at most max(0.001 x eps, 1e-12)). Otherwise 65
        /// samples, seeded with the PositionOf result, pick a start, and up to 48 ternary-search
        /// steps refine it in a window of plus or minus 1/64. The window's midpoint is checked at
        /// the end.
        /// </summary>
        internal static bool TryCurve2DClosestParameter(ICurve2D curve, GeoPoint2D point, out double parameter, out double distance)
        {
            parameter = Double.NaN;
            distance = Double.PositiveInfinity;
            if (curve == null)
                return false;

            double coarseParameter = Double.NaN;
            double coarseDistance = Double.PositiveInfinity;
            try
            {
                double positionParameter = curve.PositionOf(point);
                if (IsFiniteParameter(positionParameter))
                {
                    positionParameter = Clamp01(positionParameter);
                    double positionDistance = Curve2DDistanceAt(curve, point, positionParameter);
                    if (IsFiniteParameter(positionDistance))
                    {
                        coarseParameter = positionParameter;
                        coarseDistance = positionDistance;
                        double distanceTol = Math.Max(Precision.eps * 0.001, 1e-12);
                        if (positionDistance <= distanceTol)
                        {
                            parameter = positionParameter;
                            distance = positionDistance;
                            return true;
                        }
                    }
                }
            }
            catch
            {
            }

            const int coarseSteps = 64;
            for (int i = 0; i <= coarseSteps; ++i)
            {
                double p = (double)i / (double)coarseSteps;
                try
                {
                    GeoPoint2D sample = curve.PointAt(p);
                    double d = sample | point;
                    if (d < coarseDistance)
                    {
                        coarseDistance = d;
                        coarseParameter = p;
                    }
                }
                catch
                {
                }
            }
            if (!IsFiniteParameter(coarseParameter))
                return false;

            double a = Math.Max(0.0, coarseParameter - 1.0 / (double)coarseSteps);
            double b = Math.Min(1.0, coarseParameter + 1.0 / (double)coarseSteps);
            for (int i = 0; i < 48; ++i)
            {
                if (b - a <= 1e-13)
                    break;

                double m1 = a + (b - a) / 3.0;
                double m2 = b - (b - a) / 3.0;
                double f1 = Curve2DDistanceAt(curve, point, m1);
                double f2 = Curve2DDistanceAt(curve, point, m2);
                if (f1 < f2)
                {
                    b = m2;
                    if (f1 < coarseDistance)
                    {
                        coarseDistance = f1;
                        coarseParameter = m1;
                    }
                }
                else
                {
                    a = m1;
                    if (f2 < coarseDistance)
                    {
                        coarseDistance = f2;
                        coarseParameter = m2;
                    }
                }
            }

            double midParameter = 0.5 * (a + b);
            double midDistance = Curve2DDistanceAt(curve, point, midParameter);
            if (midDistance < coarseDistance)
            {
                coarseDistance = midDistance;
                coarseParameter = midParameter;
            }

            parameter = Clamp01(coarseParameter);
            distance = Curve2DDistanceAt(curve, point, parameter);
            return IsFiniteParameter(distance);
        }

        /// <summary>
        /// Distance from the curve at a clamped parameter to the point, or infinity when evaluation
        /// fails.
        /// </summary>
        private static double Curve2DDistanceAt(ICurve2D curve, GeoPoint2D point, double parameter)
        {
            try
            {
                return curve.PointAt(Clamp01(parameter)) | point;
            }
            catch
            {
                return Double.PositiveInfinity;
            }
        }

        /// <summary>
        /// Parameter of a point on a 2D curve. The raw PositionOf result is returned unclamped when
        /// finite; otherwise the closest-point search is used, and fallback when both fail.
        /// </summary>
        private static double Curve2DPositionOf(ICurve2D curve, GeoPoint2D point, double fallback)
        {
            try
            {
                double parameter = curve.PositionOf(point);
                if (!Double.IsNaN(parameter) && !Double.IsInfinity(parameter) && parameter != Double.MinValue && parameter != Double.MaxValue)
                    return parameter;
            }
            catch
            {
            }

            double closestParameter;
            double closestDistance;
            if (TryCurve2DClosestParameter(curve, point, out closestParameter, out closestDistance))
                return closestParameter;
            return fallback;
        }

        /// <summary>
        /// Decides which face gets the forward use of the edge. The two normals at the pcurves'
        /// start points are crossed, and the result is compared with the curve's start direction.
        /// If evaluation throws, the answer defaults to forward on the first face.
        /// </summary>
        private static bool IsForwardOnFirstFace(Face firstFace, Face secondFace, ICurve curve3D, ICurve2D curveOnFirst, ICurve2D curveOnSecond)
        {
            try
            {
                GeoVector normal1 = firstFace.Surface.GetNormal(curveOnFirst.StartPoint);
                GeoVector normal2 = secondFace.Surface.GetNormal(curveOnSecond.StartPoint);
                return ((normal1 ^ normal2) * curve3D.StartDirection) > 0.0;
            }
            catch
            {
                return true;
            }
        }

        /// <summary>
        /// Worst distance at five parameters between the 3D curve and both pcurves' surface points
        /// at the same parameter, plus the 3D points' distance from each non-offset surface.
        /// Exceptions are not caught here and reach the caller's handler.
        /// </summary>
        private static double MaxSurfaceGap(Face firstFace, Face secondFace, ICurve curve3D, ICurve2D curveOnFirst, ICurve2D curveOnSecond)
        {
            double max = 0.0;
            double[] parameters = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            for (int i = 0; i < parameters.Length; ++i)
            {
                GeoPoint p3 = curve3D.PointAt(parameters[i]);
                GeoPoint pSurface1 = firstFace.Surface.PointAt(curveOnFirst.PointAt(parameters[i]));
                GeoPoint pSurface2 = secondFace.Surface.PointAt(curveOnSecond.PointAt(parameters[i]));
                double d1 = p3 | pSurface1;
                double d2 = p3 | pSurface2;
                max = Math.Max(max, d1);
                max = Math.Max(max, d2);
                if (!(firstFace.Surface is OffsetSurface))
                    max = Math.Max(max, firstFace.Surface.GetDistance(p3));
                if (!(secondFace.Surface is OffsetSurface))
                    max = Math.Max(max, secondFace.Surface.GetDistance(p3));
            }
            return max;
        }

        /// <summary>
        /// Builds the default seeds in this order: vertices of each face that lie on the other
        /// face's surface and inside its area, then boundary-edge crossings with the other face in
        /// both directions, then the caller's extra points. Extra points are deduplicated against
        /// everything collected before them.
        /// </summary>
        private static List<GeoPoint> CollectSeedPoints(Face firstFace, Face secondFace, double precision,
            IEnumerable<GeoPoint> extraSeedPoints, Action<string> trace = null)
        {
            List<GeoPoint> points = new List<GeoPoint>();
            AddFaceVertexSeeds(firstFace, secondFace, precision, points);
            AddFaceVertexSeeds(secondFace, firstFace, precision, points);
            AddBoundarySurfaceIntersectionSeeds(firstFace, secondFace, precision, points, trace);
            AddBoundarySurfaceIntersectionSeeds(secondFace, firstFace, precision, points, trace);

            if (extraSeedPoints != null)
            {
                double tol = Math.Max(precision * 100.0, 1.0e-6);
                foreach (GeoPoint wire in extraSeedPoints)
                    AddUniquePoint(points, wire, tol);
            }
            return points;
        }

        /// <summary>
        /// Caller-supplied seeds only, deduplicated at max(100 x precision, 1e-6); an empty list
        /// when none were given.
        /// </summary>
        private static List<GeoPoint> CollectExplicitSeedPoints(IEnumerable<GeoPoint> extraSeedPoints, double precision)
        {
            List<GeoPoint> points = new List<GeoPoint>();
            if (extraSeedPoints == null)
                return points;

            double tol = Math.Max(precision * 100.0, 1.0e-6);
            foreach (GeoPoint wire in extraSeedPoints)
                AddUniquePoint(points, wire, tol);
            return points;
        }

        /// <summary>
        /// For each boundary edge of edgeFace, intersects the edge's 3D curve with surfaceFace's
        /// surface. A crossing is kept when it lies on the edge within a parameter slack of 1e-5
        /// and inside both face areas. Edges that are dual-surface curves first try their stored
        /// pcurves; if that adds nothing, the generic intersection is skipped unless its switch is
        /// on.
        /// </summary>
        private static void AddBoundarySurfaceIntersectionSeeds(Face edgeFace, Face surfaceFace, double precision, List<GeoPoint> points,
            Action<string> trace = null)
        {
            if (edgeFace == null || surfaceFace?.Surface == null || points == null)
                return;

            Edge[] edges;
            try { edges = edgeFace.AllEdges; }
            catch { return; }
            if (edges == null)
                return;

            double projectionTol = Math.Max(precision * 100.0, 1.0e-6);
            BoundingRect domain = surfaceFace.Area.GetExtent();
            for (int i = 0; i < edges.Length; ++i)
            {
                Edge edge = edges[i];
                if (edge?.Curve3D == null)
                    continue;
                if (edge.Curve3D is IDualSurfaceCurve)
                {
                    int before = points.Count;
                    if (TryAddDualBoundarySurfaceSeeds(edgeFace, surfaceFace, edge, precision, points, trace))
                    {
                        if (trace != null)
                            trace("section boundary seed dual pcurve added count=" + (points.Count - before)
                                + " edge=" + edge.Curve3D.GetType().Name + " face=" + (surfaceFace.Surface?.GetType().Name ?? "null"));
                        continue;
                    }
                    if (!UseLegacyDualBoundarySurfaceIntersect())
                    {
                        if (trace != null)
                            trace("section boundary seed dual generic intersect skipped edge=" + edge.Curve3D.GetType().Name
                                + " face=" + (surfaceFace.Surface?.GetType().Name ?? "null"));
                        continue;
                    }
                }
                try
                {
                    if (trace != null)
                        trace("section boundary seed intersect start edge=" + edge.Curve3D.GetType().Name + " face=" + (surfaceFace.Surface?.GetType().Name ?? "null"));
                    GeoPoint[] intersections;
                    GeoPoint2D[] uvSeeds;
                    double[] hintParameters;
                    surfaceFace.Surface.Intersect(edge.Curve3D, domain, out intersections, out uvSeeds, out hintParameters);
                    if (trace != null)
                        trace("section boundary seed intersect done count=" + (intersections != null ? intersections.Length : 0) + " edge=" + edge.Curve3D.GetType().Name + " face=" + (surfaceFace.Surface?.GetType().Name ?? "null"));
                    if (intersections == null)
                        continue;

                    for (int j = 0; j < intersections.Length; ++j)
                    {
                        // The intersector's hint parameter is used when present; otherwise the
                        // crossing is located on the edge's curve.
                        double parameter = hintParameters != null && j < hintParameters.Length
                            ? hintParameters[j]
                            : edge.Curve3D.PositionOf(intersections[j]);
                        if (!IsUnitParameter(parameter, 1.0e-5))
                            continue;

                        GeoPoint wire = intersections[j];
                        if (edge.Curve3D.DistanceTo(wire) > projectionTol)
                            continue;

                        GeoPoint2D boundaryUvOnSurface = uvSeeds != null && j < uvSeeds.Length
                            ? uvSeeds[j]
                            : surfaceFace.Surface.PositionOf(wire);
                        SurfaceHelper.AdjustPeriodic(surfaceFace.Surface, domain, ref boundaryUvOnSurface);
                        if (!surfaceFace.Area.Contains(boundaryUvOnSurface, true))
                            continue;

                        GeoPoint2D uvOnEdgeFace = ProjectPoint(edgeFace, wire);
                        if (!edgeFace.Area.Contains(uvOnEdgeFace, true))
                            continue;
                        AddUniquePoint(points, wire, projectionTol);
                    }
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Seeds from a dual-surface boundary edge that also bounds surfaceFace. Five parameters of
        /// the edge's stored pcurve on surfaceFace are sampled and kept when inside that face. When
        /// the edge also has a pcurve on edgeFace, the two surface points must agree within a
        /// size-scaled tolerance and are combined; otherwise the point is projected onto edgeFace.
        /// Returns true only if a new, non-duplicate point was added.
        /// </summary>
        private static bool TryAddDualBoundarySurfaceSeeds(Face edgeFace, Face surfaceFace, Edge edge, double precision,
            List<GeoPoint> points, Action<string> trace)
        {
            if (edgeFace?.Surface == null || surfaceFace?.Surface == null || edge?.Curve3D == null || points == null)
                return false;

            IDualSurfaceCurve dual = edge.Curve3D as IDualSurfaceCurve;
            if (dual == null)
                return false;

            BoundingRect domain = surfaceFace.Area.GetExtent();
            ICurve2D curveOnSurface;
            if (!TryGetStoredCurveOnFace(edge, surfaceFace, out curveOnSurface))
                return false;

            ICurve2D curveOnEdge = null;
            try { TryGetStoredCurveOnFace(edge, edgeFace, out curveOnEdge); }
            catch { curveOnEdge = null; }

            double matchTol = Math.Max(precision * 1000.0, FacePairSize(edgeFace, surfaceFace) * 1.0e-6);
            double uvTol = Math.Max(precision * 100.0, 1.0e-6);
            double[] checks = { 0.0, 0.25, 0.5, 0.75, 1.0 };
            int before = points.Count;
            for (int i = 0; i < checks.Length; ++i)
            {
                try
                {
                    double parameter = checks[i];
                    GeoPoint2D uvOnSurface = curveOnSurface.PointAt(parameter);
                    SurfaceHelper.AdjustPeriodic(surfaceFace.Surface, domain, ref uvOnSurface);
                    if (!surfaceFace.Area.Contains(uvOnSurface, true))
                        continue;

                    GeoPoint pointOnSurface = surfaceFace.Surface.PointAt(uvOnSurface);
                    GeoPoint pointToReport = pointOnSurface;
                    if (curveOnEdge != null)
                    {
                        GeoPoint2D uvOnEdge = curveOnEdge.PointAt(parameter);
                        SurfaceHelper.AdjustPeriodic(edgeFace.Surface, edgeFace.Area.GetExtent(), ref uvOnEdge);
                        if (!edgeFace.Area.Contains(uvOnEdge, true))
                            continue;
                        GeoPoint pointOnEdge = edgeFace.Surface.PointAt(uvOnEdge);
                        if ((pointOnEdge | pointOnSurface) > matchTol)
                        {
                            if (trace != null)
                                trace("section boundary seed dual pcurve sample skipped gap="
                                    + (pointOnEdge | pointOnSurface).ToString("R")
                                    + " tolerance=" + matchTol.ToString("R"));
                            continue;
                        }
                        pointToReport = new GeoPoint(pointOnSurface, pointOnEdge);
                    }
                    else
                    {
                        GeoPoint2D uvOnEdge = ProjectPoint(edgeFace, pointOnSurface);
                        if (!edgeFace.Area.Contains(uvOnEdge, true))
                            continue;
                    }

                    AddUniquePoint(points, pointToReport, uvTol);
                }
                catch
                {
                }
            }

            return points.Count > before;
        }

        /// <summary>
        /// Returns the edge's stored pcurve only when the face is the edge's primary or secondary
        /// face by reference; other faces yield false without calling Curve2D.
        /// </summary>
        private static bool TryGetStoredCurveOnFace(Edge edge, Face face, out ICurve2D curve)
        {
            curve = null;
            if (edge == null || face == null)
                return false;
            if (!ReferenceEquals(edge.PrimaryFace, face) && !ReferenceEquals(edge.SecondaryFace, face))
                return false;

            try { curve = edge.Curve2D(face); }
            catch
            {
                curve = null;
                return false;
            }
            return curve != null;
        }

        private static bool UseLegacyDualBoundarySurfaceIntersect()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_SECTION_LEGACY_DUAL_BOUNDARY_INTERSECT");
                return value == "1" || String.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Adds vertices of source that lie within max(100 x precision, 1e-6) of the other face's
        /// surface and project inside its area.
        /// </summary>
        private static void AddFaceVertexSeeds(Face source, Face other, double precision, List<GeoPoint> points)
        {
            if (source?.Vertices == null || other?.Surface == null)
                return;

            double projectionTol = Math.Max(precision * 100.0, 1.0e-6);
            foreach (Vertex vertex in source.Vertices)
            {
                if (vertex == null)
                    continue;
                GeoPoint wire = vertex.Position;
                try
                {
                    double d = other.Surface.GetDistance(wire);
                    if (d > projectionTol)
                        continue;
                    GeoPoint2D uv = ProjectPoint(other, wire);
                    if (!other.Area.Contains(uv, true))
                        continue;
                    AddUniquePoint(points, wire, projectionTol);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Linear scan; the first point within the tolerance wins, so the order of insertion
        /// decides which of two close points is kept.
        /// </summary>
        private static void AddUniquePoint(List<GeoPoint> points, GeoPoint point, double tolerance)
        {
            for (int i = 0; i < points.Count; ++i)
                if ((points[i] | point) <= tolerance)
                    return;
            points.Add(point);
        }

        /// <summary>
        /// Maps NaN, infinite, zero or negative values to Precision.eps and never returns less than
        /// Precision.eps.
        /// </summary>
        private static double NormalizePrecision(double precision)
        {
            if (Double.IsNaN(precision) || Double.IsInfinity(precision) || precision <= 0.0)
                return Precision.eps;
            return Math.Max(precision, Precision.eps);
        }

        /// <summary>
        /// A range of normalized section-curve parameters; the constructor does not enforce From
        /// &lt;= To.
        /// </summary>
        private readonly struct Interval
        {
            internal readonly double From;
            internal readonly double To;

            internal Interval(double from, double to)
            {
                From = from;
                To = to;
            }
        }

        /// <summary>
        /// A trimmed first pcurve paired with one candidate version of the second, kept together so
        /// TryBuildTrimmedSectionFromPCurves can evaluate and rank them.
        /// </summary>
        private sealed class PCurvePairCandidate
        {
            internal PCurvePairCandidate(ICurve2D first, ICurve2D second)
            {
                First = first;
                Second = second;
            }

            internal ICurve2D First { get; }
            internal ICurve2D Second { get; }
        }
    }
}
