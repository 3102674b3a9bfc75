/*
 * Removes a chosen set of fillet faces from a shell and closes the gap by extending the
 * neighbouring faces until they meet again. The constructor clones the shell and maps the fillet
 * faces onto the clone. Result then tries dedicated removers in a fixed order and returns the
 * first answer a path claims; otherwise a generic path computes new corner vertices, replaces the
 * fillets' lengthway edges by intersections of the support faces, re-traces the edges that touch
 * moved vertices and drops the fillets. The static helpers compute corners, trimmed intersection
 * curves and 2D boundary curves, and the rebuilt faces are either re-linked into the working shell
 * or sewn into a new shell. Several paths edit the cloned shell in place, so a second call to
 * Result starts from an already edited shell.
 */
using System.Linq;

namespace RalveLin
{
    public class RemoveFillet
    {
        /// <summary>
        /// The working copy made by the constructor. The chain path and the generic path edit its
        /// faces and edges in place, and every removal path reads from it rather than from the
        /// shell passed in.
        /// </summary>
        RalveLin.GeoObject.Shell shell;
        /// <summary>
        /// The faces to remove, taken from the clone. Membership tests such as fillets.Contains are
        /// made against faces reached by walking the working shell, so both sides must be the
        /// cloned objects.
        /// </summary>
        System.Collections.Generic.HashSet<RalveLin.GeoObject.Face> fillets;

        public RemoveFillet(RalveLin.GeoObject.Shell shell, System.Collections.Generic.HashSet<RalveLin.GeoObject.Face> fillets)
        {
            // Clone fills the three dictionaries with original-to-copy pairs. Only the face map is
            // read afterwards, to translate the caller's fillet faces into faces of the clone.
            var elemCopies = new System.Collections.Generic.Dictionary<Edge, Edge>();
            var vtxCopies = new System.Collections.Generic.Dictionary<Vertex, Vertex>();
            var faceCopies = new System.Collections.Generic.Dictionary<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>();
            this.shell = shell.Clone(elemCopies, vtxCopies, faceCopies);
            this.fillets = new System.Collections.Generic.HashSet<RalveLin.GeoObject.Face>();
            foreach (RalveLin.GeoObject.Face face in fillets)
            {
                // The indexer throws KeyNotFoundException when a given fillet is not a face of the
                // given shell, so every fillet passed in must belong to that shell.
                this.fillets.Add(faceCopies[face]); // the cloned copies
            }
        }
        /// <summary>
        /// Decides whether an edge runs along the extrusion direction of a linear-extrusion
        /// surface, which marks the edges a fillet shares with its support faces. The tangent at
        /// the curve's middle parameter is compared with the extrusion direction, and a null
        /// tangent falls back to the chord between the vertices. Missing data, a zero direction or
        /// any exception gives false.
        /// </summary>
        private static bool IsLinearExtrusionLengthwayEdge(Edge edge, RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion)
        {
            if (edge == null || edge.Curve3D == null || extrusion == null) return false;
            try
            {
                GeoVector direction = edge.Curve3D.DirectionAt(0.5);
                // A null tangent at the middle parameter gives no direction, so the chord from
                // Vertex1 to Vertex2 is used instead, but only when both vertices exist.
                if (direction.IsNullVector() && edge.Vertex1 != null && edge.Vertex2 != null) direction = edge.Vertex2.Position - edge.Vertex1.Position;
                if (direction.IsNullVector()) return false;
                return Precision.SameDirection(direction, extrusion.Direction, false);
            }
            catch { return false; }
        }

        /// <summary>
        /// Recognises a linear-extrusion face that bridges two different faces. The basis curve
        /// must not be a line, because a line basis makes the surface flat. Exactly two edges must
        /// run along the extrusion direction, each shared with a face, and their neighbours must
        /// differ. A rounded edge between two planes of a block gives two lengthway edges to two
        /// planes and passes; if both lengthway edges touch the same face, the set holds one entry
        /// and the test fails. The out value holds the surface whenever it is a linear extrusion,
        /// even when false is returned.
        /// </summary>
        private static bool IsLinearExtrusionFillet(RalveLin.GeoObject.Face face, out RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion)
        {
            extrusion = face?.Surface as RalveLin.GeoObject.SurfaceOfLinearExtrusion;
            if (extrusion == null || extrusion.BasisCurve is RalveLin.GeoObject.Line) return false;
            System.Collections.Generic.HashSet<RalveLin.GeoObject.Face> supports = new System.Collections.Generic.HashSet<RalveLin.GeoObject.Face>();
            int lengthwayEdgeCount = 0;
            foreach (Edge edge in face.Edges)
            {
                if (!IsLinearExtrusionLengthwayEdge(edge, extrusion)) continue;
                RalveLin.GeoObject.Face support = edge.OtherFace(face);
                // An edge without a neighbour is not counted, so an open lengthway edge leaves the
                // count short of two.
                if (support == null) continue;
                ++lengthwayEdgeCount;
                supports.Add(support);
            }
            return lengthwayEdgeCount == 2 && supports.Count == 2;
        }

        /// <summary>
        /// Tells whether an edge of a fillet face runs along the fillet, shared with a support
        /// face, rather than across its end. The surface kind selects the test, and the first
        /// matching kind wins. Rolling-ball surfaces and arc extrusions use the direction of the
        /// edge's 2D curve together with tangency, Coons bands use the band direction from
        /// CoonsFilletRecognition, and linear extrusions use the 3D direction check. Faces of none
        /// of these kinds give false.
        /// </summary>
        private static bool IsFilletLengthwayEdge(RalveLin.GeoObject.Face face, Edge edge)
        {
            if (face?.Surface is RollingBallFilletSurface)
            {
                // At the middle of the 2D curve, a direction that is not mostly along u means the
                // edge follows the v direction of the fillet's parameter space. Tangency to the
                // neighbour is also required, so a sharp end edge never counts as lengthway.
                GeoVector2D parameterDirection = edge.Curve2D(face).DirectionAt(0.5);
                return !parameterDirection.IsMoreHorizontal && edge.IsTangentialEdge();
            }
            if (CoonsFilletRecognition.TryBand(face, out _, out GeoVector bandDirection))
            {
                return CoonsFilletRecognition.IsLengthway(edge, bandDirection) && edge.IsTangentialEdge();
            }
            if (face?.Surface is RalveLin.GeoObject.ISurfaceOfArcExtrusion extrusion)
            {
                if (edge.IsTangentialEdge())
                {
                    GeoVector2D parameterDirection = edge.Curve2D(face).DirectionAt(0.5);
                    // Lengthway edges follow the extrusion. When the extrusion runs along v, a
                    // lengthway edge is mostly vertical, so IsMoreHorizontal is false and differs
                    // from ExtrusionDirectionIsV, which is true. When the extrusion runs along u,
                    // a horizontal edge gives true against false.
                    return parameterDirection.IsMoreHorizontal != extrusion.ExtrusionDirectionIsV;
                }
                return false;
            }
            // A linear extrusion qualifies only when the whole face passes
            // IsLinearExtrusionFillet, so a single edge parallel to the direction on some other
            // extrusion face is not taken as lengthway.
            return IsLinearExtrusionFillet(face, out RalveLin.GeoObject.SurfaceOfLinearExtrusion linearExtrusion) &&
                   IsLinearExtrusionLengthwayEdge(edge, linearExtrusion);
        }

