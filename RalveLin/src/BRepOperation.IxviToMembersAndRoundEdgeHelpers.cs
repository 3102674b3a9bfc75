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
            // the points of the whole circle on the plane through the corner; where the plane only touches the circle (within
            // the precision) the nearest circle point; of two points the one nearer to the corner
            GeoVector a = candidateCircle.axis.Normalized, n = commonPlaneInward.Normalized;
            GeoVector u = candidateCircle.startDirection - (candidateCircle.startDirection * a) * a;
            if (u.IsNullVector() || n.IsNullVector()) return new GeoPoint[0];
            u.Norm();
            GeoVector v = a ^ u;
            double nu = n * u, nv = n * v, d = n * (candidateCircle.center - corner), amplitude = candidateCircle.radius * Math.Sqrt(nu * nu + nv * nv);
            if (amplitude < Precision.eps || Math.Abs(d) > amplitude + Precision.eps * 100.0) return new GeoPoint[0];
            double phase = Math.Atan2(nv, nu), delta = Math.Acos(Math.Max(-1.0, Math.Min(1.0, -d / amplitude)));
            GeoPoint[] points = new[] { phase + delta, phase - delta }.Select(angle => candidateCircle.center + candidateCircle.radius * Math.Cos(angle) * u + candidateCircle.radius * Math.Sin(angle) * v).ToArray();
            return new GeoPoint[] { points.OrderBy(p => p | corner).First() };
        }

        internal static bool IxviToPositiveResidual(double regularResidual)
        {
            return double.IsFinite(regularResidual) && regularResidual > 0.0;
        }

        internal static bool IxviToRebuildFaceBoundaryFromDescendingEdges(Face face, IEnumerable<Edge> p1)
        {
            // the loop's 2D curves (in the direction of the loop) must close; then the face's area is made again from its edges
            if (face?.Surface == null || p1 == null) return false;
            List<ICurve2D> curves = new List<ICurve2D>();
            foreach (Edge edge in p1)
            {
                ICurve2D curve = edge?.Curve2D(face, curves.ToArray());
                if (curve == null) return false;
                curves.Add(curve);
            }
            if (curves.Count == 0) return false;
            BoundingRect extent = BoundingRect.EmptyBoundingRect;
            foreach (ICurve2D curve in curves) extent.MinMax(curve.GetExtent());
            double tolerance = Math.Max(Precision.eps * 100.0, extent.Size * 1e-6);
            for (int i = 0; i < curves.Count; i++)
            {
                if ((curves[i].EndPoint | curves[(i + 1) % curves.Count].StartPoint) > tolerance) return false;
            }
            face.ForceAreaRecalc();
            return true;
        }

        internal static bool IxviToScoreLoopDirections(Face face, IEnumerable<Edge> loop, double localTolerance, bool firstForward, out bool[] forwardAlternative, out int forwardDiscontinuities, out double forwardGap)
        {
            // starting with the first edge in the given direction, each following edge is taken in the direction whose start is
            // nearer to the end of the previous one; joints (the closing one included) further apart than the tolerance are
            // discontinuities, forwardGap is the sum of all joint gaps
            Edge[] edges = loop?.ToArray();
            forwardAlternative = null;
            forwardDiscontinuities = 0;
            forwardGap = 0.0;
            if (face == null || edges == null || edges.Length == 0 || edges.Any(edge => edge?.Curve3D == null)) return false;
            bool[] directions = new bool[edges.Length];
            directions[0] = firstForward;
            GeoPoint end = firstForward ? edges[0].Curve3D.EndPoint : edges[0].Curve3D.StartPoint;
            for (int i = 1; i < edges.Length; ++i)
            {
                ICurve curve = edges[i].Curve3D;
                double forwardDistance = end | curve.StartPoint, reverseDistance = end | curve.EndPoint;
                directions[i] = forwardDistance <= reverseDistance;
                double gap = Math.Min(forwardDistance, reverseDistance);
                if (gap > localTolerance) ++forwardDiscontinuities;
                forwardGap += gap;
                end = directions[i] ? curve.EndPoint : curve.StartPoint;
            }
            double closing = end | (firstForward ? edges[0].Curve3D.StartPoint : edges[0].Curve3D.EndPoint);
            if (closing > localTolerance) ++forwardDiscontinuities;
            forwardGap += closing;
            forwardAlternative = directions;
            return double.IsFinite(forwardGap);
        }

        internal static GeoPoint IxviToSectionBoundaryContact(IEnumerable<GeoPoint> extrusionIntersections, ISurface extrusion, GeoPoint2D cornerUv, double precision)
        {
            // of the points where the profile line meets the extrusion, the one nearest to the corner in the parameter plane;
            // without any, the corner's own point on the extrusion
            GeoPoint best = extrusion.PointAt(cornerUv);
            double bestDistance = double.MaxValue;
            foreach (GeoPoint candidate in extrusionIntersections ?? Enumerable.Empty<GeoPoint>())
            {
                if (extrusion.GetDistance(candidate) > Math.Max(precision, Precision.eps) * 100.0) continue;
                GeoPoint2D uv = extrusion.PositionOf(candidate);
                if (extrusion.IsUPeriodic || extrusion.IsVPeriodic) SurfaceHelper.AdjustPeriodicStartPoint(extrusion, cornerUv, ref uv);
                double distance = uv | cornerUv;
                if (distance < bestDistance)
                {
                    bestDistance = distance;
                    best = candidate;
                }
            }
            return best;
        }

        internal static bool IxviToShellHasConsistentUMinusVPlus(Shell candidateShell)
        {
            // closed, every inner edge used in opposite directions by its two faces, and the faces point outward
            if (candidateShell == null || candidateShell.OpenEdges.Length != 0) return false;
            if (!candidateShell.Edges.All(edge => edge.IsSeam() || edge.IsOrientedConnection)) return false;
            return candidateShell.Volume(Precision.eps * 1000.0) > 0.0;
        }

        internal static void IxviToTraceCoonsBoundaryCurveProbe(string p0, CoonsBoundarySurface primaryCoons, Edge edge, double geometricTolerance, Action<string> trace)
        {
            // the largest distance of the edge's curve from the Coons surface, at a few samples
            if (trace == null || edge?.Curve3D == null || primaryCoons == null) return;
            double maximum = 0.0;
            for (int i = 0; i <= 8; i++) maximum = Math.Max(maximum, primaryCoons.GetDistance(edge.Curve3D.PointAt(i / 8.0)));
            trace("coons boundary probe " + p0 + " maxDistance=" + maximum.ToString("G17") + " tolerance=" + geometricTolerance.ToString("G17") + " within=" + (maximum <= geometricTolerance).ToString());
        }

        internal void IxviToTraceFaceSetAudit(string p0, Wintellect.PowerCollections.Set<Face> candidateFaces, Shell shell1, Shell shell2)
        {
            if (!IxviToTraceBRepOperationEnabled || candidateFaces == null) return;
            int index = 0;
            foreach (Face face in candidateFaces)
            {
                int open = face.AllEdges.Count(edge => edge.SecondaryFace == null);
                IxviToTraceBRepOperation(p0 + " face[" + (index++).ToString() + "] " + IxviToFaceBrief(face) + IxviToFaceAuditSuffix(face, shell1, shell2) + " open=" + open.ToString());
            }
        }

        private static void IxviToTraceLocalFilletRebuildShell(string p0, Shell candidateShell, ref IxviToPlanePlaneLocalFilletCandidate candidate)
        {
            if (candidate.trace == null || candidateShell == null) return;
            candidate.trace(p0 + " faces=" + candidateShell.Faces.Length.ToString() + " open=" + candidateShell.OpenEdges.Length.ToString());
        }

        private static bool IxviToTransitionSectionAndResidual(double parameter, out GeoPoint[] section, out double residual, ref VertexChamferSupport_d a)
        {
            // the four cross poles of the transition at the parameter of the upper boundary: [3] on the upper boundary, [2] a third of
            // the transition length back along the cylinder (the outward direction flattened onto the cylinder, turned into the
            // endpoint tangents at the two ends), [0] the transition length back along outward and [1] a third of it forward again;
            // the residual is the distance of the upper boundary from the cylinder at the pcurve's point
            section = null;
            residual = double.MaxValue;
            if (a.sourceUpper == null || a.upperPCurve == null || a.existingCylinderFace?.Surface == null || a.endpointTangents == null || a.endpointTangents.Length != 2) return false;
            ISurface cylinder = a.existingCylinderFace.Surface;
            ICurve2D upperPCurve = a.upperPCurve;
            GeoVector outward = a.outward;
            GeoVector Flattened(double t)
            {
                GeoVector normal = cylinder.GetNormal(upperPCurve.PointAt(t));
                if (normal.IsNullVector()) return GeoVector.NullVector;
                normal.Norm();
                GeoVector along = outward - (outward * normal) * normal;
                if (along.IsNullVector()) return GeoVector.NullVector;
                along.Norm();
                return along;
            }
            GeoVector atStart = Flattened(0.0), atEnd = Flattened(1.0), here = Flattened(parameter);
            if (atStart.IsNullVector() || atEnd.IsNullVector() || here.IsNullVector()) return false;
            GeoVector direction = here + (1.0 - parameter) * (a.endpointTangents[0] - atStart) + parameter * (a.endpointTangents[1] - atEnd);
            GeoVector hereNormal = cylinder.GetNormal(a.upperPCurve.PointAt(parameter));
            hereNormal.Norm();
            direction = direction - (direction * hereNormal) * hereNormal;
            if (direction.IsNullVector()) return false;
            direction.Norm();
            GeoPoint upper = a.sourceUpper.PointAt(parameter);
            section = new GeoPoint[4];
            section[3] = upper;
            section[2] = upper - (a.transitionLength / 3.0) * direction;
            section[0] = upper - a.transitionLength * a.outward;
            section[1] = section[0] + (a.transitionLength / 3.0) * a.outward;
            residual = cylinder.PointAt(a.upperPCurve.PointAt(parameter)) | upper;
            return double.IsFinite(residual);
        }

        public static string IxviToTruncatedRailLineageOrigin;

        internal void IxviToTryAddSortedSplitVertex(SortedList<double, RalveLin.Vertex> splitPoints, double parameter, Vertex endpoint, double minimumSplitParameter)
        {
            // a vertex nearer than the minimal distance to one already there (or to an end) is not added
            if (splitPoints == null || endpoint == null || !double.IsFinite(parameter)) return;
            if (parameter <= minimumSplitParameter || parameter >= 1.0 - minimumSplitParameter) return;
            if (splitPoints.Any(item => Math.Abs(item.Key - parameter) <= minimumSplitParameter || ReferenceEquals(item.Value, endpoint))) return;
            splitPoints.Add(parameter, endpoint);
        }

        internal static bool IxviToTryAppendLocalDualSurfaceIntersectionSegment(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, IList<RalveLin.GeoPoint> points, IList<RalveLin.GeoPoint2D> uvPoints1, IList<RalveLin.GeoPoint2D> uvPoints2, ICurve2D sameParameterOnFirst, ICurve2D sameParameterOnSecond, ICurve globalCurve, IEnumerable<double> sharedParameters, double tolerance, int index, int segmentEnd, IEnumerable<ICurve> segments, IEnumerable<ICurve2D> segmentPCurves1, IEnumerable<ICurve2D> segmentPCurves2, ref double maximumResidual1, ref double maximumResidual2)
        {
            // the piece from sample index to segmentEnd: a cubic 3D spline through the points and 2D splines through the
            // parameter points on both surfaces, all at the shared parameters (so they run together); its largest distances
            // from the two surfaces (midway between the samples too) must stay within the tolerance
            if (!(segments is List<ICurve> curves3d) || !(segmentPCurves1 is List<ICurve2D> curves1) || !(segmentPCurves2 is List<ICurve2D> curves2)) return false;
            double[] shared = sharedParameters?.ToArray();
            if (shared == null || index < 0 || segmentEnd >= points.Count || segmentEnd <= index) return false;
            int count = segmentEnd - index + 1;
            double start = shared[index], span = shared[segmentEnd] - start;
            if (!(span > 0.0)) return false;
            double[] parameters = new double[count];
            GeoPoint[] piece = new GeoPoint[count];
            GeoPoint2D[] piece1 = new GeoPoint2D[count], piece2 = new GeoPoint2D[count];
            for (int i = 0; i < count; i++)
            {
                parameters[i] = (shared[index + i] - start) / span;
                piece[i] = points[index + i];
                piece1[i] = uvPoints1[index + i];
                piece2[i] = uvPoints2[index + i];
            }
            ICurve curve;
            if (count == 2) curve = Line.TwoPoints(piece[0], piece[1]);
            else
            {
                BSpline spline = BSpline.Construct();
                if (!spline.ThroughPoints(piece, 3, false, parameters)) return false;
                curve = spline;
            }
            ICurve2D pcurve1 = count == 2 ? (ICurve2D)new Line2D(piece1[0], piece1[1]) : new BSpline2D(piece1, parameters, 3);
            ICurve2D pcurve2 = count == 2 ? (ICurve2D)new Line2D(piece2[0], piece2[1]) : new BSpline2D(piece2, parameters, 3);
            double residual1 = 0.0, residual2 = 0.0;
            for (int i = 0; i <= 2 * (count - 1); i++)
            {
                GeoPoint p = curve.PointAt(i / (2.0 * (count - 1)));
                residual1 = Math.Max(residual1, surface1.GetDistance(p));
                residual2 = Math.Max(residual2, surface2.GetDistance(p));
            }
            if (!double.IsFinite(residual1) || !double.IsFinite(residual2) || residual1 > tolerance || residual2 > tolerance) return false;
            maximumResidual1 = Math.Max(maximumResidual1, residual1);
            maximumResidual2 = Math.Max(maximumResidual2, residual2);
            curves3d.Add(curve);
            curves1.Add(pcurve1);
            curves2.Add(pcurve2);
            return true;
        }

        internal static bool IxviToTryAssignMatchingFaceEdge(IEnumerable<Face> candidates, ICurve boundary, ISurface surface, ICurve2D boundaryOnSurface, string label, out Edge edge, out Face face)
        {
            // the edge of the candidate faces which lies on the boundary gets the exact boundary as its curve
            return IxviToTryAssignFaceEdge(candidates, boundary, 1.0, label, out edge, out face);
        }

        internal static bool IxviToTryBuildDuplicateCoplanarShell(IEnumerable<Face> faces, IEnumerable<Tuple<int, int, double>> duplicatePairs, bool p2, out Shell cleaned)
        {
            // one face of each duplicate pair is left out (the second one with p2, else the first one); the rest must close
            cleaned = null;
            Face[] all = faces.ToArray();
            HashSet<int> dropped = new HashSet<int>(duplicatePairs.Select(pair => p2 ? pair.Item2 : pair.Item1));
            Face[] remaining = all.Where((face, index) => !dropped.Contains(index)).ToArray();
            if (remaining.Length < 4) return false;
            try
            {
                Shell shell = Shell.MakeShell(remaining, false);
                if (shell == null) return false;
                shell.RecalcVertices();
                if (shell.OpenEdges.Length != 0) shell.TryConnectOpenEdges();
                if (shell.OpenEdges.Length != 0) return false;
                cleaned = shell;
                return true;
            }
            catch { return false; }
        }

        internal bool IxviToTryBuildSweptCylinderTracks(Face face1, Face face2, bool face1Cylinder, Face cylinderFace, Face sweptFace, ICylinder cylinder, GeneralSweptCurve sweptCurve, IEnumerable<RalveLin.GeoPoint> points, object p8, out ICurve[] curves3d, out ICurve2D[] curvesOnFace1, out ICurve2D[] curvesOnFace2, out double[,] params3d, out double[,] params2dFace1, out double[,] params2dFace2, out GeoPoint2D[] paramsuvsurf1, out GeoPoint2D[] paramsuvsurf2, double precision)
        {
            // the intersection of the swept face with the cylinder: in rows of constant v of the swept surface the u roots
            // (points on the cylinder) are found, roots of neighbouring rows are linked into tracks, the tracks are extended to
            // the u bounds and clipped to both faces; each clipped segment gives a 3D curve and the 2D curves on both faces,
            // each point (given ones and the segment ends, which are added) its parameters on the segments (double.MinValue
            // where it is not on one) and its (u,v) on both faces
            List<GeoPoint> pointList = points as List<GeoPoint> ?? new List<GeoPoint>(points ?? Enumerable.Empty<GeoPoint>());
            IList<Vertex> originalVertices = p8 as IList<Vertex>;
            int originalPointCount = pointList.Count;
            curves3d = new ICurve[0];
            curvesOnFace1 = curvesOnFace2 = new ICurve2D[0];
            params3d = params2dFace1 = params2dFace2 = new double[0, 0];
            paramsuvsurf1 = paramsuvsurf2 = new GeoPoint2D[0];
            if (cylinder == null || sweptCurve == null || sweptFace == null || cylinderFace == null) return false;
            BoundingRect domain = sweptFace.Domain;
            double uMin = domain.Left, uMax = domain.Right, vMin = domain.Bottom, vMax = domain.Top;
            const int rowCount = 65;
            double vStep = (vMax - vMin) / (rowCount - 1), maximumJump = Math.Abs(uMax - uMin) * 0.25;
            List<IxviToSweptCylinderTrack> tracks = new List<IxviToSweptCylinderTrack>();
            List<IxviToSweptCylinderTrack> open = new List<IxviToSweptCylinderTrack>();
            for (int row = 0; row < rowCount; ++row)
            {
                double v = vMin + row * vStep;
                List<IxviToSweptCylinderTrack> continued = new List<IxviToSweptCylinderTrack>();
                foreach (double u in IxviToFindSweptCylinderRootsAtV(sweptCurve, cylinder, v, uMin, uMax, precision))
                {
                    IxviToSweptCylinderSample sample = new IxviToSweptCylinderSample(u, v, sweptCurve.PointAt(new GeoPoint2D(u, v)));
                    IxviToSweptCylinderTrack track = open.Where(candidate => !continued.Contains(candidate) && Math.Abs(candidate.Samples[candidate.Samples.Count - 1].U - u) <= maximumJump)
                        .OrderBy(candidate => Math.Abs(candidate.Samples[candidate.Samples.Count - 1].U - u)).FirstOrDefault();
                    if (track == null)
                    {
                        track = new IxviToSweptCylinderTrack { FirstVIndex = row, Samples = new List<IxviToSweptCylinderSample>() };
                        tracks.Add(track);
                    }
                    track.Samples.Add(sample);
                    track.LastVIndex = row;
                    continued.Add(track);
                }
                open = continued;
            }
            List<IxviToSweptCylinderSegment> segments = new List<IxviToSweptCylinderSegment>();
            foreach (IxviToSweptCylinderTrack track in tracks)
            {
                IxviToExtendSweptCylinderTrackToFaceBoundary(sweptCurve, cylinder, track, uMin, uMax, vMin, vMax, rowCount, precision);
                IxviToAppendClippedSweptCylinderTrackSegments(sweptCurve, sweptFace, cylinder, cylinderFace, track, pointList, originalVertices, segments, precision, originalPointCount);
            }
            if (segments.Count == 0) return false;
            bool sweptIsFirst = !face1Cylinder;
            curves3d = segments.Select(segment => segment.Curve3D).ToArray();
            curvesOnFace1 = segments.Select(segment => sweptIsFirst ? segment.SecondaryCurve : segment.TertiaryCurve).ToArray();
            curvesOnFace2 = segments.Select(segment => sweptIsFirst ? segment.TertiaryCurve : segment.SecondaryCurve).ToArray();
            params3d = new double[segments.Count, pointList.Count];
            params2dFace1 = new double[segments.Count, pointList.Count];
            params2dFace2 = new double[segments.Count, pointList.Count];
            for (int i = 0; i < segments.Count; ++i)
            {
                for (int k = 0; k < pointList.Count; ++k)
                {
                    if (segments[i].Parameters.TryGetValue(k, out IxviToSweptCylinderCurvePoint parameters))
                    {
                        params3d[i, k] = parameters.Param3D;
                        params2dFace1[i, k] = sweptIsFirst ? parameters.SecondaryParameter : parameters.TertiaryParameter;
                        params2dFace2[i, k] = sweptIsFirst ? parameters.TertiaryParameter : parameters.SecondaryParameter;
                    }
                    else params3d[i, k] = params2dFace1[i, k] = params2dFace2[i, k] = double.MinValue;
                }
            }
            paramsuvsurf1 = new GeoPoint2D[pointList.Count];
            paramsuvsurf2 = new GeoPoint2D[pointList.Count];
            for (int k = 0; k < pointList.Count; ++k)
            {
                paramsuvsurf1[k] = face1.Surface is GeneralSweptCurve ? IxviToRefineSurfacePositionNear(face1, pointList[k], face1.Surface.PositionOf(pointList[k])) : face1.Surface.PositionOf(pointList[k]);
                SurfaceHelper.AdjustPeriodic(face1.Surface, face1.Domain, ref paramsuvsurf1[k]);
                paramsuvsurf2[k] = face2.Surface is GeneralSweptCurve ? IxviToRefineSurfacePositionNear(face2, pointList[k], face2.Surface.PositionOf(pointList[k])) : face2.Surface.PositionOf(pointList[k]);
                SurfaceHelper.AdjustPeriodic(face2.Surface, face2.Domain, ref paramsuvsurf2[k]);
            }
            return true;
        }

        internal static bool IxviToTryFindCurve2DMember(IEnumerable<ICurve2D[]> loops, Edge commonStoredBoundary, out int commonLoop, out int commonIndex, out double commonError)
        {
            // the segment of the loops whose ends are nearest to the ends of one of the edge's 2D curves (in either direction)
            commonLoop = -1;
            commonIndex = -1;
            commonError = double.PositiveInfinity;
            if (loops == null || commonStoredBoundary == null) return false;
            ICurve2D[] stored = new ICurve2D[] { commonStoredBoundary.Curve2D(commonStoredBoundary.PrimaryFace), commonStoredBoundary.Curve2D(commonStoredBoundary.SecondaryFace) };
            BoundingRect extent = BoundingRect.EmptyBoundingRect;
            int loopIndex = 0;
            foreach (ICurve2D[] loop in loops)
            {
                for (int i = 0; i < loop.Length; i++)
                {
                    if (loop[i] == null) continue;
                    extent.MinMax(loop[i].GetExtent());
                    foreach (ICurve2D curve in stored)
                    {
                        if (curve == null) continue;
                        double error = Math.Min(Math.Max(loop[i].StartPoint | curve.StartPoint, loop[i].EndPoint | curve.EndPoint), Math.Max(loop[i].StartPoint | curve.EndPoint, loop[i].EndPoint | curve.StartPoint));
                        if (error < commonError)
                        {
                            commonError = error;
                            commonLoop = loopIndex;
                            commonIndex = i;
                        }
                    }
                }
                ++loopIndex;
            }
            return commonLoop >= 0 && commonError <= Math.Max(Precision.eps * 100.0, extent.Size * 1e-6);
        }

        internal static bool IxviToTryGetRailOrigin(ICurve curve3D, out string origin)
        {
            // only a curve that carries a rail origin has one
            origin = IxviToGetRailOrigin(curve3D);
            return origin != "unmarked";
        }

        private static bool IxviToTryGetSweptCylinderTrackPointParameters(GeneralSweptCurve swept, Face sweptFace, ICylinder cylinder, Face cylinderFace, IEnumerable<IxviToSweptCylinderSample> segmentSamples, ICurve sharedCurve, ICurve2D secondaryCurve, ICurve2D tertiaryCurve, GeoPoint p8, Vertex p9, double precision, out IxviToSweptCylinderCurvePoint contact)
        {
            // all three curves of a segment are made from the same samples, so one parameter (that of the point, or of its
            // vertex, on the 3D curve) serves all of them
            contact = null;
            if (sharedCurve == null) return false;
            double parameter = sharedCurve.PositionOf(p9 != null ? p9.Position : p8);
            if (!double.IsFinite(parameter)) return false;
            contact = new IxviToSweptCylinderCurvePoint(parameter, parameter, parameter);
            return true;
        }

        private static bool IxviToTryMakeFaceParameterCurve(Face ruledFace, ICurve repairedCurve3D, out ICurve2D repairedOnRuled, ref GeometricTolerance tolerance)
        {
            // the 3D curve projected into the face's domain; it must reproduce the curve within the tolerance
            repairedOnRuled = null;
            try
            {
                ICurve2D projected = ruledFace.Surface.GetProjectedCurve(repairedCurve3D, 0.0);
                if (projected == null) return false;
                SurfaceHelper.AdjustPeriodic(ruledFace.Surface, ruledFace.Domain, projected);
                if ((ruledFace.Surface.PointAt(projected.StartPoint) | repairedCurve3D.StartPoint) > (ruledFace.Surface.PointAt(projected.StartPoint) | repairedCurve3D.EndPoint)) projected.Reverse();
                for (int i = 0; i <= 16; i++)
                {
                    double error = repairedCurve3D.DistanceTo(ruledFace.Surface.PointAt(projected.PointAt(i / 16.0)));
                    if (!double.IsFinite(error) || error > tolerance.geometricTolerance) return false;
                }
                repairedOnRuled = projected;
                return true;
            }
            catch { return false; }
        }

        internal static bool IxviToTryMeasureBoundaryCurveAgainstCurve(ICurve rebound, ICurve curve3D, out ICurve firstNormalized, out double railTrim)
        {
            // the curve trimmed to the ends of the other curve and running in its direction; railTrim is how far its ends are off
            firstNormalized = null;
            railTrim = double.PositiveInfinity;
            if (rebound == null || curve3D == null) return false;
            try
            {
                double u0 = rebound.PositionOf(curve3D.StartPoint), u1 = rebound.PositionOf(curve3D.EndPoint);
                if (!double.IsFinite(u0) || !double.IsFinite(u1) || Math.Abs(u1 - u0) < 1e-12) return false;
                ICurve trimmed = rebound.Clone();
                trimmed.Trim(Math.Min(u0, u1), Math.Max(u0, u1));
                if (u0 > u1) trimmed.Reverse();
                railTrim = Math.Max(trimmed.StartPoint | curve3D.StartPoint, trimmed.EndPoint | curve3D.EndPoint);
                if (!double.IsFinite(railTrim)) return false;
                firstNormalized = trimmed;
                return true;
            }
            catch { return false; }
        }

        internal static bool IxviToTryMeasureBoundaryCurveSample(Edge edge, Face support, ICurve curve3D, out double afterResidual)
        {
            // the largest distance of the curve from the face's surface, at 33 samples
            afterResidual = double.PositiveInfinity;
            if (support?.Surface == null || curve3D == null) return false;
            try
            {
                double residual = 0.0;
                for (int i = 0; i <= 32; i++) residual = Math.Max(residual, support.Surface.GetDistance(curve3D.PointAt(i / 32.0)));
                if (!double.IsFinite(residual)) return false;
                afterResidual = residual;
                return true;
            }
            catch { return false; }
        }

        private static bool IxviToTryMeasureBoundaryParameterDrift(Face transition, ICurve2D oldChord, ICurve2D newChord, ICurve2D repaired, out double preTransferParameterDrift, ref GeometricTolerance tolerance)
        {
            // the points of both chords on the surface and the points of the merged line at the same position lie together
            preTransferParameterDrift = double.PositiveInfinity;
            if (transition?.Surface == null || oldChord == null || newChord == null || repaired == null) return false;
            try
            {
                double drift = 0.0;
                foreach (ICurve2D chord in new[] { oldChord, newChord })
                {
                    for (int i = 0; i <= 8; i++)
                    {
                        GeoPoint2D uv = chord.PointAt(i / 8.0);
                        drift = Math.Max(drift, transition.Surface.PointAt(uv) | transition.Surface.PointAt(repaired.PointAt(repaired.PositionOf(uv))));
                    }
                }
                if (!double.IsFinite(drift)) return false;
                preTransferParameterDrift = drift;
                return drift <= tolerance.geometricTolerance;
            }
            catch { return false; }
        }

        private static bool IxviToTryMeasureCandidateContainment(ICurve repairedCurve3D, Face ruledFace, out double preCilipParameterDrift, ref GeometricTolerance tolerance)
        {
            // the curve lies on the face's surface and inside its area (borders included); the drift is its largest distance from the surface
            preCilipParameterDrift = double.PositiveInfinity;
            if (ruledFace?.Surface == null || repairedCurve3D == null) return false;
            try
            {
                double drift = 0.0;
                for (int i = 0; i <= 16; i++)
                {
                    GeoPoint p = repairedCurve3D.PointAt(i / 16.0);
                    drift = Math.Max(drift, ruledFace.Surface.GetDistance(p));
                    if (i > 0 && i < 16 && !ruledFace.Area.Contains(PositionOnFace(ruledFace, p), true)) return false;
                }
                if (!double.IsFinite(drift)) return false;
                preCilipParameterDrift = drift;
                return drift <= tolerance.geometricTolerance;
            }
            catch { return false; }
        }

        internal static bool IxviToTryOldAssignMatchingFaceEdge(IEnumerable<Face> planeRetained, ICurve fillet1ProjectedBoundary, ISurface surface, string p3, int p4, out Edge planeRailFilletEdge, out Face planeRailFilletFace)
        {
            // an edge of the retained (trimmed) old faces: matched with the tolerance widened by the factor
            return IxviToTryAssignFaceEdge(planeRetained, fillet1ProjectedBoundary, p4, p3, out planeRailFilletEdge, out planeRailFilletFace);
        }

        internal static bool IxviToTryRequireComplementaryPair(Face planeRailSupportFace, Edge planeRailSupportEdge, Face probeFace, Edge probeEdge, ICurve upperBoundary, string p5, out bool filletEndReverse)
        {
            // both edges lie on the boundary; the faces run along it in opposite directions unless one of them must be reversed
            filletEndReverse = false;
            if (planeRailSupportFace == null || planeRailSupportEdge == null || probeFace == null || probeEdge == null || upperBoundary == null) return false;
            double tolerance = IxviToAssignTolerance(upperBoundary) * 4.0;
            if (IxviToEdgeBoundaryError(planeRailSupportEdge, upperBoundary) > tolerance || IxviToEdgeBoundaryError(probeEdge, upperBoundary) > tolerance)
            {
                IxviToTraceFillet("complementary pair " + p5 + ": edges off the boundary");
                return false;
            }
            filletEndReverse = (IxviToLoopStart(planeRailSupportEdge, planeRailSupportFace) | IxviToLoopStart(probeEdge, probeFace)) < (IxviToLoopStart(planeRailSupportEdge, planeRailSupportFace) | IxviToLoopEnd(probeEdge, probeFace));
            return true;
        }

        internal static bool IxviToVerifyAssignedFaceEdgePair(Face planeRailSupportFace, Edge planeRailSupportEdge, Face planeRailFilletFace, Edge planeRailFilletEdge, ICurve upperBoundary, string p5)
        {
            // the edges are still edges of their faces, lie on the boundary and run in opposite directions
            bool valid = planeRailSupportFace != null && planeRailFilletFace != null && planeRailSupportFace.AllEdges.Contains(planeRailSupportEdge) && planeRailFilletFace.AllEdges.Contains(planeRailFilletEdge)
                && IxviToTryRequireComplementaryPair(planeRailSupportFace, planeRailSupportEdge, planeRailFilletFace, planeRailFilletEdge, upperBoundary, p5, out bool reverse) && !reverse;
            if (!valid) IxviToTraceFillet("assigned face edge pair " + p5 + " no longer valid");
            return valid;
        }

        private static double IxviToAssignTolerance(ICurve boundary)
        {
            return Math.Max(Precision.eps * 100.0, (boundary.StartPoint | boundary.EndPoint) * 1e-7 + boundary.Length * 1e-7);
        }

        /// <summary>
        /// The largest distance of the edge's ends and of samples of its curve from the boundary; infinite when the edge
        /// doesn't run from one end of the boundary to the other.
        /// </summary>
        private static double IxviToEdgeBoundaryError(Edge edge, ICurve boundary)
        {
            if (edge?.Curve3D == null || boundary == null) return double.PositiveInfinity;
            ICurve curve = edge.Curve3D;
            double error = Math.Min(Math.Max(curve.StartPoint | boundary.StartPoint, curve.EndPoint | boundary.EndPoint), Math.Max(curve.StartPoint | boundary.EndPoint, curve.EndPoint | boundary.StartPoint));
            for (int i = 1; i < 8; i++) error = Math.Max(error, boundary.DistanceTo(curve.PointAt(i / 8.0)));
            return double.IsFinite(error) ? error : double.PositiveInfinity;
        }

        private static GeoPoint IxviToLoopStart(Edge edge, Face face)
        {
            return edge.Forward(face) ? edge.Curve3D.StartPoint : edge.Curve3D.EndPoint;
        }

        private static GeoPoint IxviToLoopEnd(Edge edge, Face face)
        {
            return edge.Forward(face) ? edge.Curve3D.EndPoint : edge.Curve3D.StartPoint;
        }

        private static bool IxviToTryAssignFaceEdge(IEnumerable<Face> candidates, ICurve boundary, double toleranceFactor, string label, out Edge edge, out Face face)
        {
            edge = null;
            face = null;
            if (candidates == null || boundary == null) return false;
            double best = IxviToAssignTolerance(boundary) * Math.Max(1.0, toleranceFactor);
            foreach (Face candidate in candidates)
            {
                if (candidate == null) continue;
                foreach (Edge candidateEdge in candidate.AllEdges)
                {
                    double error = IxviToEdgeBoundaryError(candidateEdge, boundary);
                    if (error <= best)
                    {
                        best = error;
                        edge = candidateEdge;
                        face = candidate;
                    }
                }
            }
            if (edge == null)
            {
                IxviToTraceFillet("no face edge on the boundary " + label);
                return false;
            }
            // the exact boundary replaces the edge's curve, running in the same direction
            ICurve exact = boundary.Clone();
            if ((exact.StartPoint | edge.Curve3D.StartPoint) > (exact.StartPoint | edge.Curve3D.EndPoint)) exact.Reverse();
            edge.Curve3D = exact;
            return true;
        }

        public Dictionary<Edge, Dictionary<Face, (ICurve2D curve2D, bool forward)>> knownSupportPCurves;

        internal static void LogRound(string message)
        {
            IxviToTraceFillet(message);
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
            // the number of section arcs along the curve: the two end sections of a straight curve, one more
            // section for every π/32 the tangent turns on a curved one (at most 65); both directions stay unit vectors
            bossDirection.Norm();
            floorNormal.Norm();
            if (curve is Line) return 2;
            double turning = 0.0;
            GeoVector previous = curve.DirectionAt(0.0);
            for (int i = 1; i <= 64; i++)
            {
                GeoVector next = curve.DirectionAt(i / 64.0);
                if (!previous.IsNullVector() && !next.IsNullVector())
                    turning += Math.Acos(Math.Max(-1.0, Math.Min(1.0, previous.Normalized * next.Normalized)));
                previous = next;
            }
            return Math.Max(2, Math.Min(65, (int)Math.Ceiling(turning / (Math.PI / 32.0)) + 1));
        }

        internal static double PCurveEndpointError(Face filletFace, ICurve2D filletPCurve, Edge provisionalEdge)
        {
            // the distance of the pcurve's ends on the face's surface from the edge's vertices, in the better of both directions
            if (filletFace?.Surface == null || filletPCurve == null || provisionalEdge?.Vertex1 == null || provisionalEdge.Vertex2 == null) return double.PositiveInfinity;
            GeoPoint start = filletFace.Surface.PointAt(filletPCurve.StartPoint), end = filletFace.Surface.PointAt(filletPCurve.EndPoint);
            GeoPoint v1 = provisionalEdge.Vertex1.Position, v2 = provisionalEdge.Vertex2.Position;
            return Math.Min(Math.Max(start | v1, end | v2), Math.Max(start | v2, end | v1));
        }

        internal static bool PCurveMatchesVertices(Face filletFace, ICurve2D filletPCurve, Edge provisionalEdge, double pairTolerance)
        {
            return PCurveEndpointError(filletFace, filletPCurve, provisionalEdge) <= pairTolerance * 20.0;
        }

        internal static double PCurveResidual(Face filletFace, ICurve2D preservedFilletPCurve, ICurve exactBoundary)
        {
            // the largest distance between the pcurve on the face's surface and the 3D curve, sampled in the direction in which both start together
            if (filletFace?.Surface == null || preservedFilletPCurve == null || exactBoundary == null) return double.PositiveInfinity;
            try
            {
                bool forward = (filletFace.Surface.PointAt(preservedFilletPCurve.StartPoint) | exactBoundary.StartPoint) <= (filletFace.Surface.PointAt(preservedFilletPCurve.StartPoint) | exactBoundary.EndPoint);
                double error = 0.0;
                for (int i = 0; i <= 16; ++i)
                {
                    double u = i / 16.0;
                    error = Math.Max(error, filletFace.Surface.PointAt(preservedFilletPCurve.PointAt(u)) | exactBoundary.PointAt(forward ? u : 1.0 - u));
                }
                return error;
            }
            catch { return double.PositiveInfinity; }
        }

        public static Shell rebuilt;

        internal static bool RefineStationIntersection(ISurface offsetSurface1, ISurface offsetSurface2, ISurface stationPlane, ref GeoPoint center, ref GeoPoint2D uvFirst, ref GeoPoint2D uvSecond, ref GeoPoint2D uvPlane)
        {
            // the common point of the three surfaces, found from the given point by intersecting their tangent planes again and again
            ISurface[] surfaces = new ISurface[] { offsetSurface1, offsetSurface2, stationPlane };
            GeoPoint2D[] uv = new GeoPoint2D[] { uvFirst, uvSecond, uvPlane };
            GeoPoint point = center;
            double tolerance = Precision.eps * 10.0;
            try
            {
                for (int iteration = 0; iteration < 32; iteration++)
                {
                    GeoVector[] normals = new GeoVector[3];
                    double[] distances = new double[3];
                    double error = 0.0;
                    for (int i = 0; i < 3; i++)
                    {
                        GeoPoint2D near = uv[i];
                        uv[i] = surfaces[i].PositionOf(point);
                        if (surfaces[i].IsUPeriodic || surfaces[i].IsVPeriodic) SurfaceHelper.AdjustPeriodicStartPoint(surfaces[i], near, ref uv[i]);
                        GeoPoint onSurface = surfaces[i].PointAt(uv[i]);
                        error = Math.Max(error, onSurface | point);
                        normals[i] = surfaces[i].GetNormal(uv[i]);
                        if (normals[i].IsNullVector()) return false;
                        normals[i].Norm();
                        distances[i] = normals[i] * (onSurface - GeoPoint.Origin);
                    }
                    if (error <= tolerance)
                    {
                        center = point;
                        uvFirst = uv[0];
                        uvSecond = uv[1];
                        uvPlane = uv[2];
                        return true;
                    }
                    double determinant = normals[0] * (normals[1] ^ normals[2]);
                    if (Math.Abs(determinant) < 1e-12) return false;
                    GeoVector next = (distances[0] * (normals[1] ^ normals[2]) + distances[1] * (normals[2] ^ normals[0]) + distances[2] * (normals[0] ^ normals[1])) / determinant;
                    point = GeoPoint.Origin + next;
                    if (!double.IsFinite(point.x) || !double.IsFinite(point.y) || !double.IsFinite(point.z)) return false;
                }
            }
            catch { return false; }
            return false;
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

        internal bool ReplaceEndCap(Face endFace, GeoPoint point, GeoPoint arcStart, GeoPoint arcEnd, ICurve sectionArc, out Face startCap, out string reason)
        {
            // the end face without the corner between the edge's end, the section arc's ends and the arc: one face which has
            // the section arc as a boundary
            startCap = null;
            reason = null;
            if (endFace?.Surface == null || sectionArc == null)
            {
                reason = "missing end face or section";
                return false;
            }
            try
            {
                SimpleShape corner = MakeProjectedCutShape(endFace, Line.TwoPoints(point, arcStart), sectionArc.Clone(), Line.TwoPoints(arcEnd, point));
                if (corner == null)
                {
                    reason = "corner cut failed";
                    return false;
                }
                double precision = Math.Max(Precision.eps * 1000.0, (arcStart | arcEnd) * 1e-6);
                CompoundShape remaining = CompoundShape.Difference(new CompoundShape(endFace.Area.Clone()), new CompoundShape(corner), precision);
                if (remaining == null || remaining.SimpleShapes.Length != 1)
                {
                    reason = "end face does not remain one piece";
                    return false;
                }
                startCap = Face.MakeFace(endFace.Surface.Clone(), remaining.SimpleShapes[0]);
                if (startCap == null)
                {
                    reason = "end face construction failed";
                    return false;
                }
                startCap.CopyAttributes(endFace);
                if (!startCap.AllEdges.Any(edge => IxviToEdgeBoundaryError(edge, sectionArc) <= IxviToAssignTolerance(sectionArc) * 10.0))
                {
                    reason = "end face has no boundary on the section";
                    startCap = null;
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                reason = e.GetType().Name + ": " + e.Message;
                return false;
            }
        }

        internal Shell[] Result()
        {
            if (multipleFaces != null) return SewResultFaces(multipleFaces);
            prepare();
            if (operation == Operation.testonly) return null;
            return BooleanResult();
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
            // the candidate with the fewest open edges (a consistent one first); only a closed and consistent one is a result;
            // the score counts its open edges, and one more when it is inconsistent
            resultScore = double.PositiveInfinity;
            Shell best = null;
            foreach (Shell candidate in p0 ?? Enumerable.Empty<Shell>())
            {
                if (candidate == null) continue;
                double score = candidate.OpenEdges.Length + (candidate.CheckConsistency() ? 0.0 : 1.0);
                if (score < resultScore)
                {
                    resultScore = score;
                    best = candidate;
                }
            }
            IxviToTraceFillet(p1 + " result score=" + resultScore.ToString());
            return resultScore == 0.0 ? best : null;
        }

        internal static Shell SewExactKnownClosedFaces(IEnumerable<Face> faces)
        {
            // the faces share their exact edges already: the shell is made of them, edges that lie on each other are joined,
            // only a closed and consistent shell is returned
            Face[] all = faces?.Where(face => face != null).Distinct().ToArray();
            if (all == null || all.Length == 0) return null;
            Shell shell = Shell.MakeShell(all, false);
            if (shell == null) return null;
            shell.RecalcVertices();
            if (shell.OpenEdges.Length > 0) TryConnectOpenEdgePairsWithTolerance(shell, Math.Max(Precision.eps * 100.0, shell.GetExtent(0.0).Size * 1e-9), true, null, false, true, false);
            return ValidateResult(shell);
        }

        internal bool ShareRoundBoundary(Face startCap, ICurve sectionArc, Edge p2)
        {
            // the neighbour's edge on the boundary curve is replaced by the round face's edge, which both faces then share
            return IxviToShareBoundaryEdge(startCap, p2, sectionArc, out string failure);
        }

        internal static bool ShareTransitionBoundary(Face stripe, Face transitionFace, ICurve previousOblique, out string failure)
        {
            Edge transitionEdge = null;
            double tolerance = previousOblique == null ? 0.0 : IxviToAssignTolerance(previousOblique) * 10.0;
            if (transitionFace != null && previousOblique != null) transitionEdge = transitionFace.AllEdges.Where(edge => IxviToEdgeBoundaryError(edge, previousOblique) <= tolerance).OrderBy(edge => IxviToEdgeBoundaryError(edge, previousOblique)).FirstOrDefault();
            if (transitionEdge == null)
            {
                failure = "transition face has no edge on the boundary";
                return false;
            }
            return IxviToShareBoundaryEdge(stripe, transitionEdge, previousOblique, out failure);
        }

        /// <summary>
        /// The edge of the face which lies on the curve is replaced by the given edge of the other face, so that both faces
        /// share it. The faces must run along the curve in opposite directions ("same wire orientation" otherwise).
        /// </summary>
        private static bool IxviToShareBoundaryEdge(Face face, Edge sharedEdge, ICurve curve, out string failure)
        {
            failure = null;
            Face other = sharedEdge?.PrimaryFace;
            if (face == null || other == null || curve == null || sharedEdge.Curve3D == null)
            {
                failure = "missing face, edge or boundary";
                return false;
            }
            if (sharedEdge.PrimaryFace == face || sharedEdge.SecondaryFace == face) return true;
            double tolerance = IxviToAssignTolerance(curve) * 10.0;
            Edge faceEdge = face.AllEdges.Where(edge => IxviToEdgeBoundaryError(edge, curve) <= tolerance).OrderBy(edge => IxviToEdgeBoundaryError(edge, curve)).FirstOrDefault();
            if (faceEdge == null)
            {
                failure = "no edge on the boundary";
                return false;
            }
            if (sharedEdge.SecondaryFace != null)
            {
                failure = "edge is already shared";
                return false;
            }
            if ((IxviToLoopStart(faceEdge, face) | IxviToLoopStart(sharedEdge, other)) < (IxviToLoopStart(faceEdge, face) | IxviToLoopEnd(sharedEdge, other)))
            {
                failure = "same wire orientation";
                return false;
            }
            if (!face.ReplaceEdge(faceEdge, sharedEdge, tolerance))
            {
                failure = "edge replacement failed";
                return false;
            }
            return true;
        }

        internal static bool ShouldEmitOnOutput(Edge edge)
        {
            // calculation and construction rails are helpers which do not become edges of the result
            return edge?.Curve3D != null && !IsCalculationOnlyFilletRail(edge);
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
            // the rails are split into chains of rails which are connected at their ends
            List<Edge> rails = activeSupportJunctionRails.Where(rail => rail?.Curve3D != null).Distinct().ToList();
            double tolerance = Precision.eps * 100.0;
            List<List<Edge>> chains = new List<List<Edge>>();
            while (rails.Count > 0)
            {
                List<Edge> chain = new List<Edge> { rails[0] };
                rails.RemoveAt(0);
                bool added = true;
                while (added)
                {
                    added = false;
                    for (int i = 0; i < rails.Count; i++)
                    {
                        ICurve curve = rails[i].Curve3D;
                        if (chain.Any(member => (member.Curve3D.StartPoint | curve.StartPoint) < tolerance || (member.Curve3D.StartPoint | curve.EndPoint) < tolerance
                            || (member.Curve3D.EndPoint | curve.StartPoint) < tolerance || (member.Curve3D.EndPoint | curve.EndPoint) < tolerance))
                        {
                            chain.Add(rails[i]);
                            rails.RemoveAt(i);
                            added = true;
                            break;
                        }
                    }
                }
                chains.Add(chain);
            }
            return chains;
        }

        private static void Trace(string p0, ref LocalRoundContext context)
        {
            // empty messages are never written
            if (!context.traceCorner || string.IsNullOrEmpty(p0)) return;
            System.Diagnostics.Debug.WriteLine("TryRoundOrthogonalThreePlaneCornerLocally: " + p0);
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
            // the strip (u from UMin to UMax, v from 0 to 1) at v = p2; a strip turned over has u mirrored
            GeoPoint2D first = new GeoPoint2D(p0.UMin, p2), second = new GeoPoint2D(p0.UMax, p2);
            return p1 ? new Line2D(second, first) : new Line2D(first, second);
        }

        private static ICurve2D TransitionStripSidePCurve(IxviToExistingCylinderEndTransition p0, bool p1, bool p2)
        {
            // the side of the strip at UMin (first side) or UMax, from v = 0 to v = 1; a strip turned over has u mirrored
            double u = p2 != p1 ? p0.UMin : p0.UMax;
            return new Line2D(new GeoPoint2D(u, 0.0), new GeoPoint2D(u, 1.0));
        }

        internal static ICurve TrimRailBetweenContacts(Edge stripeRail, GeoPoint p1, GeoPoint p2)
        {
            // the part of the rail's curve between the two contact points, running from the first to the second
            ICurve curve = stripeRail?.Curve3D;
            if (curve == null) return null;
            double u1 = curve.PositionOf(p1), u2 = curve.PositionOf(p2);
            if (!double.IsFinite(u1) || !double.IsFinite(u2) || Math.Abs(u2 - u1) < 1e-12) return null;
            ICurve trimmed = curve.Clone();
            trimmed.Trim(Math.Min(u1, u2), Math.Max(u1, u2));
            if (u1 > u2) trimmed.Reverse();
            return trimmed;
        }

        internal static bool TryAddPocketFilletPatchFacesForBoundaryLoopsIxviTo(IEnumerable<Face> seedFaces, IEnumerable<Edge> openEdges, Plane patchPlane, double patchMeshTolerance, out List<Face> directPatchFaces)
        {
            // the open edges are chained into closed loops; each loop which lies in the patch plane is closed by a plane face,
            // which is added to the seed faces
            directPatchFaces = new List<Face>();
            List<ICurve> open = (openEdges ?? Enumerable.Empty<Edge>()).Where(edge => edge?.Curve3D != null).Select(edge => edge.Curve3D.Clone()).ToList();
            PlaneSurface patchSurface = new PlaneSurface(patchPlane);
            while (open.Count > 0)
            {
                List<ICurve> loop = new List<ICurve> { open[0] };
                open.RemoveAt(0);
                while ((loop[loop.Count - 1].EndPoint | loop[0].StartPoint) > patchMeshTolerance)
                {
                    GeoPoint end = loop[loop.Count - 1].EndPoint;
                    ICurve next = open.OrderBy(curve => Math.Min(curve.StartPoint | end, curve.EndPoint | end)).FirstOrDefault();
                    if (next == null || Math.Min(next.StartPoint | end, next.EndPoint | end) > patchMeshTolerance) break;
                    open.Remove(next);
                    if ((next.StartPoint | end) > (next.EndPoint | end)) next.Reverse();
                    loop.Add(next);
                }
                if ((loop[loop.Count - 1].EndPoint | loop[0].StartPoint) > patchMeshTolerance) continue;
                if (loop.Any(curve => Enumerable.Range(0, 5).Any(i => Math.Abs(patchPlane.Distance(curve.PointAt(i / 4.0))) > patchMeshTolerance))) continue;
                Face patch = null;
                try { patch = Face.FromEdges(patchSurface.Clone(), new[] { loop.ToArray() }); } catch { patch = null; }
                if (patch == null) continue;
                directPatchFaces.Add(patch);
            }
            if (seedFaces is List<Face> seeds) seeds.AddRange(directPatchFaces);
            return directPatchFaces.Count > 0;
        }

        internal static bool TryGetFinalPrimaryPCurveInterval(Edge edge, Face primaryFace, ICurve2D p2, bool p3, double bestStart, double bestEnd, ICurve bestExactCurve, out ICurve2D trimmedPrimary, out double primaryPCurveResidual)
        {
            // the part of the 2D curve between the ends of the trimmed exact curve, in the direction of the face's loop;
            // the residual is the largest distance of its points on the surface from the exact curve
            trimmedPrimary = null;
            primaryPCurveResidual = double.PositiveInfinity;
            if (primaryFace?.Surface == null || p2 == null || bestExactCurve == null) return false;
            try
            {
                GeoPoint2D uvStart = primaryFace.Surface.PositionOf(bestExactCurve.StartPoint), uvEnd = primaryFace.Surface.PositionOf(bestExactCurve.EndPoint);
                BoundingRect near = p2.GetExtent();
                SurfaceHelper.AdjustPeriodic(primaryFace.Surface, near, ref uvStart);
                SurfaceHelper.AdjustPeriodic(primaryFace.Surface, near, ref uvEnd);
                double u0 = p2.PositionOf(p3 ? uvStart : uvEnd), u1 = p2.PositionOf(p3 ? uvEnd : uvStart);
                if (!double.IsFinite(u0) || !double.IsFinite(u1) || u1 - u0 < 1e-12) return false;
                ICurve2D trimmed = p2.Trim(Math.Max(0.0, u0), Math.Min(1.0, u1));
                if (trimmed == null) return false;
                double residual = 0.0;
                for (int i = 0; i <= 16; i++) residual = Math.Max(residual, bestExactCurve.DistanceTo(primaryFace.Surface.PointAt(trimmed.PointAt(i / 16.0))));
                primaryPCurveResidual = residual;
                if (!double.IsFinite(residual) || residual > Math.Max(Precision.eps * 1000.0, bestExactCurve.Length * 1e-6)) return false;
                trimmedPrimary = trimmed;
                return true;
            }
            catch { return false; }
        }

        internal static bool TryGetInwardDirectionOnAnyFace(Face planeFace, Edge edge, GeoPoint referenceCorner, GeoVector edgeVector, out GeoVector planeInward)
        {
            // as on the face itself; where probing beside the edge fails (a narrow face), the direction towards the middle of
            // the face's area, taken in the tangent plane and across the edge
            if (TryGetInwardDirectionOnFace(planeFace, edge, referenceCorner, edgeVector, out planeInward)) return true;
            if (planeFace?.Surface == null || edgeVector.IsNullVector()) return false;
            GeoVector normal = planeFace.Surface.GetNormal(PositionOnFace(planeFace, referenceCorner));
            GeoVector toMiddle = planeFace.Surface.PointAt(planeFace.Area.GetExtent().GetCenter()) - referenceCorner;
            GeoVector along = edgeVector.Normalized;
            if (!normal.IsNullVector()) toMiddle = toMiddle - (toMiddle * normal.Normalized) * normal.Normalized;
            toMiddle = toMiddle - (toMiddle * along) * along;
            if (toMiddle.Length < Precision.eps) return false;
            planeInward = toMiddle.Normalized;
            return true;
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
            // the parameter of the point on the original guide, if the point lies on it
            lowerJoint = double.NaN;
            if (guide.originalGuide == null) return false;
            double parameter = guide.originalGuide.PositionOf(p0);
            if (!double.IsFinite(parameter) || (guide.originalGuide.PointAt(parameter) | p0) > guide.jointTolerance) return false;
            lowerJoint = parameter;
            return true;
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
            // at the corner an existing cylinder fillet (not a face of the edge) borders both faces of the edge: the face which
            // runs tangentially into it is the shared (common) face, the one it cuts across is the other support face; the
            // boundary edges are the cylinder's edges with these two faces, the inward directions lie across the edge in each face
            candidateExistingFace = candidateSharedFace = candidateOtherFace = null;
            candidateSharedInward = candidateOtherInward = GeoVector.NullVector;
            candidateSharedBoundaryEdge = candidateExistingBoundaryEdge = null;
            if (toRound == null || edge?.Curve3D == null || edge.PrimaryFace == null || edge.SecondaryFace == null) return false;
            double tolerance = Math.Max(Precision.eps * 1000.0, edge.Curve3D.Length * 1e-7);
            bool AtCorner(Edge candidate) => candidate?.Vertex1 != null && candidate.Vertex2 != null && ((candidate.Vertex1.Position | p2) <= tolerance || (candidate.Vertex2.Position | p2) <= tolerance);
            foreach (Face cylinderFace in toRound.Faces)
            {
                if (cylinderFace == edge.PrimaryFace || cylinderFace == edge.SecondaryFace || !(cylinderFace?.Surface is ICylinder)) continue;
                Edge withPrimary = cylinderFace.AllEdges.FirstOrDefault(candidate => AtCorner(candidate) && candidate.OtherFace(cylinderFace) == edge.PrimaryFace);
                Edge withSecondary = cylinderFace.AllEdges.FirstOrDefault(candidate => AtCorner(candidate) && candidate.OtherFace(cylinderFace) == edge.SecondaryFace);
                if (withPrimary == null || withSecondary == null) continue;
                GeoVector cylinderNormal = cylinderFace.Surface.GetNormal(PositionOnFace(cylinderFace, p2));
                GeoVector primaryNormal = edge.PrimaryFace.Surface.GetNormal(PositionOnFace(edge.PrimaryFace, p2));
                GeoVector secondaryNormal = edge.SecondaryFace.Surface.GetNormal(PositionOnFace(edge.SecondaryFace, p2));
                if (cylinderNormal.IsNullVector() || primaryNormal.IsNullVector() || secondaryNormal.IsNullVector()) continue;
                bool primaryTangent = Math.Abs(cylinderNormal.Normalized * primaryNormal.Normalized) > 1.0 - 1e-6;
                bool secondaryTangent = Math.Abs(cylinderNormal.Normalized * secondaryNormal.Normalized) > 1.0 - 1e-6;
                if (primaryTangent == secondaryTangent) continue;
                candidateExistingFace = cylinderFace;
                candidateSharedFace = primaryTangent ? edge.PrimaryFace : edge.SecondaryFace;
                candidateOtherFace = primaryTangent ? edge.SecondaryFace : edge.PrimaryFace;
                candidateSharedBoundaryEdge = primaryTangent ? withPrimary : withSecondary;
                candidateExistingBoundaryEdge = primaryTangent ? withSecondary : withPrimary;
                GeoVector along = edge.Vertex2.Position - edge.Vertex1.Position;
                GeoPoint middle = MidPoint(edge.Vertex1.Position, edge.Vertex2.Position);
                return TryGetInwardDirectionOnAnyFace(candidateSharedFace, edge, middle, along, out candidateSharedInward)
                    && TryGetInwardDirectionOnAnyFace(candidateOtherFace, edge, middle, along, out candidateOtherInward);
            }
            return false;
        }

        internal static bool TryMakeExistingFilletStripOrMountainFaceFromAnalyticSharedBoundaries(Face key, Dictionary<Edge, ICurve2D> value, out Face analyticReplacementFace)
        {
            // a curved (fillet strip or mountain) face whose replaced boundary curves meet the remaining ones exactly: the face
            // with the same surface and the loops with the new 2D curves, without trimming or connectors
            analyticReplacementFace = null;
            if (key?.Surface == null || key.Surface is PlaneSurface || value == null || value.Count == 0) return false;
            try
            {
                List<List<ICurve2D>> loops = new List<List<ICurve2D>>();
                List<Edge[]> edgeLoops = new List<Edge[]> { key.OutlineEdges };
                for (int hole = 0; hole < key.HoleCount; hole++) edgeLoops.Add(key.GetHoleEdgesReference(hole));
                BoundingRect domain = key.Domain;
                double tolerance = Math.Max(Precision.eps * 100.0, domain.Size * 1e-7);
                int replaced = 0;
                foreach (Edge[] edgeLoop in edgeLoops)
                {
                    List<ICurve2D> loop = new List<ICurve2D>();
                    foreach (Edge edge in edgeLoop)
                    {
                        ICurve2D curve;
                        if (value.TryGetValue(edge, out ICurve2D replacement) && replacement != null)
                        {
                            curve = replacement.Clone();
                            ++replaced;
                        }
                        else curve = edge.Curve2D(key, loop.ToArray())?.Clone();
                        if (curve == null) return false;
                        loop.Add(curve);
                    }
                    for (int i = 0; i < loop.Count; i++)
                    {
                        if ((loop[i].EndPoint | loop[(i + 1) % loop.Count].StartPoint) > tolerance) return false;
                    }
                    loops.Add(loop);
                }
                if (replaced != value.Count) return false;
                analyticReplacementFace = Face.MakeFace(key.Surface.Clone(), loops);
                if (analyticReplacementFace == null) return false;
                analyticReplacementFace.CopyAttributes(key);
                return true;
            }
            catch
            {
                analyticReplacementFace = null;
                return false;
            }
        }

        internal static Shell TryRebuildPocketFilletClosedShellFromSeedAndPatchFacesIxviTo(IEnumerable<Face> seedFaces, IEnumerable<Face> patchFaces, double patchMeshTolerance, Shell patchShell)
        {
            // the closed shell of seed and patch faces, made again and turned consistently; as it is when that fails
            if (patchShell == null) return null;
            Shell rebuiltShell = TryRebuildClosedShellForIxviTo(patchShell, true);
            return rebuiltShell ?? patchShell;
        }

        internal static bool TryRemapUnchangedBoundaryTopology(Face outputTopologyFace, IEnumerable<Face> compoundReplacementFaces, double unchangedBoundaryMatchTolerance, HashSet<Edge> deliberatelyRebuiltEdges)
        {
            // each edge of the replacement faces which lies on an edge of the replaced face (and was not rebuilt on purpose) is
            // replaced by that edge, which so connects the replacement face with the old neighbour
            if (outputTopologyFace == null || compoundReplacementFaces == null) return false;
            HashSet<Edge> used = new HashSet<Edge>();
            foreach (Face replacement in compoundReplacementFaces)
            {
                if (replacement == null) continue;
                foreach (Edge edge in replacement.AllEdges.ToArray())
                {
                    if (edge?.Curve3D == null || (deliberatelyRebuiltEdges != null && deliberatelyRebuiltEdges.Contains(edge))) continue;
                    Edge old = outputTopologyFace.AllEdges.FirstOrDefault(candidate => !used.Contains(candidate) && candidate != edge && SameEdge(edge, candidate, unchangedBoundaryMatchTolerance));
                    if (old == null) continue;
                    used.Add(old);
                    old.RemoveFace(outputTopologyFace);
                    if (!replacement.ReplaceEdge(edge, old, unchangedBoundaryMatchTolerance)) return false;
                }
            }
            return true;
        }

        internal static bool TryReplaceUnchangedBoundaryEdgeForOperation(Edge oldRetained, Face primaryCopy, IEnumerable<Face> primaryRetained, double unchangedBoundaryTolerance, HashSet<Edge> usedReplacementEdges)
        {
            // the edge of the retained parts of the face copy which lies on the unchanged edge is replaced by it, so that the
            // part stays connected with the neighbour sharing the edge
            if (oldRetained?.Curve3D == null || primaryRetained == null) return false;
            foreach (Face part in primaryRetained)
            {
                if (part == null) continue;
                if (part.AllEdges.Contains(oldRetained)) return true;
                Edge match = part.AllEdges.FirstOrDefault(edge => edge?.Curve3D != null && (usedReplacementEdges == null || !usedReplacementEdges.Contains(edge)) && SameEdge(edge, oldRetained, unchangedBoundaryTolerance));
                if (match == null) continue;
                usedReplacementEdges?.Add(match);
                if (primaryCopy != null) oldRetained.RemoveFace(primaryCopy);
                return part.ReplaceEdge(match, oldRetained, unchangedBoundaryTolerance);
            }
            return false;
        }

        internal static Shell TryReverseFacesForSharedOrientation(Shell candidateShell, bool p1)
        {
            // starting from the first face, each neighbour which uses a common edge in the same direction is reversed;
            // with p1 the whole shell is turned outward afterwards
            if (candidateShell == null || candidateShell.Faces.Length == 0) return null;
            Make3D.OrientConsistently(candidateShell);
            Shell reoriented = Shell.MakeShell(candidateShell.Faces, false);
            if (reoriented == null || reoriented.OpenEdges.Length != 0) return null;
            if (p1 && reoriented.Volume(Precision.eps * 1000.0) < 0.0)
            {
                foreach (Face face in reoriented.Faces) face.ReverseOrientation();
            }
            return reoriented.CheckConsistency() && reoriented.Edges.All(edge => edge.IsSeam() || edge.IsOrientedConnection) ? reoriented : null;
        }

        internal static bool TrySetExactBoundaryPCurves(ISurface p0, IEnumerable<(string Name, bool Forward)> p1, Dictionary<string, ICurve> boundaryCurves, out ICurve2D[] p3)
        {
            // the named boundary curves projected onto the surface, each in the direction of the loop and (on a periodic
            // surface) continuing where the previous one ended; the loop must close in the parameter plane
            List<(string Name, bool Forward)> loop = p1?.ToList();
            p3 = null;
            if (p0 == null || loop == null || loop.Count == 0 || boundaryCurves == null) return false;
            ICurve2D[] pcurves = new ICurve2D[loop.Count];
            try
            {
                for (int i = 0; i < loop.Count; i++)
                {
                    if (!boundaryCurves.TryGetValue(loop[i].Name, out ICurve curve) || curve == null) return false;
                    ICurve2D pcurve = p0.GetProjectedCurve(curve, 0.0);
                    if (pcurve == null) return false;
                    if (!loop[i].Forward) pcurve.Reverse();
                    if (i > 0 && (p0.IsUPeriodic || p0.IsVPeriodic)) SurfaceHelper.AdjustPeriodicStartPoint(p0, pcurves[i - 1].EndPoint, pcurve);
                    pcurves[i] = pcurve;
                }
                BoundingRect extent = BoundingRect.EmptyBoundingRect;
                foreach (ICurve2D pcurve in pcurves) extent.MinMax(pcurve.GetExtent());
                double tolerance = Math.Max(Precision.eps * 100.0, extent.Size * 1e-6);
                for (int i = 0; i < pcurves.Length; i++)
                {
                    if ((pcurves[i].EndPoint | pcurves[(i + 1) % pcurves.Length].StartPoint) > tolerance) return false;
                }
            }
            catch { return false; }
            p3 = pcurves;
            return true;
        }

        internal static bool TrySnapFilletTransitionTrimPointForIxviTo(Face face, GeoPoint newStart, GeoPoint2D startPoint, double precision, out GeoPoint2D snappedStartPoint)
        {
            // the parameter point of the 3D trim point itself, next to the one found on the curve (periodic surfaces),
            // if it lies on the surface at the trim point and the found point lies within the precision of it
            snappedStartPoint = startPoint;
            if (face?.Surface == null) return false;
            try
            {
                GeoPoint2D uv = face.Surface.PositionOf(newStart);
                if (face.Surface.IsUPeriodic || face.Surface.IsVPeriodic) SurfaceHelper.AdjustPeriodicStartPoint(face.Surface, startPoint, ref uv);
                double tolerance = Math.Max(precision, Precision.eps);
                if ((face.Surface.PointAt(uv) | newStart) > tolerance || (face.Surface.PointAt(startPoint) | newStart) > tolerance) return false;
                snappedStartPoint = uv;
                return true;
            }
            catch { return false; }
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
            // a single open edge is completed by a part of a longer open edge: those are split at the vertices first;
            // without a consistent interval the curves need only run along the same locus
            if (operationName != null) IxviToTraceBRepRepair(operationName + " connect open edge pairs tolerance=" + tolerance.ToString("R"));
            return TryConnectOpenEdgePairsWithTolerance(shell, tolerance, true, null, allowSingleOpenEdgeCompletion, true, !requireConsistentInterval);
        }

        private static bool TryConnectOpenEdgePairsWithTolerance(Shell shell, double tolerance, bool allowDifferentSurfaceOwners, Edge[] openEdges, bool repairApproximateSpline, bool enforceBestFitOrientation, bool requireComplexOwner, bool allowSameFaceSeams = true)
        {
            // joins pairs of the given open edges (all open edges if none are given) whose ends and curves lie on each other;
            // returns true when at least one pair was joined
            if (shell == null) return false;
            List<Edge> open = (openEdges ?? shell.OpenEdges).Where(e => e?.Curve3D != null && e.PrimaryFace != null && e.SecondaryFace == null && e.Vertex1 != null && e.Vertex2 != null).Distinct().ToList();
            List<(double cost, Edge first, Edge second, bool reversed)> pairs = new List<(double cost, Edge first, Edge second, bool reversed)>();
            for (int i = 0; i < open.Count; ++i)
            {
                for (int k = i + 1; k < open.Count; ++k)
                {
                    Edge e1 = open[i], e2 = open[k];
                    if (!allowSameFaceSeams && e1.PrimaryFace == e2.PrimaryFace) continue;
                    if (!allowDifferentSurfaceOwners && e1.PrimaryFace.Surface.GetType() != e2.PrimaryFace.Surface.GetType()) continue;
                    if (requireComplexOwner && e1.PrimaryFace.Surface is PlaneSurface && e2.PrimaryFace.Surface is PlaneSurface) continue;
                    double direct = Math.Max(e1.Vertex1.Position | e2.Vertex1.Position, e1.Vertex2.Position | e2.Vertex2.Position);
                    double reversed = Math.Max(e1.Vertex1.Position | e2.Vertex2.Position, e1.Vertex2.Position | e2.Vertex1.Position);
                    bool isReversed = reversed < direct;
                    double cost = Math.Min(direct, reversed);
                    if (cost > tolerance) continue;
                    bool curvesMatch = true;
                    foreach (double t in new[] { 0.25, 0.5, 0.75 })
                    {
                        double d = e1.Curve3D.PointAt(t) | e2.Curve3D.PointAt(isReversed ? 1.0 - t : t);
                        if (!(d <= tolerance)) { curvesMatch = false; break; }
                        cost += d;
                    }
                    if (curvesMatch) pairs.Add((cost, e1, e2, isReversed));
                }
            }
            // the best fitting pairs are joined first
            if (enforceBestFitOrientation) pairs.Sort((a, b) => a.cost.CompareTo(b.cost));
            HashSet<Edge> used = new HashSet<Edge>();
            int joined = 0;
            foreach ((double cost, Edge first, Edge second, bool reversed) pair in pairs)
            {
                Edge keep = pair.first, drop = pair.second;
                if (used.Contains(keep) || used.Contains(drop)) continue;
                // an approximating spline gives way to the exact curve of the other edge
                if (repairApproximateSpline && keep.Curve3D is BSpline && !(drop.Curve3D is BSpline)) (keep, drop) = (drop, keep);
                used.Add(keep);
                used.Add(drop);
                if (!pair.reversed)
                {
                    if (drop.Vertex1 != keep.Vertex1) drop.Vertex1.MergeWith(keep.Vertex1);
                    if (drop.Vertex2 != keep.Vertex2) drop.Vertex2.MergeWith(keep.Vertex2);
                }
                else
                {
                    if (drop.Vertex1 != keep.Vertex2) drop.Vertex1.MergeWith(keep.Vertex2);
                    if (drop.Vertex2 != keep.Vertex1) drop.Vertex2.MergeWith(keep.Vertex1);
                }
                Face attached = drop.PrimaryFace;
                attached.ReplaceEdge(drop, keep);
                IxviToEnsureOrientedSharedEdge(keep, attached);
                ++joined;
            }
            if (joined > 0) shell.ClearEdgeCache();
            return joined > 0;
        }

        private static int TrySharePcurveAuthoritativeOpenEdgesForIxviTo(List<Face> faces, double tolerance, bool trace, string diagnosticName, bool updateEdgeEndpointsFromVertices, bool requireBothFacesNonPlanar = false)
        {
            int shared = TrySharePcurveAuthoritativeOpenEdgesForIxviTo(faces, tolerance, trace, diagnosticName, requireBothFacesNonPlanar);
            if (shared > 0 && updateEdgeEndpointsFromVertices)
            {
                // the ends of the 3D curves and of the pcurves are moved onto the shared vertices
                BRepFaceLoopValidator.SynchronizeCurve3DEndpointsFromVertices(faces, tolerance);
                BRepFaceLoopValidator.SynchronizePCurveEndpointsFromVertices(faces, tolerance);
            }
            return shared;
        }

        private static Shell SewChamferFacesForIxviTo(List<Face> faces, string diagnosticName, bool repairSewnEdges, bool edgesAreUnambiguous = false)
        {
            // the sewn shell's remaining open edges are joined with those lying on each other
            Shell sewn = SewChamferFacesForIxviTo(faces, diagnosticName, edgesAreUnambiguous);
            if (sewn == null || !repairSewnEdges || sewn.OpenEdges.Length == 0) return sewn;
            double tolerance = Math.Max(Precision.eps * 1000.0, sewn.GetExtent(0.0).Size * 1e-6);
            TryConnectOpenEdgePairsWithTolerance(sewn, tolerance, true, null, true, true, false);
            sewn.ClearEdgeCache();
            return sewn;
        }

        private static bool TryConnectBestOpenEdgePairsWithTolerance(Shell shell, double endpointTolerance, double curveTolerance, string diagnosticName, bool requireDistinctFaces, bool allowSameFaceSeams = false)
        {
            // pairs on one face are seams, which distinct faces exclude
            return TryConnectBestOpenEdgePairsWithTolerance(shell, endpointTolerance, curveTolerance, diagnosticName, allowSameFaceSeams && !requireDistinctFaces);
        }

        private static Shell TryRebuildClosedShellForIxviTo(Shell sourceShell, bool useLocalTangentNormalization, bool recalcAndOrient = true)
        {
            // the vertices of the faces that coincide within the local tolerance become one vertex before the rebuild
            if (sourceShell == null) return null;
            if (useLocalTangentNormalization) NormalizeFaceVerticesByPosition(sourceShell.Faces, Math.Max(Precision.eps * 1000.0, sourceShell.GetExtent(0.0).Size * 1e-8));
            return TryRebuildClosedShellForIxviTo(sourceShell, recalcAndOrient);
        }

        private static bool TryOrderClosedSmoothCurvePathByGeometry(Edge[] edges, out Path path, bool reverseFaceNormal, bool allowPersistedLooseTangency = false)
        {
            // the closed smooth path runs counterclockwise about the normal of the common planar face (about the reversed normal)
            if (!TryOrderClosedSmoothCurvePathByGeometry(edges, out path, allowPersistedLooseTangency)) return false;
            // an arc left on a cylinder as a line of fixed v (as a subtract leaves a pocket's floor) is taken for its circle, as the fillets expect
            path.Set(path.Curves.Select(c => c is SurfaceCurve s && s.TryGetCenterLineEllipse(out Ellipse e) ? e : c).ToArray());
            if (!TryGetCommonPlanarFace(edges, out Face planeFace, out PlaneSurface planeSurface)) return true;
            double area = 0.0;
            GeoPoint2D previous = planeSurface.PositionOf(path.StartPoint);
            for (int i = 1; i <= 64 * path.CurveCount; i++)
            {
                GeoPoint2D next = planeSurface.PositionOf(path.PointAt(i / (64.0 * path.CurveCount)));
                area += previous.x * next.y - next.x * previous.y;
                previous = next;
            }
            if ((area < 0.0) != reverseFaceNormal) path.Reverse();
            return true;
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
            // two to four edges of the planar face of a box-like prism: all faces are rebuilt at once
            if (edges.Length >= 2 && edges.Length <= 4)
            {
                Shell prism = TryRoundQuadrilateralPrismFaceEdgesLocally(toRound, edges, radius);
                if (prism != null) return prism;
            }
            // a closed smooth loop around a planar cap on an extruded boss (the rim of a cylinder)
            if (edges.Length >= 2)
            {
                Shell boss = TryRoundBossConvexExtrudedEdgeChain(toRound, edges, radius);
                if (boss != null) return boss;
            }
            // a closed circle where a cylinder boss stands on a plane: the fillet adds the ring at the root
            if (edges.Length >= 2)
            {
                Shell root = TryRoundBossConcaveCircularEdgeChain(toRound, edges, radius);
                if (root != null) return root;
            }
            // a closed smooth loop where an extruded boss of any outline stands on a plane: the fillet adds material at the root
            if (edges.Length >= 2)
            {
                Shell root = TryRoundBossConcaveExtrudedEdgeChain(toRound, edges, radius);
                if (root != null) return root;
            }
            // one edge of a closed smooth rim (one half of the rim of a cylinder or of a hole): the whole rim is rounded
            if (edges.Length == 1)
            {
                if (ClosedCylinderRimFillet.TryCreate(toRound, edges[0], radius, out Shell hole)) return hole;
                Edge[] rim = new[] { edges[0].PrimaryFace, edges[0].SecondaryFace }.Where(f => f != null)
                    .SelectMany(f => Enumerable.Range(0, f.HoleCount).Select(f.HoleEdges).Prepend(f.OutlineEdges))
                    .FirstOrDefault(loop => loop.Length > 1 && loop.Contains(edges[0]) && TryOrderClosedSmoothCurvePathByGeometry(loop, out _));
                if (rim != null && RoundEdges(toRound, rim, radius) is Shell whole) return whole;
            }
            // one concave edge between two planes: the fillet adds material
            if (edges.Length == 1)
            {
                Shell concave = new RoundEdgesState { toRound = toRound, edges = edges, radius = radius }.IxviToTryRoundSingleConcavePlanePlaneEdge();
                if (concave != null) return concave;
            }
            // edges apart from each other that make loops (both rims of a cylinder): loop after loop, each on the result of the previous one
            List<List<Edge>> loops = new List<List<Edge>>();
            foreach (Edge edge in edges)
            {
                List<List<Edge>> touching = loops.Where(loop => loop.Any(e => e.Vertex1 == edge.Vertex1 || e.Vertex1 == edge.Vertex2 || e.Vertex2 == edge.Vertex1 || e.Vertex2 == edge.Vertex2)).ToList();
                List<Edge> joined = new List<Edge> { edge };
                foreach (List<Edge> loop in touching)
                {
                    joined.AddRange(loop);
                    loops.Remove(loop);
                }
                loops.Add(joined);
            }
            if (loops.Count > 1 && loops.Count < edges.Length)
            {
                Shell result = toRound;
                foreach (List<Edge> loop in loops)
                {
                    Edge[] found = loop.Select(selected => result.Edges.FirstOrDefault(e => e.Curve3D != null && selected.Curve3D != null && SameCurveSegment(e.Curve3D, selected.Curve3D, Math.Max(Precision.eps * 1000.0, radius * 1e-6)))).ToArray();
                    if (found.Contains(null)) return null;
                    result = RoundEdges(result, found, radius);
                    if (result == null) return null;
                }
                return result;
            }
            // the edges are rounded one after the other, each on the result of the previous one
            Shell current = toRound;
            foreach (Edge selected in edges)
            {
                Edge edge = current == toRound ? selected : current.Edges.FirstOrDefault(e => e.Curve3D != null && selected.Curve3D != null && SameCurveSegment(e.Curve3D, selected.Curve3D, Math.Max(Precision.eps * 1000.0, radius * 1e-6)));
                // an edge shortened by the rounding before it (edges meeting at corners of a box): the box is rounded octant by octant
                if (edge == null) return edges.Length > 3 ? RoundBoxEdgesByOctants(toRound, edges, radius) : null;
                Shell rounded = TryRoundConvexPlanePlaneEdgeByDifference(current, edge, radius);
                if (rounded == null) return null;
                current = rounded;
            }
            return current;
        }

        /// <summary>
        /// Rounds edges of a box that meet at several corners (all twelve, or those of a face and the four across it): the box
        /// is cut into its eight octants, the selected edges at each octant's outer corner are rounded there by the cases above
        /// (a sphere where three meet, a mitre where two do), and the octants are united again. Null if the shell is no box
        /// or an octant is not rounded.
        /// </summary>
        private static Shell RoundBoxEdgesByOctants(Shell toRound, Edge[] edges, double radius)
        {
            if (toRound.Faces.Length != 6 || toRound.Vertices.Length != 8 || toRound.Faces.Any(f => !(f.Surface is PlaneSurface))) return null;
            Vertex first = toRound.Vertices[0];
            GeoPoint origin = first.Position;
            GeoVector[] half = first.Edges.Select(e => 0.5 * ((e.Vertex1 == first ? e.Vertex2 : e.Vertex1).Position - origin)).ToArray();
            if (half.Length != 3) return null;
            double tolerance = Math.Max(Precision.eps * 1000.0, radius * 1e-6);
            List<Solid> octants = new List<Solid>();
            for (int i = 0; i < 8; i++)
            {
                GeoVector offset = (i & 1) * half[0] + ((i >> 1) & 1) * half[1] + ((i >> 2) & 1) * half[2];
                Shell octant = Make3D.MakeBox(origin + offset, half[0], half[1], half[2]).Shells[0];
                GeoPoint corner = origin + 2.0 * offset;
                // each octant's outer corner is a corner of the shell (no prism of a trapezoid, which has six planes and eight vertices too)
                if (!toRound.Vertices.Any(v => (v.Position | corner) < tolerance)) return null;
                // the octant's edges from its outer corner halfway along the selected edges
                Edge[] selected = octant.Edges.Where(e => new[] { e.Vertex1, e.Vertex2 }.Any(v => (v.Position | corner) < tolerance) &&
                    edges.Any(s => (new GeoPoint(corner, s.Curve3D.PointAt(0.5)) | e.Curve3D.PointAt(0.5)) < tolerance)).ToArray();
                Shell rounded = selected.Length == 0 ? octant : RoundEdges(octant, selected, radius);
                if (rounded == null) return null;
                octants.Add(Solid.MakeSolid(rounded));
            }
            // neighbours united in pairs, then the pairs, then the halves: quicker than adding one octant after the other
            while (octants.Count > 1)
            {
                octants = Enumerable.Range(0, octants.Count / 2).Select(j => Solid.Unite(octants[2 * j], octants[2 * j + 1])).ToList();
                if (octants.Contains(null)) return null;
            }
            return octants[0].Shells[0];
        }
    }
}
