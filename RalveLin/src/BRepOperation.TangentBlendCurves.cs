/*
 * Static helpers for building the corner patches where blend stripes meet: orienting copied
 * curves, finding face edges whose endpoints or sampled points match a reference curve, swapping
 * edges for shared or exact ones, and building tangent-continuous cubic pcurves on support faces.
 * None of the helpers keep state of their own. Tolerances and working data come in through ref
 * scope structs such as CornerPatchContext and CommonCornerScope, so callers must fill the fields
 * a helper reads before calling it. Most lookups score every candidate by endpoint distances in
 * both orientations and keep the lowest score, then accept it only under a multiple of the scope
 * tolerance. The string helpers only format points, pcurves and edges as text.
 */
using System;
using RalveLin;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Substitutes;

namespace RalveLin;

public partial class BRepOperation : OctTree<BRepItem>
{
    /// <summary>
    /// Clones the curve unchanged, then reverses the clone if its endpoints sit closer to the given
    /// points in swapped order. Distances are summed over both ends and a tie keeps the original
    /// direction. Returns null for a null source.
    /// </summary>
    internal static ICurve CloneOriented( ICurve source, GeoPoint start, GeoPoint end )
    {
        if ( source == null ) return null;
        ICurve result = source.CloneModified( ModOp.Identity );
        double direct = ( result.StartPoint | start ) + ( result.EndPoint | end );
        double reverse = ( result.StartPoint | end ) + ( result.EndPoint | start );
        if ( reverse < direct ) result.Reverse();
        return result;
    }

    /// <summary>
    /// Builds a straight uv line on the support surface between the projections of start and end,
    /// plus the matching 3D SurfaceCurve. It succeeds only if the summed endpoint error, after
    /// choosing the better orientation, is at most twice endpointTolerance; any exception yields
    /// false with both outputs null.
    /// </summary>
    private static bool TryCreateSupportLine(
        Face support,
        GeoPoint start,
        GeoPoint end,
        out ICurve2D pcurve,
        out ICurve curve,
        ref CornerPatchContext tolerances )
    {
        pcurve = null;
        curve = null;
        if ( support?.Surface == null ) return false;
        try
        {
            GeoPoint2D startUv = support.Surface.PositionOf( start );
            GeoPoint2D endUv = support.Surface.PositionOf( end );
            // startUv is adjusted against the whole face extent, while endUv is adjusted against a
            // box holding only startUv, so the end is placed relative to the start before the
            // straight line joins them.
            SurfaceHelper.AdjustPeriodic( support.Surface, support.Area.GetExtent(), ref startUv );
            SurfaceHelper.AdjustPeriodic( support.Surface, new BoundingRect( new[] { startUv } ), ref endUv );
            pcurve = new Line2D( startUv, endUv );
            // The surface curve gets its own clone of the pcurve, so the reversal below has to be
            // applied to both objects to keep them aligned.
            curve = new SurfaceCurve( support.Surface, pcurve.Clone() );
            if ( curve == null ) return false;
            double direct = ( curve.StartPoint | start ) + ( curve.EndPoint | end );
            double reverse = ( curve.StartPoint | end ) + ( curve.EndPoint | start );
            if ( reverse < direct )
            {
                pcurve.Reverse();
                curve.Reverse();
                // After a swap the reversed cost is the one that now describes the curves, so it
                // is the one checked against the tolerance.
                direct = reverse;
            }
            return direct <= tolerances.endpointTolerance * 2.0;
        }
        catch
        {
            pcurve = null;
            curve = null;
            return false;
        }
    }

    /// <summary>
    /// Returns the face edge whose 3D curve endpoints best match start and end in either order,
    /// using the summed gap. The best edge is accepted only if that sum is at most four times
    /// endpointTolerance. Example: with a tolerance of 0.01, a best sum of 0.05 is rejected.
    /// </summary>
    private static Edge FindEdgeByEndpoints( Face face, GeoPoint start, GeoPoint end, ref CornerPatchContext tolerances )
    {
        Edge result = null;
        double best = double.MaxValue;
        if ( face == null ) return null;
        foreach ( Edge edge in face.Edges )
        {
            if ( edge?.Curve3D == null ) continue;
            double cost = Math.Min(
                ( edge.Curve3D.StartPoint | start ) + ( edge.Curve3D.EndPoint | end ),
                ( edge.Curve3D.StartPoint | end ) + ( edge.Curve3D.EndPoint | start ) );
            if ( cost < best )
            {
                best = cost;
                result = edge;
            }
        }
        return best <= tolerances.endpointTolerance * 4.0 ? result : null;
    }

    /// <summary>
    /// Picks the face edge that best reproduces exactEdge. Candidates must first pass a vertex
    /// check, with a summed endpoint gap of at most four times endpointTolerance in either order.
    /// Survivors are then ranked by endpoint cost plus the largest gap between seven sample points
    /// on exactEdge and their clamped projections onto the candidate. Returns null if no candidate
    /// passes the vertex check.
    /// </summary>
    private static Edge FindMatchingEdge( Face face, Edge exactEdge, ref CornerPatchContext tolerances )
    {
        if ( face == null || exactEdge?.Curve3D == null || exactEdge.Vertex1 == null || exactEdge.Vertex2 == null ) return null;
        Edge best = null;
        double bestCost = double.MaxValue;
        GeoPoint start = exactEdge.Vertex1.Position;
        GeoPoint end = exactEdge.Vertex2.Position;
        foreach ( Edge edge in face.Edges )
        {
            if ( edge?.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null ) continue;
            double direct = ( edge.Vertex1.Position | start ) + ( edge.Vertex2.Position | end );
            double reverse = ( edge.Vertex1.Position | end ) + ( edge.Vertex2.Position | start );
            double endpointCost = Math.Min( direct, reverse );
            if ( endpointCost > tolerances.endpointTolerance * 4.0 ) continue;

            double geometricCost = 0.0;
            // The samples are denser near both ends, where neighbouring edges that share vertices
            // differ first.
            foreach ( double t in new[] { 0.0, 0.125, 0.25, 0.5, 0.75, 0.875, 1.0 } )
            {
                GeoPoint referencePoint = exactEdge.Curve3D.PointAt( t );
                double local = edge.Curve3D.PositionOf( referencePoint );
                // A failed projection makes the candidate cost MaxValue, so it can only win when
                // nothing else survives; adding it to a finite endpoint cost stays at MaxValue.
                if ( !double.IsFinite( local ) )
                {
                    geometricCost = double.MaxValue;
                    break;
                }
                local = Math.Max( 0.0, Math.Min( 1.0, local ) );
                geometricCost = Math.Max( geometricCost, edge.Curve3D.PointAt( local ) | referencePoint );
            }
            double total = endpointCost + geometricCost;
            if ( total < bestCost )
            {
                bestCost = total;
                best = edge;
            }
        }
        return best;
    }