        /// <summary>
        /// Lists the fillet kinds whose edges the generic path can classify, in the same order as
        /// the checks in IsFilletLengthwayEdge. Corner faces recognised by
        /// CoonsFilletRecognition.IsCorner are not included here; Result treats them separately.
        /// </summary>
        private static bool IsSupportedFilletFace(RalveLin.GeoObject.Face face)
        {
            return face?.Surface is RollingBallFilletSurface ||
                   CoonsFilletRecognition.TryBand(face, out _, out _) ||
                   face?.Surface is RalveLin.GeoObject.ISurfaceOfArcExtrusion ||
                   IsLinearExtrusionFillet(face, out _);
        }
        /// <summary>
        /// Tests whether two parameter points denote the same place on the face. They are compared
        /// directly in uv first and then as 3D points, so two uv points that differ but map to the
        /// same 3D point still count as the same, such as u = 0 and u = one full period on a
        /// periodic surface. An exception while evaluating gives false.
        /// </summary>
        private static bool SamePointOnFace(RalveLin.GeoObject.Face face, GeoPoint2D p0, GeoPoint2D p1, double precision)
        {
            if ((p0 | p1) <= precision) return true;
            try
            {
                return (face.Surface.PointAt(p0) | face.Surface.PointAt(p1)) <= precision;
            }
            catch { return false; }
        }
        /// <summary>
        /// Returns a trimmed copy of the curve that runs from startPoint to endPoint. It returns
        /// null when the points coincide within precision, when a projection onto the curve fails,
        /// when the span is empty, or when an exception occurs. Only the clone is reversed and
        /// trimmed, so the input curve is left as it was.
        /// </summary>
        private static RalveLin.GeoObject.ICurve TrimCurveBetween(RalveLin.GeoObject.ICurve curve, GeoPoint startPoint, GeoPoint endPoint, double precision)
        {
            if (curve == null || (startPoint | endPoint) <= precision) return null;
            try
            {
                RalveLin.GeoObject.ICurve clone = curve.Clone();
                double u0 = clone.PositionOf(startPoint);
                double u1 = clone.PositionOf(endPoint);
                if (double.IsNaN(u0) || double.IsNaN(u1)) return null;
                // Parameters are treated as running over 0..1, so reversing maps u to 1 - u. For
                // example, u0 = 0.8 and u1 = 0.2 become 0.2 and 0.8 on the reversed clone, and
                // Trim always gets an increasing pair.
                if (u1 < u0)
                {
                    clone.Reverse();
                    u0 = 1.0 - u0;
                    u1 = 1.0 - u1;
                }
                // A span of at most Precision.eps in parameter means both points project to nearly
                // the same place, so null is returned instead of a degenerate curve.
                if (u1 - u0 <= Precision.eps) return null;
                clone.Trim(u0, u1);
                // Ensure orientation: start near startPoint, end near endPoint
                double d0 = clone.StartPoint | startPoint;
                double d1 = clone.EndPoint | endPoint;
                double e0 = clone.StartPoint | endPoint;
                double e1 = clone.EndPoint | startPoint;
                // After trimming, the ends are compared both ways. The clone is reversed only when
                // the swapped pairing is shorter by more than precision, so nearly symmetric cases
                // keep their current direction.
                if (e0 + e1 + precision < d0 + d1) clone.Reverse();
                return clone;
            }
            catch { return null; }
        }
        /// <summary>
        /// Projects the point onto the face's surface and back, and accepts it when the round trip
        /// lands within precision. Only the untrimmed surface is used, not the face's boundary. A
        /// null face or an exception gives false.
        /// </summary>
        private static bool PointOnSurface(RalveLin.GeoObject.Face face, GeoPoint point, double precision)
        {
            if (face == null) return false;
            try
            {
                GeoPoint2D uv = face.Surface.PositionOf(point);
                return (face.Surface.PointAt(uv) | point) <= precision;
            }
            catch { return false; }
        }
        /// <summary>
        /// Tests whether the straight segment between the points plausibly lies on both faces, by
        /// checking its start, middle and end on each surface. The tolerance is widened to the
        /// larger of ten times precision and 10000 * Precision.eps, so with precision 1e-6 it is at
        /// least 1e-5. Only these three points are tested.
        /// </summary>
        private static bool LineIsOnBothSurfaces(RalveLin.GeoObject.Face face0, RalveLin.GeoObject.Face face1, GeoPoint startPoint, GeoPoint endPoint, double precision)
        {
            GeoPoint middle = startPoint + 0.5 * (endPoint - startPoint);
            double checkPrecision = System.Math.Max(precision * 10.0, Precision.eps * 10000.0);
            return PointOnSurface(face0, startPoint, checkPrecision) &&
                   PointOnSurface(face0, middle, checkPrecision) &&
                   PointOnSurface(face0, endPoint, checkPrecision) &&
                   PointOnSurface(face1, startPoint, checkPrecision) &&
                   PointOnSurface(face1, middle, checkPrecision) &&
                   PointOnSurface(face1, endPoint, checkPrecision);
        }
        /// <summary>
        /// Gives the distance from a point to its projection on the face's surface, or
        /// double.MaxValue for a null face or a failed projection. Here it only feeds trace
        /// messages.
        /// </summary>
        private static double SurfaceDistance(RalveLin.GeoObject.Face face, GeoPoint point)
        {
            if (face == null) return double.MaxValue;
            try
            {
                GeoPoint2D uv = face.Surface.PositionOf(point);
                return face.Surface.PointAt(uv) | point;
            }
            catch { return double.MaxValue; }
        }
        /// <summary>
        /// Builds the 3D curve along which two faces meet between two given points, for use as a
        /// new edge. Two planes give the straight segment if it lies on both, and null otherwise.
        /// Other pairs are intersected over their domains widened to the endpoints; the candidate
        /// nearest both points is chosen, coinciding surfaces fall back to a line, and the
        /// candidate is trimmed between the points. When allowLineFallback is set, a straight
        /// segment lying on both surfaces is accepted if all else fails, also after an exception.
        /// Coinciding start and end points give null.
        /// </summary>
        private static RalveLin.GeoObject.ICurve MakeIntersectionCurve(RalveLin.GeoObject.Face face0, RalveLin.GeoObject.Face face1, GeoPoint startPoint, GeoPoint endPoint, double precision, bool allowLineFallback = false)
        {
            if (face0 == null || face1 == null) return null;
            if ((startPoint | endPoint) <= precision) return null;
            try
            {
                if (face0.Surface is RalveLin.GeoObject.PlaneSurface && face1.Surface is RalveLin.GeoObject.PlaneSurface)
                {
                    return LineIsOnBothSurfaces(face0, face1, startPoint, endPoint, precision)
                        ? RalveLin.GeoObject.Line.TwoPoints(startPoint, endPoint)
                        : null;
                }
                // The new corners lie outside the area the faces covered while the fillet was
                // there. Each domain rectangle is therefore grown to include the uv of both
                // endpoints, so the intersection is sought over a region that reaches the corners.
                BoundingRect areaFace0 = face0.Domain;
                areaFace0.MinMax(face0.PositionOf(startPoint));
                areaFace0.MinMax(face0.PositionOf(endPoint));
                BoundingRect areaFace1 = face1.Domain;
                areaFace1.MinMax(face1.PositionOf(startPoint));
                areaFace1.MinMax(face1.PositionOf(endPoint));
                RalveLin.GeoObject.ICurve[] resCurves = face0.Surface.Intersect(areaFace0, face1.Surface, areaFace1);
                // Among several intersection branches, the one with the smallest summed distance
                // to the two endpoints is taken; a branch at distances 0 + 0 beats one at 0.2 +
                // 0.1.
                RalveLin.GeoObject.ICurve resCurve = Hlp.GetClosest(resCurves,
                    crv => crv.DistanceTo(startPoint) + crv.DistanceTo(endPoint));
                // Faces on the same underlying geometry have no proper intersection curve, so the
                // straight segment between the points stands in for it.
                if (resCurve == null && face0.Surface.SameGeometry(areaFace0, face1.Surface, areaFace1, Precision.eps, out _))
                {
                    resCurve = RalveLin.GeoObject.Line.TwoPoints(startPoint, endPoint);
                }
                // A null candidate passes straight through TrimCurveBetween and comes back null,
                // which leads on to the fallbacks.
                RalveLin.GeoObject.ICurve trimmed = TrimCurveBetween(resCurve, startPoint, endPoint, precision);
                if (trimmed != null) return trimmed;
                if (face0.Surface is RalveLin.GeoObject.PlaneSurface && face1.Surface is RalveLin.GeoObject.PlaneSurface)
                    return RalveLin.GeoObject.Line.TwoPoints(startPoint, endPoint);
                if (allowLineFallback && LineIsOnBothSurfaces(face0, face1, startPoint, endPoint, precision))
                    return RalveLin.GeoObject.Line.TwoPoints(startPoint, endPoint);
            }
            catch { }
            if (allowLineFallback && LineIsOnBothSurfaces(face0, face1, startPoint, endPoint, precision))
                return RalveLin.GeoObject.Line.TwoPoints(startPoint, endPoint);
            return null;
        }
        /// <summary>
        /// Refines a seed point to a common point of three surfaces, each limited to its face's
        /// current domain. The corner starts as the seed and is updated in place through the ref
        /// argument, so callers must not use it when false is returned. Null faces or an exception
        /// give false.
        /// </summary>
        private static bool TryThreeSurfacePoint(RalveLin.GeoObject.Face support0, RalveLin.GeoObject.Face support1, RalveLin.GeoObject.Face capFace, GeoPoint seed, out GeoPoint corner)
        {
            corner = seed;
            if (support0 == null || support1 == null || capFace == null) return false;
            try
            {
                return RalveLin.GeoObject.Surfaces.IntersectThreeSurfaces(
                    support0.Surface, support0.Domain,
                    support1.Surface, support1.Domain,
                    capFace.Surface, capFace.Domain,
                    ref corner,
                    out _, out _, out _);
            }
            catch { return false; }
        }
        /// <summary>
        /// Evaluates the curve at a parameter and measures its distance to the line. Callers use
        /// the sign of the distance to detect where the curve crosses the line, so a NaN point or a
        /// non-finite distance makes the sample unusable.
        /// </summary>
        private static bool TryCurveLineDistance(double parameter, out GeoPoint2D point, out double signedDistance, RalveLin.Curve2D.ICurve2D curve, RalveLin.Curve2D.Line2D line)
        {
            point = curve.PointAt(parameter);
            signedDistance = double.MaxValue;
            if (point.IsNan) return false;
            signedDistance = line.Distance(point);
            return !double.IsNaN(signedDistance) && !double.IsInfinity(signedDistance);
        }
        /// <summary>
        /// Finds where a 2D cap boundary curve, extended beyond one of its ends, meets a line. It
        /// starts at the end nearer the fillet's end curve and walks outward in parameter steps of
        /// 0.02, up to 4.0 past that end (200 samples). It watches for the signed distance to
        /// change sign or fall within precision, and then bisects the bracketing step. The search
        /// evaluates the curve outside 0..1, so it depends on PointAt extrapolating there.
        /// </summary>
        private static bool TryIntersectCurveExtensionWithLine(RalveLin.Curve2D.ICurve2D curve, RalveLin.Curve2D.Line2D line, RalveLin.Curve2D.ICurve2D filletEndCurve, double precision, out GeoPoint2D intersection)
        {
            intersection = GeoPoint2D.Origin;
            if (curve == null || line == null || filletEndCurve == null) return false;

            // Each end of the curve is measured to whichever end of the fillet end curve is
            // closer. The smaller result picks the end to extend, and a tie extends from the end
            // at parameter 1.
            double dist0 = System.Math.Min(curve.StartPoint | filletEndCurve.StartPoint, curve.StartPoint | filletEndCurve.EndPoint);
            double dist1 = System.Math.Min(curve.EndPoint | filletEndCurve.StartPoint, curve.EndPoint | filletEndCurve.EndPoint);
            bool startFromEnd = dist1 <= dist0;
            double start = startFromEnd ? 1.0 : 0.0;
            // Walking outward means raising the parameter past 1 or lowering it below 0. From
            // start 1.0 the samples are 1.02, 1.04, … 5.0; from start 0.0 they are -0.02 … -4.0.
            double direction = startFromEnd ? 1.0 : -1.0;

            // If even the starting sample cannot be evaluated, there is no reference sign and the
            // search gives up.
            if (!TryCurveLineDistance(start, out GeoPoint2D bestPoint, out double previousDistance, curve, line))
                return false;

            double bestParameter = start;
            double bestDistance = System.Math.Abs(previousDistance);
            GeoPoint2D foundPoint = bestPoint;
            const double maximumStep = 4.0;
            const double step = 0.02;
            double previousParameter = start;
            for (int i = 1; i <= 200 && step * i <= maximumStep; ++i)
            {
                double parameter = start + direction * step * i;
                if (!TryCurveLineDistance(parameter, out GeoPoint2D point, out double distance, curve, line))
                    continue;

                double absDistance = System.Math.Abs(distance);
                if (absDistance < bestDistance)
                {
                    bestDistance = absDistance;
                    bestParameter = parameter;
                    foundPoint = point;
                }
                // A product at or below zero means the sign changed, or that one sample lies
                // exactly on the line, so the root lies between the previous and the current
                // parameter.
                if (absDistance <= precision || previousDistance * distance <= 0.0)
                {
                    double lower = previousParameter;
                    double upper = parameter;
                    double lowerDistance = previousDistance;
                    double upperDistance = distance;
                    // Sixty halvings shrink a 0.02 bracket to about 2e-20, far below any useful
                    // tolerance. The loop also ends early once a midpoint is within precision or
                    // cannot be evaluated.
                    for (int j = 0; j < 60; ++j)
                    {
                        double middle = 0.5 * (lower + upper);
                        if (!TryCurveLineDistance(middle, out GeoPoint2D middlePoint, out double middleDistance, curve, line))
                            break;
                        double absMiddle = System.Math.Abs(middleDistance);
                        if (absMiddle < bestDistance)
                        {
                            bestDistance = absMiddle;
                            bestParameter = middle;
                            foundPoint = middlePoint;
                        }
                        if (absMiddle <= precision)
                            break;
                        // The half whose ends have opposite signs keeps the root, so the bracket
                        // only ever shrinks toward it.
                        if (lowerDistance * middleDistance <= 0.0)
                        {
                            upper = middle;
                            upperDistance = middleDistance;
                        }
                        else
                        {
                            lower = middle;
                            lowerDistance = middleDistance;
                        }
                    }
                    // The point returned is the closest sample seen in the whole search, which is
                    // not necessarily the last midpoint.
                    intersection = foundPoint;
                    return true;
                }
                previousParameter = parameter;
                previousDistance = distance;
            }

            // When no crossing is found, the closest sample is still accepted if it lies past the
            // start and within the looser tolerance max(10 * precision, 10000 * Precision.eps).
            // This covers a curve that only touches the line.
            if (bestParameter != start && bestDistance <= System.Math.Max(precision * 10.0, Precision.eps * 10000.0))
            {
                intersection = foundPoint;
                return true;
            }
            return false;
        }
        /// <summary>
        /// Searches along the linear extrusion's profile at v = 0 for the u where the profile point
        /// lies on the plane. From startU it steps by 0.01 in the given direction, for up to 240
        /// steps (2.4 in u). A sample within targetPrecision is accepted at once, and a sign change
        /// of the signed plane distance is bisected; otherwise the closest sample is accepted if it
        /// is close enough. A near-zero direction or a failing first sample gives false.
        /// </summary>
        private static bool TryFindLinearExtrusionPlaneU(RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion, RalveLin.GeoObject.PlaneSurface plane, double startU, double direction, double precision, out double resultU)
        {
            resultU = startU;
            if (extrusion == null || plane == null || System.Math.Abs(direction) < Precision.eps) return false;
            if (!TryLinearExtrusionPlaneU(startU, out double previousDistance))
                return false;
            // The target is far tighter than precision: with precision 1e-6 it is max(1e-10, 10 *
            // Precision.eps).
            double targetPrecision = System.Math.Max(precision * 0.0001, Precision.eps * 10.0);
            double bestU = startU;
            double bestDistance = System.Math.Abs(previousDistance);
            double previousU = startU;
            const double step = 0.01;
            for (int i = 1; i <= 240; ++i)
            {
                double u = startU + direction * step * i;
                if (!TryLinearExtrusionPlaneU(u, out double distance))
                    continue;
                double absDistance = System.Math.Abs(distance);
                if (absDistance < bestDistance)
                {
                    bestDistance = absDistance;
                    bestU = u;
                }
                if (absDistance <= targetPrecision)
                {
                    resultU = bestU;
                    return true;
                }
                // A sign change between neighbouring samples brackets the crossing. The bisection
                // that follows keeps the half with opposite signs, as in
                // TryIntersectCurveExtensionWithLine.
                if (previousDistance * distance <= 0.0)
                {
                    double lower = previousU;
                    double upper = u;
                    double lowerDistance = previousDistance;
                    for (int j = 0; j < 60; ++j)
                    {
                        double middle = 0.5 * (lower + upper);
                        if (!TryLinearExtrusionPlaneU(middle, out double middleDistance))
                            break;
                        if (System.Math.Abs(middleDistance) < bestDistance)
                        {
                            bestDistance = System.Math.Abs(middleDistance);
                            bestU = middle;
                        }
                        if (System.Math.Abs(middleDistance) <= targetPrecision)
                            break;
                        if (lowerDistance * middleDistance <= 0.0)
                        {
                            upper = middle;
                        }
                        else
                        {
                            lower = middle;
                            lowerDistance = middleDistance;
                        }
                    }
                    // A converged bisection, and one ended by 60 halvings or by a failed
                    // evaluation, both return the best u seen.
                    resultU = bestU;
                    return true;
                }
                previousU = u;
                previousDistance = distance;
            }
            // When no crossing is found, the closest sample away from startU counts if its
            // distance is within max(10 * targetPrecision, 100 * Precision.eps).
            if (bestU != startU && bestDistance <= System.Math.Max(targetPrecision * 10.0, Precision.eps * 100.0))
            {
                resultU = bestU;
                return true;
            }
            return false;

            // Evaluates the profile point at (u, 0) and its signed distance to the plane. An
            // exception, NaN or infinity marks the sample as unusable.
            bool TryLinearExtrusionPlaneU(double u, out double distance)
            {
                distance = double.MaxValue;
                try
                {
                    GeoPoint point = extrusion.PointAt(new GeoPoint2D(u, 0.0));
                    distance = plane.Plane.Distance(point);
                    return !double.IsNaN(distance) && !double.IsInfinity(distance);
                }
                catch { return false; }
            }
        }
        /// <summary>
        /// Chooses the surface used to extend a linear-extrusion support beyond its current range.
        /// It first tries a new extrusion over a simplified basis curve, keeping the original
        /// natural u bounds. Failing that, and only when includeU is given, it builds a sampled
        /// B-spline basis whose range reaches includeU. Otherwise the original surface is returned.
        /// One caller compares the result with its input by reference to tell whether a new surface
        /// was made.
        /// </summary>
        private static RalveLin.GeoObject.SurfaceOfLinearExtrusion GetLinearExtrusionExtensionSurface(RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion, double precision, double includeU = double.NaN)
        {
            if (extrusion == null) return null;
            // A basis that is not a B-spline is always cloned and accepted by
            // TryGetSimpleLinearExtrusionBasisCurve, so such extrusions always come back as a new
            // surface object.
            if (TryGetSimpleLinearExtrusionBasisCurve(extrusion.BasisCurve, precision, out RalveLin.GeoObject.ICurve simpleBasis))
            {
                try
                {
                    extrusion.GetNaturalBounds(out double u0, out double u1, out _, out _);
                    RalveLin.GeoObject.SurfaceOfLinearExtrusion simpleExtrusion = new RalveLin.GeoObject.SurfaceOfLinearExtrusion(simpleBasis, extrusion.Direction, u0, u1);
                    TraceRemoveFillet("linear extrusion simple basis=" + simpleBasis.GetType().Name);
                    return simpleExtrusion;
                }
                catch { }
            }
            // includeU defaults to NaN, so a caller that passes no u never gets the sampled
            // surface.
            if (!double.IsNaN(includeU) &&
                TryMakeSampledLinearExtrusionExtensionSurface(extrusion, includeU, precision, out RalveLin.GeoObject.SurfaceOfLinearExtrusion sampledExtrusion))
            {
                return sampledExtrusion;
            }
            TraceRemoveFillet("linear extrusion keep basis=" + (extrusion.BasisCurve?.GetType().Name ?? "null"));
            return extrusion;
        }
        /// <summary>
        /// Produces a curve to use as the extrusion basis in place of the given one. Non-B-spline
        /// curves are cloned unchanged, and B-splines are first offered to GetSimpleCurve. If that
        /// fails, seven samples at parameters 0, 1/6, …, 1 are tested for lying in one plane and on
        /// one circle. A circular arc through the first and last sample is then built and checked
        /// against the five inner samples, trying both senses of the arc.
        /// </summary>
        private static bool TryGetSimpleLinearExtrusionBasisCurve(RalveLin.GeoObject.ICurve basisCurve, double precision, out RalveLin.GeoObject.ICurve simpleCurve)
        {
            simpleCurve = null;
            if (basisCurve == null) return false;
            RalveLin.GeoObject.BSpline bspline = basisCurve as RalveLin.GeoObject.BSpline;
            if (bspline == null)
            {
                simpleCurve = basisCurve.Clone();
                return true;
            }
            if (bspline.GetSimpleCurve(precision, out simpleCurve))
                return true;

            try
            {
                GeoPoint[] samples = new GeoPoint[]
                {
                    basisCurve.PointAt(0.0),
                    basisCurve.PointAt(1.0 / 6.0),
                    basisCurve.PointAt(2.0 / 6.0),
                    basisCurve.PointAt(0.5),
                    basisCurve.PointAt(4.0 / 6.0),
                    basisCurve.PointAt(5.0 / 6.0),
                    basisCurve.PointAt(1.0)
                };
                Plane plane = Plane.FromPoints(samples, out double deviation, out bool coincident);
                // Coincident samples, or a plane deviation above max(precision, 1000 *
                // Precision.eps), mean the curve is not planar enough to be an arc.
                if (coincident || deviation > System.Math.Max(precision, Precision.eps * 1000.0))
                    return false;

                GeoPoint2D[] p2d = new GeoPoint2D[samples.Length];
                for (int i = 0; i < samples.Length; ++i)
                    p2d[i] = plane.Project(samples[i]);
                // The value returned by CircleFitLs is divided by the seven samples and compared
                // with the same tolerance. A radius at or below precision is also refused, so a
                // collapsed circle cannot pass.
                double circleEstimate = Geometry.CircleFitLs(p2d, out GeoPoint2D center2d, out double radius) / p2d.Length;
                if (circleEstimate > System.Math.Max(precision, Precision.eps * 1000.0) || radius <= precision)
                    return false;

                GeoPoint center = plane.ToGlobal(center2d);
                // In plane coordinates, the z sign of the cross product of the radius vectors to
                // the first and last samples gives the turning sense of the arc. For a half circle
                // these two vectors are opposite and the product is null, so the middle sample at
                // parameter 0.5 is used instead.
                GeoVector normal = plane.ToLocal((samples[0] - center) ^ (samples[samples.Length - 1] - center));
                if (normal.IsNullVector())
                    normal = plane.ToLocal((samples[0] - center) ^ (samples[3] - center));

                RalveLin.GeoObject.Ellipse circle = RalveLin.GeoObject.Ellipse.Construct();
                // The arc runs from the first to the last projected sample around the fitted
                // centre, and normal.z > 0.0 selects its sense.
                circle.SetArcPlaneCenterStartEndPoint(plane, center2d, p2d[0], p2d[p2d.Length - 1], plane, normal.z > 0.0);

                double maxDistance = 0.0;
                for (int i = 1; i < samples.Length - 1; ++i)
                    maxDistance = System.Math.Max(maxDistance, ((RalveLin.GeoObject.ICurve)circle).DistanceTo(samples[i]));
                // The first arc may sweep the other side of the circle. If an inner sample lies
                // more than max(5 * precision, 10000 * Precision.eps) away, the arc is reversed
                // and tested again, and a second miss gives false.
                if (maxDistance > System.Math.Max(precision * 5.0, Precision.eps * 10000.0))
                {
                    ((RalveLin.GeoObject.ICurve)circle).Reverse();
                    maxDistance = 0.0;
                    for (int i = 1; i < samples.Length - 1; ++i)
                        maxDistance = System.Math.Max(maxDistance, ((RalveLin.GeoObject.ICurve)circle).DistanceTo(samples[i]));
                    if (maxDistance > System.Math.Max(precision * 5.0, Precision.eps * 10000.0))
                        return false;
                }

                simpleCurve = circle;
                TraceRemoveFillet("linear extrusion circle-fit basis radius=" + radius.ToString("G17") +
                                  " maxDistance=" + maxDistance.ToString("G17"));
                return true;
            }
            catch { return false; }
        }
        /// <summary>
        /// Builds an extrusion whose basis is a cubic B-spline through profile points sampled from
        /// the existing extrusion. The sampled u range is the natural range widened to include
        /// includeU. Nothing is built when includeU already lies within the natural range, give or
        /// take precision, because no extension is needed then. The profile is evaluated at u
        /// values outside the natural range, so this relies on the surface extrapolating there.
        /// </summary>
        private static bool TryMakeSampledLinearExtrusionExtensionSurface(RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion, double includeU, double precision, out RalveLin.GeoObject.SurfaceOfLinearExtrusion extensionSurface)
        {
            extensionSurface = null;
            if (extrusion == null || double.IsNaN(includeU)) return false;
            try
            {
                extrusion.GetNaturalBounds(out double naturalU0, out double naturalU1, out _, out _);
                double u0 = System.Math.Min(naturalU0, includeU);
                double u1 = System.Math.Max(naturalU1, includeU);
                if (u1 - u0 <= Precision.eps) return false;
                if (includeU >= naturalU0 - precision && includeU <= naturalU1 + precision) return false;

                double naturalSpan = System.Math.Max(System.Math.Abs(naturalU1 - naturalU0), Precision.eps);
                // The number of samples grows with the widened range relative to the natural one
                // and stays between 9 and 65. Natural 0..1 with includeU = 1.5 gives ceil(17 * 1.5
                // / 1) = 26 samples.
                int sampleCount = System.Math.Max(9, (int)System.Math.Ceiling(17.0 * (u1 - u0) / naturalSpan));
                sampleCount = System.Math.Min(sampleCount, 65);
                GeoPoint[] samples = new GeoPoint[sampleCount];
                double[] parameters = new double[sampleCount];
                for (int i = 0; i < sampleCount; ++i)
                {
                    // The fit parameters run evenly from 0 to 1 with the samples, so the spline
                    // parameter follows u linearly across the widened range.
                    double t = (double)i / (double)(sampleCount - 1);
                    double u = u0 + t * (u1 - u0);
                    samples[i] = extrusion.PointAt(new GeoPoint2D(u, 0.0));
                    parameters[i] = t;
                }

                RalveLin.GeoObject.BSpline basis = RalveLin.GeoObject.BSpline.Construct();
                if (!basis.ThroughPoints(samples, 3, false, parameters))
                    return false;

                extensionSurface = new RalveLin.GeoObject.SurfaceOfLinearExtrusion(basis, extrusion.Direction, u0, u1);
                TraceRemoveFillet("linear extrusion sampled basis u=" + u0.ToString("G17") + ".." + u1.ToString("G17") +
                                  " count=" + sampleCount.ToString());
                return true;
            }
            catch { return false; }
        }
        /// <summary>
        /// Finds the corner at one fillet end when one support is a linear extrusion, the other
        /// support is a plane, and the cap is a plane. Starting from the lengthway edge's u, it
        /// searches the extrusion profile in both directions for the u where the profile meets the
        /// support plane. It then moves that profile point along the extrusion direction onto the
        /// cap plane and keeps only candidates that lie on the support plane. The candidate nearest
        /// the middle of the fillet's end edge wins, and its u is returned as well for building the
        /// rebuilt faces on the extension surface.
        /// </summary>
        private static bool TryLinearExtrusionPlaneCapCorner(
            RalveLin.GeoObject.Face support0,
            Edge supportEdge0,
            RalveLin.GeoObject.Face support1,
            Edge supportEdge1,
            RalveLin.GeoObject.Face capFace,
            Edge filletEndEdge,
            double precision,
            out double extrusionU,
            out GeoPoint corner)
        {
            corner = GeoPoint.Origin;
            extrusionU = double.NaN;
            RalveLin.GeoObject.Face linearFace = null;
            Edge linearEdge = null;
            RalveLin.GeoObject.PlaneSurface plane = null;
            // This decides which support is the extrusion and which the plane. The matching
            // lengthway edge goes with the extrusion, so its 2D curve is read in that face's
            // parameter space.
            if (support0?.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion &&
                support1?.Surface is RalveLin.GeoObject.PlaneSurface plane1)
            {
                linearFace = support0;
                linearEdge = supportEdge0;
                plane = plane1;
            }
            else if (support1?.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion &&
                     support0?.Surface is RalveLin.GeoObject.PlaneSurface plane0)
            {
                linearFace = support1;
                linearEdge = supportEdge1;
                plane = plane0;
            }
            if (!(linearFace?.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion) ||
                !(capFace?.Surface is RalveLin.GeoObject.PlaneSurface capPlane) ||
                linearEdge == null || plane == null)
            {
                return false;
            }

            RalveLin.GeoObject.SurfaceOfLinearExtrusion extensionSurface = GetLinearExtrusionExtensionSurface(extrusion, precision);
            RalveLin.Curve2D.ICurve2D linearCurve = linearEdge.Curve2D(linearFace);
            if (linearCurve == null) return false;
            // A lengthway edge runs along the extrusion direction, so its 2D curve sits near one
            // u. The mean u of its two ends is where the search starts.
            double startU = 0.5 * (linearCurve.StartPoint.x + linearCurve.EndPoint.x);
            // The midpoint of the fillet end edge stands for the fillet's end. Without a 3D curve
            // it is the midpoint between the vertices, which assumes both vertices exist.
            GeoPoint filletPoint = filletEndEdge.Curve3D != null
                ? filletEndEdge.Curve3D.PointAt(0.5)
                : filletEndEdge.Vertex1.Position + 0.5 * (filletEndEdge.Vertex2.Position - filletEndEdge.Vertex1.Position);
            bool found = false;
            GeoPoint bestCorner = GeoPoint.Origin;
            double bestDistance = double.MaxValue;
            double bestU = double.NaN;
            double positiveTolerance = System.Math.Max(precision * 10.0, Precision.eps * 10000.0);
            // The support plane may lie on either side of the lengthway edge in u, so the search
            // runs both ways and the nearer corner is kept.
            double[] directions = new double[] { -1.0, 1.0 };
            for (int i = 0; i < directions.Length; ++i)
            {
                if (!TryFindLinearExtrusionPlaneU(extensionSurface, plane, startU, directions[i], precision, out double u))
                    continue;
                try
                {
                    GeoPoint pointOnExtrusion = extensionSurface.PointAt(new GeoPoint2D(u, 0.0));
                    // Moving the profile point along the extrusion direction stays on the
                    // extrusion surface, and the cap plane cuts that ruling line at the corner
                    // candidate.
                    GeoPoint candidate = capPlane.Plane.Intersect(pointOnExtrusion, extensionSurface.Direction);
                    // The profile point lies on the support plane, but the ruling line leaves that
                    // plane unless the extrusion direction is parallel to it. The candidate is
                    // therefore checked against the support plane again.
                    double capPlaneDistance = System.Math.Abs(plane.Plane.Distance(candidate));
                    if (capPlaneDistance > positiveTolerance)
                    {
                        TraceRemoveFillet("linear-plane corner reject distances=" + capPlaneDistance.ToString("G17") +
                                          " u=" + u.ToString("G17"));
                        continue;
                    }
                    double distance = candidate | filletPoint;
                    if (distance < bestDistance)
                    {
                        bestDistance = distance;
                        bestCorner = candidate;
                        bestU = u;
                        found = true;
                    }
                }
                catch { }
            }
            if (!found) return false;
            corner = bestCorner;
            extrusionU = bestU;
            return true;
        }
        /// <summary>
        /// Finds a fillet-end corner from the cap face's own boundary. In the cap's outline, the
        /// edges just before and just after the fillet end edge must belong to the two supports, in
        /// either order. Their 2D curves are intersected in the cap's parameter space; if they do
        /// not meet and one of them is a line, the other is extended toward it. Candidates are
        /// mapped to 3D and must lie on both supports, and the one nearest the middle of the fillet
        /// end edge wins.
        /// </summary>
        private static bool TryCapBoundaryCorner(RalveLin.GeoObject.Face capFace, RalveLin.GeoObject.Face support0, RalveLin.GeoObject.Face support1, Edge filletEndEdge, double precision, out GeoPoint corner)
        {
            corner = GeoPoint.Origin;
            if (capFace == null || support0 == null || support1 == null || filletEndEdge == null) return false;
            Edge[] capEdges = capFace.OutlineEdges;
            if (capEdges == null || capEdges.Length < 3) return false;
            int filletEndIndex = -1;
            for (int i = 0; i < capEdges.Length; ++i)
            {
                if (capEdges[i] == filletEndEdge)
                {
                    filletEndIndex = i;
                    break;
                }
            }
            if (filletEndIndex < 0) return false;
            // The outline is cyclic: with four edges and the fillet end edge at index 0, the
            // previous edge is index 3 and the next is index 1.
            Edge previousEdge = capEdges[(filletEndIndex + capEdges.Length - 1) % capEdges.Length];
            Edge nextEdge = capEdges[(filletEndIndex + 1) % capEdges.Length];
            RalveLin.GeoObject.Face previousOther = previousEdge.OtherFace(capFace);
            RalveLin.GeoObject.Face nextOther = nextEdge.OtherFace(capFace);
            if (previousOther == null || nextOther == null) return false;
            // The neighbours must be exactly the two supports. Any other face beside the fillet
            // end edge means the cap boundary cannot provide the corner.
            bool previousIsSupport0 = previousOther == support0 && nextOther == support1;
            bool previousIsSupport1 = previousOther == support1 && nextOther == support0;
            if (!previousIsSupport0 && !previousIsSupport1) { TraceRemoveFillet("cap corner support mismatch edge0=" + previousOther.Surface.GetType().Name + " edge1=" + nextOther.Surface.GetType().Name); return false; }
            RalveLin.Curve2D.ICurve2D previous2d = previousEdge.Curve2D(capFace)?.Clone();
            RalveLin.Curve2D.ICurve2D next2d = nextEdge.Curve2D(capFace)?.Clone();
            if (previous2d == null || next2d == null) return false;
            TraceRemoveFillet("cap corner curves " + previous2d.GetType().Name + "," + next2d.GetType().Name);
            // When either curve is a Line2D, Intersect is called on a line. It is called on the
            // previous curve if that is a line, otherwise on the next curve if that one is. Two
            // non-lines intersect from the previous curve.
            RalveLin.Curve2D.GeoPoint2DWithParameter[] intersections = previous2d is RalveLin.Curve2D.Line2D || next2d is not RalveLin.Curve2D.Line2D
                ? previous2d.Intersect(next2d)
                : next2d.Intersect(previous2d);
            TraceRemoveFillet("cap corner intersections=" + (intersections == null ? 0 : intersections.Length).ToString());

            System.Collections.Generic.List<GeoPoint2D> candidates = new System.Collections.Generic.List<GeoPoint2D>();
            if (intersections != null)
                for (int i = 0; i < intersections.Length; ++i)
                    candidates.Add(intersections[i].p);

            // With no intersection found, the non-line curve is extended toward the line. Two
            // lines, or two non-lines, get no extension here.
            if (candidates.Count == 0)
            {
                RalveLin.Curve2D.ICurve2D filletEnd2d = filletEndEdge.Curve2D(capFace);
                bool extended = false;
                if (previous2d is RalveLin.Curve2D.Line2D previousLine && next2d is not RalveLin.Curve2D.Line2D)
                {
                    extended = TryIntersectCurveExtensionWithLine(next2d, previousLine, filletEnd2d, precision, out GeoPoint2D p);
                    if (extended) candidates.Add(p);
                }
                else if (next2d is RalveLin.Curve2D.Line2D nextLine && previous2d is not RalveLin.Curve2D.Line2D)
                {
                    extended = TryIntersectCurveExtensionWithLine(previous2d, nextLine, filletEnd2d, precision, out GeoPoint2D p);
                    if (extended) candidates.Add(p);
                }
                TraceRemoveFillet("cap corner extended=" + extended.ToString());
            }
            if (candidates.Count == 0) return false;

            GeoPoint filletPoint = filletEndEdge.Curve3D != null
                ? filletEndEdge.Curve3D.PointAt(0.5)
                : filletEndEdge.Vertex1.Position + 0.5 * (filletEndEdge.Vertex2.Position - filletEndEdge.Vertex1.Position);
            GeoPoint resultCorner = GeoPoint.Origin;
            double bestDistance = double.MaxValue;
            double positiveTolerance = System.Math.Max(precision * 10.0, Precision.eps * 10000.0);
            for (int i = 0; i < candidates.Count; ++i)
            {
                GeoPoint candidate = capFace.Surface.PointAt(candidates[i]);
                // The candidate must lie on both support surfaces within max(10 * precision, 10000
                // * Precision.eps). Rejected candidates are traced together with their distances.
                if (!PointOnSurface(support0, candidate, positiveTolerance) ||
                    !PointOnSurface(support1, candidate, positiveTolerance))
                {
                    TraceRemoveFillet("cap corner reject distances=" + SurfaceDistance(support0, candidate).ToString("G17") + "," +
                                      SurfaceDistance(support1, candidate).ToString("G17") + " point=" +
                                      candidate.x.ToString("G17") + "," + candidate.y.ToString("G17") + "," + candidate.z.ToString("G17"));
                    continue;
                }
                double distance = candidate | filletPoint;
                if (distance < bestDistance)
                {
                    bestDistance = distance;
                    resultCorner = candidate;
                }
            }
            // bestDistance keeps its initial double.MaxValue only when every candidate was
            // rejected.
            if (bestDistance == double.MaxValue) return false;
            corner = resultCorner;
            return true;
        }
        /// <summary>
        /// Tells whether a point is an end of the fillet's end edge or lies on it. The two vertices
        /// are checked first, then the distance to the edge's 3D curve.
        /// </summary>
        private static bool IsFilletEndPoint(GeoPoint point, Edge filletEndEdge, double precision)
        {
            if (filletEndEdge == null) return false;
            if (filletEndEdge.Vertex1 != null && (point | filletEndEdge.Vertex1.Position) <= precision) return true;
            if (filletEndEdge.Vertex2 != null && (point | filletEndEdge.Vertex2.Position) <= precision) return true;
            try
            {
                return filletEndEdge.Curve3D != null && filletEndEdge.Curve3D.DistanceTo(point) <= precision;
            }
            catch { return false; }
        }
        /// <summary>
        /// Turns a 3D curve between two points into a 2D curve on the face that runs from the uv of
        /// startPoint to the uv of endPoint. The curve is trimmed between the points when possible,
        /// or else cloned whole, oriented from startPoint to endPoint and projected. It is reversed
        /// if its end rather than its start matches startPoint. Finally its ends are set exactly to
        /// the two uv points so that neighbouring boundary curves meet. It serves support faces as
        /// well as caps, and returns null on failure.
        /// </summary>
        private static RalveLin.Curve2D.ICurve2D ProjectCurveForCap(RalveLin.GeoObject.Face capFace, RalveLin.GeoObject.ICurve curve, GeoPoint startPoint, GeoPoint endPoint, double precision)
        {
            if (capFace == null || curve == null) return null;
            try
            {
                RalveLin.GeoObject.ICurve clone = TrimCurveBetween(curve, startPoint, endPoint, precision);
                if (clone == null) clone = curve.Clone();
                // Ensure orientation
                double d0 = clone.StartPoint | startPoint;
                double d1 = clone.EndPoint | endPoint;
                double e0 = clone.StartPoint | endPoint;
                double e1 = clone.EndPoint | startPoint;
                if (e0 + e1 + precision < d0 + d1) clone.Reverse();
                RalveLin.Curve2D.ICurve2D curve2d = capFace.Surface.GetProjectedCurve(clone, 0.0);
                if (curve2d == null) return null;
                GeoPoint2D uv0 = capFace.Surface.PositionOf(startPoint);
                GeoPoint2D uv1 = capFace.Surface.PositionOf(endPoint);
                // The periodic start adjustment takes uv0 as its reference. Any failure is ignored
                // and leaves the curve as projected.
                try { RalveLin.GeoObject.SurfaceHelper.AdjustPeriodicStartPoint(capFace.Surface, uv0, curve2d); } catch { }
                // The curve is reversed only when its start does not match but its end does, so a
                // closed or ambiguous curve keeps its direction.
                if (!SamePointOnFace(capFace, curve2d.StartPoint, uv0, precision) && SamePointOnFace(capFace, curve2d.EndPoint, uv0, precision))
                {
                    curve2d.Reverse();
                    try { RalveLin.GeoObject.SurfaceHelper.AdjustPeriodicStartPoint(capFace.Surface, uv0, curve2d); } catch { }
                }
                // Setting the ends snaps away small projection errors. If setting an end throws,
                // the projected end is kept.
                try { curve2d.StartPoint = uv0; } catch { }
                try { curve2d.EndPoint = uv1; } catch { }
                return curve2d;
            }
            catch { return null; }
        }
        /// <summary>
        /// Rebuilds a cap face as if the fillet were absent. The fillet end edge is dropped, the
        /// two outline edges that touched it are redrawn to meet at the corner, and every other
        /// outline edge keeps its 2D curve. A redrawn edge follows the cap–support intersection: a
        /// constant-v curve on the extended extrusion when the support is a linear extrusion and
        /// extrusionU is known, otherwise the curve from MakeIntersectionCurve. The result is a new
        /// face on a clone of the cap surface, with the cap's attributes. Only the outline is used,
        /// so holes in the cap are not carried over.
        /// </summary>
        private static RalveLin.GeoObject.Face RebuildCapWithoutLinearFillet(RalveLin.GeoObject.Face capFace, RalveLin.GeoObject.Face filletFace, Edge filletEndEdge, GeoPoint corner, double precision, double extrusionU = double.NaN)
        {
            if (capFace == null || filletFace == null || filletEndEdge == null) return null;
            Edge[] capEdges = capFace.OutlineEdges;
            if (capEdges == null || capEdges.Length < 3) return null;
            int filletEndIndex = -1;
            for (int i = 0; i < capEdges.Length; ++i)
            {
                if (capEdges[i] == filletEndEdge) { filletEndIndex = i; break; }
            }
            if (filletEndIndex < 0) return null;
            System.Collections.Generic.List<RalveLin.Curve2D.ICurve2D> border = new System.Collections.Generic.List<RalveLin.Curve2D.ICurve2D>();
            for (int i = 0; i < capEdges.Length; ++i)
            {
                Edge edge = capEdges[i];
                // The fillet end edge disappears; its two neighbouring edges, now meeting at the
                // corner, take its place.
                if (edge == filletEndEdge) continue;
                RalveLin.Curve2D.ICurve2D curve2d = edge.Curve2D(capFace);
                if (curve2d == null) return null;
                GeoPoint start = capFace.Surface.PointAt(curve2d.StartPoint);
                GeoPoint end = capFace.Surface.PointAt(curve2d.EndPoint);
                bool startIsEnd = IsFilletEndPoint(start, filletEndEdge, precision);
                bool endIsEnd = IsFilletEndPoint(end, filletEndEdge, precision);
                if (startIsEnd || endIsEnd)
                {
                    // An edge with both ends on the fillet end edge cannot be redrawn toward a
                    // single corner, so the rebuild fails.
                    if (startIsEnd && endIsEnd) return null;
                    RalveLin.GeoObject.Face support = edge.OtherFace(capFace);
                    if (support == null || support == filletFace) return null;
                    // Whichever end touched the fillet end moves to the corner, and the other end
                    // stays where it was.
                    GeoPoint intersectionStart = startIsEnd ? corner : start;
                    GeoPoint intersectionEnd = endIsEnd ? corner : end;
                    RalveLin.GeoObject.ICurve intersection = null;
                    if (!double.IsNaN(extrusionU) && support.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion supportExtrusion)
                    {
                        try
                        {
                            RalveLin.GeoObject.SurfaceOfLinearExtrusion extensionSurface = GetLinearExtrusionExtensionSurface(supportExtrusion, precision, extrusionU);
                            GeoPoint supportEndPoint = startIsEnd ? end : start;
                            GeoPoint2D supportUv = extensionSurface.PositionOf(supportEndPoint);
                            // On the extension surface, the redrawn edge spans from the support
                            // end's own u to extrusionU at the same v, along the extrusion's
                            // profile. An edge ending at u = 0.4 whose fillet-side corner is at
                            // extrusionU = 0.55 spans u 0.4 … 0.55.
                            double startU = startIsEnd ? extrusionU : supportUv.x;
                            double endU = endIsEnd ? extrusionU : supportUv.x;
                            intersection = LinearExtrusionFixedVCurve(extensionSurface, supportUv.y, startU, endU, intersectionStart, intersectionEnd);
                        }
                        catch { intersection = null; }
                    }
                    RalveLin.Curve2D.ICurve2D projected = null;
                    if (intersection != null)
                    {
                        projected = ProjectCurveForCap(capFace, intersection, intersectionStart, intersectionEnd, precision);
                    }
                    // If the extrusion-based curve could not be made or projected, the general
                    // intersection is tried, here without the straight-line fallback.
                    if (projected == null)
                    {
                        intersection = MakeIntersectionCurve(capFace, support, intersectionStart, intersectionEnd, precision);
                        projected = ProjectCurveForCap(capFace, intersection, intersectionStart, intersectionEnd, precision);
                    }
                    if (projected == null) return null;
                    border.Add(projected);
                }
                else border.Add(curve2d.Clone());
            }
            // Fewer than three curves cannot enclose an area.
            if (border.Count < 3) return null;
            // Closes small gaps: each curve's start is set to the previous curve's end when both
            // denote the same point on the face, including across a periodic seam. The index
            // wraps, so the first curve follows the last.
            for (int i = 0; i < border.Count; ++i)
            {
                RalveLin.Curve2D.ICurve2D previous = border[(i + border.Count - 1) % border.Count];
                RalveLin.Curve2D.ICurve2D current = border[i];
                try { RalveLin.GeoObject.SurfaceHelper.AdjustPeriodicStartPoint(capFace.Surface, previous.EndPoint, current); } catch { }
                if (SamePointOnFace(capFace, previous.EndPoint, current.StartPoint, precision))
                {
                    try { current.StartPoint = previous.EndPoint; } catch { }
                }
            }
            // Three ways of forming the border are tried, from the oriented list to the unoriented
            // one, and the first that succeeds is used.
            RalveLin.Shapes.Border shapeBorder = RalveLin.Shapes.Border.FromOrientedList(border.ToArray());
            if (shapeBorder == null) shapeBorder = RalveLin.Shapes.Border.FromOrientedList(border.ToArray(), true);
            if (shapeBorder == null) shapeBorder = RalveLin.Shapes.Border.FromUnorientedList(border.ToArray(), true);
            if (shapeBorder == null) return null;
            RalveLin.GeoObject.Face result = RalveLin.GeoObject.Face.MakeFace(capFace.Surface.Clone(), new RalveLin.Shapes.SimpleShape(shapeBorder));
            if (result == null) return null;
            // An inconsistent face is reversed once, and if it is still inconsistent the rebuild
            // fails.
            if (!result.CheckConsistency())
            {
                result.ReverseOrientation();
                if (!result.CheckConsistency()) return null;
            }
            try { result.CopyAttributes(capFace); } catch { }
            return result;
        }
        /// <summary>
        /// Rebuilds a support face without the fillet. Its lengthway edge, which it shared with the
        /// fillet, is replaced by a curve from corner0 to corner1, and the side edges that met the
        /// lengthway edge are moved to the nearer corner. For a linear-extrusion support with a
        /// known extrusionU, the face is built on the extension surface and the new curves are
        /// straight lines in its parameter space. Otherwise, curves are projected from a straight
        /// segment or from the intersection with the neighbouring face. The result is a new face
        /// with the support's attributes.
        /// </summary>
        private static RalveLin.GeoObject.Face RebuildSupportWithoutLinearFillet(RalveLin.GeoObject.Face supportFace, Edge filletLengthEdge, GeoPoint corner0, GeoPoint corner1, double extrusionU, double precision)
        {
            if (supportFace == null || filletLengthEdge == null) return null;
            Edge[] outlineEdges = supportFace.OutlineEdges;
            if (outlineEdges == null || outlineEdges.Length < 3) return null;
            RalveLin.GeoObject.ISurface surface = supportFace.Surface.Clone();
            RalveLin.GeoObject.SurfaceOfLinearExtrusion supportExtrusion = null;
            if (supportFace.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion originalSupportExtrusion)
            {
                // A new extension surface replaces the cloned one only when
                // GetLinearExtrusionExtensionSurface returned a different object. All 2D curves
                // below are evaluated on surface.
                supportExtrusion = GetLinearExtrusionExtensionSurface(originalSupportExtrusion, precision, extrusionU);
                if (supportExtrusion != originalSupportExtrusion)
                    surface = supportExtrusion.Clone();
            }
            System.Collections.Generic.List<RalveLin.Curve2D.ICurve2D> border = new System.Collections.Generic.List<RalveLin.Curve2D.ICurve2D>();
            for (int i = 0; i < outlineEdges.Length; ++i)
            {
                Edge edge = outlineEdges[i];
                RalveLin.Curve2D.ICurve2D curve2d = edge.Curve2D(supportFace);
                if (curve2d == null) return null;
                if (edge == filletLengthEdge)
                {
                    RalveLin.Curve2D.ICurve2D intersection = null;
                    // The new curve runs from corner0 to corner1. If the old edge ran the same
                    // way, its orientation on the face is kept; otherwise it is flipped, so the
                    // outline keeps its winding.
                    bool forward = edge.Curve3D.DirectionAt(0.5) * (corner1 - corner0) > 0.0
                        ? edge.Forward(supportFace)
                        : !edge.Forward(supportFace);
                    if (!double.IsNaN(extrusionU) && supportExtrusion != null)
                    {
                        // On the extrusion, the replaced edge is the ruling line at u =
                        // extrusionU, a vertical line in parameter space.
                        intersection = LinearExtrusionFixedUPCurve(supportExtrusion, extrusionU, corner0, corner1, forward);
                    }
                    if (intersection == null)
                    {
                        // Otherwise the straight segment between the corners is projected onto the
                        // support, with start and end swapped when the face runs along it
                        // backwards.
                        intersection = ProjectCurveForCap(
                            supportFace,
                            RalveLin.GeoObject.Line.TwoPoints(corner0, corner1),
                            forward ? corner0 : corner1,
                            forward ? corner1 : corner0,
                            precision);
                    }
                    if (intersection == null) return null;
                    if (TraceLinearFilletRemove)
                    {
                        try
                        {
                            GeoPoint oldStart = surface.PointAt(intersection.StartPoint);
                            GeoPoint oldEnd = surface.PointAt(intersection.EndPoint);
                            TraceRemoveFillet("support " + supportFace.Surface.GetType().Name + " replace length edge " +
                                              oldStart.x.ToString("G9") + "," + oldStart.y.ToString("G9") + "," + oldStart.z.ToString("G9") + " -> " +
                                              oldEnd.x.ToString("G9") + "," + oldEnd.y.ToString("G9") + "," + oldEnd.z.ToString("G9"));
                        }
                        catch { }
                    }
                    border.Add(intersection);
                    continue;
                }

    GeoPoint start = surface.PointAt(curve2d.StartPoint);
                GeoPoint end = surface.PointAt(curve2d.EndPoint);
                bool startIsEnd = IsFilletEndPoint(start, filletLengthEdge, precision);
                bool endIsEnd = IsFilletEndPoint(end, filletLengthEdge, precision);
                if (startIsEnd || endIsEnd)
                {
                    if (startIsEnd && endIsEnd) return null;
                    // A moved end goes to whichever corner is nearer; an end 0.1 from corner0 and
                    // 5 from corner1 goes to corner0.
                    GeoPoint intersectionStart = startIsEnd ? ((start | corner0) <= (start | corner1) ? corner0 : corner1) : start;
                    GeoPoint intersectionEnd = endIsEnd ? ((end | corner0) <= (end | corner1) ? corner0 : corner1) : end;
                    RalveLin.Curve2D.ICurve2D intersection = null;
                    if (!double.IsNaN(extrusionU) && supportFace.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion)
                    {
                        GeoPoint2D intersectionUv0 = curve2d.StartPoint;
                        GeoPoint2D intersectionUv1 = curve2d.EndPoint;
                        // On the extrusion only u changes: the end keeps its v and moves to u =
                        // extrusionU. A side edge ending at (0.7, 2.0) therefore ends at
                        // (extrusionU, 2.0), and the replacement is a 2D line.
                        if (startIsEnd) intersectionUv0 = new GeoPoint2D(extrusionU, curve2d.StartPoint.y);
                        if (endIsEnd) intersectionUv1 = new GeoPoint2D(extrusionU, curve2d.EndPoint.y);
                        intersection = new RalveLin.Curve2D.Line2D(intersectionUv0, intersectionUv1);
                    }
                    if (intersection == null)
                    {
                        RalveLin.GeoObject.Face sideFace = edge.OtherFace(supportFace);
                        // The support is intersected with the side face across this edge, and a
                        // straight fallback is allowed.
                        RalveLin.GeoObject.ICurve intersectionCurve = MakeIntersectionCurve(supportFace, sideFace, intersectionStart, intersectionEnd, precision, true);
                        intersection = ProjectCurveForCap(supportFace, intersectionCurve, intersectionStart, intersectionEnd, precision);
                    }
                    if (intersection == null) return null;
                    if (TraceLinearFilletRemove)
                    {
                        try
                        {
                            GeoPoint oldStart = surface.PointAt(intersection.StartPoint);
                            GeoPoint oldEnd = surface.PointAt(intersection.EndPoint);
                            TraceRemoveFillet("support " + supportFace.Surface.GetType().Name + " replace side edge " +
                                              oldStart.x.ToString("G9") + "," + oldStart.y.ToString("G9") + "," + oldStart.z.ToString("G9") + " -> " +
                                              oldEnd.x.ToString("G9") + "," + oldEnd.y.ToString("G9") + "," + oldEnd.z.ToString("G9"));
                        }
                        catch { }
                    }
                    border.Add(intersection);
                }
                else
                {
                    if (TraceLinearFilletRemove)
                    {
                        try
                        {
                            GeoPoint oldStart = surface.PointAt(curve2d.StartPoint);
                            GeoPoint oldEnd = surface.PointAt(curve2d.EndPoint);
                            TraceRemoveFillet("support " + supportFace.Surface.GetType().Name + " keep edge " +
                                              oldStart.x.ToString("G9") + "," + oldStart.y.ToString("G9") + "," + oldStart.z.ToString("G9") + " -> " +
                                              oldEnd.x.ToString("G9") + "," + oldEnd.y.ToString("G9") + "," + oldEnd.z.ToString("G9"));
                        }
                        catch { }
                    }
                    border.Add(curve2d.Clone());
                }
            }
            if (border.Count < 3) return null;
            for (int i = 0; i < border.Count; ++i)
            {
                RalveLin.Curve2D.ICurve2D previous = border[(i + border.Count - 1) % border.Count];
                RalveLin.Curve2D.ICurve2D current = border[i];
                try { RalveLin.GeoObject.SurfaceHelper.AdjustPeriodicStartPoint(surface, previous.EndPoint, current); } catch { }
                // Gaps are closed as in the cap rebuild, but here by comparing 3D points on the
                // surface actually used for the new face.
                if ((surface.PointAt(previous.EndPoint) | surface.PointAt(current.StartPoint)) <= precision)
                {
                    try { current.StartPoint = previous.EndPoint; } catch { }
                }
            }
            RalveLin.Shapes.Border shapeBorder = RalveLin.Shapes.Border.FromOrientedList(border.ToArray());
            if (shapeBorder == null) shapeBorder = RalveLin.Shapes.Border.FromOrientedList(border.ToArray(), true);
            if (shapeBorder == null) shapeBorder = RalveLin.Shapes.Border.FromUnorientedList(border.ToArray(), true);
            if (shapeBorder == null) return null;
            RalveLin.GeoObject.Face result = RalveLin.GeoObject.Face.MakeFace(surface, new RalveLin.Shapes.SimpleShape(shapeBorder));
            if (result == null) return null;
            if (!result.CheckConsistency())
            {
                result.ReverseOrientation();
                if (!result.CheckConsistency()) return null;
            }
            try { result.CopyAttributes(supportFace); } catch { }
            return result;
        }
        /// <summary>
        /// Recognises the case handled by the single linear-extrusion path. There must be exactly
        /// one fillet, it must be a linear-extrusion fillet, and its outline must consist of two
        /// lengthway edges and two end edges, each shared with another face. The two support faces
        /// must differ, and so must the two cap faces. The arrays are parallel: supportFaces[i]
        /// lies across lengthwayEdges[i], and capFaces[i] across endEdges[i]. On false the other
        /// outputs stay null, but filletFace and extrusion may already be set.
        /// </summary>
        private bool TryGetSingleLinearExtrusionFillet(out RalveLin.GeoObject.Face filletFace, out RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion, out Edge[] lengthwayEdges, out RalveLin.GeoObject.Face[] supportFaces, out Edge[] endEdges, out RalveLin.GeoObject.Face[] capFaces)
        {
            filletFace = null;
            extrusion = null;
            lengthwayEdges = null;
            supportFaces = null;
            endEdges = null;
            capFaces = null;
            if (fillets == null || fillets.Count != 1) return false;
            filletFace = fillets.First();
            if (!IsLinearExtrusionFillet(filletFace, out extrusion)) return false;

            System.Collections.Generic.List<Edge> foundLengthwayEdges = new System.Collections.Generic.List<Edge>();
            System.Collections.Generic.List<RalveLin.GeoObject.Face> foundSupportFaces = new System.Collections.Generic.List<RalveLin.GeoObject.Face>();
            System.Collections.Generic.List<Edge> foundEndEdges = new System.Collections.Generic.List<Edge>();
            System.Collections.Generic.List<RalveLin.GeoObject.Face> foundCapFaces = new System.Collections.Generic.List<RalveLin.GeoObject.Face>();
            foreach (Edge edge in filletFace.OutlineEdges)
            {
                RalveLin.GeoObject.Face other = edge.OtherFace(filletFace);
                // An outline edge without a neighbour leaves the shell open there, and that case
                // is not handled.
                if (other == null) return false;
                if (IsLinearExtrusionLengthwayEdge(edge, extrusion))
                {
                    foundLengthwayEdges.Add(edge);
                    foundSupportFaces.Add(other);
                }
                else
                {
                    foundEndEdges.Add(edge);
                    foundCapFaces.Add(other);
                }
            }
            if (foundLengthwayEdges.Count != 2 || foundEndEdges.Count != 2) return false;
            if (foundSupportFaces[0] == foundSupportFaces[1]) return false;
            if (foundCapFaces[0] == foundCapFaces[1]) return false;
            lengthwayEdges = foundLengthwayEdges.ToArray();
            supportFaces = foundSupportFaces.ToArray();
            endEdges = foundEndEdges.ToArray();
            capFaces = foundCapFaces.ToArray();
            return true;
        }
        /// <summary>
        /// Tracing is on only when IXVITO_TRACE_REMOVE_FILLET is "1". The variable is read on
        /// every access, so it can be switched while the program runs.
        /// </summary>
        private static bool TraceLinearFilletRemove
        {
            get
            {
                try
                {
                    // Reading the environment can throw, for example a SecurityException, and that
                    // is treated as tracing being off.
                    return string.Equals(System.Environment.GetEnvironmentVariable("IXVITO_TRACE_REMOVE_FILLET"), "1", System.StringComparison.OrdinalIgnoreCase);
                }
                catch { return false; }
            }
        }

