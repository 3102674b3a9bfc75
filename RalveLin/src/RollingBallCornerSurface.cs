/*
 * Evaluates a corner blend surface as a circular arc of fixed radius around a centre that moves
 * along a 3D trajectory. At each V the arc runs from the direction of the contact point on the
 * common support to the direction of the pole, using spherical interpolation, and radius scales it
 * out from the centre. CenterData supplies the centre and contact parameters for a V. SectionData
 * turns them into unit directions and their angle, and PointAt, UDirection, VDirection and
 * GetNormal build on those. A copy made with offset continuation also refines centres onto the
 * intersection of the offset support and the sphere about the pole, and extrapolates past V 0..1;
 * the nested exact contact curve and the offset-contact queries use such a copy.
 */
using System;
using System.Runtime.Serialization;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin;

/// <summary>
/// A rolling ball of invariant radius whose centre moves along a supplied trajectory.
/// U runs along the circular arc from the common support towards the pole and V follows
/// the trajectory.
/// </summary>
[Serializable]
internal sealed class RollingBallCornerSurface : GeneralSweptCurve, ISerializable
{
    /// <summary>
    /// 3D path of the ball centre over V 0..1; its start point seeds the base sweep's initial
    /// section.
    /// </summary>
    private ICurve centerCurve;
    /// <summary>
    /// Surface touched on the contact side; commonCenterPCurve gives the contact parameters on it
    /// for each V.
    /// </summary>
    private ISurface commonSupport;
    /// <summary>
    /// Curve in commonSupport's parameter space, read at the same V as centerCurve to give the
    /// contact (u,v).
    /// </summary>
    private ICurve2D commonCenterPCurve;
    /// <summary>
    /// Point the arc turns towards; in continuation mode the centre is held at distance radius from
    /// it.
    /// </summary>
    private GeoPoint pole;
    /// <summary>
    /// Arc radius; construction requires it to be above Precision.eps, and GetModified and Modify
    /// scale it by the transformation factor.
    /// </summary>
    private double radius;
    /// <summary>
    /// When set, U is read as 1-U in PointAt, UDirection and VDirection; ReverseOrientation toggles
    /// it.
    /// </summary>
    private bool reverseU;
    /// <summary>
    /// When set, U and V are not clamped to 0..1, and CenterData refines or extrapolates centres on
    /// the offset/sphere locus.
    /// </summary>
    private bool continueForOffset;

    /// <summary>
    /// Returns a clone with continuation switched on and leaves this surface unchanged.
    /// </summary>
    internal RollingBallCornerSurface WithOffsetContinuation()
    {
        RollingBallCornerSurface result = (RollingBallCornerSurface)Clone();
        result.continueForOffset = true;
        return result;
    }

    internal bool TryGetOffsetContactParameter(double boundaryU, double v,
        double offset, ISurface target, out GeoPoint2D uv)
    {
        uv = GeoPoint2D.Origin;
        // Only the U edge that PointAt maps to the contact direction qualifies: U 0, or U 1 when
        // reverseU is set.
        if (Math.Abs(boundaryU - (reverseU ? 1.0 : 0.0)) > 1e-8) return false;
        // The offset sign is fixed once, at V 0.5. If this surface's normal on the contact edge
        // opposes the support normal at the contact point, the offset goes the other way.
        CenterData(0.5, out _, out GeoPoint2D supportUv, out _, out _);
        double sign = GetNormal(new GeoPoint2D(reverseU ? 1.0 : 0.0, 0.5)) *
            commonSupport.GetNormal(supportUv) < 0 ? -1 : 1;
        ISurface support = commonSupport.GetOffsetSurface(sign * offset);
        BoundingRect bounds = new BoundingRect(-1, -1, 1, 1);
        // Target must match the signed offset of the support over the -1..1 box; the match also
        // yields the 2D map from support parameters to target parameters.
        if (!support.SameGeometry(bounds, target, bounds, 1e-7, out ModOp2D transform))
        {
            return false;
        }
        // Contact parameters at V are mapped into target space and accepted only if both surfaces
        // give points within 1e-8; with an identity map this compares the offset support and the
        // target at the same uv.
        CenterData(v, out _, out GeoPoint2D targetUv, out _, out _);
        uv = transform * targetUv;
        return (support.PointAt(targetUv) | target.PointAt(uv)) < 1e-8;
    }

