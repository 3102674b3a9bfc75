/*
 * Computes where a general swept surface meets a cylinder and turns that meeting into clipped
 * curve segments that lie on both faces. Intersection samples come from a scan-and-bisect search
 * on the signed radius error along a constant-v row. A track of samples is split at every point
 * where it enters or leaves either face; the crossing is bisected, and when the cylinder face
 * causes it, the crossing is moved onto that face's parameter boundary. Each run of inside samples
 * becomes a segment with one 3D curve and two 2D curves. The run's endpoints are snapped to points
 * already in the shared point list, and pre-existing points that lie on the curve get curve
 * parameters keyed by their list index. The first originalPointCount entries of that list are the
 * pre-existing points; originalVertices is indexed the same way.
 */
using RalveLin.GeoObject;
using RalveLin.Shapes;
using MathNet.Numerics.Statistics;
using Svg;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using static RalveLin.Plane;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Scans [uMin, uMax] in 128 equal steps at fixed v. Every sample whose radius error is
        /// within tolerance becomes a root, and every strict sign change between neighbouring
        /// samples is bisected. For example, uMin 0 and uMax 1 give a step of 0.0078125. A root
        /// that touches zero without changing sign is found only if some sample falls within
        /// tolerance of it.
        /// </summary>
        private static List<double> IxviToFindSweptCylinderRootsAtV(GeneralSweptCurve swept, ICylinder cylinder, double v, double uMin, double uMax, double precision)
        {
            List<double> roots = new List<double>();
            double span = Math.Abs(uMax - uMin);
            // A degenerate u interval returns an empty list instead of dividing by a zero span.
            if (span < Precision.eps)
            {
                return roots;
            }
            int stepCount = 128;
            double tolerance = IxviToSweptCylinderRootTolerance(cylinder);
            // Roots closer than this are merged. A span of 2 gives 2e-6, while a span of 0.001
            // would give 1e-9 and is raised to the 1e-8 floor.
            double mergeTolerance = Math.Max(span * 1e-6, 1e-8);
            double previousU = uMin;
            double previousError = IxviToCylinderRadiusError(cylinder, swept.PointAt(new GeoPoint2D(previousU, v)));
            // The loop starts at step 1, so the uMin end is tested here on its own.
            if (Math.Abs(previousError) <= tolerance)
            {
                IxviToAddUniqueRoot(roots, previousU, mergeTolerance);
            }
            for (int step = 1; step <= stepCount; ++step)
            {
                // Each u comes from the step index instead of a running sum, so rounding errors do
                // not build up over the 128 steps.
                double currentU = uMin + (uMax - uMin) * step / stepCount;
                double currentError = IxviToCylinderRadiusError(cylinder, swept.PointAt(new GeoPoint2D(currentU, v)));
                if (Math.Abs(currentError) <= tolerance)
                {
                    IxviToAddUniqueRoot(roots, currentU, mergeTolerance);
                }
                // The product is strictly negative only when the errors have opposite signs. A
                // zero error never starts a bisection; such a point has already been caught by the
                // tolerance test above.
                if (previousError * currentError < 0.0)
                {
                    double lowU = previousU;
                    double highU = currentU;
                    double lowError = previousError;
                    // Fifty-six halvings shrink the bracket by 2^56, which is below double
                    // resolution for any ordinary span.
                    for (int i = 0; i < 56; ++i)
                    {
                        double midU = 0.5 * (lowU + highU);
                        double midError = IxviToCylinderRadiusError(cylinder, swept.PointAt(new GeoPoint2D(midU, v)));
                        if (Math.Abs(midError) <= tolerance)
                        {
                            // Both ends are collapsed onto midU, so the midpoint taken after the
                            // loop is exactly this sample.
                            lowU = highU = midU;
                            break;
                        }
                        // The code keeps whichever half still has a sign change against lowError.
                        // lowError is refreshed only when the low end moves, so it always belongs
                        // to lowU.
                        if (lowError * midError <= 0.0)
                        {
                            highU = midU;
                        }
                        else
                        {
                            lowU = midU;
                            lowError = midError;
                        }
                    }
                    // A bisected root close to a root that passed the tolerance test is merged by
                    // IxviToAddUniqueRoot.
                    IxviToAddUniqueRoot(roots, 0.5 * (lowU + highU), mergeTolerance);
                }
                previousU = currentU;
                previousError = currentError;
            }
            // Sorting returns the roots in ascending u, whatever order the tolerance hits and
            // bisections added them in.
            roots.Sort();
            return roots;
        }
        /// <summary>
        /// Returns the index of the first stored point within the pave tolerance of point, or
        /// appends point and returns its new index. Callers rely on that index being stable,
        /// because it keys segment parameters. The first match wins, not the nearest one.
        /// </summary>
        private static int IxviToFindOrAddIntersectionPoint(List<GeoPoint> points, GeoPoint point, double precision)
        {
            double reusePrecision = IxviToSweptCylinderPaveTolerance(precision);
            for (int i = 0; i < points.Count; ++i)
            {
                if ((points[i] | point) <= reusePrecision)
                {
                    return i;
                }
            }
            points.Add(point);
            return points.Count - 1;
        }
        /// <summary>
        /// First runs the exact containment test, after moving uv into the period of the face
        /// extent. If that fails, it falls back to a looser area position test. Any result other
        /// than Outside counts as contained, so points on the border are accepted. Null faces,
        /// invalid uv and exceptions all yield false.
        /// </summary>
        private static bool IxviToFaceContainsUv(Face face, GeoPoint2D uv, double precision)
        {
            if (face == null || !uv.IsValid)
            {
                return false;
            }
            try
            {
                SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), ref uv);
                if (face.Contains(ref uv, true))
                {
                    return true;
                }
                // Example: a domain of size 10 and a precision of 1e-6 give max(1e-4, 1e-4) =
                // 1e-4.
                double surfaceTolerance = Math.Max(face.Domain.Size * 1e-5, 100.0 * precision);
                return face.Area.GetPosition(uv, surfaceTolerance) != Border.Position.Outside;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// A sample counts as inside only if its own (U, V) lies in the swept face and its 3D
        /// point, projected onto the cylinder surface, lies in the cylinder face. Both tests must
        /// pass.
        /// </summary>
        private static bool IxviToSweptCylinderSampleInside(Face sweptFace, Face cylinderFace, IxviToSweptCylinderSample sample, double precision)
        {
            if (sample == null)
            {
                return false;
            }
            GeoPoint2D sweptUv = new GeoPoint2D(sample.U, sample.V);
            if (!IxviToFaceContainsUvForSectionClip(sweptFace, sweptUv))
            {
                return false;
            }
            try
            {
                // The sample stores only swept-surface parameters, so the cylinder position has to
                // be recomputed from the 3D point.
                GeoPoint2D cylinderUv = cylinderFace.Surface.PositionOf(sample.Point);
                return IxviToFaceContainsUvForSectionClip(cylinderFace, cylinderUv);
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Blends two samples in (u, v) at a parameter in [0, 1]. It then moves u onto the nearest
        /// intersection root in the same v row, within the u extent of the swept face, so the
        /// result stays on the intersection curve. If there is no root or the search throws, the
        /// blended u is kept, and its point may then lie off the cylinder.
        /// </summary>
        private static IxviToSweptCylinderSample IxviToInterpolateSweptCylinderSample(GeneralSweptCurve swept, Face sweptFace, ICylinder cylinder, IxviToSweptCylinderSample first, IxviToSweptCylinderSample second, double parameter, double precision)
        {
            parameter = IxviToClamp(parameter, 0.0, 1.0);
            double u = first.U;
            double endU = second.U;
            // On a periodic u, endU is shifted to the copy within half a period of the first u, so
            // the blend takes the short way round. With a period of 2π, first.U 0.1 and second.U
            // 6.2, endU becomes about -0.083, and a parameter of 0.5 gives u ≈ 0.0084.
            if (swept.IsUPeriodic)
            {
                double period = swept.UPeriod;
                if (period > Precision.eps)
                {
                    while (endU - u > 0.5 * period)
                    {
                        endU -= period;
                    }
                    while (u - endU > 0.5 * period)
                    {
                        endU += period;
                    }
                }
            }
            u = u + (endU - u) * parameter;
            double v = first.V + (second.V - first.V) * parameter;
            if (sweptFace != null && cylinder != null)
            {
                try
                {
                    BoundingRect uvRect = sweptFace.Area.GetExtent();
                    // The root search spans the whole face u extent rather than a neighbourhood of
                    // u. The nearest root is then picked below.
                    List<double> roots = IxviToFindSweptCylinderRootsAtV(swept, cylinder, v, uvRect.Left, uvRect.Right, precision);
                    if (roots.Count > 0)
                    {
                        double bestU = roots[0];
                        double bestDistance = double.MaxValue;
                        for (int i = 0; i < roots.Count; ++i)
                        {
                            double candidateU = roots[i];
                            double distance = Math.Abs(candidateU - u);
                            if (swept.IsUPeriodic)
                            {
                                double period = swept.UPeriod;
                                if (period > Precision.eps)
                                {
                                    // Periodic distance: with a period of 10, a raw gap of 9.5
                                    // counts as 0.5.
                                    distance = distance % period;
                                    distance = Math.Min(distance, period - distance);
                                }
                            }
                            if (distance < bestDistance)
                            {
                                bestDistance = distance;
                                bestU = candidateU;
                            }
                        }
                        u = bestU;
                    }
                }
                catch
                {
                }
            }
            // The point is always re-evaluated at the final (u, v), so Point, U and V stay
            // consistent.
            return new IxviToSweptCylinderSample(u, v, swept.PointAt(new GeoPoint2D(u, v)));
        }
        /// <summary>
        /// Bisects the blend parameter between two samples whose inside states differ, over 48
        /// halvings. low always stays on first's side of the change and high on the other side. The
        /// caller is expected to pass endpoints that really differ; otherwise low simply converges
        /// to 1.
        /// </summary>
        private static IxviToSweptCylinderSample IxviToFindSweptCylinderInsideBoundary(GeneralSweptCurve swept, Face sweptFace, ICylinder cylinder, Face cylinderFace, IxviToSweptCylinderSample first, IxviToSweptCylinderSample second, bool firstInside, double precision)
        {
            double low = 0.0;
            double high = 1.0;
            for (int i = 0; i < 48; ++i)
            {
                double mid = 0.5 * (low + high);
                IxviToSweptCylinderSample sample = IxviToInterpolateSweptCylinderSample(swept, sweptFace, cylinder, first, second, mid, precision);
                bool sampleInside = IxviToSweptCylinderSampleInside(sweptFace, cylinderFace, sample, precision);
                if (sampleInside == firstInside)
                {
                    low = mid;
                }
                else
                {
                    high = mid;
                }
            }
            // Returns the end of the bracket that lies inside: low when first is inside, high when
            // it is not, because high then sits on the inside side.
            double bestParameter = firstInside ? low : high;
            IxviToSweptCylinderSample interpolated = IxviToInterpolateSweptCylinderSample(swept, sweptFace, cylinder, first, second, bestParameter, precision);
            bool firstOnCylinder = IxviToSweptCylinderSampleInsideCylinderFace(cylinderFace, first);
            bool secondOnCylinder = IxviToSweptCylinderSampleInsideCylinderFace(cylinderFace, second);
            // An exact boundary placement is attempted only when the cylinder face's membership
            // changes between the endpoints. A change caused only by the swept face keeps the
            // bisected sample.
            if (firstOnCylinder != secondOnCylinder &&
                IxviToTryRefineSweptCylinderSampleToCylinderBoundary(swept, sweptFace, cylinder, cylinderFace, first, second, interpolated, precision, out IxviToSweptCylinderSample refined))
            {
                return refined;
            }
            return interpolated;
        }
        /// <summary>
        /// Tests only the cylinder face; it is used to decide which face causes an inside/outside
        /// change.
        /// </summary>
        private static bool IxviToSweptCylinderSampleInsideCylinderFace(Face cylinderFace, IxviToSweptCylinderSample sample)
        {
            if (cylinderFace == null || sample == null)
            {
                return false;
            }
            try
            {
                GeoPoint2D cylinderUv = cylinderFace.Surface.PositionOf(sample.Point);
                return IxviToFaceContainsUvForSectionClip(cylinderFace, cylinderUv);
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Moves a crossing onto a straight edge of the cylinder face's parameter extent. The
        /// chosen edge is the one nearest in 3D to approximate: a fixed u for Left or Right, a
        /// fixed v for Bottom or Top. It fails if that edge is farther than the boundary tolerance,
        /// or if first and second do not bracket the edge. Otherwise it bisects the blend between
        /// first and second on the signed offset from the edge over 56 steps. It keeps the sample
        /// with the smallest offset and accepts it only if its 3D gap to the edge is within the
        /// pave tolerance.
        /// </summary>
        private static bool IxviToTryRefineSweptCylinderSampleToCylinderBoundary(GeneralSweptCurve swept, Face sweptFace, ICylinder cylinder, Face cylinderFace, IxviToSweptCylinderSample first, IxviToSweptCylinderSample second, IxviToSweptCylinderSample approximate, double precision, out IxviToSweptCylinderSample refined)
        {
            refined = null;
            if (swept == null || sweptFace == null || cylinder == null || cylinderFace == null || first == null || second == null || approximate == null)
            {
                return false;
            }
            BoundingRect domain;
            GeoPoint2D approximateCylinderUv;
            try
            {
                domain = cylinderFace.Area.GetExtent();
                approximateCylinderUv = cylinderFace.Surface.PositionOf(approximate.Point);
                SurfaceHelper.AdjustPeriodic(cylinderFace.Surface, domain, ref approximateCylinderUv);
            }
            catch
            {
                return false;
            }
            bool fixedU = true;
            double boundaryValue = domain.Left;
            // This local function captures fixedU and boundaryValue, which the candidate loop
            // below reassigns. It must therefore only be called after the edge has been chosen.
            // For a periodic fixed u, x is wrapped to within half a period of the edge: with a
            // period of 2π and an edge at 0, x = 6.2 gives about -0.083.
            double BoundaryError(IxviToSweptCylinderSample sample)
            {
                GeoPoint2D cylinderUv = cylinderFace.Surface.PositionOf(sample.Point);
                SurfaceHelper.AdjustPeriodic(cylinderFace.Surface, domain, ref cylinderUv);
                if (fixedU && cylinderFace.Surface.IsUPeriodic)
                {
                    double period = cylinderFace.Surface.UPeriod;
                    if (period > Precision.eps)
                    {
                        while (cylinderUv.x - boundaryValue > 0.5 * period)
                        {
                            cylinderUv.x -= period;
                        }
                        while (boundaryValue - cylinderUv.x > 0.5 * period)
                        {
                            cylinderUv.x += period;
                        }
                    }
                }
                return (fixedU ? cylinderUv.x : cylinderUv.y) - boundaryValue;
            }
            double bestBoundaryDistance = double.MaxValue;
            // The four candidates are projections of the approximate uv onto the Left, Right,
            // Bottom and Top edges. The off-edge coordinate is clamped into the extent.
            GeoPoint2D[] candidates = new GeoPoint2D[]
            {
                new GeoPoint2D(domain.Left, IxviToClamp(approximateCylinderUv.y, domain.Bottom, domain.Top)),
                new GeoPoint2D(domain.Right, IxviToClamp(approximateCylinderUv.y, domain.Bottom, domain.Top)),
                new GeoPoint2D(IxviToClamp(approximateCylinderUv.x, domain.Left, domain.Right), domain.Bottom),
                new GeoPoint2D(IxviToClamp(approximateCylinderUv.x, domain.Left, domain.Right), domain.Top)
            };
            for (int i = 0; i < candidates.Length; ++i)
            {
                try
                {
                    double distance = cylinderFace.Surface.PointAt(candidates[i]) | approximate.Point;
                    // Only a strictly smaller distance replaces the current edge, so on a tie the
                    // earlier candidate is kept. Indices 0 and 1 fix u; indices 2 and 3 fix v.
                    if (!(distance >= bestBoundaryDistance))
                    {
                        bestBoundaryDistance = distance;
                        fixedU = i < 2;
                        boundaryValue = fixedU ? candidates[i].x : candidates[i].y;
                    }
                }
                catch
                {
                }
            }
            double acceptanceTolerance = IxviToSweptCylinderBoundaryTolerance(sweptFace, cylinderFace, precision);
            // An edge farther than the boundary tolerance means the crossing is not on this
            // cylinder boundary, and no refinement is made.
            if (bestBoundaryDistance > acceptanceTolerance)
            {
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("swept/cylinder exact boundary reject distance=" + bestBoundaryDistance.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                }
                return false;
            }
            double leftError;
            double rightError;
            try
            {
                leftError = BoundaryError(first);
                rightError = BoundaryError(second);
            }
            catch
            {
                return false;
            }
            // Bisection needs the endpoints to lie on opposite sides of the edge, or one of them
            // to sit exactly on it. Non-finite errors are rejected too.
            if (!double.IsFinite(leftError) || !double.IsFinite(rightError) || leftError * rightError > 0.0)
            {
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("swept/cylinder exact boundary reject bracket"
                        + " fixedU=" + fixedU.ToString()
                        + " boundary=" + boundaryValue.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
                        + " left=" + leftError.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
                        + " right=" + rightError.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
                        + " approximateUv=" + approximateCylinderUv.ToString());
                }
                return false;
            }
            double low = 0.0;
            double high = 1.0;
            // The better endpoint is the starting candidate, so the result can never be worse than
            // the input endpoints.
            IxviToSweptCylinderSample best = Math.Abs(leftError) <= Math.Abs(rightError) ? first : second;
            double bestBoundaryError = Math.Min(Math.Abs(leftError), Math.Abs(rightError));
            for (int i = 0; i < 56; ++i)
            {
                double mid = 0.5 * (low + high);
                IxviToSweptCylinderSample sample = IxviToInterpolateSweptCylinderSample(swept, sweptFace, cylinder, first, second, mid, precision);
                double midError;
                try
                {
                    midError = BoundaryError(sample);
                }
                catch
                {
                    return false;
                }
                if (!double.IsFinite(midError))
                {
                    return false;
                }
                // The closest sample seen is kept separately, because the final bracket midpoint
                // is never evaluated.
                if (Math.Abs(midError) < bestBoundaryError)
                {
                    best = sample;
                    bestBoundaryError = Math.Abs(midError);
                }
                // The half that keeps the sign change against leftError is retained. Each mid
                // sample is re-snapped onto the intersection by the interpolation helper.
                if (leftError * midError <= 0.0)
                {
                    high = mid;
                    rightError = midError;
                }
                else
                {
                    low = mid;
                    leftError = midError;
                }
            }
            // Final 3D check: best is compared with the surface point on the chosen edge that
            // shares best's other parameter.
            double geometryTolerance = IxviToSweptCylinderPaveTolerance(precision);
            try
            {
                GeoPoint2D check = cylinderFace.Surface.PositionOf(best.Point);
                SurfaceHelper.AdjustPeriodic(cylinderFace.Surface, domain, ref check);
                GeoPoint2D boundaryUv = fixedU
                    ? new GeoPoint2D(boundaryValue, check.y)
                    : new GeoPoint2D(check.x, boundaryValue);
                double geometryError = cylinderFace.Surface.PointAt(boundaryUv) | best.Point;
                if (geometryError > geometryTolerance)
                {
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("swept/cylinder exact boundary reject geometry"
                            + " error=" + geometryError.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
                            + " tolerance=" + geometryTolerance.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
                            + " bestUv=" + check.ToString()
                            + " boundaryUv=" + boundaryUv.ToString());
                    }
                    return false;
                }
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("swept/cylinder exact boundary accepted fixedU=" + fixedU.ToString() + " boundary=" + boundaryValue.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + " error=" + bestBoundaryError.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + " uv=" + check.ToString() + " point=" + best.Point.ToString());
                }
            }
            catch
            {
                return false;
            }
            refined = best;
            return true;
        }
        /// <summary>
        /// Skips a sample only when it coincides, within the pave tolerance, with the last sample
        /// in the list. Earlier samples are not checked.
        /// </summary>
        private static void IxviToAppendUniqueSweptCylinderSample(List<IxviToSweptCylinderSample> samples, IxviToSweptCylinderSample sample, double precision)
        {
            if (sample == null)
            {
                return;
            }
            if (samples.Count > 0 && (samples[samples.Count - 1].Point | sample.Point) <= IxviToSweptCylinderPaveTolerance(precision))
            {
                return;
            }
            samples.Add(sample);
        }
        /// <summary>
        /// Rejects NaN and infinity, clamps the rest into [0, 1] and stores it as all three curve
        /// parameters. An existing entry for the same point index is overwritten.
        /// </summary>
        private static bool IxviToTryAddSweptCylinderSegmentParameter(double commonParameter, int pointIndex, Dictionary<int, IxviToSweptCylinderCurvePoint> parameters)
        {
            if (double.IsNaN(commonParameter) || double.IsInfinity(commonParameter))
            {
                return false;
            }
            if (commonParameter < 0.0)
            {
                commonParameter = 0.0;
            }
            else if (commonParameter > 1.0)
            {
                commonParameter = 1.0;
            }
            parameters[pointIndex] = new IxviToSweptCylinderCurvePoint(commonParameter, commonParameter, commonParameter);
            return true;
        }
        /// <summary>
        /// Turns one inside run of samples into a segment. First the run's end samples are snapped
        /// to existing points. Then the 3D points, swept uvs and unwrapped cylinder uvs are
        /// collected and the three curves are built. Next, curve parameters are gathered for
        /// pre-existing points that lie on the new curve. Finally the ends are pinned at 0 and 1.
        /// The segment is stored only if at least two point indices carry parameters.
        /// </summary>
        private static void IxviToAppendSweptCylinderTrackSegment(GeneralSweptCurve swept, Face sweptFace, ICylinder cylinder, Face cylinderFace, IxviToSweptCylinderTrack track, List<GeoPoint> points, IList<Vertex> originalVertices, int originalPointCount, List<IxviToSweptCylinderSample> segmentSamples, List<IxviToSweptCylinderSegment> segments, double precision)
        {
            if (segmentSamples == null || segmentSamples.Count < 2)
            {
                return;
            }
            // A run whose first and last points coincide within the pave tolerance is dropped.
            if ((segmentSamples[0].Point | segmentSamples[segmentSamples.Count - 1].Point) <= IxviToSweptCylinderPaveTolerance(precision))
            {
                return;
            }
            // Clamps the count of pre-existing points into [0, points.Count], so the loops below
            // never index past the list.
            int existingPointCount = Math.Min(Math.Max(originalPointCount, 0), points.Count);
            double boundaryPointReuseTolerance = IxviToSweptCylinderPaveTolerance(precision);
            // Snapping happens before the curves are built, so the curve ends pass through the
            // existing points and not through nearby samples.
            IxviToSnapSweptCylinderSegmentEndpointToExistingPoint(swept, sweptFace, cylinderFace, points, existingPointCount, originalVertices, segmentSamples, 0, boundaryPointReuseTolerance);
            IxviToSnapSweptCylinderSegmentEndpointToExistingPoint(swept, sweptFace, cylinderFace, points, existingPointCount, originalVertices, segmentSamples, segmentSamples.Count - 1, boundaryPointReuseTolerance);
            List<GeoPoint> sampledPoints = new List<GeoPoint>(segmentSamples.Count);
            List<GeoPoint2D> sweptUvs = new List<GeoPoint2D>(segmentSamples.Count);
            List<GeoPoint2D> cylinderUvs = new List<GeoPoint2D>(segmentSamples.Count);
            GeoPoint2D previousCylinderUv = GeoPoint2D.Invalid;
            for (int i = 0; i < segmentSamples.Count; ++i)
            {
                IxviToSweptCylinderSample sample = segmentSamples[i];
                sampledPoints.Add(sample.Point);
                sweptUvs.Add(new GeoPoint2D(sample.U, sample.V));
                GeoPoint2D uv = cylinderFace.Surface.PositionOf(sample.Point);
                // Each cylinder uv is moved near the previous one. This keeps the 2D sequence
                // continuous across a periodic seam instead of jumping by a whole period.
                if (previousCylinderUv.IsValid)
                {
                    uv = IxviToAdjustPeriodicNear(cylinderFace.Surface, previousCylinderUv, uv);
                }
                previousCylinderUv = uv;
                cylinderUvs.Add(uv);
            }
            if (!IxviToMakeSweptCylinderDualCurves(sweptFace, cylinderFace, sampledPoints, sweptUvs, cylinderUvs, out ICurve sharedCurve, out Curve2D.ICurve2D secondaryCurve, out Curve2D.ICurve2D tertiaryCurve))
            {
                return;
            }
            Dictionary<int, IxviToSweptCylinderCurvePoint> parameters = new Dictionary<int, IxviToSweptCylinderCurvePoint>();
            // Example: with a precision of 1e-6 and a radius of 50, this is max(1e-3, 5e-3,
            // boundary tolerance), which is at least 5e-3. A null cylinder uses a radius of 1.
            double endpointTolerance = Math.Max(Math.Max(1000.0 * precision, Math.Max(cylinder == null ? 1.0 : cylinder.Radius, 1.0) * 1e-4), IxviToSweptCylinderBoundaryTolerance(sweptFace, cylinderFace, precision));
            // Only pre-existing points are checked for contact. A point's vertex, if any, shares
            // its index in originalVertices.
            for (int i = 0; i < existingPointCount; ++i)
            {
                if (parameters.ContainsKey(i))
                {
                    continue;
                }
                if (IxviToTryGetSweptCylinderTrackPointParameters(swept, sweptFace, cylinder, cylinderFace, segmentSamples, sharedCurve, secondaryCurve, tertiaryCurve, points[i], originalVertices != null && i < originalVertices.Count ? originalVertices[i] : null, precision, out IxviToSweptCylinderCurvePoint contact) &&
                    !(contact.Param3D < -1e-6) && !(contact.Param3D > 1.000001))
                {
                    GeoPoint sharedProjection = sharedCurve.PointAt(IxviToClamp(contact.Param3D, 0.0, 1.0));
                    if (!((sharedProjection | points[i]) > endpointTolerance))
                    {
                        parameters[i] = contact;
                    }
                }
            }
            // After snapping, these lookups normally return an existing index. If they do not, the
            // ends are appended as new points.
            int startIndex = IxviToFindOrAddIntersectionPoint(points, segmentSamples[0].Point, precision);
            int endIndex = IxviToFindOrAddIntersectionPoint(points, segmentSamples[segmentSamples.Count - 1].Point, precision);
            if (IxviToTraceBRepOperationEnabled)
            {
                IxviToTraceBRepOperation("  clipped segment face=" + IxviToDescribeBRepFace(sweptFace)
                    + " startIndex=" + startIndex.ToString()
                    + " startUv=" + new GeoPoint2D(segmentSamples[0].U, segmentSamples[0].V).ToString()
                    + " startP=" + segmentSamples[0].Point.ToString()
                    + " endIndex=" + endIndex.ToString()
                    + " endUv=" + new GeoPoint2D(segmentSamples[segmentSamples.Count - 1].U, segmentSamples[segmentSamples.Count - 1].V).ToString()
                    + " endP=" + segmentSamples[segmentSamples.Count - 1].Point.ToString());
            }
            // The end parameters are set last, so they overwrite any contact parameter found for
            // the same indices and pin the start to 0 and the end to 1.
            IxviToTryAddSweptCylinderSegmentParameter(0.0, startIndex, parameters);
            IxviToTryAddSweptCylinderSegmentParameter(1.0, endIndex, parameters);
            // Fewer than two entries would leave the curve without two anchored points, so such a
            // segment is not stored.
            if (parameters.Count >= 2)
            {
                if (IxviToTraceBRepOperationEnabled && parameters.Count > 2)
                {
                    IxviToTraceBRepOperation("  clipped swept/cylinder segment parameters=" + parameters.Count.ToString() + " originalPoints=" + originalPointCount.ToString());
                }
                segments.Add(new IxviToSweptCylinderSegment(sharedCurve, secondaryCurve, tertiaryCurve, parameters));
            }
        }
        /// <summary>
        /// Searches along the fixed line u = boundaryU, between firstV and secondV, for the v where
        /// the radius error vanishes. An endpoint already within tolerance is taken directly, with
        /// firstV checked first. Otherwise the errors must change sign, and the interval is
        /// bisected 56 times. The result is accepted only if its error is within max(10 ×
        /// tolerance, 1e-7).
        /// </summary>
        private static bool IxviToTryFindSweptCylinderTrackBoundarySample(GeneralSweptCurve swept, ICylinder cylinder, double boundaryU, double firstV, double secondV, double precision, out IxviToSweptCylinderSample sample)
        {
            sample = null;
            if (swept == null || cylinder == null)
            {
                return false;
            }
            double firstError;
            double secondError;
            try
            {
                firstError = IxviToCylinderRadiusError(cylinder, swept.PointAt(new GeoPoint2D(boundaryU, firstV)));
                secondError = IxviToCylinderRadiusError(cylinder, swept.PointAt(new GeoPoint2D(boundaryU, secondV)));
            }
            catch
            {
                return false;
            }
            if (!double.IsFinite(firstError) || !double.IsFinite(secondError))
            {
                return false;
            }
            double tolerance = IxviToSweptCylinderRootTolerance(cylinder);
            double bestV;
            if (Math.Abs(firstError) <= tolerance)
            {
                bestV = firstV;
            }
            else if (Math.Abs(secondError) <= tolerance)
            {
                bestV = secondV;
            }
            else
            {
                // When both errors share a sign, no root is bracketed on this edge, and the method
                // gives up rather than guess.
                if (firstError * secondError > 0.0)
                {
                    return false;
                }
                double lowV = firstV;
                double highV = secondV;
                double lowError = firstError;
                for (int i = 0; i < 56; ++i)
                {
                    double midV = 0.5 * (lowV + highV);
                    double midError;
                    try
                    {
                        midError = IxviToCylinderRadiusError(cylinder, swept.PointAt(new GeoPoint2D(boundaryU, midV)));
                    }
                    catch
                    {
                        return false;
                    }
                    if (!double.IsFinite(midError))
                    {
                        return false;
                    }
                    if (Math.Abs(midError) <= tolerance)
                    {
                        lowV = highV = midV;
                        break;
                    }
                    if (lowError * midError <= 0.0)
                    {
                        highV = midV;
                    }
                    else
                    {
                        lowV = midV;
                        lowError = midError;
                    }
                }
                bestV = 0.5 * (lowV + highV);
            }
            GeoPoint sweptPoint;
            try
            {
                sweptPoint = swept.PointAt(new GeoPoint2D(boundaryU, bestV));
            }
            catch
            {
                return false;
            }
            // This re-check catches a bisection that converged onto a pole or a discontinuity
            // instead of a root.
            if (Math.Abs(IxviToCylinderRadiusError(cylinder, sweptPoint)) > Math.Max(10.0 * tolerance, 1e-7))
            {
                return false;
            }
            sample = new IxviToSweptCylinderSample(boundaryU, bestV, sweptPoint);
            return true;
        }
        /// <summary>
        /// Extends a track whose samples start after the first v row or stop before the last one.
        /// On each such side it searches the v interval between the track's end sample and the
        /// neighbouring row. It tries both the uMin and uMax edges and keeps the candidate whose u
        /// is nearest the end sample's u. That candidate is added unless it duplicates the end
        /// sample.
        /// </summary>
        private static void IxviToExtendSweptCylinderTrackToFaceBoundary(GeneralSweptCurve swept, ICylinder cylinder, IxviToSweptCylinderTrack track, double uMin, double uMax, double vMin, double vMax, int sampleCount, double precision)
        {
            if (swept == null || cylinder == null || track == null || track.Samples.Count == 0 || sampleCount < 2)
            {
                return;
            }
            // Rows are evenly spaced. For example, vMin 0, vMax 1 and sampleCount 11 give a step
            // of 0.1, so a FirstVIndex of 3 makes previousV 0.2.
            double vStep = (vMax - vMin) / (sampleCount - 1);
            double duplicateTolerance = Math.Max(100.0 * precision, 1e-7);
            if (track.FirstVIndex > 0)
            {
                IxviToSweptCylinderSample first = track.Samples[0];
                double previousV = vMin + (track.FirstVIndex - 1) * vStep;
                IxviToSweptCylinderSample best = null;
                double bestUDistance = double.MaxValue;
                double[] boundaryUs = new double[] { uMin, uMax };
                for (int i = 0; i < boundaryUs.Length; ++i)
                {
                    if (IxviToTryFindSweptCylinderTrackBoundarySample(swept, cylinder, boundaryUs[i], previousV, first.V, precision, out IxviToSweptCylinderSample candidate))
                    {
                        double candidateUDistance = Math.Abs(candidate.U - first.U);
                        if (candidateUDistance < bestUDistance)
                        {
                            best = candidate;
                            bestUDistance = candidateUDistance;
                        }
                    }
                }
                // The boundary sample is prepended only if it lies farther than the duplicate
                // tolerance from the current first sample.
                if (best != null && (best.Point | first.Point) > duplicateTolerance)
                {
                    track.Samples.Insert(0, best);
                }
            }
            if (track.LastVIndex < sampleCount - 1)
            {
                IxviToSweptCylinderSample last = track.Samples[track.Samples.Count - 1];
                double nextV = vMin + (track.LastVIndex + 1) * vStep;
                IxviToSweptCylinderSample best = null;
                double bestUDistance = double.MaxValue;
                double[] boundaryUs = new double[] { uMin, uMax };
                for (int i = 0; i < boundaryUs.Length; ++i)
                {
                    if (IxviToTryFindSweptCylinderTrackBoundarySample(swept, cylinder, boundaryUs[i], last.V, nextV, precision, out IxviToSweptCylinderSample candidate))
                    {
                        double candidateUDistance = Math.Abs(candidate.U - last.U);
                        if (candidateUDistance < bestUDistance)
                        {
                            best = candidate;
                            bestUDistance = candidateUDistance;
                        }
                    }
                }
                // Likewise, the end sample is appended only when it is not a near-duplicate of the
                // last sample.
                if (best != null && (best.Point | last.Point) > duplicateTolerance)
                {
                    track.Samples.Add(best);
                }
            }
        }
        /// <summary>
        /// Replaces the sample at sampleIndex with the nearest pre-existing point within tolerance.
        /// The point must pass two checks: its refined swept uv must reproduce it within
        /// max(1000·eps, 1% of tolerance), and that uv and its cylinder uv must lie in their faces.
        /// Every candidate that becomes the current best registers both uvs on its vertex, if it
        /// has one, so this call changes vertex state.
        /// </summary>
        private static void IxviToSnapSweptCylinderSegmentEndpointToExistingPoint(GeneralSweptCurve swept, Face sweptFace, Face cylinderFace, List<GeoPoint> points, int existingPointCount, IList<Vertex> originalVertices, List<IxviToSweptCylinderSample> segmentSamples, int sampleIndex, double tolerance)
        {
            if (swept == null || sweptFace == null || cylinderFace == null || points == null || segmentSamples == null || sampleIndex < 0 || sampleIndex >= segmentSamples.Count || existingPointCount <= 0 || tolerance <= 0.0)
            {
                return;
            }
            IxviToSweptCylinderSample sample = segmentSamples[sampleIndex];
            int bestPointIndex = -1;
            double bestPointDistance = tolerance;
            GeoPoint2D bestSweptUv = GeoPoint2D.Invalid;
            for (int i = 0; i < existingPointCount; ++i)
            {
                GeoPoint candidatePoint = points[i];
                double candidateDistance = candidatePoint | sample.Point;
                // The comparison is not strict, so on equal distance a later point replaces an
                // earlier one.
                if (candidateDistance > bestPointDistance)
                {
                    continue;
                }
                try
                {
                    Vertex vertex = originalVertices != null && i < originalVertices.Count ? originalVertices[i] : null;
                    // The sample's own uv seeds the projection, which keeps the refined uv on the
                    // same branch of the surface as the track.
                    GeoPoint2D sweptUv = IxviToRefineSurfacePositionNear(sweptFace, candidatePoint, new GeoPoint2D(sample.U, sample.V));
                    GeoPoint2D cylinderUv = cylinderFace.Surface.PositionOf(candidatePoint);
                    SurfaceHelper.AdjustPeriodic(sweptFace.Surface, sweptFace.Area.GetExtent(), ref sweptUv);
                    SurfaceHelper.AdjustPeriodic(cylinderFace.Surface, cylinderFace.Area.GetExtent(), ref cylinderUv);
                    double sweptPointError = sweptFace.Surface.PointAt(sweptUv) | candidatePoint;
                    if (!double.IsFinite(sweptPointError) || sweptPointError > Math.Max(1000.0 * Precision.eps, tolerance * 0.01))
                    {
                        continue;
                    }
                    double uvTolerance = Math.Max(Precision.eps, tolerance * 0.01);
                    if (!IxviToFaceContainsUv(sweptFace, sweptUv, uvTolerance) || !IxviToFaceContainsUv(cylinderFace, cylinderUv, uvTolerance))
                    {
                        continue;
                    }
                    bestPointIndex = i;
                    bestPointDistance = candidateDistance;
                    bestSweptUv = sweptUv;
                    if (vertex != null)
                    {
                        vertex.AddPositionOnFace(sweptFace, sweptUv);
                        vertex.AddPositionOnFace(cylinderFace, cylinderUv);
                    }
                }
                catch
                {
                }
            }
            if (bestPointIndex < 0)
            {
                return;
            }
            // The replacement sample carries the exact existing point and its refined uv, so
            // downstream curves end on that point.
            segmentSamples[sampleIndex] = new IxviToSweptCylinderSample(bestSweptUv.x, bestSweptUv.y, points[bestPointIndex]);
            if (IxviToTraceBRepOperationEnabled && bestPointDistance > Precision.eps)
            {
                IxviToTraceBRepOperation("  snapped swept/cylinder clipped endpoint to existing boundary point distance=" + bestPointDistance.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
            }
        }
        /// <summary>
        /// Projects point onto the face surface with Gauss-Newton steps started from seed, for at
        /// most 16 iterations. Each step solves the 2×2 normal equations built from the surface
        /// derivatives and is clamped to one eighth of the domain span, with a minimum span of 1. A
        /// backtracking search halves the step up to ten times and accepts only a trial that lowers
        /// the distance by more than eps. The method returns the closest uv found, or seed when the
        /// input is invalid or the first evaluation fails.
        /// </summary>
        private static GeoPoint2D IxviToRefineSurfacePositionNear(Face face, GeoPoint point, GeoPoint2D seed)
        {
            if (face == null || face.Surface == null || !seed.IsValid)
            {
                return seed;
            }
            BoundingRect domain = face.Area.GetExtent();
            GeoPoint2D position = seed;
            try
            {
                SurfaceHelper.AdjustPeriodic(face.Surface, domain, ref position);
            }
            catch
            {
            }
            GeoPoint2D best = position;
            double bestDistance;
            try
            {
                bestDistance = face.Surface.PointAt(best) | point;
            }
            catch
            {
                return seed;
            }
            double uSpan = Math.Abs(domain.Right - domain.Left);
            double vSpan = Math.Abs(domain.Top - domain.Bottom);
            for (int iteration = 0; iteration < 16; ++iteration)
            {
                GeoPoint surfacePoint;
                GeoVector du, dv;
                try
                {
                    face.Surface.DerivationAt(position, out surfacePoint, out du, out dv);
                }
                catch
                {
                    break;
                }
                GeoVector residual = surfacePoint - point;
                // a, b and c form the metric of the surface at position. The right-hand sides
                // project the residual onto each derivative.
                double a = du * du;
                double b = du * dv;
                double c = dv * dv;
                double rhsU = -(residual * du);
                double rhsV = -(residual * dv);
                // A near-zero determinant means du and dv are parallel or vanish, as at a
                // degenerate point. The step is undefined there, so the search stops.
                double determinant = a * c - b * b;
                if (Math.Abs(determinant) <= Precision.eps)
                {
                    break;
                }
                // Cramer's rule for [a b; b c]·(stepU, stepV) = (rhsU, rhsV).
                double stepU = (rhsU * c - b * rhsV) / determinant;
                double stepV = (a * rhsV - b * rhsU) / determinant;
                if (!double.IsFinite(stepU) || !double.IsFinite(stepV))
                {
                    break;
                }
                // Example: a u span of 0.4 still allows steps of 0.125, because the span is raised
                // to 1 first.
                double maxUStep = Math.Max(uSpan, 1.0) * 0.125;
                double maxVStep = Math.Max(vSpan, 1.0) * 0.125;
                if (Math.Abs(stepU) > maxUStep)
                {
                    stepU = Math.Sign(stepU) * maxUStep;
                }
                if (Math.Abs(stepV) > maxVStep)
                {
                    stepV = Math.Sign(stepV) * maxVStep;
                }
                // Steps this small mean the projection has converged.
                if (Math.Abs(stepU) <= 1e-13 && Math.Abs(stepV) <= 1e-13)
                {
                    break;
                }
                bool improved = false;
                double scale = 1.0;
                for (int line = 0; line < 10; ++line)
                {
                    GeoPoint2D trial = new GeoPoint2D(position.x + scale * stepU, position.y + scale * stepV);
                    try
                    {
                        SurfaceHelper.AdjustPeriodic(face.Surface, domain, ref trial);
                    }
                    catch
                    {
                    }
                    double trialDistance;
                    try
                    {
                        trialDistance = face.Surface.PointAt(trial) | point;
                    }
                    catch
                    {
                        break;
                    }
                    if (double.IsFinite(trialDistance) && trialDistance + Precision.eps < bestDistance)
                    {
                        best = trial;
                        bestDistance = trialDistance;
                        position = trial;
                        improved = true;
                        break;
                    }
                    scale *= 0.5;
                }
                // When no trial improves the distance, the search stops and keeps the best uv so
                // far.
                if (!improved)
                {
                    break;
                }
            }
            return best;
        }
        /// <summary>
        /// Walks each neighbouring pair of track samples in two halves, split by an interpolated
        /// middle sample. The middle sample can reveal a brief exit or entry that the two ends
        /// alone would miss. Each half is classified and passed on with the run list, which is
        /// passed by reference and carries any run in progress from one interval to the next.
        /// </summary>
        private static void IxviToAppendClippedSweptCylinderTrackSegments(GeneralSweptCurve swept, Face sweptFace, ICylinder cylinder, Face cylinderFace, IxviToSweptCylinderTrack track, List<GeoPoint> points, IList<Vertex> originalVertices, List<IxviToSweptCylinderSegment> segments, double precision, int originalPointCount)
        {
            if (track == null || track.Samples.Count < 2)
            {
                return;
            }
            List<IxviToSweptCylinderSample> currentSegment = null;
            for (int i = 0; i < track.Samples.Count - 1; ++i)
            {
                IxviToSweptCylinderSample first = track.Samples[i];
                IxviToSweptCylinderSample second = track.Samples[i + 1];
                bool firstInside = IxviToSweptCylinderSampleInside(sweptFace, cylinderFace, first, precision);
                bool secondInside = IxviToSweptCylinderSampleInside(sweptFace, cylinderFace, second, precision);
                IxviToSweptCylinderSample middle = IxviToInterpolateSweptCylinderSample(swept, sweptFace, cylinder, first, second, 0.5, precision);
                bool middleInside = IxviToSweptCylinderSampleInside(sweptFace, cylinderFace, middle, precision);
                IxviToAppendSweptCylinderClipInterval(swept, sweptFace, cylinder, cylinderFace, track, points, originalVertices, originalPointCount, first, firstInside, middle, middleInside, segments, precision, ref currentSegment);
                IxviToAppendSweptCylinderClipInterval(swept, sweptFace, cylinder, cylinderFace, track, points, originalVertices, originalPointCount, middle, middleInside, second, secondInside, segments, precision, ref currentSegment);
            }
            // A run still open after the last pair reaches the track's end while inside, so it is
            // emitted here.
            if (currentSegment != null)
            {
                IxviToAppendSweptCylinderTrackSegment(swept, sweptFace, cylinder, cylinderFace, track, points, originalVertices, originalPointCount, currentSegment, segments, precision);
            }
        }
    }
}
