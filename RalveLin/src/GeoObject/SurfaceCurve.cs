/*
 * A 3D curve defined by a 2D parameter curve (the pcurve) lying in a surface's (u, v) domain: each
 * 3D point comes from evaluating the pcurve at a parameter and mapping that 2D point through the
 * surface. Reverse, Trim and CopyGeometry replace the pcurve, and Modify and CopyGeometry replace
 * the surface; these mutators then reset the lazily computed length and snap center. Parameter
 * inversion (PositionOf) tries the end points first, then Newton-style refinement or inversion
 * through the surface, and finally falls back to coarse sampling with ternary refinement. Several
 * Try helpers recognize analytic cases, such as circles or ellipses on planes and iso-lines on
 * cylinders, and return the equivalent primitive curve.
 */
using RalveLin.Curve2D;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    [Serializable]
    class SurfaceCurve : GeneralCurve, ISerializable
    {
        /// <summary>
        /// NaN means "not computed": Length recomputes whenever this is not finite, and Modify,
        /// Reverse, Trim and CopyGeometry set it back to NaN.
        /// </summary>
        [NonSerialized] double cachedLength = double.NaN;
        /// <summary>
        /// Pcurve in the surface's parameter space; its x is used as u and its y as v, matching the
        /// FixedU/FixedV calls. The constructor and CopyGeometry store clones, so this instance
        /// owns its copy.
        /// </summary>
        private ICurve2D curve2D;
        private ISurface surface;
        /// <summary>
        /// Paired with cachedSnapCenter: when true, GetSnapCenter returns the stored point without
        /// evaluating anything; every mutator clears it.
        /// </summary>
        [NonSerialized] bool hasCachedSnapCenter;
        [NonSerialized] GeoPoint cachedSnapCenter;
        /// <summary>
        /// Per-thread reentrance counter for TryPositionOfOnPCurve, so that surface.PositionOf
        /// calling back into this curve's inversion on the same thread cannot recurse. Because it
        /// is ThreadStatic, other threads are not blocked.
        /// </summary>
        [ThreadStatic] private static int surfacePositionOfDepth;
        /// <summary>
        /// Both arguments are cloned, so later changes to the caller's objects do not alter this
        /// curve; a null argument is stored as null.
        /// </summary>
        public SurfaceCurve(ISurface surface, ICurve2D curve2D)
        {
            this.surface = surface != null ? surface.Clone() : null;
            this.curve2D = curve2D != null ? curve2D.Clone() : null;
        }

        /// <summary>
        /// The constructor clones the fields again, so the copy shares neither surface nor pcurve
        /// with this instance; cached length and snap center start empty.
        /// </summary>
        public override IGeoObject Clone()
        {
            return new SurfaceCurve(surface, curve2D);
        }

        /// <summary>
        /// Only a RollingBallFilletSurface is swapped for its WithOffsetContinuation result. Any
        /// other surface is kept, and the new curve clones it.
        /// </summary>
        internal SurfaceCurve WithRollingOffsetContinuation()
        {
            ISurface surface = this.surface is RollingBallFilletSurface rollingBall ? rollingBall.WithOffsetContinuation() : this.surface;
            return new SurfaceCurve(surface, curve2D);
        }

        /// <summary>
        /// Succeeds in two cases: a circle or ellipse pcurve on a plane, mapped directly to 3D; or
        /// a line of constant v on a cylinder, which becomes a FixedV curve. Any exception makes it
        /// return false with a null ellipse.
        /// </summary>
        internal bool TryGetCenterLineEllipse(out Ellipse ellipse)
        {
            ellipse = null;
            try
            {
                if (surface is PlaneSurface plane &&
                    (curve2D is Circle2D || curve2D is Ellipse2D))
                {
                    ellipse = plane.Make3dCurve(curve2D.Clone()) as Ellipse;
                }
                else if (surface is CylindricalSurface cylinder &&
                         curve2D is Line2D line)
                {
                    GeoPoint2D start = line.StartPoint;
                    GeoPoint2D end = line.EndPoint;
                    // The v difference is scaled by the axis length to approximate a 3D offset
                    // along the axis, and it must be at most 1e-12; the u span must be non-zero so
                    // the curve has extent. For example, start (0, 2) and end (1, 2) pass and give
                    // FixedV(2, 0, 1).
                    if (Math.Abs(start.y - end.y) * cylinder.Axis.Length <= 1e-12 &&
                        Math.Abs(start.x - end.x) > 1e-12)
                    {
                        ellipse = cylinder.FixedV(start.y, start.x, end.x) as Ellipse;
                    }
                }
                // A degenerate (singular) ellipse counts as failure even though a curve was
                // produced.
                return ellipse != null && !ellipse.IsSingular;
            }
            catch
            {
                ellipse = null;
                return false;
            }
        }

        /// <summary>
        /// Only a Line2D pcurve qualifies: on a plane it maps directly; on a cylinder it must have
        /// constant u, with the u difference times the larger radius at most 1e-12, and then it
        /// becomes a FixedU line. The result must be longer than Precision.eps.
        /// </summary>
        internal bool TryGetCenterLineLine(out Line line)
        {
            line = null;
            try
            {
                if (!(curve2D is Line2D source))
                {
                    return false;
                }
                if (surface is PlaneSurface plane)
                {
                    line = plane.Make3dCurve(source.Clone()) as Line;
                }
                else if (surface is CylindricalSurface cylinder)
                {
                    GeoPoint2D start = source.StartPoint;
                    GeoPoint2D end = source.EndPoint;
                    if (Math.Abs(start.x - end.x) * Math.Max(
                            cylinder.RadiusX, cylinder.RadiusY) <= 1e-12)
                    {
                        line = cylinder.FixedU(start.x, start.y, end.y) as Line;
                    }
                }
                return line != null && line.Length > Precision.eps;
            }
            catch
            {
                line = null;
                return false;
            }
        }

        /// <summary>
        /// A tolerance-based version of the cylinder iso-line test. The 3D precision is converted
        /// to parameter tolerances: u tolerance = precision / larger radius, and v tolerance =
        /// precision / axis length. For example, precision 0.01 with radius 5 and axis length 10
        /// gives 0.002 and 0.001.
        /// </summary>
        internal bool TryGetCylindricalIsoCurve(
            double precision,
            out ICurve primitive)
        {
            primitive = null;
            if (!(surface is CylindricalSurface cylinder) ||
                !double.IsFinite(precision) || precision <= 0d)
            {
                return false;
            }
            GeoPoint2D[] poles;
            if (curve2D is BSpline2D spline)
            {
                // Checking the poles bounds the whole spline only when every weight is finite and
                // positive, because the curve then stays within the convex hull of its poles. Any
                // zero, negative or non-finite weight rejects the spline.
                if (spline.Weights != null &&
                    Array.Exists(spline.Weights, weight =>
                        !double.IsFinite(weight) || weight <= 0d))
                {
                    return false;
                }
                poles = spline.Poles;
            }
            else if (curve2D is Line2D)
            {
                // For a line, its two end points act as the poles, so the same pole test below
                // applies.
                poles = new GeoPoint2D[] { curve2D.StartPoint, curve2D.EndPoint };
            }
            else
            {
                return false;
            }
            if (poles == null || poles.Length < 2 ||
                !Array.TrueForAll(poles, pole =>
                    double.IsFinite(pole.x) && double.IsFinite(pole.y)))
            {
                return false;
            }

            GeoPoint2D start = curve2D.StartPoint;
            GeoPoint2D end = curve2D.EndPoint;
            double uTolerance = precision / Math.Max(cylinder.RadiusX, cylinder.RadiusY);
            double vTolerance = precision / cylinder.Axis.Length;
            // Constant u is tested first, so a very short curve that fits both tolerances yields
            // the FixedU result. The iso-curve is built from the pcurve's end points, not from the
            // poles.
            if (Array.TrueForAll(poles, pole =>
                    Math.Abs(pole.x - start.x) <= uTolerance))
            {
                primitive = cylinder.FixedU(start.x, start.y, end.y);
            }
            else if (Array.TrueForAll(poles, pole =>
                    Math.Abs(pole.y - start.y) <= vTolerance))
            {
                primitive = cylinder.FixedV(start.y, start.x, end.x);
            }
            return primitive != null && !primitive.IsSingular;
        }

        /// <summary>
        /// Only another SurfaceCurve is copied from; any other object type leaves this instance
        /// unchanged. The source's null fields stay null.
        /// </summary>
        public override void CopyGeometry(IGeoObject ToCopyFrom)
        {
            if (ToCopyFrom is SurfaceCurve sc)
            {
                curve2D = sc.curve2D?.Clone();
                surface = sc.surface?.Clone();
                cachedLength = double.NaN;
                hasCachedSnapCenter = false;
                InvalidateSecondaryData();
            }
        }

        /// <summary>
        /// The object center uses GetSnapCenter; the object snap points are only the start and end
        /// points.
        /// </summary>
        public override void FindSnapPoint(SnapPointFinder spf)
        {
            if (!spf.Accept(this))
            {
                return;
            }
            if (spf.SnapToObjectCenter)
            {
                spf.Check(GetSnapCenter(), this,
                    SnapPointFinder.DidSnapModes.DidSnapToObjectCenter);
            }
            if (spf.SnapToObjectSnapPoint)
            {
                spf.Check(StartPoint, this,
                    SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint);
                spf.Check(EndPoint, this,
                    SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint);
            }
        }

        /// <summary>
        /// The default center is the curve point at parameter 0.5. If the curve was projected from
        /// an ellipse, that ellipse's center replaces it. The result is cached until a mutator
        /// clears the flag.
        /// </summary>
        private GeoPoint GetSnapCenter()
        {
            if (hasCachedSnapCenter)
            {
                return cachedSnapCenter;
            }
            cachedSnapCenter = PointAt(0.5);
            if (TryGetProjectedSourceCurve(out ICurve sourceCurve) &&
                sourceCurve is Ellipse ellipse)
            {
                cachedSnapCenter = ellipse.Center;
            }
            hasCachedSnapCenter = true;
            return cachedSnapCenter;
        }

        /// <summary>
        /// Applies the chain rule, d/dt S(c(t)) = c'.x * Su + c'.y * Sv, using the pcurve tangent
        /// and the surface's partial derivatives at the pcurve point. Only planes, cylinders, tori
        /// and spheres combined with line, B-spline or ellipse pcurves qualify. The method fails if
        /// any component of the result is NaN or infinite.
        /// </summary>
        internal bool TryAnalyticVolumeDirection(double pos, out GeoVector direction)
        {
            direction = GeoVector.NullVector;
            if ((!(surface is PlaneSurface) && !(surface is CylindricalSurface) &&
                    !(surface is ToroidalSurface) && !(surface is SphericalSurface)) ||
                (!(curve2D is Line2D) && !(curve2D is BSpline2D) && !(curve2D is Ellipse2D)))
            {
                return false;
            }
            GeoPoint2D p = curve2D.PointAt(pos);
            GeoVector2D tangent = curve2D.DirectionAt(pos);
            surface.DerivationAt(p, out GeoPoint _, out GeoVector uDirection, out GeoVector vDirection);
            direction = tangent.x * uDirection + tangent.y * vDirection;
            return double.IsFinite(direction.x) && double.IsFinite(direction.y) && double.IsFinite(direction.z);
        }

        /// <summary>
        /// Maps the spline's knots onto [0, 1] via (knot - StartParam) / range. The SortedSet drops
        /// repeated knots and keeps them ordered, and 0 and 1 are always present. For example,
        /// knots 2, 2, 3, 4, 4 with parameter range 2..4 give 0, 0.5, 1. The method returns null
        /// for a non-spline pcurve, an unsupported surface, or an empty or non-finite range.
        /// </summary>
        internal double[] AnalyticVolumeKnots()
        {
            if (!(curve2D is BSpline2D spline) || !TryAnalyticVolumeDirection(0.5, out GeoVector _))
            {
                return null;
            }
            double range = spline.EndParam - spline.StartParam;
            if (!(range > 0d) || !double.IsFinite(range))
            {
                return null;
            }
            var normalizedKnots = new SortedSet<double> { 0d, 1d };
            foreach (double original in spline.Knots)
            {
                double normalized = (original - spline.StartParam) / range;
                if (normalized > 0d && normalized < 1d)
                {
                    normalizedKnots.Add(normalized);
                }
            }
            double[] result = new double[normalizedKnots.Count];
            normalizedKnots.CopyTo(result);
            return result;
        }

        /// <summary>
        /// True at depth 8 or more, or whenever the analytic direction at mid-parameter is
        /// unavailable.
        /// </summary>
        internal bool VolumePCurveRequiresIteration(int depth) => depth >= 8 || !TryAnalyticVolumeDirection(0.5, out GeoVector _);

        /// <summary>
        /// Estimates the 3D derivative numerically, with the analytic chain rule used only as a
        /// last fallback when both estimates produce non-finite values.
        /// </summary>
        public override GeoVector DirectionAt(double pos)
        {
            if ((pos >= 0 && pos < 1e-05) || (pos <= 1 && pos > 0.99999))
            {
                // Near an end, a one-sided second-order difference (-3P(t) + 4P(t+h) - P(t+2h)) /
                // 2h is used. At pos 0, h = 1e-5 samples 0, 1e-5 and 2e-5. At pos 1, h = -1e-5
                // samples 1, 0.99999 and 0.99998, and dividing by the negative 2h keeps the sign
                // correct.
                double h = pos < 1e-05 ? 1e-05 : -1e-05;
                GeoPoint center = PointAt(pos);
                GeoVector offset = (4.0 * (PointAt(pos + h) - center) - (PointAt(pos + 2.0 * h) - center)) / (2.0 * h);
                if (double.IsFinite(offset.x) && double.IsFinite(offset.y) && double.IsFinite(offset.z))
                {
                    return offset;
                }
            }
            // Central chord over pos ± 1e-5, clipped to [0, 1]. At pos 0.5 this spans
            // 0.49999..0.50001, and the difference is divided by 2e-5.
            double start = Math.Max(0.0, pos - 1e-05);
            double end = Math.Min(1.0, pos + 1e-05);
            if (end > start)
            {
                GeoVector chord = (PointAt(end) - PointAt(start)) / (end - start);
                if (double.IsFinite(chord.x) && double.IsFinite(chord.y) && double.IsFinite(chord.z))
                {
                    return chord;
                }
            }
            GeoPoint2D p = curve2D.PointAt(pos);
            GeoVector2D tangent = curve2D.DirectionAt(pos);
            surface.DerivationAt(p, out GeoPoint _, out GeoVector uDirection, out GeoVector vDirection);
            return tangent.x * uDirection + tangent.y * vDirection;
        }

        /// <summary>
        /// Only the surface is transformed; the pcurve is kept as it is.
        /// </summary>
        public override void Modify(ModOp m)
        {
            surface = surface.GetModified(m);
            cachedLength = double.NaN;
            hasCachedSnapCenter = false;
            InvalidateSecondaryData();
        }

        /// <summary>
        /// The parameter goes straight to the pcurve, so this curve shares the pcurve's
        /// parameterization.
        /// </summary>
        public override GeoPoint PointAt(double pos)
        {
            return surface.PointAt(curve2D.PointAt(pos));
        }

        public override double Length
        {
            get
            {
                if (double.IsFinite(cachedLength))
                {
                    return cachedLength;
                }
                // Splits [0, 1] into 16 equal intervals, measures each one adaptively and sums the
                // results. Each end point is evaluated once and reused as the start of the next
                // interval.
                int intervals = 16;
                double total = 0.0;
                GeoPoint previous = PointAt(0.0);
                for (int interval = 0; interval < intervals; interval++)
                {
                    double start = interval / (double)intervals;
                    double end = (interval + 1) / (double)intervals;
                    GeoPoint current = PointAt(end);
                    total += IxviToAdaptiveLength(start, previous, end, current, 0);
                    previous = current;
                }
                cachedLength = total;
                return cachedLength;
            }
        }

        /// <summary>
        /// Compares the chord with a four-segment polyline through the quarter points. If the
        /// excess is within max(0.1 eps, 1e-9 of the polyline length), or depth 14 is reached, the
        /// polyline length is accepted; otherwise the interval is halved and both halves are
        /// measured. A straight piece returns at depth 0 because polyline and chord match.
        /// </summary>
        private double IxviToAdaptiveLength(
            double start,
            GeoPoint startPoint,
            double end,
            GeoPoint endPoint,
            int depth)
        {
            double parameterRange = end - start;
            double quarter = start + parameterRange * 0.25;
            double middle = (start + end) * 0.5;
            double threeQuarter = start + parameterRange * 0.75;
            GeoPoint quarterPoint = PointAt(quarter);
            GeoPoint middlePoint = PointAt(middle);
            GeoPoint threeQuarterPoint = PointAt(threeQuarter);

            double chordLength = startPoint | endPoint;
            double polylineLength = (startPoint | quarterPoint)
                + (quarterPoint | middlePoint)
                + (middlePoint | threeQuarterPoint)
                + (threeQuarterPoint | endPoint);
            double threshold = Math.Max(Precision.eps * 0.1, polylineLength * 1.0e-9);

            if (depth >= 14 || polylineLength - chordLength <= threshold)
            {
                return polylineLength;
            }
            return IxviToAdaptiveLength(start, startPoint, middle, middlePoint, depth + 1)
                + IxviToAdaptiveLength(middle, middlePoint, end, endPoint, depth + 1);
        }

        /// <summary>
        /// Re-expresses this pcurve in the parameter space of another surface. A constant-u line on
        /// a rolling-ball fillet meeting a non-fillet target uses the fillet's contact curve.
        /// Otherwise both surfaces must describe the same geometry over the given bounds (within
        /// 100 eps), which yields a 2D map applied to a clone of the pcurve. Exceptions give false.
        /// </summary>
        internal bool TryGetPCurveOnSurface(
            ISurface targetSurface, BoundingRect targetBounds, out ICurve2D result)
        {
            result = null;
            if (surface == null || curve2D == null || targetSurface == null)
            {
                return false;
            }
            try
            {
                if (surface is RollingBallFilletSurface &&
                    !(targetSurface is RollingBallFilletSurface) &&
                    curve2D is Line2D contactLine &&
                    contactLine.StartPoint.x == contactLine.EndPoint.x &&
                    ((RollingBallFilletSurface)surface).TryGetContactCurve(
                        contactLine.StartPoint.x,
                        contactLine.StartPoint.y,
                        contactLine.EndPoint.y,
                        targetSurface,
                        out result))
                {
                    return true;
                }

                BoundingRect ownBounds = curve2D.GetExtent();
                if (!surface.SameGeometry(ownBounds, targetSurface, targetBounds,
                    Precision.eps * 100, out ModOp2D map))
                {
                    return false;
                }
                ICurve2D modified = curve2D.Clone();
                if (modified == null)
                {
                    return false;
                }
                result = Border.GetIndependentlyModifiedCurve(modified, map);
                return result != null;
            }
            catch
            {
                result = null;
                return false;
            }
        }

        /// <summary>
        /// Follows up to 8 levels of projected pcurves whose 3D source is itself a SurfaceCurve. It
        /// returns the first source that is not a SurfaceCurve. If the depth runs out or a nested
        /// level is not projected, it returns the last SurfaceCurve source found. It returns false
        /// only if the first level is not projected.
        /// </summary>
        internal bool TryGetProjectedSourceCurve(out ICurve sourceCurve)
        {
            sourceCurve = null;
            try
            {
                SurfaceCurve current = this;
                ICurve projectedSource = null;
                for (int depth = 0; depth < 8; ++depth)
                {
                    ICurve candidate = null;
                    if (current.curve2D is ProjectedCurve projected && projected.Curve3D != null)
                    {
                        candidate = projected.Curve3D.Clone();
                    }
                    else if (current.curve2D is InterpolatedDualSurfaceCurve.ProjectedCurve dual &&
                        dual.Curve3D != null)
                    {
                        candidate = dual.Curve3D.Clone() as ICurve;
                    }
                    if (candidate == null)
                    {
                        break;
                    }
                    projectedSource = candidate;
                    if (candidate is SurfaceCurve nested)
                    {
                        current = nested;
                        continue;
                    }
                    sourceCurve = candidate;
                    return true;
                }
                sourceCurve = projectedSource;
                return sourceCurve != null;
            }
            catch
            {
                sourceCurve = null;
                return false;
            }
        }

        /// <summary>
        /// Without a preferred position, sampling starts from 0.5 when the exact inversion fails.
        /// </summary>
        public override double PositionOf(GeoPoint p)
        {
            if (TryPositionOfOnPCurve(p, out double pcurveParameter))
            {
                return pcurveParameter;
            }
            return ApproximatePositionBySampling(p, 0.5);
        }

        public override double PositionOf(GeoPoint p, double prefer)
        {
            // Local Newton refinement from the caller's preferred position is tried first, with
            // the tight tolerance of 0.01 eps.
            if (TryPositionOfNear(p, prefer, Precision.eps * 0.01, out double nearPosition))
            {
                return nearPosition;
            }

            if (TryPositionOfOnPCurve(p, out double position))
            {
                return position;
            }
            return ApproximatePositionBySampling(
                p, IsFiniteParameter(prefer) ? prefer : 0.5);
        }

        /// <summary>
        /// Newton projection onto the curve: each step adds gap·T / (T·T), clamped to [0, 1], for
        /// at most 12 iterations. The loop stops early on a hit within 0.01 eps, a degenerate
        /// tangent, a step that no longer moves, or a step that does not reduce the distance.
        /// Success is then judged against the caller's tolerance.
        /// </summary>
        internal bool TryPositionOfNear(
            GeoPoint p, double prefer, double tolerance, out double near)
        {
            near = double.NaN;
            if (!IsFiniteParameter(prefer))
            {
                return false;
            }
            near = Clamp01(prefer);
            for (int iteration = 0; iteration < 12; iteration++)
            {
                GeoPoint current = PointAt(near);
                GeoVector gap = p - current;
                if (gap.Length <= Precision.eps * 0.01)
                {
                    return true;
                }

                GeoVector tangent = DirectionAt(near);
                double denominator = tangent * tangent;
                if (!(denominator > 0) || !double.IsFinite(denominator))
                {
                    break;
                }
                double next = Clamp01(near + gap * tangent / denominator);
                if (next == near || (PointAt(next) | p) >= gap.Length)
                {
                    break;
                }
                near = next;
            }
            return (PointAt(near) | p) <= tolerance;
        }

        /// <summary>
        /// The plane is ignored; the result is the same as the plain 3D PositionOf.
        /// </summary>
        public override double PositionOf(GeoPoint p, Plane pl)
        {
            return PositionOf(p);
        }

        /// <summary>
        /// The end points must match in either orientation within max(|precision|, 10 eps).
        /// Identical JSON for both surface and pcurve is accepted at once. Otherwise 17 samples (0,
        /// 1/16, …, 1) on each curve must lie within the limit of the other curve. Point-to-curve
        /// distances make this test independent of direction.
        /// </summary>
        public override bool SameGeometry(ICurve other, double precision)
        {
            if (other == null)
            {
                return false;
            }

            double limit = Math.Max(Math.Abs(precision), Precision.eps * 10.0);
            bool sameDirection =
                (StartPoint | other.StartPoint) <= limit &&
                (EndPoint | other.EndPoint) <= limit;
            bool oppositeDirection =
                (StartPoint | other.EndPoint) <= limit &&
                (EndPoint | other.StartPoint) <= limit;
            if (!sameDirection && !oppositeDirection)
            {
                return false;
            }

            SurfaceCurve candidate = other as SurfaceCurve;
            if (candidate != null &&
                JsonSerialize.ToString(surface) == JsonSerialize.ToString(candidate.surface) &&
                JsonSerialize.ToString(curve2D) == JsonSerialize.ToString(candidate.curve2D))
            {
                return true;
            }

            try
            {
                for (int sample = 0; sample <= 16; sample++)
                {
                    double pos = sample / 16.0;
                    if (other.DistanceTo(PointAt(pos)) > limit ||
                        DistanceTo(other.PointAt(pos)) > limit)
                    {
                        return false;
                    }
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        public override void Reverse()
        {
            // Only the pcurve is reversed; the surface is untouched, so the 3D curve runs the
            // other way.
            curve2D = curve2D.CloneReverse(true);
            cachedLength = double.NaN;
            hasCachedSnapCenter = false;
            InvalidateSecondaryData();
        }

        /// <summary>
        /// One SurfaceCurve is built per pcurve part, each with its own clone of the surface.
        /// </summary>
        public override ICurve[] Split(double Position)
        {
            ICurve2D[] curveParts = curve2D.Split(Position);
            ICurve[] result = new ICurve[curveParts.Length];

            for (int i = 0; i < curveParts.Length; i++)
            {
                result[i] = new SurfaceCurve(surface, curveParts[i]);
            }
            return result;
        }

        /// <summary>
        /// If EndPos &lt; StartPos, the swapped interval is trimmed and then reversed, so the
        /// result runs from StartPos toward EndPos. If the trim returns null, the pcurve is left
        /// unchanged, and optional diagnostics go to standard error when an environment variable is
        /// "1". Caches are reset in every case.
        /// </summary>
        public override void Trim(double StartPos, double EndPos)
        {
            ICurve2D trimmed;
            if (curve2D != null && EndPos < StartPos)
            {
                trimmed = curve2D.Trim(EndPos, StartPos);
                if (trimmed != null)
                {
                    trimmed.Reverse();
                }
            }
            else
            {
                trimmed = curve2D?.Trim(StartPos, EndPos);
            }

            if (trimmed != null)
            {
                curve2D = trimmed;
            }
            else if (Environment.GetEnvironmentVariable("IXVITO_TRACE_SURFACE_CURVE_TRIM") == "1")
            {
                Console.Error.WriteLine("[SurfaceCurve.Trim] rejected interval=" +
                    StartPos.ToString("G17") + ".." + EndPos.ToString("G17") +
                    " pcurve=" + (curve2D == null ? "null" : curve2D.GetType().Name));
                if (Environment.GetEnvironmentVariable("IXVITO_TRACE_SURFACE_CURVE_TRIM_STACK") == "1")
                {
                    Console.Error.WriteLine(Environment.StackTrace);
                }
            }
            cachedLength = double.NaN;
            hasCachedSnapCenter = false;
            InvalidateSecondaryData();
        }

        /// <summary>
        /// The bounding cube of points sampled at the base points and between them.
        /// </summary>
        public override BoundingCube GetBoundingCube()
        {
            // Without inflection points, the base points are 0, 0.25, 0.5, 0.75 and 1, and adding
            // the midpoints between them gives 9 sampled points in steps of 0.125.
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            double[] basePoints = GetBasePoints();
            for (int i = 0; i < basePoints.Length; i++)
            {
                res.MinMax(PointAt(basePoints[i]));
                if (i > 0) res.MinMax(PointAt((basePoints[i - 1] + basePoints[i]) / 2.0));
            }
            return res;
        }
        protected override double[] GetBasePoints()
        {
            // The pcurve's inflection points are merged with the quarter positions and sorted, so
            // sampling also covers the places where the bending changes.
            List<double> pos = new List<double>(curve2D.GetInflectionPoints())
            {
                0.0,
                0.25,
                0.5,
                0.75,
                1.0
            };
            pos.Sort();
            return pos.ToArray();
        }

        /// <summary>
        /// Attempts, in order: end points within 0.01 eps; Newton refinement for axis-aligned lines
        /// on rolling-ball fillets; Newton refinement for B-spline pcurves; and inversion through
        /// surface.PositionOf followed by pcurve.PositionOf. Each stage returns as soon as it
        /// succeeds.
        /// </summary>
        private bool TryPositionOfOnPCurve(GeoPoint point, out double parameter)
        {
            parameter = double.NaN;
            if (surface == null || curve2D == null)
            {
                return false;
            }

            double tolerance = Precision.eps * 0.01;
            if ((PointAt(0.0) | point) <= tolerance)
            {
                parameter = 0.0;
                return true;
            }
            if ((PointAt(1.0) | point) <= tolerance)
            {
                parameter = 1.0;
                return true;
            }

            if (surface is RollingBallFilletSurface &&
                curve2D is Line2D rollingPCurve &&
                (rollingPCurve.StartPoint.x == rollingPCurve.EndPoint.x ||
                    rollingPCurve.StartPoint.y == rollingPCurve.EndPoint.y))
            {
                // For the rolling-ball case, any finite result counts as success; no distance
                // check is applied after the Newton steps.
                parameter = ApproximatePositionBySampling(point, 0.5);
                for (int iteration = 0;
                    iteration < 8 && IsFiniteParameter(parameter);
                    ++iteration)
                {
                    GeoPoint current = PointAt(parameter);
                    GeoVector tangent = DirectionAt(parameter);
                    double denominator = tangent * tangent;
                    if (!(denominator > 0) || !double.IsFinite(denominator))
                    {
                        break;
                    }

                    GeoVector residual = point - current;
                    double next = Clamp01(parameter + residual * tangent / denominator);
                    if (next == parameter || (PointAt(next) | point) >= (current | point))
                    {
                        break;
                    }
                    parameter = next;
                }
                return IsFiniteParameter(parameter);
            }

            if (curve2D is BSpline2D)
            {
                double local = ApproximatePositionBySampling(point, 0.5);
                for (int iteration = 0;
                    iteration < 8 && IsFiniteParameter(local);
                    ++iteration)
                {
                    GeoPoint current = PointAt(local);
                    GeoVector tangent = DirectionAt(local);
                    double denominator = tangent * tangent;
                    if (!(denominator > 0) || !double.IsFinite(denominator))
                    {
                        break;
                    }
                    double next = Clamp01(local + (point - current) * tangent / denominator);
                    if (next == local || (PointAt(next) | point) >= (current | point))
                    {
                        break;
                    }
                    local = next;
                }
                // The B-spline result is accepted only within 0.01 eps; otherwise the surface
                // inversion below is tried.
                if (IsFiniteParameter(local) && (PointAt(local) | point) <= Precision.eps * 0.01)
                {
                    parameter = local;
                    return true;
                }
            }

            // A nested call on the same thread returns false at once instead of recursing. The
            // finally block below restores the counter even when an exception is thrown.
            if (surfacePositionOfDepth != 0)
            {
                return false;
            }

            surfacePositionOfDepth++;
            try
            {
                GeoPoint2D surfacePoint = surface.PositionOf(point);
                // The pcurve's extent is passed so the surface parameter can be adjusted for
                // periodic surfaces before it is inverted on the pcurve.
                SurfaceHelper.AdjustPeriodic(surface, curve2D.GetExtent(), ref surfacePoint);
                double candidate = curve2D.PositionOf(surfacePoint);
                if (!IsFiniteParameter(candidate))
                {
                    return false;
                }
                // The inverted parameter must map back to within Precision.eps of the input point;
                // otherwise the method reports failure.
                if ((PointAt(candidate) | point) > Precision.eps)
                {
                    return false;
                }
                parameter = candidate;
                return true;
            }
            catch
            {
                parameter = double.NaN;
                return false;
            }
            finally
            {
                surfacePositionOfDepth--;
            }
        }

        /// <summary>
        /// Returns the parameter of the closest point found, starting from the preferred one. The
        /// preferred parameter is kept only if no sample is strictly closer. Forty-eight ternary
        /// steps, each keeping two thirds of the bracket, shrink the initial width of 2/32 to about
        /// 2e-10.
        /// </summary>
        private double ApproximatePositionBySampling(GeoPoint point, double preferred)
        {
            double bestParameter = Clamp01(preferred);
            double bestDistance = DistanceAt(point, bestParameter);

            // First sample the complete PCurve exactly once at coarse resolution.
            const int coarseIntervals = 32;
            for (int interval = 0; interval <= coarseIntervals; interval++)
            {
                double parameter = interval / (double)coarseIntervals;
                double distance = DistanceAt(point, parameter);
                if (distance < bestDistance)
                {
                    bestDistance = distance;
                    bestParameter = parameter;
                }
            }

            // Then perform a bounded ternary refinement around the best sample.
            double left = Math.Max(0.0, bestParameter - 1.0 / coarseIntervals);
            double right = Math.Min(1.0, bestParameter + 1.0 / coarseIntervals);
            const int ternaryIterations = 48;
            for (int iteration = 0; iteration < ternaryIterations; iteration++)
            {
                double first = left + (right - left) / 3.0;
                double second = right - (right - left) / 3.0;
                double firstDistance = DistanceAt(point, first);
                double secondDistance = DistanceAt(point, second);
                if (firstDistance <= secondDistance)
                {
                    right = second;
                    // Probes are tracked separately as the best result, so a probe that narrows
                    // the bracket but is farther away never replaces a closer earlier sample.
                    if (firstDistance < bestDistance)
                    {
                        bestDistance = firstDistance;
                        bestParameter = first;
                    }
                }
                else
                {
                    left = first;
                    if (secondDistance < bestDistance)
                    {
                        bestDistance = secondDistance;
                        bestParameter = second;
                    }
                }
            }
            return Clamp01(bestParameter);
        }

        /// <summary>
        /// Returns positive infinity if evaluation throws, so such a parameter can never become the
        /// best candidate.
        /// </summary>
        private double DistanceAt(GeoPoint point, double parameter)
        {
            try
            {
                GeoPoint p = PointAt(Clamp01(parameter));
                return p | point;
            }
            catch
            {
                return double.PositiveInfinity;
            }
        }

        /// <summary>
        /// Also rejects double.MinValue and double.MaxValue, not only NaN and infinities.
        /// </summary>
        private static bool IsFiniteParameter(double parameter)
        {
            return !double.IsNaN(parameter) &&
                !double.IsInfinity(parameter) &&
                parameter != double.MinValue &&
                parameter != double.MaxValue;
        }

        /// <summary>
        /// NaN fails both comparisons and is returned unchanged, which is why callers check
        /// IsFiniteParameter as well.
        /// </summary>
        private static double Clamp01(double parameter)
        {
            if (parameter <= 0.0)
            {
                return 0.0;
            }
            if (parameter >= 1.0)
            {
                return 1.0;
            }
            return parameter;
        }

        #region serialization
        /// <summary>
        /// Reads the same keys that GetObjectData writes. The field initializers still run here, so
        /// the cached length and snap center start empty.
        /// </summary>
        protected SurfaceCurve(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            curve2D = info.GetValue("Curve2D", typeof(ICurve2D)) as ICurve2D;
            surface = info.GetValue("Surface", typeof(ISurface)) as ISurface;
        }

        /// <summary>
        /// The key names must match the serialization constructor, or a round trip loses the pcurve
        /// or the surface.
        /// </summary>
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Curve2D", curve2D);
            info.AddValue("Surface", surface);
        }
        #endregion
    }
}