    internal bool TryGetOffsetContactCurve(double boundaryU,
        double from, double to, double offset, ISurface target,
        out ICurve2D curve)
    {
        curve = null;
        // Both ends must lie in 0..1 and each must pass the single-parameter test; any failure
        // leaves curve null.
        if (from < 0 || from > 1 || to < 0 || to > 1 ||
            !TryGetOffsetContactParameter(boundaryU, from, offset, target,
                out _) ||
            !TryGetOffsetContactParameter(boundaryU, to, offset, target,
                out _))
        {
            return false;
        }
        BoundingRect bounds = new BoundingRect(-1, -1, 1, 1);
        // Recomputes the same sign and support-to-target map, since the single-parameter test
        // returns only the uv.
        CenterData(0.5, out _, out GeoPoint2D supportUv, out _, out _);
        double sign = GetNormal(new GeoPoint2D(reverseU ? 1.0 : 0.0, 0.5)) *
            commonSupport.GetNormal(supportUv) < 0 ? -1 : 1;
        if (!commonSupport.GetOffsetSurface(sign * offset).SameGeometry(
            bounds, target, bounds, 1e-7, out ModOp2D transform))
        {
            return false;
        }
        // Exact contact curve on a continuing copy, restricted to from..to, then carried into
        // target parameters by the map.
        curve = Border.GetIndependentlyModifiedCurve(new Curve2DInterval(
            new ExactContactCurve(this), from, to), transform);
        return curve != null;
    }

    /// <summary>
    /// CreateInitialSection validates the input and builds the V 0 arc for the base sweep before
    /// any corner field is stored. The fields are then assigned and RebuildDerivedData runs.
    /// </summary>
    internal RollingBallCornerSurface(ICurve centerCurve, ISurface commonSupport,
        ICurve2D commonCenterPCurve, GeoPoint pole, double radius)
        : base(CreateInitialSection(centerCurve, commonSupport, commonCenterPCurve, pole, radius),
            centerCurve, true)
    {
        this.centerCurve = centerCurve;
        this.commonSupport = commonSupport;
        this.commonCenterPCurve = commonCenterPCurve;
        this.pole = pole;
        this.radius = radius;
        RebuildDerivedData();
    }

    /// <summary>
    /// Restores the corner fields under the names GetObjectData writes, after the base restores its
    /// sweep data.
    /// </summary>
    private RollingBallCornerSurface(SerializationInfo info, StreamingContext context)
        : base(info, context)
    {
        centerCurve = (ICurve)info.GetValue("CornerCenterCurve", typeof(ICurve));
        commonSupport = (ISurface)info.GetValue("CornerCommonSupport", typeof(ISurface));
        commonCenterPCurve = (ICurve2D)info.GetValue("CornerCommonPCurve", typeof(ICurve2D));
        pole = (GeoPoint)info.GetValue("CornerPole", typeof(GeoPoint));
        radius = info.GetDouble("CornerRadius");
        // Both flags are optional in the stream. A missing entry makes GetBoolean throw
        // SerializationException, and the flag falls back to false.
        try { reverseU = info.GetBoolean("CornerReverseU"); }
        catch (SerializationException) { reverseU = false; }
        try { continueForOffset = info.GetBoolean("CornerContinueForOffset"); }
        catch (SerializationException) { continueForOffset = false; }
    }

    /// <summary>
    /// Builds the full 0..1 arc at the start of the trajectory. Null parts, or a radius not above
    /// Precision.eps (including NaN), throw ArgumentException.
    /// </summary>
    private static Ellipse CreateInitialSection(ICurve centerCurve, ISurface commonSupport,
        ICurve2D commonCenterPCurve, GeoPoint pole, double radius)
    {
        if (centerCurve == null || commonSupport == null ||
            commonCenterPCurve == null || !(radius > Precision.eps))
        {
            throw new ArgumentException("Invalid rolling-ball corner definition.");
        }
        GeoPoint center = centerCurve.StartPoint;
        GeoPoint common = commonSupport.PointAt(commonCenterPCurve.StartPoint);
        return CreateSection(center, common, pole, radius, 0, 1);
    }

