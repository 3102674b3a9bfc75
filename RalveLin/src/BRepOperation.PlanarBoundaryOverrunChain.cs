/*
 * Re-rounds an open chain of edges on a planar face, where straight edges alternate with existing
 * circular fillet arcs, using a radius at least as large as the existing fillet radius. Each
 * straight edge becomes a cylindrical stripe swept through three sampled fillet sections. Each arc
 * collapses on the plane to a pole where the extended tangent rails of its neighbouring stripes
 * meet, and a transition face bridges the pole, both stripe ends and a rail on the existing
 * cylinder. The planar and side faces are then rebuilt with new 2D boundaries, the stripes and
 * transitions are stitched to them, endpoint cuts are applied, and a shell is assembled from a
 * clone of the untouched faces. The result is sewn, then checked for closure, extent, consistency
 * and loop validity. Unsupported input returns null, and a failure partway goes through
 * FailExistingOverrun.
 */
using RalveLin.Curve2D;
using RalveLin.Shapes;
using RalveLin;
using RalveLin.GeoObject;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{

    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns the rebuilt shell or the result of FailExistingOverrun. It reads path and
        /// orderedEdges in parallel, so curve i of the path must lie on edge i. It also writes
        /// facesToReplace, endpointCapFaces, endpointCuts and rebuilt, which are assigned here but
        /// not declared.
        /// </summary>
        private static RalveLin.GeoObject.Shell TryRoundExistingFilletPlanarBoundaryOverrunChainLocally(
            RalveLin.GeoObject.Shell toRound,
            RalveLin.GeoObject.Face commonFace,
            List<Edge> orderedEdges,
            RalveLin.GeoObject.Path path,
            double radius,
            bool trace)
        {
            // Input is accepted only for an open path with at least three curves, one edge per
            // curve, and a positive radius. Anything else returns null before any work is done.
            if (toRound == null || commonFace?.Surface == null || orderedEdges == null ||
                path == null || path.IsClosed || orderedEdges.Count != path.CurveCount ||
                orderedEdges.Count < 3 || radius <= Precision.eps)
            {
                return null;
            }

            RalveLin.GeoObject.ISurface surface = commonFace.Surface;
            // Only a planar common face is supported. The pole construction below intersects
            // straight 2D rails in its parameter space, which needs a flat face.
            object planeTypeGuard = surface as RalveLin.GeoObject.PlaneSurface;
            if (planeTypeGuard == null)
            {
                return null;
            }

            RalveLin.GeoObject.ICurve[] curves = path.Curves;
            // This is a relative tolerance with an absolute floor. For radius 5 the first term is
            // 5e-6, and eps*1000 applies only when it is larger. Most later tolerances are
            // multiples of it.
            double tolerance = Math.Max(Math.Abs(radius) * 1e-6, Precision.eps * 1000d);
            List<int> arcIndices = new List<int>();
            List<int> stripeIndices = new List<int>();
            // Sorts the curves into straight stripes and fillet arcs. For Line, Arc, Line, Arc,
            // Line, the stripes are {0,2,4} and the arcs are {1,3}.
            for (int index = 0; index < curves.Length; ++index)
            {
                if (curves[index] is RalveLin.GeoObject.Line)
                {
                    // A straight edge qualifies only if the face across it from the common face is
                    // planar. The stripe is built between two planes.
                    RalveLin.GeoObject.Face lineOtherFace = orderedEdges[index].OtherFace(commonFace);
                    if (!(lineOtherFace?.Surface is RalveLin.GeoObject.PlaneSurface))
                    {
                        return null;
                    }
                    stripeIndices.Add(index);
                    continue;
                }

                RalveLin.GeoObject.Ellipse ellipse = curves[index] as RalveLin.GeoObject.Ellipse;
                // An arc must be a full circle type, must not be the first or last curve, and must
                // have a line on each side. As a result, two arcs are never adjacent and the chain
                // starts and ends with stripes.
                if (ellipse == null || !ellipse.IsCircle || index == 0 ||
                    index == curves.Length - 1 ||
                    !(curves[index - 1] is RalveLin.GeoObject.Line) ||
                    !(curves[index + 1] is RalveLin.GeoObject.Line))
                {
                    return null;
                }

                RalveLin.GeoObject.Face cylinderFace = orderedEdges[index].OtherFace(commonFace);
                RalveLin.GeoObject.ICylinder cylinder = cylinderFace?.Surface as RalveLin.GeoObject.ICylinder;
                // The face across an arc must be cylindrical. The requested radius must not be
                // smaller than the existing fillet radius, less the tolerance, because the
                // construction only grows the fillet.
                if (cylinder == null || radius < cylinder.Radius - tolerance)
                {
                    return null;
                }
                double arcRadiusDelta = Math.Abs(ellipse.Radius - cylinder.Radius);
                // The arc must sit on that cylinder's radius within max(20*tolerance, R*1e-5). For
                // R = 3 and radius 5 this is max(1e-4, 3e-5) = 1e-4.
                if (arcRadiusDelta > Math.Max(tolerance * 20d, cylinder.Radius * 1e-5))
                {
                    return null;
                }
                arcIndices.Add(index);
            }

            // At least one arc with two stripes around it is needed. The arc test above already
            // guarantees two stripes whenever an arc exists.
            if (arcIndices.Count == 0 || stripeIndices.Count < 2)
            {
                return null;
            }

            // These maps are filled per stripe index or edge. The same section list objects are
            // stored in both, so changes made to them later are seen through either map.
            Dictionary<int, List<IxviToAdaptiveFilletSection>> stripeSections =
                new Dictionary<int, List<IxviToAdaptiveFilletSection>>();
            Dictionary<Edge, List<IxviToAdaptiveFilletSection>> sectionsByEdge =
                new Dictionary<Edge, List<IxviToAdaptiveFilletSection>>();
            Dictionary<int, RalveLin.GeoObject.ISurface> stripeSurfaces =
                new Dictionary<int, RalveLin.GeoObject.ISurface>();
            foreach (int index in stripeIndices)
            {
                List<IxviToAdaptiveFilletSection> sections = new List<IxviToAdaptiveFilletSection>();
                RalveLin.GeoObject.ICurve source = curves[index];
                // Each stripe samples a section at its start, middle and end. Index 0 and index 2
                // are later used as the stripe's ends, and index 1 as its midpoint.
                foreach (double position in new[] { 0d, 0.5, 1d })
                {
                    GeoPoint point;
                    GeoVector direction;
                    try
                    {
                        point = source.PointAt(position);
                        direction = source.DirectionAt(position);
                    }
                    catch
                    {
                        return FailExistingOverrun("straight source evaluation failed index=" + index);
                    }
                    // Builds the fillet cross-section at this point on the straight edge, and
                    // fails the whole operation if any sample cannot be built.
                    if (!TryMakeExistingFilletAdaptiveSectionForIxviTo(
                        toRound,
                        commonFace,
                        orderedEdges[index],
                        point,
                        direction,
                        radius,
                        out IxviToAdaptiveFilletSection section,
                        false,
                        trace,
                        "overrun straight=" + index + " pos=" + position.ToString("G17")))
                    {
                        return FailExistingOverrun("straight section failed index=" + index);
                    }
                    sections.Add(section);
                }
                // The stripe surface is an arc of the requested radius extruded along the locus of
                // the section centres. Its angular span comes from the midpoint section's two
                // tangent points.
                RalveLin.GeoObject.ICurve stripeLocus = MakeExactSectionLocusCurveForIxviTo(
                    sections,
                    section => section.Center);
                IxviToAdaptiveFilletSection midpoint = sections[1];
                RalveLin.GeoObject.ISurface stripeSurface =
                    stripeLocus == null ? null : BRepRoundEdges.ExtrudeArc(
                        stripeLocus,
                        midpoint.CommonTangent - midpoint.Center,
                        midpoint.OtherTangent - midpoint.Center,
                        Math.Abs(radius));
                // A straight edge between two planes must give a cylinder. Any other surface type
                // rejects the chain.
                if (!(stripeSurface is RalveLin.GeoObject.CylindricalSurface))
                {
                    return FailExistingOverrun("straight cylindrical stripe failed index=" + index);
                }
                stripeSections[index] = sections;
                sectionsByEdge[orderedEdges[index]] = sections;
                stripeSurfaces[index] = stripeSurface;
            }

            // Each arc's transition records the two neighbour indices, the side cylinder face, the
            // pole, the lower rail on the cylinder, and the two oblique stripe boundaries that run
            // from the pole.
            List<(int Arc, int Previous, int Next, Face Other, GeoPoint Pole,
                RalveLin.GeoObject.ICurve Lower, RalveLin.GeoObject.ICurve PreviousOblique, RalveLin.GeoObject.ICurve NextOblique)> transitions =
                new List<(int, int, int, Face, GeoPoint, RalveLin.GeoObject.ICurve, RalveLin.GeoObject.ICurve, RalveLin.GeoObject.ICurve)>();
            foreach (int arcIndex in arcIndices)
            {
                int previous = arcIndex - 1;
                int next = arcIndex + 1;
                List<IxviToAdaptiveFilletSection> previousSections = stripeSections[previous];
                List<IxviToAdaptiveFilletSection> nextSections = stripeSections[next];
                // Arc i sits between the end of stripe i-1, which is its last section, and the
                // start of stripe i+1, which is its first section.
                IxviToAdaptiveFilletSection previousSection = previousSections[previousSections.Count - 1];
                IxviToAdaptiveFilletSection nextSection = nextSections[0];
                // Projects each neighbour stripe's common-face tangent points into the plane's
                // parameter space. Each stripe's far end and near end then define a straight rail
                // along that stripe.
                GeoPoint2D previousSpine = commonFace.Surface.PositionOf(previousSections[0].CommonTangent);
                GeoPoint2D previousEnd = commonFace.Surface.PositionOf(previousSection.CommonTangent);
                GeoPoint2D nextStart = commonFace.Surface.PositionOf(nextSection.CommonTangent);
                GeoPoint2D nextSpine = commonFace.Surface.PositionOf(nextSections[nextSections.Count - 1].CommonTangent);
                Line2D previousRail = new Line2D(previousSpine, previousEnd);
                Line2D nextRail = new Line2D(nextStart, nextSpine);
                // The pole is where the two rails, extended past their ends, cross. Parallel rails
                // give no intersection and fail.
                GeoPoint2DWithParameter[] pole = previousRail.Intersect(nextRail);
                if (pole == null || pole.Length == 0)
                {
                    return FailExistingOverrun("extended tangent rails do not intersect arc=" + arcIndex);
                }
                GeoPoint polePoint = commonFace.Surface.PointAt(pole[0].p);
                RalveLin.GeoObject.ICylinder cylinder =
                    orderedEdges[arcIndex].OtherFace(commonFace).Surface as RalveLin.GeoObject.ICylinder;
                // With the larger radius, each stripe's tangent line on the plane should overrun
                // its old end by radius minus the existing radius. For radius 5 and R = 3, the
                // pole must lie 2 from each near-end tangent point, within overrunTolerance.
                double expectedOverrun = Math.Max(0d, radius - cylinder.Radius);
                double previousOverrun = polePoint | previousSection.CommonTangent;
                double nextOverrun = polePoint | nextSection.CommonTangent;
                double overrunTolerance = Math.Max(tolerance * 100d, radius * 1e-5);
                if (Math.Abs(previousOverrun - expectedOverrun) > overrunTolerance ||
                    Math.Abs(nextOverrun - expectedOverrun) > overrunTolerance)
                {
                    return FailExistingOverrun("tangent rail overrun mismatch arc=" + arcIndex +
                        " gaps=" + previousOverrun.ToString("G17") + "/" + nextOverrun.ToString("G17") +
                        " expected=" + expectedOverrun.ToString("G17"));
                }
                // This is the shift from each stripe's end corner to its tangent point on the side
                // wall. Both ends of the arc must give the same shift, within tolerance, for one
                // translated arc to fit both.
                GeoVector previousTranslation = previousSection.OtherTangent - previousSection.Corner;
                GeoVector nextTranslation = nextSection.OtherTangent - nextSection.Corner;
                if ((previousTranslation - nextTranslation).Length > overrunTolerance)
                {
                    return FailExistingOverrun("rounded wall tangent translations disagree arc=" + arcIndex);
                }
                // The lower rail is the original arc moved by the mean of the two shifts. It
                // should then run along the existing cylinder between the two wall tangent points.
                RalveLin.GeoObject.ICurve lower = curves[arcIndex].CloneModified(
                    ModOp.Translate(0.5 * (previousTranslation + nextTranslation)));
                if (lower == null)
                {
                    return FailExistingOverrun("lower rounded-wall rail failed arc=" + arcIndex);
                }
                GeoPoint previousWall = previousSection.OtherTangent;
                GeoPoint nextWall = nextSection.OtherTangent;
                // Sums the endpoint distances in both directions and reverses the rail if the
                // swapped pairing is closer. The better total must still be within twice
                // overrunTolerance.
                double forwardScore = (lower.StartPoint | previousWall) + (lower.EndPoint | nextWall);
                double reversedScore = (lower.StartPoint | nextWall) + (lower.EndPoint | previousWall);
                if (reversedScore < forwardScore)
                {
                    lower.Reverse();
                }
                if (Math.Min(forwardScore, reversedScore) > overrunTolerance * 2d)
                {
                    return FailExistingOverrun("lower rounded-wall rail endpoints mismatch arc=" + arcIndex);
                }
                // Snaps the rail's ends exactly onto the two wall points, so they match the stripe
                // boundaries.
                IxviToForceCurveEndPoints(lower, previousWall, nextWall);
                Face otherFace = orderedEdges[arcIndex].OtherFace(commonFace);
                double lowerRailError = 0d;
                // Checks 33 evenly spaced points, at parameters 0 to 1 in steps of 1/32. The
                // largest distance from the cylinder surface must stay within 20*tolerance.
                for (int sample = 0; sample <= 32; ++sample)
                {
                    lowerRailError = Math.Max(lowerRailError, otherFace.Surface.GetDistance(lower.PointAt(sample / 32d)));
                }
                if (lowerRailError > tolerance * 20d)
                {
                    return FailExistingOverrun("lower rail is not on existing cylinder arc=" + arcIndex +
                        " residual=" + lowerRailError.ToString("G17"));
                }
                // Builds the stripe boundary from the pole to the wall point on each neighbouring
                // stripe's surface. This replaces the stripe's end cross-section with an oblique
                // cut.
                RalveLin.GeoObject.ICurve previousOblique = IxviToBuildChangedStripeBoundaryLine(
                    stripeSurfaces[previous],
                    polePoint,
                    previousWall,
                    "arc=" + arcIndex + " previous");
                RalveLin.GeoObject.ICurve nextOblique = IxviToBuildChangedStripeBoundaryLine(
                    stripeSurfaces[next],
                    polePoint,
                    nextWall,
                    "arc=" + arcIndex + " next");
                if (previousOblique == null || nextOblique == null)
                {
                    return FailExistingOverrun("oblique stripe boundary failed arc=" + arcIndex);
                }
                // Redirects the two end sections adjacent to the arc. Their common-face tangent
                // becomes the pole and their section arc becomes the oblique line, sampled at 9
                // points at steps of 1/8. The stripe and common-face curves built later from these
                // sections then end at the pole.
                previousSection.CommonTangent = polePoint;
                previousSection.ArcCurve = previousOblique;
                previousSection.ArcPoints = Enumerable.Range(0, 9)
                    .Select(sample => previousOblique.PointAt(sample / 8d)).ToArray();
                nextSection.CommonTangent = polePoint;
                nextSection.ArcCurve = nextOblique;
                nextSection.ArcPoints = Enumerable.Range(0, 9)
                    .Select(sample => nextOblique.PointAt(sample / 8d)).ToArray();

                transitions.Add((
                    arcIndex,
                    previous,
                    next,
                    otherFace,
                    polePoint,
                    lower,
                    previousOblique,
                    nextOblique));
                if (trace)
                {
                    Console.Error.WriteLine("[RoundEdges existing-overrun] transition arc=" + arcIndex +
                        " existingR=" + cylinder.Radius.ToString("G17") + " requestedR=" + radius.ToString("G17") +
                        " pole=" + polePoint.ToString());
                }
            }

            // Collects the replacement 2D boundary curves, keyed by the edge they replace. One map
            // is for the common face, and one map per side face is grouped by face.
            Dictionary<Edge, RalveLin.Curve2D.ICurve2D> commonCurves =
                new Dictionary<Edge, RalveLin.Curve2D.ICurve2D>();
            Dictionary<RalveLin.GeoObject.Face, Dictionary<Edge, RalveLin.Curve2D.ICurve2D>> otherCurves =
                new Dictionary<RalveLin.GeoObject.Face, Dictionary<Edge, RalveLin.Curve2D.ICurve2D>>();
            // facesToReplace starts with the common face, and each side face touched below is
            // added. Faces not in this set are copied unchanged from the clone later.
            facesToReplace = new HashSet<RalveLin.GeoObject.Face> { commonFace };
            foreach (int index in stripeIndices)
            {
                List<IxviToAdaptiveFilletSection> sections = stripeSections[index];
                // Each stripe contributes its tangent-point locus on the common face and on its
                // side face as new pcurves for the original edge.
                RalveLin.Curve2D.ICurve2D commonCurve = MakeSectionCurve2DOnFaceForIxviTo(
                    commonFace,
                    sections,
                    section => section.CommonTangent);
                RalveLin.GeoObject.Face otherFace = sections[0].OtherFace;
                RalveLin.Curve2D.ICurve2D otherCurve = MakeSectionCurve2DOnFaceForIxviTo(
                    otherFace,
                    sections,
                    section => section.OtherTangent);
                if (commonCurve == null || otherCurve == null)
                {
                    return FailExistingOverrun("straight support replacement curve failed index=" + index);
                }
                commonCurves[orderedEdges[index]] = commonCurve;
                if (!otherCurves.TryGetValue(otherFace, out Dictionary<Edge, RalveLin.Curve2D.ICurve2D> dictionary))
                {
                    dictionary = new Dictionary<Edge, RalveLin.Curve2D.ICurve2D>();
                    otherCurves[otherFace] = dictionary;
                }
                dictionary[orderedEdges[index]] = otherCurve;
                facesToReplace.Add(otherFace);
            }

            foreach (var transition in transitions)
            {
                GeoPoint2D polePosition = commonFace.Surface.PositionOf(transition.Pole);
                // On the common face, the arc edge shrinks to a zero-length line at the pole,
                // because both rails now meet there.
                commonCurves[orderedEdges[transition.Arc]] =
                    new Line2D(polePosition, polePosition);
                // On the cylinder face, the arc edge is replaced by the lower rail's projection.
                // It is then adjusted into the face's periodic domain, and a failure in that
                // adjustment is ignored.
                RalveLin.Curve2D.ICurve2D otherLower = transition.Other.Surface.GetProjectedCurve(transition.Lower, 0d);
                if (otherLower == null)
                {
                    return FailExistingOverrun("lower rail pcurve failed arc=" + transition.Arc);
                }
                try
                {
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(transition.Other.Surface, transition.Other.Domain, otherLower);
                }
                catch
                {
                }
                if (!otherCurves.TryGetValue(transition.Other, out Dictionary<Edge, RalveLin.Curve2D.ICurve2D> byEdge))
                {
                    byEdge = new Dictionary<Edge, RalveLin.Curve2D.ICurve2D>();
                    otherCurves[transition.Other] = byEdge;
                }
                byEdge[orderedEdges[transition.Arc]] = otherLower;
                facesToReplace.Add(transition.Other);
            }

            List<IxviToFaceBoundarySplitRequest> commonSplitRequests =
                new List<IxviToFaceBoundarySplitRequest>();
            // The trim tolerance is slightly above the radius, max(radius*1.05, 1000*tolerance).
            // For radius 4 it is 4.2. Split requests produced while trimming are gathered into one
            // list for all faces.
            double trimTolerance = Math.Max(radius * 1.05, tolerance * 1000d);
            // Rebuilds the common face with the replacement boundary curves, which gives the
            // planar face that the stripes attach to.
            RalveLin.GeoObject.Face replacementCommon =
                MakeFaceReplacingBoundaryCurves2DTrimTransitionsForIxviTo(
                    commonFace,
                    commonCurves,
                    tolerance,
                    "IxviTo ExistingFilletOverrun common",
                    trimTolerance,
                    commonSplitRequests);
            if (replacementCommon == null)
            {
                return FailExistingOverrun("common support rebuild failed");
            }
            List<RalveLin.GeoObject.Face> replacementFaces = new List<RalveLin.GeoObject.Face> { replacementCommon };
            Dictionary<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face> replacementMap =
                new Dictionary<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>();
            // Each side face is rebuilt the same way. replacementMap records which rebuilt face
            // stands for each original face, for the stripe and transition stitching.
            foreach (KeyValuePair<RalveLin.GeoObject.Face, Dictionary<Edge, RalveLin.Curve2D.ICurve2D>> item in otherCurves)
            {
                RalveLin.GeoObject.Face replacement = MakeFaceReplacingBoundaryCurves2DTrimTransitionsForIxviTo(
                    item.Key,
                    item.Value,
                    tolerance,
                    "IxviTo ExistingFilletOverrun other",
                    trimTolerance,
                    commonSplitRequests);
                if (replacement == null)
                {
                    return FailExistingOverrun("other support rebuild failed " + IxviToFaceBrief(item.Key));
                }
                replacementMap[item.Key] = replacement;
                replacementFaces.Add(replacement);
            }

            // Builds one analytic stripe face per straight edge, in chain order. Its boundaries
            // are shared with the rebuilt common and side faces, and it also yields cap curves for
            // the chain's two open ends.
            List<Edge> straightOrderedEdges = stripeIndices.Select(index => orderedEdges[index]).ToList();
            List<RalveLin.GeoObject.Face> stripeFaces =
                MakeExistingFilletAnalyticStripeFacesWithSharedBoundariesForIxviTo(
                    sectionsByEdge,
                    straightOrderedEdges,
                    replacementCommon,
                    replacementMap,
                    radius,
                    tolerance,
                    "IxviTo ExistingFilletOverrun stripes",
                    out RalveLin.GeoObject.ICurve startCapCurve,
                    out RalveLin.GeoObject.ICurve endCapCurve,
                    trace,
                    false);
            // A stripe face is required for every straight edge, so that the indices below line up
            // with stripeIndices.
            if (stripeFaces == null || stripeFaces.Count != straightOrderedEdges.Count)
            {
                return FailExistingOverrun("straight analytic stripe construction failed");
            }

            Dictionary<int, RalveLin.GeoObject.Face> stripeFaceByIndex =
                new Dictionary<int, RalveLin.GeoObject.Face>();
            for (int i = 0; i < stripeIndices.Count; ++i)
            {
                stripeFaceByIndex[stripeIndices[i]] = stripeFaces[i];
            }

            // Each pass builds the transition face at one arc and stitches it to its previous
            // stripe, its next stripe and the rebuilt cylinder face.
            foreach (var transition in transitions)
            {
                RalveLin.GeoObject.ICurve lower = transition.Lower.Clone();
                RalveLin.GeoObject.ICurve nextOblique = transition.NextOblique.Clone();
                // The two obliques are cloned and reversed, so the originals keep their direction
                // for the boundary sharing below.
                nextOblique.Reverse();
                RalveLin.GeoObject.ICurve degenerateLine =
                    RalveLin.GeoObject.Line.TwoPoints(transition.Pole, transition.Pole);
                RalveLin.GeoObject.ICurve previousOblique = transition.PreviousOblique.Clone();
                previousOblique.Reverse();
                // First tries a concentric circular corner from the three boundaries. If that
                // fails, it uses a Coons patch over the unit square whose fourth side is a
                // zero-length line at the pole.
                RalveLin.GeoObject.Face transitionFace = TryMakeConcentricCircularCornerForIxviTo(
                    new[] { lower, nextOblique, previousOblique },
                    radius);
                if (transitionFace == null)
                {
                    CoonsBoundarySurface transitionSurface =
                        new CoonsBoundarySurface(lower, nextOblique, degenerateLine, previousOblique);
                    transitionFace = RalveLin.GeoObject.Face.MakeFace(
                        transitionSurface,
                        new SimpleShape(RalveLin.Shapes.Border.MakeRectangle(0d, 1d, 0d, 1d)));
                }
                if (transitionFace == null)
                {
                    return FailExistingOverrun("transition face creation failed arc=" + transition.Arc);
                }
                try
                {
                    // Orientation probe: take a point slightly off the face centre along its
                    // normal. For radius 5 the step is 5e-4. If that point is inside the solid,
                    // the normal points inward and the face is flipped.
                    GeoPoint2D center = transitionFace.Domain.GetCenter();
                    GeoPoint p = transitionFace.Surface.PointAt(center);
                    GeoVector n = transitionFace.Surface.GetNormal(center);
                    if (!n.IsNullVector())
                    {
                        n.Norm();
                        double probe = Math.Max(radius * 0.0001, tolerance * 10d);
                        if (toRound.Contains(p + probe * n))
                        {
                            transitionFace.ReverseOrientation();
                        }
                    }
                }
                catch
                {
                }
                try
                {
                    // The transition face takes the common face's attributes. A failure here is
                    // ignored.
                    transitionFace.CopyAttributes(commonFace);
                }
                catch
                {
                }
                RalveLin.GeoObject.Face stripe = stripeFaceByIndex[transition.Previous];
                RalveLin.GeoObject.Face nextStripe = stripeFaceByIndex[transition.Next];
                RalveLin.GeoObject.Face otherReplacement = replacementMap[transition.Other];
                // If sharing with the previous stripe fails only because both faces run the shared
                // wire the same way, the transition is flipped once and the share is retried.
                bool shared = ShareTransitionBoundary(
                    stripe,
                    transitionFace,
                    transition.PreviousOblique,
                    out string failure);
                if (!shared && failure != null && failure.Contains("same wire orientation", StringComparison.Ordinal))
                {
                    transitionFace.ReverseOrientation();
                    shared = ShareTransitionBoundary(
                        stripe,
                        transitionFace,
                        transition.PreviousOblique,
                        out failure);
                }
                if (!shared)
                {
                    return FailExistingOverrun("previous transition boundary share failed arc=" + transition.Arc + " " + failure);
                }
                // The next stripe and the lower rail on the cylinder must share boundaries as
                // well. There is no orientation retry here, because the previous share has fixed
                // it.
                if (!ShareTransitionBoundary(nextStripe, transitionFace, transition.NextOblique, out string nextFailure))
                {
                    return FailExistingOverrun("next transition boundary share failed arc=" + transition.Arc + " " + nextFailure);
                }
                if (!ShareTransitionBoundary(otherReplacement, transitionFace, transition.Lower, out string lowerFailure))
                {
                    return FailExistingOverrun("lower transition boundary share failed arc=" + transition.Arc + " " + lowerFailure);
                }
                // Finds edges whose two vertices coincide within 10*tolerance, such as the pole
                // side, and which have an owner but no partner. It registers the transition face
                // as their second owner, reusing its own pcurve.
                foreach (Edge edge in transitionFace.AllEdges)
                {
                    if (edge == null || edge.PrimaryFace == null || edge.SecondaryFace != null ||
                        edge.Vertex1 == null || edge.Vertex2 == null ||
                        (edge.Vertex1.Position | edge.Vertex2.Position) > tolerance * 10d)
                    {
                        continue;
                    }
                    RalveLin.Curve2D.ICurve2D secondaryPCurve = edge.Curve2D(transitionFace)?.Clone();
                    if (secondaryPCurve != null)
                    {
                        edge.SetSecondary(transitionFace, secondaryPCurve, edge.Forward(transitionFace));
                    }
                }
                // Transition faces join the stripe list, so they enter the final shell together.
                stripeFaces.Add(transitionFace);
            }

            // Both collections are reset before the endpoint cuts, so only the entries made for
            // this call are read below.
            endpointCapFaces = new List<RalveLin.GeoObject.Face>();
            endpointCuts = new Dictionary<RalveLin.GeoObject.Face, List<SimpleShape>>();
            // The chain's open ends are the first section of the first stripe and the last section
            // of the last stripe. Each end is cut with its cap curve from the stripe construction.
            IxviToAdaptiveFilletSection startSection = stripeSections[stripeIndices[0]][0];
            List<IxviToAdaptiveFilletSection> endSections = stripeSections[stripeIndices[stripeIndices.Count - 1]];
            IxviToAdaptiveFilletSection endSection = endSections[endSections.Count - 1];
            if (!ApplyExistingOverrunEndpointCut(startSection, startCapCurve, "start") ||
                !ApplyExistingOverrunEndpointCut(endSection, endCapCurve, "end"))
            {
                return FailExistingOverrun("endpoint cut failed");
            }

            // Applies all the boundary splits gathered while the common and side faces were
            // rebuilt, after the endpoint cuts.
            ApplyFaceBoundarySplitRequestsForIxviTo(
                commonSplitRequests,
                tolerance,
                "IxviTo ExistingFilletOverrun",
                trace);

            Dictionary<Edge, Edge> query = new Dictionary<Edge, Edge>();
            Dictionary<Vertex, Vertex> query2 = new Dictionary<Vertex, Vertex>();
            Dictionary<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face> faceMap =
                new Dictionary<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>();
            // Clones the source shell with edge, vertex and face maps. Unchanged faces are then
            // taken from the clone, and the input shell is not reused. Each source face must
            // appear in the map.
            RalveLin.GeoObject.Shell transaction = toRound.Clone(query, query2, faceMap);
            if (transaction == null || faceMap.Count != toRound.Faces.Length)
            {
                return FailExistingOverrun("transactional topology clone failed");
            }

            List<RalveLin.GeoObject.Face> finalFaces = new List<RalveLin.GeoObject.Face>();
            foreach (RalveLin.GeoObject.Face sourceFace in toRound.Faces)
            {
                if (sourceFace == null)
                {
                    continue;
                }
                // A face with endpoint cuts keeps the part of its area left after the cuts. A cut
                // that overlaps the area by more than tolerance² is subtracted, and a cut with no
                // such overlap is united instead. Each resulting region becomes a face.
                if (endpointCuts.TryGetValue(sourceFace, out List<SimpleShape> cuts))
                {
                    CompoundShape availableArea = new CompoundShape(new[] { sourceFace.Area.Clone() });
                    foreach (SimpleShape cut in cuts)
                    {
                        CompoundShape cutShape = new CompoundShape(new[] { cut });
                        CompoundShape overlap = CompoundShape.Intersection(availableArea, cutShape, tolerance);
                        bool union = overlap != null && (overlap.Empty || Math.Abs(overlap.Area) <= tolerance * tolerance);
                        availableArea = union
                            ? CompoundShape.Union(availableArea, cutShape, tolerance)
                            : CompoundShape.Difference(availableArea, cutShape, tolerance);
                        if (availableArea == null)
                        {
                            return FailExistingOverrun("endpoint face difference failed");
                        }
                    }
                    if (!availableArea.Empty)
                    {
                        foreach (SimpleShape region in availableArea.SimpleShapes)
                        {
                            RalveLin.GeoObject.Face part = MakeRemainingFaceAfterCutForIxviTo(sourceFace, region);
                            if (part != null)
                            {
                                finalFaces.Add(part);
                            }
                        }
                    }
                }
                else if (!facesToReplace.Contains(sourceFace))
                {
                    // Faces that are neither cut nor replaced are taken from the clone. A missing
                    // mapping aborts the operation.
                    if (!faceMap.TryGetValue(sourceFace, out RalveLin.GeoObject.Face mapped) || mapped == null)
                    {
                        return FailExistingOverrun("transaction face mapping failed");
                    }
                    finalFaces.Add(mapped);
                }
            }
            // The final face set is the unchanged clones and cut parts, then the rebuilt faces,
            // the stripes with their transitions, and the caps.
            finalFaces.AddRange(replacementFaces);
            finalFaces.AddRange(stripeFaces);
            finalFaces.AddRange(endpointCapFaces);

            // When tracing, reports each face that fails loop validation before sewing, without
            // stopping.
            if (trace)
            {
                for (int faceIndex = 0; faceIndex < finalFaces.Count; ++faceIndex)
                {
                    RalveLin.GeoObject.Face face = finalFaces[faceIndex];
                    bool ok = RalveLin.GeoObject.BRepFaceLoopValidator.ValidateFace(
                        face,
                        tolerance,
                        out RalveLin.GeoObject.BRepFaceLoopValidationReport faceReport);
                    if (!ok)
                    {
                        Console.Error.WriteLine("[RoundEdges existing-overrun] pre-sew face[" + faceIndex + "] " +
                            (face?.Surface?.GetType().Name ?? "null") + " " +
                            faceReport.ToString().Replace(Environment.NewLine, " | "));
                    }
                }
            }

            rebuilt = null;
            try
            {
                // Builds the shell directly from the faces, without sewing in MakeShell. An
                // exception counts as a null result.
                rebuilt = RalveLin.GeoObject.Shell.MakeShell(finalFaces.ToArray(), false);
            }
            catch
            {
                rebuilt = null;
            }
            if (rebuilt == null)
            {
                return FailExistingOverrun("direct shell creation produced null");
            }
            // The sewing tolerance is max(radius*1e-5, eps*10000), so radius 5 gives 5e-5. Each
            // repair below runs only while open edges remain.
            double sewTolerance = Math.Max(radius * 1e-5, Precision.eps * 10000d);
            TraceExistingOverrunStage("direct-shell");
            try
            {
                // Repairs run in rising strength: split at interior vertices, connect pairs and
                // merge coincident vertices, then best pairs at 10x the sewing tolerance. The edge
                // cache is cleared after each step, so OpenEdges is recomputed.
                if (rebuilt.OpenEdges.Length != 0)
                {
                    TrySplitOpenEdgesAtInteriorVertices(rebuilt, sewTolerance, true);
                    rebuilt.ClearEdgeCache();
                    TraceExistingOverrunStage("after-split");
                }
                if (rebuilt.OpenEdges.Length != 0)
                {
                    TryConnectOpenEdgePairsWithTolerance(rebuilt, sewTolerance, true, null, true, false, false);
                    NormalizeFaceVerticesByPosition(rebuilt.Faces, sewTolerance);
                    rebuilt.ClearEdgeCache();
                    TraceExistingOverrunStage("after-connect");
                }
                if (rebuilt.OpenEdges.Length != 0)
                {
                    TryConnectBestOpenEdgePairsWithTolerance(
                        rebuilt,
                        sewTolerance * 10d,
                        sewTolerance * 10d,
                        "IxviTo ExistingFilletOverrun exact pairs",
                        false);
                    rebuilt.ClearEdgeCache();
                    TraceExistingOverrunStage("after-best-connect");
                }
                if (rebuilt.OpenEdges.Length != 0)
                {
                    // As a last resort, closes degenerate open edges with a looser bound,
                    // max(100*sewTolerance, radius*0.001).
                    TryCloseDegenerateOpenEdgesForIxviTo(
                        rebuilt,
                        Math.Max(sewTolerance * 100d, radius * 0.001),
                        "IxviTo ExistingFilletOverrun");
                    rebuilt.ClearEdgeCache();
                    TraceExistingOverrunStage("after-degenerate");
                }
                try
                {
                    // Recomputes vertices and asserts outward orientation. Failures in these and
                    // in the repair steps are ignored, and the open-edge test below decides the
                    // outcome.
                    rebuilt.RecalcVertices();
                }
                catch
                {
                }
                try
                {
                    rebuilt.AssertOutwardOrientation();
                }
                catch
                {
                }
            }
            catch
            {
            }
            // The shell must be closed with no open edges. When tracing, up to 24 open edges are
            // listed with their curve type, end points and owning surface types.
            if (rebuilt.OpenEdges.Length != 0 || !rebuilt.IsClosed)
            {
                if (trace)
                {
                    Edge[] openEdges = rebuilt.OpenEdges;
                    for (int openIndex = 0; openIndex < System.Math.Min(openEdges.Length, 24); ++openIndex)
                    {
                        Edge edge = openEdges[openIndex];
                        Console.Error.WriteLine("[RoundEdges existing-overrun] open[" + openIndex + "] " +
                            (edge?.Curve3D?.GetType().Name ?? "null") + " " +
                            (edge?.Vertex1?.Position.ToString() ?? "null") + "->" +
                            (edge?.Vertex2?.Position.ToString() ?? "null") +
                            " owners=" + (edge?.PrimaryFace?.Surface?.GetType().Name ?? "null") + "/" +
                            (edge?.SecondaryFace?.Surface?.GetType().Name ?? "null"));
                    }
                }
                return FailExistingOverrun("result is open count=" + rebuilt.OpenEdges.Length);
            }
            // The rounded result must stay within the source's extent, with a margin of
            // max(100*tolerance, radius*1e-6).
            if (!IsCandidateExtentInsideSourceForIxviTo(toRound, rebuilt, System.Math.Max(tolerance * 100d, radius * 1e-6)))
            {
                return FailExistingOverrun("result exceeds source extent");
            }
            if (!rebuilt.CheckConsistency())
            {
                return FailExistingOverrun("result is inconsistent");
            }
            // Strict face-loop validation over the whole shell is the last check. Its report is
            // flattened to one line for the failure message.
            if (!RalveLin.GeoObject.BRepFaceLoopValidator.ValidateShell(rebuilt, tolerance, out RalveLin.GeoObject.BRepFaceLoopValidationReport report))
            {
                return FailExistingOverrun("strict face-loop invalid " + report.ToString().Replace(Environment.NewLine, " | "));
            }
            if (trace)
            {
                Console.Error.WriteLine("[RoundEdges existing-overrun] succeeded faces=" + rebuilt.Faces.Length +
                    " transitions=" + transitions.Count);
            }
            return rebuilt;
        }
    }
}
