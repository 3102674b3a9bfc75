/*
 * Replaces a temporary calculation rail edge on result faces with an existing boundary edge taken
 * from other faces of the same result. The method first collects the faces whose edges include the
 * temporary rail. It then scans the edges of the remaining faces, scores each one that matches the
 * rail's endpoints or lies along its curve, and keeps the lowest score. The chosen edge's curve is
 * projected onto every owning face's surface before any edge is swapped, after which the rail is
 * replaced on each owner and the replacement is registered. A trace callback, when set, records
 * each decision.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin;

public partial class BRepOperation : OctTree<BRepItem>
{
   private sealed partial class CalculationRailResolver
   {
      internal bool TryReplaceCalculationRail(Edge temporaryRail,
         IEnumerable<GeoObject.Face>? resultFaces, string stage, out Edge? officialRail)
      {
         // Assigned first so the early validation return leaves the out value defined; later
         // failure returns may already hold a selected edge.
         officialRail = null;
         // Both vertices and the 3D curve are read unconditionally below, so a rail missing any of
         // them is refused before any work.
         if (temporaryRail?.Curve3D == null || temporaryRail.Vertex1 == null ||
             temporaryRail.Vertex2 == null || !IsCalculationRail(temporaryRail))
            return false;
         // Null faces are dropped and duplicates collapsed, so a face passed twice is neither
         // scanned nor edited twice; a null sequence becomes an empty list.
         var resultFaceList = resultFaces?.Where(face => face != null).Distinct()
            .ToList() ?? [];
         List<GeoObject.Face> helperOwners = [];
         foreach (var face in resultFaceList)
            if (face.AllEdges.Any(edge => edge == temporaryRail))
               helperOwners.Add(face);
         // With no owning face there is no edge to swap, so the rail is only registered with a
         // null replacement under a stage name suffixed "-unowned".
         if (helperOwners.Count == 0)
            return RegisterCalculationRailReplacement(temporaryRail, null, resultFaceList,
               stage + "-unowned");
         // All matching uses twenty times the endpoint tolerance; for example, a tolerance of 1e-6
         // gives a hint of 2e-5. The variables below hold the best candidate's score and the data
         // needed after the scan.
         var endpointHint = endpointTolerance * 20.0;
         var bestPhysicalError = double.MaxValue;
         var preserveCalculationOrientation = true;
         var exactPhysicalEndpoints = false;
         var sameCurve = false;
         var helperIntervalStart = double.NaN;
         var helperIntervalEnd = double.NaN;
         GeoObject.Face? acceptedOwner = null;
         // Candidates come only from faces that do not own the rail, since an owner's own edges
         // are what is being replaced.
         foreach (var candidateOwner in resultFaceList)
            if (!helperOwners.Contains(candidateOwner))
               foreach (var candidateRail in candidateOwner.AllEdges)
               {
                  // Skips the rail itself, other calculation rails, edges lacking curve or
                  // vertices, and edges that already have both a primary and a secondary face.
                  if (candidateRail?.Curve3D == null ||
                      candidateRail.Vertex1 == null || candidateRail.Vertex2 == null ||
                      candidateRail == temporaryRail ||
                      IsCalculationRail(candidateRail) ||
                      candidateRail.PrimaryFace != null && candidateRail.SecondaryFace != null)
                     continue;
                  // Forward pairs Vertex1 with Vertex1 and Vertex2 with Vertex2, reverse pairs
                  // them crosswise, and each orientation takes its worse pair. Example: forward
                  // gaps of 1e-7 and 3e-5 give 3e-5, reverse gaps of 2e-3 and 1e-3 give 2e-3, so
                  // exactError is 3e-5.
                  var forwardError = Math.Max(
                     candidateRail.Vertex1.Position | temporaryRail.Vertex1.Position,
                     candidateRail.Vertex2.Position | temporaryRail.Vertex2.Position);
                  var reverseError = Math.Max(
                     candidateRail.Vertex1.Position | temporaryRail.Vertex2.Position,
                     candidateRail.Vertex2.Position | temporaryRail.Vertex1.Position);
                  var exactError = Math.Min(forwardError, reverseError);
                  // With a hint of 2e-5, that exactError of 3e-5 is not an exact match, so the
                  // candidate must instead qualify by lying along the curve.
                  var exactForward = double.IsFinite(exactError) &&
                                     exactError <= endpointHint;
                  var helperStart = double.NaN;
                  var helperEnd = double.NaN;
                  var maxCurveError = 0.0;
                  var curveFit = true;
                  var extrapolatedCurveFit = true;
                  var candidateExtrapolatedCurveFit = true;
                  var candidateStart = double.NaN;
                  var candidateEnd = double.NaN;
                  // Any exception from the curve queries marks the candidate as a bad fit, and it
                  // is skipped at the curveFit check.
                  try
                  {
                     helperStart =
                        temporaryRail.Curve3D.PositionOf(candidateRail.Vertex1.Position);
                     helperEnd =
                        temporaryRail.Curve3D.PositionOf(candidateRail.Vertex2.Position);
                     // The allowed slack outside the 0 to 1 parameter range shrinks as the curve
                     // grows. With a hint of 2e-5, a length of 10 gives 2e-6, while a length of
                     // 1e6 would give 2e-11 and is raised to the 1e-8 floor.
                     var helperCurveLength =
                        Math.Max(temporaryRail.Curve3D.Length, endpointHint);
                     var helperIntervalScale =
                        Math.Max(1e-08, endpointHint / helperCurveLength);
                     // True only if both candidate endpoints project onto the temporary curve
                     // within that widened range.
                     extrapolatedCurveFit = helperStart >=
                                            -helperIntervalScale &&
                                            helperStart <=
                                            1.0 + helperIntervalScale &&
                                            helperEnd >=
                                            -helperIntervalScale &&
                                            helperEnd <=
                                            1.0 + helperIntervalScale;
                     // Samples five points along the candidate, maps each onto the temporary curve
                     // and back. Any sample off the curve by more than the hint, or non-finite,
                     // rejects the candidate outright, while an out-of-range parameter only clears
                     // extrapolatedCurveFit.
                     foreach (var parameterFraction in
                              new[] { 0.0, 0.25, 0.5, 0.75, 1.0 })
                     {
                        var sourcePoint = candidateRail.Curve3D.PointAt(
                           parameterFraction);
                        var helperParameter =
                           temporaryRail.Curve3D.PositionOf(sourcePoint);
                        var helperPoint =
                           temporaryRail.Curve3D.PointAt(helperParameter);
                        var curveError = helperPoint | sourcePoint;
                        if (!double.IsFinite(helperParameter) ||
                            !double.IsFinite(curveError) ||
                            curveError > endpointHint)
                        {
                           curveFit = false;
                           break;
                        }

                        if (helperParameter <
                            -helperIntervalScale ||
                            helperParameter > 1.0 + helperIntervalScale)
                           extrapolatedCurveFit = false;
                        maxCurveError = Math.Max(maxCurveError, curveError);
                     }

                     // Repeats the test in the other direction: the temporary rail's endpoints are
                     // located on the candidate's curve with the candidate's own length-based
                     // slack.
                     candidateStart =
                        candidateRail.Curve3D.PositionOf(
                           temporaryRail.Vertex1.Position);
                     candidateEnd =
                        candidateRail.Curve3D.PositionOf(
                           temporaryRail.Vertex2.Position);
                     var candidateCurveLength =
                        Math.Max(candidateRail.Curve3D.Length, endpointHint);
                     var candidateIntervalScale =
                        Math.Max(1e-08, endpointHint / candidateCurveLength);
                     candidateExtrapolatedCurveFit =
                        candidateStart >=
                        -candidateIntervalScale &&
                        candidateStart <=
                        1.0 + candidateIntervalScale &&
                        candidateEnd >=
                        -candidateIntervalScale &&
                        candidateEnd <=
                        1.0 + candidateIntervalScale;
                     // Failures here only clear candidateExtrapolatedCurveFit rather than
                     // rejecting, because the candidate may still qualify as lying inside the
                     // temporary curve. Errors from both loops feed the same maxCurveError.
                     foreach (var parameterFraction in
                              new[] { 0.0, 0.25, 0.5, 0.75, 1.0 })
                     {
                        var helperPoint = temporaryRail.Curve3D.PointAt(
                           parameterFraction);
                        var sourceParameter =
                           candidateRail.Curve3D.PositionOf(helperPoint);
                        var sourcePoint =
                           candidateRail.Curve3D.PointAt(sourceParameter);
                        var curveError = sourcePoint | helperPoint;
                        if (!double.IsFinite(sourceParameter) ||
                            !double.IsFinite(curveError) ||
                            curveError > endpointHint ||
                            sourceParameter < -candidateIntervalScale ||
                            sourceParameter > 1.0 + candidateIntervalScale)
                        {
                           candidateExtrapolatedCurveFit = false;
                           break;
                        }

                        maxCurveError = Math.Max(maxCurveError, curveError);
                     }
                  }
                  catch
                  {
                     curveFit = false;
                  }

                  if (!curveFit)
                     continue;

                  // The smallest of the four cross endpoint gaps, so at least one end must
                  // coincide with a rail end for either non-exact case to qualify.
                  var candidateCurveMapError = Math.Min(
                     candidateRail.Vertex1.Position |
                     temporaryRail.Vertex1.Position,
                     Math.Min(
                        candidateRail.Vertex1.Position |
                        temporaryRail.Vertex2.Position,
                        Math.Min(
                           candidateRail.Vertex2.Position |
                           temporaryRail.Vertex1.Position,
                           candidateRail.Vertex2.Position |
                           temporaryRail.Vertex2.Position)));
                  // Candidate lies within the temporary curve's span. The 1e-9 minimum parameter
                  // width excludes a candidate that collapses to a single point on the curve.
                  var helperCurveFit =
                     !exactForward &&
                     double.IsFinite(candidateCurveMapError) &&
                     candidateCurveMapError <= endpointHint &&
                     double.IsFinite(helperStart) &&
                     double.IsFinite(helperEnd) &&
                     extrapolatedCurveFit &&
                     Math.Abs(helperEnd - helperStart) > 1e-09;
                  // Temporary rail lies within the candidate's span, the converse of the previous
                  // test.
                  var expandCandidate =
                     !exactForward &&
                     double.IsFinite(candidateCurveMapError) &&
                     candidateCurveMapError <= endpointHint &&
                     double.IsFinite(candidateStart) &&
                     double.IsFinite(candidateEnd) &&
                     candidateExtrapolatedCurveFit &&
                     Math.Abs(candidateEnd - candidateStart) > 1e-09;

                  // A candidate must satisfy at least one of the three cases. The trace is emitted
                  // only when the helper-side range test was what failed.
                  if (!exactForward && !helperCurveFit && !expandCandidate)
                  {
                     if (!extrapolatedCurveFit)
                        trace?.Invoke(
                           "calculation rail extrapolated derivative rejected stage=" +
                           stage +
                           " helper=" + temporaryRail.GetHashCode() +
                           " candidate=" + candidateRail.GetHashCode() +
                           " helperInterval=" + helperStart.ToString("G17") +
                           "/" +
                           helperEnd.ToString("G17") +
                           " candidateInterval=" +
                           candidateStart.ToString("G17") +
                           "/" +
                           candidateEnd.ToString("G17") +
                           " helperOnCandidate=" +
                           candidateExtrapolatedCurveFit +
                           " helperEnds=" +
                           temporaryRail.Vertex1.Position +
                           " -> " + temporaryRail.Vertex2.Position +
                           " candidateEnds=" +
                           candidateRail.Vertex1.Position +
                           " -> " + candidateRail.Vertex2.Position);
                     continue;
                  }

                  trace?.Invoke(
                     "calculation rail physical candidate stage=" + stage +
                     " helper=" + temporaryRail.GetHashCode() +
                     " candidate=" + candidateRail.GetHashCode() +
                     " helperOrigin=" +
                     IxviToGetRailOrigin(temporaryRail.Curve3D) +
                     " candidateOrigin=" +
                     IxviToGetRailOrigin(candidateRail.Curve3D) +
                     " exactEndpoints=" + exactForward +
                     " helperInterval=" + helperStart.ToString("G17") +
                     "/" + helperEnd.ToString("G17") +
                     " candidateInterval=" +
                     candidateStart.ToString("G17") + "/" +
                     candidateEnd.ToString("G17") +
                     " expandedPhysical=" + expandCandidate +
                     " anchorError=" + candidateCurveMapError.ToString("G17") +
                     " curveError=" + maxCurveError.ToString("G17") +
                     " owner=" + candidateOwner.GetHashCode());
                  // Exact matches score endpoint gap plus curve error. Non-exact matches add a
                  // full hint, and a second one when the rail lies inside the candidate. For
                  // example, an anchor of 1e-6 and a curve error of 2e-6 score 2.3e-5, or 4.3e-5
                  // when the rail lies inside the candidate.
                  var physicalError = exactForward
                     ? exactError + maxCurveError
                     : candidateCurveMapError + maxCurveError + endpointHint +
                       (expandCandidate
                          ? endpointHint
                          : 0.0);
                  // The strict comparison keeps the earlier candidate on ties and rejects a NaN
                  // score.
                  if (!(physicalError < bestPhysicalError))
                     continue;
                  bestPhysicalError = physicalError;
                  officialRail = candidateRail;
                  acceptedOwner = candidateOwner;
                  exactPhysicalEndpoints = exactForward;
                  // Compared with ==, and used only in the trace message below.
                  sameCurve = candidateRail.Curve3D == temporaryRail.Curve3D;
                  helperIntervalStart = helperStart;
                  helperIntervalEnd = helperEnd;
                  // For an exact match, orientation follows whichever endpoint pairing was closer.
                  // Otherwise it follows whether the candidate's ends map onto the rail in
                  // increasing parameter order.
                  preserveCalculationOrientation = exactForward
                     ? forwardError <= reverseError
                     : helperStart <= helperEnd;
               }

         if (officialRail == null)
         {
            trace?.Invoke("calculation rail has no existing physical boundary stage=" +
                          stage + " helper=" + temporaryRail.GetHashCode() +
                          " origin=" + IxviToGetRailOrigin(temporaryRail.Curve3D) +
                          " owners=" +
                          helperOwners.Count);
            // The owner edge dump runs only when tracing, since it exists solely to describe why
            // no match was found.
            if (trace != null)
               foreach (var helperOwner in helperOwners)
               {
                  trace(
                     "unresolved calculation rail owner helper=" +
                     temporaryRail.GetHashCode() + " owner=" +
                     helperOwner.GetHashCode() + " surface=" +
                     (helperOwner.Surface?.GetType().Name ?? "null") +
                     " edgeCount=" + helperOwner.AllEdges.Count());
                  var edgeIndex = 0;
                  foreach (var ownerEdge in helperOwner.AllEdges)
                  {
                     trace(
                        "unresolved owner boundary index=" + edgeIndex +
                        " hash=" + (ownerEdge?.GetHashCode().ToString() ??
                                    "null") + " helper=" + IsCalculationRail(ownerEdge) +
                        " family=" + IxviToGetCalculationRailFamily(ownerEdge?.Curve3D) +
                        " origin=" + IxviToGetRailOrigin(ownerEdge?.Curve3D) +
                        " curve=" + (ownerEdge?.Curve3D?.GetType().Name ?? "null") +
                        " p0=" + ownerEdge?.Curve3D?.StartPoint +
                        " p1=" + ownerEdge?.Curve3D?.EndPoint);
                     edgeIndex++;
                  }
               }

            return false;
         }

         trace?.Invoke(
            "calculation rail physical replacement selected stage=" + stage +
            " helper=" + temporaryRail.GetHashCode() + " official=" +
            officialRail.GetHashCode() + " helperOrigin=" +
            IxviToGetRailOrigin(temporaryRail.Curve3D) + " officialOrigin=" +
            IxviToGetRailOrigin(officialRail.Curve3D) + " exactEndpoints=" +
            exactPhysicalEndpoints + " sharedCurve=" + sameCurve +
            " helperInterval=" + helperIntervalStart.ToString("G17") + "/" +
            helperIntervalEnd.ToString("G17") + " helperEnds=" +
            temporaryRail.Vertex1.Position + " -> " + temporaryRail.Vertex2.Position +
            " officialEnds=" + officialRail.Vertex1.Position + " -> " +
            officialRail.Vertex2.Position + " candidateOwner=" +
            (acceptedOwner?.GetHashCode().ToString() ?? "null"));

         // All projections are computed before any face is edited, so a failed projection returns
         // false while every owner still holds the temporary rail.
         var physicalProjections =
            new Dictionary<GeoObject.Face, Curve2D.ICurve2D>();
         foreach (var helperOwner in helperOwners)
         {
            Curve2D.ICurve2D? physicalProjection = null;
            try
            {
               physicalProjection =
                  helperOwner.Surface.GetProjectedCurve(officialRail.Curve3D, 0);
            }
            catch
            {
            }

            if (physicalProjection == null)
            {
               trace?.Invoke(
                  "calculation rail physical projection failed stage=" + stage +
                  " helper=" + temporaryRail.GetHashCode() + " owner=" +
                  helperOwner.GetHashCode());
               return false;
            }

            physicalProjections[helperOwner] = physicalProjection;
         }

         // Owners are edited in list order. A failure returns at once, leaving owners earlier in
         // the list already switched to the official edge.
         foreach (var helperOwner in helperOwners)
            if (!helperOwner.ReplaceEdgeKnownDirection(
                   temporaryRail, officialRail, preserveCalculationOrientation, true,
                   double.PositiveInfinity, true,
                   physicalProjections[helperOwner], false))
            {
               trace?.Invoke(
                  "calculation rail physical replacement failed stage=" + stage +
                  " helper=" + temporaryRail.GetHashCode() + " owner=" +
                  helperOwner.GetHashCode());
               return false;
            }

         // Registration covers all result faces, not only the owners.
         var registryAccepted = RegisterCalculationRailReplacement(
            temporaryRail, officialRail, resultFaceList, stage);
         // Rechecks the owners afterwards, because ReplaceEdgeKnownDirection returning true is not
         // taken as proof that the rail is gone.
         var helperStillReferenced = helperOwners.Any(owner =>
            owner.AllEdges.Any(edge => edge == temporaryRail));
         var helperStillRegistered = IsCalculationRailRegistered(temporaryRail);
         trace?.Invoke(
            "calculation rail replaced by existing physical boundary and deleted stage=" +
            stage + " helper=" + temporaryRail.GetHashCode() + " official=" +
            officialRail.GetHashCode() + " owners=" + helperOwners.Count +
            " survivedTopology=" + helperStillReferenced +
            " survivedRegistry=" + helperStillRegistered);
         // Success requires that the registry accepted the replacement and that the rail is absent
         // from both the owners' edges and the registry.
         return registryAccepted && !helperStillReferenced && !helperStillRegistered;
      }
   }
}
