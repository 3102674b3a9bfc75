/*
 * Declares private helper records nested in BRepOperation. Most are plain field holders with no
 * behaviour of their own. Each bundles values such as faces, edges, 3D and 2D curves, points,
 * parameters and tolerances, so they can be passed around as one object or value. The classes are
 * shared by reference. The structs are copied on assignment, while any list, dictionary, array or
 * delegate a struct holds stays shared between the copies. Only a few members carry logic: a
 * cluster keeps its point at the running mean of the endpoints added to it, a log writes messages
 * to standard error, and the swept-cylinder types fill their fields through constructors.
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
        private class IxviToAdaptiveFilletSection
        {
            public ICurve ArcCurve;

            public GeoPoint[] ArcPoints;

            public GeoPoint Center;

            public GeoPoint CommonTangent;

            public GeoPoint Corner;

            public Edge Edge;

            public double MaximumContactResidual;

            public Face OtherFace;

            public GeoPoint OtherTangent;

            public double RegularResidual;
        }

        private class IxviToAnalyticFilletStripe
        {
            public Edge CommonEdge;

            public ICurve CommonRail;

            public Edge EndEdge;

            public ICurve EndSection;

            public Face Face;

            public Edge OtherEdge;

            public ICurve OtherRail;

            public Face OtherSupportFace;

            public Edge StartEdge;

            public ICurve StartSection;
        }

        /// <summary>
        /// A new instance has curveIndex 0, both boundary flags false and all parameters 0.0, so a
        /// freshly created pave reads as lying on neither face boundary until the flags are set.
        /// </summary>
        private class IxviToBoundaryPave
        {
            public int curveIndex;

            public bool onFace1Boundary;

            public bool onFace2Boundary;

            public double parameter3d;

            public double parameterOnFace1;

            public double parameterOnFace2;

            public GeoPoint point;

            public GeoPoint2D uvOnFace1;

            public GeoPoint2D uvOnFace2;
        }

        /// <summary>
        /// Because this is a struct, a copy still refers to the same list, so adding a face through
        /// one copy is visible through every copy; a default value holds a null list.
        /// </summary>
        private struct IxviToCandidateSupports
        {
            public List<Face> candidateSupports;
        }

        private class IxviToChainEndpoint
        {
            public int ClusterIndex;

            public Edge Edge;

            public bool IsStart;

            public GeoPoint Point;
        }

        /// <summary>
        /// Endpoints stays null until the first Add, so a cluster that never received an endpoint
        /// has a null list and a Point that Add never set.
        /// </summary>
        private class IxviToChainEndpointCluster
        {
            internal void Add(IxviToChainEndpoint s)
            {
                // the cluster lies at the mean of its endpoints
                if (Endpoints == null) Endpoints = new List<IxviToChainEndpoint>();
                // The endpoint is added before the count is read, so n already includes it;
                // reading the count first would divide by the old size and skew the mean.
                Endpoints.Add(s);
                double n = Endpoints.Count;
                // With n equal to 1 the step moves Point onto the first endpoint, up to rounding,
                // so its earlier value does not matter. Example in x: endpoints 2, 6 and 1 give 2,
                // then 2 + (6 - 2) / 2 = 4, then 4 + (1 - 4) / 3 = 3, which is the mean of all
                // three.
                Point = new GeoPoint(Point.x + (s.Point.x - Point.x) / n, Point.y + (s.Point.y - Point.y) / n, Point.z + (s.Point.z - Point.z) / n);
            }

            /// <summary>
            /// Endpoints and Point are public, so assigning either directly bypasses the
            /// running-mean step in Add and leaves the two out of step.
            /// </summary>
            public List<IxviToChainEndpoint> Endpoints;

            public GeoPoint Point;
        }

        private struct IxviToCollapsedWallSupport
        {
            public Face collapsedWallFace;
        }

        /// <summary>
        /// Like the other one-field structs here, a value created with default holds zero or null,
        /// so compoundAcceptance reads 0.0 until it is assigned.
        /// </summary>
        private struct IxviToCompoundAcceptance
        {
            public double compoundAcceptance;
        }

        private struct IxviToExactNameShare
        {
            public double directSectionTolerance;
        }

        private struct IxviToExactRectangle
        {
            public Face exactRectangleFace;
        }

        private struct IxviToExactSharedSection
        {
            public Edge exactSharedEdge;
        }

        /// <summary>
        /// UMin and UMax are independent doubles, and EndIndex defaults to 0; nothing in this class
        /// checks the range or the index against the other fields.
        /// </summary>
        private class IxviToExistingCylinderEndTransition
        {
            public GeoPoint Corner;

            public Face CylinderFace;

            public int EndIndex;

            public ICurve FirstSideBoundary;

            public Edge FirstSupportBoundary;

            public ICurve LowerBoundary;

            public GeoPoint LowerFirst;

            public ICurve2D LowerOnFillet;

            public GeoPoint LowerSecond;

            public ICurve SecondSideBoundary;

            public Edge SecondSupportBoundary;

            public NurbsSurface Surface;

            public double UMax;

            public double UMin;

            public ICurve UpperBoundary;

            public GeoPoint UpperFirst;

            public ICurve2D UpperOnCylinder;

            public ICurve2D UpperOnFillet;

            public GeoPoint UpperSecond;
        }

        private class IxviToFaceBoundarySplitRequest
        {
            public Edge Edge;

            public Face Face;

            public string Label;

            public GeoPoint Point;

            public GeoPoint2D PointOnFace;
        }

        private class IxviToFaceEdgeRef
        {
            public ICurve2D CurveOnFace;

            public Edge Edge;

            public GeoPoint EndPoint;

            public Face Face;

            public GeoPoint StartPoint;
        }

        private class IxviToFilletLog
        {
            /// <summary>
            /// Each call passes the message straight to Console.Error.WriteLine, so it becomes one
            /// line on standard error with no filtering in this class; a null message writes an
            /// empty line.
            /// </summary>
            internal void Write(string message)
            {
                Console.Error.WriteLine(message);
            }
        }

        private class IxviToFilletStripeData
        {
            public ICurve AxisCurve;

            public Edge SectionEdge1;

            public Edge SectionEdge2;

            public ICurve2D SectionPCurve1;

            public ICurve2D SectionPCurve2;

            public GeoPoint SourceAxisEnd;

            public double SourceAxisEndParameter;

            public GeoPoint SourceAxisStart;

            public double SourceAxisStartParameter;

            public Edge SourceEdge;

            public Face StripeFace;

            public Face Support1;

            public Face Support2;

            public Edge TangentRailOnSupport1;

            public Edge TangentRailOnSupport2;
        }

        private class IxviToGeneralTangentSegment
        {
            public GeoPoint Center;

            public Edge Edge;

            public GeoPoint EndPoint;

            public bool IsArc;

            public GeoPoint MidPoint;

            public double Radius;

            public GeoPoint StartPoint;
        }

        private class IxviToGeneratedCurve
        {
            public ICurve Curve;

            public GeoPoint EndPoint;

            public GeoPoint StartPoint;
        }

        private struct IxviToOldSectionReplacement
        {
            public Edge oldSection;
        }

        /// <summary>
        /// ReverseOnFace is a set, so an edge is marked at most once even if it appears several
        /// times in the ordered Edges list.
        /// </summary>
        private class IxviToOrientedEdgeCycle
        {
            public List<Edge> Edges;

            public HashSet<Edge> ReverseOnFace;
        }

        private class IxviToPcurveCoverageSegment
        {
            public ICurve2D Curve;

            public Edge Edge;

            public double End;

            public double Start;
        }

        private struct IxviToPlaneLinearCornerAreaContext
        {
            public double localPrecision;

            public Face primaryFace;

            public Face secondaryFace;
        }

        private struct IxviToPlaneLinearCutWedgeContext
        {
            public Edge edgeToRound;

            public double filletRadius;

            public Face primaryFace;

            public Face secondaryFace;

            public Shell sourceShell;

            public bool traceLocal;
        }

        private struct IxviToPlaneLinearEndArcContext
        {
            public GeoPoint corner0;

            public GeoPoint corner1;

            public Face fullFillet;

            public ICurve fullPrimaryTangentCurve;

            public ICurve fullSecondaryTangentCurve;

            public double localPrecision;
        }

        /// <summary>
        /// As a struct of twenty fields, passing it by value copies every field. However, the
        /// additiveEndFaces list, the cutsByFace dictionary, the originalFaces array and the trace
        /// delegate are shared by all copies, so changes to their contents show through each copy.
        /// </summary>
        private struct IxviToPlanePlaneLocalFilletCandidate
        {
            public List<Face> additiveEndFaces;

            public Dictionary<Face, List<SimpleShape>> cutsByFace;

            public Edge edge;

            public Face finishEndFace;

            public Face[] originalFaces;

            public GeoPoint p0;

            public GeoPoint p1;

            public double precision;

            public GeoPoint primary0;

            public GeoPoint primary1;

            public ICurve primaryTangentLine;

            public double radius;

            public GeoPoint secondary0;

            public GeoPoint secondary1;

            public ICurve secondaryTangentLine;

            public ICurve sectionArc;

            public ICurve sectionArcAtEnd;

            public Face startEndFace;

            public Shell toRound;

            /// <summary>
            /// A default instance leaves trace null, so invoking it needs a null check such as
            /// trace?.Invoke.
            /// </summary>
            public Action<string> trace;
        }

        private class IxviToPlaneSweptBoundaryCandidate
        {
            public GeoPoint2D UvFace1;

            public GeoPoint2D UvFace2;

            public Vertex Vertex;
        }

        /// <summary>
        /// The two reverse flags are set independently; nothing here prevents both being true or
        /// both false.
        /// </summary>
        private class IxviToPointGraphEdge
        {
            public Edge Edge;

            public int Node1;

            public int Node2;

            public bool ReverseNode1ToNode2;

            public bool ReverseNode2ToNode1;
        }

        private struct IxviToPreparedTangentRail
        {
            public Face exactPart;
        }

        private struct IxviToRoundFrustumShare
        {
            public double cornerTolerance;
        }

        private struct IxviToRoundFrustumTransitionFaces
        {
            public Face curvedTransitionFace;
        }

        /// <summary>
        /// Each vertex maps to a list of 2D directions; copies of the struct share the same
        /// dictionary and lists.
        /// </summary>
        private struct IxviToRoundedStripeTangencies
        {
            public Dictionary<Vertex, List<GeoVector2D>> directions;
        }

        private struct IxviToSameSupportFillet
        {
            public double boundaryTolerance;

            public Face provisionalPart;
        }

        private struct IxviToSpine01SourceJoint
        {
            public Face coonsFace;

            public Face oldStripeFace;
        }

        private struct IxviToSplitWallTrimScratch
        {
            public double geometricTolerance;
        }

        private class IxviToSweptCylinderCurvePoint
        {
            public double SecondaryParameter;
            public double TertiaryParameter;

            /// <summary>
            /// All three values are stored exactly as given. Param3D is declared after the
            /// constructor, which C# allows, so field order here has no effect.
            /// </summary>
            public IxviToSweptCylinderCurvePoint(double param3D, double secondaryParameter, double tertiaryParameter)
            {
                Param3D = param3D;
                SecondaryParameter = secondaryParameter;
                TertiaryParameter = tertiaryParameter;
            }

            public double Param3D;
        }

        private class IxviToSweptCylinderSample
        {
            /// <summary>
            /// u, v and point are stored without any check that the point is the surface value at
            /// (u, v).
            /// </summary>
            public IxviToSweptCylinderSample(double u, double v, GeoPoint point)
            {
                U = u;
                V = v;
                Point = point;
            }

            public GeoPoint Point;

            public double U;

            public double V;
        }

        private class IxviToSweptCylinderSegment
        {
            public ICurve Curve3D;
            public ICurve2D SecondaryCurve;
            public ICurve2D TertiaryCurve;
            public Dictionary<int, IxviToSweptCylinderCurvePoint> Parameters;

            /// <summary>
            /// The parameters dictionary is stored by reference rather than copied, so later
            /// changes the caller makes to it are seen through the segment.
            /// </summary>
            public IxviToSweptCylinderSegment(ICurve curve3D, ICurve2D secondaryCurve, ICurve2D tertiaryCurve, Dictionary<int, IxviToSweptCylinderCurvePoint> parameters)
            {
                Curve3D = curve3D;
                SecondaryCurve = secondaryCurve;
                TertiaryCurve = tertiaryCurve;
                Parameters = parameters;
            }
        }

        /// <summary>
        /// FirstVIndex and LastVIndex default to 0 and Samples to null; nothing in this class ties
        /// the two indices to the sample list.
        /// </summary>
        private class IxviToSweptCylinderTrack
        {
            public int FirstVIndex;

            public int LastVIndex;

            public List<IxviToSweptCylinderSample> Samples;
        }

        private class IxviToTouchingComplementOutline
        {
            public Edge[] Edges;

            public HashSet<Edge> ReverseOnSourceFace;
        }

        private struct IxviToViewpointCollapsedArguments
        {
            public double collapsedTolerance;
        }

        /// <summary>
        /// Copying this struct copies the loop array reference, not its elements, so edits to the
        /// array show through every copy.
        /// </summary>
        private struct IxviToViewpointLoopSnapshot
        {
            public Face face;

            public Edge[] loop;

            public double tolerance;
        }

        private struct IxviToViewpointOtherContacts
        {
            public Face commonPlane;

            public GeoPoint firstOtherContact;

            public GeoPoint pole;

            public GeoPoint secondOtherContact;
        }

        /// <summary>
        /// A default search has found false and bestScore 0.0, so any other starting score must be
        /// set by the code that creates it.
        /// </summary>
        private struct IxviToViewpointPoleSearch
        {
            public GeoPoint bestPole;

            public double bestScore;

            public bool found;
        }

        private struct IxviToViewpointWallCandidateArguments
        {
            public double overrunTolerance;
        }

        private struct IxviToViewpointWallEdgeArguments
        {
            public Face commonPlane;

            /// <summary>
            /// The @ prefix only marks a verbatim identifier; the field's name is extension.
            /// </summary>
            public double @extension;

            public GeoPoint firstContact;

            public Edge firstRail;

            public GeoPoint secondContact;

            public Edge secondRail;
        }

        private struct IxviToViewpointWallSearch
        {
            public Face commonFace;
        }
    }
}
