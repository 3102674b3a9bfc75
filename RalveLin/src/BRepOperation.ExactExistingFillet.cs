/*
 * Builds one analytic rolling-ball fillet face for each edge of an ordered chain from sampled
 * sections, then stitches those faces to each other and to their support faces. For each edge it
 * fits exact curves through the sample centers and both contact points. It turns one regular
 * section into a cylindrical or toroidal surface around the center locus, orients that surface
 * against the common support, and trims it to a four-sided face bounded by the two rails and the
 * end section arcs. Later passes share section edges between consecutive stripes, share rails with
 * the rebuilt common face and each stripe's rebuilt other face, then merge near vertices and
 * verify the boundaries. Any failure returns early through IxviToDirectFailure with a message; on
 * success the faces come back in chain order and the chain's outer section arcs are handed out as
 * clones.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    /// <summary>
    /// Exact construction for existing line-circle and circle-circle rolling-ball fillets.
    /// The fillet surface is created from the rolling-ball center locus, while section samples
    /// are used to build the exact rails and sections and to report residuals.
    /// </summary>
    public partial class BRepOperation
    {
        /// <summary>
        /// Requires every edge in orderedEdges to have at least two sections that all reference one
        /// OtherFace, and that face must be a key of rebuiltOtherFaces. The radius must be finite
        /// and nonzero, but only its magnitude is used. The passes run in a fixed order: build
        /// every stripe, share seams between neighbours, share rails with supports, then validate.
        /// The rail pass adds shared edges to rebuiltCommon and to the rebuilt other faces, so
        /// those faces are changed even when a later check fails.
        /// </summary>
        private static List<Face> MakeExistingFilletAnalyticStripeFacesWithSharedBoundariesForIxviTo(
            Dictionary<Edge, List<IxviToAdaptiveFilletSection>> sectionsByEdge,
            List<Edge> orderedEdges,
            Face rebuiltCommon,
            Dictionary<Face, Face> rebuiltOtherFaces,
            double radius,
            double precision,
            string diagnosticName,
            out ICurve startSectionCurve,
            out ICurve endSectionCurve,
            bool trace,
            bool shareAdjacentStripeSections = true)
        {
            // The out curves are cleared first so every return before the final clones leaves them
            // null.
            startSectionCurve = null;
            endSectionCurve = null;
            // An empty chain is rejected here, which is what lets the end of the method index
            // stripes[0] without a check.
            if (sectionsByEdge == null || orderedEdges == null || rebuiltCommon?.Surface == null ||
                rebuiltOtherFaces == null || orderedEdges.Count == 0 ||
                !double.IsFinite(radius) || Math.Abs(radius) <= Precision.eps)
            {
                return IxviToDirectFailure("invalid input");
            }
            // The tolerance is twice the precision, with the precision clamped below at 1e-7, the
            // result capped at 1e-5 and floored at ten times Precision.eps. For example, precision
            // 1e-6 gives 2e-6, precision 0 gives 2e-7, and precision 1e-3 gives 2e-3, which is
            // capped to 1e-5, as long as the eps floor is smaller.
            double exactTolerance = Math.Max(
                Precision.eps * 10.0,
                Math.Min(Math.Max(Math.Abs(precision), 1e-7) * 2.0,
                         1e-5));

            // Stripe i always belongs to orderedEdges[i]; the seam pass relies on this order to
            // pair neighbours.
            List<IxviToAnalyticFilletStripe> stripes = new List<IxviToAnalyticFilletStripe>(orderedEdges.Count);
            // Exceptions thrown anywhere in construction are turned into a failure message by the
            // outer catch instead of propagating to the caller.
            try
            {
                for (int edgeIndex = 0; edgeIndex < orderedEdges.Count; edgeIndex++)
                {
                    Edge e = orderedEdges[edgeIndex];
                    List<IxviToAdaptiveFilletSection> sections;
                    // Two sections are the minimum because the first and last supply the two
                    // distinct end arcs of the stripe.
                    if (e == null || !sectionsByEdge.TryGetValue(e, out sections) ||
                        sections == null || sections.Count < 2)
                    {
                        return IxviToDirectFailure("missing sections for edge " + edgeIndex);
                    }
                    IxviToAdaptiveFilletSection first = sections[0];
                    IxviToAdaptiveFilletSection last = sections[sections.Count - 1];
                    // The other support is read from the first section; the loop below demands
                    // that every later section names the same face object.
                    Face sourceOtherFace = first != null ? first.OtherFace : null;
                    Face rebuiltOtherFace;
                    if (first == null || last == null || sourceOtherFace == null ||
                        !rebuiltOtherFaces.TryGetValue(sourceOtherFace, out rebuiltOtherFace) ||
                        rebuiltOtherFace?.Surface == null)
                    {
                        return IxviToDirectFailure("missing rebuilt other support for edge " + edgeIndex);
                    }
                    for (int sampleIndex = 1; sampleIndex < sections.Count; sampleIndex++)
                    {
                        // The comparison is by reference, so an equal but distinct Face object
                        // also counts as a change of support. A null section at this point fails
                        // too.
                        if (!object.ReferenceEquals(sections[sampleIndex]?.OtherFace, sourceOtherFace))
                        {
                            return IxviToDirectFailure("other support changes inside edge " + edgeIndex);
                        }
                    }

                    // The three curves come from the same sample list through different selectors:
                    // the center locus becomes the spine of the surface, and the two tangent loci
                    // become the rails where the fillet touches the common face and the other
                    // face.
                    ICurve centerLocus = MakeExactSectionLocusCurveForIxviTo(
                        sections, section => section.Center);
                    ICurve commonRail = MakeExactSectionLocusCurveForIxviTo(
                        sections, section => section.CommonTangent);
                    ICurve otherRail = MakeExactSectionLocusCurveForIxviTo(
                        sections, section => section.OtherTangent);
                    // The first and last section arcs are cloned so that the stripe's start and
                    // end boundaries are separate curve objects from the samples.
                    ICurve startSection = CloneExactAdaptiveSectionArcForIxviTo(first, exactTolerance);
                    ICurve endSection = CloneExactAdaptiveSectionArcForIxviTo(last, exactTolerance);
                    // Trace only: reports the largest deviation of each fitted locus from its
                    // samples, together with the index of the worst sample.
                    if (trace)
                    {
                        int commonWorst, centerWorst, otherWorst;
                        double centerResidual = ExactSectionLocusResidualForIxviTo(
                            centerLocus, sections, section => section.Center, out centerWorst);
                        double commonResidual = ExactSectionLocusResidualForIxviTo(
                            commonRail, sections, section => section.CommonTangent, out commonWorst);
                        double otherResidual = ExactSectionLocusResidualForIxviTo(
                            otherRail, sections, section => section.OtherTangent, out otherWorst);
                        Console.Error.WriteLine("[RoundEdges analytic-locus] edge=" + edgeIndex +
                            " source=" + e.Curve3D?.GetType().Name + " samples=" + sections.Count +
                            " center=" + centerResidual.ToString("G17") + "@" + centerWorst +
                            " common=" + commonResidual.ToString("G17") + "@" + commonWorst +
                            " other=" + otherResidual.ToString("G17") + "@" + otherWorst);
                    }
                    // This check runs after the trace output, so the trace can still report a
                    // locus that is then rejected here.
                    if (centerLocus == null || commonRail == null || otherRail == null ||
                        startSection == null || endSection == null)
                    {
                        return IxviToDirectFailure("exact boundary construction failed for edge " + edgeIndex);
                    }

                    // Picks the first section whose regular and contact residuals both pass
                    // IxviToPositiveResidual. Its vectors from the center to the two contact
                    // points fix the angular span of the swept arc.
                    IxviToAdaptiveFilletSection regular = sections.FirstOrDefault(
                        section => IxviToPositiveResidual(section.RegularResidual) &&
                                   IxviToPositiveResidual(section.MaximumContactResidual));
                    if (regular == null)
                    {
                        return IxviToDirectFailure("regular analytic generating section missing for edge " + edgeIndex);
                    }

                    // BRepRoundEdges.ExtrudeArc carries the established convention:
                    // start=common tangent, end=other tangent. The radius is passed
                    // non-negative because section normals select the side.
                    ISurface analyticSurface = BRepRoundEdges.ExtrudeArc(
                        centerLocus,
                        regular.CommonTangent - regular.Center,
                        regular.OtherTangent - regular.Center,
                        Math.Abs(radius));
                    // Only cylinder or torus results are accepted; any other surface type ends the
                    // whole chain with a failure.
                    if (!(analyticSurface is CylindricalSurface) && !(analyticSurface is ToroidalSurface))
                    {
                        return IxviToDirectFailure("source edge is not analytic line/circle edge " + edgeIndex);
                    }

                    // Trace only: measures how far the center locus and both rails lie from the
                    // generated surface, reporting the worst deviation and where it occurs.
                    if (trace)
                    {
                        double centerWorst, commonWorst, otherWorst;
                        double centerResidual = CurveSurfaceLocusResidualForIxviTo(
                            analyticSurface, centerLocus, out centerWorst);
                        double commonResidual = CurveSurfaceLocusResidualForIxviTo(
                            analyticSurface, commonRail, out commonWorst);
                        double otherResidual = CurveSurfaceLocusResidualForIxviTo(
                            analyticSurface, otherRail, out otherWorst);
                        Console.Error.WriteLine("[RoundEdges analytic-surface-locus] edge=" + edgeIndex +
                            " surface=" + analyticSurface.GetType().Name +
                            " center=" + centerResidual.ToString("G17") + "@" + centerWorst.ToString("G17") +
                            " common=" + commonResidual.ToString("G17") + "@" + commonWorst.ToString("G17") +
                            " other=" + otherResidual.ToString("G17") + "@" + otherWorst.ToString("G17"));
                        // For a torus around a circular locus, the trace prints the pairwise dot
                        // products of the torus axes. It also prints how the locus start radial
                        // and start tangent, and the first section's contact directions, line up
                        // with those axes.
                        ToroidalSurface torus = analyticSurface as ToroidalSurface;
                        if (torus != null)
                        {
                            Ellipse locusCircle = centerLocus as Ellipse;
                            if (locusCircle != null)
                            {
                                GeoVector xAxis = torus.XAxis.Normalized;
                                GeoVector yAxis = torus.YAxis.Normalized;
                                GeoVector zAxis = torus.ZAxis.Normalized;
                                GeoVector radial = (locusCircle.StartPoint - locusCircle.Center).Normalized;
                                GeoVector tangent = locusCircle.StartDirection.Normalized;
                                GeoVector commonDirection = (first.CommonTangent - first.Center).Normalized;
                                GeoVector otherDirection = (first.OtherTangent - first.Center).Normalized;
                                Console.Error.WriteLine("[RoundEdges analytic-torus-frame] edge=" + edgeIndex +
                                    " major=" + torus.MajorRadius.ToString("G17") +
                                    " minor=" + torus.MinorRadius.ToString("G17") +
                                    " dotXY=" + (xAxis * yAxis).ToString("G17") +
                                    " dotXZ=" + (xAxis * zAxis).ToString("G17") +
                                    " dotYZ=" + (yAxis * zAxis).ToString("G17") +
                                    " circleRadius=" + locusCircle.Radius.ToString("G17") +
                                    " circleSweep=" + locusCircle.SweepParameter.ToString("G17") +
                                    " xRadial=" + (xAxis * radial).ToString("G17") +
                                    " yTangent=" + (yAxis * tangent).ToString("G17") +
                                    " commonAxis=" + (commonDirection * zAxis).ToString("G17") +
                                    " otherAxis=" + (otherDirection * zAxis).ToString("G17"));
                            }
                        }
                    }

                    try
                    {
                        // The middle of the common rail serves as the anchor for
                        // comparing the fillet normal with the common support normal.
                        GeoPoint orientationAnchor = commonRail.PointAt(0.5);
                        // If the fillet normal and the common-support normal point to opposite
                        // sides at the anchor, reversing the fillet surface makes them agree.
                        // Errors from PositionOf or GetNormal are reported here with their type
                        // instead of reaching the outer catch.
                        GeoVector analyticNormal = analyticSurface.GetNormal(
                            analyticSurface.PositionOf(orientationAnchor));
                        GeoVector supportNormal = rebuiltCommon.Surface.GetNormal(
                            rebuiltCommon.Surface.PositionOf(orientationAnchor));
                        if (analyticNormal * supportNormal < 0.0)
                            analyticSurface.ReverseOrientation();
                    }
                    catch (Exception orientationError)
                    {
                        return IxviToDirectFailure("analytic orientation failed edge " + edgeIndex +
                            " " + orientationError.GetType().Name + ": " + orientationError.Message);
                    }

                    string trimDiagnostic;
                    // The curves are passed in loop order: common rail, end section, other rail,
                    // start section. These are the four sides of the trimmed stripe.
                    SimpleShape shape = MakeAnalyticFilletStripeShapeForIxviTo(
                        analyticSurface, commonRail, endSection, otherRail, startSection,
                        exactTolerance, out trimDiagnostic);
                    if (shape == null)
                    {
                        return IxviToDirectFailure("exact analytic trim failed edge " + edgeIndex +
                            " " + trimDiagnostic);
                    }
                    // Attributes are copied from the rebuilt common face, so the fillet carries
                    // that face's attributes rather than those of the other support.
                    Face stripeFace = Face.MakeFace(analyticSurface, shape);
                    if (stripeFace?.Surface == null)
                    {
                        return IxviToDirectFailure("analytic face creation failed edge " + edgeIndex);
                    }
                    stripeFace.CopyAttributes(rebuiltCommon);

                    Edge commonEdge = null, otherEdge = null, startEdge = null, endEdge = null;
                    string commonPrepareDiagnostic = null, otherPrepareDiagnostic = null;
                    string startPrepareDiagnostic = null, endPrepareDiagnostic = null;
                    // The chained && stops at the first failing boundary. The diagnostics for
                    // later boundaries stay null and appear as empty text in the failure message.
                    bool stripeBoundaryPrepared =
                        PrepareExactBoundaryOnFaceForIxviTo(stripeFace, commonRail, exactTolerance,
                            out commonEdge, out commonPrepareDiagnostic) &&
                        PrepareExactBoundaryOnFaceForIxviTo(stripeFace, otherRail, exactTolerance,
                            out otherEdge, out otherPrepareDiagnostic) &&
                        PrepareExactBoundaryOnFaceForIxviTo(stripeFace, startSection, exactTolerance,
                            out startEdge, out startPrepareDiagnostic) &&
                        PrepareExactBoundaryOnFaceForIxviTo(stripeFace, endSection, exactTolerance,
                            out endEdge, out endPrepareDiagnostic);
                    if (!stripeBoundaryPrepared)
                    {
                        return IxviToDirectFailure("exact stripe boundary preparation failed edge " + edgeIndex +
                            " common=" + commonPrepareDiagnostic +
                            " other=" + otherPrepareDiagnostic +
                            " start=" + startPrepareDiagnostic +
                            " end=" + endPrepareDiagnostic);
                    }

                    // The record keeps the curves as well as the edges, because the later passes
                    // prepare those same curves again on neighbouring and support faces.
                    stripes.Add(new IxviToAnalyticFilletStripe
                    {
                        Face = stripeFace,
                        OtherSupportFace = rebuiltOtherFace,
                        CommonRail = commonRail,
                        OtherRail = otherRail,
                        StartSection = startSection,
                        EndSection = endSection,
                        CommonEdge = commonEdge,
                        OtherEdge = otherEdge,
                        StartEdge = startEdge,
                        EndEdge = endEdge
                    });
                }

                // This pass is skipped when sharing is off; with a single stripe it does nothing.
                // Each seam compares the current start arc with the previous end arc in both
                // directions and accepts the better match. For example, a direct residual of 3e-6
                // against a tolerance of 2e-6 fails even when the reversed residual is larger.
                for (int i = 1; shareAdjacentStripeSections && i < stripes.Count; i++)
                {
                    IxviToAnalyticFilletStripe previous = stripes[i - 1];
                    IxviToAnalyticFilletStripe current = stripes[i];
                    double direct = IxviToCurveResidual(current.StartSection, previous.EndSection, false);
                    double reversed = IxviToCurveResidual(current.StartSection, previous.EndSection, true);
                    if (Math.Min(direct, reversed) > exactTolerance)
                    {
                        return IxviToDirectFailure("adjacent exact section mismatch seam " + i +
                            " residual=" + Math.Min(direct, reversed).ToString("G17"));
                    }

                    // One clone of the previous end arc is prepared on both faces, so the shared
                    // edge is built from a single curve and not from two nearly equal ones.
                    ICurve sharedSection = previous.EndSection.Clone();
                    Edge previousEdge = null, currentEdge = null, sharedEdge = null;
                    string previousDiagnostic = null, currentDiagnostic = null, shareDiagnostic = null;
                    bool ok =
                        PrepareExactBoundaryOnFaceForIxviTo(previous.Face, sharedSection, exactTolerance,
                            out previousEdge, out previousDiagnostic) &&
                        PrepareExactBoundaryOnFaceForIxviTo(current.Face, sharedSection, exactTolerance,
                            out currentEdge, out currentDiagnostic) &&
                        IxviToSharePreparedExactBoundary(previous.Face, previousEdge, current.Face, currentEdge,
                            sharedSection, exactTolerance, out sharedEdge, out shareDiagnostic);
                    if (!ok)
                    {
                        return IxviToDirectFailure("exact section sharing failed seam " + i +
                            " previous=" + previousDiagnostic + " current=" + currentDiagnostic +
                            " shared=" + shareDiagnostic);
                    }
                    // Both stripes now reference the same edge object across the seam, replacing
                    // the separate end and start edges prepared earlier.
                    previous.EndEdge = sharedEdge;
                    current.StartEdge = sharedEdge;
                }

                // Every stripe's common rail is shared with the single rebuilt common face, while
                // each other rail is shared with that stripe's own rebuilt other face.
                for (int edgeIndex = 0; edgeIndex < stripes.Count; edgeIndex++)
                {
                    IxviToAnalyticFilletStripe stripe = stripes[edgeIndex];
                    Edge em = null, commonShared = null, commonResult = null;
                    string stripeCommonDiagnostic = null, supportCommonDiagnostic = null, commonShareDiagnostic = null;
                    bool commonOk =
                        PrepareExactBoundaryOnFaceForIxviTo(stripe.Face, stripe.CommonRail, exactTolerance,
                            out em, out stripeCommonDiagnostic) &&
                        PrepareExactBoundaryOnFaceForIxviTo(rebuiltCommon, stripe.CommonRail, exactTolerance,
                            out commonShared, out supportCommonDiagnostic) &&
                        IxviToSharePreparedExactBoundary(stripe.Face, em, rebuiltCommon, commonShared,
                            stripe.CommonRail, exactTolerance, out commonResult, out commonShareDiagnostic);
                    if (!commonOk)
                    {
                        return IxviToDirectFailure("common exact rail sharing failed edge " + edgeIndex +
                            " stripe=" + stripeCommonDiagnostic + " support=" + supportCommonDiagnostic +
                            " shared=" + commonShareDiagnostic);
                    }
                    stripe.CommonEdge = commonResult;

                    Edge eo = null, otherShared = null, otherResult = null;
                    string stripeOtherDiagnostic = null, supportOtherDiagnostic = null, otherShareDiagnostic = null;
                    bool otherOk =
                        PrepareExactBoundaryOnFaceForIxviTo(stripe.Face, stripe.OtherRail, exactTolerance,
                            out eo, out stripeOtherDiagnostic) &&
                        PrepareExactBoundaryOnFaceForIxviTo(stripe.OtherSupportFace, stripe.OtherRail, exactTolerance,
                            out otherShared, out supportOtherDiagnostic) &&
                        IxviToSharePreparedExactBoundary(stripe.Face, eo, stripe.OtherSupportFace, otherShared,
                            stripe.OtherRail, exactTolerance, out otherResult, out otherShareDiagnostic);
                    if (!otherOk)
                    {
                        return IxviToDirectFailure("other exact rail sharing failed edge " + edgeIndex +
                            " stripe=" + stripeOtherDiagnostic + " support=" + supportOtherDiagnostic +
                            " shared=" + otherShareDiagnostic);
                    }
                    stripe.OtherEdge = otherResult;
                }

                // Validation runs only after all sharing. Close outline vertices are merged first,
                // so near-coincident vertex copies left by the sharing steps are merged before the
                // edges are counted.
                for (int edgeIndex = 0; edgeIndex < stripes.Count; edgeIndex++)
                {
                    IxviToAnalyticFilletStripe stripe = stripes[edgeIndex];
                    MergeCloseFilletOutlineVerticesForIxviTo(stripe.Face, stripe.Face.AllEdges,
                        exactTolerance, trace);
                    Edge[] boundaries = stripe.Face.AllEdges;
                    // Each stripe must end with exactly four boundary edges; a merge or sharing
                    // step that splits or drops a side fails here.
                    if (boundaries == null || boundaries.Length != 4)
                    {
                        return IxviToDirectFailure("analytic stripe does not have four exact boundaries edge " + edgeIndex);
                    }
                    for (int boundaryIndex = 0; boundaryIndex < boundaries.Length; boundaryIndex++)
                    {
                        Edge boundary = boundaries[boundaryIndex];
                        // Each boundary needs a 3D curve, two vertices, and a finite
                        // parameter-curve residual on the stripe face no larger than the
                        // tolerance.
                        double residual = IxviToFacePCurveResidual(boundary, stripe.Face);
                        if (boundary?.Curve3D == null || boundary.Vertex1 == null || boundary.Vertex2 == null ||
                            !double.IsFinite(residual) || residual > exactTolerance)
                        {
                            return IxviToDirectFailure("analytic stripe residual failed edge " + edgeIndex +
                                " boundary=" + boundaryIndex + " residual=" + residual.ToString("G17"));
                        }
                    }
                    // The face check must return exactly the string ok, compared ordinally; any
                    // other text is passed on in the failure message.
                    string faceCheck = DiagnoseFaceConsistencyForIxviTo(stripe.Face);
                    if (!string.Equals(faceCheck, "ok", StringComparison.Ordinal))
                    {
                        return IxviToDirectFailure("analytic stripe face consistency failed edge " + edgeIndex +
                            " " + faceCheck);
                    }
                }

                // The stripes list is non-empty here because each edge either adds a stripe or
                // returns. The outer arcs are cloned so callers get curves that are not the stripe
                // objects themselves.
                startSectionCurve = stripes[0].StartSection.Clone();
                endSectionCurve = stripes[stripes.Count - 1].EndSection.Clone();
                if (startSectionCurve == null || endSectionCurve == null)
                {
                    return IxviToDirectFailure("endpoint exact section clone failed");
                }
                // The summary line is wrapped in an empty catch so that a logging error cannot
                // turn a finished build into a failure.
                if (trace)
                {
                    try
                    {
                        Console.Error.WriteLine("[RoundEdges existing-chain] " + diagnosticName +
                            " exact analytic stripes=" + stripes.Count +
                            " tolerance=" + exactTolerance.ToString("G17"));
                    }
                    catch
                    {
                    }
                }
                // Faces are returned in the same order as orderedEdges.
                return stripes.Select(stripe => stripe.Face).ToList();
            }
            catch (Exception ex)
            {
                // Any exception from construction, sharing or validation ends up here, reported
                // with its type name and message.
                return IxviToDirectFailure("analytic stripe construction failed " +
                    ex.GetType().Name + ": " + ex.Message);
            }
        }
    }
}
