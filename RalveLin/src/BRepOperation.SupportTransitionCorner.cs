/*
 * Builds the patches that close a corner where fillet stripes meet their support faces. gbp splits
 * a support-transition corner into three stacked Coons patches; gbq makes each provisional
 * boundary exact against the stripe or support face it borders. gbs handles a moving stripe. It
 * intersects pcurves on each support and refines the hits with gbt to find where the stripe's
 * rails meet the live edges. It then rebuilds that stripe, aligns its section and the fixed
 * stripe's section with gbu, and fits one four-sided Coons patch whose edges gbv makes exact. Both
 * builders report the first failing step as a string, and write the shared filletStripes,
 * rawFillets and tangentialIntersectionEdges maps only after their last failure return.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class FilletStripesState
        {
            /// <summary>
            /// Stacks three patches between corner.bottom and corner.top, cut by two straight
            /// sections between live contacts. A failure sets splitFailure and returns false at the
            /// first failing step, leaving every patch output null. Existing stripe faces are
            /// touched only from the joint swap onward, and the shared maps only after every check
            /// has passed.
            /// </summary>
            internal bool gbp(out Face firstPatch, out Face middlePatch, out Face thirdPatch, out string splitFailure, ref CornerPatchContext context, ref ThreePatchCompositeState corner)
            {
                // Cleared first, so every early return below leaves the outputs null.
                firstPatch = null;
                middlePatch = null;
                thirdPatch = null;
                splitFailure = null;
                SplitFailureState splitState;
                // Index 0 and index 1 are the two sides of the corner throughout. Each section
                // runs from the side-0 live contact to the side-1 live contact, and the side-edge
                // loop below pairs contacts by the same index.
                Line firstSectionLine = Line.Construct();
                firstSectionLine.SetTwoPoints(corner.firstLiveContacts[0], corner.firstLiveContacts[1]);
                Line secondSectionLine = Line.Construct();
                secondSectionLine.SetTwoPoints(corner.secondLiveContacts[0], corner.secondLiveContacts[1]);
                // A section no longer than endpointTolerance would give a patch a collapsed
                // boundary. The split is therefore refused before any surface is built.
                if (firstSectionLine.Length <= context.endpointTolerance || secondSectionLine.Length <= context.endpointTolerance)
                {
                    splitFailure = "support-transition section collapsed";
                    return false;
                }
                // cye receives each line with its two end contacts; a null result from either call
                // is treated as an orientation failure.
                ICurve firstSection = cye(firstSectionLine, corner.firstLiveContacts[0], corner.firstLiveContacts[1]);
                ICurve secondSection = cye(secondSectionLine, corner.secondLiveContacts[0], corner.secondLiveContacts[1]);
                if (firstSection == null || secondSection == null)
                {
                    splitFailure = "support-transition section orientation failed";
                    return false;
                }
                // The surfaces are chained. firstSection closes the first patch and opens the
                // middle one, and secondSection closes the middle and opens the third, so
                // neighbours are built on the same curve object along each seam. Each takes its
                // curves in the order start rail, side-1 connector, end rail, side-0 connector.
                CoonsBoundarySurface firstSurface = new CoonsBoundarySurface(corner.bottom, corner.firstConnectorCurves[1], firstSection, corner.firstConnectorCurves[0]);
                CoonsBoundarySurface middleSurface = new CoonsBoundarySurface(firstSection, corner.middleConnectorCurves[1], secondSection, corner.middleConnectorCurves[0]);
                CoonsBoundarySurface thirdSurface = new CoonsBoundarySurface(secondSection, corner.secondConnectorCurves[1], corner.top, corner.secondConnectorCurves[0]);
                // Each face is trimmed to the whole unit parameter square of its Coons surface.
                Face firstFace = Face.MakeFace(firstSurface, new SimpleShape(Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                Face middleFace = Face.MakeFace(middleSurface, new SimpleShape(Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                Face thirdFace = Face.MakeFace(thirdSurface, new SimpleShape(Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                if (firstFace == null || middleFace == null || thirdFace == null)
                {
                    splitFailure = "split Coons face construction failed";
                    return false;
                }
                // All three patches take their attributes from the first stripe's face, including
                // the third patch, which borders the second stripe.
                firstFace.CopyAttributes(corner.firstStripe.StripeFace);
                middleFace.CopyAttributes(corner.firstStripe.StripeFace);
                thirdFace.CopyAttributes(corner.firstStripe.StripeFace);
                // cyg picks boundary edges out of a new face by their two end points. The outer
                // stripe edges lie between the plain contacts, the seam edges between the live
                // contacts, and the loop's side edges run from one contact set to the next on the
                // same side.
                Edge firstStripeEdge = cyg(firstFace, corner.firstContacts[0], corner.firstContacts[1], ref context);
                Edge firstPatchLiveEdge = cyg(firstFace, corner.firstLiveContacts[0], corner.firstLiveContacts[1], ref context);
                Edge middleFirstLiveEdge = cyg(middleFace, corner.firstLiveContacts[0], corner.firstLiveContacts[1], ref context);
                Edge middleSecondLiveEdge = cyg(middleFace, corner.secondLiveContacts[0], corner.secondLiveContacts[1], ref context);
                Edge thirdPatchLiveEdge = cyg(thirdFace, corner.secondLiveContacts[0], corner.secondLiveContacts[1], ref context);
                Edge thirdStripeEdge = cyg(thirdFace, corner.secondContacts[0], corner.secondContacts[1], ref context);
                Edge[] firstSideEdges = new Edge[2];
                Edge[] middleSideEdges = new Edge[2];
                Edge[] thirdSideEdges = new Edge[2];
                for (int side = 0; side < 2; side++)
                {
                    firstSideEdges[side] = cyg(firstFace, corner.firstContacts[side], corner.firstLiveContacts[side], ref context);
                    middleSideEdges[side] = cyg(middleFace, corner.firstLiveContacts[side], corner.secondLiveContacts[side], ref context);
                    thirdSideEdges[side] = cyg(thirdFace, corner.secondLiveContacts[side], corner.secondContacts[side], ref context);
                }
                // All six named edges and all six side edges are needed; a single unidentified
                // edge stops the split.
                if (firstStripeEdge == null || firstPatchLiveEdge == null || middleFirstLiveEdge == null || middleSecondLiveEdge == null || thirdPatchLiveEdge == null || thirdStripeEdge == null ||
                    firstSideEdges.Any((Edge edge) => edge == null) || middleSideEdges.Any((Edge edge) => edge == null) ||
                    thirdSideEdges.Any((Edge edge) => edge == null))
                {
                    splitFailure = "split patch boundaries could not be identified";
                    return false;
                }
                // Gives splitState a defined value before it is passed by ref to gbq, and clears
                // any earlier failure text.
                splitState.exactSplitFailure = null;
                // The outer edges of the first and third patches are fitted to the stripe faces
                // using each joint's pcurve on its stripe. With replaceSupportBoundary false and
                // no 3D curve given, gbq leaves the stripe faces themselves alone. The ||
                // short-circuits, so a failing first call skips the second.
                if (!gbq(firstFace, firstStripeEdge, corner.firstStripe.StripeFace, corner.firstJoint.Curve2D(corner.firstStripe.StripeFace),
                        false, null, out Edge firstExactJoint, ref context, ref splitState) ||
                    !gbq(thirdFace, thirdStripeEdge, corner.secondStripe.StripeFace, corner.secondJoint.Curve2D(corner.secondStripe.StripeFace),
                        false, null, out Edge secondExactJoint, ref context, ref splitState))
                {
                    splitFailure = "split stripe boundary failed: " + splitState.exactSplitFailure;
                    return false;
                }
                // Side edges are fitted to the support faces using the connector pcurves. Passing
                // the connector as authoritativeBoundary3D makes gbq give fyq a true flag together
                // with that curve, even though replaceSupportBoundary is false.
                Edge[] firstExactSupportEdges = new Edge[2];
                Edge[] secondExactSupportEdges = new Edge[2];
                for (int side = 0; side < 2; side++)
                {
                    if (!gbq(firstFace, firstSideEdges[side], corner.firstSupports[side], corner.firstConnectorPCurves[side],
                        false, corner.firstConnectorCurves[side], out firstExactSupportEdges[side], ref context, ref splitState) ||
                        !gbq(thirdFace, thirdSideEdges[side], corner.secondSupports[side], corner.secondConnectorPCurves[side],
                        false, corner.secondConnectorCurves[side], out secondExactSupportEdges[side], ref context, ref splitState))
                    {
                        splitFailure = "split support boundary failed: " + splitState.exactSplitFailure;
                        return false;
                    }
                    // The 3D curves of both exact support edges of a side are passed to
                    // IxviToMarkPhysicalCurvedJunctionRail with the same label.
                    IxviToMarkPhysicalCurvedJunctionRail(firstExactSupportEdges[side].Curve3D,
                        "symmetric-split-exact-support-boundary");
                    IxviToMarkPhysicalCurvedJunctionRail(secondExactSupportEdges[side].Curve3D,
                        "symmetric-split-exact-support-boundary");
                }
                // Pairs each seam edge of a later patch with the matching edge of the earlier one:
                // middle with first along firstSection, then third with middle along
                // secondSection.
                if (!cyy(middleFace, middleFirstLiveEdge, firstPatchLiveEdge, ref context) || !cyy(thirdFace, thirdPatchLiveEdge, middleSecondLiveEdge, ref context))
                {
                    splitFailure = "internal support-transition edge sharing failed";
                    return false;
                }
                // cyi receives a stripe face, its current joint and the exact edge from gbq. These
                // are the first calls here that change faces which existed before this method ran.
                bool firstJointReplaced = cyi(corner.firstStripe.StripeFace, corner.firstJoint, firstExactJoint, ref context);
                if (!firstJointReplaced ||
                    !cyi(corner.secondStripe.StripeFace, corner.secondJoint, secondExactJoint, ref context))
                {
                    // A failed second swap undoes the first, so neither stripe is left half updated.
                    if (firstJointReplaced) cyi(corner.firstStripe.StripeFace, firstExactJoint, corner.firstJoint, ref context);
                    splitFailure = "split stripe section replacement failed";
                    return false;
                }
                // cyd gets each stripe record with its old and new joint. Both records are then
                // stored back under their source edges.
                cyd(corner.firstStripe, corner.firstJoint, firstExactJoint);
                cyd(corner.secondStripe, corner.secondJoint, secondExactJoint);
                filletStripes[context.firstSourceEdge] = corner.firstStripe;
                filletStripes[context.secondSourceEdge] = corner.secondStripe;
                // Only existing rawFillets entries are rewritten, none are added. Each keeps its
                // curve (Item1) and gets a new tuple pointing at the current stripe face.
                if (rawFillets.TryGetValue(context.firstSourceEdge, out Tuple<ICurve, Face> firstRaw))
                {
                    rawFillets[context.firstSourceEdge] = new Tuple<ICurve, Face>(firstRaw.Item1, corner.firstStripe.StripeFace);
                }
                if (rawFillets.TryGetValue(context.secondSourceEdge, out Tuple<ICurve, Face> secondRaw))
                {
                    rawFillets[context.secondSourceEdge] = new Tuple<ICurve, Face>(secondRaw.Item1, corner.secondStripe.StripeFace);
                }
                // Each exact support edge is mapped to its support face and the patch it bounds.
                // The middle patch has no support edges registered here.
                for (int side = 0; side < 2; side++)
                {
                    tangentialIntersectionEdges[firstExactSupportEdges[side]] = new Tuple<Face, Face>(corner.firstSupports[side], firstFace);
                    tangentialIntersectionEdges[secondExactSupportEdges[side]] = new Tuple<Face, Face>(corner.secondSupports[side], thirdFace);
                }
                // The outputs are assigned only after every step has succeeded.
                firstPatch = firstFace;
                middlePatch = middleFace;
                thirdPatch = thirdFace;
                WriteTrace("more-three split support-transition corner committed patches=" +
                    firstFace.GetHashCode() + "/" + middleFace.GetHashCode() + "/" + thirdFace.GetHashCode());
                return true;
            }

            /// <summary>
            /// Makes a generated face's provisional edge exact against a support face. fyq builds
            /// the exact edge, cyi puts it into the generated face, and, when
            /// replaceSupportBoundary is set, the support's matching edge is also replaced by it.
            /// Any failure leaves its reason in splitState.exactSplitFailure.
            /// </summary>
            internal bool gbq(Face generated, Edge provisional, Face support,
                Curve2D.ICurve2D supportPCurve, bool replaceSupportBoundary,
                ICurve authoritativeBoundary3D, out Edge exact, ref CornerPatchContext context, ref SplitFailureState splitState)
            {
                exact = null;
                // The flag given to fyq is true when replaceSupportBoundary is set or a 3D
                // boundary curve is supplied. gbp's stripe calls therefore pass false, and its
                // side calls pass true with the connector curve.
                if (!fyq(provisional, generated, support, supportPCurve, context.tolerance,
                    out exact, out string failureReason, replaceSupportBoundary || authoritativeBoundary3D != null,
                    authoritativeBoundary3D))
                {
                    splitState.exactSplitFailure = failureReason;
                    return false;
                }
                if (!cyi(generated, provisional, exact, ref context))
                {
                    splitState.exactSplitFailure = "split patch exact edge replacement failed";
                    return false;
                }
                if (replaceSupportBoundary)
                {
                    // cyh looks up the support's own edge for the exact rail. The exact edge's
                    // pcurve on the support is cloned for the replacement call; a null result from
                    // either lookup aborts.
                    Edge supportEdge = cyh(support, exact, ref context);
                    Curve2D.ICurve2D exactPCurve = exact.Curve2D(support)?.Clone();
                    if (supportEdge == null || exactPCurve == null)
                    {
                        b_failSplit(ref splitState, "split support wire has no matching exact rail");
                        return false;
                    }
                    // Picks the orientation by summing endpoint distances. For example, take
                    // supportEdge from (0,0,0) to (1,0,0) and exact from (1,0,0) to (0,0,0). The
                    // same-direction gap is 1+1=2 and the reversed gap is 0, so false (reversed)
                    // is passed. A tie keeps the same direction.
                    double sameDirectionGap = supportEdge.Vertex1.Position | exact.Vertex1.Position;
                    sameDirectionGap += supportEdge.Vertex2.Position | exact.Vertex2.Position;
                    double reversedGap = supportEdge.Vertex1.Position | exact.Vertex2.Position;
                    reversedGap += supportEdge.Vertex2.Position | exact.Vertex1.Position;
                    if (!support.ReplaceEdgeKnownDirection(supportEdge, exact, sameDirectionGap <= reversedGap,
                        true, context.endpointTolerance, true, exactPCurve, true))
                    {
                        splitState.exactSplitFailure = "split support exact edge replacement failed";
                        return false;
                    }
                }
                return true;
            }

            /// <summary>
            /// Stores reason in the split state, as the direct assignments elsewhere in gbq do.
            /// </summary>
            private static void b_failSplit(ref SplitFailureState splitState, string reason)
            {
                splitState.exactSplitFailure = reason;
            }

            /// <summary>
            /// Variant of gbq for a single completed patch. fyq gets a false flag and no 3D curve,
            /// cyi targets corner.completedPatch, no support face is touched, and the reason goes
            /// to corner.exactFailure.
            /// </summary>
            internal bool gbr(Edge provisional, Face support, Curve2D.ICurve2D supportPCurve, out Edge exact, ref CornerPatchContext context, ref ThreePatchCompositeState corner)
            {
                exact = null;
                if (!fyq(provisional, corner.completedPatch, support, supportPCurve, context.tolerance,
                    out exact, out string failureReason, false, null))
                {
                    corner.exactFailure = failureReason;
                    return false;
                }
                if (!cyi(corner.completedPatch, provisional, exact, ref context))
                {
                    corner.exactFailure = "patch edge replacement failed";
                    return false;
                }
                return true;
            }

            /// <summary>
            /// Closes a corner between a moving stripe and a fixed stripe with one four-sided
            /// patch. Each link holds a live edge, a support of the moving stripe and the matching
            /// fixed support. orientedLinks must contain at least two links, because its first two
            /// are indexed directly. The moving stripe is rebuilt to reach the live-edge contacts
            /// before the patch is fitted between its new section and the fixed stripe's section.
            /// </summary>
            internal bool gbs(Edge movingSource, Edge fixedSource, ICurve movingSectionArgument, ICurve fixedSectionArgument,
                List<Tuple<Edge, Face, Face>> orientedLinks, out Face patch, out string failure, ref CornerPatchContext context)
            {
                patch = null;
                failure = null;
                // The moving stripe record lives in cornerState so that gbt and gbv can read it
                // through the shared ref state.
                MovingStripePatchState cornerState = default;
                if (!filletStripes.TryGetValue(movingSource, out cornerState.movingStripe) ||
                    !filletStripes.TryGetValue(fixedSource, out IxviToFilletStripeData fixedStripe))
                {
                    failure = "stripe record missing";
                    return false;
                }
                // gbb looks up each stripe's joint edge. Its 3D curve overrides the section
                // argument, so the argument is used only when a joint exists but has no 3D curve,
                // since a missing joint fails the check below.
                Edge movingJoint = gbb(movingSource, cornerState.movingStripe, movingSectionArgument, ref context);
                Edge fixedJoint = gbb(fixedSource, fixedStripe, fixedSectionArgument, ref context);
                ICurve movingSection = movingJoint?.Curve3D ?? movingSectionArgument;
                ICurve fixedSection = fixedJoint?.Curve3D ?? fixedSectionArgument;
                if (movingJoint == null || fixedJoint == null || movingSection == null || fixedSection == null)
                {
                    failure = "joint section edge missing";
                    return false;
                }
                IxviToFilletStripeData rebuiltStripe = null;
                ICurve rebuiltSection = null;
                GeoPoint rebuiltCenter = GeoPoint.Origin;
                string lastFailure = null;
                // The fixed supports of the first two links carry the two connectors and bound the
                // patch's sides.
                Face firstSupport = orientedLinks[0].Item3;
                Face secondSupport = orientedLinks[1].Item3;
                // Contacts are keyed by the moving rail. If two links resolve to the same rail,
                // the later one overwrites the earlier one, and the lookup after the loop then
                // lacks the other rail.
                Dictionary<Edge, GeoPoint> liveContacts = new Dictionary<Edge, GeoPoint>();
                foreach (Tuple<Edge, Face, Face> link in orientedLinks)
                {
                    Face linkSupport = link.Item2;
                    Face linkFixedSupport = link.Item3;
                    // The rail is chosen by reference identity of the link's support with Support1
                    // or Support2. A support matching neither gives a null rail, and the link is
                    // skipped.
                    Edge movingRail = ReferenceEquals(cornerState.movingStripe.Support1, linkSupport) ? cornerState.movingStripe.TangentRailOnSupport1 :
                        ReferenceEquals(cornerState.movingStripe.Support2, linkSupport) ? cornerState.movingStripe.TangentRailOnSupport2 : null;
                    // cxo gives the rail's and the live edge's pcurves on the link support, so
                    // their intersection is found in that support's parameter space.
                    Curve2D.ICurve2D railPCurve = cxo(movingRail, linkSupport);
                    Curve2D.ICurve2D livePCurve = cxo(link.Item1, linkSupport);
                    if (movingRail == null || railPCurve == null || livePCurve == null)
                    {
                        lastFailure = "live-edge pcurve topology incomplete";
                        continue;
                    }
                    // The end of the moving section nearer this support surface. The distance from
                    // it to a contact measures how far the stripe must be extended.
                    GeoPoint sectionEnd = linkSupport.Surface.GetDistance(movingSection.StartPoint) <= linkSupport.Surface.GetDistance(movingSection.EndPoint) ?
                        movingSection.StartPoint : movingSection.EndPoint;
                    Curve2D.GeoPoint2DWithParameter[] intersections = null;
                    // An exception here only skips this link. lastFailure keeps just the most
                    // recent reason, which is what a later failure message reports.
                    try
                    {
                        intersections = railPCurve.Intersect(livePCurve);
                    }
                    catch (Exception ex)
                    {
                        lastFailure = "support pcurve intersection " + ex.GetType().Name + ": " + ex.Message;
                        continue;
                    }
                    if (intersections == null || intersections.Length == 0)
                    {
                        lastFailure = "support pcurve continuations do not meet";
                        continue;
                    }
                    GeoPoint bestContact = GeoPoint.Origin;
                    bool found = false;
                    double bestScore = double.MaxValue;
                    // Every intersection is tried as a seed. gbt refines it, and the result is
                    // accepted only if the stripe and fixed-support residuals are within
                    // endpointTolerance and candidate.par2 lies in [-0.5, 1.5]. For example, par2
                    // = 1.2 passes and 1.6 is rejected.
                    foreach (Curve2D.GeoPoint2DWithParameter intersection in intersections)
                    {
                        Curve2D.GeoPoint2DWithParameter candidate = intersection;
                        GeoPoint seedPoint = linkSupport.Surface.PointAt(candidate.p);
                        if (!gbt(movingRail, linkSupport, linkFixedSupport, link.Item1, seedPoint, out GeoPoint refinedContact, out double railParameter, out string rejection, ref cornerState))
                        {
                            WriteTrace("more-three anchor refinement rejected moving=" + movingSource.GetHashCode() +
                                " parameters=" + candidate.par1.ToString("G17") + "/" + candidate.par2.ToString("G17") +
                                " reason=" + rejection);
                            lastFailure = rejection;
                            continue;
                        }
                        double extension = refinedContact | sectionEnd;
                        double stripeResidual = cornerState.movingStripe.StripeFace.Surface.GetDistance(refinedContact);
                        double fixedResidual = linkFixedSupport.Surface.GetDistance(refinedContact);
                        bool accepted = double.IsFinite(extension) && double.IsFinite(stripeResidual) && double.IsFinite(fixedResidual) &&
                            stripeResidual <= context.endpointTolerance && fixedResidual <= context.endpointTolerance &&
                            candidate.par2 >= -0.5 && candidate.par2 <= 1.5;
                        WriteTrace("more-three anchor moving=" + movingSource.GetHashCode() +
                            " parameters=" + candidate.par1.ToString("G17") + "/" + candidate.par2.ToString("G17") +
                            " railParameter=" + railParameter.ToString("G17") + " residuals=" +
                            stripeResidual.ToString("G17") + "/" + fixedResidual.ToString("G17") + " extension=" + extension.ToString("G17") +
                            " accepted=" + accepted.ToString());
                        if (accepted)
                        {
                            // The lowest sum of extension and residuals wins. An extension of 0.3
                            // with residuals of 1e-9 each scores about 0.3 and beats an extension
                            // of 0.5.
                            double score = extension + stripeResidual + fixedResidual;
                            if (score < bestScore)
                            {
                                bestScore = score;
                                bestContact = refinedContact;
                                found = true;
                            }
                        }
                    }
                    if (!found)
                    {
                        lastFailure = "no exact live-edge intersection passed residual checks";
                        continue;
                    }
                    liveContacts[movingRail] = bestContact;
                }
                // Both rails need a contact; otherwise nothing has been changed yet and the method
                // fails with the last recorded reason.
                if (!liveContacts.TryGetValue(cornerState.movingStripe.TangentRailOnSupport1, out GeoPoint firstContact) ||
                    !liveContacts.TryGetValue(cornerState.movingStripe.TangentRailOnSupport2, out GeoPoint secondContact))
                {
                    failure = "stripe extension failed: both live-edge contacts were not found; " + lastFailure;
                    return false;
                }
                // The end of the moving section nearer Support1, handed to gav as the start from
                // which the stripe is rebuilt.
                GeoPoint sectionStart = cornerState.movingStripe.Support1.Surface.GetDistance(movingSection.StartPoint) <=
                    cornerState.movingStripe.Support1.Surface.GetDistance(movingSection.EndPoint) ?
                    movingSection.StartPoint : movingSection.EndPoint;
                // gav receives Support1, the moving source and record, the section with its chosen
                // end, both contacts and the rail on Support1. It returns the rebuilt stripe, its
                // new section and a centre, or a reason in lastFailure.
                if (!gav(cornerState.movingStripe.Support1, movingSource, cornerState.movingStripe, movingSection, sectionStart, firstContact,
                    cornerState.movingStripe.TangentRailOnSupport1, out rebuiltStripe, out rebuiltSection, out rebuiltCenter, out lastFailure,
                    firstContact, secondContact, null))
                {
                    failure = "stripe extension failed: " + lastFailure;
                    return false;
                }
                // A successful gav call with a null stripe or section is still treated as a
                // failure.
                if (rebuiltStripe == null || rebuiltSection == null)
                {
                    failure = "stripe extension failed: " + lastFailure;
                    return false;
                }
                WriteTrace("more-three corner bottom input=" + rebuiltSection.StartPoint + " -> " + rebuiltSection.EndPoint +
                    " fixed=" + fixedSection.StartPoint + " -> " + fixedSection.EndPoint);
                // gbd maps the ends of the rebuilt section (bottom) and the fixed section (top)
                // onto the two paired supports.
                if (!gbd(rebuiltSection, firstSupport, secondSupport, out GeoPoint bottomFirst, out GeoPoint bottomSecond,
                        ref context) ||
                    !gbd(fixedSection, firstSupport, secondSupport, out GeoPoint topFirst, out GeoPoint topSecond,
                        ref context))
                {
                    failure = "stripe sections cannot be mapped to paired supports";
                    return false;
                }
                // Only the bottom points are checked against the supports here: the rebuilt stripe
                // must actually reach both of them.
                if (firstSupport.Surface.GetDistance(bottomFirst) > context.endpointTolerance ||
                    secondSupport.Surface.GetDistance(bottomSecond) > context.endpointTolerance)
                {
                    failure = "rebuilt stripe did not reach both live supports";
                    return false;
                }
                ICurve bottomCurve = null;
                ICurve topCurve = null;
                // cyf builds a connector on each support from its bottom point to its top point,
                // returning both a pcurve and a 3D curve.
                if (!cyf(firstSupport, bottomFirst, topFirst, out Curve2D.ICurve2D firstConnectorPCurve, out ICurve firstConnector, ref context) ||
                    !cyf(secondSupport, bottomSecond, topSecond, out Curve2D.ICurve2D secondConnectorPCurve, out ICurve secondConnector, ref context))
                {
                    failure = "support connector construction failed";
                    return false;
                }
                // The corner points are replaced by the connector end points, so that the sections
                // built next end exactly where the connectors do and the Coons boundaries close.
                bottomFirst = firstConnector.StartPoint;
                topFirst = firstConnector.EndPoint;
                bottomSecond = secondConnector.StartPoint;
                topSecond = secondConnector.EndPoint;
                // Both sections are rebuilt as straight pcurves on their stripe faces between the
                // connector ends, and gbu rejects them if they stray from the original section
                // curves.
                if (!gbu(rebuiltStripe.StripeFace, gbb(movingSource, rebuiltStripe, rebuiltSection, ref context), rebuiltSection, bottomFirst, bottomSecond,
                        out Curve2D.ICurve2D bottomPCurve, out bottomCurve, ref context) ||
                    !gbu(fixedStripe.StripeFace, fixedJoint, fixedSection, topFirst, topSecond, out Curve2D.ICurve2D topPCurve, out topCurve,
                        ref context))
                {
                    failure = "connector-aligned stripe section construction failed";
                    return false;
                }
                // Boundary order here is bottom, second connector, top, first connector.
                CoonsBoundarySurface surface = new CoonsBoundarySurface(bottomCurve, secondConnector, topCurve, firstConnector);
                patch = Face.MakeFace(surface,
                    new SimpleShape(Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                if (patch == null)
                {
                    failure = "four-boundary corner patch construction failed";
                    return false;
                }
                // Unlike gbp, which copies from the first stripe, this patch takes its attributes
                // from the fixed stripe's face.
                patch.CopyAttributes(fixedStripe.StripeFace);
                Edge rebuiltJoint = gbb(movingSource, rebuiltStripe, rebuiltSection, ref context);
                if (rebuiltJoint?.Curve3D == null)
                {
                    failure = "rebuilt stripe joint edge missing";
                    // From here on the patch has been created, so each failure also clears the
                    // output.
                    patch = null;
                    return false;
                }
                // The four boundary edges are found by their corner points, using the
                // connector-aligned positions set above.
                Edge bottomEdge = cyg(patch, bottomFirst, bottomSecond, ref context);
                Edge topEdge = cyg(patch, topFirst, topSecond, ref context);
                Edge firstSideEdge = cyg(patch, bottomFirst, topFirst, ref context);
                Edge secondSideEdge = cyg(patch, bottomSecond, topSecond, ref context);
                if (bottomEdge == null || topEdge == null || firstSideEdge == null || secondSideEdge == null)
                {
                    failure = "corner patch boundary identification failed";
                    patch = null;
                    return false;
                }
                // gbv reads the patch from cornerState, so completedPatch must be set before the
                // first gbv call.
                cornerState.completedPatch = patch;
                cornerState.exactBoundaryFailure = null;
                // Bottom is fitted against the rebuilt stripe face, top against the fixed stripe
                // face, and each side against its support with its connector pcurve. The chain
                // stops at the first failure, whose reason gbv has stored.
                if (!gbv(bottomEdge, rebuiltStripe.StripeFace, bottomPCurve, false, out Edge exactBottom, ref context, ref cornerState) ||
                    !gbv(topEdge, fixedStripe.StripeFace, topPCurve, false, out Edge exactTop, ref context, ref cornerState) ||
                    !gbv(firstSideEdge, firstSupport, firstConnectorPCurve, false, out Edge exactFirstSide, ref context, ref cornerState) ||
                    !gbv(secondSideEdge, secondSupport, secondConnectorPCurve, false, out Edge exactSecondSide, ref context, ref cornerState))
                {
                    failure = cornerState.exactBoundaryFailure ?? "exact corner boundary construction failed";
                    patch = null;
                    return false;
                }
                // cyi receives each stripe face, its joint and the exact edge from the patch.
                if (!cyi(rebuiltStripe.StripeFace, rebuiltJoint, exactBottom, ref context) ||
                    !cyi(fixedStripe.StripeFace, fixedJoint, exactTop, ref context))
                {
                    failure = "stripe section replacement failed";
                    patch = null;
                    return false;
                }
                cyd(rebuiltStripe, rebuiltJoint, exactBottom);
                cyd(fixedStripe, fixedJoint, exactTop);
                // The old moving stripe's rails are removed before the rebuilt stripe's rails are
                // added. If the rebuilt stripe reuses a rail, removing it afterwards would drop
                // its new entry.
                tangentialIntersectionEdges.Remove(cornerState.movingStripe.TangentRailOnSupport1);
                tangentialIntersectionEdges.Remove(cornerState.movingStripe.TangentRailOnSupport2);
                filletStripes[movingSource] = rebuiltStripe;
                filletStripes[fixedSource] = fixedStripe;
                // Only the moving source's rawFillets entry is updated, because only its stripe
                // record was replaced.
                if (rawFillets.TryGetValue(movingSource, out Tuple<ICurve, Face> raw))
                {
                    rawFillets[movingSource] = new Tuple<ICurve, Face>(raw.Item1, rebuiltStripe.StripeFace);
                }
                if (rebuiltStripe.TangentRailOnSupport1 != null)
                {
                    tangentialIntersectionEdges[rebuiltStripe.TangentRailOnSupport1] =
                        new Tuple<Face, Face>(rebuiltStripe.Support1, rebuiltStripe.StripeFace);
                }
                if (rebuiltStripe.TangentRailOnSupport2 != null)
                {
                    tangentialIntersectionEdges[rebuiltStripe.TangentRailOnSupport2] =
                        new Tuple<Face, Face>(rebuiltStripe.Support2, rebuiltStripe.StripeFace);
                }
                WriteTrace("more-three rebuilt stripe committed source=" + movingSource.GetHashCode() +
                    " raw=" + rebuiltStripe.StripeFace.GetHashCode() +
                    " support1=" + (rebuiltStripe.Support1?.GetHashCode().ToString() ?? "null") +
                    " rail1=" + (rebuiltStripe.TangentRailOnSupport1?.GetHashCode().ToString() ?? "null") +
                    " support2=" + (rebuiltStripe.Support2?.GetHashCode().ToString() ?? "null") +
                    " rail2=" + (rebuiltStripe.TangentRailOnSupport2?.GetHashCode().ToString() ?? "null"));
                // The patch's exact side edges are labelled and mapped to their support faces and
                // the patch, as gbp does for its outer patches.
                IxviToMarkPhysicalCurvedJunctionRail(exactFirstSide.Curve3D,
                    "rebuilt-stripe-corner-support-boundary");
                IxviToMarkPhysicalCurvedJunctionRail(exactSecondSide.Curve3D,
                    "rebuilt-stripe-corner-support-boundary");
                tangentialIntersectionEdges[exactFirstSide] = new Tuple<Face, Face>(firstSupport, patch);
                tangentialIntersectionEdges[exactSecondSide] = new Tuple<Face, Face>(secondSupport, patch);
                WriteTrace("more-three corner committed moving=" + movingSource.GetHashCode() +
                    " fixed=" + fixedSource.GetHashCode() +
                    " rebuiltCenter=" + rebuiltCenter.ToString());
                return true;
            }

            /// <summary>
            /// Refines a seed point into a contact that lies on the moving rail, the fixed support,
            /// the moving support and the stripe surface, and near the live edge when that edge has
            /// a 3D curve. On failure, exactContact keeps the seed and railParameter stays 0.
            /// </summary>
            internal bool gbt(Edge movingRail, Face movingSupport, Face fixedSupport,
                Edge liveEdge, GeoPoint seed, out GeoPoint exactContact,
                out double railParameter, out string contactFailure, ref MovingStripePatchState cornerState)
            {
                exactContact = seed;
                railParameter = 0.0;
                contactFailure = null;
                // Any missing curve or surface fails up front, before Newton iteration is tried.
                if (movingRail?.Curve3D == null || movingSupport?.Surface == null ||
                    fixedSupport?.Surface == null || cornerState.movingStripe?.StripeFace?.Surface == null)
                {
                    contactFailure = "three-surface contact data incomplete";
                    return false;
                }
                try
                {
                    GeoPoint startPoint = seed;
                    // Newton intersection of the rail's 3D curve with the fixed support surface.
                    // It starts from the seed and is bounded by the extent of the fixed support's
                    // area, yielding a uv on the support and a parameter on the rail.
                    if (!BoxedSurfaceEx.NewtonCurveIntersection(movingRail.Curve3D,
                        fixedSupport.Surface, fixedSupport.Area.GetExtent(), ref startPoint,
                        out GeoPoint2D fixedUv, out railParameter))
                    {
                        contactFailure = "authoritative rail does not meet fixed support";
                        return false;
                    }
                    GeoPoint railPoint = movingRail.Curve3D.PointAt(railParameter);
                    GeoPoint supportPoint = fixedSupport.Surface.PointAt(fixedUv);
                    // The contact is built from both the rail point and the support point;
                    // pointGap checks that the two actually agree.
                    exactContact = new GeoPoint(railPoint, supportPoint);
                    double pointGap = railPoint | supportPoint;
                    double movingResidual = movingSupport.Surface.GetDistance(exactContact);
                    double stripeResidual = cornerState.movingStripe.StripeFace.Surface.GetDistance(exactContact);
                    double fixedResidual = fixedSupport.Surface.GetDistance(exactContact);
                    // Stays 0 when the live edge has no 3D curve, so that check then always
                    // passes.
                    double liveResidual = 0.0;
                    if (liveEdge?.Curve3D != null)
                    {
                        double liveParameter = liveEdge.Curve3D.PositionOf(exactContact);
                        liveResidual = exactContact | liveEdge.Curve3D.PointAt(liveParameter);
                    }
                    // Scales with the fillet radius. With radius 5 the tolerance is the larger of
                    // 5e-8 and 10·Precision.eps, and a zero radius leaves just 10·Precision.eps.
                    double tolerance = Math.Max(Math.Abs(radius) * 1e-8, Precision.eps * 10.0);
                    bool accepted = double.IsFinite(pointGap) && double.IsFinite(movingResidual) && double.IsFinite(stripeResidual) &&
                        double.IsFinite(fixedResidual) && double.IsFinite(liveResidual) && pointGap <= tolerance && movingResidual <= tolerance && stripeResidual <= tolerance &&
                        fixedResidual <= tolerance && liveResidual <= tolerance;
                    WriteTrace("more-three refined three-surface contact rail=" + movingRail.GetHashCode() +
                        " seed=" + seed + " exact=" + exactContact + " parameter=" +
                        railParameter.ToString("G17") + " residuals=" + pointGap.ToString("G17") + "/" +
                        movingResidual.ToString("G17") + "/" + stripeResidual.ToString("G17") + "/" + fixedResidual.ToString("G17") + "/" +
                        liveResidual.ToString("G17") + " tolerance=" + tolerance.ToString("G17") + " accepted=" + accepted);
                    if (!accepted)
                    {
                        contactFailure = "refined contact is not common to all three surfaces";
                        return false;
                    }
                    return true;
                }
                catch (Exception ex)
                {
                    contactFailure = "three-surface refinement " + ex.GetType().Name + ": " + ex.Message;
                    return false;
                }
            }

            /// <summary>
            /// Builds a section on a stripe face as a straight line in its parameter space between
            /// two given 3D points. It accepts the section only if the end points land within
            /// endpointLimit and the curve stays within curveLimit of sourceSection. On any failure
            /// both outputs are null.
            /// </summary>
            internal bool gbu(Face stripeFace, Edge sourceJoint, ICurve sourceSection,
                GeoPoint sectionStart, GeoPoint sectionEnd, out Curve2D.ICurve2D sectionPCurve,
                out ICurve sectionCurve, ref CornerPatchContext context)
            {
                sectionPCurve = null;
                sectionCurve = null;
                if (stripeFace?.Surface == null || sourceJoint == null || sourceSection == null)
                {
                    return false;
                }
                try
                {
                    GeoPoint2D startUv = stripeFace.Surface.PositionOf(sectionStart);
                    GeoPoint2D endUv = stripeFace.Surface.PositionOf(sectionEnd);
                    Curve2D.ICurve2D jointPCurve = sourceJoint.Curve2D(stripeFace)?.Clone();
                    if (jointPCurve == null)
                    {
                        return false;
                    }
                    // The joint pcurve is turned to match the requested ends. For example, if
                    // jointStart lies on sectionEnd and jointEnd on sectionStart, the reversed gap
                    // is 0 and the pcurve is reversed, so each uv is adjusted against the nearer
                    // joint end.
                    GeoPoint jointStart = stripeFace.Surface.PointAt(jointPCurve.StartPoint);
                    GeoPoint jointEnd = stripeFace.Surface.PointAt(jointPCurve.EndPoint);
                    double sameGap = (jointStart | sectionStart) + (jointEnd | sectionEnd);
                    double reversedGap = (jointStart | sectionEnd) + (jointEnd | sectionStart);
                    if (reversedGap < sameGap)
                    {
                        jointPCurve.Reverse();
                    }
                    try
                    {
                        // Each uv is paired with the matching joint pcurve end for periodic
                        // adjustment. An exception from this step is ignored, and construction
                        // continues with the current uv values.
                        SurfaceHelper.AdjustPeriodicStartPoint(stripeFace.Surface, jointPCurve.StartPoint, ref startUv);
                        SurfaceHelper.AdjustPeriodicStartPoint(stripeFace.Surface, jointPCurve.EndPoint, ref endUv);
                    }
                    catch
                    {
                    }
                    sectionPCurve = new Curve2D.Line2D(startUv, endUv);
                    sectionCurve = new SurfaceCurve(stripeFace.Surface, sectionPCurve.Clone());
                    double endpointDeviation = Math.Max(sectionCurve.StartPoint | sectionStart, sectionCurve.EndPoint | sectionEnd);
                    double forwardDeviation = 0.0;
                    double backwardDeviation = 0.0;
                    // Seventeen samples at parameters 0, 1/16, …, 1 are compared with
                    // sourceSection run forwards and backwards. The smaller maximum is kept, so
                    // the source section's direction does not matter.
                    for (int step = 0; step <= 16; step++)
                    {
                        double parameter = step / 16.0;
                        GeoPoint point = sectionCurve.PointAt(parameter);
                        forwardDeviation = Math.Max(forwardDeviation, point | sourceSection.PointAt(parameter));
                        backwardDeviation = Math.Max(backwardDeviation, point | sourceSection.PointAt(1.0 - parameter));
                    }
                    double curveDeviation = Math.Min(forwardDeviation, backwardDeviation);
                    // End points must match almost exactly, while the interior only has to stay
                    // within max(4·endpointTolerance, 1e-6·|radius|). For radius 10 the latter
                    // term is 1e-5.
                    double endpointLimit = Math.Max(Precision.eps * 5.0, Math.Abs(radius) * 1e-8);
                    double curveLimit = Math.Max(context.endpointTolerance * 4.0, Math.Abs(radius) * 1e-6);
                    WriteTrace("more-three connector-aligned stripe section surface=" +
                        stripeFace.Surface.GetType().Name +
                        " endpoint=" + endpointDeviation.ToString("G17") + " curve=" + curveDeviation.ToString("G17"));
                    return double.IsFinite(endpointDeviation) && double.IsFinite(curveDeviation) && endpointDeviation <= endpointLimit && curveDeviation <= curveLimit;
                }
                catch
                {
                    sectionPCurve = null;
                    sectionCurve = null;
                    return false;
                }
            }

            /// <summary>
            /// Variant of gbr for the moving-stripe corner. It uses cornerState.completedPatch and
            /// records a prefixed reason in exactBoundaryFailure. preservePatchBoundary is passed
            /// straight to fyq, and gbs passes false for it.
            /// </summary>
            internal bool gbv(Edge provisional, Face support, Curve2D.ICurve2D supportPCurve,
                bool preservePatchBoundary, out Edge exact, ref CornerPatchContext context, ref MovingStripePatchState cornerState)
            {
                exact = null;
                if (!fyq(provisional, cornerState.completedPatch, support, supportPCurve, context.tolerance,
                    out exact, out string failureReason, preservePatchBoundary, null))
                {
                    cornerState.exactBoundaryFailure = "shared corner boundary failed: " + failureReason;
                    return false;
                }
                if (!cyi(cornerState.completedPatch, provisional, exact, ref context))
                {
                    cornerState.exactBoundaryFailure = "corner patch edge replacement failed";
                    return false;
                }
                return true;
            }
        }
    }
}
