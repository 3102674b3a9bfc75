/*
 * Repairs B-spline pole rows so they lie on a support surface, and builds paired 3D and two-UV
 * curve pieces between two surfaces. It also picks pcurve orientations, matches loop segments to
 * stored boundaries and tests torus isoparameters as support candidates. Most helpers read and
 * write state structs passed by ref, so a caller's pole grids, point lists and segment lists are
 * changed in place. Paired segments are added to three parallel lists in index order, and each new
 * piece must start where the previous one ended. Recursive splitting rolls those lists back when a
 * larger cover fails.
 */
using RalveLin.Curve2D;

using RalveLin.GeoObject;
using System;
using System.Collections.Generic;
using System.Linq;
namespace RalveLin { 
public partial class BRepOperation:OctTree<BRepItem>
    {
        /// <summary>
        /// Repairs one row of four equally weighted poles so that the resulting cubic
        /// lies on the supporting surface. A constant-u boundary on a linear extrusion
        /// is replaced by the straight row between its endpoints; otherwise the two
        /// inner poles are fitted by least squares to the projection onto the support.
        /// </summary>
        private static bool cpf(Edge boundaryEdge, bool fixedU, int fixedIndex, GeoObject.Face support, out double maximumResidual, ref AttemptState a, ref RowState b)
        {
            // The row is addressed through RowShape: with fixedU the poles are
            // b.repairedPoles[fixedIndex, i], otherwise b.repairedPoles[i, fixedIndex]. GetRowPole
            // and SetRowPole use the same convention.
            RowShape row = new RowShape();
            row.fixedU = fixedU;
            row.fixedIndex = fixedIndex;
            // Stays at MaxValue on every early rejection, so callers never see a small residual
            // from a row that was not fitted.
            maximumResidual = double.MaxValue;
            if (support?.Surface == null)
                return false;
            // Only cubic rows are handled: the row length is the second dimension of the pole grid
            // when u is fixed and the first when v is fixed, and it must be exactly 4.
            int poleCount = row.fixedU ? b.repairedPoles.GetLength(1) : b.repairedPoles.GetLength(0);
            if (poleCount != 4)
                return false;
            // With no weight grid every weight counts as 1.0. Otherwise the row's weights are read
            // with the same indexing as the poles.
            double[] weights = new double[poleCount];
            for (int i = 0; i < poleCount; ++i)
                weights[i] = b.repairedWeights == null ? 1.0 : row.fixedU ? b.repairedWeights[row.fixedIndex, i] : b.repairedWeights[i, row.fixedIndex];
            // All weights must equal the first one within a relative 1e-12, with 1e-12 as the
            // floor. For example, weights[0] = 2 allows a difference of 2e-12. With equal weights
            // the rational cubic is the polynomial cubic of the same poles, so the unweighted fit
            // below is valid.
            for (int i = 1; i < poleCount; ++i)
            {
                if (Math.Abs(weights[i] - weights[0]) > Math.Max(1e-12, Math.Abs(weights[0]) * 1e-12))
                    return false;
            }
            // A boundary with constant u on a linear extrusion is a straight
            // generator: emit the straight row between the endpoints that match
            // the current first and last poles.
            if (support.Surface is SurfaceOfLinearExtrusion)
            {
                // The edge's 2D curve on the support is what shows whether the boundary has
                // constant u. With no edge or no pcurve, only the least-squares fit is tried.
                ICurve2D boundary2D = boundaryEdge?.Curve2D(support);
                if (boundary2D != null)
                {
                    GeoPoint2D uvStart = boundary2D.StartPoint;
                    GeoPoint2D uvEnd = boundary2D.EndPoint;
                    // The u tolerance scales with the size of u and never drops below 1e-10. For u
                    // = 50 the endpoints may differ by up to 5e-9.
                    double scale = Math.Max(1.0, Math.Max(Math.Abs(uvStart.x), Math.Abs(uvEnd.x)));
                    if (Math.Abs(uvStart.x - uvEnd.x) <= scale * 1e-10)
                    {
                        GeoPoint start = support.Surface.PointAt(uvStart);
                        GeoPoint end = support.Surface.PointAt(uvEnd);
                        GeoPoint firstPole = GetRowPole(0, ref b, ref row);
                        GeoPoint lastPole = GetRowPole(3, ref b, ref row);
                        // The straight row may run either way, so both pairings of surface
                        // endpoints and current end poles are scored by the sum of their two
                        // distances. The pairing with the smaller sum wins, and the uv ends are
                        // swapped with it so the sampling below keeps the same orientation.
                        double endpointError = (firstPole | start) + (lastPole | end);
                        double swappedError = (firstPole | end) + (lastPole | start);
                        if (swappedError < endpointError)
                        {
                            GeoPoint swap = end;
                            end = start;
                            start = swap;
                            GeoPoint2D swap2D = uvEnd;
                            uvEnd = uvStart;
                            uvStart = swap2D;
                            endpointError = swappedError;
                        }
                        // The bound is twice the target tolerance because two endpoint distances
                        // are summed.
                        if (endpointError <= 2.0 * a.targetTolerance)
                        {
                            // Inner poles at one third and two thirds make the cubic a
                            // uniform-speed line, so the curve point at t equals start + t·(end −
                            // start). That is why the sampling below can compare against linePoint
                            // directly.
                            SetRowPole(0, start, ref b, ref row);
                            SetRowPole(1, start + (end - start) / 3.0, ref b, ref row);
                            SetRowPole(2, start + 2.0 * (end - start) / 3.0, ref b, ref row);
                            SetRowPole(3, end, ref b, ref row);
                            maximumResidual = 0.0;
                            // Checks 33 samples of the straight row against the surface at
                            // linearly interpolated v on the fixed u. A nonzero residual means the
                            // generator is not straight in that v range. If it exceeds the target
                            // tolerance, control falls through to the least-squares fit, starting
                            // from the straight poles already written.
                            for (int i = 0; i <= 32; ++i)
                            {
                                double t = i / 32.0;
                                GeoPoint linePoint = start + t * (end - start);
                                GeoPoint2D uv = new GeoPoint2D(uvStart.x, uvStart.y + t * (uvEnd.y - uvStart.y));
                                maximumResidual = Math.Max(maximumResidual, linePoint | support.Surface.PointAt(uv));
                            }
                            if (maximumResidual <= a.targetTolerance)
                                return true;
                        }
                    }
                }
            }
            // Fit the two inner poles by least squares to the projections of the
            // current cubic onto the support, keeping the end poles fixed.
            for (int iteration = 0; iteration < 6; ++iteration)
            {
                GeoPoint p0 = GetRowPole(0, ref b, ref row);
                GeoPoint p1 = GetRowPole(1, ref b, ref row);
                GeoPoint p2 = GetRowPole(2, ref b, ref row);
                GeoPoint p3 = GetRowPole(3, ref b, ref row);
                double s11 = 0.0;
                double s12 = 0.0;
                double s22 = 0.0;
                GeoVector r1 = GeoVector.NullVector;
                GeoVector r2 = GeoVector.NullVector;
                // Samples t = i/63 for i = 1..62, leaving out the ends, where the fixed end poles
                // already decide the curve.
                for (int i = 1; i < 63; ++i)
                {
                    double t = i / 63.0;
                    double s = 1.0 - t;
                    double basis0 = s * s * s;
                    double basis1 = 3.0 * s * s * t;
                    double basis2 = 3.0 * s * t * t;
                    double basis3 = t * t * t;
                    GeoPoint curvePoint = GeoPoint.Origin + basis0 * (p0 - GeoPoint.Origin) + basis1 * (p1 - GeoPoint.Origin) + basis2 * (p2 - GeoPoint.Origin) + basis3 * (p3 - GeoPoint.Origin);
                    GeoPoint projected;
                    try
                    {
                        projected = support.Surface.PointAt(support.Surface.PositionOf(curvePoint));
                    }
                    catch
                    {
                        return false;
                    }
                    // The remainder is the projected point minus the fixed end-pole terms, so only
                    // the two unknown inner-pole terms are left to match.
                    GeoVector remainder = projected - GeoPoint.Origin - basis0 * (p0 - GeoPoint.Origin) - basis3 * (p3 - GeoPoint.Origin);
                    s11 += basis1 * basis1;
                    s12 += basis1 * basis2;
                    s22 += basis2 * basis2;
                    r1 += basis1 * remainder;
                    r2 += basis2 * remainder;
                }
                // The normal equations are [s11 s12; s12 s22]·[p1; p2] = [r1; r2]. A determinant
                // within Precision.eps of zero rejects the row instead of dividing by it.
                double determinant = s11 * s22 - s12 * s12;
                if (!(Math.Abs(determinant) > Precision.eps))
                    return false;
                // Cramer's rule: p1 = (s22·r1 − s12·r2)/det and p2 = (s11·r2 − s12·r1)/det. Both
                // use the sums from the same round, so p2 is not computed from the new p1.
                SetRowPole(1, GeoPoint.Origin + (s22 * r1 - s12 * r2) / determinant, ref b, ref row);
                SetRowPole(2, GeoPoint.Origin + (s11 * r2 - s12 * r1) / determinant, ref b, ref row);
            }
            // The final check uses a denser grid of 129 samples. It measures each curve point
            // against its own projection onto the support, and any projection failure rejects the
            // row.
            maximumResidual = 0.0;
            for (int i = 0; i <= 128; ++i)
            {
                double t = i / 128.0;
                double s = 1.0 - t;
                double basis0 = s * s * s;
                double basis1 = 3.0 * s * s * t;
                double basis2 = 3.0 * s * t * t;
                double basis3 = t * t * t;
                GeoPoint curvePoint = GeoPoint.Origin + basis0 * (GetRowPole(0, ref b, ref row) - GeoPoint.Origin) + basis1 * (GetRowPole(1, ref b, ref row) - GeoPoint.Origin) + basis2 * (GetRowPole(2, ref b, ref row) - GeoPoint.Origin) + basis3 * (GetRowPole(3, ref b, ref row) - GeoPoint.Origin);
                GeoPoint projected;
                try
                {
                    projected = support.Surface.PointAt(support.Surface.PositionOf(curvePoint));
                }
                catch
                {
                    return false;
                }
                maximumResidual = Math.Max(maximumResidual, curvePoint | projected);
            }
            // Acceptance here uses maximumRepairTolerance, not the targetTolerance that gates the
            // straight-row branch.
            return double.IsFinite(maximumResidual) && maximumResidual <= a.maximumRepairTolerance;
        }

