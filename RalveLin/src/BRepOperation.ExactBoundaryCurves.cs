using System.Collections.Concurrent;
using System.Runtime.CompilerServices;
#if NET8_0_WIN
using System.Windows.Forms;
#endif
using gs = RalveLin.GeoObject;
using m3 = MathNet.Numerics.LinearAlgebra.Double.Matrix;
using mnl = MathNet.Numerics.LinearAlgebra.Double;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private static bool IxviToSetExactBoundaryCurve(IEnumerable<gs.Face> faces, gs.ICurve exactCurve,
            gs.ISurface exactCurveSurface, double tolerance, out Edge boundaryEdge, out gs.Face boundaryFace,
            out double pcurveResidual, out string reason)
        {
            boundaryEdge = null;
            boundaryFace = null;
            pcurveResidual = double.MaxValue;
            reason = null;
            if (faces == null || exactCurve == null || exactCurveSurface == null)
            {
                reason = "missing face, exact curve, or exact surface";
                return false;
            }
            if (exactCurve is not IDualSurfaceCurve)
            {
                reason = "exact curve has no authoritative surface pcurves";
                return false;
            }

            double bestScore = double.MaxValue;
            bool bestReverse = false;
            double nearestForward = double.MaxValue;
            double nearestSame = double.MaxValue;
            double nearestReverse = double.MaxValue;
            string nearestCurveType = "none";
            GeoPoint nearestV1 = GeoPoint.Invalid, nearestV2 = GeoPoint.Invalid;
            int candidates = 0;
            foreach (gs.Face candidateFace in faces)
            {
                if (candidateFace == null)
                    continue;
                foreach (Edge candidateEdge in candidateFace.AllEdges)
                {
                    if (candidateEdge?.Vertex1 == null || candidateEdge.Vertex2 == null)
                        continue;
                    candidates++;
                    double sameEnds = Math.Max(candidateEdge.Vertex1.Position | exactCurve.StartPoint,
                        candidateEdge.Vertex2.Position | exactCurve.EndPoint);
                    double reversedEnds = Math.Max(candidateEdge.Vertex1.Position | exactCurve.EndPoint,
                        candidateEdge.Vertex2.Position | exactCurve.StartPoint);
                    bool candidateReverse = reversedEnds < sameEnds;
                    double endpointDistance = candidateReverse ? reversedEnds : sameEnds;
                    if (double.IsFinite(endpointDistance) && endpointDistance < nearestForward)
                    {
                        nearestForward = endpointDistance;
                        nearestSame = sameEnds;
                        nearestReverse = reversedEnds;
                        nearestCurveType = candidateEdge.Curve3D?.GetType().Name ?? "null";
                        nearestV1 = candidateEdge.Vertex1.Position;
                        nearestV2 = candidateEdge.Vertex2.Position;
                    }
                    if (!double.IsFinite(endpointDistance) || endpointDistance > tolerance)
                        continue;
                    double curveResidual = candidateEdge.Curve3D == null
                        ? tolerance
                        : IxviToCurveResidual(candidateEdge.Curve3D, exactCurve, candidateReverse);
                    double score = endpointDistance + Math.Min(curveResidual, tolerance * 10.0);
                    bool eachDirectionTrace = string.Equals(
                        Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"),
                        "1", StringComparison.OrdinalIgnoreCase);
                    if (eachDirectionTrace)
                        Console.Error.WriteLine("[BoundaryPick] ep=" + endpointDistance.ToString("G6") +
                            " curve=" + curveResidual.ToString("G6") + " tol=" + tolerance.ToString("G6") +
                            " score=" + score.ToString("G6"));
                    if (score >= bestScore)
                        continue;
                    bestScore = score;
                    bestReverse = candidateReverse;
                    boundaryEdge = candidateEdge;
                    boundaryFace = candidateFace;
                }
            }
            if (boundaryEdge == null || boundaryFace == null)
            {
                reason = "matching boundary edge not found nearest=" + nearestForward.ToString("G17") +
                    " candidates=" + candidates.ToString() + " same=" + nearestSame.ToString("G17") +
                    " reverse=" + nearestReverse.ToString("G17") + " curve=" + nearestCurveType +
                    " exact=" + exactCurve.StartPoint.ToString() + " -> " + exactCurve.EndPoint.ToString() +
                    " candidate=" + nearestV1.ToString() + " -> " + nearestV2.ToString();
                return false;
            }

            try
            {
                gs.ICurve curveClone = exactCurve.Clone();
                if (curveClone == null)
                {
                    reason = "exact curve clone failed";
                    return false;
                }
                if (bestReverse)
                    curveClone.Reverse();
                IDualSurfaceCurve dual = curveClone as IDualSurfaceCurve;
                if (dual == null)
                {
                    reason = "exact curve clone lost its surface pcurves";
                    return false;
                }
                var c1 = dual.Curve2D1;
                var c2 = dual.Curve2D2;
                if (c1 == null || c2 == null)
                {
                    reason = "exact curve clone has incomplete surface pcurves";
                    return false;
                }

                bool side1 = ReferenceEquals(dual.Surface1, exactCurveSurface);
                bool side2 = ReferenceEquals(dual.Surface2, exactCurveSurface);
                if (!side1)
                    side1 = dual.Surface1.SameGeometry(c1.GetExtent(), exactCurveSurface,
                        (exactCurveSurface as gs.ISurfaceImpl).usedArea,
                        tolerance, out var _);
                if (!side2)
                    side2 = dual.Surface2.SameGeometry(c2.GetExtent(), exactCurveSurface,
                        (exactCurveSurface as gs.ISurfaceImpl).usedArea,
                        tolerance, out var _);
                if (side1 == side2)
                {
                    reason = side1
                        ? "exact surface ambiguously matches both dual-surface sides"
                        : "exact surface does not geometrically match the dual-surface curve";
                    return false;
                }

                bool useFirst = side1;
                gs.ISurface exactPcurveSurface = useFirst ? dual.Surface1 : dual.Surface2;
                RalveLin.Curve2D.ICurve2D exactPcurve = useFirst ? c1 : c2;
                ModOp2D alignSurface;
                if (ReferenceEquals(exactPcurveSurface, boundaryFace.Surface))
                    alignSurface = ModOp2D.Identity;
                else if (!exactPcurveSurface.SameGeometry(exactPcurve.GetExtent(), boundaryFace.Surface,
                    boundaryFace.Domain, tolerance, out alignSurface))
                {
                    reason = "exact pcurve surface does not match the rebuilt boundary face";
                    return false;
                }
                if (curveClone is InterpolatedDualSurfaceCurve exactDual)
                {
                    exactDual.ReplaceSurface(exactPcurveSurface, boundaryFace.Surface, alignSurface);
                    dual = exactDual;
                    exactPcurve = useFirst ? dual.Curve2D1 : dual.Curve2D2;
                }
                else
                    exactPcurve = exactPcurve.GetModified(alignSurface);
                if (exactPcurve == null)
                {
                    reason = "authoritative face pcurve is missing";
                    return false;
                }
                // Replace a projected pcurve by a NURBS pcurve with the same parameterization.
                if (exactPcurve is InterpolatedDualSurfaceCurve.ProjectedCurve projectedExact)
                {
                    RalveLin.Curve2D.BSpline2D frozen = projectedExact.ToSameParameterBSpline(tolerance);
                    if (frozen == null)
                    {
                        reason = "authoritative projected pcurve could not be frozen as NURBS";
                        return false;
                    }
                    exactPcurve = frozen;
                }

                bool exactForward = boundaryEdge.Forward(boundaryFace);
                if (string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"),
                    "1", StringComparison.OrdinalIgnoreCase))
                    Console.Error.WriteLine("[BoundaryInstall] bestReverse=" + bestReverse.ToString() +
                        " forward=" + exactForward.ToString() + " pre=" +
                        IxviToCurvePCurveResidual(curveClone, exactPcurve,
                            boundaryFace.Surface).ToString("G17") +
                        " pcurve=" + exactPcurve.StartPoint.ToString() + " -> " + exactPcurve.EndPoint.ToString());
                if (!exactForward)
                    exactPcurve.Reverse();

                boundaryEdge.Curve3D = curveClone;
                if (ReferenceEquals(boundaryEdge.PrimaryFace, boundaryFace))
                    boundaryEdge.SetPrimary(boundaryFace, exactPcurve, exactForward);
                else if (ReferenceEquals(boundaryEdge.SecondaryFace, boundaryFace))
                    boundaryEdge.SetSecondary(boundaryFace, exactPcurve, exactForward);
                else
                {
                    reason = "matching edge does not belong to the boundary face";
                    return false;
                }
                pcurveResidual = IxviToFacePCurveResidual(boundaryEdge, boundaryFace);
                if (!double.IsFinite(pcurveResidual) || pcurveResidual > tolerance)
                {
                    reason = "face pcurve residual=" + pcurveResidual.ToString("G17");
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                reason = "exact boundary assignment failed " + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        private static bool IxviToEnsureExactBoundaryEndpointVertices(IEnumerable<gs.Face> faces, gs.ICurve exactCurve,
            double tolerance, double precision, out string reason)
        {
            reason = null;
            string endpointReason = null;
            if (faces == null || exactCurve == null || !double.IsFinite(tolerance) || tolerance <= 0.0)
            {
                reason = "invalid face, exact curve, or tolerance";
                return false;
            }
            List<gs.Face> faceList = new List<gs.Face>();
            bool EnsureEndpoint(GeoPoint target, double exactSampleParameter)
            {
                GeoPoint location;
                try { location = exactCurve.PointAt(exactSampleParameter); }
                catch { endpointReason = "exact boundary sample failed"; return false; }
                gs.Face bestFace = null;
                Edge bestEdge = null;
                double bestParameter = double.NaN;
                double bestScore = double.MaxValue;
                for (int f = 0; f < faceList.Count; f++)
                {
                    gs.Face candidateFace = faceList[f];
                    foreach (Edge candidateEdge in candidateFace.AllEdges)
                    {
                        if (candidateEdge?.Curve3D == null || candidateEdge.Vertex1 == null || candidateEdge.Vertex2 == null)
                            continue;
                        try
                        {
                            double edgeLength = candidateEdge.Curve3D.Length;
                            if (!double.IsFinite(edgeLength) || edgeLength <= tolerance)
                                continue;
                            double projectionMargin = Math.Min(0.05,
                                Math.Max(1.0e-12, tolerance / edgeLength));
                            double exactParameter = candidateEdge.Curve3D.PositionOf(location);
                            if (!double.IsFinite(exactParameter) ||
                                exactParameter < -projectionMargin || exactParameter > 1.0 + projectionMargin)
                                continue;
                            exactParameter = Math.Max(0.0, Math.Min(1.0, exactParameter));
                            double curveDistance = candidateEdge.Curve3D.PointAt(exactParameter) | location;
                            if (!double.IsFinite(curveDistance) || curveDistance > tolerance)
                                continue;
                            if ((candidateEdge.Vertex1.Position | target) <= tolerance ||
                                (candidateEdge.Vertex2.Position | target) <= tolerance)
                                return true;
                            double targetParameter = candidateEdge.Curve3D.PositionOf(target);
                            if (!double.IsFinite(targetParameter) ||
                                targetParameter <= projectionMargin ||
                                targetParameter >= 1.0 - projectionMargin)
                                continue;
                            double targetDistance = candidateEdge.Curve3D.PointAt(targetParameter) | target;
                            if (!double.IsFinite(targetDistance) || targetDistance > tolerance)
                                continue;
                            double score = targetDistance + curveDistance;
                            if (score >= bestScore)
                                continue;
                            bestScore = score;
                            bestFace = candidateFace;
                            bestEdge = candidateEdge;
                            bestParameter = targetParameter;
                        }
                        catch { }
                    }
                }
                if (bestFace == null || bestEdge == null)
                {
                    endpointReason = "endpoint is not interior to a matching exact boundary edge";
                    return false;
                }
                try
                {
                    Vertex splitVertex = new Vertex(target);
                    gs.Face primary = bestEdge.PrimaryFace, secondary = bestEdge.SecondaryFace;
                    if (primary?.Surface != null)
                        splitVertex.AddPositionOnFace(primary, primary.Surface.PositionOf(target));
                    if (secondary?.Surface != null && !ReferenceEquals(secondary, primary))
                        splitVertex.AddPositionOnFace(secondary, secondary.Surface.PositionOf(target));
                    SortedList<double, Vertex> splitVertices = new SortedList<double, Vertex>
                    {
                        [bestParameter] = splitVertex,
                    };
                    Edge[] parts = bestEdge.Split(splitVertices, Math.Max(Math.Abs(precision), Precision.eps));
                    if (parts == null || parts.Length != 2)
                    {
                        endpointReason = "exact boundary edge split failed";
                        return false;
                    }
                    return true;
                }
                catch (Exception ex)
                {
                    endpointReason = "exact boundary edge split failed " + ex.GetType().Name + ": " + ex.Message;
                    return false;
                }
            }

            foreach (gs.Face candidate in faces)
            {
                if (candidate != null && !faceList.Contains(candidate))
                    faceList.Add(candidate);
            }
            if (faceList.Count == 0)
            {
                reason = "no rebuilt boundary face";
                return false;
            }
            if (!EnsureEndpoint(exactCurve.StartPoint, 0.05))
            {
                reason = endpointReason;
                return false;
            }
            if (!EnsureEndpoint(exactCurve.EndPoint, 0.95))
            {
                reason = endpointReason;
                return false;
            }
            return true;
        }

        private static double IxviToCurveSurfaceLocusResidual(gs.ICurve curve, gs.ISurface surface)
        {
            if (curve == null || surface == null)
                return double.MaxValue;
            try
            {
                if (curve is IDualSurfaceCurve dual)
                {
                    RalveLin.Curve2D.ICurve2D pcurve = null;
                    if (ReferenceEquals(surface, dual.Surface1))
                        pcurve = dual.Curve2D1;
                    else if (ReferenceEquals(surface, dual.Surface2))
                        pcurve = dual.Curve2D2;
                    if (pcurve != null)
                        return IxviToCurvePCurveResidual(curve, pcurve, surface);
                }
                double maximum = 0.0;
                const int samples = 64;
                for (int i = 0; i <= samples; ++i)
                {
                    GeoPoint point = curve.PointAt(i / (double)samples);
                    GeoPoint2D uv = surface.PositionOf(point);
                    maximum = Math.Max(maximum, point | surface.PointAt(uv));
                }
                return maximum;
            }
            catch { return double.MaxValue; }
        }

        private static double IxviToFaceCurveLocusResidual(Edge edge, gs.Face face)
        {
            return IxviToCurveSurfaceLocusResidual(edge?.Curve3D, face?.Surface);
        }

        private static bool IxviToTrySnapCompatibleNurbsBoundariesForOperation(gs.Shell candidate,
            double targetTolerance, double maximumRepairTolerance, Action<string> trace, out string reason)
        {
            reason = null;
            if (candidate == null)
                return true;
            foreach (gs.Face face in candidate.Faces)
            {
                if (!(face?.Surface is gs.NurbsSurface surface) || surface.Poles == null)
                    continue;
                GeoPoint[,] repairedPoles = (GeoPoint[,])surface.Poles.Clone();
                double[,] repairedWeights = surface.Weights == null ? null : (double[,])surface.Weights.Clone();
                double[] surfaceUKnots = surface.UKnots;
                double[] surfaceVKnots = surface.VKnots;
                bool changed = false;
                List<(Edge edge, RalveLin.Curve2D.ICurve2D original, bool fixedU, bool minimum,
                    bool startAtMinimum, bool oppositeSide)> repairs = new List<(Edge, RalveLin.Curve2D.ICurve2D, bool, bool, bool, bool)>();
                foreach (Edge edge in face.AllEdges)
                {
                    if (!(edge?.Curve3D is gs.BSpline curve) || edge.PrimaryFace == null || edge.SecondaryFace == null)
                        continue;
                    RalveLin.Curve2D.ICurve2D pcurve = edge.Curve2D(face);
                    if (pcurve == null)
                        continue;
                    double residual = IxviToFacePCurveResidual(edge, face);
                    double locusResidual = IxviToFaceCurveLocusResidual(edge, face);
                    if (double.IsFinite(residual) && residual <= targetTolerance)
                        continue;
                    double repairResidual = Math.Max(residual, locusResidual);
                    if (!double.IsFinite(repairResidual) || repairResidual > maximumRepairTolerance)
                        continue;
                    BoundingRect pcurveExtent = pcurve.GetExtent();
                    double uSpan = Math.Abs(surfaceUKnots[surfaceUKnots.Length - 1] - surfaceUKnots[0]);
                    double vSpan = Math.Abs(surfaceVKnots[surfaceVKnots.Length - 1] - surfaceVKnots[0]);
                    double uvTolerance = Math.Max(1.0e-10, Math.Max(uSpan, vSpan) * 1.0e-5);
                    bool fixedU = pcurveExtent.Width <= uvTolerance && pcurveExtent.Height > uvTolerance;
                    bool fixedV = pcurveExtent.Height <= uvTolerance && pcurveExtent.Width > uvTolerance;
                    bool repairedByPcurve = fixedU || fixedV;
                    double naturalBoundaryTolerance = Math.Max(uvTolerance * 25.0, Math.Max(uSpan, vSpan) * 2.5e-4);
                    if (!repairedByPcurve)
                    {
                        fixedU = pcurveExtent.Width <= naturalBoundaryTolerance && pcurveExtent.Height > naturalBoundaryTolerance;
                        fixedV = pcurveExtent.Height <= naturalBoundaryTolerance && pcurveExtent.Width > naturalBoundaryTolerance;
                    }
                    if (!fixedU && !fixedV)
                    {
                        if (trace != null)
                            trace("skip inherited NURBS boundary: non-natural pcurve=" + pcurve.GetType().Name +
                                " extent=" + pcurveExtent.Left.ToString("G17") + "," +
                                pcurveExtent.Bottom.ToString("G17") + ".." + pcurveExtent.Right.ToString("G17") + "," +
                                pcurveExtent.Top.ToString("G17") + " uvTol=" + uvTolerance.ToString("G17") +
                                " residuals=" + residual.ToString("G17") + "," + locusResidual.ToString("G17"));
                        continue;
                    }
                    double fixedValue = fixedU ? 0.5 * (pcurve.StartPoint.x + pcurve.EndPoint.x) :
                        0.5 * (pcurve.StartPoint.y + pcurve.EndPoint.y);
                    double fixedMin = fixedU ? surfaceUKnots[0] : surfaceVKnots[0];
                    double fixedMax = fixedU ? surfaceUKnots[surfaceUKnots.Length - 1] : surfaceVKnots[surfaceVKnots.Length - 1];
                    bool minimumSide = Math.Abs(fixedValue - fixedMin) <= Math.Abs(fixedValue - fixedMax);
                    int fixedIndex = minimumSide ? 0 :
                        (fixedU ? repairedPoles.GetLength(0) - 1 : repairedPoles.GetLength(1) - 1);
                    int poleCount = fixedU ? repairedPoles.GetLength(1) : repairedPoles.GetLength(0);
                    int degree = fixedU ? surface.VDegree : surface.UDegree;
                    double[] localKnots = fixedU ? surfaceVKnots : surfaceUKnots;
                    bool SameNormalizedKnots(double[] surfaceKnots, double[] curveKnots, int[] curveMultiplicities)
                    {
                        if (surfaceKnots == null || surfaceKnots.Length < 2 || curveKnots == null || curveMultiplicities == null ||
                            curveKnots.Length != curveMultiplicities.Length)
                            return false;
                        var expanded = new List<double>();
                        for (int k = 0; k < curveKnots.Length; ++k)
                            for (int m = 0; m < curveMultiplicities[k]; ++m)
                                expanded.Add(curveKnots[k]);
                        if (expanded.Count != surfaceKnots.Length)
                            return false;
                        double localSpan = surfaceKnots[surfaceKnots.Length - 1] - surfaceKnots[0];
                        double curveSpan = expanded[expanded.Count - 1] - expanded[0];
                        if (Math.Abs(localSpan) < 1.0e-15 || Math.Abs(curveSpan) < 1.0e-15)
                            return false;
                        bool forward = true;
                        bool reversed = true;
                        for (int i = 0; i < surfaceKnots.Length; ++i)
                        {
                            double sParameter = (surfaceKnots[i] - surfaceKnots[0]) / localSpan;
                            double forwardParameter = (expanded[i] - expanded[0]) / curveSpan;
                            double reversedParameter = 1.0 - (expanded[expanded.Count - 1 - i] - expanded[0]) / curveSpan;
                            forward &= Math.Abs(sParameter - forwardParameter) <= 1.0e-11;
                            reversed &= Math.Abs(sParameter - reversedParameter) <= 1.0e-11;
                        }
                        return forward || reversed;
                    }
                    if (curve.PoleCount != poleCount || curve.Degree != degree ||
                        !SameNormalizedKnots(localKnots, curve.Knots, curve.Multiplicities))
                    {
                        if (trace != null)
                            trace("skip inherited NURBS boundary: incompatible spline fixed=" + (fixedU ? "U" : "V") +
                                " surfacePoles=" + poleCount.ToString() + " curvePoles=" + curve.PoleCount.ToString() +
                                " surfaceDegree=" + degree.ToString() + " curveDegree=" + curve.Degree.ToString() +
                                " residuals=" + residual.ToString("G17") + "," + locusResidual.ToString("G17"));
                        continue;
                    }

                    bool oppositeSide = !repairedByPcurve;
                    if (oppositeSide)
                    {
                        if (poleCount != 4 || degree != 3 ||
                            edge.OtherFace(face)?.Surface == null)
                        {
                            if (trace != null)
                                trace("skip inherited NURBS boundary: relaxed natural boundary is not a cubic Bezier side");
                            continue;
                        }
                    }
                    if (trace != null)
                        trace("candidate inherited NURBS boundary fixed=" + (fixedU ? "U" : "V") + (minimumSide ? "min" : "max") +
                            " value=" + fixedValue.ToString("G17") + " range=" + fixedMin.ToString("G17") + ".." +
                            fixedMax.ToString("G17") + " poles=" + poleCount.ToString() + " residuals=" +
                            residual.ToString("G17") + "," + locusResidual.ToString("G17"));

                    GeoPoint expectedSupportStart = fixedU ? repairedPoles[fixedIndex, 0] : repairedPoles[0, fixedIndex];
                    GeoPoint expectedSupportEnd = fixedU ? repairedPoles[fixedIndex, poleCount - 1] : repairedPoles[poleCount - 1, fixedIndex];
                    GeoPoint[] spans = curve.Poles;
                    bool reverseSide = ((expectedSupportStart | spans[0]) + (expectedSupportEnd | spans[poleCount - 1])) >
                        ((expectedSupportStart | spans[poleCount - 1]) + (expectedSupportEnd | spans[0]));
                    double[] inheritedWeights = curve.Weights;
                    if (inheritedWeights != null && repairedWeights == null)
                    {
                        repairedWeights = new double[repairedPoles.GetLength(0), repairedPoles.GetLength(1)];
                        for (int i = 0; i < repairedWeights.GetLength(0); ++i)
                            for (int k = 0; k < repairedWeights.GetLength(1); ++k)
                                repairedWeights[i, k] = 1.0;
                    }
                    for (int i = 0; i < poleCount; ++i)
                    {
                        int source = reverseSide ? poleCount - 1 - i : i;
                        if (fixedU)
                            repairedPoles[fixedIndex, i] = spans[source];
                        else
                            repairedPoles[i, fixedIndex] = spans[source];
                        if (repairedWeights != null)
                        {
                            double w = inheritedWeights == null ? 1.0 : inheritedWeights[source];
                            if (fixedU)
                                repairedWeights[fixedIndex, i] = w;
                            else
                                repairedWeights[i, fixedIndex] = w;
                        }
                    }
                    double pcurveFixed = fixedU ? pcurve.StartPoint.y : pcurve.StartPoint.x;
                    double pcurveEnd = fixedU ? pcurve.EndPoint.y : pcurve.EndPoint.x;
                    repairs.Add((edge, pcurve, fixedU, minimumSide, pcurveEnd >= pcurveFixed, oppositeSide));
                    changed = true;
                }
                if (!changed)
                    continue;
                foreach (var repair in repairs)
                {
                    if (!repair.oppositeSide)
                        continue;
                    int fixedIndex = repair.minimum ? 0 : repair.fixedU ?
                        repairedPoles.GetLength(0) - 1 : repairedPoles.GetLength(1) - 1;
                    var opposite = repair.edge.OtherFace(face);
                    if (!IxviToFitFaceBoundaryToCurveSupport(repair.edge, repair.fixedU,
                        fixedIndex, opposite, out double supportResidual,
                        ref targetTolerance, ref maximumRepairTolerance, ref repairedPoles, ref repairedWeights))
                    {
                        reason = "cubic NURBS side boundary support fit failed residual=" + supportResidual.ToString("G17");
                        return false;
                    }
                    if (trace != null)
                        trace("fitted inherited cubic NURBS side boundary to support residual=" +
                            supportResidual.ToString("G17"));
                }
                double[] uKnots = surfaceUKnots;
                double[] vKnots = surfaceVKnots;
                face.Surface = new gs.NurbsSurface(repairedPoles, repairedWeights, uKnots, vKnots,
                    surface.UDegree, surface.VDegree, surface.IsUPeriodic, surface.IsVPeriodic);
                foreach (var repair in repairs)
                {
                    // Replace the pcurve by the fixed parameter line on the repaired surface.
                    var fixedSurface = (gs.NurbsSurface)face.Surface;
                    double[] fixedUKnots = fixedSurface.UKnots;
                    double[] fixedVKnots = fixedSurface.VKnots;
                    double fixedValue = repair.fixedU ?
                        (repair.minimum ? fixedUKnots[0] : fixedUKnots[fixedUKnots.Length - 1]) :
                        (repair.minimum ? fixedVKnots[0] : fixedVKnots[fixedVKnots.Length - 1]);
                    double varyingMin = repair.fixedU ? fixedVKnots[0] : fixedUKnots[0];
                    double varyingMax = repair.fixedU ? fixedVKnots[fixedVKnots.Length - 1] : fixedUKnots[fixedUKnots.Length - 1];
                    if (!repair.startAtMinimum)
                        (varyingMin, varyingMax) = (varyingMax, varyingMin);
                    GeoPoint2D start = repair.fixedU ? new GeoPoint2D(fixedValue, varyingMin) : new GeoPoint2D(varyingMin, fixedValue);
                    GeoPoint2D end = repair.fixedU ? new GeoPoint2D(fixedValue, varyingMax) : new GeoPoint2D(varyingMax, fixedValue);
                    RalveLin.Curve2D.ICurve2D fixedPcurve;
                    if (repair.original is RalveLin.Curve2D.Line2D line)
                    {
                        line.StartPoint = start;
                        line.EndPoint = end;
                        fixedPcurve = line;
                    }
                    else
                        fixedPcurve = new RalveLin.Curve2D.Line2D(start, end);
                    bool edgeForward = repair.edge.Forward(face);
                    if (repair.oppositeSide)
                    {
                        // Rebuild the 3D curve from the repaired side poles and
                        // project it onto the opposite face.
                        int fixedIndex = repair.minimum ? 0 : repair.fixedU ?
                            repairedPoles.GetLength(0) - 1 : repairedPoles.GetLength(1) - 1;
                        int poleCount = repair.fixedU ? repairedPoles.GetLength(1) : repairedPoles.GetLength(0);
                        GeoPoint[] spans = new GeoPoint[poleCount];
                        double[] spanWeights = repairedWeights == null ? null : new double[poleCount];
                        for (int i = 0; i < poleCount; ++i)
                        {
                            spans[i] = repair.fixedU ? repairedPoles[fixedIndex, i] : repairedPoles[i, fixedIndex];
                            if (spanWeights != null)
                                spanWeights[i] = repair.fixedU ? repairedWeights[fixedIndex, i] : repairedWeights[i, fixedIndex];
                        }
                        var originalCurve = repair.edge.Curve3D as gs.BSpline;
                        var supportCurve = gs.BSpline.Construct();
                        if (originalCurve == null || !supportCurve.SetData(originalCurve.Degree, spans, spanWeights,
                            originalCurve.Knots, originalCurve.Multiplicities, false))
                        {
                            reason = "cubic NURBS side boundary curve construction failed";
                            return false;
                        }
                        gs.ICurve fittedSpan = supportCurve;
                        double sameDistance = (fittedSpan.StartPoint | repair.edge.Curve3D.StartPoint) +
                            (fittedSpan.EndPoint | repair.edge.Curve3D.EndPoint);
                        double reversedDistance = (fittedSpan.StartPoint | repair.edge.Curve3D.EndPoint) +
                            (fittedSpan.EndPoint | repair.edge.Curve3D.StartPoint);
                        if (reversedDistance < sameDistance)
                            fittedSpan.Reverse();
                        repair.edge.Curve3D = supportCurve;
                        var opposite = repair.edge.OtherFace(face);
                        RalveLin.Curve2D.ICurve2D supportPcurve = null;
                        try
                        {
                            supportPcurve = opposite?.Surface?.GetProjectedCurve(supportCurve, targetTolerance);
                            if (supportPcurve == null)
                                supportPcurve = opposite?.Surface?.GetProjectedCurve(supportCurve, 0.0);
                        }
                        catch { supportPcurve = null; }
                        if (opposite == null || supportPcurve == null)
                        {
                            reason = "cubic NURBS side boundary support pcurve failed";
                            return false;
                        }
                        gs.SurfaceHelper.AdjustPeriodic(opposite.Surface, opposite.Domain, supportPcurve);
                        bool supportForward = repair.edge.Forward(opposite);
                        if (!supportForward)
                            supportPcurve.Reverse();
                        if (ReferenceEquals(repair.edge.PrimaryFace, opposite))
                            repair.edge.SetPrimary(opposite, supportPcurve, supportForward);
                        else
                            repair.edge.SetSecondary(opposite, supportPcurve, supportForward);
                        opposite.InvalidateSecondaryData();
                    }
                    if (ReferenceEquals(repair.edge.PrimaryFace, face))
                        repair.edge.SetPrimary(face, fixedPcurve, edgeForward);
                    else
                        repair.edge.SetSecondary(face, fixedPcurve, edgeForward);
                    face.InvalidateSecondaryData();
                    double pcurveResidual = IxviToFacePCurveResidual(repair.edge, face);
                    double locusResidual = IxviToFaceCurveLocusResidual(repair.edge, face);
                    double oppositePcurveResidual = 0.0;
                    double oppositeLocusResidual = 0.0;
                    if (repair.oppositeSide)
                    {
                        var opposite = repair.edge.OtherFace(face);
                        oppositePcurveResidual = IxviToFacePCurveResidual(repair.edge, opposite);
                        oppositeLocusResidual = IxviToFaceCurveLocusResidual(repair.edge, opposite);
                    }
                    if (!double.IsFinite(pcurveResidual) || !double.IsFinite(locusResidual) ||
                        pcurveResidual > targetTolerance || locusResidual > maximumRepairTolerance ||
                        !double.IsFinite(oppositePcurveResidual) || !double.IsFinite(oppositeLocusResidual) ||
                        oppositePcurveResidual > targetTolerance || oppositeLocusResidual > maximumRepairTolerance)
                    {
                        reason = "compatible NURBS boundary validation failed residuals=" +
                            pcurveResidual.ToString("G17") + "," + locusResidual.ToString("G17") +
                            " other=" + oppositePcurveResidual.ToString("G17") + "," +
                            oppositeLocusResidual.ToString("G17");
                        return false;
                    }
                    if (trace != null)
                        trace("snapped compatible inherited NURBS boundary pcurve=" + pcurveResidual.ToString("G17") +
                            " locus=" + locusResidual.ToString("G17") + " other=" +
                            oppositePcurveResidual.ToString("G17") + "," +
                            oppositeLocusResidual.ToString("G17"));
                }
            }
            return true;
        }
    }
}
