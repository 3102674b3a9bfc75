/*
 * Classifies points and faces of a boolean operation against closed or open shells as Inside,
 * Outside, Boundary or Unknown, and uses those sides to decide which split faces are discarded.
 * Point classification runs a fixed cascade: a closed-shell bounding-box reject, an analytic
 * circular-sweep test, a boundary test, an oriented first-crossing test for open shells, a parity
 * vote over several ray directions, then nearest-face signed distance, and finally shell.Contains.
 * Face classification samples one interior point and two points offset along its normal, and takes
 * a two-of-three majority. The discard predicates choose the face's own or the opposite reference
 * shell (ixvitoReferenceShell1/2) from its membership in shell1 or shell2, then combine the side
 * with operation and operandContract. The split-history helpers match faces to the mother faces in
 * faceToIntersectionEdges by a source face id.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin {
    public partial class BRepOperation : OctTree<BRepItem> // adds an BRep intersection calculation also for the base brep class
    {
        /// <summary>
        /// Picks the face whose projected foot point lies closest to point and classifies by the
        /// signed distance along that face's outward-oriented normal. A face is skipped when its
        /// surface or area is missing, the projection is invalid, the UV falls Outside the trimmed
        /// area, or the normal is null; an exception on one face only skips that face. Example:
        /// tolerance 1e-6 and best distance 0.5 give decisionTolerance max(1e-5, 5e-9) = 1e-5, so a
        /// signed distance of 0.5 returns Outside, and -3e-6 returns Boundary.
        /// </summary>
        private static IxviToBRepFaceSide IxviToClassifyPointAgainstShellByNearestFace(RalveLin.GeoObject.Shell shell, GeoPoint point, double tolerance, out string detail)
        {
            // Set first so that every early return still leaves a message in detail.
            detail = "nearest no-face";
            if (shell?.Faces == null)
            {
                return IxviToBRepFaceSide.Unknown;
            }
            // MaxValue lets the first acceptable face become the best one; bestFace stays null
            // when no face qualifies.
            double bestDistance = double.MaxValue;
            double bestSignedDistance = 0.0;
            RalveLin.GeoObject.Face bestFace = null;
            GeoPoint2D bestUv = GeoPoint2D.Invalid;
            foreach (RalveLin.GeoObject.Face candidate in shell.Faces)
            {
                if (candidate?.Surface == null || candidate.Area == null)
                {
                    continue;
                }
                try
                {
                    GeoPoint2D uv = candidate.Surface.PositionOf(point);
                    if (!uv.IsValid)
                    {
                        continue;
                    }
                    // Shifts uv into the period range of the area's extent so the trim test
                    // compares it in the same parameter window as the outline.
                    RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(candidate.Surface, candidate.Area.GetExtent(), ref uv);
                    // The border tolerance scales with the UV extent: an extent size of 10 gives
                    // 1e-8, unless Precision.eps * 100 is larger.
                    double mapTolerance = Math.Max(candidate.Area.GetExtent().Size * 1e-9, Precision.eps * 100.0);
                    // Only Outside rejects, so a foot point on the trim border still counts as
                    // lying on the face.
                    if (candidate.Area.GetPosition(uv, mapTolerance) == RalveLin.Shapes.Border.Position.Outside)
                    {
                        continue;
                    }
                    GeoPoint closestPoint = candidate.Surface.PointAt(uv);
                    double distance = closestPoint | point;
                    // A face must be strictly closer to replace the best one, so on a tie the face
                    // met first in shell.Faces wins.
                    if (distance >= bestDistance)
                    {
                        continue;
                    }
                    GeoVector normal = candidate.Surface.GetNormal(uv);
                    if (normal.IsNullVector())
                    {
                        continue;
                    }
                    // With a unit normal the dot product below is a metric distance, comparable
                    // with decisionTolerance.
                    normal.Norm();
                    double signedDistance = (point - closestPoint) * normal;
                    // Flipping for inward-oriented faces makes a positive value mean the point is
                    // on the material's outer side.
                    if (!candidate.OrientedOutward)
                    {
                        signedDistance = -signedDistance;
                    }
                    bestDistance = distance;
                    bestSignedDistance = signedDistance;
                    bestFace = candidate;
                    bestUv = uv;
                }
                catch
                {
                    // A non-projectable support surface is not a vote for inside or outside.
                }
            }
            if (bestFace == null)
            {
                return IxviToBRepFaceSide.Unknown;
            }
            // Ten times the caller's tolerance, growing relatively (1e-8 of the distance) for
            // points far from the shell.
            double decisionTolerance = Math.Max(tolerance * 10.0, bestDistance * 1e-8);
            detail = "nearest face=" + bestFace.Surface.GetType().Name
                + " dist=" + bestDistance.ToString("G9")
                + " signed=" + bestSignedDistance.ToString("G9")
                + " uv=" + bestUv.x.ToString("G9") + "," + bestUv.y.ToString("G9")
                + " outward=" + bestFace.OrientedOutward.ToString()
                + " tol=" + decisionTolerance.ToString("G9");
            if (bestSignedDistance > decisionTolerance)
            {
                return IxviToBRepFaceSide.Outside;
            }
            if (bestSignedDistance < -decisionTolerance)
            {
                return IxviToBRepFaceSide.Inside;
            }
            return IxviToBRepFaceSide.Boundary;
        }
        /// <summary>
        /// Returns as soon as one stage decides, in this order: closed-bounds reject, circular
        /// sweep, boundary, open-shell handling, then the multi-direction parity vote. A tied vote,
        /// including all directions failing, falls through to the nearest-face test, and if that
        /// gives Boundary or Unknown, to shell.Contains. An exception there gives Unknown. detail
        /// accumulates the reason of every stage reached.
        /// </summary>
        private static IxviToBRepFaceSide IxviToClassifyPointAgainstShellByRay(RalveLin.GeoObject.Shell shell, GeoPoint point, double tolerance, out string detail)
        {
            detail = "no-shell";
            if (shell == null)
            {
                return IxviToBRepFaceSide.Unknown;
            }
            // Cylinder, sphere, and torus primitives already know their exact operand
            // volume. Use that analytical classification before singular ruled-surface
            // ray traversal. This covers boolean accessories sitting on a faceted
            // cylinder while preserving the older path for every non-circular shell.
            if (!IxviToShellIsOpenForBooleanSourceClassification(shell) && shell.GetExtent(0.0) is var sweepExtent)
            {
                // Growing the box by tolerance keeps points lying on a bounding face from being
                // rejected here.
                sweepExtent.Expand(tolerance);
                // An empty box gives no evidence, so the quick Outside answer is taken only for a
                // non-empty box that misses the point.
                if (!sweepExtent.IsEmpty && !sweepExtent.Contains(point))
                {
                    detail = "outside-closed-volume-bounds";
                    return IxviToBRepFaceSide.Outside;
                }
            }
            // TryClassifyPoint reports the side as a sign: negative maps to Inside, zero to
            // Boundary, positive to Outside.
            if (CircularSweepVolume.TryClassifyPoint(shell, point, tolerance, out int sweepSide))
            {
                detail = "circular-sweep-normal-section";
                return sweepSide < 0
                    ? IxviToBRepFaceSide.Inside
                    : sweepSide == 0 ? IxviToBRepFaceSide.Boundary : IxviToBRepFaceSide.Outside;
            }
            // Tested before any ray is cast, because a ray starting on the surface would count its
            // own origin as a crossing.
            if (IxviToPointIsOnShellBoundary(shell, point, tolerance))
            {
                detail = "boundary";
                return IxviToBRepFaceSide.Boundary;
            }
            // Open sheets, including a cube assembled from five faces, do not
            // enclose a volume.  A ray crossing zero or two times is therefore an
            // ordinary exterior/planar result, not evidence for missing cube faces.
            if (IxviToShellIsOpenForBooleanSourceClassification(shell))
            {
                // Parity means nothing for a shell that encloses no volume, so open shells use the
                // oriented first-crossing rule instead.
                return IxviToClassifyPointAgainstOpenShell(shell, point, tolerance, out detail);
            }
            // Rational ruled-surface boundaries can produce degenerate ray/surface solutions.
            // Do not allow a singular direction to hide the remaining valid votes.  Several
            // independent directions keep the decision deterministic and avoid depending on
            // an algorithmically chosen perpendicular direction.
            int inside = 0;
            // Each direction casts one vote; failed counts directions that were null or threw and
            // is only reported, never weighed.
            int outside = 0;
            int failed = 0;
            foreach (GeoVector candidateRayDirection in IxviToBooleanClassificationRayDirections())
            {
                GeoVector rayDirection = candidateRayDirection;
                // A null vector cannot be normalized, so that direction is recorded as failed
                // rather than cast.
                if (rayDirection.IsNullVector())
                {
                    ++failed;
                    continue;
                }
                try
                {
                    // A unit direction keeps the ray parameters on the same length scale as the
                    // tolerance comparisons below.
                    rayDirection.Norm();
                    GeoPoint[] intersections = shell.GetLineIntersection(point, rayDirection);
                    List<double> uniqueParameters = new List<double>();
                    if (intersections != null)
                    {
                        for (int intersectionIndex = 0; intersectionIndex < intersections.Length; ++intersectionIndex)
                        {
                            double positiveParameter = Geometry.LinePar(point, rayDirection, intersections[intersectionIndex]);
                            // Drops hits behind or at the origin, including those within 10 *
                            // tolerance ahead of it, so only forward crossings away from the point
                            // count.
                            if (positiveParameter <= tolerance * 10.0)
                            {
                                continue;
                            }
                            // Rejects reported points lying farther than 20 * tolerance off the
                            // ray line, which cannot be real crossings of this ray.
                            if (Geometry.DistPL(intersections[intersectionIndex], point, rayDirection) > tolerance * 20.0)
                            {
                                continue;
                            }
                            // Merges parameters closer than the tolerance, so one crossing
                            // reported twice is counted once.
                            IxviToAddUniqueRayParameter(uniqueParameters, positiveParameter, tolerance);
                        }
                    }
                    // Rational ruled-surface boundaries can contain short singular segments.
                    // A line along such a segment may transversally cross an adjacent segment
                    // and report both intersections at (numerically) the same parameter.
                    // The ray therefore has two oriented crossings, but only one distinct
                    // parameter. The parity must be computed after parameter deduplication.
                    bool rayIsInside = (uniqueParameters.Count & 1) == 1;
                    if (rayIsInside)
                    {
                        ++inside;
                    }
                    else
                    {
                        ++outside;
                    }
                }
                catch
                {
                    ++failed;
                }
            }
            detail = "ray in=" + inside.ToString()
                + " out=" + outside.ToString()
                + " fail=" + failed.ToString()
                + " tol=" + tolerance.ToString("G9");
            // A strict majority decides; failed directions count for neither side.
            if (inside > outside)
            {
                return IxviToBRepFaceSide.Inside;
            }
            if (outside > inside)
            {
                return IxviToBRepFaceSide.Outside;
            }
            // Reached on a tie, including zero votes when every direction failed; only a decisive
            // nearest-face answer is used.
            IxviToBRepFaceSide nearestFaceSide = IxviToClassifyPointAgainstShellByNearestFace(shell, point, tolerance, out string nearestFaceDetail);
            detail += " " + nearestFaceDetail;
            if (nearestFaceSide == IxviToBRepFaceSide.Inside || nearestFaceSide == IxviToBRepFaceSide.Outside)
            {
                return nearestFaceSide;
            }
            try
            {
                // shell.Contains is the last resort and can only answer Inside or Outside; an
                // exception yields Unknown.
                bool containsLegacy = shell.Contains(point);
                detail += " legacy=" + containsLegacy.ToString();
                return containsLegacy ? IxviToBRepFaceSide.Inside : IxviToBRepFaceSide.Outside;
            }
            catch
            {
                return IxviToBRepFaceSide.Unknown;
            }
        }
        /// <summary>
        /// For each face with an interior sample it aims a ray from point at that sample, gathers
        /// the nearest forward crossings over all faces, and reads the side from the oriented
        /// normal there. The first face whose ray gives a consistent, non-tangent answer decides.
        /// Otherwise the next face's ray is tried, and Unknown comes back when none decides.
        /// </summary>
        private static IxviToBRepFaceSide IxviToClassifyPointAgainstOpenShell(RalveLin.GeoObject.Shell shell, GeoPoint point, double tolerance, out string detail)
        {
            detail = "open sheet: no transverse crossing";
            foreach (RalveLin.GeoObject.Face surface in shell.Faces)
            {
                // Faces without a usable sample are skipped, as are samples within tolerance of
                // point, because they would give a zero-length ray.
                if (!IxviToTryGetFaceInteriorPointAndNormal(surface, out GeoPoint target, out GeoVector oriented)
                    || (target - point).Length <= tolerance)
                {
                    continue;
                }
                GeoVector ray = (target - point).Normalized;

                // Collect crossings on every surface support first.  An open tool sheet
                // can be sampled very close to its own support plane while still crossing
                // the material on the opposite side.  The first crossing must therefore
                // be selected globally by distance and only then interpreted with the
                // first cut face's local oriented support normal.
                double firstParameter = double.MaxValue;
                List<(RalveLin.GeoObject.Face Surface, GeoPoint Intersection)> firstCrossings = new List<(RalveLin.GeoObject.Face, GeoPoint)>();
                foreach (RalveLin.GeoObject.Face intersectedSurface in shell.Faces)
                {
                    foreach (GeoPoint intersection in intersectedSurface.GetLineIntersection(point, ray))
                    {
                        double alongRay = (intersection - point) * ray;
                        // Ignores non-finite values and hits at or just ahead of the origin, which
                        // is the point itself.
                        if (!double.IsFinite(alongRay) || alongRay <= tolerance)
                        {
                            continue;
                        }
                        // A crossing closer by more than tolerance starts a new first group,
                        // discarding the farther crossings collected so far.
                        if (alongRay < firstParameter - tolerance)
                        {
                            firstParameter = alongRay;
                            firstCrossings.Clear();
                        }
                        // Crossings within tolerance of the first parameter, such as a ray passing
                        // through an edge shared by two faces, all join the group that votes
                        // below.
                        if (Math.Abs(alongRay - firstParameter) <= tolerance)
                        {
                            firstCrossings.Add((intersectedSurface, intersection));
                        }
                    }
                }

                IxviToBRepFaceSide votedSide = IxviToBRepFaceSide.Unknown;
                bool ambiguous = false;
                foreach ((RalveLin.GeoObject.Face intersectedSurface, GeoPoint intersection) in firstCrossings)
                {
                    GeoVector surfaceNormal = intersectedSurface.Surface.GetNormal(intersectedSurface.PositionOf(intersection));
                    if (!intersectedSurface.OrientedOutward)
                    {
                        surfaceNormal = -surfaceNormal;
                    }
                    // Cosine between the oriented normal and the ray. Positive means the ray exits
                    // through the outward side, so the origin lies on the material side (Inside).
                    double side = surfaceNormal * ray / surfaceNormal.Length;
                    // A near-tangent hit (|cos| ≤ 1e-8) or a degenerate normal cannot show which
                    // side the ray came from, so this ray is abandoned.
                    if (!double.IsFinite(side) || Math.Abs(side) <= 1e-8)
                    {
                        ambiguous = true;
                        break;
                    }

                    IxviToBRepFaceSide crossingSide = side > 0.0
                        ? IxviToBRepFaceSide.Inside
                        : IxviToBRepFaceSide.Outside;
                    // Crossings at the same distance that disagree leave the ray undecided, and
                    // the next face's ray is tried.
                    if (votedSide != IxviToBRepFaceSide.Unknown && votedSide != crossingSide)
                    {
                        ambiguous = true;
                        break;
                    }
                    votedSide = crossingSide;
                }

                if (!ambiguous && votedSide != IxviToBRepFaceSide.Unknown)
                {
                    detail = "open sheet: oriented first crossing";
                    return votedSide;
                }
            }
            return IxviToBRepFaceSide.Unknown;
        }
        /// <summary>
        /// Reduces the ray classifier to a bool with a fixed tolerance of Precision.eps * 100;
        /// Boundary and Unknown both return false.
        /// </summary>
        private static bool IxviToSafeContains(RalveLin.GeoObject.Shell shell, GeoPoint point)
        {
            IxviToBRepFaceSide side = IxviToClassifyPointAgainstShellByRay(shell, point, Precision.eps * 100.0, out string detail);
            return side == IxviToBRepFaceSide.Inside;
        }
        private bool IxviToIntersectionContainsWholeReference(
            RalveLin.GeoObject.Shell container,
            RalveLin.GeoObject.Shell candidate)
        {
            // This predicate is diagnostic: when no decision can be made, it throws
            // instead of replacing the missing result with a silent heuristic.
            if (container == null || candidate == null)
            {
                throw new ApplicationException("Unmodified intersection reference shells are unavailable.");
            }
            // Uses the instance's precision, never less than Precision.eps.
            double predicateTolerance = Math.Max(Precision.eps, precision);
            BoundingCube containerExtent = container.GetExtent(0.0);
            BoundingCube candidateExtent = candidate.GetExtent(0.0);
            // Only the container box is grown, so a candidate that touches the container's box
            // within tolerance still passes the next test.
            containerExtent.Expand(predicateTolerance);
            // The proper A contained in B predicate is intentionally conservative: a
            // candidate whose bounding box exceeds B cannot be a proper contained region.
            if (!containerExtent.Contains(candidateExtent))
            {
                return false;
            }
            // The first vertex that gets a decisive side decides for the whole candidate; vertices
            // classified Boundary or Unknown are passed over.
            foreach (Vertex vertex in candidate.Vertices)
            {
                IxviToBRepFaceSide side = IxviToClassifyPointAgainstShellByRay(
                    container,
                    vertex.Position,
                    predicateTolerance,
                    out _);
                if (side == IxviToBRepFaceSide.Outside)
                {
                    return false;
                }
                if (side == IxviToBRepFaceSide.Inside)
                {
                    return true;
                }
            }
            // Reached when every vertex is on or undecided against the container, for example a
            // candidate whose vertices all lie on the container surface.
            foreach (RalveLin.GeoObject.Face surface in candidate.Faces)
            {
                if (IxviToTryGetFaceInteriorPointAndNormal(surface, out GeoPoint interior, out GeoVector normal))
                {
                    // Steps 20 * tolerance off the face against its normal. The next check keeps
                    // the sample only if it lies inside the candidate itself, whichever way the
                    // normal points.
                    GeoPoint offset = interior - predicateTolerance * 20.0 * normal.Normalized;
                    if (IxviToClassifyPointAgainstShellByRay(
                        candidate,
                        offset,
                        predicateTolerance,
                        out _) == IxviToBRepFaceSide.Inside)
                    {
                        IxviToBRepFaceSide side = IxviToClassifyPointAgainstShellByRay(
                            container,
                            offset,
                            predicateTolerance,
                            out _);
                        if (side == IxviToBRepFaceSide.Outside)
                        {
                            return false;
                        }
                        if (side == IxviToBRepFaceSide.Inside)
                        {
                            return true;
                        }
                    }
                }
            }
            // No vertex or face sample gave a decision, so the predicate throws rather than guess.
            throw new ApplicationException("Unable to classify complete intersection containment.");
        }
        /// <summary>
        /// Classifies by three samples: the face's interior point and that point shifted by
        /// offsetTolerance to either side along the normal. Two matching votes decide. Example: a
        /// scale of 100 gives offsetTolerance max(Precision.eps * 1000, 1e-6) and rayTolerance
        /// max(Precision.eps, 1e-8). A face on a skin of the shell typically sees one sample on
        /// each side, so center decides or the result is Boundary.
        /// </summary>
        private static IxviToBRepFaceSide IxviToClassifyFaceAgainstShell(RalveLin.GeoObject.Face face, RalveLin.GeoObject.Shell shell, out string detail)
        {
            detail = "no-shell";
            if (face == null || shell == null)
            {
                return IxviToBRepFaceSide.Unknown;
            }
            if (!IxviToTryGetFaceInteriorPointAndNormal(face, out GeoPoint point, out GeoVector normal))
            {
                detail = "no-sample";
                return IxviToBRepFaceSide.Unknown;
            }
            // The floor of 1 keeps the relative tolerances from shrinking for tiny geometry; an
            // extent that throws leaves the scale unchanged.
            double scale = 1.0;
            try
            {
                scale = Math.Max(scale, face.GetExtent(0.0).Size);
            }
            catch
            {
            }
            try
            {
                scale = Math.Max(scale, shell.GetExtent(0.0).Size);
            }
            catch
            {
            }
            double offsetTolerance = Math.Max(Precision.eps * 1000.0, scale * 1e-8);
            double rayTolerance = Math.Max(Precision.eps, scale * 1e-10);
            IxviToBRepFaceSide center = IxviToClassifyPointAgainstShellByRay(shell, point, rayTolerance, out string centerDetail);
            IxviToBRepFaceSide plus = IxviToClassifyPointAgainstShellByRay(shell, point + offsetTolerance * normal, rayTolerance, out string plusDetail);
            IxviToBRepFaceSide minus = IxviToClassifyPointAgainstShellByRay(shell, point - offsetTolerance * normal, rayTolerance, out string minusDetail);
            int inside = (center == IxviToBRepFaceSide.Inside ? 1 : 0) + (plus == IxviToBRepFaceSide.Inside ? 1 : 0) + (minus == IxviToBRepFaceSide.Inside ? 1 : 0);
            int outside = (center == IxviToBRepFaceSide.Outside ? 1 : 0) + (plus == IxviToBRepFaceSide.Outside ? 1 : 0) + (minus == IxviToBRepFaceSide.Outside ? 1 : 0);
            int boundary = (center == IxviToBRepFaceSide.Boundary ? 1 : 0) + (plus == IxviToBRepFaceSide.Boundary ? 1 : 0) + (minus == IxviToBRepFaceSide.Boundary ? 1 : 0);
            detail = "votes in=" + inside.ToString()
                + " out=" + outside.ToString()
                + " bnd=" + boundary.ToString()
                + " c=" + center.ToString() + "[" + centerDetail + "]"
                + " +=" + plus.ToString() + "[" + plusDetail + "]"
                + " -=" + minus.ToString() + "[" + minusDetail + "]"
                + " eps=" + offsetTolerance.ToString("G9");
            // Three votes allow at most one side to reach two, so the order of these checks does
            // not change the result.
            if (inside >= 2)
            {
                return IxviToBRepFaceSide.Inside;
            }
            if (outside >= 2)
            {
                return IxviToBRepFaceSide.Outside;
            }
            if (boundary >= 2)
            {
                return IxviToBRepFaceSide.Boundary;
            }
            // Samples on the same side count as independent votes; otherwise a split cone
            // or cylinder with a narrow but valid WIRE domain can be discarded as Unknown
            // and later leave a zero-thickness parameter slit in the boolean result.
            return IxviToBRepFaceSide.Boundary;
        }
        /// <summary>
        /// Maps a face to the unmodified reference shell of its own operand. shell1 is checked
        /// first, so a face found in both maps to ixvitoReferenceShell1; null when it is in
        /// neither.
        /// </summary>
        private RalveLin.GeoObject.Shell IxviToSourceReferenceShell(RalveLin.GeoObject.Face face)
        {
            if (IxviToFaceIsPartOfShell(face, shell1))
            {
                return ixvitoReferenceShell1;
            }
            if (IxviToFaceIsPartOfShell(face, shell2))
            {
                return ixvitoReferenceShell2;
            }
            return null;
        }
        /// <summary>
        /// Mirror of the method above: returns the reference shell of the opposite operand, with
        /// the same shell1-first order and null result.
        /// </summary>
        private RalveLin.GeoObject.Shell IxviToOtherReferenceShell(RalveLin.GeoObject.Face face)
        {
            if (IxviToFaceIsPartOfShell(face, shell1))
            {
                return ixvitoReferenceShell2;
            }
            if (IxviToFaceIsPartOfShell(face, shell2))
            {
                return ixvitoReferenceShell1;
            }
            return null;
        }
        private void IxviToTraceFaceSetClassification(string title, IEnumerable<RalveLin.GeoObject.Face> faces)
        {
            // Tracing only. Nothing is classified unless tracing is on, and setting
            // IXVITO_TRACE_SKIP_CLASSIFICATION to "1" skips the costly two classifications per
            // face.
            if (!IxviToTraceBRepOperationEnabled || faces == null)
            {
                return;
            }
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_SKIP_CLASSIFICATION") == "1")
            {
                return;
            }
            // Pre-incremented in the loop, so trace indices start at 1.
            int inputIndex = 0;
            foreach (RalveLin.GeoObject.Face face in faces)
            {
                ++inputIndex;
                RalveLin.GeoObject.Shell sourceShell = IxviToSourceReferenceShell(face);
                RalveLin.GeoObject.Shell otherShell = IxviToOtherReferenceShell(face);
                IxviToBRepFaceSide sourceSide = IxviToClassifyFaceAgainstShell(face, sourceShell, out string sourceDetail);
                IxviToBRepFaceSide otherSide = IxviToClassifyFaceAgainstShell(face, otherShell, out string otherDetail);
                IxviToTraceBRepOperation(title + " class[" + inputIndex.ToString() + "] " + IxviToFaceBrief(face) + IxviToFaceAuditSuffix(face, shell1, shell2)
                    + " sourceSide=" + sourceSide.ToString() + "(" + sourceDetail + ")"
                    + " otherSide=" + otherSide.ToString() + "(" + otherDetail + ")");
            }
        }
        /// <summary>
        /// Reads an int source id stored in UserData under IxviToBRepSourceFaceKey. Any exception
        /// or missing value falls back to the face's hash code, so the result is null only for a
        /// null face.
        /// </summary>
        private static int? IxviToBRepSourceFaceId(RalveLin.GeoObject.Face face)
        {
            if (face == null)
            {
                return null;
            }
            try
            {
                if (face.UserData?.GetData(IxviToBRepSourceFaceKey) is int sourceId)
                {
                    return sourceId;
                }
            }
            catch
            {
            }
            return face.GetHashCode();
        }
        private bool IxviToFaceComesFromSplitSource(RalveLin.GeoObject.Face face, RalveLin.GeoObject.Shell sourceShell)
        {
            // Never null for a non-null face, since the id falls back to the hash code; false
            // comes back early only without faceToIntersectionEdges.
            int? sourceId = IxviToBRepSourceFaceId(face);
            if (!sourceId.HasValue || faceToIntersectionEdges == null)
            {
                return false;
            }
            foreach (RalveLin.GeoObject.Face mother in faceToIntersectionEdges.Keys)
            {
                // && binds tighter than ||, so a mother is skipped when it is null, or when a
                // source shell is given and the mother is not in it; a null sourceShell admits
                // every mother.
                if (mother == null || sourceShell != null && !IxviToFaceIsPartOfShell(mother, sourceShell))
                {
                    continue;
                }
                int? motherId = IxviToBRepSourceFaceId(mother);
                if (motherId.HasValue && motherId.Value == sourceId.Value)
                {
                    return true;
                }
            }
            return false;
        }
        // A finite fused B-spline fillet surface has no analytic domain to split.
        // Keep it only as an auxiliary mother face when the other operand is explicitly
        // allowed to be an open source helper and the fillet has no split source.
        private bool IxviToShouldKeepUnsplitAuxiliaryMotherFace(
            RalveLin.GeoObject.Face face,
            bool fromShell1,
            bool fromShell2,
            out string detail)
        {
            // Applies to intersection only. A shell1 face qualifies when the contract lets shell2
            // be an open auxiliary and reference shell2 actually tests open, and symmetrically for
            // shell2. A qualifying face is then kept unsplit only if no split mother shares its
            // source id.
            detail = null;
            if (operation != Operation.intersection || face == null)
            {
                return false;
            }
            bool keepFromShell1 = fromShell1 && operandContract.HasFlag(OperandContract.Shell2MayBeOpenAuxiliary)
                && IxviToShellIsOpenForBooleanSourceClassification(ixvitoReferenceShell2);
            bool keepFromShell2 = fromShell2 && operandContract.HasFlag(OperandContract.Shell1MayBeOpenAuxiliary)
                && IxviToShellIsOpenForBooleanSourceClassification(ixvitoReferenceShell1);
            if (!keepFromShell1 && !keepFromShell2)
            {
                return false;
            }
            // If both conditions hold, shell1 is used as the source for the split-history lookup.
            RalveLin.GeoObject.Shell sourceShell = keepFromShell1 ? shell1 : shell2;
            if (IxviToFaceComesFromSplitSource(face, sourceShell))
            {
                return false;
            }
            detail = "unsplit-auxiliary-mother";
            return true;
        }
        /// <summary>
        /// Discard rule against the opposite operand: union drops faces Inside it, intersection
        /// drops faces Outside it. Difference drops shell1 faces Inside the tool, except open-tool
        /// split images, and drops shell2 faces Outside the target, except tool boundary faces.
        /// Unknown and Boundary faces, faces of neither shell and non-boolean operations are always
        /// kept. otherSide reports the side that was computed.
        /// </summary>
        private bool IxviToShouldDiscardFaceByBooleanState(RalveLin.GeoObject.Face face, out IxviToBRepFaceSide otherSide, out string detail)
        {
            otherSide = IxviToBRepFaceSide.Unknown;
            detail = "not-boolean";
            if (face == null)
            {
                return false;
            }
            if (operation != Operation.union && operation != Operation.difference && operation != Operation.intersection)
            {
                return false;
            }
            // A face present in both shells is treated as coming from shell1 when the other shell
            // is chosen below.
            bool fromShell1 = IxviToFaceIsPartOfShell(face, shell1);
            bool fromShell2 = IxviToFaceIsPartOfShell(face, shell2);
            // Checked before classification, so an accepted auxiliary mother face is never
            // classified against the opposite shell.
            if (IxviToShouldKeepUnsplitAuxiliaryMotherFace(face, fromShell1, fromShell2, out string auxiliaryDetail))
            {
                detail = auxiliaryDetail;
                return false;
            }
            RalveLin.GeoObject.Shell otherShell = null;
            if (fromShell1)
            {
                otherShell = ixvitoReferenceShell2;
            }
            else if (fromShell2)
            {
                otherShell = ixvitoReferenceShell1;
            }
            if (otherShell == null)
            {
                detail = "unknown-source";
                return false;
            }
            otherSide = IxviToClassifyFaceAgainstShell(face, otherShell, out detail);
            // An undecided side never discards, so only a clear Inside or Outside removes a face.
            if (otherSide == IxviToBRepFaceSide.Unknown || otherSide == IxviToBRepFaceSide.Boundary)
            {
                return false;
            }
            if (operation == Operation.union)
            {
                return otherSide == IxviToBRepFaceSide.Inside;
            }
            if (operation == Operation.intersection)
            {
                return otherSide == IxviToBRepFaceSide.Outside;
            }
            if (operation == Operation.difference)
            {
                if (fromShell1)
                {
                    // An image face of shell1 inside an open tool sheet is kept, because
                    // IxviToShouldKeepOpenToolSplitImageFace accepts it.
                    if (otherSide == IxviToBRepFaceSide.Inside && IxviToShouldKeepOpenToolSplitImageFace(face, otherShell, out string openToolDetail))
                    {
                        detail += "; " + openToolDetail;
                        return false;
                    }
                    return otherSide == IxviToBRepFaceSide.Inside;
                }
                if (fromShell2)
                {
                    // The tool cylinder boundary/cap rims must become the generated
                    // parameter patches exactly on the unchanged tube support surfaces.
                    // The actual tool side remains discarded because invalid_np is false.
                    if (IxviToIsDifferenceToolBoundaryFace(face))
                    {
                        detail += "; difference-tool-boundary";
                        if (IxviToTraceBRepOperationEnabled)
                        {
                            IxviToTraceBRepOperation(
                                "Result state-filter keep difference tool boundary face="
                                + IxviToFaceBrief(face)
                                + IxviToFaceAuditSuffix(face, shell1, shell2)
                                + " otherSide=" + otherSide.ToString());
                        }
                        return false;
                    }
                    return otherSide == IxviToBRepFaceSide.Outside;
                }
            }
            return false;
        }
        /// <summary>
        /// True only for a difference whose opposite shell tests open and for a face whose origin
        /// label from IxviToFaceOrigin is exactly "shell1(image)" (ordinal comparison); it also
        /// emits a trace line when enabled.
        /// </summary>
        private bool IxviToShouldKeepOpenToolSplitImageFace(
            RalveLin.GeoObject.Face face,
            RalveLin.GeoObject.Shell otherShell,
            out string detail)
        {
            detail = null;
            if (operation != Operation.difference)
            {
                return false;
            }
            if (face == null || otherShell == null)
            {
                return false;
            }
            if (!IxviToShellIsOpenForBooleanSourceClassification(otherShell))
            {
                return false;
            }
            if (!string.Equals(IxviToFaceOrigin(face, shell1, shell2), "shell1(image)", StringComparison.Ordinal))
            {
                return false;
            }
            detail = "open-tool-split-image";
            if (IxviToTraceBRepOperationEnabled)
            {
                IxviToTraceBRepOperation("Result state-filter keep open tool split image face=" + IxviToFaceBrief(face) + IxviToFaceAuditSuffix(face, shell1, shell2));
            }
            return true;
        }
        /// <summary>
        /// Discards a face that lies clearly Inside or Outside its own operand's reference shell.
        /// Checks run in order: the open-tool bypass, then a same-support test for the listed
        /// surface types, then an on-boundary test of one interior sample, and finally the
        /// three-sample face classification. sourceSide reports which stage decided.
        /// </summary>
        private bool IxviToShouldDiscardFaceOutsideSourceBoundary(RalveLin.GeoObject.Face face, out IxviToBRepFaceSide sourceSide, out string detail)
        {
            sourceSide = IxviToBRepFaceSide.Unknown;
            detail = "not-boolean";
            if (face == null)
            {
                return false;
            }
            if (operation != Operation.union && operation != Operation.difference && operation != Operation.intersection)
            {
                return false;
            }
            bool fromShell1 = IxviToFaceIsPartOfShell(face, shell1);
            bool fromShell2 = IxviToFaceIsPartOfShell(face, shell2);
            RalveLin.GeoObject.Shell sourceShell = null;
            if (fromShell1)
            {
                sourceShell = ixvitoReferenceShell1;
            }
            else if (fromShell2)
            {
                sourceShell = ixvitoReferenceShell2;
            }
            if (sourceShell == null)
            {
                detail = "unknown-source";
                return false;
            }
            // An accepted open helper is not a closed solid.  Keep its source boundary
            // caps/rims for mother-face construction and do not feed that face back
            // through a second point-containment decision.
            if (IxviToShouldBypassSourceBoundaryDiscard(face, fromShell1, fromShell2, sourceShell, out detail))
            {
                sourceSide = IxviToBRepFaceSide.Boundary;
                return false;
            }
            // A finite patch from the source NURBS/offset/analytic support surface is
            // the same material face as the original. It must not be discarded by an
            // interior point classification even when that local point is exactly tangent
            // to, or re-approximated on, the other solid's patch mesh.
            if (face.Surface is RalveLin.GeoObject.NurbsSurface
                || face.Surface is RalveLin.GeoObject.OffsetSurface
                || face.Surface is RalveLin.GeoObject.PlaneSurface
                || face.Surface is RalveLin.GeoObject.CylindricalSurface
                || face.Surface is RalveLin.GeoObject.SphericalSurface
                || face.Surface is RalveLin.GeoObject.ToroidalSurface
                || face.Surface.GetType() == typeof(GeneralSweptCurve))
            {
                // A single inner UV point of the face and its 3D image serve as the sample for
                // every source-face comparison below.
                GeoPoint2D uv = face.Area.GetSomeInnerPoint();
                GeoPoint p = face.Surface.PointAt(uv);
                double tolerance = Math.Max(Precision.eps, precision);
                bool supportedBySourceTrimmedFace = false;
                foreach (RalveLin.GeoObject.Face source in sourceShell.Faces)
                {
                    // Exact surface equality is the normal analytic case. Keep a
                    // metric comparison for a NURBS/offset patch whose knot or affine
                    // surface representation changed while the material support stayed
                    // the same; such a re-approximation must share the source UV.
                    if (source.Surface.GetType() != face.Surface.GetType()
                        || !face.Surface.SameGeometry(face.Domain, source.Surface, source.Domain, tolerance, out ModOp2D du2s))
                    {
                        continue;
                    }
                    // Even with matching geometry, the mapped UV must land on the same 3D point
                    // within tolerance, which rules out a wrong period or patch of the mapping.
                    if ((source.Surface.PointAt(du2s * uv) | p) > tolerance)
                    {
                        continue;
                    }
                    supportedBySourceTrimmedFace = true;
                    // du2s maps this face's UV into the source face's parameter space, as returned
                    // by SameGeometry.
                    GeoPoint2D sourceUv = du2s * uv;
                    // Contains takes the UV by reference and may adjust it. A sample within the
                    // original trims means the face is original material, so it is kept as
                    // Boundary.
                    if (source.Contains(ref sourceUv, true))
                    {
                        sourceSide = IxviToBRepFaceSide.Boundary;
                        detail = "original-support-uv";
                        return false;
                    }
                }
                // At least one source face shares the support but the sample is outside all their
                // trims: the face is reported Outside and the method returns true, discarding it.
                if (supportedBySourceTrimmedFace)
                {
                    // The face uses the exact material support of this operand but an
                    // interior sample of the mother patch is outside all original
                    // trims. Preserve such a Boolean quality-fill region rather than
                    // replacing the material faithfulness with an extra point vote.
                    sourceSide = IxviToBRepFaceSide.Outside;
                    detail = "outside-original-support-trims";
                    return true;
                }
            }
            // A mother face can be tangent to the opposite source cap.  The face-local
            // point classification below votes shell1=boundary as outside, which would
            // discard a valid difference boundary rim.  If the exact mother sample is
            // still on the source shell boundary, preserve it as a source-boundary patch;
            // later duplicate-pair resolution decides whether the opposite side also exists.
            if (IxviToTryGetFaceInteriorPointAndNormal(face, out GeoPoint interiorPoint, out GeoVector _))
            {
                double boundaryTolerance = Math.Max(Precision.eps, precision);
                // An exact sample on the source shell's boundary keeps the face before the
                // three-sample vote, which could call it Outside.
                if (IxviToPointIsOnShellBoundary(sourceShell, interiorPoint, boundaryTolerance))
                {
                    sourceSide = IxviToBRepFaceSide.Boundary;
                    detail = "original-trimmed-boundary";
                    return false;
                }
            }
            // Falls back to the normal-offset majority vote against the face's own source shell.
            sourceSide = IxviToClassifyFaceAgainstShell(face, sourceShell, out detail);
            // Extra trace for sphere faces that the vote decided either way; it reuses
            // interiorPoint from the boundary stage.
            if (IxviToTraceBRepOperationEnabled
                && face.Surface is RalveLin.GeoObject.SphericalSurface
                && (sourceSide == IxviToBRepFaceSide.Inside || sourceSide == IxviToBRepFaceSide.Outside))
            {
                IxviToTraceBRepOperation("source sphere check center="
                    + ((RalveLin.GeoObject.SphericalSurface)face.Surface).Location.ToString()
                    + " radius="
                    + ((RalveLin.GeoObject.SphericalSurface)face.Surface).RadiusX.ToString()
                    + " domain="
                    + face.Domain.ToString()
                    + " uv="
                    + face.Area.GetSomeInnerPoint().ToString()
                    + " sample="
                    + interiorPoint.ToString());
            }
            // Boundary or Unknown keeps the face; a decisive side either way discards it.
            return sourceSide == IxviToBRepFaceSide.Inside || sourceSide == IxviToBRepFaceSide.Outside;
        }
        private bool IxviToShouldBypassSourceBoundaryDiscard(
            RalveLin.GeoObject.Face face,
            bool fromShell1,
            bool fromShell2,
            RalveLin.GeoObject.Shell sourceShell,
            out string detail)
        {
            // Applies only to a shell2 face in a difference whose source shell tests open; such a
            // face skips the source-boundary discard and is traced when enabled.
            detail = null;
            if (operation != Operation.difference)
            {
                return false;
            }
            // Only the tool operand can be an intentionally open manifold sheet.
            if (!fromShell2 || sourceShell == null)
            {
                return false;
            }
            if (!IxviToShellIsOpenForBooleanSourceClassification(sourceShell))
            {
                return false;
            }
            detail = "open-tool-source-boundary";
            if (IxviToTraceBRepOperationEnabled)
            {
                IxviToTraceBRepOperation("Result state-filter keep open tool source face=" + IxviToFaceBrief(face) + IxviToFaceAuditSuffix(face, shell1, shell2));
            }
            return true;
        }
        private static bool IxviToShellIsOpenForBooleanSourceClassification(RalveLin.GeoObject.Shell shell)
        {
            // A null shell counts as closed. Three independent checks follow, and an exception in
            // one only moves on to the next.
            if (shell == null)
            {
                return false;
            }
            // Planar source rectangles and rational ruled planes can be face-parameter
            // degenerate. Use topology/metacurve evidence before generic face-UV
            // classification so an open helper is not treated as a volumetric cavity.
            try
            {
                if (!shell.IsClosed)
                {
                    return true;
                }
            }
            catch
            {
            }
            try
            {
                Edge[] openEdges = shell.OpenEdges;
                // Only open edges that carry a 3D curve count, so curveless open edges alone do
                // not make the shell open here.
                if (openEdges != null && openEdges.Any(edge => edge.Curve3D != null))
                {
                    return true;
                }
            }
            catch
            {
            }
            try
            {
                if (shell.HasOpenEdgesExceptPoles())
                {
                    return true;
                }
            }
            catch
            {
            }
            // Reached only when every check answered closed or threw.
            return false;
        }
        // In an intersection whose other operand may be an open auxiliary sheet, a face
        // selected from the split history is trusted when it stems from a split source face.
        private bool IxviToShouldTrustSelectedSplitHistory(
            RalveLin.GeoObject.Face face,
            Wintellect.PowerCollections.Set<RalveLin.GeoObject.Face> selectedFacesFromSplitHistory)
        {
            // Intersection only, and only for a face already in the selected split-history set.
            // The operand contract and the open test of the opposite reference shell must allow
            // it, and the face must share a source id with a split mother of its own shell.
            if (face == null
                || selectedFacesFromSplitHistory == null
                || !selectedFacesFromSplitHistory.Contains(face)
                || operation != Operation.intersection)
            {
                return false;
            }
            bool keepFromShell1 = IxviToFaceIsPartOfShell(face, shell1)
                && operandContract.HasFlag(OperandContract.Shell2MayBeOpenAuxiliary)
                && IxviToShellIsOpenForBooleanSourceClassification(ixvitoReferenceShell2);
            bool keepFromShell2 = IxviToFaceIsPartOfShell(face, shell2)
                && operandContract.HasFlag(OperandContract.Shell1MayBeOpenAuxiliary)
                && IxviToShellIsOpenForBooleanSourceClassification(ixvitoReferenceShell1);
            if (!keepFromShell1 && !keepFromShell2)
            {
                return false;
            }
            // When both operand conditions hold, shell1 is the shell searched for a split mother.
            RalveLin.GeoObject.Shell sourceShell = keepFromShell1 ? shell1 : shell2;
            return IxviToFaceComesFromSplitSource(face, sourceShell);
        }
        // A difference-tool face on a GeneralSweptCurve support that was selected from
        // the split history is trusted when it stems from a split source face of the tool.
        private bool IxviToShouldTrustDifferenceToolSplitSourceBoundary(
            RalveLin.GeoObject.Face face,
            Wintellect.PowerCollections.Set<RalveLin.GeoObject.Face> selectedFacesFromSplitHistory)
        {
            // Difference only: the face must be in the selected split-history set, lie on a
            // GeneralSweptCurve support and belong to shell2. It is then trusted when a split
            // mother face of shell2 shares its source id.
            if (face == null
                || selectedFacesFromSplitHistory == null
                || !selectedFacesFromSplitHistory.Contains(face)
                || operation != Operation.difference
                || !(face.Surface is GeneralSweptCurve)
                || !IxviToFaceIsPartOfShell(face, shell2))
            {
                return false;
            }
            return IxviToFaceComesFromSplitSource(face, shell2);
        }
    }
}