        /// <summary>
        /// Reads pole index along the row described by b, using the same indexing as the row length
        /// test in cpf.
        /// </summary>
        private static GeoPoint GetRowPole(int index, ref RowState a, ref RowShape b)
        {
            return b.fixedU ? a.repairedPoles[b.fixedIndex, index] : a.repairedPoles[index, b.fixedIndex];
        }

        /// <summary>
        /// Writes pole index along the row described by b, in place in a.repairedPoles.
        /// </summary>
        private static void SetRowPole(int index, GeoPoint point, ref RowState a, ref RowShape b)
        {
            if (b.fixedU)
                a.repairedPoles[b.fixedIndex, index] = point;
            else
                a.repairedPoles[index, b.fixedIndex] = point;
        }
        /// <summary>
        /// Determines whether the pcurve on the face runs in the same direction as the
        /// 3D curve by sampling both orientations. True in <paramref name="forward"/>
        /// means the pcurve already agrees with the curve; false means its reverse does.
        /// </summary>
        internal static bool TryPCurveOrientation(GeoObject.Face face, ICurve2D pcurve, GeoObject.ICurve curve, out bool forward, out double residual)
        {
            forward = true;
            residual = double.MaxValue;
            // forward stays true and residual stays MaxValue on this and every other failure, so
            // only the return value shows success.
            if (face?.Surface == null || pcurve == null || curve == null)
                return false;
            try
            {
                double forwardResidual = 0.0;
                double reverseResidual = 0.0;
                // Both orientations are sampled with the same 3D parameter t: the forward one
                // pairs pcurve(t) and the reverse one pairs pcurve(1 − t). Each keeps its largest
                // 3D distance.
                for (int i = 0; i <= 256; ++i)
                {
                    double t = i / 256.0;
                    forwardResidual = Math.Max(forwardResidual, face.Surface.PointAt(pcurve.PointAt(t)) | curve.PointAt(t));
                    reverseResidual = Math.Max(reverseResidual, face.Surface.PointAt(pcurve.PointAt(1.0 - t)) | curve.PointAt(t));
                }
                // A second set of 256 samples, shifted by 0.375 of a step, falls between the grid
                // points above and catches deviations the grid misses.
                for (int i = 0; i < 256; ++i)
                {
                    double t = (i + 0.375) / 256.0;
                    forwardResidual = Math.Max(forwardResidual, face.Surface.PointAt(pcurve.PointAt(t)) | curve.PointAt(t));
                    reverseResidual = Math.Max(reverseResidual, face.Surface.PointAt(pcurve.PointAt(1.0 - t)) | curve.PointAt(t));
                }
                if (!double.IsFinite(forwardResidual) || !double.IsFinite(reverseResidual))
                    return false;
                // Ties go to forward. The residual reported is the one of the chosen orientation.
                forward = forwardResidual <= reverseResidual;
                residual = forward ? forwardResidual : reverseResidual;
                return true;
            }
            catch
            {
                return false;
            }
        }


