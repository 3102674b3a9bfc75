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
        private static GeoPoint[] IxviToPlaneCircleIntersections(ConstOrientedCircle candidateCircle, GeoVector commonPlaneInward, GeoPoint corner)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToPositiveResidual(double regularResidual)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToRebuildFaceBoundaryFromDescendingEdges(Face face, IEnumerable<Edge> p1)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToScoreLoopDirections(Face face, IEnumerable<Edge> loop, double localTolerance, bool firstForward, out bool[] forwardAlternative, out int forwardDiscontinuities, out double forwardGap)
        {
            throw new NotImplementedException();
        }

        internal static GeoPoint IxviToSectionBoundaryContact(IEnumerable<GeoPoint> extrusionIntersections, ISurface extrusion, GeoPoint2D cornerUv, double precision)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToShellHasConsistentUMinusVPlus(Shell candidateShell)
        {
            throw new NotImplementedException();
        }

        internal static void IxviToTraceCoonsBoundaryCurveProbe(string p0, CoonsBoundarySurface primaryCoons, Edge edge, double geometricTolerance, Action<string> trace)
        {
            throw new NotImplementedException();
        }

        internal void IxviToTraceFaceSetAudit(string p0, Wintellect.PowerCollections.Set<Face> candidateFaces, Shell shell1, Shell shell2)
        {
            throw new NotImplementedException();
        }

        private static void IxviToTraceLocalFilletRebuildShell(string p0, Shell candidateShell, ref IxviToPlanePlaneLocalFilletCandidate candidate)
        {
            throw new NotImplementedException();
        }

        private static bool IxviToTransitionSectionAndResidual(double parameter, out GeoPoint[] section, out double residual, ref VertexChamferSupport_d a)
        {
            throw new NotImplementedException();
        }

        public static string IxviToTruncatedRailLineageOrigin;

        internal void IxviToTryAddSortedSplitVertex(SortedList<double, RalveLin.Vertex> splitPoints, double parameter, Vertex endpoint, double minimumSplitParameter)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToTryAppendLocalDualSurfaceIntersectionSegment(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, IList<RalveLin.GeoPoint> points, IList<RalveLin.GeoPoint2D> uvPoints1, IList<RalveLin.GeoPoint2D> uvPoints2, ICurve2D sameParameterOnFirst, ICurve2D sameParameterOnSecond, ICurve globalCurve, IEnumerable<double> sharedParameters, double tolerance, int index, int segmentEnd, IEnumerable<ICurve> segments, IEnumerable<ICurve2D> segmentPCurves1, IEnumerable<ICurve2D> segmentPCurves2, ref double maximumResidual1, ref double maximumResidual2)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToTryAssignMatchingFaceEdge(IEnumerable<Face> candidates, ICurve boundary, ISurface surface, ICurve2D boundaryOnSurface, string label, out Edge edge, out Face face)
        {
          throw new NotImplementedException();
        }

        internal static bool IxviToTryBuildDuplicateCoplanarShell(IEnumerable<Face> faces, IEnumerable<Tuple<int, int, double>> duplicatePairs, bool p2, out Shell cleaned)
        {
            throw new NotImplementedException();
        }

        internal bool IxviToTryBuildSweptCylinderTracks(Face face1, Face face2, bool face1Cylinder, Face cylinderFace, Face sweptFace, ICylinder cylinder, GeneralSweptCurve sweptCurve, IEnumerable<RalveLin.GeoPoint> points, object p8, out ICurve[] curves3d, out ICurve2D[] curvesOnFace1, out ICurve2D[] curvesOnFace2, out double[,] params3d, out double[,] params2dFace1, out double[,] params2dFace2, out GeoPoint2D[] paramsuvsurf1, out GeoPoint2D[] paramsuvsurf2, double precision)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToTryFindCurve2DMember(IEnumerable<ICurve2D[]> loops, Edge commonStoredBoundary, out int commonLoop, out int commonIndex, out double commonError)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToTryGetRailOrigin(ICurve curve3D, out string origin)
        {
            throw new NotImplementedException();
        }

        private static bool IxviToTryGetSweptCylinderTrackPointParameters(GeneralSweptCurve swept, Face sweptFace, ICylinder cylinder, Face cylinderFace, IEnumerable<IxviToSweptCylinderSample> segmentSamples, ICurve sharedCurve, ICurve2D secondaryCurve, ICurve2D tertiaryCurve, GeoPoint p8, Vertex p9, double precision, out IxviToSweptCylinderCurvePoint contact)
        {
            throw new NotImplementedException();
        }

        private static bool IxviToTryMakeFaceParameterCurve(Face ruledFace, ICurve repairedCurve3D, out ICurve2D repairedOnRuled, ref GeometricTolerance tolerance)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToTryMeasureBoundaryCurveAgainstCurve(ICurve rebound, ICurve curve3D, out ICurve firstNormalized, out double railTrim)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToTryMeasureBoundaryCurveSample(Edge edge, Face support, ICurve curve3D, out double afterResidual)
        {
            throw new NotImplementedException();
        }

        private static bool IxviToTryMeasureBoundaryParameterDrift(Face transition, ICurve2D oldChord, ICurve2D newChord, ICurve2D repaired, out double preTransferParameterDrift, ref GeometricTolerance tolerance)
        {
            throw new NotImplementedException();
        }

        private static bool IxviToTryMeasureCandidateContainment(ICurve repairedCurve3D, Face ruledFace, out double preCilipParameterDrift, ref GeometricTolerance tolerance)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToTryOldAssignMatchingFaceEdge(IEnumerable<Face> planeRetained, ICurve fillet1ProjectedBoundary, ISurface surface, string p3, int p4, out Edge planeRailFilletEdge, out Face planeRailFilletFace)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToTryRequireComplementaryPair(Face planeRailSupportFace, Edge planeRailSupportEdge, Face probeFace, Edge probeEdge, ICurve upperBoundary, string p5, out bool filletEndReverse)
        {
            throw new NotImplementedException();
        }

        internal static bool IxviToVerifyAssignedFaceEdgePair(Face planeRailSupportFace, Edge planeRailSupportEdge, Face planeRailFilletFace, Edge planeRailFilletEdge, ICurve upperBoundary, string p5)
        {
            throw new NotImplementedException();
        }

        public Dictionary<Edge, Dictionary<Face, (ICurve2D curve2D, bool forward)>> knownSupportPCurves;

        internal static void LogRound(string message)
        {
            IxviToTraceFillet(message);
        }

        internal static Face MakeAdaptiveCutCurveReplacementForFace(Face commonFace, Face endFace0, GeoPoint position, GeoPoint common0)
        {
            throw new NotImplementedException();
        }

        internal static Ellipse MakeArcOnSphere(GeoPoint sphereCenter, GeoPoint arcStart, GeoPoint arcEnd, GeoVector along)
        {
            // the arc of the great circle from start to end (in the plane through the centre across "along"), the shorter way
            GeoVector x = arcStart - sphereCenter, toEnd = arcEnd - sphereCenter;
            double radius = x.Length;
            if (radius < Precision.eps || Math.Abs(toEnd.Length - radius) > Math.Max(Precision.eps * 100.0, radius * 1e-6)) return null;
            if (Math.Abs(along.Normalized * x.Normalized) > 1e-6 || Math.Abs(along.Normalized * toEnd.Normalized) > 1e-6) return null;
            GeoVector y = toEnd - (toEnd * x.Normalized) * x.Normalized;
            if (y.Length < Precision.eps) return null;
            double sweep = Math.Atan2(toEnd * y.Normalized, toEnd * x.Normalized);
            Ellipse arc = Ellipse.Construct();
            arc.SetArcPlaneCenterRadiusAngles(new Plane(sphereCenter, x, y), sphereCenter, radius, 0.0, sweep);
            return arc;
        }

        private static ICurve2D MakeFaceReplacementCurve2DForChamferRoundForIxviTo(Face face, Func<IxviToAdaptiveFilletSection, GeoPoint> tangentOf, GeoPoint start, GeoPoint end, string label)
        {
          throw new NotImplementedException();
        }

        internal static Face MakeFilletedCornerShereFace(IEnumerable<Ellipse> cornerArcs)
        {
            // the arcs are great circle arcs of one sphere which close a loop: the spherical patch they bound
            List<ICurve> arcs = cornerArcs.Select(a => (ICurve)a.Clone()).ToList();
            if (arcs.Count < 2) return null;
            Ellipse first = (Ellipse)arcs[0];
            GeoPoint center = first.Center;
            double radius = first.Radius, tolerance = Math.Max(Precision.eps * 100.0, radius * 1e-6);
            if (arcs.Any(a => (((Ellipse)a).Center | center) > tolerance || Math.Abs(((Ellipse)a).Radius - radius) > tolerance)) return null;
            // order the arcs into a chain
            List<ICurve> loop = new List<ICurve> { arcs[0] };
            arcs.RemoveAt(0);
            while (arcs.Count > 0)
            {
                GeoPoint end = loop[loop.Count - 1].EndPoint;
                ICurve next = arcs.FirstOrDefault(a => (a.StartPoint | end) < tolerance || (a.EndPoint | end) < tolerance);
                if (next == null) return null;
                arcs.Remove(next);
                if ((next.StartPoint | end) > tolerance) next.Reverse();
                loop.Add(next);
            }
            if ((loop[loop.Count - 1].EndPoint | loop[0].StartPoint) > tolerance) return null;
            // the sphere is parametrised with the patch around u = 0, away from the seam (u = ±pi) and the poles
            GeoVector middle = GeoVector.NullVector;
            foreach (ICurve arc in loop) middle = middle + (arc.PointAt(0.5) - center).Normalized;
            if (middle.Length < Precision.eps) return null;
            GeoVector x = radius * middle.Normalized;
            GeoVector z = radius * (x ^ (loop[0].StartPoint - center)).Normalized;
            if (z.Length < Precision.eps) return null;
            GeoVector y = radius * (z ^ x).Normalized;
            Face face = Face.FromEdges(new SphericalSurface(center, x, y, z), new[] { loop.ToArray() });
            if (face == null) return null;
            return face;
        }

        internal static Face MakeParallelCap(IEnumerable<GeoPoint> primaryCut)
        {
            throw new NotImplementedException();
        }

        internal static Face MakeSplinePocketFaceOnPlainSurface(GeoPoint sphereCenter, ICurve arc, GeoVector extrusion)
        {
            // the fillet face swept by the arc along the extrusion; its normal points away from the axis through the centre
            Face face = Make3D.ExtrudeCurveToFace(arc, Line.TwoPoints(arc.StartPoint, arc.StartPoint + extrusion));
            if (face == null) return null;
            GeoPoint onFace = arc.PointAt(0.5) + 0.5 * extrusion;
            GeoPoint2D uv = face.Surface.PositionOf(onFace);
            GeoVector fromAxis = onFace - sphereCenter;
            fromAxis = fromAxis - (fromAxis * extrusion.Normalized) * extrusion.Normalized;
            if (face.Surface.GetNormal(uv) * fromAxis < 0.0) face.MakeInverseOrientation();
            return face;
        }

        internal static GeoPoint MidPoint(GeoPoint startPoint, GeoPoint endPoint)
        {
            return new GeoPoint((startPoint.x + endPoint.x) / 2.0, (startPoint.y + endPoint.y) / 2.0, (startPoint.z + endPoint.z) / 2.0);
        }

        internal static int PathCurveFilletIntervalCountForIxviTo(ICurve curve, ref GeoVector bossDirection, ref GeoVector floorNormal, double radius, double orientationSign)
        {
            throw new NotImplementedException();
        }

        internal static double PCurveEndpointError(Face filletFace, ICurve2D filletPCurve, Edge provisionalEdge)
        {
            throw new NotImplementedException();
        }

        internal static bool PCurveMatchesVertices(Face filletFace, ICurve2D filletPCurve, Edge provisionalEdge, double pairTolerance)
        {
            throw new NotImplementedException();
        }

        internal static double PCurveResidual(Face filletFace, ICurve2D preservedFilletPCurve, ICurve exactBoundary)
        {
            throw new NotImplementedException();
        }

        internal static bool PreferOtherSupportForEndSections()
        {
            throw new NotImplementedException();
        }

        internal static ICurve2D ProjectFaceChamferTransitionCurveToFillet(ICurve commonReplacementCurve3d, GeoPoint common0, GeoPoint common1, GeoPoint2D uvCommon0, GeoPoint2D uvCommon1, string p5)
        {
            throw new NotImplementedException();
        }

        internal static void ReapplyEveryConstructionOnlyRailWatermark(string p0)
        {
            throw new NotImplementedException();
        }

        internal static Edge RebuildJunctionSectionOnSharedSurface(ICurve sectionA)
        {
            throw new NotImplementedException();
        }

        public static Shell rebuilt;

        internal static bool RefineStationIntersection(ISurface offsetSurface1, ISurface offsetSurface2, ISurface stationPlane, ref GeoPoint center, ref GeoPoint2D uvFirst, ref GeoPoint2D uvSecond, ref GeoPoint2D uvPlane)
        {
            throw new NotImplementedException();
        }

        internal static void RegisterCurvedJunctionSupportRails()
        {
            throw new NotImplementedException();
        }

        internal static Shell Reject(string reason)
        {
            IxviToTraceFillet("rejected: " + reason);
            return null;
        }

        internal static Shell RejectConcaveWall(string reason)
        {
            IxviToTraceFillet("concave wall rejected: " + reason);
            return null;
        }

        internal static Shell RejectConsumedStrip(string reason)
        {
            IxviToTraceFillet("consumed strip rejected: " + reason);
            return null;
        }

        internal void removeIdenticalOppositeFaces()
        {
            // two faces on the same surface with opposite orientation and the same area cancel each other
            foreach (KeyValuePair<DoubleFaceKey, ModOp2D> item in oppositeFaces)
            {
                SimpleShape moved = item.Key.face1.Area.GetModified(item.Value);
                CompoundShape area1 = new CompoundShape(new SimpleShape(moved.Outline, moved.Holes, true));
                CompoundShape area2 = new CompoundShape(item.Key.face2.Area);
                double precision = UvPrecision(item.Key.face2) * 10.0;
                if (CompoundShape.Difference(area1, area2, precision).SimpleShapes.Length == 0 && CompoundShape.Difference(area2, area1, precision).SimpleShapes.Length == 0)
                {
                    cancelledfaces.Add(item.Key.face1);
                    cancelledfaces.Add(item.Key.face2);
                }
            }
        }

        internal static bool ReplaceCoveredFaceWithJunction(Face sourceFace, Face planarWorking, IEnumerable<Edge> chain, out Face updated, object p4)
        {
            throw new NotImplementedException();
        }

        internal bool ReplaceEndCap(Face endFace, GeoPoint point, GeoPoint arcStart, GeoPoint arcEnd, ICurve sectionArc, out Face startCap, out string reason)
        {
          throw new NotImplementedException();
        }

        internal static bool ReplacePlanarEndpointBoundary(Face clone, GeoPoint item1, ICurve item2, out Face endpointCutFace, bool p4)
        {
            throw new NotImplementedException();
        }

        internal Shell[] Result()
        {
            if (multipleFaces != null) return SewResultFaces(multipleFaces);
            prepare();
            if (operation == Operation.testonly) return null;
            return BooleanResult();
        }

        internal static bool RetireConstructionOnlyEntityForOutput(Face retiredPatch, string p1)
        {
            throw new NotImplementedException();
        }

        internal static void RetirePublicWatermarkOnlyEdgeTransaction(string p0)
        {
            throw new NotImplementedException();
        }

        internal static bool SameEdge(Edge edge, Edge source, double tolerance)
        {
            // both edges run between the same points along the same curve
            if (edge == null || source == null || edge.Curve3D == null || source.Curve3D == null) return false;
            if (!SameCurveSegment(edge.Curve3D, source.Curve3D, tolerance)) return false;
            for (int i = 1; i < 8; i++)
            {
                GeoPoint p = edge.Curve3D.PointAt(i / 8.0);
                double t = source.Curve3D.PositionOf(p);
                if (t < -1e-6 || t > 1.0 + 1e-6 || (source.Curve3D.PointAt(t) | p) > tolerance) return false;
            }
            return true;
        }

        internal bool SameOrPartialEdge(Edge open, Edge container, double tolerance)
        {
            // the open edge is the container edge or a part of it
            if (open == null || container == null || open.Curve3D == null || container.Curve3D == null) return false;
            for (int i = 0; i <= 8; i++)
            {
                GeoPoint p = open.Curve3D.PointAt(i / 8.0);
                double t = container.Curve3D.PositionOf(p);
                if (t < -1e-6 || t > 1.0 + 1e-6 || (container.Curve3D.PointAt(t) | p) > tolerance) return false;
            }
            return true;
        }

        internal static Shell SelectLocalResultShell(IEnumerable<Shell> p0, string p1, out double resultScore)
        {
            throw new NotImplementedException();
        }

        internal static Shell SewExactKnownClosedFaces(IEnumerable<Face> faces)
        {
            throw new NotImplementedException();
        }

        internal bool ShareRoundBoundary(Face startCap, ICurve sectionArc, Edge p2)
        {
            throw new NotImplementedException();
        }

        internal static bool ShareTransitionBoundary(Face stripe, Face transitionFace, ICurve previousOblique, out string failure)
        {
            throw new NotImplementedException();
        }

        internal static GeoPoint Shifted(GeoPoint startPoint)
        {
            throw new NotImplementedException();
        }

        internal static bool ShouldEmitOnOutput(Edge edge)
        {
            throw new NotImplementedException();
        }

        private static bool ShouldRetireEntirePatchForFinalProvenance(Face face)
        {
            throw new NotImplementedException();
        }

        internal static (Shell[] upperpanel, Shell[] mainpanel) SplitByFaces(Shell shell, IEnumerable<Face> allfaces)
        {
            return SplitBySheet(shell, allfaces.ToArray());
        }

        internal static (Shell[] positivePieces, Shell[] negativePieces) SplitByPlane(Shell candidate, Plane cutPlane)
        {
            // a face of the cutting plane which covers the whole shell cuts it
            BoundingCube extent = candidate.GetExtent(0.0);
            PlaneSurface planeSurface = new PlaneSurface(cutPlane);
            BoundingRect bounds = BoundingRect.EmptyBoundingRect;
            foreach (GeoPoint corner in extent.Points) bounds.MinMax(planeSurface.PositionOf(corner));
            bounds.Inflate(extent.Size * 0.1 + Precision.eps);
            return SplitBySheet(candidate, new Face[] { Face.MakeFace(planeSurface, bounds) });
        }

        internal void splitEdges()
        {
            // the edges of the shells which must be split at given vertices are replaced by their parts in their faces
            foreach (KeyValuePair<Edge, List<Vertex>> item in edgesToSplit)
            {
                SortedList<double, Vertex> splitVertices = new SortedList<double, Vertex>();
                foreach (Vertex v in item.Value)
                {
                    double u = item.Key.Curve3D.PositionOf(v.Position);
                    if (u > 1e-9 && u < 1.0 - 1e-9 && !splitVertices.ContainsKey(u)) splitVertices.Add(u, v);
                }
                if (splitVertices.Count == 0) continue;
                Face[] faces = item.Key.Faces;
                Edge[] parts = item.Key.Split(splitVertices, BooleanPrecision);
                foreach (Face face in faces) face.ReplaceEdge(item.Key, parts, item.Key.Forward(face));
            }
        }

        internal static List<List<Edge>> SplitPlanarOutputRails(IEnumerable<Edge> activeSupportJunctionRails)
        {
            throw new NotImplementedException();
        }

        internal static bool SupportNeedsDirectJunctionReplacement(Edge selected, Face support)
        {
            throw new NotImplementedException();
        }

        private static void Trace(string p0, ref LocalRoundContext context)
        {
            throw new NotImplementedException();
        }

        internal static void TraceAssemblyStage(string message)
        {
            IxviToTraceFillet(message);
        }

        internal static void TraceExistingOverrunStage(string message)
        {
            IxviToTraceFillet(message);
        }

        internal static Shell TraceFallback(string reason)
        {
            IxviToTraceFillet("fallback: " + reason);
            return null;
        }

        internal static void TraceFilletStep(string message)
        {
            IxviToTraceFillet(message);
        }

        public static bool traceRoundEdges;

        private static ICurve2D TransitionStripPCurve(IxviToExistingCylinderEndTransition p0, bool p1, double p2)
        {
            throw new NotImplementedException();
        }

        private static ICurve2D TransitionStripSidePCurve(IxviToExistingCylinderEndTransition p0, bool p1, bool p2)
        {
            throw new NotImplementedException();
        }

        internal static ICurve TrimRailBetweenContacts(Edge stripeRail, GeoPoint p1, GeoPoint p2)
        {
            throw new NotImplementedException();
        }

        internal static bool TryAddPocketFilletPatchFacesForBoundaryLoopsIxviTo(IEnumerable<Face> seedFaces, IEnumerable<Edge> openEdges, Plane patchPlane, double patchMeshTolerance, out List<Face> directPatchFaces)
        {
            throw new NotImplementedException();
        }

        internal static bool TryAlignOwnedCollapsedPCurve(ICurve2D exactOwnedReplacementPCurve)
        {
            throw new NotImplementedException();
        }

        internal static bool TryApproximateSurfaceSupportedCurveWithProjectedBoundary(GeoPoint sharedContactPoint, Face sharedFace, string p2, out GeoPoint sharedCylinderPoint, bool traceExistingEndpoint)
        {
            throw new NotImplementedException();
        }

        internal static Shell TryCreateAssociatedEndFacesAcrossFaceCrossingsForIxviTo(Face startAssociatedFace, Face endAssociatedFace, GeoVector p2, string p3)
        {
            throw new NotImplementedException();
        }

        private static bool TryCutEdgeEndpointWithTrimTransitionsForIxviTo(IxviToAdaptiveFilletSection p0, ICurve topEndpointCurve, double localMoveTolerance, Dictionary<Face, List<SimpleShape>> endpointCuts, Dictionary<Face, List<SimpleShape>> endpointExtensions)
        {
            throw new NotImplementedException();
        }

        internal static bool TryDeleteCalculationRail(Edge calculationRail, object p1, IEnumerable<Face> p2, string p3)
        {
            throw new NotImplementedException();
        }

        internal static void TryExtractSectionDistanceResidual(GeoPoint candidateCenter, ICurve sectionSpine, GeoPoint candidateExtrusionPoint, out double alignment, out double residual)
        {
            throw new NotImplementedException();
        }

        internal static bool TryFindCompleteExistingCylinderEnd(Shell toRound, Edge edge, GeoPoint p2, out Face p3, out Edge p4, out Edge p5, out Edge p6, out Face p7)
        {
            throw new NotImplementedException();
        }

        internal static bool TryFindExactRailParameterOnSupport(Edge rail0, out double candidateParameter0, out double candidateContact0)
        {
            throw new NotImplementedException();
        }

        internal static bool TryFindExistingCylinderOldSupportHit(int index, GeoPoint pP, Face planeFace, Edge p3, bool alternateBoundaryHitRequested, out GeoPoint p5)
        {
            throw new NotImplementedException();
        }

        internal static bool TryFixedIsoparameter(bool preferUseRow, out double preferredStart, out double preferredEnd, out double preferredLow, out double preferredHigh, out double preferredResidual, out string preferred)
        {
            throw new NotImplementedException();
        }

        internal static bool TryGetBossFloorDirection(ICurve curve, out GeoVector floorDirection)
        {
            throw new NotImplementedException();
        }

        internal static bool TryGetCommonEndFaceFilletBoundarySection(Face endFace1, GeoVector edgeV12, GeoPoint common0, GeoPoint other0, ICurve commonEdge0, out GeoPoint common1, out GeoPoint other1, out ICurve commonEdge1, out ICurve2D commonCurve1)
        {
            throw new NotImplementedException();
        }

        internal static bool TryGetFaceFilletBoundarySection(Face endFace0, GeoPoint position, out GeoPoint common0, out GeoPoint other0, out ICurve commonEdge0, out ICurve2D commonCurve0)
        {
            throw new NotImplementedException();
        }

        internal static bool TryGetFinalPrimaryPCurveInterval(Edge edge, Face primaryFace, ICurve2D p2, bool p3, double bestStart, double bestEnd, ICurve bestExactCurve, out ICurve2D trimmedPrimary, out double primaryPCurveResidual)
        {
            throw new NotImplementedException();
        }

        internal static bool TryGetInwardDirectionOnAnyFace(Face planeFace, Edge edge, GeoPoint referenceCorner, GeoVector edgeVector, out GeoVector planeInward)
        {
            throw new NotImplementedException();
        }

        internal static bool TryGetInwardDirectionOnFace(Face primaryFace, Edge edge, GeoPoint probe, GeoVector axis, out GeoVector axisToFirst)
        {
            // the direction on the face perpendicular to the edge at the probe point which points into the face
            axisToFirst = GeoVector.NullVector;
            if (primaryFace == null || axis.IsNullVector()) return false;
            GeoVector normal = primaryFace.Surface.GetNormal(PositionOnFace(primaryFace, probe));
            GeoVector across = normal ^ axis;
            if (across.IsNullVector()) return false;
            across.Norm();
            double step = Math.Max(primaryFace.GetExtent(0.0).Size * 1e-4, Precision.eps * 100.0);
            for (int sign = 1; sign >= -1; sign -= 2)
            {
                GeoPoint test = probe + sign * step * across;
                GeoPoint onSurface = primaryFace.Surface.PointAt(PositionOnFace(primaryFace, test));
                if (primaryFace.Area.Contains(PositionOnFace(primaryFace, onSurface), false))
                {
                    axisToFirst = sign * across;
                    return true;
                }
            }
            return false;
        }

        private static bool TryGetJointParameter(GeoPoint p0, out double lowerJoint, ref GuideScope guide)
        {
            throw new NotImplementedException();
        }

        internal static bool TryGetPlanarEndFace(int planarEndIndex, Face existingCylinderFace, out Face planarEndFace)
        {
            throw new NotImplementedException();
        }

        internal static bool TryGetPlane(Face floorFace, out Plane floorPlane)
        {
            floorPlane = default(Plane);
            PlaneSurface planeSurface = floorFace?.Surface as PlaneSurface;
            if (planeSurface == null) return false;
            floorPlane = planeSurface.Plane;
            return true;
        }

        internal static bool TryGetRoundCornerFacesFromShell(Shell toRound, Edge edge, GeoPoint p2, out Face candidateExistingFace, out Face candidateSharedFace, out Face candidateOtherFace, out GeoVector candidateSharedInward, out GeoVector candidateOtherInward, out Edge candidateSharedBoundaryEdge, out Edge candidateExistingBoundaryEdge)
        {
            throw new NotImplementedException();
        }

        internal static bool TryMakeExistingFilletStripOrMountainFaceFromAnalyticSharedBoundaries(Face key, Dictionary<Edge, ICurve2D> value, out Face analyticReplacementFace)
        {
            throw new NotImplementedException();
        }

        internal static bool TryPlaneIsoparameter(bool preferUseRow, out double preferredStart, out double preferredEnd, out double preferredLow, out double preferredHigh, out double preferredResidual, out string preferred)
        {
            throw new NotImplementedException();
        }

        internal static Shell TryRebuildBySewing(bool connectOpenEdges)
        {
            throw new NotImplementedException();
        }

        internal static Shell TryRebuildBySplittingCutFaces()
        {
            throw new NotImplementedException();
        }

        internal static Shell TryRebuildPocketFilletClosedShellFromSeedAndPatchFacesIxviTo(IEnumerable<Face> seedFaces, IEnumerable<Face> patchFaces, double patchMeshTolerance, Shell patchShell)
        {
            throw new NotImplementedException();
        }

        internal static bool TryRemapUnchangedBoundaryTopology(Face outputTopologyFace, IEnumerable<Face> compoundReplacementFaces, double unchangedBoundaryMatchTolerance, HashSet<Edge> deliberatelyRebuiltEdges)
        {
            throw new NotImplementedException();
        }

        internal static bool TryReplaceCalculationRailAndPromote(Edge rail, IEnumerable<Face> finalCandidateFaces, string p2, out Edge physicalReplacement)
        {
            throw new NotImplementedException();
        }

        internal static bool TryReplaceDirectCurvedJunctionSupport(Face support, out Face replacementFace)
        {
            throw new NotImplementedException();
        }

        internal static bool TryReplaceRollingChainSupportWithExactBoundary(Face support, out Face replacementFace)
        {
            throw new NotImplementedException();
        }

        internal static bool TryReplaceUnchangedBoundaryEdgeForOperation(Edge oldRetained, Face primaryCopy, IEnumerable<Face> primaryRetained, double unchangedBoundaryTolerance, HashSet<Edge> usedReplacementEdges)
        {
            throw new NotImplementedException();
        }

        internal static Shell TryReverseFacesForSharedOrientation(Shell candidateShell, bool p1)
        {
            throw new NotImplementedException();
        }

        internal static Shell TryRoundBossConcaveRetainedDirection(GeoVector floorDirection)
        {
            throw new NotImplementedException();
        }

        internal static Shell TryRoundBossConcaveVariableSectionDirection(GeoVector floorDirection, out double variableError)
        {
            throw new NotImplementedException();
        }

        internal static Shell TryRoundBossConvexRidgeWallDirection(GeoVector inward, out double forwardScore)
        {
            throw new NotImplementedException();
        }

        internal static bool TrySetExactBoundaryPCurves(ISurface p0, IEnumerable<(string Name, bool Forward)> p1, Dictionary<string, ICurve> boundaryCurves, out ICurve2D[] p3)
        {
            throw new NotImplementedException();
        }

        internal static bool TrySnapFilletTransitionTrimPointForIxviTo(Face face, GeoPoint newStart, GeoPoint2D startPoint, double precision, out GeoPoint2D snappedStartPoint)
        {
            throw new NotImplementedException();
        }

        internal static bool TrySplitSharedCurveAtSplitterEndpoints(Edge cut, out object _)
        {
            throw new NotImplementedException();
        }

        private static bool TryUseCurrentPlanarBasePointForExistingFilletEndpoint(IxviToAdaptiveFilletSection p0, string p1, double radius, double localMoveTolerance, string p4, bool traceExistingChain, Dictionary<IxviToAdaptiveFilletSection, Face> planarEndpointFaces)
        {
            throw new NotImplementedException();
        }

        internal static Shell ValidateResult(Shell result)
        {
            // only a closed and consistent shell is a result
            if (result == null || result.OpenEdges.Length > 0 || !result.CheckConsistency()) return null;
            return result;
        }

        private static void IxviToTrace(string message)
        {
            IxviToTraceBRepOperation(message);
        }

        private static bool TryConnectOpenEdgePairsWithTolerance(Shell shell, double tolerance, bool allowSingleOpenEdgeCompletion, string operationName, bool requireConsistentInterval)
        {
            throw new NotImplementedException();
        }

        private static bool TryConnectOpenEdgePairsWithTolerance(Shell shell, double tolerance, bool allowDifferentSurfaceOwners, Edge[] openEdges, bool repairApproximateSpline, bool enforceBestFitOrientation, bool requireComplexOwner, bool allowSameFaceSeams = true)
        {
            throw new NotImplementedException();
        }

        private static int TrySharePcurveAuthoritativeOpenEdgesForIxviTo(List<Face> faces, double tolerance, bool trace, string diagnosticName, bool updateEdgeEndpointsFromVertices, bool requireBothFacesNonPlanar = false)
        {
            throw new NotImplementedException();
        }

        private static Shell SewChamferFacesForIxviTo(List<Face> faces, string diagnosticName, bool repairSewnEdges, bool edgesAreUnambiguous = false)
        {
            throw new NotImplementedException();
        }

        private static bool TryConnectBestOpenEdgePairsWithTolerance(Shell shell, double endpointTolerance, double curveTolerance, string diagnosticName, bool requireDistinctFaces, bool allowSameFaceSeams = false)
        {
            throw new NotImplementedException();
        }

        private static Shell TryRebuildClosedShellForIxviTo(Shell sourceShell, bool useLocalTangentNormalization, bool recalcAndOrient = true)
        {
            throw new NotImplementedException();
        }

        private static bool TryOrderClosedSmoothCurvePathByGeometry(Edge[] edges, out Path path, bool reverseFaceNormal, bool allowPersistedLooseTangency = false)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Rounds the edges of the shell with the radius (the state of the rounding is held by RoundEdgesState).
        /// </summary>
        internal static Shell RoundEdges(Shell toRound, Edge[] edges, double radius)
        {
            if (toRound == null || edges == null || edges.Length == 0 || radius <= Precision.eps) return null;
            // three edges meeting at a corner of three planes: the cylinders and the sphere at the corner are built at once
            if (edges.Length == 3)
            {
                Shell corner = TryRoundOrthogonalThreePlaneCornerLocally(toRound, edges, radius);
                if (corner != null) return corner;
            }
            // the edges are rounded one after the other, each on the result of the previous one
            Shell current = toRound;
            foreach (Edge selected in edges)
            {
                Edge edge = current == toRound ? selected : current.Edges.FirstOrDefault(e => e.Curve3D != null && selected.Curve3D != null && SameCurveSegment(e.Curve3D, selected.Curve3D, Math.Max(Precision.eps * 1000.0, radius * 1e-6)));
                if (edge == null) return null;
                Shell rounded = TryRoundConvexPlanePlaneEdgeByDifference(current, edge, radius);
                if (rounded == null) return null;
                current = rounded;
            }
            return current;
        }
    }
}