        /// <summary>
        /// Writes one prefixed line to standard error when tracing is on. Callers build the message
        /// before calling, so the formatting runs even with tracing off; the longer dumps are
        /// guarded by TraceLinearFilletRemove.
        /// </summary>
        private static void TraceRemoveFillet(string message)
        {
            if (TraceLinearFilletRemove)
                System.Console.Error.WriteLine("[RemoveFillet linear] " + message);
        }

        /// <summary>
        /// Accepts a straight line between the corners as the curve where an extrusion support
        /// meets a plane support. The span must run along the extrusion direction, and its start,
        /// middle and end must lie on the plane within max(10 * precision, 10000 * Precision.eps).
        /// Any other pair of surface kinds, or a zero span, gives false.
        /// </summary>
        private static bool CanUseLinearExtrusionPlaneLine(RalveLin.GeoObject.Face support0, RalveLin.GeoObject.Face support1, GeoPoint corner0, GeoPoint corner1, double precision)
        {
            RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion = null;
            RalveLin.GeoObject.PlaneSurface plane = null;
            if (support0?.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion linear0 &&
                support1?.Surface is RalveLin.GeoObject.PlaneSurface plane1)
            {
                extrusion = linear0;
                plane = plane1;
            }
            else if (support1?.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion linear1 &&
                     support0?.Surface is RalveLin.GeoObject.PlaneSurface plane0)
            {
                extrusion = linear1;
                plane = plane0;
            }
            if (extrusion == null || plane == null) return false;
            GeoVector spanDirection = corner1 - corner0;
            if (spanDirection.IsNullVector()) return false;
            if (!Precision.SameDirection(spanDirection, extrusion.Direction, false)) return false;
            GeoPoint middle = corner0 + 0.5 * spanDirection;
            double tolerance = System.Math.Max(precision * 10.0, Precision.eps * 10000.0);
            return System.Math.Abs(plane.Plane.Distance(corner0)) <= tolerance &&
                   System.Math.Abs(plane.Plane.Distance(middle)) <= tolerance &&
                   System.Math.Abs(plane.Plane.Distance(corner1)) <= tolerance;
        }
        /// <summary>
        /// Builds the 2D line at constant u on a linear extrusion, running between the v values of
        /// two 3D points. Each v is the parameter that Geometry.LinePar gives for the point on the
        /// ruling line through the profile point at (u, 0) along the extrusion direction. The line
        /// is reversed when the face runs along it backwards, and a NaN u or an exception gives
        /// null.
        /// </summary>
        private static RalveLin.Curve2D.ICurve2D LinearExtrusionFixedUPCurve(RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion, double u, GeoPoint startPoint, GeoPoint endPoint, bool forward)
        {
            if (extrusion == null || double.IsNaN(u)) return null;
            try
            {
                GeoPoint vMaxPoint = extrusion.PointAt(new GeoPoint2D(u, 0.0));
                double startV = Geometry.LinePar(vMaxPoint, extrusion.Direction, startPoint);
                double endV = Geometry.LinePar(vMaxPoint, extrusion.Direction, endPoint);
                RalveLin.Curve2D.ICurve2D result = new RalveLin.Curve2D.Line2D(new GeoPoint2D(u, startV), new GeoPoint2D(u, endV));
                if (!forward) result.Reverse();
                return result;
            }
            catch { return null; }
        }
        /// <summary>
        /// Builds the 3D curve on a linear extrusion at constant v between two u values. Nine
        /// points at evenly spaced u are sampled and a cubic B-spline is passed through them; the
        /// first and last samples are replaced by the exact end points so the curve meets its
        /// vertices. Equal u values give the straight segment between the points, and failure gives
        /// null.
        /// </summary>
        private static RalveLin.GeoObject.ICurve LinearExtrusionFixedVCurve(RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion, double v, double startU, double endU, GeoPoint startPoint, GeoPoint endPoint)
        {
            if (extrusion == null || double.IsNaN(startU) || double.IsNaN(endU)) return null;
            try
            {
                if (System.Math.Abs(startU - endU) < Precision.eps)
                    return RalveLin.GeoObject.Line.TwoPoints(startPoint, endPoint);
                const int sampleCount = 9;
                GeoPoint[] samples = new GeoPoint[sampleCount];
                for (int i = 0; i < sampleCount; ++i)
                {
                    double t = (double)i / (double)(sampleCount - 1);
                    double u = startU + t * (endU - startU);
                    samples[i] = extrusion.PointAt(new GeoPoint2D(u, v));
                }
                samples[0] = startPoint;
                samples[sampleCount - 1] = endPoint;
                RalveLin.GeoObject.BSpline result = RalveLin.GeoObject.BSpline.Construct();
                if (result.ThroughPoints(samples, 3, false, null))
                    return result;
            }
            catch { }
            return null;
        }
        /// <summary>
        /// Replaces two support edges, one on each support face, by a single new edge along the
        /// faces' intersection from corner0 to corner1, shared by both faces. The intersection
        /// comes from MakeIntersectionCurve with the line fallback, or else from
        /// CanUseLinearExtrusionPlaneLine. With a known extrusionU, an extrusion support gets an
        /// exact constant-u parameter line. The old edges are disconnected and the faces' areas
        /// recalculated. When no intersection is found, it returns false before anything is
        /// changed.
        /// </summary>
        private static bool ReplaceSupportEdgesWithIntersection(RalveLin.GeoObject.Face support0, Edge oldEdge0, RalveLin.GeoObject.Face support1, Edge oldEdge1, GeoPoint corner0, GeoPoint corner1, double precision, double extrusionU = double.NaN)
        {
            RalveLin.GeoObject.ICurve intersection = MakeIntersectionCurve(support0, support1, corner0, corner1, precision, true);
            if (intersection == null && CanUseLinearExtrusionPlaneLine(support0, support1, corner0, corner1, precision))
                intersection = RalveLin.GeoObject.Line.TwoPoints(corner0, corner1);
            if (intersection == null)
            {
                GeoPoint middle = corner0 + 0.5 * (corner1 - corner0);
                TraceRemoveFillet("support intersection null distances f0=" + SurfaceDistance(support0, corner0).ToString("G17") + "," +
                                  SurfaceDistance(support0, middle).ToString("G17") + "," + SurfaceDistance(support0, corner1).ToString("G17") +
                                  " f1=" + SurfaceDistance(support1, corner0).ToString("G17") + "," + SurfaceDistance(support1, middle).ToString("G17") + "," +
                                  SurfaceDistance(support1, corner1).ToString("G17"));
                return false;
            }
            Vertex newVertex0 = new Vertex(corner0);
            Vertex newVertex1 = new Vertex(corner1);
            Edge newEdge = new Edge(intersection, newVertex0, newVertex1);
            // Each face keeps the winding of its outline: if the old edge ran the same way as the
            // new curve, its Forward flag is reused, otherwise it is inverted.
            bool forward0 = oldEdge0.Curve3D.DirectionAt(0.5) * intersection.DirectionAt(0.5) > 0.0 ? oldEdge0.Forward(support0) : !oldEdge0.Forward(support0);
            bool forward1 = oldEdge1.Curve3D.DirectionAt(0.5) * intersection.DirectionAt(0.5) > 0.0 ? oldEdge1.Forward(support1) : !oldEdge1.Forward(support1);
            RalveLin.Curve2D.ICurve2D curve2dSupport0 = null;
            RalveLin.Curve2D.ICurve2D curve2dSupport1 = null;
            if (!double.IsNaN(extrusionU) && support0.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion0)
                curve2dSupport0 = LinearExtrusionFixedUPCurve(extrusion0, extrusionU, corner0, corner1, forward0);
            if (!double.IsNaN(extrusionU) && support1.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion1)
                curve2dSupport1 = LinearExtrusionFixedUPCurve(extrusion1, extrusionU, corner0, corner1, forward1);
            // Without an exact parameter line, the overload without a 2D curve is used.
            if (curve2dSupport0 != null) newEdge.SetPrimary(support0, curve2dSupport0, forward0);
            else newEdge.SetPrimary(support0, forward0);
            if (curve2dSupport1 != null) newEdge.SetSecondary(support1, curve2dSupport1, forward1);
            else newEdge.SetSecondary(support1, forward1);

            support0.SubstitudeEdge(oldEdge0, newEdge);
            support1.SubstitudeEdge(oldEdge1, newEdge);
            oldEdge0.DisconnectFromFace(support0);
            oldEdge1.DisconnectFromFace(support1);
            support0.ForceAreaRecalc();
            support1.ForceAreaRecalc();
            return true;
        }
        /// <summary>
        /// Intersects the three planes carrying three planar faces; any non-planar face gives
        /// false.
        /// </summary>
        private static bool TryIntersectThreePlanarFaces(RalveLin.GeoObject.Face face0, RalveLin.GeoObject.Face face1, RalveLin.GeoObject.Face face2, out GeoPoint intersection)
        {
            intersection = GeoPoint.Origin;
            if (!(face0?.Surface is RalveLin.GeoObject.PlaneSurface plane0) ||
                !(face1?.Surface is RalveLin.GeoObject.PlaneSurface plane1) ||
                !(face2?.Surface is RalveLin.GeoObject.PlaneSurface plane2))
            {
                return false;
            }
            return Plane.Intersect3Planes(
                plane0.Plane.Location, plane0.Plane.Normal,
                plane1.Plane.Location, plane1.Plane.Normal,
                plane2.Plane.Location, plane2.Plane.Normal,
                out intersection);
        }
        /// <summary>
        /// Finds where the common line of two support faces meets a cap face. For a planar cap this
        /// is the common point of three planes. For a cylindrical cap between planar supports, it
        /// is where the supports' line cuts the cylinder; hits must lie on both supports within
        /// Precision.eps, and they are ordered by distance to the seed.
        /// </summary>
        private static bool TryIntersectPlanarFilletEnd(RalveLin.GeoObject.Face support0, RalveLin.GeoObject.Face support1, RalveLin.GeoObject.Face cap, GeoPoint seed, out GeoPoint corner)
        {
            // A planar cap always goes to the three-plane intersection, which itself refuses
            // non-planar supports.
            if (cap.Surface is RalveLin.GeoObject.PlaneSurface)
                return TryIntersectThreePlanarFaces(support0, support1, cap, out corner);

            corner = GeoPoint.Origin;
            if (!(support0.Surface is RalveLin.GeoObject.PlaneSurface plane0) ||
                !(support1.Surface is RalveLin.GeoObject.PlaneSurface plane1) ||
                !(cap.Surface is RalveLin.GeoObject.CylindricalSurface cylinder) ||
                !plane0.Plane.Intersect(plane1.Plane, out GeoPoint linePoint, out GeoVector direction))
            {
                return false;
            }

            GeoPoint[] candidates = cylinder.GetLineIntersection(linePoint, direction)
                .Select(uv => cylinder.PointAt(uv))
                .Where(point => PointOnSurface(support0, point, Precision.eps) && PointOnSurface(support1, point, Precision.eps))
                .OrderBy(point => point | seed)
                .ToArray();
            if (candidates.Length == 0) return false;
            // Two hits equally far from the seed, within Precision.eps, leave no way to choose
            // between them, so the corner is refused.
            if (candidates.Length > 1 && System.Math.Abs((candidates[0] | seed) - (candidates[1] | seed)) <= Precision.eps)
                return false;
            corner = candidates[0];
            return true;
        }
        /// <summary>
        /// Removes a chain of cylindrical fillets between planar faces whose corners may be
        /// toroidal fillets. Each cylinder becomes a segment with two planar supports and two end
        /// edges, and every end gets a new vertex: the three-plane corner at a toroidal joint,
        /// otherwise where the support line meets the cap. Old vertices are mapped to new ones, and
        /// straight connecting edges are added where a cap must be split. Faces and edges that
        /// shrink to a point are dropped, support edges become support-plane intersections, caps
        /// lose or split their end edges, neighbouring edges are re-traced, and the shell is
        /// rebuilt and checked. handled tells Result whether to stop here.
        /// </summary>
        private RalveLin.GeoObject.Shell TryRemovePlanarCylindricalChainWithToroidalCorners(out bool handled)
        {
            handled = false;
            if (fillets == null || fillets.Count == 0) return null;

            // A local helper that traces the reason for failure and returns null; it is used once
            // the path has claimed the case.
            RalveLin.GeoObject.Shell Reject(string reason)
            {
                TraceRemoveFillet("planar cylindrical chain fail: " + reason);
                return null;
            }

            RalveLin.GeoObject.Face[] cylindricalFilletFaces = fillets
                .Where(face => face?.Surface is RalveLin.GeoObject.CylindricalSurface)
                .ToArray();
            RalveLin.GeoObject.Face[] toroidalFilletFaces = fillets
                .Where(face => face?.Surface is RalveLin.GeoObject.ToroidalSurface)
                .ToArray();
            // Every fillet must be a cylinder or a torus, and at least one must be a cylinder.
            // Anything else leaves the case to other paths, with handled still false.
            if (cylindricalFilletFaces.Length == 0 ||
                cylindricalFilletFaces.Length + toroidalFilletFaces.Length != fillets.Count)
            {
                return null;
            }

            var segments = new System.Collections.Generic.Dictionary<RalveLin.GeoObject.Face, PlanarCylindricalFilletSegment>();
            foreach (RalveLin.GeoObject.Face cylindricalFace in cylindricalFilletFaces)
            {
                var supportEdges = new System.Collections.Generic.List<Edge>();
                var supportFaces = new System.Collections.Generic.List<RalveLin.GeoObject.Face>();
                var endEdges = new System.Collections.Generic.List<Edge>();
                // AllEdges includes hole edges, so every boundary of the cylinder is classified.
                foreach (Edge edge in cylindricalFace.AllEdges)
                {
                    if (edge == null || edge.Curve3D == null) return null;
                    RalveLin.GeoObject.Face other = edge.OtherFace(cylindricalFace);
                    if (other == null || other == cylindricalFace) return null;
                    // A support edge is a tangential edge to a non-fillet plane. All remaining
                    // edges, including those to other fillets, count as end edges.
                    if (!fillets.Contains(other) && other.Surface is RalveLin.GeoObject.PlaneSurface && edge.IsTangentialEdge())
                    {
                        supportEdges.Add(edge);
                        supportFaces.Add(other);
                    }
                    else
                    {
                        endEdges.Add(edge);
                    }
                }
                // A segment needs exactly two distinct support planes and two end edges; a
                // cylinder with a third tangential plane neighbour is refused.
                if (supportEdges.Count != 2 || supportFaces.Count != 2 || supportFaces[0] == supportFaces[1] || endEdges.Count != 2)
                    return null;
                // An end may meet only a toroidal fillet, a non-fillet plane or a non-fillet
                // cylinder. An end meeting another cylindrical fillet, or a face of any other
                // kind, is refused.
                if (endEdges.Any(edge =>
                {
                    RalveLin.GeoObject.Face other = edge.OtherFace(cylindricalFace);
                    return other == null ||
                           (fillets.Contains(other) && !(other.Surface is RalveLin.GeoObject.ToroidalSurface)) ||
                           (!fillets.Contains(other) &&
                            !(other.Surface is RalveLin.GeoObject.PlaneSurface ||
                              other.Surface is RalveLin.GeoObject.CylindricalSurface));
                })) return null;

                segments[cylindricalFace] = new PlanarCylindricalFilletSegment
                {
                    FilletFace = cylindricalFace,
                    SupportEdges = supportEdges.ToArray(),
                    SupportFaces = supportFaces.ToArray(),
                    EndEdges = endEdges.ToArray(),
                };
            }

            // An end meeting a non-fillet cylinder makes this path claim the case from here on,
            // even if it later fails. It also enables the stricter checks at the end.
            bool hasNonPlanarSupport = segments.Values.Any(segment =>
                segment.EndEdges.Any(edge =>
                    !fillets.Contains(edge.OtherFace(segment.FilletFace)) &&
                    edge.OtherFace(segment.FilletFace).Surface is RalveLin.GeoObject.CylindricalSurface));
            if (hasNonPlanarSupport) handled = true;

            var endVertices = new System.Collections.Generic.Dictionary<Edge, Vertex>();
            var verticesToReplace = new System.Collections.Generic.Dictionary<Vertex, Vertex>();
            var changedEdges = new System.Collections.Generic.HashSet<Edge>();
            var changedFaces = new System.Collections.Generic.HashSet<RalveLin.GeoObject.Face>();
            // The working tolerance scales with the model: at least 10000 * Precision.eps, or 1e-8
            // times the extent size. A model 1000 units across gets at least 1e-5, and if the
            // extent cannot be computed the floor remains.
            double precision = Precision.eps * 10000.0;
            try
            {
                precision = System.Math.Max(precision, shell.GetExtent(0.0).Size * 1.0e-8);
            }
            catch { }
            // Records old-to-new vertex pairs. The first assignment of a vertex wins, and a later
            // one succeeds only if it names a point within precision of the first. Two corners
            // that claim the same vertex at different places therefore make the path fail.
            bool AssignVertex(Vertex oldVertex, Vertex newVertex)
            {
                if (oldVertex == null || newVertex == null) return false;
                if (verticesToReplace.TryGetValue(oldVertex, out Vertex otherVertex))
                    return (otherVertex.Position | newVertex.Position) <= precision;
                verticesToReplace[oldVertex] = newVertex;
                return true;
            }

            foreach (RalveLin.GeoObject.Face toroidalFace in toroidalFilletFaces)
            {
                var joinedCylinders = new System.Collections.Generic.HashSet<RalveLin.GeoObject.Face>();
                // Edges without a 3D curve may border only the torus itself or nothing. Every
                // other torus edge goes to a cylinder segment or to a non-fillet plane.
                foreach (Edge edge in toroidalFace.AllEdges)
                {
                    if (edge == null) return null;
                    RalveLin.GeoObject.Face other = edge.OtherFace(toroidalFace);
                    if (edge.Curve3D == null)
                    {
                        if (other != null && other != toroidalFace) return null;
                        continue;
                    }
                    if (other != null && other != toroidalFace && segments.ContainsKey(other))
                        joinedCylinders.Add(other);
                    else if (other != null && !fillets.Contains(other))
                    {
                        // Non-fillet faces that meet the torus must be planes. Their edges to the
                        // torus are removed or split later, together with the cylinder ends.
                        if (!(other.Surface is RalveLin.GeoObject.PlaneSurface))
                            return null;
                        changedEdges.Add(edge);
                        changedFaces.Add(other);
                    }
                    else if (other == null || other == toroidalFace) return null;
                }
                // A toroidal corner joins two or three cylinder segments.
                if (joinedCylinders.Count < 2 || joinedCylinders.Count > 3) return null;

                var capFaces = new System.Collections.Generic.HashSet<RalveLin.GeoObject.Face>();
                foreach (RalveLin.GeoObject.Face joinedCylinder in joinedCylinders)
                    capFaces.UnionWith(segments[joinedCylinder].SupportFaces);
                // The supports of the joined segments must form exactly three planes, and their
                // common point is the sharp corner that replaces the torus. For example, three
                // fillets at a box corner share the box's three faces.
                if (capFaces.Count != 3) return null;
                RalveLin.GeoObject.Face[] cornerCapFaces = capFaces.ToArray();
                if (!TryIntersectThreePlanarFaces(cornerCapFaces[0], cornerCapFaces[1], cornerCapFaces[2], out GeoPoint cornerPosition))
                    return null;

                Vertex cornerVertex = new Vertex(cornerPosition);
                // All vertices of the torus, and both vertices of each joined cylinder end,
                // collapse to this one corner vertex.
                foreach (Vertex vertex in toroidalFace.Vertices)
                {
                    if (!AssignVertex(vertex, cornerVertex)) return null;
                }
                foreach (RalveLin.GeoObject.Face joinedCylinder in joinedCylinders)
                {
                    PlanarCylindricalFilletSegment segment = segments[joinedCylinder];
                    Edge endEdge = segment.EndEdges.FirstOrDefault(edge => edge.OtherFace(joinedCylinder) == toroidalFace);
                    if (endEdge == null) return null;
                    endVertices[endEdge] = cornerVertex;
                    if (!AssignVertex(endEdge.Vertex1, cornerVertex) ||
                        !AssignVertex(endEdge.Vertex2, cornerVertex))
                    {
                        return null;
                    }
                }
            }

            // Ends not met by a torus get their own vertex where the two support planes' line
            // meets the cap, and that cap must not be a fillet.
            foreach (PlanarCylindricalFilletSegment segment in segments.Values)
            {
                foreach (Edge edge in segment.EndEdges)
                {
                    if (endVertices.ContainsKey(edge)) continue;
                    RalveLin.GeoObject.Face capFace = edge.OtherFace(segment.FilletFace);
                    if (capFace == null || fillets.Contains(capFace) ||
                        !TryIntersectPlanarFilletEnd(segment.SupportFaces[0], segment.SupportFaces[1], capFace, edge.Curve3D.PointAt(0.5), out GeoPoint endPosition))
                    {
                        return null;
                    }
                    Vertex endVertex = new Vertex(endPosition);
                    endVertices[edge] = endVertex;
                    changedEdges.Add(edge);
                    changedFaces.Add(capFace);
                    if (!AssignVertex(edge.Vertex1, endVertex) || !AssignVertex(edge.Vertex2, endVertex))
                        return null;
                }
            }

            // By now every end edge must have a replacement vertex; a segment with any end left
            // without one is refused.
            bool HasCornerCollapsedSegment(PlanarCylindricalFilletSegment segment)
            {
                return segment.EndEdges.Any(edge => !endVertices.ContainsKey(edge));
            }
            if (segments.Values.Any(HasCornerCollapsedSegment))
                return null;

            // From here on the path owns the case: any failure returns null, and Result does not
            // go on to the generic path.
            handled = true;
            TraceRemoveFillet("planar cylindrical chain enter cylinders=" + cylindricalFilletFaces.Length.ToString() +
                              " tori=" + toroidalFilletFaces.Length.ToString());

            var replacementsByCylinderEnd = new System.Collections.Generic.Dictionary<Edge, System.Collections.Generic.List<Edge>>();
            var replacementsByCylinderEndCurve = new System.Collections.Generic.Dictionary<Edge, System.Collections.Generic.List<Edge>>();
            var cornersToDrop = new System.Collections.Generic.HashSet<Vertex>();
            foreach (PlanarCylindricalFilletSegment segment in segments.Values)
            {
                foreach (Edge endEdge in segment.EndEdges)
                {
                    RalveLin.GeoObject.Face capFace = endEdge.OtherFace(segment.FilletFace);
                    if (capFace == null || fillets.Contains(capFace)) continue;
                    Vertex segmentEndVertex = endVertices[endEdge];
                    if (capFace.Surface is RalveLin.GeoObject.CylindricalSurface)
                    {
                        // A cylindrical cap gets no connecting edges. Instead, every non-fillet
                        // face around the old end vertices must already contain the new end point,
                        // within Precision.eps.
                        foreach (RalveLin.GeoObject.Face outerFace in endEdge.Vertex1.InvolvedFaces.Union(endEdge.Vertex2.InvolvedFaces))
                        {
                            if (fillets.Contains(outerFace)) continue;
                            if (!PointOnSurface(outerFace, segmentEndVertex.Position, Precision.eps)) return null;
                        }
                        continue;
                    }
                    if (!(capFace.Surface is RalveLin.GeoObject.PlaneSurface capPlane)) return null;
                    // At a planar cap, an old end vertex that does not coincide with the new end
                    // point may need a straight connecting edge from it to the new point, lying on
                    // both the support and the cap.
                    foreach (Vertex junction in new[] { endEdge.Vertex1, endEdge.Vertex2 })
                    {
                        if ((junction.Position | segmentEndVertex.Position) <= precision) continue;
                        // The connecting edge is needed only when the junction touches a further
                        // face that is not a fillet, not the cap, not a support, and not a plane
                        // coinciding with the cap. Without such a face, the junction simply moves
                        // to the new point.
                        bool hasConnectingEdge = junction.InvolvedFaces.Any(face =>
                            face != null && !fillets.Contains(face) && face != capFace && !segment.SupportFaces.Contains(face) &&
                            !(face.Surface is RalveLin.GeoObject.PlaneSurface otherPlane &&
                              Precision.SameDirection(otherPlane.Normal, capPlane.Normal, false) &&
                              System.Math.Abs(otherPlane.Plane.Distance(capPlane.Location)) <= precision));
                        if (!hasConnectingEdge) continue;
                        int supportIndex = System.Array.FindIndex(segment.SupportEdges, edge => edge.Vertex1 == junction || edge.Vertex2 == junction);
                        if (supportIndex < 0) return null;
                        Edge supportEdge = segment.SupportEdges[supportIndex];
                        RalveLin.GeoObject.Face supportFace = segment.SupportFaces[supportIndex];
                        // An existing edge at the junction between this support and the cap means
                        // they already meet there, and this path does not handle that.
                        if (junction.AllEdges.Any(edge => edge.OtherFace(supportFace) == capFace && (edge.PrimaryFace == supportFace || edge.SecondaryFace == supportFace)))
                            return null;
                        if (!LineIsOnBothSurfaces(supportFace, capFace, junction.Position, segmentEndVertex.Position, precision))
                            return null;
                        Edge connectingEdge = new Edge(RalveLin.GeoObject.Line.TwoPoints(junction.Position, segmentEndVertex.Position), junction, segmentEndVertex);
                        bool supportForward = supportEdge.StartVertex(supportFace) == junction;
                        bool capForward = endEdge.StartVertex(capFace) == junction;
                        // An edge shared by two faces must run in opposite directions on them;
                        // equal flags mean the faces would not close consistently.
                        if (supportForward == capForward) return null;
                        connectingEdge.SetPrimary(supportFace, supportForward);
                        connectingEdge.SetSecondary(capFace, capForward);
                        connectingEdge.PrimaryCurve2D = supportFace.GetProjectedCurve(connectingEdge.Curve3D, supportForward);
                        connectingEdge.SecondaryCurve2D = capFace.GetProjectedCurve(connectingEdge.Curve3D, capForward);
                        // The connecting edge is recorded twice: under the support edge it will
                        // extend, and under the cap end edge it will replace.
                        if (!replacementsByCylinderEnd.TryGetValue(supportEdge, out var supportEdges))
                            replacementsByCylinderEnd[supportEdge] = supportEdges = new System.Collections.Generic.List<Edge>();
                        supportEdges.Add(connectingEdge);
                        if (!replacementsByCylinderEndCurve.TryGetValue(endEdge, out var startEndEdges))
                            replacementsByCylinderEndCurve[endEdge] = startEndEdges = new System.Collections.Generic.List<Edge>();
                        startEndEdges.Add(connectingEdge);
                        // A junction that gets a connecting edge stays where it is, so it is taken
                        // out of the replacement map below.
                        cornersToDrop.Add(junction);
                    }
                }
            }
            foreach (Vertex droppedCorner in cornersToDrop)
                verticesToReplace.Remove(droppedCorner);

            // A face whose vertices all end up within precision of one point collapses to that
            // point and is removed. The first loop checks faces across the changed end edges, and
            // the second checks every other face with a replaced vertex.
            var cornerCollapsedFaces = new System.Collections.Generic.HashSet<RalveLin.GeoObject.Face>();
            foreach (Edge endEdge in changedEdges)
            {
                RalveLin.GeoObject.Face segmentFace = null;
                if (endEdge.PrimaryFace != null && fillets.Contains(endEdge.PrimaryFace)) segmentFace = endEdge.PrimaryFace;
                else if (endEdge.SecondaryFace != null && fillets.Contains(endEdge.SecondaryFace)) segmentFace = endEdge.SecondaryFace;
                RalveLin.GeoObject.Face otherFace = segmentFace == null ? null : endEdge.OtherFace(segmentFace);
                if (otherFace == null || fillets.Contains(otherFace)) continue;
                bool foundCorner = false;
                GeoPoint commonPosition = GeoPoint.Origin;
                bool allEndpointsKnown = true;
                foreach (Vertex vertex in otherFace.Vertices)
                {
                    // Vertices without a replacement keep their own position, so a face can
                    // collapse only if its unchanged vertices already sit at the new point.
                    Vertex currentVertex = verticesToReplace.TryGetValue(vertex, out Vertex replacementVertex)
                        ? replacementVertex : vertex;
                    if (currentVertex == null)
                    {
                        allEndpointsKnown = false;
                        break;
                    }
                    if (!foundCorner)
                    {
                        commonPosition = currentVertex.Position;
                        foundCorner = true;
                    }
                    else if ((commonPosition | currentVertex.Position) > precision)
                    {
                        allEndpointsKnown = false;
                        break;
                    }
                }
                if (foundCorner && allEndpointsKnown)
                    cornerCollapsedFaces.Add(otherFace);
            }
            foreach (RalveLin.GeoObject.Face face in shell.Faces)
            {
                if (face == null || fillets.Contains(face) || cornerCollapsedFaces.Contains(face))
                    continue;
                bool replaced = false;
                bool foundCorner = false;
                bool allEndpointsKnown = true;
                GeoPoint commonPosition = GeoPoint.Origin;
                foreach (Vertex vertex in face.Vertices)
                {
                    bool vertexReplaced = verticesToReplace.TryGetValue(vertex, out Vertex replacementVertex);
                    Vertex currentVertex = vertexReplaced ? replacementVertex : vertex;
                    replaced |= vertexReplaced;
                    if (currentVertex == null)
                    {
                        allEndpointsKnown = false;
                        break;
                    }
                    if (!foundCorner)
                    {
                        commonPosition = currentVertex.Position;
                        foundCorner = true;
                    }
                    else if ((commonPosition | currentVertex.Position) > precision)
                    {
                        allEndpointsKnown = false;
                        break;
                    }
                }
                // replaced is required so that a face this path did not touch is never removed,
                // however small it is.
                if (replaced && foundCorner && allEndpointsKnown)
                    cornerCollapsedFaces.Add(face);
            }

            // Edges whose ends, after replacement, fall within precision of each other collapse to
            // a point and are removed from the faces that remain.
            var cornerCollapsedEdges = new System.Collections.Generic.HashSet<Edge>();
            foreach (Edge edge in shell.Edges)
            {
                if (edge?.Vertex1 == null || edge.Vertex2 == null) continue;
                bool replacedStart = verticesToReplace.TryGetValue(edge.Vertex1, out Vertex startReplacement);
                bool replacedEnd = verticesToReplace.TryGetValue(edge.Vertex2, out Vertex endReplacement);
                if (!replacedStart && !replacedEnd) continue;
                Vertex startVertex = replacedStart ? startReplacement : edge.Vertex1;
                Vertex endVertex = replacedEnd ? endReplacement : edge.Vertex2;
                if (startVertex != null && endVertex != null && (startVertex.Position | endVertex.Position) <= precision)
                    cornerCollapsedEdges.Add(edge);
            }
            foreach (PlanarCylindricalFilletSegment segment in segments.Values)
            {
                Vertex replacementStart = endVertices[segment.EndEdges[0]];
                Vertex replacementEnd = endVertices[segment.EndEdges[1]];
                // The two ends of a segment must not coincide, otherwise the supports would meet
                // in a point and not along a line.
                if ((replacementStart.Position | replacementEnd.Position) <= precision)
                    return Reject("collapsed segment endpoints");
                RalveLin.GeoObject.ICurve replacementCurve = MakeIntersectionCurve(
                    segment.SupportFaces[0], segment.SupportFaces[1], replacementStart.Position, replacementEnd.Position, precision, true);
                if (replacementCurve == null)
                    return Reject("support intersection curve missing");
                Edge replacement = new Edge(replacementCurve, replacementStart, replacementEnd);
                // Each support keeps its winding: the old edge's Forward flag is reused when it
                // ran the same way as the new curve, and flipped otherwise.
                bool supportForward0 = segment.SupportEdges[0].Curve3D.DirectionAt(0.5) * replacementCurve.DirectionAt(0.5) > 0.0
                    ? segment.SupportEdges[0].Forward(segment.SupportFaces[0])
                    : !segment.SupportEdges[0].Forward(segment.SupportFaces[0]);
                bool supportForward1 = segment.SupportEdges[1].Curve3D.DirectionAt(0.5) * replacementCurve.DirectionAt(0.5) > 0.0
                    ? segment.SupportEdges[1].Forward(segment.SupportFaces[1])
                    : !segment.SupportEdges[1].Forward(segment.SupportFaces[1]);
                replacement.SetPrimary(segment.SupportFaces[0], supportForward0);
                replacement.SetSecondary(segment.SupportFaces[1], supportForward1);
                replacement.PrimaryCurve2D = segment.SupportFaces[0].GetProjectedCurve(replacementCurve, replacement.Forward(segment.SupportFaces[0]));
                replacement.SecondaryCurve2D = segment.SupportFaces[1].GetProjectedCurve(replacementCurve, replacement.Forward(segment.SupportFaces[1]));
                for (int i = 0; i < 2; ++i)
                {
                    RalveLin.GeoObject.Face supportFace = segment.SupportFaces[i];
                    Edge oldSupportEdge = segment.SupportEdges[i];
                    // If connecting edges were built at this support edge, it is replaced by a
                    // chain: the connecting edges that end where the replacement starts, then the
                    // replacement, then the connecting edges that start where it ends.
                    if (replacementsByCylinderEnd.TryGetValue(oldSupportEdge, out var connectingEdges))
                    {
                        var replacementCurves = new System.Collections.Generic.List<Edge>();
                        replacementCurves.AddRange(connectingEdges.Where(edge => edge.EndVertex(supportFace) == replacement.StartVertex(supportFace)));
                        replacementCurves.Add(replacement);
                        replacementCurves.AddRange(connectingEdges.Where(edge => edge.StartVertex(supportFace) == replacement.EndVertex(supportFace)));
                        // Every connecting edge must fit before or after the replacement. One
                        // connecting edge plus the replacement gives two curves, and any edge left
                        // over means the chain cannot be ordered.
                        if (replacementCurves.Count != connectingEdges.Count + 1)
                            return Reject("support extension order mismatch");
                        supportFace.ReplaceEdge(oldSupportEdge, replacementCurves.ToArray(), true);
                    }
                    else
                    {
                        supportFace.SubstitudeEdge(oldSupportEdge, replacement);
                    }
                }
                segment.SupportEdges[0].DisconnectFromFace(segment.SupportFaces[0]);
                segment.SupportEdges[1].DisconnectFromFace(segment.SupportFaces[1]);
                changedFaces.Add(segment.SupportFaces[0]);
                changedFaces.Add(segment.SupportFaces[1]);
            }

            // Each external face at a changed end edge either gets the connecting edges in its
            // place or loses the edge. Collapsed faces are skipped, since they are dropped anyway.
            foreach (Edge externalEndEdge in changedEdges)
            {
                RalveLin.GeoObject.Face externalFace = null;
                if (externalEndEdge.PrimaryFace != null && !fillets.Contains(externalEndEdge.PrimaryFace))
                    externalFace = externalEndEdge.PrimaryFace;
                else if (externalEndEdge.SecondaryFace != null && !fillets.Contains(externalEndEdge.SecondaryFace))
                    externalFace = externalEndEdge.SecondaryFace;
                if (externalFace == null) return Reject("external cap face missing");
                if (cornerCollapsedFaces.Contains(externalFace)) continue;
                if (replacementsByCylinderEndCurve.TryGetValue(externalEndEdge, out var startEndEdges))
                {
                    // The connecting edge that starts where the old end edge started on this face
                    // comes first, which keeps the face's boundary order.
                    Edge[] orientedStartEndEdges = startEndEdges.OrderBy(edge =>
                        edge.StartVertex(externalFace) == externalEndEdge.StartVertex(externalFace) ? 0 : 1).ToArray();
                    externalFace.ReplaceEdge(externalEndEdge, orientedStartEndEdges, true);
                    externalEndEdge.DisconnectFromFace(externalFace);
                }
                else
                {
                    externalFace.RemoveEdge(externalEndEdge, true);
                }
                changedFaces.Add(externalFace);
            }
            TraceRemoveFillet("planar cylindrical chain collapsed faces=" + cornerCollapsedFaces.Count.ToString() +
                              " edges=" + cornerCollapsedEdges.Count.ToString());

            foreach (Edge edge in cornerCollapsedEdges)
            {
                RalveLin.GeoObject.Face[] edgeFaces = new[] { edge.PrimaryFace, edge.SecondaryFace };
                foreach (RalveLin.GeoObject.Face face in edgeFaces)
                {
                    if (face == null || fillets.Contains(face) || cornerCollapsedFaces.Contains(face)) continue;
                    face.RemoveEdge(edge, true);
                    changedFaces.Add(face);
                }
            }
            // Remaining edges with a moved vertex are re-traced as the intersection of their two
            // faces between the new ends; fillet faces and collapsed faces are skipped. Once an
            // edge has its new vertices they are no longer keys in the map, so an edge met again
            // from its other face is left alone.
            foreach (RalveLin.GeoObject.Face face in shell.Faces)
            {
                if (fillets.Contains(face) || cornerCollapsedFaces.Contains(face)) continue;
                foreach (Edge edge in face.Edges)
                {
                    bool startChanged = verticesToReplace.TryGetValue(edge.Vertex1, out Vertex newStartVertex);
                    bool endChanged = verticesToReplace.TryGetValue(edge.Vertex2, out Vertex newEndVertex);
                    if (!startChanged && !endChanged) continue;
                    if (!startChanged) newStartVertex = edge.Vertex1;
                    if (!endChanged) newEndVertex = edge.Vertex2;
                    // A re-traced edge must keep a length, have two faces and touch no fillet;
                    // otherwise the path fails with a detailed trace.
                    if ((newStartVertex.Position | newEndVertex.Position) <= precision ||
                        edge.PrimaryFace == null || edge.SecondaryFace == null ||
                        fillets.Contains(edge.PrimaryFace) || fillets.Contains(edge.SecondaryFace))
                    {
                        return Reject("invalid adjacent edge while replacing endpoint curve=" +
                                      (edge.Curve3D?.GetType().Name ?? "null") + " length=" +
                                      (edge.Curve3D?.Length.ToString("G17") ?? "null") + " replacementLength=" +
                                      (newStartVertex.Position | newEndVertex.Position).ToString("G17") +
                                      " primary=" + (edge.PrimaryFace?.Surface?.GetType().Name ?? "null") +
                                      " secondary=" + (edge.SecondaryFace?.Surface?.GetType().Name ?? "null") +
                                      " primaryIsFillet=" + (edge.PrimaryFace != null && fillets.Contains(edge.PrimaryFace)) +
                                      " secondaryIsFillet=" + (edge.SecondaryFace != null && fillets.Contains(edge.SecondaryFace)));
                    }
                    RalveLin.GeoObject.ICurve adjacentCurve = MakeIntersectionCurve(
                        edge.PrimaryFace, edge.SecondaryFace, newStartVertex.Position, newEndVertex.Position, precision, true);
                    if (adjacentCurve == null)
                        return Reject("adjacent face intersection curve missing");
                    edge.Curve3D = adjacentCurve;
                    edge.PrimaryCurve2D = edge.PrimaryFace.GetProjectedCurve(adjacentCurve, edge.Forward(edge.PrimaryFace));
                    edge.SecondaryCurve2D = edge.SecondaryFace.GetProjectedCurve(adjacentCurve, edge.Forward(edge.SecondaryFace));
                    edge.Vertex1 = newStartVertex;
                    edge.Vertex2 = newEndVertex;
                    changedFaces.Add(edge.PrimaryFace);
                    changedFaces.Add(edge.SecondaryFace);
                }
            }
            // Areas are recomputed only for faces this path touched.
            foreach (RalveLin.GeoObject.Face face in changedFaces) face.ForceAreaRecalc();

            // The fillets and the collapsed faces leave the shell; everything else is kept.
            var remainingFaces = new System.Collections.Generic.HashSet<RalveLin.GeoObject.Face>(shell.Faces);
            remainingFaces.ExceptWith(fillets);
            remainingFaces.ExceptWith(cornerCollapsedFaces);
            shell.SetFaces(remainingFaces.ToArray());
            try
            {
                // Vertices are recalculated before and after the attempt to connect open edges,
                // and the outward orientation is asserted last. Any exception here fails the path.
                shell.RecalcVertices();
                shell.TryConnectOpenEdges();
                shell.RecalcVertices();
                shell.AssertOutwardOrientation();
            }
            catch { return Reject("topology finalization exception"); }
            if (!shell.CheckConsistency()) return Reject("result consistency failed");
            // When a support end meets a non-fillet cylinder, the shell must pass strict
            // validation at Precision.eps. In addition, each edge of a changed face must start and
            // end at its vertices and stay on its face at 17 evenly spaced parameters from 0 to 1.
            if (hasNonPlanarSupport)
            {
                if (!RalveLin.GeoObject.BRepDiagnostics.ValidateShellStrict(shell, Precision.eps, out _))
                    return Reject("cylindrical end boundary validation failed");
                foreach (RalveLin.GeoObject.Face supportFace in changedFaces.Except(cornerCollapsedFaces))
                {
                    foreach (Edge edge in supportFace.AllEdges)
                    {
                        if (edge.Curve3D == null ||
                            (edge.Curve3D.StartPoint | edge.Vertex1.Position) > Precision.eps ||
                            (edge.Curve3D.EndPoint | edge.Vertex2.Position) > Precision.eps)
                        {
                            return Reject("cylindrical end vertex mismatch");
                        }
                        for (int step = 0; step <= 16; ++step)
                        {
                            if (!PointOnSurface(supportFace, edge.Curve3D.PointAt(step / 16.0), Precision.eps))
                                return Reject("cylindrical end left supporting surface");
                        }
                    }
                }
            }
            TraceRemoveFillet("planar cylindrical chain success faces=" + shell.Faces.Length.ToString() +
                              " open=" + shell.OpenEdges.Length.ToString());
            return shell;
        }
        /// <summary>
        /// Removes one linear-extrusion fillet by rebuilding its two caps and two supports as new
        /// faces, then sewing them with clones of all other faces into a new shell. handled becomes
        /// true as soon as the fillet is recognised, so Result returns this path's answer even when
        /// it is null. The new shell is returned only if it is consistent and has no open edges.
        /// When both volumes can be computed, its volume must also stay within a tenth of the
        /// working shell's volume, with a floor of 0.1.
        /// </summary>
        private RalveLin.GeoObject.Shell TryRemoveSingleLinearExtrusionFillet(out bool handled)
        {
            handled = false;
            if (!TryGetSingleLinearExtrusionFillet(out RalveLin.GeoObject.Face filletFace, out RalveLin.GeoObject.SurfaceOfLinearExtrusion extrusion,
                                                   out Edge[] lengthwayEdges, out RalveLin.GeoObject.Face[] supportFaces,
                                                   out Edge[] endEdges, out RalveLin.GeoObject.Face[] capFaces))
            {
                TraceRemoveFillet("skip: not single linear extrusion fillet");
                return null;
            }
            handled = true;
            // The tolerance scales with the length of the extrusion direction. A direction of
            // length 50 gives max(10000 * Precision.eps, 5e-6), while lengths below 1 use 1e-7 as
            // the scaled part.
            double precision = System.Math.Max(Precision.eps * 10000.0, System.Math.Max(extrusion.Direction.Length, 1.0) * 1e-7);
            TraceRemoveFillet("enter precision=" + precision.ToString("G17") +
                              " supports=" + supportFaces[0].Surface.GetType().Name + "," + supportFaces[1].Surface.GetType().Name +
                              " caps=" + capFaces[0].Surface.GetType().Name + "," + capFaces[1].Surface.GetType().Name);
            GeoPoint[] corners = new GeoPoint[2];
            double[] extrusionUs = new double[] { double.NaN, double.NaN };
            RalveLin.GeoObject.Face[] replacementCaps = new RalveLin.GeoObject.Face[2];
            // Each fillet end is handled on its own, first its corner and then its rebuilt cap. A
            // failure at either end ends the path with null.
            for (int i = 0; i < 2; ++i)
            {
                GeoPoint endMidPoint = endEdges[i].Curve3D != null ? endEdges[i].Curve3D.PointAt(0.5) : endEdges[i].Vertex1.Position + 0.5 * (endEdges[i].Vertex2.Position - endEdges[i].Vertex1.Position);
                // Corner strategies are tried in order. First comes the extrusion-meets-plane case
                // with a planar cap, then the cap's own boundary, then a three-surface
                // intersection seeded at the middle of the end edge and checked against both
                // supports at ten times precision. Only the first strategy yields an extrusion u;
                // the others leave it NaN.
                if (TryLinearExtrusionPlaneCapCorner(supportFaces[0], lengthwayEdges[0], supportFaces[1], lengthwayEdges[1], capFaces[i], endEdges[i], precision, out extrusionUs[i], out corners[i]))
                {
                    TraceRemoveFillet("corner " + i.ToString() + " from linear extrusion/plane u=" + extrusionUs[i].ToString("G17"));
                }
                else if (!TryCapBoundaryCorner(capFaces[i], supportFaces[0], supportFaces[1], endEdges[i], precision, out corners[i]))
                {
                    if (!TryThreeSurfacePoint(supportFaces[0], supportFaces[1], capFaces[i], endMidPoint, out corners[i]) ||
                        !PointOnSurface(supportFaces[0], corners[i], precision * 10.0) ||
                        !PointOnSurface(supportFaces[1], corners[i], precision * 10.0))
                    {
                        TraceRemoveFillet("fail: cap boundary/three surface point " + i.ToString());
                        return null;
                    }
                    TraceRemoveFillet("corner " + i.ToString() + " from three surfaces");
                }
                else
                {
                    TraceRemoveFillet("corner " + i.ToString() + " from cap boundary");
                }
                TraceRemoveFillet("corner " + i.ToString() + "=" + corners[i].x.ToString("G17") + "," + corners[i].y.ToString("G17") + "," + corners[i].z.ToString("G17"));
                replacementCaps[i] = RebuildCapWithoutLinearFillet(capFaces[i], filletFace, endEdges[i], corners[i], precision, extrusionUs[i]);
                if (replacementCaps[i] == null)
                {
                    TraceRemoveFillet("fail: rebuild cap " + i.ToString());
                    return null;
                }
            }
            // The support extension uses the mean of both corners' u values, and only when both
            // corners came from the extrusion-plane strategy; 0.52 and 0.54 give 0.53.
            double supportExtrusionU = !double.IsNaN(extrusionUs[0]) && !double.IsNaN(extrusionUs[1])
                ? 0.5 * (extrusionUs[0] + extrusionUs[1])
                : double.NaN;
            RalveLin.GeoObject.Face[] supportExtendedFaces = new RalveLin.GeoObject.Face[2];
            for (int i = 0; i < 2; ++i)
            {
                // Planar supports get NaN, so their rebuild projects straight lines instead of
                // using extrusion parameter lines.
                double supportU = supportFaces[i].Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion
                    ? supportExtrusionU
                    : double.NaN;
                supportExtendedFaces[i] = RebuildSupportWithoutLinearFillet(supportFaces[i], lengthwayEdges[i], corners[0], corners[1], supportU, precision);
                if (supportExtendedFaces[i] == null)
                {
                    TraceRemoveFillet("fail: rebuild support " + i.ToString());
                    return null;
                }
            }
            System.Collections.Generic.List<RalveLin.GeoObject.Face> finalFaces = new System.Collections.Generic.List<RalveLin.GeoObject.Face>();
            // The fillet, both caps and both supports are replaced by reference comparison. Every
            // other face is cloned, so sewing builds the new shell from independent faces.
            foreach (RalveLin.GeoObject.Face face in shell.Faces)
            {
                if (face == filletFace || face == capFaces[0] || face == capFaces[1] || face == supportFaces[0] || face == supportFaces[1]) continue;
                RalveLin.GeoObject.Face clone = face.Clone() as RalveLin.GeoObject.Face;
                if (clone == null) { TraceRemoveFillet("fail: clone unchanged face"); return null; }
                finalFaces.Add(clone);
            }
            finalFaces.Add(supportExtendedFaces[0]);
            finalFaces.Add(supportExtendedFaces[1]);
            finalFaces.Add(replacementCaps[0]);
            finalFaces.Add(replacementCaps[1]);
            // Sewing is repeated, first with the alternative flag and then at ten times the
            // tolerance, while it yields a number of shells other than one or leaves open edges.
            RalveLin.GeoObject.Shell[] sewn = RalveLin.GeoObject.Make3D.SewFaces(finalFaces.ToArray(), precision, false);
            if (sewn.Length != 1 || (sewn.Length == 1 && sewn[0].OpenEdges.Length != 0))
                sewn = RalveLin.GeoObject.Make3D.SewFaces(finalFaces.ToArray(), precision, true);
            if (sewn.Length != 1 || (sewn.Length == 1 && sewn[0].OpenEdges.Length != 0))
                sewn = RalveLin.GeoObject.Make3D.SewFaces(finalFaces.ToArray(), precision * 10.0, true);
            if (sewn.Length != 1) { TraceRemoveFillet("fail: sew count=" + sewn.Length.ToString()); return null; }
            RalveLin.GeoObject.Shell result = sewn[0];
            // Errors during topology cleanup are ignored here; the consistency, open-edge and
            // volume checks below decide.
            try
            {
                result.RecalcVertices();
                result.TryConnectOpenEdges();
                result.RecalcVertices();
                result.AssertOutwardOrientation();
            }
            catch { }
            bool consistent = result.CheckConsistency();
            int openEdgeCount = result.OpenEdges.Length;
            double inputVolume = double.NaN;
            double resultVolume = double.NaN;
            try { inputVolume = shell.Volume(Precision.eps); } catch { }
            try { resultVolume = result.Volume(Precision.eps); } catch { }
            if (TraceLinearFilletRemove)
            {
                foreach (RalveLin.GeoObject.Face face in result.Faces)
                {
                    try { TraceRemoveFillet("result face[" + System.Array.IndexOf(result.Faces, face).ToString() + "] " + face.Surface.GetType().Name + " area=" + System.Math.Abs(face.Area.Area).ToString("G17") + " extent=" + face.GetExtent(0.0).ToString()); }
                    catch { }
                }
            }
            TraceRemoveFillet("result consistent=" + consistent.ToString() + " openEdges=" + openEdgeCount.ToString() + " inputVolume=" + inputVolume.ToString("G17") + " resultVolume=" + resultVolume.ToString("G17"));
            if (TraceLinearFilletRemove && openEdgeCount > 0)
            {
                Edge[] openEdges = result.OpenEdges;
                for (int i = 0; i < openEdges.Length && i < 12; ++i)
                {
                    try
                    {
                        TraceRemoveFillet("open[" + i.ToString() + "] " + openEdges[i].Curve3D.StartPoint.x.ToString("G17") + "," + openEdges[i].Curve3D.StartPoint.y.ToString("G17") + "," + openEdges[i].Curve3D.StartPoint.z.ToString("G17") +
                                          " -> " + openEdges[i].Curve3D.EndPoint.x.ToString("G17") + "," + openEdges[i].Curve3D.EndPoint.y.ToString("G17") + "," + openEdges[i].Curve3D.EndPoint.z.ToString("G17") +
                                          " len=" + openEdges[i].Curve3D.Length.ToString("G17"));
                    }
                    catch { }
                }
            }
            if (consistent && openEdgeCount == 0)
            {
                if (!double.IsNaN(inputVolume) && !double.IsNaN(resultVolume))
                {
                    // The allowed change is a tenth of the input volume, but never less than 0.1.
                    // An input of 1000 and a result of 1120 differ by 120, which exceeds 100, so
                    // the result is rejected. If either volume is NaN, the check is skipped.
                    double baseline = System.Math.Max(System.Math.Abs(inputVolume), 1.0);
                    double delta = System.Math.Abs(resultVolume - inputVolume);
                    if (delta > baseline * 0.1)
                    {
                        TraceRemoveFillet("reject: implausible volume delta=" + delta.ToString("G17"));
                        return null;
                    }
                }
                return result;
            }
            return null;
        }