    /// <summary>
    /// Arc about center in the plane of the unit directions to commonPoint and pole, with x along
    /// the contact direction and y turned towards the pole. umin and umax are fractions of the
    /// angle between them: directions (1,0,0) and (0,1,0) give angle pi/2, and 0..1 yields a
    /// quarter arc from 0 sweeping pi/2.
    /// </summary>
    private static Ellipse CreateSection(GeoPoint center, GeoPoint commonPoint,
        GeoPoint pole, double radius, double umin, double umax)
    {

        GeoVector first = commonPoint - center;
        GeoVector second = pole - center;
        // A contact point or pole at the centre leaves no direction to normalise.
        if (first.IsNullVector() || second.IsNullVector())
        {
            throw new InvalidOperationException("Degenerate rolling-ball corner section.");
        }
        first.Norm();
        second.Norm();
        GeoVector normal = first ^ second;
        // Parallel directions leave no plane for the arc.
        if (normal.IsNullVector())
        {
            throw new InvalidOperationException("Collinear rolling-ball corner section.");
        }
        normal.Norm();
        GeoVector yAxis = normal ^ first;
        yAxis.Norm();
        // The dot product is clamped to -1..1 so rounding cannot push Acos out of its domain into
        // NaN.
        double angle = Math.Acos(Math.Max(-1, Math.Min(1, first * second)));
        // Angles near 0 or pi are rejected; the negated comparison also rejects NaN.
        if (!(angle > Precision.eps) || angle >= Math.PI - Precision.eps)
        {
            throw new InvalidOperationException("Invalid rolling-ball corner angle.");
        }
        Ellipse result = Ellipse.Construct();
        result.SetArcPlaneCenterRadiusAngles(new Plane(center, first, yAxis),
            center, radius, umin * angle, (umax - umin) * angle);
        return result;
    }