    /// <summary>
    /// Replaces oldEdge on the face with exactEdge. It keeps the direction when the
    /// vertex-to-vertex distance sum is no larger in the same order than in the swapped order. No
    /// pcurve is passed (null), and the call's result is returned as is. All four vertices must be
    /// non-null, because only the edges themselves are null-checked.
    /// </summary>
    private static bool ReplaceWithExactEdge( Face face, Edge oldEdge, Edge exactEdge, ref CornerPatchContext tolerances )
    {
        if ( face == null || oldEdge == null || exactEdge == null ) return false;
        double direct = ( oldEdge.Vertex1.Position | exactEdge.Vertex1.Position ) + ( oldEdge.Vertex2.Position | exactEdge.Vertex2.Position );
        double reversed = ( oldEdge.Vertex1.Position | exactEdge.Vertex2.Position ) + ( oldEdge.Vertex2.Position | exactEdge.Vertex1.Position );
        return face.ReplaceEdgeKnownDirection(
            oldEdge,
            exactEdge,
            direct <= reversed,
            true,
            tolerances.endpointTolerance,
            true,
            null,
            true );
    }

    /// <summary>
    /// Finds the outline edge of the completed patch whose pcurve on that patch matches the
    /// expected uv curve by endpoints in either order. The 1e-8 limit is absolute and measured in
    /// parameter space, so only a practically identical pcurve is accepted.
    /// </summary>
    private static Edge FindPatchOutlineEdge( ICurve2D expected, ref CompositePatchState patchScope )
    {
        Edge best = null;
        double bestError = double.MaxValue;
        foreach ( Edge edge in patchScope.completedPatch.OutlineEdges )
        {
            ICurve2D pcurve = edge.Curve2D( patchScope.completedPatch );
            if ( pcurve == null ) continue;
            double direct = ( pcurve.StartPoint | expected.StartPoint ) + ( pcurve.EndPoint | expected.EndPoint );
            double reversed = ( pcurve.StartPoint | expected.EndPoint ) + ( pcurve.EndPoint | expected.StartPoint );
            double error = Math.Min( direct, reversed );
            if ( error < bestError )
            {
                bestError = error;
                best = edge;
            }
        }
        return bestError <= 1e-8 ? best : null;
    }

    internal static string FormatPoint( GeoPoint point )
    {
        // G17 prints enough digits to reproduce each double exactly, so nearby points in
        // diagnostics can still be told apart.
        return point.x.ToString( "G17" ) + "," + point.y.ToString( "G17" ) + "," + point.z.ToString( "G17" );
    }

    internal static string FormatPCurve( ICurve2D pcurve )
    {
        if ( pcurve == null ) return "null";
        GeoPoint2D start = pcurve.StartPoint;
        GeoPoint2D end = pcurve.EndPoint;
        return start.x.ToString( "G17" ) + "," + start.y.ToString( "G17" ) + "->" +
            end.x.ToString( "G17" ) + "," + end.y.ToString( "G17" );
    }

    /// <summary>
    /// Gives a one-line diagnostic: curve type, hash code (to tell instances apart), 3D endpoints,
    /// and brief text for both adjacent faces. An edge without a 3D curve is reported as edge=null.
    /// </summary>
    internal static string DescribeEdge( Edge edge )
    {
        if ( edge?.Curve3D == null ) return "edge=null";
        return edge.Curve3D.GetType().Name + "#" + edge.GetHashCode().ToString() +
            " " + FormatPoint( edge.Curve3D.StartPoint ) + "->" + FormatPoint( edge.Curve3D.EndPoint ) +
            " primary=" + IxviToFaceBrief( edge.PrimaryFace ) +
            " secondary=" + IxviToFaceBrief( edge.SecondaryFace );
    }

    /// <summary>
    /// Returns the cosine of the angle between the end direction of first and the start direction
    /// of second. A value of 1 means second continues first smoothly and -1 means it doubles back.
    /// NaN is returned for null curves, zero-length directions or any exception, so callers must
    /// test for NaN rather than compare it.
    /// </summary>
    internal static double JoinTangentCosine( ICurve first, ICurve second )
    {
        if ( first == null || second == null ) return double.NaN;
        try
        {
            GeoVector leaving = first.DirectionAt( 1.0 );
            GeoVector entering = second.DirectionAt( 0.0 );
            if ( leaving.IsNullVector() || entering.IsNullVector() ) return double.NaN;
            leaving.Norm();
            entering.Norm();
            return leaving * entering;
        }
        catch
        {
            return double.NaN;
        }
    }

