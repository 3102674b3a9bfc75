/*
 * Builds flat rim faces that close the band between an outer and an inner boundary of open edges
 * on a thickened shell. The axial entry splits the edges into groups lying in planes normal to an
 * axis, and hands each group to the general planar builder. That builder fits one plane through
 * points from both boundaries, then tries an attached face, then curve-built faces in several loop
 * orientations. The outer-plane entry fits its plane from the outer edges only, first inserts
 * section edges where inner edges leave that plane, then works through a longer chain of
 * fallbacks. Failure is reported as null, false or zero, and several geometry samplers turn
 * exceptions into such values.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System;
using System.Runtime.Serialization;
using RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Returns rim faces for every planar group, or null if any group fails. Each pass builds a
        /// plane through the start point of one remaining outer edge, with the axis as normal. It
        /// takes every remaining outer and inner edge whose curve lies in that plane as one loop
        /// pair, then removes them from the pools. For example, with axis Z and outer edges at z=0
        /// and z=10, the first pass takes one level and the second pass takes the other. An inner
        /// edge in neither plane makes the whole call return null.
        /// </summary>
        private static System.Collections.Generic.List<Face> MakeAxialPlanarThickRimFaces(Edge[] outer, Edge[] inner, GeoVector axis)
        {
            HashSet<Edge> remainingOuter = new HashSet<Edge>(outer);
            HashSet<Edge> remainingInner = new HashSet<Edge>(inner);
            List<(Edge[] Outer, Edge[] Inner)> loops = new List<(Edge[] Outer, Edge[] Inner)>();
            while (remainingOuter.Count > 0)
            {
                // HashSet enumeration order is unspecified, so any remaining edge may seed the
                // plane. This is harmless because the whole coplanar group is removed together.
                Plane plane = new Plane(remainingOuter.First().Curve3D.StartPoint, axis);
                Edge[] outerLoop = remainingOuter.Where(e => e.Curve3D.IsInPlane(plane)).ToArray();
                Edge[] innerLoop = remainingInner.Where(e => e.Curve3D.IsInPlane(plane)).ToArray();
                // A plane that holds outer edges but no inner edges, or the reverse, cannot form a
                // rim, so the whole result is abandoned.
                if (outerLoop.Length == 0 || innerLoop.Length == 0) return null;
                foreach (Edge edge in outerLoop.Concat(innerLoop))
                {
                    // Nine samples at parameters 0, 0.125 … 1 must each lie within an absolute
                    // 1e-6 of the plane. This is a stricter second check after IsInPlane and does
                    // not scale with model size.
                    for (int i = 0; i <= 8; i++)
                    {
                        if (System.Math.Abs(plane.Distance(edge.Curve3D.PointAt(i / 8.0))) > 1e-6)
                            return null;
                    }
                }
                loops.Add((outerLoop, innerLoop));
                // Removing the selected edges makes progress on each pass: outerLoop is known to
                // be non-empty here, so the outer pool shrinks and the while loop ends.
                remainingOuter.ExceptWith(outerLoop);
                remainingInner.ExceptWith(innerLoop);
            }
            // Inner edges left over lie in no plane that holds outer edges, so no loop pair can
            // close them.
            if (remainingInner.Count != 0) return null;
            System.Collections.Generic.List<Face> thickRim = new System.Collections.Generic.List<Face>();
            foreach ((Edge[] outerLoop, Edge[] innerLoop) in loops)
            {
                System.Collections.Generic.List<Face> loopRim = MakePlanarThickRimFaces(outerLoop, innerLoop);
                // All or nothing: one loop that yields no faces discards the faces already built
                // for the other loops.
                if (loopRim == null || loopRim.Count == 0) return null;
                thickRim.AddRange(loopRim);
            }
            return thickRim;
        }

        /// <summary>
        /// Returns null on null or empty input, on too few plane points, or when the fitted plane
        /// is degenerate, invalid, or too far from the points. Plane points come from both
        /// boundaries, so both must be coplanar within tolerance. The tolerance scales with the
        /// bounding cube: rimPrecision is max(Precision.eps, size·1e-6). For a 200-unit cube that
        /// gives 2e-4, and the allowed deviation is ten times that, 2e-3. The face strategies then
        /// run in order, and the first non-null result wins.
        /// </summary>
        private static System.Collections.Generic.List<Face> MakePlanarThickRimFaces(Edge[] outerOpenEdges, Edge[] innerOpenEdges)
        {
            if (outerOpenEdges == null || innerOpenEdges == null) return null;
            if (outerOpenEdges.Length == 0 || innerOpenEdges.Length == 0) return null;
            System.Collections.Generic.List<GeoPoint> planePoints = new System.Collections.Generic.List<GeoPoint>();
            AddEdgePlanePoints(outerOpenEdges, planePoints);
            AddEdgePlanePoints(innerOpenEdges, planePoints);
            if (planePoints.Count < 3) return null;
            bool degenerate;
            double planarDeviation;
            Plane rimPlane = Plane.FromPoints(planePoints.ToArray(), out planarDeviation, out degenerate);
            BoundingCube cube = BoundingCube.EmptyBoundingCube;
            for (int i = 0; i < planePoints.Count; i++) cube.MinMax(planePoints[i]);
            double rimPrecision = System.Math.Max(Precision.eps, cube.Size * 1e-6);
            if (degenerate || planarDeviation > rimPrecision * 10.0 || !rimPlane.IsValid())
                return null;
            // OrderOpenEdgeCurves returns null when a boundary cannot be ordered into a curve
            // sequence. That case is handed to the multi-loop attached builder, and null is
            // returned if that builder also fails.
            ICurve[] outerCurves = OrderOpenEdgeCurves(outerOpenEdges, rimPrecision);
            ICurve[] innerCurves = OrderOpenEdgeCurves(innerOpenEdges, rimPrecision);
            if (outerCurves == null || innerCurves == null)
            {
                System.Collections.Generic.List<Face> attachedLoops = TryMakeAttachedPlanarRimFacesForMultipleLoops(rimPlane, outerOpenEdges, innerOpenEdges, rimPrecision);
                if (attachedLoops != null)
                {
                    TraceThick("MakeThick rim planar attached loops=" + attachedLoops.Count.ToString());
                    return attachedLoops;
                }
                return null;
            }
            // An attached face built directly from the edges is tried before any curve-built
            // faces.
            Face attachedFace = TryMakeAttachedPlanarRimFace(rimPlane, outerOpenEdges, innerOpenEdges, rimPrecision);
            if (attachedFace != null)
            {
                TraceThick("MakeThick rim planar attached outer=" + outerOpenEdges.Length.ToString() + " inner=" + innerOpenEdges.Length.ToString());
                return new System.Collections.Generic.List<Face>() { attachedFace };
            }
            // The curve-built faces are tried in three orientations: both loops as ordered, inner
            // reversed, then both reversed. Outer reversed with the inner loop as ordered is never
            // tried.
            System.Collections.Generic.List<Face> rimFaces = MakePlanarRimFacesFromCurves(rimPlane, outerCurves, innerCurves, rimPrecision);
            if (rimFaces != null) return rimFaces;
            // The reversal works in place on the arrays from OrderOpenEdgeCurves, reversing both
            // the element order and each curve. The inner loop therefore stays reversed for the
            // third attempt.
            System.Array.Reverse(innerCurves);
            for (int i = 0; i < innerCurves.Length; i++) innerCurves[i].Reverse();
            rimFaces = MakePlanarRimFacesFromCurves(rimPlane, outerCurves, innerCurves, rimPrecision);
            if (rimFaces != null) return rimFaces;
            System.Array.Reverse(outerCurves);
            for (int i = 0; i < outerCurves.Length; i++) outerCurves[i].Reverse();
            rimFaces = MakePlanarRimFacesFromCurves(rimPlane, outerCurves, innerCurves, rimPrecision);
            return rimFaces;
        }

        /// <summary>
        /// Creates planar rims on the face's outer plane. This path is used when the
        /// thickened shell adopts those rim faces, so the inner boundary is made by
        /// release-plane sections instead of stitched post-solid faces.
        /// </summary>
        private static System.Collections.Generic.List<Face> MakePlanarThickRimFacesOnOuterPlane(Edge[] outerOpenEdges, Edge[] innerOpenEdges, double wallThickness)
        {
            // Unlike MakePlanarThickRimFaces, this path needs at least three edges on each
            // boundary, not just one.
            if (outerOpenEdges == null || innerOpenEdges == null)
                return null;
            if (outerOpenEdges.Length < 3 || innerOpenEdges.Length < 3)
                return null;
            System.Collections.Generic.List<GeoPoint> planePoints = new System.Collections.Generic.List<GeoPoint>();
            // Only outer edges feed the plane fit. Inner edges may leave the plane; the
            // release-plane sections below are meant to bring them back onto it.
            AddEdgePlanePoints(outerOpenEdges, planePoints);
            if (planePoints.Count < 3)
                return null;
            bool degenerate;
            double planarDeviation;
            Plane rimPlane = Plane.FromPoints(planePoints.ToArray(), out planarDeviation, out degenerate);
            BoundingCube cube = BoundingCube.EmptyBoundingCube;
            for (int i = 0; i < planePoints.Count; i++) cube.MinMax(planePoints[i]);
            double rimPrecision = System.Math.Max(Precision.eps, cube.Size * 1e-6);
            if (degenerate || planarDeviation > rimPrecision * 10.0 || !rimPlane.IsValid())
                return null;
            // The plane here has the same scaled tolerance as in the general builder. A count of
            // zero means no section was adopted, and the inner edges are then used as passed in.
            int insertedReleaseSections = TryInsertReleasePlaneSectionsOnInnerOpenEdges(rimPlane, outerOpenEdges, innerOpenEdges, wallThickness, rimPrecision);
            if (insertedReleaseSections > 0)
            {
                // Because sections were adopted, the inner edge set is read again from the owning
                // shell's current OpenEdges, so later steps see the edges as they stand after
                // insertion. The passed array is kept if no owner or list is found.
                Shell sectionInnerShell = GetOpenEdgesOwnerShell(innerOpenEdges);
                if (sectionInnerShell?.OpenEdges != null)
                    innerOpenEdges = sectionInnerShell.OpenEdges;
                TraceThick("MakeThick rim outer-plane inserted release-plane sections=" + insertedReleaseSections.ToString() + " innerOpen=" + (innerOpenEdges != null ? innerOpenEdges.Length : 0).ToString());
            }
            System.Collections.Generic.List<Edge> innerPlanarEdges = new System.Collections.Generic.List<Edge>();
            // An inner edge counts as planar only if its start, midpoint and end all lie within
            // 20·rimPrecision of the plane. Null edges or curves are skipped rather than rejected.
            for (int i = 0; i < innerOpenEdges.Length; i++)
            {
                Edge edge = innerOpenEdges[i];
                if (edge?.Curve3D == null)
                    continue;
                if (System.Math.Abs(rimPlane.Distance(edge.Curve3D.StartPoint)) > rimPrecision * 20.0)
                    continue;
                if (System.Math.Abs(rimPlane.Distance(edge.Curve3D.PointAt(0.5))) > rimPrecision * 20.0)
                    continue;
                if (System.Math.Abs(rimPlane.Distance(edge.Curve3D.EndPoint)) > rimPrecision * 20.0)
                    continue;
                innerPlanarEdges.Add(edge);
            }
            // At least three inner edges must lie in the rim plane. If all inner edges lie in the
            // plane and no release-plane section was inserted, this outer-plane path does not
            // apply and null is returned.
            if (innerPlanarEdges.Count < 3 || (insertedReleaseSections == 0 && innerPlanarEdges.Count == innerOpenEdges.Length))
                return null;
            ICurve[] outerCurves = OrderOpenEdgeCurves(outerOpenEdges, rimPrecision);
            ICurve[] innerCurves = OrderOpenEdgeCurves(innerPlanarEdges.ToArray(), rimPrecision);
            // Ordering failures are only traced here and do not return. Control falls through to
            // the offset and attached fallbacks, which do not depend on ordered curves.
            if (outerCurves == null)
                TraceThick("MakeThick rim outer-plane outer curve loop ordering failed edges=" + outerOpenEdges.Length.ToString() +
                    " precision=" + rimPrecision.ToString("R") + " gaps=" + TraceOpenEdgeLoopGaps(outerOpenEdges));
            if (innerCurves == null)
            {
                TraceThick("MakeThick rim outer-plane inner curve loop ordering failed edges=" + innerPlanarEdges.Count.ToString() +
                    " precision=" + rimPrecision.ToString("R") + " gaps=" + TraceOpenEdgeLoopGaps(innerPlanarEdges.ToArray()));
                TraceOpenEdgeCoordinates("MakeThick rim outer-plane inner", innerPlanarEdges.ToArray(), rimPlane);
                TracePlanarRimPlaneIntersectionCandidates("MakeThick rim outer-plane section-inner", innerOpenEdges, rimPlane, rimPrecision);
                TracePlanarRimShellPlaneEdges("MakeThick rim outer-plane shell-plane-inner", innerOpenEdges, rimPlane, rimPrecision);
            }
            if (outerCurves != null && innerCurves != null)
            {
                // With both loops ordered, the strategies run in a fixed order: matched edge
                // pairs, then a single face in three orientations, then curve-built faces in the
                // same three orientations. The first non-null result is returned, and its trace
                // message names the branch that succeeded.
                System.Collections.Generic.List<Face> matchedRimFaces = TryMakeMatchedPlanarRimFaces(rimPlane, outerOpenEdges, innerPlanarEdges.ToArray(), rimPrecision);
                if (matchedRimFaces != null)
                {
                    TraceThick("MakeThick rim outer-plane matched-edge faces=" + matchedRimFaces.Count.ToString() +
                        " innerEdges=" + innerPlanarEdges.Count.ToString());
                    return matchedRimFaces;
                }

                System.Collections.Generic.List<Face> singleLoopFaces = MakePlanarRimSingleFaceFromCurves(rimPlane, outerCurves, innerCurves);
                if (singleLoopFaces != null)
                {
                    TraceThick("MakeThick rim outer-plane single-curve innerEdges=" + innerPlanarEdges.Count.ToString());
                    return singleLoopFaces;
                }
                // reversedInner is built once and reused both for the reversed-inner attempts and,
                // paired with reversedOuter, for the reversed-both attempts.
                ICurve[] reversedInner = ReverseCurveLoop(innerCurves);
                singleLoopFaces = MakePlanarRimSingleFaceFromCurves(rimPlane, outerCurves, reversedInner);
                if (singleLoopFaces != null)
                {
                    TraceThick("MakeThick rim outer-plane single-curve reversed-inner innerEdges=" + innerPlanarEdges.Count.ToString());
                    return singleLoopFaces;
                }
                ICurve[] reversedOuter = ReverseCurveLoop(outerCurves);
                singleLoopFaces = MakePlanarRimSingleFaceFromCurves(rimPlane, reversedOuter, reversedInner);
                if (singleLoopFaces != null)
                {
                    TraceThick("MakeThick rim outer-plane single-curve reversed-both innerEdges=" + innerPlanarEdges.Count.ToString());
                    return singleLoopFaces;
                }

                System.Collections.Generic.List<Face> rimFaces = MakePlanarRimFacesFromCurves(rimPlane, outerCurves, innerCurves, rimPrecision);
                if (rimFaces != null)
                {
                    TraceThick("MakeThick rim outer-plane curve-built innerEdges=" + innerPlanarEdges.Count.ToString());
                    return rimFaces;
                }
                rimFaces = MakePlanarRimFacesFromCurves(rimPlane, outerCurves, reversedInner, rimPrecision);
                if (rimFaces != null)
                {
                    TraceThick("MakeThick rim outer-plane curve-built reversed-inner innerEdges=" + innerPlanarEdges.Count.ToString());
                    return rimFaces;
                }
                rimFaces = MakePlanarRimFacesFromCurves(rimPlane, reversedOuter, reversedInner, rimPrecision);
                if (rimFaces != null)
                {
                    TraceThick("MakeThick rim outer-plane curve-built reversed-both innerEdges=" + innerPlanarEdges.Count.ToString());
                    return rimFaces;
                }
            }
            // The offset fallback is gated by UsePlanarOffsetRimFallback. It uses only the outer
            // edges and the wall thickness, so it can succeed even when the inner curves could not
            // be ordered.
            if (UsePlanarOffsetRimFallback())
            {
                System.Collections.Generic.List<Face> offsetFallbackFaces = TryMakePlanarRimFaceFromOuterOffset(rimPlane, outerOpenEdges, wallThickness, rimPrecision);
                if (offsetFallbackFaces != null)
                {
                    TraceThick("MakeThick rim outer-plane offset-inner face count=" + offsetFallbackFaces.Count.ToString());
                    return offsetFallbackFaces;
                }
            }
            // The last attempt uses only the inner edges that passed the planarity filter, not the
            // full inner set.
            Face attachedFallbackFace = TryMakeAttachedPlanarRimFace(rimPlane, outerOpenEdges, innerPlanarEdges.ToArray(), rimPrecision);
            if (attachedFallbackFace != null)
            {
                TraceThick("MakeThick rim outer-plane attached innerEdges=" + innerPlanarEdges.Count.ToString());
                return new System.Collections.Generic.List<Face>() { attachedFallbackFace };
            }
            // Before failing, the loop gaps of both boundaries are traced to show where ordering
            // broke.
            TraceThick("MakeThick rim outer-plane attached failed inner=" + innerPlanarEdges.Count.ToString() +
                " outerLoopGaps=" + TraceOpenEdgeLoopGaps(outerOpenEdges) +
                " innerLoopGaps=" + TraceOpenEdgeLoopGaps(innerPlanarEdges.ToArray()));
            return null;
        }

        /// <summary>
        /// Returns how many inner edges received an adopted section edge. It returns 0 at once when
        /// the input is empty or no release support face can be made. Each off-plane inner edge
        /// goes through these steps: pick a guide face, get its pcurve, optionally rebuild the
        /// guide from that pcurve, project the guide onto the plane, and cut a guided section
        /// between the guide face and the release face. When the guided cut or candidate selection
        /// fails, an endpoint-to-endpoint section is tried instead. A failed adoption after a good
        /// selection gets no fallback.
        /// </summary>
        private static int TryInsertReleasePlaneSectionsOnInnerOpenEdges(Plane plane, Edge[] outerOpenEdges, Edge[] innerOpenEdges, double wallThickness, double precision)
        {
            if (outerOpenEdges == null || innerOpenEdges == null || innerOpenEdges.Length == 0)
                return 0;
            TraceThickStage("TryInsertReleasePlaneSections start outer=" + outerOpenEdges.Length.ToString() + " inner=" + innerOpenEdges.Length.ToString());
            TraceThickStage("TryInsertReleasePlaneSections support face start");
            Face releasePlaneFace = MakeReleaseSupportPlaneFace(plane, outerOpenEdges, innerOpenEdges, wallThickness, precision);
            TraceThickStage("TryInsertReleasePlaneSections support face done=" + (releasePlaneFace == null ? "null" : releasePlaneFace.Surface.GetType().Name));
            if (releasePlaneFace == null)
                return 0;
            // Example: precision 2e-4 gives a tolerance of max(4e-3, 100·eps). The same value
            // later rejects projected guides that are too short.
            double edgePlaneTolerance = System.Math.Max(precision * 20.0, Precision.eps * 100.0);
            int inserted = 0;
            for (int i = 0; i < innerOpenEdges.Length; i++)
            {
                Edge innerEdge = innerOpenEdges[i];
                if (innerEdge?.Curve3D == null)
                    continue;
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] start curve=" + innerEdge.Curve3D.GetType().Name);
                // Edges already on the plane need no section, so they are skipped and not counted.
                if (EdgeCurveIsOnPlane(innerEdge, plane, edgePlaneTolerance))
                    continue;
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] select face start");
                string faceChoice;
                Face guideFace = SelectBestOpenEdgeFace(innerEdge, precision, out faceChoice);
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] select face done=" + (guideFace?.Surface?.GetType().Name ?? "null"));
                TraceThick("MakeThick rim outer-plane off-plane edge[" + i.ToString() +
                    "] face=" + (guideFace?.Surface?.GetType().Name ?? "null") +
                    " curve=" + innerEdge.Curve3D.GetType().Name +
                    " faceChoice=" + faceChoice +
                    " start=" + FormatTracePoint(innerEdge.Curve3D.StartPoint) +
                    " mid=" + FormatTracePoint(innerEdge.Curve3D.PointAt(0.5)) +
                    " end=" + FormatTracePoint(innerEdge.Curve3D.EndPoint));
                // A guide face without a surface cannot carry a pcurve, so the edge is skipped
                // without trying the endpoint fallback.
                if (guideFace?.Surface == null)
                {
                    TraceThick("MakeThick rim outer-plane off-plane edge[" + i.ToString() + "] skipped: missing face");
                    continue;
                }
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] guide pcurve start");
                RalveLin.Curve2D.ICurve2D guidePCurve = innerEdge.Curve2D(guideFace);
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] guide pcurve done=" + (guidePCurve?.GetType().Name ?? "null"));
                if (guidePCurve == null)
                {
                    TraceThick("MakeThick rim outer-plane off-plane edge[" + i.ToString() + "] skipped: missing pcurve");
                    continue;
                }
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] guide gap start");
                double guidePCurveGap = MeasureFaceCurveGap(guideFace, innerEdge.Curve3D, guidePCurve);
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] guide gap done=" + guidePCurveGap.ToString("R"));
                TraceThick("MakeThick rim outer-plane off-plane edge[" + i.ToString() +
                    "] guide pcurve gap=" + guidePCurveGap.ToString("R") +
                    " pcurve=" + guidePCurve.GetType().Name);
                // This tolerance only decides whether extra trace output is written. It does not
                // change which guide is used.
                double guidePCurveTolerance = System.Math.Max(precision * 100.0, Precision.eps * 1000.0);
                if (guidePCurveGap > guidePCurveTolerance)
                    TraceFacePCurveSamples("MakeThick rim outer-plane off-plane edge[" + i.ToString() + "] guide", guideFace, guidePCurve);
                ICurve guideCurve = innerEdge.Curve3D;
                ICurve rebuiltGuide;
                double rebuiltGap;
                string rebuildReason;
                // When the pcurve-derived surface curve matches the pcurve within tolerance, it
                // replaces the edge's own 3D curve as the guide. Otherwise the original Curve3D
                // stays the guide.
                if (TryBuildFaceOwnedGuideCurve(guideFace, guidePCurve, precision, out rebuiltGuide, out rebuiltGap, out rebuildReason))
                {
                    guideCurve = rebuiltGuide;
                    TraceThick("MakeThick rim outer-plane off-plane edge[" + i.ToString() + "] using face-owned guide from pcurve" +
                        " oldGap=" + guidePCurveGap.ToString("R") +
                        " faceOwnedGap=" + rebuiltGap.ToString("R") +
                        " curve=" + guideCurve.GetType().Name);
                }
                else
                {
                    if (guidePCurveGap > guidePCurveTolerance)
                        TraceThick("MakeThick rim outer-plane off-plane edge[" + i.ToString() + "] could not build face-owned guide from pcurve: " + rebuildReason);
                }
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] plane guide start");
                // The guide is projected onto the rim plane to serve as the release-side guide. An
                // edge running nearly along the plane normal projects to almost a point and is
                // rejected by the length test.
                ICurve planeProjectedGuide = MakePlaneProjectedGuide(plane, guideCurve);
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] plane guide done=" + (planeProjectedGuide?.GetType().Name ?? "null"));
                if (planeProjectedGuide == null || planeProjectedGuide.Length <= edgePlaneTolerance)
                {
                    TraceThick("MakeThick rim outer-plane off-plane edge[" + i.ToString() + "] skipped: degenerate plane guide");
                    continue;
                }
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] plane pcurve start");
                RalveLin.Curve2D.ICurve2D planeProjectedGuidePCurve =
                    releasePlaneFace.Surface.GetProjectedCurve(planeProjectedGuide, 0.0);
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] plane pcurve done=" + (planeProjectedGuidePCurve?.GetType().Name ?? "null"));
                if (planeProjectedGuidePCurve == null)
                {
                    TraceThick("MakeThick rim outer-plane off-plane edge[" + i.ToString() + "] skipped: missing plane pcurve");
                    continue;
                }
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] guided section start");
                System.Collections.Generic.List<BRepSectionEdgeCandidate> sectionCandidates;
                string guidedSectionReason;
                // The guided section receives both 3D guides and both pcurves, so each face has a
                // guide in its own parameter space.
                if (!BRepSectionPaveBuilder.TryCreateGuidedSectionEdges(
                        guideFace,
                        releasePlaneFace,
                        precision,
                        guideCurve,
                        planeProjectedGuide,
                        guidePCurve,
                        planeProjectedGuidePCurve,
                        TraceThick,
                        out sectionCandidates,
                        out guidedSectionReason))
                {
                    TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] guided section failed");
                    TraceThick("MakeThick rim outer-plane guided release section failed edge[" + i.ToString() + "]: " + guidedSectionReason);
                    // The endpoint fallback may still succeed, in which case it counts as an
                    // insertion just like a guided section.
                    if (TryBuildAndAdoptReleaseEndpointSection(guideFace, releasePlaneFace, plane, innerOpenEdges, innerEdge, wallThickness, precision))
                    {
                        inserted++;
                    }
                    continue;
                }
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] guided section done candidates=" + (sectionCandidates?.Count ?? 0).ToString());

                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] select candidate start");
                BRepSectionEdgeCandidate selectedCandidate;
                Edge selectedSectionEdge;
                double selectedSectionScore;
                // Candidates are judged against the full inner open-edge set, so the chosen
                // section must fit the existing loop rather than just lie on both faces.
                if (!TrySelectReleasePlaneSectionCandidate(sectionCandidates, guideFace, plane, innerOpenEdges, precision, out selectedCandidate, out selectedSectionEdge, out selectedSectionScore))
                {
                    TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] select candidate failed");
                    TraceThick("MakeThick rim outer-plane guided release section rejected edge[" + i.ToString() + "]: no loop-compatible section");
                    if (TryBuildAndAdoptReleaseEndpointSection(guideFace, releasePlaneFace, plane, innerOpenEdges, innerEdge, wallThickness, precision))
                    {
                        inserted++;
                    }
                    continue;
                }
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] select candidate done");
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] adopt start");
                // After adoption fails, the edge is left as it was and no endpoint fallback is
                // tried.
                if (!TryAdoptReleasePlaneSectionEdge(guideFace, innerEdge, selectedCandidate, precision))
                {
                    TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] adopt failed");
                    TraceThick("MakeThick rim outer-plane guided release section adoption failed edge[" + i.ToString() + "]");
                    continue;
                }
                inserted++;
                TraceThickStage("TryInsertReleasePlaneSections edge[" + i.ToString() + "] adopt done");
                TraceThick("MakeThick rim outer-plane guided release section adopted edge[" + i.ToString() + "] score=" + selectedSectionScore.ToString("R") +
                    " curve=" + (selectedSectionEdge.Curve3D?.GetType().Name ?? "null"));
            }
            TraceThickStage("TryInsertReleasePlaneSections done inserted=" + inserted.ToString());
            return inserted;
        }

        /// <summary>
        /// Evaluates the face surface at the pcurve's start, midpoint and end for tracing.
        /// Exceptions are swallowed, so a bad pcurve never stops the caller.
        /// </summary>
        private static void TraceFacePCurveSamples(string prefix, Face face, RalveLin.Curve2D.ICurve2D pcurve)
        {
            if (face?.Surface == null || pcurve == null)
                return;
            try
            {
                GeoPoint s0 = face.Surface.PointAt(pcurve.StartPoint);
                GeoPoint s1 = face.Surface.PointAt(pcurve.PointAt(0.5));
                GeoPoint s2 = face.Surface.PointAt(pcurve.EndPoint);
                TraceThick(prefix + " pcurveSurface start=" + FormatTracePoint(s0) +
                    " mid=" + FormatTracePoint(s1) +
                    " end=" + FormatTracePoint(s2));
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns the face whose pcurve best matches the edge's 3D curve. The secondary face is
        /// evaluated only if it is a different object from the primary. If neither face yields a
        /// finite gap, the primary, or else the secondary, is returned anyway. The result may
        /// therefore have no usable pcurve, and the caller checks for that. trace lists each face's
        /// surface type, pcurve type and gap.
        /// </summary>
        private static Face SelectBestOpenEdgeFace(Edge edge, double precision, out string trace)
        {
            trace = "none";
            if (edge?.Curve3D == null)
                return null;

            Face best = null;
            double bestGap = double.PositiveInfinity;
            string bestName = null;
            System.Collections.Generic.List<string> parts = new System.Collections.Generic.List<string>();

            EvaluateOpenEdgeFace(edge, edge.PrimaryFace, "primary", precision, ref best, ref bestGap, ref bestName, parts);
            if (!ReferenceEquals(edge.SecondaryFace, edge.PrimaryFace))
                EvaluateOpenEdgeFace(edge, edge.SecondaryFace, "secondary", precision, ref best, ref bestGap, ref bestName, parts);

            if (parts.Count > 0)
                trace = string.Join(";", parts.ToArray()) + ";best=" + (bestName ?? "null");
            // best stays null when no face produced a pcurve with a finite gap.
            return best ?? edge.PrimaryFace ?? edge.SecondaryFace;
        }

        /// <summary>
        /// Appends one trace part for the face and updates the best face by reference. Exceptions
        /// from pcurve creation or gap measuring leave the gap infinite. An infinite gap never
        /// beats any bestGap, because infinity plus the margin is not less than infinity.
        /// </summary>
        private static void EvaluateOpenEdgeFace(Edge edge, Face face, string name, double precision, ref Face bestFace, ref double bestGap, ref string bestName, System.Collections.Generic.List<string> parts)
        {
            if (face?.Surface == null)
            {
                parts?.Add(name + "=null");
                return;
            }
            RalveLin.Curve2D.ICurve2D pcurve = null;
            double gap = double.PositiveInfinity;
            try
            {
                pcurve = edge.Curve2D(face);
                gap = MeasureFaceCurveGap(face, edge.Curve3D, pcurve);
            }
            catch
            {
            }
            parts?.Add(name + "=" + face.Surface.GetType().Name + " pcurve=" + (pcurve?.GetType().Name ?? "null") + " gap=" + gap.ToString("R"));
            // A face must beat the current best by more than max(10·precision, 1e-7), so the
            // primary face wins near ties. Example: precision 1e-5 gives a margin of 1e-4. A
            // primary gap of 3e-3 loses to a secondary gap of 1e-3, but not to one of 2.95e-3.
            if (pcurve != null && gap + System.Math.Max(precision * 10.0, 1e-7) < bestGap)
            {
                bestGap = gap;
                bestFace = face;
                bestName = name;
            }
        }

        /// <summary>
        /// Fallback used when guided sectioning fails. It snaps the old edge's ends to the nearest
        /// planar inner endpoints, builds a section edge between those two points on the inner and
        /// release faces, and passes it to TryAdoptReleasePlaneSectionEdge with the old edge. Any
        /// failing step returns false; the build and adoption failures are traced.
        /// </summary>
        private static bool TryBuildAndAdoptReleaseEndpointSection(
            Face innerFace,
            Face releaseFace,
            Plane plane,
            Edge[] innerOpenEdges,
            Edge oldOpenEdge,
            double wallThickness,
            double precision)
        {
            if (innerFace?.Surface == null || releaseFace?.Surface == null || oldOpenEdge?.Curve3D == null)
                return false;

            GeoPoint start;
            GeoPoint end;
            double score;
            if (!TryFindReleasePlaneEndpointPair(plane, innerOpenEdges, oldOpenEdge.Curve3D, wallThickness, precision, out start, out end, out score))
                return false;

            Edge fallbackEdge;
            string fallbackReason;
            if (!TryMakeReleaseEndpointSectionEdge(innerFace, releaseFace, start, end, precision, out fallbackEdge, out fallbackReason))
            {
                TraceThick("MakeThick rim outer-plane endpoint section failed: " + fallbackReason +
                    " start=" + FormatTracePoint(start) +
                    " end=" + FormatTracePoint(end));
                return false;
            }

            if (!TryAdoptReleasePlaneSectionEdge(innerFace, oldOpenEdge, fallbackEdge, precision))
            {
                TraceThick("MakeThick rim outer-plane endpoint section adoption failed score=" + score.ToString("R"));
                return false;
            }

            TraceThick("MakeThick rim outer-plane endpoint section adopted score=" + score.ToString("R") +
                " curve=" + (fallbackEdge.Curve3D?.GetType().Name ?? "null"));
            return true;
        }

        /// <summary>
        /// Moves the source curve's start and end along the unit plane normal by their plane
        /// distance, then finds the nearest planar inner endpoint to each. The search radius is
        /// max(2·|wallThickness|, max(1000·precision, 0.05)). Example: wall 1.5 and precision 1e-5
        /// give max(3, 0.05) = 3. The score is the sum of both snap distances.
        /// </summary>
        private static bool TryFindReleasePlaneEndpointPair(Plane plane, Edge[] innerOpenEdges, ICurve source, double wallThickness, double precision, out GeoPoint start, out GeoPoint end, out double score)
        {
            start = GeoPoint.Origin;
            end = GeoPoint.Origin;
            score = double.MaxValue;
            if (innerOpenEdges == null || source == null)
                return false;
            GeoVector normal = plane.Normal.Normalized;
            GeoPoint sourceStart = source.StartPoint - plane.Distance(source.StartPoint) * normal;
            GeoPoint sourceEnd = source.EndPoint - plane.Distance(source.EndPoint) * normal;
            double maxEndpointDistance = System.Math.Max(System.Math.Abs(wallThickness) * 2.0, System.Math.Max(precision * 1000.0, 0.05));
            double startDistance;
            if (!TryFindNearestPlanarOpenEndpoint(sourceStart, innerOpenEdges, plane, precision, maxEndpointDistance, out start, out startDistance))
                return false;
            double endDistance;
            if (!TryFindNearestPlanarOpenEndpoint(sourceEnd, innerOpenEdges, plane, precision, maxEndpointDistance, out end, out endDistance))
                return false;
            // Both ends snapping to the same point, within max(100·precision, 1e-5), would give a
            // zero-length section, so that pair is rejected.
            if ((start | end) <= System.Math.Max(precision * 100.0, 1e-5))
                return false;
            score = startDistance + endDistance;
            return true;
        }

        /// <summary>
        /// Scans only edges whose curves lie on the plane within max(50·precision, 1e-5), and
        /// compares both ends of each. With no such edge, distance stays at MaxValue and the result
        /// is false. edges must not be null, because only its elements are null-checked.
        /// </summary>
        private static bool TryFindNearestPlanarOpenEndpoint(GeoPoint target, Edge[] edges, Plane plane, double precision, double tolerance, out GeoPoint endpoint, out double distance)
        {
            endpoint = GeoPoint.Origin;
            distance = double.MaxValue;
            double planeTolerance = System.Math.Max(precision * 50.0, 1e-5);
            for (int i = 0; i < edges.Length; i++)
            {
                Edge edge = edges[i];
                if (edge?.Curve3D == null || !EdgeCurveIsOnPlane(edge, plane, planeTolerance))
                    continue;
                TryUsePlanarEndpoint(target, edge.Curve3D.StartPoint, ref endpoint, ref distance);
                TryUsePlanarEndpoint(target, edge.Curve3D.EndPoint, ref endpoint, ref distance);
            }
            return distance <= tolerance;
        }

        /// <summary>
        /// Strict less-than keeps the first of several equally near candidates.
        /// </summary>
        private static void TryUsePlanarEndpoint(GeoPoint target, GeoPoint candidate, ref GeoPoint endpoint, ref double distance)
        {
            double d = target | candidate;
            if (d < distance)
            {
                distance = d;
                endpoint = candidate;
            }
        }

        /// <summary>
        /// First tries the guided endpoint section. If that fails, it builds an interpolated curve
        /// between the two surfaces, bounded by each face's area extent. The curve is accepted only
        /// if its projected curves stay within max(100·precision, 1e-5) of it on both surfaces.
        /// Example: precision 1e-5 allows 1e-3. Any exception becomes a false result with the
        /// exception type and message as reason.
        /// </summary>
        private static bool TryMakeReleaseEndpointSectionEdge(Face innerFace, Face releaseFace, GeoPoint start, GeoPoint end, double precision, out Edge edge, out string reason)
        {
            edge = null;
            reason = null;
            try
            {
                if (TryMakeReleaseEndpointGuidedSectionEdge(innerFace, releaseFace, start, end, precision, out edge, out reason))
                    return true;

                // Each face's area extent bounds the interpolation in that surface's parameter
                // space.
                InterpolatedDualSurfaceCurve curve = new InterpolatedDualSurfaceCurve(innerFace.Surface, innerFace.Area.GetExtent(), releaseFace.Surface, releaseFace.Area.GetExtent(), start, end);
                RalveLin.Curve2D.ICurve2D innerPCurve = new InterpolatedDualSurfaceCurve.ProjectedCurve(curve, true);
                RalveLin.Curve2D.ICurve2D releasePCurve = new InterpolatedDualSurfaceCurve.ProjectedCurve(curve, false);
                double innerGap = MeasureFaceCurveGap(innerFace, curve, innerPCurve);
                double releaseGap = MeasureFaceCurveGap(releaseFace, curve, releasePCurve);
                double allowedGap = System.Math.Max(precision * 100.0, 1e-5);
                if (innerGap > allowedGap || releaseGap > allowedGap)
                {
                    reason = "gap inner=" + innerGap.ToString("R") + " release=" + releaseGap.ToString("R") + " tolerance=" + allowedGap.ToString("R");
                    return false;
                }
                // The new edge gets its own start and end vertices taken from the curve.
                edge = new Edge(null, curve);
                edge.SetVertices(new Vertex(curve.StartPoint), new Vertex(curve.EndPoint));
                bool innerPrimary = true;
                try
                {
                    GeoVector innerNormal = innerFace.Surface.GetNormal(innerPCurve.StartPoint);
                    GeoVector releaseNormal = releaseFace.Surface.GetNormal(releasePCurve.StartPoint);
                    // The cross product of the inner and release normals, dotted with the curve's
                    // start direction, decides which side the inner face takes. If the normals
                    // cannot be evaluated, innerPrimary stays true.
                    innerPrimary = (innerNormal ^ releaseNormal) * curve.StartDirection > 0.0;
                }
                catch
                {
                }
                // The two orientation flags are always opposite, so exactly one face uses the edge
                // forward.
                edge.SetPrimary(innerFace, innerPCurve, innerPrimary);
                edge.SetSecondary(releaseFace, releasePCurve, !innerPrimary);
                return true;
            }
            catch (System.Exception ex)
            {
                reason = ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Makes a straight guide in the inner face's parameter space, sampled at 33 points, plus a
        /// straight 3D line projected onto the release surface. Both are passed to the guided
        /// section builder, which uses the same line as both 3D guides. The candidate whose ends
        /// best match start and end in either direction is chosen, and only if its summed end error
        /// is at most 2·max(500·precision, 0.02). Example: precision 1e-5 gives a limit of 0.04.
        /// </summary>
        private static bool TryMakeReleaseEndpointGuidedSectionEdge(Face innerFace, Face releaseFace, GeoPoint start, GeoPoint end, double precision, out Edge edge, out string reason)
        {
            edge = null;
            reason = null;
            try
            {
                GeoPoint2D uvStart = innerFace.Surface.PositionOf(start);
                GeoPoint2D uvEnd = innerFace.Surface.PositionOf(end);
                const int sampleCount = 32;
                GeoPoint2D[] samples = new GeoPoint2D[sampleCount + 1];
                for (int i = 0; i <= sampleCount; i++)
                {
                    double k = i / (double)sampleCount;
                    // The interpolation is linear in (u,v), so on a curved surface the guide
                    // follows a surface path rather than the 3D chord.
                    samples[i] = uvStart + k * (uvEnd - uvStart);
                }
                RalveLin.Curve2D.Polyline2D innerUv = RalveLin.Curve2D.Polyline2D.MakePolyline2D(samples);
                if (innerUv == null)
                {
                    reason = "endpoint uv guide failed";
                    return false;
                }

                Line guide3D = Line.MakeLine(start, end);
                RalveLin.Curve2D.ICurve2D releaseUv = releaseFace.Surface.GetProjectedCurve(guide3D, 0.0);
                if (releaseUv == null)
                {
                    reason = "release guide pcurve failed";
                    return false;
                }

                System.Collections.Generic.List<BRepSectionEdgeCandidate> guidedCandidates;
                string guidedReason;
                if (!BRepSectionPaveBuilder.TryCreateGuidedSectionEdges(
                        innerFace,
                        releaseFace,
                        precision,
                        guide3D,
                        guide3D,
                        innerUv,
                        releaseUv,
                        TraceThick,
                        out guidedCandidates,
                        out guidedReason))
                {
                    reason = "endpoint guided: " + guidedReason;
                    return false;
                }

                double best = double.MaxValue;
                Edge bestEdge = null;
                for (int i = 0; i < guidedCandidates.Count; i++)
                {
                    Edge candidate = guidedCandidates[i]?.Edge;
                    if (candidate?.Curve3D == null)
                        continue;
                    // Scoring both directions accepts a candidate that runs from end to start; the
                    // edge is returned as built, without being turned.
                    double forward = (candidate.Curve3D.StartPoint | start) + (candidate.Curve3D.EndPoint | end);
                    double reversed = (candidate.Curve3D.StartPoint | end) + (candidate.Curve3D.EndPoint | start);
                    double score = System.Math.Min(forward, reversed);
                    if (score < best)
                    {
                        best = score;
                        bestEdge = candidate;
                    }
                }

                double allowed = System.Math.Max(precision * 500.0, 0.02);
                if (bestEdge == null || best > allowed * 2.0)
                {
                    reason = "endpoint guided no matching candidate score=" + best.ToString("R");
                    return false;
                }

                edge = bestEdge;
                reason = null;
                return true;
            }
            catch (System.Exception ex)
            {
                reason = "endpoint guided threw " + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Measures the largest 3D distance between the curve and the surface evaluated along the
        /// pcurve at parameters 0, 0.25, 0.5, 0.75 and 1. Sampling at the same parameters assumes
        /// both curves run over matching parameter ranges. A null input or any exception yields
        /// positive infinity, which every caller's tolerance test rejects.
        /// </summary>
        private static double MeasureFaceCurveGap(Face face, ICurve curve3D, RalveLin.Curve2D.ICurve2D curve2D)
        {
            if (face?.Surface == null || curve3D == null || curve2D == null)
                return double.PositiveInfinity;
            double gap = 0.0;
            double[] samples = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            for (int i = 0; i < samples.Length; i++)
            {
                try
                {
                    GeoPoint p3 = curve3D.PointAt(samples[i]);
                    GeoPoint p2 = face.Surface.PointAt(curve2D.PointAt(samples[i]));
                    gap = System.Math.Max(gap, p3 | p2);
                }
                catch
                {
                    return double.PositiveInfinity;
                }
            }
            return gap;
        }

        /// <summary>
        /// Builds a surface curve on the face from a clone of the guide pcurve, so the new curve
        /// does not hold the edge's own pcurve object. It rejects pcurves whose surface start and
        /// end coincide within max(10·precision, eps), such as a closed loop. It succeeds only if
        /// the new curve stays within max(100·precision, 1000·eps) of the pcurve. When the gap test
        /// alone fails, guideCurve and gap are still set but reason stays null.
        /// </summary>
        private static bool TryBuildFaceOwnedGuideCurve(Face face, RalveLin.Curve2D.ICurve2D guidePCurve, double precision, out ICurve guideCurve, out double gap, out string reason)
        {
            guideCurve = null;
            gap = double.PositiveInfinity;
            reason = null;
            if (face?.Surface == null || guidePCurve == null)
            {
                reason = "missing face pcurve";
                return false;
            }
            try
            {
                RalveLin.Curve2D.ICurve2D clonedPCurve = guidePCurve.Clone();
                if (clonedPCurve == null)
                {
                    reason = "pcurve clone failed";
                    return false;
                }
                GeoPoint start = face.Surface.PointAt(clonedPCurve.StartPoint);
                GeoPoint end = face.Surface.PointAt(clonedPCurve.EndPoint);
                if ((start | end) <= System.Math.Max(precision * 10.0, Precision.eps))
                {
                    reason = "face-owned guide endpoints are degenerate";
                    return false;
                }
                guideCurve = new SurfaceCurve(face.Surface, clonedPCurve);
                gap = MeasureFaceCurveGap(face, guideCurve, guidePCurve);
                return guideCurve != null && gap <= System.Math.Max(precision * 100.0, Precision.eps * 1000.0);
            }
            catch (System.Exception ex)
            {
                reason = ex.GetType().Name + ": " + ex.Message;
                guideCurve = null;
                gap = double.PositiveInfinity;
                return false;
            }
        }
    }
}