    /// <summary>
    /// Yields, for a V, the centre, the contact parameters on commonSupport, and their
    /// V-derivatives. Without continuation, V is clamped and both curves are read directly. With
    /// continuation, in-range stations are refined onto the intersection of the support offset by
    /// radius and the sphere about the pole; out-of-range V is extrapolated from the nearer end,
    /// then refined.
    /// </summary>
    private void CenterData(double v, out GeoPoint center, out GeoPoint2D commonUv,
        out GeoVector derivative, out GeoVector2D commonDerivative)
    {
        // NaN also enters this branch, because both comparisons fail.
        if (continueForOffset && !(v >= 0 && v <= 1))
        {
            // V -0.1 starts from station 0 with step -0.1; V 1.2 starts from station 1 with step
            // 0.2.
            double station = v < 0 ? 0 : 1;
            GeoPoint lockedCenter = centerCurve.PointAt(station);
            GeoVector lockedDerivative = centerCurve.DirectionAt(station);
            GeoPoint2D lockedCommon = commonCenterPCurve.PointAt(station);
            // The offset side follows the side of the support the end centre lies on, measured
            // along the support normal.
            double side = (lockedCenter - commonSupport.PointAt(lockedCommon)) *
                commonSupport.GetNormal(lockedCommon) < 0 ? -1 : 1;
            ISurface support = commonSupport.GetOffsetSurface(side * radius);
            SphericalSurface sphere = new SphericalSurface(pole,
                radius * GeoVector.XAxis, radius * GeoVector.YAxis,
                radius * GeoVector.ZAxis);
            // First-order predictions of contact parameters and centre, used as starting values
            // for refinement.
            commonUv = lockedCommon + (v - station) * commonCenterPCurve.DirectionAt(station);
            GeoPoint predicted = lockedCenter + (v - station) * lockedDerivative;
            GeoPoint2D guess = sphere.PositionOf(predicted);
            // Throws if the prediction moved more than twice the radius, if refinement fails, or
            // if the result lies more than 1e-8 off the offset support or the sphere.
            if ((predicted | lockedCenter) > 2 * radius ||
                !InterpolatedDualSurfaceCurve.TryRefineStation(support, sphere,
                    predicted, lockedDerivative, ref commonUv, ref guess,
                    out center, 1e-10) ||
                (support.PointAt(commonUv) | center) > 1e-8 ||
                Math.Abs((center | pole) - radius) > 1e-8)
            {
                throw new SurfaceContinuationException(
                    "Corner continuation left its exact offset/sphere locus.");
            }
            // The intersection curve is tangent to both surfaces, so its direction is the support
            // normal crossed with the radial vector from the pole.
            GeoVector normal = support.GetNormal(commonUv);
            GeoVector inclination = normal ^ center - pole;
            // This speed is the tangent's component along the end derivative; near zero, the
            // scaling below would blow up.
            double parameterSpeed = inclination * lockedDerivative;
            if (Math.Abs(parameterSpeed) < 1e-12)
            {
                throw new SurfaceContinuationException(
                    "Corner continuation is singular.");
            }
            // Scales the tangent so its dot product with the end derivative equals that
            // derivative's squared length.
            derivative = lockedDerivative * lockedDerivative / parameterSpeed *
                inclination;
            // Solves the 2x2 first-fundamental-form system for parameter rates. With orthonormal U
            // and V directions, g11 = g22 = 1, g12 = 0 and den = 1, so the rates are the plain dot
            // products.
            GeoVector uSupport = support.UDirection(commonUv);
            GeoVector vSupport = support.VDirection(commonUv);
            double g11 = uSupport * uSupport, g12 = uSupport * vSupport,
                g22 = vSupport * vSupport,
                den = g11 * g22 - g12 * g12;
            commonDerivative = new GeoVector2D(
                (derivative * uSupport * g22 - derivative * vSupport * g12) / den,
                (derivative * vSupport * g11 - derivative * uSupport * g12) / den);
            return;
        }
        // V outside 0..1 is clamped here, so V 1.3 reads both curves at 1.
        v = Math.Clamp(v, 0, 1);
        center = centerCurve.PointAt(v);
        commonUv = commonCenterPCurve.PointAt(v);
        derivative = centerCurve.DirectionAt(v);
        commonDerivative = commonCenterPCurve.DirectionAt(v);
        if (!continueForOffset)
        {
            return;
        }
        // The side of the support the centre lies on picks the sign of the radius offset.
        double residual = (center - commonSupport.PointAt(commonUv)) *
            commonSupport.GetNormal(commonUv);
        ISurface offsetSupport = commonSupport.GetOffsetSurface(residual < 0 ? -radius : radius);
        SphericalSurface poleSphere = new SphericalSurface(pole, radius * GeoVector.XAxis,
            radius * GeoVector.YAxis, radius * GeoVector.ZAxis);
        GeoPoint2D startUv = poleSphere.PositionOf(center);
        GeoPoint refined;
        // Refines the station onto the offset-support/sphere intersection and throws
        // InvalidOperationException on failure.
        if (!InterpolatedDualSurfaceCurve.TryRefineStation(offsetSupport, poleSphere,
            center, derivative, ref commonUv, ref startUv, out refined, 1e-11))
        {
            throw new InvalidOperationException("Corner offset station refinement failed.");
        }
        // The centre is re-evaluated from the refined support parameters and must lie within 1e-9
        // of the sphere; the derivatives stay those of the input curves.
        center = offsetSupport.PointAt(commonUv);
        if (Math.Abs((center | pole) - radius) > 1e-9)
        {
            throw new InvalidOperationException("Corner offset sphere residual.");
        }
    }

    /// <summary>
    /// Turns the centre data for V into unit directions towards the contact point and the pole,
    /// plus their angle and its sine, which PointAt, UDirection and VDirection share.
    /// </summary>
    private void SectionData(double v, out GeoPoint center, out GeoPoint commonPoint,
        out GeoVector commonDirection, out GeoVector poleDirection,
        out double angle, out double sinAngle)
    {
        CenterData(v, out center, out GeoPoint2D commonUv, out _, out _);
        commonPoint = commonSupport.PointAt(commonUv);
        commonDirection = commonPoint - center;
        poleDirection = pole - center;
        if (commonDirection.IsNullVector() || poleDirection.IsNullVector())
        {
            throw new InvalidOperationException("Degenerate rolling-ball corner rail.");
        }
        commonDirection.Norm();
        poleDirection.Norm();
        angle = Math.Acos(Math.Max(-1, Math.Min(1, commonDirection * poleDirection)));
        sinAngle = Math.Sin(angle);
    }