    /// <summary>
    /// Builds two cubic uv curves on their support faces that meet the live edge tangentially. The
    /// first runs from firstPoint on firstSupport to firstLivePoint, the second from
    /// secondLivePoint to secondPoint on secondSupport. Each curve's inner control points are
    /// offsets along the rail tangent at its support end and along the live-edge tangent at its
    /// live end. Offsets are a quarter of the chord, mapped into uv. The result is accepted only
    /// after checking the 3D endpoints and end tangents.
    /// </summary>
    private static bool TryCreateTangentBlendCurves(
        Face firstSupport,
        GeoPoint firstPoint,
        Edge firstRail,
        Face secondSupport,
        GeoPoint secondPoint,
        Edge secondRail,
        Edge liveEdge,
        double firstLiveParameter,
        GeoPoint firstLivePoint,
        double secondLiveParameter,
        GeoPoint secondLivePoint,
        out ICurve2D firstPCurve,
        out ICurve firstCurve,
        out ICurve2D secondPCurve,
        out ICurve secondCurve,
        ref CornerPatchContext tolerances )
    {
        firstPCurve = null;
        firstCurve = null;
        secondPCurve = null;
        secondCurve = null;
        if ( firstSupport?.Surface == null || secondSupport?.Surface == null || liveEdge?.Curve3D == null ) return false;
        try
        {
            GeoPoint2D firstUv = firstSupport.Surface.PositionOf( firstPoint );
            GeoPoint2D firstLiveUv = firstSupport.Surface.PositionOf( firstLivePoint );
            GeoPoint2D secondLiveUv = secondSupport.Surface.PositionOf( secondLivePoint );
            GeoPoint2D secondUv = secondSupport.Surface.PositionOf( secondPoint );
            SurfaceHelper.AdjustPeriodic( firstSupport.Surface, firstSupport.Area.GetExtent(), ref firstUv );
            // Each live uv point is adjusted against a box around the uv point it connects to, so
            // that a periodic seam does not split a single curve.
            SurfaceHelper.AdjustPeriodic( firstSupport.Surface, new BoundingRect( new[] { firstUv } ), ref firstLiveUv );
            SurfaceHelper.AdjustPeriodic( secondSupport.Surface, secondSupport.Area.GetExtent(), ref secondLiveUv );
            SurfaceHelper.AdjustPeriodic( secondSupport.Surface, new BoundingRect( new[] { secondLiveUv } ), ref secondUv );

            GeoVector liveTangentAtFirst = liveEdge.Curve3D.DirectionAt( firstLiveParameter );
            GeoVector liveTangentAtSecond = liveEdge.Curve3D.DirectionAt( secondLiveParameter );
            if ( liveTangentAtFirst.IsNullVector() || liveTangentAtSecond.IsNullVector() ) return false;
            liveTangentAtFirst.Norm();
            liveTangentAtSecond.Norm();
            // The live tangents are flipped to point along each curve's direction of travel:
            // toward firstLivePoint for the first curve and away from secondLivePoint for the
            // second. The minus and plus offsets used for the control points below depend on this.
            if ( liveTangentAtFirst * ( firstLivePoint - firstPoint ) < 0.0 ) liveTangentAtFirst = -liveTangentAtFirst;
            if ( liveTangentAtSecond * ( secondPoint - secondLivePoint ) < 0.0 ) liveTangentAtSecond = -liveTangentAtSecond;

            double firstLength = firstPoint | firstLivePoint;
            double secondLength = secondLivePoint | secondPoint;
            // Quarter-chord control lengths. Example: a chord of 8 gives offsets of 2. A chord of
            // at most four times endpointTolerance leaves an offset no larger than the tolerance
            // and is refused.
            double liveControlLength = firstLength / 4.0;
            double oppositeControlLength = secondLength / 4.0;
            if ( !double.IsFinite( liveControlLength ) || !double.IsFinite( oppositeControlLength ) || liveControlLength <= tolerances.endpointTolerance || oppositeControlLength <= tolerances.endpointTolerance ) return false;

            GeoVector liveFirstStep = liveControlLength * liveTangentAtFirst;
            GeoVector liveSecondStep = oppositeControlLength * liveTangentAtSecond;
            // Rail tangents are oriented from each support point toward the live edge, which
            // matches the travel direction of both curves at their rail ends.
            if ( !TryRailTangent( firstRail, firstPoint, firstLivePoint - firstPoint, out GeoVector firstRailTangent ) )
                return false;
            if ( !TryRailTangent( secondRail, secondPoint, secondPoint - secondLivePoint, out GeoVector secondRailTangent ) )
                return false;
            double firstControlLength = firstLength / 4.0;
            double secondControlLength = secondLength / 4.0;
            if ( !TryPhysicalToParameterDelta( firstSupport, firstUv, firstControlLength * firstRailTangent, out GeoVector2D firstRailStep ) )
                return false;
            if ( !TryPhysicalToParameterDelta( secondSupport, secondUv, secondControlLength * secondRailTangent, out GeoVector2D secondRailStep ) )
                return false;

            if ( !TryPhysicalToParameterDelta( firstSupport, firstLiveUv, liveFirstStep, out GeoVector2D firstLiveStep ) ||
                !TryPhysicalToParameterDelta( secondSupport, secondLiveUv, liveSecondStep, out GeoVector2D secondLiveStep ) )
                return false;

            // For a cubic Bezier the end tangents point from P0 to P1 and from P2 to P3. So P1 =
            // start + rail step and P2 = end - live step make the curve leave along the rail and
            // arrive along the live edge.
            GeoPoint2D firstPoint0 = new GeoPoint2D( firstUv.x + firstRailStep.x, firstUv.y + firstRailStep.y );
            GeoPoint2D firstPoint1 = new GeoPoint2D( firstLiveUv.x - firstLiveStep.x, firstLiveUv.y - firstLiveStep.y );
            GeoPoint2D secondPoint0 = new GeoPoint2D( secondLiveUv.x + secondLiveStep.x, secondLiveUv.y + secondLiveStep.y );
            GeoPoint2D secondPoint1 = new GeoPoint2D( secondUv.x - secondRailStep.x, secondUv.y - secondRailStep.y );
            firstPCurve = CreateCubicBezier2D( firstUv, firstPoint0, firstPoint1, firstLiveUv );
            secondPCurve = CreateCubicBezier2D( secondLiveUv, secondPoint0, secondPoint1, secondUv );
            firstCurve = new SurfaceCurve( firstSupport.Surface, firstPCurve.Clone() );
            secondCurve = new SurfaceCurve( secondSupport.Surface, secondPCurve.Clone() );
            // The 3D curves must land within twice endpointTolerance of the requested points. If
            // they do not, all four outputs are cleared so that no partial result escapes.
            if ( firstCurve == null || secondCurve == null ||
                ( firstCurve.StartPoint | firstPoint ) > tolerances.endpointTolerance * 2.0 ||
                ( firstCurve.EndPoint | firstLivePoint ) > tolerances.endpointTolerance * 2.0 ||
                ( secondCurve.StartPoint | secondLivePoint ) > tolerances.endpointTolerance * 2.0 ||
                ( secondCurve.EndPoint | secondPoint ) > tolerances.endpointTolerance * 2.0 )
            {
                firstPCurve = null;
                firstCurve = null;
                secondPCurve = null;
                secondCurve = null;
                return false;
            }
            GeoVector firstTangentAtFirst = firstCurve.DirectionAt( 0.0 );
            GeoVector firstTangentAtLive = firstCurve.DirectionAt( 1.0 );
            GeoVector secondTangentAtLive = secondCurve.DirectionAt( 0.0 );
            GeoVector secondTangentAtSecond = secondCurve.DirectionAt( 1.0 );
            if ( firstTangentAtFirst.IsNullVector() || firstTangentAtLive.IsNullVector() ||
                secondTangentAtLive.IsNullVector() || secondTangentAtSecond.IsNullVector() )
                return false;
            firstTangentAtFirst.Norm();
            firstTangentAtLive.Norm();
            secondTangentAtLive.Norm();
            secondTangentAtSecond.Norm();
            // The uv-to-3D mapping is not linear, so the achieved 3D end tangents are compared
            // again with the targets. Each must have a cosine of at least 0.95 (within roughly 18
            // degrees). Note that this failure path returns false without clearing the outputs
            // already assigned.
            if ( firstTangentAtFirst * firstRailTangent < 0.95 ||
                firstTangentAtLive * liveTangentAtFirst < 0.95 ||
                secondTangentAtLive * liveTangentAtSecond < 0.95 ||
                secondTangentAtSecond * secondRailTangent < 0.95 )
                return false;
            return true;
        }
        catch
        {
            firstPCurve = null;
            firstCurve = null;
            secondPCurve = null;
            secondCurve = null;
            return false;
        }
    }

