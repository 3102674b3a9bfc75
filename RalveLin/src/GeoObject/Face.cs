/*
 * Part of the Face class: the fields that hold a face's surface, bounding edges, holes, cached
 * triangulation and display settings, plus static helpers that build or check parameter-space (uv)
 * data from STEP-style edge loops. One helper tests whether an open 3D curve runs along one of the
 * four natural boundary iso-curves of a NurbsSurface and, if so, returns a straight uv line.
 * Another rebuilds a pcurve as a BSpline2D by following the 3D curve point by point with a Newton
 * projection when the given pcurve drifts from it. A shared gap measure scores each candidate. Two
 * further checks recognise a complete torus loop, which is split into four quadrant faces, and a
 * sphere loop that fits one regular chart away from the poles.
 */
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Implements a face according to a surface (infinite), the outline (defined by edges) and optional holes.
    /// The orientation of the face is defined by the orientation of the enclosing surface (i.e. the order of the up and vn vectors).
    /// The orientation of the outline and the holes is defined trough the orientation of the edges.
    /// </summary>
    [Serializable()]
    [DebuggerDisplay("Face, hc = {hashCode.ToString()}")]
    public partial class Face : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IDeserializationCallback, IJsonSerialize, IJsonSerializeDone, IExportStep
    {
        private ISurface surface;
        private Edge[] outline;
        private Edge[][] holes;
        private bool orientedOutward;
        /// <summary>
        /// Shared by all faces. The constructor increments it atomically, so each new instance
        /// takes the next value even when faces are built on several threads; values repeat only
        /// after the int wraps.
        /// </summary>
        internal static int hashCodeCounter;
        private int hashCode;
        internal Face isPartialFaceOf;
        private BoundingCube extent;
        [NonSerialized]
        private BoundingCube? modelOctTreeExtentHint;
        private Vertex[] vertices;
        private string name;
        /// <summary>
        /// When set, Construct returns whatever this delegate builds instead of a plain Face.
        /// </summary>
        public static ConstructionDelegate Constructor;
        /// <summary>
        /// Invoked at the end of the protected constructor with the new face, before any derived
        /// constructor body has run.
        /// </summary>
        public static ConstructedDelegate Constructed;
        internal SimpleShape area;
        /// <summary>
        /// Created in the constructor; both lock objects exist before any code can take a lock on
        /// them.
        /// </summary>
        private object lockTriangulationRecalc;
        private object lockTriangulationData;
        private GeoPoint[] trianglePoint;
        private GeoPoint2D[] triangleUVPoint;
        private int[] triangleIndex;
        private int[] triangleDisplayIndex;
        private GeoVector[] triangleNormal;
        private double trianglePrecision;
        private BoundingCube triangleExtent;
        public static PaintTo3DDelegate OnPaintTo3D;
        internal static ColorDef EdgeColor;
        internal static LineWidth EdgeLineWidth;
        internal static LinePattern EdgeLinePattern;
        internal static Style EdgeStyle;
        private ColorDef colorDef;
        private int transparency;

        /// <summary>
        /// Returns true with a uv Line2D only when the surface is a NurbsSurface, the curve is
        /// open, the natural bounds are finite with umin &lt; umax and vmin &lt; vmax, and both
        /// curve endpoints project to valid uv points. The curve must also lie on one of the four
        /// boundary iso-curves within tol at every one of 17 samples. If several boundaries match,
        /// the one with the smallest maximum sample error wins, and on a tie the earlier index is
        /// kept. Setting an environment variable to "1" writes trace lines to standard error.
        /// </summary>
        private static bool TryGetStepNaturalBoundaryPCurve(ISurface surface, ICurve curve,
            double stepPrecision, out ICurve2D pcurve)
        {
            pcurve = null;
            if (!(surface is NurbsSurface) || curve == null || curve.IsClosed)
            {
                return false;
            }

            bool trace = string.Equals(
                Environment.GetEnvironmentVariable("IXVITO_TRACE_STEP_NATURAL_BOUNDARY"),
                "1",
                StringComparison.Ordinal);
            surface.GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax);
            if (double.IsNaN(umin) || double.IsInfinity(umin)
                || double.IsNaN(umax) || double.IsInfinity(umax)
                || double.IsNaN(vmin) || double.IsInfinity(vmin)
                || double.IsNaN(vmax) || double.IsInfinity(vmax)
                || !(umin < umax) || !(vmin < vmax))
            {
                return false;
            }

            // Tolerance is the largest of 2.5 × |stepPrecision|, 1e-7 × curve length and 1000 ×
            // Precision.eps; e.g. stepPrecision 1e-4 with length 10 gives max(2.5e-4, 1e-6, …) =
            // 2.5e-4 unless the eps term is larger.
            double tol = Math.Max(Math.Max(Math.Abs(stepPrecision) * 2.5,
                curve.Length * 1e-07), Precision.eps * 1000.0);
            GeoPoint2D startUV = surface.PositionOf(curve.StartPoint);
            GeoPoint2D endUV = surface.PositionOf(curve.EndPoint);
            if (!startUV.IsValid || !endUV.IsValid)
            {
                return false;
            }

            if (trace)
            {
                Console.Error.WriteLine(
                    $"STEP_NATURAL begin curve={curve.GetType().Name} length={curve.Length:G17} " +
                    $"bounds=({umin:G17},{umax:G17},{vmin:G17},{vmax:G17}) " +
                    $"start=({startUV.x:G17},{startUV.y:G17}) " +
                    $"end=({endUV.x:G17},{endUV.y:G17}) tol={tol:G17}");
            }

            // Index order matters below: 0 is u = umin, 1 is u = umax, 2 is v = vmin, 3 is v =
            // vmax; the switch that builds the result relies on the same order.
            ICurve[] boundaries = new ICurve[] {
                surface.FixedU(umin, vmin, vmax), surface.FixedU(umax, vmin, vmax),
                surface.FixedV(vmin, umin, umax), surface.FixedV(vmax, umin, umax)
            };
            double bestError = double.MaxValue;
            int best = -1;
            double bestStart = 0.0, bestEnd = 0.0;
            for (int i = 0; i < boundaries.Length; i++)
            {
                ICurve b = boundaries[i];
                if (b == null)
                {
                    continue;
                }

                // For indexes 0 and 1 the u coordinate of both endpoints is compared with the
                // fixed value and v is normalised; for 2 and 3 the roles swap.
                bool varyU = i < 2;
                double fixedValue = i == 0 ? umin : i == 1 ? umax : i == 2 ? vmin : vmax;
                double span = varyU ? umax - umin : vmax - vmin;
                double start = varyU ? startUV.x : startUV.y;
                double end = varyU ? endUV.x : endUV.y;
                // Endpoint tolerance is relative to the checked coordinate's range: 1e-5 of the
                // span, but never below 1000 × Precision.eps.
                double endpointTol = Math.Max(span * 1e-05, Precision.eps * 1000.0);
                if (Math.Abs(start - fixedValue) > endpointTol ||
                    Math.Abs(end - fixedValue) > endpointTol)
                {
                    if (trace)
                    {
                        Console.Error.WriteLine(
                            $"STEP_NATURAL reject boundary={i} endpoints " +
                            $"fixed={fixedValue:G17} start={start:G17} end={end:G17} " +
                            $"ptol={endpointTol:G17}");
                    }
                    continue;
                }

                // Normalises the free coordinate to 0..1 over the bounds. Example: bounds u 0..2,
                // v 0..4, endpoints at uv (0,1) and (0,3) on boundary 0 give 0.25 and 0.75.
                double startParameter = varyU
                    ? (startUV.y - vmin) / (vmax - vmin)
                    : (startUV.x - umin) / (umax - umin);
                double endParameter = varyU
                    ? (endUV.y - vmin) / (vmax - vmin)
                    : (endUV.x - umin) / (umax - umin);
                // Values slightly outside 0..1 (by up to 1e-5) are accepted and clamped next, so
                // endpoints that project just past a corner still match.
                if (startParameter < -1e-5 || startParameter > 1.00001 ||
                    endParameter < -1e-5 || endParameter > 1.00001)
                {
                    continue;
                }

                startParameter = Math.Max(0.0, Math.Min(1.0, startParameter));
                endParameter = Math.Max(0.0, Math.Min(1.0, endParameter));
                const int sampleCount = 17;
                double maxError = 0.0;
                bool match = true;
                for (int sample = 0; sample < sampleCount; sample++)
                {
                    // Samples are evenly spaced between the two normalised parameters, and the
                    // boundary curve is evaluated at that same value. The match therefore assumes
                    // that the iso-curve's 0..1 parameter follows the free coordinate's range.
                    double pcurveParameter = startParameter +
                        (sample / (double)(sampleCount - 1)) * (endParameter - startParameter);
                    GeoPoint boundaryPoint = b.PointAt(pcurveParameter);
                    double error = curve.DistanceTo(boundaryPoint);
                    if (double.IsNaN(error) || double.IsInfinity(error) || error > tol)
                    {
                        if (trace)
                        {
                            Console.Error.WriteLine(
                                $"STEP_NATURAL reject boundary={i} sample={sample} " +
                                $"position={pcurveParameter:G17} error={error:G17}");
                        }
                        match = false;
                        break;
                    }
                    maxError = Math.Max(maxError, error);
                }

                // A boundary whose start and end parameters coincide (within 1e-10) is never
                // chosen, because it would give a zero-length uv line.
                if (match && Math.Abs(endParameter - startParameter) > 1e-10 &&
                    maxError < bestError)
                {
                    bestError = maxError;
                    best = i;
                    bestStart = startParameter;
                    bestEnd = endParameter;
                }
            }

            if (best < 0)
            {
                if (trace)
                {
                    Console.Error.WriteLine("STEP_NATURAL no-match");
                }
                return false;
            }

            if (trace)
            {
                Console.Error.WriteLine(
                    $"STEP_NATURAL match boundary={best} start={bestStart:G17} " +
                    $"end={bestEnd:G17} error={bestError:G17}");
            }
            // Maps the normalised parameters back into the bounds; in the example above, boundary
            // 0 yields the line from (0,1) to (0,3).
            switch (best)
            {
                case 0:
                    pcurve = new Line2D(new GeoPoint2D(umin, vmin + bestStart * (vmax - vmin)),
                        new GeoPoint2D(umin, vmin + bestEnd * (vmax - vmin)));
                    break;
                case 1:
                    pcurve = new Line2D(new GeoPoint2D(umax, vmin + bestStart * (vmax - vmin)),
                        new GeoPoint2D(umax, vmin + bestEnd * (vmax - vmin)));
                    break;
                case 2:
                    pcurve = new Line2D(new GeoPoint2D(umin + bestStart * (umax - umin), vmin),
                        new GeoPoint2D(umin + bestEnd * (umax - umin), vmin));
                    break;
                default:
                    pcurve = new Line2D(new GeoPoint2D(umin + bestStart * (umax - umin), vmax),
                        new GeoPoint2D(umin + bestEnd * (umax - umin), vmax));
                    break;
            }
            return true;
        }

        /// <summary>
        /// Returns false without output when any input is null or when the existing pcurve already
        /// stays within target of the 3D curve. Otherwise it tries sample counts 17 up to 513. For
        /// each count it walks along the curve, projects each point onto the surface starting near
        /// the previous uv point, and fits degree-1 and cubic BSpline2D curves through the results.
        /// The best fit is accepted only if its gap is within 1.5 × target and, when the original
        /// gap is finite, below a quarter of it. When forward is false the 3D curve is traversed
        /// from 1 to 0.
        /// </summary>
        private static bool TryRepairStepSameParameterPCurve(ISurface surface, ICurve curve,
            bool forward, ICurve2D original, double stepPrecision, out ICurve2D repaired)
        {
            repaired = null;
            if (surface == null || curve == null || original == null)
            {
                return false;
            }

            bool trace = Environment.GetEnvironmentVariable(
                "IXVITO_STEP_SAME_PARAMETER_TRACE") == "1";
            double curveLength;
            // Curve lengths below 1, or a length getter that throws, are treated as 1, so the
            // relative term never drops below 2e-6.
            try { curveLength = Math.Max(curve.Length, 1.0); }
            catch { curveLength = 1.0; }
            // Example: stepPrecision 1e-3 and length 100 give max(1e-3, 2e-4, …) = 1e-3.
            double target = Math.Max(Math.Max(Math.Abs(stepPrecision), curveLength * 2e-06),
                Precision.eps * 1000.0);
            double originalGap = StepSameParameterGap(surface, curve, forward, original, 65);
            if (!double.IsNaN(originalGap) && !double.IsInfinity(originalGap) &&
                originalGap <= target)
            {
                return false;
            }
            if (trace)
            {
                Console.Error.WriteLine(
                    $"STEP_SAME_PARAMETER start surface={surface.GetType().Name} curve={curve.GetType().Name} " +
                    $"forward={forward} originalGap={originalGap:R} target={target:R}");
            }

            ICurve2D best = null;
            double bestGap = originalGap;
            int[] sampleCounts = new int[] { 17, 33, 65, 129, 257, 513 };
            for (int s = 0; s < sampleCounts.Length; s++)
            {
                int count = sampleCounts[s];
                GeoPoint2D[] points = new GeoPoint2D[count];
                double[] parameters = new double[count];
                bool valid = true;
                try
                {
                    // The first and last points are taken from the original pcurve rather than
                    // projected, so a repaired curve keeps the original uv endpoints; they must
                    // still lie within 4 × target of the matching 3D endpoint.
                    points[0] = original.StartPoint;
                    parameters[0] = 0.0;
                    if (!points[0].IsValid ||
                        (surface.PointAt(points[0]) | curve.PointAt(forward ? 0.0 : 1.0)) > target * 4.0)
                    {
                        if (trace)
                        {
                            double gap = points[0].IsValid
                                ? surface.PointAt(points[0]) | curve.PointAt(forward ? 0.0 : 1.0)
                                : double.MaxValue;
                            Console.Error.WriteLine(
                                $"STEP_SAME_PARAMETER reject samples={count} reason=start gap={gap:R}");
                        }
                        valid = false;
                    }

                    GeoPoint2D previous = points[0];
                    GeoPoint2D current = points[0];
                    for (int i = 1; valid && i < count - 1; i++)
                    {
                        double w = i / (double)(count - 1);
                        parameters[i] = w;
                        GeoPoint point = curve.PointAt(forward ? w : 1.0 - w);
                        GeoPoint2D seed = current;
                        if (i > 1)
                        {
                            // From the third point on, the seed extrapolates linearly: current +
                            // (current − previous). For example, previous (1,1) and current
                            // (1.1,1.2) give the seed (1.2,1.4).
                            seed = new GeoPoint2D(current.x + current.x - previous.x,
                                current.y + current.y - previous.y);
                        }
                        // Any exception from the periodic adjustment is ignored, and the
                        // unadjusted seed is used.
                        try { SurfaceHelper.AdjustPeriodicStartPoint(surface, current, ref seed); }
                        catch { }
                        // A single projected sample farther than 8 × target from the curve rejects
                        // the whole sample count; the next, denser count is tried.
                        if (!TryRefineStepSurfacePosition(surface, point, current, seed,
                                out GeoPoint2D next, out double gap) ||
                            gap > target * 8.0)
                        {
                            if (trace)
                            {
                                Console.Error.WriteLine(
                                    $"STEP_SAME_PARAMETER reject samples={count} reason=follow index={i} gap={gap:R}");
                            }
                            valid = false;
                            break;
                        }
                        previous = current;
                        current = next;
                        points[i] = next;
                    }

                    // Parameters are uniform (i/(count−1)), matching the uniform 3D sampling that
                    // StepSameParameterGap uses to compare the curves.
                    parameters[count - 1] = 1.0;
                    points[count - 1] = original.EndPoint;
                    if (!points[count - 1].IsValid ||
                        (surface.PointAt(points[count - 1]) | curve.PointAt(forward ? 1.0 : 0.0)) > target * 4.0)
                    {
                        if (trace)
                        {
                            double gap = points[count - 1].IsValid
                                ? surface.PointAt(points[count - 1]) | curve.PointAt(forward ? 1.0 : 0.0)
                                : double.MaxValue;
                            Console.Error.WriteLine(
                                $"STEP_SAME_PARAMETER reject samples={count} reason=end gap={gap:R}");
                        }
                        valid = false;
                    }
                }
                catch
                {
                    valid = false;
                }

                if (!valid)
                {
                    continue;
                }
                // With the smallest count of 17, the cubic degree is always 3; the min only guards
                // against a count below 4.
                int[] degrees = new int[] { 1, Math.Min(3, count - 1) };
                try
                {
                    for (int d = 0; d < degrees.Length; d++)
                    {
                        ICurve2D candidate = new BSpline2D(points, parameters, degrees[d]);
                        // The candidate is checked with at least 129 samples, or about four per
                        // fitted point, so the error between fitted points is also seen.
                        double candidateGap = StepSameParameterGap(surface, curve, forward,
                            candidate, Math.Max(129, count * 4 - 3));
                        if (double.IsNaN(candidateGap) || double.IsInfinity(candidateGap))
                        {
                            continue;
                        }
                        if (trace)
                        {
                            Console.Error.WriteLine(
                                $"STEP_SAME_PARAMETER candidate samples={count} degree={degrees[d]} gap={candidateGap:R}");
                        }
                        if (candidateGap < bestGap)
                        {
                            best = candidate;
                            bestGap = candidateGap;
                        }
                    }
                }
                catch
                {
                }

                // The loop stops as soon as a fit reaches target; denser samplings are used only
                // while the best gap is still too large.
                if (bestGap <= target)
                {
                    break;
                }
            }

            // The 1.5 × target margin lets a near-target fit through. The quarter rule keeps a
            // repair from replacing an original that is only slightly worse.
            if (best != null && bestGap <= target * 1.5 &&
                (double.IsInfinity(originalGap) || double.IsNaN(originalGap) ||
                    bestGap < originalGap * 0.25))
            {
                repaired = best;
                if (trace)
                {
                    Console.Error.WriteLine(
                        $"STEP_SAME_PARAMETER accepted bestGap={bestGap:R} originalGap={originalGap:R}");
                }
                return true;
            }
            if (trace)
            {
                Console.Error.WriteLine(
                    $"STEP_SAME_PARAMETER kept-original bestGap={bestGap:R} originalGap={originalGap:R}");
            }
            return false;
        }

        /// <summary>
        /// Returns the largest 3D distance between surface(pcurve(w)) and the curve at w (or 1 − w
        /// when not forward), over sampleCount evenly spaced w in 0..1. Any exception or non-finite
        /// distance gives double.MaxValue, so callers see failure as an infinitely bad fit. Callers
        /// here pass 65 or more samples.
        /// </summary>
        private static double StepSameParameterGap(ISurface surface, ICurve curve,
            bool forward, ICurve2D pcurve, int sampleCount)
        {
            double maxGap = 0.0;
            try
            {
                for (int i = 0; i < sampleCount; i++)
                {
                    double w = i / (double)(sampleCount - 1);
                    GeoPoint surfacePoint = surface.PointAt(pcurve.PointAt(w));
                    GeoPoint curvePoint = curve.PointAt(forward ? w : 1.0 - w);
                    double gap = surfacePoint | curvePoint;
                    if (double.IsNaN(gap) || double.IsInfinity(gap))
                    {
                        return double.MaxValue;
                    }
                    maxGap = Math.Max(maxGap, gap);
                }
            }
            catch
            {
                return double.MaxValue;
            }
            return maxGap;
        }

        /// <summary>
        /// Finds the uv point whose surface point is nearest to point, starting from seed. On
        /// cylinders, cones, spheres and tori the direct PositionOf result, aligned to the period
        /// of previous, replaces the seed if it is closer. Up to 20 Gauss-Newton steps follow, each
        /// with a halving line search. If the gap is still above 100 × Precision.eps, a
        /// Levenberg-Marquardt projection is tried and kept only if it is closer. The result is
        /// false on an invalid seed, an exception or a non-finite gap.
        /// </summary>
        private static bool TryRefineStepSurfacePosition(ISurface surface, GeoPoint point,
            GeoPoint2D previous, GeoPoint2D seed, out GeoPoint2D result, out double gap)
        {
            result = seed;
            gap = double.MaxValue;
            if (!seed.IsValid)
            {
                return false;
            }
            try
            {
                gap = surface.PointAt(result) | point;
                if (surface is CylindricalSurface || surface is ConicalSurface ||
                    surface is SphericalSurface || surface is ToroidalSurface)
                {
                    GeoPoint2D periodic = surface.PositionOf(point);
                    try { SurfaceHelper.AdjustPeriodicStartPoint(surface, previous, ref periodic); }
                    catch { }
                    double periodicGap = surface.PointAt(periodic) | point;
                    if (periodic.IsValid && periodicGap < gap)
                    {
                        result = periodic;
                        gap = periodicGap;
                    }
                }
                for (int iter = 0; iter < 20; iter++)
                {
                    // The two derivative vectors are used as the columns of the Jacobian in the
                    // normal equations solved below.
                    surface.DerivationAt(result, out GeoPoint surfacePoint,
                        out GeoVector q, out GeoVector r);
                    GeoVector delta = surfacePoint - point;
                    double qq = q * q, qr = q * r, rr = r * r;
                    // Determinant of the 2×2 Gram matrix; near zero, the derivative vectors are
                    // parallel or vanish (a degenerate point), and the iteration stops with the
                    // current result.
                    double det = qq * rr - qr * qr;
                    if (Math.Abs(det) <= Precision.eps)
                    {
                        break;
                    }
                    double rhsU = -(delta * q), rhsV = -(delta * r);
                    // Cramer's rule for [qq qr; qr rr]·(du,dv) = −(delta·q, delta·r), the
                    // least-squares step that moves the surface point toward the target.
                    double du = (rhsU * rr - qr * rhsV) / det;
                    double dv = (qq * rhsV - qr * rhsU) / det;
                    if (double.IsNaN(du) || double.IsNaN(dv) ||
                        double.IsInfinity(du) || double.IsInfinity(dv) ||
                        Math.Abs(du) + Math.Abs(dv) <= 1e-13)
                    {
                        break;
                    }
                    bool improved = false;
                    double step = 1.0;
                    // Tries the full step, then halves it up to 9 times (down to 1/512); a step
                    // counts only if it reduces the gap by more than Precision.eps, so the gap
                    // never grows.
                    for (int ls = 0; ls < 10; ls++)
                    {
                        GeoPoint2D candidate = new GeoPoint2D(
                            result.x + step * du, result.y + step * dv);
                        try { SurfaceHelper.AdjustPeriodicStartPoint(surface, previous, ref candidate); }
                        catch { }
                        double candidateGap = surface.PointAt(candidate) | point;
                        if (candidateGap + Precision.eps < gap)
                        {
                            result = candidate;
                            gap = candidateGap;
                            improved = true;
                            break;
                        }
                        step *= 0.5;
                    }
                    if (!improved)
                    {
                        break;
                    }
                }

                if (gap > Precision.eps * 100.0)
                {
                    GeoPoint2D lmPosition = result;
                    if (BoxedSurfaceExtension.PositionOfLM(surface, point, ref lmPosition, out double squared))
                    {
                        try { SurfaceHelper.AdjustPeriodicStartPoint(surface, previous, ref lmPosition); }
                        catch { }
                        // The reported value is treated as a squared distance; negatives from
                        // rounding are clamped to 0 before the square root.
                        double lmGap = Math.Sqrt(Math.Max(0.0, squared));
                        if (lmPosition.IsValid && lmGap < gap)
                        {
                            result = lmPosition;
                            gap = lmGap;
                        }
                    }
                }

                return result.IsValid && !double.IsNaN(gap) && !double.IsInfinity(gap);
            }
            catch
            {
                result = seed;
                gap = double.MaxValue;
                return false;
            }
        }

        /// <summary>
        /// Returns a list of faces, which are connected to this face via an edge and
        /// are in the same surface
        /// </summary>
        /// <returns></returns>
        public IEnumerable<Face> GetSameSurfaceConnected()
        {
            // Only outline edges are checked, not hole edges; the set drops duplicates when
            // several edges lead to the same neighbour.
            HashSet<Face> res = new HashSet<Face>();
            for (int i = 0; i < outline.Length; ++i)
            {
                if (SameSurface(outline[i].OtherFace(this)))
                {
                    res.Add(outline[i].OtherFace(this));
                }
            }
            return res;
        }
        /// <summary>
        /// Factory that lets the Constructor delegate replace the concrete face type.
        /// </summary>
        public static Face Construct()
        {
            if (Face.Constructor != null)
            {
                return Face.Constructor();
            }
            else
            {
                return new Face();
            }
        }
        /// <summary>
        /// Please use the static constructors <see cref="MakeFace(ISurface, Edge[], Edge[][])"/> and
        /// <see cref="MakeFace(Shell, Wire)"/> to create faces instead of this constructor. The make methods may return
        /// different types of faces.
        /// </summary>
        protected Face()
        {
            lockTriangulationRecalc = new Object();
            lockTriangulationData = new Object();
            // Interlocked.Increment returns the new value, so subtracting 1 makes the first face
            // ever constructed get hash code 0.
            hashCode = System.Threading.Interlocked.Increment(ref hashCodeCounter) - 1;
            extent = BoundingCube.EmptyBoundingCube;
            // Because this runs inside the base constructor, the callback sees the face before any
            // derived-class constructor has finished.
            if (Face.Constructed != null)
            {
                Face.Constructed(this);
            }
        }
        #region public methods
        /// <summary>
        /// Override of the GetHashCode to ensure that for each instance a unique (over the life time
        /// of the process) hash code is returned
        /// </summary>
        /// <returns></returns>
        public override int GetHashCode()
        {
            // Returns the per-instance counter value, which stays fixed for the object's lifetime
            // regardless of its geometry.
            return hashCode;
        }
        #endregion
        /// <summary>
        /// Recognises one loop of exactly four closed circular edges that all start and end at the
        /// same point, on a ring torus (major radius greater than minor radius plus precision).
        /// Edges 0 and 2, and edges 1 and 3, must be the same circle traversed in opposite
        /// directions. One pair must match the full u-iso circle through that point and the other
        /// the v-iso circle. The loop then bounds the whole torus, and four faces covering the uv
        /// quadrants of [0,2π]×[0,2π] are returned; otherwise the result is null.
        /// </summary>
        private static Face[] TryMakeCompleteStepTorus(ISurface surface,
            List<List<StepEdgeDescriptor>> loops, double precision)
        {
            if (!(surface is ToroidalSurface torus) ||
                torus.MajorRadius <= torus.MinorRadius + precision ||
                loops.Count != 1 || loops[0].Count != 4)
            {
                return null;
            }

            List<StepEdgeDescriptor> loop = loops[0];
            GeoPoint center = loop[0].vertex1.Position;
            for (int i = 0; i < 4; ++i)
            {
                if (!(loop[i].curve is Ellipse ellipse) || !ellipse.IsCircle ||
                    !ellipse.IsClosed || loop[i].vertex1.Position.Distance(center) > precision ||
                    loop[i].vertex2.Position.Distance(center) > precision)
                {
                    return null;
                }
            }
            for (int i = 0; i < 2; ++i)
            {
                if (loop[i].forward == loop[i + 2].forward ||
                    !loop[i].curve.SameGeometry(loop[i + 2].curve, precision))
                {
                    return null;
                }
            }

            GeoPoint2D lowerCenter = torus.PositionOf(center);
            // The shared vertex must lie on the torus within precision, or its uv position cannot
            // define the iso-circles.
            if (torus.PointAt(lowerCenter).Distance(center) > precision)
            {
                return null;
            }
            // The iso-curve is built over half a turn and then widened to a full 2π sweep, so it
            // can be compared with the closed circles of the loop.
            Ellipse upperCenter = (Ellipse)torus.FixedU(
                lowerCenter.x, 0.0, Math.PI);
            upperCenter.SweepParameter = 2.0 * Math.PI;
            ICurve vCenter = torus.FixedV(
                lowerCenter.y, 0.0, 2.0 * Math.PI);
            bool validMeridian =
                (loop[0].curve.SameGeometry(upperCenter, precision) &&
                    loop[1].curve.SameGeometry(vCenter, precision)) ||
                (loop[1].curve.SameGeometry(upperCenter, precision) &&
                    loop[0].curve.SameGeometry(vCenter, precision));
            if (!validMeridian)
            {
                return null;
            }

            // Each quadrant gets its own clone of the torus, so the four faces do not share one
            // surface object.
            return new Face[]
            {
                MakeFace(torus.Clone(), new BoundingRect(
                    0.0, 0.0, Math.PI, Math.PI)),
                MakeFace(torus.Clone(), new BoundingRect(
                    0.0, Math.PI, Math.PI, 2.0 * Math.PI)),
                MakeFace(torus.Clone(), new BoundingRect(
                    Math.PI, 0.0, 2.0 * Math.PI, Math.PI)),
                MakeFace(torus.Clone(), new BoundingRect(
                    Math.PI, Math.PI, 2.0 * Math.PI, 2.0 * Math.PI))
            };
        }

        /// <summary>
        /// True only for a real sphere with one loop of at least two edges and no seam edges. The
        /// 33 samples per edge, taken in traversal direction, must project back within precision
        /// and stay more than 1e-5 away from the poles in v. Their uv box must be narrower and
        /// lower than π. The first and last samples must meet within uvTolerance, and the uv
        /// polygon must enclose positive signed area. Any exception yields false.
        /// </summary>
        private static bool HasRegularBoundedStepSphereChart(ISurface surface,
            List<List<StepEdgeDescriptor>> loops, double precision)
        {
            if (!(surface is SphericalSurface sphere) || !sphere.IsRealSphere ||
                loops.Count != 1 || loops[0].Count < 2)
            {
                return false;
            }
            try
            {
                BoundingRect bounds = BoundingRect.EmptyBoundingRect;
                List<GeoPoint2D> sampleUV = new List<GeoPoint2D>();
                foreach (StepEdgeDescriptor edge in loops[0])
                {
                    if (edge.curve == null || edge.isSeam)
                    {
                        return false;
                    }
                    for (int i = 0; i <= 32; ++i)
                    {
                        double relative = i / 32.0;
                        GeoPoint point = edge.curve.PointAt(
                            edge.forward ? relative : 1.0 - relative);
                        GeoPoint2D uv = sphere.PositionOf(point);
                        // From the second sample on, each uv point is moved into the period of the
                        // bounds collected so far, so a loop crossing the u seam stays contiguous
                        // instead of jumping by 2π.
                        if (!bounds.IsEmpty())
                        {
                            SurfaceHelper.AdjustPeriodic(sphere, bounds, ref uv);
                        }
                        if ((sphere.PointAt(uv) | point) > precision ||
                            Math.Abs(uv.y) >= Math.PI / 2.0 - 1e-05)
                        {
                            return false;
                        }
                        sampleUV.Add(uv);
                        bounds.MinMax(uv);
                    }
                }
                // Converts the 3D precision to an angle on the sphere; e.g. precision 1e-6 and
                // radius 10 give 1e-7, floored at 1e-8.
                double uvTolerance = Math.Max(1e-08,
                    precision / sphere.RadiusX);
                if (bounds.Width >= Math.PI ||
                    bounds.Height >= Math.PI ||
                    (sampleUV[0] | sampleUV[sampleUV.Count - 1]) > uvTolerance)
                {
                    return false;
                }
                // Shoelace sum over consecutive samples; the closing term is left out because the
                // first and last samples coincide within uvTolerance. A positive sum means the
                // loop runs counter-clockwise in uv: for (0,0),(1,0),(1,1),(0,1),(0,0) the sum is
                // 0 + 1 + 1 + 0 = 2.
                double twiceArea = 0.0;
                for (int i = 1; i < sampleUV.Count; ++i)
                {
                    twiceArea += sampleUV[i - 1].x * sampleUV[i].y -
                        sampleUV[i].x * sampleUV[i - 1].y;
                }
                // Requiring twice the area to exceed uvTolerance² rejects loops that are clockwise
                // or that enclose practically no area.
                return twiceArea > uvTolerance * uvTolerance;
            }
            catch
            {
                return false;
            }
        }
    }
}
