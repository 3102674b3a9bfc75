/*
 * Rounds selected edges of a solid shell, either by building fillet faces locally or by
 * subtracting a swept tool shell, and decides which builder applies to the current edge selection.
 * The single plane-to-linear-extrusion routine tries several builders in turn. If all of them
 * fail, it builds the fillet itself: it intersects offset surfaces to get a spine, sweeps a
 * section along it, cuts the rounded corner out of the neighbouring faces and sews everything into
 * a closed shell. The predicates and pocket builders read the shared `edges`, `toRound` and
 * `radius` state and check chain shape, common planar face and side-face surface types before any
 * geometry is built. Two direction helpers probe `toRound.Contains` at offset points to orient
 * vectors before a wedge tool is swept and subtracted. Every failure ends in null or false, so
 * callers can fall through to the next strategy.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class RoundEdgesState
        {
            /// <summary>
            /// Returns a rounded copy of `sourceShell` or null. The extended-surface, adaptive and
            /// convex-cut builders are tried in that order, and each result must also survive
            /// `IxviToFinalizePlaneLinearLocalFilletForIxviTo` before it is returned. Only when all
            /// three yield nothing does the method fall through to its own section-and-trim
            /// construction further down.
            /// </summary>
            internal RalveLin.GeoObject.Shell TryRoundSinglePlaneLinearExtrusionEdgeLocally(RalveLin.GeoObject.Shell sourceShell, Edge edgeToRound, double filletRadius)
            {
                // The context is a struct passed by ref to the helpers, so they all see the same
                // inputs, trace flag and, later, the two support faces. `PlaneLinearLocalFail`
                // also uses it to log the reason for a failure.
                PlaneLinearLocalFilletContext context = default;
                context.edgeToRound = edgeToRound;
                context.sourceShell = sourceShell;
                context.filletRadius = filletRadius;
                context.traceLocal = false;
                try
                {
                    // Tracing is on only for the value "1" or a case-insensitive "true". If
                    // reading the environment throws, the empty catch leaves tracing off.
                    string traceSetting = Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_LOCAL");
                    context.traceLocal = traceSetting == "1" || string.Equals(traceSetting, "true", StringComparison.OrdinalIgnoreCase);
                }
                catch
                {
                }
                if (context.traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear] enter");
                // Rejects null inputs, an edge without a face on both sides, and a radius no
                // larger than `Precision.eps`. Whatever `PlaneLinearLocalFail` returns is handed
                // back unchanged to the caller.
                if (sourceShell == null || edgeToRound == null || edgeToRound.Curve3D == null || edgeToRound.PrimaryFace == null || edgeToRound.SecondaryFace == null || filletRadius <= Precision.eps)
                    return PlaneLinearLocalFail("invalid input", ref context);
                // The face order on the edge does not matter: one side must be a `PlaneSurface`
                // and the other a `SurfaceOfLinearExtrusion`, in either order.
                bool isPlaneLinearPair =
                    (edgeToRound.PrimaryFace.Surface is RalveLin.GeoObject.PlaneSurface && edgeToRound.SecondaryFace.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion) ||
                    (edgeToRound.PrimaryFace.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion && edgeToRound.SecondaryFace.Surface is RalveLin.GeoObject.PlaneSurface);
                if (!isPlaneLinearPair)
                    return PlaneLinearLocalFail("not plane-linear-extrusion", ref context);
                // Any edge curve that is not a `Line` counts as curved. For such edges the
                // convex-cut fallback is skipped unless the second environment switch below opts
                // in.
                bool curvedEdge = !(edgeToRound.Curve3D is RalveLin.GeoObject.Line);
                bool tryCurvedConvexCut = false;
                try
                {
                    string convexCutSetting = Environment.GetEnvironmentVariable("IXVITO_TRY_CURVED_PLANE_LINEAR_CONVEX_CUT");
                    tryCurvedConvexCut = convexCutSetting == "1" || string.Equals(convexCutSetting, "true", StringComparison.OrdinalIgnoreCase);
                }
                catch
                {
                }
                // All three finalize calls share this tolerance. For example, radius 2 gives 2e-5,
                // which is used whenever it exceeds `Precision.eps * 10000`.
                double finalizeTolerance = Math.Max(filletRadius * 1e-05, Precision.eps * 10000.0);
                RalveLin.GeoObject.Shell extended = TryRoundSinglePlaneLinearExtrusionEdgeExtendedSurfaceForIxviTo(sourceShell, edgeToRound, filletRadius, context.traceLocal);
                if (extended != null)
                {
                    extended = IxviToFinalizePlaneLinearLocalFilletForIxviTo(extended, finalizeTolerance, "extended", context.traceLocal);
                    if (extended != null)
                        return extended;
                }
                RalveLin.GeoObject.Shell adaptive = TryRoundSinglePlaneLinearExtrusionEdgeAdaptiveForIxviTo(sourceShell, edgeToRound, filletRadius, context.traceLocal);
                if (adaptive != null)
                {
                    adaptive = IxviToFinalizePlaneLinearLocalFilletForIxviTo(adaptive, finalizeTolerance, "adaptive", context.traceLocal);
                    if (adaptive != null)
                        return adaptive;
                }
                // Convex cut runs for straight edges always, and for curved edges only when the
                // opt-in variable is "1" or "true".
                if (!curvedEdge || tryCurvedConvexCut)
                {
                    RalveLin.GeoObject.Shell convexCut = TryPlaneLinearConvexCut(ref context);
                    if (convexCut != null)
                    {
                        convexCut = IxviToFinalizePlaneLinearLocalFilletForIxviTo(convexCut, finalizeTolerance, "convex-cut", context.traceLocal);
                        if (convexCut != null)
                            return convexCut;
                    }
                }
                else if (context.traceLocal)
                {
                    Console.Error.WriteLine("[RoundEdges plane-linear] skip convex cut fallback for curved extrusion edge");
                }
                if (curvedEdge && context.traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear] adaptive failed; trying section/trim local path for curved extrusion edge");

                // From here the fillet is built directly. The support faces are stored in the
                // context because later helpers such as `FindEndFaceAtCorner` and
                // `AcceptClosedCandidate` receive it by ref.
                context.primaryFace = edgeToRound.PrimaryFace;
                context.secondaryFace = edgeToRound.SecondaryFace;
                RalveLin.GeoObject.Face primaryFace = context.primaryFace;
                RalveLin.GeoObject.Face secondaryFace = context.secondaryFace;
                // Both support surfaces are offset by minus the radius. The intersection of the
                // two offsets becomes the spine along which the fillet section is swept. A null
                // offset on either side aborts.
                RalveLin.GeoObject.ISurface primaryOffset = primaryFace.Surface.GetOffsetSurface(-filletRadius);
                RalveLin.GeoObject.ISurface secondaryOffset = secondaryFace.Surface.GetOffsetSurface(-filletRadius);
                if (primaryOffset == null || secondaryOffset == null)
                    return PlaneLinearLocalFail("offset surface null", ref context);
                PlaneLinearLocalFilletGeometry geometry = default;
                try
                {
                    // The offsets are bounded to the original faces' UV ranges so that `Intersect`
                    // works on finite patches lying over the faces.
                    primaryOffset.SetBounds(primaryFace.GetUVBounds());
                    secondaryOffset.SetBounds(secondaryFace.GetUVBounds());
                    RalveLin.GeoObject.ICurve[] offsetIntersections = primaryOffset.Intersect(primaryFace.GetUVBounds(), secondaryOffset, secondaryFace.GetUVBounds());
                    if (offsetIntersections == null || offsetIntersections.Length == 0)
                        return PlaneLinearLocalFail("no offset intersection", ref context);
                    // Of several intersection curves, the one whose midpoint lies closest to the
                    // edge is taken. For example, midpoint distances of 3.0 and 0.7 select the
                    // second; on a tie the earlier curve is kept.
                    RalveLin.GeoObject.ICurve spine = offsetIntersections[0];
                    double bestDistance = edgeToRound.Curve3D.DistanceTo(spine.PointAt(0.5));
                    for (int i = 1; i < offsetIntersections.Length; i++)
                    {
                        double distance = edgeToRound.Curve3D.DistanceTo(offsetIntersections[i].PointAt(0.5));
                        if (distance < bestDistance)
                        {
                            bestDistance = distance;
                            spine = offsetIntersections[i];
                        }
                    }
                    // Projects both edge vertices onto the spine. Both parameters must be finite
                    // and within [0,1], with 1e-6 slack either side, or the spine cannot be cut to
                    // the edge's extent.
                    double pos0 = spine.PositionOf(edgeToRound.Vertex1.Position);
                    double pos1 = spine.PositionOf(edgeToRound.Vertex2.Position);
                    bool validTrim = !double.IsNaN(pos0) && !double.IsInfinity(pos0) && !double.IsNaN(pos1) && !double.IsInfinity(pos1)
                        && pos0 >= -1e-06 && pos0 <= 1.000001 && pos1 >= -1e-06 && pos1 <= 1.000001;
                    if (!validTrim)
                        return PlaneLinearLocalFail("invalid trim parameters pos0=" + pos0.ToString("R", CultureInfo.InvariantCulture) + " pos1=" + pos1.ToString("R", CultureInfo.InvariantCulture), ref context);
                    // Trims to the span between the two projections and reverses when needed, so
                    // the spine always runs from `Vertex1` toward `Vertex2`. For example, pos0 0.8
                    // and pos1 0.2 trim to [0.2, 0.8] and then reverse.
                    if (pos0 < pos1)
                    {
                        spine.Trim(pos0, pos1);
                    }
                    else
                    {
                        spine.Trim(pos1, pos0);
                        spine.Reverse();
                    }
                    // Normalization is optional: if it fails, the trimmed spine is kept as it is.
                    if (TryNormalizeSpineCurve(spine, out RalveLin.GeoObject.ICurve normalizedSpine, ref context))
                        spine = normalizedSpine;
                    // Extends the spine by the larger of six radii and `eps * 10000`, for example
                    // 3.0 for radius 0.5. The swept face then reaches past both end faces, and the
                    // end section curves can cut it there.
                    spine = ExtendSpineCurve(spine, Math.Max(filletRadius * 6.0, Precision.eps * 10000.0), ref context);
                    // Builds an `Ellipse` cross-section touching both support faces. The method
                    // aborts if no section can be formed.
                    if (!TryMakeSupportBasedSection(primaryFace, secondaryFace, spine, filletRadius, out RalveLin.GeoObject.Ellipse section, null, null))
                        return PlaneLinearLocalFail("support based section failed", ref context);
                    // `fullFillet` is the untrimmed fillet face swept along the extended spine.
                    // The final fillet face is later cut out of its surface.
                    geometry.fullFillet = RalveLin.GeoObject.Make3D.ExtrudeCurveToFace(section, spine);
                    if (geometry.fullFillet == null)
                        return PlaneLinearLocalFail("fillet face failed", ref context);
                    // The pcurves lie in the fillet's own parameter space, where it touches the
                    // primary and secondary faces. They are mapped into the fillet domain's period
                    // and lifted to 3D tangent curves.
                    if (!TryGetTangentPCurves(geometry.fullFillet, primaryFace, secondaryFace, section, out RalveLin.Curve2D.ICurve2D primaryPCurve, out RalveLin.Curve2D.ICurve2D secondaryPCurve))
                        return PlaneLinearLocalFail("tangent pcurves failed", ref context);
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(geometry.fullFillet.Surface, geometry.fullFillet.Domain, primaryPCurve);
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(geometry.fullFillet.Surface, geometry.fullFillet.Domain, secondaryPCurve);
                    geometry.fullPrimaryTangentCurve = geometry.fullFillet.Surface.Make3dCurve(primaryPCurve);
                    geometry.fullSecondaryTangentCurve = geometry.fullFillet.Surface.Make3dCurve(secondaryPCurve);
                    if (geometry.fullPrimaryTangentCurve == null || geometry.fullSecondaryTangentCurve == null)
                        return PlaneLinearLocalFail("full tangent curve failed", ref context);
                    // Each edge vertex must have an end face. Both lookups run before the check,
                    // so the message reports which one failed.
                    RalveLin.GeoObject.Face endFace0 = FindEndFaceAtCorner(edgeToRound.Vertex1.Position, ref context);
                    RalveLin.GeoObject.Face endFace1 = FindEndFaceAtCorner(edgeToRound.Vertex2.Position, ref context);
                    if (endFace0 == null || endFace1 == null)
                        return PlaneLinearLocalFail("end face by corner failed end0=" + (endFace0 != null) + " end1=" + (endFace1 != null), ref context);
                    // For each end face this yields the points where the section meets the primary
                    // and secondary tangent lines, plus a 2D section curve that closes the fillet
                    // border at that end. `||` skips the second call if the first fails.
                    if (!TryGetEndSectionCurve(endFace0, edgeToRound.Vertex1.Position, out GeoPoint primaryEnd0, out GeoPoint secondaryEnd0, out RalveLin.Curve2D.ICurve2D sectionPCurve0, ref context, ref geometry)
                        || !TryGetEndSectionCurve(endFace1, edgeToRound.Vertex2.Position, out GeoPoint primaryEnd1, out GeoPoint secondaryEnd1, out RalveLin.Curve2D.ICurve2D sectionPCurve1, ref context, ref geometry))
                        return PlaneLinearLocalFail("end section curve failed", ref context);
                    // The trimming tolerance is 3% of the radius, with a floor of `eps * 1000`.
                    // For example, radius 1 gives 0.03.
                    double trimTolerance = Math.Max(filletRadius * 0.03, Precision.eps * 1000.0);
                    // Cuts each full tangent curve between its two end-section points. A null
                    // result leaves the untrimmed pcurve from above in place.
                    RalveLin.GeoObject.ICurve primaryTangent = IxviToTrimCurveBetween(geometry.fullPrimaryTangentCurve, primaryEnd0, primaryEnd1, trimTolerance);
                    RalveLin.GeoObject.ICurve secondaryTangent = IxviToTrimCurveBetween(geometry.fullSecondaryTangentCurve, secondaryEnd0, secondaryEnd1, trimTolerance);
                    if (primaryTangent != null)
                    {
                        // Replaces the pcurve with the projection of the trimmed curve. If the
                        // projection is null, the pcurve becomes null and is rebuilt below.
                        primaryPCurve = geometry.fullFillet.Surface.GetProjectedCurve(primaryTangent, 0.0);
                        if (primaryPCurve != null)
                            RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(geometry.fullFillet.Surface, geometry.fullFillet.Domain, primaryPCurve);
                    }
                    if (secondaryTangent != null)
                    {
                        secondaryPCurve = geometry.fullFillet.Surface.GetProjectedCurve(secondaryTangent, 0.0);
                        if (secondaryPCurve != null)
                            RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(geometry.fullFillet.Surface, geometry.fullFillet.Domain, secondaryPCurve);
                    }
                    // Fallback: any pcurve still null becomes a straight `Line2D` between the UV
                    // images of its end points. The points are first moved into the fillet
                    // domain's period, so the line does not cross a seam.
                    if (primaryPCurve == null || secondaryPCurve == null)
                    {
                        GeoPoint2D primaryUv0 = geometry.fullFillet.Surface.PositionOf(primaryEnd0);
                        GeoPoint2D primaryUv1 = geometry.fullFillet.Surface.PositionOf(primaryEnd1);
                        GeoPoint2D secondaryUv0 = geometry.fullFillet.Surface.PositionOf(secondaryEnd0);
                        GeoPoint2D secondaryUv1 = geometry.fullFillet.Surface.PositionOf(secondaryEnd1);
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(geometry.fullFillet.Surface, geometry.fullFillet.Domain, ref primaryUv0);
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(geometry.fullFillet.Surface, geometry.fullFillet.Domain, ref primaryUv1);
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(geometry.fullFillet.Surface, geometry.fullFillet.Domain, ref secondaryUv0);
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(geometry.fullFillet.Surface, geometry.fullFillet.Domain, ref secondaryUv1);
                        primaryPCurve = primaryPCurve ?? new RalveLin.Curve2D.Line2D(primaryUv0, primaryUv1);
                        secondaryPCurve = secondaryPCurve ?? new RalveLin.Curve2D.Line2D(secondaryUv0, secondaryUv1);
                    }
                    // The tags let the edges created from these pcurves be recognised after
                    // `MakeFace`. They are removed again as soon as each edge is found.
                    primaryPCurve.UserData.Add("IxviToLocalPlaneLinear.Primary", true);
                    secondaryPCurve.UserData.Add("IxviToLocalPlaneLinear.Secondary", true);
                    // The four pieces, two tangent pcurves and two end sections, are joined in any
                    // order into one border. A null border or one with near-zero area aborts.
                    RalveLin.Shapes.Border filletBorder = RalveLin.Shapes.Border.FromUnorientedList(new RalveLin.Curve2D.ICurve2D[] { primaryPCurve, sectionPCurve0, secondaryPCurve, sectionPCurve1 }, true);
                    if (filletBorder == null || Math.Abs(filletBorder.Area) <= Precision.eps)
                        return PlaneLinearLocalFail("fillet border failed", ref context);
                    // The surface is cloned, so the trimmed fillet face does not share its surface
                    // object with `fullFillet`.
                    RalveLin.GeoObject.Face filletPart = RalveLin.GeoObject.Face.MakeFace(geometry.fullFillet.Surface.Clone(), new RalveLin.Shapes.SimpleShape(filletBorder));
                    if (filletPart == null)
                        return PlaneLinearLocalFail("fillet part failed", ref context);
                    Edge primaryTangentEdge = null;
                    Edge secondaryTangentEdge = null;
                    List<Edge> sectionEdges = new List<Edge>();
                    // The fillet face's edges are sorted into the two tagged tangent edges and
                    // everything else. Exactly two untagged section edges are required.
                    foreach (Edge filletEdge in filletPart.Edges)
                    {
                        if (filletEdge.PrimaryCurve2D.UserData.Contains("IxviToLocalPlaneLinear.Primary"))
                        {
                            primaryTangentEdge = filletEdge;
                            filletEdge.PrimaryCurve2D.UserData.Remove("IxviToLocalPlaneLinear.Primary");
                        }
                        else if (filletEdge.PrimaryCurve2D.UserData.Contains("IxviToLocalPlaneLinear.Secondary"))
                        {
                            secondaryTangentEdge = filletEdge;
                            filletEdge.PrimaryCurve2D.UserData.Remove("IxviToLocalPlaneLinear.Secondary");
                        }
                        else
                        {
                            sectionEdges.Add(filletEdge);
                        }
                    }
                    if (primaryTangentEdge == null || secondaryTangentEdge == null || sectionEdges.Count != 2)
                        return PlaneLinearLocalFail("fillet edge identification failed primary=" + (primaryTangentEdge != null) + " secondary=" + (secondaryTangentEdge != null) + " sections=" + sectionEdges.Count, ref context);
                    geometry.corner0 = edgeToRound.Vertex1.Position;
                    geometry.corner1 = edgeToRound.Vertex2.Position;
                    // The cut outlines below pair each tangent edge's start with `corner0` and its
                    // end with `corner1`.
                    OrderCurveEndsByCorners(primaryTangentEdge.Curve3D, out GeoPoint primaryStart, out GeoPoint primaryEnd, ref geometry);
                    OrderCurveEndsByCorners(secondaryTangentEdge.Curve3D, out GeoPoint secondaryStart, out GeoPoint secondaryEnd, ref geometry);
                    // The section edge closer to `corner0` becomes `sectionEdge0`; on a tie the
                    // first is chosen.
                    Edge sectionEdge0 = sectionEdges[0].Curve3D.DistanceTo(geometry.corner0) <= sectionEdges[1].Curve3D.DistanceTo(geometry.corner0) ? sectionEdges[0] : sectionEdges[1];
                    Edge sectionEdge1 = sectionEdge0 == sectionEdges[0] ? sectionEdges[1] : sectionEdges[0];
                    // The local precision is 1e-5 of the radius, with a floor of `eps * 1000`. It
                    // is used for the shape differences and for sewing.
                    geometry.localPrecision = Math.Max(Math.Abs(filletRadius) * 1e-05, Precision.eps * 1000.0);
                    RalveLin.GeoObject.ICurve edgeCurve = edgeToRound.Curve3D.Clone();
                    // Each cut shape is the region that the fillet removes from one face,
                    // projected into that face's parameters. On the two support faces it is the
                    // original edge, a corner-to-tangent line, the tangent edge and a line back.
                    // On each end face it is two corner lines and the section edge.
                    RalveLin.Shapes.SimpleShape primaryCut = MakeProjectedCutShape(primaryFace, new RalveLin.GeoObject.ICurve[] { edgeCurve, RalveLin.GeoObject.Line.TwoPoints(geometry.corner1, primaryEnd), primaryTangentEdge.Curve3D, RalveLin.GeoObject.Line.TwoPoints(primaryStart, geometry.corner0) });
                    RalveLin.Shapes.SimpleShape secondaryCut = MakeProjectedCutShape(secondaryFace, new RalveLin.GeoObject.ICurve[] { edgeCurve, RalveLin.GeoObject.Line.TwoPoints(geometry.corner1, secondaryEnd), secondaryTangentEdge.Curve3D, RalveLin.GeoObject.Line.TwoPoints(secondaryStart, geometry.corner0) });
                    RalveLin.Shapes.SimpleShape end0Cut = MakeProjectedCutShape(endFace0, new RalveLin.GeoObject.ICurve[] { RalveLin.GeoObject.Line.TwoPoints(geometry.corner0, primaryStart), sectionEdge0.Curve3D, RalveLin.GeoObject.Line.TwoPoints(secondaryStart, geometry.corner0) });
                    RalveLin.Shapes.SimpleShape end1Cut = MakeProjectedCutShape(endFace1, new RalveLin.GeoObject.ICurve[] { RalveLin.GeoObject.Line.TwoPoints(geometry.corner1, primaryEnd), sectionEdge1.Curve3D, RalveLin.GeoObject.Line.TwoPoints(secondaryEnd, geometry.corner1) });
                    if (primaryCut == null || secondaryCut == null || end0Cut == null || end1Cut == null)
                        return PlaneLinearLocalFail("cut projection failed primary=" + (primaryCut != null) + " secondary=" + (secondaryCut != null) + " end0=" + (end0Cut != null) + " end1=" + (end1Cut != null), ref context);
                    // Cut shapes are keyed by face, so only the four affected faces are trimmed
                    // while all other faces are copied.
                    Dictionary<RalveLin.GeoObject.Face, List<RalveLin.Shapes.SimpleShape>> cutShapes = new Dictionary<RalveLin.GeoObject.Face, List<RalveLin.Shapes.SimpleShape>>();
                    AddCutShape(cutShapes, primaryFace, primaryCut);
                    AddCutShape(cutShapes, secondaryFace, secondaryCut);
                    AddCutShape(cutShapes, endFace0, end0Cut);
                    AddCutShape(cutShapes, endFace1, end1Cut);
                    List<RalveLin.GeoObject.Face> resultFaces = new List<RalveLin.GeoObject.Face>();
                    // Faces without cuts are cloned unchanged. For a cut face, each cut is
                    // subtracted from its area in turn, and a null difference aborts the whole
                    // operation. A face cut away completely contributes nothing.
                    foreach (RalveLin.GeoObject.Face face in sourceShell.Faces)
                    {
                        if (face == null)
                            continue;
                        if (!cutShapes.TryGetValue(face, out List<RalveLin.Shapes.SimpleShape> cuts))
                        {
                            if (face.Clone() is RalveLin.GeoObject.Face faceCopy)
                                resultFaces.Add(faceCopy);
                            continue;
                        }
                        RalveLin.Shapes.CompoundShape remaining = new RalveLin.Shapes.CompoundShape(new RalveLin.Shapes.SimpleShape[] { face.Area.Clone() });
                        for (int i = 0; i < cuts.Count; i++)
                        {
                            remaining = RalveLin.Shapes.CompoundShape.Difference(remaining, new RalveLin.Shapes.CompoundShape(new RalveLin.Shapes.SimpleShape[] { cuts[i] }), geometry.localPrecision);
                            if (remaining == null)
                                return PlaneLinearLocalFail("remaining difference failed", ref context);
                        }
                        if (!remaining.Empty)
                        {
                            for (int i = 0; i < remaining.SimpleShapes.Length; i++)
                            {
                                // Each remaining piece becomes its own face on a cloned surface
                                // and keeps the original face's attributes.
                                RalveLin.GeoObject.Face trimmedFace = RalveLin.GeoObject.Face.MakeFace(face.Surface.Clone(), remaining.SimpleShapes[i]);
                                if (trimmedFace != null)
                                {
                                    trimmedFace.CopyAttributes(face);
                                    resultFaces.Add(trimmedFace);
                                }
                            }
                        }
                    }
                    RalveLin.GeoObject.Face filletCopy = filletPart.Clone() as RalveLin.GeoObject.Face;
                    if (filletCopy == null)
                        return PlaneLinearLocalFail("fillet clone failed", ref context);
                    // The fillet copy takes its attributes from the primary face.
                    filletCopy.CopyAttributes(primaryFace);
                    resultFaces.Add(filletCopy);
                    // The original volume is recorded for `AcceptClosedCandidate` through
                    // `geometry`. If `Volume` throws, it stays 0.
                    geometry.originalVolume = 0.0;
                    try
                    {
                        geometry.originalVolume = Math.Abs(sourceShell.Volume(Precision.eps));
                    }
                    catch
                    {
                    }
                    // Assembly is tried three ways: a direct `MakeShell`, then `SewFaces` with
                    // false, then with true. The first candidate that `AcceptClosedCandidate`
                    // accepts is returned.
                    RalveLin.GeoObject.Shell directShell = RalveLin.GeoObject.Shell.MakeShell(resultFaces.ToArray(), false);
                    RalveLin.GeoObject.Shell directResult = AcceptClosedCandidate(new RalveLin.GeoObject.Shell[] { directShell }, "direct", ref context, ref geometry);
                    if (directResult != null)
                        return directResult;
                    RalveLin.GeoObject.Shell[] sewn = RalveLin.GeoObject.Make3D.SewFaces(resultFaces.ToArray(), geometry.localPrecision, false);
                    RalveLin.GeoObject.Shell sewnResult = AcceptClosedCandidate(sewn, "sew(false)", ref context, ref geometry);
                    if (sewnResult == null)
                    {
                        sewn = RalveLin.GeoObject.Make3D.SewFaces(resultFaces.ToArray(), geometry.localPrecision, true);
                        sewnResult = AcceptClosedCandidate(sewn, "sew(true)", ref context, ref geometry);
                    }
                    if (sewnResult != null)
                        return sewnResult;
                    return PlaneLinearLocalFail("no closed candidate", ref context);
                }
                catch (Exception ex)
                {
                    // Any exception in the direct path yields null. Its text is written only when
                    // tracing is on.
                    if (context.traceLocal)
                        Console.Error.WriteLine("[RoundEdges plane-linear] exception: " + ex.ToString());
                }
                return null;
            }

            /// <summary>
            /// True when there are at least two edges and they form a closed smooth path on one
            /// common planar face. The path's start must not lie on that face's outline, and at
            /// least one side face must be curved without a linear direction. A chain on the
            /// outline, or with only straight-extruded side faces, gives false.
            /// </summary>
            internal bool IxviToCanTryClosedInnerChainSegmented()
            {
                if (edges.Length < 2)
                    return false;
                if (!TryOrderClosedSmoothCurvePathByGeometry(edges, out RalveLin.GeoObject.Path closedPath, false))
                    return false;
                if (!TryGetCommonPlanarFace(edges, out RalveLin.GeoObject.Face commonPlaneFace, out RalveLin.GeoObject.PlaneSurface commonPlane))
                    return false;
                GeoPoint2D startUv = commonPlane.PositionOf(closedPath.StartPoint);
                if (commonPlaneFace.Area.Outline.GetPosition(startUv) == RalveLin.Shapes.Border.Position.OnCurve)
                    return false;
                for (int i = 0; i < edges.Length; i++)
                {
                    // The side face is the face on the other side of each edge from the common
                    // plane.
                    RalveLin.GeoObject.Face sideFace = edges[i].OtherFace(commonPlaneFace);
                    if (IsCurvedSideFace(sideFace) && !TryGetSideFaceLinearDirection(edges[i], sideFace, out _))
                        return true;
                }
                return false;
            }

            /// <summary>
            /// True when two or more edges form an open smooth chain on a common planar face and
            /// cover a nonempty part, but not all, of a boundary loop of that face. Each rejection
            /// is traced with its reason.
            /// </summary>
            internal bool IxviToCanTryOpenBoundaryChainSegmented()
            {
                IxviToFilletTrace("open-boundary check enter");
                if (edges.Length < 2)
                {
                    IxviToFilletTrace("open-boundary check reject too few edges");
                    return false;
                }
                IxviToFilletTrace("open-boundary TryOrderSmoothEdgeChain start");
                if (!TryOrderSmoothEdgeChain(edges, out List<Edge> orderedChainEdges, out RalveLin.GeoObject.Path? chainPath))
                {
                    IxviToFilletTrace("open-boundary TryOrderSmoothEdgeChain failed");
                    return false;
                }
                IxviToFilletTrace("open-boundary TryOrderSmoothEdgeChain ok closed=" + (chainPath != null ? chainPath.IsClosed.ToString() : "null"));
                if (chainPath == null || chainPath.IsClosed)
                {
                    IxviToFilletTrace("open-boundary check reject closed/null path");
                    return false;
                }
                IxviToFilletTrace("open-boundary TryGetCommonPlanarFace start");
                if (!TryGetCommonPlanarFace(edges, out RalveLin.GeoObject.Face? commonPlaneFace, out RalveLin.GeoObject.PlaneSurface? commonPlane))
                {
                    IxviToFilletTrace("open-boundary TryGetCommonPlanarFace failed");
                    return false;
                }
                IxviToFilletTrace("open-boundary common planar face ok");
                IxviToFilletTrace("open-boundary TryOrderFaceBoundaryLoopContainingEdges start");
                // If the boundary loop cannot be ordered, a fallback counts how many selected
                // edges appear among the face's outline edges.
                if (!TryOrderFaceBoundaryLoopContainingEdgesForIxviTo(commonPlaneFace, edges, out List<IxviToGeneralTangentSegment>? orderedFaceOutline, out HashSet<Edge>? selectedOutlineEdges))
                {
                    IxviToFilletTrace("open-boundary face loop order failed, fallback outline check");
                    // The set drops nulls and duplicates, so `selected.Count` is the number of
                    // distinct edges.
                    HashSet<Edge> selected = new HashSet<Edge>();
                    foreach (Edge edge in edges)
                    {
                        if (edge != null)
                            selected.Add(edge);
                    }
                    int matches = 0;
                    foreach (Edge edge in commonPlaneFace.OutlineEdges)
                    {
                        if (edge != null && selected.Contains(edge))
                            ++matches;
                    }
                    // All selected edges must lie on the outline and must not be the whole
                    // outline. For example, 3 of a 5-edge outline gives true, while 5 of 5 gives
                    // false.
                    bool fallback = matches == selected.Count && matches > 0 && matches < commonPlaneFace.OutlineEdges.Length;
                    IxviToFilletTrace("open-boundary fallback result=" + fallback + " outlineMatches=" + matches + " selected=" + selected.Count + " outline=" + commonPlaneFace.OutlineEdges.Length);
                    return fallback;
                }
                // Same rule on the ordered loop: the selected edges must be a proper, nonempty
                // part of it.
                bool result = selectedOutlineEdges.Count > 0 && selectedOutlineEdges.Count < orderedFaceOutline.Count;
                IxviToFilletTrace("open-boundary loop result=" + result + " selected=" + selectedOutlineEdges.Count + " loop=" + orderedFaceOutline.Count);
                return result;
            }

            /// <summary>
            /// Checks only, despite building nothing. There must be an open smooth chain of two or
            /// more edges on a common planar face. Every side face must be planar or one of
            /// cylinder, general swept, linear extrusion or ruled, and at least one must be
            /// non-planar. A null side face, any other surface type, or all-planar sides give
            /// false.
            /// </summary>
            internal bool IxviToTryOpenBoundaryChainPocketWedgeUnion()
            {
                if (edges.Length < 2)
                    return false;
                if (!TryOrderSmoothEdgeChain(edges, out List<Edge> orderedChainEdges, out RalveLin.GeoObject.Path? chainPath))
                    return false;
                if (chainPath == null || chainPath.IsClosed)
                    return false;
                if (!TryGetCommonPlanarFace(edges, out RalveLin.GeoObject.Face? commonPlaneFace, out RalveLin.GeoObject.PlaneSurface? commonPlane))
                    return false;
                bool hasCurvedSideFace = false;
                for (int i = 0; i < edges.Length; ++i)
                {
                    RalveLin.GeoObject.Face? sideFace = edges[i]?.OtherFace(commonPlaneFace);
                    if (sideFace == null)
                        return false;
                    if (sideFace.Surface is RalveLin.GeoObject.PlaneSurface)
                        continue;
                    if (sideFace.Surface is RalveLin.GeoObject.ICylinder || sideFace.Surface is GeneralSweptCurve || sideFace.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion || sideFace.Surface is RuledSurface)
                    {
                        hasCurvedSideFace = true;
                        continue;
                    }
                    return false;
                }
                return hasCurvedSideFace;
            }

            /// <summary>
            /// Rounds an open chain by subtraction. The chain and the common plane are recomputed,
            /// and the two void directions are sorted into void and wall. Both are oriented by
            /// probing the solid, a wedge tool is built, and it is subtracted from `toRound`. Null
            /// on any failed step.
            /// </summary>
            internal RalveLin.GeoObject.Shell IxviToTryOpenBoundaryThreeEdgePocketShellUnion()
            {
                if (!IxviToTryOpenBoundaryChainPocketWedgeUnion())
                    return null;
                OpenBoundaryChainPocketContext pocket = default;
                if (!TryOrderSmoothEdgeChain(edges, out List<Edge> orderedChainEdges, out pocket.chainPath))
                    return null;
                if (pocket.chainPath == null || pocket.chainPath.IsClosed)
                    return null;
                if (!TryGetCommonPlanarFace(edges, out pocket.commonPlaneFace, out RalveLin.GeoObject.PlaneSurface? commonPlanePlane))
                    return null;
                // The underlying `Plane` is needed for its normal, which picks the void direction.
                if (!TryGetPlane(pocket.commonPlaneFace, out Plane commonPlane))
                    return null;
                if (!TryGetOpenBoundaryChainPocketVoidDirections(
                    toRound,
                    pocket.commonPlaneFace,
                    pocket.chainPath,
                    radius,
                    out GeoVector voidDirectionA,
                    out GeoVector voidDirectionB))
                {
                    return null;
                }
                GeoVector planeNormal = commonPlane.Normal;
                if (planeNormal.IsNullVector())
                    return null;
                planeNormal.Norm();
                if (voidDirectionA.IsNullVector() || voidDirectionB.IsNullVector())
                    return null;
                voidDirectionA.Norm();
                voidDirectionB.Norm();
                GeoVector voidDirection;
                GeoVector wallDirection;
                // The direction more aligned with the plane normal becomes the void direction. For
                // example, |A·n| 0.9 against |B·n| 0.1 makes A the void direction; on a tie B is
                // chosen.
                if (Math.Abs(voidDirectionA * planeNormal) > Math.Abs(voidDirectionB * planeNormal))
                {
                    voidDirection = voidDirectionA;
                    wallDirection = voidDirectionB;
                }
                else
                {
                    voidDirection = voidDirectionB;
                    wallDirection = voidDirectionA;
                }
                // The probe step is a quarter radius with a floor of `eps * 10000`. For example,
                // radius 2 gives 0.5, used for every containment test in the two chooser methods.
                pocket.probe = Math.Max(radius * 0.25, Precision.eps * 10000.0);
                if (!IxviToChooseOpenBoundaryChainPocketVoidDirection(ref voidDirection, ref pocket))
                    return null;
                if (!IxviToChooseOpenBoundaryChainPocketWallDirection(ref wallDirection, voidDirection, ref pocket))
                    return null;
                // The adaptive cut wedge is tried first. The segmented add-wedge along the path is
                // used only if it returns null.
                RalveLin.GeoObject.Shell? toolSweptShell = MakeConvexFilletAdaptiveCutWedgeShellAlongOpenChain(
                    toRound,
                    pocket.commonPlaneFace,
                    orderedChainEdges,
                    pocket.chainPath,
                    radius);
                if (toolSweptShell == null)
                {
                    toolSweptShell = MakePocketFilletAddWedgeShellAlongPathSegmented(
                        pocket.chainPath,
                        wallDirection,
                        voidDirection,
                        radius);
                }

                if (toolSweptShell == null)
                    return null;
                // A tool with open edges is rejected, because the difference needs a closed solid
                // tool.
                if (toolSweptShell.OpenEdges.Length != 0)
                    return null;
                RalveLin.GeoObject.Shell? differenceResult = DifferenceConvexFilletCutWedge(toRound, toolSweptShell, null, null);
                if (differenceResult != null)
                    return differenceResult;
                return null;
            }

            /// <summary>
            /// Orients `direction` so that it points away from the material. The midpoint of each
            /// chain curve is tested one probe step to each side. The first sample where exactly
            /// one side lies inside decides, and if the plus side is inside the vector is flipped.
            /// Samples that throw are skipped. Returns false only for a null vector.
            /// </summary>
            internal bool IxviToChooseOpenBoundaryChainPocketVoidDirection(ref GeoVector direction, ref OpenBoundaryChainPocketContext pocket)
            {
                if (direction.IsNullVector())
                    return false;
                direction.Norm();
                foreach (RalveLin.GeoObject.ICurve curve in pocket.chainPath.Curves)
                {
                    if (curve == null)
                        continue;
                    GeoPoint samplePoint = curve.PointAt(0.5);
                    bool plus;
                    bool minus;
                    try
                    {
                        plus = toRound.Contains(samplePoint + pocket.probe * direction);
                        minus = toRound.Contains(samplePoint - pocket.probe * direction);
                    }
                    catch
                    {
                        continue;
                    }
                    if (plus != minus)
                    {
                        if (plus)
                            direction = -direction;
                        return true;
                    }
                }
                // No sample decided the side: resolve the void direction from
                // the face outline, the wall faces the face material.
                {
                    GeoPoint faceCenter = CenterOfFaceVertices(pocket.commonPlaneFace);
                    // Fallback: the sign of the center-minus-start projection decides, and the
                    // vector is flipped whenever it points toward the face's vertex center.
                    double side = (faceCenter - pocket.chainPath.StartPoint) * direction;
                    if (side > 0.0)
                        direction = -direction;
                    return true;
                }
            }

            /// <summary>
            /// Orients `direction` so that its plus side lies inside the solid. Both test points
            /// are shifted one probe step along `wallIntoSolid` before the plus and minus offsets
            /// are applied. The first deciding sample wins, and throwing samples are skipped.
            /// Returns false only if either vector is null.
            /// </summary>
            internal bool IxviToChooseOpenBoundaryChainPocketWallDirection(ref GeoVector direction, GeoVector wallIntoSolid, ref OpenBoundaryChainPocketContext pocket)
            {
                if (direction.IsNullVector() || wallIntoSolid.IsNullVector())
                    return false;
                direction.Norm();
                wallIntoSolid.Norm();
                foreach (RalveLin.GeoObject.ICurve curve in pocket.chainPath.Curves)
                {
                    if (curve == null)
                        continue;
                    GeoPoint samplePoint = curve.PointAt(0.5);
                    bool plus;
                    bool minus;
                    try
                    {
                        plus = toRound.Contains(samplePoint + pocket.probe * direction + pocket.probe * wallIntoSolid);
                        minus = toRound.Contains(samplePoint - pocket.probe * direction + pocket.probe * wallIntoSolid);
                    }
                    catch
                    {
                        continue;
                    }
                    if (plus != minus)
                    {
                        if (!plus)
                            direction = -direction;
                        return true;
                    }
                }
                {
                    // Fallback: the vector is flipped when it points away from the face's vertex
                    // center, so that it faces toward it.
                    GeoPoint faceCenter = CenterOfFaceVertices(pocket.commonPlaneFace);
                    double side = (faceCenter - pocket.chainPath.StartPoint) * direction;
                    if (side < 0.0)
                        direction = -direction;
                    return true;
                }
            }

            /// <summary>
            /// Handles exactly one concave edge between two planes. The strategies are tried in
            /// order, and the first result that passes
            /// IxviToIsValidTangentSurfaceReplacementResult is returned.
            /// </summary>
            internal RalveLin.GeoObject.Shell IxviToTryRoundSingleConcavePlanePlaneEdge()
            {
                // Only a selection of exactly one edge with a curve and planar faces on both sides
                // is handled.
                if (edges.Length != 1) return null;
                SinglePlanePlaneEdgeContext single = default;
                single.edge = edges[0];
                if (single.edge == null || single.edge.Curve3D == null || !(single.edge.PrimaryFace?.Surface is RalveLin.GeoObject.PlaneSurface) || !(single.edge.SecondaryFace?.Surface is RalveLin.GeoObject.PlaneSurface))
                    return null;
                // The tangent at the midpoint is used, with the chord from start to end as a
                // fallback. If both are null there is no direction and the method gives up.
                single.edgeDirection = single.edge.Curve3D.DirectionAt(.5);
                if (single.edgeDirection.IsNullVector())
                    single.edgeDirection = single.edge.Curve3D.EndPoint - single.edge.Curve3D.StartPoint;
                if (single.edgeDirection.IsNullVector())
                    return null;
                single.edgeDirection.Norm();
                GeoPoint mid = single.edge.Curve3D.PointAt(.5);
                // Inward directions on both faces at the midpoint feed the concavity test, which
                // uses the radius as the probe distance on each side.
                if (!TryGetInwardDirectionOnFace(single.edge.PrimaryFace, single.edge, mid, single.edgeDirection, out GeoVector primaryInDir))
                    return null;
                if (!TryGetInwardDirectionOnFace(single.edge.SecondaryFace, single.edge, mid, single.edgeDirection, out GeoVector secondaryInDir))
                    return null;
                if (!IsConcavePlanePlaneEdge(toRound, mid, primaryInDir, radius, secondaryInDir, radius))
                    return null;

                // When more than one endpoint of the edge meets an existing cylinder fillet, only
                // the dedicated builder is tried. If it is rejected, the method returns null
                // instead of falling through to the other strategies.
                int cylinderEndpointCount = IxviToCountExistingCylinderSelectedEdgeEndpoints(toRound, single.edge);
                if (cylinderEndpointCount > 1)
                {
                    RalveLin.GeoObject.Shell? exactCylinderReplacement = TryRoundPlaneLinearEdgeBetweenExistingCylinderFilletsLocally(toRound, single.edge, radius);
                    if (IxviToIsValidTangentSurfaceReplacementResult(exactCylinderReplacement, "two exact cylinder ends", ref single))
                        return exactCylinderReplacement;

                    IxviToFilletTrace("single plane-plane exact two-cylinder-end builder rejected");
                    return null;
                }

                if (IxviToTryPlanePlaneChainPathBuilder(ref single))
                {
                    // Tracing here turns on for any nonempty value of the variable, unlike the
                    // "1"/"true" rule used in the plane-linear routine.
                    RalveLin.GeoObject.Shell? planarReplacement = TryRoundSinglePlaneLinearExtrusionEdgeExtendedSurfaceForIxviTo(toRound, single.edge, radius, !string.IsNullOrEmpty(Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_LOCAL")));
                    if (IxviToIsValidTangentSurfaceReplacementResult(planarReplacement, "extended surface trim", ref single))
                        return planarReplacement;
                }
                // Next the local trim builder and then the wedge union are tried. Each result must
                // pass the same validation before it is returned.
                RalveLin.GeoObject.Shell toroidal = TryRoundConvexPlanePlaneEdgeLocally(toRound, single.edge, radius, IxviToFilletTrace);
                if (IxviToIsValidTangentSurfaceReplacementResult(toroidal, "local trim", ref single))
                    return toroidal;
                RalveLin.GeoObject.Shell pocketUnion = TryRoundPocketConcaveEdgeByUnion(toRound, single.edge, radius);
                if (IxviToIsValidTangentSurfaceReplacementResult(pocketUnion, "wedge union", ref single))
                    return pocketUnion;
                return null;
            }
        }
    }
}