    /// <summary>
    /// Converts a 3D displacement at uv into the uv step (a, b) for which a*du + b*dv best
    /// approximates it, by solving the 2x2 normal equations built from the surface's first
    /// fundamental form. Example: du=(2,0,0), dv=(0,1,0) and delta=(4,3,0) give guu=4, guv=0,
    /// gvv=1, det=4, ru=8, rv=3, so the step is (2,3).
    /// </summary>
    internal static bool TryPhysicalToParameterDelta( Face support, GeoPoint2D uv, GeoVector physicalDelta, out GeoVector2D parameterDelta )
    {
        parameterDelta = GeoVector2D.NullVector;
        GeoVector du = support.Surface.UDirection( uv );
        GeoVector dv = support.Surface.VDirection( uv );
        double guu = du * du;
        double guv = du * dv;
        double gvv = dv * dv;
        double determinant = guu * gvv - guv * guv;
        // The singularity test is relative to the larger squared derivative, with a floor of 1, so
        // that tiny surfaces are not judged against a threshold made smaller still.
        double scale = Math.Max( 1.0, Math.Max( guu, gvv ) );
        if ( !double.IsFinite( determinant ) || Math.Abs( determinant ) <= 1e-14 * scale * scale ) return false;
        double ru = du * physicalDelta;
        double rv = dv * physicalDelta;
        parameterDelta = new GeoVector2D(
            ( ru * gvv - rv * guv ) / determinant,
            ( rv * guu - ru * guv ) / determinant );
        // A zero step counts as failure, because a zero offset would collapse a Bezier control
        // point onto its end point.
        return double.IsFinite( parameterDelta.x ) && double.IsFinite( parameterDelta.y ) && !parameterDelta.IsNullVector();
    }

    /// <summary>
    /// Four poles with unit weights, degree 3 and knots 0 and 1 each of multiplicity 4 give one
    /// non-rational cubic Bezier segment on [0,1] that passes through point0 and point3.
    /// </summary>
    internal static ICurve2D CreateCubicBezier2D( GeoPoint2D point0, GeoPoint2D point1, GeoPoint2D point2, GeoPoint2D point3 )
    {
        return new BSpline2D(
            new[] { point0, point1, point2, point3 },
            new[] { 1.0, 1.0, 1.0, 1.0 },
            new[] { 0.0, 1.0 },
            new[] { 4, 4 },
            3,
            false,
            0.0,
            1.0 );
    }

    /// <summary>
    /// Returns the unit tangent of the rail at the projection of joint, with the parameter clamped
    /// to [0,1], flipped where needed to have a non-negative dot product with towards. It fails for
    /// a missing curve, a zero towards vector, a failed projection or a degenerate tangent.
    /// </summary>
    internal static bool TryRailTangent( Edge rail, GeoPoint joint, GeoVector towards, out GeoVector tangent )
    {
        tangent = GeoVector.NullVector;
        if ( rail?.Curve3D == null || towards.IsNullVector() ) return false;
        double parameter = rail.Curve3D.PositionOf( joint );
        if ( !double.IsFinite( parameter ) ) return false;
        parameter = Math.Max( 0.0, Math.Min( 1.0, parameter ) );
        tangent = rail.Curve3D.DirectionAt( parameter );
        if ( tangent.IsNullVector() ) return false;
        tangent.Norm();
        towards.Norm();
        if ( tangent * towards < 0.0 ) tangent = -tangent;
        return true;
    }

