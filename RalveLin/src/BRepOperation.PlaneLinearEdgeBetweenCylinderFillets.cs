/*
 * Replaces one straight edge of a closed shell with a constant-radius round when each end of that
 * edge already runs into an existing cylindrical face. The edge must lie between two planes, or
 * between a plane and a linear extrusion parallel to the edge. The method builds a circular
 * section at the edge midpoint and sweeps it past both ends into an oversized fillet face. It then
 * finds where the fillet's tangent lines reach each cylinder, trims the plane, the extrusion and
 * the cylinders on a clone of the shell, and pairs and orients the new shared edges. Finally it
 * heals and validates the result. Any failed step returns null, so a caller gets either a fully
 * checked closed shell or nothing. The two local functions at the end read the method's own locals
 * (`planeFace`, `extrusionFace`, `corners`, `referenceCorner`, `precision`, `endCylinder`), so
 * those locals must be set before the functions are called.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {

        private static Shell TryRoundPlaneLinearEdgeBetweenExistingCylinderFilletsLocally(Shell toRound, Edge edge, double radius)
        {
            // Rejects null input, a radius no larger than `Precision.eps`, and an edge whose curve
            // is not a line usable for rounding, before any geometry is built.
            if (toRound == null || edge == null || radius <= Precision.eps || !TryGetRoundableStraightEdgeLine(edge, out _)) return null;
            // Tracing is on only when the environment variable named here equals "1", with case
            // ignored. The stopwatch is created only in that case, and `Trace` reads it only when
            // `traceEnabled` is true, so the null stopwatch is never dereferenced.
            bool traceEnabled = string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"), "1", StringComparison.OrdinalIgnoreCase);
            System.Diagnostics.Stopwatch stopwatch = traceEnabled ? System.Diagnostics.Stopwatch.StartNew() : null;
            void Trace(string message)
            {
                // Every trace line carries the milliseconds elapsed since the method started,
                // which lets the cost of each stage be read from the log.
                if (traceEnabled) IxviToConsoleWriteLine($"[RoundEdges two-existing-ends {stopwatch.ElapsedMilliseconds} ms] {message}");
            }
            // With two planar faces, the primary face plays the plane role and the secondary face
            // plays the extrusion role. In mixed mode each role goes to whichever face has the
            // matching surface type, in either order.
            bool planePlaneMode = edge.PrimaryFace?.Surface is PlaneSurface && edge.SecondaryFace?.Surface is PlaneSurface;
            Face planeFace = planePlaneMode ? edge.PrimaryFace : edge.PrimaryFace?.Surface is PlaneSurface ? edge.PrimaryFace : edge.SecondaryFace?.Surface is PlaneSurface ? edge.SecondaryFace : null;
            Face extrusionFace = planePlaneMode ? edge.SecondaryFace : edge.PrimaryFace?.Surface is SurfaceOfLinearExtrusion ? edge.PrimaryFace : edge.SecondaryFace?.Surface is SurfaceOfLinearExtrusion ? edge.SecondaryFace : null;
            var extrusion = extrusionFace?.Surface as SurfaceOfLinearExtrusion;
            // Outside plane-plane mode the second face must really be a
            // `SurfaceOfLinearExtrusion`, because its direction is checked against the edge and
            // its surface is used for the exact section.
            if (planeFace == null || extrusionFace == null || (!planePlaneMode && extrusion == null)) return null;
            if (planePlaneMode && !IxviToOldPlaneHasCylinderEndpoint(planeFace, edge) && IxviToOldPlaneHasCylinderEndpoint(extrusionFace, edge))
            { Face swap = planeFace; planeFace = extrusionFace; extrusionFace = swap; }
            // Plane-plane mode always takes the direct-trim path, in which the fillet meets the
            // cylinders without transition strips. In mixed mode, direct trim is used only when
            // the named environment variable equals "1".
            bool directExistingCylinderTrimRequested = planePlaneMode || string.Equals(Environment.GetEnvironmentVariable("IXVITO_FILLET_DIRECT_EXISTING_CYLINDER_TRIM"), "1", StringComparison.OrdinalIgnoreCase);
            bool alternateBoundaryHitRequested = string.Equals(Environment.GetEnvironmentVariable("IXVITO_FILLET_ALTERNATE_EXISTING_CYLINDER_HIT"), "1", StringComparison.OrdinalIgnoreCase);
            GeoPoint[] corners = { edge.Vertex1.Position, edge.Vertex2.Position };
            // A zero-length edge has no direction, so it is rejected before the direction is
            // normalized.
            GeoVector edgeVector = corners[1] - corners[0]; if (edgeVector.IsNullVector()) return null;
            // `edgeLength` is read before `Norm()`, because `edgeVector` is then used as a unit
            // direction for every projection along the edge.
            double edgeLength = edgeVector.Length; edgeVector.Norm();
            // The extrusion axis must be parallel to the edge: the absolute cosine of the angle
            // between them must be at least 0.99999999. That allows an angle of only about 1.4e-4
            // radians. Otherwise the extruded section would not stay constant along the edge.
            if (!planePlaneMode) { var axis = extrusion.Direction; if (axis.IsNullVector()) return null; axis.Norm(); if (Math.Abs(axis * edgeVector) < 0.99999999) return null; }
            // The midpoint of the edge is where the cross-section is solved, and it is the origin
            // for all later "toward this end" directions.
            var referenceCorner = MidPoint(corners[0], corners[1]);
            // Each face must yield an in-face direction that points away from the edge at the
            // midpoint. These two directions span the corner that the section arc rounds.
            if (!TryGetInwardDirectionOnAnyFace(planeFace, edge, referenceCorner, edgeVector, out GeoVector planeInward) || !TryGetInwardDirectionOnAnyFace(extrusionFace, edge, referenceCorner, edgeVector, out GeoVector extrusionInward)) return null;
            // The working tolerance scales with the radius but has a floor. For radius 2 the first
            // term is 2e-5, and the floor of 1000 times `Precision.eps` applies only when that is
            // larger.
            double precision = Math.Max(radius * 1e-5, Precision.eps * 1000), eL, eR;
            bool ok;
            GeoPoint O, pP, pQ;
            if (planePlaneMode)
            {
                // For two planes the section is closed-form. The tangent points lie at distance
                // `eL` along each inward direction, and the center lies at `eR` times the sum of
                // the two inward vectors from the midpoint.
                ok = TryGetPocketFilletDimensions(planeInward, extrusionInward, radius, out eL, out eR);
                O = referenceCorner + eR * (planeInward + extrusionInward);
                pP = referenceCorner + eL * planeInward;
                pQ = referenceCorner + eL * extrusionInward;
            }
            else ok = IxviToTryBuildExactLineExtrusionSectionFillet(extrusion, extrusionFace, referenceCorner, edgeVector, planeInward, extrusionInward, radius, precision, out O, out pP, out pQ);
            if (!ok) { Trace("reject: exact central section failed"); return null; }
            var endCylinder = new Face[2]; var mainFirst = new Edge[2]; var mainSecond = new Edge[2]; var mainSecondSupport = new Edge[2]; var oldPlaneSupport = new Face[2];
            // Both ends must show the full existing-cylinder topology: a cylinder at the end
            // vertex, with boundary edges against both the plane face and the extrusion face. If
            // either end lacks it, the whole operation is abandoned.
            for (int index = 0; index < 2; ++index)
                if (!TryFindCompleteExistingCylinderEnd(toRound, edge, corners[index], out endCylinder[index], out mainFirst[index], out mainSecond[index], out mainSecondSupport[index], out oldPlaneSupport[index]))
                { Trace($"reject: complete cylinder/support topology missing at endpoint {index}"); return null; }
            // `wp` and `wq` are the radius vectors from the center to the two tangent points.
            // Either being zero means the center sits on a tangent point.
            GeoVector wp = pP - O, wq = pQ - O;
            if (wp.IsNullVector() || wq.IsNullVector()) return null;
            // `normal` is `wp ^ wq` and `tangent` is `normal ^ wp`. By the triple product,
            // `tangent` has a positive component along `wq`. So in the plane built from `wp` and
            // `tangent`, an angle sweeping from 0 up to `sweep` runs from `pP` to `pQ`.
            var normal = wp ^ wq;
            if (normal.IsNullVector()) return null; normal.Norm();
            var tangent = normal ^ wp;
            if (tangent.IsNullVector()) return null; tangent.Norm();
            // The cosine is clamped to [-1, 1] so that rounding cannot push `Math.Acos` into NaN.
            // For two perpendicular planes the sweep is π/2. A zero sweep or a half-turn gives no
            // usable arc.
            double sweep = Math.Acos(Math.Max(-1, Math.Min(1, wp.Normalized * wq.Normalized)));
            if (sweep <= Precision.eps || sweep >= Math.PI) return null;
            var sectionArc = Ellipse.Construct();
            // The arc uses the requested `radius` and is centered at `O`, starting at angle 0
            // toward `pP`.
            sectionArc.SetArcPlaneCenterRadiusAngles(new Plane(O, wp, tangent), O, radius, 0, sweep);
            double cylinderRadius = radius;
            // The largest end-cylinder radius, or the fillet radius if that is larger, sets how
            // far the sweep must run past each end to cross the cylinders.
            for (int i = 0; i < 2; ++i) cylinderRadius = Math.Max(cylinderRadius, ((ICylinder)endCylinder[i].Surface).Radius);
            // The sweep overshoots each end by 1.5 times the cylinder radius plus the fillet
            // radius. For example, with edge length 10, radius 1 and cylinder radius 2,
            // `extension` is 4, `startAlong` is -9 and `pathLength` is 18. The fillet surface then
            // reaches 4 units past each corner, and trimming cuts it instead of needing exact
            // ends.
            double extension = cylinderRadius * 1.5 + radius; double startAlong = -0.5 * edgeLength - extension; double pathLength = edgeLength + 2 * extension;
            // The midpoint section is translated backward along the edge to the start of the
            // oversized sweep.
            ICurve section = ((ICurve)sectionArc).CloneModified(ModOp.Translate(startAlong * edgeVector)); if (section == null) return null;
            // Extruding the translated arc along the edge direction gives the untrimmed fillet
            // face. Only its surface is reused later; its boundary comes from the cut shapes.
            Face fillet = Make3D.ExtrudeCurveToFace(section, Line.TwoPoints(section.StartPoint, section.StartPoint + pathLength * edgeVector)); if (fillet?.Surface == null) return null;
            var transitions = new IxviToExistingCylinderEndTransition[2];
            var oldPlaneHit = new GeoPoint[2]; var oldExtrusionSupportHit = new GeoPoint[2];
            // At each end, the fillet's tangent line on the plane and its tangent line on the
            // extrusion are followed toward that end until they reach the existing cylinder's
            // boundary on that support.
            for (int index = 0; index < 2; ++index)
                if (!TryFindExistingCylinderOldSupportHit(index, pP, planeFace, mainFirst[index], alternateBoundaryHitRequested, out oldPlaneHit[index]) || !TryFindExistingCylinderOldSupportHit(index, pQ, extrusionFace, mainSecond[index], alternateBoundaryHitRequested, out oldExtrusionSupportHit[index]))
                { Trace($"reject: support/cylinder generator hit failed endpoint {index}"); return null; }
            // The distance along the edge between the two ends' hits on the same support is the
            // length of that tangent line still free of both cylinders. The smaller of the
            // plane-side and extrusion-side spans limits both transitions.
            double fillet0Span = Math.Abs((oldPlaneHit[1] - oldPlaneHit[0]) * edgeVector);
            double fillet1Span = Math.Abs((oldExtrusionSupportHit[1] - oldExtrusionSupportHit[0]) * edgeVector);
            double sameSurfaceSpan = Math.Min(fillet0Span, fillet1Span);
            // An existing cylinder fillet can consume the full incoming edge
            // span. Clamp both transition directions to the paired
            // same-generator span, leaving a subsegment of this plane edge.
            double adaptiveMaximum = Math.Min(edgeLength * 0.45, sameSurfaceSpan * 0.4);
            // The limit is the smaller of 45% of the edge length and 40% of the free span. For
            // example, edge length 10 and span 6 give min(4.5, 2.4) = 2.4. A limit that is not
            // finite, or not above ten times `precision`, leaves no room for two non-overlapping
            // transitions.
            if (!double.IsFinite(adaptiveMaximum) || adaptiveMaximum <= precision * 10) { Trace("reject: no non-overlapping transition span"); return null; }
            Trace("adaptive transition max=" + adaptiveMaximum.ToString("G17") + " available=" + sameSurfaceSpan.ToString("G17"));
            for (int index = 0; index < 2; ++index)
            {
                // This direction points from the edge midpoint toward the corner at this end, so
                // each transition is built heading outward along the edge.
                GeoVector inward = corners[index] - referenceCorner; inward.Norm();
                if (!IxviToTryBuildExistingCylinderEndTransition(endCylinder[index], planeFace, oldPlaneSupport[index], fillet, oldPlaneHit[index], oldExtrusionSupportHit[index], inward, radius, adaptiveMaximum, precision, directExistingCylinderTrimRequested, Trace, out transitions[index]))
                { Trace($"reject: transition build failed endpoint {index}"); return null; }
                transitions[index].EndIndex = index; transitions[index].Corner = corners[index]; transitions[index].FirstSupportBoundary = mainFirst[index]; transitions[index].SecondSupportBoundary = mainSecondSupport[index];
            }
            // The original edge line is one side of the plane and extrusion cuts. The two rails
            // join the transition points on each support: the upper points in direct mode, the
            // lower points otherwise.
            var fillet0ProjectedBoundary = Line.TwoPoints(corners[0], corners[1]);
            var fillet1ProjectedBoundary = Line.TwoPoints(directExistingCylinderTrimRequested ? transitions[0].UpperFirst : transitions[0].LowerFirst, directExistingCylinderTrimRequested ? transitions[1].UpperFirst : transitions[1].LowerFirst);
            var fillet2ProjectedBoundary = Line.TwoPoints(directExistingCylinderTrimRequested ? transitions[0].UpperSecond : transitions[0].LowerSecond, directExistingCylinderTrimRequested ? transitions[1].UpperSecond : transitions[1].LowerSecond);
            var fillet0RetainedMainSupport = new ICurve[2]; var fillet2RetainedMainSupport = new ICurve[2]; var fillet0RetainedOldSupport = new ICurve[2]; var fillet2RetainedOldSupport = new ICurve[2]; var extrusionRetainedOldSupport = new ICurve[2];
            for (int index = 0; index < 2; ++index)
            {
                // For each boundary edge at this end, the far vertex is the one farther from the
                // corner; on equal distances `Vertex2` is taken. The retained piece runs from that
                // vertex to the new transition point.
                GeoPoint planeFar = (mainFirst[index].Vertex1.Position | corners[index]) <= (mainFirst[index].Vertex2.Position | corners[index]) ? mainFirst[index].Vertex2.Position : mainFirst[index].Vertex1.Position;
                GeoPoint extrusionFar = (mainSecond[index].Vertex1.Position | corners[index]) <= (mainSecond[index].Vertex2.Position | corners[index]) ? mainSecond[index].Vertex2.Position : mainSecond[index].Vertex1.Position;
                GeoPoint supportFar = (mainSecondSupport[index].Vertex1.Position | corners[index]) <= (mainSecondSupport[index].Vertex2.Position | corners[index]) ? mainSecondSupport[index].Vertex2.Position : mainSecondSupport[index].Vertex1.Position;
                fillet0RetainedMainSupport[index] = IxviToRebuildStableFaceIntersectionBoundary(mainFirst[index], corners[index], transitions[index].UpperFirst, precision, Trace);
                fillet2RetainedMainSupport[index] = IxviToRebuildStableFaceIntersectionBoundary(mainSecond[index], corners[index], transitions[index].UpperSecond, precision, Trace);
                fillet0RetainedOldSupport[index] = IxviToRebuildStableFaceIntersectionBoundary(mainFirst[index], planeFar, transitions[index].UpperFirst, precision, Trace);
                fillet2RetainedOldSupport[index] = IxviToRebuildStableFaceIntersectionBoundary(mainSecond[index], extrusionFar, transitions[index].UpperSecond, precision, Trace);
                extrusionRetainedOldSupport[index] = IxviToRebuildStableFaceIntersectionBoundary(mainSecondSupport[index], supportFar, transitions[index].UpperSecond, precision, Trace);
                // All five rebuilt curves are needed at both ends, because every one of them
                // either closes a cut loop or is matched between two faces.
                if (fillet0RetainedMainSupport[index] == null || fillet2RetainedMainSupport[index] == null || fillet0RetainedOldSupport[index] == null || fillet2RetainedOldSupport[index] == null || extrusionRetainedOldSupport[index] == null)
                { Trace($"reject: existing support boundary trim failed endpoint {index}"); return null; }
            }
            // Each cut is one closed loop projected onto the face: the original edge, the
            // corner-side boundary at end 1, the rail, and the corner-side boundary at end 0. In
            // transition mode the transition's side boundary sits between each boundary piece and
            // the rail. The loop order must stay continuous for the projected shape to close.
            SimpleShape planeCut = directExistingCylinderTrimRequested ? MakeProjectedCutShape(planeFace, new ICurve[] { fillet0ProjectedBoundary, fillet0RetainedMainSupport[1], fillet1ProjectedBoundary, fillet0RetainedMainSupport[0] }) : MakeProjectedCutShape(planeFace, new ICurve[] { fillet0ProjectedBoundary, fillet0RetainedMainSupport[1], transitions[1].FirstSideBoundary, fillet1ProjectedBoundary, transitions[0].FirstSideBoundary, fillet0RetainedMainSupport[0] });
            SimpleShape extrusionCut = directExistingCylinderTrimRequested ? MakeProjectedCutShape(extrusionFace, new ICurve[] { fillet0ProjectedBoundary, fillet2RetainedMainSupport[1], fillet2ProjectedBoundary, fillet2RetainedMainSupport[0] }) : MakeProjectedCutShape(extrusionFace, new ICurve[] { fillet0ProjectedBoundary, fillet2RetainedMainSupport[1], transitions[1].SecondSideBoundary, fillet2ProjectedBoundary, transitions[0].SecondSideBoundary, fillet2RetainedMainSupport[0] });
            SimpleShape filletCut;
            if (directExistingCylinderTrimRequested)
            {
                // In direct mode the fillet cut is built in the fillet's own parameter space from
                // the two upper pcurves. `AdjustPeriodic` first shifts each pcurve into the
                // fillet's domain, so that the connectors do not jump across a period.
                ICurve2D firstUpper = transitions[0].UpperOnFillet.Clone(); ICurve2D secondUpper = transitions[1].UpperOnFillet.Clone();
                SurfaceHelper.AdjustPeriodic(fillet.Surface, fillet.Domain, firstUpper); SurfaceHelper.AdjustPeriodic(fillet.Surface, fillet.Domain, secondUpper);
                var startConnector = new Line2D(firstUpper.StartPoint, secondUpper.StartPoint); var endConnector = new Line2D(secondUpper.EndPoint, firstUpper.EndPoint);
                // The loop runs from the start of the first curve to the start of the second,
                // along the second, back to the end of the first, then along the reversed first
                // curve to its start, giving one closed oriented border.
                firstUpper.Reverse();
                var filletBorder = Border.FromOrientedList(new ICurve2D[] { startConnector, secondUpper, endConnector, firstUpper });
                filletCut = filletBorder == null ? null : new SimpleShape(filletBorder);
            }
            else filletCut = MakeProjectedCutShape(fillet, new ICurve[] { fillet1ProjectedBoundary, transitions[1].LowerBoundary, fillet2ProjectedBoundary, transitions[0].LowerBoundary });
            if (planeCut == null || extrusionCut == null || filletCut == null) { Trace("reject: projected local cut failed"); return null; }
            var cutsByFace = new Dictionary<Face, List<SimpleShape>>(); AddCutShape(cutsByFace, planeFace, planeCut); AddCutShape(cutsByFace, extrusionFace, extrusionCut);
            // `cornerJoin` is 1% of the radius, capped at 0.01, with a floor of 1000 times
            // `Precision.eps`. For example, radius 0.5 gives 0.005 and radius 5 gives 0.01.
            var replacementsByFace = new Dictionary<Face, SimpleShape>(); double cornerJoin = Math.Max(Precision.eps * 1000, Math.Min(radius * .01, 1e-2));
            for (int index = 0; index < 2; ++index)
            {
                // When both ends lie on the same cylinder face, the second end starts from the
                // area already changed at the first end, so both corners are applied to one
                // outline.
                Face face = transitions[index].CylinderFace; var baseArea = replacementsByFace.TryGetValue(face, out var existing) ? existing : face.Area.Clone();
                if (!IxviToTryReplaceFaceCornerAreaForOperation(face, baseArea, transitions[index].FirstSupportBoundary, transitions[index].SecondSupportBoundary, transitions[index].Corner, transitions[index].UpperFirst, transitions[index].UpperSecond, transitions[index].UpperBoundary, cornerJoin, planePlaneMode, out var replacement, out string cornerReplacementFailure))
                { Trace($"reject: cylinder corner replacement endpoint {index} {cornerReplacementFailure}"); return null; }
                replacementsByFace[face] = replacement;
                if (planePlaneMode && oldPlaneSupport[index] != null && !replacementsByFace.ContainsKey(oldPlaneSupport[index])) replacementsByFace[oldPlaneSupport[index]] = oldPlaneSupport[index].Area.Clone();
            }
            // All further changes are made on a clone. The three maps link each original edge,
            // vertex and face to its copy.
            var replacementByOldEdge = new Dictionary<Edge, Edge>(); var vertexMap = new Dictionary<Vertex, Vertex>(); var faceMap = new Dictionary<Face, Face>(); var candidate = toRound.Clone(replacementByOldEdge, vertexMap, faceMap); if (candidate == null) return null;
            var changedReplacementEdges = new HashSet<Edge>();
            foreach (Edge changedEdge in new[] { edge, mainFirst[0], mainFirst[1], mainSecond[0], mainSecond[1], mainSecondSupport[0], mainSecondSupport[1] })
                if (changedEdge != null && replacementByOldEdge.TryGetValue(changedEdge, out var replacementEdge) && replacementEdge != null) changedReplacementEdges.Add(replacementEdge);
            // The result starts with every cloned face. Each face that is cut or replaced is
            // removed below and replaced by its rebuilt pieces.
            var resultFaces = new List<Face>(candidate.Faces);
            var retainedFacesByOldFace = new Dictionary<Face, List<Face>>();
            foreach (Face oldFace in toRound.Faces)
            {
                bool hasCut = cutsByFace.TryGetValue(oldFace, out var cuts);
                bool hasReplacement = replacementsByFace.TryGetValue(oldFace, out var replacement);
                if (!hasCut && !hasReplacement) continue;
                if (!faceMap.TryGetValue(oldFace, out Face copied) || copied == null) return null;
                // The area before cutting is the corner replacement if there is one, otherwise the
                // cloned face's own area. Each cut is subtracted in turn, and a null difference
                // aborts.
                SimpleShape outline = hasReplacement ? replacement.Clone() : copied.Area.Clone();
                var result = new CompoundShape(new[] { outline });
                if (hasCut)
                {
                    foreach (SimpleShape cut in cuts)
                    {
                        result = CompoundShape.Difference(result, new CompoundShape(new[] { cut }), precision);
                        if (result == null) return null;
                    }
                    var retainedSimpleShapes = new List<SimpleShape>();
                    foreach (SimpleShape area in result.SimpleShapes)
                    {
                        var domainLoops = new List<SimpleShape>();
                        // Only non-empty outlines without holes are checked for loops that touch
                        // themselves. Such an outline is split at repeated vertices within
                        // `nodalTolerance`. For example, `precision` 2e-5 gives a tolerance of
                        // 2e-6 and a minimum loop area near 4e-12, which drops slivers.
                        if (area != null && !area.Empty && area.NumHoles == 0)
                        {
                            double nodalTolerance = Math.Max(Precision.eps * 10, Math.Min(precision * .1, 1e-5));
                            var refinedLoops = IxviToDecomposeRepeatedVertexBorder(area.Outline, nodalTolerance);
                            if (refinedLoops.Count > 1)
                            {
                                Trace("face-domain refined self-touching outline loops=" + refinedLoops.Count);
                                double minimumArea = Math.Max(Precision.eps * Precision.eps * 100.0, nodalTolerance * nodalTolerance);
                                foreach (Border refinedLoop in refinedLoops)
                                    if (refinedLoop != null && Math.Abs(refinedLoop.Area) > minimumArea) domainLoops.Add(new SimpleShape(refinedLoop));
                            }
                        }
                        // If no split loops survive, or none were produced, the area is kept
                        // whole.
                        if (domainLoops.Count == 0 && area != null && !area.Empty) domainLoops.Add(area);

                        foreach (SimpleShape domainLoop in domainLoops)
                        {
                            // A loop is kept only if one of its inner points lies inside the
                            // outline before cutting and outside every cut. Any exception drops
                            // the loop rather than the whole operation.
                            bool retain = true;
                            GeoPoint2D innerPoint = GeoPoint2D.Origin;
                            try
                            {
                                innerPoint = domainLoop.GetSomeInnerPoint();
                                retain = outline.Contains(innerPoint, true);
                                if (retain)
                                {
                                    foreach (SimpleShape hole in cuts)
                                        if (hole != null && hole.Contains(innerPoint, false)) { retain = false; break; }
                                }
                            }
                            catch { retain = false; }
                            Trace("face-domain loop area=" + domainLoop.Area.ToString("G17") + " point=" + innerPoint.ToString() + " retain=" + retain);
                            if (retain) retainedSimpleShapes.Add(domainLoop);
                        }
                    }
                    // A face whose every loop was dropped would vanish from the shell, so that is
                    // treated as failure.
                    if (retainedSimpleShapes.Count == 0) return null;
                    result = new CompoundShape(retainedSimpleShapes.ToArray());
                }
                resultFaces.Remove(copied);
                var retained = new List<Face>();
                if (!result.Empty)
                    foreach (SimpleShape shape in result.SimpleShapes)
                    {
                        // Each kept region becomes its own face on a clone of the copied surface,
                        // with the copied face's attributes. At least one of them must be valid.
                        Face part = Face.MakeFace(copied.Surface.Clone(), shape);
                        if (part != null)
                        {
                            part.CopyAttributes(copied);
                            retained.Add(part);
                            resultFaces.Add(part);
                        }
                    }
                if (retained.Count == 0) return null;
                retainedFacesByOldFace[oldFace] = retained;
            }
            // Edges the rounding did not touch are moved onto the rebuilt faces within at least
            // 1e-4, or five times `precision` if that is larger.
            double unchangedBoundaryTolerance = Math.Max(precision * 5, .0001);
            var usedReplacementEdges = new HashSet<Edge>();
            // For every cloned edge with a curve and both vertices that is not among the changed
            // edges, each side whose original face was rebuilt gets the edge reassigned to the
            // matching new piece. A seam edge, with the same face on both sides, is handled only
            // once.
            foreach (var pair in replacementByOldEdge)
            {
                var original = pair.Key; var oldRetained = pair.Value; if (original == null) continue;
                if (oldRetained?.Curve3D == null || oldRetained.Vertex1 == null || oldRetained.Vertex2 == null)
                { continue; }
                if (changedReplacementEdges.Contains(oldRetained)) continue;
                if (original.PrimaryFace != null && retainedFacesByOldFace.TryGetValue(original.PrimaryFace, out var primaryRetained) && faceMap.TryGetValue(original.PrimaryFace, out var primaryCopy) && !TryReplaceUnchangedBoundaryEdgeForOperation(oldRetained, primaryCopy, primaryRetained, unchangedBoundaryTolerance, usedReplacementEdges))
                {
                    Trace("reject: unchanged primary boundary remap");
                    return null;
                }
                if (original.SecondaryFace != null && !ReferenceEquals(original.SecondaryFace, original.PrimaryFace) && retainedFacesByOldFace.TryGetValue(original.SecondaryFace, out var secondaryRetained) && faceMap.TryGetValue(original.SecondaryFace, out var secondaryCopy) && !TryReplaceUnchangedBoundaryEdgeForOperation(oldRetained, secondaryCopy, secondaryRetained, unchangedBoundaryTolerance, usedReplacementEdges))
                {
                    Trace("reject: unchanged secondary boundary remap");
                    return null;
                }
            }
            // The final fillet face uses the trimmed fillet cut and takes its attributes from the
            // rounded edge's primary face.
            var filletCopy = Face.MakeFace(fillet.Surface.Clone(), filletCut);
            if (filletCopy == null) return null;
            filletCopy.CopyAttributes(edge.PrimaryFace); resultFaces.Add(filletCopy);
            Face[] strips = directExistingCylinderTrimRequested ? null : new Face[2];
            if (!directExistingCylinderTrimRequested)
            {
                for (int index = 0; index < 2; ++index)
                {
                    // Each transition strip covers its stored U interval and the full V range 0 to
                    // 1 of its own surface.
                    var transitionCut = new SimpleShape(Border.MakeRectangle(transitions[index].UMin, transitions[index].UMax, 0, 1));
                    strips[index] = Face.MakeFace(transitions[index].Surface.Clone(), transitionCut);
                    if (strips[index] == null) return null;
                    strips[index].CopyAttributes(edge.PrimaryFace); resultFaces.Add(strips[index]);
                    Trace("created transition face " + index + "=" + RuntimeHelpers.GetHashCode(strips[index]));
                }
            }
            bool[] transitionFaceUReversed = directExistingCylinderTrimRequested ? null : new bool[2];
            // Boundary checks after assembly use 4% of `precision`, capped at 3e-6, with a floor
            // of `Precision.eps`. For example, `precision` 2e-5 gives 8e-7 and `precision` 1e-3
            // gives 3e-6.
            double exactBoundaryTolerance = Math.Max(Precision.eps, Math.Min(Math.Abs(precision) * .04, 3e-6));
            retainedFacesByOldFace.TryGetValue(planeFace, out var planeRetained);
            retainedFacesByOldFace.TryGetValue(extrusionFace, out var extrusionRetained);
            // The plane and extrusion faces always have cuts, so their rebuilt pieces must exist
            // before any edge pairing.
            if (planeRetained == null || extrusionRetained == null) return null;
            Shell shell = null;
            if (directExistingCylinderTrimRequested)
            {
                var directCylinderEdge = new Edge[2]; var directCylinderFace = new Face[2]; var directFilletEdge = new Edge[2]; var directFilletFace = new Face[2];
                var directCylinderFaces = new List<Face>[2];
                var directReverse = new bool[2];
                var filletPCurves = new ICurve2D[2];
                ModOp2D filletReversal = ModOp2D.Identity;
                // A separate probe face is built from the same cut, so that the fillet's
                // orientation can be tested against each cylinder without changing `filletCopy`
                // before the decision.
                Face probeFillet = Face.MakeFace(fillet.Surface.Clone(), filletCut);
                if (probeFillet == null) return null;
                for (int index = 0; index < 2; ++index)
                {
                    // At each end, the upper boundary must be found on a rebuilt cylinder piece
                    // and on the probe fillet, and the two edges must form a complementary pair.
                    // `directReverse` reports whether the fillet side must be flipped to achieve
                    // that.
                    if (!retainedFacesByOldFace.TryGetValue(transitions[index].CylinderFace, out var cylinderRetained) || !IxviToTryAssignMatchingFaceEdge(cylinderRetained, transitions[index].UpperBoundary, transitions[index].CylinderFace.Surface, transitions[index].UpperOnCylinder, "direct cylinder end " + index, out directCylinderEdge[index], out directCylinderFace[index]) || !IxviToTryAssignMatchingFaceEdge(new[] { probeFillet }, transitions[index].UpperBoundary, probeFillet.Surface, transitions[index].UpperOnFillet, "direct fillet orientation probe " + index, out Edge probeEdge, out Face probeFace) || !IxviToTryRequireComplementaryPair(directCylinderFace[index], directCylinderEdge[index], probeFace, probeEdge, transitions[index].UpperBoundary, "direct cylinder/fillet orientation probe " + index, out directReverse[index]))
                    { Trace("reject: direct analytic orientation probe " + index); return null; }
                    directCylinderFaces[index] = cylinderRetained;
                }
                // One fillet face serves both ends and can be flipped only once, so the two ends
                // must agree on whether it needs reversing.
                if (directReverse[0] != directReverse[1]) { Trace("reject: inconsistent direct end orientations"); return null; }
                if (directReverse[0])
                {
                    var reversedFilletSurface = filletCopy.Surface.Clone();
                    if (reversedFilletSurface == null) return null;
                    filletReversal = reversedFilletSurface.ReverseOrientation();
                    filletCopy.ReverseOrientation();
                }
                for (int index = 0; index < 2; ++index)
                {
                    string mapFailure = null;
                    double mapResidual = double.MaxValue;
                    try
                    {
                        ICurve2D upperOnFillet = transitions[index].UpperOnFillet;
                        // A projected dual-surface curve is turned into a same-parameter B-spline
                        // at half the boundary tolerance. Any other pcurve is cloned. If neither
                        // is available, the 3D boundary is projected onto the final surface.
                        filletPCurves[index] = upperOnFillet is InterpolatedDualSurfaceCurve.ProjectedCurve projectedUpper ? projectedUpper.ToSameParameterBSpline(exactBoundaryTolerance * .5) : upperOnFillet?.Clone();
                        if (filletPCurves[index] != null && directReverse[0]) filletPCurves[index] = filletPCurves[index].GetModified(filletReversal);
                        if (filletPCurves[index] == null)
                        {
                            filletPCurves[index] = filletCopy.Surface.GetProjectedCurve(transitions[index].UpperBoundary, 0);
                            if (filletPCurves[index] != null) Trace("direct fillet pcurve rebuilt on final surface end=" + index);
                        }
                        if (filletPCurves[index] == null) mapFailure = "fillet pcurve transform failed";
                        else
                        {
                            var mappedStart = filletCopy.Surface.PointAt(filletPCurves[index].StartPoint); var mappedEnd = filletCopy.Surface.PointAt(filletPCurves[index].EndPoint);
                            // The pcurve is reversed if swapping its ends brings its mapped
                            // endpoints closer to the 3D boundary's endpoints. The sum of the two
                            // endpoint distances is compared in each direction.
                            double forward = (transitions[index].UpperBoundary.StartPoint | mappedStart) + (transitions[index].UpperBoundary.EndPoint | mappedEnd);
                            double reverse = (transitions[index].UpperBoundary.StartPoint | mappedEnd) + (transitions[index].UpperBoundary.EndPoint | mappedStart);
                            if (reverse < forward) filletPCurves[index].Reverse();
                            mapResidual = 0;
                            // The residual is the largest distance from the 3D boundary at 65
                            // evenly spaced parameters from 0 to 1. Any non-finite distance makes
                            // it `double.MaxValue`, so it always fails the tolerance test.
                            for (int sample = 0; sample <= 64; ++sample) { double param = sample / 64.0; var sp = filletCopy.Surface.PointAt(filletPCurves[index].PointAt(param)); double d = transitions[index].UpperBoundary.DistanceTo(sp); if (!double.IsFinite(d)) { mapResidual = double.MaxValue; break; } mapResidual = Math.Max(mapResidual, d); }
                            if (mapResidual > exactBoundaryTolerance)
                            {
                                mapFailure = "transformed pcurve/3d residual=" + mapResidual.ToString("G17");
                                try { var originalUv = transitions[index].UpperOnFillet.PointAt(.5); var transformedUv = filletPCurves[index].PointAt(.5); Trace("direct transformed pcurve detail end=" + index + " originalUv=" + originalUv.ToString() + " transformedUv=" + transformedUv.ToString() + " originalPoint=" + probeFillet.Surface.PointAt(originalUv).ToString() + " transformedPoint=" + filletCopy.Surface.PointAt(transformedUv).ToString() + " boundaryPoint=" + transitions[index].UpperBoundary.PointAt(.5).ToString()); } catch { }
                            }
                        }
                    }
                    catch (Exception mapException) { filletPCurves[index] = null; mapFailure = "fillet pcurve transform failed " + mapException.GetType().Name + ": " + mapException.Message; }
                    // The end is accepted only if the pcurve is within tolerance, the fillet edge
                    // can be assigned along it, and that edge pairs with the cylinder edge without
                    // further reversal, since the fillet's orientation is already final.
                    if (filletPCurves[index] == null || !double.IsFinite(mapResidual) || mapResidual > exactBoundaryTolerance || !IxviToTryAssignMatchingFaceEdge(new[] { filletCopy }, transitions[index].UpperBoundary, filletCopy.Surface, filletPCurves[index], "direct fillet end " + index, out directFilletEdge[index], out directFilletFace[index]) || !IxviToTryRequireComplementaryPair(directCylinderFace[index], directCylinderEdge[index], directFilletFace[index], directFilletEdge[index], transitions[index].UpperBoundary, "direct cylinder/fillet " + index, out bool filletEndReverse) || filletEndReverse)
                    { Trace("reject: direct analytic prepared end " + index + " map=" + mapFailure + " residual=" + mapResidual.ToString("G17")); return null; }
                }
                var planeSupportEdge = new Edge[2]; var planeSupportFace = new Face[2]; var planeCylinderEdge = new Edge[2]; var planeCylinderFace = new Face[2];
                var extrusionSupportEdge = new Edge[2]; var extrusionSupportFace = new Face[2]; var extrusionOtherEdge = new Edge[2]; var extrusionOtherFace = new Face[2];
                var endcapCylinderEdge = planePlaneMode ? new Edge[2] : null; var endcapCylinderFace = planePlaneMode ? new Face[2] : null; var endcapBridgeEdge = planePlaneMode ? new Edge[2] : null; var endcapBridgeFace = planePlaneMode ? new Face[2] : null;
                for (int index = 0; index < 2; ++index)
                {
                    // Each shortened plane-side boundary must be found on a rebuilt plane piece
                    // and on a rebuilt cylinder piece. The two must already be complementary,
                    // because neither face is flipped at this stage.
                    if (!IxviToTryOldAssignMatchingFaceEdge(planeRetained, fillet0RetainedOldSupport[index], planeFace.Surface, "direct old plane support " + index, 4, out planeSupportEdge[index], out planeSupportFace[index]) || !IxviToTryOldAssignMatchingFaceEdge(directCylinderFaces[index], fillet0RetainedOldSupport[index], transitions[index].CylinderFace.Surface, "direct old plane cylinder " + index, 4, out planeCylinderEdge[index], out planeCylinderFace[index]) || !IxviToTryRequireComplementaryPair(planeSupportFace[index], planeSupportEdge[index], planeCylinderFace[index], planeCylinderEdge[index], fillet0RetainedOldSupport[index], "direct old plane/cylinder " + index, out bool planeReverse) || planeReverse)
                    { Trace("reject: direct shortened plane boundary " + index); return null; }
                    List<Face> otherFaces; ISurface otherSurface; string otherLabel;
                    // In plane-plane mode, the partner faces for the extrusion-side boundary come
                    // from the rebuilt pieces of `oldPlaneSupport`. In mixed mode they are the
                    // cylinder's rebuilt pieces.
                    if (planePlaneMode)
                    {
                        if (!retainedFacesByOldFace.TryGetValue(oldPlaneSupport[index], out otherFaces) || otherFaces == null)
                        { Trace("reject: rebuilt bridge face missing " + index); return null; }
                        otherSurface = oldPlaneSupport[index].Surface;
                        otherLabel = "bridge";
                    }
                    else
                    {
                        otherFaces = directCylinderFaces[index];
                        otherSurface = transitions[index].CylinderFace.Surface;
                        otherLabel = "cylinder";
                    }
                    if (!IxviToTryOldAssignMatchingFaceEdge(extrusionRetained, fillet2RetainedOldSupport[index], extrusionFace.Surface, "direct old extrusion support " + index, 4, out extrusionSupportEdge[index], out extrusionSupportFace[index]) || !IxviToTryOldAssignMatchingFaceEdge(otherFaces, fillet2RetainedOldSupport[index], otherSurface, "direct old extrusion " + otherLabel + " " + index, 4, out extrusionOtherEdge[index], out extrusionOtherFace[index]) || !IxviToTryRequireComplementaryPair(extrusionSupportFace[index], extrusionSupportEdge[index], extrusionOtherFace[index], extrusionOtherEdge[index], fillet2RetainedOldSupport[index], "direct old extrusion/" + otherLabel + " " + index, out bool extrusionReverse) || extrusionReverse)
                    { Trace("reject: direct shortened extrusion boundary " + index); return null; }
                    if (planePlaneMode)
                    {
                        // Only in plane-plane mode is the support boundary between the cylinder
                        // and `oldPlaneSupport` paired separately, as the end-cap seam.
                        if (!IxviToTryOldAssignMatchingFaceEdge(directCylinderFaces[index], extrusionRetainedOldSupport[index], transitions[index].CylinderFace.Surface, "direct old cylinder/endcap cylinder " + index, 4, out endcapCylinderEdge[index], out endcapCylinderFace[index]) || !IxviToTryOldAssignMatchingFaceEdge(otherFaces, extrusionRetainedOldSupport[index], otherSurface, "direct old cylinder/endcap bridge " + index, 4, out endcapBridgeEdge[index], out endcapBridgeFace[index]) || !IxviToTryRequireComplementaryPair(endcapCylinderFace[index], endcapCylinderEdge[index], endcapBridgeFace[index], endcapBridgeEdge[index], extrusionRetainedOldSupport[index], "direct old cylinder/endcap " + index, out bool endcapReverse) || endcapReverse)
                        { Trace("reject: direct shortened cylinder/endcap boundary " + index); return null; }
                    }
                }
                // Both rails must be found on their support piece and on the fillet, and must
                // already be complementary. A rail needing reversal is rejected, because the
                // fillet orientation was fixed by the end probes.
                if (!IxviToTryAssignMatchingFaceEdge(planeRetained, fillet1ProjectedBoundary, planeFace.Surface, null, "direct plane rail support", out Edge planeRailSupportEdge, out Face planeRailSupportFace) || !IxviToTryOldAssignMatchingFaceEdge(new[] { filletCopy }, fillet1ProjectedBoundary, filletCopy.Surface, "direct plane rail fillet", 4, out Edge planeRailFilletEdge, out Face planeRailFilletFace) || !IxviToTryRequireComplementaryPair(planeRailSupportFace, planeRailSupportEdge, planeRailFilletFace, planeRailFilletEdge, fillet1ProjectedBoundary, "direct plane rail", out bool planeRailReverse) || planeRailReverse || !IxviToTryOldAssignMatchingFaceEdge(extrusionRetained, fillet2ProjectedBoundary, extrusionFace.Surface, "direct extrusion rail support", 4, out Edge extrusionRailSupportEdge, out Face extrusionRailSupportFace) || !IxviToTryOldAssignMatchingFaceEdge(new[] { filletCopy }, fillet2ProjectedBoundary, filletCopy.Surface, "direct extrusion rail fillet", 4, out Edge extrusionRailFilletEdge, out Face extrusionRailFilletFace) || !IxviToTryRequireComplementaryPair(extrusionRailSupportFace, extrusionRailSupportEdge, extrusionRailFilletFace, extrusionRailFilletEdge, fillet2ProjectedBoundary, "direct extrusion rail", out bool extrusionRailReverse) || extrusionRailReverse)
                { Trace("reject: direct analytic rails"); return null; }
                // Every assigned pair is verified once more after all assignments, so that a later
                // assignment that disturbed an earlier one is still caught before the shell is
                // built.
                for (int index = 0; index < 2; ++index)
                    if (!IxviToVerifyAssignedFaceEdgePair(directCylinderFace[index], directCylinderEdge[index], directFilletFace[index], directFilletEdge[index], transitions[index].UpperBoundary, "direct cylinder/fillet " + index) || !IxviToVerifyAssignedFaceEdgePair(planeSupportFace[index], planeSupportEdge[index], planeCylinderFace[index], planeCylinderEdge[index], fillet0RetainedOldSupport[index], "direct old plane/cylinder " + index) || !IxviToVerifyAssignedFaceEdgePair(extrusionSupportFace[index], extrusionSupportEdge[index], extrusionOtherFace[index], extrusionOtherEdge[index], fillet2RetainedOldSupport[index], planePlaneMode ? "direct old extrusion/endcap " + index : "direct old extrusion/cylinder " + index) || (planePlaneMode && !IxviToVerifyAssignedFaceEdgePair(endcapCylinderFace[index], endcapCylinderEdge[index], endcapBridgeFace[index], endcapBridgeEdge[index], extrusionRetainedOldSupport[index], "direct old cylinder/endcap " + index)))
                        return null;
                if (!IxviToVerifyAssignedFaceEdgePair(planeRailSupportFace, planeRailSupportEdge, planeRailFilletFace, planeRailFilletEdge, fillet1ProjectedBoundary, "direct plane rail") || !IxviToVerifyAssignedFaceEdgePair(extrusionRailSupportFace, extrusionRailSupportEdge, extrusionRailFilletFace, extrusionRailFilletEdge, fillet2ProjectedBoundary, "direct extrusion rail")) return null;
                // The faces are joined into a shell without connecting them by geometry; sharing
                // comes from the edges assigned above.
                shell = Shell.MakeShell(resultFaces.ToArray(), false);
                if (shell == null) return null;
                Trace("direct analytic trim candidate faces=" + shell.Faces.Length);
            }
            else
            {
            var cylinderUpperEdge = new Edge[2]; var cylinderUpperFace = new Face[2];
            var stripUpperEdge = new Edge[2]; var stripUpperFace = new Face[2];
            var retainedCylinderFaces = new List<Face>[2];
            for (int index = 0; index < 2; ++index)
            {
                Face oldCylinder = transitions[index].CylinderFace;
                // Outside direct mode, each cylinder's upper boundary is paired with the strip's
                // upper edge. The strip pcurve for parameter 1.0 is chosen according to the
                // strip's current U direction.
                if (!retainedFacesByOldFace.TryGetValue(oldCylinder, out var retained) || !IxviToTryAssignMatchingFaceEdge(retained, transitions[index].UpperBoundary, oldCylinder.Surface, transitions[index].UpperOnCylinder, "cylinder upper " + index, out cylinderUpperEdge[index], out cylinderUpperFace[index]) || !IxviToTryAssignMatchingFaceEdge(new[] { strips[index] }, transitions[index].UpperBoundary, strips[index].Surface, TransitionStripPCurve(transitions[index], transitionFaceUReversed[index], 1.0), "transition upper " + index, out stripUpperEdge[index], out stripUpperFace[index]) || !IxviToTryRequireComplementaryPair(cylinderUpperFace[index], cylinderUpperEdge[index], stripUpperFace[index], stripUpperEdge[index], transitions[index].UpperBoundary, "upper " + index, out bool upperNeedsReverse))
                    return null;
                retainedCylinderFaces[index] = retained;
                if (upperNeedsReverse)
                {
                    // Flipping the strip also reverses its U direction, so the flag is toggled
                    // before the pcurve is rebuilt. After that, the pair must be complementary
                    // with no further reversal.
                    strips[index].ReverseOrientation();
                    transitionFaceUReversed[index] = !transitionFaceUReversed[index];
                    if (!IxviToTryAssignMatchingFaceEdge(new[] { strips[index] }, transitions[index].UpperBoundary, strips[index].Surface, TransitionStripPCurve(transitions[index], transitionFaceUReversed[index], 1.0), "transition upper reoriented " + index, out stripUpperEdge[index], out stripUpperFace[index]) || !IxviToTryRequireComplementaryPair(cylinderUpperFace[index], cylinderUpperEdge[index], stripUpperFace[index], stripUpperEdge[index], transitions[index].UpperBoundary, "upper reoriented " + index, out bool stillReverse) || stillReverse) { Trace("reject: transition upper orientation " + index); return null; }
                }
            }
            var oldPlaneEdge = new Edge[2]; var oldPlaneFace = new Face[2]; var oldPlaneCylinderEdge = new Edge[2]; var oldPlaneCylinderFace = new Face[2];
            var oldExtrusionEdge = new Edge[2]; var oldExtrusionFace = new Face[2]; var oldExtrusionCylinderEdge = new Edge[2]; var oldExtrusionCylinderFace = new Face[2];
            for (int index = 0; index < 2; ++index)
                if (!IxviToTryOldAssignMatchingFaceEdge(planeRetained, fillet0RetainedOldSupport[index], planeFace.Surface, "old plane support " + index, 4, out oldPlaneEdge[index], out oldPlaneFace[index]) || !IxviToTryOldAssignMatchingFaceEdge(retainedCylinderFaces[index], fillet0RetainedOldSupport[index], transitions[index].CylinderFace.Surface, "old plane cylinder " + index, 4, out oldPlaneCylinderEdge[index], out oldPlaneCylinderFace[index]) || !IxviToTryRequireComplementaryPair(oldPlaneFace[index], oldPlaneEdge[index], oldPlaneCylinderFace[index], oldPlaneCylinderEdge[index], fillet0RetainedOldSupport[index], "old plane/cylinder " + index, out bool oldPlaneReverse) || oldPlaneReverse || !IxviToTryOldAssignMatchingFaceEdge(extrusionRetained, fillet2RetainedOldSupport[index], extrusionFace.Surface, "old extrusion support " + index, 4, out oldExtrusionEdge[index], out oldExtrusionFace[index]) || !IxviToTryOldAssignMatchingFaceEdge(retainedCylinderFaces[index], fillet2RetainedOldSupport[index], transitions[index].CylinderFace.Surface, "old extrusion cylinder " + index, 4, out oldExtrusionCylinderEdge[index], out oldExtrusionCylinderFace[index]) || !IxviToTryRequireComplementaryPair(oldExtrusionFace[index], oldExtrusionEdge[index], oldExtrusionCylinderFace[index], oldExtrusionCylinderEdge[index], fillet2RetainedOldSupport[index], "old extrusion/cylinder " + index, out bool oldExtrusionReverse) || oldExtrusionReverse)
                { Trace("reject: shortened support/cylinder boundary " + index); return null; }
            var lowerFillet = new Edge[2]; var lowerFilletFace = new Face[2]; var lowerStrip = new Edge[2]; var lowerStripFace = new Face[2]; var lowerReverse = new bool[2];
            // The lower boundaries pair the fillet with each strip. The strips' orientation is
            // already fixed by the upper pairing, so only the fillet may need flipping, and both
            // ends must agree.
            for (int index = 0; index < 2; ++index)
                if (!IxviToTryAssignMatchingFaceEdge(new[] { filletCopy }, transitions[index].LowerBoundary, filletCopy.Surface, transitions[index].LowerOnFillet, "fillet lower " + index, out lowerFillet[index], out lowerFilletFace[index]) || !IxviToTryAssignMatchingFaceEdge(new[] { strips[index] }, transitions[index].LowerBoundary, strips[index].Surface, TransitionStripPCurve(transitions[index], transitionFaceUReversed[index], 0.0), "transition lower " + index, out lowerStrip[index], out lowerStripFace[index]) || !IxviToTryRequireComplementaryPair(lowerFilletFace[index], lowerFillet[index], lowerStripFace[index], lowerStrip[index], transitions[index].LowerBoundary, "lower " + index, out lowerReverse[index]))
                    return null;
            if (lowerReverse[0] != lowerReverse[1]) { Trace("reject: inconsistent lower transition orientations"); return null; }
            if (lowerReverse[0])
            {
                filletCopy.ReverseOrientation();
                // After the fillet is flipped, its lower edges are assigned again with no stored
                // pcurve, and they must now pair without reversal.
                for (int index = 0; index < 2; ++index)
                    if (!IxviToTryAssignMatchingFaceEdge(new[] { filletCopy }, transitions[index].LowerBoundary, filletCopy.Surface, null, "fillet lower reoriented " + index, out lowerFillet[index], out lowerFilletFace[index]) || !IxviToTryRequireComplementaryPair(lowerFilletFace[index], lowerFillet[index], lowerStripFace[index], lowerStrip[index], transitions[index].LowerBoundary, "lower reoriented " + index, out lowerReverse[index]) || lowerReverse[index]) { Trace("reject: fillet lower orientation " + index); return null; }
            }
            var firstStrip = new Edge[2]; var firstStripFace = new Face[2]; var firstOld = new Edge[2]; var firstOldFace = new Face[2];
            var secondStrip = new Edge[2]; var secondStripFace = new Face[2]; var secondOld = new Edge[2]; var secondOldFace = new Face[2];
            // Each transition's side boundaries pair the strip with a rebuilt plane piece and a
            // rebuilt extrusion piece. Every face is oriented by now, so any needed reversal is a
            // failure.
            for (int index = 0; index < 2; ++index)
                if (!IxviToTryAssignMatchingFaceEdge(planeRetained, transitions[index].FirstSideBoundary, planeFace.Surface, null, "plane transition " + index, out firstOld[index], out firstOldFace[index]) || !IxviToTryAssignMatchingFaceEdge(new[] { strips[index] }, transitions[index].FirstSideBoundary, strips[index].Surface, TransitionStripSidePCurve(transitions[index], transitionFaceUReversed[index], true), "transition plane " + index, out firstStrip[index], out firstStripFace[index]) || !IxviToTryRequireComplementaryPair(firstOldFace[index], firstOld[index], firstStripFace[index], firstStrip[index], transitions[index].FirstSideBoundary, "plane transition " + index, out bool firstReverse) || firstReverse || !IxviToTryAssignMatchingFaceEdge(extrusionRetained, transitions[index].SecondSideBoundary, extrusionFace.Surface, null, "extrusion transition " + index, out secondOld[index], out secondOldFace[index]) || !IxviToTryAssignMatchingFaceEdge(new[] { strips[index] }, transitions[index].SecondSideBoundary, strips[index].Surface, TransitionStripSidePCurve(transitions[index], transitionFaceUReversed[index], false), "transition extrusion " + index, out secondStrip[index], out secondStripFace[index]) || !IxviToTryRequireComplementaryPair(secondOldFace[index], secondOld[index], secondStripFace[index], secondStrip[index], transitions[index].SecondSideBoundary, "extrusion transition " + index, out bool secondReverse) || secondReverse)
                { Trace("reject: transition side orientation " + index); return null; }
            if (!IxviToTryAssignMatchingFaceEdge(planeRetained, fillet1ProjectedBoundary, planeFace.Surface, null, "central plane rail", out Edge centralFirstOld, out Face centralFirstFace) || !IxviToTryOldAssignMatchingFaceEdge(new[] { filletCopy }, fillet1ProjectedBoundary, filletCopy.Surface, "fillet plane rail", 4, out Edge centralFirstFilletEdge, out Face centralFirstFilletFace) || !IxviToTryRequireComplementaryPair(centralFirstFace, centralFirstOld, centralFirstFilletFace, centralFirstFilletEdge, fillet1ProjectedBoundary, "central plane rail", out bool railFirstReverse) || railFirstReverse || !IxviToTryOldAssignMatchingFaceEdge(extrusionRetained, fillet2ProjectedBoundary, extrusionFace.Surface, "central extrusion rail", 4, out Edge centralSecondOld, out Face centralSecondFace) || !IxviToTryOldAssignMatchingFaceEdge(new[] { filletCopy }, fillet2ProjectedBoundary, filletCopy.Surface, "fillet extrusion rail", 4, out Edge centralSecondFilletEdge, out Face centralSecondFilletFace) || !IxviToTryRequireComplementaryPair(centralSecondFace, centralSecondOld, centralSecondFilletFace, centralSecondFilletEdge, fillet2ProjectedBoundary, "central extrusion rail", out bool railSecondReverse) || railSecondReverse)
            { Trace("reject: central fillet rail orientation"); return null; }
            for (int index = 0; index < 2; ++index)
            {
                if (!IxviToVerifyAssignedFaceEdgePair(cylinderUpperFace[index], cylinderUpperEdge[index], stripUpperFace[index], stripUpperEdge[index], transitions[index].UpperBoundary, "upper " + index) || !IxviToVerifyAssignedFaceEdgePair(lowerFilletFace[index], lowerFillet[index], lowerStripFace[index], lowerStrip[index], transitions[index].LowerBoundary, "lower " + index) || !IxviToVerifyAssignedFaceEdgePair(firstOldFace[index], firstOld[index], firstStripFace[index], firstStrip[index], transitions[index].FirstSideBoundary, "plane side " + index) || !IxviToVerifyAssignedFaceEdgePair(secondOldFace[index], secondOld[index], secondStripFace[index], secondStrip[index], transitions[index].SecondSideBoundary, "extrusion side " + index) || !IxviToVerifyAssignedFaceEdgePair(oldPlaneFace[index], oldPlaneEdge[index], oldPlaneCylinderFace[index], oldPlaneCylinderEdge[index], fillet0RetainedOldSupport[index], "old plane/cylinder " + index) || !IxviToVerifyAssignedFaceEdgePair(oldExtrusionFace[index], oldExtrusionEdge[index], oldExtrusionCylinderFace[index], oldExtrusionCylinderEdge[index], fillet2RetainedOldSupport[index], "old extrusion/cylinder " + index))
                    return null;
            }
            if (!IxviToVerifyAssignedFaceEdgePair(centralFirstFace, centralFirstOld, centralFirstFilletFace, centralFirstFilletEdge, fillet1ProjectedBoundary, "central plane rail") || !IxviToVerifyAssignedFaceEdgePair(centralSecondFace, centralSecondOld, centralSecondFilletFace, centralSecondFilletEdge, fillet2ProjectedBoundary, "central extrusion rail"))
                return null;
            IxviToDumpOperationFaces(resultFaces, "before shell");
            foreach (Face dbg in resultFaces) Trace("result face=" + RuntimeHelpers.GetHashCode(dbg) + " surface=" + (dbg.Surface?.GetType().Name ?? "null") + " edges=" + dbg.AllEdges.Length);
            shell = Shell.MakeShell(resultFaces.ToArray(), false);
            if (shell == null) return null;
            IxviToDumpOperationFaces(shell.Faces, "after shell");
            }
            // The NURBS snapping budget is 5% of the boundary tolerance, clamped between 1e-10 and
            // 1e-7. For example, 8e-7 gives 4e-8, and the point tolerance becomes max(1e-5, 4e-6)
            // = 1e-5.
            double boundaryHealingBudget = Math.Max(1e-10, Math.Min(1e-7, exactBoundaryTolerance * .05));
            double boundaryHealingPointTolerance = Math.Max(1e-5, boundaryHealingBudget * 100.0);
            if (!IxviToTrySnapCompatibleNurbsBoundariesForOperation(shell, boundaryHealingBudget, boundaryHealingPointTolerance, Trace, out string compatibleBoundaryHealingFailure))
            { Trace("reject: inherited compatible NURBS boundary repair " + compatibleBoundaryHealingFailure); return null; }
            var destinationSharedEdges = new HashSet<Edge>();
            // The set keeps each shared edge, reached once from each of its faces, from being
            // healed twice. Edges with only one face are left for the open-edge connection below.
            foreach (Face cut in shell.Faces) foreach (Edge edgeForBoundaryHealing in cut.AllEdges) if (edgeForBoundaryHealing != null && destinationSharedEdges.Add(edgeForBoundaryHealing) && edgeForBoundaryHealing.PrimaryFace != null && edgeForBoundaryHealing.SecondaryFace != null && !IxviToTryHealSharedEdgeForOperation(edgeForBoundaryHealing, exactBoundaryTolerance, precision, Trace, out string boundaryHealingFailure))
                { Trace("reject: shared boundary healing curve=" + (edgeForBoundaryHealing.Curve3D?.GetType().Name ?? "null") + " surfaces=" + (edgeForBoundaryHealing.PrimaryFace?.Surface?.GetType().Name ?? "null") + "/" + (edgeForBoundaryHealing.SecondaryFace?.Surface?.GetType().Name ?? "null") + " endpoints=" + edgeForBoundaryHealing.Vertex1?.Position.ToString() + "->" + edgeForBoundaryHealing.Vertex2?.Position.ToString() + " " + boundaryHealingFailure); return null; }
            // Healing can move edge ends, so vertices are recomputed, and a failure there rejects
            // the candidate.
            try { shell.RecalcVertices(); }
            catch (Exception exception) { Trace("reject: shared boundary vertex recalculation " + exception.GetType().Name + ": " + exception.Message); return null; }
            IxviToDumpOperationFaces(shell.Faces, "after shared boundary healing");
            // Open edges are closed in three steps of increasing permissiveness, each run only if
            // edges are still open. By the formula for `precision`, `capTolerance` comes out equal
            // to `precision`.
            if (shell.OpenEdges.Length > 0) shell.TryConnectOpenEdges();
            double capTolerance = Math.Max(precision, Math.Max(Precision.eps * 1000, radius * 1e-5));
            if (shell.OpenEdges.Length > 0) TryConnectBestOpenEdgePairsWithTolerance(shell, capTolerance, capTolerance, "[RoundEdges two-existing-ends exact]");
            if (shell.OpenEdges.Length > 0) TryConnectOpenEdgePairsWithTolerance(shell, capTolerance, allowSingleOpenEdgeCompletion: true, operationName: null, requireConsistentInterval: false);
            // Only when tracing, each still-open edge is logged with its distance from the plane,
            // the extrusion and both end cylinders. This shows which surface a dangling curve
            // belongs to.
            if (shell.OpenEdges.Length > 0 && traceEnabled)
            {
                Edge[] preCapOpenEdges = shell.OpenEdges;
                for (int openIndex = 0; openIndex < preCapOpenEdges.Length; ++openIndex)
                {
                    Edge remaining = preCapOpenEdges[openIndex];
                    Trace("pre-cap open[" + openIndex + "] " + (remaining?.Curve3D?.GetType().Name ?? "null") + " " + (remaining?.Vertex1?.Position.ToString() ?? "null") + " -> " + (remaining?.Vertex2?.Position.ToString() ?? "null") + " face=" + (remaining?.PrimaryFace?.Surface?.GetType().Name ?? remaining?.SecondaryFace?.Surface?.GetType().Name ?? "null") + " residuals(p,e,c0,c1)=" + CurveSurfaceResidual(remaining?.Curve3D, planeFace.Surface).ToString("G17") + "," + CurveSurfaceResidual(remaining?.Curve3D, extrusionFace.Surface).ToString("G17") + "," + CurveSurfaceResidual(remaining?.Curve3D, endCylinder[0].Surface).ToString("G17") + "," + CurveSurfaceResidual(remaining?.Curve3D, endCylinder[1].Surface).ToString("G17"));
                }
            }
            // Vertices are recomputed again after the connection attempts, and face orientations
            // are made outward. An exception at either step rejects the candidate.
            try { shell.RecalcVertices(); IxviToDumpOperationFaces(shell.Faces, "after recalc vertices"); shell.AssertOutwardOrientation(); IxviToDumpOperationFaces(shell.Faces, "after outward orientation"); }
            catch (Exception exception) { Trace("reject: candidate topology update " + exception.GetType().Name); return null; }
            // The candidate must have no open edges, be closed and pass the consistency check. On
            // failure, the trace lists each open edge's surface residuals before null is returned.
            if (shell.OpenEdges.Length != 0 || !shell.IsClosed || !shell.CheckConsistency())
            {
                if (traceEnabled)
                {
                    Edge[] openEdges = shell.OpenEdges;
                    for (int openIndex = 0; openIndex < openEdges.Length; ++openIndex)
                    {
                        Edge remaining = openEdges[openIndex];
                        double d0 = double.MaxValue, d1 = double.MaxValue, d2 = double.MaxValue, d3 = double.MaxValue;
                        try { d0 = CurveSurfaceResidual(remaining?.Curve3D, planeFace.Surface); d1 = CurveSurfaceResidual(remaining?.Curve3D, extrusionFace.Surface); d2 = CurveSurfaceResidual(remaining?.Curve3D, endCylinder[0].Surface); d3 = CurveSurfaceResidual(remaining?.Curve3D, endCylinder[1].Surface); } catch { }
                        Trace("open[" + openIndex + "] " + (remaining?.Curve3D?.GetType().Name ?? "null") + " " + (remaining?.Vertex1?.Position.ToString() ?? "null") + " -> " + (remaining?.Vertex2?.Position.ToString() ?? "null") + " faces=" + (remaining?.PrimaryFace?.Surface?.GetType().Name ?? "null") + "," + (remaining?.SecondaryFace?.Surface?.GetType().Name ?? "null") + " residuals(p,e,c0,c1)=" + d0.ToString("G17") + "," + d1.ToString("G17") + "," + d2.ToString("G17") + "," + d3.ToString("G17"));
                    }
                }
                Trace("reject: candidate open=" + shell.OpenEdges.Length + " closed=" + shell.IsClosed + " consistent=" + shell.CheckConsistency()); return null;
            }
            IxviToDumpOperationFaces(shell.Faces, "after topology consistency");
            // Strict validation uses a tolerance of `radius` times 1e-7, with a floor of 100 times
            // `Precision.eps`.
            if (!BRepDiagnostics.ValidateShellStrict(shell, Math.Max(radius * 1e-7, Precision.eps * 100), out string invalidReason)) { Trace("reject: strict validation " + invalidReason); return null; }
            IxviToDumpOperationFaces(shell.Faces, "after strict validation");
            var materialBoundaryEdges = new HashSet<Edge>();
            foreach (Face face in shell.Faces)
                foreach (Edge boundaryEdge in face.AllEdges)
                {
                    // Each edge shared by two faces is checked once. Its pcurve residual and its
                    // curve-locus residual must be finite and within `exactBoundaryTolerance` on
                    // both faces, or the whole shell is rejected.
                    if (boundaryEdge == null || !materialBoundaryEdges.Add(boundaryEdge) || boundaryEdge.PrimaryFace == null || boundaryEdge.SecondaryFace == null) continue;
                    double primaryResidual = IxviToFacePCurveResidual(boundaryEdge, boundaryEdge.PrimaryFace);
                    double secondaryResidual = IxviToFacePCurveResidual(boundaryEdge, boundaryEdge.SecondaryFace);
                    double primaryLocusResidual = IxviToFaceCurveLocusResidual(boundaryEdge, boundaryEdge.PrimaryFace);
                    double secondaryLocusResidual = IxviToFaceCurveLocusResidual(boundaryEdge, boundaryEdge.SecondaryFace);
                    if (!double.IsFinite(primaryResidual) || !double.IsFinite(secondaryResidual) || !double.IsFinite(primaryLocusResidual) || !double.IsFinite(secondaryLocusResidual) || primaryResidual > exactBoundaryTolerance || secondaryResidual > exactBoundaryTolerance || primaryLocusResidual > exactBoundaryTolerance || secondaryLocusResidual > exactBoundaryTolerance)
                    { Trace("reject: dual-face boundary residual edge=" + (boundaryEdge.Curve3D?.GetType().Name ?? "null") + " faces=" + (boundaryEdge.PrimaryFace.Surface?.GetType().Name ?? "null") + "/" + (boundaryEdge.SecondaryFace.Surface?.GetType().Name ?? "null") + " pcurve=" + primaryResidual.ToString("G17") + "," + secondaryResidual.ToString("G17") + " locus=" + primaryLocusResidual.ToString("G17") + "," + secondaryLocusResidual.ToString("G17")); return null; }
                }
            IxviToDumpOperationFaces(shell.Faces, "after dual-face validation");
            Trace("accepted faces=" + shell.Faces.Length); return shell;

            // The existing cylinder fillet at one end of the edge: the cylinder at that vertex
            // with its boundary edges there on the plane face (first) and on the extrusion face
            // (second). The second boundary is also the support boundary of the transition, and
            // the face across it is the old support on that side.
            bool TryFindCompleteExistingCylinderEnd(Shell shell, Edge selected, GeoPoint corner, out Face cylinder, out Edge first, out Edge second, out Edge secondSupport, out Face oldSupport)
            {
                // The out values start empty so that every early `return false` leaves them null.
                first = second = secondSupport = null; oldSupport = null;
                // The end vertex is whichever vertex of the selected edge is nearer the given
                // corner; on a tie it is `Vertex1`.
                Vertex vertex = (selected.Vertex1.Position | corner) <= (selected.Vertex2.Position | corner) ? selected.Vertex1 : selected.Vertex2;
                HashSet<Face> shellFaces = new HashSet<Face>(shell.Faces);
                // The cylinder is the first face at that vertex that is in this shell, is neither
                // face of the selected edge, and has an `ICylinder` surface. If several qualify,
                // the order of `vertex.Faces` decides.
                cylinder = vertex.Faces.FirstOrDefault(f => f != selected.PrimaryFace && f != selected.SecondaryFace && shellFaces.Contains(f) && f.Surface is ICylinder);
                if (cylinder == null) return false;
                // Only edges that touch the cylinder and have a curve are considered. The face
                // across the cylinder sorts them into `first` (plane) and `second` (extrusion); a
                // later match replaces an earlier one.
                foreach (Edge boundary in vertex.AllEdges)
                {
                    if (boundary == selected || boundary.Curve3D == null) continue;
                    Face across = boundary.OtherFace(cylinder);
                    if (across == null || !(boundary.PrimaryFace == cylinder || boundary.SecondaryFace == cylinder)) continue;
                    if (across == planeFace) first = boundary;
                    else if (across == extrusionFace) second = boundary;
                }
                if (first == null || second == null) return false;
                secondSupport = second;
                // As found here, `oldSupport` is the face across `second` from the cylinder, and
                // the loop above matched that face to `extrusionFace`.
                oldSupport = second.OtherFace(cylinder);
                return oldSupport != null;
            }

            // Where the tangent line of the new fillet on a support (through the tangent point of
            // the middle section, along the edge toward this end) meets the existing cylinder's
            // boundary on that support: the boundary point nearest to the line ahead of it. On
            // request the line is intersected with the cylinder surface instead.
            bool TryFindExistingCylinderOldSupportHit(int index, GeoPoint tangentPoint, Face support, Edge boundary, bool alternate, out GeoPoint hit)
            {
                hit = GeoPoint.Invalid;
                // The search direction runs from the edge midpoint toward this end's corner, so a
                // hit is ahead only when it lies toward that end.
                GeoVector along = corners[index] - referenceCorner;
                if (boundary?.Curve3D == null || along.IsNullVector()) return false;
                along.Norm();
                // Acceptance tolerance is ten times `precision`, with a floor of 1000 times
                // `Precision.eps`.
                double tolerance = Math.Max(precision * 10, Precision.eps * 1000);
                if (alternate)
                {
                    double best = double.MaxValue;
                    // Among the line's crossings with the cylinder surface, the nearest one
                    // strictly ahead by more than the tolerance is kept, and only if it also lies
                    // on the boundary curve within tolerance.
                    foreach (GeoPoint2D uv in endCylinder[index].Surface.GetLineIntersection(tangentPoint, along))
                    {
                        GeoPoint candidate = endCylinder[index].Surface.PointAt(uv);
                        double ahead = (candidate - tangentPoint) * along;
                        if (ahead > tolerance && ahead < best && boundary.Curve3D.DistanceTo(candidate) <= tolerance) { best = ahead; hit = candidate; }
                    }
                    return best < double.MaxValue;
                }
                ICurve curve = boundary.Curve3D;
                // `LineDistance` gives the perpendicular distance from the boundary curve at
                // parameter t to the tangent line. The component along `along` is removed before
                // measuring.
                double LineDistance(double t) { GeoVector offset = curve.PointAt(t) - tangentPoint; return (offset - (offset * along) * along).Length; }
                int bestSample = 0;
                // A coarse scan of 65 parameters finds the best sample. The ternary search then
                // narrows the bracket of one sample on either side, assuming a single minimum
                // inside it. A bracket of width 2/64 shrinks below 1e-15 after 77 iterations,
                // within the cap of 100.
                for (int sample = 1; sample <= 64; ++sample) if (LineDistance(sample / 64.0) < LineDistance(bestSample / 64.0)) bestSample = sample;
                double low = Math.Max(0, bestSample - 1) / 64.0, high = Math.Min(64, bestSample + 1) / 64.0;
                for (int iteration = 0; iteration < 100 && high - low > 1e-15; ++iteration)
                {
                    double third = (high - low) / 3.0;
                    if (LineDistance(low + third) <= LineDistance(high - third)) high -= third; else low += third;
                }
                double parameter = 0.5 * (low + high);
                // The nearest point must actually lie on the line within tolerance and must be
                // ahead of the tangent point by more than the tolerance; otherwise no hit is
                // reported.
                if (LineDistance(parameter) > tolerance || (curve.PointAt(parameter) - tangentPoint) * along <= tolerance) return false;
                hit = curve.PointAt(parameter);
                return true;
            }
        }
    }
}
