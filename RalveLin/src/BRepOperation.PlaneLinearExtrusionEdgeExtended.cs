/*
 * Rounds one edge of a shell where a plane meets either a linear-extrusion surface or another
 * plane, and returns a rebuilt shell that has passed validation, or gives up through
 * TraceFallback. The method first orients the edge curve from Vertex1 to Vertex2 and collects
 * adaptive fillet sections along it. It builds the fillet surface by sweeping the first section
 * arc along a guide extended past both vertices. If that fails, it builds the surface from the
 * sections plus two shifted end copies. It then finds end faces at both vertices, trims the fillet
 * to a four-sided border, replaces the two support faces and the end faces, and sews everything
 * into a shell. Staged open-edge repair, consistency checks, strict checks and volume checks
 * follow, and the nested local functions forward to scope objects built from the method's locals
 * on every call.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using RalveLin.GeoObject;
using RalveLin.Curve2D;
using RalveLin.Shapes;
using M = MathNet.Numerics.LinearAlgebra;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns the rounded shell, or the result of TraceFallback with a short reason when a
        /// stage rejects the input or the result, or null when an exception escapes the main try
        /// block. The radius must be larger than Precision.eps, and the edge must have a 3D curve,
        /// both vertices and both adjacent faces.
        /// </summary>
        private static Shell TryRoundSinglePlaneLinearExtrusionEdgeExtendedSurfaceForIxviTo(
            Shell toRound,
            Edge edge,
            double radius,
            bool traceLocal = false)
        {
            // Prefix for every diagnostic line this method writes to standard error; it is also
            // handed to the pcurve sharing and endpoint tracing helpers.
            var traceLocalPrefix = "[RoundEdges plane-linear extended]";
            // Copies an adaptive section rigidly by a vector, which the adaptive fallback uses to
            // add one extra section beyond each end of the edge. Edge and OtherFace keep the same
            // references, while the corner, both tangent points, every arc point and the arc curve
            // move. For example, an arc point at (2,1,0) moved by (-6,0,0) becomes (-4,1,0).
            IxviToAdaptiveFilletSection TranslateSection(IxviToAdaptiveFilletSection source, GeoVector translation)
            {
                // A null section, or one without arc points, yields null, which the caller reports
                // as an extended section failure instead of letting the copy loop throw.
                if (source == null || source.ArcPoints == null)
                    return null;
                // A fresh array is filled, so the source section keeps its own points and only the
                // copy is shifted.
                GeoPoint[] points = new GeoPoint[source.ArcPoints.Length];
                for (int i = 0; i < source.ArcPoints.Length; ++i)
                    points[i] = source.ArcPoints[i] + translation;
                ICurve curve = null;
                // If the source has no arc curve the copy gets null, and if cloning throws, the
                // exception is swallowed; in both cases the copy still carries valid shifted arc
                // points.
                try { curve = source.ArcCurve?.CloneModified(ModOp.Translate(translation)); }
                catch { }
                // The vector is added to the corner and to both tangent fields as points, so the
                // copy has the same shape as the source and differs only in position.
                return new IxviToAdaptiveFilletSection
                {
                    Edge = source.Edge,
                    OtherFace = source.OtherFace,
                    Corner = source.Corner + translation,
                    CommonTangent = source.CommonTangent + translation,
                    OtherTangent = source.OtherTangent + translation,
                    ArcPoints = points,
                    ArcCurve = curve
                };
            }

            // A radius of zero, or one equal to Precision.eps, is rejected here before any
            // geometry is built, as is an edge missing any of the listed parts.
            if (toRound == null || edge == null
                || edge.Curve3D == null
                || edge.Vertex1 == null || edge.Vertex2 == null
                || edge.PrimaryFace == null || edge.SecondaryFace == null
                || radius <= Precision.eps)
                return TraceFallback("invalid input");

            // The common face is the plane the fillet is built against, and the other face is the
            // second support; every later call refers to them by role, not as primary or
            // secondary.
            Face commonFace = null;
            Face otherFace = null;
            // Set after the pairing. It selects union instead of difference for end cuts, enables
            // cylinder simplification and end-face merging, and is one condition for
            // pcurve-authoritative edge sharing.
            bool planePlaneSupportPair = false;
            // In the mixed cases the plane side becomes the common face whether it is primary or
            // secondary, so commonFace is planar in all three accepted pairings.
            if (edge.PrimaryFace.Surface is PlaneSurface &&
                edge.SecondaryFace.Surface is SurfaceOfLinearExtrusion)
            {
                commonFace = edge.PrimaryFace;
                otherFace = edge.SecondaryFace;
            }
            else if (edge.SecondaryFace.Surface is PlaneSurface &&
                     edge.PrimaryFace.Surface is SurfaceOfLinearExtrusion)
            {
                // Mirror of the first case: the secondary face carries the plane, so the primary
                // extrusion face becomes the other support.
                commonFace = edge.SecondaryFace;
                otherFace = edge.PrimaryFace;
            }
            else if (edge.PrimaryFace.Surface is PlaneSurface &&
                     edge.SecondaryFace.Surface is PlaneSurface)
            {
                // For two planes the secondary face is treated as the common face. This assignment
                // also drives the parametric index passed to
                // MakeExistingFilletAdaptiveSmoothFaceForIxviTo.
                commonFace = edge.SecondaryFace;
                otherFace = edge.PrimaryFace;
            }
            else
                return TraceFallback("not supported plane/linear pair");
            // Derived from the chosen roles by type tests, so it is true when both support
            // surfaces are PlaneSurface instances, as in the third branch.
            planePlaneSupportPair =
                commonFace.Surface is PlaneSurface &&
                otherFace.Surface is PlaneSurface;

            // Everything from here runs inside one try block; any exception that no inner handler
            // catches ends the method with null from the catch at the bottom.
            try
            {
                // Cloning keeps the edge's own curve untouched when the copy is reversed below; a
                // null clone ends the attempt.
                var selectedCurve = edge.Curve3D.Clone();
                if (selectedCurve == null)
                    return TraceFallback("selected curve clone failed");
                // These sums compare the cloned curve's ends with the edge vertices in both
                // pairings, so the path always runs from Vertex1 to Vertex2. All later start/end
                // quantities (common0/common1, startDirection) rely on this orientation.
                double orientationNormal =
                    (selectedCurve.StartPoint | edge.Vertex1.Position) +
                    (selectedCurve.EndPoint | edge.Vertex2.Position);
                // Example: for an edge of length 5 whose cloned curve starts at Vertex2, the
                // forward sum is about 10 and the reverse sum about 0, so the curve is reversed. A
                // curve that already runs from Vertex1 gives a forward sum near 0 and is left
                // alone, and a tie also leaves it as it is.
                double reverseOrientationNormal =
                    (selectedCurve.StartPoint | edge.Vertex2.Position) +
                    (selectedCurve.EndPoint | edge.Vertex1.Position);
                if (reverseOrientationNormal < orientationNormal)
                    selectedCurve.Reverse();

                // The section collector takes a path, so the single oriented curve is wrapped in a
                // one-element path; if Set returns false the method stops.
                var path = Path.Construct();
                if (!path.Set(new ICurve[] { selectedCurve }))
                    return TraceFallback("single edge path failed");

                // A one-element edge list asks the collector for sections of this edge only; the
                // resulting table is keyed by edge and is read back with this same edge object.
                var edgeList = new List<Edge>() { edge };
                // The per-edge sections in sectionTable drive the fillet construction, while
                // allSections is read only for the section count in the final success trace.
                if (!TryCollectExistingFilletAdaptiveSectionsForIxviTo(
                        toRound,
                        commonFace,
                        edgeList,
                        path,
                        radius,
                        out var allSections,
                        out var sectionTable,
                        planePlaneSupportPair,
                        traceLocal))
                    return TraceFallback("adaptive sections failed");
                // At least two sections are needed to span the edge, because the first and last
                // are later extended outward past the vertices.
                if (!sectionTable.TryGetValue(edge, out var edgeSections) ||
                    edgeSections == null ||
                    edgeSections.Count < 2)
                    return TraceFallback("edge sections missing");

                // Zero means no section has been seen yet, so the first section's arc point count
                // becomes the reference for all the others.
                int sectionPointCount = 0;
                for (int i = 0; i < edgeSections.Count; ++i)
                {
                    // A null section, missing arc points or fewer than two points rejects the
                    // whole edge rather than skipping one section, because a gap would break the
                    // regular grid.
                    if (edgeSections[i]?.ArcPoints == null || edgeSections[i].ArcPoints.Length < 2)
                        return TraceFallback("arc points missing");
                    // Every section must carry the same number of arc points, since the adaptive
                    // face builder treats them as a regular grid of sectionPointCount columns.
                    if (sectionPointCount == 0)
                        sectionPointCount = edgeSections[i].ArcPoints.Length;
                    else if (edgeSections[i].ArcPoints.Length != sectionPointCount)
                        return TraceFallback("arc point count mismatch");
                }

                // Tangents at both ends are needed to extend the guide and the end sections
                // outward. When an end direction is the null vector, the direction at parameter 0
                // or 1 is tried, and if either is still null the method stops.
                var startDirection = selectedCurve.StartDirection;
                if (startDirection.IsNullVector())
                    startDirection = selectedCurve.DirectionAt(0.0);
                var endDirection = selectedCurve.EndDirection;
                if (endDirection.IsNullVector())
                    endDirection = selectedCurve.DirectionAt(1.0);
                if (startDirection.IsNullVector() || endDirection.IsNullVector())
                    return TraceFallback("edge tangent failed");
                // Normalising makes extension * direction exactly extension long, so the extended
                // guide pieces and the shifted end sections move by the computed distance rather
                // than by a multiple of the tangent's length.
                startDirection.Norm();
                endDirection.Norm();

                // If reading the length throws, edgeLength stays 0 and the extension falls back to
                // radius * 6, because min(0, radius * 20) is 0.
                double edgeLength = 0.0;
                try { edgeLength = selectedCurve.Length; }
                catch { }
                // The extension is at least 6 radii and grows with edge length up to 20 radii. For
                // example, with radius 1: an edge of length 3 gives 6, length 12 gives 12, and
                // length 50 gives 20. The eps*1000 floor keeps tiny radii from producing a zero
                // extension.
                double extension = System.Math.Max(
                    radius * 6.0,
                    System.Math.Min(edgeLength, radius * 20.0));
                extension = System.Math.Max(extension, Precision.eps * 1000.0);

                // Becomes true only when the exact swept face was built and passed its consistency
                // check. Later it decides between the adaptive fallback, the end-section support
                // rule, pcurve-authoritative sharing and cylinder simplification.
                bool exactSweptFillet = false;
                Face fullFillet = null;
                try
                {
                    // The profile is a clone of the first section's arc, so translating or
                    // reversing it never touches the section. Without an arc curve the exact sweep
                    // is skipped, fullFillet stays null and the adaptive fallback runs.
                    var swept = edgeSections[0].ArcCurve?.Clone() as ICurve;
                    if (swept != null)
                    {
                        // The sweep keeps the common face normal fixed, taken first at the uv
                        // position of Vertex1. An exception from PositionOf or GetNormal leaves
                        // the null vector and triggers the second lookup.
                        GeoVector fixedNormal = GeoVector.NullVector;
                        try
                        {
                            fixedNormal = commonFace.Surface.GetNormal(
                                commonFace.Surface.PositionOf(edge.Vertex1.Position));
                        }
                        catch
                        {
                        }
                        if (fixedNormal.IsNullVector())
                        {
                            try
                            {
                                // commonFace is a plane in every accepted pairing, so its normal
                                // at uv (0,0) can stand in when the vertex-based lookup fails. A
                                // failure here is written to standard error even when traceLocal
                                // is false.
                                fixedNormal = commonFace.Surface.GetNormal(new GeoPoint2D(0.0, 0.0));
                            }
                            catch (Exception orientationEx)
                            {
                                System.Console.Error.WriteLine($"{traceLocalPrefix} exact swept end seed distance trace failed {orientationEx.GetType().Name}: {orientationEx.Message}");
                            }
                        }
                        // Without a usable normal the sweep cannot be oriented, so the whole exact
                        // branch is skipped and the adaptive fallback is used.
                        if (!fixedNormal.IsNullVector())
                        {
                            fixedNormal.Norm();
                            // The guide starts as a plain copy of the oriented edge curve and is
                            // replaced only if the three-piece extended path is built; on any
                            // failure the sweep runs along the edge alone.
                            ICurve sweepGuide = selectedCurve.Clone();
                            try
                            {
                                // Straight lead-in that ends at the curve start. With start
                                // (0,0,0), start direction (1,0,0) and extension 6, it runs from
                                // (-6,0,0) to (0,0,0) and so meets the middle piece without a gap.
                                var sweptFirst = Line.TwoPoints(
                                    selectedCurve.StartPoint - extension * startDirection,
                                    selectedCurve.StartPoint);
                                // Straight lead-out that starts at the curve end and continues
                                // along the end tangent by the same extension. With end (10,0,0),
                                // direction (1,0,0) and extension 6, it reaches (16,0,0).
                                var sweptLast = Line.TwoPoints(
                                    selectedCurve.EndPoint,
                                    selectedCurve.EndPoint + extension * endDirection);
                                var sweptMiddle = selectedCurve.Clone();
                                if (sweptFirst != null && sweptMiddle != null && sweptLast != null)
                                {
                                    var extendedGuide = Path.Construct();
                                    // The pieces are ordered first, middle, last, so the path runs
                                    // in the edge direction. If Set fails, the unextended guide is
                                    // kept and the translation below becomes zero.
                                    if (extendedGuide.Set(new ICurve[] { sweptFirst, sweptMiddle, sweptLast }))
                                    {
                                        sweepGuide = extendedGuide;
                                        if (traceLocal)
                                            System.Console.Error.WriteLine($"{traceLocalPrefix} exact swept guide extended length={extension.ToString("R", System.Globalization.CultureInfo.InvariantCulture)}");
                                    }
                                }
                            }
                            catch (Exception guideEx)
                            {
                                if (traceLocal)
                                    System.Console.Error.WriteLine($"{traceLocalPrefix} exact swept guide extension failed {guideEx.GetType().Name}: {guideEx.Message}");
                            }
                            // When the guide was extended, the first section arc is moved to the
                            // guide's new start so that the swept surface begins before the edge
                            // and covers the whole trimmed region.
                            var sweptPreviewTranslation = sweepGuide.StartPoint - selectedCurve.StartPoint;
                            // Example: a guide extended by 6 along (1,0,0) gives a translation of
                            // (-6,0,0), whose length 6 exceeds Precision.eps, so the arc is moved.
                            // With the plain guide the translation is the zero vector and the
                            // clone is used unmoved.
                            var sweptPreviewPath = swept;
                            if (sweptPreviewTranslation.Length > Precision.eps)
                                sweptPreviewPath = swept.CloneModified(ModOp.Translate(sweptPreviewTranslation));

                            // The local function captures fixedNormal and sweepGuide by reference,
                            // so both must hold their final values before this call. It is called
                            // again below with the reversed arc.
                            var sweptSurface = CreateExactSweptSurface(sweptPreviewPath);
                            try
                            {
                                // If the surface normal at the middle of the parameter square
                                // points toward the centre of the solid's extent, the arc is
                                // reversed so the fillet surface faces outward. Any failure here
                                // keeps the unreversed surface.
                                var sourceVolumePoint = toRound.GetExtent(0.0).GetCenter();
                                var surfacePoint = new GeoPoint2D(0.5, 0.5);
                                // The test point is the middle of the unit parameter square, and
                                // the direction runs from that surface point to the centre of the
                                // shell's bounding extent. A positive dot product with the normal
                                // means the normal points toward the solid.
                                var previewPosition = sweptSurface.PointAt(surfacePoint);
                                var previewNormal = sweptSurface.GetNormal(surfacePoint);
                                var previewDirection = sourceVolumePoint - previewPosition;
                                if (!previewNormal.IsNullVector() &&
                                    !previewDirection.IsNullVector() &&
                                    previewNormal * previewDirection > 0.0)
                                {
                                    // The reversal works on a clone of the profile and then
                                    // rebuilds the surface from it; if cloning returns null, the
                                    // first surface is kept.
                                    var reversedSwept = sweptPreviewPath.Clone();
                                    if (reversedSwept != null)
                                    {
                                        reversedSwept.Reverse();
                                        sweptPreviewPath = reversedSwept;
                                        sweptSurface = CreateExactSweptSurface(sweptPreviewPath);
                                        if (traceLocal)
                                            System.Console.Error.WriteLine($"{traceLocalPrefix} reversed swept arc to orient fillet surface outward");
                                    }
                                }
                            }
                            catch
                            {
                            }
                            // The face spans the whole unit square in uv. Only its surface is
                            // reused later for the trimmed fillet part; this face itself is never
                            // added to the new shell.
                            fullFillet = Face.MakeFace(
                                sweptSurface,
                                new SimpleShape(Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                            // A fillet face that fails consistency in both orientations is
                            // discarded, which lets the adaptive section surface below be used
                            // instead.
                            if (fullFillet != null && !fullFillet.CheckConsistency())
                            {
                                // The first recovery is to flip the face; only if the flipped face
                                // still fails the check is it dropped.
                                fullFillet.ReverseOrientation();
                                if (!fullFillet.CheckConsistency())
                                    fullFillet = null;
                            }
                            // Kept in step with fullFillet, so a face set to null above also
                            // clears the flag.
                            exactSweptFillet = fullFillet != null;
                            if (traceLocal && exactSweptFillet)
                                System.Console.Error.WriteLine($"{traceLocalPrefix} use exact swept arc surface");

                            // The section arc swept along the (extended) guide: a linear extrusion
                            // along a straight guide between two planes, else a sweep keeping the
                            // common face's normal fixed.
                            ISurface CreateExactSweptSurface(ICurve profile)
                            {
                                // Fresh normal and guide state values are created on every call
                                // and passed by reference. The first sweep and the reversed sweep
                                // therefore both start from the same normal and guide, whatever
                                // CreateSweepSurface does to them.
                                SweepNormalState normalState = new SweepNormalState { fixedNormal = fixedNormal };
                                SweepGuideState guideState = new SweepGuideState { sweepGuide = sweepGuide };
                                return new SweepSurfaceScope { extendedScope = ExtendedScope(), selectedCurve = selectedCurve }.CreateSweepSurface(profile, ref normalState, ref guideState);
                            }
                        }
                    }
                }
                catch (Exception sweptEx)
                {
                    // An exception anywhere in the exact branch discards any partly built face and
                    // clears the flag, so the method goes on with the adaptive fallback instead of
                    // failing.
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} exact swept arc failed {sweptEx.GetType().Name}: {sweptEx.Message}");
                    fullFillet = null;
                    exactSweptFillet = false;
                }

                if (fullFillet == null)
                {
                    // The list holds the edge sections with one extended copy before them and one
                    // after, so n sections become n + 2. For example, 5 sections along the edge
                    // become 7, with the outer two shifted by the extension.
                    var allOrdered = new List<IxviToAdaptiveFilletSection>();
                    // In the fallback path the end sections are copied and shifted by the same
                    // extension along the edge tangents, matching the length of the extended sweep
                    // guide.
                    var first = TranslateSection(edgeSections[0], -extension * startDirection);
                    var last = TranslateSection(edgeSections[edgeSections.Count - 1], extension * endDirection);
                    // A null copy, for example from a section whose arc points vanished, stops the
                    // method before the face builder sees an incomplete list.
                    if (first == null || last == null)
                        return TraceFallback("extended section failed");
                    allOrdered.Add(first);
                    allOrdered.AddRange(edgeSections);
                    allOrdered.Add(last);

                    // The builder gets the grid width sectionPointCount and two indices: 0 when
                    // the edge curve is a Line and 1 otherwise, and 0 when the common face is the
                    // edge's primary face and 1 otherwise. Both out results are discarded.
                    fullFillet = MakeExistingFilletAdaptiveSmoothFaceForIxviTo(
                        allOrdered,
                        sectionPointCount,
                        "IxviTo PlaneLinearExtendedLocal",
                        out _,
                        out _,
                        selectedCurve is Line ? 0 : 1,
                        commonFace == edge.PrimaryFace ? 0 : 1);
                }
                // Both paths must leave a face with a surface, since only the surface is used from
                // here on.
                if (fullFillet == null || fullFillet.Surface == null)
                    return TraceFallback("extended fillet surface failed");

                // One end face is looked up at each vertex, and both are required; the reason
                // string records which of the two was found.
                var endFace0 = FindEndFaceForFaceFillet(edge.Vertex1.Position);
                var endFace1 = FindEndFaceForFaceFillet(edge.Vertex2.Position);
                if (endFace0 == null || endFace1 == null)
                    return TraceFallback($"end face not found end0={endFace0 != null} end1={endFace1 != null}");

                // For each end, the boundary section gives the contact point on the common face,
                // the contact point on the other face, the 3D section curve between them and that
                // curve as a pcurve on the fillet. The first end uses Vertex1 and the second uses
                // Vertex2, matching the curve orientation.
                bool hasCommon0 = TryGetFaceFilletBoundarySection(
                    endFace0,
                    edge.Vertex1.Position,
                    out var common0,
                    out var other0,
                    out var commonEdge0,
                    out var commonCurve0);
                bool hasCommon1 = TryGetFaceFilletBoundarySection(
                    endFace1,
                    edge.Vertex2.Position,
                    out var common1,
                    out var other1,
                    out var commonEdge1,
                    out var commonCurve1);
                // Vector from the first vertex to the second. For vertices at (0,0,0) and (10,0,0)
                // it is (10,0,0), so moving the first end's section by it places that section at
                // the second end.
                var edgeV12 = edge.Vertex2.Position - edge.Vertex1.Position;
                // A substitute section is allowed when the edge curve is straight, and also when
                // the other face is an extrusion and the fillet came from the adaptive fallback.
                bool useOtherSupport =
                    PreferOtherSupportForEndSections() ||
                    (!exactSweptFillet &&
                     otherFace.Surface is SurfaceOfLinearExtrusion);
                // When one end section cannot be found on its own and other-face support is
                // preferred, it is derived from the opposite end's section, shifted along the edge
                // vector. This is why edgeV12 is negated for the start end.
                if (!hasCommon1 && hasCommon0 && useOtherSupport)
                    hasCommon1 = TryGetCommonEndFaceFilletBoundarySection(
                        endFace1,
                        edgeV12,
                        common0,
                        other0,
                        commonEdge0,
                        out common1,
                        out other1,
                        out commonEdge1,
                        out commonCurve1);
                if (!hasCommon0 && hasCommon1 && useOtherSupport)
                    hasCommon0 = TryGetCommonEndFaceFilletBoundarySection(
                        endFace0,
                        -edgeV12,
                        common1,
                        other1,
                        commonEdge1,
                        out common0,
                        out other0,
                        out commonEdge0,
                        out commonCurve0);
                // Both ends must have a section after the direct search and the optional
                // substitution.
                if (!hasCommon0 || !hasCommon1)
                    return TraceFallback("end section failed");

                // Chooses which parameter edge of the fillet lies on the common face; the other
                // face takes the opposite value, 0 or 1.
                double commonU0 = GetIntersectionParameterForIxviTo(0.0) <= GetIntersectionParameterForIxviTo(1.0)
                    ? 0.0
                    : 1.0;
                double otherU0 = commonU0 == 0.0 ? 1.0 : 0.0;
                // The four contact points are inverted to uv on the fillet surface. These uv
                // values become the exact corners of the fillet border, and every border curve is
                // later forced onto them.
                var uvCommon0 = fullFillet.Surface.PositionOf(common0);
                var uvCommon1 = fullFillet.Surface.PositionOf(common1);
                var uvOther0 = fullFillet.Surface.PositionOf(other0);
                var uvOther1 = fullFillet.Surface.PositionOf(other1);
                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} fillet uv common0=({uvCommon0.x.ToString("R", System.Globalization.CultureInfo.InvariantCulture)},{uvCommon0.y.ToString("R", System.Globalization.CultureInfo.InvariantCulture)}) common1=({uvCommon1.x.ToString("R", System.Globalization.CultureInfo.InvariantCulture)},{uvCommon1.y.ToString("R", System.Globalization.CultureInfo.InvariantCulture)}) other0=({uvOther0.x.ToString("R", System.Globalization.CultureInfo.InvariantCulture)},{uvOther0.y.ToString("R", System.Globalization.CultureInfo.InvariantCulture)}) other1=({uvOther1.x.ToString("R", System.Globalization.CultureInfo.InvariantCulture)},{uvOther1.y.ToString("R", System.Globalization.CultureInfo.InvariantCulture)}) commonU={commonU0.ToString("R", System.Globalization.CultureInfo.InvariantCulture)} otherU={otherU0.ToString("R", System.Globalization.CultureInfo.InvariantCulture)}");

                // Precision for the face replacement steps, scaled with the radius: radius 2 gives
                // max(2e-5, eps*1000). It is also handed to the endpoint scope for the later
                // helpers, while the section finders above use Precision.eps.
                double localPrecision = System.Math.Max(radius * 1.0e-5, Precision.eps * 1000.0);
                // The new boundary on the common face is built from the sections' CommonTangent
                // points between common0 and common1. The other face uses OtherTangent between
                // other0 and other1, and a null result for either face stops the method.
                var commonReplacementCurve = MakeFaceReplacementCurve2DForChamferRoundForIxviTo(
                    commonFace,
                    sec => sec.CommonTangent,
                    common0,
                    common1,
                    "common");
                var otherReplacementCurve = MakeFaceReplacementCurve2DForChamferRoundForIxviTo(
                    otherFace,
                    sec => sec.OtherTangent,
                    other0,
                    other1,
                    "other");
                if (commonReplacementCurve == null || otherReplacementCurve == null)
                    return TraceFallback("support replacement pcurve failed");

                // The pcurves are lifted to 3D on their own support surfaces so they can be
                // projected onto the fillet surface, where they become its two long sides.
                var commonReplacementCurve3d = commonFace.Surface.Make3dCurve(commonReplacementCurve);
                var otherReplacementCurve3d = otherFace.Surface.Make3dCurve(otherReplacementCurve);
                if (commonReplacementCurve3d == null || otherReplacementCurve3d == null)
                    return TraceFallback("support replacement 3d curve failed");

                // The projection is pinned to known end points and uv values, so the common side
                // runs from uvCommon0 to uvCommon1 and the other side runs from uvOther0 to
                // uvOther1.
                var commonBorder0 = ProjectFaceChamferTransitionCurveToFillet(
                    commonReplacementCurve3d,
                    common0,
                    common1,
                    uvCommon0,
                    uvCommon1,
                    "common");
                var otherBorder0 = ProjectFaceChamferTransitionCurveToFillet(
                    otherReplacementCurve3d,
                    other0,
                    other1,
                    uvOther0,
                    uvOther1,
                    "other");
                if (commonBorder0 == null || otherBorder0 == null)
                    return TraceFallback("support boundary projection to fillet failed");

                // The border pieces are clones, so snapping their end points below leaves the
                // projected pcurves and the section pcurves unchanged. The other side and the
                // first end section are reversed because the loop travels along them backwards.
                var commonReplacement = commonBorder0.Clone() as ICurve2D;
                var endBorder2 = commonCurve1.Clone() as ICurve2D;
                var endBorder3 = otherBorder0.CloneReverse(true) as ICurve2D;
                var endBorder4 = commonCurve0.CloneReverse(true) as ICurve2D;
                // Any failed clone or cast stops the method before the loop is assembled.
                if (commonReplacement == null || endBorder2 == null || endBorder3 == null || endBorder4 == null)
                    return TraceFallback("fillet border curve clone failed");
                // The four border curves are snapped to shared uv corners so that
                // Border.FromOrientedList receives an exactly closed loop running common, end1,
                // other (reversed), end0 (reversed).
                IxviToForceCurveEndPoints(commonReplacement, uvCommon0, uvCommon1);
                IxviToForceCurveEndPoints(endBorder2, uvCommon1, uvOther1);
                IxviToForceCurveEndPoints(endBorder3, uvOther1, uvOther0);
                IxviToForceCurveEndPoints(endBorder4, uvOther0, uvCommon0);
                // The two long sides are tagged in their user data with their common or other
                // role; the short end pieces carry no tag.
                commonReplacement.UserData.Add("IxviToPlaneLinearExtended.Common", true);
                endBorder3.UserData.Add("IxviToPlaneLinearExtended.Other", true);

                var filletBorder = Border.FromOrientedList(new ICurve2D[]
                {
                    commonReplacement,
                    endBorder2,
                    endBorder3,
                    endBorder4
                });
                // A border with near-zero area means the corners collapsed, for example when the
                // end sections coincide in uv.
                if (filletBorder == null || System.Math.Abs(filletBorder.Area) <= Precision.eps)
                    return TraceFallback("fillet border failed");

                // The fillet part uses a clone of the surface trimmed by the four-sided border.
                // Unlike the full fillet face above, an inconsistent part is not flipped; it ends
                // the attempt.
                var smoothPart = Face.MakeFace(
                    fullFillet.Surface.Clone(),
                    new SimpleShape(filletBorder));
                if (smoothPart == null)
                    return TraceFallback("fillet part failed");
                if (!smoothPart.CheckConsistency())
                    return TraceFallback("fillet part inconsistent");
                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} created outward-oriented fillet part before pcurve sharing");
                // Attributes are copied from the common face; an exception while copying is
                // ignored and the part is kept without them.
                try { smoothPart.CopyAttributes(commonFace); }
                catch { }

                // Each map replaces the rounded edge on one support face with that face's new
                // contact pcurve. The same edge key appears in both maps because the edge bounds
                // both faces.
                var commonCut2d = new Dictionary<Edge, ICurve2D> { { edge, commonReplacementCurve } };
                var otherCut2d = new Dictionary<Edge, ICurve2D> { { edge, otherReplacementCurve } };
                // For each support face the transition-trimming variant at localPrecision is tried
                // first, then the plain variant; if both give null for either face, the method
                // stops.
                var newCommon = MakeFaceReplacingBoundaryCurves2DTrimTransitionsForIxviTo(
                    commonFace,
                    commonCut2d,
                    localPrecision,
                    "IxviTo PlaneLinearExtendedLocal common");
                // The transition-trimming replacement is tried first; plain boundary replacement
                // is the fallback for each support face.
                if (newCommon == null)
                    newCommon = MakeFaceReplacingBoundaryCurves2DForIxviTo(
                        commonFace,
                        commonCut2d,
                        "IxviTo PlaneLinearExtendedLocal common fallback");
                if (newCommon == null)
                    return TraceFallback("common replacement failed");

                var newOther = MakeFaceReplacingBoundaryCurves2DTrimTransitionsForIxviTo(
                    otherFace,
                    otherCut2d,
                    localPrecision,
                    "IxviTo PlaneLinearExtendedLocal other");
                if (newOther == null)
                    newOther = MakeFaceReplacingBoundaryCurves2DForIxviTo(
                        otherFace,
                        otherCut2d,
                        "IxviTo PlaneLinearExtendedLocal other fallback");
                if (newOther == null)
                    return TraceFallback("other replacement failed");

                // Cut curves for the end faces, one for each pair of support face and end, each
                // tied to the vertex and the matching contact point. They bound the projected cut
                // shapes that are used when no rebuilt end face replaces an end face.
                var commonStart = CreateAdaptiveCutCurveFromEndFace(
                    commonFace, endFace0, edge.Vertex1.Position, common0, "common-start");
                var otherStart = CreateAdaptiveCutCurveFromEndFace(
                    otherFace, endFace0, edge.Vertex1.Position, other0, "other-start");
                var commonEnd = CreateAdaptiveCutCurveFromEndFace(
                    commonFace, endFace1, edge.Vertex2.Position, common1, "common-end");
                var otherEnd = CreateAdaptiveCutCurveFromEndFace(
                    otherFace, endFace1, edge.Vertex2.Position, other1, "other-end");

                // Edges on each end face shared with a support face near the vertex. Any of them
                // may be null, and that decides later whether pcurve-authoritative sharing is
                // used.
                var startCut0 = MakeAdaptiveCutCurveReplacementForFace(
                    commonFace, endFace0, edge.Vertex1.Position, common0);
                var startCut1 = MakeAdaptiveCutCurveReplacementForFace(
                    otherFace, endFace0, edge.Vertex1.Position, other0);
                var endCut0 = MakeAdaptiveCutCurveReplacementForFace(
                    commonFace, endFace1, edge.Vertex2.Position, common1);
                var endCut1 = MakeAdaptiveCutCurveReplacementForFace(
                    otherFace, endFace1, edge.Vertex2.Position, other1);
                // Rebuilt end faces with the section inserted between the trimmed support
                // boundaries. A null result means that end face is cut by its projected shape
                // instead.
                var startAssociatedFace = CreateAssociatedEndFaceBySplittingForIxviTo(
                    endFace0,
                    startCut0,
                    startCut1,
                    edge.Vertex1.Position,
                    common0,
                    other0,
                    commonEdge0,
                    "start");
                var endAssociatedFace = CreateAssociatedEndFaceBySplittingForIxviTo(
                    endFace1,
                    endCut0,
                    endCut1,
                    edge.Vertex2.Position,
                    common1,
                    other1,
                    commonEdge1,
                    "end");
                // If end faces can be joined across face crossings, that result is returned
                // directly and skips the generic cut-and-sew path. The search is tried from start
                // to end and then from end to start.
                var topLevelAssociatedFaces = TryCreateAssociatedEndFacesAcrossFaceCrossingsForIxviTo(
                    startAssociatedFace,
                    endAssociatedFace,
                    edge.Vertex2.Position - edge.Vertex1.Position,
                    "start-to-end");
                // The second attempt swaps the two end faces and negates the direction, so a prism
                // can be found from whichever end allows it.
                if (topLevelAssociatedFaces == null)
                    topLevelAssociatedFaces = TryCreateAssociatedEndFacesAcrossFaceCrossingsForIxviTo(
                        endAssociatedFace,
                        startAssociatedFace,
                        edge.Vertex1.Position - edge.Vertex2.Position,
                        "end-to-start");
                // A shell from the prism attempt is returned at once, without the assembly, repair
                // and validation steps below.
                if (topLevelAssociatedFaces != null)
                    return topLevelAssociatedFaces;

                // Each cut shape is bounded by three curves in order: the common-face cut, the end
                // section and the other-face cut. Both shapes are built even when rebuilt end
                // faces exist, and either one being null stops the method.
                var startShape = MakeProjectedCutShape(
                    endFace0,
                    new ICurve[] { commonStart, commonEdge0, otherStart });
                var endShape = MakeProjectedCutShape(
                    endFace1,
                    new ICurve[] { commonEnd, commonEdge1, otherEnd });
                if (startShape == null || endShape == null)
                    return TraceFallback($"end cut failed end0={startShape != null} end1={endShape != null}");

                // The two support faces are left out of the face loop below because their
                // replacements, newCommon and newOther, are appended at the end.
                var adaptiveModifiedFaces = new HashSet<Face> { commonFace, otherFace };
                var adaptiveExtraCuts = new Dictionary<Face, List<SimpleShape>>();
                // Maps an original end face to the rebuilt face that replaces it whole.
                var replacementFaceByModified = new Dictionary<Face, Face>();
                // An end face that has an associated split replacement is substituted whole.
                // Otherwise its cut shape is applied, and endFace1 is not processed twice when it
                // is the same face as endFace0.
                if (startAssociatedFace != null)
                    replacementFaceByModified[endFace0] = startAssociatedFace;
                else
                    AddCutShape(adaptiveExtraCuts, endFace0, startShape);
                // When both ends share one face, a replacement set for the start wins. If the
                // start only recorded a cut and the end has a replacement, the loop below still
                // takes the replacement, because it checks this map before the cuts.
                if (endAssociatedFace != null && !replacementFaceByModified.ContainsKey(endFace1))
                    replacementFaceByModified[endFace1] = endAssociatedFace;
                else if (!replacementFaceByModified.ContainsKey(endFace1))
                    AddCutShape(adaptiveExtraCuts, endFace1, endShape);

                var patchedFaces = new List<Face>();
                Face associatedTopSource = null;
                // Faces are taken in the shell's order: replaced end faces, cut end faces split
                // into their remaining pieces, and unchanged faces as clones; null entries are
                // skipped.
                foreach (var originalFace in toRound.Faces)
                {
                    if (originalFace == null)
                        continue;
                    if (replacementFaceByModified.TryGetValue(originalFace, out var associatedReplacement))
                    {
                        patchedFaces.Add(associatedReplacement);
                        continue;
                    }
                    if (adaptiveExtraCuts.TryGetValue(originalFace, out var cuts))
                    {
                        // The face area is cloned into a compound, so the boolean steps never
                        // alter the original face's area.
                        var originalCompound = new CompoundShape(new SimpleShape[] { originalFace.Area.Clone() });
                        for (int i = 0; i < cuts.Count; ++i)
                        {
                            // For a plane/plane support pair the cut shapes are united with the
                            // face area; for other pairs they are subtracted from it.
                            originalCompound = planePlaneSupportPair
                                ? CompoundShape.Union(originalCompound, new CompoundShape(new SimpleShape[] { cuts[i] }), localPrecision)
                                : CompoundShape.Difference(originalCompound, new CompoundShape(new SimpleShape[] { cuts[i] }), localPrecision);
                            // A null result from union or difference is a failure of the 2D
                            // operation and ends the attempt.
                            if (originalCompound == null)
                                return TraceFallback("endpoint remaining face operation failed");
                        }
                        // An empty compound removes the face entirely. Otherwise each remaining
                        // simple shape becomes a separate face, and pieces for which no face can
                        // be made are dropped.
                        if (!originalCompound.Empty)
                        {
                            for (int si = 0; si < originalCompound.SimpleShapes.Length; ++si)
                            {
                                var remainingFace = MakeRemainingFaceAfterCutForIxviTo(originalFace, originalCompound.SimpleShapes[si]);
                                if (remainingFace != null)
                                    patchedFaces.Add(remainingFace);
                            }
                        }
                    }
                    else if (!adaptiveModifiedFaces.Contains(originalFace))
                    {
                        if (originalFace.Clone() is Face clonedOriginal)
                        {
                            patchedFaces.Add(clonedOriginal);
                            // The first unmodified face that is kept is remembered as a known
                            // reference for orienting the shell later.
                            if (associatedTopSource == null)
                                associatedTopSource = clonedOriginal;
                        }
                    }
                }

                // The replaced support faces and the fillet face are appended after all other
                // faces.
                patchedFaces.Add(newCommon);
                patchedFaces.Add(newOther);
                patchedFaces.Add(smoothPart);

                // Tolerance for validation, sewing and repair, proportional to the radius: radius
                // 10 gives max(1e-4, eps*1e4).
                var tangentTolerance = System.Math.Max(radius * 1.0e-5, Precision.eps * 10000.0);
                if (traceLocal)
                {
                    // Pre-sew validation only reports: invalid faces are still used, and
                    // exceptions thrown by the validator are caught and traced.
                    try
                    {
                        for (int i = 0; i < patchedFaces.Count; ++i)
                        {
                            var face = patchedFaces[i];
                            if (!BRepFaceLoopValidator.ValidateFace(face, tangentTolerance, out var report))
                                System.Console.Error.WriteLine($"{traceLocalPrefix} pre-sew face[{i}] invalid {IxviToFaceBrief(face)} {report}");
                            else if (report.WarningCount > 0)
                                System.Console.Error.WriteLine($"{traceLocalPrefix} pre-sew face[{i}] warning {IxviToFaceBrief(face)} {report}");
                        }
                    }
                    catch (Exception ex)
                    {
                        System.Console.Error.WriteLine($"{traceLocalPrefix} pre-sew validation trace failed {ex.GetType().Name}: {ex.Message}");
                    }
                }

                // Pcurve-authoritative sharing is used only for a plane/plane pair with an exact
                // swept fillet and when at least one cut replacement is missing at each end. In
                // that mode shared edges are sewn at Precision.eps instead of the wider tangent
                // tolerance.
                bool usePcurveAuthoritativeSharedEdges =
                    planePlaneSupportPair &&
                    exactSweptFillet &&
                    (startCut0 == null || startCut1 == null) &&
                    (endCut0 == null || endCut1 == null);
                // Example: with authoritative sharing the sewing tolerance is Precision.eps;
                // otherwise it is the tangent tolerance, such as 1e-4 for radius 10.
                double pcurveSurfaceSewingTolerance = usePcurveAuthoritativeSharedEdges
                    ? Precision.eps
                    : tangentTolerance;
                // A zero count keeps vertex recalculation, closedness-based sewing and the volume
                // checks. Any other count skips all three and turns on vertex synchronisation from
                // the pcurves. Edge end points are not updated from vertices at this stage.
                int sharedEdgeCount = TrySharePcurveAuthoritativeOpenEdgesForIxviTo(
                    patchedFaces,
                    pcurveSurfaceSewingTolerance,
                    traceLocal,
                    traceLocalPrefix,
                    updateEdgeEndpointsFromVertices: false);
                // With pcurve-authoritative sharing, the fillet outline edges are reordered
                // greedily by matching end points in 3D within topClosureTolerance. The outline is
                // replaced only if the chain closes, so a broken chain leaves it unchanged.
                if (sharedEdgeCount != 0 && usePcurveAuthoritativeSharedEdges)
                {
                    // Outline reordering needs at least three edges; with fewer, the outline is
                    // left as it is.
                    var smoothOutline = smoothPart.OutlineEdges;
                    if (smoothOutline != null && smoothOutline.Length >= 3)
                    {
                        var remaining = new List<Edge>(smoothOutline);
                        // Greedy chaining: starting from the first edge, the method keeps
                        // appending the remaining edge whose pcurve start, mapped to 3D, lies
                        // closest to the current edge's end.
                        var ordered = new List<Edge> { remaining[0] };
                        remaining.RemoveAt(0);
                        var connected = true;
                        // Example: radius 10 and a tangent tolerance of 1e-4 give max(1e-3, 1e-4)
                        // = 1e-3 as the largest gap allowed between consecutive edges.
                        var topClosureTolerance = System.Math.Max(tangentTolerance * 10.0, radius * 1.0e-5);
                        while (remaining.Count > 0)
                        {
                            var current = ordered[ordered.Count - 1];
                            // An edge without a pcurve on the fillet part breaks the chain, so the
                            // outline stays unchanged.
                            var currentCurve = current?.Curve2D(smoothPart);
                            if (currentCurve == null)
                            {
                                connected = false;
                                break;
                            }
                            var currentPoint3d = smoothPart.Surface.PointAt(currentCurve.EndPoint);
                            int bestIndex = -1;
                            var bestDistance = double.MaxValue;
                            for (int i = 0; i < remaining.Count; ++i)
                            {
                                var candidateCurve = remaining[i]?.Curve2D(smoothPart);
                                if (candidateCurve == null)
                                    continue;
                                var candidatePoint3d = smoothPart.Surface.PointAt(candidateCurve.StartPoint);
                                var distance = currentPoint3d | candidatePoint3d;
                                if (distance < bestDistance)
                                {
                                    bestDistance = distance;
                                    bestIndex = i;
                                }
                            }
                            // The chain breaks when no candidate has a pcurve or when the nearest
                            // candidate is farther away than the tolerance.
                            if (bestIndex < 0 || bestDistance > topClosureTolerance)
                            {
                                connected = false;
                                break;
                            }
                            ordered.Add(remaining[bestIndex]);
                            remaining.RemoveAt(bestIndex);
                        }
                        if (connected)
                        {
                            // Even a complete chain is accepted only if the last edge's end
                            // returns to the first edge's start within the same tolerance.
                            var lastCurve = ordered[ordered.Count - 1].Curve2D(smoothPart);
                            var firstCurve = ordered[0].Curve2D(smoothPart);
                            var lastPoint = smoothPart.Surface.PointAt(lastCurve.EndPoint);
                            var firstPoint = smoothPart.Surface.PointAt(firstCurve.StartPoint);
                            connected = (lastPoint | firstPoint) <= topClosureTolerance;
                        }
                        if (connected)
                            smoothPart.SetOutline(ordered.ToArray());
                    }
                }
                // After sharing, vertices and curve end points are resynchronised from the
                // pcurves. The tolerance is capped at 1e-4 so that large radii do not merge
                // distinct vertices.
                if (sharedEdgeCount != 0)
                {
                    // Example: radius 100 gives a tangent tolerance of 1e-3, and the cap reduces
                    // it to min(1e-3, 1e-4) = 1e-4. Below the cap, the tangent tolerance is used
                    // unchanged.
                    var tolerance = System.Math.Min(System.Math.Max(tangentTolerance, Precision.eps), 1.0e-4);
                    int mergedVertexCount = 0;
                    int updatedEdgeEndpointCount = 0;
                    // Vertices are synchronised face by face from the pcurves; a face that fails
                    // or throws is only traced and does not stop the method.
                    for (int i = 0; i < patchedFaces.Count; ++i)
                    {
                        try
                        {
                            if (BRepFaceLoopValidator.TrySynchronizeFaceVerticesFromPCurves(
                                patchedFaces[i],
                                tolerance,
                                out int mergedVertices,
                                out int updatedEdgeEndpoints,
                                out var syncReport))
                            {
                                mergedVertexCount += mergedVertices;
                                updatedEdgeEndpointCount += updatedEdgeEndpoints;
                                if (traceLocal && syncReport.WarningCount > 0)
                                    System.Console.Error.WriteLine($"{traceLocalPrefix} pcurve vertex sync warning face[{i}] {syncReport}");
                            }
                            else if (traceLocal)
                                System.Console.Error.WriteLine($"{traceLocalPrefix} pcurve vertex sync warning face[{i}] {syncReport}");
                        }
                        catch (Exception syncEx)
                        {
                            if (traceLocal)
                                System.Console.Error.WriteLine($"{traceLocalPrefix} pcurve vertex sync exception face[{i}] {syncEx.GetType().Name}: {syncEx.Message}");
                        }
                    }
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} pcurve vertex sync positions={mergedVertexCount} merged={updatedEdgeEndpointCount}");

                    // The order matters: vertices are settled first, then the 3D curve ends and
                    // then the pcurve ends are pulled onto those vertices with the same tolerance.
                    int syncedCurve3d = BRepFaceLoopValidator.SynchronizeCurve3DEndpointsFromVertices(
                        patchedFaces,
                        tolerance);
                    if (traceLocal && syncedCurve3d != 0)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} pcurve vertex sync curve3dEndpoints={syncedCurve3d}");
                    int syncedPCurves = BRepFaceLoopValidator.SynchronizePCurveEndpointsFromVertices(
                        patchedFaces,
                        tolerance);
                    if (traceLocal && syncedPCurves != 0)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} pcurve vertex sync pcurveEndpoints={syncedPCurves}");
                }

                // Deep tracing needs traceLocal and the environment variable set to 1, or to true
                // in any letter case; an exception while reading the variable leaves deep tracing
                // off.
                bool traceLocalDeep = false;
                if (traceLocal)
                {
                    try
                    {
                        var env = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_LOCAL_DEEP");
                        traceLocalDeep = env == "1" || string.Equals(env, "true", StringComparison.OrdinalIgnoreCase);
                    }
                    catch { }
                }
                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} pcurve-authoritative shared edges={sharedEdgeCount}");
                if (traceLocalDeep)
                {
                    // Deep tracing runs face validation and a 2D loop build on every face, and
                    // dumps the edge endpoint state for each face that fails.
                    for (int i = 0; i < patchedFaces.Count; ++i)
                    {
                        var face = patchedFaces[i];
                        if (!BRepFaceLoopValidator.ValidateFace(face, tangentTolerance, out var report))
                        {
                            System.Console.Error.WriteLine($"{traceLocalPrefix} post-share face[{i}] invalid {IxviToFaceBrief(face)} {report}");
                            IxviToTraceFaceEdgeEndpointStateForIxviTo(face, i, traceLocalPrefix);
                        }
                        if (!BRepFaceLoopValidator.ValidateFace(face, tangentTolerance, out var strictReport))
                        {
                            System.Console.Error.WriteLine($"{traceLocalPrefix} post-share strict face[{i}] invalid {IxviToFaceBrief(face)} {strictReport}");
                            IxviToTraceFaceEdgeEndpointStateForIxviTo(face, i, traceLocalPrefix);
                        }
                        if (!BRepWireBuilder2D.TryBuildFaceLoops(face, face?.AllEdges, tangentTolerance, out _, out var wireReport))
                        {
                            System.Console.Error.WriteLine($"{traceLocalPrefix} post-share wire face[{i}] invalid {IxviToFaceBrief(face)} {wireReport}");
                            IxviToTraceFaceEdgeEndpointStateForIxviTo(face, i, traceLocalPrefix);
                        }
                    }
                }

                // Assembly tries MakeShell on the face list first. It sews when MakeShell gave
                // null, or gave an open shell while no edges were shared. As a last resort it
                // calls MakeShell with its second argument true.
                Shell newShell = null;
                try
                {
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} MakeShell start");
                    newShell = Shell.MakeShell(patchedFaces.ToArray());
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} MakeShell result={(newShell == null ? "null" : "ok")}");
                }
                catch
                {
                    newShell = null;
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} MakeShell exception");
                }
                // Vertex recalculation and the closedness-based re-sew run only without shared
                // edges, because sharing has already fixed the vertex positions.
                if (newShell != null && sharedEdgeCount == 0)
                {
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} RecalcVertices start");
                    try { newShell.RecalcVertices(); }
                    catch { }
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} RecalcVertices done");
                }
                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} closed fallback check start");
                // With shared edges, an open shell from MakeShell is kept and left to the repair
                // stages; only a null shell triggers sewing then.
                if (newShell == null ||
                    (sharedEdgeCount == 0 && !newShell.IsClosed))
                    newShell = SewChamferFacesForIxviTo(
                        patchedFaces,
                        "IxviTo PlaneLinearExtendedLocal",
                        repairSewnEdges: true);
                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} closed fallback check done");
                if (newShell == null)
                {
                    try
                    {
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} MakeShell fallback start");
                        // Last attempt after sewing returned null; an exception here is swallowed
                        // and leads to the sewing failure reason.
                        newShell = Shell.MakeShell(patchedFaces.ToArray(), true);
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} MakeShell fallback result={(newShell == null ? "null" : "ok")}");
                    }
                    catch
                    {
                        newShell = null;
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} MakeShell fallback exception");
                    }
                }
                if (newShell == null)
                    return TraceFallback("sewing produced null");

                // Open-edge repair runs up to four stages, each only while open edges remain, and
                // clears the edge cache after each stage before OpenEdges is read again. An
                // exception in any stage skips the rest, and the final open edge count then
                // decides.
                try
                {
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} open repair stage1 check");
                    if (newShell.OpenEdges.Length != 0)
                    {
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} open repair stage1 start");
                        TrySplitOpenEdgesAtInteriorVertices(newShell, tangentTolerance, true);
                        newShell.ClearEdgeCache();
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} open repair stage1 done");
                    }
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} open repair stage2 check");
                    if (newShell.OpenEdges.Length != 0)
                    {
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} open repair stage2 start");
                        // Stage 2 also normalises face vertices by position with the same
                        // tolerance after connecting edge pairs.
                        TryConnectOpenEdgePairsWithTolerance(newShell, tangentTolerance, true, null, true, false, false);
                        NormalizeFaceVerticesByPosition(newShell.Faces, tangentTolerance);
                        newShell.ClearEdgeCache();
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} open repair stage2 done");
                    }
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} open repair stage3 check");
                    if (newShell.OpenEdges.Length != 0)
                    {
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} open repair stage3 start");
                        // Stage 3 tolerances scale with the radius. For example, with radius 10
                        // and a tangent tolerance of 1e-4, the tolerance is max(0.01, 0.001) =
                        // 0.01 and the maximum distance is max(0.01, 0.05) = 0.05.
                        double topRepairTolerance = System.Math.Max(tangentTolerance * 100.0, radius * 0.0001);
                        double topRepairMaxDistance = System.Math.Max(topRepairTolerance, radius * 0.005);
                        TryConnectBestOpenEdgePairsWithTolerance(
                            newShell,
                            topRepairTolerance,
                            topRepairMaxDistance,
                            "IxviTo PlaneLinearExtendedLocal",
                            requireDistinctFaces: false);
                        newShell.ClearEdgeCache();
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} open repair stage3 done");
                    }
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} open repair stage4 check");
                    // Stage 4 applies only when exactly two open edges remain and tries to share
                    // them as one edge with a looser radius-based tolerance.
                    if (newShell.OpenEdges.Length == 2)
                    {
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} open repair stage4 start");
                        // Example: radius 10 and a tangent tolerance of 1e-4 give max(0.01, 0.01)
                        // = 0.01. Its radius term, radius * 0.001, is ten times the one in stage
                        // 3.
                        double topPairTolerance = System.Math.Max(tangentTolerance * 100.0, radius * 0.001);
                        TryShareTwoEndpointMatchedOpenEdgesForIxviTo(
                            newShell,
                            topPairTolerance,
                            "IxviTo PlaneLinearExtendedLocal");
                        newShell.ClearEdgeCache();
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} open repair stage4 done");
                    }
                    // Without shared edges, the vertices are recalculated and the shell
                    // orientation is set here; with pcurve-authoritative sharing, orientation is
                    // set later from a known face.
                    if (sharedEdgeCount == 0)
                    {
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} post-repair RecalcVertices start");
                        try { newShell.RecalcVertices(); }
                        catch { }
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} post-repair RecalcVertices done");
                    }
                    if (sharedEdgeCount == 0)
                    {
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} AssertOutwardOrientation start");
                        try { newShell.AssertOutwardOrientation(); }
                        catch { }
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} AssertOutwardOrientation done");
                    }
                }
                catch
                {
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} open repair exception");
                }

                int openCount = int.MaxValue;
                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} final open edge check start");
                try { openCount = newShell.OpenEdges.Length; }
                catch { }
                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} final open edge check count={(openCount == int.MaxValue ? "unknown" : openCount.ToString())}");
                bool closed = openCount == 0;
                // Any open edge left after repair, or an open edge count that could not be read,
                // rejects the result; openCount starts at int.MaxValue so a throwing OpenEdges
                // reads as "unknown" rather than as closed.
                if (openCount != 0 || !closed)
                {
                    if (traceLocal)
                    {
                        try
                        {
                            var openEdges = newShell.OpenEdges;
                            // Only the first 16 open edges are traced, and entries without both
                            // vertices are skipped.
                            int count = System.Math.Min(openEdges.Length, 16);
                            for (int i = 0; i < count; ++i)
                            {
                                var e = openEdges[i];
                                if (e == null || e.Vertex1 == null || e.Vertex2 == null)
                                    continue;
                                System.Console.Error.WriteLine(
                                    $"{traceLocalPrefix}   open[{i}] curve={(e.Curve3D == null ? "null" : e.Curve3D.GetType().Name)} p0=({e.Vertex1.Position.x.ToString("R", System.Globalization.CultureInfo.InvariantCulture)},{e.Vertex1.Position.y.ToString("R", System.Globalization.CultureInfo.InvariantCulture)},{e.Vertex1.Position.z.ToString("R", System.Globalization.CultureInfo.InvariantCulture)}) p1=({e.Vertex2.Position.x.ToString("R", System.Globalization.CultureInfo.InvariantCulture)},{e.Vertex2.Position.y.ToString("R", System.Globalization.CultureInfo.InvariantCulture)},{e.Vertex2.Position.z.ToString("R", System.Globalization.CultureInfo.InvariantCulture)}) primary={(e.PrimaryFace?.Surface == null ? "null" : e.PrimaryFace.Surface.GetType().Name)} secondary={(e.SecondaryFace?.Surface == null ? "null" : e.SecondaryFace.Surface.GetType().Name)}");
                            }
                        }
                        catch
                        {
                        }
                    }
                    return TraceFallback($"open={(openCount == int.MaxValue ? "unknown" : openCount.ToString())} closed={closed}");
                }

                // An exact swept fillet on two planes is simplified to a cylinder only when its
                // canonical radius matches the fillet radius within max(radius*1e-6, eps*1000).
                if (planePlaneSupportPair && exactSweptFillet)
                {
                    // Only the fillet part itself is examined, matched by reference, so nothing is
                    // simplified if sewing built new face objects.
                    bool simplifiedSwept = false;
                    foreach (var shellFace in newShell.Faces)
                    {
                        if (!object.ReferenceEquals(shellFace, smoothPart))
                            continue;
                        if (!(shellFace?.Surface is SurfaceOfLinearExtrusion extrusion))
                            continue;
                        try
                        {
                            // Tolerance for the canonical form: radius 10 gives max(1e-6,
                            // eps*100), evaluated over the face's uv bounds.
                            var canonical = extrusion.GetCanonicalForm(
                                System.Math.Max(radius * 0.0000001, Precision.eps * 100.0),
                                shellFace.GetUVBounds()) as ICylinder;
                            // Example: for radius 10 the allowed radius difference is max(1e-5,
                            // eps*1000). A canonical cylinder of radius 10.00002 differs by 2e-5
                            // and is skipped unless eps*1000 exceeds that.
                            if (canonical == null ||
                                System.Math.Abs(canonical.Radius - radius) > System.Math.Max(radius * 0.000001, Precision.eps * 1000.0))
                                continue;
                            if (shellFace.Simplify(System.Math.Max(radius * 0.0000001, Precision.eps * 100.0)))
                                simplifiedSwept = true;
                        }
                        catch { }
                    }
                    // After a simplification, the edge cache is cleared and the vertices are
                    // recalculated before any further check.
                    if (simplifiedSwept)
                    {
                        newShell.ClearEdgeCache();
                        newShell.RecalcVertices();
                        if (traceLocal)
                            System.Console.Error.WriteLine($"{traceLocalPrefix} simplified exact extrusion to cylinder");
                    }
                }

                if (planePlaneSupportPair)
                {
                    // For two planes, connected faces that IsCombinableEndpointPlanarFace accepts
                    // are merged; the count is only traced.
                    int combinedFaceCount = newShell.CombineConnectedFaces(IsCombinableEndpointPlanarFace);
                    if (traceLocal && combinedFaceCount != 0)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} combined endpoint planar faces={combinedFaceCount}");
                }

                // With shared edges the shell is oriented from the remembered unmodified face when
                // possible, and by the generic check otherwise.
                if (usePcurveAuthoritativeSharedEdges)
                {
                    // The first unchanged face kept is the orientation reference. If there is
                    // none, or orienting from it fails, the generic orientation is used.
                    bool orientedFromBoundedSmoothFace = associatedTopSource != null &&
                        newShell.AssertOutwardOrientationFromKnownFace(
                            associatedTopSource,
                            traceLocal ? message => System.Console.Error.WriteLine($"{traceLocalPrefix} {message}") : null);
                    if (!orientedFromBoundedSmoothFace)
                        newShell.AssertOutwardOrientation();
                }

                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} CheckConsistency start");
                // A consistent shell goes on. An inconsistent one is replaced by the rebuilt shell
                // when TryRebuildClosedShellForIxviTo returns one, and otherwise the attempt ends.
                if (!newShell.CheckConsistency())
                {
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} CheckConsistency failed");
                    // An inconsistent shell gets one rebuild attempt before it is rejected.
                    var rebuiltByFace = TryRebuildClosedShellForIxviTo(
                        newShell,
                        useLocalTangentNormalization: true);
                    if (rebuiltByFace != null)
                        newShell = rebuiltByFace;
                    else
                    {
                        TraceInconsistentFacesForIxviTo(newShell, "[RoundEdges] plane-linear extended local");
                        return TraceFallback("inconsistent");
                    }
                }
                else if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} CheckConsistency ok");
                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} ValidateShellCandidate start");
                // Face-local validation uses tangentTolerance, and the strict check below uses the
                // tighter eps*100; both must pass.
                if (!BRepOffsetTrim.ValidateShellCandidate(
                    newShell,
                    tangentTolerance,
                    "IxviTo PlaneLinearExtendedLocal final",
                    traceLocal ? message => System.Console.Error.WriteLine($"{traceLocalPrefix} {message}") : null,
                    out var finalFaceLoopReport))
                {
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} final validation rejected {finalFaceLoopReport}");
                    return TraceFallback("final face-local validation failed");
                }
                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} ValidateShellCandidate ok");
                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} strict validation start");
                if (!BRepDiagnostics.ValidateShellStrict(newShell, Precision.eps * 100.0, out var strictFailure))
                {
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} strict validation rejected {strictFailure}");
                    return TraceFallback("strict validation failed");
                }
                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} strict validation ok");

                // Volumes stay 0 unless they are computed, and 0 fails the positive-volume
                // condition of the guards below.
                double originalVolume = 0.0;
                double resultVolume = 0.0;
                bool computeVolumes = sharedEdgeCount == 0;
                if (computeVolumes)
                {
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} volume calculation start");
                    // Absolute values make the comparison independent of the sign that orientation
                    // gives the volume; an exception leaves 0.
                    try { originalVolume = System.Math.Abs(toRound.Volume(Precision.eps)); }
                    catch { }
                    try { resultVolume = System.Math.Abs(newShell.Volume(Precision.eps)); }
                    catch { }
                    if (traceLocal)
                        System.Console.Error.WriteLine($"{traceLocalPrefix} volume calculation done");
                }
                else if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} volume calculation skipped for pcurve-authoritative shared edges");
                if (traceLocal)
                {
                    try
                    {
                        // Per-face tetrahedron terms are traced only when volumes were computed.
                        System.Console.Error.WriteLine($"{traceLocalPrefix} volume check original={originalVolume.ToString("G17")} result={resultVolume.ToString("G17")} rebuiltFaces={newShell.Faces.Length.ToString()}");
                        if (computeVolumes)
                        {
                            var shellFaces = newShell.Faces;
                            for (int i = 0; i < shellFaces.Length; ++i)
                            {
                                var faceVolumeTerm = 0.0;
                                var faceTriangleCount = 0;
                                var faceExtent = BoundingCube.EmptyBoundingCube;
                                try
                                {
                                    // Triangulation runs at Precision.eps; a failure keeps the
                                    // face's term at 0 and its extent empty.
                                    shellFaces[i].GetTriangulation(
                                        Precision.eps,
                                        out var points,
                                        out var uv,
                                        out var triangles,
                                        out faceExtent);
                                    if (points != null && triangles != null)
                                    {
                                        // Each triangle adds its signed scalar triple product; the
                                        // sum divided by 6 is this face's share of the enclosed
                                        // volume. The value is used for tracing only.
                                        for (int j = 0; j + 2 < triangles.Length; j += 3)
                                        {
                                            var p1 = points[triangles[j]];
                                            var p2 = points[triangles[j + 1]];
                                            var p3 = points[triangles[j + 2]];
                                            // Example: p1=(1,0,0), p2=(0,1,0) and p3=(0,0,1) give
                                            // 1, so after dividing by 6 the term is 1/6, the
                                            // volume of the tetrahedron those points form with the
                                            // origin.
                                            faceVolumeTerm +=
                                                p1.x * p2.y * p3.z -
                                                p1.x * p2.z * p3.y -
                                                p1.y * p2.x * p3.z +
                                                p1.y * p2.z * p3.x +
                                                p1.z * p2.x * p3.y -
                                                p1.z * p2.y * p3.x;
                                            faceTriangleCount += 1;
                                        }
                                        faceVolumeTerm = faceVolumeTerm / 6.0;
                                    }
                                }
                                catch
                                {
                                }
                                System.Console.Error.WriteLine($"{traceLocalPrefix}   face[{i}] {IxviToFaceBrief(shellFaces[i])} tetra={faceVolumeTerm.ToString("G17")} tri={faceTriangleCount.ToString()} extent={faceExtent.ToString()}");
                            }
                        }
                    }
                    catch { }
                }
                // Volume guards run only when volumes were computed, which happens only without
                // pcurve-authoritative sharing, and only when both volumes are positive. Otherwise
                // a failed volume evaluation, which leaves 0, would reject every result.
                if (computeVolumes && originalVolume > Precision.eps && resultVolume > Precision.eps)
                {
                    // Curved edges only: the result's extent must lie inside the source's, with a
                    // tolerance of max(radius*0.01, extent size*1e-6). For radius 2 and size 100
                    // that is max(0.02, 1e-4) = 0.02.
                    if (!(edge.Curve3D is Line))
                    {
                        if (!IsCandidateExtentInsideSourceForIxviTo(
                            toRound,
                            newShell,
                            System.Math.Max(radius * 0.01, toRound.GetExtent(0.0).Size * 0.000001)))
                            return TraceFallback($"curved edge extent outside source source={toRound.GetExtent(0.0).ToString()} result={newShell.GetExtent(0.0).ToString()}");
                    }
                    if (!(edge.Curve3D is Line))
                    {
                        // A curved edge must remove at least this much material. For example, with
                        // an original volume of 1000 and a radius of 2, the floor is max(1e-5,
                        // max(2e-6, eps*1e5)).
                        var minimumRemovedVolume = System.Math.Max(
                            originalVolume * 0.00000001,
                            System.Math.Max(radius * 0.000001, Precision.eps * 100000.0));
                        // Example: with an original volume of 1000 and a floor of 1e-5, a result
                        // of 999.999995 is not at least 1e-5 smaller, so it is rejected.
                        if (resultVolume >= originalVolume - minimumRemovedVolume)
                            return TraceFallback($"curved edge did not remove material original={originalVolume.ToString("G17")} result={resultVolume.ToString("G17")}");
                    }
                    // The result must lie between half the original volume and 0.1% above it. For
                    // example, with an original volume of 1000, a result above 1001 or below 500
                    // is rejected.
                    if (resultVolume > originalVolume * 1.001 || resultVolume < originalVolume * 0.5)
                        return TraceFallback($"volume guard original={originalVolume.ToString("G17")} result={resultVolume.ToString("G17")}");
                }

                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} succeeded faces={newShell.Faces.Length} sections={allSections.Count} volume={resultVolume.ToString("G17")}");
                // Success requires, in order, a closed shell, a consistent or rebuilt shell,
                // face-local validation, strict validation and, when volumes were computed, the
                // extent and volume guards for curved edges plus the overall volume bounds.
                return newShell;

                // The closures of the end-face builders over this method's locals (the section
                // finders called before localPrecision is set read no precision).
                PlaneLinearExtendedScope ExtendedScope() => new PlaneLinearExtendedScope
                {
                    traceLocal = traceLocal, planePlaneSupportPair = planePlaneSupportPair, toRound = toRound,
                    radius = radius, edge = edge, commonFace = commonFace, otherFace = otherFace
                };
                // A new endpoint scope is built on every call, so it sees the current values of
                // fullFillet, the end faces and the other captured locals. The precision argument
                // lets the section finders use Precision.eps and the later helpers use
                // localPrecision.
                FilletEndpointScope EndpointScope(double precision) => new FilletEndpointScope
                {
                    extendedScope = ExtendedScope(), selectedCurve = selectedCurve, edgeSections = edgeSections, exactSweptFillet = exactSweptFillet,
                    fullFillet = fullFillet, endFace0 = endFace0, endFace1 = endFace1, localPrecision = precision
                };

                // The planar face through the edge's end point that the edge pierces most steeply.
                Face FindEndFaceForFaceFillet(GeoPoint corner) => ExtendedScope().FindEndPlaneFace(corner);

                // Where the extended fillet crosses the end face: the contacts on both supports,
                // the section between them and its pcurve on the fillet.
                bool TryGetFaceFilletBoundarySection(Face endFace, GeoPoint corner, out GeoPoint common, out GeoPoint other, out ICurve section, out ICurve2D sectionOnFillet)
                    => EndpointScope(Precision.eps).fxj(endFace, corner, out common, out other, out section, out sectionOnFillet);

                // Along a straight edge the fillet is the same at both ends, so one end's section
                // moved along the edge may stand in for the other.
                bool PreferOtherSupportForEndSections() => EndpointScope(Precision.eps).IsSelectedCurveStraight();

                // The section found at the other end, moved along the edge onto this end face.
                bool TryGetCommonEndFaceFilletBoundarySection(Face targetEndFace, GeoVector translation, GeoPoint sourceCommon, GeoPoint sourceOther, ICurve sourceSection,
                    out GeoPoint common, out GeoPoint other, out ICurve section, out ICurve2D sectionOnFillet)
                    => EndpointScope(Precision.eps).fxo(targetEndFace, translation, sourceCommon, sourceOther, sourceSection, out common, out other, out section, out sectionOnFillet);

                // Distance of the fillet's u-boundary (at mid length) from the common face.
                double GetIntersectionParameterForIxviTo(double u) => EndpointScope(Precision.eps).fxp(u);

                // The fillet's contact curve on a support face, from the start end face to the end one.
                ICurve2D MakeFaceReplacementCurve2DForChamferRoundForIxviTo(Face face, Func<IxviToAdaptiveFilletSection, GeoPoint> tangentOf, GeoPoint start, GeoPoint end, string label)
                    => EndpointScope(localPrecision).fxq(face, tangentOf, start, end, label);

                // A support face's contact curve as a pcurve on the fillet, ends at the given uv points.
                ICurve2D ProjectFaceChamferTransitionCurveToFillet(ICurve boundary3D, GeoPoint start, GeoPoint end, GeoPoint2D startUv, GeoPoint2D endUv, string label)
                    => EndpointScope(localPrecision).fxs(boundary3D, start, end, startUv, endUv, label);

                // The edge between the support face and the end face through the corner and the
                // contact point (null when there is none).
                Edge MakeAdaptiveCutCurveReplacementForFace(Face supportFace, Face endFace, GeoPoint corner, GeoPoint tangentPoint)
                    => ExtendedScope().FindSupportBoundaryEdge(supportFace, endFace, corner, tangentPoint);

                // The end face with both boundary edges trimmed back to the contacts and the
                // section put in between.
                Face CreateAssociatedEndFaceBySplittingForIxviTo(Face endFace, Edge commonBoundary, Edge otherBoundary, GeoPoint corner, GeoPoint common, GeoPoint other, ICurve section, string label)
                    => EndpointScope(localPrecision).RebuildEndpointFaceWithSection(endFace, commonBoundary, otherBoundary, corner, common, other, section, label);

                // The rebuilt start face extruded to the other end face: the whole result when
                // the solid is a straight prism along the edge.
                Shell TryCreateAssociatedEndFacesAcrossFaceCrossingsForIxviTo(Face baseEndpoint, Face oppositeEndpoint, GeoVector extrusion, string label)
                    => EndpointScope(localPrecision).MakeEndpointPrism(baseEndpoint, oppositeEndpoint, extrusion, label);
            }
            catch (Exception ex)
            {
                // The full exception text is written only when tracing is on.
                if (traceLocal)
                    System.Console.Error.WriteLine($"{traceLocalPrefix} exception: {ex.ToString()}");
                // Any unexpected exception returns null directly instead of going through
                // TraceFallback.
                return null;
            }
        }

    }
}