    /// <summary>
    /// Maps a support face to the stripe's tangent rail on that face by reference identity.
    /// Support1 is checked first, so a face equal to both supports yields rail 1. Any other face
    /// yields null.
    /// </summary>
    private static Edge TangentRailForSupport(
        IxviToFilletStripeData stripe,
        Face support )
    {
        if ( stripe == null || support == null ) return null;
        if ( ReferenceEquals( stripe.Support1, support ) ) return stripe.TangentRailOnSupport1;
        if ( ReferenceEquals( stripe.Support2, support ) ) return stripe.TangentRailOnSupport2;
        return null;
    }

    /// <summary>
    /// Distance from the point to the edge's curve restricted to [0,1], so a point beyond an end is
    /// measured to that end point. A missing curve or a failed projection gives MaxValue, so such
    /// edges lose every nearest-edge comparison.
    /// </summary>
    internal static double DistanceToEdge( Edge edge, GeoPoint point )
    {
        if ( edge?.Curve3D == null ) return double.MaxValue;
        double parameter = edge.Curve3D.PositionOf( point );
        if ( !double.IsFinite( parameter ) ) return double.MaxValue;
        parameter = Math.Max( 0.0, Math.Min( 1.0, parameter ) );
        return edge.Curve3D.PointAt( parameter ) | point;
    }

    /// <summary>
    /// Tests one pairing of an authoritative rail parameter with a live-curve parameter and records
    /// it in the scopes if it beats the best so far. The rail point must be within
    /// endpointTolerance of the live point, of the stripe surface and of the opposite support
    /// surface. Its reverse projection onto the live edge must also fall inside [0,1] with a slack
    /// of 1e-6.
    /// </summary>
    private static void ConsiderAuthoritativeCandidate(
        double authoritativeParameter,
        double candidateLiveParameter,
        ref CornerPatchContext tolerances,
        ref AuthoritativeRailScope railScope,
        ref LiveContactScope liveScope )
    {
        if ( !double.IsFinite( authoritativeParameter ) || !double.IsFinite( candidateLiveParameter ) ) return;
        GeoPoint authoritativePoint = railScope.authoritativeWorkingRail.PointAt(
            authoritativeParameter );
        GeoPoint candidateLivePoint = liveScope.liveCurve3D.PointAt(
            candidateLiveParameter );
        double pointGap = authoritativePoint | candidateLivePoint;
        double guideResidual = railScope.stripe.StripeFace.Surface.GetDistance(
            authoritativePoint );
        double trajectoryResidual = railScope.oppositeSupport.Surface.GetDistance(
            authoritativePoint );
        double reverseLiveParameter = railScope.liveEdge.Curve3D.PositionOf(
            authoritativePoint );
        if ( !double.IsFinite( pointGap ) ||
            !double.IsFinite( guideResidual ) ||
            !double.IsFinite( trajectoryResidual ) ||
            !double.IsFinite( reverseLiveParameter ) ||
            pointGap > tolerances.endpointTolerance ||
            guideResidual > tolerances.endpointTolerance ||
            trajectoryResidual > tolerances.endpointTolerance ||
            reverseLiveParameter < -0.000001 ||
            reverseLiveParameter > 1.000001 )
            return;
        // The score adds the distance to the uv-based candidate contact to the three residuals, so
        // among valid points the one nearest that earlier estimate is preferred. Only a strictly
        // lower score replaces the stored best, and the best score, rail parameter, contact point
        // and live parameter are updated together.
        double score = ( authoritativePoint | liveScope.uvCandidateContact ) +
            pointGap + guideResidual + trajectoryResidual;
        if ( score >= liveScope.bestAuthoritativeScore ) return;
        liveScope.bestAuthoritativeScore = score;
        railScope.bestAuthoritativeWorkingParameter = authoritativeParameter;
        liveScope.refinedContact = authoritativePoint;
        liveScope.refinedLiveParameter = reverseLiveParameter;
    }

    /// <summary>
    /// Projects the rail point at the given parameter onto the live curve. It returns the gap
    /// between the two points and outputs the live parameter found, or MaxValue with a non-finite
    /// parameter when the projection fails.
    /// </summary>
    private static double LiveProjectionGap(
        double authoritativeParameter,
        out double candidateLiveParameter,
        ref AuthoritativeRailScope railScope,
        ref LiveContactScope liveScope )
    {
        GeoPoint authoritativePoint = railScope.authoritativeWorkingRail.PointAt(
            authoritativeParameter );
        candidateLiveParameter = liveScope.liveCurve3D.PositionOf( authoritativePoint );
        if ( !double.IsFinite( candidateLiveParameter ) ) return double.MaxValue;
        GeoPoint projected = liveScope.liveCurve3D.PointAt( candidateLiveParameter );
        return authoritativePoint | projected;
    }

    /// <summary>
    /// Returns the stored contact of whichever of the two sides has this support face, by reference
    /// identity, checking side 0 first. Both arrays need at least two entries. On failure the
    /// contact is left at the origin.
    /// </summary>
    private static bool TryFindSideContact(
        IxviToFilletStripeData stripe,
        Face support,
        Face[] sideSupports,
        GeoPoint[] sideContacts,
        out GeoPoint contact )
    {
        contact = GeoPoint.Origin;
        if ( stripe == null || support == null ) return false;
        for ( int side = 0; side < 2; side++ )
        {
            if ( !ReferenceEquals( sideSupports[side], support ) ) continue;
            contact = sideContacts[side];
            return true;
        }
        return false;
    }

    internal static GeoPoint SectionPointOnSupport( ICurve section, Face support )
    {
        // Chooses the section endpoint closer to the support surface; on a tie the start point
        // wins.
        return support.Surface.GetDistance( section.StartPoint ) <= support.Surface.GetDistance( section.EndPoint ) ?
            section.StartPoint : section.EndPoint;
    }

