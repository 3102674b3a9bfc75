/*
 * Matches face edges to a pair of expected endpoints, orients curves to expected ends or to a
 * reference curve, and rebinds shared edges into faces together with their 2D curves. Most edge
 * searches score each edge's two vertices against the endpoints in both orders, keep the lower
 * order, retain the lowest-scoring edge and reject it above a tolerance read from a ref struct.
 * The edge-replacement helpers call RemapFacePreservingCurve3D before ReplaceEdgeKnownDirection,
 * and the stripe helpers always update a SectionEdge slot together with its SectionPCurve. Several
 * checks sample curves at 33 evenly spaced parameters and measure the worst distance to a surface
 * or curve. The remaining helpers pick rails or contacts by reference identity, classify loops and
 * format points or curves as text.
 */
using System;
using System.Collections.Generic;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin
{
  public partial class BRepOperation : OctTree<BRepItem>
  {
    /// <summary>
    /// Orients a clone of source to run from expectedStart to expectedEnd, choosing the order with
    /// the smaller sum of endpoint distances. Example: the start lies 0.1 from expectedEnd and the
    /// end 0.1 from expectedStart, while the direct sum is 2.0, so the clone is reversed and each
    /// end ends up 0.1 off.
    /// </summary>
    static ICurve IxviToFirmShared(ICurve source, GeoPoint expectedStart, GeoPoint expectedEnd, ref IxviToExactNameShare share)
    {
      if (source == null)
      {
        return null;
      }

      ICurve exact = source.Clone();
      double directScore = (exact.StartPoint | expectedStart) + (exact.EndPoint | expectedEnd);
      double reversedScore = (exact.StartPoint | expectedEnd) + (exact.EndPoint | expectedStart);
      if (reversedScore < directScore)
      {
        exact.Reverse();
      }

      // Written as a negated <= test so that a NaN distance also counts as a rejection; each end
      // must separately lie within directSectionTolerance.
      if (!((exact.StartPoint | expectedStart) <= share.directSectionTolerance) ||
        !((exact.EndPoint | expectedEnd) <= share.directSectionTolerance))
      {
        return null;
      }
      return exact;
    }

    /// <summary>
    /// Searches coonsFace.Edges and skips edges lacking a vertex. Each edge is scored by the better
    /// of the two vertex-order sums.
    /// </summary>
    static Edge IxviToFindP01P10P11P00SectionEdge(GeoPoint start, GeoPoint end, ref IxviToExactNameShare share, ref IxviToSpine01SourceJoint joint)
    {
      Edge best = null;
      double bestScore = double.MaxValue;
      foreach (Edge edge in joint.coonsFace.Edges)
      {
        if (edge?.Vertex1 == null || edge.Vertex2 == null)
        {
          continue;
        }
        double direct = (edge.Vertex1.Position | start) + (edge.Vertex2.Position | end);
        double reversed = (edge.Vertex1.Position | end) + (edge.Vertex2.Position | start);
        double score = Math.Min(direct, reversed);
        if (score < bestScore)
        {
          bestScore = score;
          best = edge;
        }
      }

      // The bound is twice the tolerance because the score adds two endpoint distances. With no
      // edges, bestScore stays MaxValue and the result is null.
      if (!(bestScore <= share.directSectionTolerance * 2d))
      {
        return null;
      }
      return best;
    }

    /// <summary>
    /// Takes provisional's orientation on coonsFace and flips it when the vertices of retained
    /// match provisional's only in swapped order. Returns true when this compensated flag differs
    /// from retained's orientation on oldStripeFace.
    /// </summary>
    static bool IxviToCorrected01SectionOrientation(Edge retained, Edge provisional, ref IxviToSpine01SourceJoint joint)
    {
      double direct = (retained.Vertex1.Position | provisional.Vertex1.Position) + (retained.Vertex2.Position | provisional.Vertex2.Position);
      double reversed = (retained.Vertex1.Position | provisional.Vertex2.Position) + (retained.Vertex2.Position | provisional.Vertex1.Position);
      bool isForward = provisional.Forward(joint.coonsFace);
      if (reversed < direct)
      {
        isForward = !isForward;
      }
      return isForward != retained.Forward(joint.oldStripeFace);
    }

    static bool IxviToReplaceSectionPreservingSurfaceCurve(Edge retained, Edge provisional, ref IxviToExactNameShare share, ref IxviToSpine01SourceJoint joint)
    {
      // Provisional's 2D curve on coonsFace becomes retained's trim there. Without it there is
      // nothing to remap, so the method returns false.
      ICurve2D order = provisional.Curve2D(joint.coonsFace)?.Clone();
      if (order == null)
      {
        return false;
      }

      double direct = (retained.Vertex1.Position | provisional.Vertex1.Position) + (retained.Vertex2.Position | provisional.Vertex2.Position);
      double reversed = (retained.Vertex1.Position | provisional.Vertex2.Position) + (retained.Vertex2.Position | provisional.Vertex1.Position);
      // Ties count as the same vertex order. When the order is swapped, the forward flag is
      // inverted so the 2D curve keeps its sense relative to retained's vertices.
      bool sameVertexOrder = direct <= reversed;
      bool forward = provisional.Forward(joint.coonsFace);
      if (!sameVertexOrder)
      {
        forward = !forward;
      }

      // Because of &&, the edge is replaced in coonsFace only after retained has been remapped
      // from oldStripeFace onto coonsFace with the given curve and direction. The replacement uses
      // twice the section tolerance, matching the summed-distance score.
      return retained.RemapFacePreservingCurve3D(joint.oldStripeFace, joint.coonsFace, order, forward) &&
        joint.coonsFace.ReplaceEdgeKnownDirection(provisional, retained, sameVertexOrder, true,
          share.directSectionTolerance * 2d, true, order, true);
    }

    /// <summary>
    /// Tests both slots by reference and independently, so a stripe holding oldSection in both
    /// slots gets both redirected. Each new pcurve is read from the shared edge on the stripe face
    /// so edge and pcurve stay paired. If neither slot matches, nothing changes.
    /// </summary>
    static void IxviToRedirectStripeSectionEdge(IxviToFilletStripeData stripe, Edge oldSection, ref IxviToExactSharedSection share)
    {
      if (ReferenceEquals(stripe.SectionEdge1, oldSection))
      {
        stripe.SectionEdge1 = share.exactSharedEdge;
        stripe.SectionPCurve1 = share.exactSharedEdge.Curve2D(stripe.StripeFace);
      }
      if (ReferenceEquals(stripe.SectionEdge2, oldSection))
      {
        stripe.SectionEdge2 = share.exactSharedEdge;
        stripe.SectionPCurve2 = share.exactSharedEdge.Curve2D(stripe.StripeFace);
      }
    }

    /// <summary>
    /// Returns the point at a fraction of arc length. lengths must hold cumulative lengths at the
    /// 33 parameters i/32, with lengths[32] as the total.
    /// </summary>
    internal static GeoPoint IxviToPointAtLength(ICurve curve, GeoPoint[] points, double[] lengths, double fraction)
    {
      double target = lengths[32] * fraction;
      int index = 1;
      // Stops at the first sample whose cumulative length reaches target; index never leaves
      // 1..32, so fractions above 1 clamp to the last segment.
      while (index < 32 && lengths[index] < target)
      {
        index++;
      }

      double segmentLength = lengths[index] - lengths[index - 1];
      double local = segmentLength > Precision.eps
        ? (target - lengths[index - 1]) / segmentLength
        : 0.0;
      // Linear interpolation inside the found segment. Example: total 10 and fraction 0.5 give
      // target 5; with lengths[15]=4.8 and lengths[16]=5.2, index is 16, local is 0.5 and the
      // parameter is 15.5/32. A zero-length segment uses local 0.
      double parameter = ((index - 1) + local) / 32.0;
      return curve.PointAt(parameter);
    }

    /// <summary>
    /// Scores an edge by the larger of its two vertex distances, so the worse end decides, and
    /// takes the better of the two vertex orders. Accepts only up to 20×cornerTolerance.
    /// </summary>
    static Edge IxviToRoundFrustumFindSectionEdge(Face face, GeoPoint startPoint, GeoPoint endPoint, ref IxviToRoundFrustumShare share)
    {
      Edge best = null;
      double bestScore = double.MaxValue;

      foreach (Edge edge in face.AllEdges)
      {
        if (edge?.Vertex1 == null || edge.Vertex2 == null)
          continue;

        double direct = Math.Max(edge.Vertex1.Position | startPoint, edge.Vertex2.Position | endPoint);
        double reversed = Math.Max(edge.Vertex1.Position | endPoint, edge.Vertex2.Position | startPoint);
        double score = Math.Min(direct, reversed);
        if (score < bestScore)
        {
          bestScore = score;
          best = edge;
        }
      }

      return bestScore <= share.cornerTolerance * 20.0 ? best : null;
    }

    /// <summary>
    /// Among collapsedWallFace edges whose ends pass 20×cornerTolerance, prefers the edge whose 3D
    /// curve best follows referenceCurve. Returns null when no edge passes the endpoint filter.
    /// </summary>
    static Edge IxviToRoundFrustumFindSectionEdge(GeoPoint startPoint, GeoPoint endPoint, ICurve referenceCurve,
      ref IxviToRoundFrustumShare share, ref IxviToCollapsedWallSupport collapsedSupport)
    {
      Edge best = null;
      double bestScore = double.MaxValue;
      double bestCurveError = double.MaxValue;

      foreach (Edge edge in collapsedSupport.collapsedWallFace.AllEdges)
      {
        if (edge?.Vertex1 == null || edge.Vertex2 == null)
          continue;

        double direct = Math.Max(edge.Vertex1.Position | startPoint, edge.Vertex2.Position | endPoint);
        double reversed = Math.Max(edge.Vertex1.Position | endPoint, edge.Vertex2.Position | startPoint);
        double score = Math.Min(direct, reversed);
        if (score > share.cornerTolerance * 20.0)
          continue;

        double curveError = 0.0;
        if (referenceCurve != null && edge.Curve3D != null)
        {
          // When the vertices match in swapped order, the edge curve is sampled from 1 down to 0
          // so that both curves are compared in the same direction.
          bool reversedOrientation = reversed < direct;
          double[] ratios = new double[] { 0.0, 0.125, 0.25, 0.375, 0.5, 0.625, 0.75, 0.875, 1.0 };
          foreach (double ratio in ratios)
          {
            double parameter = reversedOrientation ? 1.0 - ratio : ratio;
            // The curve error is the largest of nine point distances at parameter steps of 1/8.
            curveError = Math.Max(curveError, edge.Curve3D.PointAt(parameter) | referenceCurve.PointAt(ratio));
          }
        }

        // With referenceCurve or the edge curve null, curveError stays 0, so accepted edges tie
        // and the lowest endpoint score wins.
        if (curveError < bestCurveError || (curveError == bestCurveError && score < bestScore))
        {
          bestScore = score;
          bestCurveError = curveError;
          best = edge;
        }
      }

      return best;
    }

    /// <summary>
    /// Same worst-end scoring and 20×cornerTolerance bound, searched over curvedTransitionFace.
    /// </summary>
    static Edge IxviToRoundFrustumFindSectionEdge(GeoPoint startPoint, GeoPoint endPoint,
      ref IxviToRoundFrustumShare share, ref IxviToRoundFrustumTransitionFaces transitionFaces)
    {
      Edge best = null;
      double bestScore = double.MaxValue;

      foreach (Edge edge in transitionFaces.curvedTransitionFace.AllEdges)
      {
        if (edge?.Vertex1 == null || edge.Vertex2 == null)
          continue;

        double direct = Math.Max(edge.Vertex1.Position | startPoint, edge.Vertex2.Position | endPoint);
        double reversed = Math.Max(edge.Vertex1.Position | endPoint, edge.Vertex2.Position | startPoint);
        double score = Math.Min(direct, reversed);
        if (score < bestScore)
        {
          bestScore = score;
          best = edge;
        }
      }

      return bestScore <= share.cornerTolerance * 20.0 ? best : null;
    }

    static Edge IxviToMinimumFacePointSectionEdge(Face face, GeoPoint startPoint, GeoPoint endPoint,
      ref IxviToRoundFrustumShare share)
    {
      Edge best = null;
      double bestScore = double.MaxValue;

      foreach (Edge edge in face.AllEdges)
      {
        if (edge?.Vertex1 == null || edge.Vertex2 == null)
          continue;

        double direct = Math.Max(edge.Vertex1.Position | startPoint, edge.Vertex2.Position | endPoint);
        double reversed = Math.Max(edge.Vertex1.Position | endPoint, edge.Vertex2.Position | startPoint);
        double score = Math.Min(direct, reversed);
        if (score < bestScore)
        {
          bestScore = score;
          best = edge;
        }
      }

      return bestScore <= share.cornerTolerance * 20.0 ? best : null;
    }

    /// <summary>
    /// Applies the tolerance inside the loop, so only passing edges are ever kept. With no passing
    /// edge the result is null.
    /// </summary>
    static Edge IxviToCandidateSectionEdge(Face face, GeoPoint startPoint, GeoPoint endPoint,
      ref IxviToRoundFrustumShare share)
    {
      Edge best = null;
      double bestScore = double.MaxValue;

      foreach (Edge edge in face.AllEdges)
      {
        if (edge?.Vertex1 == null || edge.Vertex2 == null)
          continue;

        double direct = Math.Max(edge.Vertex1.Position | startPoint, edge.Vertex2.Position | endPoint);
        double reversed = Math.Max(edge.Vertex1.Position | endPoint, edge.Vertex2.Position | startPoint);
        double score = Math.Min(direct, reversed);
        if (score <= share.cornerTolerance * 20.0 && score < bestScore)
        {
          best = edge;
          bestScore = score;
        }
      }

      return best;
    }

    /// <summary>
    /// Same orientation and acceptance as the section version above, with the tolerance passed in
    /// explicitly.
    /// </summary>
    internal static ICurve IxviToCreateTolerantExactCurve(ICurve source, GeoPoint expectedStart, GeoPoint expectedEnd, double tolerance)
    {
      if (source == null)
        return null;

      ICurve exact = source.Clone();
      double direct = (exact.StartPoint | expectedStart) + (exact.EndPoint | expectedEnd);
      double reversed = (exact.StartPoint | expectedEnd) + (exact.EndPoint | expectedStart);
      if (reversed < direct)
        exact.Reverse();

      if ((exact.StartPoint | expectedStart) > tolerance || (exact.EndPoint | expectedEnd) > tolerance)
        return null;

      return exact;
    }

    /// <summary>
    /// Searches face.Edges with summed vertex distances and accepts up to 2×tolerance. Every edge
    /// is expected to have both vertices, since none are skipped here.
    /// </summary>
    internal static Edge IxviToFindOutlineSectionEdge(Face face, GeoPoint start, GeoPoint end, double tolerance)
    {
      if (face == null)
        return null;

      Edge best = null;
      double bestScore = double.MaxValue;
      foreach (Edge edge in face.Edges)
      {
        double direct = (edge.Vertex1.Position | start) + (edge.Vertex2.Position | end);
        double reversed = (edge.Vertex1.Position | end) + (edge.Vertex2.Position | start);
        double score = Math.Min(direct, reversed);
        if (score < bestScore)
        {
          bestScore = score;
          best = edge;
        }
      }

      if (!(bestScore <= tolerance * 2.0))
        return null;
      return best;
    }

    /// <summary>
    /// Same remap-then-replace sequence as the coons-face version, on preparedRail.exactPart.
    /// Retained geometry is moved off fillet.provisionalPart, and boundaryTolerance is used.
    /// </summary>
    static bool IxviToReplaceExactSideRailBatch(Edge sharedRail, Edge provisionalRail,
      ref IxviToSameSupportFillet fillet, ref IxviToPreparedTangentRail preparedRail)
    {
      if (sharedRail == null || provisionalRail == null)
        return false;

      double direct = (sharedRail.Vertex1.Position | provisionalRail.Vertex1.Position) +
        (sharedRail.Vertex2.Position | provisionalRail.Vertex2.Position);
      double reversed = (sharedRail.Vertex1.Position | provisionalRail.Vertex2.Position) +
        (sharedRail.Vertex2.Position | provisionalRail.Vertex1.Position);
      // Ties count as the same order; forward is flipped below when the order is swapped.
      bool sameVertexOrder = direct <= reversed;
      ICurve2D order = provisionalRail.Curve2D(preparedRail.exactPart)?.Clone();
      if (order == null)
        return false;

      bool forward = provisionalRail.Forward(preparedRail.exactPart);
      if (!sameVertexOrder)
        forward = !forward;

      return sharedRail.RemapFacePreservingCurve3D(fillet.provisionalPart,
        preparedRail.exactPart, order, forward) &&
        preparedRail.exactPart.ReplaceEdgeKnownDirection(provisionalRail, sharedRail,
          sameVertexOrder, true, fillet.boundaryTolerance, true, order, true);
    }

    /// <summary>
    /// Returns the rail stored with the matching support slot: Support1 gives
    /// TangentRailOnSupport1, Support2 gives TangentRailOnSupport2, and any other face gives null.
    /// </summary>
    static Edge IxviToViewpointSideRailOnSupport2(IxviToFilletStripeData stripe, Face support)
    {
      if (stripe == null || support == null)
        return null;
      if (ReferenceEquals(stripe.Support1, support))
        return stripe.TangentRailOnSupport1;
      if (ReferenceEquals(stripe.Support2, support))
        return stripe.TangentRailOnSupport2;
      return null;
    }

    /// <summary>
    /// Returns the rail of the opposite slot, meaning the rail lying on the support that is not
    /// commonSupport.
    /// </summary>
    static Edge IxviToViewpointSideRailOnCommonSupport(IxviToFilletStripeData stripe, Face commonSupport)
    {
      if (stripe == null || commonSupport == null)
        return null;
      if (ReferenceEquals(stripe.Support1, commonSupport))
        return stripe.TangentRailOnSupport2;
      if (ReferenceEquals(stripe.Support2, commonSupport))
        return stripe.TangentRailOnSupport1;
      return null;
    }

    /// <summary>
    /// Chooses the section whose nearer 3D end is closest to sourceVertex, with ties going to
    /// SectionEdge1. A section without a 3D curve scores MaxValue, so the other one wins; if both
    /// lack one, SectionEdge1 is returned.
    /// </summary>
    static Edge IxviToViewpointFindSharedWallSectionEdge(IxviToFilletStripeData stripe, Vertex sourceVertex)
    {
      if (stripe == null || sourceVertex == null)
        return null;

      double first = IxviToViewpointDistanceToSectionEndpoints(stripe.SectionEdge1, sourceVertex);
      double second = IxviToViewpointDistanceToSectionEndpoints(stripe.SectionEdge2, sourceVertex);
      return first <= second ? stripe.SectionEdge1 : stripe.SectionEdge2;
    }

    static double IxviToViewpointDistanceToSectionEndpoints(Edge section, Vertex sourceVertex)
    {
      if (section?.Curve3D == null)
        return double.MaxValue;
      return Math.Min(section.Curve3D.StartPoint | sourceVertex.Position,
        section.Curve3D.EndPoint | sourceVertex.Position);
    }

    /// <summary>
    /// Returns whichever end of the section's 3D curve lies closer to the support surface.
    /// </summary>
    internal static GeoPoint IxviToViewpointContactPoint(Edge section, Face support)
    {
      GeoPoint first = section.Curve3D.StartPoint;
      GeoPoint second = section.Curve3D.EndPoint;
      return support.Surface.GetDistance(first) <= support.Surface.GetDistance(second)
        ? first
        : second;
    }

    /// <summary>
    /// Extend the source side-rail arc just beyond the accepted contact.
    /// </summary>
    internal static ICurve IxviToViewpointExtendedSourceRail(Edge rail, GeoPoint contact, double extension, Face planarSupport = null)
    {
      if (rail?.Curve3D == null)
        return null;

      try
      {
        ICurve source = null;
        // On a planar support, the 3D curve is rebuilt from the rail's 2D curve on that plane, so
        // the extension follows the plane. Otherwise the rail's own 3D curve is cloned.
        if (planarSupport?.Surface is PlaneSurface)
        {
          ICurve2D projected = rail.Curve2D(planarSupport)?.Clone();
          if (projected != null)
          {
            source = planarSupport.Surface.Make3dCurve(projected);
          }
        }
        if (source == null)
        {
          source = rail.Curve3D.Clone();
        }
        if (source == null || source.Length <= Precision.eps)
        {
          return null;
        }

        // Converts the extension length into a parameter fraction of at least 0.0001. Example:
        // length 50 and extension 2 give 0.04.
        double fraction = Math.Max(extension / source.Length, 0.0001);
        bool contactAtStart = (source.StartPoint | contact) <= (source.EndPoint | contact);
        // Trims past the parameter range only at the contact end: a contact nearer the start gives
        // Trim(-0.04, 1), otherwise Trim(0, 1.04).
        source.Trim(contactAtStart ? -fraction : 0.0, contactAtStart ? 1.0 : 1.0 + fraction);
        return source;
      }
      catch
      {
        // Any exception raised while projecting, cloning or trimming yields null.
        return null;
      }
    }

    static void IxviToViewpointConsiderPole(GeoPoint candidate, ref IxviToViewpointWallCandidateArguments candidateArguments,
      ref IxviToViewpointWallEdgeArguments wallArguments, ref IxviToViewpointPoleSearch poleSearch)
    {
      // Rejects candidates more than 20×overrunTolerance off the common plane, or farther than
      // extension from either contact.
      double planeDistance = wallArguments.commonPlane.Surface.GetDistance(candidate);
      if (planeDistance > candidateArguments.overrunTolerance * 20.0)
        return;

      double firstContactDistance = candidate | wallArguments.firstContact;
      double secondContactDistance = candidate | wallArguments.secondContact;
      if (firstContactDistance > wallArguments.extension ||
        secondContactDistance > wallArguments.extension)
      {
        return;
      }

      double firstCurveDistance = wallArguments.firstRail.Curve3D.DistanceTo(candidate);
      double secondCurveDistance = wallArguments.secondRail.Curve3D.DistanceTo(candidate);
      // The score is the sum of the two contact distances; rail distances enter with weight 1e-6,
      // so they only settle near ties. The best result is kept across calls in poleSearch, whose
      // bestScore the caller seeds.
      double score = firstContactDistance + secondContactDistance +
        1.0e-6 * (firstCurveDistance + secondCurveDistance);
      if (score < poleSearch.bestScore)
      {
        poleSearch.bestScore = score;
        poleSearch.bestPole = candidate;
        poleSearch.found = true;
      }
    }

    static GeoPoint IxviToViewpointOtherContact(Face support, ref IxviToViewpointOtherContacts otherContacts)
    {
      // On the common plane the pole serves as the other contact; on any other support the stored
      // first contact does.
      return ReferenceEquals(support, otherContacts.commonPlane)
        ? otherContacts.pole
        : otherContacts.firstOtherContact;
    }

    static GeoPoint IxviToViewpointSecondOtherContact(Face support, ref IxviToViewpointOtherContacts otherContacts)
    {
      return ReferenceEquals(support, otherContacts.commonPlane)
        ? otherContacts.pole
        : otherContacts.secondOtherContact;
    }

    /// <summary>
    /// Runs three steps with 10×overrunTolerance each: prepare the exact boundary on the stripe
    /// face, prepare it on the transition face, then share the two prepared edges into one. A
    /// failing step sets reason from all three step reasons; steps not reached are still null
    /// there.
    /// </summary>
    static bool IxviToViewpointPrepareBoundaryFillet(IxviToFilletStripeData stripe, Edge sourceVertexSection,
      Face transitionFace, ICurve exactCurve, out Edge shared, out string reason, ref IxviToViewpointWallCandidateArguments candidateArguments)
    {
      shared = null;
      reason = null;
      string stripeReason = null;
      string transitionReason = null;
      string shareReason = null;
      Edge prepared;
      if (!PrepareExactBoundaryOnFaceForIxviTo(stripe.StripeFace, exactCurve,
        candidateArguments.overrunTolerance * 10.0, out prepared, out stripeReason))
      {
        reason = "stripe=" + stripeReason + " transition=" + transitionReason + " share=" + shareReason;
        return false;
      }
      Edge transitionSection;
      if (!PrepareExactBoundaryOnFaceForIxviTo(transitionFace, exactCurve,
        candidateArguments.overrunTolerance * 10.0, out transitionSection, out transitionReason))
      {
        reason = "stripe=" + stripeReason + " transition=" + transitionReason + " share=" + shareReason;
        return false;
      }
      if (!IxviToSharePreparedExactBoundary(stripe.StripeFace, prepared, transitionFace,
        transitionSection, exactCurve, candidateArguments.overrunTolerance * 10.0, out shared, out shareReason))
      {
        reason = "stripe=" + stripeReason + " transition=" + transitionReason + " share=" + shareReason;
        return false;
      }
      // The stripe is updated only after all three steps succeed. If neither slot holds
      // sourceVertexSection, the method still returns true and leaves the stripe unchanged.
      if (ReferenceEquals(stripe.SectionEdge1, sourceVertexSection))
      {
        stripe.SectionEdge1 = shared;
        stripe.SectionPCurve1 = shared.Curve2D(stripe.StripeFace);
      }
      else if (ReferenceEquals(stripe.SectionEdge2, sourceVertexSection))
      {
        stripe.SectionEdge2 = shared;
        stripe.SectionPCurve2 = shared.Curve2D(stripe.StripeFace);
      }
      return true;
    }

    /// <summary>
    /// Lifts the section's 2D curve on the stripe face through the stripe surface. Returns null
    /// without a surface, section or 2D curve.
    /// </summary>
    static ICurve IxviToViewpointLoopCurve(IxviToFilletStripeData stripe, Edge section)
    {
      if (stripe?.StripeFace?.Surface == null || section == null)
        return null;
      ICurve2D order = section.Curve2D(stripe.StripeFace)?.Clone();
      if (order == null)
        return null;

      ICurve curve = new SurfaceCurve(stripe.StripeFace.Surface, order);
      if (section.Curve3D != null)
      {
        double direct = (curve.StartPoint | section.Curve3D.StartPoint) +
          (curve.EndPoint | section.Curve3D.EndPoint);
        double reversed = (curve.StartPoint | section.Curve3D.EndPoint) +
          (curve.EndPoint | section.Curve3D.StartPoint);
        // Reverses the lifted curve when its ends match the section's 3D curve only in swapped
        // order, so both run the same way.
        if (reversed < direct) curve.Reverse();
      }
      return curve;
    }

    /// <summary>
    /// Produces diagnostic text of the curve type and its endpoints.
    /// </summary>
    internal static string IxviToViewpointCurveText(ICurve curve)
    {
      if (curve == null)
        return "null";
      return curve.GetType().Name + " " + curve.StartPoint.ToString() + "->" + curve.EndPoint.ToString();
    }

    /// <summary>
    /// Same worst-end scoring as the frustum searches, with a wider bound of 40×collapsedTolerance.
    /// </summary>
    static Edge IxviToViewpointFindMatchingOutlineEdge(Face face, GeoPoint start, GeoPoint end, ref IxviToViewpointCollapsedArguments collapsedArguments)
    {
      Edge best = null;
      double bestScore = double.MaxValue;
      foreach (Edge edge in face.AllEdges)
      {
        if (edge?.Vertex1 == null || edge.Vertex2 == null)
          continue;

        double direct = Math.Max(edge.Vertex1.Position | start, edge.Vertex2.Position | end);
        double reversed = Math.Max(edge.Vertex1.Position | end, edge.Vertex2.Position | start);
        double score = Math.Min(direct, reversed);
        if (score < bestScore)
        {
          bestScore = score;
          best = edge;
        }
      }

      if (!(bestScore <= collapsedArguments.collapsedTolerance * 40.0))
        return null;
      return best;
    }

    /// <summary>
    /// Distance from point to the nearer vertex of the old section; both vertices must be present.
    /// </summary>
    static double IxviToDistanceToOldSection(GeoPoint point, ref IxviToOldSectionReplacement replacement)
    {
      return Math.Min(point | replacement.oldSection.Vertex1.Position, point | replacement.oldSection.Vertex2.Position);
    }

    /// <summary>
    /// Only cylinder or plane supports are added; a null face is ignored.
    /// </summary>
    static void IxviToAddCandidateSupport(Face support, ref IxviToCandidateSupports candidates)
    {
      if (support?.Surface is ICylinder || support?.Surface is PlaneSurface)
        candidates.candidateSupports.Add(support);
    }

    /// <summary>
    /// Measures each outline edge of the exact rectangle by the largest absolute surface distance
    /// over 33 samples, keeps the lowest, and rejects it above compoundAcceptance. Edges without a
    /// 3D curve are skipped.
    /// </summary>
    static Edge IxviToFindRectangleOutlineEdgeOnSupport(Face support, ref IxviToCompoundAcceptance acceptance,
      ref IxviToExactRectangle rectangle)
    {
      Edge best = null;
      double bestResidual = double.MaxValue;
      foreach (Edge edge in rectangle.exactRectangleFace.OutlineEdges)
      {
        if (edge?.Curve3D == null)
          continue;

        double residual = 0.0;
        for (int i = 0; i <= 32; i++)
        {
          residual = Math.Max(residual, Math.Abs(support.Surface.GetDistance(edge.Curve3D.PointAt(i / 32.0))));
        }
        if (residual < bestResidual)
        {
          bestResidual = residual;
          best = edge;
        }
      }

      if (!(bestResidual <= acceptance.compoundAcceptance))
        return null;
      return best;
    }

    /// <summary>
    /// Nine significant digits per coordinate, separated by commas.
    /// </summary>
    internal static string IxviToViewpointPoint(GeoPoint point)
    {
      return point.x.ToString("G9") + "," + point.y.ToString("G9") + "," + point.z.ToString("G9");
    }

    static double IxviToViewpointCommonPlaneDistance(GeoPoint point, ref IxviToViewpointWallSearch wallSearch)
    {
      // Projects the point onto the common face's surface through its parameters and returns the
      // distance to that foot point.
      GeoPoint planePoint = wallSearch.commonFace.Surface.PointAt(wallSearch.commonFace.Surface.PositionOf(point));
      return point | planePoint;
    }

    /// <summary>
    /// G17 keeps enough digits for each double to round-trip.
    /// </summary>
    internal static string IxviToViewpointBoundingText(BoundingRect rectangle)
    {
      return rectangle.Left.ToString("G17") + "<->" + rectangle.Right.ToString("G17") + "," +
        rectangle.Bottom.ToString("G17") + "<->" + rectangle.Top.ToString("G17");
    }

    internal static bool IxviToViewpointCanOwnCellSide(Face face)
    {
      // Surface types accepted as owners of a cell side; a null face or surface gives false.
      return face?.Surface is PlaneSurface || face?.Surface is ICylinder || face?.Surface is SurfaceOfLinearExtrusion;
    }

    internal static bool IxviToViewpointCellShiftingCanOwn(Face face)
    {
      return face?.Surface is PlaneSurface || face?.Surface is ICylinder || face?.Surface is SphericalSurface ||
        face?.Surface is ToroidalSurface || face?.Surface is SurfaceOfLinearExtrusion || face?.Surface is RuledSurface ||
        face?.Surface is SurfaceOfRevolution || face?.Surface is CoonsBoundarySurface;
    }

    internal static bool IxviToViewpointSectionCanShare(Face face)
    {
      // GeneralSweptCurve is matched by exact type, so subclasses of it are not accepted, unlike
      // the is tests.
      return face?.Surface is PlaneSurface || face?.Surface is ICylinder || face?.Surface is SphericalSurface ||
        face?.Surface is ToroidalSurface || face?.Surface is SurfaceOfLinearExtrusion || face?.Surface is RuledSurface ||
        face?.Surface is SurfaceOfRevolution || face?.Surface?.GetType() == typeof(GeneralSweptCurve);
    }

    /// <summary>
    /// Classify one loop without changing it.
    /// </summary>
    static bool IxviToViewpointClassifyLoop(bool firstForward, out bool[] directions, out int changes, out double maximumGap,
      ref IxviToViewpointLoopSnapshot loopArguments)
    {
      // The out values are set before any early false return, so callers see partial results on
      // failure. The loop needs at least one edge.
      directions = new bool[loopArguments.loop.Length];
      changes = 0;
      maximumGap = 0.0;

      Edge first = loopArguments.loop[0];
      if (first?.Vertex1 == null || first.Vertex2 == null)
        return false;

      directions[0] = firstForward;
      if (first.Forward(loopArguments.face) != firstForward) changes++;
      // The walk starts at the first edge's start in the chosen direction, and termination holds
      // that start for the closing check.
      GeoPoint termination = firstForward ? first.Vertex1.Position : first.Vertex2.Position;
      GeoPoint previous = firstForward ? first.Vertex2.Position : first.Vertex1.Position;
      for (int i = 1; i < loopArguments.loop.Length; i++)
      {
        Edge edge = loopArguments.loop[i];
        if (edge?.Vertex1 == null || edge.Vertex2 == null)
          return false;

        double direct = previous | edge.Vertex1.Position;
        double reversed = previous | edge.Vertex2.Position;
        // Each next edge is oriented so that its vertex nearer previous comes first. The gap to
        // that vertex must be finite and within tolerance.
        bool sameDirection = direct <= reversed;
        double gap = sameDirection ? direct : reversed;
        if (!double.IsFinite(gap) || gap > loopArguments.tolerance)
          return false;

        directions[i] = sameDirection;
        // changes counts edges whose stored orientation on the face disagrees with the walk
        // direction; maximumGap tracks the worst joint.
        if (edge.Forward(loopArguments.face) != sameDirection) changes++;
        maximumGap = Math.Max(maximumGap, gap);
        previous = sameDirection ? edge.Vertex2.Position : edge.Vertex1.Position;
      }

      // The loop must close back to the first edge's start within tolerance.
      double closingGap = previous | termination;
      if (!double.IsFinite(closingGap) || closingGap > loopArguments.tolerance)
        return false;
      maximumGap = Math.Max(maximumGap, closingGap);
      return true;
    }

    /// <summary>
    /// Compares curve with the edge's 2D trim lifted through the face surface at 33 samples,
    /// reading the trim from 1 down to 0 when the edge is reversed on the face. residual is the
    /// worst distance.
    /// </summary>
    internal static bool IxviToCheckEdgeCurrentSurface(Edge edge, Face face, ICurve curve, out double residual)
    {
      residual = double.PositiveInfinity;
      if (edge == null || face?.Surface == null || curve == null)
        return false;

      Curve2D.ICurve2D order;
      bool forward;
      try
      {
        order = edge.Curve2D(face);
        forward = edge.Forward(face);
      }
      catch
      {
        // Errors while reading the trim return false with residual still infinite.
        return false;
      }
      if (order == null)
        return false;

      residual = 0.0;
      try
      {
        for (int i = 0; i <= 32; i++)
        {
          double ratio = i / 32.0;
          GeoPoint trim = curve.PointAt(ratio);
          GeoPoint surface = face.Surface.PointAt(order.PointAt(forward ? ratio : 1.0 - ratio));
          residual = Math.Max(residual, trim | surface);
        }
      }
      catch
      {
        residual = double.PositiveInfinity;
        return false;
      }
      return double.IsFinite(residual);
    }

    /// <summary>
    /// Orients a clone of candidate to reference by the worse endpoint distance rather than the
    /// sum. endpointResidual reports that worse distance for the chosen order.
    /// </summary>
    internal static bool IxviToCreatePreciseCurveOrder(ICurve candidate, ICurve reference, out ICurve oriented, out double endpointResidual)
    {
      oriented = null;
      endpointResidual = double.PositiveInfinity;
      if (candidate == null || reference == null)
        return false;

      try
      {
        double direct = Math.Max(candidate.StartPoint | reference.StartPoint,
          candidate.EndPoint | reference.EndPoint);
        double reversed = Math.Max(candidate.StartPoint | reference.EndPoint,
          candidate.EndPoint | reference.StartPoint);

        oriented = candidate.Clone();
        if (reversed < direct)
        {
          oriented.Reverse();
          endpointResidual = reversed;
        }
        else
        {
          endpointResidual = direct;
        }
        return double.IsFinite(endpointResidual);
      }
      catch
      {
        oriented = null;
        endpointResidual = double.PositiveInfinity;
        return false;
      }
    }

    /// <summary>
    /// Projects source into the owner surface's parameter space, then reverses the 2D curve if its
    /// lifted ends match the source ends only in swapped order.
    /// </summary>
    static bool IxviToProjectedCurveMatchesSource(Face owner, ICurve source,
      out Curve2D.ICurve2D projected, ref IxviToSplitWallTrimScratch trimScratch)
    {
      projected = null;
      if (owner?.Surface == null || source == null)
        return false;

      try
      {
        projected = owner.Surface.GetProjectedCurve(source, 0.0);
        if (projected == null)
          return false;

        GeoPoint first = owner.Surface.PointAt(projected.StartPoint);
        GeoPoint second = owner.Surface.PointAt(projected.EndPoint);
        double direct = Math.Max(first | source.StartPoint, second | source.EndPoint);
        double reversed = Math.Max(first | source.EndPoint, second | source.StartPoint);
        if (reversed < direct)
        {
          projected.Reverse();
          direct = reversed;
        }
        // Accepts only when both lifted ends lie within geometricTolerance of the source ends;
        // exceptions give false with projected null.
        return double.IsFinite(direct) && direct <= trimScratch.geometricTolerance;
      }
      catch
      {
        projected = null;
        return false;
      }
    }

    /// <summary>
    /// Worst surface distance of the curve over 33 samples must be finite and within
    /// geometricTolerance.
    /// </summary>
    static bool IxviToSurfaceReproducesCurve(ICurve curve, Face face, out double maximumResidual, ref IxviToSplitWallTrimScratch trimScratch)
    {
      maximumResidual = double.PositiveInfinity;
      if (curve == null || face?.Surface == null)
        return false;

      try
      {
        maximumResidual = 0.0;
        for (int i = 0; i <= 32; i++)
        {
          maximumResidual = Math.Max(maximumResidual, face.Surface.GetDistance(curve.PointAt(i / 32.0)));
        }
        return double.IsFinite(maximumResidual) && maximumResidual <= trimScratch.geometricTolerance;
      }
      catch
      {
        maximumResidual = double.PositiveInfinity;
        return false;
      }
    }

    static bool IxviToCombinedSideReproducesExactTrims(Face face, Curve2D.ICurve2D first, Curve2D.ICurve2D second,
      Curve2D.ICurve2D combined, out double maximumResidual, ref IxviToSplitWallTrimScratch trimScratch)
    {
      maximumResidual = double.PositiveInfinity;
      if (face?.Surface == null || first == null || second == null || combined == null)
        return false;

      try
      {
        // join is where first ends along combined, and it must lie strictly inside (0, 1) to give
        // two real pieces.
        double join = combined.PositionOf(first.EndPoint);
        if (!double.IsFinite(join) || join <= 0.0 || join >= 1.0)
          return false;

        maximumResidual = 0.0;
        for (int i = 0; i <= 32; i++)
        {
          double ratio = i / 32.0;
          GeoPoint firstPoint;
          if (ratio <= join)
          {
            // Each piece is stretched over its share of the combined range. Example: with join
            // 0.25, ratio 0.125 reads first at 0.5 and ratio 0.625 reads second at 0.5.
            double localRatio = ratio / join;
            firstPoint = face.Surface.PointAt(first.PointAt(localRatio));
          }
          else
          {
            double localRatio = (ratio - join) / (1.0 - join);
            firstPoint = face.Surface.PointAt(second.PointAt(localRatio));
          }
          GeoPoint combinedPoint = face.Surface.PointAt(combined.PointAt(ratio));
          maximumResidual = Math.Max(maximumResidual, firstPoint | combinedPoint);
        }
        return double.IsFinite(maximumResidual) && maximumResidual <= trimScratch.geometricTolerance;
      }
      catch
      {
        maximumResidual = double.PositiveInfinity;
        return false;
      }
    }

    /// <summary>
    /// Records a unit direction per vertex and creates the list on first use. Zero-length
    /// directions and null vertices are ignored; duplicates are kept.
    /// </summary>
    static void IxviToRegisterIgnoredTangencyVertex(Vertex vertex, GeoVector2D direction, ref IxviToRoundedStripeTangencies tangencies)
    {
      if (vertex == null || direction.Length == 0.0)
        return;

      List<GeoVector2D> directions;
      if (!tangencies.directions.TryGetValue(vertex, out directions))
        tangencies.directions[vertex] = directions = new List<GeoVector2D>();
      directions.Add(direction.Normalized);
    }
  }
}