        /// <summary>
        /// Scans every non-null segment of every loop for the one whose surface endpoints best
        /// match the stored edge's 3D endpoints. Success needs that best error within a.tolerance.
        /// </summary>
        private static bool cpq(Edge storedBoundary, out int loopIndex, out int segmentIndex, out double endpointError, ref CurveCommonState a, ref ReconstructedIntersectionState b)
        {
            loopIndex = -1;
            segmentIndex = -1;
            endpointError = double.MaxValue;
            for (int i = 0; i < b.loops.Count; ++i)
            {
                ICurve2D[] loop = b.loops[i];
                for (int j = 0; j < loop.Length; ++j)
                {
                    ICurve2D segment = loop[j];
                    if (segment == null) continue;
                    GeoPoint start = a.face.Surface.PointAt(segment.StartPoint);
                    GeoPoint end = a.face.Surface.PointAt(segment.EndPoint);
                    // A segment is scored by the worse of its two endpoint distances, in the
                    // orientation that fits better, so either direction can match.
                    double sameError = Math.Max(start | storedBoundary.Curve3D.StartPoint, end | storedBoundary.Curve3D.EndPoint);
                    double reversedError = Math.Max(start | storedBoundary.Curve3D.EndPoint, end | storedBoundary.Curve3D.StartPoint);
                    double error = Math.Min(sameError, reversedError);
                    // The comparison is strict, so on a tie the first segment in loop order is
                    // kept. With no loops or only null segments, the indices stay −1 and the
                    // result is false.
                    if (error >= endpointError) continue;
                    endpointError = error; loopIndex = i; segmentIndex = j;
                }
            }
            return loopIndex >= 0 && segmentIndex >= 0 && double.IsFinite(endpointError) && endpointError <= a.tolerance;
        }

        /// <summary>
        /// Accepts commonParameter in [−1e-8, 1.00000001], so values that overshoot by rounding
        /// still pass. Farther out, a value below 0 needs corner extension and a corner at the
        /// start, and a value above 1 needs a corner at the end. For example, −0.3 passes only with
        /// allowCornerExtension and commonCornerAtStart both set.
        /// </summary>
        private static bool cpr(ref CurveCommonState a, ref ReconstructedIntersectionState b)
        {
            if (b.commonParameter >= -1e-8 && b.commonParameter <= 1.00000001) return true;
            return a.allowCornerExtension && (b.commonCornerAtStart && b.commonParameter < 0.0 || b.commonCornerAtEnd && b.commonParameter > 1.0);
        }

