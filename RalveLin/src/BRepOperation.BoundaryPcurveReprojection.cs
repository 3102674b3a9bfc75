/*
 * Repairs an open shell whose only two open edges form a short detour on one planar face, by
 * closing it with one exact edge shared with a neighbouring cylinder or linear-extrusion face. The
 * main method works on a clone of the shell. It finds the two-edge chain between the
 * farthest-apart open endpoints and the single edge that closes it. It rebuilds that edge from the
 * plane/roller intersection, swaps it in for the chain, then re-projects pcurves where they have
 * drifted. The residual helper measures pcurve drift, and the reprojection helper rewrites a
 * face's pcurves; the main method measures first, tries the rewrite on a face clone, and only then
 * rewrites the real face.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Measures how far a face's pcurves, lifted back to 3D through the surface, stray from the
        /// edges' 3D curves. Each edge is sampled at parameters 0.25, 0.5 and 0.75, and the result
        /// is the largest distance seen. Edges without a 3D curve or lift, or that throw, are
        /// skipped.
        /// </summary>
        private static double IxviToBoundaryPcurveResidual(GeoObject.Face face)
        {
            // Infinity means "not measurable"; the caller tests IsFinite, so such faces are left
            // alone rather than treated as perfect.
            if (face?.Surface == null)
                return double.PositiveInfinity;

            double residual = 0.0;
            int samples = 0;
            foreach (Edge edge in face.AllEdges)
            {
                if (edge?.Curve3D == null)
                    continue;
                try
                {
                    ICurve2D pcurve2 = edge.Curve2D(face);
                    ICurve lifted = face.Surface.Make3dCurve(pcurve2);
                    if (lifted == null)
                        continue;
                    for (int i = 1; i <= 3; ++i)
                    {
                        double parameter = i * 0.25;
                        GeoPoint liftedPoint = lifted.PointAt(parameter);
                        // The distance is measured in both directions, so a lifted curve that
                        // covers only part of the 3D curve still shows its gap.
                        residual = Math.Max(residual, edge.Curve3D.DistanceTo(liftedPoint));
                        residual = Math.Max(residual, lifted.DistanceTo(edge.Curve3D.PointAt(parameter)));
                        samples += 2;
                    }
                }
                catch
                {
                }
            }
            // With no samples nothing was compared, so infinity is returned instead of the 0.0 the
            // accumulator still holds.
            return samples > 0 ? residual : double.PositiveInfinity;
        }

        /// <summary>
        /// Replaces every boundary pcurve of the face with a fresh projection of the edge's 3D
        /// curve. All projections are computed before any edge is changed, so a rejection in that
        /// first pass leaves the face as it was. Failures after the apply step leave the new
        /// pcurves in place, which is why the caller runs this on a face clone first.
        /// </summary>
        private static bool IxviToReprojectBoundaryPCurves(GeoObject.Face face, double tolerance)
        {
            if (face?.Surface == null)
                return false;

            List<(Edge edge, ICurve2D pcurve, bool primary, bool forward)> replacements = new();
            foreach (Edge edge in face.AllEdges)
            {
                // A seam edge carries two pcurves on the same face, which one projection cannot
                // represent, so the whole face is refused.
                if (edge?.Curve3D == null || edge.IsSeam())
                    return false;
                bool primary = Object.ReferenceEquals(edge.PrimaryFace, face);
                bool secondary = Object.ReferenceEquals(edge.SecondaryFace, face);
                // Equal flags mean the face is on both sides of the edge or on neither, so there
                // is no single slot to write.
                if (primary == secondary)
                    return false;
                try
                {
                    ICurve2D projected = face.Surface.GetProjectedCurve(edge.Curve3D, 0.0);
                    if (projected == null)
                        return false;
                    bool forward = edge.Forward(face);
                    // The projection follows the 3D curve's direction; it is reversed so it runs
                    // the way this face traverses the edge.
                    if (!forward)
                        projected.Reverse();
                    replacements.Add((edge, projected, primary, forward));
                }
                catch
                {
                    return false;
                }
            }

            foreach ((Edge edge, ICurve2D pcurve, bool primary, bool forward) in replacements)
            {
                if (primary)
                    edge.SetPrimary(face, pcurve, forward);
                else
                    edge.SetSecondary(face, pcurve, forward);
            }

            // Projections of periodic surfaces may land in different periods, so the face's
            // periodic normalization must also succeed.
            if (!face.IxviToNormalizePeriodicBoundaryPCurves(tolerance, out string _))
                return false;

            // Cached derived data still reflects the old pcurves; after invalidation Area is
            // rebuilt, and a null or empty area counts as failure.
            face.InvalidateSecondaryData();
            try
            {
                return face.Area != null && !face.Area.Empty;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns true with the repaired clone in repaired only if the result is closed,
        /// consistent and passes strict validation. Every rejection leaves repaired as openResult.
        /// The tolerance must be finite and positive.
        /// </summary>
        private bool IxviToTryRepairTwoEdgeSegmentedFilletEndpoint(GeoObject.Shell openResult, double tolerance, out GeoObject.Shell repaired)
        {
            repaired = openResult;
            if (openResult == null || !double.IsFinite(tolerance) || tolerance <= 0.0)
                return false;
            try
            {
                IxviToTraceBRepRepair("short segmented endpoint repair enter");

                // All edits below are made on this clone, and it is handed out only on success.
                GeoObject.Shell clone = openResult.Clone() as GeoObject.Shell;
                Edge[] openEdges = clone.OpenEdges;
                // Only the exact case of two open edges is handled.
                if (openEdges == null || openEdges.Length != 2)
                {
                    IxviToTraceBRepRepair("short segmented endpoint rejected: cloned open=" + (openEdges != null ? openEdges.Length.ToString() : "null"));
                    return false;
                }
                // Both open edges must share one primary face, and that face must be planar,
                // because the closing curve is later built as a plane intersection.
                GeoObject.Face endpointFace = openEdges[0]?.PrimaryFace;
                if (endpointFace == null ||
                    !object.ReferenceEquals(endpointFace, openEdges[1]?.PrimaryFace) ||
                    !(endpointFace.Surface is PlaneSurface))
                {
                    IxviToTraceBRepRepair("short segmented endpoint rejected: endpoint face mismatch");
                    return false;
                }

                List<GeoPoint> openEndpoints = new()
                {
                    openEdges[0].Vertex1.Position,
                    openEdges[0].Vertex2.Position,
                    openEdges[1].Vertex1.Position,
                    openEdges[1].Vertex2.Position
                };
                // The farthest pair of the four endpoints marks the detour's ends. For open edges
                // A–B and B–C, the pair A–C is longest, so start=A and end=C, and the shared B
                // drops out.
                GeoPoint start = openEndpoints[0];
                GeoPoint end = openEndpoints[0];
                double separatedDistance = -1.0;
                for (int i = 0; i < openEndpoints.Count; ++i)
                    for (int j = i + 1; j < openEndpoints.Count; ++j)
                    {
                        double distance = openEndpoints[i] | openEndpoints[j];
                        // Starting at -1 makes the first pair win even if every distance is 0. The
                        // strict comparison keeps the earlier pair on ties.
                        if (distance <= separatedDistance)
                            continue;
                        separatedDistance = distance;
                        start = openEndpoints[i];
                        end = openEndpoints[j];
                    }

                if (!endpointFace.IxviToFindBoundaryEdgeChain(start,
                        end, tolerance * 10.0, 2, 2, out Edge[] detour, out bool _))
                {
                    IxviToTraceBRepRepair("short segmented endpoint rejected: detour not found");
                    return false;
                }
                // The chain found must be exactly the two open edges, in either order.
                if (detour.Length != 2 ||
                    !openEdges.Contains(detour[0]) ||
                    !openEdges.Contains(detour[1]))
                {
                    IxviToTraceBRepRepair("short segmented endpoint rejected: detour mismatch");
                    return false;
                }

                // The closing edge must lie on a cylinder or extrusion face, not be in the detour,
                // join start and end in either order within tolerance, and border the planar face.
                Edge closingEdge = null;
                GeoObject.Face roller = null;
                foreach (GeoObject.Face face in clone.Faces)
                {
                    if (!(face?.Surface is ICylinder) && !(face?.Surface is SurfaceOfLinearExtrusion))
                        continue;
                    foreach (Edge candidate in face.AllEdges)
                    {
                        if (candidate == null ||
                            detour.Contains(candidate) ||
                            candidate.Vertex1 == null ||
                            candidate.Vertex2 == null)
                            continue;
                        bool sameEndpoints = (candidate.Vertex1.Position | start) <= tolerance &&
                            (candidate.Vertex2.Position | end) <= tolerance ||
                            (candidate.Vertex1.Position | end) <= tolerance &&
                            (candidate.Vertex2.Position | start) <= tolerance;
                        if (!sameEndpoints ||
                            !object.ReferenceEquals(candidate.PrimaryFace, endpointFace) &&
                            !object.ReferenceEquals(candidate.SecondaryFace, endpointFace))
                            continue;
                        // A second, different candidate makes the choice ambiguous, so the repair
                        // gives up without tracing.
                        if (closingEdge != null && !object.ReferenceEquals(closingEdge, candidate))
                            return false;
                        closingEdge = candidate;
                        roller = face;
                    }
                }
                if (closingEdge == null || roller == null)
                {
                    IxviToTraceBRepRepair("short segmented endpoint rejected: closing edge missing");
                    return false;
                }

                // Start and end are taken in the planar face's traversal order, and the new curve
                // is built to run from detourStart to detourEnd.
                Vertex detourStart = detour[0].StartVertex(endpointFace);
                Vertex detourEnd = detour[detour.Length - 1].EndVertex(endpointFace);
                if (detourStart == null || detourEnd == null || closingEdge.Curve3D == null)
                    return false;
                // This records whether the old closing curve began at detourStart. If it did not,
                // the replacement runs the other way and the roller's orientation flag must flip.
                bool startIsAtStart = (closingEdge.Curve3D.StartPoint | detourStart.Position) <=
                    (closingEdge.Curve3D.EndPoint | detourStart.Position);
                bool rollerForward = closingEdge.Forward(roller);
                ICurve replacementCurve = null;
                try
                {
                    try
                    {
                        // A failed simplification is ignored, and the repair continues with the
                        // roller as it is.
                        roller.Simplify(tolerance);
                    }
                    catch
                    {
                    }
                    PlaneSurface plane = (PlaneSurface)(object)endpointFace.Surface;
                    GeoPoint2D uv1 = roller.Surface.PositionOf(detourStart.Position);
                    GeoPoint2D uv2 = roller.Surface.PositionOf(detourEnd.Position);
                    uv2 = IxviToAdjustPeriodicNear(roller.Surface, uv1, uv2);
                    // The 1e-5 padding widens the parameter box, so an intersection ending exactly
                    // at the endpoints is not clipped.
                    double bounds = 0.00001;
                    IDualSurfaceCurve[] intersections = roller.Surface.GetPlaneIntersection(plane,
                        Math.Min(uv1.x, uv2.x) - bounds,
                        Math.Max(uv1.x, uv2.x) + bounds,
                        Math.Min(uv1.y, uv2.y) - bounds,
                        Math.Max(uv1.y, uv2.y) + bounds,
                        tolerance);
                    double bestError = double.MaxValue;
                    foreach (IDualSurfaceCurve intersection in intersections ?? Array.Empty<IDualSurfaceCurve>())
                    {
                        ICurve candidateCurve = intersection?.Curve3D?.Clone();
                        if (candidateCurve == null)
                            continue;
                        // Trimming uses a loose 1000×tolerance. The real fit is then judged by
                        // endpoint error in both orientations.
                        ICurve trimmed = IxviToTrimCurveBetween(candidateCurve, detourStart.Position,
                            detourEnd.Position, tolerance * 1000.0);
                        if (trimmed == null)
                            continue;
                        double forwardError = Math.Max(trimmed.StartPoint | detourStart.Position, trimmed.EndPoint | detourEnd.Position);
                        double reversedError = Math.Max(trimmed.StartPoint | detourEnd.Position, trimmed.EndPoint | detourStart.Position);
                        // For example, a forward error of 0.3 against a reversed error of 0.001
                        // reverses the curve, and 0.001 becomes its score.
                        if (reversedError < forwardError)
                            trimmed.Reverse();
                        double candidateError = Math.Min(forwardError, reversedError);
                        // Only a strictly better score replaces the current best, so ties keep the
                        // earlier intersection.
                        if (candidateError >= bestError)
                            continue;
                        bestError = candidateError;
                        replacementCurve = trimmed;
                    }
                }
                catch
                {
                    // Accept only the exact intersection adjudicated above.
                }
                if (replacementCurve == null)
                {
                    IxviToTraceBRepRepair("short segmented endpoint rejected: exact closing intersection missing");
                    return false;
                }

                // The curve's ends are pinned onto the vertex positions before the edge takes the
                // new curve and vertices.
                IxviToForceCurveEndPoints(replacementCurve, detourStart.Position, detourEnd.Position);
                closingEdge.Curve3D = replacementCurve;
                closingEdge.SetVertices(detourStart, detourEnd);
                // For example, rollerForward=true with startIsAtStart=false gives
                // closingForward=false, and the roller pcurve is reversed to match.
                bool closingForward = startIsAtStart ? rollerForward : !rollerForward;
                ICurve2D endpointPCurve = endpointFace.Surface.GetProjectedCurve(replacementCurve, 0.0);
                ICurve2D rollerPCurve = roller.Surface.GetProjectedCurve(replacementCurve, 0.0);
                if (endpointPCurve == null || rollerPCurve == null)
                    return false;
                if (!closingForward)
                    rollerPCurve.Reverse();
                // On the planar face the new curve runs the same way as the detour it replaces, so
                // its flag is true.
                if (object.ReferenceEquals(closingEdge.PrimaryFace, endpointFace))
                {
                    closingEdge.SetPrimary(endpointFace, endpointPCurve, true);
                    closingEdge.SetSecondary(roller, rollerPCurve, closingForward);
                }
                else if (object.ReferenceEquals(closingEdge.SecondaryFace, endpointFace))
                {
                    closingEdge.SetSecondary(endpointFace, endpointPCurve, true);
                    closingEdge.SetPrimary(roller, rollerPCurve, closingForward);
                }
                else
                    return false;

                if (!endpointFace.IxviToReplaceBoundaryEdgeChain(detour, closingEdge))
                {
                    IxviToTraceBRepRepair("short segmented endpoint rejected: detour replacement failed");
                    return false;
                }
                // The removed edges are detached from the face and their vertices so they do not
                // linger as dangling topology.
                foreach (Edge oldEdge in detour)
                {
                    oldEdge.DisconnectFromFace(endpointFace);
                    oldEdge.Vertex1?.RemoveEdge(oldEdge);
                    oldEdge.Vertex2?.RemoveEdge(oldEdge);
                }

                // Edge and vertex caches are stale after the topology change and are rebuilt
                // before OpenEdges is read.
                clone.ClearEdgeCache();
                clone.RecalcVertices();
                IxviToTraceBRepRepair("short segmented endpoint after detour open=" + clone.OpenEdges.Length);

                if (!roller.IxviToNormalizePeriodicBoundaryPCurves(tolerance, out string rollingPCurveFailure))
                {
                    IxviToTraceBRepRepair("short segmented rolling periodic rejected: " + rollingPCurveFailure);
                    return false;
                }

                // Rebuild the plane pcurves of projected circular edges on the roller.
                foreach (Edge candidateEdge in roller.AllEdges)
                {
                    // Ellipse edges between the roller and a plane whose plane pcurve is a
                    // projected-curve type get a fresh projection of their 3D curve. Orientation
                    // is handled as in the reprojection helper.
                    if (!(candidateEdge?.Curve3D is RalveLin.GeoObject.Ellipse))
                        continue;
                    RalveLin.GeoObject.Face otherFace = Object.ReferenceEquals(candidateEdge.PrimaryFace, roller)
                        ? candidateEdge.SecondaryFace
                        : (Object.ReferenceEquals(candidateEdge.SecondaryFace, roller) ? candidateEdge.PrimaryFace : null);
                    if (!(otherFace?.Surface is RalveLin.GeoObject.PlaneSurface))
                        continue;
                    RalveLin.Curve2D.ICurve2D recorded = candidateEdge.Curve2D(otherFace);
                    if (!(recorded is ProjectedCurve || recorded is InterpolatedDualSurfaceCurve.ProjectedCurve))
                        continue;
                    RalveLin.Curve2D.ICurve2D projected = otherFace.Surface.GetProjectedCurve(candidateEdge.Curve3D, 0.0);
                    if (projected == null)
                        return false;
                    bool forward = candidateEdge.Forward(otherFace);
                    if (!forward)
                        projected.Reverse();
                    if (Object.ReferenceEquals(candidateEdge.PrimaryFace, otherFace))
                        candidateEdge.SetPrimary(otherFace, projected, forward);
                    else
                        candidateEdge.SetSecondary(otherFace, projected, forward);
                }

                // Other cylinder faces are re-projected only when drift exceeds max(100×tolerance,
                // half the radius). For example, with tolerance 1e-6 and radius 2 the limit is 1.
                // A face clone is tried first and accepted only if its residual falls below a
                // tenth of the original, so an original of 3 needs under 0.3; then the real face
                // is rewritten.
                foreach (GeoObject.Face face in clone.Faces)
                {
                    if (!Object.ReferenceEquals(face, roller) && face?.Surface is RalveLin.GeoObject.ICylinder cylinder)
                    {
                        double originalResidual = IxviToBoundaryPcurveResidual(face);
                        double idealResidual = Math.Max(tolerance * 100.0, Math.Abs(cylinder.Radius) * 0.5);
                        if (double.IsFinite(originalResidual) && originalResidual > idealResidual)
                        {
                            GeoObject.Face candidateFace = face.Clone() as GeoObject.Face;
                            if (candidateFace == null || !IxviToReprojectBoundaryPCurves(candidateFace, tolerance))
                                return false;
                            double candidateResidual = IxviToBoundaryPcurveResidual(candidateFace);
                            if (!double.IsFinite(candidateResidual) || candidateResidual >= originalResidual * 0.1 ||
                                !IxviToReprojectBoundaryPCurves(face, tolerance))
                                return false;
                            clone.UserData.Add("IxviTo.BRep.ExactSegmentedSheetMetalFillet.Oriented", true);
                        }
                    }
                }

                // Planar faces merge same-surface edges, then repeat the collinear merge until it
                // reports no further change.
                foreach (GeoObject.Face face in clone.Faces)
                {
                    if (face?.Surface is PlaneSurface)
                    {
                        face.CombineConnectedSameSurfaceEdges();
                        while (face.IxviToCombineAdjacentCollinearPlanarEdges(tolerance * 10.0)) { }
                    }
                }
                clone.ClearEdgeCache();
                clone.RecalcVertices();

                // The clone must have no open edges and be closed and consistent before strict
                // validation.
                if (clone.OpenEdges.Length != 0 || !clone.IsClosed || !clone.CheckConsistency())
                    return false;
                // The strict tolerance never drops below 100×Precision.eps.
                double strictTolerance = Math.Max(tolerance, Precision.eps * 100.0);
                if (!RalveLin.GeoObject.BRepDiagnostics.ValidateShellStrict(clone,
                        strictTolerance, out string strictFailure))
                {
                    IxviToTraceBRepRepair("short segmented endpoint strict validation rejected: " + strictFailure);
                    return false;
                }
                clone.UserData.Add("IxviTo.BRep.ExactSegmentedSheetMetalFillet.Validated", true);
                IxviToTraceBRepRepair("short segmented endpoint detour removed openBefore=2 openAfter=0");
                repaired = clone;
                return true;
            }
            catch (Exception error)
            {
                // Any exception is traced, and the untouched input is returned.
                IxviToTraceBRepRepair("short segmented endpoint repair failed " +
                    error.GetType().Name + ": " + error.Message);
                repaired = openResult;
                return false;
            }
        }
    }
}