    /// <summary>
    /// Moves sharedEdge into receivingFace in place of receivingEdge and keeps the receiving face's
    /// existing pcurve by passing a clone of it. If the receiving edge has no pcurve on that face,
    /// the method returns false without trying the replacement. Orientation is chosen from the
    /// summed vertex distances, as in ReplaceWithExactEdge.
    /// </summary>
    private static bool ReplaceWithSharedEdge(
        Face receivingFace,
        Edge receivingEdge,
        Edge sharedEdge,
        ref CornerPatchContext tolerances )
    {
        double direct =
            ( sharedEdge.Vertex1.Position | receivingEdge.Vertex1.Position ) +
            ( sharedEdge.Vertex2.Position | receivingEdge.Vertex2.Position );
        double reversed =
            ( sharedEdge.Vertex1.Position | receivingEdge.Vertex2.Position ) +
            ( sharedEdge.Vertex2.Position | receivingEdge.Vertex1.Position );
        ICurve2D pcurve = receivingEdge.Curve2D( receivingFace )?.Clone();
        return pcurve != null && receivingFace.ReplaceEdgeKnownDirection(
            receivingEdge,
            sharedEdge,
            direct <= reversed,
            true,
            tolerances.endpointTolerance,
            true,
            pcurve,
            true );
    }

    /// <summary>
    /// True if either section edge of the stripe matches the curve's endpoints within ten times
    /// cornerTolerance.
    /// </summary>
    private static bool IsStripeSection(
        IxviToFilletStripeData stripe,
        ICurve section,
        ref CommonCornerScope cornerScope )
    {
        CornerSectionScope sectionScope = default;
        sectionScope.section = section;
        if ( stripe == null || sectionScope.section == null ) return false;
        return MatchesSection( stripe.SectionEdge1, ref cornerScope, ref sectionScope ) ||
            MatchesSection( stripe.SectionEdge2, ref cornerScope, ref sectionScope );
    }

    private static bool MatchesSection( Edge candidate, ref CommonCornerScope cornerScope, ref CornerSectionScope sectionScope )
    {
        if ( candidate?.Curve3D == null ) return false;
        // Uses the worse of the two endpoint gaps for each orientation, so both ends must be
        // close, not just their total.
        double direct = Math.Max(
            candidate.Curve3D.StartPoint | sectionScope.section.StartPoint,
            candidate.Curve3D.EndPoint | sectionScope.section.EndPoint );
        double reversed = Math.Max(
            candidate.Curve3D.StartPoint | sectionScope.section.EndPoint,
            candidate.Curve3D.EndPoint | sectionScope.section.StartPoint );
        return Math.Min( direct, reversed ) <= cornerScope.cornerTolerance * 10.0;
    }

    /// <summary>
    /// Unit vector from the corner's joint vertex to the far vertex of an edge that touches the
    /// joint by reference. It fails if the edge does not touch the joint or if its two vertices
    /// coincide.
    /// </summary>
    private static bool TryAwayDirection( Edge edge, out GeoVector away, ref CommonCornerScope cornerScope )
    {
        away = GeoVector.NullVector;
        if ( edge == null || cornerScope.jointVertex == null ) return false;
        Vertex other = ReferenceEquals( edge.Vertex1, cornerScope.jointVertex ) ?
            edge.Vertex2 : ReferenceEquals( edge.Vertex2, cornerScope.jointVertex ) ? edge.Vertex1 : null;
        if ( other == null ) return false;
        away = other.Position - cornerScope.jointVertex.Position;
        if ( away.IsNullVector() ) return false;
        away.Norm();
        return true;
    }

    private static void AssignRailContacts(
        IxviToFilletStripeData stripe,
        GeoPoint commonContact,
        GeoPoint wallContact,
        out GeoPoint? rail1Contact,
        out GeoPoint? rail2Contact,
        ref CommonCornerScope cornerScope )
    {
        // The common contact goes to the rail whose support is the common face (reference
        // identity) and the wall contact goes to the other rail.
        if ( ReferenceEquals( stripe.Support1, cornerScope.commonFace ) )
        {
            rail1Contact = commonContact;
            rail2Contact = wallContact;
            return;
        }
        rail1Contact = wallContact;
        rail2Contact = commonContact;
    }

    /// <summary>
    /// Same as TryAwayDirection, but the null-conditional reads let a null source fall through to
    /// the other == null failure. It relies on cornerScope.jointVertex being set.
    /// </summary>
    private static bool TryAwayDirectionFrom( Edge source, out GeoVector away, ref CommonCornerScope cornerScope )
    {
        away = GeoVector.NullVector;
        Vertex other = ReferenceEquals( source?.Vertex1, cornerScope.jointVertex ) ?
            source.Vertex2 : ReferenceEquals( source?.Vertex2, cornerScope.jointVertex ) ? source.Vertex1 : null;
        if ( other == null ) return false;
        away = other.Position - cornerScope.jointVertex.Position;
        if ( away.IsNullVector() ) return false;
        away.Norm();
        return true;
    }

    private static GeoPoint ProjectOnCommonFace( GeoPoint point, ref CommonCornerScope cornerScope )
    {
        // Projects into the common face's parameters and evaluates back, placing the point on that
        // surface.
        return cornerScope.commonFace.Surface.PointAt(
            cornerScope.commonFace.Surface.PositionOf( point ) );
    }

