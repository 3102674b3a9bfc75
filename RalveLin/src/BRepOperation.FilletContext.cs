/*
 * Finds where a fillet stripe's rail on a support face meets a live edge, and builds an exact
 * connector curve for it in 3D and in the support's UV space; also rebuilds a symmetric middle
 * corner patch from two stripes. The exact contact search checks the stored rail pcurve against
 * the rail's 3D curve and reprojects it if needed. It then intersects in UV to pick a candidate
 * and refines it with a 3D intersection, or with a coarse scan followed by a golden-section
 * search, before trimming and projecting the connector. A separate search handles rails that run
 * parallel to the live edge. The middle-patch builder rebuilds both stripes, bounds a Coons
 * surface with four trimmed curves and fits exact shared edges, then repoints
 * tangentialIntersectionEdges, filletStripes and rawFillets at the rebuilt stripe faces.
 */
using System;
using System.Linq;
using MathNet.Numerics;
using RalveLin;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using RalveLin.Curve2D;
using Svg;
using Svg.DataTypes;
using Drawing = System.Drawing;
using MathNet.Numerics.Distributions;
using MathNet.Numerics.LinearAlgebra.Double;
using MathNet.Numerics.Statistics;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class FilletContext
        {
            /// <summary>
            /// Returns true only when every stage passes: UV contact, 3D refinement, trim and
            /// projection. On a false return, reason holds a message, and contact or liveParameter
            /// may still hold values from a stage that already ran, so callers should read the
            /// outputs only on success.
            /// </summary>
            internal bool IxviToFindExactRailContact(IxviToFilletStripeData stripe,GeoObject.Face support,GeoObject.Face oppositeSupport,Edge liveEdge,GeoPoint oldContact,out Edge rail,out GeoPoint contact,out double liveParameter,out ICurve2D exactConnectorPCurve,out ICurve exactConnectorCurve3D,out string reason,ref FilletCornerScope a)
            {
                // The fields set here are what IxviToCandidateMatchesAuthoritative,
                // IxviToRecordAuthoritativeSolution and IxviToEvaluateAuthoritativeScore read,
                // because the scope is passed to them by ref.
                ExactContactScope b=default;
                b.support=support;
                b.stripe=stripe;
                b.oppositeSupport=oppositeSupport;
                b.liveEdge=liveEdge;
                rail=GetStripeRailForSupport(b.stripe,b.support);
                // The rail edge's 3D curve is the reference that every pcurve and candidate below
                // is measured against.
                b.authoritativeRail=rail;
                contact=GeoPoint.Origin;
                liveParameter=double.NaN;
                exactConnectorPCurve=null;
                exactConnectorCurve3D=null;
                reason=null;
                var railCurve=GetStripeRailCurveOnSupport(rail,support);
                var liveCurve=GetStripeRailCurveOnSupport(liveEdge,support);
                // The stored rail pcurve is trusted only if it traces the 3D rail within tolerance
                // in either direction. The check may reverse railCurve in place so that it runs
                // the same way as the 3D rail.
                if(!IxviToCandidateMatchesAuthoritative(railCurve,out var railStoredResidual,ref b))
                {
                    ICurve2D reprojectedRailCurve=null;
                    try
                    {
                        // A precision of 0.0 is passed to the projection. Any exception is treated
                        // like a null result, and a null candidate then fails the second match
                        // check.
                        reprojectedRailCurve=support.Surface.GetProjectedCurve(b.authoritativeRail.Curve3D,0.0);
                        if(reprojectedRailCurve!=null&&railCurve!=null)
                        {
                            // Shifts the reprojected curve into the same periodic range as the
                            // stored pcurve, so its UV values line up with the live edge's pcurve
                            // for the intersection below.
                            SurfaceHelper.AdjustPeriodic(support.Surface,railCurve.GetExtent(),reprojectedRailCurve);
                        }
                    }
                    catch
                    {
                        reprojectedRailCurve=null;
                    }
                    // When the reprojection is null, the residual stays at double.MaxValue, and
                    // that is the value written to the log.
                    if(!IxviToCandidateMatchesAuthoritative(reprojectedRailCurve,out var reprojectedRailResidual,ref b))
                    {
                        reason="rail pcurve does not match authoritative 3d curve";
                        IxviToLogMoreThreeEdge("more-three exact contact rejected stale rail pcurve storedResidual="+railStoredResidual.ToString("G17")+" reprojectedResidual="+reprojectedRailResidual.ToString("G17"));
                        return false;
                    }
                    IxviToLogMoreThreeEdge("more-three exact contact reprojected authoritative rail storedResidual="+railStoredResidual.ToString("G17")+" reprojectedResidual="+reprojectedRailResidual.ToString("G17"));
                    // From here on, the reprojected pcurve stands in for the stored one in the UV
                    // intersection, the logs and the periodic reference.
                    railCurve=reprojectedRailCurve;
                }

                IxviToLogMoreThreeEdge("more-three exact contact support="+IxviToFaceBrief(support)
                    +" opposite="+IxviToFaceBrief(oppositeSupport)
                    +" rail="+IxviToEdgeBrief(rail)
                    +" railUv="+IxviToCurveBrief(railCurve)
                    +" live="+IxviToEdgeBrief(liveEdge)
                    +" liveUv="+IxviToCurveBrief(liveCurve)
                    +" old="+IxviToPointBrief(oldContact));
                // All four curves are required: the UV search needs both pcurves, and the later 3D
                // stages need both 3D curves.
                if(rail?.Curve3D==null||railCurve==null||liveEdge?.Curve3D==null||liveCurve==null)
                {
                    reason="exact rail/live-edge pcurve missing";
                    return false;
                }

                // The patch-boundary rail is the contact generator.  Extend it only
                // slightly, by a small multiple of the circular radius, so nearly
                // tangent running edges are captured without allowing a macroscopic
                // false hit on a far face of the prism.
                var edgelessExtensionDistance=Math.Max(Math.Abs(radius)*4.0,a.endpointTolerance*64.0);
                var railLength=rail.Curve3D.Length;
                // Converts the 3D extension distance into a fraction of the rail's parameter
                // range. Example: radius 2 and tolerance 1e-6 give max(8, 6.4e-5) = 8; on a rail
                // 40 long, uvBudget = 0.2. A missing or near-zero length falls back to 1.0, which
                // extends the rail by a full length at each end.
                var uvBudget=double.IsFinite(railLength)&&railLength>a.endpointTolerance
                    ? edgelessExtensionDistance/railLength
                    : 1.0;
                var trimmedRailCurve=railCurve;
                try
                {
                    // Trimming to parameters outside [0,1] extends the pcurve past both ends. If
                    // the trim throws or returns null, the unextended pcurve is used.
                    var trimmed=railCurve.Trim(-uvBudget,1.0+uvBudget);
                    if(trimmed!=null) trimmedRailCurve=trimmed;
                }
                catch
                {
                }

                // These log lines are diagnostic only and do not feed into the result.
                IxviToLogMoreThreeEdge("exact-uv kind="+support.Surface.GetType().Name+"/"+railCurve.GetType().Name+"/"+liveCurve.GetType().Name);
                IxviToLogMoreThreeEdge("exact-uv rail-p="+railCurve.StartPoint.ToString()+" -> "+railCurve.EndPoint.ToString());
                IxviToLogMoreThreeEdge("exact-uv rail-d="+railCurve.StartDirection.ToString()+" -> "+railCurve.EndDirection.ToString());
                IxviToLogMoreThreeEdge("exact-uv work-p="+trimmedRailCurve.StartPoint.ToString()+" -> "+trimmedRailCurve.EndPoint.ToString());
                IxviToLogMoreThreeEdge("exact-uv live-p="+liveCurve.StartPoint.ToString()+" -> "+liveCurve.EndPoint.ToString());
                IxviToLogMoreThreeEdge("exact-uv live-d="+liveCurve.StartDirection.ToString()+" -> "+liveCurve.EndDirection.ToString());
                GeoPoint2DWithParameter[] intersections;
                try
                {
                    // Intersects the extended rail pcurve with the live edge's pcurve. An
                    // exception becomes the failure reason instead of propagating.
                    intersections=trimmedRailCurve.Intersect(liveCurve);
                }
                catch(Exception ex)
                {
                    reason="rail/live-edge intersection "+ex.GetType().Name+": "+ex.Message;
                    return false;
                }
                if(intersections==null||intersections.Length==0)
                {
                    reason="exact rail continuation does not meet live edge";
                    return false;
                }

                // Among all UV intersections, keeps the usable one with the lowest score. contact
                // and liveParameter change only when a candidate wins.
                var best=double.MaxValue;
                b.authoritativeWorkingRail=null;
                b.bestAuthoritativeWorkingParameter=double.NaN;
                foreach(var gp in intersections)
                {
                    var p=gp.p;
                    var railPoint=support.Surface.PointAt(p);
                    // The 3D distance from the old contact must stay within the same extension
                    // distance used for the trim, plus tolerance.
                    var extension=railPoint|oldContact;
                    // A true contact lies on the stripe face's surface and on the opposite support
                    // at once, so both distances must be within the endpoint tolerance.
                    var opp1=stripe.StripeFace.Surface.GetDistance(railPoint);
                    var opp2=oppositeSupport.Surface.GetDistance(railPoint);
                    var edgeResidual=GetSurfacePointDistanceToEdge(liveEdge,railPoint);
                    // The point's parameter on the live edge is taken both from the 3D curve and
                    // from the pcurve. Both must fall in [0,1], with 1e-6 slack.
                    var contactEdge=liveEdge.Curve3D.PositionOf(railPoint);
                    var liveParam=liveCurve.PositionOf(gp.p);
                    var usable=
                        double.IsFinite(extension)&&
                        double.IsFinite(opp1)&&double.IsFinite(opp2)&&
                        double.IsFinite(edgeResidual)&&
                        double.IsFinite(contactEdge)&&double.IsFinite(liveParam)&&
                        extension<=edgelessExtensionDistance+a.endpointTolerance&&
                        opp1<=a.endpointTolerance&&opp2<=a.endpointTolerance&&
                        edgeResidual<=a.endpointTolerance&&
                        liveParam>=-1.0e-6&&liveParam<=1.0+1.0e-6&&
                        contactEdge>=-1.0e-6&&contactEdge<=1.0+1.0e-6;
                    IxviToLogMoreThreeEdge("more-three exact transition candidate support="+support.Surface.GetType().Name
                        +" parameters="+gp.par1.ToString("G17")+"/"+gp.par2.ToString("G17")
                        +" residuals="+opp1.ToString("G17")+"/"+opp2.ToString("G17")+"/"+edgeResidual.ToString("G17")
                        +" extension="+extension.ToString("G17")
                        +" point="+IxviToPointBrief(railPoint)
                        +" accepted="+usable.ToString());
                    if(!usable) continue;
                    // Residuals dominate the score; the extension, scaled by 1e-12, only breaks
                    // ties. Example: two candidates with zero residuals at distances 3 and 5 score
                    // 3e-12 and 5e-12, so the nearer one wins.
                    var score=opp1+opp2+edgeResidual+extension*1.0e-12;
                    if(score<best)
                    {
                        best=score;
                        contact=railPoint;
                        // The live parameter comes from the 3D position, clamped to [0,1], and not
                        // from the pcurve parameter.
                        liveParameter=Math.Max(0.0,Math.Min(1.0,contactEdge));
                    }
                }
                // liveParameter is still NaN only when no candidate passed every check.
                if(!double.IsFinite(liveParameter))
                {
                    reason="no exact local rail/live-edge contact passed residual checks";
                    return false;
                }

                // Second stage: the UV candidate is replaced by a point found on the 3D rail
                // itself, so the connector can be trimmed from that curve.
                AuthoritativeSearchScope search=default;
                try
                {
                    // The extension trim is applied to the clone rather than to rail.Curve3D. The
                    // clone uses the same uvBudget range as the pcurve trim.
                    b.authoritativeWorkingRail=b.authoritativeRail.Curve3D.Clone();
                    b.authoritativeWorkingRail.Trim(-uvBudget,1.0+uvBudget);
                    search.liveCurve3D=liveEdge.Curve3D.Clone();
                    // The three output arrays are parallel. Taking the minimum of their lengths,
                    // with null counted as 0, keeps the loop within every array.
                    Curves.Intersect(b.authoritativeWorkingRail,search.liveCurve3D,out var railParameters,out var liveParameters,out var csgContacts);
                    var count=Math.Min(csgContacts!=null?csgContacts.Length:0,
                                    Math.Min(railParameters!=null?railParameters.Length:0,
                                            liveParameters!=null?liveParameters.Length:0));
                    search.bestAuthoritativeScore=double.MaxValue;
                    search.refinedContact=GeoPoint.Origin;
                    search.refinedLiveParameter=double.NaN;
                    // The UV-derived contact goes into search, which the recording and scoring
                    // helpers receive by ref.
                    search.uvCandidateContact=contact;
                    for(var intersectionIndex=0;intersectionIndex<count;intersectionIndex++)
                    {
                        // Each 3D intersection is offered to the recorder. The recorder may set
                        // b.bestAuthoritativeWorkingParameter and the refined fields in search.
                        IxviToRecordAuthoritativeSolution(railParameters[intersectionIndex],
                            liveParameters[intersectionIndex],ref a,ref b,ref search);
                    }

                    // Fallback when no exact intersection was recorded: look for the rail
                    // parameter of closest approach to the live edge.
                    if(!double.IsFinite(b.bestAuthoritativeWorkingParameter))
                    {
                        int coarseBestIndex=-1;
                        var coarseBestScore=double.MaxValue;
                        // 129 samples at steps of 1/128, from 0 to 1 inclusive.
                        for(int coarseIndex=0;coarseIndex<=128;coarseIndex++)
                        {
                            var trial=coarseIndex/128.0;
                            var trialScore=IxviToEvaluateAuthoritativeScore(trial,out _,ref b,ref search);
                            if(trialScore<coarseBestScore)
                            {
                                coarseBestScore=trialScore;
                                coarseBestIndex=coarseIndex;
                            }
                        }
                        // coarseBestIndex stays -1 only if no sample scored below double.MaxValue,
                        // for example when every score is NaN.
                        if(coarseBestIndex>=0)
                        {
                            const double invPhi=0.6180339887498949;
                            // The bracket spans one sample on each side of the best sample,
                            // clamped to [0,1]. Example: index 64 gives [63/128, 65/128] =
                            // [0.4921875, 0.5078125]; index 0 gives [0, 1/128].
                            var lower=Math.Max(0.0,(coarseBestIndex-1)/128.0);
                            var upper=Math.Min(1.0,(coarseBestIndex+1)/128.0);
                            var left=upper-invPhi*(upper-lower);
                            var right=lower+invPhi*(upper-lower);
                            var leftScore=IxviToEvaluateAuthoritativeScore(left,out _,ref b,ref search);
                            var rightScore=IxviToEvaluateAuthoritativeScore(right,out _,ref b,ref search);
                            // Each golden-section step shrinks the bracket by 0.618 and reuses one
                            // earlier evaluation. After 96 steps, a starting width of 2/128 falls
                            // to about 1e-22, below double resolution for a parameter near 1.
                            for(int interpolationIndex=0;interpolationIndex<96;interpolationIndex++)
                            {
                                // The side with the lower score is kept. The old left point
                                // becomes the new right point, or the reverse, so each step costs
                                // only one new evaluation.
                                if(leftScore<=rightScore)
                                {
                                    upper=right;
                                    right=left;
                                    rightScore=leftScore;
                                    left=upper-invPhi*(upper-lower);
                                    leftScore=IxviToEvaluateAuthoritativeScore(left,out _,ref b,ref search);
                                }
                                else
                                {
                                    lower=left;
                                    left=right;
                                    leftScore=rightScore;
                                    right=lower+invPhi*(upper-lower);
                                    rightScore=IxviToEvaluateAuthoritativeScore(right,out _,ref b,ref search);
                                }
                            }
                            var localTrial=0.5*(lower+upper);
                            var localApproachResidual=IxviToEvaluateAuthoritativeScore(localTrial,out var localLiveParameter,ref b,ref search);
                            // The closest approach counts as a touch only within max(radius·1e-8,
                            // 1e-8). Example: radius 2 gives 2e-8; radius 0.001 uses the 1e-8
                            // floor.
                            var exactApproachTolerance=Math.Max(Math.Abs(radius)*1.0e-8,1.0e-8);
                            IxviToLogMoreThreeEdge("exact connector authoritative closest approach residual="+
                                localApproachResidual.ToString("G17")+" parameter="+localTrial.ToString("G17"));
                            if(localApproachResidual<=exactApproachTolerance)
                            {
                                IxviToRecordAuthoritativeSolution(localTrial,localLiveParameter,ref a,ref b,ref search);
                            }
                        }
                    }

                    // Refinement must yield both a rail parameter and a live-edge parameter;
                    // otherwise the UV candidate is rejected as well.
                    if(!double.IsFinite(b.bestAuthoritativeWorkingParameter)||!double.IsFinite(search.refinedLiveParameter))
                    {
                        reason="authoritative 3d rail does not meet live edge on accepted branch";
                        return false;
                    }
                    // The gap between the UV candidate and the 3D-refined point is logged. The
                    // refined point replaces contact.
                    var uvRefinementDelta=search.refinedContact|contact;
                    contact=search.refinedContact;
                    liveParameter=Math.Max(0.0,Math.Min(1.0,search.refinedLiveParameter));
                    IxviToLogMoreThreeEdge("exact connector refined by authoritative 3d intersection uvDelta="+
                        uvRefinementDelta.ToString("G17")+" railParameter="+b.bestAuthoritativeWorkingParameter.ToString("G17")
                        +" liveParameter="+liveParameter.ToString("G17"));
                }
                catch(Exception ex)
                {
                    reason="authoritative 3d rail/live-edge intersection "+ex.GetType().Name+": "+ex.Message;
                    return false;
                }

                try
                {
                    // The old contact's parameter is taken on the extended working rail, so it can
                    // lie slightly outside [0,1].
                    var oldContactParameter=b.authoritativeWorkingRail?.PositionOf(oldContact)??double.NaN;
                    if(b.authoritativeWorkingRail==null||!double.IsFinite(oldContactParameter)||!double.IsFinite(b.bestAuthoritativeWorkingParameter))
                    {
                        reason="authoritative connector parameter invalid";
                        return false;
                    }
                    var authoritativeCurve=b.authoritativeWorkingRail.Clone();
                    // The connector is the piece of the working rail between the old and new
                    // contacts. Min and max give a valid trim interval whichever contact comes
                    // first on the rail.
                    var authoritativeStart=Math.Min(oldContactParameter,b.bestAuthoritativeWorkingParameter);
                    var authoritativeEnd=Math.Max(oldContactParameter,b.bestAuthoritativeWorkingParameter);
                    authoritativeCurve.Trim(authoritativeStart,authoritativeEnd);
                    // After the trim, the curve's direction follows the rail. It is reversed if
                    // that matches better, so it runs from oldContact to contact.
                    var forwardChordError=(authoritativeCurve.StartPoint|oldContact)+(authoritativeCurve.EndPoint|contact);
                    var reversedChordError=(authoritativeCurve.StartPoint|contact)+(authoritativeCurve.EndPoint|oldContact);
                    if(reversedChordError<forwardChordError)
                    {
                        authoritativeCurve.Reverse();
                    }
                    var endpointResidual=Math.Max(authoritativeCurve.StartPoint|oldContact,
                        authoritativeCurve.EndPoint|contact);
                    // Example: radius 5 gives a tolerance of 5e-7; any radius below 1 uses the
                    // 1e-7 floor.
                    var exactTrimTolerance=Math.Max(Math.Abs(radius)*1.0e-7,1.0e-7);
                    if(!double.IsFinite(endpointResidual)||endpointResidual>exactTrimTolerance)
                    {
                        reason="authoritative connector endpoints mismatch residual="+endpointResidual.ToString("G17");
                        return false;
                    }
                    // A clone is projected, so authoritativeCurve stays the 3D output.
                    var projectedCurve=support.Surface.GetProjectedCurve(authoritativeCurve.Clone(),0.0);
                    if(projectedCurve==null)
                    {
                        reason="authoritative connector projection failed";
                        return false;
                    }
                    // Wrapping the pcurve in a SurfaceCurve gives its 3D endpoints, so orientation
                    // can be compared with the 3D connector.
                    ICurve projectedEdgeCurve=new SurfaceCurve(support.Surface,projectedCurve.Clone());
                    var forwardProjectionError=(projectedEdgeCurve.StartPoint|oldContact)+(projectedEdgeCurve.EndPoint|contact);
                    var reversedProjectionError=(projectedEdgeCurve.StartPoint|contact)+(projectedEdgeCurve.EndPoint|oldContact);
                    if(reversedProjectionError<forwardProjectionError)
                    {
                        projectedCurve.Reverse();
                        projectedEdgeCurve=new SurfaceCurve(support.Surface,projectedCurve.Clone());
                    }
                    // The old contact's UV is shifted into the rail pcurve's periodic range. The
                    // projected curve's start is then moved into that same period, so the
                    // connector's UV continues from the rail's UV.
                    var projectionReference=support.Surface.PositionOf(oldContact);
                    SurfaceHelper.AdjustPeriodic(support.Surface,railCurve.GetExtent(),ref projectionReference);
                    SurfaceHelper.AdjustPeriodicStartPoint(support.Surface,projectionReference,projectedCurve);
                    var projectionEndpointError=Math.Max(projectedEdgeCurve.StartPoint|oldContact,
                        projectedEdgeCurve.EndPoint|contact);
                    double projectionDenseError=0.0;
                    // 65 evenly spaced samples give the largest deviation between the 3D connector
                    // and the surface image of its pcurve.
                    for(int denseIndex=0;denseIndex<=64;denseIndex++)
                    {
                        var t=denseIndex/64.0;
                        projectionDenseError=Math.Max(projectionDenseError,
                            authoritativeCurve.PointAt(t)|support.Surface.PointAt(projectedCurve.PointAt(t)));
                    }
                    // These extra samples sit very close to both ends, where an end deviation
                    // could fall between two evenly spaced samples.
                    double[] extraProjectionSamples={1.0e-9,1.0e-7,1.0e-5,1.0-1.0e-5,1.0-1.0e-7,1.0-1.0e-9};
                    foreach(double t in extraProjectionSamples)
                    {
                        projectionDenseError=Math.Max(projectionDenseError,
                            authoritativeCurve.PointAt(t)|support.Surface.PointAt(projectedCurve.PointAt(t)));
                    }
                    // The endpoint error and the sampled error must each be within the same trim
                    // tolerance as the 3D endpoints.
                    if(!double.IsFinite(projectionEndpointError)||!double.IsFinite(projectionDenseError)||
                        projectionEndpointError>exactTrimTolerance||
                        projectionDenseError>exactTrimTolerance)
                    {
                        reason="authoritative connector projection mismatch endpoint="+
                            projectionEndpointError.ToString("G17")+" dense="+projectionDenseError.ToString("G17");
                        return false;
                    }
                    exactConnectorCurve3D=authoritativeCurve;
                    exactConnectorPCurve=projectedCurve;
                    IxviToLogMoreThreeEdge("exact connector kept authoritative 3d interval="+
                        oldContactParameter.ToString("G17")+".."+b.bestAuthoritativeWorkingParameter.ToString("G17")+
                        " endpointResidual="+endpointResidual.ToString("G17")+" projectionResidual="+
                        projectionDenseError.ToString("G17")+" curve="+
                        authoritativeCurve.GetType().Name+"/"+projectedCurve.GetType().Name);
                }
                catch(Exception ex)
                {
                    // Outputs set before the exception are cleared, so a false return never
                    // carries a half-built connector.
                    exactConnectorPCurve=null;
                    exactConnectorCurve3D=null;
                    reason="exact connector trim "+ex.GetType().Name+": "+ex.Message;
                    return false;
                }

                return true;
            }

            /// <summary>
            /// Compares a UV candidate with the 3D rail at 33 samples, mapped through the support
            /// surface, in both directions. residual is the worst deviation of the better
            /// direction. It stays double.MaxValue when the candidate or the rail curve is missing,
            /// or when evaluation throws early.
            /// </summary>
            internal bool IxviToCandidateMatchesAuthoritative(ICurve2D candidate,out double residual,ref ExactContactScope a)
            {
                residual=double.MaxValue;
                if(candidate==null||a.authoritativeRail?.Curve3D==null)
                {
                    return false;
                }
                try
                {
                    double direct=0.0;
                    double reversed=0.0;
                    for(int i=0;i<=32;i++)
                    {
                        double t=i/32.0;
                        GeoPoint rail=a.authoritativeRail.Curve3D.PointAt(t);
                        direct=Math.Max(direct,rail|a.support.Surface.PointAt(candidate.PointAt(t)));
                        reversed=Math.Max(reversed,rail|a.support.Surface.PointAt(candidate.PointAt(1.0-t)));
                    }
                    residual=Math.Min(direct,reversed);
                    // Side effect: the candidate is reversed in place when the reversed direction
                    // fits better, so the caller's curve now runs with the rail.
                    if(reversed<direct) candidate.Reverse();
                    // Example: radius 3 gives 3e-9, below the 1e-8 floor, so 1e-8 applies; radius
                    // 50 gives 5e-8.
                    var tolerance=Math.Max(Math.Abs(radius)*1.0e-9,1.0e-8);
                    return residual<=tolerance;
                }
                catch
                {
                    return false;
                }
            }

            /// <summary>
            /// Handles a rail that runs alongside the live edge, where no intersection exists. The
            /// contact becomes the live edge's point nearest the old contact, provided it sits a
            /// small sideways step away on both surfaces.
            /// </summary>
            internal bool IxviToFindParallelRailContact(IxviToFilletStripeData stripe,GeoObject.Face support,GeoObject.Face oppositeSupport,Edge liveEdge,GeoPoint oldContact,out Edge rail,out GeoPoint contact,out double liveParameter,out string reason,ref FilletCornerScope a)
            {
                rail=GetStripeRailForSupport(stripe,support);
                contact=GeoPoint.Origin;
                liveParameter=double.NaN;
                reason=null;
                if(rail?.Curve3D==null||liveEdge?.Curve3D==null||support?.Surface==null||oppositeSupport?.Surface==null)
                {
                    reason="parallel rail/live-edge geometry missing";
                    return false;
                }
                // Both parameters are clamped to [0,1] after the NaN check, so tangents and points
                // are read inside each curve.
                double railParameter=rail.Curve3D.PositionOf(oldContact);
                double liveOldParameter=liveEdge.Curve3D.PositionOf(oldContact);
                if(!double.IsFinite(railParameter)||!double.IsFinite(liveOldParameter))
                {
                    reason="parallel rail/live-edge projection parameter invalid";
                    return false;
                }
                railParameter=Math.Max(0.0,Math.Min(1.0,railParameter));
                liveOldParameter=Math.Max(0.0,Math.Min(1.0,liveOldParameter));
                GeoVector railTangent=rail.Curve3D.DirectionAt(railParameter);
                GeoVector liveTangent=liveEdge.Curve3D.DirectionAt(liveOldParameter);
                if(railTangent.IsNullVector()||liveTangent.IsNullVector())
                {
                    reason="parallel rail/live-edge tangent invalid";
                    return false;
                }
                railTangent.Norm();
                liveTangent.Norm();
                // |cos| of at least 0.999 means the tangents are within about 2.56 degrees of each
                // other, in either direction.
                double parallelism=Math.Abs(railTangent*liveTangent);
                if(parallelism<0.999)
                {
                    reason="rail and live edge are not parallel";
                    return false;
                }
                // This point is taken from the live edge at the old contact's projection, not from
                // the rail.
                GeoPoint railPoint=liveEdge.Curve3D.PointAt(liveOldParameter);
                GeoVector offsetVector=railPoint-oldContact;
                double offsetDistance=offsetVector.Length;
                // The offset must be nearly perpendicular to the live edge, with at most twice the
                // tolerance along it. It must also be longer than the tolerance and no longer than
                // max(2·radius, 64·tolerance). Example: radius 1.5 with tolerance 1e-6 allows up
                // to 3.
                double longitudinal=Math.Abs(offsetVector*liveTangent);
                double maxParallelOffset=Math.Max(Math.Abs(radius)*2.0,a.endpointTolerance*64.0);
                // The new point must lie on the support, on the opposite support and on the live
                // edge, each within the endpoint tolerance.
                double driverSurfaceError=support.Surface.GetDistance(railPoint);
                double oppositeSurfaceError=oppositeSupport.Surface.GetDistance(railPoint);
                double edgeError=GetSurfacePointDistanceToEdge(liveEdge,railPoint);
                bool accepted=double.IsFinite(offsetDistance)&&double.IsFinite(longitudinal)
                    &&double.IsFinite(driverSurfaceError)&&double.IsFinite(oppositeSurfaceError)&&double.IsFinite(edgeError)
                    &&offsetDistance>a.endpointTolerance&&offsetDistance<=maxParallelOffset+a.endpointTolerance
                    &&longitudinal<=a.endpointTolerance*2.0
                    &&driverSurfaceError<=a.endpointTolerance&&oppositeSurfaceError<=a.endpointTolerance
                    &&edgeError<=a.endpointTolerance;
                IxviToLogMoreThreeEdge("more-three parallel transition support="+support.Surface.GetType().Name
                    +" tangent="+parallelism.ToString("G17")
                    +" offset="+offsetDistance.ToString("G17")
                    +" longitudinal="+longitudinal.ToString("G17")
                    +" residuals="+driverSurfaceError.ToString("G17")+"/"+oppositeSurfaceError.ToString("G17")+"/"+edgeError.ToString("G17")
                    +" point="+IxviToPointBrief(railPoint)+" accepted="+accepted.ToString());
                if(!accepted)
                {
                    reason="parallel rail/live-edge projection failed residual checks";
                    return false;
                }
                contact=railPoint;
                // The live parameter is the clamped projection parameter of the old contact.
                liveParameter=liveOldParameter;
                return true;
            }

            /// <summary>
            /// Builds the corner patch between two stripes. Both stripes are rebuilt to the exact
            /// rail contacts, a Coons surface is bounded by the two rebuilt rails and two
            /// connectors, its edges are replaced by exact shared edges, and the bookkeeping moves
            /// to the rebuilt stripes. It returns false with middleFailure set at the first stage
            /// that fails.
            /// </summary>
            internal bool IxviToBuildSymmetricMiddlePatch(out GeoObject.Face middlePatch,out string middleFailure,ref FilletCornerScope a,ref SymmetricCornerScope b)
            {
                middlePatch=null;
                middleFailure=null;
                var result=new MiddlePatchScope();
                // All four rail contacts, one per support of each stripe, must be found;
                // evaluation stops at the first miss.
                if(!IxviToFindRailIntersectionOnFace(b.firstStripe,b.firstStripe.Support1,b.firstSupports,b.firstLiveContacts,out var firstRailOnS1)
                    ||!IxviToFindRailIntersectionOnFace(b.firstStripe,b.firstStripe.Support2,b.firstSupports,b.firstLiveContacts,out var firstRailOnS2)
                    ||!IxviToFindRailIntersectionOnFace(b.secondStripe,b.secondStripe.Support1,b.secondSupports,b.secondLiveContacts,out var secondRailOnS1)
                    ||!IxviToFindRailIntersectionOnFace(b.secondStripe,b.secondStripe.Support2,b.secondSupports,b.secondLiveContacts,out var secondRailOnS2))
                {
                    middleFailure="exact rail contacts cannot be mapped to both stripes";
                    return false;
                }

                // Each stripe is rebuilt using both of its rail contacts as adjacent exact
                // endpoints. A null stripe or rail also counts as failure.
                if(!IxviToRebuildStripeForBothSplayAdjacentExactEndpoints(
                    b.firstStripe.Support1,a.firstSourceEdge,b.firstStripe,b.firstJointCurve,
                    IxviToChooseAuxiliaryOppositeSupport(b.firstJointCurve,b.firstStripe.Support1),
                    firstRailOnS1,b.firstStripe.TangentRailOnSupport1,out var firstRebuiltStripe,
                    out var firstRebuiltRail,out var firstRebuiltCenter,out var firstRebuiltFailure,
                    firstRailOnS1,firstRailOnS2,null)
                    ||firstRebuiltStripe==null||firstRebuiltRail==null)
                {
                    middleFailure="first stripe exact trim failed: "+(firstRebuiltFailure??"unknown reason");
                    return false;
                }
                if(!IxviToRebuildStripeForBothSplayAdjacentExactEndpoints(
                    b.secondStripe.Support1,a.secondSourceEdge,b.secondStripe,b.secondJointCurve,
                    IxviToChooseAuxiliaryOppositeSupport(b.secondJointCurve,b.secondStripe.Support1),
                    secondRailOnS1,b.secondStripe.TangentRailOnSupport1,out var secondRebuiltStripe,
                    out var secondRebuiltRail,out var secondRebuiltCenter,out var secondRebuiltFailure,
                    secondRailOnS1,secondRailOnS2,null)
                    ||secondRebuiltStripe==null||secondRebuiltRail==null)
                {
                    middleFailure="second stripe exact trim failed: "+(secondRebuiltFailure??"unknown reason");
                    return false;
                }

                // The rebuilt rails give the left and right sides. The stored connector curves
                // give the other two sides: index 0 contacts joined to each other and index 1
                // contacts joined to each other.
                var leftCorner=IxviToTrimSegmentToContacts(firstRebuiltRail,b.firstLiveContacts[0],b.firstLiveContacts[1]);
                var rightCorner=IxviToTrimSegmentToContacts(secondRebuiltRail,b.secondLiveContacts[0],b.secondLiveContacts[1]);
                var middleFirstConnector=IxviToTrimSegmentToContacts(b.middleConnectorCurves[0],b.firstLiveContacts[0],b.secondLiveContacts[0]);
                var middleSecondConnector=IxviToTrimSegmentToContacts(b.middleConnectorCurves[1],b.firstLiveContacts[1],b.secondLiveContacts[1]);
                if(leftCorner==null||rightCorner==null||middleFirstConnector==null||middleSecondConnector==null)
                {
                    middleFailure="rebuilt middle-patch boundary orientation failed";
                    return false;
                }
                // The boundaries are passed in the order left, second connector, right, first
                // connector, and the face is trimmed to the unit square of the Coons parameters.
                var middleSurface=new CoonsBoundarySurface(leftCorner,middleSecondConnector,
                    rightCorner,middleFirstConnector);
                result.completed=GeoObject.Face.MakeFace(middleSurface,
                    new SimpleShape(Border.MakeRectangle(0.0,1.0,0.0,1.0)));
                if(result.completed==null)
                {
                    middleFailure="rebuilt middle corner face construction failed";
                    return false;
                }
                // The new patch copies its attributes from the original first stripe face.
                result.completed.CopyAttributes(b.firstStripe.StripeFace);
                var middleFirstSource=IxviToBuildStripeSourceBoundaryEdge(a.firstSourceEdge,firstRebuiltStripe,
                    firstRebuiltRail,ref a);
                var middleSecondSource=IxviToBuildStripeSourceBoundaryEdge(a.secondSourceEdge,secondRebuiltStripe,
                    secondRebuiltRail,ref a);
                // These are the patch's own provisional edges between each pair of contacts; the
                // fitting below swaps them for exact edges.
                var middleLeftContinuation=IxviToFindEdgeBetweenContacts(result.completed,b.firstLiveContacts[0],b.firstLiveContacts[1],ref a);
                var middleRightContinuation=IxviToFindEdgeBetweenContacts(result.completed,b.secondLiveContacts[0],b.secondLiveContacts[1],ref a);
                var middleConnectorSources=new[]
                {
                    IxviToFindEdgeBetweenContacts(result.completed,b.firstLiveContacts[0],b.secondLiveContacts[0],ref a),
                    IxviToFindEdgeBetweenContacts(result.completed,b.firstLiveContacts[1],b.secondLiveContacts[1],ref a)
                };
                if(middleFirstSource?.Curve3D==null||middleSecondSource?.Curve3D==null
                    ||middleLeftContinuation==null||middleRightContinuation==null
                    ||middleConnectorSources.Any(edge=>edge==null))
                {
                    middleFailure="rebuilt middle-patch boundaries could not be identified";
                    return false;
                }
                // Cleared first, so any failure message comes from this fitting pass.
                result.exactFailure=null;

                // The patch's side edges are fitted to the rebuilt stripe faces, using the
                // stripes' source-edge pcurves. The helper also swaps the edge on the patch.
                if(!IxviToFitStripeBoundaryToFace(middleLeftContinuation,firstRebuiltStripe.StripeFace,
                    middleFirstSource.Curve2D(firstRebuiltStripe.StripeFace),null,
                    out var middleFirstExactEdge,ref a,ref result)
                    ||!IxviToFitStripeBoundaryToFace(middleRightContinuation,secondRebuiltStripe.StripeFace,
                        middleSecondSource.Curve2D(secondRebuiltStripe.StripeFace),null,
                        out var middleSecondExactEdge,ref a,ref result))
                {
                    middleFailure="rebuilt stripe section sharing failed: "+result.exactFailure;
                    return false;
                }

                // Each connector edge of the patch is fitted to the matching second-stripe
                // support. Its connector curve is passed as the authoritative 3D curve.
                var middleSecondSupportEdges=new Edge[2];
                for(int i=0;i<2;i++)
                {
                    ICurve2D middleSupportCurve=null;
                    try
                    {
                        // Projection errors become null, which is reported as a missing support
                        // pcurve.
                        middleSupportCurve=b.secondSupports[i].Surface.GetProjectedCurve(b.middleConnectorCurves[i],0.0);
                    }
                    catch
                    {
                        middleSupportCurve=null;
                    }
                    if(middleSupportCurve==null||!IxviToFitStripeBoundaryToFace(middleConnectorSources[i],
                        b.secondSupports[i],middleSupportCurve,
                        b.middleConnectorCurves[i],out middleSecondSupportEdges[i],ref a,ref result))
                    {
                        middleFailure="rebuilt middle support boundary failed: "+(result.exactFailure??"support pcurve missing");
                        return false;
                    }
                    IxviToMarkPhysicalCurvedJunctionRail(middleSecondSupportEdges[i].Curve3D,
                        "symmetric-rebuilt-middle-support-boundary");
                }

                // Each rebuilt stripe face now takes the exact edge it shares with the patch, in
                // place of its source boundary edge.
                if(!IxviToReplaceFaceEdge(firstRebuiltStripe.StripeFace,middleFirstSource,middleFirstExactEdge,ref a)
                    ||!IxviToReplaceFaceEdge(secondRebuiltStripe.StripeFace,middleSecondSource,middleSecondExactEdge,ref a))
                {
                    middleFailure="rebuilt stripe section replacement failed";
                    return false;
                }

                // Cleanup runs after the replacement, and the bookkeeping update follows, so the
                // maps point at faces whose edges are already final.
                IxviToCleanupStripeAfterExactSectionReplacement(firstRebuiltStripe,middleFirstSource,middleFirstExactEdge);
                IxviToCleanupStripeAfterExactSectionReplacement(secondRebuiltStripe,middleSecondSource,middleSecondExactEdge);
                UpdateReplacedFilletFaceBookkeeping(a.firstSourceEdge,b.firstStripe,firstRebuiltStripe);
                UpdateReplacedFilletFaceBookkeeping(a.secondSourceEdge,b.secondStripe,secondRebuiltStripe);
                for(int i=0;i<2;i++)
                {
                    // Each support boundary edge is recorded as a tangential junction between its
                    // support and the new patch.
                    tangentialIntersectionEdges[middleSecondSupportEdges[i]]=
                        new Tuple<GeoObject.Face,GeoObject.Face>(b.secondSupports[i],result.completed);
                }
                middlePatch=result.completed;
                IxviToLogMoreThreeEdge("more-three symmetric rebuilt-stripe middle corner committed patch="
                    +result.completed.GetHashCode().ToString()
                    +" centers="+firstRebuiltCenter.ToString()
                    +"/"+secondRebuiltCenter.ToString());
                return true;
            }

            /// <summary>
            /// Fits a provisional patch edge to an owner face, then replaces it on b.completed. On
            /// failure, b.exactFailure holds the reason. The fit treats the given curve as
            /// authoritative only when it is non-null.
            /// </summary>
            internal bool IxviToFitStripeBoundaryToFace(Edge provisional,GeoObject.Face owner,ICurve2D ownerPCurve,ICurve authoritativeCurve,out Edge exact,ref FilletCornerScope a,ref MiddlePatchScope b)
            {
                exact=null;
                var fitOk=IxviToFitStripeSectionEdgeToFace(provisional,b.completed,owner,ownerPCurve,
                    a.tolerance,out exact,out var failure,
                    authoritativeCurve!=null,authoritativeCurve);
                if(!fitOk)
                {
                    b.exactFailure=failure;
                    return false;
                }
                var replaceOk=IxviToReplaceFaceEdge(b.completed,provisional,exact,ref a);
                if(!replaceOk)
                {
                    b.exactFailure="rebuilt middle exact-edge replacement failed";
                    return false;
                }
                return true;
            }

            /// <summary>
            /// The original stripe's rails are removed before the rebuilt ones are added. If the
            /// rebuilt stripe reuses a rail edge, that edge ends up registered with the rebuilt
            /// stripe face.
            /// </summary>
            internal void UpdateReplacedFilletFaceBookkeeping(Edge source,IxviToFilletStripeData originalStripe,IxviToFilletStripeData rebuiltStripe)
            {
                tangentialIntersectionEdges.Remove(originalStripe.TangentRailOnSupport1);
                tangentialIntersectionEdges.Remove(originalStripe.TangentRailOnSupport2);
                filletStripes[source]=rebuiltStripe;
                // An entry exists only for some sources. When present, its first item is kept and
                // its face is swapped for the rebuilt stripe face.
                if(rawFillets.TryGetValue(source,out var raw))
                {
                    rawFillets[source]=new Tuple<ICurve,GeoObject.Face>(raw.Item1,rebuiltStripe.StripeFace);
                }
                if(rebuiltStripe.TangentRailOnSupport1!=null)
                {
                    tangentialIntersectionEdges[rebuiltStripe.TangentRailOnSupport1]=
                        new Tuple<GeoObject.Face,GeoObject.Face>(rebuiltStripe.Support1,rebuiltStripe.StripeFace);
                }
                if(rebuiltStripe.TangentRailOnSupport2!=null)
                {
                    tangentialIntersectionEdges[rebuiltStripe.TangentRailOnSupport2]=
                        new Tuple<GeoObject.Face,GeoObject.Face>(rebuiltStripe.Support2,rebuiltStripe.StripeFace);
                }
            }

        }

    }
}
