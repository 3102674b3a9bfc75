/*
 * Rounds an edge where at least one neighbouring face is planar. It builds a cut wedge along the
 * edge and subtracts it from the source shell. It finds an offset center curve for the fillet and
 * can lengthen it at both ends. It also finds where the fillet's tangent rails meet a planar end
 * face near a corner, then rebuilds that end face with a new corner area joined to the fillet
 * edge. State is shared through context structs passed by ref: the corner-area context carries
 * localPrecision and the two support faces, the cut-wedge context carries the source shell, edge,
 * faces, radius and trace flag, and the end-arc context carries the full fillet, its tangent
 * curves and corner points. Most failures return null or false, with a reason string or a
 * standard-error trace line when traceLocal is set.
 */
using RalveLin.GeoObject;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Looks only at edges of endFace whose other face is supportFace (compared by reference)
        /// and picks the one with an endpoint nearest oldCorner. The result is null unless that
        /// nearest endpoint lies within context.localPrecision. For example, with localPrecision
        /// 1e-6, a best endpoint 2e-6 away gives null even though a candidate was found.
        /// </summary>
        private static Edge FindIxviToPlaneLinearCornerBoundary(RalveLin.GeoObject.Face endFace, RalveLin.GeoObject.Face supportFace, GeoPoint oldCorner, ref IxviToPlaneLinearCornerAreaContext context)
        {
            if (endFace == null || supportFace == null)
                return null;
            Edge best = null;
            double bestDistance = double.MaxValue;
            foreach (Edge edge in endFace.AllEdges)
            {
                // Edges without a 3D curve have no endpoints to measure, so they cannot be chosen.
                if (edge?.Curve3D == null)
                    continue;
                RalveLin.GeoObject.Face other = GetOtherFace(edge, endFace);
                if (!ReferenceEquals(other, supportFace))
                    continue;
                // The | operator on two points gives their distance. Taking the nearer endpoint
                // makes the test independent of the edge's direction.
                double distance = Math.Min(edge.Curve3D.StartPoint | oldCorner, edge.Curve3D.EndPoint | oldCorner);
                if (distance < bestDistance)
                {
                    bestDistance = distance;
                    best = edge;
                }
            }
            // A strict comparison above means that when two edges are equally close, the first one
            // in AllEdges is kept.
            return bestDistance <= context.localPrecision ? best : null;
        }
        /// <summary>
        /// Finds the two boundaries of endFace that meet the primary and secondary support faces at
        /// oldCorner. It asks IxviToTryReplaceFaceCornerAreaForOperation to make a new 2D area with
        /// that corner replaced by the points and exactEndArc, then builds a new face on a clone of
        /// endFace's surface. On failure it returns false, sets reason, and leaves replacementFace
        /// null.
        /// </summary>
        private static bool TrySplitIxviToPlaneLinearEndFaceAtCorner(RalveLin.GeoObject.Face endFace, GeoPoint oldCorner, GeoPoint primaryPoint, GeoPoint secondaryPoint, RalveLin.GeoObject.ICurve exactEndArc, out RalveLin.GeoObject.Face replacementFace, out string reason, ref IxviToPlaneLinearCornerAreaContext context)
        {
            replacementFace = null;
            reason = null;
            Edge primaryBoundary = FindIxviToPlaneLinearCornerBoundary(endFace, context.primaryFace, oldCorner, ref context);
            Edge secondaryBoundary = FindIxviToPlaneLinearCornerBoundary(endFace, context.secondaryFace, oldCorner, ref context);
            if (primaryBoundary == null || secondaryBoundary == null)
            {
                // The reason records which lookup succeeded, for example "primary=True
                // secondary=False", so a trace shows which support face lacked a matching
                // boundary.
                reason = "end-face support boundary missing primary=" + (primaryBoundary != null).ToString() + " secondary=" + (secondaryBoundary != null).ToString();
                return false;
            }
            SimpleShape replacementArea;
            // A clone of the area is passed in. When this call fails, it has already set reason,
            // so the method returns without overwriting it.
            if (!IxviToTryReplaceFaceCornerAreaForOperation(endFace, endFace.Area.Clone(), primaryBoundary, secondaryBoundary, oldCorner, primaryPoint, secondaryPoint, exactEndArc, context.localPrecision, true, out replacementArea, out reason))
                return false;
            replacementFace = RalveLin.GeoObject.Face.MakeFace(endFace.Surface.Clone(), replacementArea);
            if (replacementFace == null)
            {
                reason = "end-face construction failed";
                return false;
            }
            // The new face takes endFace's attributes and outward-orientation flag, so it can
            // stand in for endFace within the shell.
            replacementFace.CopyAttributes(endFace);
            replacementFace.OrientedOutward = endFace.OrientedOutward;
            replacementFace.InvalidateSecondaryData();
            return true;
        }
        /// <summary>
        /// Scores every edge of replacement against target. The score is the worse of the endpoint
        /// mismatch, taken in the better of the two orientations, and the distance between the
        /// curves' points at parameter 0.5. The lowest score wins and is accepted only within 10
        /// times localPrecision. Example: endpoints 2e-7 apart and midpoints 5e-6 apart give a
        /// score of 5e-6, which is accepted when localPrecision is 1e-6 (limit 1e-5).
        /// </summary>
        private static Edge FindIxviToPlaneLinearFilletReplacementEdge(RalveLin.GeoObject.Face replacement, RalveLin.GeoObject.ICurve target, ref IxviToPlaneLinearCornerAreaContext context)
        {
            if (replacement == null || target == null)
                return null;
            Edge best = null;
            double bestScore = double.MaxValue;
            foreach (Edge candidate in replacement.AllEdges)
            {
                RalveLin.GeoObject.ICurve curve = candidate?.Curve3D;
                if (curve == null)
                    continue;
                double direct = Math.Max(curve.StartPoint | target.StartPoint, curve.EndPoint | target.EndPoint);
                double reversed = Math.Max(curve.StartPoint | target.EndPoint, curve.EndPoint | target.StartPoint);
                double endpoints = Math.Min(direct, reversed);
                // Checking the midpoint as well as the endpoints keeps an edge that shares both
                // endpoints but follows a different path from being taken for target.
                double mid = curve.PointAt(0.5) | target.PointAt(0.5);
                double score = Math.Max(endpoints, mid);
                if (!(score >= bestScore))
                {
                    bestScore = score;
                    best = candidate;
                }
            }
            return bestScore <= context.localPrecision * 10.0 ? best : null;
        }
        /// <summary>
        /// Swaps the edge of replacement that matches target for the shared fillet edge. It returns
        /// false when no matching edge exists or shared is null; otherwise it returns the result of
        /// ReplaceEdgeKnownDirection.
        /// </summary>
        private static bool ReconnectIxviToPlaneLinearEndFaceToFillet(RalveLin.GeoObject.Face replacement, RalveLin.GeoObject.ICurve target, Edge shared, ref IxviToPlaneLinearCornerAreaContext context)
        {
            Edge replacementEdge = FindIxviToPlaneLinearFilletReplacementEdge(replacement, target, ref context);
            if (replacementEdge == null || shared == null)
                return false;
            // Compares vertex positions in both pairings. When the two edges run the same way,
            // direct is the smaller, and a tie also counts as the same direction.
            double direct = Math.Max(replacementEdge.Vertex1.Position | shared.Vertex1.Position, replacementEdge.Vertex2.Position | shared.Vertex2.Position);
            double reversed = Math.Max(replacementEdge.Vertex1.Position | shared.Vertex2.Position, replacementEdge.Vertex2.Position | shared.Vertex1.Position);
            return replacement.ReplaceEdgeKnownDirection(replacementEdge, shared, direct <= reversed, true, context.localPrecision * 10.0, false, null, true);
        }
        /// <summary>
        /// Two vertices count as shared when they are the same object or their positions lie within
        /// localPrecision. A null on either side always gives false.
        /// </summary>
        private static bool AreIxviToPlaneLinearSharedVertices(Vertex first, Vertex second, ref IxviToPlaneLinearCornerAreaContext context)
        {
            if (first == null || second == null)
                return false;
            if (ReferenceEquals(first, second))
                return true;
            return (first.Position | second.Position) <= context.localPrecision;
        }
        /// <summary>
        /// Maps point into the surface's parameter space and back, then returns how far that round
        /// trip moved it. A point lying on the surface gives about zero.
        /// </summary>
        internal static double IxviToPlaneLinearPlanarDistance(RalveLin.GeoObject.Face face, GeoPoint point)
        {
            GeoPoint2D uv = face.Surface.PositionOf(point);
            GeoPoint reprojected = face.Surface.PointAt(uv);
            return reprojected | point;
        }
        /// <summary>
        /// Writes the reason when tracing and always returns null, so a caller can reject with a
        /// single return statement.
        /// </summary>
        private static RalveLin.GeoObject.Shell FinishPlaneLinearCutWedge(string reason, ref IxviToPlaneLinearCutWedgeContext context)
        {
            if (context.traceLocal)
                Console.Error.WriteLine("[RoundEdges plane-linear] reject: " + reason);
            return null;
        }
        /// <summary>
        /// Chooses a planar face of the edge to roll along, preferring the primary face. It then
        /// builds a convex fillet cut wedge along the edge, subtracts it from the source shell and
        /// tries to close any open edges. The result is accepted only if it is closed and
        /// consistent and its volume lies between half of and 0.1% above the original. Any
        /// exception or failed step gives null.
        /// </summary>
        private static RalveLin.GeoObject.Shell TryIxviToPlaneLinearCutWedge(ref IxviToPlaneLinearCutWedgeContext context)
        {
            RalveLin.GeoObject.Face sectionFace = null;
            // Without a planar neighbour there is no section face, so null is returned before any
            // geometry work.
            if (context.edgeToRound.PrimaryFace.Surface is PlaneSurface)
                sectionFace = context.edgeToRound.PrimaryFace;
            else if (context.edgeToRound.SecondaryFace.Surface is PlaneSurface)
                sectionFace = context.edgeToRound.SecondaryFace;
            if (sectionFace == null)
                return null;
            try
            {
                RalveLin.GeoObject.ICurve sectionCurve = context.edgeToRound.Curve3D.Clone();
                if (sectionCurve == null)
                    return null;
                // Orients the cloned curve from Vertex1 to Vertex2 using summed endpoint
                // distances. If the start sits on Vertex2 and the end on Vertex1, direct is about
                // twice the edge length and reversed is about zero, so the curve is reversed.
                double direct = (sectionCurve.StartPoint | context.edgeToRound.Vertex1.Position) + (sectionCurve.EndPoint | context.edgeToRound.Vertex2.Position);
                double reversed = (sectionCurve.StartPoint | context.edgeToRound.Vertex2.Position) + (sectionCurve.EndPoint | context.edgeToRound.Vertex1.Position);
                if (reversed < direct)
                    sectionCurve.Reverse();
                Path path = Path.Construct();
                if (!path.Set(new[] { sectionCurve }))
                    return null;
                // The wedge builder takes a chain of edges plus a matching path. Here both hold
                // the single edge to round.
                Shell cutWedge = MakeConvexFilletAdaptiveCutWedgeShellAlongOpenChain(context.sourceShell, sectionFace, new List<Edge> { context.edgeToRound }, path, context.filletRadius);
                if (cutWedge == null)
                {
                    if (context.traceLocal)
                        Console.Error.WriteLine("[RoundEdges plane-linear] convex cut wedge failed");
                    return null;
                }
                Shell difference = DifferenceConvexFilletCutWedge(context.sourceShell, cutWedge, null, null);
                if (difference == null)
                {
                    if (context.traceLocal)
                        Console.Error.WriteLine("[RoundEdges plane-linear] convex cut difference failed");
                    return null;
                }
                try
                {
                    // Open edges are repaired first with exact matching, then with a tolerance.
                    // For radius 2 the tolerance is 2e-5, unless Precision.eps times 10000 is
                    // larger.
                    if (difference.OpenEdges.Length > 0)
                    {
                        difference.TryConnectOpenEdges();
                        TryConnectOpenEdgePairsWithTolerance(difference, Math.Max(context.filletRadius * 0.00001, Precision.eps * 10000.0), true, null, false, true, false);
                    }
                    difference.RecalcVertices();
                    difference.AssertOutwardOrientation();
                }
                catch
                {
                }
                int residualOpen = difference.OpenEdges.Length;
                // A difference that still has open edges, is not closed, or fails the consistency
                // check is rejected.
                if (residualOpen != 0 || !difference.IsClosed || !difference.CheckConsistency())
                {
                    if (context.traceLocal)
                        Console.Error.WriteLine("[RoundEdges plane-linear] convex cut rejected open=" + residualOpen + " closed=" + difference.IsClosed + " consistent=" + difference.CheckConsistency());
                    return null;
                }
                double originalVolume = 0.0;
                double differenceVolume = 0.0;
                // A failed volume computation leaves the value at 0, and then the volume check
                // below is skipped rather than failing.
                try { originalVolume = Math.Abs(context.sourceShell.Volume(Precision.eps)); } catch { }
                try { differenceVolume = Math.Abs(difference.Volume(Precision.eps)); } catch { }
                // Example: for an original volume of 100, a result of 100.2 is rejected (above
                // 100.1), 49 is rejected (below 50), and 80 passes.
                if (originalVolume > Precision.eps && differenceVolume > Precision.eps && (differenceVolume > originalVolume * 1.001 || differenceVolume < originalVolume * 0.5))
                {
                    if (context.traceLocal)
                        Console.Error.WriteLine("[RoundEdges plane-linear] convex cut rejected volume original=" + originalVolume.ToString("G17") + " result=" + differenceVolume.ToString("G17"));
                    return null;
                }
                if (context.traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear] convex cut succeeded faces=" + difference.Faces.Length + " volume=" + differenceVolume.ToString("G17"));
                return difference;
            }
            catch (Exception ex)
            {
                if (context.traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear] convex cut exception " + ex.GetType().Name + ": " + ex.Message);
                return null;
            }
        }
        /// <summary>
        /// Builds a fillet center curve directly from the planar support face. The edge's 2D
        /// section is offset by plus and minus the radius. An offset whose midpoint falls outside
        /// the face area is dropped; the others are lifted to 3D, oriented from Vertex1 to Vertex2,
        /// and shifted by plus and minus the radius along the plane normal. Of up to four
        /// candidates, the one whose midpoint is nearest the reference midpoint is returned.
        /// </summary>
        private static bool TryMakeIxviToPlaneLinearDirectCenterCurve(RalveLin.GeoObject.ICurve referenceCenter, out RalveLin.GeoObject.ICurve directCenter, ref IxviToPlaneLinearCutWedgeContext context)
        {
            directCenter = null;
            // Unlike the cut-wedge builder, this reads the faces from the context fields, again
            // preferring the primary face when both are planar.
            RalveLin.GeoObject.Face sectionFace = context.primaryFace.Surface is PlaneSurface ? context.primaryFace : context.secondaryFace.Surface is PlaneSurface ? context.secondaryFace : null;
            if (!(sectionFace?.Surface is PlaneSurface))
                return false;
            Curve2D.ICurve2D section = context.edgeToRound.Curve2D(sectionFace);
            // If the edge has no stored 2D curve on the face, the 3D curve is projected onto the
            // plane instead.
            if (section == null)
                section = sectionFace.Surface.GetProjectedCurve(context.edgeToRound.Curve3D, 0.0);
            if (section == null)
                return false;
            // With no referenceCenter, the edge's own midpoint is the target, so the candidate
            // nearest the edge wins.
            GeoPoint referenceMidpoint = referenceCenter == null ? context.edgeToRound.Curve3D.PointAt(0.5) : referenceCenter.PointAt(0.5);
            GeoPoint sectionStart = context.edgeToRound.Vertex1.Position;
            GeoPoint sectionEnd = context.edgeToRound.Vertex2.Position;
            // The normal is taken at the edge midpoint. It is normalised below so that the shift
            // along it equals exactly the fillet radius.
            GeoVector normal = sectionFace.Surface.GetNormal(sectionFace.Surface.PositionOf(context.edgeToRound.Curve3D.PointAt(0.5)));
            if (normal.IsNullVector())
                return false;
            normal.Norm();
            RalveLin.GeoObject.ICurve bestDirect = null;
            double bestScore = double.MaxValue;
            for (int sign = -1; sign <= 1; sign += 2)
            {
                Curve2D.ICurve2D offset2d = null;
                // A failed or throwing offset just skips that side, so one good side is enough to
                // continue.
                try { offset2d = section.Parallel(sign * context.filletRadius, true, Math.Max(context.filletRadius * 1.0e-6, Precision.eps * 1000.0), Math.PI); }
                catch { offset2d = null; }
                if (offset2d == null)
                    continue;
                GeoPoint2D probe = offset2d.PointAt(0.5);
                // A midpoint outside the face area shows that this offset left the face. Only
                // offsets into the material are kept.
                if (!sectionFace.Area.Contains(probe, true))
                    continue;
                RalveLin.GeoObject.ICurve dir = sectionFace.Surface.Make3dCurve(offset2d);
                if (dir == null)
                    continue;
                // Orients the lifted offset the same way as the edge, from Vertex1 to Vertex2,
                // using the same summed-distance test as the cut wedge.
                double sameDirection = (dir.StartPoint | sectionStart) + (dir.EndPoint | sectionEnd);
                double reverseDirection = (dir.StartPoint | sectionEnd) + (dir.EndPoint | sectionStart);
                if (reverseDirection < sameDirection)
                    dir.Reverse();
                for (int side = -1; side <= 1; side += 2)
                {
                    // Example: with radius 2, each kept offset lies 2 from the edge within the
                    // plane and is moved 2 to either side of the plane, giving two candidates per
                    // offset.
                    RalveLin.GeoObject.ICurve candidate = dir.CloneModified(ModOp.Translate(side * context.filletRadius * normal));
                    if (candidate == null)
                        continue;
                    double distance = candidate.PointAt(0.5) | referenceMidpoint;
                    if (distance < bestScore)
                    {
                        bestDirect = candidate;
                        bestScore = distance;
                    }
                }
            }
            if (bestDirect == null)
                return false;
            directCenter = bestDirect;
            // The "R" format with invariant culture writes coordinates that can be parsed back
            // exactly, whatever the machine's locale.
            if (context.traceLocal)
                Console.Error.WriteLine("[RoundEdges plane-linear] direct center curve selected score=" + bestScore.ToString("R", CultureInfo.InvariantCulture) + " start=(" + directCenter.StartPoint.x.ToString("R", CultureInfo.InvariantCulture) + "," + directCenter.StartPoint.y.ToString("R", CultureInfo.InvariantCulture) + "," + directCenter.StartPoint.z.ToString("R", CultureInfo.InvariantCulture) + ") end=(" + directCenter.EndPoint.x.ToString("R", CultureInfo.InvariantCulture) + "," + directCenter.EndPoint.y.ToString("R", CultureInfo.InvariantCulture) + "," + directCenter.EndPoint.z.ToString("R", CultureInfo.InvariantCulture) + ")");
            return true;
        }
        /// <summary>
        /// Lengthens a center curve at both ends by extensionLength. It first tries joining tangent
        /// straight lines before and after a clone into a Path. If that fails, it tries the curve's
        /// own Extend on a clone. If that also fails, source is returned unchanged, as it is when
        /// source is null or the length is at most Precision.eps. Example: a line from (0,0,0) to
        /// (10,0,0) extended by 1 becomes a path from (-1,0,0) to (11,0,0).
        /// </summary>
        private static RalveLin.GeoObject.ICurve ExtendIxviToPlaneLinearCenterCurve(RalveLin.GeoObject.ICurve source, double extensionLength, ref IxviToPlaneLinearCutWedgeContext context)
        {
            if (source == null || extensionLength <= Precision.eps)
                return source;
            try
            {
                GeoVector startDirection = source.StartDirection;
                GeoVector endDirection = source.EndDirection;
                // Zero tangent directions cannot give a direction for the added lines, so the
                // straight-line path is skipped and the Extend fallback runs.
                if (!startDirection.IsNullVector() && !endDirection.IsNullVector())
                {
                    startDirection.Norm();
                    endDirection.Norm();
                    GeoPoint start = source.StartPoint;
                    GeoPoint end = source.EndPoint;
                    // StartDirection points along the curve, so subtracting it places the added
                    // segment before the start and it ends exactly at the start.
                    Line before = Line.TwoPoints(start - extensionLength * startDirection, start);
                    RalveLin.GeoObject.ICurve middle = source.Clone();
                    Line after = Line.TwoPoints(end, end + extensionLength * endDirection);
                    Path path = Path.Construct();
                    if (before != null && middle != null && after != null && path.Set(new RalveLin.GeoObject.ICurve[] { before, middle, after }))
                    {
                        if (context.traceLocal)
                            Console.Error.WriteLine("[RoundEdges plane-linear] center curve extended by path start=(" + path.StartPoint.x.ToString("R", CultureInfo.InvariantCulture) + "," + path.StartPoint.y.ToString("R", CultureInfo.InvariantCulture) + "," + path.StartPoint.z.ToString("R", CultureInfo.InvariantCulture) + ") end=(" + path.EndPoint.x.ToString("R", CultureInfo.InvariantCulture) + "," + path.EndPoint.y.ToString("R", CultureInfo.InvariantCulture) + "," + path.EndPoint.z.ToString("R", CultureInfo.InvariantCulture) + ")");
                        return path;
                    }
                }
            }
            catch
            {
            }
            try
            {
                RalveLin.GeoObject.ICurve extended = source.Clone();
                if (extended != null && extended.Extend(extensionLength, extensionLength))
                    return extended;
            }
            catch
            {
            }
            return source;
        }
        /// <summary>
        /// Returns the first planar face of the source shell, other than the two support faces,
        /// that contains corner within max(radius times 1e-4, Precision.eps times 1000). If several
        /// faces qualify, their order in Faces decides which one is returned.
        /// </summary>
        private static RalveLin.GeoObject.Face FindStrictPostTrimTransitionFace(GeoPoint corner, ref IxviToPlaneLinearCutWedgeContext context)
        {
            foreach (RalveLin.GeoObject.Face candidate in context.sourceShell.Faces)
            {
                if (candidate == null || ReferenceEquals(candidate, context.primaryFace) || ReferenceEquals(candidate, context.secondaryFace) || !(candidate.Surface is PlaneSurface))
                    continue;
                if (FaceContainsPoint3D(candidate, corner, Math.Max(context.filletRadius * 1.0e-4, Precision.eps * 1000.0)))
                    return candidate;
            }
            return null;
        }
        /// <summary>
        /// Finds where the full fillet's primary and secondary tangent curves cross the end plane
        /// near corner. If either crossing fails, it falls back to intersecting the fillet with the
        /// end plane. Each point must lie within tangentAcceptance of its support surface; if not,
        /// the fallback is tried once. Without the fallback, the section on the fillet is a
        /// straight uv line between the two points.
        /// </summary>
        private static bool TryFindPlaneLinearEndArcIntersections(RalveLin.GeoObject.Face endFace, GeoPoint corner, out GeoPoint primaryPoint, out GeoPoint secondaryPoint, out Curve2D.ICurve2D sectionOnFillet, ref IxviToPlaneLinearCutWedgeContext context, ref IxviToPlaneLinearEndArcContext arcContext)
        {
            primaryPoint = GeoPoint.Origin;
            secondaryPoint = GeoPoint.Origin;
            sectionOnFillet = null;
            RalveLin.GeoObject.ISurface endSurface = endFace?.Surface;
            // Only a planar end face is handled, because the intersections below are taken against
            // its plane.
            if (!(endSurface is PlaneSurface endPlane))
                return false;
            // For radius 2, tolerance is 0.002 unless Precision.eps times 1000 is larger.
            double tolerance = Math.Max(context.filletRadius * 1.0e-3, Precision.eps * 1000.0);
            bool usedIntersectionFallback = false;
            if (!TryProjectIxviToEndArcRailOntoEndFace(arcContext.fullPrimaryTangentCurve, out primaryPoint, ref context, endFace, endPlane, corner, tolerance) ||
                !TryProjectIxviToEndArcRailOntoEndFace(arcContext.fullSecondaryTangentCurve, out secondaryPoint, ref context, endFace, endPlane, corner, tolerance))
            {
                if (!TryFindVerticalEndPlaneFilletIntersections(out primaryPoint, out secondaryPoint, out sectionOnFillet, ref context, ref arcContext, endPlane, corner, tolerance))
                    return false;
                usedIntersectionFallback = true;
            }
            // The acceptance is at least 2.5% of the radius. For radius 2 it is 0.05 whenever
            // tolerance is smaller.
            double tangentAcceptance = Math.Max(tolerance, context.filletRadius * 0.025);
            if (context.primaryFace.Surface.GetDistance(primaryPoint) > tangentAcceptance || context.secondaryFace.Surface.GetDistance(secondaryPoint) > tangentAcceptance)
            {
                if (context.traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear] tangent/end support distance failed primary=" + context.primaryFace.Surface.GetDistance(primaryPoint).ToString("R", CultureInfo.InvariantCulture) + " secondary=" + context.secondaryFace.Surface.GetDistance(secondaryPoint).ToString("R", CultureInfo.InvariantCulture));
                // A second miss is final: if the fallback was already used, or it also lands too
                // far from the support surfaces, the method fails.
                if (usedIntersectionFallback || !TryFindVerticalEndPlaneFilletIntersections(out primaryPoint, out secondaryPoint, out sectionOnFillet, ref context, ref arcContext, endPlane, corner, tolerance) || context.primaryFace.Surface.GetDistance(primaryPoint) > tangentAcceptance || context.secondaryFace.Surface.GetDistance(secondaryPoint) > tangentAcceptance)
                    return false;
                usedIntersectionFallback = true;
            }
            if (!usedIntersectionFallback)
            {
                GeoPoint2D primaryUV = arcContext.fullFillet.Surface.PositionOf(primaryPoint);
                GeoPoint2D secondaryUV = arcContext.fullFillet.Surface.PositionOf(secondaryPoint);
                // Each uv point is adjusted against the fillet's Domain, so both ends of the
                // straight section line lie in the same parameter range on a periodic surface.
                RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(arcContext.fullFillet.Surface, arcContext.fullFillet.Domain, ref primaryUV);
                RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(arcContext.fullFillet.Surface, arcContext.fullFillet.Domain, ref secondaryUV);
                sectionOnFillet = new Curve2D.Line2D(primaryUV, secondaryUV);
            }
            return true;
        }
        /// <summary>
        /// Intersects one tangent rail with the end plane. From the finite crossings that lie on
        /// the end face, it picks the one nearest corner and returns false if none remain.
        /// </summary>
        private static bool TryProjectIxviToEndArcRailOntoEndFace(RalveLin.GeoObject.ICurve curve, out GeoPoint point, ref IxviToPlaneLinearCutWedgeContext context, RalveLin.GeoObject.Face endFace, PlaneSurface endPlane, GeoPoint corner, double tolerance)
        {
            point = GeoPoint.Origin;
            if (curve == null)
                return false;
            if (context.traceLocal)
                Console.Error.WriteLine("[RoundEdges plane-linear] tangent curve endpoint start=(" + curve.StartPoint.x.ToString("R", CultureInfo.InvariantCulture) + "," + curve.StartPoint.y.ToString("R", CultureInfo.InvariantCulture) + "," + curve.StartPoint.z.ToString("R", CultureInfo.InvariantCulture) + ") end=(" + curve.EndPoint.x.ToString("R", CultureInfo.InvariantCulture) + "," + curve.EndPoint.y.ToString("R", CultureInfo.InvariantCulture) + "," + curve.EndPoint.z.ToString("R", CultureInfo.InvariantCulture) + ")");
            double[] positions = null;
            // A throwing intersection counts as no intersection. The returned values are curve
            // parameters, turned into points with PointAt below.
            try { positions = curve.GetPlaneIntersection(endPlane.Plane); }
            catch { positions = null; }
            if (context.traceLocal)
                Console.Error.WriteLine("[RoundEdges plane-linear] tangent/end positions=" + (positions == null ? "null" : positions.Length.ToString()));
            if (positions == null || positions.Length == 0)
                return false;
            bool found = false;
            double bestCornerDistance = double.MaxValue;
            for (int i = 0; i < positions.Length; i++)
            {
                double pos = positions[i];
                if (double.IsNaN(pos) || double.IsInfinity(pos))
                    continue;
                GeoPoint candidate = curve.PointAt(pos);
                // A crossing outside the trimmed end face, beyond max(radius times 1e-4,
                // Precision.eps times 1000), belongs to another part of the plane and is ignored.
                if (!FaceContainsPoint3D(endFace, candidate, Math.Max(context.filletRadius * 1.0e-4, Precision.eps * 1000.0)))
                    continue;
                double cornerDistance = candidate | corner;
                if (!found || cornerDistance < bestCornerDistance)
                {
                    found = true;
                    point = candidate;
                    bestCornerDistance = cornerDistance;
                }
            }
            return found;
        }
        /// <summary>
        /// Intersects the full fillet with the end plane and picks the curve whose ends touch the
        /// support surfaces. The chosen curve is projected into the fillet's uv space as the
        /// section.
        /// </summary>
        private static bool TryFindVerticalEndPlaneFilletIntersections(out GeoPoint foundPrimaryPoint, out GeoPoint foundSecondaryPoint, out Curve2D.ICurve2D foundSectionOnFillet, ref IxviToPlaneLinearCutWedgeContext context, ref IxviToPlaneLinearEndArcContext arcContext, PlaneSurface endPlane, GeoPoint corner, double tolerance)
        {
            foundPrimaryPoint = GeoPoint.Origin;
            foundSecondaryPoint = GeoPoint.Origin;
            foundSectionOnFillet = null;
            RalveLin.GeoObject.ICurve[] intersections = null;
            try { intersections = arcContext.fullFillet.GetPlaneIntersection(endPlane); }
            catch (Exception ex)
            {
                if (context.traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear] fillet/end intersection exception " + ex.GetType().Name + ": " + ex.Message);
                intersections = null;
            }
            if (intersections == null || intersections.Length == 0)
            {
                if (context.traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear] fillet/end intersection none");
                return false;
            }
            if (context.traceLocal)
                Console.Error.WriteLine("[RoundEdges plane-linear] fillet/end intersection count=" + intersections.Length);
            RalveLin.GeoObject.ICurve bestCurve = null;
            GeoPoint bestPrimary = GeoPoint.Origin;
            GeoPoint bestSecondary = GeoPoint.Origin;
            double bestScore = double.MaxValue;
            // For radius 2 and tolerance 0.002, sharedTolerance is max(0.02, 0.002), which is
            // 0.02.
            double sharedTolerance = Math.Max(tolerance * 10.0, context.filletRadius * 1.0e-3);
            for (int candidateIndex = 0; candidateIndex < intersections.Length; candidateIndex++)
            {
                RalveLin.GeoObject.ICurve candidateCurve = intersections[candidateIndex];
                if (candidateCurve == null)
                    continue;
                // Mode 0 takes the start as the primary end and mode 1 swaps the ends, so
                // intersection curves of either direction can match.
                for (int endpointMode = 0; endpointMode < 2; endpointMode++)
                {
                    GeoPoint candidatePrimary = endpointMode == 0 ? candidateCurve.StartPoint : candidateCurve.EndPoint;
                    GeoPoint candidateSecondary = endpointMode == 0 ? candidateCurve.EndPoint : candidateCurve.StartPoint;
                    double primaryDistance = context.primaryFace.Surface.GetDistance(candidatePrimary);
                    double secondaryDistance = context.secondaryFace.Surface.GetDistance(candidateSecondary);
                    if (double.IsNaN(primaryDistance) || double.IsInfinity(primaryDistance) || double.IsNaN(secondaryDistance) || double.IsInfinity(secondaryDistance))
                        continue;
                    if (context.traceLocal)
                        Console.Error.WriteLine("[RoundEdges plane-linear] fillet/end candidate[" + candidateIndex + "," + endpointMode + "] primaryDist=" + primaryDistance.ToString("R", CultureInfo.InvariantCulture) + " secondaryDist=" + secondaryDistance.ToString("R", CultureInfo.InvariantCulture) + " start=(" + candidateCurve.StartPoint.x.ToString("R", CultureInfo.InvariantCulture) + "," + candidateCurve.StartPoint.y.ToString("R", CultureInfo.InvariantCulture) + "," + candidateCurve.StartPoint.z.ToString("R", CultureInfo.InvariantCulture) + ") end=(" + candidateCurve.EndPoint.x.ToString("R", CultureInfo.InvariantCulture) + "," + candidateCurve.EndPoint.y.ToString("R", CultureInfo.InvariantCulture) + "," + candidateCurve.EndPoint.z.ToString("R", CultureInfo.InvariantCulture) + ")");
                    if (primaryDistance > sharedTolerance || secondaryDistance > sharedTolerance)
                        continue;
                    double midpointCornerDistance = candidateCurve.PointAt(0.5) | corner;
                    // The corner term only breaks near-ties. Example: surface distances of 1e-5
                    // and 2e-5 with a midpoint 3 from the corner give 3e-5 + 3e-6 = 3.3e-5.
                    double score = primaryDistance + secondaryDistance + midpointCornerDistance * 1.0e-6;
                    if (score < bestScore)
                    {
                        bestScore = score;
                        bestCurve = candidateCurve;
                        bestPrimary = candidatePrimary;
                        bestSecondary = candidateSecondary;
                    }
                }
            }
            if (bestCurve == null)
            {
                if (context.traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear] fillet/end no usable candidate");
                return false;
            }
            foundPrimaryPoint = bestPrimary;
            foundSecondaryPoint = bestSecondary;
            // The two point outputs are already set at this stage, even if the projection fails
            // and the method returns false.
            foundSectionOnFillet = arcContext.fullFillet.Surface.GetProjectedCurve(bestCurve, 0.0);
            if (foundSectionOnFillet == null)
                return false;
            RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(arcContext.fullFillet.Surface, arcContext.fullFillet.Domain, foundSectionOnFillet);
            if (context.traceLocal)
                Console.Error.WriteLine("[RoundEdges plane-linear] fillet/end section selected score=" + bestScore.ToString("R", CultureInfo.InvariantCulture) + " primary=(" + foundPrimaryPoint.x.ToString("R", CultureInfo.InvariantCulture) + "," + foundPrimaryPoint.y.ToString("R", CultureInfo.InvariantCulture) + "," + foundPrimaryPoint.z.ToString("R", CultureInfo.InvariantCulture) + ") secondary=(" + foundSecondaryPoint.x.ToString("R", CultureInfo.InvariantCulture) + "," + foundSecondaryPoint.y.ToString("R", CultureInfo.InvariantCulture) + "," + foundSecondaryPoint.z.ToString("R", CultureInfo.InvariantCulture) + ")");
            return true;
        }
        /// <summary>
        /// Assigns the rail's endpoints to corner0 and corner1 by the smaller summed distance. On a
        /// tie, the curve's own start goes to corner0.
        /// </summary>
        private static void OrderIxviToPlaneLinearRailEndpoints(RalveLin.GeoObject.ICurve curve, out GeoPoint atCorner0, out GeoPoint atCorner1, ref IxviToPlaneLinearEndArcContext context)
        {
            GeoPoint a = curve.StartPoint;
            GeoPoint b = curve.EndPoint;
            double direct = (a | context.corner0) + (b | context.corner1);
            double reversed = (a | context.corner1) + (b | context.corner0);
            if (direct <= reversed)
            {
                atCorner0 = a;
                atCorner1 = b;
            }
            else
            {
                atCorner0 = b;
                atCorner1 = a;
            }
        }
        /// <summary>
        /// Returns the first face of the source shell, other than the two support faces, that
        /// contains corner and both intersection points within arcContext.localPrecision. It
        /// returns null when no face holds all three.
        /// </summary>
        private static RalveLin.GeoObject.Face FindIxviToPlaneLinearRoundEndArcFace(GeoPoint corner, GeoPoint primaryPoint, GeoPoint secondaryPoint, ref IxviToPlaneLinearCutWedgeContext context, ref IxviToPlaneLinearEndArcContext arcContext)
        {
            foreach (RalveLin.GeoObject.Face candidate in context.sourceShell.Faces)
            {
                if (candidate == null || ReferenceEquals(candidate, context.primaryFace) || ReferenceEquals(candidate, context.secondaryFace))
                    continue;
                if (FaceContainsPoint3D(candidate, corner, arcContext.localPrecision) &&
                    FaceContainsPoint3D(candidate, primaryPoint, arcContext.localPrecision) &&
                    FaceContainsPoint3D(candidate, secondaryPoint, arcContext.localPrecision))
                    return candidate;
            }
            return null;
        }
    }
}