    /// <summary>
    /// Searches every edge of the planar perimeter transition for the one whose vertices match the
    /// two points, scored by the worse endpoint gap under the better orientation. The best edge is
    /// accepted within twenty times cornerTolerance; on equal cost the earlier edge is kept.
    /// </summary>
    private static Edge FindTransitionEdge( GeoPoint startPoint, GeoPoint endPoint, ref CommonCornerScope cornerScope, ref PerimeterTransitionScope transitionScope )
    {
        Edge exact = null;
        double best = double.MaxValue;
        foreach ( Edge candidate in transitionScope.planarPerimeterTransition.AllEdges )
        {
            if ( candidate?.Vertex1 == null || candidate.Vertex2 == null ) continue;
            double direct = Math.Max(
                candidate.Vertex1.Position | startPoint,
                candidate.Vertex2.Position | endPoint );
            double reversed = Math.Max(
                candidate.Vertex1.Position | endPoint,
                candidate.Vertex2.Position | startPoint );
            double cost = Math.Min( direct, reversed );
            if ( cost >= best ) continue;
            exact = candidate;
            best = cost;
        }
        return best <= cornerScope.cornerTolerance * 20.0 ? exact : null;
    }

    /// <summary>
    /// Worse endpoint gap of the section's vertices against the boundary points, under the better
    /// orientation. A section without both vertices gives MaxValue.
    /// </summary>
    private static double SectionBoundaryDistance( Edge section, ref ExactSectionMatch sectionMatch )
    {
        if ( section?.Vertex1 == null || section.Vertex2 == null ) return double.MaxValue;
        return Math.Min(
            Math.Max( section.Vertex1.Position | sectionMatch.boundaryStart,
                section.Vertex2.Position | sectionMatch.boundaryEnd ),
            Math.Max( section.Vertex1.Position | sectionMatch.boundaryEnd,
                section.Vertex2.Position | sectionMatch.boundaryStart ) );
    }

    /// <summary>
    /// Replaces oldEdge with the exact section edge. The orientation comes from the summed vertex
    /// distances and the tolerance passed is twenty times cornerTolerance, matching the limit used
    /// when the section was found. Both edges need non-null vertices.
    /// </summary>
    private static bool ReplaceWithExactSection( Face face, Edge oldEdge, ref CommonCornerScope cornerScope, ref ExactSectionMatch sectionMatch )
    {
        double direct =
            ( oldEdge.Vertex1.Position | sectionMatch.exact.Vertex1.Position ) +
            ( oldEdge.Vertex2.Position | sectionMatch.exact.Vertex2.Position );
        double reversed =
            ( oldEdge.Vertex1.Position | sectionMatch.exact.Vertex2.Position ) +
            ( oldEdge.Vertex2.Position | sectionMatch.exact.Vertex1.Position );
        return face.ReplaceEdgeKnownDirection(
            oldEdge,
            sectionMatch.exact,
            direct <= reversed,
            true,
            cornerScope.cornerTolerance * 20.0,
            true,
            null,
            true );
    }

    /// <summary>
    /// Squared uv distance in which each periodic direction is wrapped to the nearest period copy.
    /// Example: with a u period of 6.283 and dx=6.0, dx becomes 6.0-6.283=-0.283. A period is used
    /// only if it is finite and above Precision.eps.
    /// </summary>
    private static double PeriodicDistanceSquared( GeoPoint2D first, GeoPoint2D second, ref CurvedWallScope wallScope )
    {
        double dx = first.x - second.x;
        double dy = first.y - second.y;
        if ( wallScope.curvedWallSupport.Surface.IsUPeriodic && double.IsFinite( wallScope.curvedWallSupport.Surface.UPeriod ) &&
            wallScope.curvedWallSupport.Surface.UPeriod > Precision.eps )
            dx -= Math.Round( dx / wallScope.curvedWallSupport.Surface.UPeriod ) * wallScope.curvedWallSupport.Surface.UPeriod;
        if ( wallScope.curvedWallSupport.Surface.IsVPeriodic && double.IsFinite( wallScope.curvedWallSupport.Surface.VPeriod ) &&
            wallScope.curvedWallSupport.Surface.VPeriod > Precision.eps )
            dy -= Math.Round( dy / wallScope.curvedWallSupport.Surface.VPeriod ) * wallScope.curvedWallSupport.Surface.VPeriod;
        return dx * dx + dy * dy;
    }

    /// <summary>
    /// Rescales a uv direction so that its 3D image through du and dv has unit length. Example:
    /// du=(2,0,0), dv=(0,1,0) and direction (1,0) give a physical length of 2, so the result is
    /// (0.5,0). If the 3D image is zero, the null vector is returned.
    /// </summary>
    private static GeoVector2D NormalizeParameterDirection( GeoPoint2D uv, GeoVector2D direction, ref CurvedWallScope wallScope )
    {
        wallScope.curvedWallSupport.Surface.DerivationAt( uv, out GeoPoint _, out GeoVector du, out GeoVector dv );
        GeoVector physical = direction.x * du + direction.y * dv;
        return physical.IsNullVector() ? GeoVector2D.NullVector : ( 1.0 / physical.Length ) * direction;
    }

    internal static ICurve TrimmedCopy( ICurve source, double start, double end )
    {
        // A null source yields null, and the copy is trimmed so that the source curve stays
        // unchanged.
        ICurve clone = source?.Clone();
        clone?.Trim( start, end );
        return clone;
    }

    /// <summary>
    /// Bisects for the parameter at which the copy trimmed from it to 1 has the target length. The
    /// result is clamped to [0.2,0.8]. Curves no longer than cornerTolerance give 0.5.
    /// </summary>
    private static double FindSplitParameter( ICurve source, double requestedLength, ref CommonCornerScope cornerScope )
    {
        if ( source == null || source.Length <= cornerScope.cornerTolerance ) return 0.5;
        // The target is the requested length, capped at 70% of the curve and raised to at least
        // twenty times cornerTolerance. Example: a straight curve of length 10 with a request of 3
        // gives a target of 3 and a parameter near 0.7. A request of 1 would lead to 0.9, which
        // the clamp turns into 0.8.
        double targetLength = Math.Max(
            cornerScope.cornerTolerance * 20.0,
            Math.Min( requestedLength, source.Length * 0.7 ) );
        double low = 0.0;
        double high = 1.0;
        for ( int iteration = 0; iteration < 32; iteration++ )
        {
            double trial = ( low + high ) * 0.5;
            ICurve prefix = TrimmedCopy( source, trial, 1.0 );
            double prefixLength = prefix != null ? prefix.Length : 0.0;
            // A longer piece than the target means the trial parameter is too early, so the lower
            // bound moves up. After 32 halvings the interval is far below any tolerance in use.
            if ( prefixLength > targetLength ) low = trial;
            else high = trial;
        }
        return Math.Max( 0.2, Math.Min( 0.8, ( low + high ) * 0.5 ) );
    }

