/*
 * Builds the faces and closed wedge shells used to round edges at pocket (concave) and convex
 * corners. Side faces swept along a path curve are made by extrusion first, then by a NURBS grid
 * of moved copies of the section, with a ruled-surface shortcut for straight sections. The
 * adaptive wedges sample cross-sections along an open chain of edges. Each section is a point just
 * off the corner followed by nine fillet-arc points. Matching points of consecutive sections are
 * joined into strip faces, the ends get planar caps, and everything is sewn into a shell, with
 * Shell.MakeShell as the fallback when sewing leaves gaps.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin {
    public partial class BRepOperation : OctTree<BRepItem> {
        /// <summary>
        /// Moves only the section's two endpoints along alongPart and joins the two resulting
        /// sample curves with a ruled surface, so whatever lies between the endpoints becomes a
        /// straight ruling. Returns null on any failure so the caller can try another construction.
        /// </summary>
        private static Face MakePocketFilletRuledSideFaceAlongPart(ICurve sectionCurveAtStart, ICurve alongPart, double radius) {
            if (sectionCurveAtStart == null || alongPart == null) return null;
            // PocketFilletSweepSampleCount sets how many positions along the path are sampled;
            // fewer than two cannot define a sweep curve.
            int steps = PocketFilletSweepSampleCount(alongPart, radius);
            if (steps < 2) return null;
            try {
                GeoPoint[] startSample = new GeoPoint[steps];
                GeoPoint[] endSample = new GeoPoint[steps];
                GeoPoint sectionStart = sectionCurveAtStart.StartPoint;
                GeoPoint sectionEnd = sectionCurveAtStart.EndPoint;
                for (int i = 0; i < steps; i++) {
                    // Positions are spread evenly over 0..1, for example steps = 5 gives 0, 0.25,
                    // 0.5, 0.75 and 1.
                    double position = steps == 1 ? 0.0 : i / (double)(steps - 1);
                    ModOp move;
                    // A single position without a movement aborts the whole face, because the two
                    // sample arrays must stay the same length and fully filled.
                    if (!TryGetPocketFilletSegmentMovementAt(alongPart, position, out move)) return null;
                    startSample[i] = move * sectionStart;
                    endSample[i] = move * sectionEnd;
                }
                ICurve startSweep = MakePocketFilletSampledCurveForIxviTo(startSample);
                ICurve endSweep = MakePocketFilletSampledCurveForIxviTo(endSample);
                if (startSweep == null || endSweep == null) return null;
                RuledSurface ruled = new RuledSurface(startSweep, endSweep);
                // The face spans the parameter rectangle [0,1]×[0,1] of the ruled surface.
                Face res = Face.MakeFace(ruled, new RalveLin.Shapes.SimpleShape(RalveLin.Shapes.Border.MakeRectangle(0, 1.0, 0.0, 1.0)));
                if (res == null) return null;
                // Orientation is retried once by reversing; a face that fails the check both ways
                // is discarded.
                if (!res.CheckConsistency()) {
                    res.ReverseOrientation();
                    if (!res.CheckConsistency()) return null;
                }
                return res;
            } catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// Sweeps the section along alongPart by sampling a grid of points: nu points across the
        /// section at each of nv movement positions. Straight sections first try the cheaper ruled
        /// face and use the grid only if that fails.
        /// </summary>
        private static Face MakePocketFilletNurbsSideFaceAlongPart(ICurve sectionCurveAtStart, ICurve alongPart, double radius) {
            if (sectionCurveAtStart == null || alongPart == null) return null;
            if (sectionCurveAtStart is Line) {
                Face ruled = MakePocketFilletRuledSideFaceAlongPart(sectionCurveAtStart, alongPart, radius);
                if (ruled != null) return ruled;
            }

            // Two points describe a line exactly; a curved section is sampled at nine points so a
            // cubic can follow it.
            int nu = sectionCurveAtStart is Line ? 2 : 9;
            int nv = PocketFilletSweepSampleCount(alongPart, radius);
            if (nu < 2 || nv < 2) return null;
            try {
                GeoPoint[,] grid = new GeoPoint[nu, nv];
                for (int j = 0; j < nv; j++) {
                    double position = nv == 1 ? 0.0 : j / (double)(nv - 1);
                    ModOp move;
                    if (!TryGetPocketFilletSegmentMovementAt(alongPart, position, out move)) return null;
                    // The whole section is cloned and moved for every path sample, and PointAt(u)
                    // then reads it at u in 0..1.
                    ICurve moved = sectionCurveAtStart.CloneModified(move);
                    if (moved == null) return null;
                    for (int i = 0; i < nu; i++) {
                        double u = nu == 1 ? 0.0 : i / (double)(nu - 1);
                        grid[i, j] = moved.PointAt(u);
                    }
                }
                // Degree is capped at count minus one in each direction, so nu = 2 gives a linear
                // direction across the section and nu = 9 a cubic one.
                NurbsSurface surf = new NurbsSurface(grid, Math.Min(3, nu - 1), Math.Min(3, nv - 1), false, false);
                Face res = Face.MakeFace(surf, new RalveLin.Shapes.SimpleShape(RalveLin.Shapes.Border.MakeRectangle(0, 1.0, 0.0, 1.0)));
                if (res == null) return null;
                if (!res.CheckConsistency()) {
                    res.ReverseOrientation();
                    if (!res.CheckConsistency()) return null;
                }
                return res;
            } catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// Tries Make3D.ExtrudeCurveToFace first and accepts its face in either orientation. If
        /// extrusion throws, returns null or fails the consistency check both ways, the sampled
        /// NURBS sweep is used instead.
        /// </summary>
        private static Face MakePocketFilletSideFaceAlongPart(ICurve sectionCurveAtStart, ICurve alongPart, double radius, string debugName) {
            if (sectionCurveAtStart == null || alongPart == null) return null;
            Face extrudeRes = null;
            try {
                extrudeRes = Make3D.ExtrudeCurveToFace(sectionCurveAtStart, alongPart);
            } catch {
                extrudeRes = null;
            }
            if (extrudeRes != null) {
                if (extrudeRes.CheckConsistency()) return extrudeRes;
                extrudeRes.ReverseOrientation();
                if (extrudeRes.CheckConsistency()) return extrudeRes;
            }
            return MakePocketFilletNurbsSideFaceAlongPart(sectionCurveAtStart, alongPart, radius);
        }

        /// <summary>
        /// All or nothing: a null source entry or a failed clone makes the whole result null, so
        /// callers never receive a partly filled array.
        /// </summary>
        private static ICurve[] CloneModifiedCurves(ICurve[] source, ModOp modification) {
            if (source == null) return null;
            ICurve[] res = new ICurve[source.Length];
            for (int i = 0; i < source.Length; i++) {
                if (source[i] == null) return null;
                res[i] = source[i].CloneModified(modification);
                if (res[i] == null) return null;
            }
            return res;
        }

        /// <summary>
        /// Needs at least three curves that chain into a closed path. Clones go into the path so
        /// the caller's curve objects are not put into it.
        /// </summary>
        private static Face MakePocketFilletWedgeCapFace(ICurve[] sectionCurves) {
            if (sectionCurves == null || sectionCurves.Length < 3) return null;
            try {
                Path curves = Path.Construct();
                ICurve[] clonedCurves = new ICurve[sectionCurves.Length];
                for (int i = 0; i < sectionCurves.Length; i++) {
                    if (sectionCurves[i] == null) return null;
                    clonedCurves[i] = sectionCurves[i].Clone();
                }
                if (!curves.Set(clonedCurves)) return null;
                if (!curves.IsClosed) return null;
                // The planar face is built from the closed path by
                // MakePlanarFaceFromPathForIxviTo.
                return MakePlanarFaceFromPathForIxviTo(curves);
            } catch {
                return null;
            }
        }

        /// <summary>
        /// Caps one end of an adaptive wedge with a planar face through the section points. The
        /// polyline through the points must give a closed path, and the face is accepted in either
        /// orientation.
        /// </summary>
        private static Face MakePocketFilletAdaptiveWedgeCapFace(GeoPoint[] sectionPoints) {
            if (sectionPoints == null || sectionPoints.Length < 3) return null;
            try {
                Polyline section = Polyline.Construct();
                section.SetPoints(sectionPoints, true);
                Path sectionPath = Path.Construct();
                if (!sectionPath.Set(new ICurve[] { section })) return null;
                if (!sectionPath.IsClosed) return null;
                Face cap = MakePlanarFaceFromPathForIxviTo(sectionPath);
                if (cap == null) return null;
                if (!cap.CheckConsistency()) {
                    cap.ReverseOrientation();
                    if (!cap.CheckConsistency()) return null;
                }
                return cap;
            } catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// Builds the strip between section vertex sectionIndex and the next one across all
        /// sections. Index wraps, so with 10-point sections the strip for index 9 joins point 9
        /// back to point 0, closing the section loop. A NURBS grid is tried first, then a ruled
        /// surface between two fitted curves.
        /// </summary>
        private static Face MakePocketFilletAdaptiveWedgeStripFace(List<GeoPoint[]> sections, int sectionIndex, int spineDegree = 3) {
            if (sections == null || sections.Count < 2) return null;
            int sectionVertexCount = sections[0].Length;
            if (sectionVertexCount < 3) return null;
            // The modulo makes the last vertex pair with the first one.
            int nextSectionIndex = (sectionIndex + 1) % sectionVertexCount;

            GeoPoint[,] grid = new GeoPoint[2, sections.Count];
            for (int sideIndex = 0; sideIndex < sections.Count; sideIndex++) {
                // Every section must have exactly as many points as the first, otherwise matching
                // indices would pair unrelated points.
                if (sections[sideIndex] == null || sections[sideIndex].Length != sectionVertexCount) return null;
                grid[0, sideIndex] = sections[sideIndex][sectionIndex];
                grid[1, sideIndex] = sections[sideIndex][nextSectionIndex];
            }

            try {
                // Degree 1 across the strip, and along the sections spineDegree clamped to
                // 1..count−1. For example, two sections give degree 1, so the strip becomes a
                // bilinear patch.
                NurbsSurface ruled3d = new NurbsSurface(grid, 1, Math.Min(Math.Max(1, spineDegree), sections.Count - 1), false, false);
                Face face = Face.MakeFace(ruled3d, new RalveLin.Shapes.SimpleShape(RalveLin.Shapes.Border.MakeRectangle(0, 1.0, 0.0, 1.0)));
                if (face != null) {
                    if (!face.CheckConsistency()) {
                        face.ReverseOrientation();
                        if (face.CheckConsistency()) return face;
                    }
                    else {
                        return face;
                    }
                }
            } catch (Exception) {
            }

            // Fallback used when the NURBS strip could not be made or failed its consistency
            // check.
            try {
                GeoPoint[] sideA = new GeoPoint[sections.Count];
                GeoPoint[] sideB = new GeoPoint[sections.Count];
                double maxChord = 0.0;
                for (int sideIndex = 0; sideIndex < sections.Count; sideIndex++) {
                    sideA[sideIndex] = grid[0, sideIndex];
                    sideB[sideIndex] = grid[1, sideIndex];
                    // The | operator gives the distance between the two matched points; the
                    // largest one measures how wide the strip gets anywhere.
                    maxChord = Math.Max(maxChord, sideA[sideIndex] | sideB[sideIndex]);
                }
                // If both sides coincide everywhere within 1000·eps, the strip has no width and no
                // face is made.
                if (maxChord <= Precision.eps * 1000.0) return null;

                ICurve curveA = IxviToMakeCurve3D(sideA);
                ICurve curveB = IxviToMakeCurve3D(sideB);
                if (curveA == null || curveB == null) return null;

                // The two sides come from IxviToMakeCurve3D, and the face covers the [0,1]×[0,1]
                // rectangle of the ruled surface between them.
                RuledSurface ruled = new RuledSurface(curveA, curveB);
                Face fallbackFace = Face.MakeFace(ruled, new RalveLin.Shapes.SimpleShape(RalveLin.Shapes.Border.MakeRectangle(0, 1.0, 0.0, 1.0)));
                if (!fallbackFace.CheckConsistency()) {
                    fallbackFace.ReverseOrientation();
                    if (!fallbackFace.CheckConsistency()) return null;
                }
                return fallbackFace;
            } catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// Builds a cross-section of the pocket fillet wedge at a position on the edge curve:
        /// a point just inside the corner followed by nine points on the fillet arc.
        /// </summary>
        private static GeoPoint[] MakePocketFilletAdaptiveSection(
            Shell shell,
            Face commonFace,
            Edge edge,
            ICurve curve,
            double position,
            double radius) {
            if (shell == null || commonFace == null || edge == null || curve == null) return null;
            // The second face is the one across edge from commonFace; the fillet arc touches both
            // faces.
            Face otherFace = GetOtherFace(edge, commonFace);
            if (otherFace == null) return null;

            GeoPoint point;
            GeoVector tangent;
            try {
                point = curve.PointAt(position);
                tangent = curve.DirectionAt(position);
            } catch {
                return null;
            }
            // If the tangent at this position is degenerate, the direction of the edge's own 3D
            // curve at its middle is used.
            if (tangent.IsNullVector()) {
                try { tangent = edge.Curve3D.DirectionAt(0.5); } catch { tangent = GeoVector.NullVector; }
            }
            if (tangent.IsNullVector()) return null;
            tangent.Norm();

            GeoVector commonInward;
            // Inward directions are needed on both faces at the sample point; either one failing
            // drops the whole section.
            if (!TryGetInwardDirectionOnAnyFace(commonFace, edge, point, tangent, out commonInward)) return null;
            GeoVector otherInward;
            if (!TryGetInwardDirectionOnAnyFace(otherFace, edge, point, tangent, out otherInward)) return null;

            GeoVector dir0, dir1;
            GeoPoint voidPoint;
            // TryGetPocketVoidDirections supplies the two directions the fillet is built from,
            // dir0 on the common side and dir1 on the other side; both must be non-zero to
            // normalise.
            if (!TryGetPocketVoidDirections(shell, point, commonInward, radius, otherInward, radius, out dir0, out dir1, out voidPoint)) return null;
            if (dir0.IsNullVector() || dir1.IsNullVector()) return null;
            dir0.Norm();
            dir1.Norm();

            double tangentDistance;
            double centerD1Factor;
            // tangentDistance places the tangent points along each direction from the corner, and
            // centerD1Factor places the center along dir0 + dir1. For example, with dir0 =
            // (1,0,0), dir1 = (0,1,0), corner at the origin and tangentDistance 2, the tangent
            // points are (2,0,0) and (0,2,0).
            if (!TryGetPocketFilletDimensions(dir0, dir1, radius, out tangentDistance, out centerD1Factor)) return null;

            GeoPoint commonTangent = point + tangentDistance * dir0;
            GeoPoint otherTangent = point + tangentDistance * dir1;
            GeoPoint center = point + centerD1Factor * (dir0 + dir1);

            GeoVector offset0 = commonTangent - center;
            GeoVector offset1 = otherTangent - center;
            if (offset0.IsNullVector() || offset1.IsNullVector()) return null;
            // The cross product of the two radius vectors is the arc plane normal; if they are
            // parallel there is no plane and the section is rejected.
            GeoVector arcNormal = offset0 ^ offset1;
            if (arcNormal.IsNullVector()) return null;
            arcNormal.Norm();
            // normal × offset0 is the part of offset1 perpendicular to offset0, so angle 0 of the
            // arc sits at commonTangent and increasing angles turn toward otherTangent.
            GeoVector arcY = arcNormal ^ offset0;
            if (arcY.IsNullVector()) return null;
            arcY.Norm();
            // The dot product is clamped to [−1, 1] before Acos so rounding cannot produce NaN. A
            // zero sweep or a sweep of π or more is rejected, since the arc plane would then be
            // undefined or the arc would be a half circle or worse.
            double sweep = Math.Acos(Math.Max(-1.0, Math.Min(1.0, offset0.Normalized * offset1.Normalized)));
            if (sweep <= Precision.eps || sweep >= Math.PI) return null;

            Plane arcPlane = new Plane(center, offset0, arcY);
            Ellipse arc = Ellipse.Construct();
            // The arc uses the given radius rather than the length of offset0, so its ends lie
            // radius away from center along offset0 and at angle sweep.
            arc.SetArcPlaneCenterRadiusAngles(arcPlane, center, radius, 0.0, sweep);

            // Small open-start point avoids edge-only point-in-shell tests while keeping the
            // staircase spacing small relative to the fillet radius.
            double earlyBodyStep = Math.Max(radius * 0.01, Precision.eps * 1000.0);
            GeoPoint earlyBodyPoint = point - earlyBodyStep * dir0 - earlyBodyStep * dir1;
            // The layout is fixed: index 0 is the body point and indices 1..9 are arc points at
            // arc positions 0, 1/8, …, 1. Strip faces pair points by index, so every section along
            // a chain must keep this layout.
            GeoPoint[] section = new GeoPoint[10];
            section[0] = earlyBodyPoint;
            for (int k = 0; k < 9; k++) {
                double arcPosition = k / (double)(9 - 1);
                section[k + 1] = arc.PointAt(arcPosition);
            }
            return section;
        }

        /// <summary>
        /// Samples adaptive sections along every curve of an open path whose curves match
        /// orderedEdges one-to-one and in the same order. It then caps, strips and sews them into a
        /// wedge shell that has no open edges.
        /// </summary>
        private static Shell MakePocketFilletAdaptiveAddWedgeShellAlongOpenChain(
            Shell shell,
            Face commonFace,
            List<Edge> orderedEdges,
            Path path,
            double radius) {
            if (shell == null || commonFace == null || orderedEdges == null || path == null) return null;
            // Closed paths, empty chains and edge/curve count mismatches are rejected up front,
            // because curve i is paired with edge i.
            if (path.IsClosed || orderedEdges.Count == 0 || orderedEdges.Count != path.CurveCount) return null;

            try {
                List<GeoPoint[]> sections = new List<GeoPoint[]>();
                ICurve[] curves = path.Curves;
                for (int curveIndex = 0; curveIndex < curves.Length; curveIndex++) {
                    ICurve chainCurve = curves[curveIndex];
                    Edge chainEdge = orderedEdges[curveIndex];
                    if (chainCurve == null || chainEdge == null) return null;

                    // Each curve gets its own sample count, and one bad section anywhere aborts
                    // the whole wedge.
                    int steps = PocketFilletSweepSampleCount(chainCurve, radius);
                    if (steps < 2) return null;
                    for (int k = 0; k < steps; k++) {
                        // On a connected path the first sample of every later curve would repeat
                        // the previous curve's last one. For example, curves with 5 and 3 samples
                        // give 5 + 2 = 7 sections.
                        if (curveIndex > 0 && k == 0) continue;
                        double position = k / (double)(steps - 1);
                        GeoPoint[] section = MakePocketFilletAdaptiveSection(shell, commonFace, chainEdge, chainCurve, position, radius);
                        if (section == null) return null;
                        sections.Add(section);
                    }
                }
                if (sections.Count < 2) return null;

                List<Face> wedgeFaces = new List<Face>();
                Face startCap = MakePocketFilletAdaptiveWedgeCapFace(sections[0]);
                if (startCap == null) return null;
                wedgeFaces.Add(startCap);

                int sectionPointCount = sections[0].Length;
                // One strip per section point, ten for the ten-point sections; the wrap-around in
                // the strip builder makes them a closed tube.
                for (int sideIndex = 0; sideIndex < sectionPointCount; sideIndex++) {
                    Face stripFace = MakePocketFilletAdaptiveWedgeStripFace(sections, sideIndex, 3);
                    if (stripFace == null) return null;
                    wedgeFaces.Add(stripFace);
                }

                Face endCap = MakePocketFilletAdaptiveWedgeCapFace(sections[sections.Count - 1]);
                if (endCap == null) return null;
                // Both caps come from the same builder with the same point order, so the end cap
                // is reversed to face the opposite way from the start cap.
                endCap.ReverseOrientation();
                wedgeFaces.Add(endCap);

                // Sewing is tried first. If it gives no shell or leaves open edges,
                // Shell.MakeShell plus TryConnectOpenEdges is tried, and its shell is taken only
                // when fully closed.
                Shell wedgeShell = SewChamferFacesForIxviTo(wedgeFaces, "IxviTo PocketFilletAdaptiveWedge", true);
                if (wedgeShell == null || wedgeShell.OpenEdges.Length != 0) {
                    Shell directShell = null;
                    try {
                        directShell = Shell.MakeShell(wedgeFaces.ToArray(), true);
                        if (directShell != null && directShell.OpenEdges.Length != 0) directShell.TryConnectOpenEdges();
                    } catch {
                        directShell = null;
                    }
                    if (directShell != null && directShell.OpenEdges.Length == 0) wedgeShell = directShell;
                }
                if (wedgeShell == null) return null;
                // Only a closed shell is returned, whichever path built it.
                if (wedgeShell.OpenEdges.Length != 0) return null;
                return wedgeShell;
            } catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// Builds a convex-corner section at a given point and tangent. The face directions are
        /// chosen by probing the solid: of the four sign combinations, the first whose diagonal
        /// test point lies inside the shell is used.
        /// </summary>
        private static GeoPoint[] MakeConvexFilletAdaptiveCutSection(
            Shell shell,
            Face commonFace,
            Edge edge,
            GeoPoint point,
            GeoVector tangent,
            double radius) {
            if (shell == null || commonFace == null || edge == null) return null;

            Face otherFace = GetOtherFace(edge, commonFace);
            if (otherFace == null) return null;

            // Same fallback as in the pocket section: a degenerate tangent is replaced by the edge
            // curve's direction at its middle.
            if (tangent.IsNullVector()) {
                try { tangent = edge.Curve3D.DirectionAt(0.5); } catch { tangent = GeoVector.NullVector; }
            }
            if (tangent.IsNullVector()) return null;
            tangent.Norm();

            GeoVector nominalCommonInward;
            if (!TryGetInwardDirectionOnAnyFace(commonFace, edge, point, tangent, out nominalCommonInward)) return null;
            GeoVector nominalOtherInward;
            if (!TryGetInwardDirectionOnAnyFace(otherFace, edge, point, tangent, out nominalOtherInward)) return null;
            if (nominalCommonInward.IsNullVector() || nominalOtherInward.IsNullVector()) return null;
            nominalCommonInward.Norm();
            nominalOtherInward.Norm();

            // The probe offset is a quarter of the radius along each direction, for example radius
            // 4 gives 1 unit along each.
            double containmentDistance = Math.Max(radius * 0.25, Precision.eps * 1000.0);
            bool foundSolidInward = false;
            GeoVector commonInward = nominalCommonInward;
            GeoVector otherInward = nominalOtherInward;
            // Order tried is (+,+), (+,−), (−,+), (−,−); a Contains exception just skips that
            // combination.
            GeoVector[] commonCandidates = new GeoVector[] { nominalCommonInward, -nominalCommonInward };
            GeoVector[] otherCandidates = new GeoVector[] { nominalOtherInward, -nominalOtherInward };
            for (int i = 0; i < commonCandidates.Length && !foundSolidInward; i++) {
                for (int j = 0; j < otherCandidates.Length && !foundSolidInward; j++) {
                    GeoVector candidateCommon = commonCandidates[i];
                    GeoVector candidateOther = otherCandidates[j];
                    if (candidateCommon.IsNullVector() || candidateOther.IsNullVector()) continue;
                    candidateCommon.Norm();
                    candidateOther.Norm();
                    try {
                        if (shell.Contains(point + containmentDistance * candidateCommon + containmentDistance * candidateOther)) {
                            commonInward = candidateCommon;
                            otherInward = candidateOther;
                            foundSolidInward = true;
                        }
                    } catch {
                    }
                }
            }
            // If no combination tested inside, the nominal pair is tested once more, and a point
            // outside or an exception rejects the section.
            if (!foundSolidInward) {
                try {
                    if (!shell.Contains(point + containmentDistance * commonInward + containmentDistance * otherInward)) return null;
                } catch {
                    return null;
                }
            }

            nominalCommonInward = commonInward;
            nominalOtherInward = otherInward;

            double tangentDistance;
            double centerD1Factor;
            if (!TryGetPocketFilletDimensions(nominalCommonInward, nominalOtherInward, radius, out tangentDistance, out centerD1Factor)) return null;

            GeoPoint commonTangent = point + tangentDistance * nominalCommonInward;
            GeoPoint otherTangent = point + tangentDistance * nominalOtherInward;
            GeoPoint center = point + centerD1Factor * (nominalCommonInward + nominalOtherInward);

            GeoVector offset0 = commonTangent - center;
            GeoVector offset1 = otherTangent - center;
            if (offset0.IsNullVector() || offset1.IsNullVector()) return null;
            GeoVector arcNormal = offset0 ^ offset1;
            if (arcNormal.IsNullVector()) return null;
            arcNormal.Norm();
            GeoVector arcY = arcNormal ^ offset0;
            if (arcY.IsNullVector()) return null;
            arcY.Norm();
            double sweep = Math.Acos(Math.Max(-1.0, Math.Min(1.0, offset0.Normalized * offset1.Normalized)));
            if (sweep <= Precision.eps || sweep >= Math.PI) return null;

            Plane arcPlane = new Plane(center, offset0, arcY);
            Ellipse arc = Ellipse.Construct();
            arc.SetArcPlaneCenterRadiusAngles(arcPlane, center, radius, 0.0, sweep);

            // The body point steps back only 0.01% of the radius (radius 10 gives 0.001), far less
            // than the 1% used for pocket sections, but never less than 1000·eps.
            double earlyBodyStep = Math.Max(radius * 0.0001, Precision.eps * 1000.0);
            GeoPoint earlyBodyPoint = point - earlyBodyStep * nominalCommonInward - earlyBodyStep * nominalOtherInward;
            GeoPoint[] section = new GeoPoint[10];
            section[0] = earlyBodyPoint;
            for (int k = 0; k < 9; k++) {
                double arcPosition = k / (double)(9 - 1);
                section[k + 1] = arc.PointAt(arcPosition);
            }
            return section;
        }

        /// <summary>
        /// Overload that reads point and tangent from curve at position and forwards them.
        /// Exceptions from the curve evaluation become null.
        /// </summary>
        private static GeoPoint[] MakeConvexFilletAdaptiveCutSection(
            Shell shell,
            Face commonFace,
            Edge edge,
            ICurve curve,
            double position,
            double radius) {
            if (curve == null) return null;
            try {
                GeoPoint point = curve.PointAt(position);
                GeoVector tangent = curve.DirectionAt(position);
                return MakeConvexFilletAdaptiveCutSection(shell, commonFace, edge, point, tangent, radius);
            } catch {
                return null;
            }
        }

        /// <summary>
        /// Builds a convex-corner cut wedge along an open edge chain, the counterpart of
        /// <see cref="MakePocketFilletAdaptiveAddWedgeShellAlongOpenChain"/>. The first and last
        /// sections are moved beyond the chain ends along the end tangents.
        /// </summary>
        private static Shell MakeConvexFilletAdaptiveCutWedgeShellAlongOpenChain(
            Shell shell,
            Face commonFace,
            List<Edge> orderedEdges,
            Path path,
            double radius) {
            // Same chain rules as the pocket wedge: an open path whose curves pair one-to-one with
            // orderedEdges.
            if (shell == null || commonFace == null || orderedEdges == null || path == null) return null;
            if (path.IsClosed || orderedEdges.Count == 0 || orderedEdges.Count != path.CurveCount) return null;

            // Shifts every section point by the same vector, which keeps the section's shape; a
            // null section passes through as null.
            GeoPoint[] TranslateSection(GeoPoint[] section, GeoVector translation) {
                if (section == null) return null;
                GeoPoint[] res = new GeoPoint[section.Length];
                for (int i = 0; i < section.Length; i++) res[i] = section[i] + translation;
                return res;
            }

            try {
                List<GeoPoint[]> sections = new List<GeoPoint[]>();
                ICurve[] curves = path.Curves;

                // Extra end sections, placed beyond the chain ends along the end tangents.
                double overhang = Math.Max(radius * 1.25, Precision.eps * 1000.0);

                // The start section is built at the very first chain point with the start tangent,
                // then moved overhang backwards. For example, radius 2 gives an overhang of 2.5.
                ICurve firstCurve = curves[0];
                Edge firstEdge = orderedEdges[0];
                if (firstCurve == null || firstEdge == null) return null;
                GeoPoint startPoint = firstCurve.StartPoint;
                GeoVector startTangent = firstCurve.StartDirection;
                if (startTangent.IsNullVector()) startTangent = firstCurve.DirectionAt(0.0);
                if (startTangent.IsNullVector()) return null;
                startTangent.Norm();

                GeoPoint[] startInfinite = MakeConvexFilletAdaptiveCutSection(shell, commonFace, firstEdge, startPoint, startTangent, radius);
                GeoPoint[] startSection = TranslateSection(startInfinite, -overhang * startTangent);
                // A failed end section is left out rather than aborting, unlike the interior
                // sections, so the wedge may simply end at the chain point.
                if (startSection != null) sections.Add(startSection);

                for (int curveIndex = 0; curveIndex < curves.Length; curveIndex++) {
                    ICurve chainCurve = curves[curveIndex];
                    Edge chainEdge = orderedEdges[curveIndex];
                    if (chainCurve == null || chainEdge == null) return null;

                    int steps = PocketFilletSweepSampleCount(chainCurve, radius);
                    if (steps < 2) return null;
                    for (int k = 0; k < steps; k++) {
                        // Interior sampling follows the pocket wedge, including skipping the
                        // repeated first sample of every later curve.
                        if (curveIndex > 0 && k == 0) continue;
                        double position = k / (double)(steps - 1);
                        GeoPoint[] section = MakeConvexFilletAdaptiveCutSection(shell, commonFace, chainEdge, chainCurve, position, radius);
                        if (section == null) return null;
                        sections.Add(section);
                    }
                }

                ICurve lastCurve = curves[curves.Length - 1];
                Edge lastEdge = orderedEdges[orderedEdges.Count - 1];
                if (lastCurve == null || lastEdge == null) return null;
                GeoPoint endPoint = lastCurve.EndPoint;
                // The end section mirrors the start section: it is built at the last chain point
                // and moved overhang forwards along the end tangent.
                GeoVector endTangent = lastCurve.EndDirection;
                if (endTangent.IsNullVector()) endTangent = lastCurve.DirectionAt(1.0);
                if (endTangent.IsNullVector()) return null;
                endTangent.Norm();

                GeoPoint[] endInfinite = MakeConvexFilletAdaptiveCutSection(shell, commonFace, lastEdge, endPoint, endTangent, radius);
                GeoPoint[] endSection = TranslateSection(endInfinite, overhang * endTangent);
                if (endSection != null) sections.Add(endSection);

                if (sections.Count < 2) return null;
                int sectionPointCount = sections[0].Length;
                // Sections come from two builders here, so all lengths are checked against the
                // first before strips pair points by index.
                for (int i = 1; i < sections.Count; i++) {
                    if (sections[i] == null || sections[i].Length != sectionPointCount) return null;
                }

                List<Face> wedgeFaces = new List<Face>();
                Face startCap = MakePocketFilletAdaptiveWedgeCapFace(sections[0]);
                if (startCap == null) return null;
                wedgeFaces.Add(startCap);

                for (int sideIndex = 0; sideIndex < sectionPointCount; sideIndex++) {
                    Face stripFace = MakePocketFilletAdaptiveWedgeStripFace(sections, sideIndex, 3);
                    if (stripFace == null) return null;
                    wedgeFaces.Add(stripFace);
                }

                // The end cap is reversed for the same reason as in the pocket wedge, and sewing
                // falls back the same way.
                Face endCap = MakePocketFilletAdaptiveWedgeCapFace(sections[sections.Count - 1]);
                if (endCap == null) return null;
                endCap.ReverseOrientation();
                wedgeFaces.Add(endCap);

                Shell wedgeShell = SewChamferFacesForIxviTo(wedgeFaces, "IxviTo ConvexFilletAdaptiveCutWedge", true);
                if (wedgeShell == null || wedgeShell.OpenEdges.Length != 0) {
                    Shell directShell = null;
                    try {
                        directShell = Shell.MakeShell(wedgeFaces.ToArray(), true);
                        if (directShell != null && directShell.OpenEdges.Length != 0) directShell.TryConnectOpenEdges();
                    } catch {
                        directShell = null;
                    }
                    if (directShell != null && directShell.OpenEdges.Length == 0) wedgeShell = directShell;
                }
                if (wedgeShell == null) return null;
                if (wedgeShell.OpenEdges.Length != 0) return null;
                return wedgeShell;
            } catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// Projects point onto the face's underlying surface through PositionOf then PointAt. It
        /// does not check whether uv lies inside the face's bounds. On failure it returns false
        /// with projected equal to the input and uv at the origin.
        /// </summary>
        private static bool TryProjectPointOnFaceForIxviTo(Face face, GeoPoint point, out GeoPoint projected, out GeoPoint2D uv) {
            projected = point;
            uv = GeoPoint2D.Origin;
            if (face == null || face.Surface == null) return false;
            try {
                uv = face.Surface.PositionOf(point);
                projected = face.Surface.PointAt(uv);
                return true;
            } catch {
                return false;
            }
        }

        /// <summary>
        /// Builds an arc-only section for an existing fillet chain and fills an
        /// IxviToAdaptiveFilletSection. Unlike the other section builders it has no body point. The
        /// solid-containment direction search can be skipped, and trace writes each rejection
        /// reason to standard error.
        /// </summary>
        private static bool TryMakeExistingFilletAdaptiveSectionForIxviTo(
            Shell shell,
            Face commonFace,
            Edge edge,
            GeoPoint point,
            GeoVector tangent,
            double radius,
            out IxviToAdaptiveFilletSection section,
            bool skipSolidContainment = false,
            bool trace = false,
            string diagnosticLabel = null) {
            // Local helper that logs the reason when trace is set and always returns false, so
            // every failure path can be written as return Fail(...).
            bool Fail(string reason) {
                if (trace) {
                    try {
                        Console.Error.WriteLine("[RoundEdges existing-chain] adaptive section rejected " + diagnosticLabel + ": " + reason);
                    } catch {
                    }
                }
                return false;
            }

            section = null;
            // A radius at or below eps is rejected along with missing inputs.
            if (shell == null || commonFace == null || edge == null || radius <= Precision.eps) return Fail("invalid input");

            Face otherFace = GetOtherFace(edge, commonFace);
            if (otherFace == null || otherFace.Surface == null) return Fail("other face missing");

            if (tangent.IsNullVector()) {
                try { tangent = edge.Curve3D.DirectionAt(0.5); } catch { tangent = GeoVector.NullVector; }
            }
            if (tangent.IsNullVector()) return Fail("null tangent");
            tangent.Norm();

            GeoVector commonInward;
            if (!TryGetInwardDirectionOnAnyFace(commonFace, edge, point, tangent, out commonInward)) return Fail("common inward failed");
            GeoVector otherInward;
            if (!TryGetInwardDirectionOnAnyFace(otherFace, edge, point, tangent, out otherInward)) return Fail("other inward failed");
            if (commonInward.IsNullVector() || otherInward.IsNullVector()) return Fail("null inward");
            commonInward.Norm();
            otherInward.Norm();

            if (trace) {
                try {
                    Console.Error.WriteLine("[RoundEdges existing-chain] adaptive inward initial " + diagnosticLabel
                        + " point=" + point.ToString()
                        + " tangent=" + tangent.ToString()
                        + " common=" + commonInward.ToString()
                        + " other=" + otherInward.ToString());
                } catch {
                }
            }

            // Direction probing as in the convex cut section, four sign combinations at a quarter
            // of the radius, followed by a second round if all of them fail.
            if (!skipSolidContainment) {
                double containmentDistance = Math.Max(radius * 0.25, Precision.eps * 1000.0);
                bool foundSolidInward = false;
                GeoVector commonCandidate = commonInward;
                GeoVector otherCandidate = otherInward;
                GeoVector[] commonCandidates = new GeoVector[] { commonInward, -commonInward };
                GeoVector[] otherCandidates = new GeoVector[] { otherInward, -otherInward };
                for (int i = 0; i < commonCandidates.Length && !foundSolidInward; i++) {
                    for (int j = 0; j < otherCandidates.Length && !foundSolidInward; j++) {
                        GeoVector candidateCommon = commonCandidates[i];
                        GeoVector candidateOther = otherCandidates[j];
                        if (candidateCommon.IsNullVector() || candidateOther.IsNullVector()) continue;
                        candidateCommon.Norm();
                        candidateOther.Norm();
                        try {
                            if (shell.Contains(point + containmentDistance * candidateCommon + containmentDistance * candidateOther)) {
                                commonCandidate = candidateCommon;
                                otherCandidate = candidateOther;
                                foundSolidInward = true;
                            }
                        } catch {
                        }
                    }
                }

                if (!foundSolidInward) {
                    // Second round retries the same four combinations at points 5% of the radius
                    // ahead of and behind the sample along the tangent. For example, radius 10
                    // gives points 0.5 away.
                    double nudgeDistance = Math.Max(radius * 0.05, Precision.eps * 1000.0);
                    GeoPoint[] nudgePoints = new GeoPoint[] {
                        point + nudgeDistance * tangent,
                        point - nudgeDistance * tangent
                    };
                    for (int k = 0; k < nudgePoints.Length && !foundSolidInward; k++) {
                        GeoPoint nudgePoint = nudgePoints[k];
                        for (int i = 0; i < commonCandidates.Length && !foundSolidInward; i++) {
                            for (int j = 0; j < otherCandidates.Length && !foundSolidInward; j++) {
                                GeoVector candidateCommon = commonCandidates[i];
                                GeoVector candidateOther = otherCandidates[j];
                                if (candidateCommon.IsNullVector() || candidateOther.IsNullVector()) continue;
                                candidateCommon.Norm();
                                candidateOther.Norm();
                                try {
                                    if (shell.Contains(nudgePoint + containmentDistance * candidateCommon + containmentDistance * candidateOther)) {
                                        commonCandidate = candidateCommon;
                                        otherCandidate = candidateOther;
                                        foundSolidInward = true;
                                    }
                                } catch {
                                }
                            }
                        }
                    }
                }

                // If neither round found an inside point, the nominal pair at the original point
                // is tested last. Since the candidates start as the nominal pair, passing this
                // test keeps them.
                if (!foundSolidInward) {
                    try {
                        if (!shell.Contains(point + containmentDistance * commonInward + containmentDistance * otherInward)) return Fail("solid containment failed");
                    } catch {
                        return Fail("solid containment exception");
                    }
                }

                commonInward = commonCandidate;
                otherInward = otherCandidate;
            }

            if (trace) {
                try {
                    Console.Error.WriteLine("[RoundEdges existing-chain] adaptive inward final " + diagnosticLabel
                        + " common=" + commonInward.ToString()
                        + " other=" + otherInward.ToString());
                }
                catch {
                }
            }

            double tangentDistance;
            double centerD1Factor;
            if (!TryGetPocketFilletDimensions(commonInward, otherInward, radius, out tangentDistance, out centerD1Factor)) return Fail("fillet dimensions failed");

            GeoPoint commonTangent = point + tangentDistance * commonInward;
            GeoPoint otherTangent = point + tangentDistance * otherInward;
            GeoPoint projectedOtherTangent;
            GeoPoint2D otherUv;
            // otherTangent is snapped onto the other face's surface when the projected uv lies in
            // the face area. It is also snapped when the face has no area or the area test throws.
            // commonTangent is never projected.
            if (TryProjectPointOnFaceForIxviTo(otherFace, otherTangent, out projectedOtherTangent, out otherUv)) {
                try {
                    if (otherFace.Area == null || otherFace.Area.Contains(otherUv, true)) otherTangent = projectedOtherTangent;
                } catch {
                    otherTangent = projectedOtherTangent;
                }
            }

            // The center still comes from the unprojected directions, so after snapping offset1
            // may differ slightly in length and angle from offset0.
            GeoPoint center = point + centerD1Factor * (commonInward + otherInward);

            GeoVector offset0 = commonTangent - center;
            GeoVector offset1 = otherTangent - center;
            if (offset0.IsNullVector() || offset1.IsNullVector()) return Fail("null radius vector");
            GeoVector arcNormal = offset0 ^ offset1;
            if (arcNormal.IsNullVector()) return Fail("null arc normal");
            arcNormal.Norm();
            GeoVector arcY = arcNormal ^ offset0;
            if (arcY.IsNullVector()) return Fail("null arc y");
            arcY.Norm();
            // The sweep is measured after the projection, so it follows the snapped otherTangent.
            double sweep = Math.Acos(Math.Max(-1.0, Math.Min(1.0, offset0.Normalized * offset1.Normalized)));
            if (sweep <= Precision.eps || sweep >= Math.PI) return Fail("invalid sweep " + sweep.ToString("G17"));

            Plane arcPlane = new Plane(center, offset0, arcY);
            Ellipse arc = Ellipse.Construct();
            arc.SetArcPlaneCenterRadiusAngles(arcPlane, center, radius, 0.0, sweep);

            // Nine evenly spaced arc points at arc positions 0, 1/8, …, 1.
            const int ArcInnerSampleCount = 9;
            GeoPoint[] arcPoints = new GeoPoint[ArcInnerSampleCount];
            for (int k = 0; k < ArcInnerSampleCount; k++) {
                double pos = k / (double)(ArcInnerSampleCount - 1);
                arcPoints[k] = arc.PointAt(pos);
            }
            // Keep the original extended endpoints exact.  This prevents tiny remapping changes in
            // commonTangent / otherTangent from creating small gaps or overlaps between neighbouring
            // extended wedge faces after the rounded cap sections are later sewn together.
            arcPoints[0] = commonTangent;
            arcPoints[ArcInnerSampleCount - 1] = otherTangent;

            // The record keeps the corner, center, both tangent points, the sampled points and the
            // arc curve itself, so later steps can rebuild or join sections without recomputing
            // them.
            section = new IxviToAdaptiveFilletSection();
            section.Edge = edge;
            section.OtherFace = otherFace;
            section.Corner = point;
            section.Center = center;
            section.CommonTangent = commonTangent;
            section.OtherTangent = otherTangent;
            section.ArcPoints = arcPoints;
            section.ArcCurve = arc;
            return true;
        }
    }
}