        /// <summary>
        /// The same range rule as cpr, applied to otherParameter with the other curve's corner
        /// flags.
        /// </summary>
        private static bool cps(ref CurveCommonState a, ref ReconstructedIntersectionState b)
        {
            if (b.otherParameter >= -1e-8 && b.otherParameter <= 1.00000001) return true;
            return a.allowCornerExtension && (b.otherCornerAtStart && b.otherParameter < 0.0 || b.otherCornerAtEnd && b.otherParameter > 1.0);
        }

        /// <summary>
        /// Computes the mean squared distance of the torus to the support face along
        /// one fixed UV isoparameter, sampled over the varying parameter range.
        /// </summary>
        private static double cpu(double fixedParameter, out double maxResidual, ref TorusIsoState a)
        {
            // maxResidual is updated as the samples run, so after an early MaxValue return it
            // holds the largest distance seen before the failure.
            maxResidual = 0.0;
            double sum = 0.0;
            // 25 samples at i/24 cover the varying range, ends included, and the sum of squares is
            // divided by that same count. If every distance is 0.01, the result is 1e-4.
            for (int i = 0; i <= 24; ++i)
            {
                double varying = a.varyingMinimum + (a.varyingMaximum - a.varyingMinimum) * i / 24.0;
                GeoPoint2D uv = a.fixedU ? new GeoPoint2D(fixedParameter, varying) : new GeoPoint2D(varying, fixedParameter);
                double distance;
                try
                {
                    distance = Math.Abs(a.supportFace.Surface.GetDistance(a.torus.PointAt(uv)));
                }
                catch
                {
                    // A failed or non-finite distance returns MaxValue, so this candidate ranks
                    // worst in any comparison of means.
                    return double.MaxValue;
                }
                if (!double.IsFinite(distance))
                    return double.MaxValue;
                maxResidual = Math.Max(maxResidual, distance);
                sum += distance * distance;
            }
            return sum / 25.0;
        }

        /// <summary>
        /// Evaluates one fixed isoparameter of the torus as a support candidate. The
        /// fixed value and the varying range are taken from the first neighbouring
        /// support pcurve before the toroidal support isoparameter is searched.
        /// </summary>
        private static bool cpw(bool candidateFixedU, out double candidateFirstFixed, out double candidateExactFixed, out double candidateVaryingMinimum, out double candidateVaryingMaximum, out double candidateMaximumResidual, out string candidateReason, ref FixedTorusHypothesisState a, ref NeighborSupportState b, ref CylinderBoundaryState c)
        {
            // The starting fixed value is the midpoint of the first neighbouring pcurve's fixed
            // coordinate, and the varying range is spanned by its endpoints in ascending order.
            // For a pcurve from (1.2, 0.4) to (1.2, 2.0) with fixed u, this gives 1.2 and [0.4,
            // 2.0].
            candidateFirstFixed = candidateFixedU ? 0.5 * (b.firstPCurve.StartPoint.x + b.firstPCurve.EndPoint.x) : 0.5 * (b.firstPCurve.StartPoint.y + b.firstPCurve.EndPoint.y);
            double approximateFixed = candidateFixedU ? c.approximateMiddle.x : c.approximateMiddle.y;
            double varyingStart = candidateFixedU ? b.firstPCurve.StartPoint.y : b.firstPCurve.StartPoint.x;
            double varyingEnd = candidateFixedU ? b.firstPCurve.EndPoint.y : b.firstPCurve.EndPoint.x;
            candidateVaryingMinimum = Math.Min(varyingStart, varyingEnd);
            candidateVaryingMaximum = Math.Max(varyingStart, varyingEnd);
            // The search result and all its outputs are passed back unchanged. Besides the first
            // fixed value, the search is also given the approximate middle coordinate taken from
            // c.
            return IxviToTryFindToroidalSupportIsoparameter(a.torus, a.supportFace, candidateFixedU, candidateFirstFixed, approximateFixed, candidateVaryingMinimum, candidateVaryingMaximum, a.precision, out candidateExactFixed, out candidateMaximumResidual, out candidateReason);
        }

        /// <summary>
        /// Evaluates one fixed isoparameter of the torus as a support candidate, using
        /// the approximate middle of the local support tile as the starting value.
        /// </summary>
        private static bool cpx(bool candidateFixedU, out double candidateFirstFixed, out double candidateExactFixed, out double candidateVaryingMinimum, out double candidateVaryingMaximum, out double candidateMaximumResidual, out string candidateReason, ref FixedTorusHypothesisState a, ref NeighborSupportState b, ref LocalSupportTileState c)
        {
            // The same derivation as cpw. Only the state supplying approximateMiddle differs, so
            // the two must be kept in step if either changes.
            candidateFirstFixed = candidateFixedU ? 0.5 * (b.firstPCurve.StartPoint.x + b.firstPCurve.EndPoint.x) : 0.5 * (b.firstPCurve.StartPoint.y + b.firstPCurve.EndPoint.y);
            double approximateFixed = candidateFixedU ? c.approximateMiddle.x : c.approximateMiddle.y;
            double varyingStart = candidateFixedU ? b.firstPCurve.StartPoint.y : b.firstPCurve.StartPoint.x;
            double varyingEnd = candidateFixedU ? b.firstPCurve.EndPoint.y : b.firstPCurve.EndPoint.x;
            candidateVaryingMinimum = Math.Min(varyingStart, varyingEnd);
            candidateVaryingMaximum = Math.Max(varyingStart, varyingEnd);
            return IxviToTryFindToroidalSupportIsoparameter(a.torus, a.supportFace, candidateFixedU, candidateFirstFixed, approximateFixed, candidateVaryingMinimum, candidateVaryingMaximum, a.precision, out candidateExactFixed, out candidateMaximumResidual, out candidateReason);
        }

