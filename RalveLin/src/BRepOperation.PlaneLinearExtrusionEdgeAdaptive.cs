/*
 * Rounds one edge where a plane face meets a linear-extrusion face, and provides helpers for
 * pocket fillets swept along a path. The single-edge routine collects adaptive fillet sections
 * along the edge and turns their tangent points into new boundary curves for the two neighbouring
 * faces. It then builds a fillet face, cuts or caps the faces at both ends, sews everything into a
 * shell, and repairs and checks that shell. The pocket helpers find two void directions from a
 * sampled point. They then sweep a cross-section made of an arc, or of two lines and an arc, along
 * each path curve. The movement that carries the cross-section from one path segment to the next
 * is built up step by step.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Tracing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Numerics;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization.Formatters.Binary;
using System.Runtime.Serialization.Json;
using System.Runtime.Versioning;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Text.Json;
using System.Threading.Tasks.Sources;
using System.Xml.Serialization;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns the rounded shell, or null on any rejection or exception. When traceLocal is
        /// set, the reason for a rejection is written to standard error.
        /// </summary>
        private static GeoObject.Shell TryRoundSinglePlaneLinearExtrusionEdgeAdaptiveForIxviTo(GeoObject.Shell toRound, Edge edge, double radius, bool traceLocal = false)
        {
            // Every rejection goes through this helper, so each early exit can be written as
            // `return Reject(...)`. It logs only when tracing is on and always yields null.
            GeoObject.Shell Reject(string reason)
            {
                if (traceLocal) Console.Error.WriteLine("[RoundEdges plane-linear adaptive] reject: " + reason);
                return null;
            }

            // Both faces are required because the edge must border exactly two faces. A radius at
            // or below Precision.eps counts as invalid input.
            if (toRound == null || edge == null || edge.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null || edge.PrimaryFace == null || edge.SecondaryFace == null || radius <= Precision.eps)
                return Reject("invalid input");

            GeoObject.Face commonFace = null;
            GeoObject.Face surfFace = null;
            // Either face may be the plane. An edge between two planes, or between two extrusion
            // surfaces, falls through to the rejection below.
            if (edge.PrimaryFace.Surface is GeoObject.PlaneSurface && edge.SecondaryFace.Surface is GeoObject.SurfaceOfLinearExtrusion)
            {
                commonFace = edge.PrimaryFace;
                surfFace = edge.SecondaryFace;
            }
            else if (edge.SecondaryFace.Surface is GeoObject.PlaneSurface && edge.PrimaryFace.Surface is GeoObject.SurfaceOfLinearExtrusion)
            {
                commonFace = edge.SecondaryFace;
                surfFace = edge.PrimaryFace;
            }
            else
            {
                return Reject("not plane-linear-extrusion");
            }

            // Exceptions anywhere in the construction return null. They are logged with the full
            // exception text, not through Reject.
            try
            {
                // The curve is cloned so that reversing it below does not change the edge's own
                // curve.
                GeoObject.ICurve oriented = edge.Curve3D.Clone();
                if (oriented == null)
                    return Reject("selected curve clone failed");

                // Chooses the orientation by summed endpoint distances. Example: start at Vertex2
                // and end at Vertex1 on a curve of length L gives sameDirection ≈ 2L and
                // reverseDirection ≈ 0, so the clone is reversed. On a tie the curve is kept as it
                // is.
                double sameDirection = (oriented.StartPoint | edge.Vertex1.Position) + (oriented.EndPoint | edge.Vertex2.Position);
                double reverseDirection = (oriented.StartPoint | edge.Vertex2.Position) + (oriented.EndPoint | edge.Vertex1.Position);
                if (reverseDirection < sameDirection)
                    oriented.Reverse();

                // Wraps the single curve in a path so the section collector, which takes a path
                // and an edge list, serves one edge as well.
                GeoObject.Path edgePath = GeoObject.Path.Construct();
                if (!edgePath.Set(new GeoObject.ICurve[] { oriented }))
                    return Reject("single edge path failed");

                List<Edge> selectedEdges = new List<Edge>() { edge };
                List<IxviToAdaptiveFilletSection> sections;
                Dictionary<Edge, List<IxviToAdaptiveFilletSection>> sectionsByEdge;
                // The collector fills both a flat list and a per-edge dictionary. Here the flat
                // list is read only for the success trace.
                if (!TryCollectExistingFilletAdaptiveSectionsForIxviTo(toRound, commonFace, selectedEdges, edgePath, radius, out sections, out sectionsByEdge, false, traceLocal))
                    return Reject("adaptive sections failed");

                List<IxviToAdaptiveFilletSection> edgeSections;
                // At least two sections are needed. The first and last sections are used later for
                // the start and end cuts.
                if (!sectionsByEdge.TryGetValue(edge, out edgeSections) || edgeSections == null || edgeSections.Count < 2)
                    return Reject("edge sections missing");

                // Common tangent points go onto the plane face and other tangent points onto the
                // extrusion face. These parameter curves become the new boundary where the edge
                // was.
                RalveLin.Curve2D.ICurve2D commonOnCommonFace = MakeSectionCurve2DOnFaceForIxviTo(commonFace, edgeSections, section => section.CommonTangent);
                if (commonOnCommonFace == null)
                    return Reject("common tangent pcurve failed");
                RalveLin.Curve2D.ICurve2D otherOnSurfFace = MakeSectionCurve2DOnFaceForIxviTo(surfFace, edgeSections, section => section.OtherTangent);
                if (otherOnSurfFace == null)
                    return Reject("other tangent pcurve failed");

                // Keyed by the original edge, so the replacement helpers know which boundary part
                // to substitute.
                Dictionary<Edge, RalveLin.Curve2D.ICurve2D> commonTrims = new Dictionary<Edge, RalveLin.Curve2D.ICurve2D>() { { edge, commonOnCommonFace } };
                Dictionary<Edge, RalveLin.Curve2D.ICurve2D> otherTrims = new Dictionary<Edge, RalveLin.Curve2D.ICurve2D>() { { edge, otherOnSurfFace } };

                // The tolerance scales with the radius but never falls below Precision.eps * 1000.
                // For example, radius 5 gives 5e-6 unless that floor is larger.
                double localPrecision = Math.Max(radius * 1e-6, Precision.eps * 1000);
                // The trim-transition variant is tried first. The plain boundary replacement is
                // used only if it yields null.
                GeoObject.Face commonReplacement = MakeFaceReplacingBoundaryCurves2DTrimTransitionsForIxviTo(commonFace, commonTrims, localPrecision, "IxviTo PlaneLinearAdaptiveLocal common");
                if (commonReplacement == null)
                    commonReplacement = MakeFaceReplacingBoundaryCurves2DForIxviTo(commonFace, commonTrims, "IxviTo PlaneLinearAdaptiveLocal common fallback");
                if (commonReplacement == null)
                    return Reject("common replacement face failed");
                GeoObject.Face surfReplacement = MakeFaceReplacingBoundaryCurves2DTrimTransitionsForIxviTo(surfFace, otherTrims, localPrecision, "IxviTo PlaneLinearAdaptiveLocal other");
                if (surfReplacement == null)
                    surfReplacement = MakeFaceReplacingBoundaryCurves2DForIxviTo(surfFace, otherTrims, "IxviTo PlaneLinearAdaptiveLocal other fallback");
                if (surfReplacement == null)
                    return Reject("other replacement face failed");

                // Every section must carry the same number of arc points, at least two, because
                // the smooth face builder receives one shared count. For example, counts 9, 9, 7
                // are rejected at the third section.
                int arcPointCount = 0;
                for (int i = 0; i < edgeSections.Count; i++)
                {
                    if (edgeSections[i]?.ArcPoints == null || edgeSections[i].ArcPoints.Length < 2)
                        return Reject("arc points missing");
                    if (arcPointCount == 0)
                        arcPointCount = edgeSections[i].ArcPoints.Length;
                    else if (edgeSections[i].ArcPoints.Length != arcPointCount)
                        return Reject("arc point count mismatch");
                }

                // The degenerate-sphere face is tried first. If it succeeds, the end caps are
                // clones of the first and last section arcs and may be null when those arcs are
                // missing. Otherwise the smooth builder supplies the caps through its out
                // parameters.
                GeoObject.Face filletFace = MakeExistingFilletDegenerateSphereFaceForIxviTo(commonFace, edgeSections, radius, "IxviTo PlaneLinearAdaptiveLocal");
                GeoObject.ICurve startEndCap = null;
                GeoObject.ICurve endStartCap = null;
                if (filletFace != null)
                {
                    startEndCap = edgeSections[0].ArcCurve?.Clone();
                    endStartCap = edgeSections[edgeSections.Count - 1].ArcCurve?.Clone();
                }
                else
                {
                    filletFace = MakeExistingFilletAdaptiveSmoothFaceForIxviTo(edgeSections, arcPointCount, "IxviTo PlaneLinearAdaptiveLocal", out startEndCap, out endStartCap);
                }
                if (filletFace == null)
                    return Reject("smooth fillet face failed");
                // Failures while copying attributes are ignored. They do not stop the rounding.
                try { filletFace.CopyAttributes(commonFace); } catch { }

                // The two replaced faces are left out of the rebuild below and are also passed to
                // the endpoint face search.
                HashSet<GeoObject.Face> facesToReplace = new HashSet<GeoObject.Face>() { commonFace, surfFace };
                Dictionary<GeoObject.Face, List<Shapes.SimpleShape>> endpointCuts = new Dictionary<GeoObject.Face, List<Shapes.SimpleShape>>();
                List<GeoObject.Face> endpointCapFaces = new List<GeoObject.Face>();

                // Tries four searches in order: with the cap curve at local precision, without it,
                // then both again at a relaxed precision. Relaxed precision is max(localPrecision,
                // radius * 1e-4); radius 5 gives 5e-4 instead of 5e-6. If none of these searches
                // succeeds, a cap face is built instead.
                bool AddEndpointCut(IxviToAdaptiveFilletSection section, GeoObject.ICurve boundaryCurve, string label)
                {
                    Shapes.SimpleShape cutShape;
                    GeoObject.Face endpointFace = FindExistingFilletEndpointFaceForIxviTo(toRound, commonFace, facesToReplace, section, boundaryCurve, localPrecision, out cutShape);
                    if ((endpointFace == null || cutShape == null) && boundaryCurve != null)
                        endpointFace = FindExistingFilletEndpointFaceForIxviTo(toRound, commonFace, facesToReplace, section, null, localPrecision, out cutShape);
                    if (endpointFace == null || cutShape == null)
                    {
                        double relaxedPrecision = Math.Max(localPrecision, radius * 0.0001);
                        endpointFace = FindExistingFilletEndpointFaceForIxviTo(toRound, commonFace, facesToReplace, section, boundaryCurve, relaxedPrecision, out cutShape);
                        if ((endpointFace == null || cutShape == null) && boundaryCurve != null)
                            endpointFace = FindExistingFilletEndpointFaceForIxviTo(toRound, commonFace, facesToReplace, section, null, relaxedPrecision, out cutShape);
                    }
                    // A cap face found here is added to the shell later. The method then returns
                    // true, so a missing cut alone does not reject the rounding.
                    if (endpointFace == null || cutShape == null)
                    {
                        GeoObject.Face fallbackFace = MakeExistingFilletAdaptiveEndpointCapFaceForIxviTo(section, boundaryCurve);
                        if (fallbackFace != null)
                        {
                            try { fallbackFace.CopyAttributes(commonFace); } catch { }
                            endpointCapFaces.Add(fallbackFace);
                            if (traceLocal) Console.Error.WriteLine("[RoundEdges plane-linear adaptive] endpoint cap fallback " + label + " face=" + IxviToFaceBrief(fallbackFace));
                            return true;
                        }
                        if (traceLocal && section != null) Console.Error.WriteLine("[RoundEdges plane-linear adaptive] endpoint cut failed " + label + " corner=(" + section.Corner.x.ToString("R", CultureInfo.InvariantCulture) + "," + section.Corner.y.ToString("R", CultureInfo.InvariantCulture) + "," + section.Corner.z.ToString("R", CultureInfo.InvariantCulture) + ") common=(" + section.CommonTangent.x.ToString("R", CultureInfo.InvariantCulture) + "," + section.CommonTangent.y.ToString("R", CultureInfo.InvariantCulture) + "," + section.CommonTangent.z.ToString("R", CultureInfo.InvariantCulture) + ") other=(" + section.OtherTangent.x.ToString("R", CultureInfo.InvariantCulture) + "," + section.OtherTangent.y.ToString("R", CultureInfo.InvariantCulture) + "," + section.OtherTangent.z.ToString("R", CultureInfo.InvariantCulture) + ")");
                        return false;
                    }
                    // Cuts are grouped per face. One face can receive both the start cut and the
                    // end cut.
                    AddCutShape(endpointCuts, endpointFace, cutShape);
                    if (traceLocal) Console.Error.WriteLine("[RoundEdges plane-linear adaptive] endpoint cut " + label + " face=" + IxviToFaceBrief(endpointFace) + " area=" + Math.Abs(cutShape.Area).ToString("G17"));
                    return true;
                }

                // The start is handled before the end, and a failure at either end rejects the
                // whole rounding.
                if (!AddEndpointCut(edgeSections[0], startEndCap, "start")) return Reject("start endpoint cut failed");
                if (!AddEndpointCut(edgeSections[edgeSections.Count - 1], endStartCap, "end")) return Reject("end endpoint cut failed");

                // Faces with cuts are checked first, so a face that is both cut and replaced takes
                // the cut branch. Faces marked for replacement with no cut are dropped, and all
                // other faces are cloned.
                List<GeoObject.Face> rebuilt = new List<GeoObject.Face>();
                foreach (GeoObject.Face original in toRound.Faces)
                {
                    if (original == null)
                        continue;
                    List<Shapes.SimpleShape> cuts;
                    if (endpointCuts.TryGetValue(original, out cuts))
                    {
                        // Each cut is subtracted in turn from the face area. A null difference
                        // aborts everything, an empty remainder drops the face, and each separate
                        // piece left over becomes its own face.
                        Shapes.CompoundShape remaining = new Shapes.CompoundShape(new Shapes.SimpleShape[] { original.Area.Clone() });
                        for (int cutIndex = 0; cutIndex < cuts.Count; cutIndex++)
                        {
                            remaining = Shapes.CompoundShape.Difference(remaining, new Shapes.CompoundShape(new Shapes.SimpleShape[] { cuts[cutIndex] }), localPrecision);
                            if (remaining == null)
                                return Reject("endpoint remaining face difference failed");
                        }
                        if (!remaining.Empty)
                        {
                            for (int shapeIndex = 0; shapeIndex < remaining.SimpleShapes.Length; shapeIndex++)
                            {
                                GeoObject.Face remainingFace = MakeRemainingFaceAfterCutForIxviTo(original, remaining.SimpleShapes[shapeIndex]);
                                if (remainingFace != null)
                                    rebuilt.Add(remainingFace);
                            }
                        }
                    }
                    else if (!facesToReplace.Contains(original))
                    {
                        GeoObject.Face cloned = original.Clone() as GeoObject.Face;
                        if (cloned != null)
                            rebuilt.Add(cloned);
                    }
                }

                // The replacement faces, the fillet face and any fallback caps are appended after
                // the rebuilt original faces.
                rebuilt.Add(commonReplacement);
                rebuilt.Add(surfReplacement);
                rebuilt.Add(filletFace);
                rebuilt.AddRange(endpointCapFaces);

                // Sewing tolerance is max(radius * 1e-5, Precision.eps * 10000), ten times the
                // radius-based local tolerance.
                double shellPrecision = Math.Max(radius * 1e-5, Precision.eps * 10000);
                // If the chamfer sewing helper yields null, MakeShell is tried instead; an
                // exception there also leaves the result null.
                GeoObject.Shell result = SewChamferFacesForIxviTo(rebuilt, "IxviTo PlaneLinearAdaptiveLocal", true);
                if (result == null)
                {
                    try { result = GeoObject.Shell.MakeShell(rebuilt.ToArray(), true); } catch { result = null; }
                }
                if (result == null)
                    return Reject("sewing produced null");

                // A repair ladder where each stage runs only while open edges remain. The edge
                // cache is cleared after each stage so that OpenEdges is recomputed. For example,
                // radius 2 gives shellPrecision 2e-5, generous 2e-3, maxBoundaryError 0.01 and
                // last resort 2e-3.
                try
                {
                    if (result.OpenEdges.Length != 0)
                    {
                        TrySplitOpenEdgesAtInteriorVertices(result, shellPrecision, true);
                        result.ClearEdgeCache();
                    }
                    if (result.OpenEdges.Length != 0)
                    {
                        TryConnectOpenEdgePairsWithTolerance(result, shellPrecision, true, null);
                        NormalizeFaceVerticesByPosition(result.Faces, shellPrecision);
                        result.ClearEdgeCache();
                    }
                    if (result.OpenEdges.Length != 0)
                    {
                        double generousPrecision = Math.Max(shellPrecision * 100.0, radius * 0.0001);
                        double maxBoundaryError = Math.Max(generousPrecision, radius * 0.005);
                        TryConnectBestOpenEdgePairsWithTolerance(result, generousPrecision, maxBoundaryError, "IxviTo PlaneLinearAdaptiveLocal");
                        result.ClearEdgeCache();
                    }
                    // The last-resort step applies only when exactly two open edges are left.
                    if (result.OpenEdges.Length == 2)
                    {
                        double lastResortPrecision = Math.Max(shellPrecision * 100.0, radius * 0.001);
                        TryShareTwoEndpointMatchedOpenEdgesForIxviTo(result, lastResortPrecision, "IxviTo PlaneLinearAdaptiveLocal");
                        result.ClearEdgeCache();
                    }
                    try { result.RecalcVertices(); } catch { }
                    try { result.AssertOutwardOrientation(); } catch { }
                }
                catch { }

                // int.MaxValue marks a count that could not be read. The rejection message reports
                // it as "unknown".
                int openCount = int.MaxValue;
                try { openCount = result.OpenEdges.Length; } catch { }
                if (openCount != 0 || !result.IsClosed)
                {
                    if (traceLocal)
                    {
                        try
                        {
                            Edge[] open = result.OpenEdges;
                            // The trace lists at most the first 20 open edges.
                            int limit = Math.Min(open.Length, 20);
                            for (int i = 0; i < limit; ++i)
                            {
                                Edge oe = open[i];
                                if (oe == null || oe.Curve3D == null)
                                    continue;
                                Console.Error.WriteLine("[RoundEdges plane-linear adaptive] open[" + i.ToString() + "] curve=" + oe.Curve3D.GetType().Name + " p0=(" + oe.Vertex1.Position.x.ToString("R", CultureInfo.InvariantCulture) + "," + oe.Vertex1.Position.y.ToString("R", CultureInfo.InvariantCulture) + "," + oe.Vertex1.Position.z.ToString("R", CultureInfo.InvariantCulture) + ") p1=(" + oe.Vertex2.Position.x.ToString("R", CultureInfo.InvariantCulture) + "," + oe.Vertex2.Position.y.ToString("R", CultureInfo.InvariantCulture) + "," + oe.Vertex2.Position.z.ToString("R", CultureInfo.InvariantCulture) + ") primary=" + IxviToFaceBrief(oe.PrimaryFace) + " secondary=" + IxviToFaceBrief(oe.SecondaryFace));
                            }
                        }
                        catch { }
                    }
                    return Reject("open=" + (openCount == int.MaxValue ? "unknown" : openCount.ToString()) + " closed=" + result.IsClosed.ToString());
                }
                // A shell that fails the consistency check gets one rebuild attempt before it is
                // rejected.
                if (!result.CheckConsistency())
                {
                    GeoObject.Shell repairedShell = TryRebuildClosedShellForIxviTo(result, true);
                    if (repairedShell != null)
                        result = repairedShell;
                    else
                    {
                        TraceInconsistentFacesForIxviTo(result, "[RoundEdges] plane-linear adaptive local");
                        return Reject("inconsistent");
                    }
                }

                // The volume guard runs only when both volumes exceed Precision.eps. It rejects
                // results more than 0.1% larger or less than half of the original; for an original
                // volume of 100, only 50 to 100.1 passes.
                double originalVolume = 0.0;
                double resultVolume = 0.0;
                try { originalVolume = Math.Abs(toRound.Volume(Precision.eps)); } catch { }
                try { resultVolume = Math.Abs(result.Volume(Precision.eps)); } catch { }
                if (originalVolume > Precision.eps && resultVolume > Precision.eps)
                {
                    if (resultVolume > originalVolume * 1.001 || resultVolume < originalVolume * 0.5)
                        return Reject("volume guard original=" + originalVolume.ToString("G17") + " result=" + resultVolume.ToString("G17"));
                }

                if (traceLocal) Console.Error.WriteLine("[RoundEdges plane-linear adaptive] succeeded faces=" + result.Faces.Length.ToString() + " sections=" + sections.Count.ToString() + " volume=" + resultVolume.ToString("G17"));
                return result;
            }
            catch (Exception ex)
            {
                if (traceLocal) Console.Error.WriteLine("[RoundEdges plane-linear adaptive] exception: " + ex.ToString());
                return null;
            }
        }

        /// <summary>
        /// Computes sections at parameters 0, 0.5 and 1 for each edge and path curve, paired by
        /// index, and discards the results. Any exception is swallowed. The edge count must equal
        /// the path's curve count or nothing is done.
        /// </summary>
        private static void WarmUpPocketFilletAdaptiveSectionsForOpenChain(GeoObject.Shell shell, GeoObject.Face commonFace, List<Edge> orderedEdges, GeoObject.Path path, double radius)
        {
            if (shell == null || commonFace == null || orderedEdges == null || path == null)
                return;
            if (orderedEdges.Count == 0 || orderedEdges.Count != path.CurveCount)
                return;
            try
            {
                GeoObject.ICurve[] curves = path.Curves;
                for (int i = 0; i < curves.Length; ++i)
                {
                    GeoObject.ICurve curve = curves[i];
                    Edge edge = orderedEdges[i];
                    if (curve == null || edge == null)
                        continue;
                    MakePocketFilletAdaptiveSection(shell, commonFace, edge, curve, 0.0, radius);
                    MakePocketFilletAdaptiveSection(shell, commonFace, edge, curve, 0.5, radius);
                    MakePocketFilletAdaptiveSection(shell, commonFace, edge, curve, 1.0, radius);
                }
            }
            catch { }
        }

        /// <summary>
        /// Builds a closed shell from a cross-section at the path start made of two lines and an
        /// arc. The cross-section is swept along every path curve and capped at both ends. Any
        /// failure, or any open edge after sewing, returns null.
        /// </summary>
        private static GeoObject.Shell MakePocketFilletAddWedgeShellAlongPathSegmented(GeoObject.Path path, GeoVector primaryVoidDirection, GeoVector secondaryVoidDirection, double radius)
        {
            if (path == null || path.CurveCount < 1)
                return null;

            try
            {
                GeoPoint pathStart = path.StartPoint;
                if (primaryVoidDirection.IsNullVector() || secondaryVoidDirection.IsNullVector())
                    return null;
                primaryVoidDirection.Norm();
                secondaryVoidDirection.Norm();

                double shortSide;
                double longSide;
                if (!TryGetPocketFilletDimensions(primaryVoidDirection, secondaryVoidDirection, radius, out shortSide, out longSide))
                    return null;

                // The two line ends lie shortSide along each void direction from the path start.
                // The arc centre lies longSide along the sum of both directions.
                GeoPoint wallStart = pathStart + shortSide * primaryVoidDirection;
                GeoPoint floorStart = pathStart + shortSide * secondaryVoidDirection;
                GeoPoint tangentCorner = pathStart + longSide * (primaryVoidDirection + secondaryVoidDirection);
                GeoVector fromCorner1 = wallStart - tangentCorner;
                GeoVector fromCorner2 = floorStart - tangentCorner;
                if (fromCorner1.IsNullVector() || fromCorner2.IsNullVector())
                    return null;

                // The normal is perpendicular to the cross-section plane. yAxis = normal ×
                // fromCorner1 lies in that plane, so the arc starts along fromCorner1 and turns
                // toward fromCorner2.
                GeoVector normal = fromCorner1 ^ fromCorner2;
                if (normal.IsNullVector())
                    return null;
                normal.Norm();
                GeoVector yAxis = normal ^ fromCorner1;
                if (yAxis.IsNullVector())
                    return null;
                yAxis.Norm();

                // The dot product is clamped so Acos stays defined under rounding. For example,
                // perpendicular vectors give π/2. Angles of 0 or π are rejected because they are
                // degenerate.
                double sweepAngle = Math.Acos(Math.Max(-1.0, Math.Min(1.0, fromCorner1.Normalized * fromCorner2.Normalized)));
                if (sweepAngle <= Precision.eps || sweepAngle >= Math.PI)
                    return null;

                Plane startPlane = new Plane(tangentCorner, fromCorner1, yAxis);
                GeoObject.Ellipse arcCurve = GeoObject.Ellipse.Construct();
                arcCurve.SetArcPlaneCenterRadiusAngles(startPlane, tangentCorner, radius, 0.0, sweepAngle);

                // The third corner sits just behind the path start, opposite both void directions,
                // by max(radius * 0.01, Precision.eps * 1000); radius 3 gives 0.03. The loop runs
                // endPoint → wallStart → arc → floorStart → endPoint.
                double endOverhang = Math.Max(radius * 0.01, Precision.eps * 1000.0);
                GeoPoint endPoint = pathStart - endOverhang * primaryVoidDirection - endOverhang * secondaryVoidDirection;
                GeoObject.ICurve[] curvesAtStart = new GeoObject.ICurve[]
                {
                    GeoObject.Line.TwoPoints(endPoint, wallStart),
                    arcCurve,
                    GeoObject.Line.TwoPoints(floorStart, endPoint)
                };

                List<GeoObject.Face> faces = new List<GeoObject.Face>();
                GeoObject.Face startCap = MakePocketFilletWedgeCapFace(curvesAtStart);
                if (startCap == null)
                    return null;
                faces.Add(startCap);

                // Each segment gets three side faces, one for each cross-section curve. The
                // cross-section is first moved to the segment start by the movement built up so
                // far.
                GeoObject.ICurve[] pathCurves = path.Curves;
                ModOp sweptMovement = ModOp.Identity;
                for (int curveIndex = 0; curveIndex < pathCurves.Length; ++curveIndex)
                {
                    GeoObject.ICurve segment = pathCurves[curveIndex];
                    if (segment == null)
                        return null;

                    GeoObject.ICurve[] segmentFrom = CloneModifiedCurves(curvesAtStart, sweptMovement);
                    if (segmentFrom == null)
                        return null;

                    for (int curveAtStartIndex = 0; curveAtStartIndex < segmentFrom.Length; ++curveAtStartIndex)
                    {
                        GeoObject.Face sideFace = MakePocketFilletSideFaceAlongPart(segmentFrom[curveAtStartIndex], segment, radius, "segmented pocket wedge");
                        if (sideFace == null)
                            return null;
                        faces.Add(sideFace);
                    }

                    ModOp pathSegmentMovement;
                    if (!TryGetPocketFilletSegmentMovement(segment, out pathSegmentMovement))
                        return null;
                    // The earlier movement is applied first, then this segment's movement, so the
                    // cross-section follows the chain in order.
                    sweptMovement = pathSegmentMovement * sweptMovement;
                }

                // The end cap uses the same loop as the start cap and is reversed because it
                // closes the opposite end.
                GeoObject.ICurve[] lastCurves = CloneModifiedCurves(curvesAtStart, sweptMovement);
                if (lastCurves == null)
                    return null;
                GeoObject.Face endCap = MakePocketFilletWedgeCapFace(lastCurves);
                if (endCap == null)
                    return null;
                endCap.ReverseOrientation();
                faces.Add(endCap);

                GeoObject.Shell shell = SewChamferFacesForIxviTo(faces, "IxviTo PocketFilletSegmentedWedge", true);
                if (shell == null)
                    return null;
                if (shell.OpenEdges.Length != 0)
                    return null;
                return shell;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Samples the first path curve at parameter 0.05, inside the curve rather than at its end.
        /// If that throws, the path start and start direction are used. The in-plane direction
        /// perpendicular to the chain is passed on to the void-direction probe.
        /// </summary>
        private static bool TryGetOpenBoundaryChainPocketVoidDirections(GeoObject.Shell shell, GeoObject.Face commonPlaneFace, GeoObject.Path path, double radius, out GeoVector primaryVoidDirection, out GeoVector secondaryVoidDirection)
        {
            primaryVoidDirection = GeoVector.NullVector;
            secondaryVoidDirection = GeoVector.NullVector;
            if (shell == null || commonPlaneFace?.Surface == null || path == null || path.CurveCount == 0)
                return false;

            GeoObject.ICurve firstCurve = path.Curves[0];
            if (firstCurve == null)
                return false;
            GeoPoint startPoint;
            GeoVector chainTangent;
            try
            {
                startPoint = firstCurve.PointAt(0.05);
                chainTangent = firstCurve.DirectionAt(0.05);
            }
            catch
            {
                startPoint = path.StartPoint;
                chainTangent = firstCurve.StartDirection;
            }
            // A zero tangent falls back to the chord between the curve's endpoints.
            if (chainTangent.IsNullVector())
                chainTangent = firstCurve.EndPoint - firstCurve.StartPoint;
            if (chainTangent.IsNullVector())
                return false;
            chainTangent.Norm();

            GeoPoint2D startUV;
            GeoVector surfaceNormal;
            try
            {
                startUV = commonPlaneFace.Surface.PositionOf(startPoint);
                surfaceNormal = commonPlaneFace.Surface.GetNormal(startUV);
            }
            catch
            {
                return false;
            }
            if (surfaceNormal.IsNullVector())
                return false;
            surfaceNormal.Norm();

            // This cross product is perpendicular to both the face normal and the chain tangent,
            // so it lies in the plane face across the chain.
            GeoVector voidN = surfaceNormal ^ chainTangent;
            if (voidN.IsNullVector())
                voidN = chainTangent ^ surfaceNormal;
            if (voidN.IsNullVector())
                return false;
            voidN.Norm();

            GeoPoint probeOut;
            if (!TryGetPocketVoidDirections(shell, startPoint, surfaceNormal, radius, voidN, radius, out primaryVoidDirection, out secondaryVoidDirection, out probeOut))
                return false;
            return !primaryVoidDirection.IsNullVector() && !secondaryVoidDirection.IsNullVector();
        }

        /// <summary>
        /// Adds only the arc side faces, one per path curve, with no caps or line faces. The arc
        /// runs from the floor side toward the wall side. On failure, faces added before the
        /// failing curve stay in the caller's list.
        /// </summary>
        private static bool AddPocketFilletFacesAlongPath(List<GeoObject.Face> faces, GeoObject.Path path, GeoVector floorVoidDirection, GeoVector wallVoidDirection, double radius)
        {
            if (faces == null || path == null)
                return false;

            floorVoidDirection.Norm();
            wallVoidDirection.Norm();

            double shortSide;
            double longSide;
            if (!TryGetPocketFilletDimensions(floorVoidDirection, wallVoidDirection, radius, out shortSide, out longSide))
                return false;

            GeoPoint pathStart = path.StartPoint;
            GeoPoint floorStart = pathStart + shortSide * floorVoidDirection;
            GeoPoint wallStart = pathStart + shortSide * wallVoidDirection;
            GeoPoint tangentCorner = pathStart + longSide * (floorVoidDirection + wallVoidDirection);
            GeoVector fromCorner1 = floorStart - tangentCorner;
            GeoVector fromCorner2 = wallStart - tangentCorner;
            GeoVector normal = fromCorner1 ^ fromCorner2;
            if (fromCorner1.IsNullVector() || fromCorner2.IsNullVector() || normal.IsNullVector())
                return false;

            normal.Norm();
            GeoVector yAxis = normal ^ fromCorner1;
            if (yAxis.IsNullVector())
                return false;
            yAxis.Norm();
            double sweepAngle = Math.Acos(Math.Max(-1.0, Math.Min(1.0, fromCorner1.Normalized * fromCorner2.Normalized)));
            if (sweepAngle <= Precision.eps || sweepAngle >= Math.PI)
                return false;

            Plane startPlane = new Plane(tangentCorner, fromCorner1, yAxis);
            GeoObject.Ellipse arcCurve = GeoObject.Ellipse.Construct();
            arcCurve.SetArcPlaneCenterRadiusAngles(startPlane, tangentCorner, radius, 0.0, sweepAngle);

            GeoObject.ICurve[] pathCurves = path.Curves;
            ModOp sweptMovement = ModOp.Identity;
            int beforeCount = faces.Count;
            for (int curveIndex = 0; curveIndex < pathCurves.Length; ++curveIndex)
            {
                GeoObject.ICurve arcAtSegment = ((GeoObject.ICurve)arcCurve).CloneModified(sweptMovement);
                GeoObject.Face sideFace = MakePocketFilletSideFaceAlongPart(arcAtSegment, pathCurves[curveIndex], radius, "AddPocketFilletFacesAlongPath");
                if (sideFace == null)
                {
                    return false;
                }
                faces.Add(sideFace);

                GeoObject.ICurve segment = pathCurves[curveIndex];
            // Same start and end directions give a pure translation by the chord; a line from
            // (0,0,0) to (10,0,0) moves by (10,0,0). Otherwise Fit maps the start frame (tangent,
            // forwardZ, their cross) onto the same frame at the end.
            ModOp? segmentMovement = null;
                if (Precision.SameNotOppositeDirection(segment.StartDirection.Normalized, segment.EndDirection.Normalized))
                {
                    segmentMovement = ModOp.Translate(segment.EndPoint - segment.StartPoint);
                }
                else
                {
                    GeoVector forwardZ = segment.StartDirection ^ segment.EndDirection;
                    // Parallel start and end tangents give a null cross product. For a planar
                    // segment the plane normal is used instead.
                    if (Precision.IsNullVector(forwardZ) && (segment.GetPlanarState() == PlanarState.Planar))
                        forwardZ = segment.GetPlane().Normal;
                    if (forwardZ.IsNullVector())
                        return false;
                    forwardZ.Norm();
                    segmentMovement = ModOp.Fit(
                        segment.StartPoint,
                        new GeoVector[] { segment.StartDirection.Normalized, forwardZ, forwardZ ^ segment.StartDirection.Normalized },
                        segment.EndPoint,
                        new GeoVector[] { segment.EndDirection.Normalized, forwardZ, forwardZ ^ segment.EndDirection.Normalized });
                }
                sweptMovement = segmentMovement.Value * sweptMovement;
            }
            return faces.Count == beforeCount + pathCurves.Length;
        }

        /// <summary>
        /// Projects the point onto the segment with t = (p − start)·d / |d|². It succeeds only for
        /// t strictly inside (tolerance, 1 − tolerance) and a distance within tolerance. Example:
        /// start (0,0,0), end (10,0,0), point (4,0.0001,0), tolerance 0.001 gives t = 0.4 at
        /// distance 1e-4, so it returns true.
        /// </summary>
        private static bool TryLineParameterForPoint(GeoPoint start, GeoPoint end, GeoPoint point, double tolerance, out double parameter)
        {
            parameter = 0.0;
            GeoVector lineDirection = end - start;
            double lengthSquared = lineDirection * lineDirection;
            if (lengthSquared <= Precision.eps * Precision.eps)
                return false;

            parameter = (point - start) * lineDirection / lengthSquared;
            if (parameter <= tolerance || parameter >= 1.0 - tolerance)
                return false;

            GeoPoint mapped = start + parameter * lineDirection;
            return (mapped | point) <= tolerance;
        }
    }
}
