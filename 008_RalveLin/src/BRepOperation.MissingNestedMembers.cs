using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using Wintellect.PowerCollections;

namespace RalveLin
{
    using Path = RalveLin.GeoObject.Path;

    public partial class BRepOperation : OctTree<BRepItem>
    {
        partial class CalculationRailResolver
        {
            public double endpointTolerance;

            internal bool IsCalculationRailRegistered(Edge temporaryRail)
            {
                throw new NotImplementedException();
            }

            internal bool RegisterCalculationRailReplacement(Edge temporaryRail, Edge officialRail, IEnumerable<Face> resultFaceList, string stage)
            {
                throw new NotImplementedException();
            }

            public Action<string> trace;
        }

        partial class CompleteBRepUnion
        {
            public bool allowClosedSmoothLoop;

            public bool allowCurvedCommonSupport;

            public bool allowDistributedJunctionPatches;

            public bool allowMixedOpenSmoothChain;

            internal void CaptureRailIfRequested(Edge junctionRail)
            {
                throw new NotImplementedException();
            }

            internal bool CommitSelectedPhysicalEdge(Edge junctionRail, Face owner, Edge committedEdge, bool firstClosesAtEnd1, IEnumerable<Face> p4, string p5)
            {
                throw new NotImplementedException();
            }

            internal Edge CommitTrimmedCalculationEdge(Edge closingEdge)
            {
                throw new NotImplementedException();
            }

            public Dictionary<Face, List<SimpleShape>> cutsByFace;

            public Face directClosedCommonSupport;

            public Dictionary<Face, Face> directReplacementFacesByFace;

            public double endpointTolerance;

            internal bool IsDeletedOrMarkedEdge(Edge committedEdge)
            {
                throw new NotImplementedException();
            }

            internal bool IsRemovedEdge(Edge junctionRail)
            {
                throw new NotImplementedException();
            }

            public double localPrecision;

            internal void LogStage(string p0)
            {
                throw new NotImplementedException();
            }

            public Action<string> trace;

            internal bool TryGetMixedOpenChainCurrentReplacement(Face supportFace, out Face newestReplacement)
            {
                throw new NotImplementedException();
            }

            internal bool TryPrepareClosedCurvedCommonReplacement(Edge selectedEdge, Face supportFace, Edge tangentRail, out Face closedReplacement)
            {
                throw new NotImplementedException();
            }

            internal bool ValidRail(Edge junctionRail)
            {
                throw new NotImplementedException();
            }

            public Dictionary<Edge, Tuple<Face, Face>> knownIntersections;
        }

        partial class CurvedJunctionContext
        {
            public bool allowCurvedCommonSupport;

            public bool allowDistributedJunctionPatches;

            public HashSet<Face> calculationOnlyJunctionFaces;

            public Dictionary<Face, List<Edge>> curvedJunctionRailsBySupport;

            public double endpointTolerance;

            public bool exactCurvedTopologyMode;

            internal bool IsConsumedCalculationRail(Edge rail)
            {
                throw new NotImplementedException();
            }

            internal bool IsNonDegenerateRail(Edge rail)
            {
                throw new NotImplementedException();
            }

            internal bool IsPhysicalRail(Edge key)
            {
                throw new NotImplementedException();
            }

            public IEnumerable<Face> junctionFaces;

            public double localPrecision;

            public HashSet<Edge> pendingJunctionCalculationRails;

            public double radius;

            public Dictionary<Edge, Tuple<ICurve, Face>> rawFillets;

            public Dictionary<(Face, Vertex), GeoPoint> rollingSetbackPoints;

            public Edge[] selectedEdges;

            public Dictionary<Edge, Edge[]> tangentRailsBySelectedEdge;

            public Action<string> trace;

            public Dictionary<Face, Dictionary<Edge, Face>> unregisteredJunctionRailOwnersBySupport;

            public Dictionary<Edge, Tuple<Face, Face>> knownIntersections;

            internal void TraceStage(string stage)
            {
                throw new NotImplementedException();
            }
        }

        partial class EdgeRoundingContext
        {
            public Edge[] edges;

            internal bool IsCoplanarJoint(Edge source, Vertex vertex)
            {
                throw new NotImplementedException();
            }

            internal bool IsSmoothJoint(Edge source, Vertex vertex)
            {
                throw new NotImplementedException();
            }

