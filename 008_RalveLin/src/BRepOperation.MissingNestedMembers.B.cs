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
        partial class qn
        {
            internal bool cwc(double u0, ISurface surface, ref qo context)
            {
                throw new NotImplementedException();
            }

            internal bool cwe(ICurve2D uStart, ICurve2D uEnd, out double uScore, out bool uPrimaryFirst, ref qo context)
            {
                throw new NotImplementedException();
            }

            internal bool cxc(string inputReason, string reason)
            {
                throw new NotImplementedException();
            }

            internal bool cxe(IEnumerable<ICurve> roundEdgesConstructionRails, ICurve curve)
            {
                throw new NotImplementedException();
            }

            internal BoundingRect cxg(ISurface surface, BoundingRect p1, double localSurfaceRadius)
            {
                throw new NotImplementedException();
            }

            internal GeoPoint2D cxl(GeoPoint2D p0, GeoPoint2D startPoint)
            {
                throw new NotImplementedException();
            }

            internal ICurve2D cxo(Edge movingRail, Face linkSupport)
            {
                throw new NotImplementedException();
            }

            internal bool cxq(double contactPosition, out GeoPoint contactPoint, out GeoPoint2D contactUv, out double contactLineResidual, out double contactSupportResidual, ref tm cornerState, ref tu stripeState)
            {
                throw new NotImplementedException();
            }

            internal bool cxr(out double intersectionPosition, out GeoPoint mixedIntersectionPoint, out GeoPoint2D mixedIntersectionUv, out double mixedLineResidual, out double mixedSupportResidual, ref tm cornerState, ref tu stripeState)
            {
                throw new NotImplementedException();
            }

            internal double cxt(Edge sectionEdge1)
            {
                throw new NotImplementedException();
            }

            internal double cxu(Edge sectionEdge1)
            {
                throw new NotImplementedException();
            }

            internal bool cxv(Edge rail1, out GeoPoint originalJointStart, out GeoPoint originalJointEnd)
            {
                throw new NotImplementedException();
            }

            internal ICurve cxw(ICurve curve3D, GeoPoint originalJointEnd, GeoPoint originalRail2End)
            {
                throw new NotImplementedException();
            }

            internal Edge cxx(GeoPoint originalJointEnd, GeoPoint originalRail2End)
            {
                throw new NotImplementedException();
            }

            internal bool cxy(Edge otherSectionEdge, Edge newJointBottom)
            {
                throw new NotImplementedException();
            }

            internal bool cxz(Edge otherSectionEdge, Edge newJointBottom)
            {
                throw new NotImplementedException();
            }

            internal void cyd(IxviToFilletStripeData firstStripe, Edge firstJoint, Edge firstStripeBoundaryEdge)
            {
                throw new NotImplementedException();
            }

            internal ICurve cye(ICurve firstJointCurve, GeoPoint p1, GeoPoint p2)
            {
                throw new NotImplementedException();
            }

            internal bool cyf(Face firstSupport, GeoPoint bottomFirst, GeoPoint topFirst, out ICurve2D firstConnectorPCurve, out ICurve firstConnector, ref ue context)
            {
                throw new NotImplementedException();
            }

            internal Edge cyg(Face completedPatch, GeoPoint bottomFirst, GeoPoint bottomSecond, ref ue corner)
            {
                throw new NotImplementedException();
            }

            internal Edge cyh(Face support, Edge exact, ref ue context)
            {
                throw new NotImplementedException();
            }

            internal bool cyi(Face stripeFace, Edge firstJoint, Edge firstStripeBoundaryEdge, ref ue corner)
            {
                throw new NotImplementedException();
            }

            internal string cyk(GeoPoint firstExactLiveContact)
            {
                throw new NotImplementedException();
            }

            internal string cyl(ICurve2D p0)
            {
                throw new NotImplementedException();
            }

            internal string cym(Edge p0)
            {
                throw new NotImplementedException();
            }

            internal double cyn(ICurve first, ICurve second)
            {
              throw new NotImplementedException();
            }

            internal bool cyo(Face p0, GeoPoint p1, Edge composedFirstEdge, Face p3, GeoPoint p4, Edge composedSecondEdge, Edge p6, double firstLiveParameter, GeoPoint p8, double secondLiveParameter, GeoPoint p10, out ICurve2D p11, out ICurve firstConnectorCurve, out ICurve2D p13, out ICurve secondConnectorCurve, ref ue corner)
            {
                throw new NotImplementedException();
            }

            internal bool cyy(Face middleFace, Edge middleFirstLiveEdge, Edge firstPatchLiveEdge, ref ue context)
            {
                throw new NotImplementedException();
            }

            internal double dar(GeoPoint position, ref wx trimState)
            {
                throw new NotImplementedException();
            }

            public Func<(Edge, RalveLin.Vertex), bool> fyi;

            internal void fyo(string message)
            {
                throw new NotImplementedException();
            }

            internal bool fyq(Edge provisional, Face generated, Face support, ICurve2D supportPCurve, double tolerance, out Edge exact, out string failure)
            {
                throw new NotImplementedException();
            }

            internal bool fyq(Edge edge, Face sphericalFillet, Face cylinderFace, ICurve2D cylinderPCurve, double tolerance, out Edge nativeRail, out string replacementReason, bool preservePatchBoundary, ICurve authoritativeBoundary3D)
            {
                throw new NotImplementedException();
            }

            internal bool fyr(Face primaryFace, Face secondaryFace, ICurve trimmed, double filletRadius, out Ellipse arc, object p5, object p6)
            {
                throw new NotImplementedException();
            }

            internal Shell fys(Shell sourceShell, Edge edgeToRound, ICurve bestArc, double filletRadius)
            {
                throw new NotImplementedException();
            }

            internal void fzr(Edge provisional)
            {
                throw new NotImplementedException();
            }

            internal void fzs(ICurve curve3D, string p1)
            {
                throw new NotImplementedException();
            }

            internal bool fzu(Edge provisional, Edge boundary, IEnumerable<Face> p2, string p3)
            {
                throw new NotImplementedException();
            }

            internal bool fzv(Face f, out ICurve type)
            {
                throw new NotImplementedException();
            }

            internal bool gai(Edge sourceEdge, Vertex jointVertex, out Plane endpointPlane)
            {
                throw new NotImplementedException();
            }

            internal bool gav(Face support, Edge source, IxviToFilletStripeData stripe, ICurve section, GeoPoint sectionStart, GeoPoint firstContact, Edge tangentRail, out IxviToFilletStripeData rebuiltStripe, out ICurve rebuiltSection, out GeoPoint rebuiltCenter, out string failure, GeoPoint? firstAnchor, GeoPoint? secondAnchor, Face terminal)
            {
              throw new NotImplementedException();
            }

            internal bool gbj(IxviToFilletStripeData firstStripe, Face p1, Face p2, Edge p3, GeoPoint p4, out Edge? composedFirstEdge, out GeoPoint firstExactLiveContact, out double firstLiveParameter, out ICurve2D liveFirstContactUv, out ICurve liveFirstContact3D, out string failureLiveFirst, ref ue corner)
            {
                throw new NotImplementedException();
            }

            internal bool gbl(IxviToFilletStripeData firstStripe, Face p1, Face p2, Edge p3, GeoPoint p4, out Edge composedFirstEdge, out GeoPoint firstExactLiveContact, out double firstLiveParameter, out string failureLiveFirst, ref ue corner)
            {
                throw new NotImplementedException();
            }

            internal bool gbm(out Face? symmetricPatch, out string? symmetricFailure, ref ue corner, ref um state)
            {
                throw new NotImplementedException();
            }

            internal bool gcz(Edge source, GeoPoint top, GeoVector selectedWallShift, out Face supportFace, out GeoPoint basePoint, ref wq scope)
            {
                throw new NotImplementedException();
            }

            internal GeoPoint2D ggt(GeoPoint exactAnchorContact)
            {
                throw new NotImplementedException();
            }

            internal double ggu(ICurve2D oldRail1PCurve, GeoPoint2D jointStart)
            {
                throw new NotImplementedException();
            }

            internal bool ggv(ICurve2D oldRail2PCurve, double alongValue, out GeoPoint2D rail2Uv)
            {
                throw new NotImplementedException();
            }

            internal bool ggw(ICurve2D oldRail1PCurve, GeoPoint2D rail1Uv, out GeoPoint2D rail1Uv2, out double stored1T, out double stored1Residual)
            {
                throw new NotImplementedException();
            }

            internal void ggx(string p0, ICurve2D oldRail1PCurve, GeoPoint2D rail1Uv)
            {
                throw new NotImplementedException();
            }

            internal ICurve2D ggy(ICurve2D oldRail1PCurve, GeoPoint p1, GeoPoint2D rail1Uv)
            {
                throw new NotImplementedException();
            }

            internal Edge ggz(GeoPoint anchorOnRail1, GeoPoint anchorOnRail2)
            {
                throw new NotImplementedException();
            }

            internal Edge ggz(GeoPoint startPoint, GeoPoint endPoint, Edge newJointSection)
            {
                throw new NotImplementedException();
            }

            internal Edge ggz(GeoPoint anchorOnRail1, GeoPoint anchorOnRail2, Edge newJointSection, Edge newOtherSection)
            {
                throw new NotImplementedException();
            }

            internal Edge ggz(GeoPoint startPoint, GeoPoint endPoint, Edge newJointSection, Edge newOtherSection, Edge provisionalRail1)
            {
                throw new NotImplementedException();
            }

            internal bool gha(Edge candidate)
            {
                throw new NotImplementedException();
            }

            internal Edge ghb(Edge tangentRailOnSupport1, Edge provisionalRail1, Face support1, GeoPoint oldRail1Start, GeoPoint anchorOnRail1)
            {
                throw new NotImplementedException();
            }

            internal bool ghc(Edge candidate)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToAssertCalculationEdgeDeleted(Edge sectionEdge, Edge stripeEdge, IEnumerable<Face> p2, string p3)
            {
                throw new NotImplementedException();
            }

            internal void IxviToDeleteCalculationEdge(Edge sectionEdge)
            {
                throw new NotImplementedException();
            }

            internal void IxviToDeleteReplacedCalculationCurve(ICurve authoritativeBoundary, string p1)
            {
                throw new NotImplementedException();
            }

            internal Edge IxviToFindCollapsedWallSectionEdge(GeoPoint startPoint, GeoPoint endPoint, ICurve sectionCurve, ref uy a, ref vu c)
            {
                throw new NotImplementedException();
            }

            internal Edge IxviToFindEdgeOnCurve(Face pointCornerFace, ICurve synchronizedSectionCurve, out bool stripeSameAsLens, out double sectionDeviation)
            {
                throw new NotImplementedException();
            }

            internal Edge IxviToFindPatchBoundaryEdge(Face patchFace, GeoPoint startPoint, GeoPoint endPoint, ref uy a)
            {
                throw new NotImplementedException();
            }

            internal Edge IxviToFindSetbackBoundaryEdge(Face setbackFace, GeoPoint wallStart, GeoPoint wallEnd, ref uy a)
            {
                throw new NotImplementedException();
            }

            internal bool IxviToReplaceEdgeLikePointCorner(Edge requestedBoundary, Face patchFace, Face curvedWallSupport, ICurve2D sectionPCurve, double cornerTolerance, out Edge sharedBoundary, out string shareReason, bool p7, ICurve replacementCurve)
            {
                throw new NotImplementedException();
            }

            internal void gay(Edge rail)
            {
                throw new NotImplementedException();
            }
        }

        partial class sj
        {
            internal GeoPoint DropPL(GeoPoint position, GeoPoint location, GeoVector direction)
            {
                throw new NotImplementedException();
            }
        }

        partial class te
        {
            internal bool cxm(ISurface offsetSurface1, ISurface offsetSurface2, ISurface cornerPlaneSurface, ref GeoPoint cornerPlanePoint, ref GeoPoint2D sourceFirstAxis, ref GeoPoint2D sourceSecondAxis, ref GeoPoint2D cornerPlaneUv)
            {
                throw new NotImplementedException();
            }
        }

        partial class zm
        {
            public bool allowClosedSmoothLoop;

            public bool allowCurvedCommonSupport;

            public bool allowDistributedJunctionPatches;

            public bool allowMixedOpenSmoothChain;

            public List<Face> assembledFaces;

            internal bool cnm(ICurve2D previousCurve, double nextParameter, double previousParameter, out ICurve2D trimmedPrevious)
            {
                throw new NotImplementedException();
            }

            internal string coe(Face key, IEnumerable<Edge> p1)
            {
                throw new NotImplementedException();
            }

            internal bool cog(ICurve2D existingRollingReceivingSeam, out ICurve2D rollingReceiverCurve, out double rollingResidual, Edge roundedRollingBoundary, Face receivingFace, double roundedCurveTolerance)
            {
                throw new NotImplementedException();
            }

            public Face committedTrimmedReplacement;

            public Dictionary<Face, List<Edge>> curvedJunctionRailsBySupport;

            public HashSet<Edge> curvedJunctionRailsConsumedByStripeOnSupport;

            public Face directClosedCommonSupport;

            public double endpointTolerance;

            public HashSet<Edge> exactStripeSupportBoundariesProtectedFromPaving;

            public Func<Edge, bool> gmk;

            internal void gml(string p0)
            {
                throw new NotImplementedException();
            }

            internal bool gmp(Edge p0)
            {
                throw new NotImplementedException();
            }

            internal bool gmq(Edge key)
            {
                throw new NotImplementedException();
            }

            internal bool gmr(Edge rail)
            {
                throw new NotImplementedException();
            }

            internal void gms(Edge edge2)
            {
                throw new NotImplementedException();
            }

            internal bool gmu(Edge rail)
            {
                throw new NotImplementedException();
            }

            internal bool gmv(Edge rail)
            {
                throw new NotImplementedException();
            }

            internal bool gmw(Edge rail)
            {
                throw new NotImplementedException();
            }

            internal bool gnc(Edge calculationRail)
            {
                throw new NotImplementedException();
            }

            internal void gnd(Edge edge2, string p1)
            {
                throw new NotImplementedException();
            }

            internal Edge gni(Edge edge4)
            {
                throw new NotImplementedException();
            }

            internal bool gnj(Edge calculationRail, Face item14, Edge item12, bool item13, IEnumerable<Face> p4, string p5)
            {
                throw new NotImplementedException();
            }

            internal bool gnn(Edge candidateEdge, Face item2, Face supportFace, out GeoPoint exactTangentPointValue)
            {
                throw new NotImplementedException();
            }

            internal bool gny(Vertex vertex1, Vertex vertex12)
            {
                throw new NotImplementedException();
            }

            internal bool gnz(List<Edge> remaining, out List<Tuple<Edge, bool>> ordered)
            {
                throw new NotImplementedException();
            }

            internal bool goc(Face sourceSupport, Face currentReplacement, Edge p2, out Face trimmedReplacement, IReadOnlyList<Edge> railsWhichMustRemain)
            {
                throw new NotImplementedException();
            }

            internal int gqm(Vertex vertex1)
            {
                throw new NotImplementedException();
            }

            internal bool gqt(GeoPoint2D startPoint, GeoPoint position, out double sideMultiplier, out double gap)
            {
                throw new NotImplementedException();
            }

            internal void gqu(string p0, GeoPoint position)
            {
                throw new NotImplementedException();
            }

            internal void gqv(bool p0, out Edge edge2, out List<Edge> consumedChainRails)
            {
                throw new NotImplementedException();
            }

            internal object gqw(double sideMultiplier, double sideMultiplier2)
            {
                throw new NotImplementedException();
            }

            internal Face gqx(Edge item2)
            {
                throw new NotImplementedException();
            }

            internal Face gqy(object p0)
            {
                throw new NotImplementedException();
            }

            public Func<(Edge, Edge, Edge, bool, Face), bool> gqz;

            internal void gsx(string p0)
            {
                throw new NotImplementedException();
            }

            internal List<Tuple<Face, Edge>> gsy()
            {
                throw new NotImplementedException();
            }

            internal bool gtc(Edge item2, Edge item22)
            {
                throw new NotImplementedException();
            }

            internal bool gtd(ICurve curve3D, ICurve curve3D2, bool p2)
            {
                throw new NotImplementedException();
            }

            internal bool gte(ICurve curve3D, GeoPoint position, out double param, out GeoPoint projected)
            {
                throw new NotImplementedException();
            }

            internal bool gtf(Edge p0, Edge p1, bool p2)
            {
                throw new NotImplementedException();
            }

            internal bool gtg(Edge candidate, Edge other, out double endpointOnlyDeviation)
            {
                throw new NotImplementedException();
            }

            internal bool gth(int boundaryIndex)
            {
                throw new NotImplementedException();
            }

            internal bool gtj(Face key, IEnumerable<Edge> p1, IEnumerable<Edge> value)
            {
                throw new NotImplementedException();
            }

            internal bool gtk(int boundaryIndex)
            {
                throw new NotImplementedException();
            }

            internal bool gtl(int currentIndex, int otherIndex)
            {
                throw new NotImplementedException();
            }

            internal bool gtm(IEnumerable<int> ownerComponent, out List<int> pairedBoundaries, out List<bool> reversed)
            {
                throw new NotImplementedException();
            }

            internal Face gtn(int index)
            {
              throw new NotImplementedException();
            }

            internal IEnumerable<GeoPoint> gto(int index)
            {
              throw new NotImplementedException();
            }

            internal Face gtp(int index)
            {
              throw new NotImplementedException();
            }

            internal IEnumerable<GeoPoint> gtr(int index)
            {
              throw new NotImplementedException();
            }

            internal bool gts(ICurve curve3D, Edge coonsEdge, Face coonsOwner, out double ownerCoonsResidual)
            {
                throw new NotImplementedException();
            }

            internal void gtt(Face sewFace, IEnumerable<Edge> p1)
            {
                throw new NotImplementedException();
            }

            internal void gtu(Face sewFace, IEnumerable<Edge> outlineEdges)
            {
                throw new NotImplementedException();
            }

            internal bool gtv(Face sewFace, int faceIndex, out Face[] splitFaces)
            {
                throw new NotImplementedException();
            }

            internal void gty(Face sewFace)
            {
                throw new NotImplementedException();
            }

            public List<Face> junctionFaces;

            public Dictionary<Edge, Tuple<Face, Face>> knownIntersections;

            public double localPrecision;

            public bool practicalJunctionPatchAttempted;

            public double radius;

            public Dictionary<Edge, Tuple<ICurve, Face>> rawFillets;

            public Edge[] selectedEdges;

            public Edge sourceShell;

            public Dictionary<Edge, Edge[]> tangentRailsBySelectedEdge;

            public Action<string> trace;

            public Dictionary<Edge, Edge> transactionEdges;

            public Dictionary<Face, Face> transactionFaces;

            internal bool gpd(Face face, Edge[] loop, double tolerance)
            {
                throw new NotImplementedException();
            }
        }
    }
}