    /// <summary>
    /// Spherical interpolation between the two directions: u 0 gives the contact direction, u 1 the
    /// pole direction. For angle pi/2 and u 0.5, both weights are sin(pi/4)/1 ≈ 0.707. The point is
    /// the centre plus radius along the result.
    /// </summary>
    public override GeoPoint PointAt(GeoPoint2D uv)
    {
        // Continuation skips clamping so the arc extends past its ends; reversal is applied after
        // clamping.
        double u = continueForOffset ? uv.x : Math.Clamp(uv.x, 0, 1);
        if (reverseU) u = 1.0 - u;
        SectionData(uv.y, out GeoPoint center, out _, out GeoVector first, out GeoVector second,
            out double angle, out double sinAngle);
        GeoVector direction;
        // A tiny sine would make the slerp weights divide by almost zero, so a normalised linear
        // blend stands in.
        if (Math.Abs(sinAngle) <= 1e-12)
        {
            direction = (1.0 - u) * first + u * second; direction.NormIfNotNull();
        }
        else
        {
            direction = (Math.Sin((1.0 - u) * angle) / sinAngle) * first +
                (Math.Sin(u * angle) / sinAngle) * second; direction.NormIfNotNull();
        }
        return center + radius * direction;
    }

    /// <summary>
    /// Analytic U-derivative of PointAt: differentiating the slerp weights gives angle/sin times
    /// (-cos((1-u)angle) first + cos(u angle) second). The sign flips with reverseU because U
    /// enters as 1-U.
    /// </summary>
    public override GeoVector UDirection(GeoPoint2D uv)
    {
        double u = continueForOffset ? uv.x : Math.Clamp(uv.x, 0, 1);
        if (reverseU)
        {
            u = 1.0 - u;
        }
        SectionData(uv.y, out _, out _, out GeoVector first, out GeoVector second, out double angle,
            out double sinAngle);
        // A tiny sine uses the linear blend's derivative, second minus first, scaled by radius.
        if (Math.Abs(sinAngle) <= 1e-12)
        {
            return (reverseU ? -radius : radius) * (second - first);
        }
        return (reverseU ? -radius : radius) * angle / sinAngle *
            (-Math.Cos((1.0 - u) * angle) * first + Math.Cos(u * angle) * second);
    }

    /// <summary>
    /// V-derivative at fixed U: the centre's velocity combined with the turning of both unit
    /// directions and the change of the angle between them.
    /// </summary>
    public override GeoVector VDirection(GeoPoint2D uv)
    {
        double u = continueForOffset ? uv.x : Math.Clamp(uv.x, 0, 1);
        double v = continueForOffset ? uv.y : Math.Clamp(uv.y, 0, 1);
        if (reverseU) u = 1.0 - u;
        SectionData(v, out GeoPoint sectionCenter, out GeoPoint commonPoint, out GeoVector first,
            out GeoVector second, out double angle, out double sin);
        // A tiny or NaN sine falls back to a central difference over V ±1e-5, cut to 0..1, or a
        // null vector if the cut interval collapses; at V 0 the samples are 0 and 1e-5.
        if (!(Math.Abs(sin) > 1e-8))
        {
            double lower = Math.Max(0, uv.y - 1e-5), upper = Math.Min(1, uv.y + 1e-5);
            return upper - lower <= 1e-12 ? GeoVector.NullVector :
                (PointAt(new GeoPoint2D(uv.x, upper)) - PointAt(new GeoPoint2D(uv.x, lower))) / (upper - lower);
        }

        GeoPoint2D commonUv;
        GeoVector centerDerivative, commonCenter, poleCenter, commonDeriv;
        GeoVector2D commonDerivParam;
        CenterData(v, out _, out commonUv, out centerDerivative, out commonDerivParam);
        // Contact point velocity in 3D, from its parameter rates and the support's U and V
        // directions.
        commonDeriv = commonDerivParam.x * commonSupport.UDirection(commonUv) +
            commonDerivParam.y * commonSupport.VDirection(commonUv);
        // Derivative of a normalised vector: velocity with its component along the unit direction
        // removed, divided by the distance. The pole is fixed, so its direction changes only
        // through the centre.
        commonCenter = commonDeriv - centerDerivative; commonCenter =
            (commonCenter - commonCenter * first * first) / (commonPoint | sectionCenter);
        poleCenter = -centerDerivative; poleCenter = (poleCenter - poleCenter * second * second) /
            (pole | sectionCenter);
        // From angle = acos(first·second): d angle = -(first'·second + first·second')/sin.
        double angleDerivative = -(commonCenter * second + first * poleCenter) / sin;
        double sinU = Math.Sin((1.0 - u) * angle), sinV = Math.Sin(u * angle), cos = Math.Cos(angle);
        // Quotient-rule derivatives of sin((1-u)angle)/sin(angle) and sin(u angle)/sin(angle) with
        // respect to the angle, times d angle/dV.
        double sinUDerivative = ((1.0 - u) * Math.Cos((1.0 - u) * angle) * sin -
            sinU * cos) * angleDerivative / (sin * sin);
        double sinVDerivative = (u * Math.Cos(u * angle) * sin - sinV * cos) *
            angleDerivative / (sin * sin);
        GeoVector slerp = (sinU / sin) * first + (sinV / sin) * second;
        GeoVector slerpDerivative = sinUDerivative * first +
            (sinU / sin) * commonCenter + sinVDerivative * second +
            (sinV / sin) * poleCenter;
        // Derivative of slerp/|slerp|: the component along the slerp is removed and the rest
        // divided by its length, then scaled by radius and added to the centre velocity.
        double n = slerp.Length; slerp /= n;
        return centerDerivative + radius * (slerpDerivative - slerpDerivative * slerp * slerp) / n;
    }

