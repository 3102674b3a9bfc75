/*
 * Reshapes the ends of a fillet chain that runs along existing edges, and repairs shells after
 * faces are cut or replaced. TryAdjustExistingFilletEndpointToPlanarTerminationForIxviTo looks for
 * a face at a chain endpoint: either a plane, or a cylinder that closes a circular edge. It then
 * rewrites the endpoint section's cross-section so the section lies on that face, using a
 * torus/face intersection for circular edges and a plane/cylinder ellipse otherwise.
 * FindExistingFilletEndpointFaceForIxviTo and MakeExistingFilletEndpointCutShapeForIxviTo choose a
 * planar face holding the section corner and the fillet boundary ends, and build the region to
 * remove from it. MakeRemainingFaceAfterCutForIxviTo rebuilds a face from what is left and snaps
 * its edges back onto the source edge curves. The remaining helpers rebuild, close or detach
 * topology; they swallow exceptions and report failure as null, false or zero.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.Shapes;
using RalveLin.GeoObject;


namespace RalveLin
{
    public partial class BRepOperation: OctTree<BRepItem>
    {
        /// <summary>
        /// Returns false on rejection. It returns true with endpointFace null when no termination
        /// face exists, and true with adjusted false when the current arc already lies on the face.
        /// It returns true with adjusted true only after rewriting CommonTangent, OtherTangent,
        /// ArcCurve and ArcPoints of endpointSection in place. The chain needs at least two
        /// sections, and endpointSection must be its first or last element by reference.
        /// </summary>
        private static bool TryAdjustExistingFilletEndpointToPlanarTerminationForIxviTo(
            Shell shell,
            Face commonFace,
            List<IxviToAdaptiveFilletSection> edgeSections,
            IxviToAdaptiveFilletSection endpointSection,
            double radius,
            double precision,
            bool trace,
            string label,
            out Face endpointFace,
            out bool adjusted)
        {
            // Writes the reason to stderr when tracing and returns false, so each rejection below
            // is a single return.
            bool Fail(string reason)
            {
                if (trace)
                {
                    Console.Error.WriteLine("[RoundEdges existing-chain] oblique endpoint " + label + " rejected " + reason);
                }
                return false;
            }
            endpointFace = null;
            adjusted = false;
            // Missing inputs fail quietly, without a trace line.
            if (shell == null || commonFace == null || edgeSections == null || edgeSections.Count < 2 || endpointSection == null || endpointSection.Edge == null || endpointSection.OtherFace == null)
            {
                return false;
            }
            try
            {
                // Scales are floored: a precision of 0 or below still gives max(1e-8, 1000·eps).
                // Later checks use multiples of this value (20×, 100×, 200×).
                double tolerance = Math.Max(Math.Max(Math.Abs(precision), 1e-8), Precision.eps * 1000.0);
                // Only the first or the last section is a chain endpoint. Which one it is picks
                // the edge tangent that serves as the fallback rail.
                bool reversed = object.ReferenceEquals(edgeSections[0], endpointSection);
                bool forward = object.ReferenceEquals(edgeSections[edgeSections.Count - 1], endpointSection);
                if (!reversed && !forward)
                {
                    return Fail("section is not an edge endpoint");
                }
                // The rail is the chord from the first to the last corner. When the two corners
                // coincide, the edge's start or end direction takes its place.
                GeoVector rail = edgeSections[edgeSections.Count - 1].Corner - edgeSections[0].Corner;
                if (rail.IsNullVector())
                {
                    rail = reversed ? endpointSection.Edge.Curve3D.StartDirection : endpointSection.Edge.Curve3D.EndDirection;
                }
                if (rail.IsNullVector())
                {
                    return Fail("rail direction is null");
                }
                rail.Norm();
                // The search starts just above zero, so a plane whose normal is perpendicular to
                // the rail (alignment at most 1e-8) is never chosen.
                double bestAlignment = 1e-8;
                foreach (Face face in shell.Faces)
                {
                    if (face == null || object.ReferenceEquals(face, commonFace) || object.ReferenceEquals(face, endpointSection.OtherFace))
                    {
                        continue;
                    }
                    // Planes are always candidates. Cylinders are candidates only when the
                    // filleted edge is a full-circle ellipse.
                    if (!(face.Surface is PlaneSurface) && !(endpointSection.Edge.Curve3D is Ellipse generatingCircle && generatingCircle.IsCircle && face.Surface is CylindricalSurface))
                    {
                        continue;
                    }
                    // The face must contain the section corner within 100× tolerance.
                    if (!FaceContainsPoint3D(face, endpointSection.Corner, tolerance * 100.0))
                    {
                        continue;
                    }
                    // A cylinder counts as closing when one of its edges runs from CommonTangent
                    // to Corner and another runs from Corner to OtherTangent, in that direction.
                    bool cylindricalClosingFace = face.Surface is CylindricalSurface && face.Edges.Any(edge => SameEndpointForIxviTo(edge.Curve3D.StartPoint, endpointSection.CommonTangent, tolerance) && SameEndpointForIxviTo(edge.Curve3D.EndPoint, endpointSection.Corner, tolerance)) && face.Edges.Any(edge => SameEndpointForIxviTo(edge.Curve3D.StartPoint, endpointSection.Corner, tolerance) && SameEndpointForIxviTo(edge.Curve3D.EndPoint, endpointSection.OtherTangent, tolerance));
                    if (!(face.Surface is PlaneSurface) && !cylindricalClosingFace)
                    {
                        continue;
                    }
                    GeoVector normal = face.Surface.GetNormal(face.Surface.PositionOf(endpointSection.Corner));
                    if (normal.IsNullVector())
                    {
                        continue;
                    }
                    normal.Norm();
                    // A closing cylinder scores 2.0, which beats every plane, since |normal·rail|
                    // is at most 1. A plane perpendicular to the rail scores 1. Because the
                    // comparison is strict, the first face wins a tie.
                    double optimizedAlignment = cylindricalClosingFace ? 2.0 : Math.Abs(normal * rail);
                    if (optimizedAlignment > bestAlignment)
                    {
                        bestAlignment = optimizedAlignment;
                        endpointFace = face;
                    }
                }
                // No termination face means the endpoint stays as it is, and this still counts as
                // success.
                if (endpointFace == null)
                {
                    return true;
                }
                if (trace)
                {
                    Console.Error.WriteLine("[RoundEdges existing-chain] oblique endpoint " + label + " candidate=" + IxviToFaceBrief(endpointFace) + " alignment=" + bestAlignment.ToString("G17"));
                }
                // endPlane is null when the chosen face is a closing cylinder. That sends the code
                // into the torus branch, or to the non-circular rejection.
                PlaneSurface endPlane = endpointFace.Surface as PlaneSurface;
                ICurve currentArc = endpointSection.ArcCurve;
                if (currentArc != null)
                {
                    // Samples the arc at 9 points (t = 0, 1/8, …, 1). If the largest distance to
                    // the face is within 20× tolerance, the endpoint already terminates on it and
                    // nothing is changed.
                    double arcDistance = 0.0;
                    for (int sample = 0; sample <= 8; sample++)
                    {
                        arcDistance = Math.Max(arcDistance, Math.Abs(endpointFace.Surface.GetDistance(currentArc.PointAt(sample / 8.0))));
                    }
                    if (arcDistance <= tolerance * 20.0)
                    {
                        return true;
                    }
                }
                // A circular edge next to a cylindrical face gives a toroidal fillet around the
                // circle's axis, so the end curve is cut from that torus.
                if (endpointSection.Edge.Curve3D is Ellipse edgeCircle && edgeCircle.IsCircle && currentArc is Ellipse && endpointSection.OtherFace.Surface is CylindricalSurface)
                {
                    GeoVector axis = edgeCircle.Plane.Normal.Normalized;
                    GeoVector endNormal = endPlane != null ? endPlane.Plane.Normal.Normalized : GeoVector.NullVector;
                    // A planar end face must contain the axis direction, meaning its normal is
                    // perpendicular to the axis within 1e-8.
                    if (endPlane != null && Math.Abs(axis * endNormal) > 1e-8)
                    {
                        return Fail("circular endpoint plane is not axial");
                    }
                    GeoPoint origin = edgeCircle.Center;
                    GeoVector toCenter = endpointSection.Center - origin;
                    // Projects the section center onto the axis line through the circle center.
                    // toCenter·axis is a scalar, and it scales axis.
                    GeoPoint torusCenter = origin + toCenter * axis * axis;
                    GeoVector torusRadial = endpointSection.Center - torusCenter;
                    // The torus needs a major radius larger than the fillet radius. For example, a
                    // radial distance of 3 with radius 3 fails here.
                    if (torusRadial.Length <= Math.Abs(radius) + tolerance)
                    {
                        return Fail("circular endpoint torus collapses");
                    }
                    GeoVector torusDirection = torusRadial.Normalized;
                    // Builds the torus around the circle axis, with major radius equal to the
                    // radial distance and minor radius |radius|.
                    ToroidalSurface torus = new ToroidalSurface(torusCenter, torusDirection, axis ^ torusDirection, axis, torusRadial.Length, Math.Abs(radius));
                    // transverse lies in the end plane and is perpendicular to the axis. It is
                    // only used when endNormal is not null.
                    GeoVector transverse = axis ^ endNormal;
                    // planeOffset is the signed distance from the axis origin to the end plane
                    // along its normal. It is 0 for a cylindrical end face.
                    double planeOffset = endPlane == null ? 0.0 : (endPlane.Location - origin) * endNormal;
                    ISurface terminationSurface = endpointFace.Surface;
                    BoundingRect terminationDomain = endpointFace.Domain;
                    // Maps an arc sample onto the termination face while keeping its axial height
                    // and its distance from the axis. On a plane, it rotates the sample about the
                    // axis into the plane: with radial distance 5 and planeOffset 3 the in-plane
                    // coordinate is 4, taken on the sample's own side of transverse. On a
                    // cylinder, it projects the sample to uv, clamps it to the face domain and
                    // evaluates.
                    GeoPoint TerminationPoint(int index)
                    {
                        GeoPoint source = currentArc.PointAt(index / 32.0);
                        GeoVector offset = source - origin;
                        double axial = offset * axis;
                        GeoVector radialOffset = offset - axial * axis;
                        if (!endNormal.IsNullVector())
                        {
                            // The Max(0, …) turns a sample closer to the axis than the plane
                            // offset into an in-plane coordinate of 0, instead of a NaN square
                            // root.
                            double inPlane = Math.Sqrt(Math.Max(0.0, radialOffset.Length * radialOffset.Length - planeOffset * planeOffset));
                            double side = radialOffset * transverse < 0.0 ? -1.0 : 1.0;
                            return origin + axial * axis + side * inPlane * transverse + planeOffset * endNormal;
                        }
                        GeoPoint2D uv = terminationSurface.PositionOf(source);
                        uv.x = Math.Max(terminationDomain.Left, Math.Min(terminationDomain.Right, uv.x));
                        uv.y = Math.Max(terminationDomain.Bottom, Math.Min(terminationDomain.Top, uv.y));
                        return terminationSurface.PointAt(uv);
                    }
                    // 33 boundary points at t = i/32.
                    GeoPoint[] boundaryPoints = Enumerable.Range(0, 33).Select(TerminationPoint).ToArray();
                    BoundingRect torusBounds = BoundingRect.EmptyBoundingRect;
                    BoundingRect terminationBounds = BoundingRect.EmptyBoundingRect;
                    foreach (GeoPoint boundaryPoint in boundaryPoints)
                    {
                        GeoPoint2D torusUv = torus.PositionOf(boundaryPoint);
                        if (!torusBounds.IsEmpty())
                        {
                            // Keeps torus parameters continuous with the points collected so far,
                            // so the bounds do not jump across the periodic seam.
                            SurfaceHelper.AdjustPeriodic(torus, torusBounds, ref torusUv);
                        }
                        torusBounds.MinMax(torusUv);
                        terminationBounds.MinMax(endpointFace.Surface.PositionOf(boundaryPoint));
                    }
                    // The intersection curve is interpolated through the 33 points, bounded by the
                    // uv rectangle on each surface.
                    InterpolatedDualSurfaceCurve boundary = new InterpolatedDualSurfaceCurve(torus, torusBounds, endpointFace.Surface.Clone(), terminationBounds, boundaryPoints, null, null);
                    // Checks 65 samples against both surfaces with a fixed 1e-6 limit, not one
                    // scaled by tolerance.
                    for (int sample = 0; sample <= 64; sample++)
                    {
                        GeoPoint p = boundary.PointAt(sample / 64.0);
                        if ((p | torus.PointAt(torus.PositionOf(p))) > 1e-6 || Math.Abs(endpointFace.Surface.GetDistance(p)) > 1e-6)
                        {
                            return Fail("circular endpoint intersection residual");
                        }
                    }
                    // The section's tangent points become the new curve's ends. ArcPoints is
                    // resampled at 9 points to match.
                    endpointSection.CommonTangent = boundary.StartPoint;
                    endpointSection.OtherTangent = boundary.EndPoint;
                    endpointSection.ArcCurve = boundary;
                    endpointSection.ArcPoints = Enumerable.Range(0, 9).Select(i => boundary.PointAt(i / 8.0)).ToArray();
                    adjusted = true;
                    return true;
                }
                // Beyond this point only a planar end face is handled.
                if (endPlane == null)
                {
                    return Fail("non-circular curved termination");
                }
                // Slides both tangent points along the rail onto the end plane. If either
                // intersection is invalid, or they lie within tolerance of each other, the
                // endpoint is rejected.
                GeoPoint commonOnPlane = endPlane.Plane.Intersect(endpointSection.CommonTangent, rail);
                GeoPoint otherOnPlane = endPlane.Plane.Intersect(endpointSection.OtherTangent, rail);
                if (!commonOnPlane.IsValid || !otherOnPlane.IsValid || (commonOnPlane | otherOnPlane) <= tolerance)
                {
                    return Fail("invalid rail/plane intersection");
                }
                // The endpoint's own arc is used if it is a circle. Otherwise the first circular
                // arc in the chain is used.
                IxviToAdaptiveFilletSection generatingSection = endpointSection.ArcCurve is Ellipse sectionCircle && sectionCircle.IsCircle
                    ? endpointSection
                    : edgeSections.FirstOrDefault(section => section?.ArcCurve is Ellipse ellipse && ellipse.IsCircle);
                if (generatingSection == null)
                {
                    return Fail("analytic generating section missing");
                }
                // Extrudes the generating circle along the rail. For a straight rail this should
                // give a cylinder of radius |radius|, which is required below.
                ICurve generating = Line.TwoPoints(generatingSection.Center, generatingSection.Center + rail);
                ISurface stripe = BRepRoundEdges.ExtrudeArc(generating, generatingSection.CommonTangent - generatingSection.Center, generatingSection.OtherTangent - generatingSection.Center, Math.Abs(radius));
                if (!(stripe is CylindricalSurface))
                {
                    return Fail("endpoint stripe is not cylindrical: " + (stripe?.GetType().Name ?? "null"));
                }
                // The target midpoint is the current arc's midpoint pushed along the rail onto the
                // plane. Without an arc it is the midpoint of the two plane points.
                GeoPoint expectedMiddle = endpointSection.ArcCurve != null
                    ? endPlane.Plane.Intersect(endpointSection.ArcCurve.PointAt(0.5), rail)
                    : new GeoPoint(commonOnPlane, otherOnPlane);
                ICurve best = null;
                double bestScore = double.MaxValue;
                // First tries a direct oblique projection of the arc along the rail onto the
                // plane. Each axis v becomes v − (v·n)/(n·rail)·rail, which lies in the plane.
                // This needs the rail to cross the plane, hence the 1e-12 check.
                if (endpointSection.ArcCurve is Ellipse originalArc)
                {
                    GeoVector faceNormal = endPlane.Plane.Normal;
                    double normalRailProjection = faceNormal * rail;
                    if (Math.Abs(normalRailProjection) > 1e-12)
                    {
                        GeoPoint aligned = endPlane.Plane.Intersect(originalArc.Center, rail);
                        GeoVector major = originalArc.MajorAxis - originalArc.MajorAxis * faceNormal / normalRailProjection * rail;
                        GeoVector minor = originalArc.MinorAxis - originalArc.MinorAxis * faceNormal / normalRailProjection * rail;
                        if (aligned.IsValid && !major.IsNullVector() && !minor.IsNullVector())
                        {
                            Ellipse direct = Ellipse.Construct();
                            direct.SetEllipseArcCenterAxis(aligned, major, minor, originalArc.StartParameter, originalArc.SweepParameter);
                            double directRailResidual = Math.Max(direct.StartPoint | commonOnPlane, direct.EndPoint | otherOnPlane);
                            double reversedRailResidual = Math.Max(direct.StartPoint | otherOnPlane, direct.EndPoint | commonOnPlane);
                            // Reverses the projected arc when its ends match the plane points in
                            // swapped order.
                            if (reversedRailResidual < directRailResidual)
                            {
                                ((ICurve)direct).Reverse();
                            }
                            double railResidual = Math.Min(directRailResidual, reversedRailResidual);
                            double middleResidual = direct.PointAt(0.5) | expectedMiddle;
                            // The score is stored even when the projection is not accepted.
                            // Intersection candidates below must then beat it.
                            bestScore = railResidual + middleResidual;
                            if (railResidual <= tolerance * 100.0 && middleResidual <= tolerance * 100.0)
                            {
                                best = direct;
                            }
                        }
                    }
                }
                IDualSurfaceCurve[] candidates = null;
                // Falls back to intersecting the stripe with the plane in a uv window around the
                // two plane points, widened by 1e-5. c1 is moved to the period nearest c0 so the
                // window does not span the seam.
                if (best == null)
                {
                    GeoPoint2D c0 = stripe.PositionOf(commonOnPlane);
                    GeoPoint2D c1 = stripe.PositionOf(otherOnPlane);
                    c1 = IxviToAdjustPeriodicNear(stripe, c0, c1);
                    double margin = 1e-5;
                    candidates = stripe.GetPlaneIntersection(
                        endPlane,
                        Math.Min(c0.x, c1.x) - margin, Math.Max(c0.x, c1.x) + margin,
                        Math.Min(c0.y, c1.y) - margin, Math.Max(c0.y, c1.y) + margin,
                        tolerance);
                    foreach (IDualSurfaceCurve candidate in candidates ?? Array.Empty<IDualSurfaceCurve>())
                    {
                        ICurve curve = candidate?.Curve3D?.Clone();
                        if (curve == null) continue;
                        var pieces = new List<ICurve>();
                        // Every candidate contributes the piece trimmed between the plane points,
                        // within 100× tolerance.
                        ICurve tangencyPiece = IxviToTrimCurveBetween(curve, commonOnPlane, otherOnPlane, tolerance * 100.0);
                        if (tangencyPiece != null) pieces.Add(tangencyPiece);
                        // A closed ellipse also offers the complementary arc. With positions 0.2
                        // and 0.6 this piece starts at 0.6 and covers 0.6 of the sweep, wrapping
                        // back to 0.2. The middle residual decides which side is meant.
                        if (curve is Ellipse closed && closed.IsClosed)
                        {
                            double commonPosition = closed.PositionOf(commonOnPlane), otherPosition = closed.PositionOf(otherOnPlane);
                            if (double.IsFinite(commonPosition) && double.IsFinite(otherPosition))
                            {
                                double start = Math.Min(commonPosition, otherPosition), end = Math.Max(commonPosition, otherPosition), measure = end - start;
                                if (measure > Precision.eps && measure < 1.0 - Precision.eps && closed.Clone() is Ellipse piece)
                                {
                                    piece.StartParameter = closed.StartParameter + closed.SweepParameter * end;
                                    piece.SweepParameter = closed.SweepParameter * (1.0 - measure);
                                    pieces.Add(piece);
                                }
                            }
                        }
                        foreach (ICurve piece in pieces)
                        {
                            double straight = Math.Max(piece.StartPoint | commonOnPlane, piece.EndPoint | otherOnPlane);
                            double flipped = Math.Max(piece.StartPoint | otherOnPlane, piece.EndPoint | commonOnPlane);
                            // Each piece is oriented from the common point to the other point
                            // before scoring.
                            if (flipped < straight) piece.Reverse();
                            double railResidual = Math.Min(straight, flipped);
                            double minimumMiddleResidual = double.MaxValue;
                            // Uses the smallest distance from 33 samples to the target midpoint.
                            // This favours the piece that passes through it.
                            for (int sample = 0; sample <= 32; sample++)
                                minimumMiddleResidual = Math.Min(minimumMiddleResidual, piece.PointAt(sample / 32.0) | expectedMiddle);
                            double score = railResidual + minimumMiddleResidual;
                            if (score < bestScore) { bestScore = score; best = piece; }
                        }
                    }
                }
                // The result must be an ellipse with a score of at most 200× tolerance, whether it
                // came from the direct projection or from an intersection.
                if (!(best is Ellipse) || bestScore > tolerance * 200.0)
                {
                    return Fail("plane/cylinder ellipse missing intersections=" + (candidates?.Length.ToString() ?? "null") + " score=" + bestScore.ToString("G17") + " expectedMid=" + expectedMiddle.ToString() + " common=" + commonOnPlane.ToString() + " other=" + otherOnPlane.ToString());
                }
                // Snaps the curve's ends exactly onto the plane points. The 17-sample check that
                // follows then confirms the curve still lies on both the stripe and the plane
                // within 20× tolerance.
                IxviToForceCurveEndPoints(best, commonOnPlane, otherOnPlane);
                double surfaceResidual = 0.0, planeResidual = 0.0;
                for (int sample = 0; sample <= 16; sample++)
                {
                    GeoPoint p = best.PointAt(sample / 16.0);
                    surfaceResidual = Math.Max(surfaceResidual, Math.Abs(stripe.GetDistance(p)));
                    planeResidual = Math.Max(planeResidual, Math.Abs(endPlane.GetDistance(p)));
                }
                if (surfaceResidual > tolerance * 20.0 || planeResidual > tolerance * 20.0)
                {
                    return Fail("ellipse residual stripe=" + surfaceResidual.ToString("G17") + " plane=" + planeResidual.ToString("G17")
                        + " arc=" + best.StartPoint.ToString() + "->" + best.EndPoint.ToString() + " mid=" + best.PointAt(0.5).ToString()
                        + " sourceCenter=" + generatingSection.Center.ToString() + " sourceCommon=" + generatingSection.CommonTangent.ToString() + " sourceOther=" + generatingSection.OtherTangent.ToString() + " rail=" + rail.ToString());
                }
                // Commits the new end curve into the shared section, which the chain's later steps
                // read.
                endpointSection.CommonTangent = commonOnPlane;
                endpointSection.OtherTangent = otherOnPlane;
                endpointSection.ArcCurve = best;
                endpointSection.ArcPoints = Enumerable.Range(0, 9).Select(i => best.PointAt(i / 8.0)).ToArray();
                adjusted = true;
                if (trace)
                {
                    Console.Error.WriteLine("[RoundEdges existing-chain] oblique endpoint " + label + " face=" + IxviToFaceBrief(endpointFace)
                        + " alignment=" + bestAlignment.ToString("G17")
                        + " common=" + commonOnPlane.ToString()
                        + " other=" + otherOnPlane.ToString()
                        + " curve=" + best.GetType().Name + " residual=" + Math.Max(surfaceResidual, planeResidual).ToString("G17"));
                }
                return true;
            }
            catch (Exception ex)
            {
                // Writing the trace line is itself guarded, so logging cannot turn a failure into
                // a thrown exception.
                if (trace)
                {
                    try
                    {
                        Console.Error.WriteLine("[RoundEdges existing-chain] oblique endpoint " + label + " failed " + ex.GetType().Name + ": " + ex.Message);
                    }
                    catch
                    {
                    }
                }
                // Resets both outputs, because endpointFace may already hold a candidate when the
                // exception occurs.
                endpointFace = null;
                adjusted = false;
                return false;
            }
        }

        /// <summary>
        /// Builds a closed loop on endpointFace: from the section corner to the fillet boundary
        /// start, along the fillet boundary, then back from its end to the corner. The loop is
        /// handed to MakeProjectedCutShape. Returns null if any piece cannot be formed or anything
        /// throws.
        /// </summary>
        private static SimpleShape MakeExistingFilletEndpointCutShapeForIxviTo(Face endpointFace, IxviToAdaptiveFilletSection section, ICurve filletBoundaryCurve)
        {
            if (endpointFace == null || section == null)
            {
                return null;
            }
            // On a plane the connector is a straight line. On other surfaces it must be a piece of
            // an existing face edge that passes within 1e-6 of both points, with their parameters
            // inside [0, 1] up to 1e-6 slack. The piece is oriented from→to. Returns null if no
            // edge fits.
            ICurve Connector(GeoPoint from, GeoPoint to)
            {
                if (endpointFace.Surface is PlaneSurface)
                {
                    return Line.TwoPoints(from, to);
                }
                foreach (Edge edge1 in endpointFace.AllEdges)
                {
                    ICurve curve = edge1.Curve3D;
                    if (curve != null && !(curve.DistanceTo(from) > 0.000001) && !(curve.DistanceTo(to) > 0.000001))
                    {
                        double fromParameter = curve.PositionOf(from);
                        double toParameter = curve.PositionOf(to);
                        if (!(fromParameter < -1e-6) && !(fromParameter > 1.000001) && !(toParameter < -1e-6) && !(toParameter > 1.000001))
                        {
                            ICurve piece = curve.Clone();
                            piece.Trim(Math.Max(0.0, Math.Min(fromParameter, toParameter)), Math.Min(1.0, Math.Max(fromParameter, toParameter)));
                            if (fromParameter > toParameter)
                            {
                                piece.Reverse();
                            }
                            if ((piece.StartPoint | from) <= 1E-06 && (piece.EndPoint | to) <= 1E-06)
                            {
                                return piece;
                            }
                        }
                    }
                }
                return null;
            }
            try
            {
                ICurve filletBoundary = MakeExistingFilletEndpointBoundaryCurveForIxviTo(section, filletBoundaryCurve);
                if (filletBoundary == null)
                {
                    return null;
                }
                GeoPoint filletStart = filletBoundary.StartPoint;
                GeoPoint filletEnd = filletBoundary.EndPoint;
                // If either boundary end coincides with the corner, a connector would collapse to
                // a point, so no shape is made.
                if ((section.Corner | filletStart) <= Precision.eps || (filletEnd | section.Corner) <= Precision.eps)
                {
                    return null;
                }
                ICurve connectToStart = Connector(section.Corner, filletStart);
                ICurve returnFromEnd = Connector(filletEnd, section.Corner);
                if (connectToStart == null || returnFromEnd == null)
                {
                    return null;
                }
                return MakeProjectedCutShape(endpointFace, new ICurve[] { connectToStart, filletBoundary, returnFromEnd });
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Considers only planar faces other than commonFace, the section's OtherFace and any
        /// excluded face. A face must contain the corner and both fillet boundary ends within
        /// max(100·precision, 1000·eps). Among these, the face whose cut shape has the largest
        /// absolute area is chosen; the first face wins a tie. cutShape belongs to the returned
        /// face, and both are null when none qualifies.
        /// </summary>
        private static Face FindExistingFilletEndpointFaceForIxviTo(Shell shell, Face commonFace, HashSet<Face> excludedFaces, IxviToAdaptiveFilletSection section, ICurve filletBoundaryCurve, double precision, out SimpleShape cutShape)
        {
            cutShape = null;
            if (shell == null || section == null)
            {
                return null;
            }
            ICurve filletBoundary = MakeExistingFilletEndpointBoundaryCurveForIxviTo(section, filletBoundaryCurve);
            if (filletBoundary == null)
            {
                return null;
            }
            double tolerance = Math.Max(precision * 100.0, Precision.eps * 1000.0);
            Face bestFace = null;
            SimpleShape bestShape = null;
            double bestArea = 0.0;
            foreach (Face face in shell.Faces)
            {
                if (face == null || face.Surface == null || !(face.Surface is PlaneSurface) || face == commonFace || face == section.OtherFace)
                {
                    continue;
                }
                if (excludedFaces != null && excludedFaces.Contains(face))
                {
                    continue;
                }
                if (!FaceContainsPoint3D(face, section.Corner, tolerance)
                    || !FaceContainsPoint3D(face, filletBoundary.StartPoint, tolerance)
                    || !FaceContainsPoint3D(face, filletBoundary.EndPoint, tolerance))
                {
                    continue;
                }
                SimpleShape shape = MakeExistingFilletEndpointCutShapeForIxviTo(face, section, filletBoundary);
                if (shape == null)
                {
                    continue;
                }
                double area = Math.Abs(shape.Area);
                if (area <= Precision.eps)
                {
                    continue;
                }
                if (bestFace == null || area > bestArea)
                {
                    bestFace = face;
                    bestShape = shape;
                    bestArea = area;
                }
            }
            cutShape = bestShape;
            return bestFace;
        }

        /// <summary>
        /// Makes a new face on a clone of the source surface, bounded by remainingShape. It returns
        /// the face when it is consistent, possibly after reversing its orientation, or null
        /// otherwise. Attributes are copied from the source face.
        /// </summary>
        private static Face MakeRemainingFaceAfterCutForIxviTo(Face sourceFace, SimpleShape remainingShape)
        {
            if (sourceFace == null || remainingShape == null)
            {
                return null;
            }
            try
            {
                Face face = Face.MakeFace(sourceFace.Surface.Clone(), remainingShape);
                if (face == null)
                {
                    return null;
                }
                foreach (Edge edge in face.AllEdges)
                {
                    if (edge.Curve3D == null)
                    {
                        continue;
                    }
                    // Replaces each new edge's 3D curve with a clone of a matching source edge
                    // curve, so edges kept from the source keep their exact geometry. A match
                    // needs endpoints within 1e-7 in either direction, and 33 samples of the new
                    // edge's uv curve lying within 1e-6 of the source curve.
                    ICurve2D uv = edge.Curve2D(face);
                    foreach (Edge sourceEdge in sourceFace.AllEdges)
                    {
                        if (sourceEdge.Curve3D == null)
                        {
                            continue;
                        }
                        double sameResidual = Math.Max(edge.Curve3D.StartPoint | sourceEdge.Curve3D.StartPoint, edge.Curve3D.EndPoint | sourceEdge.Curve3D.EndPoint);
                        double reversedResidual = Math.Max(edge.Curve3D.StartPoint | sourceEdge.Curve3D.EndPoint, edge.Curve3D.EndPoint | sourceEdge.Curve3D.StartPoint);
                        if (!(Math.Min(sameResidual, reversedResidual) > 0.0000001))
                        {
                            bool onCurve = true;
                            for (int i = 0; i <= 32 && onCurve; i++)
                            {
                                double distance = sourceEdge.Curve3D.DistanceTo(face.Surface.PointAt(uv.PointAt((double)i / 32.0)));
                                onCurve = double.IsFinite(distance) && distance <= 0.000001;
                            }
                            if (onCurve)
                            {
                                ICurve curve = sourceEdge.Curve3D.Clone();
                                // The clone is reversed when the endpoints matched in swapped
                                // order, so it keeps the new edge's direction.
                                if (reversedResidual < sameResidual)
                                {
                                    curve.Reverse();
                                }
                                edge.Curve3D = curve;
                                break;
                            }
                        }
                    }
                }
                if (face.CheckConsistency())
                {
                    face.CopyAttributes(sourceFace);
                    return face;
                }
                // A face built with the opposite orientation gets one retry after reversing.
                face.ReverseOrientation();
                if (!face.CheckConsistency())
                {
                    return null;
                }
                face.CopyAttributes(sourceFace);
                return face;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Builds a fresh shell from the same faces, optionally recomputing vertices and forcing
        /// outward orientation; each of those steps may fail silently. The shell is returned only
        /// when it has no open edges, is closed and passes the consistency check; otherwise the
        /// result is null.
        /// </summary>
        private static Shell TryRebuildClosedShellForIxviTo(Shell sourceShell, bool recalcAndOrient)
        {
            if (sourceShell == null)
            {
                return null;
            }
            try
            {
                Shell shell = Shell.MakeShell(sourceShell.Faces, false);
                if (shell == null)
                {
                    return null;
                }
                if (recalcAndOrient)
                {
                    try
                    {
                        shell.RecalcVertices();
                    }
                    catch
                    {
                    }
                    try
                    {
                        shell.AssertOutwardOrientation();
                    }
                    catch
                    {
                    }
                }
                if (shell.OpenEdges.Length == 0 && shell.IsClosed && shell.CheckConsistency())
                {
                    return shell;
                }
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Checks every face's consistency. Each step is wrapped so that a broken face or edge
        /// cannot throw out of a tracing call.
        /// </summary>
        private static void TraceInconsistentFacesForIxviTo(Shell shell, string context)
        {
            if (shell == null)
            {
                return;
            }
            try
            {
                foreach (Face face in shell.Faces)
                {
                    bool consistent = false;
                    try { consistent = face != null && face.CheckConsistency(); } catch { }
                    if (!consistent)
                    {
                        try
                        {
                            Edge[] edges = face?.AllEdges;
                            if (edges == null)
                            {
                                continue;
                            }
                            for (int i = 0; i < edges.Length; i++)
                            {
                                Edge edge = edges[i];
                            }
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Compares point distance against the tolerance inclusively. Any exception while measuring
        /// counts as not the same.
        /// </summary>
        private static bool SameEndpointForIxviTo(GeoPoint a, GeoPoint b, double tolerance)
        {
            try
            {
                return (a | b) <= tolerance;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// True when the vertex positions match in either pairing, so edges that run in opposite
        /// directions still match. Any missing edge or vertex gives false.
        /// </summary>
        private static bool EdgesShareBothEndpointsForIxviTo(Edge first, Edge second, double tolerance)
        {
            if (first == null || second == null || first.Vertex1 == null || first.Vertex2 == null || second.Vertex1 == null || second.Vertex2 == null)
            {
                return false;
            }
            return (SameEndpointForIxviTo(first.Vertex1.Position, second.Vertex1.Position, tolerance)
                    && SameEndpointForIxviTo(first.Vertex2.Position, second.Vertex2.Position, tolerance))
                   || (SameEndpointForIxviTo(first.Vertex1.Position, second.Vertex2.Position, tolerance)
                       && SameEndpointForIxviTo(first.Vertex2.Position, second.Vertex1.Position, tolerance));
        }

        /// <summary>
        /// Unhooks patch from each listed edge that names it as primary or secondary face, then
        /// disconnects all of its edges. Each step swallows exceptions, so a partly linked patch
        /// can still be discarded.
        /// </summary>
        private static void DetachRejectedLocalPatchForIxviTo(Face patch, params Edge[] edges)
        {
            if (edges != null)
            {
                for (int i = 0; i < edges.Length; i++)
                {
                    Edge edge = edges[i];
                    if (edge == null)
                    {
                        continue;
                    }
                    try
                    {
                        if (object.ReferenceEquals(edge.PrimaryFace, patch) || object.ReferenceEquals(edge.SecondaryFace, patch))
                        {
                            edge.RemoveFace(patch);
                        }
                    }
                    catch
                    {
                    }
                }
            }
            try
            {
                patch?.DisconnectAllEdges();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Closes open edges that have collapsed to a point (pole edges) by making their only face
        /// also their secondary face. The cloned uv curve and the same direction flag are used for
        /// that. Returns how many edges were closed. An exception partway through returns the count
        /// so far.
        /// </summary>
        private static int TryCloseDegenerateOpenEdgesForIxviTo(Shell shell, double tolerance, string diagnosticName)
        {
            if (shell == null)
            {
                return 0;
            }
            int closed = 0;
            try
            {
                Edge[] edges = shell.OpenEdges;
                for (int i = 0; i < edges.Length; i++)
                {
                    Edge edge = edges[i];
                    if (edge == null || edge.PrimaryFace == null || edge.SecondaryFace != null)
                    {
                        continue;
                    }
                    GeoPoint p0;
                    GeoPoint p1;
                    try
                    {
                        p0 = edge.Vertex1 != null ? edge.Vertex1.Position : edge.Curve3D.StartPoint;
                        p1 = edge.Vertex2 != null ? edge.Vertex2.Position : edge.Curve3D.EndPoint;
                    }
                    catch
                    {
                        continue;
                    }
                    // Pole detection never uses a limit looser than eps, even when a larger
                    // tolerance is passed in.
                    double poleTolerance = Math.Min(tolerance, Precision.eps);
                    if ((p0 | p1) > poleTolerance)
                    {
                        continue;
                    }
                    // An edge with no 3D curve counts as a pole once its ends coincide. Otherwise
                    // all 9 samples must stay within poleTolerance of the start.
                    bool pole = edge.Curve3D == null;
                    if (edge.Curve3D != null)
                    {
                        pole = !Enumerable.Range(0, 9).Any(k => (edge.Curve3D.PointAt(k / 8.0) | p0) > poleTolerance);
                    }
                    if (!pole)
                    {
                        continue;
                    }
                    ICurve2D uv = null;
                    try
                    {
                        uv = edge.Curve2D(edge.PrimaryFace)?.Clone();
                    }
                    catch
                    {
                    }
                    // Without a uv curve on the primary face, the edge cannot be bound a second
                    // time and is skipped.
                    if (uv == null)
                    {
                        continue;
                    }
                    // Defaults to forward when the direction query throws.
                    bool forward = true;
                    try
                    {
                        forward = edge.Forward(edge.PrimaryFace);
                    }
                    catch
                    {
                    }
                    edge.SetSecondary(edge.PrimaryFace, uv, forward);
                    ++closed;
                }
                // Edge caches and vertices are refreshed only when something changed, because
                // closing edges alters which edges the shell reports as open.
                if (closed > 0)
                {
                    try
                    {
                        shell.ClearEdgeCache();
                    }
                    catch
                    {
                    }
                    try
                    {
                        shell.RecalcVertices();
                    }
                    catch
                    {
                    }
                }
            }
            catch
            {
            }
            return closed;
        }
    }
}
