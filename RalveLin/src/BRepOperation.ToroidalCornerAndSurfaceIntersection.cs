/*
 * Builds trimmed torus faces for corners where a torus meets a support face, and builds
 * intersection curves between two surfaces from traced points. The corner method tries several
 * routes in turn and keeps the first that passes its distance check: a closed-form trim for a
 * coaxial cylinder, an isoparameter search on a plane, and the general surface intersection whose
 * torus pcurve must be isoparametric. When the general intersection yields nothing, it falls back
 * to the same isoparameter search used for planes. The Newton helper moves a point onto the
 * intersection of two surfaces through tangent-plane lines. The curve builders trace, refine or
 * stitch point lists, then accept a fitted, segmented or interpolated curve only when its distance
 * to both surfaces stays within tolerance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
#nullable disable
namespace RalveLin
{
  public partial class BRepOperation : OctTree<BRepItem>
  {
    /// <summary>
    /// Returns true with a torus face spanning from the first section to the trim against
    /// supportFace, or false; in both cases reason records the route taken or the check that
    /// failed.
    /// </summary>
    private static bool IxviToTryCreateExactToroidalCornerFace(
      RalveLin.GeoObject.ToroidalSurface torus,
      RalveLin.GeoObject.Face supportFace,
      RalveLin.GeoObject.ICurve firstSection,
      RalveLin.GeoObject.ICurve approximateSupportSection,
      double precision,
      out RalveLin.GeoObject.Face cornerFace,
      out string reason)
    {
      // Both outs are set before any early return, so every exit leaves them defined.
      cornerFace = (RalveLin.GeoObject.Face) null;
      reason = (string) null;
      if (torus == null || supportFace?.Surface == null || firstSection == null || approximateSupportSection == null)
      {
        reason = "invalid toroidal corner input";
        return false;
      }
      try
      {
        // Both sections are projected into the torus (u,v) parameter plane, and the later checks
        // read only these pcurves' endpoints, midpoints and extents.
        RalveLin.Curve2D.ICurve2D firstPCurve = torus.GetProjectedCurve(firstSection, 0.0);
        RalveLin.Curve2D.ICurve2D supportPCurve = torus.GetProjectedCurve(approximateSupportSection, 0.0);
        if (firstPCurve == null || supportPCurve == null)
        {
          reason = "section projection failed";
          return false;
        }
        BoundingRect bounds1 = firstPCurve.GetExtent();
        // The support pcurve is shifted toward the periodic range of bounds1 before the two
        // extents are united.
        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic((RalveLin.GeoObject.ISurface) torus, bounds1, supportPCurve);
        bounds1.MinMax(supportPCurve.GetExtent());
        double domainSize = Math.Max(bounds1.Width, bounds1.Height);
        // Grows the box by 10% of its larger side, and by at least 0.001; for example, a 2 by 0.5
        // extent is inflated by 0.2.
        bounds1.Inflate(Math.Max(domainSize * 0.1, 0.001));
        List<GeoPoint> testPoints = new List<GeoPoint>();
        string analyticDiagnostic = (string) null;
        // Nine points at t = 0, 1/8, …, 1 on the approximate support section are later passed to
        // Surfaces.Intersect.
        for (int index = 0; index <= 8; ++index)
          testPoints.Add(approximateSupportSection.PointAt((double) index / 8.0));
        // Closed-form route, taken only when the support is a cylinder and both axes are non-zero.
        if (supportFace.Surface is RalveLin.GeoObject.ICylinder cylinder && !torus.Axis.IsNullVector() && !cylinder.Axis.Direction.IsNullVector())
        {
          GeoVector torusAxis = torus.Axis.Normalized;
          GeoVector cylinderAxis = cylinder.Axis.Direction.Normalized;
          // Absolute dot product of the two unit axes; it is 1 when the axes are parallel.
          double axisAlignment = Math.Abs(torusAxis * cylinderAxis);
          double axisDistance = Geometry.DistPL(torus.Location, cylinder.Axis);
          double cylinderRadius = Math.Abs(cylinder.Radius);
          double minorRadius = Math.Abs(torus.MinorRadius);
          // The trim circle sits where R + r·cos(v) equals the cylinder radius; for example, R =
          // 10, r = 2 and cylinder radius 11 give cos = 0.5 and angle π/3. A zero minor radius
          // yields NaN, which fails the finiteness test below.
          double cosine = minorRadius > 0.0 ? (cylinderRadius - torus.MajorRadius) / minorRadius : double.NaN;
          double firstSpanU = Math.Abs(firstPCurve.EndPoint.x - firstPCurve.StartPoint.x);
          double firstSpanV = Math.Abs(firstPCurve.EndPoint.y - firstPCurve.StartPoint.y);
          double supportSpanU = Math.Abs(supportPCurve.EndPoint.x - supportPCurve.StartPoint.x);
          double supportSpanV = Math.Abs(supportPCurve.EndPoint.y - supportPCurve.StartPoint.y);
          // Residuals may reach 50 times the precision, but never less than 1e-7; the axis
          // distance tolerance also scales with the torus size R + r.
          double residualTolerance = Math.Max(Math.Abs(precision) * 50.0, 1E-07);
          double axisTolerance = Math.Max(residualTolerance, (torus.MajorRadius + minorRadius) * 1E-08);
          double parameterTolerance = Math.Max(1E-08, Math.Max(firstSpanU, 1.0) * 1E-07);
          // Kept so a later failure reason can show why this route was not taken.
          analyticDiagnostic = "analytic(axis=" + axisAlignment.ToString("G17") + ",distance=" + axisDistance.ToString("G17") + ",cylinderR=" + cylinderRadius.ToString("G17") + ",torusR=" + torus.MajorRadius.ToString("G17") + ",minorR=" + minorRadius.ToString("G17") + ",cos=" + cosine.ToString("G17") + ",firstSpan=" + firstSpanU.ToString("G17") + "/" + firstSpanV.ToString("G17") + ",supportSpan=" + supportSpanU.ToString("G17") + "/" + supportSpanV.ToString("G17") + ")";
          // Requires axes parallel to within 1e-10, the torus centre on the cylinder axis, a
          // cosine inside [-1, 1] with tiny slack, and both section pcurves running along u with
          // constant v.
          if (axisAlignment >= 0.9999999999 && axisDistance <= axisTolerance && double.IsFinite(cosine) && cosine >= -1.0000000001 && cosine <= 1.0000000001 && firstSpanU > parameterTolerance && firstSpanV <= parameterTolerance && supportSpanU > parameterTolerance && supportSpanV <= parameterTolerance)
          {
            double clampedCosine = Math.Max(-1.0, Math.Min(1.0, cosine));
            double angle = Math.Acos(clampedCosine);
            double supportV = supportPCurve.PointAt(0.5).y;
            double period = 2.0 * Math.PI;
            // Shifts value by whole periods to lie nearest reference; for example, value 0.1 and
            // reference 6.3 give round(6.2/2π) = 1, so the result is about 6.383.
            double AlignV(double value, double reference)
            {
              return value + period * Math.Round((reference - value) / period);
            }
            double positiveV = AlignV(angle, supportV);
            double negativeV = AlignV(-angle, supportV);
            // Both +angle and -angle satisfy the cosine; the one nearer the support section's v is
            // chosen.
            double trimV = Math.Abs(positiveV - supportV) <= Math.Abs(negativeV - supportV) ? positiveV : negativeV;
            // The first section's v is moved into the same period as the trim, so the face band
            // does not wrap around the torus.
            double firstV = AlignV(firstPCurve.PointAt(0.5).y, trimV);
            BoundingRect firstExtent = firstPCurve.GetExtent();
            BoundingRect supportExtent = supportPCurve.GetExtent();
            double minU = Math.Min(firstExtent.Left, supportExtent.Left);
            double maxU = Math.Max(firstExtent.Right, supportExtent.Right);
            double supportResidual = 0.0;
            // Sixty-five samples along u at trimV measure how far the candidate trim lies from the
            // cylinder.
            for (int index = 0; index <= 64; ++index)
            {
              double u = minU + (maxU - minU) * (double) index / 64.0;
              supportResidual = Math.Max(supportResidual, Math.Abs(supportFace.Surface.GetDistance(torus.PointAt(new GeoPoint2D(u, trimV)))));
            }
            // If the band is empty, the residual is too large, or MakeFace returns null, control
            // falls through to the plane and general routes.
            if (maxU - minU > parameterTolerance && Math.Abs(trimV - firstV) > parameterTolerance && supportResidual <= residualTolerance)
            {
              BoundingRect bounds = new BoundingRect(minU, Math.Min(firstV, trimV), maxU, Math.Max(firstV, trimV));
              cornerFace = RalveLin.GeoObject.Face.MakeFace((RalveLin.GeoObject.ISurface) torus, bounds);
              if (cornerFace != null)
              {
                reason = "analytic coaxial torus/cylinder trim v=" + trimV.ToString("G17") + " supportResidual=" + supportResidual.ToString("G17");
                return true;
              }
            }
          }
        }
        // For a plane support, the trim is searched as an isoparameter line of the torus.
        if (supportFace.Surface is RalveLin.GeoObject.PlaneSurface)
        {
          GeoPoint2D approximateMiddle = supportPCurve.PointAt(0.5);
          GeoPoint2D firstMiddle = firstPCurve.PointAt(0.5);
          IxviToAlignPeriodicToReference((RalveLin.GeoObject.ISurface) torus, firstMiddle, ref approximateMiddle);
          double spanU = Math.Abs(firstPCurve.EndPoint.x - firstPCurve.StartPoint.x);
          double spanV = Math.Abs(firstPCurve.EndPoint.y - firstPCurve.StartPoint.y);
          // A first section that moves less in u than in v is treated as a constant-u line, so
          // fixed u is tried first.
          bool preferUseRow = spanU <= spanV;
          double preferredStart;
          double preferredEnd;
          double preferredLow;
          double preferredHigh;
          double preferredResidual;
          string preferred;
          // Both orientations are evaluated so the one with the smaller residual can win.
          bool hasPreferred = TryPlaneIsoparameter(preferUseRow, out preferredStart, out preferredEnd, out preferredLow, out preferredHigh, out preferredResidual, out preferred);
          double alternateStart;
          double alternateEnd;
          double alternateLow;
          double alternateHigh;
          double alternateResidual;
          string alternate;
          bool hasAlternate = TryPlaneIsoparameter(!preferUseRow, out alternateStart, out alternateEnd, out alternateLow, out alternateHigh, out alternateResidual, out alternate);
          if (hasPreferred || hasAlternate)
          {
            // The preferred orientation wins if it succeeded and the alternate either failed or
            // has no smaller residual; for example, residuals 1e-9 and 1e-8 both within tolerance
            // select the preferred one.
            bool useRow = hasPreferred && (!hasAlternate || preferredResidual <= alternateResidual) ? preferUseRow : !preferUseRow;
            bool usePreferred = useRow == preferUseRow;
            double start = usePreferred ? preferredStart : alternateStart;
            double end = usePreferred ? preferredEnd : alternateEnd;
            double low = usePreferred ? preferredLow : alternateLow;
            double high = usePreferred ? preferredHigh : alternateHigh;
            double selectedResidual = usePreferred ? preferredResidual : alternateResidual;
            string description = usePreferred ? preferred : alternate;
            // With a fixed u, the u range runs from start to end and v runs from low to high;
            // otherwise the roles of u and v swap.
            BoundingRect bounds = useRow ? new BoundingRect(Math.Min(start, end), low, Math.Max(start, end), high) : new BoundingRect(low, Math.Min(start, end), high, Math.Max(start, end));
            cornerFace = RalveLin.GeoObject.Face.MakeFace((RalveLin.GeoObject.ISurface) torus, bounds);
            // A null face falls through to the general intersection, but failure of both
            // orientations returns false at once.
            if (cornerFace != null)
            {
              reason = "analytic torus/plane trim " + description + " maxResidual=" + selectedResidual.ToString("G17");
              return true;
            }
          }
          else
          {
            reason = "torus/plane isoparameter failed; preferred=" + preferred + "; alternate=" + alternate;
            return false;
          }
        }
        RalveLin.GeoObject.ICurve support = (RalveLin.GeoObject.ICurve) null;
        string intersectionError = (string) null;
        try
        {
          // An exception from the intersection is kept as text for the reason string instead of
          // ending the method.
          support = RalveLin.GeoObject.Surfaces.Intersect((RalveLin.GeoObject.ISurface) torus, bounds1, supportFace.Surface, supportFace.Domain, testPoints);
        }
        catch (Exception ex)
        {
          intersectionError = ex.GetType().Name + ": " + ex.Message;
        }
        // With no exact curve, this repeats the golden-section isoparameter search against the
        // support surface, using the same choice rule as the plane branch.
        if (support == null)
        {
          GeoPoint2D approximateMiddle = supportPCurve.PointAt(0.5);
          GeoPoint2D firstMiddle = firstPCurve.PointAt(0.5);
          IxviToAlignPeriodicToReference((RalveLin.GeoObject.ISurface) torus, firstMiddle, ref approximateMiddle);
          double spanU = Math.Abs(firstPCurve.EndPoint.x - firstPCurve.StartPoint.x);
          double spanV = Math.Abs(firstPCurve.EndPoint.y - firstPCurve.StartPoint.y);
          bool preferUseRow = spanU <= spanV;
          double preferredStart;
          double preferredEnd;
          double preferredLow;
          double preferredHigh;
          double preferredResidual;
          string preferred;
          bool hasPreferred = TryFixedIsoparameter(preferUseRow, out preferredStart, out preferredEnd, out preferredLow, out preferredHigh, out preferredResidual, out preferred);
          double alternateStart;
          double alternateEnd;
          double alternateLow;
          double alternateHigh;
          double alternateResidual;
          string alternate;
          bool hasAlternate = TryFixedIsoparameter(!preferUseRow, out alternateStart, out alternateEnd, out alternateLow, out alternateHigh, out alternateResidual, out alternate);
          if (!hasPreferred && !hasAlternate)
          {
            // The failure reason gathers the intersection error, both search descriptions, and the
            // cylinder diagnostic when one was computed.
            reason = "torus/support intersection failed" + (intersectionError == null ? string.Empty : " (" + intersectionError + ")") + "; preferred=" + preferred + "; alternate=" + alternate + (analyticDiagnostic == null ? string.Empty : "; " + analyticDiagnostic);
            return false;
          }
          bool useRow = hasPreferred && (!hasAlternate || preferredResidual <= alternateResidual) ? preferUseRow : !preferUseRow;
          double start = useRow == preferUseRow ? preferredStart : alternateStart;
          double end = useRow == preferUseRow ? preferredEnd : alternateEnd;
          double low = useRow == preferUseRow ? preferredLow : alternateLow;
          double high = useRow == preferUseRow ? preferredHigh : alternateHigh;
          double selectedResidual = useRow == preferUseRow ? preferredResidual : alternateResidual;
          string description = useRow == preferUseRow ? preferred : alternate;
          BoundingRect bounds = useRow ? new BoundingRect(Math.Min(start, end), low, Math.Max(start, end), high) : new BoundingRect(low, Math.Min(start, end), high, Math.Max(start, end));
          cornerFace = RalveLin.GeoObject.Face.MakeFace((RalveLin.GeoObject.ISurface) torus, bounds);
          if (cornerFace == null)
          {
            reason = "numeric exact toroidal face construction failed";
            return false;
          }
          reason = "numeric exact support trim " + description + " maxResidual=" + selectedResidual.ToString("G17") + (intersectionError == null ? string.Empty : " exactIntersection=" + intersectionError);
          return true;
        }
        // The pcurve may deviate by 20 times the precision, and by at least 10000·eps.
        double pcurveTolerance = Math.Max(Math.Abs(precision) * 20.0, Precision.eps * 10000.0);
        RalveLin.Curve2D.ICurve2D pcurve;
        double maximumResidual;
        string pcurveReason;
        // Maps the exact intersection curve onto the torus inside bounds1 and reports its largest
        // residual.
        if (!IxviToTryGetDualSurfacePCurveOnEquivalentSurface(support, (RalveLin.GeoObject.ISurface) torus, bounds1, Math.Max(Math.Abs(precision), Precision.eps * 100.0), pcurveTolerance, out pcurve, out maximumResidual, out pcurveReason))
        {
          reason = "exact torus pcurve unavailable: " + pcurveReason;
          return false;
        }
        try
        {
          // Alignment to the support pcurve's start period is attempted; if it throws, the pcurve
          // is used as it is.
          RalveLin.GeoObject.SurfaceHelper.AdjustPeriodicStartPoint((RalveLin.GeoObject.ISurface) torus, supportPCurve.StartPoint, pcurve);
        }
        catch
        {
        }
        double sectionSpanU = Math.Abs(firstPCurve.EndPoint.x - firstPCurve.StartPoint.x);
        double sectionSpanV = Math.Abs(firstPCurve.EndPoint.y - firstPCurve.StartPoint.y);
        // The first section is taken as constant u when its u span does not exceed its v span; its
        // fixed coordinate is then u.
        bool fixedIsU = sectionSpanU <= sectionSpanV;
        double sectionLength = fixedIsU ? sectionSpanV : sectionSpanU;
        double sectionSpread = fixedIsU ? sectionSpanU : sectionSpanV;
        // Isoparametric tolerance is 1e-6 of the section length (at least 1), with a floor of
        // 1e-7; for example, a length of 3 gives 3e-6.
        double isoTolerance = Math.Max(1E-07, Math.Max(sectionLength, 1.0) * 1E-06);
        if (sectionSpread > isoTolerance)
        {
          reason = "first torus section is not isoparametric spread=" + sectionSpread.ToString("G17");
          return false;
        }
        GeoPoint2D supportMiddle = supportPCurve.PointAt(0.5);
        double minFixed = double.MaxValue;
        double maxFixed = double.MinValue;
        double sumFixed = 0.0;
        // Sixty-five samples of the intersection pcurve are each aligned near the support
        // midpoint, so a periodic jump cannot inflate the spread of the fixed coordinate.
        for (int index = 0; index <= 64; ++index)
        {
          GeoPoint2D sample = pcurve.PointAt((double) index / 64.0);
          IxviToAlignPeriodicToReference((RalveLin.GeoObject.ISurface) torus, supportMiddle, ref sample);
          double fixedParameter = fixedIsU ? sample.x : sample.y;
          if (!double.IsFinite(fixedParameter))
          {
            reason = "invalid exact torus parameter";
            return false;
          }
          minFixed = Math.Min(minFixed, fixedParameter);
          maxFixed = Math.Max(maxFixed, fixedParameter);
          sumFixed += fixedParameter;
        }
        double fixedSpread = maxFixed - minFixed;
        if (fixedSpread > isoTolerance)
        {
          reason = "torus/support intersection is not isoparametric spread=" + fixedSpread.ToString("G17");
          return false;
        }
        double firstFixed = fixedIsU ? 0.5 * (firstPCurve.StartPoint.x + firstPCurve.EndPoint.x) : 0.5 * (firstPCurve.StartPoint.y + firstPCurve.EndPoint.y);
        // The divisor is the 65 samples taken above.
        double averageFixed = sumFixed / 65.0;
        GeoPoint2D averagePoint = fixedIsU ? new GeoPoint2D(averageFixed, supportMiddle.y) : new GeoPoint2D(supportMiddle.x, averageFixed);
        GeoPoint2D firstPoint = fixedIsU ? new GeoPoint2D(firstFixed, supportMiddle.y) : new GeoPoint2D(supportMiddle.x, firstFixed);
        // The averaged trim value is moved into the first section's period, so the face covers the
        // short band between them.
        IxviToAlignPeriodicToReference((RalveLin.GeoObject.ISurface) torus, firstPoint, ref averagePoint);
        double fixedValue = fixedIsU ? averagePoint.x : averagePoint.y;
        double sectionStart = fixedIsU ? firstPCurve.StartPoint.y : firstPCurve.StartPoint.x;
        double sectionEnd = fixedIsU ? firstPCurve.EndPoint.y : firstPCurve.EndPoint.x;
        double rangeLow = Math.Min(sectionStart, sectionEnd);
        double rangeHigh = Math.Max(sectionStart, sectionEnd);
        // Rejects a section range of zero length or a trim that coincides with the first section.
        if (rangeHigh - rangeLow <= isoTolerance || Math.Abs(fixedValue - firstFixed) <= isoTolerance)
        {
          reason = "degenerate exact torus bounds";
          return false;
        }
        double boundaryTolerance = Math.Max(Math.Abs(precision) * 50.0, 1E-07);
        double boundaryResidual = 0.0;
        // Thirty-three points along the final trim line must lie on the support within 50 times
        // the precision (at least 1e-7).
        for (int index = 0; index <= 32; ++index)
        {
          double parameter = rangeLow + (rangeHigh - rangeLow) * (double) index / 32.0;
          GeoPoint2D samplePoint = fixedIsU ? new GeoPoint2D(fixedValue, parameter) : new GeoPoint2D(parameter, fixedValue);
          double distance = supportFace.Surface.GetDistance(torus.PointAt(samplePoint));
          if (!double.IsFinite(distance))
          {
            reason = "invalid torus/support residual";
            return false;
          }
          boundaryResidual = Math.Max(boundaryResidual, Math.Abs(distance));
        }
        if (boundaryResidual > boundaryTolerance)
        {
          reason = "exact torus boundary residual=" + boundaryResidual.ToString("G17") + " exceeds " + boundaryTolerance.ToString("G17");
          return false;
        }
        // The face runs from the first section's fixed value to the trim value in the fixed
        // direction, and over the section's range in the other direction.
        BoundingRect faceBounds = fixedIsU ? new BoundingRect(Math.Min(firstFixed, fixedValue), rangeLow, Math.Max(firstFixed, fixedValue), rangeHigh) : new BoundingRect(rangeLow, Math.Min(firstFixed, fixedValue), rangeHigh, Math.Max(firstFixed, fixedValue));
        cornerFace = RalveLin.GeoObject.Face.MakeFace((RalveLin.GeoObject.ISurface) torus, faceBounds);
        if (cornerFace == null)
        {
          reason = "exact toroidal face construction failed";
          return false;
        }
        reason = "fixed=" + fixedValue.ToString("G17") + " spread=" + fixedSpread.ToString("G17") + " supportResidual=" + boundaryResidual.ToString("G17") + " pcurveResidual=" + maximumResidual.ToString("G17");
        return true;

        // On a plane the trim is searched the same way as on any support: the isoparameter line
        // of the torus that lies in the plane.
        bool TryPlaneIsoparameter(bool fixedU, out double start, out double end, out double low, out double high, out double residual, out string description)
        {
          return TryFixedIsoparameter(fixedU, out start, out end, out low, out high, out residual, out description);
        }

        // The trim is the isoparameter line (u fixed when fixedU, else v) over the first section's
        // range whose largest distance from the support is smallest; it is searched between the
        // first section and beyond the approximate support section by golden section. start is
        // the first section's fixed value, end the trim's; low/high the range along the line.
        bool TryFixedIsoparameter(bool fixedU, out double start, out double end, out double low, out double high, out double residual, out string description)
        {
          // The approximate midpoint is aligned to the first section's period so the search starts
          // in the same period.
          GeoPoint2D approximate = supportPCurve.PointAt(0.5);
          IxviToAlignPeriodicToReference((RalveLin.GeoObject.ISurface) torus, firstPCurve.PointAt(0.5), ref approximate);
          start = fixedU ? 0.5 * (firstPCurve.StartPoint.x + firstPCurve.EndPoint.x) : 0.5 * (firstPCurve.StartPoint.y + firstPCurve.EndPoint.y);
          low = fixedU ? Math.Min(firstPCurve.StartPoint.y, firstPCurve.EndPoint.y) : Math.Min(firstPCurve.StartPoint.x, firstPCurve.EndPoint.x);
          high = fixedU ? Math.Max(firstPCurve.StartPoint.y, firstPCurve.EndPoint.y) : Math.Max(firstPCurve.StartPoint.x, firstPCurve.EndPoint.x);
          double guess = fixedU ? approximate.x : approximate.y;
          double tolerance = Math.Max(Math.Abs(precision) * 50.0, 1E-07);
          // The search interval is centred on the guess with half-width equal to half the gap; for
          // example, start 0 and guess 1 give [0.5, 1.5].
          double width = 0.5 * Math.Abs(guess - start);
          end = guess;
          residual = double.MaxValue;
          description = (fixedU ? "u" : "v") + " isoparameter";
          // A zero-length section range or a guess on top of the first section ends the search,
          // leaving residual at double.MaxValue.
          if (high - low <= 1E-07 || width <= 1E-07)
          {
            description += " degenerate";
            return false;
          }
          // Copies of the out values, because the local function Residual cannot capture out
          // parameters.
          double from = low, to = high;
          // The ratio is about 0.618, the golden-section factor.
          double a = guess - width, b = guess + width, ratio = (Math.Sqrt(5.0) - 1.0) / 2.0;
          double c = b - ratio * (b - a), d = a + ratio * (b - a), fc = Residual(c), fd = Residual(d);
          // Each step keeps the side holding the smaller value, shrinks the bracket by the ratio,
          // and evaluates only one new point; it stops after 200 steps or once the bracket is
          // narrower than 1e-14.
          for (int iteration = 0; iteration < 200 && b - a > 1E-14; ++iteration)
          {
            if (fc <= fd)
            {
              b = d; d = c; fd = fc; c = b - ratio * (b - a); fc = Residual(c);
            }
            else
            {
              a = c; c = d; fc = fd; d = a + ratio * (b - a); fd = Residual(d);
            }
          }
          // The better of the two interior points is returned; end and residual are filled in even
          // when the tolerance test fails, so they can appear in diagnostics.
          end = fc <= fd ? c : d;
          residual = Math.Min(fc, fd);
          description += "=" + end.ToString("G17");
          return residual <= tolerance;

          // Largest absolute support distance over 33 points of the candidate line; any non-finite
          // distance returns double.MaxValue, so that candidate never beats a finite one.
          double Residual(double fixedValue)
          {
            double largest = 0.0;
            for (int index = 0; index <= 32; ++index)
            {
              double parameter = from + (to - from) * index / 32.0;
              double distance = Math.Abs(supportFace.Surface.GetDistance(torus.PointAt(fixedU ? new GeoPoint2D(fixedValue, parameter) : new GeoPoint2D(parameter, fixedValue))));
              if (!double.IsFinite(distance))
                return double.MaxValue;
              largest = Math.Max(largest, distance);
            }
            return largest;
          }
        }
      }
      catch (Exception ex)
      {
        // Any exception becomes a false result, and cornerFace is cleared because it may have been
        // assigned already.
        reason = "exact toroidal corner failed " + ex.GetType().Name + ": " + ex.Message;
        cornerFace = (RalveLin.GeoObject.Face) null;
        return false;
      }
    }

    /// <summary>
    /// Moves testPoint onto the intersection of two surfaces: each step intersects the tangent
    /// planes at the current uv pairs, drops testPoint perpendicularly onto that line, and
    /// reprojects onto both surfaces. It stops when the gap is at most precision, fails when the
    /// gap grows, and allows at most 20 steps.
    /// </summary>
    private static bool IxviToNewtonIntersectTwoSurfaces(
      RalveLin.GeoObject.ISurface surface1,
      BoundingRect bounds1,
      RalveLin.GeoObject.ISurface surface2,
      BoundingRect bounds2,
      ref GeoPoint testPoint,
      GeoPoint2D referenceUv1,
      GeoPoint2D referenceUv2,
      out GeoPoint2D uv1,
      out GeoPoint2D uv2,
      double precision)
    {
      uv1 = GeoPoint2D.Invalid;
      uv2 = GeoPoint2D.Invalid;
      if (surface1 == null || surface2 == null)
        return false;
      try
      {
        // Starts from the reference parameters when they are valid, and otherwise from the
        // projection of testPoint.
        uv1 = referenceUv1.IsValid ? referenceUv1 : surface1.PositionOf(testPoint);
        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(surface1, bounds1, ref uv1);
        IxviToAlignPeriodicToReference(surface1, referenceUv1, ref uv1);
        uv2 = referenceUv2.IsValid ? referenceUv2 : surface2.PositionOf(testPoint);
        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(surface2, bounds2, ref uv2);
        IxviToAlignPeriodicToReference(surface2, referenceUv2, ref uv2);
        // Gap between the two surface points at the current parameters.
        double distance = surface1.PointAt(uv1) | surface2.PointAt(uv2);
        int iterations = 20;
        double nextDistance;
        for (; distance > precision && iterations-- > 0; distance = nextDistance)
        {
          Plane plane1 = new Plane(surface1.PointAt(uv1), surface1.GetNormal(uv1));
          Plane plane2 = new Plane(surface2.PointAt(uv2), surface2.GetNormal(uv2));
          GeoPoint linePoint;
          GeoVector lineDirection;
          // Parallel tangent planes give no line, and the method fails.
          if (!plane1.Intersect(plane2, out linePoint, out lineDirection) || lineDirection.IsNullVector())
            return false;
          GeoPoint nextPoint = Geometry.DropPL(testPoint, linePoint, lineDirection);
          GeoPoint2D nextUv1 = surface1.PositionOf(nextPoint);
          RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(surface1, bounds1, ref nextUv1);
          // Each new uv is aligned to the previous one so a periodic surface cannot jump a full
          // period between steps.
          IxviToAlignPeriodicToReference(surface1, uv1, ref nextUv1);
          GeoPoint2D nextUv2 = surface2.PositionOf(nextPoint);
          RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(surface2, bounds2, ref nextUv2);
          IxviToAlignPeriodicToReference(surface2, uv2, ref nextUv2);
          nextDistance = surface1.PointAt(nextUv1) | surface2.PointAt(nextUv2);
          // A growing gap counts as divergence and ends the search as a failure.
          if (nextDistance > distance)
            return false;
          testPoint = nextPoint;
          uv1 = nextUv1;
          uv2 = nextUv2;
        }
        // Reached when all 20 steps are used without the gap dropping to precision.
        if (distance > precision)
          return false;
        GeoPoint point1 = surface1.PointAt(uv1);
        GeoPoint point2 = surface2.PointAt(uv2);
        // On success, testPoint becomes the midpoint of the two surface points, and uv1 and uv2
        // keep the converged parameters.
        testPoint = new GeoPoint(point1, point2, 0.5);
        return true;
      }
      catch
      {
        // An exception leaves both parameter outs invalid.
        uv1 = GeoPoint2D.Invalid;
        uv2 = GeoPoint2D.Invalid;
        return false;
      }
    }

    /// <summary>
    /// Returns a curve between first and second that lies within an acceptance tolerance of both
    /// surfaces, or null.
    /// </summary>
    private static RalveLin.GeoObject.ICurve IxviToTryBuildInterpolatedSurfaceIntersection(
      RalveLin.GeoObject.ISurface surface1,
      BoundingRect bounds1,
      RalveLin.GeoObject.ISurface surface2,
      BoundingRect bounds2,
      GeoPoint first,
      GeoPoint second,
      double precision)
    {
      try
      {
        // The refine tolerance is 1e-4 of the precision, clamped to [1e-10, 1e-7]; for example,
        // precision 1e-3 gives 1e-7.
        double refineTolerance = Math.Max(1E-10, Math.Min(Math.Abs(precision) * 0.0001, 1E-07));
        // The trace step is 4e-5 of the precision, capped at 1e-6 and never below the refine
        // tolerance; precision 1e-3 gives min(4e-8, 1e-6) = 4e-8, which is raised to 1e-7.
        double traceStep = Math.Max(refineTolerance, Math.Min(Math.Abs(precision) * 0.00004, 0.000001));
        List<GeoPoint> points;
        List<GeoPoint2D> uvPoints1;
        List<GeoPoint2D> uvPoints2;
        // The forward trace from first to second counts only if its points also refine.
        bool traced = IxviToTryTraceSurfaceIntersectionBranch(surface1, bounds1, surface2, bounds2, first, second, traceStep, out points, out uvPoints1, out uvPoints2);
        if (traced)
          traced = IxviToTryRefineTracedSurfaceIntersection(surface1, bounds1, surface2, bounds2, points, uvPoints1, uvPoints2, refineTolerance);
        if (!traced)
        {
          List<GeoPoint> forwardPoints = points;
          List<GeoPoint2D> forwardUv1 = uvPoints1;
          List<GeoPoint2D> forwardUv2 = uvPoints2;
          // The backward trace runs from second to first and is reversed afterwards, so the result
          // still runs from first to second.
          bool backwardTraced = IxviToTryTraceSurfaceIntersectionBranch(surface1, bounds1, surface2, bounds2, second, first, traceStep, out List<GeoPoint> backwardPoints, out List<GeoPoint2D> backwardUv1, out List<GeoPoint2D> backwardUv2);
          if (backwardTraced)
            backwardTraced = IxviToTryRefineTracedSurfaceIntersection(surface1, bounds1, surface2, bounds2, backwardPoints, backwardUv1, backwardUv2, refineTolerance);
          if (backwardTraced)
          {
            backwardPoints.Reverse();
            backwardUv1.Reverse();
            backwardUv2.Reverse();
            points = backwardPoints;
            uvPoints1 = backwardUv1;
            uvPoints2 = backwardUv2;
          }
          else if (!IxviToTryRefineTracedSurfaceIntersection(surface1, bounds1, surface2, bounds2, forwardPoints, forwardUv1, forwardUv2, refineTolerance) || !IxviToTryRefineTracedSurfaceIntersection(surface1, bounds1, surface2, bounds2, backwardPoints, backwardUv1, backwardUv2, refineTolerance) || !IxviToTryStitchPartialSurfaceIntersectionTraces(surface1, bounds1, surface2, bounds2, forwardPoints, forwardUv1, forwardUv2, backwardPoints, backwardUv1, backwardUv2, refineTolerance, out points, out uvPoints1, out uvPoints2))
            return (RalveLin.GeoObject.ICurve) null;
        }
        // The acceptance tolerance is 4% of the precision, capped at 1e-6 and at least eps; for
        // example, precision 1e-5 gives 4e-7.
        double acceptTolerance = Math.Max(Precision.eps, Math.Min(Math.Abs(precision) * 0.04, 1E-06));
        // Diagnostic lines are written to standard error only when this environment variable
        // equals "1".
        bool trace = string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"), "1", StringComparison.OrdinalIgnoreCase);
        // Three support curves are tried in order: the fitted 3D curve, the curve on surface1
        // through pcurve1, and the curve on surface2 through pcurve2. The first one within
        // tolerance of both surfaces is wrapped as a DualSurfaceCurve.
        if (IxviToMakeSameParameterCurves(points, uvPoints1, uvPoints2, out RalveLin.GeoObject.ICurve curve, out RalveLin.Curve2D.ICurve2D pcurve1, out RalveLin.Curve2D.ICurve2D pcurve2))
        {
          double residual1 = IxviToCurveSurfaceLocusResidual(curve, surface1);
          double residual2 = IxviToCurveSurfaceLocusResidual(curve, surface2);
          if (trace)
            Console.Error.WriteLine("[RoundEdges branch trace] same-parameter residuals=" + residual1.ToString("G17") + "," + residual2.ToString("G17"));
          if (residual1 <= acceptTolerance && residual2 <= acceptTolerance)
            return (RalveLin.GeoObject.ICurve) new DualSurfaceCurve(curve, surface1, pcurve1, surface2, pcurve2);
          RalveLin.GeoObject.ICurve support1 = (RalveLin.GeoObject.ICurve) new RalveLin.GeoObject.SurfaceCurve(surface1, pcurve1.Clone());
          double firstSupportResidual1 = IxviToCurveSurfaceLocusResidual(support1, surface1);
          double firstSupportResidual2 = IxviToCurveSurfaceLocusResidual(support1, surface2);
          if (trace)
            Console.Error.WriteLine("[RoundEdges branch trace] first-surface residuals=" + firstSupportResidual1.ToString("G17") + "," + firstSupportResidual2.ToString("G17"));
          if (firstSupportResidual1 <= acceptTolerance && firstSupportResidual2 <= acceptTolerance)
            return (RalveLin.GeoObject.ICurve) new DualSurfaceCurve(support1, surface1, pcurve1.Clone(), surface2, pcurve2.Clone());
          RalveLin.GeoObject.ICurve support2 = (RalveLin.GeoObject.ICurve) new RalveLin.GeoObject.SurfaceCurve(surface2, pcurve2.Clone());
          double secondSupportResidual1 = IxviToCurveSurfaceLocusResidual(support2, surface1);
          double secondSupportResidual2 = IxviToCurveSurfaceLocusResidual(support2, surface2);
          if (trace)
            Console.Error.WriteLine("[RoundEdges branch trace] second-surface residuals=" + secondSupportResidual1.ToString("G17") + "," + secondSupportResidual2.ToString("G17"));
          if (secondSupportResidual1 <= acceptTolerance && secondSupportResidual2 <= acceptTolerance)
            return (RalveLin.GeoObject.ICurve) new DualSurfaceCurve(support2, surface1, pcurve1.Clone(), surface2, pcurve2.Clone());
        }
        // If no same-parameter candidate passes, the traced points are fitted piecewise.
        RalveLin.GeoObject.ICurve localIntersection = IxviToTryBuildLocalDualSurfaceIntersection(surface1, bounds1, surface2, bounds2, points, uvPoints1, uvPoints2, pcurve1, pcurve2, acceptTolerance, trace);
        if (localIntersection != null)
          return localIntersection;
        // The last resort is an interpolated dual-surface curve through the traced points, which
        // is still checked against both surfaces.
        RalveLin.GeoObject.ICurve dualCurve = (RalveLin.GeoObject.ICurve) new InterpolatedDualSurfaceCurve(surface1, bounds1, surface2, bounds2, points, uvPoints1, uvPoints2, false);
        double dualResidual1 = IxviToCurveSurfaceLocusResidual(dualCurve, surface1);
        double dualResidual2 = IxviToCurveSurfaceLocusResidual(dualCurve, surface2);
        if (trace)
          Console.Error.WriteLine("[RoundEdges branch trace] dual residuals=" + dualResidual1.ToString("G17") + "," + dualResidual2.ToString("G17"));
        if (dualResidual1 <= acceptTolerance && dualResidual2 <= acceptTolerance)
          return dualCurve;
      }
      catch
      {
      }
      // Any exception, and any candidate that fails its check, ends in null.
      return (RalveLin.GeoObject.ICurve) null;
    }

    /// <summary>
    /// Fits the traced points in runs of at most 16 intervals, appends each run's curve and two
    /// pcurves through the segment helper, and joins them into a path; the result is kept only when
    /// the whole curve lies within tolerance of both surfaces.
    /// </summary>
    private static RalveLin.GeoObject.ICurve IxviToTryBuildLocalDualSurfaceIntersection(
      RalveLin.GeoObject.ISurface surface1,
      BoundingRect bounds1,
      RalveLin.GeoObject.ISurface surface2,
      BoundingRect bounds2,
      IList<GeoPoint> points,
      IList<GeoPoint2D> uvPoints1,
      IList<GeoPoint2D> uvPoints2,
      RalveLin.Curve2D.ICurve2D sameParameterOnFirst,
      RalveLin.Curve2D.ICurve2D sameParameterOnSecond,
      double tolerance,
      bool trace)
    {
      // Needs at least three points and uv lists of the same length as the point list.
      if (surface1 == null || surface2 == null || points == null || uvPoints1 == null || uvPoints2 == null || points.Count < 3 || uvPoints1.Count != points.Count || uvPoints2.Count != points.Count)
        return (RalveLin.GeoObject.ICurve) null;
      try
      {
        List<RalveLin.GeoObject.ICurve> segments = new List<RalveLin.GeoObject.ICurve>();
        List<RalveLin.Curve2D.ICurve2D> segmentPCurves1 = new List<RalveLin.Curve2D.ICurve2D>();
        List<RalveLin.Curve2D.ICurve2D> segmentPCurves2 = new List<RalveLin.Curve2D.ICurve2D>();
        int index = 0;
        double maximumResidual1 = 0.0;
        double maximumResidual2 = 0.0;
        // One shared curve parameter per point, passed to every segment call.
        double[] sharedParameters = IxviToMakeSharedCurveParameters(points);
        if (sharedParameters == null || sharedParameters.Length != points.Count)
          return (RalveLin.GeoObject.ICurve) null;
        // A single global interpolated curve is built once and shared by all segment fits.
        RalveLin.GeoObject.ICurve globalCurve = (RalveLin.GeoObject.ICurve) new InterpolatedDualSurfaceCurve(surface1, bounds1, surface2, bounds2, points.ToArray(), new List<GeoPoint2D>((IEnumerable<GeoPoint2D>) uvPoints1), new List<GeoPoint2D>((IEnumerable<GeoPoint2D>) uvPoints2));
        int segmentEnd;
        for (; index < points.Count - 1; index = segmentEnd)
        {
          // Runs share their end indices; for example, 40 points give runs [0,16], [16,32] and
          // [32,39].
          segmentEnd = Math.Min(points.Count - 1, index + 16);
          if (!IxviToTryAppendLocalDualSurfaceIntersectionSegment(surface1, bounds1, surface2, bounds2, points, uvPoints1, uvPoints2, sameParameterOnFirst, sameParameterOnSecond, globalCurve, sharedParameters, tolerance, index, segmentEnd, segments, segmentPCurves1, segmentPCurves2, ref maximumResidual1, ref maximumResidual2))
            return (RalveLin.GeoObject.ICurve) null;
        }
        RalveLin.GeoObject.ICurve support1;
        RalveLin.Curve2D.ICurve2D pcurve1;
        RalveLin.Curve2D.ICurve2D pcurve2;
        // A single run is used directly, with no path around it.
        if (segments.Count == 1)
        {
          support1 = segments[0];
          pcurve1 = segmentPCurves1[0];
          pcurve2 = segmentPCurves2[0];
        }
        else
        {
          RalveLin.GeoObject.Path path = RalveLin.GeoObject.Path.Construct();
          // If the segments cannot form a path, the result is null.
          if (!path.Set(segments.ToArray()))
            return (RalveLin.GeoObject.ICurve) null;
          support1 = (RalveLin.GeoObject.ICurve) path;
          pcurve1 = (RalveLin.Curve2D.ICurve2D) new RalveLin.Curve2D.Path2D(segmentPCurves1.ToArray());
          pcurve2 = (RalveLin.Curve2D.ICurve2D) new RalveLin.Curve2D.Path2D(segmentPCurves2.ToArray());
        }
        DualSurfaceCurve dualSurfaceCurve = new DualSurfaceCurve(support1, surface1, pcurve1, surface2, pcurve2);
        double distance1 = IxviToCurveSurfaceLocusResidual((RalveLin.GeoObject.ICurve) dualSurfaceCurve, surface1);
        double distance2 = IxviToCurveSurfaceLocusResidual((RalveLin.GeoObject.ICurve) dualSurfaceCurve, surface2);
        // A non-finite residual, or one above tolerance on either surface, rejects the whole
        // segmented curve.
        if (!double.IsFinite(distance1) || !double.IsFinite(distance2) || distance1 > tolerance || distance2 > tolerance)
          return (RalveLin.GeoObject.ICurve) null;
        if (trace)
          Console.Error.WriteLine("[RoundEdges branch trace] local-dual accepted segments=" + segments.Count.ToString() + " residuals=" + distance1.ToString("G17") + "," + distance2.ToString("G17") + " spanMax=" + maximumResidual1.ToString("G17") + "," + maximumResidual2.ToString("G17"));
        return (RalveLin.GeoObject.ICurve) dualSurfaceCurve;
      }
      catch (Exception ex)
      {
        // Exceptions produce null, and are reported only when tracing is on.
        if (trace)
          Console.Error.WriteLine("[RoundEdges branch trace] local-dual exception " + ex.GetType().Name + ": " + ex.Message);
        return (RalveLin.GeoObject.ICurve) null;
      }
    }
  }
}