            internal void LogRoundEdges(string p0)
            {
                throw new NotImplementedException();
            }

            public double radius;

            public Dictionary<Edge, Tuple<bool, bool>> solvedStationEndpoints;

            public Dictionary<Edge, Tuple<Face, Face>> tangentialIntersectionEdges;

            internal bool TryCreateSphericalFillet(ISurface contactSurface, Face cylinderFace, GeoPoint jointCenter, GeoPoint jointContact, GeoPoint startPoint, GeoPoint endPoint, ICurve spine, out Face sphericalFillet)
            {
                throw new NotImplementedException();
            }

            internal bool TryCreateTangentialEdge(Edge boundary, Face fillet, Face otherFace, ICurve2D p3, double p4, out Edge newEdge, out string message, bool p7, object p8)
            {
                throw new NotImplementedException();
            }
        }

        partial class FilletAssemblyScope
        {
            internal double cnj(Edge candidate, ref zn proximityScope)
            {
                throw new NotImplementedException();
            }

            internal bool cnk(Edge rail)
            {
                throw new NotImplementedException();
            }
        }

        partial class FilletBuilder
        {
            public Edge[] edges;

            internal void FilletTrace(string p0)
            {
                throw new NotImplementedException();
            }

            public double radius;

            internal double StripeRailResidual(IxviToFilletStripeData firstStripe, Edge firstCommonRail, double exactTolerance, GeoPoint candidatePoint)
            {
                throw new NotImplementedException();
            }

            internal bool TryIntersectLineRail(ICurve2D firstAnchor, IxviToFilletStripeData secondStripe, Edge secondCommonRail, GeoPoint secondCommonContact, Face commonFace, double maximumExtension, out GeoPoint2D exactCommonUv, out GeoPoint exactCommonContact, out string reason)
            {
                throw new NotImplementedException();
            }
        }

        partial class FilletContext
        {
            public Dictionary<Edge, IxviToFilletStripeData> filletStripes;

            internal ICurve2D GetStripeRailCurveOnSupport(Edge rail, Face support)
            {
                throw new NotImplementedException();
            }

            internal Edge GetStripeRailForSupport(IxviToFilletStripeData stripe, Face support)
            {
                throw new NotImplementedException();
            }

            internal double GetSurfacePointDistanceToEdge(Edge liveEdge, GeoPoint railPoint)
            {
                throw new NotImplementedException();
            }

            internal Edge IxviToBuildStripeSourceBoundaryEdge(Edge firstSourceEdge, IxviToFilletStripeData firstRebuiltStripe, ICurve firstRebuiltRail, ref FilletCornerScope a)
            {
                throw new NotImplementedException();
            }

            internal object IxviToChooseAuxiliaryOppositeSupport(ICurve firstJointCurve, Face support1)
            {
                throw new NotImplementedException();
            }

            internal void IxviToCleanupStripeAfterExactSectionReplacement(IxviToFilletStripeData firstRebuiltStripe, Edge middleFirstSource, Edge middleFirstExactEdge)
            {
                throw new NotImplementedException();
            }

            internal string IxviToCurveBrief(ICurve2D curve)
            {
                return curve == null ? "null" : curve.GetType().Name + " " + FormatPCurve(curve);
            }

            internal string IxviToEdgeBrief(Edge edge)
            {
                return DescribeEdge(edge);
            }

            internal double IxviToEvaluateAuthoritativeScore(double trial, out double _, ref ExactContactScope b, ref AuthoritativeSearchScope search)
            {
                throw new NotImplementedException();
            }

            internal Edge IxviToFindEdgeBetweenContacts(Face completed, GeoPoint p1, GeoPoint p2, ref FilletCornerScope a)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToFindRailIntersectionOnFace(IxviToFilletStripeData firstStripe, Face support1, object firstSupports, object firstLiveContacts, out object firstRailOnS1)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToFitStripeSectionEdgeToFace(Edge provisional, Face completed, Face owner, ICurve2D ownerPCurve, double tolerance, out Edge exact, out string failure, bool p7, ICurve authoritativeCurve)
            {
                throw new NotImplementedException();
            }

            internal void IxviToLogMoreThreeEdge(string p0)
            {
                throw new NotImplementedException();
            }

            internal string IxviToPointBrief(GeoPoint point)
            {
                return FormatPoint(point);
            }