        /// <summary>
        /// Returns the working shell without the fillets, or null. The removers run in a fixed
        /// order, and the first one that succeeds, or that claims the case through its handled
        /// flag, gives the answer. The generic path runs only when no earlier one applies.
        /// </summary>
        public RalveLin.GeoObject.Shell Result()
        {
            // The three TryEdit calls get the working shell and the fillet set, and each result is
            // returned only when its call reports success.
            if (AnnularShoulderFillet.TryEdit(shell, fillets, 0.0, out RalveLin.GeoObject.Shell annularShoulderResult))
                return annularShoulderResult;

            if (CylinderBranchFillet.TryEdit(shell, fillets, 0.0, out RalveLin.GeoObject.Shell cylinderBranchResult))
                return cylinderBranchResult;

            if (BoundedElbowFootFillet.TryEdit(shell, fillets, null, out RalveLin.GeoObject.Shell boundedElboResult))
                return boundedElboResult;

            // A claimed case is final: a null result here is returned rather than passed on to
            // later paths.
            RalveLin.GeoObject.Shell linearExtrusionResult = TryRemoveSingleLinearExtrusionFillet(out bool handledLinearExtrusionFillet);
            if (handledLinearExtrusionFillet)
                return linearExtrusionResult;

            RalveLin.GeoObject.Shell planarCylindricalResult =
                TryRemovePlanarCylindricalChainWithToroidalCorners(out bool handledPlanarCylindricalChain);
            if (handledPlanarCylindricalChain)
                return planarCylindricalResult;

            // Generic path. It classifies the edges of every fillet into lengthway edges
            // (fillEdge, with their support faces collected in faces), end edges shared with
            // another fillet (edgesBetweenFillets) and end edges shared with an ordinary face
            // (edgesBetween). An edge of a fillet split in pieces along one neighbour (the cap of a rim fillet is sewn
            // in quarter arcs) is joined first, so that each support has one lengthway edge.
            foreach (RalveLin.GeoObject.Face fillet in fillets) fillet.CombineConnectedSameSurfaceEdges();
            System.Collections.Generic.HashSet<RalveLin.GeoObject.Face> faces = new System.Collections.Generic.HashSet<RalveLin.GeoObject.Face>();
            System.Collections.Generic.HashSet<Edge> edgesBetweenFillets = new System.Collections.Generic.HashSet<Edge>();
            System.Collections.Generic.HashSet<Edge> edgesBetween = new System.Collections.Generic.HashSet<Edge>();
            System.Collections.Generic.HashSet<Edge> fillEdge = new System.Collections.Generic.HashSet<Edge>();
            foreach (RalveLin.GeoObject.Face fillet in fillets)
            {
                // For supported fillet kinds every neighbour is classified; an edge without a
                // neighbour is skipped.
                if (IsSupportedFilletFace(fillet))
                {
                    foreach (Edge e in fillet.Edges)
                    {
                        RalveLin.GeoObject.Face other = e.OtherFace(fillet);
                        if (other == null)
                            continue;
                        // An edge without a 3D curve that borders the fillet itself is neither
                        // lengthway nor an end edge.
                        if (e.Curve3D == null && other == fillet)
                            continue;
                        if (IsFilletLengthwayEdge(fillet, e))
                        {
                            faces.Add(other);
                            fillEdge.Add(e);
                        }
                        else
                        {
                            if (fillets.Contains(other)) edgesBetweenFillets.Add(e);
                            else edgesBetween.Add(e);
                        }
                    }
                }
                else if (CoonsFilletRecognition.IsCorner(fillet))
                {
                    foreach (Edge e in fillet.Edges)
                    {
                        RalveLin.GeoObject.Face other = e.OtherFace(fillet);
                        if (other == null)
                            continue;
                        if (e.Curve3D == null && other == fillet)
                            continue;
                        if (fillets.Contains(other)) edgesBetweenFillets.Add(e);
                    }
                }
            }


            // replacementVertices maps each end edge to the single new vertex that takes its
            // place, and verticesToReplace maps each old vertex to that new vertex.
            System.Collections.Generic.Dictionary<Edge, Vertex> replacementVertices = new System.Collections.Generic.Dictionary<Edge, Vertex>();
            System.Collections.Generic.Dictionary<Vertex, Vertex> verticesToReplace = new System.Collections.Generic.Dictionary<Vertex, Vertex>();

            foreach (Edge e in edgesBetweenFillets.Concat(edgesBetween))
            {
                // The faces around both ends of the end edge, minus the fillets, are the
                // candidates that meet at the new corner.
                System.Collections.Generic.HashSet<RalveLin.GeoObject.Face> fcs = e.Vertex1.InvolvedFaces;
                fcs.UnionWith(e.Vertex2.InvolvedFaces);
                fcs.ExceptWith(fillets); // remove all filletfaces
                System.Collections.Generic.HashSet<Edge> replaceFacets = new System.Collections.Generic.HashSet<Edge>();
                replaceFacets.Add(e);
                // Fewer than three faces cannot fix a point. If the edge borders a corner patch,
                // the patch's other edges to fillets and the faces around them are added, so all
                // edges of the patch share one corner vertex.
                if (fcs.Count < 3)
                {
                    RalveLin.GeoObject.Face filletCorner = null;
                    if (e.PrimaryFace != null && CoonsFilletRecognition.IsCorner(e.PrimaryFace) && fillets.Contains(e.PrimaryFace))
                        filletCorner = e.PrimaryFace;
                    else if (e.SecondaryFace != null && CoonsFilletRecognition.IsCorner(e.SecondaryFace) && fillets.Contains(e.SecondaryFace))
                        filletCorner = e.SecondaryFace;
                    if (filletCorner != null)
                    {
                        foreach (Edge ce in filletCorner.AllEdges)
                        {
                            if (ce == e) continue;
                            if (!fillets.Contains(ce.OtherFace(filletCorner))) continue;
                            replaceFacets.Add(ce);
                            fcs.UnionWith(ce.Vertex1.InvolvedFaces);
                            fcs.UnionWith(ce.Vertex2.InvolvedFaces);
                        }
                        fcs.ExceptWith(fillets);
                    }
                }
                // Only the first three faces of the set enter the intersection; with more than
                // three, the set's enumeration order decides which ones. The end edge's midpoint
                // seeds the search and receives the result through ref.
                if (fcs.Count >= 3)
                {
                    RalveLin.GeoObject.Face[] fcsarr = fcs.ToArray();
                    GeoPoint mp = e.Curve3D.PointAt(0.5);
                    GeoPoint2D c0, c1, c2;
                    bool hit = RalveLin.GeoObject.Surfaces.IntersectThreeSurfaces(fcsarr[0].Surface, fcsarr[0].Domain,
                                                                          fcsarr[1].Surface, fcsarr[1].Domain,
                                                                          fcsarr[2].Surface, fcsarr[2].Domain,
                                                                          ref mp, out c0, out c1, out c2);
                    if (hit)
                    {
                        Vertex cv = new Vertex(mp);
                        foreach (Edge ce in replaceFacets)
                        {
                            replacementVertices[ce] = cv;
                            verticesToReplace[ce.Vertex1] = cv;
                            verticesToReplace[ce.Vertex2] = cv;
                        }
                    }
                    else
                    {
                        // This is the fallback when the three-surface search fails. The seed is
                        // reset because the failed search received mp by reference. The loops look
                        // for an edge that is shared by two of the faces and connected to the end
                        // edge, cut its 3D curve with the third face's surface, and take the hit
                        // nearest the end edge's midpoint. They stop at the first usable hit.
                        mp = e.Curve3D.PointAt(0.5);
                        bool done = false;
                        for (int i0 = 0; i0 < fcs.Count - 1; ++i0)
                        {
                            for (int i1 = i0 + 1; i1 < fcs.Count; ++i1)
                            {
                                // Edges shared by faces i0 and i1 are those present in both
                                // AllEdges lists.
                                System.Collections.Generic.IEnumerable<Edge> inters = new System.Collections.Generic.HashSet<Edge>(fcsarr[i0].AllEdges).Intersect(fcsarr[i1].AllEdges);
                                foreach (Edge ce in inters)
                                {
                                    if (ce.IsConnected(e))
                                    {
                                        for (int ii = 0; ii < fcs.Count; ++ii)
                                        {
                                            if (ii != i0 && ii != i1)
                                            {
                                                fcsarr[ii].Surface.Intersect(ce.Curve3D, fcsarr[ii].Domain, out GeoPoint[] sp, out GeoPoint2D[] spa, out double[] u);
                                                if (sp.Length > 0)
                                                {
                                                    double dmin = double.MaxValue;
                                                    GeoPoint pmin = GeoPoint.Origin;
                                                    for (int k = 0; k < sp.Length; ++k)
                                                    {
                                                        double d = sp[k] | mp;
                                                        if (d < dmin)
                                                        {
                                                            dmin = d;
                                                            pmin = sp[k];
                                                        }
                                                    }
                                                    Vertex cv = new Vertex(pmin);
                                                    foreach (Edge ces in replaceFacets)
                                                    {
                                                        replacementVertices[ces] = cv;
                                                        verticesToReplace[ces.Vertex1] = cv;
                                                        verticesToReplace[ces.Vertex2] = cv;
                                                    }
                                                    done = true;
                                                    break;
                                                }
                                            }
                                        }
                                        if (done) break;
                                    }
                                    if (done) break;
                                }
                                if (done) break;
                            }
                            if (done) break;
                        }
                    }
                }
                // The end edge is removed from the non-fillet faces it borders, whether or not a
                // corner was found for it. The neighbouring edges are re-traced to the new vertex
                // further down.
                if ((e.PrimaryFace != null) && (!fillets.Contains(e.PrimaryFace)))
                    e.PrimaryFace.RemoveEdge(e, true);
                if ((e.SecondaryFace != null) && (!fillets.Contains(e.SecondaryFace)))
                    e.SecondaryFace.RemoveEdge(e, true);
            }

            // Collects faces whose boundaries change, so their areas can be recomputed afterwards.
            System.Collections.Generic.HashSet<RalveLin.GeoObject.Face> changedFaces = new System.Collections.Generic.HashSet<RalveLin.GeoObject.Face>();

            // replace the lengthway edges of the fillets on the supporting faces by the intersection of these faces
            foreach (RalveLin.GeoObject.Face fillet in fillets)
            {
                if (IsSupportedFilletFace(fillet))
                {
                    System.Collections.Generic.HashSet<Edge> filletEdges = new System.Collections.Generic.HashSet<Edge>(fillet.AllEdges);
                    System.Collections.Generic.List<Edge> filletFilletEdges = new System.Collections.Generic.List<Edge>(filletEdges.Intersect(fillEdge));
                    System.Collections.Generic.List<Edge> filletBetweenCornerEdges = new System.Collections.Generic.List<Edge>(filletEdges.Intersect(edgesBetweenFillets.Union(edgesBetween)));
                    // Only fillets with exactly two lengthway edges and two end edges get their
                    // supports joined; other fillets are simply dropped later.
                    if (filletFilletEdges.Count == 2 && filletBetweenCornerEdges.Count == 2)
                    {
                        RalveLin.GeoObject.Face[] supportFaces = new RalveLin.GeoObject.Face[2];
                        for (int ii = 0; ii < 2; ++ii)
                        {
                            if (filletFilletEdges[ii].PrimaryFace == fillet) supportFaces[ii] = filletFilletEdges[ii].SecondaryFace;
                            else supportFaces[ii] = filletFilletEdges[ii].PrimaryFace;
                        }
                        // Both ends of the fillet must have a corner vertex; a missing one fails
                        // the whole removal.
                        if (!replacementVertices.TryGetValue(filletBetweenCornerEdges[0], out Vertex pv0) ||
                            !replacementVertices.TryGetValue(filletBetweenCornerEdges[1], out Vertex pv1))
                            return null;
                        // As in MakeIntersectionCurve, the support domains are widened to the
                        // corners before intersecting, and the branch closest to both corners is
                        // taken.
                        BoundingRect ba0 = supportFaces[0].Domain;
                        ba0.MinMax(supportFaces[0].PositionOf(pv0.Position));
                        ba0.MinMax(supportFaces[0].PositionOf(pv1.Position));
                        BoundingRect ba1 = supportFaces[1].Domain;
                        ba1.MinMax(supportFaces[1].PositionOf(pv0.Position));
                        ba1.MinMax(supportFaces[1].PositionOf(pv1.Position));
                        RalveLin.GeoObject.ICurve[] fcs = supportFaces[0].Surface.Intersect(ba0, supportFaces[1].Surface, ba1);
                        RalveLin.GeoObject.ICurve res = Hlp.GetClosest(fcs, crv => crv.DistanceTo(pv0.Position) + crv.DistanceTo(pv1.Position));
                        if (res != null)
                        {
                            // Reversal and trimming follow TrimCurveBetween: on a reversed curve,
                            // parameter p becomes 1 - p, so Trim gets an increasing pair. The
                            // curve then runs from pv0 to pv1, matching the new edge's vertices.
                            double par0 = res.PositionOf(pv0.Position);
                            double par1 = res.PositionOf(pv1.Position);
                            if (par1 < par0)
                            {
                                res.Reverse();
                                par0 = 1.0 - par0;
                                par1 = 1.0 - par1;
                            }
                            res.Trim(par0, par1);
                            Edge newEdge = new Edge(res, pv0, pv1);
                            bool forward0;
                            // Each support keeps its outline winding: running the same way as the
                            // old lengthway edge keeps its Forward flag, and running the opposite
                            // way flips it.
                            if (filletFilletEdges[0].Curve3D.DirectionAt(0.5) * res.DirectionAt(0.5) > 0.0) forward0 = filletFilletEdges[0].Forward(supportFaces[0]);
                            else forward0 = !filletFilletEdges[0].Forward(supportFaces[0]);
                            bool forward1;
                            if (filletFilletEdges[1].Curve3D.DirectionAt(0.5) * res.DirectionAt(0.5) > 0.0) forward1 = filletFilletEdges[1].Forward(supportFaces[1]);
                            else forward1 = !filletFilletEdges[1].Forward(supportFaces[1]);
                            newEdge.SetPrimary(supportFaces[0], forward0);
                            newEdge.SetSecondary(supportFaces[1], forward1);
                            newEdge.PrimaryCurve2D = supportFaces[0].GetProjectedCurve(res, newEdge.Forward(supportFaces[0]));
                            newEdge.SecondaryCurve2D = supportFaces[1].GetProjectedCurve(res, newEdge.Forward(supportFaces[1]));
                            // The new edge takes the place of both old lengthway edges, one on
                            // each support, so the two supports now share it directly.
                            supportFaces[0].SubstitudeEdge(filletFilletEdges[0], newEdge);
                            supportFaces[1].SubstitudeEdge(filletFilletEdges[1], newEdge);
                            filletFilletEdges[0].DisconnectFromFace(supportFaces[0]);
                            filletFilletEdges[1].DisconnectFromFace(supportFaces[1]);
                            changedFaces.Add(supportFaces[0]);
                            changedFaces.Add(supportFaces[1]);
                        }
                    }
                }
            }
            // Every edge of a remaining face that touches a replaced vertex is re-traced as the
            // intersection of its two faces and moved to the new vertex. Once moved, its vertices
            // are no longer keys, so an edge met again from its other face is left alone.
            foreach (RalveLin.GeoObject.Face f in shell.Faces)
            {
                if (!fillets.Contains(f))
                {
                    foreach (Edge e in f.Edges)
                    {
                        if (verticesToReplace.ContainsKey(e.Vertex1))
                        {
                            if (verticesToReplace.ContainsKey(e.Vertex2))
                            {
                                // both ends of the edge are in the verticesToReplace dictionary
                                Vertex v1 = verticesToReplace[e.Vertex1];
                                Vertex v2 = verticesToReplace[e.Vertex2];
                                // The domains are widened to the new end points before
                                // intersecting. If the surfaces coincide there, the straight
                                // segment stands in; if nothing is found, the edge stays
                                // unchanged.
                                BoundingRect ba0 = e.PrimaryFace.Domain;
                                ba0.MinMax(e.PrimaryFace.PositionOf(v1.Position));
                                ba0.MinMax(e.PrimaryFace.PositionOf(v2.Position));
                                BoundingRect ba1 = e.SecondaryFace.Domain;
                                ba1.MinMax(e.SecondaryFace.PositionOf(v1.Position));
                                ba1.MinMax(e.SecondaryFace.PositionOf(v2.Position));
                                RalveLin.GeoObject.ICurve[] icl = e.PrimaryFace.Surface.Intersect(ba0, e.SecondaryFace.Surface, ba1);
                                RalveLin.GeoObject.ICurve res = Hlp.GetClosest(icl, crv => crv.DistanceTo(v1.Position) + crv.DistanceTo(v2.Position));
                                if (res == null && e.PrimaryFace.Surface.SameGeometry(ba0, e.SecondaryFace.Surface, ba1, Precision.eps, out _))
                                    res = RalveLin.GeoObject.Line.TwoPoints(v1.Position, v2.Position);
                                if (res != null)
                                {
                                    double par0 = res.PositionOf(v1.Position);
                                    double par1 = res.PositionOf(v2.Position);
                                    if (par1 < par0)
                                    {
                                        res.Reverse();
                                        par0 = 1.0 - par0;
                                        par1 = 1.0 - par1;
                                    }
                                    res.Trim(par0, par1);
                                    e.Curve3D = res;
                                    e.PrimaryCurve2D = e.PrimaryFace.GetProjectedCurve(res, e.Forward(e.PrimaryFace));
                                    e.SecondaryCurve2D = e.SecondaryFace.GetProjectedCurve(res, e.Forward(e.SecondaryFace));
                                    e.Vertex1 = v1;
                                    e.Vertex2 = v2;
                                    changedFaces.Add(e.PrimaryFace);
                                    changedFaces.Add(e.SecondaryFace);
                                }
                            }
                            else
                            {
                                // only Vertex1 of the edge is in the verticesToReplace dictionary
                                Vertex v1 = verticesToReplace[e.Vertex1];
                                // Only the moved end widens the domains and chooses the branch;
                                // the other end keeps its old vertex and position.
                                BoundingRect ba0 = e.PrimaryFace.Domain;
                                ba0.MinMax(e.PrimaryFace.PositionOf(v1.Position));
                                BoundingRect ba1 = e.SecondaryFace.Domain;
                                ba1.MinMax(e.SecondaryFace.PositionOf(v1.Position));
                                RalveLin.GeoObject.ICurve[] icl = e.PrimaryFace.Surface.Intersect(ba0, e.SecondaryFace.Surface, ba1);
                                RalveLin.GeoObject.ICurve res = Hlp.GetClosest(icl, crv => crv.DistanceTo(v1.Position));
                                if (res == null && e.PrimaryFace.Surface.SameGeometry(ba0, e.SecondaryFace.Surface, ba1, Precision.eps, out _))
                                    res = RalveLin.GeoObject.Line.TwoPoints(v1.Position, e.Vertex2.Position);
                                if (res != null)
                                {
                                    double par0 = res.PositionOf(v1.Position); ;
                                    double par1 = res.PositionOf(e.Vertex2.Position);
                                    if (par1 < par0)
                                    {
                                        res.Reverse();
                                        par0 = 1.0 - par0;
                                        par1 = 1.0 - par1;
                                    }
                                    res.Trim(par0, par1);
                                    e.Curve3D = res;
                                    e.PrimaryCurve2D = e.PrimaryFace.GetProjectedCurve(res, e.Forward(e.PrimaryFace));
                                    e.SecondaryCurve2D = e.SecondaryFace.GetProjectedCurve(res, e.Forward(e.SecondaryFace));
                                    e.Vertex1 = v1;
                                    changedFaces.Add(e.PrimaryFace);
                                    changedFaces.Add(e.SecondaryFace);
                                }
                            }
                        }
                        else if (verticesToReplace.ContainsKey(e.Vertex2))
                        {
                            // only Vertex2 of the edge is in the verticesToReplace dictionary
                            Vertex v2 = verticesToReplace[e.Vertex2];
                            // This mirrors the case above, with Vertex2 moved and Vertex1 kept.
                            BoundingRect ba0 = e.PrimaryFace.Domain;
                            ba0.MinMax(e.PrimaryFace.PositionOf(v2.Position));
                            BoundingRect ba1 = e.SecondaryFace.Domain;
                            ba1.MinMax(e.SecondaryFace.PositionOf(v2.Position));
                            RalveLin.GeoObject.ICurve[] icl = e.PrimaryFace.Surface.Intersect(ba0, e.SecondaryFace.Surface, ba1);
                            RalveLin.GeoObject.ICurve res = Hlp.GetClosest(icl, crv => crv.DistanceTo(v2.Position));
                            if (res == null && e.PrimaryFace.Surface.SameGeometry(ba0, e.SecondaryFace.Surface, ba1, Precision.eps, out _))
                                res = RalveLin.GeoObject.Line.TwoPoints(e.Vertex1.Position, v2.Position);
                            if (res != null)
                            {
                                double par0 = res.PositionOf(e.Vertex1.Position);
                                double par1 = res.PositionOf(v2.Position);
                                if (par1 < par0)
                                {
                                    res.Reverse();
                                    par0 = 1.0 - par0;
                                    par1 = 1.0 - par1;
                                }
                                res.Trim(par0, par1);
                                e.Curve3D = res;
                                e.PrimaryCurve2D = e.PrimaryFace.GetProjectedCurve(res, e.Forward(e.PrimaryFace));
                                e.SecondaryCurve2D = e.SecondaryFace.GetProjectedCurve(res, e.Forward(e.SecondaryFace));
                                e.Vertex2 = v2;
                                changedFaces.Add(e.PrimaryFace);
                                changedFaces.Add(e.SecondaryFace);
                            }
                        }
                    }
                }
            }

            // recalc the areas of the faces
            foreach (RalveLin.GeoObject.Face f in changedFaces)
            {
                f.ForceAreaRecalc();
            }

            // The fillets leave the shell. All other faces stay, including those whose edges could
            // not be re-traced.
            System.Collections.Generic.HashSet<RalveLin.GeoObject.Face> usedFaces = new System.Collections.Generic.HashSet<RalveLin.GeoObject.Face>(shell.Faces);
            usedFaces.ExceptWith(fillets);
            shell.SetFaces(usedFaces.ToArray());
            try
            {
                // Exceptions during topology cleanup are ignored, and the consistency check below
                // decides.
                shell.RecalcVertices();
                shell.TryConnectOpenEdges();
                shell.RecalcVertices();
                shell.AssertOutwardOrientation();
            }
            catch { }

            // Consistency is always required. When any fillet lies on a Coons boundary surface or
            // a rolling-ball surface, strict validation at 1e-5 must pass as well.
            if (shell.CheckConsistency() &&
                (!fillets.Any(f => f.Surface is CoonsBoundarySurface || f.Surface is RollingBallFilletSurface) ||
                 RalveLin.GeoObject.BRepDiagnostics.ValidateShellStrict(shell, 1e-5, out _)))
                return shell;
            return null;
        }

        /// <summary>
        /// Describes one cylindrical fillet of a chain. SupportEdges[i] is shared with
        /// SupportFaces[i], and EndEdges holds exactly the two ends; all of them are filled in
        /// TryRemovePlanarCylindricalChainWithToroidalCorners.
        /// </summary>
        private sealed class PlanarCylindricalFilletSegment
        {
            internal RalveLin.GeoObject.Face FilletFace;
            internal Edge[] SupportEdges;
            internal RalveLin.GeoObject.Face[] SupportFaces;
            internal Edge[] EndEdges;
        }
    }
}
