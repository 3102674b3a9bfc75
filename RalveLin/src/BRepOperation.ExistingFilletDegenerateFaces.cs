/*
 * Builds the small replacement faces used where an existing fillet chain collapses: a three-sided
 * sphere patch whose sections meet at a single apex on the other face, a sphere patch bridging a
 * planar face and a circular cylinder cap, and a planar cap closing one endpoint section. The
 * sphere builder first hands off to the plane-cylinder variant and only runs its own apex
 * construction when that returns null. Both sphere builders follow the same steps: place the
 * center, make three boundary arcs, build an orthogonal frame, set periodic parameter bounds,
 * project the arcs, then make and check the face. Every builder reports any rejection or exception
 * as null.
 */
using System;
using System.Collections.Generic;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns a spherical face of the given radius closing a fillet chain whose sections all
        /// touch the other face at one apex, or null when any geometric check fails. Needs at least
        /// two sections, and the first section's other face must be a cylinder of the same radius.
        /// </summary>
        private static RalveLin.GeoObject.Face MakeExistingFilletDegenerateSphereFaceForIxviTo(RalveLin.GeoObject.Face commonFace, List<IxviToAdaptiveFilletSection> sections, double radius, string diagnosticName) {
            if (sections == null || sections.Count < 2 || radius <= Precision.eps) return null;
            try {
                GeoPoint sphereCenter;
                // Tracing is on only when the environment variable equals "1", compared without
                // case. Trace messages go to standard error and never change the result.
                bool traceDegenerate = string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_CHAIN"), "1", StringComparison.OrdinalIgnoreCase);
                void TraceDegenerate(string message) {
                    if (traceDegenerate) {
                        Console.Error.WriteLine("[RoundEdges existing-chain] " + message);
                    }
                }
                // Captures sphereCenter, so it may only be called after the center is assigned
                // further down. The arc lies in the plane of the two radials and starts at angle 0
                // along radial0.
                RalveLin.GeoObject.ICurve MakeSphereArc(GeoPoint startPoint, GeoPoint endPoint) {
                    GeoVector radial0 = startPoint - sphereCenter;
                    GeoVector radial1 = endPoint - sphereCenter;
                    if (radial0.IsNullVector() || radial1.IsNullVector()) return null;
                    GeoVector axis = radial0 ^ radial1;
                    if (axis.IsNullVector()) return null;
                    axis.Norm();
                    GeoVector startDirection = axis ^ radial0;
                    if (startDirection.IsNullVector()) return null;
                    startDirection.Norm();
                    // The dot product is clamped to [-1, 1] so that rounding cannot push Math.Acos
                    // out of its domain. For example, perpendicular radials give a sweep of π/2.
                    double sweep = Math.Acos(Math.Max(-1.0, Math.Min(1.0, radial0.Normalized * radial1.Normalized)));
                    // Sweeps near zero or at π are rejected: coincident points give no arc, and
                    // antipodal points do not fix a unique plane.
                    if (sweep <= Precision.eps || sweep >= Math.PI) return null;
                    Plane plane = new Plane(sphereCenter, radial0, startDirection);
                    RalveLin.GeoObject.Ellipse arc = RalveLin.GeoObject.Ellipse.Construct();
                    // The arc uses the requested radius, not the length of radial0, so endpoints
                    // slightly off the sphere get snapped onto it.
                    arc.SetArcPlaneCenterRadiusAngles(plane, sphereCenter, radius, 0.0, sweep);
                    return arc;
                }

                IxviToAdaptiveFilletSection start = sections[0];
                IxviToAdaptiveFilletSection end = sections[sections.Count - 1];
                if (start == null || end == null || start.OtherFace == null ||
                    !(start.OtherFace.Surface is RalveLin.GeoObject.ICylinder cylinder)) return null;

                // The base tolerance is the larger of a relative 1e-5 of the radius and an
                // absolute floor. The radius test below therefore uses this same value, because
                // radius*1e-6 is always the smaller term.
                double radiusTolerance = Math.Max(radius * 1e-5, Precision.eps * 10000.0);
                if (Math.Abs(cylinder.Radius - radius) > Math.Max(radius * 1e-6, radiusTolerance)) {
                    TraceDegenerate("sphere reject radius cylinder=" + cylinder.Radius.ToString("G17") + " requested=" + radius.ToString("G17"));
                    return null;
                }

                // The plane-cylinder construction is tried first, and its face wins whenever it is
                // non-null.
                RalveLin.GeoObject.Face planeCylinderFace = MakeExistingFilletDegeneratePlaneCylinderSphereFaceForIxviTo(commonFace, start.Edge, start.OtherFace, cylinder, radius, diagnosticName);
                if (planeCylinderFace != null) return planeCylinderFace;

                // In a degenerate chain, every section's tangent point on the other face should
                // coincide with the first one. The loop rejects the chain as soon as any point
                // lies farther from the apex than max(radius*1e-4, radiusTolerance).
                GeoPoint apex = start.OtherTangent;
                double maxApexSpread = 0.0;
                for (int i = 1; i < sections.Count; i++) {
                    double spread = sections[i].OtherTangent | apex;
                    if (spread > maxApexSpread) maxApexSpread = spread;
                    if (spread > Math.Max(radius * 1e-4, radiusTolerance)) {
                        // The reported spread is the maximum seen up to the rejecting section, not
                        // over all sections.
                        TraceDegenerate("sphere reject apex spread=" + maxApexSpread.ToString("G17") + " sections=" + sections.Count.ToString());
                        return null;
                    }
                }

                // The center is offset from the apex along the direction from the corner toward
                // the first common tangent point, scaled to the radius. For example, with radius 2
                // and that direction along +x, the center is apex + (2, 0, 0).
                GeoVector sphereCenterOffset = start.CommonTangent - start.Corner;
                if (sphereCenterOffset.IsNullVector()) {
                    TraceDegenerate("sphere reject common offset null");
                    return null;
                }
                sphereCenterOffset.Length = radius;
                sphereCenter = apex + sphereCenterOffset;

                GeoPoint start0 = start.CommonTangent;
                GeoPoint start1 = end.CommonTangent;
                // The start tangent point, the end tangent point and the apex must all lie on the
                // sphere within max(radius*1e-4, radiusTolerance); otherwise the assumed center is
                // inconsistent.
                if (Math.Abs((start0 | sphereCenter) - radius) > Math.Max(radius * 1e-4, radiusTolerance) ||
                    Math.Abs((start1 | sphereCenter) - radius) > Math.Max(radius * 1e-4, radiusTolerance) ||
                    Math.Abs((apex | sphereCenter) - radius) > Math.Max(radius * 1e-4, radiusTolerance)) {
                    TraceDegenerate("sphere reject radius distances start=" + (start0 | sphereCenter).ToString("G17") + " end=" + (start1 | sphereCenter).ToString("G17") + " apex=" + (apex | sphereCenter).ToString("G17") + " radius=" + radius.ToString("G17"));
                    return null;
                }

                // Existing section arcs are cloned so the sections are not modified. The closing
                // arc between the two common tangent points is always built fresh on the sphere.
                RalveLin.GeoObject.ICurve boundary = start.ArcCurve?.Clone() ?? MakeSphereArc(start0, apex);
                RalveLin.GeoObject.ICurve endBoundary = end.ArcCurve?.Clone() ?? MakeSphereArc(apex, start1);
                RalveLin.GeoObject.ICurve closingBoundary = MakeSphereArc(start1, start0);
                // Each arc is oriented so that the three arcs run start0 → apex → start1 → start0.
                // A null result from the orienting helper is treated as a rejection.
                boundary = IxviToOrientCurveBetweenEndpoints(boundary, start0, apex, radiusTolerance);
                endBoundary = IxviToOrientCurveBetweenEndpoints(endBoundary, apex, start1, radiusTolerance);
                closingBoundary = IxviToOrientCurveBetweenEndpoints(closingBoundary, start1, start0, radiusTolerance);
                if (boundary == null || endBoundary == null || closingBoundary == null) {
                    TraceDegenerate("sphere reject boundary arc orientation");
                    return null;
                }

                GeoVector xAxis = apex - sphereCenter;
                GeoVector point0 = start0 - sphereCenter;
                GeoVector point1 = start1 - sphereCenter;
                if (xAxis.IsNullVector() || point0.IsNullVector() || point1.IsNullVector()) return null;
                // The frame starts the y axis toward start1. The z axis is built from the apex and
                // start0, with a cross product as fallback when the two coincide. The x axis and
                // then the y axis are recomputed so all three axes are perpendicular and have
                // length radius; z keeps its direction.
                GeoVector yAxis = point1;
                GeoVector zAxis = xAxis - point0;
                if (zAxis.IsNullVector()) zAxis = xAxis ^ point0;
                if (yAxis.IsNullVector() || zAxis.IsNullVector()) return null;
                yAxis.Length = radius;
                zAxis.Length = radius;
                xAxis = zAxis ^ yAxis;
                if (xAxis.IsNullVector()) return null;
                xAxis.Length = radius;
                yAxis = xAxis ^ zAxis;
                yAxis.Length = radius;

                RalveLin.GeoObject.SphericalSurface surface = new RalveLin.GeoObject.SphericalSurface(sphereCenter, yAxis, xAxis, zAxis);
                RalveLin.GeoObject.ICurve[] boundaries = new RalveLin.GeoObject.ICurve[] { boundary, endBoundary, closingBoundary };
                // The bounds are seeded with the first boundary's start point. Each endpoint is
                // shifted into the same periodic range before extending the rectangle, so points
                // across the seam do not widen the bounds by a full period.
                BoundingRect bounds = new BoundingRect(new GeoPoint2D[] { surface.PositionOf(boundaries[0].StartPoint) });
                for (int i = 0; i < boundaries.Length; i++) {
                    GeoPoint2D posStart = surface.PositionOf(boundaries[i].StartPoint);
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(surface, bounds, ref posStart);
                    bounds.MinMax(posStart);
                    GeoPoint2D posEnd = surface.PositionOf(boundaries[i].EndPoint);
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(surface, bounds, ref posEnd);
                    bounds.MinMax(posEnd);
                }
                surface.SetBounds(bounds);

                // Each arc is projected into the surface's parameter space and shifted into the
                // same periodic range as the bounds. A failed projection rejects the face.
                RalveLin.Curve2D.ICurve2D[] projectedBoundary = new RalveLin.Curve2D.ICurve2D[boundaries.Length];
                for (int i = 0; i < boundaries.Length; i++) {
                    projectedBoundary[i] = surface.GetProjectedCurve(boundaries[i], 0.0);
                    if (projectedBoundary[i] == null) return null;
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(surface, bounds, projectedBoundary[i]);
                }

                // The oriented assembly is tried first. The unoriented assembly, which may reorder
                // or reverse the curves, is used only when that fails.
                RalveLin.Shapes.Border faceBorder = RalveLin.Shapes.Border.FromOrientedList(projectedBoundary);
                if (faceBorder == null) {
                    faceBorder = RalveLin.Shapes.Border.FromUnorientedList(projectedBoundary, true);
                    if (faceBorder == null) {
                        TraceDegenerate("sphere reject border");
                        return null;
                    }
                }
                RalveLin.GeoObject.Face degenerateFace = RalveLin.GeoObject.Face.MakeFace(surface, new RalveLin.Shapes.SimpleShape(faceBorder));
                if (degenerateFace == null) return null;
                // A face that fails the consistency check is reversed once and checked again. If
                // it still fails, it is discarded.
                if (!degenerateFace.CheckConsistency()) {
                    degenerateFace.ReverseOrientation();
                    if (!degenerateFace.CheckConsistency()) return null;
                }
                return degenerateFace;
            } catch (Exception) {
                return null;
            }
        }
        /// <summary>
        /// Builds a sphere patch where a planar common face meets a cylinder of the fillet radius
        /// along a circular edge. It returns the first offset candidate that yields a consistent
        /// face, with attributes copied from the cylinder face.
        /// </summary>
        private static RalveLin.GeoObject.Face MakeExistingFilletDegeneratePlaneCylinderSphereFaceForIxviTo(
            RalveLin.GeoObject.Face commonFace,
            Edge edge,
            RalveLin.GeoObject.Face cylinderFace,
            RalveLin.GeoObject.ICylinder cylinder,
            double radius,
            string diagnosticName) {
            // Unlike the arc helper above, this one normalizes the radials first and only rejects
            // near-zero sweeps, not sweeps at π.
            RalveLin.GeoObject.ICurve MakeSphereArc(GeoPoint sphereCenter, GeoPoint startPoint, GeoPoint endPoint) {
                GeoVector radial0 = startPoint - sphereCenter;
                GeoVector radial1 = endPoint - sphereCenter;
                if (radial0.IsNullVector() || radial1.IsNullVector()) return null;
                radial0.Norm();
                radial1.Norm();
                GeoVector axis = radial0 ^ radial1;
                if (axis.IsNullVector()) return null;
                axis.Norm();
                GeoVector start = axis ^ radial0;
                if (start.IsNullVector()) return null;
                start.Norm();
                double sweep = Math.Acos(Math.Max(-1.0, Math.Min(1.0, radial0 * radial1)));
                if (sweep <= Precision.eps) return null;
                Plane plane = new Plane(sphereCenter, radial0, start);
                RalveLin.GeoObject.Ellipse arc = RalveLin.GeoObject.Ellipse.Construct();
                arc.SetArcPlaneCenterRadiusAngles(plane, sphereCenter, radius, 0.0, sweep);
                return arc;
            }

            // The common face must be planar and the edge must be a full circle with both vertices
            // present; anything else returns null before any geometry is built.
            if (commonFace == null || edge == null || cylinderFace == null || cylinder == null || radius <= Precision.eps) return null;
            RalveLin.GeoObject.PlaneSurface commonPlaneSurface = commonFace.Surface as RalveLin.GeoObject.PlaneSurface;
            if (commonPlaneSurface == null) return null;
            RalveLin.GeoObject.Ellipse cap = edge.Curve3D as RalveLin.GeoObject.Ellipse;
            if (cap == null || !cap.IsCircle) return null;
            if (edge.Vertex1 == null || edge.Vertex2 == null) return null;

            // The cylinder radius must match within max(eps*1000, radius*1e-6), which is tighter
            // than the apex-based builder.
            double radiusTolerance = Math.Max(Precision.eps * 1000.0, radius * 1e-6);
            if (Math.Abs(cylinder.Radius - radius) > radiusTolerance) return null;

            try {
                Plane initialFilletPlane = commonPlaneSurface.Plane;
                // axisLocation is where the cylinder axis pierces the common plane. It serves as
                // the origin for the radial directions to the edge vertices and for translating
                // the cap.
                GeoPoint axisLocation = initialFilletPlane.Intersect(cylinder.Axis.Location, cylinder.Axis.Direction);
                // The plane normal is taken at the parameter midpoint of the edge curve.
                GeoVector planeNormal = commonPlaneSurface.GetNormal(commonPlaneSurface.PositionOf(edge.Curve3D.PointAt(0.5)));
                if (planeNormal.IsNullVector()) return null;
                planeNormal.Norm();
                // The directions from the axis point to the two edge vertices are rescaled to the
                // radius. For example, with radius 3, a vertex 2.9 away still yields a 3-long
                // radial.
                GeoVector r1 = edge.Vertex1.Position - axisLocation;
                GeoVector r2 = edge.Vertex2.Position - axisLocation;
                if (r1.IsNullVector() || r2.IsNullVector()) return null;
                r1.Length = radius;
                r2.Length = radius;

                double radialTolerance = Math.Max(Precision.eps * 1000.0, radius * 1e-5);
                // Offsets of −radius and then +radius are tried in that order, so the first side
                // that succeeds decides the result.
                double[] offsets = new double[] { -radius, radius };
                for (int attempt = 0; attempt < offsets.Length; attempt++) {
                    RalveLin.GeoObject.PlaneSurface fps = commonPlaneSurface.GetOffsetSurface(offsets[attempt]) as RalveLin.GeoObject.PlaneSurface;
                    if (fps == null) continue;
                    Plane filletPlane = fps.Plane;
                    // The sphere center is where the cylinder axis meets the offset plane.
                    GeoPoint sphereCenter = filletPlane.Intersect(cylinder.Axis.Location, cylinder.Axis.Direction);

                    // planeP1 is reached by stepping back from the center by the offset along the
                    // plane normal. p1 and p2 are the edge vertex radials carried over to the new
                    // center.
                    GeoPoint planeP1 = sphereCenter - offsets[attempt] * planeNormal;
                    GeoPoint p1 = sphereCenter + r1;
                    GeoPoint p2 = sphereCenter + r2;
                    RalveLin.GeoObject.ICurve planeArc = MakeSphereArc(sphereCenter, planeP1, p1);
                    // The existing circular cap is translated by the same displacement that moves
                    // the axis point to the sphere center, so its ends land near p1 and p2.
                    RalveLin.GeoObject.ICurve existingCap = ((RalveLin.GeoObject.ICurve)cap).CloneModified(ModOp.Translate(sphereCenter - axisLocation));
                    RalveLin.GeoObject.ICurve opposite = MakeSphereArc(sphereCenter, p2, planeP1);

                    existingCap = IxviToOrientCurveBetweenEndpoints(existingCap, p1, p2, radialTolerance);
                    if (planeArc == null || existingCap == null || opposite == null) continue;

                    // This is the same frame construction as the apex-based builder, but without
                    // the cross-product fallback. A null z axis skips this offset instead of being
                    // repaired.
                    GeoVector xAxis = planeP1 - sphereCenter;
                    GeoVector point0 = p1 - sphereCenter;
                    GeoVector point1 = p2 - sphereCenter;
                    if (xAxis.IsNullVector() || point0.IsNullVector() || point1.IsNullVector()) continue;
                    GeoVector yAxis = point1;
                    GeoVector zAxis = xAxis - point0;
                    if (yAxis.IsNullVector() || zAxis.IsNullVector()) continue;
                    yAxis.Length = radius;
                    zAxis.Length = radius;
                    xAxis = zAxis ^ yAxis;
                    if (xAxis.IsNullVector()) continue;
                    xAxis.Length = radius;
                    yAxis = xAxis ^ zAxis;
                    yAxis.Length = radius;

                    RalveLin.GeoObject.SphericalSurface surface = new RalveLin.GeoObject.SphericalSurface(sphereCenter, yAxis, xAxis, zAxis);
                    // The bounds come from the three corner points only, each shifted into one
                    // periodic range before extending the rectangle.
                    BoundingRect bounds = new BoundingRect(new GeoPoint2D[] { surface.PositionOf(planeP1) });
                    GeoPoint2D pos = surface.PositionOf(p1);
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(surface, bounds, ref pos);
                    bounds.MinMax(pos);
                    pos = surface.PositionOf(p2);
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(surface, bounds, ref pos);
                    bounds.MinMax(pos);
                    surface.SetBounds(bounds);

                    RalveLin.Curve2D.ICurve2D c0 = surface.GetProjectedCurve(planeArc, 0.0);
                    RalveLin.Curve2D.ICurve2D c1 = surface.GetProjectedCurve(existingCap, 0.0);
                    RalveLin.Curve2D.ICurve2D c2 = surface.GetProjectedCurve(opposite, 0.0);
                    if (c0 == null || c1 == null || c2 == null) continue;
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(surface, bounds, c0);
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(surface, bounds, c1);
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(surface, bounds, c2);

                    // Only the unoriented border assembly is used here, since the three arcs are
                    // not built in a guaranteed chain order.
                    RalveLin.Shapes.Border faceBorder = RalveLin.Shapes.Border.FromUnorientedList(new RalveLin.Curve2D.ICurve2D[] { c0, c1, c2 }, true);
                    if (faceBorder == null) continue;
                    RalveLin.GeoObject.Face bridge = RalveLin.GeoObject.Face.MakeFace(surface, new RalveLin.Shapes.SimpleShape(faceBorder));
                    if (bridge == null) continue;
                    if (!bridge.CheckConsistency()) {
                        bridge.ReverseOrientation();
                        if (!bridge.CheckConsistency()) continue;
                    }
                    // The bridge takes the cylinder face's attributes, so it looks like part of
                    // that face.
                    bridge.CopyAttributes(cylinderFace);
                    return bridge;
                }
                // Reached when both offsets fail.
                return null;
            } catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// Builds a planar cap face at one fillet endpoint, bounded by the section corner and the
        /// fillet arc. A supplied boundary curve takes precedence over the section's own arc.
        /// Returns null on any failure.
        /// </summary>
        private static RalveLin.GeoObject.Face MakeExistingFilletAdaptiveEndpointCapFaceForIxviTo(IxviToAdaptiveFilletSection section, RalveLin.GeoObject.ICurve filletBoundaryCurve) {
            // Requires at least two arc points, even though only the arc curve and the corner are
            // used below.
            if (section == null || section.ArcPoints == null || section.ArcPoints.Length < 2) return null;
            try {
                List<RalveLin.GeoObject.ICurve> curves = new List<RalveLin.GeoObject.ICurve>();
                RalveLin.GeoObject.ICurve arc = null;
                if (filletBoundaryCurve != null) {
                    arc = filletBoundaryCurve.Clone();
                } else if (section.ArcCurve != null) {
                    arc = section.ArcCurve.Clone();
                }
                if (arc == null) return null;
                try {
                    // Orientation is chosen by summed distances. If the arc starts at OtherTangent
                    // and ends at CommonTangent, the same-order sum is large, the crossed sum is
                    // about zero, and the arc is reversed. If this comparison throws, the arc
                    // keeps its orientation.
                    double sameOrientation = (arc.StartPoint | section.CommonTangent) + (arc.EndPoint | section.OtherTangent);
                    double crossOrientation = (arc.StartPoint | section.OtherTangent) + (arc.EndPoint | section.CommonTangent);
                    if (crossOrientation < sameOrientation) arc.Reverse();
                } catch {
                }

                GeoPoint arcStart = arc.StartPoint;
                GeoPoint arcEnd = arc.EndPoint;
                // Connecting lines from the corner are added only where there is a real gap. This
                // avoids zero-length lines when an arc end already sits on the corner.
                if ((section.Corner | arcStart) > Precision.eps) curves.Add(RalveLin.GeoObject.Line.TwoPoints(section.Corner, arcStart));
                curves.Add(arc);
                if ((arcEnd | section.Corner) > Precision.eps) curves.Add(RalveLin.GeoObject.Line.TwoPoints(arcEnd, section.Corner));

                RalveLin.GeoObject.Path path = RalveLin.GeoObject.Path.Construct();
                // The curves must join into a closed path. Otherwise no planar cap can be formed.
                if (!path.Set(curves.ToArray()) || !path.IsClosed) return null;
                RalveLin.GeoObject.Face cap = MakePlanarFaceFromPathForIxviTo(path);
                // The approximate ordered-border construction is a second attempt used only when
                // the direct planar face fails.
                if (cap == null) cap = MakePlanarFaceFromPathApproxOrderedBorderForIxviTo(path);
                if (cap == null) return null;
                if (!cap.CheckConsistency()) {
                    cap.ReverseOrientation();
                    if (!cap.CheckConsistency()) return null;
                }
                return cap;
            } catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// Returns a clone of the endpoint boundary arc, oriented from CommonTangent to
        /// OtherTangent. It uses the same choice of source curve and the same distance test as the
        /// cap builder, but makes no face.
        /// </summary>
        private static RalveLin.GeoObject.ICurve MakeExistingFilletEndpointBoundaryCurveForIxviTo(IxviToAdaptiveFilletSection section, RalveLin.GeoObject.ICurve filletBoundaryCurve) {
            if (section == null) return null;
            RalveLin.GeoObject.ICurve boundary = null;
            try {
                // A failing clone is treated the same as a missing curve, and yields null.
                boundary = filletBoundaryCurve != null ? filletBoundaryCurve.Clone() : section.ArcCurve?.Clone();
            } catch {
                boundary = null;
            }
            if (boundary == null) return null;
            try {
                double sameOrientation = (boundary.StartPoint | section.CommonTangent) + (boundary.EndPoint | section.OtherTangent);
                double crossOrientation = (boundary.StartPoint | section.OtherTangent) + (boundary.EndPoint | section.CommonTangent);
                if (crossOrientation < sameOrientation) boundary.Reverse();
            } catch {
            }
            // The curve may be returned unreversed if the orientation comparison threw.
            return boundary;
        }
    }
}