            internal bool IxviToRebuildStripeForBothSplayAdjacentExactEndpoints(Face support1, Edge firstSourceEdge, IxviToFilletStripeData firstStripe, ICurve firstJointCurve, object p4, object firstRailOnS1, Edge tangentRailOnSupport1, out IxviToFilletStripeData firstRebuiltStripe, out ICurve firstRebuiltRail, out GeoPoint firstRebuiltCenter, out string firstRebuiltFailure, object firstRailOnS12, object firstRailOnS2, object p13)
            {
                throw new NotImplementedException();
            }

            internal void IxviToRecordAuthoritativeSolution(double localTrial, double localLiveParameter, ref FilletCornerScope a, ref ExactContactScope b, ref AuthoritativeSearchScope search)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToReplaceFaceEdge(Face stripeFace, Edge middleFirstSource, Edge middleFirstExactEdge, ref FilletCornerScope a)
            {
                throw new NotImplementedException();
            }

            internal ICurve IxviToTrimSegmentToContacts(ICurve firstRebuiltRail, GeoPoint p1, GeoPoint p2)
            {
                throw new NotImplementedException();
            }

            public double radius;

            public Dictionary<Edge, Tuple<ICurve, Face>> rawFillets;

            public Dictionary<Edge, Tuple<Face, Face>> tangentialIntersectionEdges;
        }

        partial class FilletCornerBuilder
        {
            public Dictionary<Edge, Edge> collapsedTerminalBoundarySources;

            internal void commitEdgeFaceMutations()
            {
                throw new NotImplementedException();
            }

            public GeoVector2D commonChord;

            internal Edge EdgeFromPoints(Face shavedCornerFace, GeoPoint startPoint, GeoPoint endPoint)
            {
                throw new NotImplementedException();
            }

            public Edge[] edges;

            public Dictionary<Edge, IxviToFilletStripeData> filletStripes;

            internal void IxviToAssignSharedSectionEdge(IxviToFilletStripeData firstExactStripe, Edge firstSharedSection, Edge exactSharedEdge)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToAttachCurvedWallBoundary(Face mainFace, ICurve officialMainWall, GeoPoint splitSupportPole, GeoPoint wallMiterPoint, out object _, out string mainWallFailure, Face curvedWallSupport)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToAttachPlanarPerimeterWallBoundary(Face firstNeighbor, GeoPoint firstPole, GeoPoint mixedCircleCenter, ICurve2D mixedFirstWallPCurve, string p4, Face mixedPointCornerFace)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToBuildFilletStripePairAtCornerAnchor(Face commonFace, Edge firstSourceEdge, IxviToFilletStripeData firstIxvitoRecord, ICurve firstSection, GeoPoint firstRaw, GeoPoint overlapPoint, Edge firstCommonRail, out IxviToFilletStripeData rebuiltFirstIxvito, out ICurve rebuiltFirstSection, out GeoPoint rebuiltFirstCenter, out string firstRebuildFailure, GeoPoint? independentFirstAnchor, GeoPoint? independentFirstWallPoint, Face mixedCurvedWallFace)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToCheckCurvedWallSection(Face firstStripeFace, ICurve oriented1, GeoPoint firstPole, string p3, Face curvedWallSupport)
            {
                throw new NotImplementedException();
            }

            internal void IxviToConstructOverlapAnchor(IxviToFilletStripeData firstIxvitoRecord, GeoPoint overlapPoint, GeoPoint firstWallPoint, out GeoPoint? independentFirstAnchor, out GeoPoint? independentFirstWallPoint)
            {
                throw new NotImplementedException();
            }

            internal GeoVector2D IxviToCurvedWallPCurveDirection(ICurve2D curvedStartPCurve, GeoPoint2D curvedStartUv, Face curvedWallSupport)
            {
                throw new NotImplementedException();
            }

            internal double IxviToCurveSpread(ICurve pointWall)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToFaceUsesConstructionBoundary(Face mainFace, out ICurve mainConstruction)
            {
                throw new NotImplementedException();
            }

            internal ICurve2D IxviToFilletMainRail(Edge firstCommonRail, Face commonFace)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToFilletReplaceEdgeToBoundary(Edge provisionalCommonEdge, Face collapsedWallFace, Face commonFace, ICurve2D commonPCurve, double cornerTolerance, out Edge sharedCommonEdge, out string collapsedCommonFailure, bool p7, object p8)
            {
                throw new NotImplementedException();
            }