        /// <summary>
        /// Turns a source pcurve into one that follows curve on support and ends exactly at the
        /// expected uv points. The residual is checked twice, once after choosing the orientation
        /// and again after the endpoints are moved.
        /// </summary>
        private static bool cpy(GeoObject.ISurface support, BoundingRect supportBounds, GeoObject.ICurve curve, ICurve2D source, GeoPoint2D expectedStart, GeoPoint2D expectedEnd, out ICurve2D prepared, out double residual, ref SupportPCurveState a)
        {
            prepared = null;
            residual = double.MaxValue;
            if (support == null || curve == null || source == null)
                return false;
            try
            {
                // Works on a clone, so the caller's source pcurve is not changed. A failure in the
                // periodic adjustment is ignored, and the unadjusted clone is used.
                prepared = source.Clone();
                try
                {
                    SurfaceHelper.AdjustPeriodic(support, supportBounds, prepared);
                }
                catch { }
                double forwardResidual = IxviToCurvePCurveResidual(curve, prepared, support);
                ICurve2D reversed = prepared.CloneReverse(true);
                double reversedResidual = IxviToCurvePCurveResidual(curve, reversed, support);
                // The reversed copy is kept only when it is strictly better, so ties keep the
                // forward orientation.
                if (reversedResidual < forwardResidual)
                {
                    prepared = reversed;
                    residual = reversedResidual;
                }
                else
                    residual = forwardResidual;
                if (!double.IsFinite(residual) || residual > a.tolerance)
                {
                    prepared = null;
                    return false;
                }
                // Moving the endpoints onto the expected uv points can bend the pcurve away from
                // the curve, so the residual is measured again and must still meet a.tolerance.
                prepared.StartPoint = expectedStart;
                prepared.EndPoint = expectedEnd;
                residual = IxviToCurvePCurveResidual(curve, prepared, support);
                if (!double.IsFinite(residual) || residual > a.tolerance)
                {
                    prepared = null;
                    return false;
                }
                return true;
            }
            catch
            {
                prepared = null;
                residual = double.MaxValue;
                return false;
            }
        }

        /// <summary>
        /// Adds curve as the segment for source-point indices coreStart..coreEnd. Its 3D ends must
        /// lie within a.tolerance of those points, and it must start within a.tolerance of the end
        /// of the last segment already in the list.
        /// </summary>
        private static bool TryAppendPairedSegment(GeoObject.ICurve curve, ICurve2D sourcePCurve1, ICurve2D sourcePCurve2, int coreStart, int coreEnd, string candidateName, ref SupportPCurveState a, ref PairedSegmentState b)
        {
            if (curve == null || sourcePCurve1 == null || sourcePCurve2 == null) return false;
            double startError = curve.StartPoint | a.points[coreStart];
            double endError = curve.EndPoint | a.points[coreEnd];
            if (!double.IsFinite(startError) || !double.IsFinite(endError) || startError > a.tolerance || endError > a.tolerance || b.segments.Count > 0 && (b.segments[b.segments.Count - 1].EndPoint | curve.StartPoint) > a.tolerance) return false;
            ICurve2D pcurve1; double residual1; ICurve2D pcurve2; double residual2;
            // Both pcurves are pinned to the uv samples at the same two indices, so neighbouring
            // segments share exact uv endpoints. If either support fails, nothing is appended.
            if (!cpy(a.surface1, a.bounds1, curve, sourcePCurve1, a.uvPoints1[coreStart], a.uvPoints1[coreEnd], out pcurve1, out residual1, ref a) || !cpy(a.surface2, a.bounds2, curve, sourcePCurve2, a.uvPoints2[coreStart], a.uvPoints2[coreEnd], out pcurve2, out residual2, ref a)) return false;
            // The three lists are appended together so each index names one segment and its two
            // pcurves. The maximum residuals only grow.
            b.maximumResidual1 = Math.Max(b.maximumResidual1, residual1); b.maximumResidual2 = Math.Max(b.maximumResidual2, residual2); b.segments.Add(curve); b.segmentPCurves1.Add(pcurve1); b.segmentPCurves2.Add(pcurve2);
            if (a.trace && !string.IsNullOrEmpty(candidateName)) Console.Error.WriteLine("[RoundEdges branch trace] paired " + candidateName + " core=" + coreStart + ".." + coreEnd + " residuals=" + residual1.ToString("G17") + "," + residual2.ToString("G17"));
            return true;
        }

