/*
 * Computes the signed volume contribution of a single shell face from the divergence-theorem form
 * V = 1/3 ∫∫ P·(dU×dV) du dv, choosing a closed form or a quadrature by surface type. Cone, torus
 * and trimmed ellipse-of-revolution faces supply an antiderivative in u of that integrand.
 * IxviToTryIntegrateParametricVolumeFace turns it into loop integrals over the outline and hole
 * pcurves by Green's theorem, going down through edge, curve and adaptive Gauss–Kronrod levels to
 * a per-point integrand. Sphere boundaries use a parallel pipeline with an antiderivative in v
 * integrated against du, with a closed form for straight pcurves and a point-only fallback.
 * Rectangular ellipse-revolution faces and polynomial NURBS faces are integrated directly over
 * their parameter rectangle with 8-point Gauss–Legendre. Failure is reported as false or as a
 * non-finite value, and no volume is produced in that case.
 */
using RalveLin.Curve2D;
using System.Runtime.Serialization;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Implements a solid shell of a solid. Outer shells consists of faces with counter-clockwise orientation, inner shells as clockwise orientation
    /// </summary>
    public partial class Shell : IGeoObjectImpl, Attribute.IColorDef, Attribute.ITransparency, IGetSubShapes, IGeoObjectOwner, ISerializable, IDeserializationCallback, IExportStep,IJsonSerialize,IJsonSerializeDone
    {
        /// <summary>
        /// Evaluates, at one curve parameter, -v·(P·(dU×dV))·du/dt for a pcurve on a linear
        /// extrusion, where P is the surface point at the curve's (u,v). By Green's theorem the
        /// loop integral of -v·f du equals the area integral of f wherever f does not vary with v.
        /// On false, value is either 0 (an exception was thrown) or the non-finite product.
        /// </summary>
        private static bool IxviToTryLinearExtrusionIntegrand(ICurve2D curve, SurfaceOfLinearExtrusion extrusion, double parameter, out double value)
        {
            value = 0.0;
            try
            {
                GeoPoint2D uv = curve.PointAt(parameter);
                GeoVector2D dUV = curve.DirectionAt(parameter);
                extrusion.DerivationAt(uv, out GeoPoint point, out GeoVector dU, out GeoVector dV);
                double normalDotDirection = (point - GeoPoint.Origin) * (dU ^ dV);
                value = -uv.y * normalDotDirection * dUV.x;
                return IxviToVolumeFinite(value);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Gets a cone face's volume contribution by passing a closed-form u-antiderivative of
        /// P·(dU×dV) to the boundary integrator. It returns false for non-conical or null faces, a
        /// degenerate v direction, a failed loop integral or any exception.
        /// </summary>
        private static bool IxviToTryConicalFaceVolume(Face face, out double volume)
        {
            volume = 0.0;
            ConicalSurface surface = face?.Surface as ConicalSurface;
            if (surface == null)
                return false;
            try
            {
                GeoVector u = surface.XAxis;
                GeoVector v = surface.YAxis;
                GeoVector axis = surface.ZAxis;
                GeoVector origin = surface.Location - GeoPoint.Origin;
                GeoVector tangent = surface.VDirection(GeoPoint2D.Origin);
                // This is the squared length of the v direction. A zero or non-finite value would
                // make the division below meaningless, so the surface is rejected.
                double tangentNorm = tangent * tangent;
                if (!IxviToVolumeFinite(tangentNorm) || tangentNorm <= 0.0)
                    return false;
                // Position of the uv origin along the v direction, measured from Location in
                // multiples of that direction. The dot product projects the offset and the squared
                // length removes the scale. Example: tangent (0,0,2) and offset (0,0,6) give 12/4
                // = 3.
                double vOffset = ((surface.PointAt(GeoPoint2D.Origin) - surface.Location) * tangent) / tangentNorm;
                // Scalar triple products of the location with pairs of the surface axes. For a
                // right-handed orthonormal frame these are just the location's coordinates along
                // XAxis, YAxis and ZAxis.
                double originU = origin * (v ^ axis);
                double originV = origin * (axis ^ u);
                double originAxial = origin * (u ^ v);
                // The lambda is an antiderivative in u. The face integrator pairs it with dv along
                // the boundary, so Green's theorem integrates its u-derivative, not the lambda
                // itself, over the face.
                if (!IxviToTryIntegrateParametricVolumeFace(
                    face,
                    uv => (uv.y + vOffset) * (originU * Math.Sin(uv.x) - originV * Math.Cos(uv.x) - originAxial * uv.x),
                    out double doubledVolume))
                {
                    return false;
                }
                // Applies the 1/3 of the divergence theorem. The finite check also catches
                // overflow from the loop sum.
                volume = doubledVolume / 3.0;
                return IxviToVolumeFinite(volume);
            }
            catch
            {
                volume = 0.0;
                return false;
            }
        }

        /// <summary>
        /// Same scheme as the cone for a torus face. The antiderivative depends on the frame
        /// determinant and on a minor-radius ratio, and both must be clearly nonzero.
        /// </summary>
        private static bool IxviToTryToroidalFaceVolume(Face face, out double volume)
        {
            volume = 0.0;
            ToroidalSurface surface = face?.Surface as ToroidalSurface;
            if (surface == null)
                return false;
            try
            {
                GeoVector u = surface.XAxis;
                GeoVector v = surface.YAxis;
                GeoVector axis = surface.ZAxis;
                GeoVector origin = surface.Location - GeoPoint.Origin;
                // Frame determinant u·(v×axis). A near-zero value means the axes are close to
                // linearly dependent, so the closed form below would not describe the surface.
                double determinant = u * (v ^ axis);
                double axisNormSquared = axis * axis;
                if (!IxviToVolumeFinite(determinant) || Math.Abs(determinant) <= Precision.eps ||
                    !IxviToVolumeFinite(axisNormSquared) || axisNormSquared <= Precision.eps)
                {
                    return false;
                }
                // Component of the v direction at (0,0) along the axis, divided by the axis's
                // squared length. It is used as the minor-to-major radius ratio in outerRadius = 1
                // + minorRadius·cos v.
                double minorRadius = (surface.VDirection(GeoPoint2D.Origin) * axis) / axisNormSquared;
                if (!IxviToVolumeFinite(minorRadius) || Math.Abs(minorRadius) <= Precision.eps)
                    return false;
                double originU = origin * (v ^ axis);
                double originV = origin * (axis ^ u);
                double originAxial = origin * (u ^ v);
                if (!IxviToTryIntegrateParametricVolumeFace(
                    face,
                    uv =>
                    {
                        double cos = Math.Cos(uv.y);
                        double sin = Math.Sin(uv.y);
                        // Distance factor of the tube point from the axis, relative to the major
                        // radius. Example: ratio 0.25 at v = 0 gives 1.25, and at v = π gives
                        // 0.75.
                        double outerRadius = 1.0 + minorRadius * cos;
                        double uMoment = determinant * (cos + minorRadius) * uv.x
                            + originU * cos * Math.Sin(uv.x) - originV * cos * Math.Cos(uv.x);
                        double axialMoment = originAxial * sin * uv.x;
                        // The leading minorRadius·outerRadius factor is the area scale of the
                        // torus parametrisation. The bracket collects the u-antiderivative terms
                        // from the frame and from the offset location.
                        return minorRadius * outerRadius * (uMoment + axialMoment);
                    },
                    out double doubledVolume))
                {
                    return false;
                }
                volume = doubledVolume / 3.0;
                return IxviToVolumeFinite(volume);
            }
            catch
            {
                volume = 0.0;
                return false;
            }
        }

        /// <summary>
        /// Integrates F(uv) dv over the boundary of a surface face.
        /// </summary>
        private static bool IxviToTryIntegrateParametricVolumeFace(
            Face face,
            Func<GeoPoint2D, double> primitive,
            out double result)
        {
            result = 0.0;
            // A null face passes null edges, which the edge integrator rejects, so HoleCount is
            // never read on a null face.
            if (!IxviToTryIntegrateParametricVolumeEdges(face, face?.OutlineEdges, primitive, out double outlineIntegral))
                return false;
            result = outlineIntegral;
            // Hole loops are summed with the same sign as the outline. Subtracting the hole areas
            // therefore relies on the hole pcurves running opposite to the outline.
            for (int h = 0; h < face.HoleCount; h++)
            {
                if (!IxviToTryIntegrateParametricVolumeEdges(face, face.HoleEdges(h), primitive, out double holeIntegral))
                    return false;
                result += holeIntegral;
            }
            return IxviToVolumeFinite(result);
        }

        /// <summary>
        /// Sums the loop integral of primitive·dv over one ordered edge loop of the face. Each
        /// edge's pcurve is prepared, kept continuous on periodic surfaces and integrated
        /// separately. Any missing pcurve, any pcurve flagged for projection or any failed edge
        /// integral fails the whole loop.
        /// </summary>
        private static bool IxviToTryIntegrateParametricVolumeEdges(
            Face face,
            Edge[] edges,
            Func<GeoPoint2D, double> primitive,
            out double result)
        {
            result = 0.0;
            if (face == null || edges == null || edges.Length == 0 || primitive == null)
                return false;
            bool traceEdges = false;
            // Reading the environment can throw (for example on a security restriction), so
            // tracing simply stays off in that case.
            try
            {
                traceEdges = string.Equals(
                    Environment.GetEnvironmentVariable("IXVITO_TRACE_VOLUME_FACES"),
                    "1",
                    StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                traceEdges = false;
            }
            // Receives each edge's raw pcurve as it is fetched. The partly filled array is handed
            // to the next Curve2D call so later edges can see the curves already produced for this
            // face.
            ICurve2D[] curved2d = new ICurve2D[edges.Length];
            GeoPoint2D previousEnd = GeoPoint2D.Origin;
            for (int h = 0; h < edges.Length; h++)
            {
                ICurve2D raw = edges[h]?.Curve2D(face, curved2d);
                if (raw == null)
                    return false;
                // The raw curve is stored, not the prepared or periodically shifted one.
                curved2d[h] = raw;
                ICurve2D curve = IxviToPrepareVolumePCurve(face, raw);
                // A pcurve flagged by IxviToVolumePCurveNeedsProjection makes this loop unusable,
                // and the caller must use another method.
                if (IxviToVolumePCurveNeedsProjection(curve))
                    return false;
                // On periodic surfaces each pcurve after the first has its start shifted relative
                // to the previous edge's end point. The curve is cloned first so the shift is
                // applied to this working curve. previousEnd is tracked only on periodic surfaces
                // and the first edge is never shifted.
                if (face.Surface.IsUPeriodic || face.Surface.IsVPeriodic)
                {
                    curve = curve.Clone();
                    if (h > 0)
                        SurfaceHelper.AdjustPeriodicStartPoint(face.Surface, previousEnd, curve);
                    previousEnd = curve.EndPoint;
                }
                // Diagnostic output goes to standard error only when IXVITO_TRACE_VOLUME_FACES is
                // "1". It has no effect on the result.
                if (traceEdges)
                {
                    BoundingRect extent = curve.GetExtent();
                    Console.Error.WriteLine(
                        "[VolumeEdge] index=" + h.ToString() +
                        " edge=" + edges[h].GetHashCode().ToString() +
                        " curve=" + curve.GetType().Name +
                        " curve3d=" + (edges[h].Curve3D?.GetType().Name ?? "null") +
                        " start3d=" + (edges[h].Curve3D?.StartPoint.ToString() ?? "null") +
                        " end3d=" + (edges[h].Curve3D?.EndPoint.ToString() ?? "null") +
                        " start=" + curve.StartPoint.ToString() +
                        " end=" + curve.EndPoint.ToString() +
                        " extent=" + extent.ToString());
                }
                if (!IxviToTryIntegrateParametricVolumeCurve(curve, primitive, out double edgeIntegral))
                    return false;
                if (traceEdges)
                {
                    Console.Error.WriteLine(
                        "[VolumeEdge] index=" + h.ToString() +
                        " edge=" + edges[h].GetHashCode().ToString() +
                        " integral=" + edgeIntegral.ToString("R"));
                }
                result += edgeIntegral;
            }
            return IxviToVolumeFinite(result);
        }

        /// <summary>
        /// Integrates primitive·dv along one pcurve. Paths are split into subcurves, B-splines into
        /// knot spans, and other curves are integrated over the normalised parameter range 0 to 1
        /// with relative tolerance 1e-11.
        /// </summary>
        private static bool IxviToTryIntegrateParametricVolumeCurve(
            ICurve2D curve,
            Func<GeoPoint2D, double> primitive,
            out double integral)
        {
            integral = 0.0;
            // Path segments are integrated recursively and summed, so nested paths work. One
            // failing subcurve fails the path.
            if (curve is Path2D path)
            {
                foreach (ICurve2D subCurve in path.SubCurves)
                {
                    if (!IxviToTryIntegrateParametricVolumeCurve(subCurve, primitive, out double subIntegral))
                        return false;
                    integral += subIntegral;
                }
                return IxviToVolumeFinite(integral);
            }
            // B-splines are integrated span by span because the curve is only smooth between
            // knots, and the error estimate would converge poorly across a knot. An empty or
            // non-finite parameter range falls through to the generic case.
            if (curve is BSpline2D bspline && double.IsFinite(bspline.EndParam - bspline.StartParam) && bspline.EndParam > bspline.StartParam)
            {
                double startParam = bspline.StartParam;
                double endParam = bspline.EndParam;
                double totalSpan = endParam - startParam;
                // The SortedSet orders the breaks and drops repeated knots. Example: range 0..4
                // with knots 0,0,1,2,3,4,4 gives breaks {0,1,2,3,4}.
                SortedSet<double> breaks = new SortedSet<double> { startParam, endParam };
                foreach (double knot in bspline.Knots)
                {
                    if (knot > startParam && knot < endParam)
                        breaks.Add(knot);
                }
                double segmentStart = startParam;
                double compensation = 0.0;
                foreach (double segmentEnd in breaks)
                {
                    // Skips the first break, which equals startParam, and any empty span.
                    if (segmentEnd <= segmentStart)
                        continue;
                    // Fraction of the whole curve covered by this span, used to scale the
                    // tolerance. Example: span 1..2 of range 0..4 is 0.25, so the tolerance is
                    // 2.5e-12 and the fallback integrates normalised parameters 0.25..0.5.
                    double segmentLength = (segmentEnd - segmentStart) / totalSpan;
                    double segmentTolerance = 1e-11 * segmentLength;
                    // If the spline can supply this span as its own curve parametrised over 0..1,
                    // that curve is integrated. Otherwise the whole curve is integrated over the
                    // span's normalised sub-range.
                    double value = bspline.TryGetNormalizedIntegrationSpan(segmentStart, segmentEnd, out BSpline2D segment)
                        ? IxviToIntegrateParametricVolumeCurve(segment, primitive, 0.0, 1.0, segmentTolerance, 0, 16)
                        : IxviToIntegrateParametricVolumeCurve(
                            curve,
                            primitive,
                            (segmentStart - startParam) / totalSpan,
                            (segmentEnd - startParam) / totalSpan,
                            segmentTolerance,
                            0,
                            16);
                    if (!IxviToVolumeFinite(value))
                        return false;
                    // Kahan summation: compensation holds the rounding lost when the previous span
                    // was added and subtracts it from the next one. This keeps many small spans
                    // from drifting.
                    double correctedValue = value - compensation;
                    double newIntegral = integral + correctedValue;
                    compensation = (newIntegral - integral) - correctedValue;
                    integral = newIntegral;
                    segmentStart = segmentEnd;
                }
                return IxviToVolumeFinite(integral);
            }
            integral = IxviToIntegrateParametricVolumeCurve(curve, primitive, 0.0, 1.0, 1e-11, 0, 16);
            return IxviToVolumeFinite(integral);
        }

        /// <summary>
        /// Adaptive bisection on a 15-point Gauss–Kronrod estimate. The estimate is accepted when
        /// its error is within tolerance·(1 + |value|) or at maximumDepth. Otherwise both halves
        /// are integrated with half the tolerance and added. With maximumDepth 16 at most 65536
        /// leaf intervals are evaluated.
        /// </summary>
        private static double IxviToIntegrateParametricVolumeCurve(
            ICurve2D curve,
            Func<GeoPoint2D, double> primitive,
            double t0,
            double t1,
            double tolerance,
            int depth,
            int maximumDepth)
        {
            if (!IxviToTryGaussKronrodParametricVolume(
                curve,
                primitive,
                t0,
                t1,
                out double gaussValue,
                out double gaussError))
            {
                // NaN propagates through the sums above, and the callers' finite checks then
                // reject the curve.
                return double.NaN;
            }
            // Mixes absolute and relative tolerance. Example: a value of 1000 with tolerance 1e-11
            // accepts an error up to about 1.0e-8, and values near 0 accept about 1e-11.
            double scale = 1.0 + Math.Abs(gaussValue);
            if (depth >= maximumDepth || gaussError <= tolerance * scale)
                return gaussValue;
            double mid = (t0 + t1) * 0.5;
            double childTolerance = tolerance * 0.5;
            return IxviToIntegrateParametricVolumeCurve(
                       curve,
                       primitive,
                       t0,
                       mid,
                       childTolerance,
                       depth + 1,
                       maximumDepth) +
                   IxviToIntegrateParametricVolumeCurve(
                       curve,
                       primitive,
                       mid,
                       t1,
                       childTolerance,
                       depth + 1,
                       maximumDepth);
        }

        /// <summary>
        /// One Gauss–Kronrod step on [t0,t1]. The 15 Kronrod points include the 7 Gauss points, so
        /// the difference between the two sums estimates the error at no extra evaluations. Any
        /// failed integrand evaluation returns false, leaving error infinite.
        /// </summary>
        private static bool IxviToTryGaussKronrodParametricVolume(
            ICurve2D curve,
            Func<GeoPoint2D, double> primitive,
            double t0,
            double t1,
            out double integral,
            out double error)
        {
            // Abscissae on [-1,1] for the positive half, ordered from the end to the centre. The
            // last entry is the centre, and each other entry is used at both ±offset.
            double[] nodes =
            {
                0.9914553711208126,
                0.9491079123427585,
                0.8648644233597691,
                0.7415311855993945,
                0.5860872354676911,
                0.4058451513773972,
                0.20778495500789848,
                0.0
            };
            double[] kronrodWeights =
            {
                0.022935322010529224,
                0.06309209262997856,
                0.10479001032225019,
                0.14065325971552592,
                0.1690047266392679,
                0.19035057806478542,
                0.20443294007529889,
                0.20948214108472782
            };
            // Gauss weights for the positive nodes at indices 1, 3 and 5, plus the centre weight
            // last.
            double[] gaussWeights = { 0.1294849661688697, 0.27970539148927664, 0.3818300505051189, 0.4179591836734694 };
            integral = 0.0;
            error = double.PositiveInfinity;
            double center = (t0 + t1) * 0.5;
            double halfDelta = (t1 - t0) * 0.5;
            if (!IxviToTryParametricVolumeIntegrand(curve, primitive, center, out double centerValue))
                return false;
            // The centre point is counted once in both sums, before the symmetric pairs.
            double kronrod = kronrodWeights[7] * centerValue;
            double gauss = gaussWeights[3] * centerValue;
            for (int i = 0; i < 7; i++)
            {
                double offset = halfDelta * nodes[i];
                if (!IxviToTryParametricVolumeIntegrand(curve, primitive, center - offset, out double leftValue) ||
                    !IxviToTryParametricVolumeIntegrand(curve, primitive, center + offset, out double rightValue))
                {
                    return false;
                }
                double pairSum = leftValue + rightValue;
                kronrod += kronrodWeights[i] * pairSum;
                // Only odd indices are Gauss nodes, and i/2 maps indices 1, 3, 5 to gauss weights
                // 0, 1, 2.
                if (i % 2 == 1)
                    gauss += gaussWeights[i / 2] * pairSum;
            }
            // halfDelta rescales the [-1,1] rule to [t0,t1].
            integral = halfDelta * kronrod;
            error = Math.Abs(halfDelta * (kronrod - gauss));
            return IxviToVolumeFinite(integral) && IxviToVolumeFinite(error);
        }

        /// <summary>
        /// Value of primitive(u,v)·dv/dt at one curve parameter, the integrand of the
        /// Green's-theorem loop integral. Exceptions from curve evaluation or from the primitive
        /// yield false.
        /// </summary>
        private static bool IxviToTryParametricVolumeIntegrand(
            ICurve2D curve,
            Func<GeoPoint2D, double> primitive,
            double parameter,
            out double value)
        {
            value = 0.0;
            try
            {
                GeoPoint2D uv = curve.PointAt(parameter);
                GeoVector2D dUV = curve.DirectionAt(parameter);
                value = primitive(uv) * dUV.y;
                return IxviToVolumeFinite(value);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Sums the boundary integral for a sphere face loop with sphere centre coordinates
        /// centerX/Y/Z. Straight pcurves get the closed form and other curves get adaptive
        /// quadrature at tolerance 1e-12. A non-finite segment value makes the final finite check
        /// return false.
        /// </summary>
        private static bool IxviToTryIntegrateSphericalEdges(
            Face face,
            Edge[] edges,
            double centerX,
            double centerY,
            double centerZ,
            out double result)
        {
            result = 0.0;
            if (face == null || edges == null || edges.Length == 0)
                return false;
            ICurve2D[] curved2d = new ICurve2D[edges.Length];
            for (int h = 0; h < edges.Length; h++)
            {
                // As in the parametric loop, the pcurves already fetched for this face are passed
                // along to the next Curve2D call.
                ICurve2D curve = edges[h]?.Curve2D(face, curved2d);
                if (curve == null)
                    return false;
                curved2d[h] = curve;
                // The closed form is tried first. It returns false only for non-line curves, which
                // then go to the quadrature below.
                if (IxviToTryIntegrateSphericalLineBoundary(
                    curve,
                    centerX,
                    centerY,
                    centerZ,
                    out double closedFormIntegral))
                {
                    result += closedFormIntegral;
                    continue;
                }
                double segmentIntegral = IxviToIntegrateSphericalBoundaryCurve(
                    curve,
                    0.0,
                    1.0,
                    centerX,
                    centerY,
                    centerZ,
                    1e-12,
                    0);
                result += segmentIntegral;
            }
            return IxviToVolumeFinite(result);
        }

        /// <summary>
        /// Closed-form integral of the sphere primitive times du along a straight pcurve u = phase
        /// + du·t, v = u0 + dv·t for t in 0..1. Here u0 is the start's v coordinate. Each product
        /// of sines, cosines and a linear term is reduced to the one-dimensional integrals of
        /// IxviToIntegralSin, Cos, TSin and TCos.
        /// </summary>
        private static bool IxviToTryIntegrateSphericalLineBoundary(
            ICurve2D curve,
            double centerX,
            double centerY,
            double centerZ,
            out double integral)
        {
            integral = 0.0;
            if (!(curve is Line2D))
                return false;
            GeoPoint2D start = curve.StartPoint;
            GeoPoint2D end = curve.EndPoint;
            double phase = start.x;
            double u0 = start.y;
            double du = end.x - start.x;
            double dv = end.y - start.y;
            // A line of constant u has du/dt = 0, so the integrand vanishes. The curve counts as
            // handled with integral 0.
            if (Math.Abs(du) <= 1e-15)
                return true;
            // These are t-averages over 0..1: of sin v, of sin²v via 0.5 - 0.5·cos 2v, of v·cos u
            // and v·sin u, and of sin 2v·cos u and sin 2v·sin u via product-to-sum identities.
            double sinU = IxviToIntegralSin(u0, dv);
            double sin2U = 0.5 - 0.5 * IxviToIntegralCos(2.0 * u0, 2.0 * dv);
            double cosV = u0 * IxviToIntegralCos(phase, du) + dv * IxviToIntegralTCos(phase, du);
            double sinV = u0 * IxviToIntegralSin(phase, du) + dv * IxviToIntegralTSin(phase, du);
            double cos2V = 0.5 * (
                IxviToIntegralSin(2.0 * u0 + phase, 2.0 * dv + du) +
                IxviToIntegralSin(2.0 * u0 - phase, 2.0 * dv - du));
            double sin2V = 0.5 * (
                IxviToIntegralCos(phase - 2.0 * u0, du - 2.0 * dv) -
                IxviToIntegralCos(phase + 2.0 * u0, du + 2.0 * dv));
            // Recombines the averages into the primitive's cos u and sin u coefficients v/2 +
            // sin(2v)/4, matching IxviToSphericalBoundaryPrimitive term by term.
            double x = 0.5 * cosV + 0.25 * cos2V;
            double y = 0.5 * sinV + 0.25 * sin2V;
            // The primitive's average over t, multiplied by du/dt = du, gives the line integral.
            integral = du * (-sinU - centerX * x - centerY * y - 0.5 * centerZ * sin2U);
            return IxviToVolumeFinite(integral);
        }

        /// <summary>
        /// Average over t in 0..1 of sin(phase + rate·t). Example: phase 0 and rate π give (1 -
        /// (-1))/π ≈ 0.637. Near-zero rate uses the limit sin(phase) to avoid dividing by zero.
        /// </summary>
        private static double IxviToIntegralSin(double phase, double rate)
        {
            if (Math.Abs(rate) <= 1e-12)
                return Math.Sin(phase);
            return (Math.Cos(phase) - Math.Cos(phase + rate)) / rate;
        }

        /// <summary>
        /// Average over t in 0..1 of cos(phase + rate·t), with the limit cos(phase) for near-zero
        /// rate.
        /// </summary>
        private static double IxviToIntegralCos(double phase, double rate)
        {
            if (Math.Abs(rate) <= 1e-12)
                return Math.Cos(phase);
            return (Math.Sin(phase + rate) - Math.Sin(phase)) / rate;
        }

        /// <summary>
        /// Integral over t in 0..1 of t·sin(phase + rate·t), by parts. Below 1e-8 the limit
        /// 0.5·sin(phase) is used, because the division by rate squared would amplify rounding.
        /// </summary>
        private static double IxviToIntegralTSin(double phase, double rate)
        {
            if (Math.Abs(rate) <= 1e-8)
                return 0.5 * Math.Sin(phase);
            return (-Math.Cos(phase + rate) / rate) + ((Math.Sin(phase + rate) - Math.Sin(phase)) / (rate * rate));
        }

        /// <summary>
        /// Integral over t in 0..1 of t·cos(phase + rate·t), by parts, with the limit
        /// 0.5·cos(phase) for small rate.
        /// </summary>
        private static double IxviToIntegralTCos(double phase, double rate)
        {
            if (Math.Abs(rate) <= 1e-8)
                return 0.5 * Math.Cos(phase);
            return (Math.Sin(phase + rate) / rate) + ((Math.Cos(phase + rate) - Math.Cos(phase)) / (rate * rate));
        }

        /// <summary>
        /// Antiderivative in v, at fixed u, of -cos v - cx·cos u·cos²v - cy·sin u·cos²v - cz·sin
        /// v·cos v. Paired with du along the boundary, Green's theorem turns it into the area
        /// integral over the sphere face.
        /// </summary>
        private static double IxviToSphericalBoundaryPrimitive(
            GeoPoint2D uv,
            double centerX,
            double centerY,
            double centerZ)
        {
            // Equals the integral of cos²v dv, which is v/2 + sin(2v)/4.
            double sinCosIntegral = 0.5 * uv.y + Math.Sin(2.0 * uv.y) * 0.25;
            return -Math.Sin(uv.y)
                   - centerX * Math.Cos(uv.x) * sinCosIntegral
                   - centerY * Math.Sin(uv.x) * sinCosIntegral
                   - centerZ * 0.5 * Math.Sin(uv.y) * Math.Sin(uv.y);
        }

        /// <summary>
        /// Adaptive Gauss–Kronrod over [t0,t1] for the sphere integrand, with a fixed depth limit
        /// of 16. Where an evaluation fails, that interval switches to the point-only midpoint
        /// scheme, which needs no derivatives.
        /// </summary>
        private static double IxviToIntegrateSphericalBoundaryCurve(
            ICurve2D curve,
            double t0,
            double t1,
            double centerX,
            double centerY,
            double centerZ,
            double tolerance,
            int depth)
        {
            if (!IxviToTryGaussKronrodSphericalBoundary(
                curve,
                t0,
                t1,
                centerX,
                centerY,
                centerZ,
                out double gaussValue,
                out double gaussError))
            {
                return IxviToIntegrateSphericalBoundaryCurveByPoints(
                    curve,
                    t0,
                    t1,
                    centerX,
                    centerY,
                    centerZ,
                    tolerance,
                    depth);
            }
            double scale = 1.0 + Math.Abs(gaussValue);
            // The same mixed absolute and relative acceptance test as the parametric integrator.
            if (depth >= 16 || gaussError <= tolerance * scale)
                return gaussValue;
            double mid = (t0 + t1) * 0.5;
            double childTolerance = tolerance * 0.5;
            return IxviToIntegrateSphericalBoundaryCurve(
                       curve,
                       t0,
                       mid,
                       centerX,
                       centerY,
                       centerZ,
                       childTolerance,
                       depth + 1) +
                   IxviToIntegrateSphericalBoundaryCurve(
                       curve,
                       mid,
                       t1,
                       centerX,
                       centerY,
                       centerZ,
                       childTolerance,
                       depth + 1);
        }

        /// <summary>
        /// Same 7/15-point Gauss–Kronrod step as IxviToTryGaussKronrodParametricVolume, but for the
        /// sphere integrand.
        /// </summary>
        private static bool IxviToTryGaussKronrodSphericalBoundary(
            ICurve2D curve,
            double t0,
            double t1,
            double centerX,
            double centerY,
            double centerZ,
            out double integral,
            out double error)
        {
            double[] nodes =
            {
                0.9914553711208126,
                0.9491079123427585,
                0.8648644233597691,
                0.7415311855993945,
                0.5860872354676911,
                0.4058451513773972,
                0.20778495500789848,
                0.0
            };
            double[] kronrodWeights =
            {
                0.022935322010529224,
                0.06309209262997856,
                0.10479001032225019,
                0.14065325971552592,
                0.1690047266392679,
                0.19035057806478542,
                0.20443294007529889,
                0.20948214108472782
            };
            double[] gaussWeights = { 0.1294849661688697, 0.27970539148927664, 0.3818300505051189, 0.4179591836734694 };
            integral = 0.0;
            error = double.PositiveInfinity;
            double center = (t0 + t1) * 0.5;
            double halfDelta = (t1 - t0) * 0.5;
            if (!IxviToTrySphericalBoundaryIntegrand(
                curve,
                center,
                centerX,
                centerY,
                centerZ,
                out double centerValue))
            {
                return false;
            }
            double kronrod = kronrodWeights[7] * centerValue;
            double gauss = gaussWeights[3] * centerValue;
            for (int i = 0; i < 7; i++)
            {
                double offset = halfDelta * nodes[i];
                if (!IxviToTrySphericalBoundaryIntegrand(
                    curve,
                    center - offset,
                    centerX,
                    centerY,
                    centerZ,
                    out double leftValue) ||
                    !IxviToTrySphericalBoundaryIntegrand(
                        curve,
                        center + offset,
                        centerX,
                        centerY,
                        centerZ,
                        out double rightValue))
                {
                    return false;
                }
                double pairSum = leftValue + rightValue;
                kronrod += kronrodWeights[i] * pairSum;
                if (i % 2 == 1)
                    gauss += gaussWeights[i / 2] * pairSum;
            }
            integral = halfDelta * kronrod;
            error = Math.Abs(halfDelta * (kronrod - gauss));
            return IxviToVolumeFinite(integral) && IxviToVolumeFinite(error);
        }

        /// <summary>
        /// Evaluates primitive·du/dt for the sphere pipeline. Projected dual-surface curves may
        /// supply the point and derivative through TrySphericalVolumePointDeriv. Any other curve,
        /// or a failed try, uses PointAt and DirectionAt.
        /// </summary>
        private static bool IxviToTrySphericalBoundaryIntegrand(
            ICurve2D curve,
            double parameter,
            double centerX,
            double centerY,
            double centerZ,
            out double value)
        {
            value = 0.0;
            try
            {
                GeoPoint2D uv;
                GeoVector2D dUV;
                if (!(curve is InterpolatedDualSurfaceCurve.ProjectedCurve projected) ||
                    !projected.TrySphericalVolumePointDeriv(parameter, out uv, out dUV))
                {
                    uv = curve.PointAt(parameter);
                    dUV = curve.DirectionAt(parameter);
                }
                value = IxviToSphericalBoundaryPrimitive(
                     uv,
                     centerX,
                     centerY,
                     centerZ) * dUV.x;
                return IxviToVolumeFinite(value);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Derivative-free fallback: the primitive at interval midpoints is weighted by differences
        /// of u between sampled points. A coarse one-interval estimate is compared with a fine
        /// two-interval one, and the interval is bisected until they agree or depth 24 is reached.
        /// </summary>
        private static double IxviToIntegrateSphericalBoundaryCurveByPoints(
            ICurve2D curve,
            double t0,
            double t1,
            double centerX,
            double centerY,
            double centerZ,
            double tolerance,
            int depth)
        {
            double mid = (t0 + t1) * 0.5;
            double quarter1 = (t0 + mid) * 0.5;
            double quarter2 = (mid + t1) * 0.5;
            GeoPoint2D uv0 = curve.PointAt(t0);
            GeoPoint2D uv1 = curve.PointAt(mid);
            GeoPoint2D uv2 = curve.PointAt(t1);
            // One midpoint sample times the total change in u over the interval.
            double coarse = IxviToSphericalBoundaryPrimitive(uv1, centerX, centerY, centerZ) * (uv2.x - uv0.x);
            double fine =
                IxviToSphericalBoundaryPrimitive(
                    curve.PointAt(quarter1),
                    centerX,
                    centerY,
                    centerZ) * (uv1.x - uv0.x) +
                IxviToSphericalBoundaryPrimitive(
                    curve.PointAt(quarter2),
                    centerX,
                    centerY,
                    centerZ) * (uv2.x - uv1.x);
            // fine + (fine - coarse)/3 is a Richardson correction that cancels the leading error
            // term of the halved step.
            if (depth >= 24 || Math.Abs(fine - coarse) <= tolerance * (1.0 + Math.Abs(fine)))
                return fine + (fine - coarse) / 3.0;
            return IxviToIntegrateSphericalBoundaryCurveByPoints(curve, t0, mid, centerX, centerY, centerZ, tolerance * 0.5, depth + 1) +
                   IxviToIntegrateSphericalBoundaryCurveByPoints(curve, mid, t1, centerX, centerY, centerZ, tolerance * 0.5, depth + 1);
        }

        /// <summary>
        /// Volume of an ellipse-revolution face whose outline is the full parameter rectangle,
        /// found by 8-point Gauss–Legendre integration refined until two successive orders agree.
        /// Faces with holes, spline outline curves, non-rectangular outlines or spans above one
        /// full turn are rejected.
        /// </summary>
        private static bool IxviToTryRectangularEllipseRevolutionVolume(Face face, out double volume)
        {
            volume = 0.0;
            ISurface surface = face?.Surface;
            SurfaceOfRevolution revolution = surface as SurfaceOfRevolution;
            if (revolution == null || !(revolution.BasisCurve is Ellipse) || face.HoleCount != 0)
                return false;
            try
            {
                // Both spans must be positive and at most 2π (plus eps), because the parameters
                // are angles.
                BoundingRect bounds = face.Area.GetExtent();
                if (!IxviToVolumeFinite(bounds.Width) ||
                    !IxviToVolumeFinite(bounds.Height) ||
                    bounds.Width <= 0.0 ||
                    bounds.Height <= 0.0 ||
                    bounds.Width > Math.PI * 2.0 + Precision.eps ||
                    bounds.Height > Math.PI * 2.0 + Precision.eps)
                {
                    return false;
                }
                if (face.OutlineEdges.Any(edge => edge.Curve3D is BSpline || edge.Curve3D is BSpline2D))
                    return false;
                // The rectangle test plus the signed loop area matching width·height within
                // max(1e-12, 1e-10·area) confirm the outline covers the whole box. The sign of the
                // area gives the loop orientation.
                if (!IxviToNurbsOutlineIsRectangle(face, bounds))
                    return false;
                if (!IxviToTryPlanarLoopArea(face, face.OutlineEdges, out double signedArea))
                    return false;
                double expectedArea = bounds.Width * bounds.Height;
                if (Math.Abs(Math.Abs(signedArea) - expectedArea) > Math.Max(1e-12, expectedArea * 1e-10))
                    return false;
                // 8-point Gauss–Legendre abscissae and weights on [-1,1]; the weights sum to 2.
                double[] nodes =
                {
                    -0.9602898564975363,
                    -0.7966664774136267,
                    -0.525532409916329,
                    -0.1834346424956498,
                    0.1834346424956498,
                    0.525532409916329,
                    0.7966664774136267,
                    0.9602898564975363
                };
                double[] weights =
                {
                    0.1012285362903763,
                    0.2223810344533745,
                    0.3137066458778873,
                    0.362683783378362,
                    0.362683783378362,
                    0.3137066458778873,
                    0.2223810344533745,
                    0.1012285362903763
                };
                double previous = IxviToTryEvaluateRectangularEllipseRevolutionVolume(
                    revolution,
                    bounds,
                    1,
                    nodes,
                    weights);
                // Orders 1, 2, 4 and 8 are compared pairwise. Convergence needs two successive
                // results within 1e-11 relative, so the face fails if order 8 still differs from
                // order 4.
                for (int order = 2; order <= 8; order *= 2)
                {
                    double current = IxviToTryEvaluateRectangularEllipseRevolutionVolume(
                        revolution,
                        bounds,
                        order,
                        nodes,
                        weights);
                    if (!IxviToVolumeFinite(current) || !IxviToVolumeFinite(previous))
                        return false;
                    if (Math.Abs(current - previous) <= 1e-11 * Math.Max(1.0, Math.Abs(current)))
                    {
                        // A clockwise outline (negative signed area) flips the sign of the result.
                        volume = signedArea < 0.0 ? -current : current;
                        return true;
                    }
                    previous = current;
                }
            }
            catch
            {
            }
            // Exceptions and non-convergence both end here with volume 0.
            return false;
        }

        /// <summary>
        /// Ellipse-revolution face with arbitrary trimming, through the boundary integrator. The
        /// antiderivative in u is built from the meridian at u = 0, so the rotation angle enters
        /// only through the u, sin u and cos u terms.
        /// </summary>
        private static bool IxviToTryTrimmedEllipseRevolutionVolume(Face face, out double volume)
        {
            volume = 0.0;
            ISurface surface = face?.Surface;
            SurfaceOfRevolution revolution = surface as SurfaceOfRevolution;
            if (revolution == null || !(revolution.BasisCurve is Ellipse))
                return false;
            try
            {
                // The axis is normalised so that the projections below measure plain components
                // along it.
                GeoVector axis = revolution.Axis.Normalized;
                GeoVector origin = revolution.Location - GeoPoint.Origin;
                if (!IxviToTryIntegrateParametricVolumeFace(
                    face,
                    uv =>
                    {
                        // Derivatives are evaluated at u = 0 for the boundary point's v. The u
                        // dependence is added analytically in the returned expression.
                        revolution.DerivationAt(new GeoPoint2D(0.0, uv.y), out GeoPoint basePoint, out GeoVector dU, out GeoVector dV);
                        GeoVector dUV = dU ^ dV;
                        double axisProjection = dUV * axis;
                        double moment = (basePoint - revolution.Location) * dUV + origin * axis * axisProjection;
                        double radialProjection = origin * (dUV - (axisProjection * axis));
                        double normalProjection = origin * (axis ^ dUV);
                        return moment * uv.x + radialProjection * Math.Sin(uv.x) - normalProjection * Math.Cos(uv.x);
                    },
                    out double doubledVolume))
                {
                    return false;
                }
                // Applies the divergence theorem's 1/3.
                volume = doubledVolume / 3.0;
                return IxviToVolumeFinite(volume);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Exact-degree volume for untrimmed-rectangle, non-periodic, uniform-weight NURBS faces.
        /// It sums P·(dU×dV)/3 over every knot cell in the face box with an 8×8 Gauss–Legendre
        /// grid.
        /// </summary>
        private static bool IxviToTryRectangularPolynomialNurbsFaceVolume(Face face, out double volume)
        {
            volume = 0.0;
            NurbsSurface surface = face?.Surface as NurbsSurface;
            // With 8 Gauss points, polynomials up to degree 15 per direction integrate exactly.
            // For degree p, P·(dU×dV) has degree at most 3p - 1, which is 14 for p = 5, so degrees
            // above 5 are rejected.
            if (surface == null || surface.IsUPeriodic || surface.IsVPeriodic || face.HoleCount != 0 ||
                surface.UDegree < 1 || surface.VDegree < 1 || surface.UDegree > 5 || surface.VDegree > 5)
            {
                return false;
            }
            try
            {
                // Equal weights cancel in the rational form, leaving a polynomial surface. That is
                // what makes the Gauss rule exact.
                if (!IxviToNurbsHasUniformWeights(surface))
                    return false;
                BoundingRect bounds = face.Area.GetExtent();
                double width = bounds.Width;
                double height = bounds.Height;
                if (!IxviToVolumeFinite(width) || !IxviToVolumeFinite(height) || width <= Precision.eps || height <= Precision.eps)
                    return false;
                if (!IxviToNurbsOutlineIsRectangle(face, bounds))
                    return false;
                if (!IxviToTryPlanarLoopArea(face, face.OutlineEdges, out double signedArea))
                    return false;
                double expectedArea = width * height;
                double areaTolerance = Math.Max(1e-12, expectedArea * 1e-10);
                if (Math.Abs(Math.Abs(signedArea) - expectedArea) > areaTolerance)
                    return false;
                // Knot breaks inside the box split the integration into cells where the surface is
                // a single polynomial piece. A null result rejects the face.
                double[] uBreaks = IxviToNurbsIntegrationBreaks(surface.UKnots, bounds.Left, bounds.Right);
                double[] vBreaks = IxviToNurbsIntegrationBreaks(surface.VKnots, bounds.Bottom, bounds.Top);
                if (uBreaks == null || vBreaks == null)
                    return false;
                double[] nodes =
                {
                    -0.9602898564975363,
                    -0.7966664774136267,
                    -0.525532409916329,
                    -0.1834346424956498,
                    0.1834346424956498,
                    0.525532409916329,
                    0.7966664774136267,
                    0.9602898564975363
                };
                double[] weights =
                {
                    0.1012285362903763,
                    0.2223810344533745,
                    0.3137066458778873,
                    0.362683783378362,
                    0.362683783378362,
                    0.3137066458778873,
                    0.2223810344533745,
                    0.1012285362903763
                };
                double integral = 0.0;
                double compensation = 0.0;
                for (int u = 0; u + 1 < uBreaks.Length; u++)
                {
                    double u0 = uBreaks[u];
                    double u1 = uBreaks[u + 1];
                    double uMid = (u0 + u1) * 0.5;
                    double uHalf = (u1 - u0) * 0.5;
                    if (uHalf <= 0.0)
                        continue;
                    for (int v = 0; v + 1 < vBreaks.Length; v++)
                    {
                        double v0 = vBreaks[v];
                        double v1 = vBreaks[v + 1];
                        double vMid = (v0 + v1) * 0.5;
                        double vHalf = (v1 - v0) * 0.5;
                        if (vHalf <= 0.0)
                            continue;
                        // uHalf·vHalf maps the [-1,1]² rule onto the cell, and the /3 is the
                        // divergence-theorem factor. Example: a 0.5×0.2 cell gives 0.25·0.1/3 ≈
                        // 0.00833.
                        double jacobianScale = uHalf * vHalf / 3.0;
                        for (int i = 0; i < nodes.Length; i++)
                        {
                            double uu = uMid + uHalf * nodes[i];
                            for (int j = 0; j < nodes.Length; j++)
                            {
                                double vv = vMid + vHalf * nodes[j];
                                // A non-finite point or derivative at any node rejects the whole
                                // face instead of skipping the node.
                                surface.DerivationAt(new GeoPoint2D(uu, vv), out GeoPoint point, out GeoVector dU, out GeoVector dV);
                                if (!IxviToVolumeFinite(point) || !IxviToVolumeFinite(dU.x) || !IxviToVolumeFinite(dU.y) || !IxviToVolumeFinite(dU.z) ||
                                    !IxviToVolumeFinite(dV.x) || !IxviToVolumeFinite(dV.y) || !IxviToVolumeFinite(dV.z))
                                {
                                    return false;
                                }
                                double contribution = (point - GeoPoint.Origin) * (dU ^ dV) * weights[i] * weights[j] * jacobianScale;
                                if (!IxviToVolumeFinite(contribution))
                                    return false;
                                // Kahan-compensated accumulation across all cells and nodes, as in
                                // the B-spline span loop.
                                double correctedContribution = contribution - compensation;
                                double newIntegral = integral + correctedContribution;
                                compensation = (newIntegral - integral) - correctedContribution;
                                integral = newIntegral;
                            }
                        }
                    }
                }
                // A clockwise outline flips the sign, matching the orientation convention of the
                // boundary-integral methods.
                volume = signedArea < 0.0 ? -integral : integral;
                return IxviToVolumeFinite(volume);
            }
            catch
            {
                volume = 0.0;
                return false;
            }
        }
    }
}