            internal Edge IxviToFindCollapsedWallEdge(GeoPoint firstRaw, GeoPoint secondRaw, object p2, Face collapsedWallFace)
            {
                throw new NotImplementedException();
            }

            internal Edge IxviToFindEdgeBetween(Face mixedMiterFace, GeoPoint firstRaw, GeoPoint secondRaw)
            {
                throw new NotImplementedException();
            }

            internal Edge IxviToFindMiterEdge(Face mainFace, GeoPoint sectionMiterPoint, GeoPoint wallMiterPoint)
            {
                throw new NotImplementedException();
            }

            internal Edge IxviToFindRecordedStripeSection(IxviToFilletStripeData pendingFirstRebuiltStripe, Face stripeFace, ICurve firstDirectSection, out bool _, out double firstRecordedResidual, out ICurve2D _2)
            {
                throw new NotImplementedException();
            }

            internal Edge IxviToFindStripeSectionByArcLength(Face firstStripeFace, ICurve pointLeft, out bool firstLensReversed, out double firstArcResidual)
            {
                throw new NotImplementedException();
            }

            internal Edge IxviToFindTransitionEdge(GeoPoint firstRaw, GeoPoint secondRaw, Face curvedTransitionFace)
            {
                throw new NotImplementedException();
            }

            internal GeoPoint2D IxviToFindWallJointUv(Face firstNeighbor, GeoPoint wallJointPoint)
            {
                throw new NotImplementedException();
            }

            internal GeoVector2D IxviToNormalizeCurvedWallDirection(GeoPoint2D curvedStartUv, GeoVector2D curvedStartDirection, Face curvedWallSupport)
            {
                throw new NotImplementedException();
            }

            internal double IxviToParameterAtLength(ICurve wallRail, double splitLength)
            {
                throw new NotImplementedException();
            }

            internal GeoPoint IxviToPointAtArcLength(ICurve pointLeft, IEnumerable<GeoPoint> leftStations, IEnumerable<double> leftLengths, double probeParameter)
            {
                throw new NotImplementedException();
            }

            internal GeoPoint IxviToPointOnCurve(GeoPoint mixedInwardPole)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToPrepareSameParameterLensRail(Edge firstLensSection, Face firstStripeFace, bool firstLensReversed, out ICurve firstArcRail, out ICurve2D firstLensPCurve)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToRebindFilletStripeSectionForCornerPcurve(Face mixedPointStripeFace, IxviToFilletStripeData mixedPointStripe, ICurve mixedSectionEllipse, GeoPoint mixedCommonHint, GeoPoint mixedInwardPole, Face mixedPointCornerFace)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToRebuildRollingStripeAtSection(IxviToFilletStripeData firstExactStripe, ICurve exactSection, out IxviToFilletStripeData firstExactStripe2, out string rollingFailure, double directSectionTolerance)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToRebuildStripeAtExactSection(Edge firstSourceEdge, IxviToFilletStripeData pendingFirstRebuiltStripe, Edge firstRecordedSection, out IxviToFilletStripeData firstExactStripe, out ICurve firstExactSection, out string firstExactFailure, GeoPoint exactCommonPoint, GeoPoint exactPolePoint)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToReplaceStripeMainRail(Face firstNeighbor, GeoPoint firstPole, GeoPoint wallJointPoint, ICurve2D p3, string p4)
            {
                throw new NotImplementedException();
            }

            internal void IxviToRetireConstructionRail(ICurve pointWall, string p1)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToShareCollapsedWallSection(Face firstStripeFace, IxviToFilletStripeData pendingFirstRebuiltStripe, ICurve firstSection, GeoPoint firstRaw, GeoPoint firstPole, out Edge firstCollapsedBoundary, out string firstCollapsedFailure, double collapsedWallTolerance, Face collapsedWallFace)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToShareLensSection(ICurve pointLeft, Edge firstLensSection, bool firstLensReversed, ICurve2D firstLensPCurve, Face firstStripeFace, IxviToFilletStripeData pendingFirstRebuiltStripe, out string firstLensFailure, Face pointCornerFace, bool rebuildLensRailsByArcLength)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToStripeHasRecordedContactSection(IxviToFilletStripeData firstIxvitoRecord, ICurve firstSection, double cornerTolerance)
            {
                throw new NotImplementedException();
            }

