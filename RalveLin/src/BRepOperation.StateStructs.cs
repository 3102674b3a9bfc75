/*
 * Groups the working values of the B-rep fillet and corner steps into small private structs and
 * classes, so a helper can take one scope, often by ref, instead of a long parameter list. Most of
 * these types only carry fields; two classes also carry logic. One puts a face and its edges back
 * from arrays saved earlier. The other swaps an edge's pcurve on a face for a projection of the
 * edge's 3D curve when that lies closer. In the corner-patch builder gbi, CornerPatchContext and
 * ThreePatchCompositeState travel by ref through its helpers, so a value a helper writes, such as
 * exactFailure, is read by gbi afterwards.
 */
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
        /// <summary>
        /// As a struct it is copied on assignment and when passed without ref. Its reference
        /// fields, such as deliberatelyRebuiltEdges, toRound and the corners array, still point at
        /// the same objects, so changes made through them are seen by every copy. Changes to its
        /// value fields, such as edgeLength or precision, stay on the copy that made them.
        /// </summary>
        private struct ExistingEndpointRebuild_r
        {
            public ICurve commonTransitionBoundary;

            public GeoPoint[] corners;

            public List<Edge> deliberatelyRebuiltEdges;

            public Edge edge;

            public double edgeLength;

            public double exactBoundaryTolerance;

            public Face existingCylinderFace;

            public System.Diagnostics.Stopwatch existingEndpointStopwatch;

            public double @extension;

            public GeoVector fromPlaneToCylinderDirection;

            public ICurve lowerTransitionBoundary;

            public ICurve otherTransitionBoundary;

            public double precision;

            public GeoVector primaryInward;

            public GeoVector secondaryInward;

            public GeoVector selectedDirection;

            public double tangentDistance;

            public Shell toRound;

            public bool traceExistingEndpoint;

            public ICurve upperTransitionBoundary;
        }

        private struct LastTransitionRebuild_r
        {
            public Edge bestBoundary;

            public Face bestFace;
        }

        private struct VertexChamferSupport_d
        {
            public GeoVector[] endpointTangents;

            public Face existingCylinderFace;

            public Face firstSupport;

            public GeoVector outward;

            public Face secondSupport;

            public ICurve sourceUpper;

            public double tolerance;

            public Action<string> trace;

            public double transitionLength;

            public ICurve2D upperPCurve;
        }

        private struct VertexChamfer_d
        {
            public List<Face> cornerFaces;

            public bool traceCorner;
        }

        /// <summary>
        /// Unlike most scopes here this is a class, so every holder of the same instance sees a new
        /// supportFace or a change to the pcurve dictionary.
        /// </summary>
        private class SupportPCurveScope
        {
            public Dictionary<Edge, ICurve2D> exactSupportPCurves;

            public Face supportFace;
        }

        private struct CornerFaceScope
        {
            public GeoPoint corner;

            public Face face;
        }

        private struct RollingStripeSplitScope
        {
            public double containingRailTolerance;

            public List<Face> rollingStripeFaces;
        }

        /// <summary>
        /// bestPath, currentPath and used are reference objects shared by every copy of the struct.
        /// bestLength is a value field, so an update made on a copy is lost unless the struct is
        /// passed by ref.
        /// </summary>
        private struct BoundaryPathSearch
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

        private struct StripeRailScope
        {
            public KeyValuePair<Edge, Tuple<Face, Face>> item;
        }

        private struct abe
        {

        }

        private struct CoarsePointCache
        {
            public Dictionary<ICurve, RalveLin.GeoPoint[]> coarsePoints;
        }

        /// <summary>
        /// savedCurves, savedForward, savedVertex1 and savedVertex2 are read in parallel with
        /// component. RestoreLobeSnapshot reads index i of each for every component edge, so each
        /// array needs at least component.Length entries.
        /// </summary>
        private class abk
        {
            public Edge[] component;

            public ClosedFaceSewingScope guh;

            /// <summary>
            /// Returns without changing anything when savedCurves or savedOutline is null. It
            /// restores the edges first and the face outline last.
            /// </summary>
            internal void RestoreLobeSnapshot()
            {
                // puts back the snapshot taken before the lobe was removed: the lobe edges on the owner with their
                // pcurves, directions and vertices, then the saved outline and holes
                if (savedCurves == null || savedOutline == null) return;
                for (int i = 0; i < component.Length; i++)
                {
                    // For each edge, the vertices are restored before the primary pcurve and its
                    // direction are put back.
                    component[i].SetVertices(savedVertex1[i], savedVertex2[i]);
                    component[i].SetPrimary(owner, savedCurves[i], savedForward[i]);
                }
                // ClearVertices and ForceAreaRecalc run after Set, so they act on the restored
                // outline and holes.
                owner.Set(originalSurface, savedOutline, savedHoles, false, true);
                owner.ClearVertices();
                owner.ForceAreaRecalc();
            }

            public ISurface originalSurface;

            public Face owner;

            public ICurve2D[] savedCurves;

            public bool[] savedForward;

            public Edge[][] savedHoles;

            public Edge[] savedOutline;

            public Vertex[] savedVertex1;

            public Vertex[] savedVertex2;
        }

        /// <summary>
        /// Works on one face; gvg reads sewingScope.pairTolerance as the residual at or below which
        /// an edge's pcurve is left as it is.
        /// </summary>
        private class abv
        {
            public Face face;

            public ClosedFaceSewingScope sewingScope;

            /// <summary>
            /// Returns true only when the edge's pcurve on this face was replaced. originalResidual
            /// is 0 when it returns early for missing geometry.
            /// </summary>
            internal bool gvg(Edge edge, out double originalResidual)
            {
                // a generated boundary pcurve that left its 3d curve is replaced by the projection of the 3d curve
                // (in the same direction), if that lies closer; originalResidual is the deviation of the old pcurve
                originalResidual = 0.0;
                ICurve2D old = edge?.Curve2D(face);
                if (old == null || edge.Curve3D == null || face?.Surface == null) return false;
                // Samples the pcurve at nine parameters, 0, 1/8, …, 1, and lifts each point onto
                // the surface. For each lifted point it takes the 3D curve point at the parameter
                // PositionOf returns, and keeps the largest distance between the two. Eight
                // samples at 0.001 and one at 0.004 give 0.004.
                double Residual(ICurve2D curve)
                {
                    double max = 0.0;
                    for (int i = 0; i <= 8; i++)
                    {
                        GeoPoint p = face.Surface.PointAt(curve.PointAt(i / 8.0));
                        max = Math.Max(max, edge.Curve3D.PointAt(edge.Curve3D.PositionOf(p)) | p);
                    }
                    return max;
                }
                originalResidual = Residual(old);
                // A non-finite residual, or one within pairTolerance, keeps the old pcurve;
                // originalResidual still carries the measured value back to the caller.
                if (!double.IsFinite(originalResidual) || originalResidual <= sewingScope.pairTolerance) return false;
                ICurve2D projected = face.Surface.GetProjectedCurve(edge.Curve3D, 0.0);
                if (projected == null) return false;
                // Compares the summed end distances in crossed and straight pairing and reverses
                // the projection when crossed is shorter. For example, old (0,0)→(1,0) and
                // projected (1,0)→(0,0) give a crossed sum of 0 against a straight sum of 2, so
                // the projection is reversed to match the old pcurve's direction.
                if ((projected.StartPoint | old.EndPoint) + (projected.EndPoint | old.StartPoint) < (projected.StartPoint | old.StartPoint) + (projected.EndPoint | old.EndPoint)) projected.Reverse();
                // Written as a negated less-than so a NaN residual or an equal residual also
                // rejects the projection.
                if (!(Residual(projected) < originalResidual)) return false;
                // The edge's current orientation on the face is read before the replacement and
                // passed back in, so only the pcurve changes, not the direction. The primary or
                // secondary slot is picked by reference identity of the face.
                bool forward = edge.Forward(face);
                if (ReferenceEquals(edge.PrimaryFace, face)) edge.SetPrimary(face, projected, forward);
                else edge.SetSecondary(face, projected, forward);
                return true;
            }
        }

        private struct CylinderCrossingSplit
        {
            public GeoPoint2D crossingUv;

            public Vertex crossingVertex;

            public Face cylinderFace;

            public int cylinderFaceIndex;

            public GeoPoint surfacePoint;
        }

        /// <summary>
        /// This and the next two single-field holders are classes. A helper given one can set its
        /// field, and a caller holding the same instance sees the new value without ref.
        /// </summary>
        private class CurveRepairFace
        {
            public Face repairFace;
        }

        private class CurveRepairEdge
        {
            public Edge repairEdge;
        }

        private class CurveRepairDirection
        {
            public bool forward;
        }

        private struct BestBoundaryMatch
        {
            public Edge bestBoundary;

            public Face bestFace;
        }

        private struct ExactCurveReference
        {
            public ICurve exactCurve;
        }

        private struct OpenPatchBoundaryScope
        {
            public List<Edge> orderedOpenEdges;

            public double patchBoundaryTolerance;

            public Face patchFace;
        }

        private struct ClosedCurveChainSearch
        {
            public List<string> keys;

            public List<(string key, bool sameDirection)> path;

            public GeoPoint startPoint;

            public HashSet<string> used;
        }

        private struct EndPlaneContext
        {
            public GeoPoint corner;

            public Face endFace;

            public PlaneSurface endPlane;
        }

        private struct PlaneSolveContext
        {
            public double planeTolerance;
        }

        private struct SupportFaceContext
        {
            public Face supportFace;
        }

        private struct SupportUvPoints
        {
            public double pointTolerance;

            public List<RalveLin.GeoPoint2D> uvPoints;
        }

        private struct TraceLabelScope
        {
            public string label;
        }

        private struct CandidatePlaneScope
        {
            public PlaneSurface candidatePlane;
        }

        private struct RollingFilletBoundaryContext
        {
            public Face fillet;

            public Face primaryFace;

            public RollingBallFilletSurface rolling;

            public Face secondaryFace;

            public double v0;

            public double v1;
        }

        private struct CornerTopologyScope
        {
            public bool moreThreeCornerTopology;
        }

        private struct SampledSurfaceScope
        {
            public ISurface ts;
        }

        private struct AxialPlaneOptions
        {
            public double axialPlaneVariable;

            public bool verticalFixedU;
        }

        private struct SourceLineScope
        {
            public Edge edge;

            public GeoVector edgeDirection;
        }

        private struct SharedBoundaryPrecisionScope
        {
            public double sharedBoundaryPrecision;
        }

        private struct CandidateCheckScope
        {
            public GeoVector sourceDirection;

            public double strictTolerance;
        }

        private struct StationPoints
        {
            public List<RalveLin.GeoPoint2D> firstUV;

            public List<RalveLin.GeoPoint> points;

            public List<RalveLin.GeoPoint2D> secondUV;
        }

        private struct TorusScope
        {
            public ToroidalSurface torus;
        }

        private struct SphereCenterScope
        {
            public GeoPoint sphereCenter;
        }

        private struct JointCenterScope
        {
            public GeoPoint jointCenter;
        }

        private struct BlendCenterData
        {
            public List<double> centerParameters;

            public List<RalveLin.GeoPoint> centers;

            public double residualTolerance;

            public BoundingRect searchBounds1;

            public BoundingRect searchBounds2;

            public List<RalveLin.GeoPoint2D> uvOnFirst;

            public List<RalveLin.GeoPoint2D> uvOnSecond;
        }

        private struct WallSeamState
        {
            public ISurface nextBase;

            public bool nextDefinesSeam;

            public ISurface nextOffset;

            public ICurve2D seamOnNext;

            public ICurve2D seamOnWall;

            public ISurface wallBase;
        }

        private struct GuideJointScope
        {
            public double jointTolerance;

            public ICurve originalGuide;
        }

        private struct CommonFaceExtensionState
        {
            public Face commonFace;

            public double maximumExtension;
        }

        private struct ExactToleranceScope
        {
            public double exactTolerance;
        }

        private struct CandidatePointScope
        {
            public GeoPoint candidatePoint;
        }

        private struct StripeCrossingState
        {
            public double lineZeroTolerance;

            public GeoPoint movingContact;

            public Edge movingRail;

            public Face stripeFace;

            public Line2D stripeLine;

            public GeoVector2D supportDirection;

            public double supportDirectionLength;

            public Line2D supportLine;

            public BoundingRect supportReference;

            public double supportTolerance;
        }

        private struct WorkingSupportState
        {
            public BoundingRect supportReference;

            public ICurve2D workingSupportLine;
        }

        private struct RailCandidateResult
        {
            public double bestDistance;

            public double resultParameter;

            public GeoPoint resultPoint;

            public double resultSupportResidual;

            public GeoPoint2D resultUv;

            public double resultValue;
        }

        private struct CurrentSectionScope
        {
            public ICurve currentSection;
        }

        private struct CoonsJointScope
        {
            public double boundaryTolerance;

            public ICurve exactJointCurve;

            public Face newFace;

            public Face oldFace;
        }

        private struct JointVertexIncidence
        {
            public Vertex jointVertex;

            public double vertexTolerance;
        }

        /// <summary>
        /// gbi requires firstToSecondLinks to hold exactly two entries, one per side, and reads
        /// each tuple as live edge, support on the first stripe's side, support on the second
        /// stripe's side. firstSourceEdge and secondSourceEdge are the keys into filletStripes.
        /// firstSection and secondSection serve as joint curves when a joint edge has no 3D curve.
        /// </summary>
        private struct CornerPatchContext
        {
            public bool allowSingleCompositePatch;

            /// <summary>
            /// gbi allows twice this distance when matching curve ends to contacts. For example,
            /// 1e-7 accepts ends up to 2e-7 apart.
            /// </summary>
            public double endpointTolerance;

            public ICurve firstSection;

            public Edge firstSourceEdge;

            public List<Tuple<Edge, Face, Face>> firstToSecondLinks;

            public Vertex jointVertex;

            public ICurve secondSection;

            public Edge secondSourceEdge;

            public double tolerance;
        }

        private struct ExpectedSectionLookup
        {
            public ICurve expectedSection;

            public IxviToFilletStripeData stripe;
        }

        /// <summary>
        /// Has the same layout as ThreePatchCompositeState, but without the middle connector curves
        /// and the joint curves, and with a single liveContacts array in place of a first and
        /// second one.
        /// </summary>
        private struct CompositePatchState
        {
            public ICurve bottom;

            public Face completedPatch;

            public string exactFailure;

            public ICurve[] firstConnectorCurves;

            public ICurve2D[] firstConnectorPCurves;

            public GeoPoint[] firstContacts;

            public Edge firstJoint;

            public IxviToFilletStripeData firstStripe;

            public Face[] firstSupports;

            public GeoPoint[] liveContacts;

            public ICurve[] secondConnectorCurves;

            public ICurve2D[] secondConnectorPCurves;

            public GeoPoint[] secondContacts;

            public Edge secondJoint;

            public IxviToFilletStripeData secondStripe;

            public Face[] secondSupports;

            public ICurve top;
        }

        private class CornerSplitFailure
        {
            public string exactFailure;
        }

        /// <summary>
        /// Filled step by step inside gbi. Every array is created with two slots, indexed 0 and 1,
        /// one per live link. bottom and top stay null until the joint curves are trimmed.
        /// completedPatch is set only on the six-edge Coons path.
        /// </summary>
        private struct ThreePatchCompositeState
        {
            /// <summary>
            /// The first joint curve trimmed between firstContacts[0] and firstContacts[1]. It is
            /// used as the Coons boundary opposite top.
            /// </summary>
            public ICurve bottom;

            public Face completedPatch;

            /// <summary>
            /// gbi clears this before the exact-boundary calls and reads it after a failing gbr, so
            /// the reason gbr writes here reaches the failure text because the struct goes by ref.
            /// </summary>
            public string exactFailure;

            public ICurve[] firstConnectorCurves;

            public ICurve2D[] firstConnectorPCurves;

            public GeoPoint[] firstContacts;

            public Edge firstJoint;

            /// <summary>
            /// The first joint edge's 3D curve, or corner.firstSection when that curve is null. gbi
            /// still fails if the joint edge itself is null.
            /// </summary>
            public ICurve firstJointCurve;

            /// <summary>
            /// The contacts on the live edge for each side. Each must lie farther than max(5·eps,
            /// |radius|·1e-9) from the matching firstContacts point, or gbi rejects the side as
            /// collapsed. For a radius of 1000 that limit is about 1e-6.
            /// </summary>
            public GeoPoint[] firstLiveContacts;

            public IxviToFilletStripeData firstStripe;

            public Face[] firstSupports;

            /// <summary>
            /// For each side, the piece of the live edge between the two live contacts. It is
            /// oriented from the first live contact to the second and sits between the first and
            /// second connector in that side's path.
            /// </summary>
            public ICurve[] middleConnectorCurves;

            public ICurve[] secondConnectorCurves;

            public ICurve2D[] secondConnectorPCurves;

            public GeoPoint[] secondContacts;

            public Edge secondJoint;

            public ICurve secondJointCurve;

            public GeoPoint[] secondLiveContacts;

            public IxviToFilletStripeData secondStripe;

            public Face[] secondSupports;

            /// <summary>
            /// The second joint curve trimmed between secondContacts[0] and secondContacts[1]. It
            /// is the Coons boundary opposite bottom.
            /// </summary>
            public ICurve top;
        }

        private struct AuthoritativeRailScope
        {
            public ICurve authoritativeWorkingRail;

            public double bestAuthoritativeWorkingParameter;

            public Edge liveEdge;

            public Face oppositeSupport;

            public IxviToFilletStripeData stripe;
        }

        private struct LiveContactScope
        {
            public double bestAuthoritativeScore;

            public ICurve liveCurve3D;

            public GeoPoint refinedContact;

            public double refinedLiveParameter;

            public GeoPoint uvCandidateContact;
        }

        private struct LocalRebuildCheckState
        {
            public Face endFace0;

            public Face endFace1;

            public double localPrecision;

            public GeoPoint p0;

            public GeoPoint p1;

            public ICurve selectedLine;

            public double sourceVolume;

            public double volumeTolerance;
        }

        private struct SplitFailureState
        {
            public string exactSplitFailure;
        }

        private struct MovingStripePatchState
        {
            public Face completedPatch;

            public string exactBoundaryFailure;

            public IxviToFilletStripeData movingStripe;
        }

        private struct CommonCornerScope
        {
            public Face commonFace;

            public double cornerTolerance;

            public Vertex jointVertex;
        }

        private struct CornerSectionScope
        {
            public ICurve section;
        }

        private struct SetbackFaceScope
        {
            public Face setbackFace;
        }

        private struct PerimeterTransitionScope
        {
            public Face planarPerimeterTransition;
        }

        private struct ExactSectionMatch
        {
            public GeoPoint boundaryEnd;

            public GeoPoint boundaryStart;

            public Edge exact;
        }

        private struct CurvedWallScope
        {
            public Face curvedWallSupport;
        }

        private struct LocalTraceScope
        {
            public bool traceLocal;
        }

        private struct CollapsedWallToleranceScope
        {
            public double collapsedWallTolerance;
        }

        private struct PointCornerScope
        {
            public Face pointCornerFace;

            public bool rebuildLensRailsByArcLength;
        }

        private struct DirectSectionToleranceScope
        {
            public double directSectionTolerance;
        }

        private struct ExactJointScope
        {
            public ICurve exactJointCurve;
        }

        private struct CollapsedWallScope
        {
            public Face collapsedWallFace;
        }

        private struct ExtendedAxisScope
        {
            public ICurve extendedAnalyticAxis;
        }

        private struct VolumeCheckScope
        {
            public double localPrecision;

            public double originalVolume;
        }

        private struct OverrunToleranceScope
        {
            public double overrunTolerance;
        }

        private struct CommonRailPair
        {
            public Face commonPlane;

            public double @extension;

            public GeoPoint firstContact;

            public Edge firstRail;

            public GeoPoint secondContact;

            public Edge secondRail;
        }

        /// <summary>
        /// In a default instance found is false, bestScore is 0 and bestPole is the default point.
        /// </summary>
        private struct PoleSearchState
        {
            public GeoPoint bestPole;

            public double bestScore;

            public bool found;
        }

        private struct PoleJunctionScope
        {
            public Face commonPlane;

            public GeoPoint firstOtherContact;

            public GeoPoint pole;

            public GeoPoint secondOtherContact;
        }

        private struct CollapsedToleranceScope
        {
            public double collapsedTolerance;
        }

        private struct BoundaryPrecisionScope
        {
            public double boundaryPrecision;
        }

        private struct SectionTrimState
        {
            public GeoVector direction;

            public Edge oldSection;
        }

        private struct CapState
        {
            public Face cap;

            public string capReason;
        }

        private struct xr
        {
            public Edge edge;
        }

        private class EdgeProximityScope
        {
            public Edge selectedEdge;
        }

        private struct RailPCurveScope
        {
            public Edge rail;
        }

        private struct CoincidenceToleranceScope
        {
            public double exactCoincidenceTolerance;
        }
    }
}