    /// <summary>
    /// Constant-U curve from vmin to vmax, traced on this surface along a 2D line.
    /// </summary>
    public override ICurve FixedU(double u, double vmin, double vmax) =>
        new SurfaceCurve(this, new Line2D(new GeoPoint2D(u, vmin), new GeoPoint2D(u, vmax)));

    /// <summary>
    /// Radial vector from the centre to the point, returned unnormalised. Its orientation is
    /// settled per V by one test at U 0.5: if U×V there points against the radial reference, the
    /// result is negated.
    /// </summary>
    public override GeoVector GetNormal(GeoPoint2D uv)
    {
        double vParameter = continueForOffset ? uv.y : Math.Clamp(uv.y, 0, 1);
        GeoPoint2D sample = new GeoPoint2D(0.5, vParameter);
        CenterData(vParameter, out GeoPoint center, out _, out _, out _);
        GeoVector normal = PointAt(uv) - center;
        GeoVector reference = PointAt(sample) - center;
        GeoVector surfaceNormal = UDirection(sample) ^ VDirection(sample);
        if (surfaceNormal * reference < 0) normal = -normal;
        return normal;
    }

    /// <summary>
    /// Constant-V arc from umin to umax, built through Make3dCurve.
    /// </summary>
    public override ICurve FixedV(double v, double umin, double umax) =>
        Make3dCurve(new Line2D(new GeoPoint2D(umin, v), new GeoPoint2D(umax, v)));

    /// <summary>
    /// A null 2D curve gives null; otherwise the surface curve holds a clone of the argument.
    /// </summary>
    public override ICurve Make3dCurve(ICurve2D curve2d)
    {
        return curve2d == null ? null : new SurfaceCurve(this, curve2d.Clone());
    }

    /// <summary>
    /// The returned map sends old (u,v) to (1-u,v): Scale gives (-u,v), then Translate adds 1, so u
    /// 0.25 becomes 0.75.
    /// </summary>
    public override ModOp2D ReverseOrientation()
    {
        reverseU = !reverseU;
        InvalidateSecondaryData();
        return ModOp2D.Translate(1, 0) * ModOp2D.Scale(-1, 1);
    }

    /// <summary>
    /// Builds from clones of the curves and support, then copies both flags through the initializer
    /// once the constructor has run.
    /// </summary>
    public override ISurface Clone() => new RollingBallCornerSurface(
        centerCurve.Clone(), commonSupport.Clone(), commonCenterPCurve.Clone(), pole, radius)
        { reverseU = reverseU, continueForOffset = continueForOffset };

    /// <summary>
    /// Transforms the centre curve, support and pole and scales the radius; the contact curve is
    /// kept and read in the modified support's parameters.
    /// </summary>
    public override ISurface GetModified(ModOp m) => new RollingBallCornerSurface(
        centerCurve.CloneModified(m), commonSupport.GetModified(m),
        commonCenterPCurve.Clone(), m * pole, radius * m.Factor)
        { reverseU = reverseU, continueForOffset = continueForOffset };