            internal void IxviToTrackPlanarPerimeterCornerBoundary(Face firstNeighbor, Edge firstSourceEdge, IxviToFilletStripeData firstPointCornerStripe, GeoPoint firstPole)
            {
                throw new NotImplementedException();
            }

            internal ICurve IxviToTrimCurve(ICurve wallRail, double wallSplitParameter, double wallSplitParameter2)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToTryFindSelfOverlapBoundary(Face commonFace, IxviToFilletStripeData firstIxvitoRecord, Edge firstCommonRail, GeoPoint firstRaw, ICurve2D firstMainRail, IxviToFilletStripeData secondIxvitoRecord, Edge secondCommonRail, GeoPoint secondRaw, ICurve2D secondMainRail, double overlapSearchTolerance, out GeoPoint2D overlapUv, out GeoPoint overlapPoint, out bool overlapIsFinite, out string overlapFailure)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToTryGetChordTangent2D(Edge firstSourceEdge, Face firstStripeFace, GeoPoint firstRaw, out GeoVector2D firstChordTangent)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToTryGetSourceBoundaryTangent(Edge firstSourceEdge, out GeoVector mixedFirstSourceDirection)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToTryGetSourceEndpointNeighborhoodTangent(Edge firstSourceEdge, out GeoVector pointFirstSourceDirection)
            {
                throw new NotImplementedException();
            }

            public Edge mixedConvexConcaveInwardEndpointEdge;

            public bool mixedConvexConcavePlanarPerimeterCandidate;

            public bool overlapTruncationCommitted;

            public IxviToFilletStripeData pendingFirstOriginalStripe;

            public IxviToFilletStripeData pendingFirstRebuiltStripe;

            public IxviToFilletStripeData pendingSecondOriginalStripe;

            public IxviToFilletStripeData pendingSecondRebuiltStripe;

            public double radius;

            public Dictionary<(Face, Vertex), GeoPoint> rollingSetbackPoints;

            public Dictionary<Vertex, int> selectedVertexUseCount;

            public Dictionary<Edge, Tuple<Face, Face>> tangentialIntersectionEdges;

            internal void TraceFilletStructure(string p0)
            {
                throw new NotImplementedException();
            }

            internal void TrackMixedConvexConcaveInwardSetbackBoundary(Face firstNeighbor, Edge firstSourceEdge, IxviToFilletStripeData firstRebuiltForOwnership, GeoPoint firstPole)
            {
                throw new NotImplementedException();
            }

            internal bool TryCreateCornerSectionCircle(ICurve firstSection, GeoPoint firstCenter, out GeoPoint firstRaw, out GeoPoint firstPole, double cornerTolerance, Vertex jointVertex, Face commonFace)
            {
                throw new NotImplementedException();
            }

            public Edge wallJointTopologyEdge;

            public Face wallSetbackFace;
        }

        partial class FilletJunctionContext
        {
            public HashSet<Face> calculationOnlyJunctionFaces;

            public HashSet<Edge> consumedCalculationRailTombstones;

            public double endpointTolerance;

            internal bool HasCurrentCalculationRailOwner(Edge constructionRail)
            {
                throw new NotImplementedException();
            }

            internal bool IsCalculationOnlyRail(Edge constructionRail)
            {
                throw new NotImplementedException();
            }

            internal bool IsProvisionalCalculationRail(Edge provisionalBoundary)
            {
                throw new NotImplementedException();
            }

            public List<Face> junctionFaces;

            public HashSet<Edge> pendingJunctionCalculationRails;

            public Dictionary<Edge, Tuple<ICurve, Face>> rawFillets;

            public Action<string> trace;

            internal bool TryDeleteCalculationRailTarget(Edge constructionRail, string stage)
            {
                throw new NotImplementedException();
            }

            internal void TryTransferCalculationRailIdentity(Edge constructionRail, Edge physicalReplacement)
            {
                throw new NotImplementedException();
            }
        }

        partial class FullRectangularEndScope
        {
            internal Face FindFrontNeighbourFace(Edge e, Face front)
            {
                throw new NotImplementedException();
            }
        }

        partial class PlaneLinearExtendedScope
        {
            internal void fxe(string p0, IEnumerable<ICurve2D> rebuilt, ref ot details)
            {
                throw new NotImplementedException();
            }

