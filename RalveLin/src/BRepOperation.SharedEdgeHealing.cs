/*
 * Repairs and installs exact boundary geometry on B-rep edges, and reports each failure as a false
 * return with a reason string. IxviToTryHealSharedEdgeForOperation tests an edge shared by two
 * faces against a tolerance. When needed it rebuilds the edge's 3D curve, derives a pcurve for
 * each face and installs both, then validates again. IxviToSetBoundaryCurve scans the edges of the
 * given faces for the one whose vertices best match an exact curve's endpoints, then installs that
 * curve with the best of up to three pcurve candidates. IxviToSetBoundaryCurveByReplacingChain
 * instead swaps a chain of two or more boundary edges for one new edge.
 * IxviToTryMapPreparedBoundaryVertices pairs an edge's vertices with a curve's start and end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin
{
    public partial class BRepOperation:OctTree<BRepItem>
    {
        /// <summary>
        /// Returns true when the edge already passes every residual check, or when it was rebuilt
        /// and passes them afterwards. The 3D curve and both pcurves are written only after every
        /// candidate passes its checks. If the final validation fails, the new geometry stays
        /// installed and only the return value and reason report the failure. The tolerance gates
        /// every residual, and the precision is passed to the reconstruction, orientation and shape
        /// checks.
        /// </summary>
        private static bool IxviToTryHealSharedEdgeForOperation(Edge edge, double tolerance, double precision, Action<string>? trace,
            out string? reason)
        {
            // A successful call leaves reason null. Every false return sets it.
            reason = null;
            // Both faces and both surfaces are needed, because every later residual is measured
            // against each of them.
            if (edge?.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null ||
                edge.PrimaryFace?.Surface == null || edge.SecondaryFace?.Surface == null)
            {
                reason = "shared edge, vertices, or support surfaces missing";
                return false;
            }

            Face primary = edge.PrimaryFace;
            Face secondary = edge.SecondaryFace;
            // The per-face orientation flags are read before any change, and they are reused when
            // the pcurves are oriented and installed.
            bool primaryForward = edge.Forward(primary);
            bool secondaryForward = edge.Forward(secondary);
            double curve3dPrimaryBefore = IxviToFaceCurveLocusResidual(edge, primary);
            double curve3dSecondaryBefore = IxviToFaceCurveLocusResidual(edge, secondary);
            double pcurvePrimaryBefore = IxviToFacePCurveResidual(edge, primary);
            double pcurveSecondaryBefore = IxviToFacePCurveResidual(edge, secondary);
            // Each value is tested with IsFinite first because a NaN compared with > is always
            // false, so a NaN residual would otherwise count as passing.
            bool curve3dBefore = !double.IsFinite(curve3dPrimaryBefore) ||
                                 !double.IsFinite(curve3dSecondaryBefore) ||
                                 curve3dPrimaryBefore > tolerance ||
                                 curve3dSecondaryBefore > tolerance;
            // Healing is triggered by a bad 3D locus residual or by a bad pcurve residual on
            // either face. A 3D failure alone also forces the curve to be rebuilt.
            bool healIsNeeded = curve3dBefore || !double.IsFinite(pcurvePrimaryBefore) ||
                                 !double.IsFinite(pcurveSecondaryBefore) ||
                                 pcurvePrimaryBefore > tolerance || pcurveSecondaryBefore > tolerance;
            if (!healIsNeeded)
            {
                return true; // Already valid.
            }

            // When only the pcurves fail, the existing 3D curve is kept, and the work is done on
            // the result of Clone rather than on edge.Curve3D until install.
            ICurve exactCurve = edge.Curve3D.Clone();
            if (curve3dBefore)
            {
                // When the 3D edge has become stale, reconstruct the analytic curve.
                // Orientation comes from the edge vertices.
                exactCurve = IxviToRebuildStableFaceIntersectionBoundary(
                    edge, edge.Vertex1.Position, edge.Vertex2.Position, precision, trace, true);
            }
            // Orientation is applied in both branches, so the curve runs from Vertex1 to Vertex2
            // whether it was rebuilt or cloned.
            exactCurve = IxviToOrientCurveBetweenEndpoints(
                exactCurve, edge.Vertex1.Position, edge.Vertex2.Position, precision);
            // The null test also covers a failed rebuild or a failed orientation, since either may
            // return null.
            if (exactCurve == null || !IxviToIsReasonableOpenBoundaryCurve(
                    exactCurve, edge.Vertex1.Position, edge.Vertex2.Position, precision))
            {
                reason = "exact shared intersection reconstruction failed";
                return false;
            }
            // The candidate must lie on both support surfaces within tolerance before any pcurve
            // is derived from it.
            double exactPrimaryLocus = IxviToCurveSurfaceLocusResidual(exactCurve, primary.Surface);
            double exactSecondaryLocus = IxviToCurveSurfaceLocusResidual(exactCurve, secondary.Surface);
            if (!double.IsFinite(exactPrimaryLocus) || !double.IsFinite(exactSecondaryLocus) ||
                exactPrimaryLocus > tolerance || exactSecondaryLocus > tolerance)
            {
                reason = "rebuilt shared curve is not on both supports residuals=" +
                         exactPrimaryLocus.ToString("G17") + "," + exactSecondaryLocus.ToString("G17");
                return false;
            }

            // Shared by both BuildPCurve calls. When both calls fail, the secondary face's message
            // is the one reported, because it overwrites the primary's.
            string? pcurveFailure = null;
            // Prefers the 2D curve that a dual-surface curve already carries, matched to the face
            // by reference to Surface1 or Surface2. Otherwise it projects the exact curve onto the
            // face surface with zero tolerance. It then periodic-adjusts the result into the face
            // extent, checks the resolved direction and residual, and flips the result to the
            // edge's orientation on that face.
            ICurve2D? BuildPCurve(Face face, bool forwardOnFace)
            {
                ICurve2D candidate = null;
                if (exactCurve is IDualSurfaceCurve dualExact)
                {
                    if (ReferenceEquals(face.Surface, dualExact.Surface1))
                    {
                        candidate = dualExact.Curve2D1?.Clone();
                    }
                    else if (ReferenceEquals(face.Surface, dualExact.Surface2))
                    {
                        candidate = dualExact.Curve2D2?.Clone();
                    }
                }
                // Projection is the fallback when the curve is not dual-surface, when neither
                // surface matches by reference, or when the matched 2D curve is null.
                if (candidate == null)
                {
                    candidate = face.Surface.GetProjectedCurve(exactCurve, 0.0d);
                }
                if (candidate == null)
                {
                    pcurveFailure = "missing pcurve for " + (face?.Surface?.GetType().Name ?? "null");
                    return null;
                }
                try
                {
                    SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), candidate);
                }
                catch
                {
                    // The residual test below decides whether this branch is usable.
                }
                // The residual here decides acceptance, so a failed periodic adjustment above only
                // matters if it leaves the curve off the face.
                if (!IxviToTryResolvePCurveForward(face, candidate, exactCurve, out bool wasForward, out double localResidual) ||
                    !double.IsFinite(localResidual) || localResidual > tolerance)
                {
                    pcurveFailure = "pcurve orientation/residual for " +
                                    (face?.Surface?.GetType().Name ?? "null") +
                                    " exact=" + exactCurve.GetType().Name +
                                    " dual=" + (exactCurve is IDualSurfaceCurve) +
                                    " residual=" + localResidual.ToString("G17") +
                                    " tolerance=" + tolerance.ToString("G17");
                    return null;
                }
                // For example, if the pcurve resolves as forward but the edge runs reversed on
                // this face, the pcurve is reversed to agree with the stored flag.
                if (wasForward != forwardOnFace)
                {
                    candidate.Reverse();
                }
                return candidate;
            }

            ICurve2D? primaryPCurve = BuildPCurve(primary, primaryForward);
            ICurve2D? secondaryPCurve = BuildPCurve(secondary, secondaryForward);
            // This retry runs only for a non-dual curve. It rebuilds from the vertices even when
            // the 3D curve was valid, in the hope that a dual-surface result carries usable 2D
            // curves.
            if ((primaryPCurve == null || secondaryPCurve == null) && !(exactCurve is IDualSurfaceCurve))
            {
                ICurve stableExactCurve = IxviToRebuildStableFaceIntersectionBoundary(
                    edge, edge.Vertex1.Position, edge.Vertex2.Position, precision, trace, true);
                stableExactCurve = IxviToOrientCurveBetweenEndpoints(
                    stableExactCurve, edge.Vertex1.Position, edge.Vertex2.Position, precision);
                // The retry result is adopted only if it is dual-surface, passes the open-curve
                // check and lies on both surfaces within tolerance. Otherwise the earlier failure
                // stands.
                if (stableExactCurve is IDualSurfaceCurve &&
                    IxviToIsReasonableOpenBoundaryCurve(
                        stableExactCurve, edge.Vertex1.Position, edge.Vertex2.Position, precision) &&
                    IxviToCurveSurfaceLocusResidual(stableExactCurve, primary.Surface) <= tolerance &&
                    IxviToCurveSurfaceLocusResidual(stableExactCurve, secondary.Surface) <= tolerance)
                {
                    exactCurve = stableExactCurve;
                    // This clears the earlier failure message, so the reason reflects only the
                    // retry.
                    pcurveFailure = null;
                    primaryPCurve = BuildPCurve(primary, primaryForward);
                    secondaryPCurve = BuildPCurve(secondary, secondaryForward);
                }
            }
            if (primaryPCurve == null || secondaryPCurve == null)
            {
                reason = "shared edge pcurve reconstruction failed" +
                         (string.IsNullOrEmpty(pcurveFailure) ? string.Empty : ": " + pcurveFailure);
                return false;
            }

            // The curve and pcurves are installed together with the orientation flags captured
            // before healing.
            edge.Curve3D = exactCurve;
            edge.SetPrimary(primary, primaryPCurve, primaryForward);
            edge.SetSecondary(secondary, secondaryPCurve, secondaryForward);
            // Both faces are invalidated because their edge geometry just changed.
            primary.InvalidateSecondaryData();
            secondary.InvalidateSecondaryData();

            // This repeats the entry checks on the installed edge. The same four residuals must
            // now all be finite and within tolerance.
            double pcurvePrimaryAfter = IxviToFacePCurveResidual(edge, primary);
            double pcurveSecondaryAfter = IxviToFacePCurveResidual(edge, secondary);
            double curve3dPrimaryAfter = IxviToFaceCurveLocusResidual(edge, primary);
            double curve3dSecondaryAfter = IxviToFaceCurveLocusResidual(edge, secondary);
            if (!double.IsFinite(pcurvePrimaryAfter) || !double.IsFinite(pcurveSecondaryAfter) ||
                !double.IsFinite(curve3dPrimaryAfter) || !double.IsFinite(curve3dSecondaryAfter) ||
                pcurvePrimaryAfter > tolerance || pcurveSecondaryAfter > tolerance ||
                curve3dPrimaryAfter > tolerance || curve3dSecondaryAfter > tolerance)
            {
                reason = "healed shared edge failed validation pcurve=" +
                         pcurvePrimaryAfter.ToString("G17") + "," + pcurveSecondaryAfter.ToString("G17") +
                         " locus=" + curve3dPrimaryAfter.ToString("G17") + "," +
                         curve3dSecondaryAfter.ToString("G17");
                return false;
            }
            // The trace fires only on success, and it reports the final residuals.
            if (trace != null)
            {
                trace("healed shared boundary surfaces=" + primary.Surface.GetType().Name + "/" +
                      secondary.Surface.GetType().Name + " pcurve=" +
                      pcurvePrimaryAfter.ToString("G17") + "," + pcurveSecondaryAfter.ToString("G17") +
                      " locus=" + curve3dPrimaryAfter.ToString("G17") + "," +
                      curve3dSecondaryAfter.ToString("G17"));
            }
            return true;
        }

        /// <summary>
        /// Picks the single edge, across all edges of all given faces, whose vertices match the
        /// exact curve's endpoints best in either direction, ranked by endpoint gap plus a capped
        /// curve residual. The chosen edge gets the curve, reversed if needed. Its pcurve on that
        /// face is the lowest-residual of the authoritative pcurve (possibly mapped between
        /// surfaces) and a direct projection. Returns false with a diagnostic reason when no edge
        /// is within tolerance or any residual fails. Later failures can leave the curve or pcurve
        /// already installed.
        /// </summary>
        private static bool IxviToSetBoundaryCurve(
            IEnumerable<Face> faces,
            ICurve exactCurve,
            ISurface authoritativeSurface,
            ICurve2D? authoritativePCurve,
            double tolerance,
            out Edge? boundaryEdge,
            out Face? boundaryFace,
            out double pcurveResidual,
            out string? reason)
        {
            boundaryEdge = null;
            boundaryFace = null;
            pcurveResidual = double.MaxValue;
            reason = null;
            if (faces == null || exactCurve == null || authoritativeSurface == null)
            {
                reason = "missing face, exact curve, or authoritative surface";
                return false;
            }

            // The best* diagnostics track the nearest edge by endpoint gap, regardless of
            // tolerance, and are used only in failure messages. boundaryEdge and boundaryFace
            // track the best-scoring edge that passed the tolerance gate.
            double bestScore = double.MaxValue;
            bool bestReverse = false;
            double bestEndpointResidual = double.MaxValue;
            double bestSameEndpointResidual = double.MaxValue;
            double bestReverseEndpointResidual = double.MaxValue;
            string bestCurveType = "none";
            GeoPoint bestEdgeStart = GeoPoint.Invalid;
            GeoPoint bestEdgeEnd = GeoPoint.Invalid;
            Face? bestFace = null;
            Edge? bestEdge = null;
            int candidateEdgeCount = 0;
            int reverseCandidateCount = 0;
            int acceptedCandidateCount = 0;
            foreach (Face face in faces)
            {
                if (face == null)
                {
                    continue;
                }
                // An edge bounded by several of the given faces is visited once per face, and the
                // face it was first accepted with wins a tie.
                foreach (Edge candidateEdge in face.AllEdges)
                {
                    if (candidateEdge == null || candidateEdge.Vertex1 == null || candidateEdge.Vertex2 == null)
                    {
                        continue;
                    }
                    candidateEdgeCount++;
                    // The gap for the same direction is the larger of the two endpoint gaps
                    // measured with |, so both ends must be close.
                    double sameResidual = System.Math.Max(
                        candidateEdge.Vertex1.Position | exactCurve.StartPoint,
                        candidateEdge.Vertex2.Position | exactCurve.EndPoint);
                    double reverseResidual = System.Math.Max(
                        candidateEdge.Vertex1.Position | exactCurve.EndPoint,
                        candidateEdge.Vertex2.Position | exactCurve.StartPoint);
                    // Reversal is chosen only when strictly better, so equal gaps keep the curve's
                    // own direction.
                    bool reverse = reverseResidual < sameResidual;
                    double endpointResidual = reverse ? reverseResidual : sameResidual;
                    if (double.IsFinite(endpointResidual) && endpointResidual < bestEndpointResidual)
                    {
                        bestEndpointResidual = endpointResidual;
                        bestSameEndpointResidual = sameResidual;
                        bestReverseEndpointResidual = reverseResidual;
                        bestCurveType = candidateEdge.Curve3D?.GetType().Name ?? "null";
                        bestEdgeStart = candidateEdge.Vertex1.Position;
                        bestEdgeEnd = candidateEdge.Vertex2.Position;
                        bestFace = face;
                        bestEdge = candidateEdge;
                    }

                    // Only edges within tolerance at both ends go on to be scored.
                    if (!double.IsFinite(endpointResidual) || endpointResidual > tolerance)
                    {
                        continue;
                    }
                    reverseCandidateCount++;
                    // An edge with no 3D curve scores as if its curve residual equalled tolerance.
                    double curveResidual = candidateEdge.Curve3D == null
                        ? tolerance
                        : IxviToCurveResidual(candidateEdge.Curve3D, exactCurve, reverse);
                    // The curve residual is capped at ten tolerances. For example, with tol 1e-6,
                    // endpoint gap 2e-7 and curve residual 5e-4, the score is 2e-7 + 1e-5 =
                    // 1.02e-5.
                    double score = endpointResidual + System.Math.Min(curveResidual, tolerance * 10.0d);
                    // Per-candidate tracing to standard error is enabled only when the environment
                    // variable equals "1".
                    if (string.Equals(
                            Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"),
                            "1",
                            StringComparison.OrdinalIgnoreCase))
                    {
                        Console.Error.WriteLine("[BoundaryPick] ep=" + endpointResidual.ToString("G6") +
                                                " curve=" + curveResidual.ToString("G6") +
                                                " tol=" + tolerance.ToString("G6") +
                                                " score=" + score.ToString("G6"));
                    }
                    // Because the comparison is strict, the first edge found with a given score is
                    // kept. acceptedCandidateCount counts improvements, not edges that pass the
                    // gate.
                    if (score >= bestScore)
                    {
                        continue;
                    }
                    bestScore = score;
                    bestReverse = reverse;
                    boundaryEdge = candidateEdge;
                    boundaryFace = face;
                    acceptedCandidateCount++;
                }
            }
            // With no edge within tolerance, optional diagnostics show the nearest edge's
            // endpoints and its existing and projected pcurves. Each diagnostic probe catches its
            // own exceptions.
            if (boundaryEdge == null || boundaryFace == null)
            {
                if (string.Equals(
                        Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"),
                        "1",
                        StringComparison.OrdinalIgnoreCase))
                {
                    Console.Error.WriteLine("[BoundaryMiss] n=" + bestEndpointResidual.ToString("G9") +
                                            " same=" + bestSameEndpointResidual.ToString("G9") +
                                            " reverse=" + bestReverseEndpointResidual.ToString("G9"));
                    Console.Error.WriteLine("[BoundaryExact0] " + exactCurve.StartPoint.x.ToString("G9") + " " +
                                            exactCurve.StartPoint.y.ToString("G9") + " " +
                                            exactCurve.StartPoint.z.ToString("G9"));
                    Console.Error.WriteLine("[BoundaryExact1] " + exactCurve.EndPoint.x.ToString("G9") + " " +
                                            exactCurve.EndPoint.y.ToString("G9") + " " +
                                            exactCurve.EndPoint.z.ToString("G9"));
                    Console.Error.WriteLine("[BoundaryNear0] " + bestEdgeStart.x.ToString("G9") + " " +
                                            bestEdgeStart.y.ToString("G9") + " " +
                                            bestEdgeStart.z.ToString("G9"));
                    Console.Error.WriteLine("[BoundaryNear1] " + bestEdgeEnd.x.ToString("G9") + " " +
                                            bestEdgeEnd.y.ToString("G9") + " " +
                                            bestEdgeEnd.z.ToString("G9"));
                    try
                    {
                        ICurve2D? existing = null;
                        string existingSlot = "unbound";
                        if (bestEdge != null && ReferenceEquals(bestEdge.PrimaryFace, bestFace))
                        {
                            existing = bestEdge.PrimaryCurve2D;
                            existingSlot = "primary";
                        }
                        else if (bestEdge != null && ReferenceEquals(bestEdge.SecondaryFace, bestFace))
                        {
                            existing = bestEdge.SecondaryCurve2D;
                            existingSlot = "secondary";
                        }
                        Console.Error.WriteLine("[BoundaryUV] slot=" + existingSlot + " candidate=" +
                                                (existing?.GetType().Name ?? "null") + " " +
                                                (existing == null ? "null" : existing.StartPoint.ToString()) +
                                                " -> " +
                                                (existing == null ? "null" : existing.EndPoint.ToString()));
                    }
                    catch (Exception uvEx)
                    {
                        Console.Error.WriteLine("[BoundaryUVError] " + uvEx.GetType().Name + " " + uvEx.Message);
                    }
                    try
                    {
                        ICurve2D? exact = bestFace?.Surface?.GetProjectedCurve(exactCurve, 0.0d);
                        Console.Error.WriteLine("[BoundaryUVExact] exact=" + (exact?.GetType().Name ?? "null") +
                                                " " + (exact == null ? "null" : exact.StartPoint.ToString()) +
                                                " -> " + (exact == null ? "null" : exact.EndPoint.ToString()));
                    }
                    catch (Exception uvEx)
                    {
                        Console.Error.WriteLine("[BoundaryUVExactError] " + uvEx.GetType().Name + " " + uvEx.Message);
                    }
                }
                // The reason packs the nearest gap and the counters, so a failure can be read
                // without enabling tracing.
                reason = "not-found n=" + bestEndpointResidual.ToString("G6") +
                         " q=" + reverseCandidateCount.ToString() +
                         " a=" + acceptedCandidateCount.ToString() +
                         " c=" + candidateEdgeCount.ToString() +
                         " tol=" + tolerance.ToString("G6") +
                         " same=" + bestSameEndpointResidual.ToString("G17") +
                         " reverse=" + bestReverseEndpointResidual.ToString("G17") +
                         " curve=" + bestCurveType +
                         " exact=" + exactCurve.StartPoint + " -> " + exactCurve.EndPoint +
                         " candidate=" + bestEdgeStart + " -> " + bestEdgeEnd;
                return false;
            }

            try
            {
                // The clone is reversed when the chosen edge runs opposite to the curve, so
                // exactForEdge always runs from the edge's Vertex1 to its Vertex2.
                ICurve exactForEdge = exactCurve.Clone();
                if (exactForEdge == null)
                {
                    reason = "exact curve clone failed";
                    return false;
                }
                if (bestReverse)
                {
                    exactForEdge.Reverse();
                }

                bool projectedOnFace = false;
                // A supplied authoritative pcurve follows the same reversal. Without one, the
                // curve is projected onto the chosen face and periodic-adjusted, and no surface
                // mapping is needed.
                ICurve2D? transformedAuthoritative = authoritativePCurve?.Clone();
                if (transformedAuthoritative != null)
                {
                    if (bestReverse)
                    {
                        transformedAuthoritative.Reverse();
                    }
                }
                else
                {
                    transformedAuthoritative = boundaryFace.Surface.GetProjectedCurve(exactForEdge, tolerance);
                    projectedOnFace = true;
                    if (transformedAuthoritative != null)
                    {
                        SurfaceHelper.AdjustPeriodic(
                            boundaryFace.Surface,
                            boundaryFace.Area.GetExtent(),
                            transformedAuthoritative);
                    }
                }
                if (transformedAuthoritative == null)
                {
                    reason = "authoritative pcurve could not be constructed";
                    return false;
                }

                ModOp2D modification;
                // No 2D mapping is needed when the pcurve was made on this face or the surfaces
                // are the same object. Otherwise SameGeometry must confirm the surfaces match and
                // supply the 2D modification.
                if (projectedOnFace || ReferenceEquals(authoritativeSurface, boundaryFace.Surface))
                {
                    modification = ModOp2D.Identity;
                }
                else if (!authoritativeSurface.SameGeometry(transformedAuthoritative.GetExtent(), boundaryFace.Surface,
                             boundaryFace.Domain, tolerance, out modification))
                {
                    reason = "authoritative surface does not match rebuilt boundary face";
                    return false;
                }
                // Three candidates are tried: the pcurve unchanged, mapped by the modification,
                // and mapped by its inverse. The lowest residual wins and ties keep the earlier
                // one. The inverse candidate stays null if inverting throws.
                if (!projectedOnFace && !ReferenceEquals(authoritativeSurface, boundaryFace.Surface))
                {
                    ICurve2D forwardPCurve = transformedAuthoritative;
                    ICurve2D reversePCurve = transformedAuthoritative.GetModified(modification);
                    ICurve2D inversePCurve = null;
                    try
                    {
                        inversePCurve = transformedAuthoritative.GetModified(modification.GetInverse());
                    }
                    catch
                    {
                        inversePCurve = null;
                    }

                    double forwardResidual = IxviToCurvePCurveResidual(exactForEdge, forwardPCurve, boundaryFace.Surface);
                    double reverseResidual = IxviToCurvePCurveResidual(exactForEdge, reversePCurve, boundaryFace.Surface);
                    double inverseResidual = IxviToCurvePCurveResidual(exactForEdge, inversePCurve, boundaryFace.Surface);
                    transformedAuthoritative = forwardPCurve;
                    double bestTransformResidual = forwardResidual;
                    if (reverseResidual < bestTransformResidual)
                    {
                        transformedAuthoritative = reversePCurve;
                        bestTransformResidual = reverseResidual;
                    }
                    if (inverseResidual < bestTransformResidual)
                    {
                        transformedAuthoritative = inversePCurve;
                        bestTransformResidual = inverseResidual;
                    }
                }

                // The dense residual is the figure that decides acceptance of the transferred
                // pcurve.
                double dualPCurveResidual = IxviToDenseCurvePCurveResidual(
                    exactForEdge, transformedAuthoritative, boundaryFace.Surface);

                // Also evaluate the direct face projection of the exact curve and keep whichever
                // pcurve has the smaller actual 3D-pcurve residual.
                ICurve2D? directProjection = null;
                double directResidual = double.MaxValue;
                try
                {
                    directProjection = boundaryFace.Surface.GetProjectedCurve(exactForEdge, 0.0d);
                    if (directProjection != null)
                    {
                        SurfaceHelper.AdjustPeriodic(
                            boundaryFace.Surface,
                            boundaryFace.Area.GetExtent(),
                            directProjection);
                        directResidual = IxviToDenseCurvePCurveResidual(
                            exactForEdge, directProjection, boundaryFace.Surface);
                    }
                }
                catch
                {
                    directProjection = null;
                    directResidual = double.MaxValue;
                }
                // The direct projection replaces the transferred pcurve only when its residual is
                // strictly smaller.
                if (directProjection != null && directResidual < dualPCurveResidual)
                {
                    transformedAuthoritative = directProjection;
                    dualPCurveResidual = directResidual;
                    projectedOnFace = true;
                }

                if (!double.IsFinite(dualPCurveResidual) || dualPCurveResidual > tolerance)
                {
                    reason = "dense pcurve residual transferred=" + dualPCurveResidual.ToString("G17") +
                             " direct=" + directResidual.ToString("G17");
                    return false;
                }

                // The pcurve so far follows exactForEdge, and it is reversed below when the edge
                // runs backward on this face, matching the flag given to SetPrimary or
                // SetSecondary.
                bool installForward = boundaryEdge.Forward(boundaryFace);
                if (string.Equals(
                        Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"),
                        "1",
                        StringComparison.OrdinalIgnoreCase))
                {
                    Console.Error.WriteLine("[BoundaryInstallMapped] bestReverse=" + bestReverse +
                                            " forward=" + installForward + " projectedOnFace=" + projectedOnFace +
                                            " pre=" + IxviToCurvePCurveResidual(
                                                exactForEdge, transformedAuthoritative, boundaryFace.Surface)
                                            .ToString("G17") +
                                            " pcurve=" + transformedAuthoritative.StartPoint +
                                            " -> " + transformedAuthoritative.EndPoint);
                }
                if (!installForward)
                {
                    transformedAuthoritative.Reverse();
                }
                boundaryEdge.Curve3D = exactForEdge;
                // The pcurve goes into whichever slot, primary or secondary, already refers to
                // this face by reference.
                if (ReferenceEquals(boundaryEdge.PrimaryFace, boundaryFace))
                {
                    boundaryEdge.SetPrimary(boundaryFace, transformedAuthoritative, installForward);
                }
                else if (ReferenceEquals(boundaryEdge.SecondaryFace, boundaryFace))
                {
                    boundaryEdge.SetSecondary(boundaryFace, transformedAuthoritative, installForward);
                }
                else
                {
                    reason = "matching edge does not belong to the boundary face";
                    return false;
                }

                // This is a final check of the installed pcurve. On failure the new curve and
                // pcurve remain on the edge.
                pcurveResidual = IxviToFacePCurveResidual(boundaryEdge, boundaryFace);
                if (!double.IsFinite(pcurveResidual) || pcurveResidual > tolerance)
                {
                    reason = "face pcurve residual=" + pcurveResidual.ToString("G17");
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                reason = "boundary assignment failed " + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Replaces a chain of consecutive boundary edges on one face with a single new edge
        /// carrying the exact curve and its projected pcurve. Every face that has a matching chain
        /// is scored, and the lowest-scoring one is used. The new edge is then linked only to that
        /// face, and the old chain edges are disconnected from it.
        /// </summary>
        private static bool IxviToSetBoundaryCurveByReplacingChain(
            IEnumerable<Face> faces,
            ICurve exactCurve,
            double tolerance,
            int minimumEdgeCount,
            int maximumEdgeCount,
            out Edge? boundaryEdge,
            out Face? boundaryFace,
            out double pcurveResidual,
            out string? reason)
        {
            boundaryEdge = null;
            boundaryFace = null;
            pcurveResidual = double.MaxValue;
            reason = null;
            // A chain needs at least two edges. A single-edge boundary goes through
            // IxviToSetBoundaryCurve instead.
            if (faces == null || exactCurve == null ||
                !double.IsFinite(tolerance) || tolerance <= 0.0d ||
                minimumEdgeCount < 2 || maximumEdgeCount < minimumEdgeCount)
            {
                reason = "invalid face, exact curve, tolerance, or chain limits";
                return false;
            }

            Face? chosenFace = null;
            Edge[]? chosenEdges = null;
            bool chosenForward = true;
            ICurve2D? chosenPCurve = null;
            double chosenResidual = double.MaxValue;
            double chosenScore = double.MaxValue;
            int chosenEdgeCount = 0;
            string lastFailure = "no matching boundary chain";
            // Faces without a surface, or without a chain of the allowed length between the
            // curve's endpoints, are skipped. chosenEdgeCount counts the faces that produced a
            // chain, not edges.
            foreach (Face face in faces)
            {
                if (face?.Surface == null ||
                    !face.IxviToFindBoundaryEdgeChain(
                        exactCurve.StartPoint,
                        exactCurve.EndPoint,
                        tolerance,
                        minimumEdgeCount,
                        maximumEdgeCount,
                        out Edge[] edges,
                        out bool isForward))
                {
                    continue;
                }
                chosenEdgeCount++;
                try
                {
                    ICurve exact = exactCurve.Clone();
                    if (exact == null)
                    {
                        lastFailure = "exact curve clone failed";
                        continue;
                    }
                    // Projection first uses the tolerance and falls back to zero tolerance when
                    // that returns null.
                    ICurve2D pcurve = face.Surface.GetProjectedCurve(exact, tolerance);
                    if (pcurve == null)
                    {
                        pcurve = face.Surface.GetProjectedCurve(exact, 0.0d);
                    }
                    if (pcurve == null)
                    {
                        lastFailure = "face projection failed";
                        continue;
                    }
                    try
                    {
                        SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), pcurve);
                    }
                    catch
                    {
                        // IxviToTryResolvePCurveForward judges the actual adjusted pcurve.
                    }
                    if (!IxviToTryResolvePCurveForward(face, pcurve, exact, out bool pcurveForward, out double residual))
                    {
                        lastFailure = "pcurve orientation could not be resolved";
                        continue;
                    }
                    if (!double.IsFinite(residual) || residual > tolerance)
                    {
                        lastFailure = "pcurve projection residual=" + residual.ToString("G17");
                        continue;
                    }
                    // The chain ends are read in the face's own traversal order through
                    // StartVertex and EndVertex.
                    Vertex startVertex = edges[0]?.StartVertex(face);
                    Vertex endVertex = edges[^1]?.EndVertex(face);
                    if (startVertex == null || endVertex == null)
                    {
                        lastFailure = "boundary chain has no endpoint vertices";
                        continue;
                    }
                    // isForward decides which chain end pairs with the curve's start. The gap is
                    // the larger of the two end gaps.
                    double endpointResidual = isForward
                        ? System.Math.Max(startVertex.Position | exactCurve.StartPoint,
                            endVertex.Position | exactCurve.EndPoint)
                        : System.Math.Max(startVertex.Position | exactCurve.EndPoint,
                            endVertex.Position | exactCurve.StartPoint);
                    if (!double.IsFinite(endpointResidual) || endpointResidual > tolerance)
                    {
                        lastFailure = "boundary chain endpoint residual=" + endpointResidual.ToString("G17");
                        continue;
                    }
                    // Prefer the face whose boundary chain best explains the exact endpoints and the
                    // projected pcurve; shorter chains win ties.
                    double score = residual + endpointResidual + edges.Length * tolerance * 1e-9;
                    if (score >= chosenScore)
                    {
                        continue;
                    }
                    // The pcurve is flipped only after this face wins, so that it matches the
                    // chain direction stored as chosenForward.
                    if (pcurveForward != isForward)
                    {
                        pcurve.Reverse();
                    }
                    chosenFace = face;
                    chosenEdges = edges;
                    chosenForward = isForward;
                    chosenPCurve = pcurve;
                    chosenResidual = residual;
                    chosenScore = score;
                }
                catch (Exception ex)
                {
                    // A failure on one face is recorded and the loop moves on to the next face.
                    lastFailure = "boundary chain preparation failed " + ex.GetType().Name + ": " + ex.Message;
                }
            }
            if (chosenFace == null || chosenEdges == null || chosenPCurve == null)
            {
                // Only the last face's failure is reported, along with the candidate count.
                reason = lastFailure + " candidates=" + chosenEdgeCount.ToString();
                return false;
            }

            Edge replacement = null;
            bool installed = false;
            try
            {
                Vertex chainStart = chosenEdges[0].StartVertex(chosenFace);
                Vertex chainEnd = chosenEdges[chosenEdges.Length - 1].EndVertex(chosenFace);
                // The new edge's vertices run in the exact curve's direction, and the face
                // orientation is carried by chosenForward.
                Vertex topologyStart = chosenForward ? chainStart : chainEnd;
                Vertex topologyEnd = chosenForward ? chainEnd : chainStart;
                if (topologyStart == null || topologyEnd == null)
                {
                    reason = "selected boundary chain lost its endpoint vertices";
                    return false;
                }
                ICurve replacementCurve = exactCurve.Clone();
                if (replacementCurve == null)
                {
                    reason = "exact curve clone failed for replacement";
                    return false;
                }
                replacement = new Edge(replacementCurve, topologyStart, topologyEnd);
                replacement.SetPrimary(chosenFace, chosenPCurve, chosenForward);
                // Orientation is represented by the replacement's forward flag.
                double installedResidual = IxviToFacePCurveResidual(replacement, chosenFace);
                if (!double.IsFinite(installedResidual) || installedResidual > tolerance)
                {
                    replacement.DisconnectFromFace(chosenFace);
                    reason = "prepared chain replacement residual=" + installedResidual.ToString("G17");
                    return false;
                }
                if (!chosenFace.IxviToReplaceBoundaryEdgeChain(chosenEdges, replacement))
                {
                    replacement.DisconnectFromFace(chosenFace);
                    reason = "boundary chain reference replacement failed";
                    return false;
                }
                installed = true;
                // The old chain edges are disconnected only from the chosen face, so any other
                // face that uses them keeps its links.
                for (int i = 0; i < chosenEdges.Length; i++)
                {
                    Edge stale = chosenEdges[i];
                    if (stale != null && (ReferenceEquals(stale.PrimaryFace, chosenFace) ||
                                          ReferenceEquals(stale.SecondaryFace, chosenFace)))
                    {
                        stale.DisconnectFromFace(chosenFace);
                    }
                }
                // This check runs after installation. On failure the replacement stays in the face
                // and false is returned.
                pcurveResidual = IxviToFacePCurveResidual(replacement, chosenFace);
                if (!double.IsFinite(pcurveResidual) || pcurveResidual > tolerance)
                {
                    reason = "installed chain replacement residual=" + pcurveResidual.ToString("G17");
                    return false;
                }
                boundaryEdge = replacement;
                boundaryFace = chosenFace;
                return true;
            }
            catch (Exception ex)
            {
                // On an exception the replacement is detached only if it had not yet replaced the
                // chain.
                if (!installed && replacement != null &&
                    (ReferenceEquals(replacement.PrimaryFace, chosenFace) ||
                     ReferenceEquals(replacement.SecondaryFace, chosenFace)))
                {
                    replacement.DisconnectFromFace(chosenFace);
                }
                reason = "boundary chain replacement failed " + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Pairs the edge's Vertex1 and Vertex2 with the curve's start and end in whichever order
        /// gives the smaller worst-end gap, with ties going to the forward order. The vertices and
        /// gap are output whenever both gaps are finite, but true is returned only when the gap is
        /// within tolerance. For example, gaps of 0.3 forward and 1e-7 reversed give the swapped
        /// vertices and 1e-7.
        /// </summary>
        private static bool IxviToTryMapPreparedBoundaryVertices(
            Edge edge,
            ICurve exactCurve,
            double tolerance,
            out Vertex startVertex,
            out Vertex endVertex,
            out double residual)
        {
            startVertex = null;
            endVertex = null;
            residual = double.MaxValue;
            if (edge == null || exactCurve == null)
            {
                return false;
            }
            Vertex edgeStart = edge.Vertex1;
            Vertex edgeEnd = edge.Vertex2;
            if (edgeStart == null || edgeEnd == null)
            {
                return false;
            }
            double forwardResidual = System.Math.Max(edgeStart.Position | exactCurve.StartPoint,
                edgeEnd.Position | exactCurve.EndPoint);
            double reverseResidual = System.Math.Max(edgeStart.Position | exactCurve.EndPoint,
                edgeEnd.Position | exactCurve.StartPoint);
            if (!double.IsFinite(forwardResidual) || !double.IsFinite(reverseResidual))
            {
                return false;
            }
            if (forwardResidual <= reverseResidual)
            {
                startVertex = edgeStart;
                endVertex = edgeEnd;
                residual = forwardResidual;
            }
            else
            {
                startVertex = edgeEnd;
                endVertex = edgeStart;
                residual = reverseResidual;
            }
            return residual <= tolerance;
        }
    }
}