        /// <summary>
        /// Succeeds only for a dual-surface curve that gives a pcurve on both supports. Otherwise
        /// both outputs stay null.
        /// </summary>
        private static bool TryGetDualPCurves(GeoObject.ICurve curve, out ICurve2D pcurve1, out ICurve2D pcurve2, ref SupportPCurveState a)
        {
            pcurve1 = null; pcurve2 = null; if (!(curve is IDualSurfaceCurve d)) return false; pcurve1 = d.GetCurveOnSurface(a.surface1); pcurve2 = d.GetCurveOnSurface(a.surface2); return pcurve1 != null && pcurve2 != null;
        }

        /// <summary>
        /// Fits a paired 3D/support-UV curve over one core interval of the source
        /// points. It tries the trimmed support pcurves, the trimmed global curve,
        /// local interpolations with several context sizes and, for a single
        /// interval, straight leaf curves.
        /// </summary>
        private static bool TryCoverCore(int coreStart, int coreEnd, ref SupportPCurveState a, ref PairedSegmentState b)
        {
            // The core's curve parameters come from b.sharedParameters at the two indices. They
            // are used only when trimming the reference support pcurves.
            SupportCandidateState c = default; c.coreStart = coreStart; c.coreEnd = coreEnd; c.coreParameterStart = b.sharedParameters[c.coreStart]; c.coreParameterEnd = b.sharedParameters[c.coreEnd];
            if (TryTrimmedSupportCurve(a.surface1, a.sameParameterOnFirst, ref a, ref b, ref c) || TryTrimmedSupportCurve(a.surface2, a.sameParameterOnSecond, ref a, ref b, ref c)) return true;
            // Trimming by index/(count − 1) treats the global curve's parameter as proportional to
            // point index. With 101 points, core 20..30 becomes 0.2..0.3. The clone keeps
            // b.globalCurve untouched.
            if (b.globalCurve.Clone() is InterpolatedDualSurfaceCurve globalPart)
            {
                double lastIndex = a.points.Count - 1;
                globalPart.Trim(c.coreStart / lastIndex, c.coreEnd / lastIndex);
                if (TryGetDualPCurves(globalPart, out ICurve2D globalPCurve1, out ICurve2D globalPCurve2, ref a) && TryAppendPairedSegment(globalPart, globalPCurve1, globalPCurve2, c.coreStart, c.coreEnd, "global-dual", ref a, ref b)) return true;
            }
            // Each context size is tried three ways: symmetric; twice as much before and half
            // after; and half before and twice as much after. The halved side is never smaller
            // than 8. For size 64 these are 64/64, 128/32 and 32/128.
            int[] contextSizes = { 96, 64, 128, 32, 192, 256, 16 };
            for (int i = 0; i < contextSizes.Length; ++i)
            {
                int size = contextSizes[i];
                for (int k = 0; k < 3; ++k)
                {
                    int before = size, after = size;
                    if (k == 1) { before = size * 2; after = Math.Max(8, size / 2); }
                    else if (k == 2) { before = Math.Max(8, size / 2); after = size * 2; }
                    // The window is clamped to the point list. Windows with fewer than three
                    // points are skipped.
                    int first = Math.Max(0, c.coreStart - before), last = Math.Min(a.points.Count - 1, c.coreEnd + after);
                    if (last - first < 2) continue;
                    var points = new List<GeoPoint>(last - first + 1);
                    var uvPoints1 = new List<GeoPoint2D>(last - first + 1);
                    var uvPoints2 = new List<GeoPoint2D>(last - first + 1);
                    for (int n = first; n <= last; ++n) { points.Add(a.points[n]); uvPoints1.Add(a.uvPoints1[n]); uvPoints2.Add(a.uvPoints2[n]); }
                    var local = new InterpolatedDualSurfaceCurve(a.surface1, a.bounds1, a.surface2, a.bounds2, points, uvPoints1, uvPoints2, false);
                    double span = last - first;
                    // The core is cut back out of the local interpolation in window fractions. For
                    // first = 0, last = 200 and core 100..110, that is 0.5..0.55. A window that is
                    // exactly the core is not trimmed.
                    double trimStart = (c.coreStart - first) / span, trimEnd = (c.coreEnd - first) / span;
                    if (trimStart > 0.0 || trimEnd < 1.0) local.Trim(trimStart, trimEnd);
                    if (TryGetDualPCurves(local, out ICurve2D localPCurve1, out ICurve2D localPCurve2, ref a) && TryAppendPairedSegment(local, localPCurve1, localPCurve2, c.coreStart, c.coreEnd, null, ref a, ref b))
                    {
                        if (a.trace && (i > 0 || k != 0)) Console.Error.WriteLine("[RoundEdges branch trace] local-dual contextual core=" + c.coreStart + ".." + c.coreEnd + " context=" + before + "/" + after);
                        return true;
                    }
                }
            }
            // Leaf curves are tried only for a single interval: a uv line on each surface lifted
            // to 3D and projected onto the other, then the 3D chord projected onto both.
            if (c.coreEnd - c.coreStart == 1)
            {
                ICurve2D u1 = new Curve2D.Line2D(a.uvPoints1[c.coreStart], a.uvPoints1[c.coreEnd]);
                GeoObject.ICurve c1 = new SurfaceCurve(a.surface1, u1);
                ICurve2D v2 = a.surface2.GetProjectedCurve(c1, 0.0);
                ICurve2D u2 = new Curve2D.Line2D(a.uvPoints2[c.coreStart], a.uvPoints2[c.coreEnd]);
                GeoObject.ICurve c2 = new SurfaceCurve(a.surface2, u2);
                ICurve2D v1 = a.surface1.GetProjectedCurve(c2, 0.0);
                GeoObject.ICurve line = GeoObject.Line.TwoPoints(a.points[c.coreStart], a.points[c.coreEnd]);
                if (TryLeafCurve(c1, u1, v2, "leaf-surface1", ref a, ref b, ref c) || TryLeafCurve(c2, v1, u2, "leaf-surface2", ref a, ref b, ref c) || TryLeafCurve(line, a.surface1.GetProjectedCurve(line, 0.0), a.surface2.GetProjectedCurve(line, 0.0), "leaf-line", ref a, ref b, ref c)) return true;
            }
            if (a.trace) Console.Error.WriteLine("[RoundEdges branch trace] local-dual contextual reject core=" + c.coreStart + ".." + c.coreEnd);
            return false;
        }