            internal Face fxf(string p0, ref ot details)
            {
                throw new NotImplementedException();
            }

            internal bool fxg(Face endFace0, ref ou detail)
            {
                throw new NotImplementedException();
            }
        }

        partial class RectangularRimScope
        {
            public double radius;

            public Face result;

            public double tolerance;
        }

        partial class RoundEdgesState
        {
            internal Shell AcceptClosedCandidate(IEnumerable<Shell> sewn, string p1, ref PlaneLinearLocalFilletContext context, ref PlaneLinearLocalFilletGeometry geometry)
            {
                throw new NotImplementedException();
            }

            public Edge[] edges;

            internal ICurve ExtendSpineCurve(ICurve spine, double p1, ref PlaneLinearLocalFilletContext context)
            {
                throw new NotImplementedException();
            }

            internal Face FindEndFaceAtCorner(GeoPoint position, ref PlaneLinearLocalFilletContext context)
            {
                throw new NotImplementedException();
            }

            internal bool IsCurvedSideFace(Face sideFace)
            {
                throw new NotImplementedException();
            }

            internal void IxviToFilletTrace(string p0)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToIsValidTangentSurfaceReplacementResult(Shell exactCylinderReplacement, string p1, ref SinglePlanePlaneEdgeContext single)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToTryPlanePlaneChainPathBuilder(ref SinglePlanePlaneEdgeContext single)
            {
                throw new NotImplementedException();
            }

            internal void OrderCurveEndsByCorners(ICurve curve3D, out GeoPoint primaryStart, out GeoPoint primaryEnd, ref PlaneLinearLocalFilletGeometry geometry)
            {
                throw new NotImplementedException();
            }

            internal Shell PlaneLinearLocalFail(string p0, ref PlaneLinearLocalFilletContext context)
            {
                throw new NotImplementedException();
            }

            public double radius;

            public Shell toRound;

            internal bool TryGetEndSectionCurve(Face endFace0, GeoPoint position, out GeoPoint primaryEnd0, out GeoPoint secondaryEnd0, out ICurve2D sectionPCurve0, ref PlaneLinearLocalFilletContext context, ref PlaneLinearLocalFilletGeometry geometry)
            {
                throw new NotImplementedException();
            }

            internal bool TryGetTangentPCurves(Face fullFillet, Face primaryFace, Face secondaryFace, ICurve section, out ICurve2D primaryPCurve, out ICurve2D secondaryPCurve)
            {
                throw new NotImplementedException();
            }

            internal bool TryMakeSupportBasedSection(Face primaryFace, Face secondaryFace, ICurve spine, double filletRadius, out Ellipse section, object p5, object p6)
            {
                throw new NotImplementedException();
            }

            internal bool TryNormalizeSpineCurve(ICurve spine, out ICurve normalizedSpine, ref PlaneLinearLocalFilletContext context)
            {
                throw new NotImplementedException();
            }

            internal Shell TryPlaneLinearConvexCut(ref PlaneLinearLocalFilletContext context)
            {
                throw new NotImplementedException();
            }
        }

        partial class SectionBorderScope
        {
            public yb gjx;

            public Edge section;
        }

        partial class abc
        {
            internal double cod(ICurve curve3D, GeoPoint p1, ref abi coarsePoints)
            {
                throw new NotImplementedException();
            }
        }

        partial class kh
        {
            internal double cqq(ICurve curve3D, ISurface surface)
            {
                throw new NotImplementedException();
            }

            internal bool cqr(IEnumerable<Edge> openEdges, double boundaryAcceptance, out List<Edge> orderedOpenEdges)
            {
                throw new NotImplementedException();
            }
        }

        partial class oi
        {
            internal bool cub(Face endFace, GeoPoint2D endPoint, GeoPoint2D startPoint, double acceptedTol)
            {
                throw new NotImplementedException();
            }

            internal bool cuc(Face endFace, IxviToGeneralTangentSegment segment, Edge commonBoundaryEdge)
            {
                throw new NotImplementedException();
            }

            public List<IxviToAdaptiveFilletSection> edgeSections;

            public Face endFace0;

            public Face endFace1;

            public bool exactSweptFillet;

            public Face fullFillet;

            public PlaneLinearExtendedScope fxh;

            public double localPrecision;

            public ICurve selectedCurve;
        }

    }
}
