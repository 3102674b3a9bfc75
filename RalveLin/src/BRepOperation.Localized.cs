/*
 * Builds the local geometry for rounding an edge or a corner of a solid, checks it, and joins it
 * into a closed shell. Single arcs come from CreateReplacementArc, and CreateLocalCylinderStrip
 * sweeps an arc along an extrusion. BuildLocalSphericalRoundCandidate closes a three-arc corner
 * with a sphere patch, using OrientClosedLoop, BringCurveNear and the match helpers.
 * ConnectLocalRoundFaces and SelectLocalRoundShell then stitch sphere–cylinder seams and pick one
 * closed shell from the sewing candidates by topology and volume. The round methods share a
 * LocalRoundContext passed by ref, which holds the radius, tolerances, trace flag and per-edge
 * arrays, while the plane-plane helpers read a PlanePlaneEdgeContext. Most failures return null
 * after tracing a reason.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation
    {
        /// <summary>
        /// Small localized replacement for an exported arc.  Given the replacement endpoints and
        /// a normal in local direction, try the equivalent/reversed constructions and keep the
        /// representation whose endpoints match the replacement topology.
        /// </summary>
        static Ellipse CreateReplacementArc(GeoPoint center, GeoPoint start, GeoPoint end,
            GeoVector normal, ref LocalRoundContext context)
        {
            // Both radius vectors are measured from the given center. A zero-length one means an
            // endpoint sits on the center, and then no arc plane can be formed.
            GeoVector startVec = start - center;
            GeoVector endVec = end - center;
            if (startVec.IsNullVector() || endVec.IsNullVector() || normal.IsNullVector())
            {
                Trace("arc rejected: null radius/normal", ref context);
                return null;
            }

            // Both endpoints must lie on the circle of context.radius within pointTolerance. For
            // example, with radius 5 and tolerance 1e-6, an endpoint at distance 5.00001 is
            // rejected.
            double radius = startVec.Length;
            double resultLenght = endVec.Length;
            if (Math.Abs(radius - context.radius) > context.pointTolerance ||
                Math.Abs(resultLenght - context.radius) > context.pointTolerance)
            {
                Trace("arc rejected: radius mismatch startLen=" + radius.ToString("G17") +
                    " endLen=" + resultLenght.ToString("G17") + " start=" + Format(start) +
                    " end=" + Format(end) + " center=" + Format(center), ref context);
                return null;
            }

            GeoVector startUnit = startVec.Normalized;
            GeoVector endUnit = endVec.Normalized;
            // Clamping the dot product to [-1,1] keeps Acos from returning NaN when rounding
            // pushes the product of two unit vectors slightly past 1. Acos yields 0..π, so this is
            // the shorter angle between the radii; perpendicular radii give π/2.
            double sweep = Math.Acos(Math.Max(-1.0, Math.Min(1.0, startUnit * endUnit)));
            // A sweep near zero collapses the arc. At π the radii are opposite, so they no longer
            // fix which side the arc lies on, and the case is rejected.
            if (sweep <= Precision.eps || sweep >= Math.PI)
            {
                Trace("arc rejected: sweep=" + sweep.ToString("G17"), ref context);
                return null;
            }

            // The arc is always built from startVec through a positive sweep in the plane spanned
            // by startVec and normal×startVec. Flipping the normal flips that second axis and so
            // the side the arc turns toward, so the endpoint test picks the orientation that
            // reaches end.
            for (int attempt = 0; attempt < 2; ++attempt)
            {
                GeoVector candidateNormal = attempt == 0 ? normal : -normal;
                if (candidateNormal.IsNullVector())
                    continue;

                candidateNormal.Norm();
                // secondAxis is normal×startVec. It vanishes when the normal is parallel to the
                // start radius, and such an orientation is skipped.
                GeoVector secondAxis = candidateNormal ^ startVec;
                if (secondAxis.IsNullVector())
                    continue;

                secondAxis.Norm();
                try
                {
                    Ellipse arc = Ellipse.Construct();
                    // The plane's first direction is startVec, and the arc runs from angle 0 to
                    // sweep at context.radius. The endpoint check below decides whether this
                    // orientation produced the requested arc.
                    arc.SetArcPlaneCenterRadiusAngles(new Plane(center, startVec, secondAxis),
                        center, context.radius, 0.0, sweep);
                    if ((arc.StartPoint | start) <= context.pointTolerance &&
                        (arc.EndPoint | end) <= context.pointTolerance)
                    {
                        return arc;
                    }
                }
                catch
                {
                    // try the opposite normal orientation
                }
            }

            // Reached when neither normal orientation gave matching endpoints or both
            // constructions threw.
            Trace("arc rejected: construct failed", ref context);

            return null;
        }

        /// <summary>
        /// Build the cylindrical strip swept by the start arc along the extrusion, choosing the
        /// angular direction whose end matches the end point of the arc.
        /// </summary>
        static Face CreateLocalCylinderStrip(GeoPoint center, Ellipse startArc,
            GeoVector extrusion, ref LocalRoundContext context)
        {
            // Without an arc or with a zero extrusion there is nothing to sweep.
            if (startArc == null || extrusion.IsNullVector())
                return null;

            GeoVector axisDirection = extrusion.Normalized;
            // upperRadius comes from the arc's start point and lowerRadius from its end point,
            // both relative to the center. They become the angle-0 and angle-sweep directions of
            // the strip.
            GeoVector upperRadius = startArc.StartPoint - center;
            GeoVector lowerRadius = startArc.EndPoint - center;
            if (upperRadius.IsNullVector() || lowerRadius.IsNullVector())
                return null;

            double radius = upperRadius.Length;
            if (radius <= Precision.eps ||
                Math.Abs(lowerRadius.Length - radius) > context.pointTolerance)
            {
                Trace("cylinder strip rejected: invalid radius", ref context);
                return null;
            }

            // refDir = axis × start radius is perpendicular to both. It is null when the extrusion
            // runs along the radius, because then no cylinder around that axis passes through the
            // arc.
            GeoVector refDir = axisDirection ^ upperRadius;
            if (refDir.IsNullVector())
            {
                Trace("cylinder strip rejected: axis parallel to radius", ref context);
                return null;
            }

            refDir.Norm();
            // refDir is scaled to the radius so that the two radial directions handed to the
            // cylinder have equal length.
            refDir = radius * refDir;
            GeoVector upperRadiusUnit = upperRadius.Normalized;
            GeoVector lowerRadiusUnit = lowerRadius.Normalized;
            // Same clamped Acos as in CreateReplacementArc, giving the arc's opening angle in
            // 0..π.
            double sweep = Math.Acos(Math.Max(-1.0,
                Math.Min(1.0, upperRadiusUnit * lowerRadiusUnit)));
            if (sweep <= Precision.eps || sweep >= Math.PI)
            {
                Trace("cylinder strip rejected: invalid sweep=" + sweep.ToString("G17"), ref context);
                return null;
            }

            // The code treats u as the angle measured from upperRadius toward refDir and v as the
            // height along axisDirection, as the corner evaluations below rely on.
            CylindricalSurface cylinder = new CylindricalSurface(center, upperRadius,
                refDir, axisDirection);
            // The cylinder is evaluated at +sweep and -sweep at height 0, and whichever point
            // lands closer to the arc end fixes the sign. If refDir points away from the arc's end
            // side, -sweep wins and angularSweep is negative.
            double positiveStartCloseness = cylinder.PointAt(new GeoPoint2D(sweep, 0.0)) |
                startArc.EndPoint;
            double negativeStartCloseness = cylinder.PointAt(new GeoPoint2D(-sweep, 0.0)) |
                startArc.EndPoint;
            double angularSweep = positiveStartCloseness <= negativeStartCloseness ?
                sweep : -sweep;
            // The extrusion direction was normalized for the axis, so v runs from 0 to the full
            // extrusion length.
            double height = extrusion.Length;

            GeoPoint2D lowerStart = new GeoPoint2D(0.0, 0.0);
            GeoPoint2D lowerEnd = new GeoPoint2D(angularSweep, 0.0);
            GeoPoint2D upperEnd = new GeoPoint2D(angularSweep, height);
            GeoPoint2D upperStart = new GeoPoint2D(0.0, height);

            // Both branches trace the same UV rectangle. For a negative sweep the order is changed
            // so the loop still runs counterclockwise in (u,v): with s<0 the path
            // (0,0)→(0,h)→(s,h)→(s,0) has the positive shoelace area -2·s·h.
            ICurve2D[] loop;
            if (angularSweep > 0.0)
            {
                loop = new ICurve2D[]
                {
                    new Line2D(lowerStart, lowerEnd),
                    new Line2D(lowerEnd, upperEnd),
                    new Line2D(upperEnd, upperStart),
                    new Line2D(upperStart, lowerStart)
                };
            }
            else
            {
                loop = new ICurve2D[]
                {
                    new Line2D(lowerStart, upperStart),
                    new Line2D(upperStart, upperEnd),
                    new Line2D(upperEnd, lowerEnd),
                    new Line2D(lowerEnd, lowerStart)
                };
            }

            // The far-side corners are the arc endpoints translated by the whole extrusion vector.
            GeoPoint upperSecondArcStart = startArc.StartPoint + extrusion;
            GeoPoint upperSecondArcEnd = startArc.EndPoint + extrusion;
            // uvResidual is the largest distance between a UV corner evaluated on the cylinder and
            // the 3D corner it should hit. Any value above pointTolerance means the
            // parameterisation does not reproduce the arc and its translate.
            double uvResidual = Math.Max(
                Math.Max(cylinder.PointAt(lowerStart) | startArc.StartPoint,
                    cylinder.PointAt(lowerEnd) | startArc.EndPoint),
                Math.Max(cylinder.PointAt(upperStart) | upperSecondArcStart,
                    cylinder.PointAt(upperEnd) | upperSecondArcEnd));
            if (uvResidual > context.pointTolerance)
            {
                Trace("cylinder strip rejected: UV/3D corner mismatch=" +
                    uvResidual.ToString("G17"), ref context);
                return null;
            }

            try
            {
                // The loop is already oriented, so it is handed over as is. A null border abandons
                // the strip without a trace.
                Border cylinderBorder = Border.FromOrientedList(loop);
                if (cylinderBorder == null)
                    return null;

                Face cylinderFace = Face.MakeFace(cylinder, new SimpleShape(cylinderBorder));
                // A face that was not created or that fails its own consistency check is discarded
                // rather than returned.
                if (cylinderFace == null || !cylinderFace.CheckConsistency())
                {
                    Trace("cylinder strip rejected: inconsistent face", ref context);
                    return null;
                }

                return cylinderFace;
            }
            catch (Exception ex)
            {
                // Every exception from border or face construction becomes a null result, with
                // only the exception type traced.
                Trace("cylinder strip rejected: " + ex.GetType().Name, ref context);
                return null;
            }
        }
        /// <summary>
        /// Find the untouched host wall that joins the generated tangent corners.
        /// </summary>
        static Face FindHostWallForLocalEdge(int edgeIndex, GeoPoint tangentPrimary,
            GeoPoint tangentSecondary, ref LocalRoundContext context)
        {
            // Every face of the solid being rounded is scanned. The two faces meeting at the edge
            // are skipped, as is any face that is not a PlaneSurface.
            Face[] faces = context.toRound.Faces;
            GeoPoint far = context.farPoints[edgeIndex];
            GeoVector edgeDirection = context.edgeDirections[edgeIndex];
            for (int index = 0; index < faces.Length; ++index)
            {
                Face candidate = faces[index];
                if (candidate == null || candidate == context.primaryFaces[edgeIndex] ||
                    candidate == context.secondaryFaces[edgeIndex] ||
                    !(candidate.Surface is PlaneSurface))
                    continue;

                // The normal is sampled at the parameter of the edge's far point. For a plane it
                // is the same everywhere.
                GeoVector normal = candidate.Surface.GetNormal(
                    candidate.Surface.PositionOf(far));
                if (normal.IsNullVector())
                    continue;

                normal.Norm();
                // The wall's normal must be nearly parallel to the edge direction, with |cos| ≥
                // 0.9 (within roughly 25.8°). This means the wall stands across the edge rather
                // than along it.
                if (Math.Abs(normal * edgeDirection) < 0.9)
                    continue;

                // The wall must contain the far point and both tangent corners within
                // localPrecision. The first face in array order that passes is returned.
                if (FaceContainsPoint3D(candidate, far, context.localPrecision) &&
                    FaceContainsPoint3D(candidate, tangentPrimary, context.localPrecision) &&
                    FaceContainsPoint3D(candidate, tangentSecondary, context.localPrecision))
                    return candidate;
            }

            // null when no planar face passes all tests.
            return null;
        }

        /// <summary>
        /// Build a spherical-octant candidate from the three generated boundary arcs.  Several
        /// axis orientations of the support sphere are tried; the candidate with the smallest UV
        /// extent whose pcurves match the arcs and whose interior lies in the expected octant is
        /// kept.
        /// </summary>
        static Face BuildLocalSphericalRoundCandidate(
            List<Ellipse> boundaryArcs, ref LocalRoundContext context)
        {
            // A corner patch needs exactly three boundary arcs.
            if (boundaryArcs == null || boundaryArcs.Count != 3)
                return null;

            try
            {
                // Three arcs that form a closed triangle share their six endpoints pairwise, which
                // collapses them to three corners. Any other count of distinct points rejects the
                // input.
                List<GeoPoint> uniqueBoundaryPoints = new List<GeoPoint>();
                for (int arcIndex = 0; arcIndex < boundaryArcs.Count; ++arcIndex)
                {
                    AddUniqueBoundaryPoint(boundaryArcs[arcIndex].StartPoint, ref context,
                        ref uniqueBoundaryPoints);
                    AddUniqueBoundaryPoint(boundaryArcs[arcIndex].EndPoint, ref context,
                        ref uniqueBoundaryPoints);
                }
                if (uniqueBoundaryPoints.Count != 3)
                    return null;

                GeoVector[] cornerRadii = new GeoVector[3];
                for (int cornerIndex = 0; cornerIndex < cornerRadii.Length; ++cornerIndex)
                {
                    // Each corner radius is taken from the sphere center; a zero one means a
                    // corner coincides with the center.
                    cornerRadii[cornerIndex] = uniqueBoundaryPoints[cornerIndex] - context.sphereCenter;
                    if (cornerRadii[cornerIndex].IsNullVector())
                        return null;
                }

                // Each tuple holds a pole axis, a seam-reference axis and a label. The label is
                // used only in trace output.
                List<Tuple<GeoVector, GeoVector, string>> axisCandidates =
                    new List<Tuple<GeoVector, GeoVector, string>>();
                // The first candidate uses the sum of the three edge directions as the pole and
                // the difference of the first two as the seam reference.
                AppendSphereAxisCandidate(
                    context.edgeDirections[0] + context.edgeDirections[1] + context.edgeDirections[2],
                    context.edgeDirections[0] - context.edgeDirections[1],
                    "edge-sum", ref context, ref axisCandidates);

                // Each of the three corner pairs adds four candidates: the pole runs along their
                // difference in either direction, and the seam reference points toward or away
                // from the third corner. That gives at most 1 + 3×4 = 13 candidates, fewer when
                // AppendSphereAxisCandidate discards degenerate ones.
                for (int first = 0; first < cornerRadii.Length; ++first)
                {
                    for (int second = first + 1; second < cornerRadii.Length; ++second)
                    {
                        // The indices 0, 1 and 2 sum to 3, so this is the remaining index; for
                        // example first=0 and second=2 give third=1.
                        int third = 3 - first - second;
                        AppendSphereAxisCandidate(cornerRadii[first] - cornerRadii[second],
                            cornerRadii[third], "boundary-diff-" + first + second,
                            ref context, ref axisCandidates);
                        AppendSphereAxisCandidate(cornerRadii[second] - cornerRadii[first],
                            cornerRadii[third], "boundary-diff-" + second + first,
                            ref context, ref axisCandidates);
                        AppendSphereAxisCandidate(cornerRadii[first] - cornerRadii[second],
                            -cornerRadii[third], "boundary-diff-negx-" + first + second,
                            ref context, ref axisCandidates);
                        AppendSphereAxisCandidate(cornerRadii[second] - cornerRadii[first],
                            -cornerRadii[third], "boundary-diff-negx-" + second + first,
                            ref context, ref axisCandidates);
                    }
                }

                Face best = null;
                double bestHeight = double.MaxValue;
                // endpointTolerance is the larger of 10× pointTolerance and radius·1e-6, and
                // curveTolerance is at least radius·1e-5. For radius 2 and pointTolerance 1e-7
                // they are 2e-6 and 2e-5.
                double endpointTolerance = Math.Max(context.pointTolerance * 10.0,
                    context.radius * 1.0e-6);
                double curveTolerance = Math.Max(endpointTolerance, context.radius * 1.0e-5);
                // The negated weighted sum of the edge directions, set to the sphere radius, gives
                // a point on the sphere that must fall inside the accepted patch. A zero
                // combination leaves no direction, so the corner is rejected.
                GeoVector expectedInteriorTranslation = -(2.0 * context.edgeDirections[0] +
                    3.0 * context.edgeDirections[1] + 5.0 * context.edgeDirections[2]);
                if (expectedInteriorTranslation.IsNullVector())
                    return null;
                expectedInteriorTranslation.Length = context.radius;
                GeoPoint expectedInteriorPoint = context.sphereCenter + expectedInteriorTranslation;

                for (int axisIndex = 0; axisIndex < axisCandidates.Count; ++axisIndex)
                {
                    GeoVector zAxis = axisCandidates[axisIndex].Item1;
                    GeoVector xAxis = axisCandidates[axisIndex].Item2;
                    // y = z × x. Since AppendSphereAxisCandidate made x perpendicular to z, this
                    // is null only for degenerate input; it is scaled so all three axes have
                    // radius length.
                    GeoVector yAxis = zAxis ^ xAxis;
                    if (yAxis.IsNullVector())
                        continue;

                    yAxis.Length = context.radius;
                    SphericalSurface sphere = new SphericalSurface(context.sphereCenter,
                        xAxis, yAxis, zAxis);
                    // The UV box starts at the first arc's start point. Each later point is
                    // shifted by whole periods relative to the box before it extends it, so the
                    // box grows on one continuous sheet.
                    BoundingRect uvExtent = new BoundingRect(new GeoPoint2D[]
                    {
                        sphere.PositionOf(boundaryArcs[0].StartPoint)
                    });
                    bool crossesSphericalPole = false;
                    ICurve2D[] projected;
                    for (int arcIndex = 0; arcIndex < boundaryArcs.Count; ++arcIndex)
                    {
                        GeoPoint2D start = sphere.PositionOf(boundaryArcs[arcIndex].StartPoint);
                        SurfaceHelper.AdjustPeriodic(sphere, uvExtent, ref start);
                        uvExtent.MinMax(start);
                        GeoPoint2D end = sphere.PositionOf(boundaryArcs[arcIndex].EndPoint);
                        SurfaceHelper.AdjustPeriodic(sphere, uvExtent, ref end);
                        uvExtent.MinMax(end);
                        // A corner whose v is within 1e-4 of ±π/2 lies at a pole of this
                        // orientation, where u is undefined. Such an axis candidate is skipped
                        // entirely.
                        if (Math.Abs(Math.Abs(start.y) - Math.PI * 0.5) < 1.0e-4 ||
                            Math.Abs(Math.Abs(end.y) - Math.PI * 0.5) < 1.0e-4)
                            crossesSphericalPole = true;
                    }
                    if (crossesSphericalPole)
                        continue;
                    // The surface bounds are set to the collected box before the arcs are
                    // projected. Each projection is then shifted by periods into that box.
                    sphere.SetBounds(uvExtent);

                    projected = new ICurve2D[3];
                    for (int arcIndex = 0; arcIndex < boundaryArcs.Count; ++arcIndex)
                    {
                        // A single failed projection abandons this axis candidate; the remaining
                        // candidates are still tried.
                        projected[arcIndex] = sphere.GetProjectedCurve(boundaryArcs[arcIndex], 0.0);
                        if (projected[arcIndex] == null)
                        {
                            projected = null;
                            break;
                        }
                        SurfaceHelper.AdjustPeriodic(sphere, uvExtent, projected[arcIndex]);
                    }
                    if (projected == null)
                        continue;

                    bool allPCurvesMatch = true;
                    // Each pcurve is mapped back onto the sphere and compared with its own 3D arc.
                    // The first mismatch ends the check for this candidate.
                    for (int pcurveIndex = 0; pcurveIndex < projected.Length; ++pcurveIndex)
                    {
                        if (!PCurveMatchesArc(projected[pcurveIndex], sphere,
                            boundaryArcs[pcurveIndex], curveTolerance))
                        {
                            allPCurvesMatch = false;
                            Trace("sphere candidate[" + axisIndex +
                                "] rejected pcurve/3d mismatch edge=" + pcurveIndex, ref context);
                            break;
                        }
                    }
                    if (!allPCurvesMatch)
                        continue;
                    // traceCorner affects only diagnostic output and does not change the result.
                    if (context.traceCorner)
                    {
                        Trace("sphere candidate[" + axisIndex + "] " +
                            axisCandidates[axisIndex].Item3 + " extent=" +
                            uvExtent.Left.ToString("G6") + "," + uvExtent.Right.ToString("G6") + "," +
                            uvExtent.Bottom.ToString("G6") + "," + uvExtent.Top.ToString("G6"), ref context);
                        for (int curveIndex = 0; curveIndex < projected.Length; ++curveIndex)
                        {
                            GeoPoint2D traceStart = projected[curveIndex].StartPoint;
                            GeoPoint2D traceEnd = projected[curveIndex].EndPoint;
                            Trace("sphere projected[" + curveIndex + "] " +
                                projected[curveIndex].GetType().Name + " uv0=" + FormatUV(traceStart) +
                                " uv1=" + FormatUV(traceEnd) + " p0=" + Format(sphere.PointAt(traceStart)) +
                                " p1=" + Format(sphere.PointAt(traceEnd)) +
                                " arc0=" + Format(boundaryArcs[curveIndex].StartPoint) +
                                " arc1=" + Format(boundaryArcs[curveIndex].EndPoint), ref context);
                        }
                    }

                    // Projections can come back in any order and direction. OrientClosedLoop
                    // searches for an order and orientation that chains them head to tail.
                    ICurve2D[] orientedProjected = OrientClosedLoop(projected);
                    if (orientedProjected == null)
                    {
                        Trace("sphere candidate[" + axisIndex + "] rejected non-closing pcurve loop", ref context);
                        continue;
                    }

                    Border sphericalBorder = Border.FromOrientedList(orientedProjected);
                    if (sphericalBorder == null)
                        continue;

                    Face sphericalFace = Face.MakeFace(sphere, new SimpleShape(sphericalBorder));
                    if (sphericalFace == null)
                        continue;

                    // When a face fails its consistency check, its orientation is reversed and
                    // checked once more before the candidate is dropped.
                    if (!sphericalFace.CheckConsistency())
                    {
                        sphericalFace.ReverseOrientation();
                        if (!sphericalFace.CheckConsistency())
                            continue;
                    }

                    // The interior point must map back onto itself within curveTolerance and lie
                    // inside the face area. This rejects borders that enclose a different region
                    // of the sphere from the expected one.
                    GeoPoint2D interiorUV = sphere.PositionOf(expectedInteriorPoint);
                    SurfaceHelper.AdjustPeriodic(sphere, uvExtent, ref interiorUV);
                    if ((sphere.PointAt(interiorUV) | expectedInteriorPoint) > curveTolerance ||
                        !sphericalFace.Area.Contains(interiorUV, false))
                    {
                        Trace("sphere candidate[" + axisIndex +
                            "] rejected wrong spherical octant uv=" + FormatUV(interiorUV), ref context);
                        continue;
                    }

                    Edge[] sphereEdges = sphericalFace.Edges.ToArray();
                    // The face must end up with exactly three edges. Each edge needs two distinct
                    // vertices more than pointTolerance apart and a pcurve whose ends land on
                    // those vertices.
                    bool degenerateSphereEdge = sphereEdges.Length != 3;
                    if (!degenerateSphereEdge)
                    {
                        for (int edgeIndex = 0; edgeIndex < sphereEdges.Length; ++edgeIndex)
                        {
                            if (sphereEdges[edgeIndex]?.Vertex1 == null ||
                                sphereEdges[edgeIndex].Vertex2 == null ||
                                (sphereEdges[edgeIndex].Vertex1.Position |
                                 sphereEdges[edgeIndex].Vertex2.Position) <=
                                    context.pointTolerance ||
                                !SphericalEdgeMatchesArc(sphereEdges[edgeIndex],
                                    sphericalFace, endpointTolerance))
                            {
                                degenerateSphereEdge = true;
                                break;
                            }
                        }
                    }
                    if (degenerateSphereEdge)
                    {
                        Trace("sphere candidate[" + axisIndex +
                            "] rejected degenerate edge count=" + sphereEdges.Length, ref context);
                        continue;
                    }

                    // The score is the UV width plus height, and the smallest wins. With equal
                    // scores, the earlier axis candidate is kept.
                    double cavityHeight = uvExtent.Width + uvExtent.Height;
                    if (cavityHeight < bestHeight)
                    {
                        best = sphericalFace;
                        bestHeight = cavityHeight;
                    }
                }

                return best;
            }
            catch
            {
                // Any exception in the whole construction discards every candidate and returns
                // null.
                return null;
            }
        }

        /// <summary>
        /// A point is added only if no stored point lies within pointTolerance, so the first
        /// occurrence of each corner is kept. The scan is linear over the list.
        /// </summary>
        static void AddUniqueBoundaryPoint(GeoPoint point, ref LocalRoundContext context,
            ref List<GeoPoint> uniqueBoundaryPoints)
        {
            for (int index = 0; index < uniqueBoundaryPoints.Count; ++index)
            {
                if ((uniqueBoundaryPoints[index] | point) <= context.pointTolerance)
                    return;
            }

            uniqueBoundaryPoints.Add(point);
        }

        /// <summary>
        /// The two axes are made orthogonal: the component of x along z is removed, and both are
        /// scaled to the radius. For z=(0,0,2) and x=(1,0,1), x becomes (1,0,0) before scaling. An
        /// x parallel to z becomes null and the candidate is dropped.
        /// </summary>
        static void AppendSphereAxisCandidate(GeoVector zAxis, GeoVector xAxis,
            string label, ref LocalRoundContext context,
            ref List<Tuple<GeoVector, GeoVector, string>> axisCandidates)
        {
            if (zAxis.IsNullVector() || xAxis.IsNullVector())
                return;

            zAxis.Length = context.radius;
            GeoVector zUnit = zAxis.Normalized;
            xAxis -= (xAxis * zUnit) * zUnit;
            if (xAxis.IsNullVector())
                return;

            xAxis.Length = context.radius;
            axisCandidates.Add(new Tuple<GeoVector, GeoVector, string>(zAxis, xAxis, label));
        }

        /// <summary>
        /// Direction is decided by which pairing of endpoints has the smaller summed distance. Then
        /// 13 samples at parameters 0, 1/12, …, 1 are compared pointwise against curveTolerance.
        /// </summary>
        static bool PCurveMatchesArc(ICurve2D curve2D, SphericalSurface sphere,
            Ellipse boundaryArc, double curveTolerance)
        {
            if (curve2D == null || sphere == null || boundaryArc == null)
                return false;

            GeoPoint curveStart = sphere.PointAt(curve2D.StartPoint);
            GeoPoint curveEnd = sphere.PointAt(curve2D.EndPoint);
            double directResidual = (curveStart | boundaryArc.StartPoint) +
                (curveEnd | boundaryArc.EndPoint);
            double reversedResidual = (curveStart | boundaryArc.EndPoint) +
                (curveEnd | boundaryArc.StartPoint);
            bool boundaryReversed = reversedResidual < directResidual;

            const int sampleCount = 12;
            for (int sampleIndex = 0; sampleIndex <= sampleCount; ++sampleIndex)
            {
                double segment = sampleIndex / (double)sampleCount;
                // The pcurve and the arc are sampled at the same normalized parameter, so a match
                // also needs them to progress alike along their length.
                GeoPoint curvePoint = sphere.PointAt(curve2D.PointAt(segment));
                GeoPoint arcPoint = boundaryArc.PointAt(
                    boundaryReversed ? 1.0 - segment : segment);
                if ((curvePoint | arcPoint) > curveTolerance)
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Every arrangement is tried: 3 choices of first curve, 2 of second, and a reversal flag
        /// for each of the three curves, giving 48 combinations. The first arrangement that closes
        /// head to tail is returned.
        /// </summary>
        internal static ICurve2D[] OrientClosedLoop(ICurve2D[] source)
        {
            if (source == null || source.Length != 3 ||
                source.Any(curve => curve == null))
                return null;

            for (int first = 0; first < 3; ++first)
            {
                for (int firstReverse = 0; firstReverse < 2; ++firstReverse)
                {
                    for (int second = 0; second < 3; ++second)
                    {
                        if (second == first)
                            continue;
                        int third = 3 - first - second;

                        for (int secondReverse = 0; secondReverse < 2; ++secondReverse)
                        {
                            for (int thirdReverse = 0; thirdReverse < 2; ++thirdReverse)
                            {
                                ICurve2D firstCurve = source[first].CloneReverse(firstReverse != 0);
                                ICurve2D secondCurve = source[second].CloneReverse(secondReverse != 0);
                                ICurve2D thirdCurve = source[third].CloneReverse(thirdReverse != 0);
                                if (firstCurve == null || secondCurve == null || thirdCurve == null)
                                    continue;

                                // Before comparing endpoints, the next curve is shifted by whole
                                // periods in u. Curves that cross the seam on different sheets can
                                // still chain this way.
                                BringCurveNear(secondCurve, firstCurve.EndPoint);
                                if (!Precision.IsEqual(secondCurve.StartPoint, firstCurve.EndPoint))
                                    continue;

                                BringCurveNear(thirdCurve, secondCurve.EndPoint);
                                // The third curve must both follow the second and end at the first
                                // curve's start, which closes the triangle.
                                if (!Precision.IsEqual(thirdCurve.StartPoint, secondCurve.EndPoint) ||
                                    !Precision.IsEqual(thirdCurve.EndPoint, firstCurve.StartPoint))
                                    continue;

                                return new ICurve2D[] { firstCurve, secondCurve, thirdCurve };
                            }
                        }
                    }
                }
            }

            return null;
        }

        internal static void BringCurveNear(ICurve2D curve, GeoPoint2D target)
        {
            // turns is the number of full periods, rounded, between the curve start and the target
            // in u. For target.x=0.1 and start.x=6.3 it is round(-0.987) = -1, so the curve moves
            // by -2π to start.x ≈ 0.017; v is never changed.
            double turns = Math.Round((target.x - curve.StartPoint.x) / (2.0 * Math.PI));
            if (turns != 0.0)
                curve.Move(turns * 2.0 * Math.PI, 0.0);
        }

        /// <summary>
        /// Checks both pairings of the edge's pcurve ends against its two vertices. The tolerance
        /// bounds the sum of the two distances, not each one separately.
        /// </summary>
        static bool SphericalEdgeMatchesArc(Edge edge, Face face, double endpointTolerance)
        {
            if (edge?.Vertex1 == null || edge.Vertex2 == null || face?.Surface == null)
                return false;

            ICurve2D edgeCurve = edge.Curve2D(face);
            if (edgeCurve == null)
                return false;

            GeoPoint curveStart = face.Surface.PointAt(edgeCurve.StartPoint);
            GeoPoint curveEnd = face.Surface.PointAt(edgeCurve.EndPoint);
            double directResidual = (curveStart | edge.Vertex1.Position) +
                (curveEnd | edge.Vertex2.Position);
            double reversedResidual = (curveStart | edge.Vertex2.Position) +
                (curveEnd | edge.Vertex1.Position);
            return Math.Min(directResidual, reversedResidual) <= endpointTolerance;
        }

        internal static bool AreAtSameLocation(Edge first, Edge second, double tolerance,
            out bool sameDirection)
        {
            sameDirection = false;
            if (first?.Vertex1 == null || first.Vertex2 == null ||
                second?.Vertex1 == null || second.Vertex2 == null)
                return false;

            // Endpoints may correspond directly or crosswise within tolerance. sameDirection is
            // true only for the direct case, and when both hold the direct case wins.
            bool direct = (first.Vertex1.Position | second.Vertex1.Position) <= tolerance &&
                (first.Vertex2.Position | second.Vertex2.Position) <= tolerance;
            bool reversed = (first.Vertex1.Position | second.Vertex2.Position) <= tolerance &&
                (first.Vertex2.Position | second.Vertex1.Position) <= tolerance;
            sameDirection = direct;
            return direct || reversed;
        }

        /// <summary>
        /// True when one edge belongs to a spherical face and the other to a cylindrical face.
        /// </summary>
        internal static bool IsGeneratedSphereCylinderConnection(Edge first, Edge second)
        {
            // Only the primary face of each edge is inspected, and a missing edge or face makes
            // the test false.
            ISurface firstSurface = first?.PrimaryFace?.Surface;
            ISurface secondSurface = second?.PrimaryFace?.Surface;
            return firstSurface is SphericalSurface && secondSurface is CylindricalSurface ||
                firstSurface is CylindricalSurface && secondSurface is SphericalSurface;
        }

        /// <summary>
        /// Connect generated spherical and cylindrical faces across a shared evaluated
        /// intersection, replacing exact duplicate edges that select-union can leave behind.
        /// </summary>
        static bool ConnectLocalRoundFaces(Shell shell, ref LocalRoundContext context)
        {
            if (shell == null)
                return false;

            bool changed = false;
            bool changedThisPass;
            // The matching tolerance is the larger of ten times localPrecision and pointTolerance.
            double tolerance = Math.Max(context.localPrecision * 10.0, context.pointTolerance);
            // Each pass merges at most one pair and then rescans, because a replacement changes
            // the set of open edges. The loop ends after a pass that finds no pair.
            do
            {
                changedThisPass = false;
                Edge[] openEdges = shell.OpenEdges;
                for (int first = 0; first < openEdges.Length && !changedThisPass; ++first)
                {
                    Edge firstEdge = openEdges[first];
                    if (firstEdge?.PrimaryFace == null)
                        continue;

                    for (int second = first + 1; second < openEdges.Length; ++second)
                    {
                        Edge secondEdge = openEdges[second];
                        if (secondEdge?.PrimaryFace == null ||
                            !IsGeneratedSphereCylinderConnection(firstEdge, secondEdge))
                            continue;

                        if (!AreAtSameLocation(firstEdge, secondEdge, tolerance, out bool sameDirection))
                            continue;

                        // The first edge is kept if its curve is an Ellipse or the second edge's
                        // curve is not. The second is kept only when it alone carries an Ellipse.
                        Edge keepEdge = firstEdge.Curve3D is Ellipse ||
                            !(secondEdge.Curve3D is Ellipse) ? firstEdge : secondEdge;
                        Edge replaceEdge = keepEdge == firstEdge ? secondEdge : firstEdge;
                        Face replaceFace = replaceEdge.PrimaryFace;
                        bool keepSameDirection = keepEdge == firstEdge ? sameDirection : sameDirection;
                        // The face that owns the other edge has that edge swapped for the kept
                        // one, using the direction found by AreAtSameLocation.
                        replaceFace.ReplaceEdgeKnownDirection(replaceEdge, keepEdge, keepSameDirection, false,
                            double.PositiveInfinity, false, null, true);
                        IxviToEnsureOrientedSharedEdge(keepEdge, replaceFace);

                        Trace("connected generated sphere-cylinder edge keep=" +
                            (keepEdge.Curve3D == null ? "null" : keepEdge.Curve3D.GetType().Name) +
                            " replace=" + (replaceEdge.Curve3D == null ? "null" : replaceEdge.Curve3D.GetType().Name), ref context);
                        changed = true;
                        changedThisPass = true;
                        break;
                    }
                }
            }
            while (changedThisPass);

            if (changed)
            {
                try
                {
                    // Vertices are recalculated only after at least one merge, and a failure there
                    // is ignored.
                    shell.RecalcVertices();
                }
                catch
                {
                }
            }

            return changed;
        }

        static Shell SelectLocalRoundShell(Shell[] candidates, out double selectedVolume,
            ref LocalRoundContext context)
        {
            // selectedVolume stays 0 and the result is null when no candidate survives.
            selectedVolume = 0.0;
            if (candidates == null || candidates.Length == 0)
            {
                Trace("sew returned no candidates", ref context);
                return null;
            }

            Trace("sew candidates=" + candidates.Length, ref context);

            double originalVolume = 0.0;
            try
            {
                // The original volume is taken as an absolute value. If computing it throws, it
                // stays 0 and the volume check below is skipped.
                originalVolume = Math.Abs(context.toRound.Volume(context.volumeCheckPrecision));
            }
            catch
            {
                // volume diagnostics should not determine topology validity
            }

            Shell best = null;
            double bestVolume = double.MinValue;
            for (int index = 0; index < candidates.Length; ++index)
            {
                Shell candidate = candidates[index];
                if (candidate == null)
                        continue;

                try
                {
                    // Each candidate is modified in place. Sphere–cylinder seams are joined first,
                    // then the broader open-edge repairs run only while open edges remain.
                    ConnectLocalRoundFaces(candidate, ref context);
                    if (candidate.OpenEdges.Length > 0)
                        candidate.TryConnectOpenEdges();
                    if (candidate.OpenEdges.Length > 0)
                        TryConnectOpenEdgePairsWithTolerance(candidate, context.localPrecision,
                            true, null, false, true, false);
                    candidate.RecalcVertices();
                    // Vertices are recalculated and the shell is oriented outward before the
                    // closure and consistency checks.
                    candidate.AssertOutwardOrientation();

                    // Any open edge, non-closed shell or failed consistency check rejects the
                    // candidate. With traceCorner set, the remaining open edges are also listed.
                    if (candidate.OpenEdges.Length != 0 || !candidate.IsClosed ||
                        !candidate.CheckConsistency())
                    {
                        Trace("candidate " + index + " rejected topology open=" +
                            candidate.OpenEdges.Length + " closed=" + candidate.IsClosed +
                            " consistency=" + candidate.CheckConsistency() +
                            " faces=" + candidate.Faces.Length, ref context);
                        if (context.traceCorner)
                        {
                            Edge[] openEdges = candidate.OpenEdges;
                            for (int openIndex = 0; openIndex < openEdges.Length; ++openIndex)
                            {
                                Edge openEdge = openEdges[openIndex];
                                if (openEdge == null)
                                    continue;
                                Trace("  open[" + openIndex + "] " +
                                    (openEdge.Curve3D == null ? "null" : openEdge.Curve3D.GetType().Name) +
                                    " p0=" + Format(openEdge.Vertex1.Position) +
                                    " p1=" + Format(openEdge.Vertex2.Position) +
                                    " primary=" + (openEdge.PrimaryFace?.Surface == null ? "null" : openEdge.PrimaryFace.Surface.GetType().Name) +
                                    " secondary=" + (openEdge.SecondaryFace?.Surface == null ? "null" : openEdge.SecondaryFace.Surface.GetType().Name), ref context);
                            }
                        }
                        continue;
                    }

                    double volume = Math.Abs(candidate.Volume(context.volumeCheckPrecision));
                    if (originalVolume > Precision.eps)
                    {
                        // The accepted volume range is 50% to 100.1% of the original; an original
                        // of 1000 accepts 500 up to 1001. The check applies only when the original
                        // volume exceeds Precision.eps.
                        if (volume < originalVolume * 0.5 || volume > originalVolume * 1.001)
                        {
                            Trace("candidate " + index + " rejected volume=" +
                                volume.ToString("G17") + " original=" + originalVolume.ToString("G17") +
                                " faces=" + candidate.Faces.Length, ref context);
                            continue;
                        }
                    }

                    Trace("candidate " + index + " accepted volume=" +
                        volume.ToString("G17") + " faces=" + candidate.Faces.Length, ref context);
                    // Among accepted candidates the largest volume wins, and with equal volumes
                    // the earlier one stays.
                    if (best == null || volume > bestVolume)
                    {
                        best = candidate;
                        bestVolume = volume;
                    }
                }
                catch (Exception ex)
                {
                    // An exception while processing one candidate is traced and skips only that
                    // candidate.
                    Trace("candidate " + index + " exception " + ex.GetType().Name, ref context);
                }
            }

            if (best != null)
                selectedVolume = bestVolume;

            return best;
        }

        static Shell RejectLocalPlanePlane(string reason, ref PlanePlaneEdgeContext context)
        {
            // Always returns null, so callers can return its result directly after the optional
            // trace.
            context.trace?.Invoke("local plane-plane rejected: " + reason);
            return null;
        }

        /// <summary>
        /// True when another edge at the endpoint bounds the support face and is tangential.
        /// </summary>
        static bool EndpointIntersectsOtherTangentLatitude(Face supportFace, Vertex endpoint,
            ref PlanePlaneEdgeContext context)
        {
            if (supportFace == null || endpoint == null)
                return false;

            // Every edge at the vertex is checked except the edge being rounded, and only edges
            // bordering supportFace count. An exception from the tangency test counts as not
            // tangential.
            foreach (Edge adjacentEdge in endpoint.AllEdges)
            {
                if (adjacentEdge == null || adjacentEdge == context.edge)
                    continue;
                if (!(adjacentEdge.PrimaryFace == supportFace ||
                    adjacentEdge.SecondaryFace == supportFace))
                    continue;

                try
                {
                    if (adjacentEdge.IsTangentialEdge())
                        return true;
                }
                catch
                {
                }
            }

            return false;
        }

        internal static bool HasGeneralSweptCurveFace(Shell shellToCheck)
        {
            if (shellToCheck == null)
                return false;

            foreach (Face face in shellToCheck.Faces)
            {
                // True as soon as any face has a GeneralSweptCurve surface; a null or empty face
                // set gives false.
                if (face?.Surface is GeneralSweptCurve)
                    return true;
            }

            return false;
        }

        static void TraceLocalShellOpenEdges(string stage, Shell shellToCheck, ref PlanePlaneEdgeContext context)
        {
            // Without a trace delegate nothing is computed.
            if (context.trace == null)
                return;
            if (shellToCheck == null)
            {
                context.trace(stage + ": shell=null");
                return;
            }

            Edge[] openEdges = shellToCheck.OpenEdges;
            context.trace(stage + ": faces=" + shellToCheck.Faces.Length + " open=" + openEdges.Length);
            // At most the first 16 open edges are listed, while the total count is always
            // reported.
            int limit = Math.Min(openEdges.Length, 16);
            for (int index = 0; index < limit; ++index)
            {
                Edge edge = openEdges[index];
                context.trace(stage + " open[" + index + "] owner=" +
                    (edge?.PrimaryFace?.Surface?.GetType().Name ?? "null") + " curve=" +
                    (edge?.Curve3D?.GetType().Name ?? "null") + " v1=" + (edge?.Vertex1?.Position.ToString() ?? "null") +
                    " v2=" + (edge?.Vertex2?.Position.ToString() ?? "null"));
            }
        }

        internal static Shell TryMakeValidatedLocalShell(Shell sourceShell, bool recalcAndOrient)
        {
            if (sourceShell == null)
                return null;

            try
            {
                // The shell is rebuilt from the same faces with MakeShell. Recalculation and
                // outward orientation run only when asked for.
                Shell rebuilt = Shell.MakeShell(sourceShell.Faces, false);
                if (rebuilt == null)
                    return null;

                if (recalcAndOrient)
                {
                    rebuilt.RecalcVertices();
                    rebuilt.AssertOutwardOrientation();
                }

                // A rebuilt shell is returned only when it has no open edges, is closed and passes
                // its consistency check. Any other outcome, including an exception, gives null.
                if (rebuilt.OpenEdges.Length == 0 && rebuilt.IsClosed && rebuilt.CheckConsistency())
                    return rebuilt;
            }
            catch
            {
            }

            return null;
        }
    }
}
