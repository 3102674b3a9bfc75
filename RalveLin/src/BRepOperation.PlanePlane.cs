/*
 * Computes where a fillet surface (fullFillet) ends at a planar end face, and builds parameter
 * curves for the fillet's boundaries on the fillet and on its support faces. fxj first tries
 * TryBuildExactSweptEndSection, which uses TrySolveEndPlaneV to find, for fixed u, the v where the
 * fillet crosses the end plane, then fits a spline through those uv points. If that path is off or
 * fails, fxj intersects the fillet with the plane and picks the best-scored candidate curve. fxo
 * moves an already found section to another end face by a translation, fxq and AppendSupportUv
 * collect uv points on a support face into a 2D curve, fxs projects a 3D boundary onto the fillet
 * and checks it, and fxt compares two uv points. All of them read fullFillet, extendedScope and
 * localPrecision from the enclosing scope, trace to standard error only when traceLocal is set,
 * and signal a rejected result by returning false or null.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using MathNet.Numerics;
using MathNet.Numerics.LinearAlgebra;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin
{
    public partial class BRepOperation
    {
        private sealed partial class FilletEndpointScope
        {
            /// <summary>
            /// Finds the section of fullFillet cut by the planar endFace near corner, oriented from
            /// commonPoint on the common face side to otherPoint on the other face side. It returns
            /// false when endFace has no PlaneSurface, when no intersection candidate passes the
            /// support tests, or when the chosen curve cannot be projected onto the fillet.
            /// </summary>
            internal bool fxj(Face endFace, GeoPoint corner, out GeoPoint commonPoint, out GeoPoint otherPoint, out ICurve sectionCurve, out ICurve2D sectionOnFillet)
            {
                // EndPlaneContext is a value type here, built with default() and then filled field
                // by field; it carries corner, endFace and, below, endPlane, and the helpers take
                // it by ref.
                EndPlaneContext endContext = default(EndPlaneContext);
                endContext.corner = corner;
                endContext.endFace = endFace;
                commonPoint = GeoPoint.Origin;
                otherPoint = GeoPoint.Origin;
                sectionCurve = null;
                sectionOnFillet = null;

                // A null endFace and a non-planar surface both leave endPlane null and end in an
                // early false.
                ISurface endSurface = endContext.endFace?.Surface;
                endContext.endPlane = endSurface as PlaneSurface;
                if (endContext.endPlane == null)
                {
                    return false;
                }

                GeoPoint exactCommonPoint;
                GeoPoint exactOtherPoint;
                ICurve exactSectionCurve;
                ICurve2D exactSectionOnFillet;
                // When the exact swept path succeeds, its results are copied out unchanged and the
                // plane intersection below is skipped.
                if (this.TryBuildExactSweptEndSection(out exactCommonPoint, out exactOtherPoint, out exactSectionCurve, out exactSectionOnFillet, ref endContext))
                {
                    commonPoint = exactCommonPoint;
                    otherPoint = exactOtherPoint;
                    sectionCurve = exactSectionCurve;
                    sectionOnFillet = exactSectionOnFillet;
                    return true;
                }

                // Fallback path: intersect the whole fillet with the end plane. An exception is
                // traced when traceLocal is set and then treated like an empty result.
                ICurve[] endIntersections = null;
                try
                {
                    endIntersections = this.fullFillet.GetPlaneIntersection(endContext.endPlane);
                }
                catch (Exception exception)
                {
                    if (this.extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine(
                            "[RoundEdges plane-linear extended] end intersection exception "
                            + exception.GetType().Name
                            + ": "
                            + exception.Message);
                    }

                    endIntersections = null;
                }

                if (endIntersections == null || endIntersections.Length == 0)
                {
                    return false;
                }

                // Both tolerances scale with the radius and have an eps-based floor. For radius
                // 10, the common and other support distances may each be up to 0.02 and end-face
                // containment up to 0.01, unless eps*1000 is larger.
                double commonFaceSupportTolerance = Math.Max(this.extendedScope.radius * 0.002, Precision.eps * 1000.0);
                double supportTolerance = Math.Max(this.extendedScope.radius * 0.001, Precision.eps * 1000.0);
                ICurve bestSectionCurve = null;
                GeoPoint bestCommonPoint = GeoPoint.Origin;
                GeoPoint bestOtherPoint = GeoPoint.Origin;
                double bestScore = double.MaxValue;
                for (int i = 0; i < endIntersections.Length; i++)
                {
                    ICurve candidate = endIntersections[i];
                    if (candidate == null)
                    {
                        continue;
                    }

                    // Each candidate is tried in both directions. Reverse 0 takes its start as the
                    // common-face end, and reverse 1 takes its end point. The orientation whose
                    // ends fit the common and other faces better gets the lower score.
                    for (int reverse = 0; reverse < 2; reverse++)
                    {
                        GeoPoint candidateCommon = reverse == 0 ? candidate.StartPoint : candidate.EndPoint;
                        GeoPoint candidateOther = reverse == 0 ? candidate.EndPoint : candidate.StartPoint;
                        // Without a plane-plane support pair, both endpoints must lie inside the
                        // bounded end face. With one, only their distance to the unbounded end
                        // plane is checked.
                        if (!this.extendedScope.planePlaneSupportPair
                            && (!BRepOperation.FaceContainsPoint3D(endContext.endFace, candidateCommon, supportTolerance)
                                || !BRepOperation.FaceContainsPoint3D(endContext.endFace, candidateOther, supportTolerance)))
                        {
                            continue;
                        }

                        if (this.extendedScope.planePlaneSupportPair
                            && (Math.Abs(endContext.endPlane.Plane.Distance(candidateCommon)) > supportTolerance
                                || Math.Abs(endContext.endPlane.Plane.Distance(candidateOther)) > supportTolerance))
                        {
                            continue;
                        }

                        // Distances are measured to the support surfaces, not to the bounded
                        // faces. A NaN or infinite distance rejects this orientation instead of
                        // entering the score.
                        double commonDistance = this.extendedScope.commonFace.Surface.GetDistance(candidateCommon);
                        double otherDistance = this.extendedScope.otherFace.Surface.GetDistance(candidateOther);
                        if (double.IsNaN(commonDistance) || double.IsInfinity(commonDistance)
                            || double.IsNaN(otherDistance) || double.IsInfinity(otherDistance)
                            || commonDistance > commonFaceSupportTolerance
                            || otherDistance > commonFaceSupportTolerance)
                        {
                            continue;
                        }

                        // The score is the sum of both support distances plus a tiny term for how
                        // far the candidate's midpoint lies from corner. Example: two candidates
                        // whose support distances each sum to 0.002, with midpoints 5 and 50 from
                        // corner, score 0.002005 and 0.00205, so the nearer one wins. A support
                        // difference of 1e-4 outweighs any corner-distance difference below 100
                        // units.
                        double score = commonDistance + otherDistance + (candidate.PointAt(0.5) | endContext.corner) * 1e-6;
                        if (score < bestScore)
                        {
                            // The winner is cloned and, for reverse 1, the clone is reversed so
                            // that it runs from the common point to the other point. A null clone
                            // drops only this orientation, and the loop goes on.
                            ICurve orientedCandidate = candidate.Clone();
                            if (orientedCandidate == null)
                            {
                                continue;
                            }

                            if (reverse != 0)
                            {
                                orientedCandidate.Reverse();
                            }

                            bestSectionCurve = orientedCandidate;
                            bestCommonPoint = candidateCommon;
                            bestOtherPoint = candidateOther;
                            bestScore = score;
                        }
                    }
                }

                if (bestSectionCurve == null)
                {
                    return false;
                }

                // The chosen 3D curve is projected into fillet uv. AdjustPeriodic shifts it toward
                // the fillet domain; any exception there is ignored, and the projection is kept as
                // returned.
                ICurve2D projectedSection = this.fullFillet.Surface.GetProjectedCurve(bestSectionCurve, 0.0);
                if (projectedSection == null)
                {
                    return false;
                }

                try
                {
                    SurfaceHelper.AdjustPeriodic(this.fullFillet.Surface, this.fullFillet.Domain, projectedSection);
                }
                catch
                {
                }

                // Outputs are written only here, so every false return above leaves origin points
                // and null curves.
                commonPoint = bestCommonPoint;
                otherPoint = bestOtherPoint;
                sectionCurve = bestSectionCurve;
                sectionOnFillet = projectedSection;
                if (this.extendedScope.traceLocal)
                {
                    Console.Error.WriteLine(
                        "[RoundEdges plane-linear extended] end section score="
                        + bestScore.ToString("R", CultureInfo.InvariantCulture)
                        + " common=("
                        + commonPoint.x.ToString("R", CultureInfo.InvariantCulture)
                        + ","
                        + commonPoint.y.ToString("R", CultureInfo.InvariantCulture)
                        + ","
                        + commonPoint.z.ToString("R", CultureInfo.InvariantCulture)
                        + ") other=("
                        + otherPoint.x.ToString("R", CultureInfo.InvariantCulture)
                        + ","
                        + otherPoint.y.ToString("R", CultureInfo.InvariantCulture)
                        + ","
                        + otherPoint.z.ToString("R", CultureInfo.InvariantCulture)
                        + ")");
                }

                return true;
            }

            /// <summary>
            /// Builds the end section directly in fillet uv. For 17 u values running from the
            /// common edge to the other edge, it solves for the v where the fillet point lies in
            /// the end plane, then builds a cubic BSpline2D through them. It only runs when
            /// exactSweptFillet is set. Any failed solve, support check or drift check returns
            /// false, so fxj falls back to the plane intersection.
            /// </summary>
            internal bool TryBuildExactSweptEndSection(out GeoPoint exactCommonPoint, out GeoPoint exactOtherPoint, out ICurve exactSectionCurve, out ICurve2D exactSectionOnFillet, ref EndPlaneContext endContext)
            {
                exactCommonPoint = GeoPoint.Origin;
                exactOtherPoint = GeoPoint.Origin;
                exactSectionCurve = null;
                exactSectionOnFillet = null;
                if (!this.exactSweptFillet)
                {
                    return false;
                }

                if (this.extendedScope.traceLocal)
                {
                    Console.Error.WriteLine("[RoundEdges plane-linear extended] exact swept end section enter");
                }

                // Picks which fillet u edge, 0 or 1, sits on the common face by sampling both at v
                // = 0.5. The closer one becomes commonU and the other becomes otherU. A throwing
                // sample counts as MaxValue, and a tie picks 0.
                double commonU = this.CommonFaceDistanceAtU(0.0) <= this.CommonFaceDistanceAtU(1.0) ? 0.0 : 1.0;
                double otherU = commonU == 0.0 ? 1.0 : 0.0;
                // The starting v is 0 or 1, whichever end of selectedCurve lies nearer to corner;
                // both boundary solves start from it.
                double seedV = (endContext.corner | this.selectedCurve.StartPoint) <= (endContext.corner | this.selectedCurve.EndPoint) ? 0.0 : 1.0;
                PlaneSolveContext solveContext;
                // planeTolerance is the in-plane test for the solver, for example 1e-5 for radius
                // 10 unless eps*10000 is larger. supportTolerance is 0.02 for radius 10 and serves
                // both the support-surface and end-face tests.
                solveContext.planeTolerance = Math.Max(this.extendedScope.radius * 1e-6, Precision.eps * 10000.0);
                double supportTolerance = Math.Max(this.extendedScope.radius * 0.002, Precision.eps * 1000.0);
                // Trace only: prints the fillet points at u 0 and 1 for seedV, with their
                // distances to the common surface and to the end plane. Any exception in this
                // diagnostic is swallowed.
                if (this.extendedScope.traceLocal)
                {
                    try
                    {
                        GeoPoint seedCommon = this.fullFillet.Surface.PointAt(new GeoPoint2D(0.0, seedV));
                        GeoPoint seedOther = this.fullFillet.Surface.PointAt(new GeoPoint2D(1.0, seedV));
                        Console.Error.WriteLine(
                            "[RoundEdges plane-linear extended] exact swept end seed distances seedV="
                            + seedV.ToString("R", CultureInfo.InvariantCulture)
                            + " commonDistU0="
                            + this.extendedScope.commonFace.Surface.GetDistance(seedCommon).ToString("R", CultureInfo.InvariantCulture)
                            + " commonDistU1="
                            + this.extendedScope.commonFace.Surface.GetDistance(seedOther).ToString("R", CultureInfo.InvariantCulture)
                            + " endDistU0="
                            + endContext.endPlane.Plane.Distance(seedCommon).ToString("R", CultureInfo.InvariantCulture)
                            + " endDistU1="
                            + endContext.endPlane.Plane.Distance(seedOther).ToString("R", CultureInfo.InvariantCulture)
                            + " u0=("
                            + seedCommon.x.ToString("R", CultureInfo.InvariantCulture)
                            + ","
                            + seedCommon.y.ToString("R", CultureInfo.InvariantCulture)
                            + ","
                            + seedCommon.z.ToString("R", CultureInfo.InvariantCulture)
                            + ") u1=("
                            + seedOther.x.ToString("R", CultureInfo.InvariantCulture)
                            + ","
                            + seedOther.y.ToString("R", CultureInfo.InvariantCulture)
                            + ","
                            + seedOther.z.ToString("R", CultureInfo.InvariantCulture)
                            + ")");
                    }
                    catch
                    {
                    }
                }

                double commonV;
                // The two boundary points are solved independently from the same seed, and either
                // one failing ends the exact path.
                bool commonSolved = this.TrySolveEndPlaneV(commonU, seedV, out commonV, ref endContext, ref solveContext);
                double otherV;
                bool otherSolved = this.TrySolveEndPlaneV(otherU, seedV, out otherV, ref endContext, ref solveContext);
                if (!commonSolved || !otherSolved)
                {
                    if (this.extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine(
                            "[RoundEdges plane-linear extended] exact swept end solve failed commonSolved="
                            + commonSolved.ToString()
                            + " otherSolved="
                            + otherSolved.ToString()
                            + " seedV="
                            + seedV.ToString("R", CultureInfo.InvariantCulture)
                            + " commonU="
                            + commonU.ToString("R", CultureInfo.InvariantCulture)
                            + " otherU="
                            + otherU.ToString("R", CultureInfo.InvariantCulture));
                    }

                    return false;
                }

                // The solved boundary points must lie on their support surfaces and on the end
                // face (or on the end plane for a plane-plane support pair), all within
                // supportTolerance. A plane crossing that fails these tests is rejected.
                GeoPoint commonPoint = this.fullFillet.Surface.PointAt(new GeoPoint2D(commonU, commonV));
                GeoPoint otherPoint = this.fullFillet.Surface.PointAt(new GeoPoint2D(otherU, otherV));
                double commonFaceDistance = this.extendedScope.commonFace.Surface.GetDistance(commonPoint);
                double otherFaceDistance = this.extendedScope.otherFace.Surface.GetDistance(otherPoint);
                bool commonOnEnd = !this.extendedScope.planePlaneSupportPair
                    ? BRepOperation.FaceContainsPoint3D(endContext.endFace, commonPoint, supportTolerance)
                    : Math.Abs(endContext.endPlane.Plane.Distance(commonPoint)) <= supportTolerance;
                bool otherOnEnd = !this.extendedScope.planePlaneSupportPair
                    ? BRepOperation.FaceContainsPoint3D(endContext.endFace, otherPoint, supportTolerance)
                    : Math.Abs(endContext.endPlane.Plane.Distance(otherPoint)) <= supportTolerance;
                if (commonFaceDistance > supportTolerance || otherFaceDistance > supportTolerance
                    || !commonOnEnd || !otherOnEnd)
                {
                    if (this.extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine(
                            "[RoundEdges plane-linear extended] exact swept end support failed commonDist="
                            + commonFaceDistance.ToString("R", CultureInfo.InvariantCulture)
                            + " otherDist="
                            + otherFaceDistance.ToString("R", CultureInfo.InvariantCulture)
                            + " commonOnEnd="
                            + commonOnEnd.ToString()
                            + " otherOnEnd="
                            + otherOnEnd.ToString()
                            + " common=("
                            + commonPoint.x.ToString("R", CultureInfo.InvariantCulture)
                            + ","
                            + commonPoint.y.ToString("R", CultureInfo.InvariantCulture)
                            + ","
                            + commonPoint.z.ToString("R", CultureInfo.InvariantCulture)
                            + ") other=("
                            + otherPoint.x.ToString("R", CultureInfo.InvariantCulture)
                            + ","
                            + otherPoint.y.ToString("R", CultureInfo.InvariantCulture)
                            + ","
                            + otherPoint.z.ToString("R", CultureInfo.InvariantCulture)
                            + ")");
                    }

                    return false;
                }

                // Interior samples lie at u = commonU + i/16 * (otherU - commonU) for i = 1..15.
                // Each seed steps from the previous solved v toward otherV by the remaining gap
                // divided over the remaining 17 - i intervals. Example: with commonV 0, otherV 1
                // and each solve landing on its seed, i=1 seeds 1/16 and i=2 seeds 1/16 +
                // (15/16)/15 = 2/16. So seeds follow the straight line between the ends and
                // restart from wherever the last solve ended.
                GeoPoint2D[] uvPoints = new GeoPoint2D[17];
                uvPoints[0] = new GeoPoint2D(commonU, commonV);
                double previousV = commonV;
                for (int i = 1; i < 16; i++)
                {
                    double t = i / 16.0;
                    double sampleU = commonU + t * (otherU - commonU);
                    double sampleSeed = previousV + (otherV - previousV) / (17 - i);
                    double sampleV;
                    if (!this.TrySolveEndPlaneV(sampleU, sampleSeed, out sampleV, ref endContext, ref solveContext))
                    {
                        if (this.extendedScope.traceLocal)
                        {
                            Console.Error.WriteLine(
                                "[RoundEdges plane-linear extended] exact swept end sample solve failed i="
                                + i.ToString()
                                + " u="
                                + sampleU.ToString("R", CultureInfo.InvariantCulture)
                                + " seed="
                                + sampleSeed.ToString("R", CultureInfo.InvariantCulture));
                        }

                        return false;
                    }

                    uvPoints[i] = new GeoPoint2D(sampleU, sampleV);
                    previousV = sampleV;
                }

                uvPoints[16] = new GeoPoint2D(otherU, otherV);
                // A degree 3 BSpline2D is built from the 17 uv points, and its ends are forced
                // onto the exact boundary uv points. A construction exception returns false.
                BSpline2D projectedCurve;
                try
                {
                    projectedCurve = new BSpline2D(uvPoints, 3, false);
                    BRepOperation.IxviToForceCurveEndPoints((ICurve2D)projectedCurve, uvPoints[0], uvPoints[uvPoints.Length - 1]);
                }
                catch (Exception exception)
                {
                    if (this.extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine(
                            "[RoundEdges plane-linear extended] exact swept end pcurve build failed "
                            + exception.GetType().Name
                            + ": "
                            + exception.Message);
                    }

                    return false;
                }

                // Drift check: nine spline points at t = 0, 1/8, ..., 1 are mapped to 3D and must
                // lie within 50 * planeTolerance of the end plane (5e-4 for radius 10). This
                // matters because the spline between the solved samples is not itself constrained
                // to the plane.
                for (int i = 0; i <= 8; i++)
                {
                    double t = i / 8.0;
                    GeoPoint pointOnCurve = this.fullFillet.Surface.PointAt(projectedCurve.PointAt(t));
                    if (Math.Abs(endContext.endPlane.Plane.Distance(pointOnCurve)) > solveContext.planeTolerance * 50.0)
                    {
                        if (this.extendedScope.traceLocal)
                        {
                            Console.Error.WriteLine(
                                "[RoundEdges plane-linear extended] exact swept end pcurve drift t="
                                + t.ToString("R", CultureInfo.InvariantCulture)
                                + " dist="
                                + Math.Abs(endContext.endPlane.Plane.Distance(pointOnCurve)).ToString("R", CultureInfo.InvariantCulture));
                        }

                        return false;
                    }
                }

                exactCommonPoint = commonPoint;
                exactOtherPoint = otherPoint;
                exactSectionOnFillet = projectedCurve;
                // The 3D section is a SurfaceCurve over clones of the fillet surface and of the
                // spline, with its ends forced to the solved 3D points. exactSectionOnFillet is
                // the spline object itself.
                exactSectionCurve = new SurfaceCurve(this.fullFillet.Surface.Clone(), projectedCurve.Clone());
                BRepOperation.IxviToForceCurveEndPoints(exactSectionCurve, commonPoint, otherPoint);
                if (this.extendedScope.traceLocal)
                {
                    Console.Error.WriteLine(
                        "[RoundEdges plane-linear extended] exact swept end section uv common=("
                        + commonU.ToString("R", CultureInfo.InvariantCulture)
                        + ","
                        + commonV.ToString("R", CultureInfo.InvariantCulture)
                        + ") other=("
                        + otherU.ToString("R", CultureInfo.InvariantCulture)
                        + ","
                        + otherV.ToString("R", CultureInfo.InvariantCulture)
                        + ")");
                }

                return true;
            }

            /// <summary>
            /// Distance from the fillet point (u, 0.5) to the common face surface. Any exception
            /// gives MaxValue, so in TryBuildExactSweptEndSection a failing side loses to any side
            /// with a finite distance.
            /// </summary>
            internal double CommonFaceDistanceAtU(double u)
            {
                try
                {
                    return this.extendedScope.commonFace.Surface.GetDistance(this.fullFillet.Surface.PointAt(new GeoPoint2D(u, 0.5)));
                }
                catch
                {
                    return double.MaxValue;
                }
            }

            /// <summary>
            /// Distance of the fillet point (u, v) from the end plane; TrySolveEndPlaneV seeks the
            /// v where it is zero and uses its sign for bracketing. Exceptions give NaN, which
            /// every caller treats as no usable value.
            /// </summary>
            internal double EndPlaneDistanceAt(double u, double v, ref EndPlaneContext endContext)
            {
                try
                {
                    return endContext.endPlane.Plane.Distance(this.fullFillet.Surface.PointAt(new GeoPoint2D(u, v)));
                }
                catch
                {
                    return double.NaN;
                }
            }

            /// <summary>
            /// Finds the v at fixed u where the fillet meets the end plane. Stage one runs up to 18
            /// Newton steps from the clamped seed, using a numerical derivative. Stage two scans v
            /// from 0 to 1 and bisects the first sign change. As a last resort it takes the v with
            /// the best |distance| seen in either stage, accepted only within 10 * planeTolerance.
            /// </summary>
            internal bool TrySolveEndPlaneV(double u, double seed, out double v, ref EndPlaneContext endContext, ref PlaneSolveContext solveContext)
            {
                v = BRepOperation.ClampFilletParameter(seed);
                double bestV = v;
                double bestAbs = double.MaxValue;
                // Newton stops early on a NaN or infinite value, a flat derivative (|d| <= eps),
                // or a step smaller than 1e-12. All of these fall through to the scan rather than
                // returning false.
                for (int iteration = 0; iteration < 18; iteration++)
                {
                    double value = this.EndPlaneDistanceAt(u, v, ref endContext);
                    if (double.IsNaN(value) || double.IsInfinity(value))
                    {
                        break;
                    }

                    if (Math.Abs(value) < bestAbs)
                    {
                        bestAbs = Math.Abs(value);
                        bestV = v;
                    }

                    if (Math.Abs(value) <= solveContext.planeTolerance)
                    {
                        return true;
                    }

                    // Central difference with h = 1e-5. Both probes go through ClampFilletParameter, so near the
                    // ends of the range they can fold together. rightV <= leftV means no usable
                    // slope is left.
                    double h = 1e-5;
                    double leftV = BRepOperation.ClampFilletParameter(v - h);
                    double rightV = BRepOperation.ClampFilletParameter(v + h);
                    if (rightV <= leftV)
                    {
                        break;
                    }

                    double left = this.EndPlaneDistanceAt(u, leftV, ref endContext);
                    double right = this.EndPlaneDistanceAt(u, rightV, ref endContext);
                    if (double.IsNaN(left) || double.IsNaN(right) || double.IsInfinity(left) || double.IsInfinity(right))
                    {
                        break;
                    }

                    double derivative = (right - left) / (rightV - leftV);
                    if (Math.Abs(derivative) <= Precision.eps)
                    {
                        break;
                    }

                    // The step v - value/derivative goes through ClampFilletParameter like the
                    // probes. Example: a value of 0.02 with derivative 0.4 moves v by -0.05.
                    double nextV = BRepOperation.ClampFilletParameter(v - value / derivative);
                    if (Math.Abs(nextV - v) <= 1e-12)
                    {
                        break;
                    }

                    v = nextV;
                }

                // Fallback scan over 65 samples at v = k/64. A NaN or infinite sample is skipped
                // without replacing previousV, so a bracket can span it from the last finite
                // sample.
                const int scanSegments = 64;
                double previousV = 0.0;
                double previousValue = this.EndPlaneDistanceAt(u, previousV, ref endContext);
                if (!double.IsNaN(previousValue) && !double.IsInfinity(previousValue) && Math.Abs(previousValue) < bestAbs)
                {
                    bestAbs = Math.Abs(previousValue);
                    bestV = previousV;
                }

                for (int segment = 1; segment <= scanSegments; segment++)
                {
                    double currentV = segment / (double)scanSegments;
                    double currentValue = this.EndPlaneDistanceAt(u, currentV, ref endContext);
                    if (double.IsNaN(currentValue) || double.IsInfinity(currentValue))
                    {
                        continue;
                    }

                    double currentAbs = Math.Abs(currentValue);
                    if (currentAbs < bestAbs)
                    {
                        bestAbs = currentAbs;
                        bestV = currentV;
                    }

                    // A product <= 0 marks a sign change or an exact zero at either sample. Only
                    // the first such segment in v order is refined and its result returned; later
                    // segments are not scanned.
                    if (!double.IsNaN(previousValue)
                        && !double.IsInfinity(previousValue)
                        && previousValue * currentValue <= 0.0)
                    {
                        double left = previousV;
                        double right = currentV;
                        double leftValue = previousValue;
                        // Up to 40 halvings of a 1/64-wide bracket leave a width of about 1.4e-14.
                        // A midpoint within planeTolerance returns at once, and a NaN midpoint
                        // stops the halving.
                        for (int bisectionPass = 0; bisectionPass < 40; bisectionPass++)
                        {
                            double mid = 0.5 * (left + right);
                            double midValue = this.EndPlaneDistanceAt(u, mid, ref endContext);
                            if (double.IsNaN(midValue) || double.IsInfinity(midValue))
                            {
                                break;
                            }

                            if (Math.Abs(midValue) <= solveContext.planeTolerance)
                            {
                                v = mid;
                                return true;
                            }

                            if (leftValue * midValue <= 0.0)
                            {
                                right = mid;
                            }
                            else
                            {
                                left = mid;
                                leftValue = midValue;
                            }
                        }

                        // After bisection, the bracket midpoint is accepted only within 10 *
                        // planeTolerance, the same slack as the best-value fallback below.
                        v = 0.5 * (left + right);
                        return Math.Abs(this.EndPlaneDistanceAt(u, v, ref endContext)) <= solveContext.planeTolerance * 10.0;
                    }

                    previousV = currentV;
                    previousValue = currentValue;
                }

                // No bracket was found: fall back to the v with the smallest |distance| from
                // either stage.
                v = bestV;
                return bestAbs <= solveContext.planeTolerance * 10.0;
            }

            /// <summary>
            /// Produces the section at targetEndFace by shifting an existing section by
            /// translation. Both shifted endpoints must lie in the target face within radius*0.001
            /// and on their support surfaces within radius*0.002; the shifted curve is then
            /// projected onto the fillet as in fxj. Null inputs, a translation no longer than eps,
            /// failed checks or any exception return false.
            /// </summary>
            internal bool fxo(Face targetEndFace, GeoVector translation, GeoPoint sourceCommon, GeoPoint sourceOther, ICurve sourceSection, out GeoPoint commonPoint, out GeoPoint otherPoint, out ICurve sectionCurve, out ICurve2D sectionOnFillet)
            {
                commonPoint = GeoPoint.Origin;
                otherPoint = GeoPoint.Origin;
                sectionCurve = null;
                sectionOnFillet = null;
                if (targetEndFace == null || sourceSection == null || translation.Length <= Precision.eps)
                {
                    return false;
                }

                try
                {
                    double endTolerance = Math.Max(this.extendedScope.radius * 0.002, Precision.eps * 1000.0);
                    double onFaceTolerance = Math.Max(this.extendedScope.radius * 0.001, Precision.eps * 1000.0);
                    GeoPoint translatedCommon = sourceCommon + translation;
                    GeoPoint translatedOther = sourceOther + translation;
                    if (!BRepOperation.FaceContainsPoint3D(targetEndFace, translatedCommon, onFaceTolerance)
                        || !BRepOperation.FaceContainsPoint3D(targetEndFace, translatedOther, onFaceTolerance))
                    {
                        return false;
                    }

                    double commonFaceDistance = this.extendedScope.commonFace.Surface.GetDistance(translatedCommon);
                    double otherFaceDistance = this.extendedScope.otherFace.Surface.GetDistance(translatedOther);
                    if (double.IsNaN(commonFaceDistance) || double.IsInfinity(commonFaceDistance)
                        || double.IsNaN(otherFaceDistance) || double.IsInfinity(otherFaceDistance)
                        || commonFaceDistance > endTolerance || otherFaceDistance > endTolerance)
                    {
                        return false;
                    }

                    // The 3D section is sourceSection moved by translation. Its uv image is
                    // projected anew on the fillet rather than shifted in parameter space.
                    ICurve translatedSectionCurve = sourceSection.CloneModified(ModOp.Translate(translation));
                    if (translatedSectionCurve == null)
                    {
                        return false;
                    }

                    ICurve2D projectedSection = this.fullFillet.Surface.GetProjectedCurve(translatedSectionCurve, 0.0);
                    if (projectedSection == null)
                    {
                        return false;
                    }

                    try
                    {
                        SurfaceHelper.AdjustPeriodic(this.fullFillet.Surface, this.fullFillet.Domain, projectedSection);
                    }
                    catch
                    {
                    }

                    commonPoint = translatedCommon;
                    otherPoint = translatedOther;
                    sectionCurve = translatedSectionCurve;
                    sectionOnFillet = projectedSection;
                    if (this.extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine(
                            "[RoundEdges plane-linear extended] translated end section common=("
                            + commonPoint.x.ToString("R", CultureInfo.InvariantCulture)
                            + ","
                            + commonPoint.y.ToString("R", CultureInfo.InvariantCulture)
                            + ","
                            + commonPoint.z.ToString("R", CultureInfo.InvariantCulture)
                            + ") other=("
                            + otherPoint.x.ToString("R", CultureInfo.InvariantCulture)
                            + ","
                            + otherPoint.y.ToString("R", CultureInfo.InvariantCulture)
                            + ","
                            + otherPoint.z.ToString("R", CultureInfo.InvariantCulture)
                            + ")");
                    }

                    return true;
                }
                catch
                {
                    return false;
                }
            }

            /// <summary>
            /// Returns the same value as CommonFaceDistanceAtU for the same u, including MaxValue
            /// on exception.
            /// </summary>
            internal double fxp(double u)
            {
                try
                {
                    return this.extendedScope.commonFace.Surface.GetDistance(this.fullFillet.Surface.PointAt(new GeoPoint2D(u, 0.5)));
                }
                catch
                {
                    return double.MaxValue;
                }
            }

            /// <summary>
            /// Builds a uv curve on supportFace through startPoint, then the point pointSelector
            /// takes from each interior edge section, then endPoint, in that order. The first and
            /// last entries of edgeSections are replaced by startPoint and endPoint, and null
            /// sections are skipped. It returns null on missing inputs, on fewer than two kept
            /// points, on a failed curve build or on an exception.
            /// </summary>
            internal ICurve2D fxq(Face supportFace, Func<IxviToAdaptiveFilletSection, GeoPoint> pointSelector, GeoPoint startPoint, GeoPoint endPoint, string label)
            {
                SupportFaceContext supportContext;
                supportContext.supportFace = supportFace;
                if (supportContext.supportFace?.Surface == null || pointSelector == null)
                {
                    return null;
                }

                try
                {
                    SupportUvPoints pointContext;
                    pointContext.uvPoints = new List<GeoPoint2D>();
                    // A new point closer than pointTolerance in 3D to the last kept point is
                    // dropped; for radius 10 that is max(localPrecision*100, 1e-4).
                    pointContext.pointTolerance = Math.Max(this.localPrecision * 100.0, this.extendedScope.radius * 1e-5);
                    if (!this.AppendSupportUv(startPoint, ref supportContext, ref pointContext))
                    {
                        return null;
                    }

                    // With fewer than three edge sections, this loop body never runs and the curve
                    // is built from startPoint and endPoint alone.
                    for (int i = 1; i < this.edgeSections.Count - 1; i++)
                    {
                        IxviToAdaptiveFilletSection section = this.edgeSections[i];
                        if (section == null)
                        {
                            continue;
                        }

                        if (!this.AppendSupportUv(pointSelector(section), ref supportContext, ref pointContext))
                        {
                            return null;
                        }
                    }

                    if (!this.AppendSupportUv(endPoint, ref supportContext, ref pointContext))
                    {
                        return null;
                    }

                    if (pointContext.uvPoints.Count < 2)
                    {
                        return null;
                    }

                    // The ends of the built curve are then set to the first and last kept uv
                    // points.
                    ICurve2D replacement = BRepOperation.IxviToMakeCurve2D(pointContext.uvPoints);
                    if (replacement == null)
                    {
                        return null;
                    }

                    BRepOperation.IxviToForceCurveEndPoints(
                        replacement,
                        pointContext.uvPoints[0],
                        pointContext.uvPoints[pointContext.uvPoints.Count - 1]);

                    if (this.extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine(
                            "[RoundEdges plane-linear extended] support replacement "
                            + label
                            + " pcurve="
                            + replacement.GetType().Name
                            + " points="
                            + pointContext.uvPoints.Count.ToString());
                    }

                    return replacement;
                }
                catch (Exception exception)
                {
                    if (this.extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine(
                            "[RoundEdges plane-linear extended] support replacement "
                            + label
                            + " failed "
                            + exception.GetType().Name
                            + ": "
                            + exception.Message);
                    }

                    return null;
                }
            }

            /// <summary>
            /// Maps point into supportFace uv and appends it unless it lands within pointTolerance
            /// in 3D of the last kept point. The first point uses PositionOf alone. Later points
            /// are projected near the previous uv; if that fails, PositionOf is used and its result
            /// passed through IxviToAdjustPeriodicNear with the previous uv as reference.
            /// </summary>
            internal bool AppendSupportUv(GeoPoint point, ref SupportFaceContext supportContext, ref SupportUvPoints pointContext)
            {
                GeoPoint2D uv;
                if (pointContext.uvPoints.Count == 0)
                {
                    uv = supportContext.supportFace.Surface.PositionOf(point);
                }
                else if (!TryProjectPointOnFaceNearForIxviTo(supportContext.supportFace, point, pointContext.uvPoints[pointContext.uvPoints.Count - 1], this.localPrecision, out uv))
                {
                    GeoPoint2D seedUv = pointContext.uvPoints[pointContext.uvPoints.Count - 1];
                    uv = supportContext.supportFace.Surface.PositionOf(point);
                    uv = BRepOperation.IxviToAdjustPeriodicNear(supportContext.supportFace.Surface, seedUv, uv);
                }

                // The duplicate test compares surface points, not uv values, so two uv values that
                // map to the same 3D point also count as one.
                if (pointContext.uvPoints.Count > 0)
                {
                    GeoPoint previousPoint = supportContext.supportFace.Surface.PointAt(pointContext.uvPoints[pointContext.uvPoints.Count - 1]);
                    GeoPoint currentPoint = supportContext.supportFace.Surface.PointAt(uv);
                    if ((previousPoint | currentPoint) <= pointContext.pointTolerance)
                    {
                        return true;
                    }
                }

                pointContext.uvPoints.Add(uv);
                return true;
            }

            /// <summary>
            /// Projects boundary3D onto the fillet and returns it as a uv curve from startUv to
            /// endUv. The projection's direction is chosen by how well its endpoints match, its
            /// ends are overwritten with the given uv, and five samples must stay within
            /// max(radius*1e-3, localPrecision*100) of boundary3D. Otherwise, or on an exception,
            /// it returns null.
            /// </summary>
            internal ICurve2D fxs(ICurve boundary3D, GeoPoint startPoint, GeoPoint endPoint, GeoPoint2D startUv, GeoPoint2D endUv, string label)
            {
                if (boundary3D == null)
                {
                    return null;
                }

                try
                {
                    ICurve2D projectedBoundary = this.fullFillet.Surface.GetProjectedCurve(boundary3D, 0.0);
                    if (projectedBoundary == null)
                    {
                        return null;
                    }

                    GeoPoint projectedStart = this.fullFillet.Surface.PointAt(projectedBoundary.StartPoint);
                    GeoPoint projectedEnd = this.fullFillet.Surface.PointAt(projectedBoundary.EndPoint);
                    // Direction test: the sum of the two endpoint distances taken as projected
                    // versus swapped. Example: if projectedStart is 0.001 from startPoint and 9.9
                    // from endPoint, and projectedEnd mirrors that, the forward error 0.002 beats
                    // the reverse error 19.8 and no reversal happens.
                    double forwardError = (projectedStart | startPoint) + (projectedEnd | endPoint);
                    double reverseError = (projectedStart | endPoint) + (projectedEnd | startPoint);
                    bool boundaryReversed = reverseError < forwardError;
                    if (boundaryReversed)
                    {
                        projectedBoundary.Reverse();
                    }

                    try
                    {
                        // AdjustPeriodicStartPoint moves the projection relative to startUv before
                        // its ends are overwritten. A failure there is ignored.
                        SurfaceHelper.AdjustPeriodicStartPoint(this.fullFillet.Surface, startUv, projectedBoundary);
                    }
                    catch
                    {
                    }

                    // Setting StartPoint and EndPoint pins the pcurve to the exact caller uv. The
                    // sample check below then measures how far that edit and the projection stray
                    // from the 3D curve.
                    projectedBoundary.StartPoint = startUv;
                    projectedBoundary.EndPoint = endUv;
                    double maxError = 0.0;
                    double[] checkParameters = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
                    for (int i = 0; i < checkParameters.Length; i++)
                    {
                        double t = checkParameters[i];
                        // Samples are paired by parameter: t on the pcurve against t on
                        // boundary3D, or 1 - t when reversed. So the test also measures how well
                        // the two parameterizations line up, not only the distance to the curve.
                        GeoPoint expected = boundary3D.PointAt(boundaryReversed ? 1.0 - t : t);
                        GeoPoint actual = this.fullFillet.Surface.PointAt(projectedBoundary.PointAt(t));
                        double error = expected | actual;
                        if (error > maxError)
                        {
                            maxError = error;
                        }
                    }

                    // For radius 10 the allowed error is 0.01, unless localPrecision*100 is
                    // larger.
                    double maxAllowedError = Math.Max(this.extendedScope.radius * 1e-3, this.localPrecision * 100.0);
                    if (maxError > maxAllowedError)
                    {
                        if (this.extendedScope.traceLocal)
                        {
                            Console.Error.WriteLine(
                                "[RoundEdges plane-linear extended] support boundary "
                                + label
                                + " rejected on fillet maxDistance="
                                + maxError.ToString("R", CultureInfo.InvariantCulture));
                        }

                        return null;
                    }

                    if (this.extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine(
                            "[RoundEdges plane-linear extended] support boundary "
                            + label
                            + " projected pcurve="
                            + projectedBoundary.GetType().Name
                            + " maxDistance="
                            + maxError.ToString("R", CultureInfo.InvariantCulture));
                    }

                    return projectedBoundary;
                }
                catch (Exception exception)
                {
                    if (this.extendedScope.traceLocal)
                    {
                        Console.Error.WriteLine(
                            "[RoundEdges plane-linear extended] support boundary "
                            + label
                            + " projection failed "
                            + exception.GetType().Name
                            + ": "
                            + exception.Message);
                    }

                    return null;
                }
            }

            /// <summary>
            /// Treats two uv points on face as the same when they lie within localPrecision*100 of
            /// each other in parameter space, or when their surface points lie within that distance
            /// in 3D. A null face or surface allows only the uv test, and any exception gives
            /// false.
            /// </summary>
            internal bool fxt(Face face, GeoPoint2D a, GeoPoint2D b)
            {
                try
                {
                    if ((a | b) <= this.localPrecision * 100.0)
                    {
                        return true;
                    }

                    if (face != null && face.Surface != null)
                    {
                        return (face.Surface.PointAt(a) | face.Surface.PointAt(b)) <= this.localPrecision * 100.0;
                    }
                }
                catch
                {
                }

                return false;
            }
        }
    }
}
