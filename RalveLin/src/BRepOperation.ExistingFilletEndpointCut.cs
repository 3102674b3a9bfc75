/*
 * Supplies helper steps for rounding edges on a B-rep solid. For fillet chains already on the
 * part, it records planar endpoint faces, finds direct support faces behind side faces, and turns
 * each chain endpoint into a face cut, a planar extension, a curved cap or a standalone cap. For
 * pocket fillets, it picks the tool direction, builds section arcs, caps reopened cuts with planar
 * faces and chooses the cap orientation that gives the most plausible closed shell. The methods
 * keep no state of their own; results build up in the dictionaries and lists of the context
 * structs passed by ref, so later steps read what earlier ones stored. Most helpers return false
 * or null on failure, and many treat an exception from a geometry call as that failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Runtime.Serialization.Json;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using MathNet.Numerics.LinearAlgebra;
using System.Security;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Looks up every section recorded for the endpoint section's edge, then passes them with
        /// the context's shape, common face, radius and precision to the overload of the same name.
        /// An overload failure, a null section or edge, or an edge with no recorded sections gives
        /// false and leaves the context unchanged. On success the method returns true even when the
        /// overload produced no face.
        /// </summary>
        private static bool TryAdjustExistingFilletEndpointToPlanarTerminationForIxviTo(BRepOperation.IxviToAdaptiveFilletSection endpointSection, string label, ref BRepOperation.ExistingFilletChainContext IxviToAdaptiveFilletSectionof)
        {
            List<BRepOperation.IxviToAdaptiveFilletSection> ja;
            if (endpointSection == null || endpointSection.Edge == null || !IxviToAdaptiveFilletSectionof.sectionsByEdge.TryGetValue(endpointSection.Edge, out ja))
                return false;

            Face jb;
            bool jc;
            if (!TryAdjustExistingFilletEndpointToPlanarTerminationForIxviTo(
                IxviToAdaptiveFilletSectionof.toRound,
                IxviToAdaptiveFilletSectionof.commonFace,
                ja,
                endpointSection,
                IxviToAdaptiveFilletSectionof.radius,
                IxviToAdaptiveFilletSectionof.localPrecision,
                IxviToAdaptiveFilletSectionof.traceExistingChain,
                label,
                out jb,
                out jc))
                return false;

            // Keyed by the section object itself; TryApplyExistingFilletEndpointCutForIxviTo looks
            // this entry up again, both for its curved-cap branch and for its planar-extension
            // fallback.
            if (jb != null)
                IxviToAdaptiveFilletSectionof.planarEndpointFaces[endpointSection] = jb;
            // The trace line fires only when a face came back and the second out flag is false,
            // which the message reports as the face already being exact.
            if (IxviToAdaptiveFilletSectionof.traceExistingChain && jb != null && !jc)
                Console.Error.WriteLine("[RoundEdges existing-chain] planar endpoint " + label + " already exact face=" + IxviToFaceBrief(jb));
            return true;
        }
        /// <summary>
        /// Accepts a plane or cylinder side face without holes whose single replaced edge belongs
        /// to a section run of at least two sections, and whose boundary has exactly four edges.
        /// Among the other edges it looks for exactly one that follows the locus of the sections'
        /// OtherTangent points and borders a cylindrical or toroidal fillet of the chain's radius.
        /// That fillet is cloned once, cached, and both scheduled for replacement and added to the
        /// rebuilt faces. The clone is handed back through clonedOppositeFillet.
        /// </summary>
        private static bool TryExtractDirectSupportBehindExistingFilletSide(Face sideFace, Dictionary<Edge, RalveLin.Curve2D.ICurve2D> replacements, out Face clonedOppositeFillet, ref BRepOperation.ExistingFilletChainContext IxviToAdaptiveFilletSectionof)
        {
            clonedOppositeFillet = null;
            if (sideFace == null || sideFace.Surface == null || replacements == null || replacements.Count != 1 || sideFace.HoleCount != 0)
                return false;
            if (!(sideFace.Surface is PlaneSurface) && !(sideFace.Surface is ICylinder))
                return false;

            Edge changedCobEdge = null;
            // replacements.Count is exactly 1 here, so the first key taken is the only replaced
            // edge.
            foreach (Edge edge in replacements.Keys)
            {
                changedCobEdge = edge;
                break;
            }
            // At least two sections are required because the expected locus curve is built through
            // the sections' points.
            if (changedCobEdge == null || !IxviToAdaptiveFilletSectionof.sectionsByEdge.TryGetValue(changedCobEdge, out List<BRepOperation.IxviToAdaptiveFilletSection> sections) || sections == null || sections.Count < 2)
                return false;

            Edge[] sideEdges;
            // An exception while collecting the edges counts as a rejection rather than being
            // passed up.
            try
            {
                sideEdges = sideFace.AllEdges;
            }
            catch
            {
                return false;
            }
            // Exactly four edges are required, matching a side face bounded by the replaced edge,
            // one opposite edge and two others.
            if (sideEdges == null || sideEdges.Length != 4)
                return false;

            ICurve expectedLocus = MakeExactSectionLocusCurveForIxviTo(sections, section => section.OtherTangent);
            if (expectedLocus == null)
                return false;
            // Tolerance takes the larger of twice the local precision and a radius-relative term.
            // For example, localPrecision 1e-6 and radius 5 give max(2e-6, 5e-7) = 2e-6. The same
            // tolerance checks both the curve residual and the fillet radius.
            double tolerance = Math.Max(IxviToAdaptiveFilletSectionof.localPrecision * 2.0, Math.Abs(IxviToAdaptiveFilletSectionof.radius) * 1e-7);
            Edge oppositeConstantSideEdge = null;
            Face oppositeFillet = null;
            for (int i = 0; i < 4; ++i)
            {
                Edge candidate = sideEdges[i];
                if (candidate == null || candidate == changedCobEdge || candidate.Curve3D == null)
                    continue;
                // The residual is measured with the last flag both false and true, and the smaller
                // result is kept. NaN or infinite residuals are skipped on the next line.
                double residual = Math.Min(
                    IxviToCurveResidual(expectedLocus, candidate.Curve3D, false),
                    IxviToCurveResidual(expectedLocus, candidate.Curve3D, true));
                if (!double.IsFinite(residual) || residual > tolerance)
                    continue;

                Face other = candidate.OtherFace(sideFace);
                bool isCylindricalFillet =
                    other?.Surface is ICylinder cylinder &&
                    Math.Abs(Math.Abs(cylinder.Radius) - Math.Abs(IxviToAdaptiveFilletSectionof.radius)) <= tolerance;
                bool isToroidalFillet =
                    other?.Surface is ToroidalSurface torus &&
                    Math.Abs(Math.Abs(torus.MinorRadius) - Math.Abs(IxviToAdaptiveFilletSectionof.radius)) <= tolerance;
                // Any edge that matches the locus but does not border a fillet of this radius
                // rejects the whole side face. So does a second match, or a fillet that is already
                // the common face or already being replaced without a cached support clone.
                if (!isCylindricalFillet && !isToroidalFillet)
                    return false;
                if (other == IxviToAdaptiveFilletSectionof.commonFace ||
                    (IxviToAdaptiveFilletSectionof.facesToReplace.Contains(other) && !IxviToAdaptiveFilletSectionof.consumedSupportClones.ContainsKey(other)) ||
                    oppositeConstantSideEdge != null)
                    return false;
                oppositeConstantSideEdge = candidate;
                oppositeFillet = other;
            }
            if (oppositeConstantSideEdge == null || oppositeFillet == null)
                return false;

            // If an earlier call already cloned this fillet, the cached clone is reused. The
            // original is then not added to facesToReplace again, and the clone is not added to
            // rebuiltReplacementFaces a second time.
            if (!IxviToAdaptiveFilletSectionof.consumedSupportClones.TryGetValue(oppositeFillet, out clonedOppositeFillet))
            {
                // The context's shared edge and vertex collections are passed to Clone. Every
                // support clone made in the chain therefore goes through the same two collections.
                clonedOppositeFillet = oppositeFillet.Clone(IxviToAdaptiveFilletSectionof.consumedSupportCloneEdges, IxviToAdaptiveFilletSectionof.consumedSupportCloneVertices);
                if (clonedOppositeFillet?.Surface == null)
                    return false;
                IxviToAdaptiveFilletSectionof.consumedSupportClones[oppositeFillet] = clonedOppositeFillet;
                IxviToAdaptiveFilletSectionof.facesToReplace.Add(oppositeFillet);
                IxviToAdaptiveFilletSectionof.rebuiltReplacementFaces.Add(clonedOppositeFillet);
            }
            if (IxviToAdaptiveFilletSectionof.traceExistingChain)
                Console.Error.WriteLine("[RoundEdges existing-chain] consumed side face=" + IxviToFaceBrief(sideFace) +
                    " direct support=" + IxviToFaceBrief(oppositeFillet));
            return true;
        }
        /// <summary>
        /// Chooses how one chain endpoint is closed, trying in order: a curved cap on a cylindrical
        /// endpoint face, a cut on an existing face found with tightening-then-loosening searches,
        /// a planar extension, and finally a standalone adaptive cap. Each success writes into a
        /// different context collection: exactCurvedEndpointFaces, endpointCuts,
        /// endpointExtensions, or endpointCapFaces. Returns false only when every route fails.
        /// </summary>
        private static bool TryApplyExistingFilletEndpointCutForIxviTo(
            BRepOperation.IxviToAdaptiveFilletSection section,
            ICurve boundaryCurve,
            string label,
            ref BRepOperation.ExistingFilletChainContext IxviToAdaptiveFilletSectionof)
        {
            if (section == null)
                return false;
            // Taken only when the earlier endpoint adjustment recorded a cylindrical face for this
            // section and the boundary is an InterpolatedDualSurfaceCurve. On this path, failure
            // returns false at once, without trying the face search below.
            if (IxviToAdaptiveFilletSectionof.planarEndpointFaces.TryGetValue(section, out Face planarFace) &&
                planarFace.Surface is CylindricalSurface &&
                boundaryCurve is InterpolatedDualSurfaceCurve)
            {
                // Picks the edge of the recorded face that passes within 1e-6 of both the section
                // corner and its other tangent point, with those two points themselves more than
                // 1e-6 apart. That edge is the arc the boundary curve will replace.
                Edge arcEdge = planarFace.AllEdges.FirstOrDefault(e =>
                    e.Curve3D != null &&
                    e.Curve3D.DistanceTo(section.Corner) <= 1e-6 &&
                    e.Curve3D.DistanceTo(section.OtherTangent) <= 1e-6 &&
                    (section.Corner | section.OtherTangent) > 1e-6);
                if (arcEdge == null)
                    return false;
                // The boundary curve and surface are cloned before projection into the face's
                // parameter domain, so the projected curve does not share them with the caller.
                RalveLin.Curve2D.ICurve2D replacement = new ProjectedCurve(
                    boundaryCurve.Clone(),
                    planarFace.Surface.Clone(),
                    true,
                    planarFace.Domain,
                    0.0);
                Vertex arcStart = arcEdge.StartVertex(planarFace);
                Vertex arcEnd = arcEdge.EndVertex(planarFace);
                // The replacement is reversed when the arc, as the face traverses it, starts at
                // the end farther from the section corner.
                if ((arcStart.Position | section.Corner) > (arcEnd.Position | section.Corner))
                    replacement.Reverse();
                Face capped = MakeFaceReplacingBoundaryCurves2DTrimTransitionsForIxviTo(
                    planarFace,
                    new Dictionary<Edge, RalveLin.Curve2D.ICurve2D> { { arcEdge, replacement } },
                    IxviToAdaptiveFilletSectionof.localPrecision,
                    "IxviTo ExistingFilletLocal curved cap",
                    IxviToAdaptiveFilletSectionof.transitionConnectorDistance,
                    IxviToAdaptiveFilletSectionof.boundarySplitRequests);
                if (capped == null)
                    return false;
                // The capped face is stored against the original face, which is left as it is
                // here.
                IxviToAdaptiveFilletSectionof.exactCurvedEndpointFaces[planarFace] = capped;
                return true;
            }

            // First search: uses the boundary curve and the local precision.
            Face face = FindExistingFilletEndpointFaceForIxviTo(IxviToAdaptiveFilletSectionof.toRound, IxviToAdaptiveFilletSectionof.commonFace, IxviToAdaptiveFilletSectionof.facesToReplace, section, boundaryCurve, IxviToAdaptiveFilletSectionof.localPrecision, out SimpleShape cutShape);
            if (face == null || cutShape == null)
            {
                // Second search: repeats without the boundary curve, and only when a curve was
                // given, since with a null curve the first search already ran that way.
                if (boundaryCurve != null)
                    face = FindExistingFilletEndpointFaceForIxviTo(IxviToAdaptiveFilletSectionof.toRound, IxviToAdaptiveFilletSectionof.commonFace, IxviToAdaptiveFilletSectionof.facesToReplace, section, null, IxviToAdaptiveFilletSectionof.localPrecision, out cutShape);
            }
            if (face == null || cutShape == null)
            {
                // Third and fourth searches repeat the pair with a looser tolerance. For example,
                // localPrecision 1e-6 and radius 2 give max(1e-6, 2e-4) = 2e-4.
                double adaptiveEndpointTolerance = Math.Max(IxviToAdaptiveFilletSectionof.localPrecision, IxviToAdaptiveFilletSectionof.radius * 1.0e-4);
                face = FindExistingFilletEndpointFaceForIxviTo(IxviToAdaptiveFilletSectionof.toRound, IxviToAdaptiveFilletSectionof.commonFace, IxviToAdaptiveFilletSectionof.facesToReplace, section, boundaryCurve, adaptiveEndpointTolerance, out cutShape);
                if (face == null || cutShape == null)
                {
                    if (boundaryCurve != null)
                        face = FindExistingFilletEndpointFaceForIxviTo(IxviToAdaptiveFilletSectionof.toRound, IxviToAdaptiveFilletSectionof.commonFace, IxviToAdaptiveFilletSectionof.facesToReplace, section, null, adaptiveEndpointTolerance, out cutShape);
                }
            }
            if (face == null || cutShape == null)
            {
                // A planar endpoint face recorded for this section can take a cut shape as an
                // extension. The shape is kept only if its absolute area exceeds Precision.eps.
                if (IxviToAdaptiveFilletSectionof.planarEndpointFaces.TryGetValue(section, out Face planarEndpoint) && planarEndpoint != null)
                {
                    SimpleShape extensionShape = MakeExistingFilletEndpointCutShapeForIxviTo(planarEndpoint, section, boundaryCurve);
                    if (extensionShape != null && Math.Abs(extensionShape.Area) > Precision.eps)
                    {
                        // Each planar endpoint face gets its own list, created on first use,
                        // because several sections can extend the same face.
                        if (!IxviToAdaptiveFilletSectionof.endpointExtensions.TryGetValue(planarEndpoint, out List<SimpleShape> extensions))
                        {
                            extensions = new List<SimpleShape>();
                            IxviToAdaptiveFilletSectionof.endpointExtensions[planarEndpoint] = extensions;
                        }
                        extensions.Add(extensionShape);
                        // Marking the face for replacement means a rebuilt version with the
                        // extensions applied is expected in place of the original.
                        IxviToAdaptiveFilletSectionof.facesToReplace.Add(planarEndpoint);
                        if (IxviToAdaptiveFilletSectionof.traceExistingChain)
                            Console.Error.WriteLine("[RoundEdges existing-chain] endpoint planar extension " + label +
                                " face=" + IxviToFaceBrief(planarEndpoint) +
                                " area=" + Math.Abs(extensionShape.Area).ToString("G17"));
                        return true;
                    }
                }
                // Last resort: a separate cap face built from the section and boundary curve
                // alone, with no existing face involved.
                Face adaptiveCap = MakeExistingFilletAdaptiveEndpointCapFaceForIxviTo(section, boundaryCurve);
                if (adaptiveCap != null)
                {
                    try
                    {
                        // Attributes come from the common face. Any exception while copying is
                        // ignored, so a cap without attributes is still accepted.
                        adaptiveCap.CopyAttributes(IxviToAdaptiveFilletSectionof.commonFace);
                    }
                    catch
                    {
                    }
                    IxviToAdaptiveFilletSectionof.endpointCapFaces.Add(adaptiveCap);
                    if (IxviToAdaptiveFilletSectionof.traceExistingChain)
                    {
                        try
                        {
                            Console.Error.WriteLine("[RoundEdges existing-chain] endpoint cap fallback " + label + " face=" + IxviToFaceBrief(adaptiveCap));
                        }
                        catch
                        {
                        }
                    }
                    return true;
                }
                return false;
            }

            // Normal success path: the cut is collected per face in endpointCuts.
            AddCutShape(IxviToAdaptiveFilletSectionof.endpointCuts, face, cutShape);
            return true;
        }

        /// <summary>
        /// Clamps to [0, 1]. For example, -0.3 gives 0 and 1.7 gives 1. A NaN input fails both
        /// comparisons and comes back unchanged.
        /// </summary>
        internal static double IxviToSafeUnitInterval(double value)
        {
            if (value < 0.0)
                return 0.0;
            if (value > 1.0)
                return 1.0;
            return value;
        }

        /// <summary>
        /// Treats the two parameter points as the same boundary point when they are within
        /// tolerance in 2D, or when their images on the face's surface are within tolerance in 3D.
        /// The same tolerance value is used in both spaces. Any exception, or a missing face or
        /// surface once the 2D test fails, gives false.
        /// </summary>
        internal static bool IxviToEdgeMatchesKnownBoundary(Face face, GeoPoint2D a, GeoPoint2D b, double tolerance)
        {
            try
            {
                if ((a | b) <= tolerance)
                    return true;
                if (face != null && face.Surface != null)
                    return (face.Surface.PointAt(a) | face.Surface.PointAt(b)) <= tolerance;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Accepts the segment's own edge directly; any other edge is passed to
        /// EdgeMatchesSegmentForOpenChamferIxviTo.
        /// </summary>
        private static bool IxviToAcceptsGeneralTangentSplitEdge(Face face, IxviToGeneralTangentSegment segment, Edge candidateEdge)
        {
            if (segment == null || candidateEdge == null)
                return false;
            if (segment.Edge == candidateEdge)
                return true;
            return EdgeMatchesSegmentForOpenChamferIxviTo(face, candidateEdge, segment);
        }

        /// <summary>
        /// G17 prints enough digits for a double to round-trip. The invariant culture keeps the
        /// decimal point from becoming a comma, which would clash with the comma that separates x
        /// and y.
        /// </summary>
        internal static string IxviToGeoPoint2dBrief(GeoPoint2D point)
        {
            return "(" + point.x.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) + "," +
                   point.y.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) + ")";
        }

        /// <summary>
        /// Normalizes and possibly flips the ref direction so it points into the solid, then
        /// reports whether the tool's vertex extent along it exceeds tangentDistance. The direction
        /// is changed in place even when the result is false.
        /// </summary>
        private static bool TryChooseFilletToolDirection(ref GeoVector direction, ref BRepOperation.PocketFilletToolContext IxviToAdaptiveFilletSectionof)
        {
            if (direction.IsNullVector())
                return false;

            direction.Norm();
            // Probe length is a quarter of the radius, with a floor of Precision.eps * 10000. For
            // example, radius 4 gives 1.
            double probe = Math.Max(IxviToAdaptiveFilletSectionof.radius * 0.25, Precision.eps * 10000.0);
            ICurve[] curves = IxviToAdaptiveFilletSectionof.path.Curves;
            if (curves != null)
            {
                for (int i = 0; i < curves.Length; ++i)
                {
                    ICurve curve = curves[i];
                    if (curve == null)
                        continue;

                    // Each path curve is probed at its parameter midpoint. The first curve where
                    // exactly one of the two probes is inside the solid decides the direction.
                    GeoPoint point = curve.PointAt(0.5);
                    bool positiveInside = false;
                    bool negativeInside = false;
                    try
                    {
                        // The probe base is first moved off the path along floorVoidDirection,
                        // then offset both ways along the candidate direction.
                        GeoPoint probeBase = point + probe * IxviToAdaptiveFilletSectionof.floorVoidDirection;
                        positiveInside = IxviToAdaptiveFilletSectionof.toRound.Contains(probeBase + probe * direction);
                        negativeInside = IxviToAdaptiveFilletSectionof.toRound.Contains(probeBase - probe * direction);
                    }
                    catch
                    {
                        // A curve whose containment test throws is skipped, and the next curve is
                        // tried.
                        continue;
                    }

                    // Curves where both probes or neither probe fall inside cannot tell the sides
                    // apart and are passed over.
                    if (positiveInside != negativeInside)
                    {
                        if (!positiveInside)
                            direction = -direction;
                        double positiveExtent = ProjectedToolVertexExtentForPocketFilletIxviTo(direction, ref IxviToAdaptiveFilletSectionof);
                        double negativeExtent = ProjectedToolVertexExtentForPocketFilletIxviTo(-direction, ref IxviToAdaptiveFilletSectionof);
                        // Even after the inside test, the direction is flipped when its own extent
                        // does not clear tangentDistance but the opposite extent is larger.
                        if (positiveExtent < IxviToAdaptiveFilletSectionof.tangentDistance + Precision.eps && negativeExtent > positiveExtent)
                        {
                            direction = -direction;
                            positiveExtent = negativeExtent;
                        }
                        return positiveExtent > IxviToAdaptiveFilletSectionof.tangentDistance + Precision.eps;
                    }
                }
            }

            // Reached when no curve decided. The side with the larger vertex extent wins; on a tie
            // the direction stays as given.
            double fallbackPositive = ProjectedToolVertexExtentForPocketFilletIxviTo(direction, ref IxviToAdaptiveFilletSectionof);
            double fallbackNegative = ProjectedToolVertexExtentForPocketFilletIxviTo(-direction, ref IxviToAdaptiveFilletSectionof);
            if (fallbackNegative > fallbackPositive)
                direction = -direction;
            return Math.Max(fallbackPositive, fallbackNegative) > IxviToAdaptiveFilletSectionof.tangentDistance + Precision.eps;
        }

        /// <summary>
        /// Returns the largest signed distance, measured along the normalized test direction from
        /// the path start, of any vertex on the faces that meet the floor face across the ordered
        /// edges. For example, direction (0,0,1), path start at the origin, and vertices at z = 2
        /// and z = 5 give 5. It returns double.MinValue for a null direction or when no vertex is
        /// found.
        /// </summary>
        private static double ProjectedToolVertexExtentForPocketFilletIxviTo(GeoVector testDirection, ref BRepOperation.PocketFilletToolContext IxviToAdaptiveFilletSectionof)
        {
            if (testDirection.IsNullVector())
                return double.MinValue;

            testDirection.Norm();
            double best = double.MinValue;
            foreach (Edge edge in IxviToAdaptiveFilletSectionof.orderedEdges)
            {
                Face other = edge.OtherFace(IxviToAdaptiveFilletSectionof.floorFace);
                if (other == null)
                    continue;
                Vertex[] vertices = other.Vertices;
                if (vertices == null)
                    continue;
                for (int j = 0; j < vertices.Length; ++j)
                {
                    double value = (vertices[j].Position - IxviToAdaptiveFilletSectionof.path.StartPoint) * testDirection;
                    if (value > best)
                        best = value;
                }
            }

            return best;
        }

        /// <summary>
        /// Builds planar cap faces over the open edges lying in the cap plane and adds each cap
        /// both to targetFaces and to addedCaps. Returns true when at least one cap was added. It
        /// gives false at once in all-but-one selection mode, for null or empty input, and on any
        /// exception.
        /// </summary>
        private static bool TryCapRoundCutReopening(
            List<Face> targetFaces,
            Edge[] capOpenEdges,
            Plane capPlane,
            double precision,
            out List<Face> addedCaps,
            ref BRepOperation.PocketFilletToolContext IxviToAdaptiveFilletSectionof)
        {
            addedCaps = new List<Face>();
            if (targetFaces == null || capOpenEdges == null || capOpenEdges.Length == 0)
                return false;
            if (IxviToAdaptiveFilletSectionof.selectedAllButOne)
                return false;

            try
            {
                BRepOperation.CapOrientationContext IxviToAdaptiveFilletSectionozVar;
                // The reference list is a copy made before any cap is added, so caps are oriented
                // only against the faces that existed beforehand.
                IxviToAdaptiveFilletSectionozVar.referenceFaces = new List<Face>(targetFaces);
                // For example, precision 1e-4 gives a plane tolerance of max(1e-3, Precision.eps *
                // 1000).
                IxviToAdaptiveFilletSectionozVar.planeTolerance = Math.Max(precision * 10.0, Precision.eps * 1000.0);

                List<ICurve> planarCurveList = new List<ICurve>();
                for (int i = 0; i < capOpenEdges.Length; ++i)
                {
                    ICurve c0 = capOpenEdges[i].Curve3D;
                    if (c0 == null) continue;
                    ICurve c0c = c0.Clone();
                    if (c0c != null) planarCurveList.Add(c0c);
                }
                // With three or more curves, the given plane is replaced by a common plane fitted
                // through them when one is found. A failure or exception keeps the given plane.
                if (planarCurveList.Count >= 3)
                {
                    try
                    {
                        Plane refined;
                        if (Curves.GetCommonPlane(planarCurveList.ToArray(), out refined)) capPlane = refined;
                    }
                    catch
                    {
                    }
                }

                GeoObjectList curveList = new GeoObjectList();
                List<ICurve> closedCurves = new List<ICurve>();
                for (int i = 0; i < capOpenEdges.Length; ++i)
                {
                    ICurve c = capOpenEdges[i].Curve3D;
                    if (c == null)
                        continue;
                    GeoPoint start = c.StartPoint;
                    GeoPoint end = c.EndPoint;
                    // Curves with either endpoint off the plane by more than the tolerance are
                    // dropped, so only edges lying in the cap plane can form borders.
                    if (Math.Abs(capPlane.Distance(start)) > IxviToAdaptiveFilletSectionozVar.planeTolerance ||
                        Math.Abs(capPlane.Distance(end)) > IxviToAdaptiveFilletSectionozVar.planeTolerance)
                        continue;

                    ICurve clone = c.Clone();
                    if (clone != null)
                    {
                        curveList.Add(clone as IGeoObject);
                        // A second, separate clone goes into closedCurves for the ordered-path
                        // fallbacks, so those never reuse the objects handed to
                        // ClosedBordersFromList.
                        closedCurves.Add(clone.Clone());
                    }
                }
                if (curveList.Count == 0)
                    return false;

                Shapes.Border[] borders = Shapes.Border.ClosedBordersFromList(curveList, capPlane, IxviToAdaptiveFilletSectionozVar.planeTolerance);
                if (borders == null || borders.Length == 0)
                {
                    // When no closed border could be formed, a single face from an ordered closed
                    // path is tried. It is rejected if it duplicates an existing face.
                    if (TryMakeClosedPathFromCurvesForIxviTo(closedCurves, IxviToAdaptiveFilletSectionozVar.planeTolerance, out Path orderedCapPath))
                    {
                        Face ordered = MakePlanarFaceFromPathExactOrderedBorderForIxviTo(orderedCapPath);
                        if (ordered != null)
                        {
                            SeedOrientCapPlaneNormal(ordered, ref IxviToAdaptiveFilletSectionozVar);
                            if (IxviToFaceDuplicatesAny(targetFaces, ordered, IxviToAdaptiveFilletSectionozVar.planeTolerance))
                                return false;
                            targetFaces.Add(ordered);
                            addedCaps.Add(ordered);
                            return true;
                        }
                    }
                    return false;
                }
                int addedCount = 0;

                PlaneSurface capSurface = new PlaneSurface(capPlane);
                for (int i = 0; i < borders.Length; ++i)
                {
                    Shapes.Border border = borders[i];
                    if (border == null)
                        continue;
                    Face cap = Face.MakeFace(capSurface.Clone(), new Shapes.SimpleShape(border));
                    if (cap == null)
                        continue;
                    // A face that fails the consistency check is reversed and checked again. It is
                    // skipped only if both orientations fail.
                    if (!cap.CheckConsistency())
                    {
                        cap.ReverseOrientation();
                        if (!cap.CheckConsistency())
                            continue;
                    }
                    // Orientation is matched to a coplanar reference face when one exists.
                    // Otherwise the orientation from the consistency check stays.
                    SeedOrientCapPlaneNormal(cap, ref IxviToAdaptiveFilletSectionozVar);
                    if (IxviToFaceDuplicatesAny(targetFaces, cap, IxviToAdaptiveFilletSectionozVar.planeTolerance))
                        continue;
                    targetFaces.Add(cap);
                    addedCaps.Add(cap);
                    ++addedCount;
                }
                // The ordered-path fallback runs here only when every border produced no usable
                // cap. Like the earlier fallback, a duplicate of an existing face cancels the
                // cap.
                if (addedCount == 0 && TryMakeClosedPathFromCurvesForIxviTo(closedCurves, IxviToAdaptiveFilletSectionozVar.planeTolerance, out Path orderedFallbackPath))
                {
                    Face ordered = MakePlanarFaceFromPathExactOrderedBorderForIxviTo(orderedFallbackPath);
                    if (ordered != null)
                    {
                        SeedOrientCapPlaneNormal(ordered, ref IxviToAdaptiveFilletSectionozVar);
                        if (IxviToFaceDuplicatesAny(targetFaces, ordered, IxviToAdaptiveFilletSectionozVar.planeTolerance))
                            return false;
                        targetFaces.Add(ordered);
                        addedCaps.Add(ordered);
                        ++addedCount;
                    }
                }
                return addedCount > 0;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Finds the largest reference plane face that lies in the cap's plane with a parallel or
        /// antiparallel normal. The cap is reversed when its normal points against that face's
        /// normal. Returns true only when the cap was reversed. A cap with no plane surface, no or
        /// zero area, or no matching reference face is left as it is.
        /// </summary>
        private static bool SeedOrientCapPlaneNormal(Face cap, ref BRepOperation.CapOrientationContext IxviToAdaptiveFilletSectionozVar)
        {
            if (cap == null || IxviToAdaptiveFilletSectionozVar.referenceFaces == null || IxviToAdaptiveFilletSectionozVar.referenceFaces.Count == 0)
                return false;
            PlaneSurface capSurface = cap.Surface as PlaneSurface;
            if (capSurface == null)
                return false;

            SimpleShape capArea = null;
            try
            {
                capArea = cap.Area;
            }
            catch
            {
                return false;
            }
            if (capArea == null)
                return false;
            double capAreaMagnitude = 0.0;
            try
            {
                capAreaMagnitude = Math.Abs(capArea.Area);
            }
            catch
            {
            }
            if (capAreaMagnitude <= Precision.eps)
                return false;

            // The point used to stand for the cap is the centre of its area's 2D bounding
            // rectangle, mapped onto the plane. If that mapping throws, the plane's location is
            // used instead.
            BoundingRect capBounds = capArea.GetExtent();
            GeoPoint capInside;
            try
            {
                capInside = capSurface.PointAt(capBounds.GetCenter());
            }
            catch
            {
                capInside = capSurface.Location;
            }

            GeoVector capNormal = capSurface.Normal;
            if (capNormal.Length <= Precision.eps)
                return false;
            capNormal.Norm();

            Face visibleFace = null;
            GeoVector visibleNormal = GeoVector.NullVector;
            double bestVisibleArea = double.NegativeInfinity;
            for (int i = 0; i < IxviToAdaptiveFilletSectionozVar.referenceFaces.Count; ++i)
            {
                Face candidate = IxviToAdaptiveFilletSectionozVar.referenceFaces[i];
                if (candidate == null || candidate == cap)
                    continue;

                PlaneSurface candidateSurface = candidate.Surface as PlaneSurface;
                if (candidateSurface == null)
                    continue;

                SimpleShape candidateArea = null;
                try
                {
                    candidateArea = candidate.Area;
                }
                catch
                {
                    continue;
                }
                if (candidateArea == null)
                    continue;

                double candidateAreaMagnitude = 0.0;
                try
                {
                    candidateAreaMagnitude = Math.Abs(candidateArea.Area);
                }
                catch
                {
                }
                if (candidateAreaMagnitude <= Precision.eps)
                    continue;

                GeoPoint candidateInside;
                try
                {
                    candidateInside = candidateSurface.PointAt(candidateArea.GetExtent().GetCenter());
                }
                catch
                {
                    candidateInside = candidateSurface.Location;
                }

                // Coplanarity is checked both ways: the candidate's point against the cap plane,
                // and the cap's point against the candidate plane.
                if (Math.Abs(capSurface.Plane.Distance(candidateInside)) > IxviToAdaptiveFilletSectionozVar.planeTolerance)
                    continue;
                if (Math.Abs(candidateSurface.Plane.Distance(capInside)) > IxviToAdaptiveFilletSectionozVar.planeTolerance)
                    continue;

                GeoVector normal = candidateSurface.Normal;
                if (normal.Length <= Precision.eps)
                    continue;
                normal.Norm();
                // |dot| of at least 0.999 keeps normals within about 2.6 degrees of parallel or
                // antiparallel.
                double abs = Math.Abs(capNormal * normal);
                if (abs < 0.999)
                    continue;

                // The area is weighted by |dot|, which is close to 1 here, so the largest face
                // wins in practice.
                double area = candidateAreaMagnitude * abs;
                if (area > bestVisibleArea)
                {
                    bestVisibleArea = area;
                    visibleFace = candidate;
                    visibleNormal = normal;
                }
            }

            if (visibleFace == null)
                return false;

            // For example, a cap normal of (0,0,-1) against a chosen face normal of (0,0,1) gives
            // dot -1, and the cap is reversed.
            double dot = capNormal * visibleNormal;
            if (dot < 0.0)
            {
                cap.ReverseOrientation();
                return true;
            }
            return false;
        }

        /// <summary>
        /// In all-but-one selection mode, tries every combination of reversed cap faces and keeps
        /// the closed shell whose volume is closest to that of the original solid. Shells that fail
        /// the extent, volume, area or duplicate-face checks are rejected. The source faces are
        /// cloned for each attempt and never changed. Returns fallback when the mode is off,
        /// nothing qualifies, or measuring the original fails.
        /// </summary>
        private static Shell MakeBestOrientedAllButOneShell(
            List<Face> sourceFaces,
            List<Face> capFaces,
            double connectTolerance,
            Shell fallback,
            ref BRepOperation.PocketFilletToolContext state)
        {
            if (!state.selectedAllButOne || sourceFaces == null || capFaces == null || capFaces.Count == 0)
                return fallback;

            // Records the positions in sourceFaces that hold cap faces, matched by reference.
            List<int> capIndices = new List<int>();
            for (int i = 0; i < sourceFaces.Count; ++i)
            {
                Face face = sourceFaces[i];
                if (face == null)
                    continue;
                for (int j = 0; j < capFaces.Count; ++j)
                {
                    if (face == capFaces[j])
                    {
                        capIndices.Add(i);
                        break;
                    }
                }
            }
            // With at most 8 caps, at most 2^8 = 256 orientation combinations are built.
            if (capIndices.Count == 0 || capIndices.Count > 8)
                return fallback;

            // For example, radius 2 with an extent size of 100 gives max(0.002, Precision.eps *
            // 10000, 0.01) = 0.01 as the volume precision.
            double volumePrecision = Math.Max(state.radius * 0.001, Precision.eps * 10000.0);
            BoundingCube originalExtent;
            double originalVolume;
            double originalArea;
            double originalMaxFaceArea;
            double extentTolerance;
            try
            {
                originalExtent = state.toRound.GetExtent(0.0);
                volumePrecision = Math.Max(volumePrecision, originalExtent.Size * 0.0001);
                originalVolume = Math.Abs(state.toRound.Volume(volumePrecision));
                originalArea = IxviToFacesArea(state.toRound.Faces);
                originalMaxFaceArea = IxviToMaxFaceArea(state.toRound.Faces);
                // For the same numbers, the extent tolerance is max(100 * 1e-5, Precision.eps *
                // 10000) = 0.001.
                extentTolerance = Math.Max(Math.Max(originalExtent.Size, state.radius) * 1e-5, Precision.eps * 10000.0);
            }
            catch
            {
                return fallback;
            }
            if (originalVolume <= Precision.eps)
                return fallback;

            Shell best = null;
            double bestDeviation = double.PositiveInfinity;
            // Bit i of mask decides whether cap i is reversed. For example, with capIndices [3,
            // 7], mask 2 reverses only face 7. Mask 0, which keeps the given orientations, is
            // tried first.
            int combinations = 1 << capIndices.Count;
            for (int mask = 0; mask < combinations; ++mask)
            {
                Face[] faces = new Face[sourceFaces.Count];
                bool failed = false;
                for (int i = 0; i < sourceFaces.Count; ++i)
                {
                    // Every face is cloned for each mask, so a reversal in one attempt never leaks
                    // into the next.
                    Face clone = sourceFaces[i]?.Clone() as Face;
                    if (clone == null)
                    {
                        failed = true;
                        break;
                    }
                    faces[i] = clone;
                }
                if (failed)
                    continue;
                for (int i = 0; i < capIndices.Count; ++i)
                {
                    if ((mask & (1 << i)) != 0)
                        faces[capIndices[i]].ReverseOrientation();
                }

                Shell shell = null;
                try
                {
                    shell = Shell.MakeShell(faces, true);
                    // Open edges left after the first connection pass are joined again with
                    // connectTolerance. Vertex positions are then merged and the edge cache
                    // cleared, so later edge queries reflect the new joins.
                    shell.TryConnectOpenEdges();
                    if (shell.OpenEdges.Length != 0)
                    {
                        TryConnectOpenEdgePairsWithTolerance(shell, connectTolerance, false, shell.OpenEdges, false, true, false);
                        NormalizeFaceVerticesByPosition(shell.Faces, connectTolerance);
                        shell.ClearEdgeCache();
                    }
                    try
                    {
                        shell.RecalcVertices();
                    }
                    catch
                    {
                    }
                    try
                    {
                        shell.AssertOutwardOrientation();
                    }
                    catch
                    {
                    }
                }
                catch
                {
                    shell = null;
                }
                if (shell == null)
                    continue;

                // If counting open edges throws, the count stays at int.MaxValue and the shell is
                // rejected.
                int openEdgeCount = int.MaxValue;
                try
                {
                    openEdgeCount = shell.OpenEdges.Length;
                }
                catch
                {
                }
                if (openEdgeCount != 0 || !shell.IsClosed)
                    continue;

                double extentDeviation = 0.0;
                try
                {
                    BoundingCube extent = shell.GetExtent(0.0);
                    extentDeviation = Math.Max(extentDeviation, Math.Abs(originalExtent.Xmin - extent.Xmin));
                    extentDeviation = Math.Max(extentDeviation, Math.Abs(originalExtent.Xmax - extent.Xmax));
                    extentDeviation = Math.Max(extentDeviation, Math.Abs(originalExtent.Ymin - extent.Ymin));
                    extentDeviation = Math.Max(extentDeviation, Math.Abs(originalExtent.Ymax - extent.Ymax));
                    extentDeviation = Math.Max(extentDeviation, Math.Abs(originalExtent.Zmin - extent.Zmin));
                    extentDeviation = Math.Max(extentDeviation, Math.Abs(originalExtent.Zmax - extent.Zmax));
                }
                catch
                {
                    continue;
                }
                // Each side of the bounding box must stay within the tolerance of the original's.
                // Rounding is expected to leave the outer extent unchanged.
                if (extentTolerance > 0.0 && extentDeviation > extentTolerance)
                    continue;

                double volumeRatio;
                try
                {
                    double volume = Math.Abs(shell.Volume(volumePrecision));
                    volumeRatio = volume / originalVolume;
                }
                catch
                {
                    continue;
                }
                // For example, a shell volume of 80 against an original of 100 gives a ratio of
                // 0.8. That ratio is accepted with a deviation of 0.2.
                if (volumeRatio < 0.5 || volumeRatio > 1.5)
                    continue;

                // If measuring the areas throws, both ratios stay 0 and the area checks pass.
                double areaRatio = 0.0;
                double maxFaceAreaRatio = 0.0;
                try
                {
                    double area = IxviToFacesArea(shell.Faces);
                    if (originalArea > Precision.eps)
                        areaRatio = area / originalArea;
                    double maxFaceArea = IxviToMaxFaceArea(shell.Faces);
                    if (originalMaxFaceArea > Precision.eps)
                        maxFaceAreaRatio = maxFaceArea / originalMaxFaceArea;
                }
                catch
                {
                }
                if (areaRatio > 3.0 || maxFaceAreaRatio > 1.25)
                    continue;

                double duplicateTolerance = Math.Max(state.radius * 0.0001, Precision.eps * 1000.0);
                if (IxviToHasDuplicateCoplanarFaces(shell.Faces, duplicateTolerance))
                    continue;

                // The comparison is strict, so on equal deviations the earlier mask is kept.
                double deviation = Math.Abs(volumeRatio - 1.0);
                if (deviation < bestDeviation)
                {
                    bestDeviation = deviation;
                    best = shell;
                }
            }

            if (best != null)
                return best;
            return fallback;
        }

        /// <summary>
        /// Builds one circular section arc of the pocket fillet at a parameter position on the
        /// source curve. The arc starts at the floor tangent point and sweeps toward the boss
        /// tangent point, in the plane spanned by the two directions from the centre to those
        /// points. Returns false for any degenerate direction or a sweep that is not strictly
        /// between 0 and π.
        /// </summary>
        private static bool TryMakePocketFilletSectionArc(ICurve source, double position, out GeoObject.Ellipse arc, ref BRepOperation.PocketFilletArcContext state)
        {
            arc = null;
            if (source == null)
                return false;

            GeoPoint point = source.PointAt(position);
            GeoVector tangent = source.DirectionAt(position);
            // A null tangent is replaced by the chord between parameters 1e-5 before and after the
            // position, clamped to [0, 1].
            if (tangent.IsNullVector())
            {
                double before = Math.Max(0.0, position - 1e-5);
                double after = Math.Min(1.0, position + 1e-5);
                tangent = source.PointAt(after) - source.PointAt(before);
            }
            if (tangent.IsNullVector())
                return false;
            tangent.Norm();

            // The floor side is perpendicular to both the floor normal and the tangent.
            // orientationSign chooses which of its two senses is used.
            GeoVector floorSide = state.floorNormal ^ tangent;
            if (floorSide.IsNullVector())
                return false;
            floorSide.Norm();
            if (state.orientationSign < 0.0)
                floorSide = -floorSide;

            // The tangent component of bossDirection is removed, and the result is turned to agree
            // with bossDirection.
            GeoVector bossSide = state.bossDirection - state.bossDirection * tangent * tangent;
            if (bossSide.IsNullVector())
                return false;
            bossSide.Norm();
            if (bossSide * state.bossDirection < 0.0)
                bossSide = -bossSide;

            if (!TryGetPocketFilletDimensions(floorSide, bossSide, state.radius, out double tangentDistance, out double centerDistance))
                return false;

            GeoPoint floorTangentPoint = point + tangentDistance * floorSide;
            GeoPoint bossTangentPoint = point + tangentDistance * bossSide;
            // For example, with perpendicular unit sides and both distances equal to 1, toFloor =
            // -bossSide and toBoss = -floorSide, so the sweep is π/2.
            GeoPoint center = point + centerDistance * (floorSide + bossSide);
            GeoVector toFloor = floorTangentPoint - center;
            GeoVector toBoss = bossTangentPoint - center;
            GeoVector arcNormal = toFloor ^ toBoss;
            if (toFloor.IsNullVector() || toBoss.IsNullVector() || arcNormal.IsNullVector())
                return false;
            arcNormal.Norm();
            // The y axis is normal × toFloor, which puts toBoss at a positive angle. The arc from
            // 0 to sweep therefore ends at the boss tangent point.
            GeoVector arcYAxis = arcNormal ^ toFloor;
            if (arcYAxis.IsNullVector())
                return false;
            arcYAxis.Norm();

            // The cosine is clamped to [-1, 1] so rounding cannot send Acos out of its domain.
            double sweep = Math.Acos(Math.Max(-1.0, Math.Min(1.0, toFloor.Normalized * toBoss.Normalized)));
            if (sweep <= Precision.eps || sweep >= Math.PI)
                return false;

            Plane arcPlane = new Plane(center, toFloor, arcYAxis);
            GeoObject.Ellipse result = GeoObject.Ellipse.Construct();
            result.SetArcPlaneCenterRadiusAngles(arcPlane, center, state.radius, 0.0, sweep);
            arc = result;
            return true;
        }

        /// <summary>
        /// Lines always get 4 sections. Other curves get ceil(length / step) + 1, clamped to [4,
        /// 12], with step = max(2 * radius, path length / 32). For example, radius 1, path length
        /// 64 and curve length 15 give step 2 and ceil(7.5) + 1 = 9. If Length throws, the length
        /// stays 0 and the result is 4.
        /// </summary>
        private static int PocketFilletSectionCount(ICurve curve, ref BRepOperation.PocketFilletArcContext state)
        {
            if (curve is GeoObject.Line)
                return 4;

            double length = 0.0;
            try
            {
                length = curve.Length;
            }
            catch
            {
            }
            double step = Math.Max(state.radius * 2.0, state.path.Length / 32.0);
            int count = (int)Math.Ceiling(length / step);
            return Math.Max(4, Math.Min(count + 1, 12));
        }

        /// <summary>
        /// Finds which side of the curve's midpoint, perpendicular to the curve within the floor
        /// plane, lies inside the plane face. It does this by projecting two probe points into the
        /// face's parameter space. It falls back to bossDirection × tangent when the tangent is
        /// parallel to the plane normal. Returns false when both probes or neither probe fall
        /// inside.
        /// </summary>
        private static bool TryGetFloorInsideDirection(ICurve curve, out GeoVector direction, ref BRepOperation.PocketFloorContext state)
        {
            direction = GeoVector.NullVector;
            if (curve == null)
                return false;

            GeoVector tangent = curve.DirectionAt(0.5);
            if (tangent.IsNullVector())
                return false;
            tangent.Norm();

            GeoVector side = state.planeNormal ^ tangent;
            if (side.IsNullVector())
                side = state.bossDirection ^ tangent;
            if (side.IsNullVector())
                return false;
            side.Norm();

            GeoPoint midPoint = curve.PointAt(0.5);
            GeoPoint2D positivePoint = state.planeSurface.PositionOf(midPoint + state.probeDistance * side);
            GeoPoint2D negativePoint = state.planeSurface.PositionOf(midPoint - state.probeDistance * side);
            bool positiveInside = state.planeFace.Area.Contains(positivePoint, false);
            bool negativeInside = state.planeFace.Area.Contains(negativePoint, false);
            if (positiveInside == negativeInside)
                return false;

            direction = positiveInside ? side : -side;
            return true;
        }

        /// <summary>
        /// Builds a wedge shell along the path for the given outward floor direction and unites it
        /// with the solid. A null direction, a missing wedge, or a wedge with open edges gives
        /// null. Otherwise the result of TryUnionPocketWedge is returned as it is.
        /// </summary>
        private static Shell TryMakePocketFilletUnion(GeoVector candidateFloorOutward, ref BRepOperation.PocketFloorContext state)
        {
            if (candidateFloorOutward.IsNullVector())
                return null;

            candidateFloorOutward.Norm();
            Shell wedge = MakePocketFilletAddWedgeShellAlongPath(state.path, candidateFloorOutward, state.bossDirection, state.radius);
            if (wedge == null || wedge.OpenEdges.Length != 0)
                return null;

            Shell united = TryUnionPocketWedge(state.toRound, wedge);
            return united;
        }
    }
}