    /// <summary>
    /// Finds the face edge closest to the reference curve as a whole, comparing nine samples at
    /// equal parameters on both curves. The residual is the largest sampled gap, taken as the
    /// better of the same and reversed orders, and sameDirection tells which order won. The
    /// comparison works only when both curves are parameterised in a similar way.
    /// </summary>
    internal static Edge FindFaceEdgeAlong( Face face, ICurve referenceCurve, out bool sameDirection, out double residual )
    {
        sameDirection = true;
        residual = double.MaxValue;
        Edge result = null;
        if ( face == null || referenceCurve == null ) return null;
        foreach ( Edge edge in face.AllEdges )
        {
            if ( edge?.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null ) continue;
            double direct = 0.0;
            double reversed = 0.0;
            foreach ( double t in new[] { 0.0, 0.125, 0.25, 0.375, 0.5, 0.625, 0.75, 0.875, 1.0 } )
            {
                GeoPoint reference = referenceCurve.PointAt( t );
                direct = Math.Max( direct, edge.Curve3D.PointAt( t ) | reference );
                reversed = Math.Max( reversed, edge.Curve3D.PointAt( 1.0 - t ) | reference );
            }
            double error = Math.Min( direct, reversed );
            if ( error >= residual ) continue;
            residual = error;
            sameDirection = direct <= reversed;
            result = edge;
        }
        return result;
    }

    /// <summary>
    /// Like FindFaceEdgeAlong, but it considers only the stripe's two section edges and skips any
    /// without a pcurve on stripeFace. It also returns that pcurve for the chosen edge. Ties keep
    /// SectionEdge1.
    /// </summary>
    private static Edge FindStripeSectionAlong(
        IxviToFilletStripeData stripeData,
        Face stripeFace,
        ICurve referenceCurve,
        out bool sameDirection,
        out double residual,
        out ICurve2D stripePCurve )
    {
        sameDirection = true;
        residual = double.MaxValue;
        stripePCurve = null;
        Edge result = null;
        if ( stripeData == null || stripeFace == null || referenceCurve == null ) return null;
        foreach ( Edge candidate in new[] { stripeData.SectionEdge1, stripeData.SectionEdge2 } )
        {
            if ( candidate?.Curve3D == null || candidate.Vertex1 == null || candidate.Vertex2 == null ) continue;
            ICurve2D candidatePCurve = candidate.Curve2D( stripeFace );
            if ( candidatePCurve == null ) continue;
            double direct = 0.0;
            double reversed = 0.0;
            foreach ( double t in new[] { 0.0, 0.125, 0.25, 0.375, 0.5, 0.625, 0.75, 0.875, 1.0 } )
            {
                GeoPoint reference = referenceCurve.PointAt( t );
                direct = Math.Max( direct, candidate.Curve3D.PointAt( t ) | reference );
                reversed = Math.Max( reversed, candidate.Curve3D.PointAt( 1.0 - t ) | reference );
            }
            double error = Math.Min( direct, reversed );
            if ( error >= residual ) continue;
            residual = error;
            sameDirection = direct <= reversed;
            stripePCurve = candidatePCurve;
            result = candidate;
        }
        return result;
    }

    /// <summary>
    /// Largest distance from the start point to 32 evenly spaced parameter samples, the end point
    /// included. A closed or nearly closed curve still reports its size this way, even though its
    /// chord is close to zero.
    /// </summary>
    internal static double MaxDistanceFromStart( ICurve curve )
    {
        if ( curve == null ) return double.NaN;
        GeoPoint p0 = curve.PointAt( 0.0 );
        double value = 0.0;
        for ( int i = 1; i <= 32; i++ )
            value = Math.Max( value, p0 | curve.PointAt( (double)i / 32.0 ) );
        return value;
    }

    /// <summary>
    /// Decides which rail vertex lies at the exact joint curve by comparing each vertex's distance
    /// to the nearer end of that curve. On a tie Vertex1 is taken as the joint. The out points are
    /// set even when the method returns false, which happens when the closer vertex is farther than
    /// directSectionTolerance.
    /// </summary>
    private static bool TryOrientRail(
        Edge rail,
        out GeoPoint jointPoint,
        out GeoPoint otherPoint,
        ref DirectSectionToleranceScope toleranceScope,
        ref ExactJointScope jointScope )
    {
        jointPoint = GeoPoint.Origin;
        otherPoint = GeoPoint.Origin;
        if ( rail?.Vertex1 == null || rail.Vertex2 == null ) return false;
        double endpoint0 = Math.Min(
            rail.Vertex1.Position | jointScope.exactJointCurve.StartPoint,
            rail.Vertex1.Position | jointScope.exactJointCurve.EndPoint );
        double endpoint1 = Math.Min(
            rail.Vertex2.Position | jointScope.exactJointCurve.StartPoint,
            rail.Vertex2.Position | jointScope.exactJointCurve.EndPoint );
        bool zeroIsJoint = endpoint0 <= endpoint1;
        jointPoint = zeroIsJoint ? rail.Vertex1.Position : rail.Vertex2.Position;
        otherPoint = zeroIsJoint ? rail.Vertex2.Position : rail.Vertex1.Position;
        return Math.Min( endpoint0, endpoint1 ) <= toleranceScope.directSectionTolerance;
    }

}
