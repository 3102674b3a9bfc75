/*
 * Builds a closed solid wedge for cutting a convex fillet between two planes, subtracts it from a
 * shell, and provides the 2D border and residual helpers that fillet code uses.
 * MakeConvexPlanePlaneFilletCutWedgeShell extrudes a closed profile of two lines and an arc into a
 * sewn shell. DifferenceConvexFilletCutWedge feeds that wedge to several boolean strategies in
 * turn. Each strategy's candidates go through ChooseConvexFilletDifferenceResult, and the first
 * accepted shell is returned. MakeProjectedCutShape and IxviToDecomposeRepeatedVertexBorder turn
 * 3D loops into simple 2D borders on a face. The residual methods measure by sampling how far a 3D
 * curve lies from a curve or pcurve.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns null instead of throwing whenever a direction is degenerate, a face cannot be
        /// built, sewing leaves no closed shell, or any exception occurs. The wedge is an extrusion
        /// of a profile running from a rear point to the meet point, along the arc to the tangency
        /// point, and back to the rear point. It extends past both ends of the segment p0–p1 by a
        /// margin, so the cut reaches fully through the edge.
        /// </summary>
        private static Shell MakeConvexPlanePlaneFilletCutWedgeShell(GeoPoint p0, GeoPoint p1,
            GeoVector primaryInwardDirection, GeoVector secondaryInwardDirection, double radius)
        {
            // Builds a planar cap through the start of the first curve, spanned by the two inward
            // directions. It fails with null if any curve cannot be projected or the projections
            // do not form a border. Because the border is built from an unoriented list, the
            // curves need not be given in chained order.
            Face MakeCap(ICurve[] curves)
            {
                PlaneSurface surface = new PlaneSurface(new Plane(curves[0].StartPoint, primaryInwardDirection, secondaryInwardDirection));
                ICurve2D[] pcurves = new ICurve2D[curves.Length];
                for (int i = 0; i < curves.Length; ++i)
                {
                    pcurves[i] = surface.GetProjectedCurve(curves[i], 0.0);
                    if (pcurves[i] is null) return null;
                }
                Border bd = Border.FromUnorientedList(pcurves, true);
                if (bd is null) return null;
                return Face.MakeFace(surface, new SimpleShape(bd));
            }

            try
            {
                // Only the direction of p0→p1 is kept after normalising; its length enters again
                // through q0 and q1.
                GeoVector extrusion = p1 - p0;
                if (extrusion.IsNullVector()) return null;
                extrusion.Norm();
                if (primaryInwardDirection.IsNullVector() || secondaryInwardDirection.IsNullVector()) return null;
                primaryInwardDirection.Norm();
                secondaryInwardDirection.Norm();
                // The helper decides the two distances that place the fillet corners from q0. If
                // it reports failure, no wedge is built.
                if (!TryGetPocketFilletDimensions(primaryInwardDirection, secondaryInwardDirection, radius,
                    out double primaryDistance, out double secondaryDistance)) return null;

                // The margin is 1.25 times the radius, with a floor of eps*1000 for tiny radii.
                // For example, radius 2 gives margin 2.5, so the extrusion runs 2.5 beyond each
                // end. Capacity is the much smaller offset, 0.0001 times the radius with the same
                // floor, that pushes the rear point outside the corner.
                double margin = Math.Max(radius * 1.25, Precision.eps * 1000.0);
                double capacity = Math.Max(radius * 0.0001, Precision.eps * 1000.0);
                GeoPoint q0 = p0 - margin * extrusion;
                GeoPoint q1 = p1 + margin * extrusion;
                GeoVector translation = q1 - q0;
                if (translation.IsNullVector()) return null;
                // Example: with orthogonal unit directions a and b and both distances equal to r,
                // the meet point is q0 + r·a, the tangency point is q0 + r·b and the centre is q0
                // + r(a+b). The offsets from the centre are then −r·b and −r·a, giving an arc
                // angle of π/2.
                GeoPoint meetPoint = q0 + primaryDistance * primaryInwardDirection;
                GeoPoint tangencyPoint = q0 + primaryDistance * secondaryInwardDirection;
                GeoPoint centrePoint = q0 + secondaryDistance * (primaryInwardDirection + secondaryInwardDirection);
                var primaryOffset = meetPoint - centrePoint;
                var secondaryOffset = tangencyPoint - centrePoint;
                if (primaryOffset.IsNullVector() || secondaryOffset.IsNullVector()) return null;
                // The plane normal comes from the two offsets, and the reference axis is the
                // normal crossed with primaryOffset. This makes the arc start at the meet point
                // and sweep positively by arcAngle to reach the tangency point.
                var planeNormal = primaryOffset ^ secondaryOffset;
                if (planeNormal.IsNullVector()) return null;
                planeNormal.Norm();
                var planeReference = planeNormal ^ primaryOffset;
                if (planeReference.IsNullVector()) return null;
                planeReference.Norm();
                // The dot product is clamped to [−1, 1] so rounding cannot push Acos out of its
                // domain. Arcs of zero angle or a full half turn are rejected because they give no
                // usable profile.
                double arcAngle = Math.Acos(Math.Max(-1.0, Math.Min(1.0,
                    primaryOffset.Normalized * secondaryOffset.Normalized)));
                if (arcAngle <= Precision.eps || arcAngle >= Math.PI) return null;

                var filletPlane = new Plane(centrePoint, primaryOffset, planeReference);
                var arc = Ellipse.Construct();
                arc.SetArcPlaneCenterRadiusAngles(filletPlane, centrePoint, radius, 0.0, arcAngle);
                // The rear point sits slightly behind q0, against both inward directions. This
                // makes the two straight profile edges pass just outside the corner rather than
                // through it.
                GeoPoint rearPoint = q0 - capacity * primaryInwardDirection - capacity * secondaryInwardDirection;
                var rearProfileLine = Line.TwoPoints(rearPoint, meetPoint);
                var rearTangentLine = Line.TwoPoints(tangencyPoint, rearPoint);
                // The bottom profile uses clones, while the original curves are still extruded
                // below. The top profile is the same three curves moved by the full translation
                // from q0 to q1.
                var profileCurves = new ICurve[] { (ICurve)rearProfileLine.Clone(), (ICurve)arc.Clone(), (ICurve)rearTangentLine.Clone() };
                var translatedProfileCurves = new ICurve[]
                {
                    ((ICurve)rearProfileLine).CloneModified(ModOp.Translate(translation)),
                    ((ICurve)arc).CloneModified(ModOp.Translate(translation)),
                    ((ICurve)rearTangentLine).CloneModified(ModOp.Translate(translation))
                };
                if (translatedProfileCurves.Any(c => c is null)) return null;

                Face bottom = MakeCap(profileCurves);
                Face top = MakeCap(translatedProfileCurves);
                // Each side face is the sweep of one profile curve along a line of the translation
                // length. With the two caps, this gives five faces.
                Face rearCap = Make3D.ExtrudeCurveToFace(rearProfileLine,
                    Line.TwoPoints(rearProfileLine.StartPoint, rearProfileLine.StartPoint + translation));
                Face arcSide = Make3D.ExtrudeCurveToFace(arc,
                    Line.TwoPoints(arc.StartPoint, arc.StartPoint + translation));
                Face rearSide = Make3D.ExtrudeCurveToFace(rearTangentLine,
                    Line.TwoPoints(rearTangentLine.StartPoint, rearTangentLine.StartPoint + translation));
                if (bottom is null || top is null || rearCap is null || arcSide is null || rearSide is null)
                    return null;

                // Sewing tolerance is 1e-5 times the radius, with a floor of eps*1000. The first
                // sewn shell with no open edges is used, and any other pieces are ignored.
                var openShells = Make3D.SewFaces(new[] { bottom, rearCap, arcSide, rearSide, top },
                    Math.Max(radius * 1e-5, Precision.eps * 1000.0), true);
                if (openShells is null || openShells.Length == 0) return null;
                Shell shell = null;
                for (int i = 0; i < openShells.Length; ++i)
                {
                    if (openShells[i] is not null && openShells[i].OpenEdges.Length == 0)
                    {
                        shell = openShells[i];
                        break;
                    }
                }
                if (shell is null) return null;
                // Vertex recalculation and outward orientation are attempted, but a failure in
                // either still returns the sewn shell.
                try { shell.RecalcVertices(); } catch { }
                try { shell.AssertOutwardOrientation(); } catch { }
                return shell;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Picks one result from boolean candidates. A candidate carrying the validated marker and
        /// proven closed and consistent wins outright. Otherwise the largest closed, consistent
        /// candidate whose volume shows that material was removed is returned, or null if none
        /// qualifies.
        /// </summary>
        private static Shell ChooseConvexFilletDifferenceResult(Shell[] shells, Shell originalShell)
        {
            if (shells is null || shells.Length == 0 || originalShell is null) return null;
            // Tracing is on whenever this environment variable is set to any non-empty value;
            // messages go to standard error.
            bool traceFilletDifference = !string.IsNullOrEmpty(
                Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_LOCAL"));
            void TraceFilletDifference(string message)
            {
                if (traceFilletDifference)
                {
                    Console.Error.WriteLine("[RoundEdges convex difference] " + message);
                }
            }
            for (int i = 0; i < shells.Length; ++i)
            {
                var candidate = shells[i];
                if (candidate is null) continue;
                try
                {
                    // Any exception while checking a candidate only skips it for this first pass;
                    // it still takes part in the volume-based pass below.
                    if (candidate.UserData.ContainsData("IxviTo.BRep.ExactSegmentedSheetMetalFillet.Validated") &&
                        candidate.OpenEdges.Length == 0 && candidate.IsClosed && candidate.CheckConsistency())
                    {
                        TraceFilletDifference("accepted validated exact segmented endpoint candidate");
                        return candidate;
                    }
                }
                catch { }
            }

            double originalVolume = 0.0;
            // If the original volume cannot be computed it counts as zero. The volume window below
            // is then skipped, and only closedness and size decide.
            try { originalVolume = Math.Abs(originalShell.Volume(Precision.eps)); }
            catch { originalVolume = 0.0; }
            Shell best = null;
            double bestVolume = double.MinValue;
            for (int i = 0; i < shells.Length; ++i)
            {
                var candidate = shells[i];
                if (candidate is null) continue;
                bool isClosedSolid = false;
                bool isClosed = false;
                int openEdgeCount = -1;
                bool consistent = false;
                try
                {
                    // Pole edges of a spherical face have no second face and leave the solid closed.
                    openEdgeCount = candidate.OpenEdgesExceptPoles.Length;
                    isClosed = candidate.IsClosed;
                    consistent = candidate.CheckConsistency();
                    isClosedSolid = openEdgeCount == 0 && isClosed && consistent;
                }
                catch
                {
                    isClosedSolid = false;
                }
                double candidateVolume = 0.0;
                // A failed volume evaluation counts as zero. With a known original volume, that
                // candidate then falls below the lower bound and is skipped.
                try { candidateVolume = Math.Abs(candidate.Volume(Precision.eps)); }
                catch { candidateVolume = 0.0; }
                TraceFilletDifference("candidate[" + i + "] open=" + openEdgeCount +
                    " closed=" + isClosed + " consistent=" + consistent +
                    " volume=" + candidateVolume.ToString("G17") +
                    " originalVolume=" + originalVolume.ToString("G17"));
                if (!isClosedSolid)
                    continue;
                if (originalVolume > Precision.eps)
                {
                    // Example: an original volume of 1000 admits candidates from 500 to 1010. With
                    // the tolerance max(1000·1e-8, eps·1e5), anything at or above 1000 minus that
                    // tolerance is rejected, because it shows no cut.
                    if (candidateVolume < originalVolume * 0.5 || candidateVolume > originalVolume * 1.01)
                        continue;
                    double equalVolumeTolerance = Math.Max(originalVolume * 1e-8, Precision.eps * 100000.0);
                    if (candidateVolume >= originalVolume - equalVolumeTolerance)
                        continue;
                }
                // The first qualifying candidate is always taken. Later ones replace it only with
                // a strictly larger volume, so ties keep the earlier index.
                if (best is null || candidateVolume > bestVolume)
                {
                    best = candidate;
                    bestVolume = candidateVolume;
                }
            }
            if (best is not null)
            {
                try { best.RecalcVertices(); } catch { }
                bool exactSegmentedOrientation = false;
                try
                {
                    exactSegmentedOrientation = best.UserData.ContainsData(
                        "IxviTo.BRep.ExactSegmentedSheetMetalFillet.Oriented");
                }
                catch { }
                TraceFilletDifference("best exactSegmentedOrientation=" + exactSegmentedOrientation +
                    " volume=" + bestVolume.ToString("G17"));
                // Shells marked as already oriented keep their orientation; all others are forced
                // outward, and a failure there is ignored.
                if (!exactSegmentedOrientation)
                {
                    try { best.AssertOutwardOrientation(); } catch { }
                }
            }
            return best;
        }

        /// <summary>
        /// Subtracts the wedge from the original shell and returns the first result that
        /// ChooseConvexFilletDifferenceResult accepts, or null. Strategies run in a fixed order: a
        /// combined face-list operation, then shell–shell difference with known tangent boundaries,
        /// then the plain difference with and without preserved splits. Each of the first two is
        /// tried with the wedge as built and with it reversed.
        /// </summary>
        private static Shell DifferenceConvexFilletCutWedge(Shell originalShell, Shell wedge,
            Face primarySupportFace = null, Face secondarySupportFace = null)
        {
            if (originalShell is null || wedge is null) return null;
            var filletDifferenceStopwatch = System.Diagnostics.Stopwatch.StartNew();
            bool traceFilletDifference = !string.IsNullOrEmpty(
                Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_LOCAL"));
            void TraceFilletDifference(string message)
            {
                if (traceFilletDifference)
                {
                    Console.Error.WriteLine("[RoundEdges convex difference +" +
                        filletDifferenceStopwatch.ElapsedMilliseconds + "ms] " + message);
                }
            }
            try
            {
                // The wedge must be a closed, consistent solid before any strategy is tried; an
                // exception while checking counts as a failure.
                if (wedge.OpenEdges.Length != 0 || !wedge.IsClosed || !wedge.CheckConsistency())
                    return null;
            }
            catch (Exception)
            {
                return null;
            }

            for (int reverseCutter = 0; reverseCutter < 2; ++reverseCutter)
            {
                try
                {
                    // Faces of both shells are cloned into one list and handed to the face-list
                    // constructor of BRepOperation. On the second pass the wedge faces are
                    // reversed so the other orientation can be tried.
                    var combinedFaces = new List<Face>();
                    foreach (Face originalFace in originalShell.Faces)
                        if (originalFace.Clone() is Face clonedOriginalFace)
                            combinedFaces.Add(clonedOriginalFace);
                    foreach (Face wedgeFace in wedge.Faces)
                    {
                        if (wedgeFace.Clone() is not Face clonedWedgeFace) continue;
                        if (reverseCutter != 0) clonedWedgeFace.ReverseOrientation();
                        combinedFaces.Add(clonedWedgeFace);
                    }
                    var combinedShell = new BRepOperation(combinedFaces);
                    var candidates = combinedShell.Result();
                    TraceFilletDifference("connect-multiple reverse=" + reverseCutter +
                        " count=" + (candidates is null ? "null" : candidates.Length.ToString()));
                    var chosen = ChooseConvexFilletDifferenceResult(candidates, originalShell);
                    if (chosen is not null) return chosen;
                }
                catch (Exception)
                {
                }
            }

            // These calls run on clones, and any exception is swallowed, so the strategies below
            // run whatever happens here.
            try
            {
                if (wedge.Clone() is Shell wedgeDiagnosticClone)
                {
                    wedgeDiagnosticClone.RecalcVertices();
                    wedgeDiagnosticClone.SplitPeriodicFaces();
                    wedgeDiagnosticClone.AssertOutwardOrientation();
                }
                if (originalShell.Clone() is Shell originalDiagnosticClone)
                {
                    originalDiagnosticClone.RecalcVertices();
                    originalDiagnosticClone.SplitPeriodicFaces();
                    originalDiagnosticClone.AssertOutwardOrientation();
                }
            }
            catch (Exception)
            {
            }

            for (int reverseCutter = 0; reverseCutter < 2; ++reverseCutter)
            {
                try
                {
                    // Each pass works on fresh clones. Recalculation and orientation failures are
                    // ignored before the cutter is optionally reversed.
                    var result = originalShell.Clone() as Shell;
                    var cutter = wedge.Clone() as Shell;
                    if (result is null || cutter is null) continue;
                    try
                    {
                        result.RecalcVertices();
                        result.AssertOutwardOrientation();
                    }
                    catch { }
                    try
                    {
                        cutter.RecalcVertices();
                        cutter.AssertOutwardOrientation();
                    }
                    catch { }
                    if (reverseCutter != 0) cutter.ReverseOrientation();
                    var knownTangentBoundaries = new Dictionary<Edge, System.Tuple<Face, Face>>();
                    // Known tangent boundaries are collected only when at least one support face
                    // is given. Otherwise the dictionary stays empty and the operation receives no
                    // hints.
                    if (primarySupportFace is not null || secondarySupportFace is not null)
                    {
                        // The tolerance is 1e-7 times the wedge extent, with a floor of eps*1000.
                        // For example, an extent of size 100 gives 1e-5.
                        double compatibilityTolerance = Math.Max(
                            wedge.GetExtent(0.0).Size * 1e-7, Precision.eps * 1000.0);
                        foreach (Face cutterFace in cutter.Faces)
                        {
                            // Only extruded or cylindrical cutter faces are searched, since the
                            // arc sides are built on those surfaces.
                            if (cutterFace?.Surface is not SurfaceOfLinearExtrusion &&
                                cutterFace?.Surface is not ICylinder)
                                continue;
                            foreach (Edge cutterEdge in cutterFace.AllEdges)
                            {
                                if (cutterEdge?.Curve3D is null ||
                                    cutterEdge.Vertex1 is null || cutterEdge.Vertex2 is null)
                                    continue;
                                Face matchingSupport = null;
                                // An edge is matched when both its vertices and its curve point at
                                // parameter 0.5 lie within tolerance of a support surface. The
                                // primary support is checked first and wins when both match.
                                foreach (Face supportFace in new[] { primarySupportFace, secondarySupportFace })
                                {
                                    if (supportFace?.Surface is null) continue;
                                    var midpoint = cutterEdge.Curve3D.PointAt(0.5);
                                    if (supportFace.Surface.GetDistance(cutterEdge.Vertex1.Position) <= compatibilityTolerance &&
                                        supportFace.Surface.GetDistance(midpoint) <= compatibilityTolerance &&
                                        supportFace.Surface.GetDistance(cutterEdge.Vertex2.Position) <= compatibilityTolerance)
                                    {
                                        matchingSupport = supportFace;
                                        break;
                                    }
                                }
                                if (matchingSupport is not null)
                                    knownTangentBoundaries[cutterEdge] = new System.Tuple<Face, Face>(matchingSupport, cutterFace);
                            }
                        }
                    }
                    TraceFilletDifference("known tangent boundaries=" + knownTangentBoundaries.Count);
                    var diagnosticOperation = new BRepOperation(result, cutter, knownTangentBoundaries,
                        Operation.difference, OperandContract.ClosedVolume);
                    var candidates = diagnosticOperation.Result();
                    TraceFilletDifference("shell-shell reverse=" + reverseCutter +
                        " count=" + (candidates is null ? "null" : candidates.Length.ToString()));
                    var chosen = ChooseConvexFilletDifferenceResult(candidates, originalShell);
                    if (chosen is not null) return chosen;
                }
                catch (Exception)
                {
                }
            }

            for (int preserveSplit = 0; preserveSplit < 2; ++preserveSplit)
            {
                try
                {
                    // The last stage uses the plain difference constructor, first with
                    // preserveSplit false and then true, and traces the exception type and message
                    // when a pass throws.
                    var operation = new BRepOperation(originalShell, wedge, Operation.difference,
                        preserveSplit != 0);
                    var candidates = operation.Result();
                    TraceFilletDifference("full shell-shell preserveSplit=" + (preserveSplit != 0) +
                        " count=" + (candidates is null ? "null" : candidates.Length.ToString()));
                    var chosen = ChooseConvexFilletDifferenceResult(candidates, originalShell);
                    if (chosen is not null) return chosen;
                }
                catch (Exception ex)
                {
                    TraceFilletDifference("full shell-shell preserveSplit=" + (preserveSplit != 0) +
                        " failed " + ex.GetType().Name + ": " + ex.Message);
                }
            }
            return null;
        }

        /// <summary>
        /// Builds a 2D shape on the face from at least three 3D curves that form a closed loop in
        /// some orientation; it returns null on any failure. Each curve gets a pcurve that is first
        /// aligned with the 3D curve's own direction. Then the orientation pattern that closes the
        /// 3D loop best is applied, and the pcurves are shifted by whole periods so they join in
        /// parameter space.
        /// </summary>
        private static SimpleShape MakeProjectedCutShape(Face face, params ICurve[] curves)
        {
            // Tracing here needs the variable to equal "1", ignoring case, unlike the non-empty
            // test used in the other methods.
            bool traceProjection = string.Equals(
                Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"),
                "1",
                StringComparison.OrdinalIgnoreCase);
            void TraceProjection(string message)
            {
                if (traceProjection)
                {
                    Console.Error.WriteLine("[ProjectedCut] " + message);
                }
            }
            if (face is null || curves is null || curves.Length < 3) return null;
            ICurve2D[] pcurves = new ICurve2D[curves.Length];
            for (int i = 0; i < curves.Length; ++i)
            {
                if (curves[i] is null)
                {
                    TraceProjection("null 3d curve index=" + i);
                    return null;
                }
                // A pcurve stored for this surface on a dual-surface curve is preferred. An
                // interpolated dual curve without one gets a ProjectedCurve limited to the face
                // domain. Only after both fail is plain surface projection used.
                if (curves[i] is IDualSurfaceCurve dualCurve)
                {
                    var exact = dualCurve.GetCurveOnSurface(face.Surface);
                    if (exact is not null) pcurves[i] = exact.Clone();
                }
                if (pcurves[i] is null && curves[i] is InterpolatedDualSurfaceCurve)
                {
                    pcurves[i] = new ProjectedCurve(curves[i].Clone(), face.Surface.Clone(), true, face.Domain, 0.0);
                }
                if (pcurves[i] is null) pcurves[i] = face.Surface.GetProjectedCurve(curves[i], 0.0);
                if (pcurves[i] is null)
                {
                    TraceProjection("projection failed index=" + i);
                    return null;
                }
                try
                {
                    // Both pcurve ends are mapped back to 3D and compared with the curve ends in
                    // each pairing. The pcurve is reversed when the swapped pairing has the
                    // smaller worst distance, so every pcurve then runs the same way as its 3D
                    // curve.
                    var converseStart = face.Surface.PointAt(pcurves[i].StartPoint);
                    var converseEnd = face.Surface.PointAt(pcurves[i].EndPoint);
                    double forward = Math.Max(converseStart | curves[i].StartPoint, converseEnd | curves[i].EndPoint);
                    double reversed = Math.Max(converseStart | curves[i].EndPoint, converseEnd | curves[i].StartPoint);
                    if (reversed < forward) pcurves[i].Reverse();
                }
                catch
                {
                    TraceProjection("endpoint evaluation failed index=" + i);
                    return null;
                }
            }

            // Every bit pattern over the curves is tried, with bit i meaning curve i is reversed;
            // three curves give 8 combinations. The pattern with the smallest largest gap wins,
            // and the smaller total gap breaks near-ties.
            int combinationCount = 1 << curves.Length;
            int selected = -1;
            double bestMaximum = double.MaxValue;
            double bestSum = double.MaxValue;
            for (int combination = 0; combination < combinationCount; ++combination)
            {
                double maximum = 0.0;
                double sum = 0.0;
                for (int i = 0; i < curves.Length; ++i)
                {
                    int next = (i + 1) % curves.Length;
                    bool reverseCurrent = (combination & (1 << i)) != 0;
                    bool reverseNext = (combination & (1 << next)) != 0;
                    var current = reverseCurrent ? curves[i].StartPoint : curves[i].EndPoint;
                    var following = reverseNext ? curves[next].EndPoint : curves[next].StartPoint;
                    double gap = current | following;
                    maximum = Math.Max(maximum, gap);
                    sum += gap;
                }
                if (maximum < bestMaximum || (Precision.IsEqual(maximum, bestMaximum) && sum < bestSum))
                {
                    selected = combination;
                    bestMaximum = maximum;
                    bestSum = sum;
                }
            }
            // The 3D loop must close within max(eps*10, 1e-6), or no shape is built.
            double gapTolerance = Math.Max(Precision.eps * 10.0, 1e-6);
            if (selected < 0 || !double.IsFinite(bestMaximum) || bestMaximum > gapTolerance)
            {
                TraceProjection("3d wire gap=" + bestMaximum.ToString("G17"));
                return null;
            }
            for (int i = 0; i < pcurves.Length; ++i)
            {
                // The reversals chosen from the 3D chain are applied to the pcurves, which is
                // valid because each pcurve was first aligned with its 3D curve.
                if ((selected & (1 << i)) != 0) pcurves[i].Reverse();
                if (i > 0)
                {
                    var previousEnd = pcurves[i - 1].EndPoint;
                    var currentStart = pcurves[i].StartPoint;
                    double deltaU = 0.0;
                    double deltaV = 0.0;
                    if (face.Surface.IsUPeriodic && double.IsFinite(face.Surface.UPeriod) &&
                        face.Surface.UPeriod > Precision.eps)
                    {
                        // The shift is the whole number of periods nearest the jump. Example: with
                        // a period of 2π, a previous end at u = 6.28 and a start at 0.0 round to
                        // one period, so the pcurve moves by 2π to join the previous one.
                        deltaU = Math.Round((previousEnd.x - currentStart.x) / face.Surface.UPeriod) *
                            face.Surface.UPeriod;
                    }
                    if (face.Surface.IsVPeriodic && double.IsFinite(face.Surface.VPeriod) &&
                        face.Surface.VPeriod > Precision.eps)
                    {
                        deltaV = Math.Round((previousEnd.y - currentStart.y) / face.Surface.VPeriod) *
                            face.Surface.VPeriod;
                    }
                    if (deltaU != 0.0 || deltaV != 0.0)
                        pcurves[i] = pcurves[i].GetModified(ModOp2D.Translate(deltaU, deltaV));
                }
                TraceProjection("pcurve[" + i + "] " + pcurves[i].StartPoint + " -> " + pcurves[i].EndPoint +
                    " residual=" + Math.Max(face.Surface.PointAt(pcurves[i].StartPoint) |
                    ((selected & (1 << i)) != 0 ? curves[i].EndPoint : curves[i].StartPoint),
                    face.Surface.PointAt(pcurves[i].EndPoint) |
                    ((selected & (1 << i)) != 0 ? curves[i].StartPoint : curves[i].EndPoint)).ToString("G17"));
            }
            // The pcurves are already chained, so an oriented border is built. A border with area
            // no larger than eps in size is rejected as degenerate.
            var border = Border.FromOrientedList(pcurves);
            if (border is null)
            {
                TraceProjection("oriented pcurve border failed surface=" + face.Surface.GetType().Name);
                return null;
            }
            if (Math.Abs(border.Area) <= Precision.eps)
            {
                TraceProjection("pcurve area=" + border.Area.ToString("G17"));
                return null;
            }
            TraceProjection("pcurve area=" + border.Area.ToString("G17"));
            return new SimpleShape(border);
        }

        /// <summary>
        /// Splits a closed 2D border that touches itself into simple borders, working through a
        /// queue of segment lists. First, any segment whose interior passes within tolerance of
        /// another segment's start point is split there. Then the loop is cut into two loops at the
        /// closest pair of coinciding start points. Lists with neither feature become borders.
        /// </summary>
        private static List<Border> IxviToDecomposeRepeatedVertexBorder(Border border, double tolerance)
        {
            var result = new List<Border>();
            if (border?.Segments is null || border.Segments.Length == 0) return result;
            var pending = new Queue<List<ICurve2D>>();
            pending.Enqueue(border.Segments.Select(segment => segment.Clone()).ToList());
            // Processing is limited to 256 iterations. Lists still queued when the budget runs out
            // are not added to the result.
            int splitBudget = 256;
            while (pending.Count > 0 && splitBudget-- > 0)
            {
                var current = pending.Dequeue();
                bool split = false;
                for (int vertexIndex = 0; vertexIndex < current.Count && !split; ++vertexIndex)
                {
                    var point = current[vertexIndex].StartPoint;
                    int previous = (vertexIndex + current.Count - 1) % current.Count;
                    for (int curveIndex = 0; curveIndex < current.Count; ++curveIndex)
                    {
                        // The segment starting at the vertex and the one ending there are skipped,
                        // because the vertex is their own endpoint.
                        if (curveIndex == vertexIndex || curveIndex == previous) continue;
                        var target = current[curveIndex];
                        double parameter;
                        try { parameter = target.PositionOf(point); }
                        catch { continue; }
                        // Only interior parameters are accepted; values within 1e-8 of either end
                        // would produce a zero-length piece.
                        if (!double.IsFinite(parameter) || parameter <= 1e-8 || parameter >= 0.99999999) continue;
                        GeoPoint2D projected;
                        try { projected = target.PointAt(parameter); }
                        catch { continue; }
                        if ((projected | point) > tolerance) continue;
                        ICurve2D[] pieces;
                        try { pieces = target.Split(parameter); }
                        catch { pieces = null; }
                        if (pieces is null || pieces.Length != 2 || pieces[0] is null || pieces[1] is null ||
                            pieces[0].Length <= Precision.eps || pieces[1].Length <= Precision.eps)
                            continue;
                        // Both pieces are snapped exactly to the vertex, and both copy the user
                        // data of the original segment. The split list is then requeued so further
                        // touches can be found.
                        pieces[0].EndPoint = point;
                        pieces[1].StartPoint = point;
                        pieces[0].UserData.CloneFrom(target.UserData);
                        pieces[1].UserData.CloneFrom(target.UserData);
                        current.RemoveAt(curveIndex);
                        current.Insert(curveIndex, pieces[1]);
                        current.Insert(curveIndex, pieces[0]);
                        split = true;
                        break;
                    }
                }
                if (split)
                {
                    pending.Enqueue(current);
                    continue;
                }

                int bestFirst = -1;
                int bestSecond = -1;
                double bestGap = double.MaxValue;
                for (int firstIndex = 0; firstIndex < current.Count; ++firstIndex)
                {
                    for (int secondIndex = firstIndex + 1; secondIndex < current.Count; ++secondIndex)
                    {
                        int firstLength = secondIndex - firstIndex;
                        int secondLength = current.Count - firstLength;
                        // Each sub-loop must keep at least two segments. Among such splits, the
                        // pair of start points with the smallest gap within tolerance is chosen.
                        if (firstLength < 2 || secondLength < 2) continue;
                        double endpointGap = current[firstIndex].StartPoint | current[secondIndex].StartPoint;
                        if (endpointGap <= tolerance && endpointGap < bestGap)
                        {
                            bestFirst = firstIndex;
                            bestSecond = secondIndex;
                            bestGap = endpointGap;
                        }
                    }
                }
                if (bestFirst < 0)
                {
                    var simpleBorder = Border.FromOrientedList(current.ToArray());
                    if (simpleBorder is not null) result.Add(simpleBorder);
                    continue;
                }
                // The first loop takes segments from bestFirst up to bestSecond. The second takes
                // the rest, wrapping around through the start of the list, so both stay in order.
                var first = new List<ICurve2D>();
                for (int index = bestFirst; index < bestSecond; ++index) first.Add(current[index]);
                var second = new List<ICurve2D>();
                for (int index = bestSecond; index < current.Count; ++index) second.Add(current[index]);
                for (int index = 0; index < bestFirst; ++index) second.Add(current[index]);
                if (first.Count >= 2) pending.Enqueue(first);
                if (second.Count >= 2) pending.Enqueue(second);
            }
            return result;
        }

        /// <summary>
        /// Returns the largest distance between the two curves at five evenly spaced parameters.
        /// With reverse set, the reference is read from its end. Null input or any exception gives
        /// double.MaxValue.
        /// </summary>
        private static double IxviToCurveResidual(ICurve candidate, ICurve reference, bool reverse)
        {
            if (candidate is null || reference is null) return double.MaxValue;
            try
            {
                double maximum = 0.0;
                double[] parameters = new[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
                for (int i = 0; i < parameters.Length; ++i)
                {
                    double referenceParameter = reverse ? 1.0 - parameters[i] : parameters[i];
                    maximum = Math.Max(maximum, candidate.PointAt(parameters[i]) | reference.PointAt(referenceParameter));
                }
                return maximum;
            }
            catch
            {
                return double.MaxValue;
            }
        }

        /// <summary>
        /// Measures how far the edge's pcurve on the face strays from its 3D curve. Direction is
        /// chosen by the smaller summed endpoint distance, with ties counted as forward. Null
        /// input, a missing pcurve or an exception gives double.MaxValue.
        /// </summary>
        private static double IxviToFacePCurveResidual(Edge edge, Face face)
        {
            if (edge?.Curve3D is null || face?.Surface is null) return double.MaxValue;
            try
            {
                var pcurve = edge.Curve2D(face);
                if (pcurve is null) return double.MaxValue;
                var pcurveStart = face.Surface.PointAt(pcurve.StartPoint);
                var pcurveEnd = face.Surface.PointAt(pcurve.EndPoint);
                double forward = (pcurveStart | edge.Curve3D.StartPoint) + (pcurveEnd | edge.Curve3D.EndPoint);
                double reversed = (pcurveStart | edge.Curve3D.EndPoint) + (pcurveEnd | edge.Curve3D.StartPoint);
                bool pcurveDescribesCurveStart = forward <= reversed;
                double maximum = 0.0;
                // There are 257 grid samples from 0 to 1. A second pass of 256 samples offset by
                // 0.375/256 catches deviations that fall between grid points.
                for (int sample = 0; sample <= 256; ++sample)
                {
                    double curveParameter = sample / 256.0;
                    double pcurveParameter = pcurveDescribesCurveStart ? curveParameter : 1.0 - curveParameter;
                    maximum = Math.Max(maximum,
                        face.Surface.PointAt(pcurve.PointAt(pcurveParameter)) | edge.Curve3D.PointAt(curveParameter));
                }
                for (int sample = 0; sample < 256; ++sample)
                {
                    double curveParameter = (sample + 0.375) / 256.0;
                    double pcurveParameter = pcurveDescribesCurveStart ? curveParameter : 1.0 - curveParameter;
                    maximum = Math.Max(maximum,
                        face.Surface.PointAt(pcurve.PointAt(pcurveParameter)) | edge.Curve3D.PointAt(curveParameter));
                }
                return maximum;
            }
            catch
            {
                return double.MaxValue;
            }
        }

        /// <summary>
        /// Compares 65 samples of the pcurve read forward and backward against the curve, picking
        /// the direction with the smaller largest distance and favouring forward on ties. It
        /// returns false on null input, non-finite residuals or an exception, leaving forward true
        /// and the residual at double.MaxValue.
        /// </summary>
        private static bool IxviToTryResolvePCurveForward(Face face, ICurve2D pcurve, ICurve curve,
            out bool forward, out double residual)
        {
            forward = true;
            residual = double.MaxValue;
            if (face?.Surface is null || pcurve is null || curve is null) return false;
            try
            {
                double startResidual = 0.0;
                double endResidual = 0.0;
                for (int sample = 0; sample <= 64; ++sample)
                {
                    double parameter = sample / 64.0;
                    startResidual = Math.Max(startResidual,
                        face.Surface.PointAt(pcurve.PointAt(parameter)) | curve.PointAt(parameter));
                    endResidual = Math.Max(endResidual,
                        face.Surface.PointAt(pcurve.PointAt(1.0 - parameter)) | curve.PointAt(parameter));
                }
                if (!double.IsFinite(startResidual) || !double.IsFinite(endResidual)) return false;
                forward = startResidual <= endResidual;
                residual = forward ? startResidual : endResidual;
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the largest distance over 65 equal parameter samples, assuming the pcurve and
        /// curve run the same way. Null input or an exception gives double.MaxValue.
        /// </summary>
        private static double IxviToCurvePCurveResidual(ICurve curve, ICurve2D pcurve, ISurface surface)
        {
            if (curve is null || pcurve is null || surface is null) return double.MaxValue;
            try
            {
                double maximum = 0.0;
                for (int sample = 0; sample <= 64; ++sample)
                {
                    double parameter = sample / 64.0;
                    maximum = Math.Max(maximum, surface.PointAt(pcurve.PointAt(parameter)) | curve.PointAt(parameter));
                }
                return maximum;
            }
            catch
            {
                return double.MaxValue;
            }
        }

        /// <summary>
        /// Uses the same same-direction comparison with 257 grid samples plus 256 samples offset by
        /// 0.375/256, giving a finer bound than the 65-sample version.
        /// </summary>
        private static double IxviToDenseCurvePCurveResidual(ICurve curve, ICurve2D pcurve, ISurface surface)
        {
            if (curve is null || pcurve is null || surface is null) return double.MaxValue;
            try
            {
                double maximum = 0.0;
                for (int sample = 0; sample <= 256; ++sample)
                {
                    double parameter = sample / 256.0;
                    maximum = Math.Max(maximum, surface.PointAt(pcurve.PointAt(parameter)) | curve.PointAt(parameter));
                }
                for (int sample = 0; sample < 256; ++sample)
                {
                    double parameter = (sample + 0.375) / 256.0;
                    maximum = Math.Max(maximum, surface.PointAt(pcurve.PointAt(parameter)) | curve.PointAt(parameter));
                }
                return maximum;
            }
            catch
            {
                return double.MaxValue;
            }
        }
    }
}