    /// <summary>
    /// In-place counterpart of GetModified that keeps the contact curve and flags and resets the
    /// base sweep from a freshly built initial section.
    /// </summary>
    public override void Modify(ModOp m)
    {
        centerCurve = centerCurve.CloneModified(m);
        commonSupport = commonSupport.GetModified(m);
        pole = m * pole; radius *= m.Factor;
        ResetSweepDefinition(CreateInitialSection(centerCurve, commonSupport,
            commonCenterPCurve, pole, radius), centerCurve, false);
    }

    /// <summary>
    /// Takes clones of the other corner's parts and its flags, then resets the base sweep; any
    /// other surface type throws ArgumentException.
    /// </summary>
    public override void CopyData(ISurface copyFrom)
    {
        if (copyFrom is not RollingBallCornerSurface other) throw new ArgumentException("Surface type mismatch.");
        centerCurve = other.centerCurve.Clone(); commonSupport = other.commonSupport.Clone();
        commonCenterPCurve = other.commonCenterPCurve.Clone();
        pole = other.pole; radius = other.radius;
        reverseU = other.reverseU; continueForOffset = other.continueForOffset;
        ResetSweepDefinition(CreateInitialSection(centerCurve, commonSupport,
            commonCenterPCurve, pole, radius), centerCurve, false);
    }

    /// <summary>
    /// Only another corner surface can match. Each side's reversal is undone on its bounds before
    /// the base comparison, and the result is wrapped back; the U inversion is its own inverse, so
    /// one map serves both ends. A 5x5 grid of 25 samples must then agree.
    /// </summary>
    public override bool SameGeometry(BoundingRect thisBounds, ISurface other,
        BoundingRect otherBounds, double precision, out ModOp2D firstToSecond)
    {
        firstToSecond = ModOp2D.Null;
        if (other is not RollingBallCornerSurface rounded) return false;

        ModOp2D uInversion = ModOp2D.Translate(1, 0) * ModOp2D.Scale(-1, 1);
        ModOp2D firstNormalizer = reverseU ? uInversion : ModOp2D.Identity;
        ModOp2D secondNormalizer = rounded.reverseU ? uInversion : ModOp2D.Identity;
        if (!base.SameGeometry(thisBounds.GetModified(firstNormalizer), other,
                otherBounds.GetModified(secondNormalizer), precision, out ModOp2D normalized))
        {
            return false;
        }

        ModOp2D transform = secondNormalizer * normalized * firstNormalizer;
        // A non-positive precision falls back to Precision.eps.
        double tolerance = precision > 0 ? precision : Precision.eps;
        for (int i = 0; i <= 4; ++i)
        {
            for (int j = 0; j <= 4; ++j)
            {
                // Samples step by a quarter of the width and height; i = j = 2 is the centre of
                // thisBounds.
                GeoPoint2D uv = new GeoPoint2D(
                    thisBounds.Left + thisBounds.Width * i / 4.0,
                    thisBounds.Bottom + thisBounds.Height * j / 4.0);
                if ((PointAt(uv) | rounded.PointAt(transform * uv)) > tolerance)
                {
                    return false;
                }
            }
        }
        // The map is handed out only after every sample matched.
        firstToSecond = transform;
        return true;
    }

    /// <summary>
    /// Writes the swept-curve entries with fixed values (invalid normal, V range 0..1, no parallel
    /// transport), then the corner fields the private constructor reads back.
    /// </summary>
    void ISerializable.GetObjectData(SerializationInfo info, StreamingContext context)
    {
        info.AddValue("ToSweep", SweepCurve, SweepCurve.GetType());
        info.AddValue("Along", AlongCurve, AlongCurve.GetType());
        info.AddValue("Normal", GeoVector.Invalid, typeof(GeoVector));
        info.AddValue("Vmin", 0.0, typeof(double));
        info.AddValue("Vmax", 1.0, typeof(double));
        info.AddValue("UseParallelTransport", false, typeof(bool));
        info.AddValue("CornerCenterCurve", centerCurve, centerCurve.GetType());
        info.AddValue("CornerCommonSupport", commonSupport, commonSupport.GetType());
        info.AddValue("CornerCommonPCurve", commonCenterPCurve, commonCenterPCurve.GetType());
        info.AddValue("CornerPole", pole, typeof(GeoPoint));
        info.AddValue("CornerRadius", radius);
        info.AddValue("CornerReverseU", reverseU);
        info.AddValue("CornerContinueForOffset", continueForOffset);
    }