        /// <summary>
        /// Trims the reference pcurve of one support to the core interval and
        /// projects the resulting surface curve onto the other support.
        /// </summary>
        private static bool TryTrimmedSupportCurve(GeoObject.ISurface support, ICurve2D referencePCurve, ref SupportPCurveState a, ref PairedSegmentState b, ref SupportCandidateState c)
        {
            // A missing reference pcurve, or one that cannot be trimmed, just declines so the
            // caller goes on to the next kind of attempt.
            if (referencePCurve == null) return false;
            ICurve2D trimmed = referencePCurve.Trim(c.coreParameterStart, c.coreParameterEnd);
            if (trimmed == null) return false;
            GeoObject.ICurve d = new SurfaceCurve(support, trimmed);
            ICurve2D e, f;
            // Reference identity decides which side the trimmed pcurve belongs to; the other side
            // gets the projection of the lifted curve.
            if ((object)support == (object)a.surface1) { e = trimmed; f = a.surface2.GetProjectedCurve(d, 0.0); } else { e = a.surface1.GetProjectedCurve(d, 0.0); f = trimmed; }
            return TryAppendPairedSegment(d, e, f, c.coreStart, c.coreEnd, (object)support == (object)a.surface1 ? "surface1" : "surface2", ref a, ref b);
        }


        private static bool TryLeafCurve(GeoObject.ICurve leaf, ICurve2D leafPCurve1, ICurve2D leafPCurve2, string leafName, ref SupportPCurveState a, ref PairedSegmentState b, ref SupportCandidateState c)
        {
            // Only traces a rejection. The append conditions are those of TryAppendPairedSegment.
            if (!TryAppendPairedSegment(leaf, leafPCurve1, leafPCurve2, c.coreStart, c.coreEnd, leafName, ref a, ref b))
            {
                if (a.trace) Console.Error.WriteLine("[RoundEdges branch trace] local-dual leaf reject=" + c.coreStart + ".." + c.coreEnd + " type=" + (leaf?.GetType().Name ?? "null"));
                return false;
            }
            return true;
        }

        /// <summary>
        /// Certifies a range only when the whole range fits as one component, or when
        /// its two halves certify independently.
        /// </summary>
        private static bool TryCoverCoreBySplitting(int coreStart, int coreEnd, ref SupportPCurveState a, ref PairedSegmentState b)
        {
            // The segment count is recorded before any attempt so a failed cover can be rolled
            // back to exactly this point.
            int segmentCount = b.segments.Count;
            if (TryCoverCore(coreStart, coreEnd, ref a, ref b)) return true;
            if (coreEnd - coreStart <= 1) return false;
            // Halves share the middle index, so the left cover ends where the right one must
            // start. Core 0..8 splits into 0..4 and 4..8 and, if needed, down to single intervals
            // where leaf curves are available.
            int middle = coreStart + (coreEnd - coreStart) / 2;
            if (TryCoverCoreBySplitting(coreStart, middle, ref a, ref b) && TryCoverCoreBySplitting(middle, coreEnd, ref a, ref b)) return true;
            // Remove only components appended by this attempted larger cover.
            if (b.segments.Count > segmentCount)
            {
                b.segments.RemoveRange(segmentCount, b.segments.Count - segmentCount);
                b.segmentPCurves1.RemoveRange(segmentCount, b.segmentPCurves1.Count - segmentCount);
                b.segmentPCurves2.RemoveRange(segmentCount, b.segmentPCurves2.Count - segmentCount);
            }
            return false;
        }
        /// <summary>
        /// Writes only when section tracing is on. A failed write is swallowed so tracing cannot
        /// stop the computation.
        /// </summary>
        private static void cqh(string message, ref ExactSectionContext a)
        {
            if (!a.traceSection) return;
            try { Console.Error.WriteLine("[RoundEdges exact section] " + message); } catch { }
        }

