/*
 * Two routines of a fillet builder that replace numerically found fillet geometry with exact
 * analytic geometry. TryPromoteRecoveredAxis takes a recovered axis curve lying at an offset from
 * two surfaces and picks a case by the offset surfaces' types: plane/cylinder, plane/offset
 * cylinder, plane/plane, coaxial sphere/cylinder, or plane/linear extrusion. It rebuilds the axis
 * as a line, circle or fixed-v curve, with a 2D curve on each surface, and accepts it only after
 * sampled residual checks. TryIntersectCommonRails finds where two stripes' rails meet on a shared
 * face. It first tries straight pcurves, then intersections of curved pcurves with optional Newton
 * refinement, then a line-anchor fallback, and last a bounded Newton search on NURBS faces. Both
 * methods report failure by returning false with reset outputs, not by throwing, and write
 * diagnostics through FilletTrace.
 */
using System;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class FilletBuilder
        {
            /// <summary>
            /// Returns true only when one of the analytic cases rebuilds the axis and its sampled
            /// checks pass. exactSweepAxis is then the 3D curve, and exactDualAxis pairs it with a
            /// 2D curve on each surface in the order offsetSurface1, offsetSurface2. Cases are
            /// tried in order. The first two fall through to the next case when their residual
            /// check fails; the later ones return in every branch.
            /// </summary>
            internal bool TryPromoteRecoveredAxis(Edge sourceEdge, ICurve recoveredAxis, ISurface offsetSurface1, ISurface offsetSurface2, double filletRadius, double signedOffset, out ICurve exactDualAxis, out ICurve exactSweepAxis)
            {
                // Outputs are cleared first, so every early false leaves both null.
                exactDualAxis = null;
                exactSweepAxis = null;
                if (sourceEdge?.Curve3D == null || recoveredAxis == null || offsetSurface1 == null || offsetSurface2 == null)
                    return false;

                // Each role is filled from whichever of the two surfaces has that type, so
                // argument order does not matter. The DualSurfaceCurve constructions below compare
                // references to place each 2D curve beside its own surface.
                OffsetSurface offsetSurface = offsetSurface1 as OffsetSurface ?? offsetSurface2 as OffsetSurface;
                PlaneSurface plane = offsetSurface1 as PlaneSurface ?? offsetSurface2 as PlaneSurface;
                CylindricalSurface cylinder = offsetSurface1 as CylindricalSurface ?? offsetSurface2 as CylindricalSurface;
                // JointPosition prefers a joint that lies on both offset surfaces over the raw
                // vertex. These endpoints feed the plane/cylinder and plane/plane cases; the other
                // cases read vertex positions directly.
                GeoPoint startPoint = JointPosition(sourceEdge.Vertex1);
                GeoPoint endPoint = JointPosition(sourceEdge.Vertex2);

                // plane and real cylinder: the axis is a generator of the cylinder
                if (sourceEdge.Curve3D is Line && plane != null && cylinder?.IsRealCylinder == true
                    && Precision.SameDirection(sourceEdge.Curve3D.StartDirection, cylinder.ZAxis, false)
                    && Precision.IsPerpendicular(plane.Normal, cylinder.ZAxis, false))
                {
                    // Only a point on the recovered axis is used; its direction is replaced by the
                    // cylinder axis.
                    GeoPoint axisMiddle = recoveredAxis.PointAt(0.5);
                    GeoVector axisDirection = cylinder.ZAxis.Normalized;
                    // Each endpoint is projected onto the line through axisMiddle along d: M + ((P
                    // − M)·d)d. Example: M=(0,0,0), d=(0,0,1), P=(3,4,7) gives (0,0,7), so the
                    // generator spans the edge's axial extent.
                    Line generator = Line.MakeLine(axisMiddle + (startPoint - axisMiddle) * axisDirection * axisDirection, axisMiddle + (endPoint - axisMiddle) * axisDirection * axisDirection);
                    ICurve2D onCylinder = cylinder.GetProjectedCurve(generator, 0.0);
                    ICurve2D onPlane = plane.GetProjectedCurve(generator, 0.0);
                    double residual = 0.0;
                    if (onCylinder != null && onPlane != null)
                    {
                        // Samples 17 parameters 0, 1/16, …, 1 and keeps the largest 3D gap between
                        // the generator and the points each 2D projection maps back to on its
                        // surface.
                        for (int sample = 0; sample <= 16; sample++)
                        {
                            GeoPoint point = generator.PointAt(sample / 16.0);
                            residual = Math.Max(residual, point | cylinder.PointAt(onCylinder.PointAt(sample / 16.0)));
                            residual = Math.Max(residual, point | plane.PointAt(onPlane.PointAt(sample / 16.0)));
                        }
                        // IsFinite rejects a NaN gap. If the check fails, control goes on to the
                        // next case instead of returning.
                        if (double.IsFinite(residual) && residual <= Precision.eps)
                        {
                            exactSweepAxis = generator;
                            exactDualAxis = new DualSurfaceCurve(generator, offsetSurface1, offsetSurface1 == cylinder ? onCylinder : onPlane, offsetSurface2, offsetSurface2 == cylinder ? onCylinder : onPlane);
                            FilletTrace("recovered plane/cylinder generator promoted to exact line");
                            return true;
                        }
                    }
                }

                // plane and offset of a cylinder: the axis is a line in v direction of the offset surface
                if (sourceEdge.Curve3D is Line && plane != null)
                {
                    // Here the plane is paired with an OffsetSurface whose base is a cylinder. If
                    // no such offset surface is present, baseCylinder is null and the case is
                    // skipped.
                    CylindricalSurface baseCylinder = offsetSurface?.BaseSurface as CylindricalSurface;
                    if (baseCylinder != null && Precision.SameDirection(sourceEdge.Curve3D.StartDirection, baseCylinder.ZAxis, false)
                        && Precision.IsPerpendicular(plane.Normal, baseCylinder.ZAxis, false))
                    {
                        GeoPoint axisMiddle = recoveredAxis.PointAt(0.5);
                        GeoVector axisDirection = baseCylinder.ZAxis.Normalized;
                        Line generator = Line.MakeLine(axisMiddle + (sourceEdge.Vertex1.Position - axisMiddle) * axisDirection * axisDirection, axisMiddle + (sourceEdge.Vertex2.Position - axisMiddle) * axisDirection * axisDirection);
                        // The uv of the axis middle comes from projecting the whole recovered axis
                        // when that succeeds, otherwise from PositionOf on the middle point.
                        ICurve2D projectedAxis = offsetSurface.GetProjectedCurve(recoveredAxis, 0.0);
                        GeoPoint2D middleUv = projectedAxis != null ? projectedAxis.PointAt(0.5) : offsetSurface.PositionOf(axisMiddle);
                        // vScale is how far one unit of v moves along the cylinder axis at that
                        // point. Near zero, axial distance cannot be turned into v, and the method
                        // returns false without trying later cases.
                        double vScale = offsetSurface.VDirection(middleUv) * axisDirection;
                        if (Math.Abs(vScale) <= Precision.eps)
                            return false;
                        // Axial distance from the middle divided by vScale gives the v offset,
                        // with u held fixed. Example: vScale = 2 and a start point 10 units below
                        // the middle gives v lowered by 5.
                        GeoPoint2D startUv = new GeoPoint2D(middleUv.x, middleUv.y + (generator.StartPoint - axisMiddle) * axisDirection / vScale);
                        GeoPoint2D endUv = new GeoPoint2D(middleUv.x, middleUv.y + (generator.EndPoint - axisMiddle) * axisDirection / vScale);
                        // Shifts endUv into the same period as startUv, so the Line2D does not
                        // jump across a seam.
                        SurfaceHelper.AdjustPeriodic(offsetSurface, new BoundingRect(new GeoPoint2D[] { startUv }), ref endUv);
                        ICurve2D onOffset = new Line2D(startUv, endUv);
                        ICurve2D onPlane = plane.GetProjectedCurve(generator, 0.0);
                        double residual = 0.0;
                        // Only the offset-surface side is checked by residual here; the plane side
                        // only has to project successfully.
                        for (int sample = 0; sample <= 16; sample++)
                            residual = Math.Max(residual, offsetSurface.PointAt(onOffset.PointAt(sample / 16.0)) | generator.PointAt(sample / 16.0));
                        if (residual <= Precision.eps && onPlane != null)
                        {
                            exactSweepAxis = generator;
                            exactDualAxis = new DualSurfaceCurve(generator, offsetSurface1, offsetSurface1 == offsetSurface ? onOffset : onPlane, offsetSurface2, offsetSurface2 == offsetSurface ? onOffset : onPlane);
                            return true;
                        }
                    }
                }

                // two planes: the axis is the intersection line
                if (offsetSurface1 is PlaneSurface plane1 && offsetSurface2 is PlaneSurface plane2)
                {
                    // An exception in this case becomes a trace and a false result with both
                    // outputs cleared; the later cases use the same pattern.
                    try
                    {
                        // Parallel planes make Intersect fail; a null direction is also treated as
                        // no intersection.
                        if (!plane1.Plane.Intersect(plane2.Plane, out GeoPoint linePoint, out GeoVector lineDirection) || lineDirection.IsNullVector())
                            return false;
                        // Normalizing makes L + ((P − L)·d)d the foot point of each endpoint on
                        // the intersection line.
                        lineDirection.Norm();
                        GeoPoint lineStart = linePoint + (startPoint - linePoint) * lineDirection * lineDirection;
                        GeoPoint lineEnd = linePoint + (endPoint - linePoint) * lineDirection * lineDirection;
                        // If both endpoints project to the same foot point, the line would have
                        // zero length, so the case fails.
                        if (Precision.IsEqual(lineStart, lineEnd))
                            return false;
                        Line line = Line.MakeLine(lineStart, lineEnd);
                        ICurve2D onPlane1 = plane1.GetProjectedCurve(line, 0.0);
                        ICurve2D onPlane2 = plane2.GetProjectedCurve(line, 0.0);
                        if (onPlane1 == null || onPlane2 == null)
                            return false;
                        exactSweepAxis = line;
                        exactDualAxis = new DualSurfaceCurve(line, offsetSurface1, onPlane1, offsetSurface2, onPlane2);
                        FilletTrace("recovered offset axis promoted to exact analytic line");
                        return true;
                    }
                    catch (Exception ex)
                    {
                        FilletTrace("exact plane/plane recovered-axis promotion exception " + ex.GetType().Name + ": " + ex.Message);
                        exactDualAxis = null;
                        exactSweepAxis = null;
                        return false;
                    }
                }

                // coaxial sphere and cylinder: the axis is a circle
                SphericalSurface sphere = offsetSurface1 as SphericalSurface ?? offsetSurface2 as SphericalSurface;
                // Requires a real sphere and a real cylinder whose center lies on the cylinder
                // axis within Precision.eps. Otherwise control goes to the else branch.
                if (sphere?.IsRealSphere == true && cylinder?.IsRealCylinder == true && Geometry.DistPL(sphere.Location, cylinder.Location, cylinder.ZAxis) < Precision.eps)
                {
                    try
                    {
                        double sphereRadius = sphere.RadiusX;
                        double cylinderRadius = cylinder.RadiusX;
                        // A coaxial sphere and cylinder meet in circles at height ±√(Rs² − Rc²)
                        // from the sphere center. Example: Rs = 5 and Rc = 3 give heightSquared =
                        // 16 and height ±4. A cylinder at least as wide as the sphere gives no
                        // circle, and the case returns false.
                        double heightSquared = (sphereRadius - cylinderRadius) * (sphereRadius + cylinderRadius);
                        if (heightSquared <= Precision.eps * Precision.eps)
                            return false;
                        GeoVector axisDirection = cylinder.ZAxis.Normalized;
                        GeoPoint axisMiddle = recoveredAxis.PointAt(0.5);
                        // The sign picks the circle on the same side of the sphere center as the
                        // recovered axis middle. A middle exactly at the center height gives sign
                        // 0 and is rejected.
                        double height = Math.Sign((axisMiddle - sphere.Location) * axisDirection) * Math.Sqrt(heightSquared);
                        if (height == 0.0)
                            return false;
                        GeoPoint circleCenter = sphere.Location + height * axisDirection;
                        // The circle is the cylinder's fixed-v curve at the circle center's v,
                        // running between the u values of the two edge vertices.
                        double v = cylinder.PositionOf(circleCenter).y;
                        double uStart = cylinder.PositionOf(sourceEdge.Vertex1.Position).x;
                        double uEnd = cylinder.PositionOf(sourceEdge.Vertex2.Position).x;
                        GeoPoint2D middleUv = cylinder.PositionOf(axisMiddle);
                        cylinder.DerivationAt(middleUv, out _, out GeoVector du, out _);
                        // The u derivative at the axis middle shows whether the recovered axis
                        // runs toward rising or falling u, and uEnd is shifted by whole turns to
                        // match. Example: uStart = 6, uEnd = 1 and a forward direction give uEnd =
                        // 1 + 2π ≈ 7.28.
                        if (du * recoveredAxis.DirectionAt(0.5) > 0.0)
                        {
                            while (uEnd <= uStart)
                                uEnd += 2.0 * Math.PI;
                        }
                        else
                        {
                            while (uEnd >= uStart)
                                uEnd -= 2.0 * Math.PI;
                        }
                        ICurve circle = cylinder.FixedV(v, uStart, uEnd);
                        // FixedV must return an Ellipse that is a circle; any other curve rejects
                        // the case.
                        if (!(circle is Ellipse ellipse && ellipse.IsCircle))
                            return false;
                        // On the cylinder the circle is a uv line at constant v, matching the
                        // FixedV construction.
                        ICurve2D onCylinder = new Line2D(new GeoPoint2D(uStart, v), new GeoPoint2D(uEnd, v));
                        ICurve2D onSphere = sphere.GetProjectedCurve(circle, 0.0);
                        if (onSphere == null)
                            return false;
                        double branchResidual = 0.0;
                        double supportResidual = 0.0;
                        // Tolerance is the larger of 100·eps and 1e-9 times the bigger radius.
                        // Example: a radius of 1000 allows 1e-6 when that exceeds 100·eps.
                        double tolerance = Math.Max(Precision.eps * 100.0, Math.Max(sphereRadius, cylinderRadius) * 1e-9);
                        for (int sample = 0; sample <= 32; sample++)
                        {
                            double parameter = sample / 32.0;
                            GeoPoint point = circle.PointAt(parameter);
                            // branchResidual measures how far the recovered axis lies from the
                            // circle, which confirms the chosen one of the two circles.
                            // supportResidual checks that both 2D curves map back onto the circle.
                            branchResidual = Math.Max(branchResidual, circle.DistanceTo(recoveredAxis.PointAt(parameter)));
                            supportResidual = Math.Max(supportResidual, point | cylinder.PointAt(onCylinder.PointAt(parameter)));
                            supportResidual = Math.Max(supportResidual, point | sphere.PointAt(onSphere.PointAt(parameter)));
                        }
                        if (!double.IsFinite(branchResidual) || !double.IsFinite(supportResidual) || branchResidual > tolerance || supportResidual > tolerance)
                            return false;
                        exactSweepAxis = circle;
                        // The 2D curves are ordered to match offsetSurface1 and offsetSurface2.
                        exactDualAxis = offsetSurface1 == sphere
                            ? new DualSurfaceCurve(circle, offsetSurface1, onSphere, offsetSurface2, onCylinder)
                            : new DualSurfaceCurve(circle, offsetSurface1, onCylinder, offsetSurface2, onSphere);
                        FilletTrace("recovered sphere/cylinder offset axis promoted to exact circle branchResidual=" + branchResidual.ToString("G17") + " supportResidual=" + supportResidual.ToString("G17"));
                        return true;
                    }
                    catch (Exception ex)
                    {
                        FilletTrace("sphere/cylinder axis promotion rejected: " + ex.Message);
                        exactDualAxis = null;
                        exactSweepAxis = null;
                        return false;
                    }
                }
                else
                {
                    // Two cylinders have no analytic case. Their axis data is only traced, and the
                    // extrusion test below then returns false for them.
                    if (offsetSurface1 is CylindricalSurface cylinder1 && offsetSurface2 is CylindricalSurface cylinder2)
                    {
                        LogCylinderAxisRange(cylinder1, "first");
                        LogCylinderAxisRange(cylinder2, "second");
                    }

                    // plane and linear extrusion: the axis is a fixed-v curve of the extrusion
                    SurfaceOfLinearExtrusion extrusion = offsetSurface1 as SurfaceOfLinearExtrusion ?? offsetSurface2 as SurfaceOfLinearExtrusion;
                    if (extrusion == null || plane == null)
                        return false;
                    try
                    {
                        // The vertices' u values bound the resulting curve. The recovered middle's
                        // u picks the straight line through the extrusion along which v is solved.
                        GeoPoint2D startUv = extrusion.PositionOf(sourceEdge.Vertex1.Position);
                        GeoPoint2D endUv = extrusion.PositionOf(sourceEdge.Vertex2.Position);
                        GeoPoint2D middleUv = extrusion.PositionOf(recoveredAxis.PointAt(0.5));
                        GeoVector planeNormal = plane.Normal;
                        GeoVector extrusionDirection = extrusion.Direction;
                        // The plane meets the line B + vD where n·(B + vD − L) = 0, so v = n·(L −
                        // B)/(n·D). The denominator is rejected when the extrusion direction
                        // nearly lies in the plane, using a tolerance relative to the two vector
                        // lengths.
                        double denominator = planeNormal * extrusionDirection;
                        double parallelTolerance = Math.Max(Precision.eps * 100.0, planeNormal.Length * extrusionDirection.Length * 1e-12);
                        if (!double.IsFinite(denominator) || Math.Abs(denominator) <= parallelTolerance)
                            return false;
                        GeoPoint basePoint = extrusion.PointAt(new GeoPoint2D(middleUv.x, 0.0));
                        double v = planeNormal * (plane.Location - basePoint) / denominator;
                        if (!double.IsFinite(v))
                            return false;
                        // The fixed-v curve runs from the start vertex's u to the end vertex's u;
                        // a null result fails the case.
                        ICurve analyticAxis = extrusion.FixedV(v, startUv.x, endUv.x);
                        if (analyticAxis == null)
                            return false;
                        // scale is the largest of the axis length, |filletRadius| and 1. Example:
                        // axis length 50 and radius 2 give scale 50 and tolerance max(1000·eps,
                        // 5e-6).
                        double scale = Math.Max(Math.Max(recoveredAxis.Length, Math.Abs(filletRadius)), 1.0);
                        double tolerance = Math.Max(Precision.eps * 1000.0, scale * 1e-7);
                        double recoveredLength = recoveredAxis.Length;
                        double analyticLength = analyticAxis.Length;
                        if (!double.IsFinite(recoveredLength) || !double.IsFinite(analyticLength) || analyticLength <= tolerance)
                        {
                            FilletTrace("recovered-axis analytic promotion rejected degenerate length recovered=" + recoveredLength.ToString("G17") + " analytic=" + analyticLength.ToString("G17") + " tolerance=" + tolerance.ToString("G17"));
                            return false;
                        }
                        double branchResidual = 0.0;
                        // This check against the recovered axis allows ten times the tolerance;
                        // the support check below uses the tolerance itself.
                        for (int sample = 0; sample <= 16; sample++)
                        {
                            GeoPoint point = recoveredAxis.PointAt(sample / 16.0);
                            branchResidual = Math.Max(branchResidual, analyticAxis.DistanceTo(point));
                        }
                        if (!double.IsFinite(branchResidual) || branchResidual > tolerance * 10.0)
                        {
                            FilletTrace("recovered-axis analytic promotion rejected branch residual=" + branchResidual.ToString("G17") + " recoveredLength=" + recoveredLength.ToString("G17") + " analyticLength=" + analyticLength.ToString("G17"));
                            return false;
                        }
                        // On the extrusion, the axis is the straight uv line between the uv of its
                        // endpoints, consistent with a fixed-v curve.
                        ICurve2D onExtrusion = new Line2D(extrusion.PositionOf(analyticAxis.StartPoint), extrusion.PositionOf(analyticAxis.EndPoint));
                        ICurve2D onPlane = plane.GetProjectedCurve(analyticAxis, 0.0);
                        if (onPlane == null)
                            return false;
                        double supportResidual = 0.0;
                        for (int sample = 0; sample <= 16; sample++)
                        {
                            double parameter = sample / 16.0;
                            GeoPoint point = analyticAxis.PointAt(parameter);
                            supportResidual = Math.Max(supportResidual, extrusion.PointAt(onExtrusion.PointAt(parameter)) | point);
                            supportResidual = Math.Max(supportResidual, plane.PointAt(onPlane.PointAt(parameter)) | point);
                        }
                        if (!double.IsFinite(supportResidual) || supportResidual > tolerance)
                            return false;
                        exactSweepAxis = analyticAxis;
                        // The 2D curves are ordered to follow offsetSurface1 and offsetSurface2.
                        if (offsetSurface1 == extrusion)
                            exactDualAxis = new DualSurfaceCurve(analyticAxis, offsetSurface1, onExtrusion, offsetSurface2, onPlane);
                        else
                            exactDualAxis = new DualSurfaceCurve(analyticAxis, offsetSurface1, onPlane, offsetSurface2, onExtrusion);
                        FilletTrace("recovered offset axis promoted to exact analytic curve=" + analyticAxis.GetType().Name + " residual=" + supportResidual.ToString("G17"));
                        return true;
                    }
                    catch (Exception ex)
                    {
                        FilletTrace("exact recovered-axis promotion exception " + ex.GetType().Name + ": " + ex.Message);
                        exactDualAxis = null;
                        exactSweepAxis = null;
                        return false;
                    }
                }

                GeoPoint JointPosition(Vertex vertex)
                {
                    // A joint is accepted only when it lies within 1e-6 of both offset surfaces;
                    // otherwise the raw vertex position is returned. The call uses the builder's
                    // edges field and the signedOffset argument.
                    if (TangentTorusFilletStations.Joint(sourceEdge, vertex, edges, signedOffset, out GeoPoint joint)
                        && offsetSurface1.GetDistance(joint) < 1e-6 && offsetSurface2.GetDistance(joint) < 1e-6)
                        return joint;
                    return vertex.Position;
                }

                // Diagnostic only: samples the recovered axis at 33 points and traces the cylinder
                // v spread, its world length via ZAxis.Length, and the worst PositionOf/PointAt
                // round-trip gap. It changes no output.
                void LogCylinderAxisRange(CylindricalSurface surface, string label)
                {
                    double vMin = double.MaxValue;
                    double vMax = double.MinValue;
                    double roundTrip = 0.0;
                    for (int index = 0; index <= 32; index++)
                    {
                        GeoPoint axisPoint = recoveredAxis.PointAt(index / 32.0);
                        GeoPoint2D uv = surface.PositionOf(axisPoint);
                        vMin = Math.Min(vMin, uv.y);
                        vMax = Math.Max(vMax, uv.y);
                        roundTrip = Math.Max(roundTrip, surface.PointAt(uv) | axisPoint);
                    }
                    FilletTrace("cylinder/cylinder recovered-axis " + label + " vRange=" + (vMax - vMin).ToString("G17") + " vWorld=" + ((vMax - vMin) * surface.ZAxis.Length).ToString("G17") + " roundTrip=" + roundTrip.ToString("G17") + " radius=" + surface.RadiusX.ToString("G17"));
                }
            }

            /// <summary>
            /// Finds the uv and 3D point where two stripes' rails meet on commonFace, whose rail
            /// pcurves are firstCommonPCurve and secondCommonPCurve. The contact arguments are
            /// reference points for distance scoring, and maximumExtension limits how far the
            /// curved-rail result may lie from them. On false, reason says why.
            /// intersectionOnFiniteRails becomes true only in the NURBS bounded branch.
            /// </summary>
            internal bool TryIntersectCommonRails(Face commonFace, IxviToFilletStripeData firstStripe, Edge firstCommonRail, GeoPoint firstCommonContact, ICurve2D firstCommonPCurve, IxviToFilletStripeData secondStripe, Edge secondCommonRail, GeoPoint secondCommonContact, ICurve2D secondCommonPCurve, double maximumExtension, out GeoPoint2D exactCommonUv, out GeoPoint exactCommonContact, out bool intersectionOnFiniteRails, out string reason)
            {
                // Out parameters get defaults because they must be set on every return path.
                exactCommonUv = GeoPoint2D.Origin;
                exactCommonContact = GeoPoint.Origin;
                intersectionOnFiniteRails = false;
                reason = null;
                if (commonFace?.Surface == null || firstStripe?.StripeFace?.Surface == null || secondStripe?.StripeFace?.Surface == null
                    || firstCommonRail?.Curve3D == null || secondCommonRail?.Curve3D == null || firstCommonPCurve == null || secondCommonPCurve == null)
                {
                    reason = "common rail data incomplete";
                    return false;
                }
                try
                {
                    // Two straight pcurves are intersected as infinite lines. The result can
                    // therefore lie beyond either segment, and no maximumExtension check applies
                    // on this path.
                    if (firstCommonPCurve is Line2D firstLine && secondCommonPCurve is Line2D secondLine)
                    {
                        if (!Geometry.IntersectLL(firstLine.StartPoint, firstLine.EndPoint, secondLine.StartPoint, secondLine.EndPoint, out exactCommonUv))
                        {
                            reason = "analytic support rail lines are parallel";
                            return false;
                        }
                        exactCommonContact = commonFace.Surface.PointAt(exactCommonUv);
                        return true;
                    }

                    // at least one rail is curved: examine the intersections of the rails
                    GeoPoint2DWithParameter[] intersections = firstCommonPCurve.Intersect(secondCommonPCurve);
                    // Tolerance is the larger of 2·eps and 1e-8 times the absolute value of the
                    // builder's radius.
                    double exactTolerance = Math.Max(Precision.eps * 2.0, Math.Abs(radius) * 1e-8);
                    double bestScore = double.MaxValue;
                    double bestResidual = double.MaxValue;
                    if (intersections != null)
                    {
                        for (int index = 0; index < intersections.Length; index++)
                        {
                            GeoPoint2D candidateUv = intersections[index].p;
                            // Refinement runs only when both stripes are rolling-ball surfaces and
                            // both rails are constant-u lines (start and end x equal within 1e-12)
                            // in their stripe's parameter space.
                            if (firstStripe.StripeFace.Surface is RollingBallFilletSurface firstRolling
                                && secondStripe.StripeFace.Surface is RollingBallFilletSurface secondRolling
                                && firstCommonRail.Curve2D(firstStripe.StripeFace) is Line2D firstRail
                                && secondCommonRail.Curve2D(secondStripe.StripeFace) is Line2D secondRail
                                && Math.Abs(firstRail.StartPoint.x - firstRail.EndPoint.x) < 1e-12
                                && Math.Abs(secondRail.StartPoint.x - secondRail.EndPoint.x) < 1e-12)
                            {
                                RollingBallFilletSurface firstContinued = firstRolling.WithOffsetContinuation();
                                RollingBallFilletSurface secondContinued = secondRolling.WithOffsetContinuation();
                                double firstU = firstRail.StartPoint.x;
                                double secondU = secondRail.StartPoint.x;
                                // Each rail's starting v comes from the candidate's position on
                                // the matching common pcurve.
                                double firstV = firstRail.PointAt(firstCommonPCurve.PositionOf(candidateUv)).y;
                                double secondV = secondRail.PointAt(secondCommonPCurve.PositionOf(candidateUv)).y;
                                bool converged = false;
                                GeoPoint2D refinedUv = candidateUv;
                                const double step = 1e-5;
                                // Newton iteration on (firstV, secondV). Each surface maps a rail
                                // point to a contact uv on the common surface, and the goal is
                                // both contacts within 1e-10 in 3D. Derivatives are central
                                // differences with step 1e-5. The second derivative is negated so
                                // that solving J1·s1 + J2·s2 = gap by Cramer's rule moves the two
                                // contacts together.
                                for (int iteration = 0; iteration < 24; iteration++)
                                {
                                    if (!firstContinued.TryGetContactParameter(firstU, firstV, commonFace.Surface, out GeoPoint2D firstContact)
                                        || !secondContinued.TryGetContactParameter(secondU, secondV, commonFace.Surface, out GeoPoint2D secondContact))
                                        break;
                                    if ((commonFace.Surface.PointAt(firstContact) | commonFace.Surface.PointAt(secondContact)) < 1e-10)
                                    {
                                        converged = true;
                                        refinedUv = firstContact;
                                        break;
                                    }
                                    if (!firstContinued.TryGetContactParameter(firstU, firstV - step, commonFace.Surface, out GeoPoint2D firstBefore)
                                        || !firstContinued.TryGetContactParameter(firstU, firstV + step, commonFace.Surface, out GeoPoint2D firstAfter)
                                        || !secondContinued.TryGetContactParameter(secondU, secondV - step, commonFace.Surface, out GeoPoint2D secondBefore)
                                        || !secondContinued.TryGetContactParameter(secondU, secondV + step, commonFace.Surface, out GeoPoint2D secondAfter))
                                        break;
                                    GeoVector2D firstDerivative = (1.0 / (2.0 * step)) * (firstAfter - firstBefore);
                                    GeoVector2D secondDerivative = -(1.0 / (2.0 * step)) * (secondAfter - secondBefore);
                                    GeoVector2D gap = secondContact - firstContact;
                                    double determinant = firstDerivative.x * secondDerivative.y - firstDerivative.y * secondDerivative.x;
                                    // A near-singular system, a failed contact query or a v step
                                    // above 0.1 ends the loop. Without convergence, the unrefined
                                    // candidate is kept.
                                    if (Math.Abs(determinant) < 1e-16)
                                        break;
                                    double firstStep = (gap.x * secondDerivative.y - gap.y * secondDerivative.x) / determinant;
                                    double secondStep = (firstDerivative.x * gap.y - firstDerivative.y * gap.x) / determinant;
                                    if (!double.IsFinite(firstStep) || !double.IsFinite(secondStep) || Math.Abs(firstStep) > 0.1 || Math.Abs(secondStep) > 0.1)
                                        break;
                                    firstV += firstStep;
                                    secondV += secondStep;
                                }
                                if (converged)
                                {
                                    candidateUv = refinedUv;
                                    FilletTrace("rolling common contact refined on paired exact rails");
                                }
                            }
                            try
                            {
                                // Shifts the candidate into the period of the first pcurve's span.
                                // An exception here is ignored and the uv is used as is.
                                SurfaceHelper.AdjustPeriodic(commonFace.Surface, new BoundingRect(new GeoPoint2D[] { firstCommonPCurve.StartPoint, firstCommonPCurve.EndPoint }), ref candidateUv);
                            }
                            catch
                            {
                            }
                            GeoPoint candidatePoint = commonFace.Surface.PointAt(candidateUv);
                            double firstDistance = candidatePoint | firstCommonContact;
                            double secondDistance = candidatePoint | secondCommonContact;
                            // Residual is the worse of the two StripeRailResidual results, one per
                            // stripe rail.
                            double residual = Math.Max(StripeRailResidual(firstStripe, firstCommonRail, exactTolerance, candidatePoint), StripeRailResidual(secondStripe, secondCommonRail, exactTolerance, candidatePoint));
                            double score = firstDistance + secondDistance;
                            // Score is the sum of the distances to both reference contacts. A
                            // candidate needs finite values, each distance within
                            // maximumExtension, a residual within tolerance and a score strictly
                            // below the best so far. Ties keep the earlier candidate.
                            if (double.IsFinite(score) && double.IsFinite(residual) && !(firstDistance > maximumExtension) && !(secondDistance > maximumExtension)
                                && !(residual > exactTolerance) && !(score >= bestScore))
                            {
                                bestScore = score;
                                bestResidual = residual;
                                exactCommonUv = candidateUv;
                                exactCommonContact = candidatePoint;
                            }
                        }
                    }
                    if (bestScore < double.MaxValue)
                    {
                        FilletTrace("rolling corner OCCT curved support rails intersection score=" + bestScore.ToString("G17") + " residual=" + bestResidual.ToString("G17"));
                        return true;
                    }

                    // When no candidate qualified, a straight pcurve on either side becomes the
                    // anchor for TryIntersectLineRail, together with the other stripe's rail. The
                    // first pcurve is tried first, and its result is returned as is.
                    if (firstCommonPCurve is Line2D firstAnchor)
                        return TryIntersectLineRail(firstAnchor, secondStripe, secondCommonRail, secondCommonContact, commonFace, maximumExtension, out exactCommonUv, out exactCommonContact, out reason);
                    if (secondCommonPCurve is Line2D secondAnchor)
                        return TryIntersectLineRail(secondAnchor, firstStripe, firstCommonRail, firstCommonContact, commonFace, maximumExtension, out exactCommonUv, out exactCommonContact, out reason);

                    // both rails curved on a NURBS face between two rolling-ball stripes
                    if (commonFace.Surface is NurbsSurface && firstStripe.StripeFace.Surface is RollingBallFilletSurface && secondStripe.StripeFace.Surface is RollingBallFilletSurface)
                    {
                        double bestDistance = double.MaxValue;
                        // Intersections are recomputed; par1 and par2 are the parameters on the
                        // first and second pcurve. Candidates more than 1e-5 outside [0,1] are
                        // dropped, and the rest are clamped into it.
                        foreach (GeoPoint2DWithParameter intersection in firstCommonPCurve.Intersect(secondCommonPCurve))
                        {
                            double firstParameter = intersection.par1;
                            double secondParameter = intersection.par2;
                            if (firstParameter < -1e-5 || firstParameter > 1.00001 || secondParameter < -1e-5 || secondParameter > 1.00001)
                                continue;
                            firstParameter = Math.Max(0.0, Math.Min(1.0, firstParameter));
                            secondParameter = Math.Max(0.0, Math.Min(1.0, secondParameter));
                            // Newton on the two curve parameters, solving d1·a − d2·b = gap by
                            // Cramer's rule. It stops when the 3D gap falls below 0.01·eps, when
                            // the tangents are nearly parallel, or when a step leaves [0,1] by
                            // more than 1e-9, which keeps the result on the finite rails.
                            for (int iteration = 0; iteration < 24; iteration++)
                            {
                                GeoPoint2D firstUv = firstCommonPCurve.PointAt(firstParameter);
                                GeoPoint2D secondUv = secondCommonPCurve.PointAt(secondParameter);
                                GeoVector2D gap = secondUv - firstUv;
                                if ((commonFace.Surface.PointAt(firstUv) | commonFace.Surface.PointAt(secondUv)) < Precision.eps * 0.01)
                                    break;
                                GeoVector2D firstDirection = firstCommonPCurve.DirectionAt(firstParameter);
                                GeoVector2D secondDirection = secondCommonPCurve.DirectionAt(secondParameter);
                                double determinant = firstDirection.x * secondDirection.y - firstDirection.y * secondDirection.x;
                                if (Math.Abs(determinant) < 1e-14 * firstDirection.Length * secondDirection.Length)
                                    break;
                                double nextFirst = firstParameter + (gap.x * secondDirection.y - gap.y * secondDirection.x) / determinant;
                                double nextSecond = secondParameter + (gap.x * firstDirection.y - gap.y * firstDirection.x) / determinant;
                                if (iteration == 0)
                                    FilletTrace("bounded procedural Newton proposed=" + nextFirst.ToString("R") + "/" + nextSecond.ToString("R") + " uvGap=" + gap.Length.ToString("R"));
                                if (nextFirst < -1e-9 || nextFirst > 1.000000001 || nextSecond < -1e-9 || nextSecond > 1.000000001)
                                    break;
                                firstParameter = Math.Max(0.0, Math.Min(1.0, nextFirst));
                                secondParameter = Math.Max(0.0, Math.Min(1.0, nextSecond));
                            }
                            GeoPoint2D firstRailUv = firstCommonPCurve.PointAt(firstParameter);
                            GeoPoint2D secondRailUv = secondCommonPCurve.PointAt(secondParameter);
                            GeoPoint contact = commonFace.Surface.PointAt(firstRailUv);
                            double residual = contact | commonFace.Surface.PointAt(secondRailUv);
                            // Here distance is the larger of the two reference distances, not
                            // their sum as in the scoring above.
                            double distance = Math.Max(contact | firstCommonContact, contact | secondCommonContact);
                            GeoPoint2D containedUv = firstRailUv;
                            FilletTrace("bounded procedural rail candidate parameters=" + firstParameter.ToString("R") + "/" + secondParameter.ToString("R") + " residual=" + residual.ToString("R") + " distance=" + distance.ToString("R") + " contains=" + commonFace.Contains(ref containedUv, true).ToString() + " stripeResidual=" + firstStripe.StripeFace.Surface.GetDistance(contact).ToString("R") + "/" + secondStripe.StripeFace.Surface.GetDistance(contact).ToString("R"));
                            // A candidate needs a 3D gap of at most 0.1·eps, must lie inside
                            // commonFace, must be within eps of both stripe surfaces and must beat
                            // the best distance. maximumExtension is not applied in this branch.
                            if (!(residual > Precision.eps * 0.1) && !(distance >= bestDistance) && commonFace.Contains(ref containedUv, true)
                                && !(firstStripe.StripeFace.Surface.GetDistance(contact) > Precision.eps) && !(secondStripe.StripeFace.Surface.GetDistance(contact) > Precision.eps))
                            {
                                bestDistance = distance;
                                exactCommonUv = firstRailUv;
                                exactCommonContact = contact;
                            }
                        }
                        if (bestDistance != double.MaxValue)
                        {
                            intersectionOnFiniteRails = true;
                            FilletTrace("rolling corner bounded procedural common contact=" + exactCommonContact.ToString() + " distance=" + bestDistance.ToString("R"));
                            return true;
                        }
                    }
                    // Reached when every path fails, including the NURBS branch finding no
                    // candidate or not applying.
                    reason = "neither support rail has an analytic line anchor or a verified bounded intersection";
                    return false;
                }
                catch (Exception ex)
                {
                    // Any exception becomes a false result, with its type and message as the
                    // reason.
                    reason = ex.GetType().Name + ": " + ex.Message;
                    return false;
                }
            }
        }
    }
}