    /// <summary>2D curve of the common support parameters along the centre curve,
    /// evaluated on a copy of the owner that continues beyond the 0..1 range.</summary>
    [Serializable]
    private sealed class ExactContactCurve : GeneralCurve2D, ISerializable
    {
        /// <summary>
        /// Continuing copy of the surface, so CenterData extrapolates outside 0..1 instead of
        /// clamping.
        /// </summary>
        private RollingBallCornerSurface owner;
        /// <summary>
        /// Applied to every evaluated point; GetModified and Move compose onto it from the left.
        /// </summary>
        private ModOp2D transform;
        /// <summary>
        /// When set, parameter p is evaluated at 1-p.
        /// </summary>
        private bool reversed;

        /// <summary>
        /// Works on a continuing clone of source, starting with the identity transform and no
        /// reversal.
        /// </summary>
        internal ExactContactCurve(RollingBallCornerSurface source)
        {
            owner = source.WithOffsetContinuation();
            transform = ModOp2D.Identity;
        }

        /// <summary>
        /// Restores owner, transform and reversal under the names GetObjectData writes.
        /// </summary>
        private ExactContactCurve(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
            owner = (RollingBallCornerSurface)info.GetValue("Owner", typeof(RollingBallCornerSurface));
            transform = (ModOp2D)info.GetValue("Transform", typeof(ModOp2D));
            reversed = info.GetBoolean("Reversed");
        }

        /// <summary>
        /// Contact parameters at V p of the continuing owner, mapped through transform.
        /// </summary>
        public override GeoPoint2D PointAt(double p)
        {
            owner.CenterData(reversed ? 1 - p : p, out _, out GeoPoint2D uv,
                out _, out _);
            return transform * uv;
        }
        /// <summary>
        /// Central difference with h = 1e-5, (P(p+h)-P(p-h))/(2h). At p 0 or 1 one sample falls
        /// outside 0..1 and is extrapolated by the continuing owner.
        /// </summary>
        public override GeoVector2D DirectionAt(double p) => 0.5 / 1e-5 *
            (PointAt(p + 1e-5) - PointAt(p - 1e-5));
        /// <summary>
        /// The constructor takes a new continuing clone of owner; transform, reversal and user data
        /// are copied.
        /// </summary>
        public override ICurve2D Clone()
        {
            ExactContactCurve result = new ExactContactCurve(owner) { transform = transform, reversed = reversed };
            result.UserData.CloneFrom(UserData);
            return result;
        }
        /// <summary>
        /// The explicit cast throws InvalidCastException for any other curve type; cached
        /// triangulation is dropped because points change.
        /// </summary>
        public override void Copy(ICurve2D source)
        {
            ExactContactCurve other = (ExactContactCurve)source;
            owner = other.owner.WithOffsetContinuation();
            transform = other.transform; reversed = other.reversed;
            ClearTriangulation();
        }
        public override void Reverse() { reversed = !reversed; ClearTriangulation(); }
        /// <summary>
        /// Equal ends give null; otherwise an interval view over this curve.
        /// </summary>
        public override ICurve2D Trim(double from, double to) =>
            from == to ? null : new Curve2DInterval(this, from, to);
        /// <summary>
        /// Split points at or beyond the ends return a single clone; otherwise two intervals meet
        /// at p.
        /// </summary>
        public override ICurve2D[] Split(double p) => p <= 0 || p >= 1 ?
            new ICurve2D[] { Clone() } : new ICurve2D[] { Trim(0, p), Trim(p, 1) };
        /// <summary>
        /// The new map applies after the existing transform.
        /// </summary>
        public override ICurve2D GetModified(ModOp2D m) { ExactContactCurve result = (ExactContactCurve)Clone(); result.transform = m * transform; return result; }
        /// <summary>
        /// The translation applies after the existing transform, so cached triangulation is
        /// cleared.
        /// </summary>
        public override void Move(double x, double y) { transform = ModOp2D.Translate(x, y) * transform; ClearTriangulation(); }
        /// <summary>
        /// Writes the base data, then the three fields the private constructor reads.
        /// </summary>
        void ISerializable.GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Owner", owner);
            info.AddValue("Transform", transform);
            info.AddValue("Reversed", reversed);
        }
    }
}