        /// <summary>
        /// Evaluates the extrusion at (u, a.vSection) and places a candidate centre a.radius away
        /// from that point, inside the section plane. equalDistanceResidual is the centre's signed
        /// offset along a.commonNormal from a.corner, minus a.radius, so zero means the centre lies
        /// exactly a.radius from that plane.
        /// </summary>
        private static bool cqi(double u, out GeoPoint point, out GeoPoint candidateCenter, out double equalDistanceResidual, ref ExactSectionContext a)
        {
            point = GeoPoint.Origin;
            candidateCenter = GeoPoint.Origin;
            equalDistanceResidual = double.NaN;
            try
            {
                a.extrusion.DerivationAt(new GeoPoint2D(u, a.vSection), out point, out GeoVector uDerivative, out GeoVector vDerivative);
                // Removes the u-derivative's component along a.sectionNormal, which for a unit
                // normal leaves the tangent inside the section plane. A tangent that vanishes
                // after this makes the point unusable.
                uDerivative -= uDerivative * a.sectionNormal * a.sectionNormal;
                if (uDerivative.IsNullVector()) return false;
                uDerivative.Norm();
                // The cross product with the section normal gives the in-plane direction
                // perpendicular to the tangent. It is flipped to agree with a.commonDirection so
                // the centre always lands on the same side.
                GeoVector direction = uDerivative ^ a.sectionNormal;
                if (direction.IsNullVector()) return false;
                direction.Norm();
                if (direction * a.commonDirection < 0.0) direction = -direction;
                candidateCenter = point + a.radius * direction;
                equalDistanceResidual = (candidateCenter - a.corner) * a.commonNormal - a.radius;
                return double.IsFinite(equalDistanceResidual);
            }
            catch { return false; }
        }

        /// <summary>
        /// Returns the support tangent perpendicular to the cylinder normal, oriented
        /// along the outward direction and scaled by its alignment with it.
        /// </summary>
        private static GeoVector cqj(GeoObject.Face support, GeoPoint point, GeoVector cylinderNormal, ref UpperTangentCurveState a)
        {
            // The support normal is taken at the point's projected uv, so a point off the surface
            // uses the normal of its projection.
            GeoPoint2D uv = support.Surface.PositionOf(point);
            GeoVector normal = support.Surface.GetNormal(uv);
            if (normal.IsNullVector())
                return GeoVector.NullVector;
            normal.Norm();
            // The tangent is perpendicular to both the support normal and the cylinder normal.
            // When those normals are parallel the cross product vanishes, and the zero vector is
            // returned.
            GeoVector tangent = normal ^ cylinderNormal;
            if (tangent.IsNullVector())
                return GeoVector.NullVector;
            tangent.Norm();
            if (tangent * a.outward < 0.0)
                tangent = -tangent;
            // The length equals the absolute cosine to a.outward when that vector is unit length.
            // A tangent at 60° gets length 0.5, and one perpendicular to a.outward gets length 0.
            return Math.Abs(tangent * a.outward) * tangent;
        }

        /// <summary>Builds the four poles of one transition row at the given parameter of the upper boundary.</summary>
        private static bool cqk(double parameter, out GeoPoint[] rows, out double residual, ref UpperTangentCurveState a)
        {
            rows = null;
            residual = double.MaxValue;
            // The parameter is clamped to [0, 1], so calls slightly outside the range reuse the
            // end rows.
            parameter = Math.Max(0.0, Math.Min(1.0, parameter));
            GeoPoint upperPoint = a.sourceUpper.PointAt(parameter);
            GeoPoint2D uv = a.upperPCurve.PointAt(parameter);
            GeoPoint surfacePoint = a.existingCylinderFace.Surface.PointAt(uv);
            // The residual measures how far the upper pcurve, lifted onto the cylinder face, is
            // from the 3D upper curve. It is returned on success as well, and a non-finite value
            // rejects the row.
            residual = surfacePoint | upperPoint;
            if (!double.IsFinite(residual)) return false;
            GeoVector normal = a.existingCylinderFace.Surface.GetNormal(uv);
            if (normal.IsNullVector()) return false;
            normal.Norm();
            GeoVector outward = a.outward;
            // Over the first and last 20 percent, the outward direction blends from the endpoint
            // tangent into a.outward with a smoothstep. At parameter 0.1 the blend is 0.5, giving
            // the average of endpointTangents[0] and a.outward. At 0 and 0.2 only one of the two
            // is used.
            if (parameter < 0.2)
            {
                double blend = parameter / 0.2;
                blend = blend * blend * (3.0 - 2.0 * blend);
                outward = (1.0 - blend) * a.endpointTangents[0] + blend * a.outward;
            }
            else if (parameter > 0.8)
            {
                double blend = (1.0 - parameter) / 0.2;
                blend = blend * blend * (3.0 - 2.0 * blend);
                outward = (1.0 - blend) * a.endpointTangents[1] + blend * a.outward;
            }
            // Removing the normal component makes q tangent to the cylinder at the upper point. A
            // blended direction that is parallel to the normal cannot give a row.
            var q = outward - outward * normal * normal;
            if (q.IsNullVector()) return false;
            if (q * a.outward < 0.0) q = -q;
            // The first two poles lie on a straight line along the unblended a.outward. The last
            // two put rows[2] → rows[3] along q, so the row meets the upper boundary tangent to
            // the cylinder. Only rows[2] depends on the blending.
            GeoPoint rowStart = upperPoint - a.transitionLength * a.outward;
            rows = new GeoPoint[4];
            rows[0] = rowStart;
            rows[1] = rowStart + a.transitionLength / 3.0 * a.outward;
            rows[2] = upperPoint - a.transitionLength / 6.0 * q;
            rows[3] = upperPoint;
            return true;
        }
    }
}
