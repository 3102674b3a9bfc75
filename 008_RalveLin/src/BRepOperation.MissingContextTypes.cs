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
        private struct AttemptState
        {
            public double maximumRepairTolerance;

            public double targetTolerance;
        }

        private struct AuthoritativeSearchScope
        {
            public double bestAuthoritativeScore;

            public ICurve liveCurve3D;

            public GeoPoint refinedContact;

            public double refinedLiveParameter;

            public GeoPoint uvCandidateContact;
        }

        private class AxisCircleScope
        {
            internal double AngleOf(GeoPoint endPoint)
            {
                throw new NotImplementedException();
            }

            public Ellipse candidate;

            public GeoPoint circleCenter;

            public GeoVector cx;

            public GeoVector cy;

            internal bool MatchesAt(int index)
            {
                throw new NotImplementedException();
            }

            public CylinderCornerScope outer;
        }

        private struct BossPathTrimFailure
        {
            public string curveIntervalFailure;

            public double pairTolerance;
        }

        private class BoundaryFilletTopCornerVerticalContext
        {
            public Face bottomFace;

            public Vertex bottomVertex;

            public Dictionary<string, ICurve> boundaryCurves;

            internal bool buildPCurves(int faceIndex, int offset, int loopLength, bool p3, bool p4)
            {
                throw new NotImplementedException();
            }

            public Face[] cylinderFaces;

            public List<(string Label, bool Forward)>[] faceLoops;

            public ICurve2D[][] facePCurves;

            internal HashSet<Face> facesUsingVertex(Vertex vertex1)
            {
                throw new NotImplementedException();
            }

            public Face[] incidentCylinders;

            internal bool isBottomFace(Face face)
            {
              throw new NotImplementedException();
            }

            internal bool isBottomRailForSide(Edge edge, int index)
            {
                throw new NotImplementedException();
            }

            internal bool isExistingCylinderCylinderCorner(Edge edge)
            {
              throw new NotImplementedException();
            }

            internal bool isOnSurface(ICurve topArc, ISurface surface)
            {
                throw new NotImplementedException();
            }

            internal bool isVerticalRailForSide(Edge edge, int index)
            {
                throw new NotImplementedException();
            }

            internal Ellipse makeCornerArc(GeoPoint bottomCenter, GeoPoint p1, GeoPoint p2, out GeoVector bottomAxis, out double bottomStartParam)
            {
                throw new NotImplementedException();
            }

            public Edge oldCorner;

            internal List<(string Label, bool Forward)> orderedBoundaryLoop(string[] keys)
            {
              throw new NotImplementedException();
            }

            public double pointTolerance;

            public double radius;

            public Face[] resultFaces;

            public ISurface[] resultSurfaces;

            public Edge selected;

            public Face[] selectedFaces;

            public Face[] sideFaces;

            public Edge[] sourceEdges;

            internal Face sourceFaceForResult(int index)
            {
              throw new NotImplementedException();
            }

            public Face[] sourceFaces;

            public Vertex topVertex;

            public bool trace;

            public GeoVector up;

            internal void writeTrace(string p0)
            {
                throw new NotImplementedException();
            }
        }

        private class BoundaryScope
        {
            public Edge boundary;

            internal bool OnContactSurfaceAt(int index)
            {
                throw new NotImplementedException();
            }

            public CylinderCornerScope outer;
        }

        private struct CancellationScope
        {
            public double cancellationTolerance;
        }

        private struct CapOrientationContext
        {
            public double planeTolerance;

            public List<Face> referenceFaces;
        }

        private struct ClonedEdgeScope
        {
            public Edge clonedEdge;
        }

        private struct CoarsePointScope
        {
            public Dictionary<ICurve, RalveLin.GeoPoint[]> coarsePoints;
        }

        private struct ComponentScope
        {
            public Edge[] component;

            public HashSet<Edge> componentSet;
        }

        private struct ConcaveBossSectionContext
        {
            public Face fillet;

            public Face primaryFace;

            public RollingBallFilletSurface rolling;

            public Face secondaryFace;

            public double v0;

            public double v1;
        }

        private struct ConcaveBossSharpEdgeRecord
        {
            public ICurve authoritativeCurve3D;

            public Edge provisionalEdge;
        }

        private class ConstOrientedCircle
        {
            public GeoPoint center;
            public GeoVector axis;
            public double radius;
            public GeoVector startDirection;

            public ConstOrientedCircle(GeoPoint center, GeoVector axis, double radius, GeoVector startDirection)
            {
                this.center = center;
                this.axis = axis;
                this.radius = radius;
                this.startDirection = startDirection;
            }

            internal GeoPoint[] Intersect(GeoVector commonPlaneInward, GeoPoint corner, GeoPoint origin)
            {
                throw new NotImplementedException();
            }
        }

        private struct CrossingScope
        {
            public GeoPoint2D crossingUv;

            public Vertex crossingVertex;

            public Face cylinderFace;

            public GeoPoint surfacePoint;
        }

        private struct CurveCommonState
        {
            public bool allowCornerExtension;

            public Face face;

            public double tolerance;
        }

        private struct CylinderBoundaryState
        {
            public GeoPoint approximateMiddle;
        }

        private class CylinderCornerScope
        {
            public ISurface contactSurface;

            internal GeoPoint CornerPoint(Vertex vertex1, ref JointScope joint)
            {
                throw new NotImplementedException();
            }

            public ICylinder cylinder;

            public Face cylinderFace;

            public Edge edge;

            internal bool IsCornerVertex(Vertex vertex1)
            {
                throw new NotImplementedException();
            }

            public EdgeRoundingContext owner;

            internal bool TouchesContact(Vertex vertex)
            {
                throw new NotImplementedException();
            }
        }

        private class CylinderLoopChamferSection
        {
            public CylindricalSurface Cylinder;

            public Face CylinderFace;

            public Face PlaneFace;

            public Edge SourceEdge;

            public double UMax;

            public double UMin;

            public double VBody;

            public double VCap;
        }

        private class DoubleFaceKey
        {
            public DoubleFaceKey(Face face1, Face face2)
            {
                this.face1 = face1;
                this.face2 = face2;
            }

            public override int GetHashCode()
            {
                return (face1 == null ? 0 : face1.GetHashCode()) * 31 + (face2 == null ? 0 : face2.GetHashCode());
            }

            public override bool Equals(object obj)
            {
                DoubleFaceKey other = obj as DoubleFaceKey;
                return other != null && ReferenceEquals(face1, other.face1) && ReferenceEquals(face2, other.face2);
            }

            public Face face1;

            public Face face2;
        }

        private class EdgeCircleScope
        {
            public Ellipse candidate;

            internal bool DeviatesAt(int index)
            {
                throw new NotImplementedException();
            }

            public CylinderCornerScope outer;
        }

        internal class EdgeInfo
        {
            public Edge edge;

            public EdgeInfo(Edge edge)
            {
                this.edge = edge;
            }

            public bool isIntersection;
        }

        private struct EdgeItemScope
        {
            public KeyValuePair<Edge, Tuple<Face, Face>> item;
        }

        private struct EndPlaneCandidate
        {
            public PlaneSurface candidatePlane;
        }

        private struct EndpointWireState
        {
            public string label;
        }

        private struct ExactBoundaryContext
        {
            public ICurve exactBoundary;
        }

        private struct ExactContactScope
        {
            public Edge authoritativeRail;

            public ICurve authoritativeWorkingRail;

            public double bestAuthoritativeWorkingParameter;

            public Edge liveEdge;

            public Face oppositeSupport;

            public IxviToFilletStripeData stripe;

            public Face support;
        }

        private struct ExactSectionContext
        {
            public GeoVector commonDirection;

            public GeoVector commonNormal;

            public GeoPoint corner;

            public ISurface extrusion;

            public double radius;

            public GeoVector sectionNormal;

            public bool traceSection;

            public double vSection;
        }

        private class ExistingFilletChainContext
        {
            public List<IxviToFaceBoundarySplitRequest> boundarySplitRequests;

            public Face commonFace;

            public Dictionary<Edge, Edge> consumedSupportCloneEdges;

            public Dictionary<Face, Face> consumedSupportClones;

            public Dictionary<RalveLin.Vertex, RalveLin.Vertex> consumedSupportCloneVertices;

            public List<Face> endpointCapFaces;

            public Dictionary<Face, List<SimpleShape>> endpointCuts;

            public Dictionary<Face, List<SimpleShape>> endpointExtensions;

            public Dictionary<Face, Face> exactCurvedEndpointFaces;

            public HashSet<Face> facesToReplace;

            public double localPrecision;

            public Dictionary<IxviToAdaptiveFilletSection, Face> planarEndpointFaces;

            public double radius;

            public List<Face> rebuiltReplacementFaces;

            public Dictionary<Edge, List<IxviToAdaptiveFilletSection>> sectionsByEdge;

            public Shell toRound;

            public bool traceExistingChain;

            public double transitionConnectorDistance;
        }

        private struct FilletBossFailure
        {
            public GeoVector extrusion;

            public double localPrecision;

            public Face primaryFace;

            public Face secondaryFace;
        }

        private struct FilletCornerScope
        {
            public double endpointTolerance;

            public Edge firstSourceEdge;

            public Edge secondSourceEdge;

            public double tolerance;
        }

        private struct FixedTorusHypothesisState
        {
            public double precision;

            public Face supportFace;

            public ToroidalSurface torus;
        }

        private class GeometricTolerance
        {
            public double geometricTolerance;
        }

        private struct GuideScope
        {
            public double jointTolerance;

            public InterpolatedDualSurfaceCurve originalGuide;
        }

        private class IntersectionVertex
        {
            public Edge edge;

            public bool edgeIsOn1;

            public Face face;

            public bool isOnFaceBorder;

            public double uOnEdge;

            public Vertex v;
        }

        private struct JointScope
        {
            public GeoPoint jointCenter;
        }

        private struct LocalRoundContext
        {
            public GeoVector[] edgeDirections;

            public List<GeoPoint> farPoints;

            public double localPrecision;

            public double pointTolerance;

            public List<Face> primaryFaces;

            public double radius;

            public List<Face> secondaryFaces;

            public GeoPoint sphereCenter;

            public Shell toRound;

            public bool traceCorner;

            public double volumeCheckPrecision;
        }

        private struct LocalSupportTileState
        {
            public GeoPoint approximateMiddle;
        }

        /// <summary>
        /// Loops of a face keyed by their (unique) area: the outline edges and their 2D curves.
        /// </summary>
        private class LoopCollection : IEnumerable<KeyValuePair<double, Pair<List<Edge>, ICurve2D[]>>>
        {
            private readonly SortedDictionary<double, Pair<List<Edge>, ICurve2D[]>> loops = new SortedDictionary<double, Pair<List<Edge>, ICurve2D[]>>();

            public int Count
            {
                get { return loops.Count; }
            }

            public IEnumerable<double> Keys
            {
                get { return loops.Keys; }
            }

            public IEnumerable<Pair<List<Edge>, ICurve2D[]>> Values
            {
                get { return loops.Values; }
            }

            /// <summary>
            /// Adds the loop; an area that is already there is moved up by the smallest step, so no loop is lost.
            /// </summary>
            public void AddUnique(double area, Pair<List<Edge>, ICurve2D[]> loop)
            {
                while (loops.ContainsKey(area))
                {
                    double next = area + Math.Max(Math.Abs(area) * 1e-15, double.Epsilon);
                    area = next == area ? area * (1.0 + 1e-12) + 1e-300 : next;
                }
                loops.Add(area, loop);
            }

            public void AddUnique(List<Edge> outline, Face face)
            {
                throw new NotImplementedException();
            }

            public IEnumerator<KeyValuePair<double, Pair<List<Edge>, ICurve2D[]>>> GetEnumerator()
            {
                return loops.GetEnumerator();
            }

            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
                return loops.GetEnumerator();
            }
        }

        private struct MiddlePatchScope
        {
            public Face completed;

            public string exactFailure;
        }

        private struct NeighborSupportState
        {
            public ICurve firstPCurve;
        }

        private struct OpenBoundaryChainPocketContext
        {
            public Path chainPath;

            public Face commonPlaneFace;

            public double probe;
        }

        private struct OperationScope
        {
            public BRepOperation operation;
        }

        private struct OutlineEdgeScope
        {
            public Edge outlineEdge;
        }

        private struct PairedSegmentState
        {
            public ICurve globalCurve;

            public double maximumResidual1;

            public double maximumResidual2;

            public List<ICurve2D> segmentPCurves1;

            public List<ICurve2D> segmentPCurves2;

            public List<ICurve> segments;

            public double[] sharedParameters;
        }

        private struct PendingCapFilletContext
        {
            public Plane capPlane;

            public double geometryTolerance;

            public double originalCapArea;

            public Path path;

            public Face planeFace;

            public PlaneSurface planeSurface;

            public double radius;

            public Face[] sideFaces;

            public Shell toRound;

            public GeoVector wallDirection;

            public IEnumerable<Tuple<ICurve, ICurve>> wallEndCurves;

            public double wallEndTolerance;

            public double wallHeight;
        }

        private struct PendingCylindricalBossFilletContext
        {
            public Plane basePlane;

            public GeoVector bossDirection;

            public IEnumerable<Tuple<ICurve, ICurve>> bossEndCurves;

            public List<Face> bossEndFaces;

            public double bossEndTolerance;

            public double bossHeight;

            public int bossHoleIndex;

            public double geometryTolerance;

            public bool needsVariableBossSections;

            public Border[] originalHoles;

            public Path path;

            public Face planeFace;

            public PlaneSurface planeSurface;

            public double radius;

            public Face[] sideFaces;

            public Shell toRound;
        }

        private struct PlaneLinearLocalFilletContext
        {
            public Edge edgeToRound;

            public double filletRadius;

            public Face primaryFace;

            public Face secondaryFace;

            public Shell sourceShell;

            public bool traceLocal;
        }

        private struct PlaneLinearLocalFilletGeometry
        {
            public GeoPoint corner0;

            public GeoPoint corner1;

            public Face fullFillet;

            public ICurve fullPrimaryTangentCurve;

            public ICurve fullSecondaryTangentCurve;

            public double localPrecision;

            public double originalVolume;
        }

        private struct PlanePlaneEdgeContext
        {
            public Edge edge;

            public Action<string> trace;
        }

        private class PocketFilletArcContext
        {
            public GeoVector bossDirection;

            public GeoVector floorNormal;

            public double orientationSign;

            public Path path;

            public double radius;
        }

        private class PocketFilletToolContext
        {
            public Face floorFace;

            public GeoVector floorVoidDirection;

            public IEnumerable<Edge> orderedEdges;

            public Path path;

            public double radius;

            public bool selectedAllButOne;

            public double tangentDistance;

            public Shell toRound;
        }

        private class PocketFloorContext
        {
            public GeoVector bossDirection;

            public Path path;

            public Face planeFace;

            public GeoVector planeNormal;

            public PlaneSurface planeSurface;

            public double probeDistance;

            public double radius;

            public Shell toRound;
        }

        private struct RailPathScope
        {
            public double bestLength;

            public List<Tuple<Edge, bool>> bestPath;

            public Edge[] boundaryEdges;

            public double connectionTolerance;

            public List<Tuple<Edge, bool>> currentPath;

            public GeoPoint secondContact;

            public double sourceMatchTolerance;

            public Edge sourceRail;

            public HashSet<Edge> used;
        }

        private struct RailTrimContext
        {
            public Face currentReplacement;

            public Edge junctionRail;

            public Border outline;

            public ICurve2D railCurve;

            public IReadOnlyList<Edge> railsWhichMustRemain;

            public Face sourceSupport;
        }

        private struct ReconstructedIntersectionState
        {
            public bool commonCornerAtEnd;

            public bool commonCornerAtStart;

            public double commonParameter;

            public List<ICurve2D[]> loops;

            public bool otherCornerAtEnd;

            public bool otherCornerAtStart;

            public double otherParameter;
        }

        private struct RepairDirectionScope
        {
            public bool forward;
        }

        private struct RepairEdgeScope
        {
            public Edge repairEdge;
        }

        private struct RepairFaceScope
        {
            public Face repairFace;
        }

        private struct ReplacementScope
        {
            public Face currentReplacement;

            public Edge junctionRail;

            public SimpleShape outline;

            public ICurve2D railCurve;

            public List<Edge> railsWhichMustRemain;

            public Face sourceSupport;
        }

        private struct RolledVertexSourceContext
        {
            public Edge sourceShell;
        }

        private struct RollingBoundaryScope
        {
            public Face receivingFace;

            public Edge rollingBoundary;

            public double rollingBoundaryTolerance;
        }

        private struct RowShape
        {
            public int fixedIndex;

            public bool fixedU;
        }

        private struct RowState
        {
            public GeoPoint[,] repairedPoles;

            public double[,] repairedWeights;
        }

        private struct SectionScope
        {
            public Edge sectionAtStart;
        }

        private struct SelectedEdgeScope
        {
            public Edge selectedEdge;
        }

        private struct SewValues
        {
            public double tolerance;
        }

        private struct SinglePlanePlaneEdgeContext
        {
            public Edge edge;

            public GeoVector edgeDirection;
        }

        private class StationScope
        {
            internal bool CompleteStations(ref StationSet stations)
            {
                throw new NotImplementedException();
            }

            public ISurface offsetSurface1;

            public ISurface offsetSurface2;

            public EdgeRoundingContext owner;

            public double signedOffset;

            internal bool SolveStationEndpoint(bool p0, ref StationSet stations)
            {
                throw new NotImplementedException();
            }

            public Edge sourceEdge;
        }

        private struct StationSet
        {
            public List<double> centerParameters;

            public List<RalveLin.GeoPoint> centers;

            public double residualTolerance;

            public BoundingRect searchBounds1;

            public BoundingRect searchBounds2;

            public List<RalveLin.GeoPoint2D> uvOnFirst;

            public List<RalveLin.GeoPoint2D> uvOnSecond;
        }

        private struct SupportCandidateState
        {
            public int coreEnd;

            public double coreParameterEnd;

            public double coreParameterStart;

            public int coreStart;
        }

        private struct SupportCutContext
        {
            public Face supportFace;
        }

        private struct SupportPCurveState
        {
            public BoundingRect bounds1;

            public BoundingRect bounds2;

            public List<RalveLin.GeoPoint> points;

            public ICurve2D sameParameterOnFirst;

            public ICurve2D sameParameterOnSecond;

            public ISurface surface1;

            public ISurface surface2;

            public double tolerance;

            public bool trace;

            public List<GeoPoint2D> uvPoints1;

            public List<GeoPoint2D> uvPoints2;
        }

        private struct SweepGuideState
        {
            public ICurve sweepGuide;
        }

        private struct SweepNormalState
        {
            public GeoVector fixedNormal;
        }

        private struct SymmetricCornerScope
        {
            public ICurve firstJointCurve;

            public GeoPoint[] firstLiveContacts;

            public IxviToFilletStripeData firstStripe;

            public Face[] firstSupports;

            public ICurve[] middleConnectorCurves;

            public ICurve secondJointCurve;

            public GeoPoint[] secondLiveContacts;

            public IxviToFilletStripeData secondStripe;

            public Face[] secondSupports;
        }

        private struct TorusIsoState
        {
            public bool fixedU;

            public Face supportFace;

            public ToroidalSurface torus;

            public double varyingMaximum;

            public double varyingMinimum;
        }

        private struct TraceWatchScope
        {
            public System.Diagnostics.Stopwatch ixvitoTraceWatch;
        }

        private struct UpperTangentCurveState
        {
            public GeoVector[] endpointTangents;

            public Face existingCylinderFace;

            public GeoVector outward;

            public ICurve sourceUpper;

            public double transitionLength;

            public ICurve2D upperPCurve;
        }

        private class VertexConnectionSet
        {
            internal bool Contains(Edge edge, double precision)
            {
                throw new NotImplementedException();
            }
        }
    }
}
