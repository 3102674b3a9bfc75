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
        /// The kind of Boolean operation (the constructors with two shells take it).
        /// </summary>
        public enum Operation
        {
            union,
            intersection,
            difference,
            testonly
        }

        /// <summary>
        /// What the two operands promise: closed volumes, or one of them may be an open auxiliary shell.
        /// </summary>
        [Flags]
        public enum OperandContract
        {
            ClosedVolume = 0,
            Shell1MayBeOpenAuxiliary = 1,
            Shell2MayBeOpenAuxiliary = 2
        }

        /// <summary>
        /// Where a face lies relative to the other operand.
        /// </summary>
        internal enum IxviToBRepFaceSide
        {
            Unknown,
            Inside,
            Outside,
            Boundary
        }

        internal static class BRepRoundEdges
        {
            internal static ISurface ExtrudeArc(ICurve locus, GeoVector startDirection, GeoVector endDirection, double radius)
            {
                throw new NotImplementedException();
            }
        }

        internal static class BoxedSurfaceEx
        {
            internal static bool NewtonCurveIntersection(ICurve curve, ISurface surface, BoundingRect uvExtent, ref GeoPoint startPoint, out GeoPoint2D uv, out double curveParameter)
            {
                throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Connects the faces to shells: the faces are sewn along common edges (no second operand).
        /// </summary>
        public BRepOperation(IEnumerable<Face> faces)
        {
            multipleFaces = new List<Face>(faces);
            operation = Operation.union;
        }

        /// <summary>
        /// Clips a face by a shell: the result keeps the parts of the face inside the shell.
        /// </summary>
        public BRepOperation(Face toClip, Shell clipBy)
            : this(Shell.FromFaces(toClip), clipBy, Operation.intersection)
        {
            operandContract = OperandContract.Shell1MayBeOpenAuxiliary;
        }

        public BRepOperation(Shell s1, Shell s2, Operation operation, bool dontCombineConnectedFaces = false)
        {
            shell1 = s1;
            shell2 = s2;
            this.operation = operation;
            this.dontCombineConnectedFaces = dontCombineConnectedFaces;
            operandContract = OperandContract.ClosedVolume;
        }

        public BRepOperation(Shell s1, Shell s2, Dictionary<Edge, Tuple<Face, Face>> knownIntersections, Operation operation, OperandContract operandContract)
            : this(s1, s2, operation)
        {
            this.knownIntersections = knownIntersections;
            this.operandContract = operandContract;
        }

        internal Shell AcceptCandidate(Shell p0, string p1, ref GeoPoint p02, ref GeoPoint p12, ref Face primaryFace, ref Face secondaryFace, ref double localPrecision, ref double sourceVolume, ref double volumeTolerance)
        {
            throw new NotImplementedException();
        }

        internal static Shell AcceptOrientedClosedShell(IEnumerable<Shell> sewn, out double volume)
        {
            // exactly one shell of the sewn faces, closed (poles aside) and oriented outward (positive volume)
            volume = 0.0;
            Shell[] shells = sewn?.Where(s => s != null).ToArray() ?? new Shell[0];
            if (shells.Length != 1 || shells[0].HasOpenEdgesExceptPoles()) return null;
            double precision = Math.Max(Precision.eps, shells[0].GetExtent(0.0).Size * 1e-6);
            volume = shells[0].Volume(precision);
            return volume > 0.0 ? shells[0] : null;
        }

        private void AddFacesToIntersectionVertices(Face face1, Face face2, IntersectionVertex iv)
        {
            throw new NotImplementedException();
        }

        private static bool ApplyExistingOverrunEndpointCut(IxviToAdaptiveFilletSection startSection, ICurve startCapCurve, string p2)
        {
            throw new NotImplementedException();
        }

        private static Face BuildCut(double trimParameter, ref RailTrimContext context)
        {
            throw new NotImplementedException();
        }

        private static double BuildTrimParameter(double outlineStart, double outlineEnd, ref RailTrimContext context)
        {
            throw new NotImplementedException();
        }

        internal static bool BuildVariablePathFilletSectionArc(ICurve curve, double sectionT, double radius, GeoVector floorOutwardDirection, GeoVector bossDirection, GeoVector floorNormal, double orientationSign, out Ellipse p7)
        {
            throw new NotImplementedException();
        }

        internal static GeoPoint CenterOfFaceVertices(Face floorFace)
        {
            Vertex[] vertices = floorFace.Vertices;
            if (vertices.Length == 0) return floorFace.Surface.PointAt(floorFace.Area.GetSomeInnerPoint());
            double x = 0.0, y = 0.0, z = 0.0;
            foreach (Vertex v in vertices)
            {
                x += v.Position.x;
                y += v.Position.y;
                z += v.Position.z;
            }
            return new GeoPoint(x / vertices.Length, y / vertices.Length, z / vertices.Length);
        }

        internal static double cnq(Face face)
        {
            // the area of the face: exact for planes, else summed over a grid of the uv domain
            if (face == null) return 0.0;
            BoundingRect domain = face.Domain;
            if (face.Surface is PlaneSurface) return face.Area.Area * (face.Surface.UDirection(domain.GetCenter()) ^ face.Surface.VDirection(domain.GetCenter())).Length;
            const int n = 64;
            double du = domain.Width / n, dv = domain.Height / n, sum = 0.0;
            for (int i = 0; i < n; i++)
            {
                for (int j = 0; j < n; j++)
                {
                    GeoPoint2D uv = new GeoPoint2D(domain.Left + (i + 0.5) * du, domain.Bottom + (j + 0.5) * dv);
                    if (face.Area.Contains(uv, true)) sum += (face.Surface.UDirection(uv) ^ face.Surface.VDirection(uv)).Length * du * dv;
                }
            }
            return sum;
        }

        private static void cny(GeoPoint firstContact, double p1, bool p2, ref aav a)
        {
            throw new NotImplementedException();
        }

        private static bool coc(Edge p0, Edge p1, ref abe a)
        {
            throw new NotImplementedException();
        }

        internal static bool coe(Face owner, IEnumerable<Edge> component)
        {
            throw new NotImplementedException();
        }

        private static void coi(Edge p0, double firstCurveParameter, double firstParameter, ref abx split)
        {
            throw new NotImplementedException();
        }

        private static double coj(ICurve2D oldCurve, ref aby faceScope, ref abz edgeScope, ref aca directionScope)
        {
            throw new NotImplementedException();
        }

        internal void combineEdges()
        {
            // intersection edges of different face pairs which are the same curve on a face are used only once
            foreach (Face face in faceToIntersectionEdges.Keys.ToArray())
            {
                List<Edge> unique = new List<Edge>();
                foreach (Edge edge in faceToIntersectionEdges[face])
                {
                    if (unique.Any(u => SameCurveSegment(u.Curve3D, edge.Curve3D, BooleanPrecision * 100.0))) continue;
                    unique.Add(edge);
                }
                faceToIntersectionEdges[face] = new Set<Edge>(unique);
            }
        }

        internal void combineVertices()
        {
            List<Vertex> found = new List<Vertex>();
            foreach (IntersectionVertex iv in intersectionVertices)
            {
                Vertex same = found.FirstOrDefault(v => (v.Position | iv.v.Position) < BooleanPrecision * 100.0);
                if (same != null) iv.v = same;
                else found.Add(iv.v);
            }
        }

        internal Dictionary<Face, Wintellect.PowerCollections.Set<Edge>> Common(Face face1, Face face2, ModOp2D inverse)
        {
            throw new NotImplementedException();
        }

        internal static Face CommonFace(Edge s, Face a)
        {
            // the face on the other side of the edge
            return s?.OtherFace(a);
        }

        private static int CountSelectedRailSamples(Face firstCandidate, ref RailTrimContext context)
        {
            throw new NotImplementedException();
        }

        internal static double cqo(ICurve curve3D, ICurve curve3D2)
        {
            // the greatest distance of sample points of either curve from the other curve
            double res = 0.0;
            for (int i = 0; i <= 16; i++)
            {
                GeoPoint p = curve3D2.PointAt(i / 16.0), q = curve3D.PointAt(i / 16.0);
                res = Math.Max(res, curve3D.PointAt(Math.Max(0.0, Math.Min(1.0, curve3D.PositionOf(p)))) | p);
                res = Math.Max(res, curve3D2.PointAt(Math.Max(0.0, Math.Min(1.0, curve3D2.PositionOf(q)))) | q);
            }
            return res;
        }

        private static void cqp(Vertex replacementStart, Vertex sharedStart, ref kk best)
        {
            throw new NotImplementedException();
        }

        internal static bool cra(Edge edge, Vertex topVertex)
        {
            throw new NotImplementedException();
        }

        internal static ICurve CreateAdaptiveCutCurveFromEndFace(Face commonFace, Face endFace0, GeoPoint position, GeoPoint common0, string p4)
        {
            throw new NotImplementedException();
        }

        internal static Face CreateAssociatedEndFaceBySplittingForIxviTo(Face endFace0, Face startCut0, Face startCut1, GeoPoint position, GeoPoint common0, GeoPoint other0, ICurve commonEdge0, string p7)
        {
            throw new NotImplementedException();
        }

        internal void createEdgeFaceIntersections()
        {
            // known intersections (edges of one operand lying on faces of the other, e.g. where they touch tangentially)
            // are taken as they are, the surfaces of these face pairs are not intersected
            HashSet<DoubleFaceKey> knownPairs = new HashSet<DoubleFaceKey>();
            if (knownIntersections != null)
            {
                double tolerance = BooleanPrecision * 1000.0;
                foreach (KeyValuePair<Edge, Tuple<Face, Face>> known in knownIntersections)
                {
                    ICurve curve = known.Key.Curve3D;
                    if (curve == null) continue;
                    Func<Face, bool> liesOn = f => Math.Abs(f.Surface.GetDistance(curve.StartPoint)) <= tolerance && Math.Abs(f.Surface.GetDistance(curve.PointAt(0.5))) <= tolerance && Math.Abs(f.Surface.GetDistance(curve.EndPoint)) <= tolerance;
                    foreach (Face face1 in shell1.Faces.Where(liesOn))
                    {
                        foreach (Face face2 in shell2.Faces.Where(liesOn))
                        {
                            DoubleFaceKey key = new DoubleFaceKey(face1, face2);
                            knownPairs.Add(key);
                            AddIntersectionCurves(key, ClipToFaces(curve, face1, face2));
                        }
                    }
                }
            }
            // faces on the same surface cut each other along their borders
            foreach (DoubleFaceKey key in overlappingFaces.Keys.Concat(oppositeFaces.Keys))
            {
                List<ICurve> pieces = new List<ICurve>();
                foreach (Edge edge in key.face1.AllEdges.Concat(key.face2.AllEdges))
                {
                    if (edge.Curve3D != null) pieces.AddRange(ClipToFaces(edge.Curve3D, key.face1, key.face2));
                }
                AddIntersectionCurves(key, pieces);
            }
            foreach (Face face1 in shell1.Faces)
            {
                BoundingCube ext1 = face1.GetExtent(0.0);
                ext1.Expand(BooleanPrecision);
                foreach (Face face2 in shell2.Faces)
                {
                    DoubleFaceKey key = new DoubleFaceKey(face1, face2);
                    if (knownPairs.Contains(key) || overlappingFaces.ContainsKey(key) || oppositeFaces.ContainsKey(key)) continue;
                    if (!ext1.Interferes(face2.GetExtent(0.0))) continue;
                    ICurve[] curves = face1.Surface.Intersect(face1.Domain, face2.Surface, face2.Domain);
                    if (curves == null) continue;
                    List<ICurve> pieces = new List<ICurve>();
                    foreach (ICurve curve in curves) pieces.AddRange(ClipToFaces(curve, face1, face2));
                    AddIntersectionCurves(key, pieces);
                }
            }
        }

        /// <summary>
        /// Keeps the intersection curves of the face pair and the vertices at their ends.
        /// </summary>
        private void AddIntersectionCurves(DoubleFaceKey key, List<ICurve> pieces)
        {
            if (pieces.Count == 0) return;
            List<ICurve> curves;
            if (!faceIntersectionCurves.TryGetValue(key, out curves)) faceIntersectionCurves[key] = curves = new List<ICurve>();
            curves.AddRange(pieces);
            List<IntersectionVertex> ivs;
            if (!facesToIntersectionVertices.TryGetValue(key, out ivs)) facesToIntersectionVertices[key] = ivs = new List<IntersectionVertex>();
            foreach (ICurve piece in pieces)
            {
                foreach (GeoPoint p in new GeoPoint[] { piece.StartPoint, piece.EndPoint })
                {
                    // the end of an intersection curve lies on the border of one of the faces
                    bool onBorder1 = key.face1.Area.GetPosition(PositionOnFace(key.face1, p), UvPrecision(key.face1) * 10.0) == Border.Position.OnCurve;
                    IntersectionVertex iv = new IntersectionVertex { v = new Vertex(p), face = onBorder1 ? key.face2 : key.face1, edgeIsOn1 = onBorder1, isOnFaceBorder = true };
                    ivs.Add(iv);
                    intersectionVertices.Add(iv);
                }
            }
        }

        internal static ISurface CreateExactSweptSurface(ICurve sweptPreviewPath)
        {
            throw new NotImplementedException();
        }

        internal void createInnerFaceIntersections()
        {
            throw new NotImplementedException();
        }

        internal void createNewEdges()
        {
            foreach (KeyValuePair<DoubleFaceKey, List<ICurve>> item in faceIntersectionCurves)
            {
                List<IntersectionVertex> ivs;
                facesToIntersectionVertices.TryGetValue(item.Key, out ivs);
                foreach (ICurve curve in item.Value)
                {
                    Edge edge = new Edge(null, curve);
                    Vertex v1 = ivs?.FirstOrDefault(iv => (iv.v.Position | curve.StartPoint) < BooleanPrecision * 100.0)?.v;
                    Vertex v2 = ivs?.FirstOrDefault(iv => (iv.v.Position | curve.EndPoint) < BooleanPrecision * 100.0)?.v;
                    if (v1 != null && v2 != null) edge.SetVertices(v1, v2);
                    AddToSet(faceToIntersectionEdges, item.Key.face1, edge);
                    AddToSet(faceToIntersectionEdges, item.Key.face2, edge);
                }
            }
        }

        internal static bool CreateSupportFaceBetweenBoundaries(Face commonFace, IEnumerable<Edge> closedLoopRails, out SimpleShape directShape, out Face directExactBoundaryFace)
        {
            throw new NotImplementedException();
        }

        internal static ICurve crg(ICurve curve, bool reverse)
        {
            // a copy of the curve, reversed if requested
            ICurve res = curve.Clone();
            if (reverse) res.Reverse();
            return res;
        }

        internal static double cua(double seed)
        {
            throw new NotImplementedException();
        }

        internal static double CurveSurfaceResidual(ICurve curve, ISurface surface)
        {
            double res = 0.0;
            for (int i = 0; i <= 16; i++) res = Math.Max(res, Math.Abs(surface.GetDistance(curve.PointAt(i / 16.0))));
            return res;
        }

        internal static bool CutFaceAlongFilletSeam(Edge selected, Face primaryFace, Edge railPrimary, bool addedPrimary, GeoPoint contactPrimary)
        {
            throw new NotImplementedException();
        }

        private static bool cwp(Vertex vertex1, Vertex endVertex, ref us state)
        {
            throw new NotImplementedException();
        }

        internal static double cwq(Face face, GeoPoint point)
        {
            // how far the point deviates from the surface of the face
            return Math.Abs(face.Surface.GetDistance(point));
        }

        internal static ICylinder cxk(Face cylinderFace)
        {
            return cylinderFace?.Surface as ICylinder;
        }

        internal static bool cxm(ISurface offsetSurface1, ISurface offsetSurface2, ISurface nextOffset, ref GeoPoint pointRef, ref GeoPoint2D wallRef, ref GeoPoint2D nextRef, ref GeoPoint2D otherRef)
        {
            throw new NotImplementedException();
        }

        internal static ICurve2D cxo(Edge oldRail, Face support)
        {
            throw new NotImplementedException();
        }

        private static bool cya(Edge edge, ref ud incidence)
        {
            throw new NotImplementedException();
        }

        internal static bool cyb(Face face2, Edge edge)
        {
            throw new NotImplementedException();
        }

        private static double cyc(Edge sectionEdge1, ref uf lookup)
        {
            throw new NotImplementedException();
        }

        private static void cyd(IxviToFilletStripeData firstStripe, Edge firstJoint, Edge exactFirstSection)
        {
            throw new NotImplementedException();
        }

        internal static ICurve cye(ICurve firstSectionCurve, GeoPoint p1, GeoPoint p2)
        {
            throw new NotImplementedException();
        }

        private static bool cyf(Face p0, GeoPoint p1, GeoPoint p2, out ICurve2D p3, out ICurve firstSegment, ref ue corner)
        {
            throw new NotImplementedException();
        }

        private static Edge cyg(Face firstPatch1, GeoPoint p1, GeoPoint p2, ref ue corner)
        {
            throw new NotImplementedException();
        }

        private static bool cyi(Face stripeFace, Edge firstJoint, Edge exactFirstSection, ref ue corner)
        {
            throw new NotImplementedException();
        }

        private static Edge cyj(ICurve2D u0Left, ref uh composite)
        {
            throw new NotImplementedException();
        }

        private static Edge dae(IxviToFilletStripeData firstStripe, Face commonPlane)
        {
            throw new NotImplementedException();
        }

        private static Edge daf(IxviToFilletStripeData firstStripe, Face commonPlane)
        {
            throw new NotImplementedException();
        }

        private static Edge dag(IxviToFilletStripeData firstStripe, Vertex firstVertex)
        {
            throw new NotImplementedException();
        }

        internal static GeoPoint dai(Edge firstSection, Face commonPlane)
        {
            throw new NotImplementedException();
        }

        internal static ICurve daj(Edge firstRail, GeoPoint firstContact, double p2, Face commonPlane)
        {
            throw new NotImplementedException();
        }

        private static void dak(GeoPoint point, ref wg tolerances, ref wi rails, ref wj search)
        {
            throw new NotImplementedException();
        }

        private static GeoPoint dal(Face support1, ref wk junction)
        {
            throw new NotImplementedException();
        }

        private static GeoPoint dam(Face support1, ref wk junction)
        {
            throw new NotImplementedException();
        }

        private static bool dan(IxviToFilletStripeData firstStripe, Edge firstSection, Face transitionFace, ICurve firstBoundary, out Edge sharedEdge, out string firstShareReason, ref wg tolerances)
        {
            throw new NotImplementedException();
        }

        private static ICurve dao(IxviToFilletStripeData firstStripe, Edge firstSection)
        {
            throw new NotImplementedException();
        }

        internal static string DescribePoint(GeoPoint point)
        {
            return FormatPoint(point);
        }

        internal List<Face> Difference(Face sourceFace, Face toolFace, ModOp2D toolToSource, bool toolIsOpposite)
        {
            throw new NotImplementedException();
        }

        internal static bool DoesCollapseDuplicateGeneratedBoundary(Face fillet)
        {
            throw new NotImplementedException();
        }

        internal static double Dot(GeoVector first, GeoVector second)
        {
            return first.x * second.x + first.y * second.y + first.z * second.z;
        }

        public static List<Face> endpointCapFaces;

        public static Dictionary<Face, List<SimpleShape>> endpointCuts;

        internal static bool EnsurePocketWallVoidDirectionSideForIxviTo(ref GeoVector wallVoidDirection)
        {
            throw new NotImplementedException();
        }

        internal static ICurve ExactBoundaryCurve(Edge provisionalEdge, ICurve authoritativeCurve3D, double pairTolerance, ref string curveIntervalFailure)
        {
            throw new NotImplementedException();
        }

        internal static Shell ExistingChainTrace(string reason, bool traceExistingChain)
        {
            if (traceExistingChain) Console.Error.WriteLine("[RoundEdges existing chain] " + reason);
            return null;
        }

        public static HashSet<Face> facesToReplace;

        internal static Shell Fail(string message)
        {
            IxviToTraceFillet(message);
            return null;
        }

        internal static Shell Fail(Action<string> trace, string message)
        {
            trace?.Invoke(message);
            return null;
        }

        internal static Shell FailExistingOverrun(string reason)
        {
            IxviToTraceFillet("existing overrun failed: " + reason);
            return null;
        }

        internal static Shell FailFilletTrace(bool trace, string reason)
        {
            if (trace) Console.Error.WriteLine("[RoundEdges] " + reason);
            return null;
        }

        internal Face FindEndFace(GeoPoint p0, Shell sourceShell, Edge edgeToRound)
        {
            throw new NotImplementedException();
        }

        internal static Face FindEndFaceForFaceFillet(GeoPoint position)
        {
            throw new NotImplementedException();
        }

        internal static ICurve FindExactCurveOnFaceBetweenBoundaryEndpoints(Face stripeCommonReplacement, Edge stripeRail, GeoPoint p2, GeoPoint p3)
        {
            throw new NotImplementedException();
        }

        internal static void FindExactRailParameterOnSupport(Edge stripeRail, GeoPoint junctionEnd, out double junctionAttachmentParameter, out double junctionAttachmentResidual)
        {
            throw new NotImplementedException();
        }

        internal static Face FindFilletSurface(Face face)
        {
            throw new NotImplementedException();
        }

        internal static Face FindOpenEndFace(Edge selected, Vertex endpoint)
        {
            throw new NotImplementedException();
        }

        internal void findOverlappingFaces()
        {
            overlappingFaces = new Dictionary<DoubleFaceKey, ModOp2D>();
            oppositeFaces = new Dictionary<DoubleFaceKey, ModOp2D>();
            overlappingEdges = new Dictionary<DoubleFaceKey, Set<Edge>>();
            faceToOverlappingFaces = new Dictionary<Face, Set<Face>>();
            faceToIntersectionEdges = new Dictionary<Face, Set<Edge>>();
            faceToCommonFaces = new Dictionary<Face, Set<Face>>();
            cancelledfaces = new Set<Face>();
            edgesNotToUse = new Set<Edge>();
            faceIntersectionCurves = new Dictionary<DoubleFaceKey, List<ICurve>>();
            foreach (Face face1 in shell1.Faces)
            {
                BoundingCube ext1 = face1.GetExtent(0.0);
                ext1.Expand(BooleanPrecision);
                foreach (Face face2 in shell2.Faces)
                {
                    if (!ext1.Interferes(face2.GetExtent(0.0))) continue;
                    ModOp2D firstToSecond;
                    if (!face1.Surface.SameGeometry(face1.Domain, face2.Surface, face2.Domain, BooleanPrecision * 100.0, out firstToSecond))
                    {
                        // the same surface with the opposite orientation
                        ISurface reversed = face2.Surface.Clone();
                        ModOp2D reverse = reversed.ReverseOrientation();
                        ModOp2D firstToReversed;
                        if (!face1.Surface.SameGeometry(face1.Domain, reversed, face2.Domain.GetModified(reverse), BooleanPrecision * 100.0, out firstToReversed)) continue;
                        firstToSecond = reverse.GetInverse() * firstToReversed;
                    }
                    // same surface: the normals at a common point tell whether the faces point to the same side
                    GeoPoint2D uv1 = face1.Area.GetSomeInnerPoint();
                    GeoPoint2D uv2 = PositionOnFace(face2, face1.Surface.PointAt(uv1));
                    DoubleFaceKey key = new DoubleFaceKey(face1, face2);
                    if (face1.Surface.GetNormal(uv1) * face2.Surface.GetNormal(uv2) > 0.0) overlappingFaces[key] = firstToSecond;
                    else oppositeFaces[key] = firstToSecond;
                    AddToSet(faceToOverlappingFaces, face1, face2);
                    AddToSet(faceToOverlappingFaces, face2, face1);
                }
            }
        }

        private static Face FindRectangularNeighbourFace(Edge edge, Face face)
        {
          throw new NotImplementedException();
        }

        internal static bool FindSupportContact(Face primaryFace, GeoPoint center, double sectionRadius, out GeoPoint centerOnPrimary)
        {
            throw new NotImplementedException();
        }

        internal static bool FindTangentContactWithExactSupport(Edge selected, Face fillet, Face primaryFace, out GeoPoint contactPrimary)
        {
            throw new NotImplementedException();
        }

        internal static Edge FindTangentRailCrossingUniquePoint(Edge mixedEdge, Face mixedFillet, Face primaryFace)
        {
            throw new NotImplementedException();
        }

        internal static string Format(GeoPoint point)
        {
            return FormatPoint(point);
        }

        internal static string FormatPoint2DForIxviTo(GeoPoint2D point)
        {
            return point.x.ToString("G17") + "," + point.y.ToString("G17");
        }

        internal static string FormatUV(GeoPoint2D uv)
        {
            return uv.x.ToString("G17") + "," + uv.y.ToString("G17");
        }

        private static bool gav(Face commonPlane, Edge firstNeighbour, IxviToFilletStripeData firstStripe, ICurve curve3D, GeoPoint firstContact, GeoPoint pole, Edge firstCommonRail, out IxviToFilletStripeData firstTrimmed, out ICurve trimmedCurve, out GeoPoint trimmedPoint, out string firstTrimReason, GeoPoint? p11, GeoPoint? p12, object p13)
        {
            throw new NotImplementedException();
        }

        internal static List<List<Edge>> generateCycles(Wintellect.PowerCollections.Set<Edge> representativeEdgesForGraph, Face faceToSplit, double eps)
        {
            throw new NotImplementedException();
        }

        internal static double GetIntersectionParameterForIxviTo(double p0)
        {
            throw new NotImplementedException();
        }

        internal static Face GetOtherFace(Edge edge, Face commonFace)
        {
            return edge?.OtherFace(commonFace);
        }

        internal static bool IsBoundaryDesignatedConvexFillet(Face primaryFace, Edge edge)
        {
            throw new NotImplementedException();
        }

        internal static string IsCalculationHelperRail(Edge calculationRail)
        {
            throw new NotImplementedException();
        }

        internal static bool IsCalculationOnlyFilletRail(Edge physicalReplacement)
        {
            throw new NotImplementedException();
        }

        private static bool IsCombinableEndpointPlanarFace(Face face)
        {
          throw new NotImplementedException();
        }

        internal static string IsConstructionOnlyRail(Edge rail)
        {
            throw new NotImplementedException();
        }

        private static bool IsConsumedTouchingEndPatch(Face face)
        {
            throw new NotImplementedException();
        }

        internal static bool IsExactConvexFilletCylinder(Face face, double radius, double tolerance)
        {
            throw new NotImplementedException();
        }

        internal static bool IsPointInFace(Face f, GeoPoint far)
        {
            // the point lies on the surface of the face and inside (or on the border of) its area
            double tolerance = Math.Max(Precision.eps * 100.0, f.GetExtent(0.0).Size * 1e-6);
            return Math.Abs(f.Surface.GetDistance(far)) <= tolerance && IsOnFace(f, far, UvPrecision(f) * 10.0);
        }

        internal static bool IsTangentAtEdgeVertex(Face p0, Vertex edgeVertex)
        {
            throw new NotImplementedException();
        }

        internal static bool IsToroidalWrapperEdge(Edge key)
        {
            throw new NotImplementedException();
        }

        internal void IxviToAddEdgeToSplit(Edge bestEdge, Vertex vertex, double bestParameter)
        {
            throw new NotImplementedException();
        }

        private static void IxviToAppendSweptCylinderClipInterval(GeneralSweptCurve swept, Face sweptFace, ICylinder cylinder, Face cylinderFace, IxviToSweptCylinderTrack track, IEnumerable<RalveLin.GeoPoint> points, IList<RalveLin.Vertex> originalVertices, int originalPointCount, IxviToSweptCylinderSample first, bool firstInside, IxviToSweptCylinderSample middle, bool middleInside, IEnumerable<IxviToSweptCylinderSegment> segments, double precision, ref List<IxviToSweptCylinderSample> currentSegment)
        {
            throw new NotImplementedException();
        }

        internal bool IxviToBooleanResultVolumeFeasible(Shell shell, string stage)
        {
            throw new NotImplementedException();
        }

        internal bool IxviToBoundaryEndsInsidePlanarUnion(Face source, Face otherFace, Edge boundary, Edge edge)
        {
            throw new NotImplementedException();
        }

        internal static ICurve IxviToBuildChangedStripeBoundaryLine(ISurface p0, GeoPoint polePoint, GeoPoint previousWall, string p3)
        {
            throw new NotImplementedException();
        }

        internal static NurbsSurface IxviToBuildExistingCylinderPiecewiseTransition(int intervals, Face existingCylinderFace, Face firstSupport, Face secondSupport, ICurve sourceUpper, ICurve2D upperPCurve, IEnumerable<GeoVector> endpointTangents, GeoVector outward, double transitionLength, double tolerance, Action<string> trace)
        {
            throw new NotImplementedException();
        }

        internal static NurbsSurface IxviToBuildExistingCylinderSmoothTransition(int samples, Face existingCylinderFace, Face firstSupport, Face secondSupport, ICurve sourceUpper, ICurve2D upperPCurve, IEnumerable<GeoVector> endpointTangents, GeoVector outward, double transitionLength, double tolerance, Action<string> trace)
        {
            throw new NotImplementedException();
        }

        public static string IxviToCalculationOnlyRailOrigin;

        internal static double IxviToClampFilletParameter(double candidate, double p1, double p2)
        {
            throw new NotImplementedException();
        }

        internal string IxviToConnectivityInfo(Wintellect.PowerCollections.Set<Face> candidateFaces, int p1)
        {
            throw new NotImplementedException();
        }

        internal static void IxviToConsoleWriteLine(string message)
        {
            Console.Error.WriteLine(message);
        }

        internal static int IxviToCountBadOrientedConnections(IEnumerable<Face> allFaces)
        {
            throw new NotImplementedException();
        }

        internal static List<Face> IxviToDirectFailure(string p0)
        {
            throw new NotImplementedException();
        }

        internal static void IxviToDumpOperationFaces(IEnumerable<Face> faces, string stage)
        {
          throw new NotImplementedException();
        }

        internal bool IxviToEdgeExistsInShell(Edge firstEdge, Shell referenceShell1, double tolerance)
        {
            throw new NotImplementedException();
        }

        private bool IxviToEdgesMatch(Edge p0, Edge openEdge, ref SewValues sewValues)
        {
            throw new NotImplementedException();
        }

        internal static GeoVector IxviToExistingCylinderEndTangent(Face p0, GeoPoint p1, GeoVector cylinderNormal, GeoVector outward, double tolerance)
        {
            throw new NotImplementedException();
        }

        internal string IxviToFaceAuditSuffix(Face face, Shell shell1, Shell shell2)
        {
            throw new NotImplementedException();
        }

        internal string IxviToFaceOrigin(Face face, Shell shell1, Shell shell2)
        {
          throw new NotImplementedException();
        }

        internal string IxviToFaceSetInfo(IEnumerable<Face> faces)
        {
          throw new NotImplementedException();
        }

        internal bool IxviToFindSmoothCylindricalEndpointChain(Edge firstEdge, Edge secondEdge, out GeoPoint cylinderBoundaryEnd1, out GeoPoint cylinderBoundaryEnd2, double tolerance)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToFitFaceBoundaryToCurveSupport(Edge edge, bool fixedU, int fixedIndex, Face opposite, out double supportResidual, ref double targetTolerance, ref double maximumRepairTolerance, ref GeoPoint[,] repairedPoles, ref double[,] repairedWeights)
        {
            throw new NotImplementedException();
        }

        internal bool IxviToForeignFaceEndsInsidePlanarUnion(Face source, Face otherFace)
        {
            throw new NotImplementedException();
        }

        internal bool IxviToHasSameIntersectionEdge(Face face1, Face face2, GeoPoint position, GeoPoint position2)
        {
            throw new NotImplementedException();
        }

        internal bool IxviToLoopIsInsideOrientedLoop(IEnumerable<ICurve2D> sourceCurves, double p1, IEnumerable<ICurve2D> second)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToOldPlaneHasCylinderEndpoint(Face planeFace, Edge edge)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToParameterInsideCurveOrWithinPrecision(ICurve2D commonCurve, double commonParameter, double tolerance)
        {
            throw new NotImplementedException();
        }

    }
}
